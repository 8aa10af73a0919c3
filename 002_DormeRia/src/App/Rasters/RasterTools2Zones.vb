Namespace App.Rasters
Partial Module RasterTools2
    ''' <summary>
    ''' Column names of the raster attribute table that ETR_DefineRegions writes for the zones.
    ''' </summary>
    Private Const sAreaField As String = "AREA"
    Private Const sVolField As String = "VOLUME"

    ''' <summary>
    ''' Scan-line step of ETR_FloodZonesInteger: from column x of row y it sets every cell to the
    ''' left and right that holds iValue to iZone, and returns the filled run of columns. Returns
    ''' Nothing when cell (x, y) does not hold iValue. maskGrid is indexed (column, row).
    ''' </summary>
    Function setRange(ByRef maskGrid(,) As Short, ByVal x As Integer, ByVal y As Integer, ByVal iZone As Short, _
                      ByVal iValue As Integer) As DormeRia.clsRange
        If maskGrid(x, y) <> iValue Then Return Nothing
        Dim lastCol As Integer = UBound(maskGrid, 1)
        Dim x1 As Integer = x
        Dim x2 As Integer = x
        Do While x1 > 0 AndAlso maskGrid(x1 - 1, y) = iValue
            x1 -= 1
        Loop
        Do While x2 < lastCol AndAlso maskGrid(x2 + 1, y) = iValue
            x2 += 1
        Loop
        For c As Integer = x1 To x2
            maskGrid(c, y) = iZone
        Next
        Return New DormeRia.clsRange(y, x1, x2)
    End Function
End Module
End Namespace
