Namespace DormeRia
'/// <summary>
'/// Class that stores rasterized polygons, which were initially created by OGR and stores the resulting polygon ranges.
'/// This class is an adapted version of the clsPolyReadRange class from SurRas
'/// </summary>
Public Class clsRange

    ''' <summary>
    ''' All three values are Integer, so a span is a whole-number row with a first and last x. The
    ''' constructor does not check that x1 is at most x2, and the properties can change any value
    ''' afterwards.
    ''' </summary>
    Protected _y As Integer
    Protected _x1 As Integer
    Protected _x2 As Integer
    
    '/// <summary>
    '/// create a new polygon range instance
    '/// </summary>
    '/// <param name="y">the y coordinate of the rasterized polygon</param>
    '/// <param name="x1">the minimum x coordinate of the rasterized polygon</param>
    '/// <param name="x2">the maximum x coordinate of the rasterized polygon</param>
    Public Sub New(ByVal y As Integer, ByVal x1 As Integer, ByVal x2 As Integer)
        Me._y = y
        Me._x1 = x1
        Me._x2 = x2
    End Sub

    ''' <summary>
    ''' get or set the y coordinate of one polygon range
    ''' </summary>
    Public Property y() As Integer
        Get
            Return Me._y
        End Get
        Set(ByVal value As Integer)
            Me._y = value
        End Set
    End Property

    ''' <summary>
    ''' get or set the minimum x coordinate of one polygon range
    ''' </summary>
    Public Property x1() As Integer
        Get
            Return Me._x1
        End Get
        Set(ByVal value As Integer)
            Me._x1 = value
        End Set
    End Property

    ''' <summary>
    ''' get or set the maximum x coordinate of one polygon range
    ''' </summary>
    Public Property x2() As Integer
        Get
            Return Me._x2
        End Get
        Set(ByVal value As Integer)
            Me._x2 = value
        End Set
    End Property

End Class
End Namespace
