' Mutable record of integer x and y coordinates with a single-precision weight and alpha and an
' integer tag, all set through the constructor and exposed as read/write properties.
Namespace DormeRia
Public Class clsXYcon
    Protected _x As Integer
    Protected _y As Integer
    ''' <summary>
    ''' Backs Weight, which the constructor takes as d, its third argument.
    ''' </summary>
    Protected _d As Single
    ''' <summary>
    ''' Backs Alpha, the fourth constructor argument a; _t backs Tag, the fifth.
    ''' </summary>
    Protected _a As Single
    Protected _t As Integer

    Sub New(ByVal x As Integer, ByVal y As Integer, ByVal d As Single, ByVal a As Single, ByVal t As Integer)
        _x = x
        _y = y
        _d = d
        _a = a
        _t = t
    End Sub

    Public Property x() As Integer
        Get
            Return _x
        End Get
        Set(ByVal value As Integer)
            _x = value
        End Set
    End Property

    Public Property y() As Integer
        Get
            Return _y
        End Get
        Set(ByVal value As Integer)
            _y = value
        End Set
    End Property

    Public Property Weight() As Single
        Get
            Return _d
        End Get
        Set(ByVal value As Single)
            _d = value
        End Set
    End Property

    Public Property Alpha() As Single
        Get
            Return _a
        End Get
        Set(ByVal value As Single)
            _a = value
        End Set
    End Property

    Public Property Tag() As Integer
        Get
            Return _t
        End Get
        Set(ByVal value As Integer)
            _t = value
        End Set
    End Property
End Class
End Namespace
