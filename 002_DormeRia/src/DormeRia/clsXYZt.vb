Namespace DormeRia
''' <summary>
''' A raster cell (column x, row y) with a value z and a second value t. For weighted sources z is
''' the source value and t its weight or cost (0 and Single.MaxValue mean no spread); along a line
''' of sight z is the distance from the observer and t the half extent of the cell.
''' </summary>
Public Class clsXYZt
    Inherits clsXYZ

    ''' <summary>
    ''' create a new cell from its column, row, value and second value
    ''' </summary>
    Public Sub New(ByVal x As Integer, ByVal y As Integer, ByVal z As Single, ByVal t As Single)
        MyBase.New(x, y, z)
        Me.t = t
    End Sub

    ''' <summary>
    ''' get or set the second value (weight, cost or half extent)
    ''' </summary>
    Public Property t As Single

End Class
End Namespace
