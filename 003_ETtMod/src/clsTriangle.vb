Option Explicit On
Public Class clsTriangle
    Protected _he As clsHEdge
    Protected _inDA As Integer
    'Constructor
    Public Sub New()
        _he = Nothing
        _inDA = 0
    End Sub
    'The half edge whose triangle has this point
    Public Property he() As clsHEdge
        Get
            Return _he
        End Get
        Set(ByVal value As clsHEdge)
            _he = value
        End Set
    End Property
    'Flag for specifying in a DA triangle
    'If in a DA triangle this flag identifies which DA envelops the triangle (0=none)
    Public Property inDA() As Integer
        Get
            Return _inDA
        End Get
        Set(ByVal value As Integer)
            _inDA = value
        End Set
    End Property
    'Get the center of the circumcircle of a given triangle
    Public Sub getCenter(ByRef vList As List(Of clsVertex), ByRef centerX As Double, ByRef centerY As Double)
        Try
            Dim x1 As Double, x21 As Double, x31 As Double, y1 As Double, y21 As Double, y31 As Double
            Dim x12 As Double, y12 As Double, x22 As Double, y22 As Double, x32 As Double, y32 As Double
            Dim xO As Double, yO As Double
            'Create variables that represent the three vertices, x,y coors
            x1 = vList(_he.v2 - 1).x
            y1 = vList(_he.v2 - 1).y
            x21 = vList(_he.nextHE.v2 - 1).x
            y21 = vList(_he.nextHE.v2 - 1).y
            x31 = vList(_he.nextHE.nextHE.v2 - 1).x
            y31 = vList(_he.nextHE.nextHE.v2 - 1).y
            x12 = x1 - x21
            y12 = y1 - y21
            x22 = x21 - x31
            y22 = y21 - y31
            Dim x1Sq As Double = x1 * x1 - x21 * x21
            Dim y1Sq As Double = y1 * y1 - y21 * y21
            Dim x2Sq As Double = x21 * x21 - x31 * x31
            Dim y2Sq As Double = y21 * y21 - y31 * y31
            ' Worked example: (0,0), (2,0), (0,2) gives D = 8 and center (1,1).
            Dim D = 2.0 * (x12 * y22 - y12 * x22)
            'If the three points are exactly collinear then
            '  return nothing - lines do not have a circumcircle
            If D = 0.0 Then
                Exit Sub
            End If
            xO = (y22 * (x1Sq + y1Sq) - y12 * (x2Sq + y2Sq)) / D
            yO = (x12 * (x2Sq + y2Sq) - x22 * (x1Sq + y1Sq)) / D
            centerX = xO
            centerY = yO
        Catch ex As Exception
            Throw

        End Try
    End Sub
    'Get the radius of the circumcircle
    Public Function getRadius(ByRef vList As List(Of clsVertex)) As Double
        Try
            Dim xCen As Double = Double.PositiveInfinity, yCen As Double = Double.PositiveInfinity
            Dim x1 As Double, y1 As Double
            Dim rad As Double
            Dim term As Double
            x1 = vList(_he.v2 - 1).x
            y1 = vList(_he.v2 - 1).y
            getCenter(vList, xCen, yCen)
            rad = xCen - x1
            term = yCen - y1
            rad = rad * rad + term * term
            rad = Math.Sqrt(rad)
            Return rad
        Catch ex As Exception
            Throw

        End Try
    End Function
    'Get the maximum side length of a given triangle
    Public Function getMaxSideLength(ByRef vList As List(Of clsVertex)) As Double
        ' No Try here; as in getCenter and getRadius, a bad vertex index or a missing half edge
        ' throws to the caller.
        Dim x1 As Double, y1 As Double, x2 As Double, y2 As Double, x3 As Double, y3 As Double
        Dim s1 As Double, s2 As Double, s3 As Double
        Dim sMax As Double
        x1 = vList(_he.v2 - 1).x
        y1 = vList(_he.v2 - 1).y
        x2 = vList(_he.nextHE.v2 - 1).x
        y2 = vList(_he.nextHE.v2 - 1).y
        x3 = vList(_he.nextHE.nextHE.v2 - 1).x
        y3 = vList(_he.nextHE.nextHE.v2 - 1).y
        s1 = Math.Sqrt((x1 - x2) * (x1 - x2) + (y1 - y2) * (y1 - y2))
        s2 = Math.Sqrt((x2 - x3) * (x2 - x3) + (y2 - y3) * (y2 - y3))
        s3 = Math.Sqrt((x1 - x3) * (x1 - x3) + (y1 - y3) * (y1 - y3))
        sMax = Math.Max(s1, s2)
        Return Math.Max(sMax, s3)
    End Function
End Class
