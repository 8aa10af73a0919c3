' Defines a half-edge of a triangle mesh: each half-edge stores only the vertex it ends at, and
' its start vertex is the end vertex of its twin. The constructor leaves the links to the twin, to
' the next half-edge and to the owning triangle as Nothing. The caller must wire them before the
' length functions or any traversal are used.
Namespace DormeRia
Public Class clsHEdge
    Protected _v2 As Integer
    Protected _nextHE As clsHEdge 'Variable Next as clsHEdge
    Protected _twinHE As clsHEdge 'Variable Twin as clsHEdge
    Protected _triangle As clsTriangle 'Variable Triangle as clsTriangle
    Protected _index As Integer
    Protected _edgeType As Integer

    Public Sub New(ByVal ver1 As Integer, ByVal ver2 As Integer)
        _v2 = ver2
        _nextHE = Nothing
        _twinHE = Nothing
        _triangle = Nothing
        ' edgeType starts at 0, and index keeps its default 0 until assigned.
        _edgeType = 0
    End Sub

    ' Properties
    Public Property EndVertex() As Integer
        Get
            Return _v2
        End Get
        Set(ByVal value As Integer)
            _v2 = value
        End Set
    End Property
    Public Property nextHE() As clsHEdge
        Get
            Return Me._nextHE
        End Get
        Set(ByVal value As clsHEdge)
            Me._nextHE = value
        End Set
    End Property
    Public Property twinHE() As clsHEdge
        Get
            Return Me._twinHE
        End Get
        Set(ByVal value As clsHEdge)
            Me._twinHE = value
        End Set
    End Property
    Public Property triangle() As clsTriangle
        Get
            Return Me._triangle
        End Get
        Set(ByVal value As clsTriangle)
            Me._triangle = value
        End Set
    End Property
    Public Property index() As Integer
        Get
            Return Me._index
        End Get
        Set(ByVal value As Integer)
            Me._index = value
        End Set
    End Property
    Public Property edgeType() As Integer
        Get
            Return Me._edgeType
        End Get
        Set(ByVal value As Integer)
            Me._edgeType = value
        End Set
    End Property

    'The function returns the two dimension length of the HEdge.
    Public Function edgeLength(ByRef vertList As List(Of clsVertex)) As Double
        Dim x1 As Double
        Dim x2 As Double
        Dim y1 As Double
        Dim y2 As Double
        ' Vertex numbers are 1-based, so number n is read from vertList position n - 1. A Nothing
        ' twin or a number outside 1..Count throws here, since nothing is caught.
        x1 = vertList.Item(_v2 - 1).x
        y1 = vertList.Item(_v2 - 1).y
        x2 = vertList.Item(Me.twinHE.EndVertex - 1).x
        y2 = vertList.Item(Me.twinHE.EndVertex - 1).y
        ' Example: an end vertex at (3,4) and a twin end vertex at (0,0) give 5.
        edgeLength = Math.Sqrt((x1 - x2) * (x1 - x2) + (y1 - y2) * (y1 - y2))
    End Function
    'The function returns the squared two dimension length of the HEdge.
    Public Function edgeLength2(ByRef vertList As List(Of clsVertex)) As Double
        Dim x1 As Double
        Dim x2 As Double
        Dim y1 As Double
        Dim y2 As Double
        x1 = vertList.Item(_v2 - 1).x
        y1 = vertList.Item(_v2 - 1).y
        x2 = vertList.Item(Me.twinHE.EndVertex - 1).x
        y2 = vertList.Item(Me.twinHE.EndVertex - 1).y
        ' Same as edgeLength without the square root, giving 25 for the example above; it orders
        ' lengths the same way at lower cost.
        edgeLength2 = (x1 - x2) * (x1 - x2) + (y1 - y2) * (y1 - y2)
    End Function


End Class
End Namespace
