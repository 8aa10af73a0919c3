' Plain data holders that pair two integer indices with a distance, plus a variant that also
' carries an integer weight. Neither class validates or computes anything; the distance is
' whatever the caller supplies.
Namespace DormeRia
Public Class clsDist
    Protected _i1 As Integer
    Protected _i2 As Integer
    Protected _distance As Double
    ''' <summary>
    ''' The default instance refers to index 0 twice, with distance 0.
    ''' </summary>
    Public Sub New()
        _i1 = 0
        _i2 = 0
        _distance = 0
    End Sub
    ''' <summary>
    ''' Index order is kept as passed; nothing checks that i1 and i2 differ or are in range.
    ''' </summary>
    Public Sub New(ByVal i1 As Integer, ByVal i2 As Integer, ByVal Dist As Double)
        _i1 = i1
        _i2 = i2
        _distance = Dist
    End Sub
    Public Property FirstIndex() As Integer
        Get
            Return _i1
        End Get
        Set(ByVal value As Integer)
            _i1 = value
        End Set
    End Property
    Public Property SecondIndex() As Integer
        Get
            Return _i2
        End Get
        Set(ByVal value As Integer)
            _i2 = value
        End Set
    End Property
    Public Property distance() As Double
        Get
            Return _distance
        End Get
        Set(ByVal value As Double)
            _distance = value
        End Set
    End Property
End Class
''' <summary>
''' Same as clsDist with an extra integer weight.
''' </summary>
Public Class clsDistW
    Protected _i1 As Integer
    Protected _i2 As Integer
    Protected _weight As Integer
    Protected _distance As Double
    ''' <summary>
    ''' The weight starts at 1, while the indices and the distance start at 0.
    ''' </summary>
    Public Sub New()
        _i1 = 0
        _i2 = 0
        _weight = 1
        _distance = 0
    End Sub
    ''' <summary>
    ''' The weight is taken as given, so 0 or negative values are accepted.
    ''' </summary>
    Public Sub New(ByVal i1 As Integer, ByVal i2 As Integer, ByVal weight As Integer, ByVal Dist As Double)
        _i1 = i1
        _i2 = i2
        _weight = weight
        _distance = Dist
    End Sub
    Public Property FirstIndex() As Integer
        Get
            Return _i1
        End Get
        Set(ByVal value As Integer)
            _i1 = value
        End Set
    End Property
    Public Property SecondIndex() As Integer
        Get
            Return _i2
        End Get
        Set(ByVal value As Integer)
            _i2 = value
        End Set
    End Property
    Public Property weight() As Integer
        Get
            Return _weight
        End Get
        Set(ByVal value As Integer)
            _weight = value
        End Set
    End Property
    Public Property distance() As Double
        Get
            Return _distance
        End Get
        Set(ByVal value As Double)
            _distance = value
        End Set
    End Property
End Class
End Namespace
