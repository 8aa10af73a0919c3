Namespace DormeRia
''' <summary>
''' A raster cell with a value: x and y are the column and row in the target raster's grid (read
''' as x + y * width), z is the value burned into it (value field, allocation value or observer
''' offset). clsRaster.RasterizePoints writes an array of them into a band.
''' </summary>
Public Class clsXYZ

    ''' <summary>
    ''' create a new cell from its column, row and value
    ''' </summary>
    Public Sub New(ByVal x As Integer, ByVal y As Integer, ByVal z As Single)
        Me.x = x
        Me.y = y
        Me.z = z
    End Sub

    ''' <summary>
    ''' get or set the column of the cell
    ''' </summary>
    Public Property x As Integer

    ''' <summary>
    ''' get or set the row of the cell
    ''' </summary>
    Public Property y As Integer

    ''' <summary>
    ''' get or set the cell value
    ''' </summary>
    Public Property z As Single

End Class
End Namespace
