Option Explicit On

''' <summary>
''' A triangulation vertex. x and y are Double but z is Single, so heights keep fewer significant
''' digits than plan coordinates.
''' </summary>
Public Class clsVertex
    Protected _x As Double
    Protected _y As Double
    Protected _z As Single
    ''' <summary>
    ''' Stays Nothing until set from outside; the constructor does not touch it.
    ''' </summary>
    Protected _he As clsHEdge
    Protected _bHull As Boolean
    'Constructor requiring all data needed.
    Public Sub New(ByVal xCoor As Double, ByVal yCoor As Double, ByVal zCoor As Single)
        _x = xCoor
        _y = yCoor
        _z = zCoor
        ' Every vertex starts off the hull; callers must set bHull for hull vertices.
        _bHull = False
    End Sub
    'X coordinate of the vertex
    Public Property x() As Double
        Get
            Return _x
        End Get
        Set(ByVal value As Double)
            _x = value
        End Set
    End Property
    'Y coordinate of vertex
    Public Property y() As Double
        Get
            Return _y
        End Get
        Set(ByVal value As Double)
            _y = value
        End Set
    End Property
    'Z value of the vertex
    Public Property z() As Single
        Get
            Return _z
        End Get
        Set(ByVal value As Single)
            _z = value
        End Set
    End Property
    'Associated half edge
    Public Property he() As clsHEdge
        Get
            Return _he
        End Get
        Set(ByVal value As clsHEdge)
            _he = value
        End Set
    End Property
    'Is this vertex part of the original dataset convex hull
    Public Property bHull() As Boolean
        Get
            Return _bHull
        End Get
        Set(ByVal value As Boolean)
            _bHull = value
        End Set
    End Property
End Class
