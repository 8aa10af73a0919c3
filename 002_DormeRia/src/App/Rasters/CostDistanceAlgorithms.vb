' Computes accumulated-cost distance and cost allocation rasters from a vector source layer over a
' cost raster. Each public entry point first tries to hold whole rasters in memory. It converts
' the layer's points, lines or polygons to cells and hands them to ETR_CostDistance to place
' starting values. It then runs a repeated four-direction relaxation sweep (ETR_CostDistanceR or
' ETR_CostAllocR) and writes the grid back. If a full-size buffer cannot be allocated or read, it
' jumps to a fallback that seeds through the raster overloads and runs the same sweep band by band
' on disk (ETR_CostDistanceRInc or ETR_CostAllocRInc). Every sweep shares the module-level
' neighbour tables and repeats until a whole round of four passes changes no cell.
Imports System.Math
Imports OSGeo.GDAL
Imports OSGeo.OGR
Imports DormeRia

Namespace App.Rasters
Partial Module CostDistanceAlgorithms
    ''' <summary>
    ''' Offsets added to x (the column) when stepping to a neighbour. Paired with col they walk the
    ''' eight neighbours in a ring: index 0 is x+1, 2 is the next row (y+1, below), 4 is x-1, 6 is
    ''' the previous row (above), and the odd indices are the diagonals between them. Entries 8 and
    ''' 9 repeat 0 and 1, so a pass can take four consecutive indices 6 to 9 without wrapping round.
    ''' </summary>
    Dim row() As Integer = {1, 1, 0, -1, -1, -1, 0, 1, 1, 1}
    ''' <summary>
    ''' Offsets added to y (the row) for the same ring. For example, index 3 pairs row -1 with col
    ''' 1, giving the diagonal one column left and one row down; index 5 pairs -1 with -1, the
    ''' diagonal up and to the left.
    ''' </summary>
    Dim col() As Integer = {0, 1, 1, 1, 0, -1, -1, -1, 0, 1}
    ''' <summary>
    ''' Length of a diagonal step in cell units, computed once for the diag table.
    ''' </summary>
    Dim sqrt2 As Double = Sqrt(2)
    ''' <summary>
    ''' Step-length multiplier per ring index: 1.0 for the even, orthogonal entries and sqrt2 for
    ''' the odd, diagonal ones. It must stay aligned with row and col, including the repeated
    ''' entries 8 and 9.
    ''' </summary>
    Dim diag() As Double = {1.0, sqrt2, 1.0, sqrt2, 1.0, sqrt2, 1.0, sqrt2, 1.0, sqrt2}

    ''' <summary>
    ''' Builds a cost-distance raster for the features of inLayer into outRaster, taking per-cell
    ''' costs from costRaster and not letting spread continue from cells at or beyond dMaxCost. It
    ''' first tries the in-memory path and falls back to the block-based path at cont. Returns the
    ''' success of the sweep and write; any exception is logged and gives False.
    ''' </summary>
    Public Function ETR_CostDistanceRaster(ByRef inLayer As clsLayer, ByRef outRaster As clsRaster, ByRef costRaster As clsRaster, _
        ByVal dMaxCost As Double, ByRef frmProg As frmRun) As Boolean
        Try
            ' The output raster sets the grid size. The cost raster is read with the same width
            ' and height, so both rasters are expected to share dimensions.
            Dim iWidth As Integer = outRaster.sizeX
            Dim iHeight As Integer = outRaster.sizeY
            ' These markers let the sweep tell unreached cells (noDataOut) from impassable ones
            ' (noDataCost).
            Dim noDataOut As Double = outRaster.bandList(0).noDataValue
            Dim noDataCost As Double = costRaster.bandList(0).noDataValue
            Dim eType As wkbGeometryType = inLayer.geometryType

            ' Cell size turns unit step lengths into ground distance in the step-cost formula.
            Dim dCell As Double = outRaster.cellSize
            Dim flgResult As Boolean

            ' One-element starting buffers. ETR_RedimSingle sizes them to the full grid, and the
            ' cont path shrinks them back again.
            Dim grid(0) As Single
            Dim grid2(0) As Single

            ' Allocation and the two full reads are chained so that the first failure leaves
            ' flgResult False. grid2 receives the costs and grid the current output values, which
            ' form the starting distances for the sweep.
            flgResult = ETR_RedimSingle(grid, iWidth, iHeight)
            If flgResult = True Then flgResult = ETR_RedimSingle(grid2, iWidth, iHeight)
            If flgResult = True Then
                flgResult = costRaster.readBlock(0, 0, iWidth, iHeight, grid2)
                If flgResult = True Then flgResult = outRaster.readBlock(0, 0, iWidth, iHeight, grid)
            End If

            ' Any failure to allocate or read the whole grid switches to the block-based path
            ' instead of returning, so rasters too large for memory are still processed.
            If flgResult = False Then GoTo cont

            ' Plain and 2.5D variants share each branch. The geometry type picks the converter
            ' that turns features into raster cells for the seeding call.
            If eType = wkbGeometryType.wkbPoint Or eType = wkbGeometryType.wkbPoint25D Then
                Dim arrPts() As clsXYZ = ETR_PointsToCells(inLayer.hLayer, outRaster, inLayer.valueField, frmProg)
                If Not arrPts Is Nothing Then
                    If arrPts.Length > 0 Then
                        ' The in-memory overload of ETR_CostDistance gets the source cells with
                        ' the distance and cost grids. Nothing is passed where the allocation
                        ' routine passes its integer grid. The sweep that follows spreads only
                        ' from cells holding a non-nodata value below dMaxCost.
                        flgResult = ETR_CostDistance(arrPts, grid, Nothing, grid2, iWidth, noDataCost)
                    End If
                End If
            ElseIf eType = wkbGeometryType.wkbLineString Or eType = wkbGeometryType.wkbLineString25D Then
                ' Polylines are converted to a cell array against the same output grid and seed
                ' through the same overload as points.
                Dim arrLinesXYZ() As clsXYZ = ETR_PolylinesToCells(inLayer.hLayer, outRaster, inLayer.valueField, False, frmProg)
                If Not arrLinesXYZ Is Nothing Then
                    If arrLinesXYZ.Length > 0 Then
                        flgResult = ETR_CostDistance(arrLinesXYZ, grid, Nothing, grid2, iWidth, noDataCost)
                    End If
                End If
            ElseIf eType = wkbGeometryType.wkbPolygon Or eType = wkbGeometryType.wkbPolygon25D Then
                ' Polygons come back as a list of clsPolyRange rather than a cell array and are
                ' passed with an extra True argument. An empty list skips seeding.
                Dim arrRanges As List(Of clsPolyRange) = ETR_PolygonsToRanges(inLayer.hLayer, outRaster, inLayer.valueField, frmProg)
                If arrRanges.Count > 0 Then
                    flgResult = ETR_CostDistance(arrRanges, grid, Nothing, grid2, iWidth, noDataCost, True)
                End If

            End If

            ' The sweep runs even when no geometry branch matched or seeding was skipped. Its
            ' result replaces flgResult, so the return value reflects only the sweep and the final
            ' write.
            flgResult = ETR_CostDistanceR(grid, grid2, noDataOut, noDataCost, iWidth, iHeight, dCell, dMaxCost, frmProg)
            If flgResult = True Then
                ' The cost buffer is no longer needed. Dropping its reference before the write
                ' lets it be collected, which lowers peak memory.
                grid2 = Nothing
                flgResult = outRaster.WriteFloatBlock(grid)
            End If
            Return flgResult
' Fallback for when the full grids could not be held. Both buffers are replaced with one-element
' arrays so that any large allocation can be reclaimed; then seeding and the sweep work directly
' on the rasters.
cont:
            grid = New Single() {0}
            grid2 = New Single() {0}
            If eType = wkbGeometryType.wkbPoint Or eType = wkbGeometryType.wkbPoint25D Then
                Dim arrPts() As clsXYZ = ETR_PointsToCells(inLayer.hLayer, outRaster, inLayer.valueField, frmProg)
                If Not arrPts Is Nothing Then
                    ' Here ETR_CostDistance receives the rasters themselves instead of arrays. The
                    ' guard Not 0 >= Length skips empty cell lists, the same as Length > 0 on the
                    ' in-memory path.
                    If Not 0 >= arrPts.Length Then flgResult = ETR_CostDistance(arrPts, outRaster, Nothing, costRaster)
                End If
            ElseIf eType = wkbGeometryType.wkbLineString Or eType = wkbGeometryType.wkbLineString25D Then
                Dim arrLinesXYZ() As clsXYZ = ETR_PolylinesToCells(inLayer.hLayer, outRaster, inLayer.valueField, False, frmProg)
                If Not arrLinesXYZ Is Nothing Then
                    If Not 0 >= arrLinesXYZ.Length Then flgResult = ETR_CostDistance(arrLinesXYZ, outRaster, Nothing, costRaster)
                End If
            ElseIf eType = wkbGeometryType.wkbPolygon Or eType = wkbGeometryType.wkbPolygon25D Then
                Dim arrRanges As List(Of clsPolyRange) = ETR_PolygonsToRanges(inLayer.hLayer, outRaster, inLayer.valueField, frmProg)
                If Not 0 >= arrRanges.Count Then flgResult = ETR_CostDistance(arrRanges, outRaster, Nothing, costRaster)
            End If

            ' Band-wise sweep over outRaster and costRaster. Its result is what the fallback
            ' returns; the two returns below give the same value.
            flgResult = ETR_CostDistanceRInc(outRaster, costRaster, dMaxCost, frmProg)
            If flgResult = True Then Return True
            Return flgResult
        Catch ex As Exception
            ' The message gets a location suffix and is logged with a tag naming this routine. The
            ' caller only sees False.
            Dim sErrMsg As String = ex.Message & ETR_GetErrorMsgLoc()
            Dim sErrSug As String = "<.>ETR_CostDistance"
            Dim flgResult2 As Boolean = ETR_WriteLogEntry(sErrMsg, sErrSug, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Relaxes accumulated cost over the whole in-memory grid in place. gridDistance holds current
    ''' distances, with dNodata for unreached cells; gridCost holds per-cell costs, with dNodataCost
    ''' for barriers. Each round runs four scans in different directions, and each scan pushes a
    ''' cell's value to the four neighbours it visits later. A cheap path can therefore advance many
    ''' cells within a single scan. Rounds repeat until one changes nothing; the method then returns
    ''' True, or False after logging an exception.
    ''' </summary>
    Public Function ETR_CostDistanceR(ByRef gridDistance() As Single, ByRef gridCost() As Single, _
            ByVal dNodata As Double, ByVal dNodataCost As Double, ByVal iWidth As Integer, ByVal iHeight As Integer, _
            ByVal dCellSize As Double, ByVal dMaxCost As Double, ByRef frmProg As frmRun) As Boolean

        Try
            If Not frmProg Is Nothing Then
                ' DoEvents lets the progress form paint before the long loop blocks the UI thread.
                frmProg.initStep("Process", "", 0, 10, 1)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If

            ' Set by any improvement during a round. A round that finishes without one ends the
            ' loop.
            Dim flgChange As Boolean = False
            Dim pos As Integer = 0

            Do
                flgChange = False
                pos += 1
                If Not frmProg Is Nothing Then
                    ' pos grows by one per pass, so prog cycles through 1 to 10: pos 1 gives 2,
                    ' pos 9 gives 10, and pos 10 wraps to 1. The bar shows activity, not how close
                    ' the sweep is to converging.
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If

                ' First pass: rows top to bottom, each row left to right. Indices 0 to 3 are x+1,
                ' below-right, below and below-left, all of which this scan reaches later. An
                ' improvement made here is therefore spread again within the same pass.
                For y As Integer = 0 To iHeight - 1
                    For x As Integer = 0 To iWidth - 1
                        ' Row-major offset into the flat arrays; for example, x 3 and y 2 in a
                        ' 10-wide grid give 23.
                        Dim index As Integer = x + y * iWidth
                        Dim posX As Integer
                        Dim posY As Integer

                        Dim minVal As Single = gridDistance(index)
                        ' Both tests are needed. Cells at or above dMaxCost never spread, and the
                        ' nodata test excludes unreached cells whose marker may itself lie below
                        ' dMaxCost.
                        If minVal < dMaxCost Then

                            If Not minVal = dNodata Then
                                ' Cost of the spreading cell. The step cost averages it with the
                                ' neighbour's cost, so each cell contributes half its cost to
                                ' every step it takes part in.
                                Dim cCell As Single = gridCost(index)
                                For i As Integer = 0 To 3
                                    posX = x + row(i)
                                    posY = y + col(i)
                                    ' Neighbours outside the grid are skipped, so edge and corner
                                    ' cells simply have fewer candidates.
                                    If posX >= 0 And posX <= iWidth - 1 Then
                                        If posY >= 0 And posY <= iHeight - 1 Then
                                            Dim j As Integer = posX + posY * iWidth
                                            Dim cCell2 As Single = gridCost(j)
                                            ' Neighbours with the cost nodata value act as
                                            ' barriers. They never receive a distance, so paths
                                            ' cannot pass through them.
                                            If Not cCell2 = dNodataCost Then
                                                ' Step cost is the mean of the two cell costs times
                                                ' the move length. With minVal 10, costs 2 and 4 and
                                                ' cell size 30, an orthogonal step gives 10 + 3*1*30
                                                ' = 100 and a diagonal step 10 + 3*1.41421*30 ≈
                                                ' 137.28. The result is cast to Single to fit the
                                                ' grid.
                                                Dim cDist As Single = CType(minVal + (cCell + cCell2) / 2 * diag(i) * dCellSize, Single)
                                                ' A neighbour may receive exactly dMaxCost, but the
                                                ' minVal < dMaxCost test then stops it from
                                                ' spreading. With dMaxCost 100, the orthogonal
                                                ' result above is stored but goes no further.
                                                If cDist <= dMaxCost Then
                                                    ' An unreached neighbour takes any admissible value;
                                                    ' a reached one only a strictly smaller value. Ties
                                                    ' keep the earlier value, and stored distances only
                                                    ' ever decrease.
                                                    If gridDistance(j) = dNodata Then
                                                        gridDistance(j) = cDist
                                                        flgChange = True
                                                    Else
                                                        If cDist < gridDistance(j) Then
                                                            gridDistance(j) = cDist
                                                            flgChange = True
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                            End If
                        End If
                    Next
                Next

                ' Second pass: rows bottom to top, each row right to left. Indices 4 to 7 are x-1,
                ' above-left, above and above-right, the neighbours this reversed scan meets
                ' later.
                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' Without this reversed scan, a path heading up or left would gain only one cell
                ' per round.
                For y As Integer = iHeight - 1 To 0 Step -1
                    For x As Integer = iWidth - 1 To 0 Step -1
                        Dim index As Integer = x + y * iWidth
                        Dim posX As Integer
                        Dim posY As Integer

                        Dim minVal As Single = gridDistance(index)
                        If minVal < dMaxCost Then

                            If Not minVal = dNodata Then
                                Dim cCell As Single = gridCost(index)
                                For i As Integer = 4 To 7
                                    posX = x + row(i)
                                    posY = y + col(i)
                                    If posX >= 0 And posX <= iWidth - 1 Then
                                        If posY >= 0 And posY <= iHeight - 1 Then
                                            Dim j As Integer = posX + posY * iWidth
                                            Dim cCell2 As Single = gridCost(j)
                                            If Not cCell2 = dNodataCost Then
                                                Dim cDist As Single = CType(minVal + (cCell + cCell2) / 2 * diag(i) * dCellSize, Single)
                                                If cDist <= dMaxCost Then
                                                    If gridDistance(j) = dNodata Then
                                                        gridDistance(j) = cDist
                                                        flgChange = True
                                                    Else
                                                        If cDist < gridDistance(j) Then
                                                            gridDistance(j) = cDist
                                                            flgChange = True

                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                            End If
                        End If
                    Next
                Next

                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' Third pass: columns from the right edge leftward, each column top to bottom.
                ' Indices 2 to 5 are below, below-left, x-1 and above-left, which lie later in
                ' this column or in the next column to be scanned.
                For x As Integer = iWidth - 1 To 0 Step -1
                    For y As Integer = 0 To iHeight - 1
                        Dim index As Integer = x + y * iWidth
                        Dim posX As Integer
                        Dim posY As Integer

                        Dim minVal As Single = gridDistance(index)
                        If minVal < dMaxCost Then

                            If Not minVal = dNodata Then
                                Dim cCell As Single = gridCost(index)
                                ' The column-order passes let paths that bend against the row
                                ' scans propagate in fewer rounds.
                                For i As Integer = 2 To 5
                                    posX = x + row(i)
                                    posY = y + col(i)
                                    If posX >= 0 And posX <= iWidth - 1 Then
                                        If posY >= 0 And posY <= iHeight - 1 Then
                                            Dim j As Integer = posX + posY * iWidth
                                            Dim cCell2 As Single = gridCost(j)
                                            If Not cCell2 = dNodataCost Then
                                                Dim cDist As Single = CType(minVal + (cCell + cCell2) / 2 * diag(i) * dCellSize, Single)
                                                If cDist <= dMaxCost Then
                                                    If gridDistance(j) = dNodata Then
                                                        gridDistance(j) = cDist
                                                        flgChange = True
                                                    Else
                                                        If cDist < gridDistance(j) Then
                                                            gridDistance(j) = cDist
                                                            flgChange = True

                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                            End If
                        End If
                    Next
                Next

                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' Fourth pass: columns from the left edge rightward, each column bottom to top.
                ' Indices 6 to 9 are above, above-right, x+1 and below-right; 8 and 9 are the
                ' repeated table entries.
                For x As Integer = 0 To iWidth - 1
                    For y As Integer = iHeight - 1 To 0 Step -1
                        Dim index As Integer = x + y * iWidth
                        Dim posX As Integer
                        Dim posY As Integer

                        Dim minVal As Single = gridDistance(index)
                        If minVal < dMaxCost Then

                            If Not minVal = dNodata Then
                                Dim cCell As Single = gridCost(index)
                                For i As Integer = 6 To 9
                                    posX = x + row(i)
                                    posY = y + col(i)
                                    If posX >= 0 And posX <= iWidth - 1 Then
                                        If posY >= 0 And posY <= iHeight - 1 Then
                                            Dim j As Integer = posX + posY * iWidth
                                            Dim cCell2 As Single = gridCost(j)
                                            If Not cCell2 = dNodataCost Then
                                                Dim cDist As Single = CType(minVal + (cCell + cCell2) / 2 * diag(i) * dCellSize, Single)
                                                If cDist <= dMaxCost Then
                                                    If gridDistance(j) = dNodata Then
                                                        gridDistance(j) = cDist
                                                        flgChange = True
                                                    Else
                                                        If cDist < gridDistance(j) Then
                                                            gridDistance(j) = cDist
                                                            flgChange = True
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                            End If
                        End If
                    Next
                Next
                ' Only a round of all four passes without a single improvement ends the loop. One
                ' improvement anywhere forces another full round.
                If flgChange = False Then Exit Do

            Loop

            ' Reaching this point means the distances have stopped changing. gridDistance has been
            ' updated in place for the caller to write.
            Return True
        Catch ex As Exception
            ' Exceptions are logged with this routine's tag and reported as False. Any partly
            ' updated gridDistance stays with the caller.
            Dim sErrMsg As String = ex.Message & ETR_GetErrorMsgLoc()
            Dim sErrSug As String = "<.>ETR_CostDistanceR"
            ETR_WriteLogEntry(sErrMsg, sErrSug, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Disk-based counterpart of ETR_CostDistanceR. It applies the same four-pass relaxation to
    ''' bands of rows or columns read from distRaster and costRaster, writing each band back to
    ''' distRaster before the next is read. Only neighbours inside the loaded band are considered.
    ''' Values cross band borders through the shared line between consecutive bands and through
    ''' further rounds. Returns True once a round changes nothing, and False on a failed read or an
    ''' exception.
    ''' </summary>
    Public Function ETR_CostDistanceRInc(ByRef distRaster As clsRaster, ByRef costRaster As clsRaster, _
        ByVal dMaxCost As Double, ByRef frmProg As frmRun) As Boolean

        ' Declared outside Try so the buffers can be reallocated for every band and emptied at the
        ' end.
        Dim grid(0) As Single
        Dim grid2(0) As Single
        Try
            If Not frmProg Is Nothing Then
                frmProg.initStep("Process", "", 0, 10, 0)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            ' Dimensions come from the cost raster. distRaster is read through the same windows,
            ' so it must have the same size.
            Dim iWidth As Integer = costRaster.sizeX
            Dim iHeight As Integer = costRaster.sizeY
            Dim noDataDist As Double = distRaster.bandList(0).noDataValue
            Dim noDataCost As Double = costRaster.bandList(0).noDataValue
            ' Cell size is taken from the distance raster and scales every step cost.
            Dim dCell As Double = distRaster.cellSize

            ' inc is how many full-width rows fit in BufferLimit, and inc2 how many full-height
            ' columns fit. If the raster is wider (or taller) than BufferLimit, inc (or inc2) is
            ' 0, the following integer division throws, and the Catch turns that into False.
            Dim inc As Integer = BufferLimit \ iWidth
            ' Counts bands of inc rows. When iHeight is an exact multiple of inc, this gives one
            ' band more than needed; that band is the empty one handled below.
            Dim intBlocksY As Integer = iHeight \ inc + 1
            Dim inc2 As Integer = BufferLimit \ iHeight
            Dim intBlocksX As Integer = iWidth \ inc2 + 1

            Dim flgChange As Boolean = False
            Dim pos As Integer = 0
            Do
                flgChange = False
                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If

                For py As Integer = 0 To intBlocksY - 1
                    ' Each band starts inc rows after the previous one but reads inc + 1 rows, so
                    ' its last row is the first row of the next band. With inc 50 and iHeight 120,
                    ' bands start at 0, 50 and 100 and read 51, 51 and 20 rows; the last is
                    ' clipped because 151 > 120.
                    Dim offY As Integer = py * inc
                    Dim incY As Integer = inc + 1
                    Dim npy As Integer = offY + incY
                    ' The clip keeps the read inside the raster. For iHeight 100 and inc 50, the
                    ' third band starts at offY 100 and gets incY 0, so it reads and changes
                    ' nothing.
                    If npy > iHeight Then incY = iHeight - offY

                    ' Shrinking the old buffers and collecting before the next allocation keeps
                    ' only one band's buffers alive at a time.
                    ReDim grid(0)
                    ReDim grid2(0)
                    GC.Collect()
                    ' When incY is 0 the upper bound is -1, which yields an empty array.
                    ReDim grid((iWidth * incY) - 1)
                    ReDim grid2((iWidth * incY) - 1)

                    Dim flgRes1 As Boolean = costRaster.readBlock(0, offY, iWidth, incY, grid)
                    Dim flgRes2 As Boolean = distRaster.readBlock(0, offY, iWidth, incY, grid2)
                    ' A failed read aborts the whole sweep and leaves bands already written in
                    ' place. An empty band is excused because it has nothing to read.
                    If incY > 0 And (flgRes1 = False Or flgRes2 = False) Then Return False

                    For y As Integer = 0 To incY - 1
                        For x As Integer = 0 To iWidth - 1
                            Dim index As Integer = x + y * iWidth
                            Dim posX As Integer
                            Dim posY As Integer

                            ' grid2 is the distance band and grid the cost band, the reverse of
                            ' their roles in the in-memory routine's argument order.
                            Dim minVal As Single = grid2(index)
                            If minVal < dMaxCost Then

                                ' The marker is converted to Single to match the type of the
                                ' buffer value it is compared with.
                                If Not minVal = CSng(noDataDist) Then
                                    Dim cCell As Single = grid(index)

                                    For i As Integer = 0 To 3
                                        posX = x + row(i)
                                        posY = y + col(i)
                                        If posX >= 0 And posX <= iWidth - 1 Then
                                            ' Rows outside the band count as out of range even
                                            ' where the raster continues. A value on the band's
                                            ' last row is written back and then read as row 0 of
                                            ' the next band, which pushes it onward; this is why
                                            ' bands overlap by one row.
                                            If posY >= 0 And posY <= incY - 1 Then
                                                Dim j As Integer = posX + posY * iWidth
                                                Dim cCell2 As Single = grid(j)
                                                If Not cCell2 = noDataCost Then
                                                    Dim cDist As Single = CType(minVal + (cCell + cCell2) / 2 * diag(i) * dCell, Single)
                                                    If cDist <= dMaxCost Then
                                                        If grid2(j) = noDataDist Then
                                                            grid2(j) = cDist
                                                            flgChange = True
                                                        Else
                                                            If cDist < grid2(j) Then
                                                                grid2(j) = cDist
                                                                flgChange = True

                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next

                                End If
                            End If
                        Next
                    Next

                    ' Writes the band back before the next band is read, so the shared row carries
                    ' updated values forward within the same pass.
                    Dim flgRes3 As Boolean = distRaster.writeBlock(0, offY, iWidth, incY, grid2)
                Next

                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' Second pass visits the bands from the bottom up and scans each one backwards
                ' with indices 4 to 7. Upward spread thus crosses band borders through the shared
                ' row in the opposite direction.
                For py As Integer = intBlocksY - 1 To 0 Step -1
                    Dim offY As Integer = py * inc
                    Dim incY As Integer = inc + 1
                    Dim npy As Integer = offY + incY
                    If npy > iHeight Then incY = iHeight - offY

                    ReDim grid(0)
                    ReDim grid2(0)
                    GC.Collect()
                    ReDim grid((iWidth * incY) - 1)
                    ReDim grid2((iWidth * incY) - 1)

                    Dim flgRes1 As Boolean = costRaster.readBlock(0, offY, iWidth, incY, grid)
                    Dim flgRes2 As Boolean = distRaster.readBlock(0, offY, iWidth, incY, grid2)
                    If incY > 0 And (flgRes1 = False Or flgRes2 = False) Then Return False

                    For y As Integer = incY - 1 To 0 Step -1
                        For x As Integer = iWidth - 1 To 0 Step -1
                            Dim index As Integer = x + y * iWidth
                            Dim posX As Integer
                            Dim posY As Integer

                            Dim minVal As Single = grid2(index)
                            If minVal < dMaxCost Then

                                If Not minVal = CSng(noDataDist) Then
                                    Dim cCell As Single = grid(index)
                                    For i As Integer = 4 To 7
                                        posX = x + row(i)
                                        posY = y + col(i)
                                        If posX >= 0 And posX <= iWidth - 1 Then
                                            If posY >= 0 And posY <= incY - 1 Then
                                                Dim j As Integer = posX + posY * iWidth
                                                Dim cCell2 As Single = grid(j)
                                                If Not cCell2 = noDataCost Then
                                                    Dim cDist As Single = CType(minVal + (cCell + cCell2) / 2 * diag(i) * dCell, Single)
                                                    If cDist <= dMaxCost Then
                                                        If grid2(j) = noDataDist Then
                                                            grid2(j) = cDist
                                                            flgChange = True
                                                        Else
                                                            If cDist < grid2(j) Then
                                                                grid2(j) = cDist
                                                                flgChange = True

                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next

                                End If
                            End If
                        Next
                    Next

                    Dim flgRes3 As Boolean = distRaster.writeBlock(0, offY, iWidth, incY, grid2)
                Next

                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' Third and fourth passes use bands of full-height columns, inc2 wide plus one
                ' shared column, to match the column scans of ETR_CostDistanceR. The last band is
                ' clipped to iWidth in the same way as row bands.
                For px As Integer = intBlocksX - 1 To 0 Step -1
                    Dim offX As Integer = px * inc2
                    Dim incX As Integer = inc2 + 1
                    Dim npx As Integer = offX + incX
                    If npx > iWidth Then incX = iWidth - offX

                    ReDim grid(0)
                    ReDim grid2(0)
                    GC.Collect()
                    ' Column-band buffers are laid out row by row with incX values per row,
                    ' matching an incX by iHeight readBlock window.
                    ReDim grid((iHeight * incX) - 1)
                    ReDim grid2((iHeight * incX) - 1)

                    Dim flgRes1 As Boolean = costRaster.readBlock(offX, 0, incX, iHeight, grid)
                    Dim flgRes2 As Boolean = distRaster.readBlock(offX, 0, incX, iHeight, grid2)
                    If incX > 0 And (flgRes1 = False Or flgRes2 = False) Then Return False

                    For x As Integer = incX - 1 To 0 Step -1
                        For y As Integer = 0 To iHeight - 1
                            ' Row stride here is the band width incX, not iWidth; for example, x 2
                            ' and y 5 in a band 40 columns wide give 202.
                            Dim index As Integer = x + y * incX
                            Dim posX As Integer
                            Dim posY As Integer

                            Dim minVal As Single = grid2(index)
                            If minVal < dMaxCost Then

                                If Not minVal = CSng(noDataDist) Then
                                    Dim cCell As Single = grid(index)
                                    For i As Integer = 2 To 5
                                        posX = x + row(i)
                                        posY = y + col(i)
                                        ' Columns outside the band are treated like the grid edge.
                                        ' Values reach the neighbouring band through the shared
                                        ' column.
                                        If posX >= 0 And posX <= incX - 1 Then
                                            If posY >= 0 And posY <= iHeight - 1 Then
                                                Dim j As Integer = posX + posY * incX
                                                Dim cCell2 As Single = grid(j)
                                                If Not cCell2 = noDataCost Then
                                                    Dim cDist As Single = CType(minVal + (cCell + cCell2) / 2 * diag(i) * dCell, Single)
                                                    If cDist <= dMaxCost Then
                                                        If grid2(j) = noDataDist Then
                                                            grid2(j) = cDist
                                                            flgChange = True
                                                        Else
                                                            If cDist < grid2(j) Then
                                                                grid2(j) = cDist
                                                                flgChange = True

                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next

                                End If
                            End If
                        Next
                    Next

                    ' Written back before the next column band is read, so the shared column
                    ' passes leftward spread on.
                    Dim flgRes3 As Boolean = distRaster.writeBlock(offX, 0, incX, iHeight, grid2)
                Next

                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' Fourth pass: column bands left to right, each scanned bottom to top with indices
                ' 6 to 9, so rightward and upward spread crosses the shared column.
                For px As Integer = 0 To intBlocksX - 1
                    Dim offX As Integer = px * inc2
                    Dim incX As Integer = inc2 + 1
                    Dim npx As Integer = offX + incX
                    If npx > iWidth Then incX = iWidth - offX

                    ReDim grid(0)
                    ReDim grid2(0)
                    GC.Collect()
                    ReDim grid((iHeight * incX) - 1)
                    ReDim grid2((iHeight * incX) - 1)

                    Dim flgRes1 As Boolean = costRaster.readBlock(offX, 0, incX, iHeight, grid)
                    Dim flgRes2 As Boolean = distRaster.readBlock(offX, 0, incX, iHeight, grid2)
                    If incX > 0 And (flgRes1 = False Or flgRes2 = False) Then Return False

                    For x As Integer = 0 To incX - 1
                        For y As Integer = iHeight - 1 To 0 Step -1
                            Dim index As Integer = x + y * incX
                            Dim posX As Integer
                            Dim posY As Integer

                            Dim minVal As Single = grid2(index)
                            If minVal < dMaxCost Then

                                If Not minVal = CSng(noDataDist) Then
                                    Dim cCell As Single = grid(index)
                                    For i As Integer = 6 To 9
                                        posX = x + row(i)
                                        posY = y + col(i)
                                        If posX >= 0 And posX <= incX - 1 Then
                                            If posY >= 0 And posY <= iHeight - 1 Then
                                                Dim j As Integer = posX + posY * incX
                                                Dim cCell2 As Single = grid(j)
                                                If Not cCell2 = noDataCost Then
                                                    Dim cDist As Single = CType(minVal + (cCell + cCell2) / 2 * diag(i) * dCell, Single)
                                                    If cDist <= dMaxCost Then
                                                        If grid2(j) = noDataDist Then
                                                            grid2(j) = cDist
                                                            flgChange = True
                                                        Else
                                                            If cDist < grid2(j) Then
                                                                grid2(j) = cDist
                                                                flgChange = True

                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next

                                End If
                            End If
                        Next
                    Next

                    Dim flgRes3 As Boolean = distRaster.writeBlock(offX, 0, incX, iHeight, grid2)
                Next

                ' As in memory, only a round where no band changed anything stops the loop. Each
                ' further round re-reads and re-writes every band.
                If flgChange = False Then Exit Do

            Loop

            ' Releases the last band's buffers before returning.
            ReDim grid(0)
            ReDim grid2(0)
            GC.Collect()
            Return True
        Catch ex As Exception
            ' Exceptions, including the division by a zero band size, are logged and reported as
            ' False.
            Dim sErrMsg As String = ex.Message & ETR_GetErrorMsgLoc()
            Dim sErrSug As String = "<.>ETR_CostDistanceRInc"
            ETR_WriteLogEntry(sErrMsg, sErrSug, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a cost-allocation raster. Each reached cell of allocRaster receives the integer value
    ''' of the source whose accumulated cost over costRaster is lowest, within dMaxCost. Accumulated
    ''' costs are only working data, kept in memory or in a temporary raster on the fallback path.
    ''' Only allocRaster is written as the result.
    ''' </summary>
    Public Function ETR_CostAllocationRaster(ByRef inLayer As clsLayer, ByRef allocRaster As clsRaster, ByRef costRaster As clsRaster, _
        ByVal dMaxCost As Double, ByRef frmProg As frmRun) As Boolean

        Try
            Dim iWidth As Integer = allocRaster.sizeX
            Dim iHeight As Integer = allocRaster.sizeY
            ' Distance marker for the in-memory grid. It is negative and far below any positive
            ' dMaxCost, so the sweep relies on the equality test with this marker, not on the
            ' dMaxCost test, to stop unreached cells from spreading.
            Dim noDataDist As Double = -3.4028234663852886E+38
            Dim noDataAlloc As Double = allocRaster.bandList(0).noDataValue
            Dim noDataCost As Double = costRaster.bandList(0).noDataValue

            ' Cell size of the allocation raster scales every step cost.
            Dim dCell As Double = allocRaster.cellSize

            ' Declared here because both the in-memory path and the fallback fill them.
            Dim arrPts(0) As clsXYZ
            Dim arrRanges As New List(Of clsPolyRange)

            Dim eType As wkbGeometryType = inLayer.geometryType
            Dim flgResult As Boolean
            Dim grid(0) As Single
            Dim grid2(0) As Single
            ' Integer grid of allocation values read from allocRaster. The sweep copies a source
            ' cell's value into every cell it improves.
            Dim grid3(0) As Integer

            flgResult = ETR_RedimSingle(grid, iWidth, iHeight)
            If flgResult = True Then flgResult = ETR_RedimSingle(grid2, iWidth, iHeight)
            If flgResult = True Then flgResult = ETR_RedimInteger(grid3, iWidth, iHeight)
            If flgResult = True Then
                ' Costs and allocations are read from the rasters. The distance grid is not read
                ' from any raster; it is prepared by ETR_InitSingle with noDataDist, the marker
                ' ETR_CostAllocR tests.
                flgResult = costRaster.readBlock(0, 0, iWidth, iHeight, grid2)
                If flgResult = True Then flgResult = allocRaster.readBlock(0, 0, iWidth, iHeight, grid3)
                If flgResult = True Then flgResult = ETR_InitSingle(grid, noDataDist)
            End If

            ' As for distance, any allocation or read failure moves to the disk-based fallback.
            If flgResult = False Then GoTo cont

            If eType = wkbGeometryType.wkbPoint Or eType = wkbGeometryType.wkbPoint25D Then

                arrPts = ETR_PointsToCells(inLayer.hLayer, allocRaster, inLayer.valueField, frmProg)
                If Not arrPts Is Nothing Then
                    If arrPts.Length > 0 Then
                        ' Passing grid3 here, instead of Nothing, gives the seeding call the
                        ' allocation grid along with the distance and cost grids.
                        flgResult = ETR_CostDistance(arrPts, grid, grid3, grid2, iWidth, noDataCost)
                    End If
                End If
            ElseIf eType = wkbGeometryType.wkbLineString Or eType = wkbGeometryType.wkbLineString25D Then
                Dim arrLinesXYZ() As clsXYZ = ETR_PolylinesToCells(inLayer.hLayer, allocRaster, inLayer.valueField, False, frmProg)
                If Not arrLinesXYZ Is Nothing Then
                    If Not 0 >= arrLinesXYZ.Length Then
                        flgResult = ETR_CostDistance(arrLinesXYZ, grid, grid3, grid2, iWidth, noDataCost)
                    End If
                End If
            ElseIf eType = wkbGeometryType.wkbPolygon Or eType = wkbGeometryType.wkbPolygon25D Then
                ' The polygon branch seeds through the overload that takes clsPolyRange lists,
                ' again with the extra True argument.
                arrRanges = ETR_PolygonsToRanges(inLayer.hLayer, allocRaster, inLayer.valueField, frmProg)
                If Not 0 >= arrRanges.Count Then
                    flgResult = ETR_CostDistance(arrRanges, grid, grid3, grid2, iWidth, noDataCost, True)
                End If
            End If
            ' Relaxes distances and carries allocation values along the same cheapest steps. Its
            ' result replaces the seeding result.
            flgResult = ETR_CostAllocR(grid, grid2, grid3, noDataDist, noDataCost, iWidth, iHeight, dCell, dMaxCost, frmProg)
            If flgResult = True Then
                ' Only the allocation grid is written. The distance and cost buffers are released
                ' first to lower memory use during the write.
                grid2 = Nothing
                grid = Nothing
                flgResult = allocRaster.WriteIntBlock(grid3)
            End If
            Return flgResult
cont:
            grid = New Single() {0}
            grid2 = New Single() {0}

            ' Fallback: a temporary raster in the temporary workspace, created from costRaster as
            ' Float32, holds the accumulated costs on disk for the band-wise sweep.
            Dim TempFC As String = ETR_GetWSTempFGDB()
            Dim TempRasName As String = ETR_GetTempRasterName(, String.Empty)
            Dim outTempRasFC As String = TempFC & gDataSetSep & TempRasName
            Dim outTempClRas As New clsRaster

            flgResult = outTempClRas.createFromRaster(outTempRasFC, costRaster, 1, Single.MinValue, DataType.GDT_Float32)

            If eType = wkbGeometryType.wkbPoint Or eType = wkbGeometryType.wkbPoint25D Then
                ' Features are converted against the temporary raster's grid. The raster overload
                ' of ETR_CostDistance then receives the temporary distance raster, allocRaster and
                ' costRaster.
                arrPts = ETR_PointsToCells(inLayer.hLayer, outTempClRas, inLayer.valueField, frmProg)
                If Not arrPts Is Nothing Then
                    If Not 0 >= arrPts.Length Then flgResult = ETR_CostDistance(arrPts, outTempClRas, allocRaster, costRaster)
                End If
            ElseIf eType = wkbGeometryType.wkbLineString Or eType = wkbGeometryType.wkbLineString25D Then
                Dim arrLinesXYZ() As clsXYZ = ETR_PolylinesToCells(inLayer.hLayer, outTempClRas, inLayer.valueField, False, frmProg)
                If Not arrLinesXYZ Is Nothing Then
                    If Not 0 >= arrLinesXYZ.Length Then flgResult = ETR_CostDistance(arrLinesXYZ, outTempClRas, allocRaster, costRaster)
                End If
            ElseIf eType = wkbGeometryType.wkbPolygon Or eType = wkbGeometryType.wkbPolygon25D Then
                arrRanges = ETR_PolygonsToRanges(inLayer.hLayer, outTempClRas, inLayer.valueField, frmProg)
                If Not 0 >= arrRanges.Count Then flgResult = ETR_CostDistance(arrRanges, outTempClRas, allocRaster, costRaster)
            End If

            ' The band-wise allocation sweep decides the result. The temporary raster is only
            ' working storage and is not returned.
            flgResult = ETR_CostAllocRInc(outTempClRas, allocRaster, costRaster, dMaxCost, frmProg)
            Return flgResult
        Catch ex As Exception
            ' Exceptions from either path are logged under this routine's tag and reported as
            ' False.
            Dim sErrMsg As String = ex.Message & ETR_GetErrorMsgLoc()
            Dim sErrSug As String = "<.>ETR_CostAllocationRaster"
            Dim flgResult2 As Boolean = ETR_WriteLogEntry(sErrMsg, sErrSug, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' In-memory allocation sweep. It runs the same relaxation as ETR_CostDistanceR, but whenever a
    ''' neighbour's distance is set or lowered, gridAlloc(j) takes the spreading cell's value. Each
    ''' cell therefore ends with the allocation of the step that gave its final, lowest cost.
    ''' Returns True when a round changes nothing, or False after logging an exception.
    ''' </summary>
    Public Function ETR_CostAllocR(ByRef gridDistance() As Single, ByRef gridCost() As Single, ByRef gridAlloc() As Integer, _
            ByVal dNodataDist As Double, ByVal dNodataCost As Double, ByVal iWidth As Integer, ByVal iHeight As Integer, _
            ByVal dCellSize As Double, ByVal dMaxCost As Double, ByRef frmProg As frmRun) As Boolean

        Try
            If Not frmProg Is Nothing Then
                frmProg.initStep("Process", "", 0, 10, 1)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            Dim flgChange As Boolean = False
            Dim pos As Integer = 0

            Do
                flgChange = False
                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If

                For y As Integer = 0 To iHeight - 1
                    For x As Integer = 0 To iWidth - 1
                        Dim index As Integer = x + y * iWidth
                        Dim posX As Integer
                        Dim posY As Integer

                        ' dNodataDist here is the negative marker from the caller, so unreached
                        ' cells pass the dMaxCost test and are excluded by the equality test
                        ' below.
                        Dim minVal As Single = gridDistance(index)
                        ' Read once per cell, so every neighbour improved from this cell inherits
                        ' the same value.
                        Dim alloc As Integer = gridAlloc(index)
                        If minVal < dMaxCost Then

                            If Not minVal = dNodataDist Then
                                Dim cCell As Single = gridCost(index)
                                For i As Integer = 0 To 3
                                    posX = x + row(i)
                                    posY = y + col(i)
                                    If posX >= 0 And posX <= iWidth - 1 Then
                                        If posY >= 0 And posY <= iHeight - 1 Then
                                            Dim j As Integer = posX + posY * iWidth
                                            Dim cCell2 As Single = gridCost(j)
                                            If Not cCell2 = dNodataCost Then
                                                Dim cDist As Single = CType(minVal + (cCell + cCell2) / 2 * diag(i) * dCellSize, Single)
                                                If cDist <= dMaxCost Then
                                                    ' Distance and allocation change together, so they
                                                    ' never disagree. Because the test below is strict,
                                                    ' a cell reached at equal cost from two sources
                                                    ' keeps the first source that reached it.
                                                    If gridDistance(j) = dNodataDist Then
                                                        gridDistance(j) = cDist
                                                        gridAlloc(j) = alloc
                                                        flgChange = True
                                                    Else
                                                        If cDist < gridDistance(j) Then
                                                            gridDistance(j) = cDist
                                                            gridAlloc(j) = alloc
                                                            flgChange = True
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                            End If
                        End If
                    Next
                Next

                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' Second pass: rows bottom to top, right to left, with indices 4 to 7, as in
                ' ETR_CostDistanceR.
                For y As Integer = iHeight - 1 To 0 Step -1
                    For x As Integer = iWidth - 1 To 0 Step -1
                        Dim index As Integer = x + y * iWidth
                        Dim posX As Integer
                        Dim posY As Integer

                        Dim minVal As Single = gridDistance(index)
                        Dim alloc As Integer = gridAlloc(index)
                        If minVal < dMaxCost Then

                            If Not minVal = dNodataDist Then
                                Dim cCell As Single = gridCost(index)
                                For i As Integer = 4 To 7
                                    posX = x + row(i)
                                    posY = y + col(i)
                                    If posX >= 0 And posX <= iWidth - 1 Then
                                        If posY >= 0 And posY <= iHeight - 1 Then
                                            Dim j As Integer = posX + posY * iWidth
                                            Dim cCell2 As Single = gridCost(j)
                                            If Not cCell2 = dNodataCost Then
                                                Dim cDist As Single = CType(minVal + (cCell + cCell2) / 2 * diag(i) * dCellSize, Single)
                                                If cDist <= dMaxCost Then
                                                    If gridDistance(j) = dNodataDist Then
                                                        gridDistance(j) = cDist
                                                        gridAlloc(j) = alloc
                                                        flgChange = True
                                                    Else
                                                        If cDist < gridDistance(j) Then
                                                            gridDistance(j) = cDist
                                                            gridAlloc(j) = alloc
                                                            flgChange = True

                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                            End If
                        End If
                    Next
                Next

                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' Third pass: columns from the right, each top to bottom, with indices 2 to 5.
                For x As Integer = iWidth - 1 To 0 Step -1
                    For y As Integer = 0 To iHeight - 1
                        Dim index As Integer = x + y * iWidth
                        Dim posX As Integer
                        Dim posY As Integer

                        Dim minVal As Single = gridDistance(index)
                        Dim alloc As Integer = gridAlloc(index)
                        If minVal < dMaxCost Then

                            If Not minVal = dNodataDist Then
                                Dim cCell As Single = gridCost(index)
                                For i As Integer = 2 To 5
                                    posX = x + row(i)
                                    posY = y + col(i)
                                    If posX >= 0 And posX <= iWidth - 1 Then
                                        If posY >= 0 And posY <= iHeight - 1 Then
                                            Dim j As Integer = posX + posY * iWidth
                                            Dim cCell2 As Single = gridCost(j)
                                            If Not cCell2 = dNodataCost Then
                                                Dim cDist As Single = CType(minVal + (cCell + cCell2) / 2 * diag(i) * dCellSize, Single)
                                                If cDist <= dMaxCost Then
                                                    If gridDistance(j) = dNodataDist Then
                                                        gridDistance(j) = cDist
                                                        gridAlloc(j) = alloc
                                                        flgChange = True
                                                    Else
                                                        If cDist < gridDistance(j) Then
                                                            gridDistance(j) = cDist
                                                            gridAlloc(j) = alloc
                                                            flgChange = True

                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                            End If
                        End If
                    Next
                Next

                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' Fourth pass: columns from the left, each bottom to top, with indices 6 to 9, the
                ' last two being repeated table entries.
                For x As Integer = 0 To iWidth - 1
                    For y As Integer = iHeight - 1 To 0 Step -1
                        Dim index As Integer = x + y * iWidth
                        Dim posX As Integer
                        Dim posY As Integer

                        Dim minVal As Single = gridDistance(index)
                        Dim alloc As Integer = gridAlloc(index)
                        If minVal < dMaxCost Then

                            If Not minVal = dNodataDist Then
                                Dim cCell As Single = gridCost(index)
                                For i As Integer = 6 To 9
                                    posX = x + row(i)
                                    posY = y + col(i)
                                    If posX >= 0 And posX <= iWidth - 1 Then
                                        If posY >= 0 And posY <= iHeight - 1 Then
                                            Dim j As Integer = posX + posY * iWidth
                                            Dim cCell2 As Single = gridCost(j)
                                            If Not cCell2 = dNodataCost Then
                                                Dim cDist As Single = CType(minVal + (cCell + cCell2) / 2 * diag(i) * dCellSize, Single)
                                                If cDist <= dMaxCost Then
                                                    If gridDistance(j) = dNodataDist Then
                                                        gridDistance(j) = cDist
                                                        gridAlloc(j) = alloc
                                                        flgChange = True
                                                    Else
                                                        If cDist < gridDistance(j) Then
                                                            gridDistance(j) = cDist
                                                            gridAlloc(j) = alloc
                                                            flgChange = True

                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                            End If
                        End If
                    Next
                Next
                ' A full round without any distance change also means no allocation changed, since
                ' both are only ever updated together.
                If flgChange = False Then Exit Do
            Loop
            ' gridAlloc now holds the final allocations for the caller to write.
            Return True
        Catch ex As Exception
            Dim sErrMsg As String = ex.Message & ETR_GetErrorMsgLoc()
            Dim sErrSug As String = "<.>ETR_CostAllocR"
            ETR_WriteLogEntry(sErrMsg, sErrSug, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Disk-based allocation sweep. It uses the same banded scheme as ETR_CostDistanceRInc, with a
    ''' third buffer read from and written back to allocRaster alongside the distance band.
    ''' Allocations therefore travel across band borders through the same shared row or column.
    ''' Returns True once a round changes nothing, and False on a failed read or an exception.
    ''' </summary>
    Public Function ETR_CostAllocRInc(ByRef distRaster As clsRaster, ByRef allocRaster As clsRaster, ByRef costRaster As clsRaster, _
        ByVal dMaxCost As Double, ByRef frmProg As frmRun) As Boolean

        Dim grid(0) As Single
        Dim grid2(0) As Single
        Dim grid3(0) As Integer
        Try
            If Not frmProg Is Nothing Then
                frmProg.initStep("Process", "", 0, 10, 1)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            Dim iWidth As Integer = costRaster.sizeX
            Dim iHeight As Integer = costRaster.sizeY
            ' On the fallback path, distRaster is the temporary Float32 raster, so its own nodata
            ' value marks unreached cells.
            Dim noDataDist As Double = distRaster.bandList(0).noDataValue
            Dim noDataCost As Double = costRaster.bandList(0).noDataValue
            Dim noDataAlloc As Double = allocRaster.bandList(0).noDataValue

            Dim dCell As Double = distRaster.cellSize

            ' Band sizes are computed as in ETR_CostDistanceRInc. A raster wider or taller than
            ' BufferLimit gives a zero size, and the division throws.
            Dim inc As Integer = BufferLimit \ iWidth
            Dim intBlocksY As Integer = iHeight \ inc + 1
            Dim inc2 As Integer = BufferLimit \ iHeight
            Dim intBlocksX As Integer = iWidth \ inc2 + 1
            Dim flagChanged As Boolean = False
            Dim pos As Integer = 0

            Do
                flagChanged = False
                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If

                For py As Integer = 0 To intBlocksY - 1
                    Dim offY As Integer = py * inc
                    Dim incY As Integer = inc + 1
                    Dim npy As Integer = offY + incY
                    If npy > iHeight Then incY = iHeight - offY

                    ' All three buffers are emptied and collected before the next band is
                    ' allocated, keeping only one band of each alive.
                    ReDim grid(0)
                    ReDim grid2(0)
                    ReDim grid3(0)
                    GC.Collect()
                    ReDim grid((iWidth * incY) - 1)
                    ReDim grid2((iWidth * incY) - 1)
                    ReDim grid3((iWidth * incY) - 1)

                    Dim flgRes1 As Boolean = costRaster.readBlock(0, offY, iWidth, incY, grid)
                    Dim flgRes2 As Boolean = distRaster.readBlock(0, offY, iWidth, incY, grid2)
                    Dim flgRes4 As Boolean = allocRaster.readBlock(0, offY, iWidth, incY, grid3)
                    ' All three reads must succeed for a non-empty band. One failure ends the
                    ' sweep with False, with earlier bands already written back.
                    If incY > 0 And (flgRes1 = False Or flgRes2 = False Or flgRes4 = False) Then Return False

                    For y As Integer = 0 To incY - 1
                        For x As Integer = 0 To iWidth - 1
                            Dim index As Integer = x + y * iWidth
                            Dim posX As Integer
                            Dim posY As Integer

                            Dim minVal As Single = grid2(index)
                            ' Allocation value of the spreading cell, passed to every neighbour it
                            ' improves in this pass.
                            Dim alloc As Integer = grid3(index)
                            If minVal < dMaxCost Then

                                If Not minVal = CSng(noDataDist) Then
                                    Dim cCell As Single = grid(index)

                                    For i As Integer = 0 To 3
                                        posX = x + row(i)
                                        posY = y + col(i)
                                        If posX >= 0 And posX <= iWidth - 1 Then
                                            If posY >= 0 And posY <= incY - 1 Then
                                                Dim j As Integer = posX + posY * iWidth
                                                Dim cCell2 As Single = grid(j)
                                                If Not cCell2 = noDataCost Then
                                                    Dim cDist As Single = CType(minVal + (cCell + cCell2) / 2 * diag(i) * dCell, Single)
                                                    If cDist <= dMaxCost Then
                                                        If grid2(j) = noDataDist Then
                                                            grid2(j) = cDist
                                                            grid3(j) = alloc
                                                            flagChanged = True
                                                        Else
                                                            If cDist < grid2(j) Then
                                                                grid2(j) = cDist
                                                                grid3(j) = alloc
                                                                flagChanged = True

                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next

                                End If
                            End If
                        Next
                    Next

                    ' Distance and allocation bands are written back together, so the next band
                    ' reads matching pairs on the shared row.
                    Dim flgRes3 As Boolean = distRaster.writeBlock(0, offY, iWidth, incY, grid2)
                    Dim flgRes5 As Boolean = allocRaster.writeBlock(0, offY, iWidth, incY, grid3)
                Next

                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' Second pass: row bands from the bottom up, each scanned backwards with indices 4
                ' to 7.
                For py As Integer = intBlocksY - 1 To 0 Step -1
                    Dim offY As Integer = py * inc
                    Dim incY As Integer = inc + 1
                    Dim npy As Integer = offY + incY
                    If npy > iHeight Then incY = iHeight - offY

                    ReDim grid(0)
                    ReDim grid2(0)
                    ReDim grid3(0)
                    GC.Collect()
                    ReDim grid((iWidth * incY) - 1)
                    ReDim grid2((iWidth * incY) - 1)
                    ReDim grid3((iWidth * incY) - 1)

                    Dim flgRes1 As Boolean = costRaster.readBlock(0, offY, iWidth, incY, grid)
                    Dim flgRes2 As Boolean = distRaster.readBlock(0, offY, iWidth, incY, grid2)
                    Dim flgRes4 As Boolean = allocRaster.readBlock(0, offY, iWidth, incY, grid3)
                    If incY > 0 And (flgRes1 = False Or flgRes2 = False Or flgRes4 = False) Then Return False

                    For y As Integer = incY - 1 To 0 Step -1
                        For x As Integer = iWidth - 1 To 0 Step -1
                            Dim index As Integer = x + y * iWidth
                            Dim posX As Integer
                            Dim posY As Integer

                            Dim minVal As Single = grid2(index)
                            Dim alloc As Integer = grid3(index)
                            If minVal < dMaxCost Then

                                If Not minVal = CSng(noDataDist) Then
                                    Dim cCell As Single = grid(index)
                                    For i As Integer = 4 To 7
                                        posX = x + row(i)
                                        posY = y + col(i)
                                        If posX >= 0 And posX <= iWidth - 1 Then
                                            If posY >= 0 And posY <= incY - 1 Then
                                                Dim j As Integer = posX + posY * iWidth
                                                Dim cCell2 As Single = grid(j)
                                                If Not cCell2 = noDataCost Then
                                                    Dim cDist As Single = CType(minVal + (cCell + cCell2) / 2 * diag(i) * dCell, Single)
                                                    If cDist <= dMaxCost Then
                                                        If grid2(j) = noDataDist Then
                                                            grid2(j) = cDist
                                                            grid3(j) = alloc
                                                            flagChanged = True
                                                        Else
                                                            If cDist < grid2(j) Then
                                                                grid2(j) = cDist
                                                                grid3(j) = alloc
                                                                flagChanged = True

                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next

                                End If
                            End If
                        Next
                    Next

                    Dim flgRes3 As Boolean = distRaster.writeBlock(0, offY, iWidth, incY, grid2)
                    Dim flgRes5 As Boolean = allocRaster.writeBlock(0, offY, iWidth, incY, grid3)
                Next

                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' Third pass: column bands from the right, indexed with stride incX, with indices
                ' 2 to 5.
                For px As Integer = intBlocksX - 1 To 0 Step -1
                    Dim offX As Integer = px * inc2
                    Dim incX As Integer = inc2 + 1
                    Dim npx As Integer = offX + incX
                    If npx > iWidth Then incX = iWidth - offX

                    ReDim grid(0)
                    ReDim grid2(0)
                    ReDim grid3(0)
                    GC.Collect()
                    ReDim grid((iHeight * incX) - 1)
                    ReDim grid2((iHeight * incX) - 1)
                    ReDim grid3((iHeight * incX) - 1)

                    Dim flgRes1 As Boolean = costRaster.readBlock(offX, 0, incX, iHeight, grid)
                    Dim flgRes2 As Boolean = distRaster.readBlock(offX, 0, incX, iHeight, grid2)
                    Dim flgRes4 As Boolean = allocRaster.readBlock(offX, 0, incX, iHeight, grid3)
                    If incX > 0 And (flgRes1 = False Or flgRes2 = False Or flgRes4 = False) Then Return False

                    For x As Integer = incX - 1 To 0 Step -1
                        For y As Integer = 0 To iHeight - 1
                            ' Row stride is the band width incX for all three column-band buffers.
                            Dim index As Integer = x + y * incX
                            Dim posX As Integer
                            Dim posY As Integer

                            Dim minVal As Single = grid2(index)
                            Dim alloc As Integer = grid3(index)
                            If minVal < dMaxCost Then

                                If Not minVal = CSng(noDataDist) Then
                                    Dim cCell As Single = grid(index)
                                    For i As Integer = 2 To 5
                                        posX = x + row(i)
                                        posY = y + col(i)
                                        If posX >= 0 And posX <= incX - 1 Then
                                            If posY >= 0 And posY <= iHeight - 1 Then
                                                Dim j As Integer = posX + posY * incX
                                                Dim cCell2 As Single = grid(j)
                                                If Not cCell2 = noDataCost Then
                                                    Dim cDist As Single = CType(minVal + (cCell + cCell2) / 2 * diag(i) * dCell, Single)
                                                    If cDist <= dMaxCost Then
                                                        If grid2(j) = noDataDist Then
                                                            grid2(j) = cDist
                                                            grid3(j) = alloc
                                                            flagChanged = True
                                                        Else
                                                            If cDist < grid2(j) Then
                                                                grid2(j) = cDist
                                                                grid3(j) = alloc
                                                                flagChanged = True

                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next

                                End If
                            End If
                        Next
                    Next

                    Dim flgRes3 As Boolean = distRaster.writeBlock(offX, 0, incX, iHeight, grid2)
                    Dim flgRes5 As Boolean = allocRaster.writeBlock(offX, 0, incX, iHeight, grid3)
                Next

                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' Fourth pass: column bands from the left, each column bottom to top, with indices
                ' 6 to 9.
                For px As Integer = 0 To intBlocksX - 1
                    Dim offX As Integer = px * inc2
                    Dim incX As Integer = inc2 + 1
                    Dim npx As Integer = offX + incX
                    If npx > iWidth Then incX = iWidth - offX

                    ReDim grid(0)
                    ReDim grid2(0)
                    ReDim grid3(0)
                    GC.Collect()
                    ReDim grid((iHeight * incX) - 1)
                    ReDim grid2((iHeight * incX) - 1)
                    ReDim grid3((iHeight * incX) - 1)

                    Dim flgRes1 As Boolean = costRaster.readBlock(offX, 0, incX, iHeight, grid)
                    Dim flgRes2 As Boolean = distRaster.readBlock(offX, 0, incX, iHeight, grid2)
                    Dim flgres4 As Boolean = allocRaster.readBlock(offX, 0, incX, iHeight, grid3)
                    If incX > 0 And (flgRes1 = False Or flgRes2 = False Or flgres4 = False) Then Return False

                    For x As Integer = 0 To incX - 1
                        For y As Integer = iHeight - 1 To 0 Step -1
                            Dim index As Integer = x + y * incX
                            Dim posX As Integer
                            Dim posY As Integer

                            Dim minVal As Single = grid2(index)
                            Dim alloc As Integer = grid3(index)
                            If minVal < dMaxCost Then

                                If Not minVal = CSng(noDataDist) Then
                                    Dim cCell As Single = grid(index)
                                    For i As Integer = 6 To 9
                                        posX = x + row(i)
                                        posY = y + col(i)
                                        If posX >= 0 And posX <= incX - 1 Then
                                            If posY >= 0 And posY <= iHeight - 1 Then
                                                Dim j As Integer = posX + posY * incX
                                                Dim cCell2 As Single = grid(j)
                                                If Not cCell2 = noDataCost Then
                                                    Dim cDist As Single = CType(minVal + (cCell + cCell2) / 2 * diag(i) * dCell, Single)
                                                    If cDist <= dMaxCost Then
                                                        If grid2(j) = noDataDist Then
                                                            grid2(j) = cDist
                                                            grid3(j) = alloc
                                                            flagChanged = True
                                                        Else
                                                            If cDist < grid2(j) Then
                                                                grid2(j) = cDist
                                                                grid3(j) = alloc
                                                                flagChanged = True

                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next

                                End If
                            End If
                        Next
                    Next

                    Dim flgRes3 As Boolean = distRaster.writeBlock(offX, 0, incX, iHeight, grid2)
                    Dim flgRes5 As Boolean = allocRaster.writeBlock(offX, 0, incX, iHeight, grid3)
                Next
                ' Stops once a full round over all bands improves no distance.
                If flagChanged = False Then Exit Do
            Loop

            ' Releases the last band's buffers before returning.
            ReDim grid(0)
            ReDim grid2(0)
            ReDim grid3(0)
            GC.Collect()
            Return True
        Catch ex As Exception
            Dim sErrMsg As String = ex.Message & ETR_GetErrorMsgLoc()
            Dim sErrSug As String = "<.>ETR_CostAllocRInc"
            Dim flgResult2 As Boolean = ETR_WriteLogEntry(sErrMsg, sErrSug, False)
            Return False
        End Try
    End Function

End Module
End Namespace
