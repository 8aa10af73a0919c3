' Represents an axis-aligned rectangle by its x and y bounds and offers overlap, equality and
' point tests against it. The constructor takes xMin, xMax, yMin, yMax in that order and does not
' check that each minimum is below its maximum.
Namespace DormeRia
Public Class clsExtent
    Protected _xMin As Double
    Protected _xMax As Double
    Protected _yMin As Double
    Protected _yMax As Double
    Public Sub New(ByVal xMin As Double, ByVal xMax As Double, ByVal yMin As Double, ByVal yMax As Double)
        _xMin = xMin
        _xMax = xMax
        _yMin = yMin
        _yMax = yMax
    End Sub
    Public Property xMin() As Double
        Get
            Return _xMin
        End Get
        Set(ByVal value As Double)
            _xMin = value
        End Set
    End Property
    Public Property xMax() As Double
        Get
            Return _xMax
        End Get
        Set(ByVal value As Double)
            _xMax = value
        End Set
    End Property
    Public Property yMin() As Double
        Get
            Return _yMin
        End Get
        Set(ByVal value As Double)
            _yMin = value
        End Set
    End Property
    Public Property yMax() As Double
        Get
            Return _yMax
        End Get
        Set(ByVal value As Double)
            _yMax = value
        End Set
    End Property

    'Returns the extent of the intersection between the given and the current extent
    Public Function intersect(ByRef intExtent As clsExtent) As clsExtent
        ' The disjoint test is strict, so extents that share only an edge or a corner count as not
        ' intersecting and give Nothing; contains, by contrast, includes the boundary.
        Try
            'No intersetion
            If _xMin >= intExtent.xMax Or _xMax <= intExtent.xMin Or _yMin >= intExtent.yMax Or _yMax <= intExtent.yMin Then
                intersect = Nothing
                Exit Function
            End If
            'Intersection found
            Dim xRMin, xRMax, yRMin, yRMax As Double
            Dim newExtent As clsExtent

            ' Example: (0,10,0,10) with (5,15,-5,5) gives (5,10,0,5).
            xRMin = Math.Max(_xMin, intExtent.xMin)
            xRMax = Math.Min(_xMax, intExtent.xMax)
            yRMin = Math.Max(_yMin, intExtent.yMin)
            yRMax = Math.Min(_yMax, intExtent.yMax)

            newExtent = New clsExtent(xRMin, xRMax, yRMin, yRMax)
            intersect = newExtent
        Catch ex As Exception
            ' A Nothing argument raises an exception that lands here, so it also yields Nothing.
            intersect = Nothing
        End Try

    End Function
    'Returns if the given and current extents are equal
    Public Function isEqual(ByRef refExtent As clsExtent) As Boolean

        Try
            ' Bounds are compared with exact Double equality, so extents produced by different
            ' arithmetic can differ by rounding and compare unequal.
            If refExtent.xMin = _xMin And refExtent.xMax = xMax And refExtent.yMin = yMin And refExtent.yMax = _yMax Then
                isEqual = True
                Exit Function
            End If
            isEqual = False
        Catch ex As Exception
            ' A Nothing argument ends here and gives False.
            isEqual = False
        End Try


    End Function
    'Returns if a point (x,y) is within the current extents(true) or not (false)
    Public Function contains(ByVal xP As Double, ByVal yP As Double) As Boolean
        ' Both ranges are closed, so a point lying exactly on any edge counts as contained.
        Try
            'If point inside extent return true
            If xP >= _xMin And xP <= _xMax Then
                If yP >= _yMin And yP <= _yMax Then
                    contains = True
                    Exit Function
                Else
                    contains = False
                    Exit Function
                End If
            End If
            'Else return false.
            contains = False
        Catch ex As Exception
            contains = False
        End Try

    End Function
End Class
End Namespace
