Namespace App.Rasters
Partial Module RasterUtilities
    ''' <summary>
    ''' Returns the cells inside a iWidth by iHeight raster that lie on the square ring at distance
    ''' iRadius around column x, row y, as absolute column and row. The cells run in one direction
    ''' around the ring: from the cell right of the centre down the right side, along the bottom,
    ''' up the left side, along the top and back down to the start. The list is empty once the ring
    ''' lies wholly outside the raster.
    ''' </summary>
    Public Function GetRadiusCells(ByVal x As Integer, ByVal y As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer, _
                                   ByVal iRadius As Integer) As List(Of DormeRia.clsXY)
        Dim ring As New List(Of DormeRia.clsXY)
        Dim r As Integer = iRadius
        Dim cx, cy As Integer
        For k As Integer = 0 To 8 * r - 1
            ' k steps round the ring starting at (x + r, y)
            If k <= r Then
                cx = x + r : cy = y + k
            ElseIf k <= 3 * r Then
                cx = x + r - (k - r) : cy = y + r
            ElseIf k <= 5 * r Then
                cx = x - r : cy = y + r - (k - 3 * r)
            ElseIf k <= 7 * r Then
                cx = x - r + (k - 5 * r) : cy = y - r
            Else
                cx = x + r : cy = y - r + (k - 7 * r)
            End If
            If cx >= 0 And cx < iWidth And cy >= 0 And cy < iHeight Then ring.Add(New DormeRia.clsXY(cx, cy))
        Next
        Return ring
    End Function
End Module
End Namespace
