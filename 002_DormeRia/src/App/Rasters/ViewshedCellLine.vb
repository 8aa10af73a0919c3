Namespace App.Rasters
Partial Module ViewshedTools
    ''' <summary>
    ''' Returns the cells a straight line crosses from the observer cell (x0, y0) to (x1, y1),
    ''' stepping one cell along the longer axis each time (Bresenham). Element 1 is the observer
    ''' cell, as the sweeps count from 1 (element 0 stays empty). Each cell carries z, its distance
    ''' from the observer in map units, and t, half the length of the line inside one cell
    ''' (dCellSize / 2 along an axis, longer on a diagonal).
    ''' </summary>
    Public Function ETG_DrawCellLine(ByVal x0 As Integer, ByVal y0 As Integer, ByVal x1 As Integer, ByVal y1 As Integer, _
                                     ByVal dCellSize As Double) As DormeRia.clsXYZt()
        Dim dx As Integer = Math.Abs(x1 - x0)
        Dim dy As Integer = Math.Abs(y1 - y0)
        Dim sx As Integer = If(x1 >= x0, 1, -1)
        Dim sy As Integer = If(y1 >= y0, 1, -1)
        Dim nSteps As Integer = Math.Max(dx, dy)
        Dim dHalf As Single = CSng(dCellSize / 2)
        If nSteps > 0 Then dHalf = CSng(dCellSize / 2 * Math.Sqrt(dx * dx + dy * dy) / nSteps)
        Dim cells(nSteps + 1) As DormeRia.clsXYZt
        Dim x As Integer = x0
        Dim y As Integer = y0
        Dim iErr As Integer = dx - dy
        For i As Integer = 0 To nSteps
            Dim ox As Integer = x - x0
            Dim oy As Integer = y - y0
            cells(i + 1) = New DormeRia.clsXYZt(x, y, CSng(Math.Sqrt(ox * ox + oy * oy) * dCellSize), dHalf)
            Dim e2 As Integer = 2 * iErr
            If e2 > -dy Then
                iErr -= dy
                x += sx
            End If
            If e2 < dx Then
                iErr += dx
                y += sy
            End If
        Next
        Return cells
    End Function
End Module
End Namespace
