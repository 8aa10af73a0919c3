' Holds a 3D point with extra slope and angle values and links to a previous and a next point, so
' the caller can chain instances into a doubly linked sequence.
Namespace DormeRia
Public Class clsHorPoint
    Protected _x As Double
    Protected _y As Double
    Protected _z As Double
    Protected _slope As Double
    Protected _angle As Double
    Protected _nextP As clsHorPoint
    Protected _prevP As clsHorPoint
    ''' <summary>
    ''' This constructor leaves slope and angle at 0.
    ''' </summary>
    Public Sub New(ByVal xCoor As Double, ByVal yCoor As Double, ByVal zCoor As Double)
        _x = xCoor
        _y = yCoor
        _z = zCoor
    End Sub
    ''' <summary>
    ''' Slope and angle are stored as given; no units or ranges are checked.
    ''' </summary>
    Public Sub New(ByVal xCoor As Double, ByVal yCoor As Double, ByVal zCoor As Double, ByVal slope As Double, ByVal angle As Double)
        _x = xCoor
        _y = yCoor
        _z = zCoor
        _slope = slope
        _angle = angle
    End Sub
    Public Property X() As Double
        Get
            Return _x
        End Get
        Set(ByVal value As Double)
            _x = value
        End Set
    End Property
    Public Property Y() As Double
        Get
            Return _y
        End Get
        Set(ByVal value As Double)
            _y = value
        End Set
    End Property
    Public Property Z() As Double
        Get
            Return _z
        End Get
        Set(ByVal value As Double)
            _z = value
        End Set
    End Property
    Public Property slope() As Double
        Get
            Return _slope
        End Get
        Set(ByVal value As Double)
            _slope = value
        End Set
    End Property
    Public Property angle() As Double
        Get
            Return _angle
        End Get
        Set(ByVal value As Double)
            _angle = value
        End Set
    End Property
    ''' <summary>
    ''' Neither constructor sets the links, so they stay Nothing until assigned. Setting nextP on
    ''' one point does not set prevP on the other, so both sides must be assigned to keep the chain
    ''' consistent.
    ''' </summary>
    Public Property nextP() As clsHorPoint
        Get
            Return _nextP
        End Get
        Set(ByVal value As clsHorPoint)
            _nextP = value
        End Set
    End Property
    Public Property prevP() As clsHorPoint
        Get
            Return _prevP
        End Get
        Set(ByVal value As clsHorPoint)
            _prevP = value
        End Set
    End Property
End Class
End Namespace
