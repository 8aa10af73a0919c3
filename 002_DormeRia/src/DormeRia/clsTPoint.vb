Namespace DormeRia
'/// <summary>
'/// Class that does handle one individual point that is used to store temporally the results of the line to point conversion 
'/// </summary>
'/// <remarks></remarks>
Public Class clsTPoint

    ''' <summary>
    ''' x and y keep Double precision for coordinates, while z is held as Single, the same 32-bit
    ''' width as a Float32 raster value. Assigning a Double z narrows it to Single precision.
    ''' </summary>
    Protected _x As Double
    Protected _y As Double
    Protected _z As Single

    ''' <summary>
    ''' create a new point class instance
    ''' </summary>
    ''' <param name="xCoor">the x coordinate</param>
    ''' <param name="yCoor">the y coordinate</param>
    ''' <param name="zCoor">the z coordinate</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal xCoor As Double, ByVal yCoor As Double, ByVal zCoor As Single)

        Me._x = xCoor
        Me._y = yCoor
        Me._z = zCoor

    End Sub

    ''' <summary>
    ''' get or set the x coordinate
    ''' </summary>
    Public Property x() As Double
        Get
            Return Me._x
        End Get
        Set(ByVal value As Double)
            Me._x = value
        End Set
    End Property

    ''' <summary>
    ''' get or set the y coordinate
    ''' </summary>
    Public Property y() As Double
        Get
            Return Me._y
        End Get
        Set(ByVal value As Double)
            Me._y = value
        End Set
    End Property

    ''' <summary>
    ''' get or set the z coordinate
    ''' </summary>
    Public Property z() As Single
        Get
            Return Me._z
        End Get
        Set(ByVal value As Single)
            Me._z = value
        End Set
    End Property

End Class
End Namespace
