Namespace App.Rasters
''' <summary>
''' Turns OGR features into cells of a raster grid. Cells are given as column x and row y of the
''' grid, with row 0 at the top (yMax), so x + y * sizeX indexes a whole-grid buffer. A vertex on
''' the right or bottom edge of the grid falls in the last column or row; anything outside the grid
''' is left out. A value field that is empty gives every feature the value 1; a value field the
''' layer does not have is logged and gives no cells.
''' </summary>
Module GeometryRasterizer

    ''' <summary>
    ''' One cell per point (each point of a multipoint counts), with z the feature's value. Returns
    ''' Nothing when the value field is missing or on an error.
    ''' </summary>
    Public Function ETR_PointsToCells(ByRef hLayer As OSGeo.OGR.Layer, ByRef grid As DormeRia.clsRaster, ByVal sValueField As String, _
                                      ByRef frmProg As DormeRia.frmRun) As clsXYZ()
        Dim cells As New List(Of clsXYZ)
        Dim iField As Integer
        Dim fValue As Single
        Dim iCol, iRow As Integer

        Try
            If Not ETR_FieldIndex(hLayer, sValueField, iField) Then Return Nothing
            For Each curFeat As OSGeo.OGR.Feature In ETR_Features(hLayer, frmProg)
                fValue = ETR_FeatureValue(curFeat, iField)
                For Each xy As Double() In ETR_GeometryVertices(curFeat.GetGeometryRef())
                    If ETR_CoordToCell(xy(0), xy(1), grid.xMin, grid.yMax, grid.cellSize, grid.sizeX, grid.sizeY, iCol, iRow) Then
                        cells.Add(New clsXYZ(iCol, iRow, fValue))
                    End If
                Next
            Next
            Return cells.ToArray()
        Catch ex As Exception
            ETR_WriteLogEntry(ex.Message & ETR_GetErrorMsgLoc(), "<.>ETR_PointsToCells", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Like ETR_PointsToCells, with z from sValueField and t from sWeightField (an empty weight
    ''' field gives t = 1). Returns Nothing when either named field is missing or on an error.
    ''' </summary>
    Public Function ETR_PointsToCellsW(ByRef hLayer As OSGeo.OGR.Layer, ByRef grid As DormeRia.clsRaster, ByVal sValueField As String, _
                                       ByVal sWeightField As String) As clsXYZt()
        Dim cells As New List(Of clsXYZt)
        Dim iField, iWeight As Integer
        Dim iCol, iRow As Integer

        Try
            If Not ETR_FieldIndex(hLayer, sValueField, iField) Then Return Nothing
            If Not ETR_FieldIndex(hLayer, sWeightField, iWeight) Then Return Nothing
            For Each curFeat As OSGeo.OGR.Feature In ETR_Features(hLayer, Nothing)
                For Each xy As Double() In ETR_GeometryVertices(curFeat.GetGeometryRef())
                    If ETR_CoordToCell(xy(0), xy(1), grid.xMin, grid.yMax, grid.cellSize, grid.sizeX, grid.sizeY, iCol, iRow) Then
                        cells.Add(New clsXYZt(iCol, iRow, ETR_FeatureValue(curFeat, iField), ETR_FeatureValue(curFeat, iWeight)))
                    End If
                Next
            Next
            Return cells.ToArray()
        Catch ex As Exception
            ETR_WriteLogEntry(ex.Message & ETR_GetErrorMsgLoc(), "<.>ETR_PointsToCellsW", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The cells each line (or part of a multiline) passes, with z the feature's value. A thin
    ''' burn steps from cell to cell along the line, diagonal steps included, so the cells are
    ''' 8-connected. A thick burn (bThick) takes every cell the line crosses; such a line has no
    ''' diagonal gaps, so a spread that moves in eight directions cannot slip through it. A cell is
    ''' given once per feature. Returns Nothing when the value field is missing or on an error.
    ''' </summary>
    Public Function ETR_PolylinesToCells(ByRef hLayer As OSGeo.OGR.Layer, ByRef grid As DormeRia.clsRaster, ByVal sValueField As String, _
                                         ByVal bThick As Boolean, ByRef frmProg As DormeRia.frmRun) As clsXYZ()
        Dim cells As New List(Of clsXYZ)
        Dim featCells As New HashSet(Of Integer)
        Dim iField As Integer
        Dim fValue As Single
        Dim sx As Integer = grid.sizeX
        Dim sy As Integer = grid.sizeY
        Dim dCell As Double = grid.cellSize

        Try
            If Not ETR_FieldIndex(hLayer, sValueField, iField) Then Return Nothing
            For Each curFeat As OSGeo.OGR.Feature In ETR_Features(hLayer, frmProg)
                fValue = ETR_FeatureValue(curFeat, iField)
                featCells.Clear()
                For Each part As List(Of Double()) In ETR_GeometryParts(curFeat.GetGeometryRef())
                    For i As Integer = 0 To part.Count - 1
                        ' Column and row as fractions: the integer part is the cell.
                        Dim fx1 As Double = ETR_EdgeIn((part(i)(0) - grid.xMin) / dCell, sx)
                        Dim fy1 As Double = ETR_EdgeIn((grid.yMax - part(i)(1)) / dCell, sy)
                        Dim fx0 As Double = fx1
                        Dim fy0 As Double = fy1
                        If i > 0 Then
                            fx0 = ETR_EdgeIn((part(i - 1)(0) - grid.xMin) / dCell, sx)
                            fy0 = ETR_EdgeIn((grid.yMax - part(i - 1)(1)) / dCell, sy)
                        End If
                        For Each xy As Integer() In ETR_SegmentCells(fx0, fy0, fx1, fy1, bThick)
                            If xy(0) >= 0 And xy(0) < sx And xy(1) >= 0 And xy(1) < sy Then
                                If featCells.Add(xy(0) + xy(1) * sx) Then
                                    cells.Add(New clsXYZ(xy(0), xy(1), fValue))
                                End If
                            End If
                        Next
                    Next
                Next
            Next
            Return cells.ToArray()
        Catch ex As Exception
            ETR_WriteLogEntry(ex.Message & ETR_GetErrorMsgLoc(), "<.>ETR_PolylinesToCells", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' One clsPolyRange per polygon feature that covers at least one cell centre, holding the
    ''' feature's value. Never Nothing: a missing value field or an error gives an empty list.
    ''' </summary>
    Public Function ETR_PolygonsToRanges(ByRef hLayer As OSGeo.OGR.Layer, ByRef grid As DormeRia.clsRaster, ByVal sValueField As String, _
                                         ByRef frmProg As DormeRia.frmRun) As List(Of DormeRia.clsPolyRange)
        Dim polys As New List(Of DormeRia.clsPolyRange)
        Dim iField As Integer
        Dim polyRange As DormeRia.clsPolyRange

        Try
            If Not ETR_FieldIndex(hLayer, sValueField, iField) Then Return polys
            For Each curFeat As OSGeo.OGR.Feature In ETR_Features(hLayer, frmProg)
                polyRange = ETR_PolygonToRanges(curFeat.GetGeometryRef(), grid, ETR_FeatureValue(curFeat, iField))
                If polyRange.lineRanges.Count > 0 Then polys.Add(polyRange)
            Next
        Catch ex As Exception
            ETR_WriteLogEntry(ex.Message & ETR_GetErrorMsgLoc(), "<.>ETR_PolygonsToRanges", False)
        End Try
        Return polys
    End Function

    ''' <summary>
    ''' The row ranges of one polygon or multipolygon on the whole grid of the raster.
    ''' </summary>
    Public Function ETR_PolygonToRanges(ByRef geom As OSGeo.OGR.Geometry, ByRef grid As DormeRia.clsRaster, ByVal fValue As Single) As DormeRia.clsPolyRange
        Return ETR_PolygonToRanges(geom, grid.getExtent(), grid.sizeX, grid.sizeY, grid.cellSize, fValue)
    End Function

    ''' <summary>
    ''' The row ranges of one polygon or multipolygon on a window of iCols by iRows cells whose top
    ''' left corner is (extent.xMin, extent.yMax). A cell belongs to the polygon when its centre
    ''' does (even-odd rule over all rings, so holes stay out). Each range is clsRange(row, first
    ''' column, last column), clipped to the window.
    ''' </summary>
    Public Function ETR_PolygonToRanges(ByRef geom As OSGeo.OGR.Geometry, ByRef extent As DormeRia.clsExtent, ByVal iCols As Integer, _
                                        ByVal iRows As Integer, ByVal dCellSize As Double, ByVal fValue As Single) As DormeRia.clsPolyRange
        Dim ranges As New List(Of DormeRia.clsRange)
        Dim rings As List(Of List(Of Double())) = ETR_GeometryParts(geom)
        Dim crossings As New List(Of Double)
        Dim yMinP As Double = Double.MaxValue
        Dim yMaxP As Double = Double.MinValue
        Dim iFirst, iLast As Integer
        Dim yc, xa, xb As Double

        For Each ring As List(Of Double()) In rings
            For Each xy As Double() In ring
                yMinP = Math.Min(yMinP, xy(1))
                yMaxP = Math.Max(yMaxP, xy(1))
            Next
        Next
        If yMinP > yMaxP Then Return New DormeRia.clsPolyRange(fValue, ranges)
        ' Only the rows whose centres can lie inside the polygon are scanned.
        iFirst = Math.Max(0, CInt(Math.Floor((extent.yMax - yMaxP) / dCellSize - 0.5)))
        iLast = Math.Min(iRows - 1, CInt(Math.Ceiling((extent.yMax - yMinP) / dCellSize - 0.5)))
        For iRow As Integer = iFirst To iLast
            yc = extent.yMax - (iRow + 0.5) * dCellSize
            crossings.Clear()
            For Each ring As List(Of Double()) In rings
                For i As Integer = 1 To ring.Count - 1
                    Dim p0 As Double() = ring(i - 1)
                    Dim p1 As Double() = ring(i)
                    ' Half-open test, so a vertex on the centre line is counted once.
                    If (p0(1) <= yc And p1(1) > yc) Or (p1(1) <= yc And p0(1) > yc) Then
                        crossings.Add(p0(0) + (yc - p0(1)) * (p1(0) - p0(0)) / (p1(1) - p0(1)))
                    End If
                Next
            Next
            crossings.Sort()
            For i As Integer = 0 To crossings.Count - 2 Step 2
                xa = (crossings(i) - extent.xMin) / dCellSize - 0.5
                xb = (crossings(i + 1) - extent.xMin) / dCellSize - 0.5
                ' Columns whose centre lies in [xa, xb).
                Dim c1 As Integer = Math.Max(0, CInt(Math.Ceiling(xa)))
                Dim c2 As Integer = Math.Min(iCols - 1, CInt(Math.Ceiling(xb)) - 1)
                If c1 <= c2 Then ranges.Add(New DormeRia.clsRange(iRow, c1, c2))
            Next
        Next
        Return New DormeRia.clsPolyRange(fValue, ranges)
    End Function

    ''' <summary>
    ''' Seed cells halfway between contours, for contour-to-raster. allocRaster holds, for each
    ''' cell, the value of the nearest contour; dirRaster holds nodata on the contour cells. Every
    ''' cell off the contours that has a neighbour (left, right, above or below) of another
    ''' allocation lies on the border between two contours' zones; it is returned with z the mean
    ''' of the two values. Returns Nothing on an error.
    ''' </summary>
    Public Function ETR_IMC(ByRef allocRaster As DormeRia.clsRaster, ByRef dirRaster As DormeRia.clsRaster, ByRef frmProg As DormeRia.frmRun) As clsXYZ()
        Dim sx As Integer = allocRaster.sizeX
        Dim sy As Integer = allocRaster.sizeY
        Dim allocData(0) As Single
        Dim dirData(0) As Short
        Dim aNoData As Single = CSng(allocRaster.bandList(0).noDataValue)
        Dim dNoData As Short = CShort(dirRaster.bandList(0).noDataValue)
        Dim cells As New List(Of clsXYZ)
        Dim nx() As Integer = {1, 0, -1, 0}
        Dim ny() As Integer = {0, 1, 0, -1}
        Dim bResult As Boolean

        Try
            bResult = ETR_RedimSingle(allocData, sx, sy)
            If bResult Then bResult = ETR_RedimShort(dirData, sx, sy)
            If bResult Then bResult = allocRaster.readBlock(0, 0, sx, sy, allocData)
            If bResult Then bResult = dirRaster.readBlock(0, 0, sx, sy, dirData)
            If Not bResult Then Return Nothing
            For y As Integer = 0 To sy - 1
                If Not frmProg Is Nothing Then
                    frmProg.updateProgress("", CStr(y * 100 \ sy) & "%", y * 100 \ sy)
                End If
                For x As Integer = 0 To sx - 1
                    Dim a As Single = allocData(x + y * sx)
                    If dirData(x + y * sx) <> dNoData And a <> aNoData Then
                        For k As Integer = 0 To 3
                            Dim px As Integer = x + nx(k)
                            Dim py As Integer = y + ny(k)
                            If px >= 0 And px < sx And py >= 0 And py < sy Then
                                Dim b As Single = allocData(px + py * sx)
                                If b <> aNoData And b <> a Then
                                    cells.Add(New clsXYZ(x, y, (a + b) / 2.0F))
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            Return cells.ToArray()
        Catch ex As Exception
            ETR_WriteLogEntry(ex.Message & ETR_GetErrorMsgLoc(), "<.>ETR_IMC", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Index of sField in the layer, -1 for an empty name. False (and a log line) when the layer
    ''' has no such field.
    ''' </summary>
    Private Function ETR_FieldIndex(ByRef hLayer As OSGeo.OGR.Layer, ByVal sField As String, ByRef iField As Integer) As Boolean
        iField = -1
        If String.IsNullOrEmpty(sField) Then Return True
        iField = hLayer.GetLayerDefn().GetFieldIndex(sField)
        If iField < 0 Then
            ETR_WriteLogEntry("Field not found: " & sField & ETR_GetErrorMsgLoc(), "<.>GeometryRasterizer", False)
            Return False
        End If
        Return True
    End Function

    Private Function ETR_FeatureValue(ByRef curFeat As OSGeo.OGR.Feature, ByVal iField As Integer) As Single
        If iField < 0 Then Return 1.0F
        Return CSng(curFeat.GetFieldAsDouble(iField))
    End Function

    ''' <summary>
    ''' Column and row of the cell that holds (x, y); False when it is outside the grid. The right
    ''' and bottom edges belong to the last column and row.
    ''' </summary>
    Friend Function ETR_CoordToCell(ByVal x As Double, ByVal y As Double, ByVal xMin As Double, ByVal yMax As Double, ByVal dCell As Double, _
                                    ByVal sx As Integer, ByVal sy As Integer, ByRef iCol As Integer, ByRef iRow As Integer) As Boolean
        Dim fx As Double = (x - xMin) / dCell
        Dim fy As Double = (yMax - y) / dCell
        If fx < 0 Or fy < 0 Or fx > sx Or fy > sy Then Return False
        iCol = Math.Min(CInt(Math.Floor(fx)), sx - 1)
        iRow = Math.Min(CInt(Math.Floor(fy)), sy - 1)
        Return True
    End Function

    ''' <summary>
    ''' A fractional column or row exactly on the far edge (n) is moved just inside the last cell.
    ''' </summary>
    Private Function ETR_EdgeIn(ByVal f As Double, ByVal n As Integer) As Double
        If f = n Then Return n - 0.000001
        Return f
    End Function

    ''' <summary>
    ''' Every vertex of a geometry, collections included, as {x, y, z}.
    ''' </summary>
    Friend Function ETR_GeometryVertices(ByVal geom As OSGeo.OGR.Geometry) As List(Of Double())
        Dim verts As New List(Of Double())
        For Each part As List(Of Double()) In ETR_GeometryParts(geom)
            verts.AddRange(part)
        Next
        Return verts
    End Function

    ''' <summary>
    ''' The vertex lists of a geometry: one per point, line or ring, in order.
    ''' </summary>
    Private Function ETR_GeometryParts(ByVal geom As OSGeo.OGR.Geometry) As List(Of List(Of Double()))
        Dim parts As New List(Of List(Of Double()))
        If geom Is Nothing Then Return parts
        Dim nSub As Integer = geom.GetGeometryCount()
        If nSub > 0 Then
            For i As Integer = 0 To nSub - 1
                parts.AddRange(ETR_GeometryParts(geom.GetGeometryRef(i)))
            Next
        Else
            Dim part As New List(Of Double())
            For i As Integer = 0 To geom.GetPointCount() - 1
                Dim xyz(2) As Double
                geom.GetPoint(i, xyz)
                part.Add(xyz)
            Next
            If part.Count > 0 Then parts.Add(part)
        End If
        Return parts
    End Function

    ''' <summary>
    ''' Cells from (fx0, fy0) to (fx1, fy1), given in fractional columns and rows. Thick: every
    ''' cell the segment crosses, walked edge by edge. Thin: the cells of a step line between the
    ''' two end cells, one cell per step along the longer axis.
    ''' </summary>
    Private Function ETR_SegmentCells(ByVal fx0 As Double, ByVal fy0 As Double, ByVal fx1 As Double, ByVal fy1 As Double, _
                                      ByVal bThick As Boolean) As List(Of Integer())
        Dim result As New List(Of Integer())
        Dim c0 As Integer = CInt(Math.Floor(fx0))
        Dim r0 As Integer = CInt(Math.Floor(fy0))
        Dim c1 As Integer = CInt(Math.Floor(fx1))
        Dim r1 As Integer = CInt(Math.Floor(fy1))
        If Not bThick Then
            Dim n As Integer = Math.Max(Math.Abs(c1 - c0), Math.Abs(r1 - r0))
            For k As Integer = 0 To n
                If n = 0 Then
                    result.Add(New Integer() {c0, r0})
                Else
                    result.Add(New Integer() {c0 + CInt(Math.Round((c1 - c0) * k / n)), r0 + CInt(Math.Round((r1 - r0) * k / n))})
                End If
            Next
            Return result
        End If
        Dim dx As Double = fx1 - fx0
        Dim dy As Double = fy1 - fy0
        Dim stepX As Integer = Math.Sign(dx)
        Dim stepY As Integer = Math.Sign(dy)
        ' Parameter t (0 to 1 along the segment) at the next column and row border, and its step.
        Dim tMaxX As Double = Double.MaxValue
        Dim tMaxY As Double = Double.MaxValue
        Dim tDeltaX As Double = Double.MaxValue
        Dim tDeltaY As Double = Double.MaxValue
        If stepX <> 0 Then
            tDeltaX = Math.Abs(1 / dx)
            tMaxX = If(stepX > 0, (c0 + 1 - fx0), (fx0 - c0)) * tDeltaX
        End If
        If stepY <> 0 Then
            tDeltaY = Math.Abs(1 / dy)
            tMaxY = If(stepY > 0, (r0 + 1 - fy0), (fy0 - r0)) * tDeltaY
        End If
        Dim c As Integer = c0
        Dim r As Integer = r0
        result.Add(New Integer() {c, r})
        Do While c <> c1 Or r <> r1
            If tMaxX < tMaxY Then
                c += stepX
                tMaxX += tDeltaX
            Else
                r += stepY
                tMaxY += tDeltaY
            End If
            If Math.Abs(c - c0) > Math.Abs(c1 - c0) Or Math.Abs(r - r0) > Math.Abs(r1 - r0) Then Exit Do
            result.Add(New Integer() {c, r})
        Loop
        Return result
    End Function

    ''' <summary>
    ''' The layer's features from the start, each disposed when the caller moves on to the next.
    ''' With frmProg given, the progress bar shows the share of features done.
    ''' </summary>
    Private Iterator Function ETR_Features(ByVal hLayer As OSGeo.OGR.Layer, ByVal frmProg As DormeRia.frmRun) As IEnumerable(Of OSGeo.OGR.Feature)
        Dim lFCount As Long = 0
        Dim numFeatures As Long = 0
        Dim iLastProg As Integer = 0
        If frmProg IsNot Nothing Then numFeatures = hLayer.GetFeatureCount(0)
        hLayer.ResetReading()
        Dim curFeat As OSGeo.OGR.Feature = hLayer.GetNextFeature()
        Do Until curFeat Is Nothing
            ETR_ShowFeatureProgress(frmProg, lFCount, numFeatures, iLastProg)
            Yield curFeat
            curFeat.Dispose()
            curFeat = hLayer.GetNextFeature()
            lFCount += 1
        Loop
    End Function

    ''' <summary>
    ''' Moves the progress bar to the share of features done, in whole percent.
    ''' </summary>
    Private Sub ETR_ShowFeatureProgress(ByRef frmProg As DormeRia.frmRun, ByVal lFCount As Long, ByVal numFeatures As Long, ByRef iLastProg As Integer)
        If frmProg Is Nothing Or numFeatures <= 0 Then Exit Sub
        Dim iProg As Integer = CInt(lFCount * 100 \ numFeatures)
        If iProg > iLastProg Then
            iLastProg = iProg
            frmProg.updateProgress("", iProg.ToString & "%", iProg)
        End If
    End Sub

End Module
End Namespace
