Namespace DormeRia
''' <summary>
''' A plain pair of integer cell indices or cell offsets (column x, row y), for example one entry
''' of the kernel offsets that RasterUtilities.ETR_GetKernel builds.
''' </summary>
Public Class clsXY

    ''' <summary>
    ''' create a new cell pair from column x and row y
    ''' </summary>
    Public Sub New(ByVal x As Integer, ByVal y As Integer)
        Me.x = x
        Me.y = y
    End Sub

    ''' <summary>
    ''' get or set the column (index or offset)
    ''' </summary>
    Public Property x As Integer

    ''' <summary>
    ''' get or set the row (index or offset)
    ''' </summary>
    Public Property y As Integer

End Class
End Namespace
