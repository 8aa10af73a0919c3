' Holds one half-edge as the handle for an edge, plus a length field that the class never
' computes: it stays 0 until a caller assigns edgeLength.
Namespace DormeRia
Public Class clsEdge
    Protected _hEdge As clsHEdge
    Protected _edgeLength As Double
    Public Sub New(ByVal hEdge As clsHEdge)
        _hEdge = hEdge
    End Sub
    Public Property hEdge() As clsHEdge
        Get
            Return _hEdge
        End Get
        Set(ByVal value As clsHEdge)
            _hEdge = value
        End Set
    End Property
    Public Property edgeLength() As Double
        Get
            Return _edgeLength
        End Get
        Set(ByVal value As Double)
            _edgeLength = value
        End Set
    End Property
End Class
End Namespace
