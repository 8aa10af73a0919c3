' Stores a 2D point as X and Y coordinates plus an Int16 type code, all writable after
' construction; clsTopRing.contains treats a nonzero type as an arc vertex whose neighbouring
' points shape the arc.
Option Explicit On
Public Class clsTopPnt
    Protected _x As Double
    Protected _y As Double
    Protected _type As Int16
    'Constructor requiring all data needed.
    Public Sub New(ByVal xCoor As Double, ByVal yCoor As Double, ByVal pType As Int16)
        _x = xCoor
        _y = yCoor
        ' The type is stored exactly as given, with no range check.
        _type = pType
    End Sub
    'X coordinate of the point
    Public Property x() As Double
        Get
            Return _x
        End Get
        Set(ByVal value As Double)
            _x = value
        End Set
    End Property
    'Y coordinate of point
    Public Property y() As Double
        Get
            Return _y
        End Get
        Set(ByVal value As Double)
            _y = value
        End Set
    End Property
    'Point type
    Public Property pType() As Int16
        Get
            Return _type
        End Get
        Set(ByVal value As Int16)
            _type = value
        End Set
    End Property
End Class
