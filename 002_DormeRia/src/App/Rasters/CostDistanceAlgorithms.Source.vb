Imports OSGeo.GDAL
Imports OSGeo.OGR
Imports DormeRia

Namespace App.Rasters
Partial Module CostDistanceAlgorithms

    ''' <summary>
    ''' Spreads cost from point sources only, with no cost raster. The cost that drives each step is
    ''' seeded per source through ETR_CostDistance_S and carried outward with the front, so every
    ''' source spreads at its own rate. The grids are tried in memory first, and the work falls to
    ''' disk strips at cont when setup fails. Non-point layers are refused with a logged message and
    ''' False.
    ''' </summary>
    Public Function ETR_CostDistanceSource(ByRef inLayer As clsLayer, ByRef outRaster As clsRaster, _
    ByVal dMaxCost As Double, ByRef frmProg As frmRun) As Boolean

        Try

            ' A limit of zero means none: it becomes Single.MaxValue, which no finite Single
            ' distance exceeds.
            If dMaxCost = 0 Then dMaxCost = 3.4028234663852886E+38

            ' Width and height come from outRaster, so the result raster fixes the size of both
            ' working grids and, on the disk path, the shape of the temporary cost raster made
            ' after it.
            Dim iWidth As Integer = outRaster.sizeX
            Dim iHeight As Integer = outRaster.sizeY
            ' Band 0's nodata marks an unreached cell in grid, and the seeding and the sweep both
            ' compare against this one value. A cell of outRaster that already holds any other
            ' value below dMaxCost is treated by the sweep as reached, and spreads.
            Dim noDataOut As Double = outRaster.bandList(0).noDataValue
            ' The geometry type is read once here and tested again on each path before any
            ' seeding.
            Dim eType As wkbGeometryType = inLayer.geometryType

            ' The cell size scales every step, so a distance is cost times path length times this
            ' value: cost 2 over three straight steps of 10 gives 60.
            Dim dCell As Double = outRaster.cellSize
            ' flgResult carries the outcome of each setup step; the first False ends the chain and
            ' sends control to cont.
            Dim flgResult As Boolean

            ' Both grids are indexed x + y × iWidth and must hold iWidth × iHeight values.
            Dim grid(0) As Single
            Dim grid2(0) As Single

            ' Each ETR_RedimSingle call is asked for iWidth × iHeight values. Its Boolean gates
            ' the next step, so grid2 is tried only when grid succeeded, and the read only when
            ' both did.
            flgResult = ETR_RedimSingle(grid, iWidth, iHeight)
            If flgResult = True Then flgResult = ETR_RedimSingle(grid2, iWidth, iHeight)
            If flgResult = True Then
                ' Only the distance grid is read from a raster. grid2 has no raster and takes its
                ' values only from the seeding call.
                flgResult = outRaster.readBlock(0, 0, iWidth, iHeight, grid)
            End If

            ' A False from either allocation or from the read lands here. The disk path then
            ' starts over with fresh small buffers and a temporary raster in place of grid2.
            If flgResult = False Then GoTo cont

            ' Only 2D and 2.5D points pass; lines, polygons and every other geometry go to the
            ' Else branch.
            If eType = wkbGeometryType.wkbPoint Or eType = wkbGeometryType.wkbPoint25D Then
                ' String.Empty goes where ETR_CostAllocationSource passes the value field, and
                ' inLayer.valueField goes in the last slot.
                Dim arrPts() As clsXYZt = ETR_PointsToCellsW(inLayer.hLayer, outRaster, String.Empty, inLayer.valueField)
                ' A Nothing or empty point array skips seeding. The sweep still runs and spreads
                ' only from cells of outRaster that already held values other than noDataOut below
                ' dMaxCost.
                If Not arrPts Is Nothing Then
                    If arrPts.Length > 0 Then
                        ' noDataOut is the nodata given to the seeding, the same value the sweep
                        ' tests for.
                        flgResult = ETR_CostDistance_S(arrPts, grid, Nothing, grid2, iWidth, noDataOut)
                    End If
                End If
            Else
                ' Lines and polygons are refused here, before any sweep runs.
                Dim sErrMsg As String = "The input layer must be a Source layer (points only)." & ETR_GetErrorMsgLoc()
                ' The suggestion text is the same one the Catch below uses, so both failures read
                ' alike in the log.
                Dim sErrSug As String = "The tool was not able to initialize."
                ' The log call's result is stored but does not change what the function returns.
                Dim flgResult2 As Boolean = ETR_WriteLogEntry(sErrMsg, sErrSug, False)
                ' Returning here leaves outRaster as it was; so far it has only been read, never
                ' written.
                Return False
            End If

            ' The sweep gets noDataOut as distance nodata and has no cost nodata at all.
            flgResult = ETR_CostDistanceS(grid, grid2, noDataOut, iWidth, iHeight, dCell, dMaxCost, frmProg)
            ' Only a sweep that ran to a quiet round leads to the write; a failed sweep returns
            ' False with outRaster untouched.
            If flgResult = True Then
                ' The carried-cost grid is released before the write, since only distances are
                ' kept.
                grid2 = Nothing
                ' WriteFloatBlock receives the whole iWidth × iHeight grid, so every cell of
                ' outRaster is rewritten, reached or not.
                flgResult = outRaster.WriteFloatBlock(grid)
            End If
            ' The in-memory path always ends here, so a sweep or write failure is returned as it
            ' is and not retried on disk; only setup failures reach cont.
            Return flgResult
' Reached only by the GoTo after a failed allocation or read, before the layer's geometry has been
' tested.
cont:
            ' One-element arrays drop any large arrays from the failed attempt before the strip
            ' buffers are allocated.
            grid = New Single() {0}
            grid2 = New Single() {0}

            ' Temporary data goes in the workspace from ETR_GetWSTempFGDB, under a fresh name from
            ' ETR_GetTempRasterName.
            Dim TempFC As String = ETR_GetWSTempFGDB()
            Dim TempRasName As String = ETR_GetTempRasterName(, "")
            ' The full path is the workspace, gDataSetSep and the name, the form
            ' createFromRasterEmpty receives below.
            Dim outTempRasFC As String = TempFC & gDataSetSep & TempRasName
            Dim outTempClRas As New clsRaster

            ' The temporary raster takes grid2's place on disk, carrying the spreading cost
            ' values. It is shaped after outRaster.
            flgResult = outTempClRas.createFromRasterEmpty(outTempRasFC, outRaster)

            ' The layer has not yet been tested on this path, because the jump to cont comes
            ' before the first geometry test.
            If eType = wkbGeometryType.wkbPoint Or eType = wkbGeometryType.wkbPoint25D Then
                ' The same point query as the in-memory path, with String.Empty and the value
                ' field, again mapped onto outRaster's cells.
                Dim arrPts() As clsXYZt = ETR_PointsToCellsW(inLayer.hLayer, outRaster, String.Empty, inLayer.valueField)
                ' With no points, seeding is skipped but the strip sweep still runs over outRaster
                ' as it stands.
                If arrPts Is Nothing Then GoTo cont3
                If 0 >= arrPts.Length Then GoTo cont3
                ' The raster overload of the seeding takes the distance raster, Nothing in the
                ' allocation slot, and the temporary raster in the cost slot, the same order as
                ' the in-memory call.
                flgResult = ETR_CostDistance_S(arrPts, outRaster, Nothing, outTempClRas)
            Else
                Dim sErrMsg As String = "The input layer must be a Source layer (points only)." & ETR_GetErrorMsgLoc()
                Dim sErrSug As String = "The tool was not able to initialize."
                ' As in memory, a layer that is not points ends the tool before any raster is
                ' swept, with the message logged and False returned.
                Dim flgResult2 As Boolean = ETR_WriteLogEntry(sErrMsg, sErrSug, False)
                Return False
            End If
' Reached after seeding, or straight from the tests above when the point array is Nothing or
' empty.
cont3:
            ' Argument order is distance raster, then the temporary cost raster.
            flgResult = ETR_CostDistanceSInc(outRaster, outTempClRas, dMaxCost, frmProg)
            ' Only True returns here; False leaves the Try and reaches the Return False after End
            ' Try.
            If flgResult = True Then Return True
        Catch ex As Exception
            ' The exception's message with its location forms the logged text.
            Dim sErrMsg As String = ex.Message & ETR_GetErrorMsgLoc()
            Dim sErrSug As String = "The tool was not able to initialize."
            Dim flgResult2 As Boolean = ETR_WriteLogEntry(sErrMsg, sErrSug, False)
            ' Whichever path raised the exception, the caller sees only False.
            Return False
        End Try


        ' Reached when the strip sweep returns False, since success returns inside the Try.
        Return False
    End Function

    ''' <summary>
    ''' In-memory sweep with a carried cost. The step cost is the expanding cell's own gridCost
    ''' times the step length times dCellSize. That cost is copied into every cell reached, so
    ''' gridCost changes as the front moves. A cell's distance thus becomes its source's cost times
    ''' the length of its 8-direction path. With a source cost of 2 and dCellSize 10, a straight
    ''' neighbour gets 20, a diagonal one about 28.28, and a cell two straight steps away gets 40. A
    ''' cell cheaper to reach from another source takes that source's cost instead. Scan orders and
    ''' direction windows match ETR_CostDistanceR.
    ''' </summary>
    Public Function ETR_CostDistanceS(ByRef gridDistance() As Single, ByRef gridCost() As Single, _
            ByVal dNodata As Double, ByVal iWidth As Integer, ByVal iHeight As Integer, _
            ByVal dCellSize As Double, ByVal dMaxCost As Double, ByRef frmProg As frmRun) As Boolean

        ' An exception anywhere in the four sweeps, for instance an index past the end of a grid
        ' shorter than iWidth × iHeight, is logged under this function's name and gives False.
        Try
            ' frmProg may be Nothing; every progress call below is guarded, so the sweep runs the
            ' same without a form.
            If Not frmProg Is Nothing Then
                ' The step runs from 0 to 10, the range of the prog values 1 to 10 worked out
                ' below.
                frmProg.initStep("Process", "", 0, 10, 1)
                frmProg.Show()
                ' DoEvents lets the form paint once before the long loop; the sweeps call only
                ' updateProgress after this.
                System.Windows.Forms.Application.DoEvents()
            End If

            ' flgChange is cleared at the start of each round and set by any write in any of the
            ' four sweeps.
            Dim flgChange As Boolean = False
            ' pos counts sweeps across all rounds, four per round, and drives the bar only.
            Dim pos As Integer = 0

            ' Each round runs four sweeps in four scan orders. A path that turns against one
            ' sweep's order is carried on by a later sweep or a later round, so rounds repeat
            ' until nothing changes.
            Do
                flgChange = False
                pos += 1
                If Not frmProg Is Nothing Then
                    ' The bar wraps: pos 1 to 4 gives 2 to 5, pos 9 gives 10, and pos 10 gives 1.
                    ' It shows activity, not a share of the work done.
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If

                ' First sweep: rows top to bottom, each row left to right, pushing along
                ' directions 0 to 3. A value written ahead of the scan is read again later in the
                ' same sweep, so a front can cross the grid in one pass along these directions.
                For y As Integer = 0 To iHeight - 1
                    For x As Integer = 0 To iWidth - 1
                        ' The grid is row-major: with iWidth 100, cell (3, 2) sits at 3 + 2 × 100
                        ' = 203.
                        Dim index As Integer = x + y * iWidth
                        Dim posX As Integer
                        Dim posY As Integer

                        ' minVal is this cell's current distance, which may already have been
                        ' lowered earlier in this same sweep.
                        Dim minVal As Single = gridDistance(index)
                        ' A cell at or above dMaxCost does not spread.
                        If minVal < dMaxCost Then

                            ' Nodata is tested on its own because a negative nodata value passes
                            ' the limit test above.
                            If Not minVal = dNodata Then
                                ' The carried cost is read once per cell, so all four pushes from
                                ' it use the same rate.
                                Dim cCell As Single = gridCost(index)
                                For i As Integer = 0 To 3
                                    ' row(i) is added to x and col(i) to y, so direction i moves
                                    ' the cell by (row(i), col(i)).
                                    posX = x + row(i)
                                    posY = y + col(i)
                                    ' Both bounds are checked before the index is formed, so x+1
                                    ' at the right edge cannot land on the next row.
                                    If posX >= 0 And posX <= iWidth - 1 Then
                                        If posY >= 0 And posY <= iHeight - 1 Then
                                            ' The neighbour's index uses the same row-major layout
                                            ' as index.
                                            Dim j As Integer = posX + posY * iWidth
                                            ' There is no nodata test on costs here, so every
                                            ' neighbour inside the grid can be entered.
                                            Dim cCell2 As Single = (minVal + (cCell * diag(i) * dCellSize))
                                            ' A step past the limit is dropped, so cells beyond
                                            ' dMaxCost stay nodata.
                                            If cCell2 <= dMaxCost Then
                                                ' An unreached cell is taken outright. A less-than
                                                ' test alone would never replace a nodata lower than
                                                ' every distance.
                                                If gridDistance(j) = dNodata Then
                                                    gridDistance(j) = cCell2
                                                    ' The cost goes with the distance, so the neighbour
                                                    ' later spreads at the same rate. Writing one
                                                    ' without the other would mix the rates of two
                                                    ' sources.
                                                    gridCost(j) = cCell
                                                    ' One write anywhere is enough to run another full
                                                    ' round of all four sweeps.
                                                    flgChange = True
                                                Else
                                                    ' Only a strictly lower value wins, so on a tie the
                                                    ' cell keeps the source that reached it first in
                                                    ' sweep order.
                                                    If cCell2 < gridDistance(j) Then
                                                        ' A worked tie: if the cell already holds 40 and
                                                        ' this push also gives 40, the test fails and the
                                                        ' cell keeps its earlier source.
                                                        gridDistance(j) = cCell2
                                                        gridCost(j) = cCell
                                                        flgChange = True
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

                ' pos moves on once per sweep, so each round advances it by four.
                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' Second sweep, the reverse of the first, pushing along directions 4 to 7 toward
                ' x-1 and row y-1.
                For y As Integer = iHeight - 1 To 0 Step -1
                    ' Within each row x runs right to left, so a value pushed toward x-1 is met
                    ' again in the same row.
                    For x As Integer = iWidth - 1 To 0 Step -1
                        Dim index As Integer = x + y * iWidth
                        Dim posX As Integer
                        Dim posY As Integer

                        ' The checks follow the first sweep's order: the limit, then nodata, then
                        ' the bounds on both axes.
                        Dim minVal As Single = gridDistance(index)
                        If minVal < dMaxCost Then

                            If Not minVal = dNodata Then
                                Dim cCell As Single = gridCost(index)
                                ' The scan order here follows directions 4 to 7, so a value pushed
                                ' along them is read again later in this sweep.
                                For i As Integer = 4 To 7
                                    posX = x + row(i)
                                    posY = y + col(i)
                                    If posX >= 0 And posX <= iWidth - 1 Then
                                        If posY >= 0 And posY <= iHeight - 1 Then
                                            Dim j As Integer = posX + posY * iWidth
                                            ' Same step rule as the first sweep: minVal 20, cCell
                                            ' 2, a straight step and dCellSize 10 give 40.
                                            Dim cCell2 As Single = (minVal + (cCell * diag(i) * dCellSize))
                                            ' With dMaxCost 35, that 40 would fail this test and
                                            ' the neighbour would be left as it was.
                                            If cCell2 <= dMaxCost Then
                                                If gridDistance(j) = dNodata Then
                                                    gridDistance(j) = cCell2
                                                    gridCost(j) = cCell
                                                    flgChange = True
                                                Else
                                                    If cCell2 < gridDistance(j) Then
                                                        gridDistance(j) = cCell2
                                                        gridCost(j) = cCell
                                                        flgChange = True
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
                ' Third sweep by columns right to left, each in ascending y, pushing along
                ' directions 2 to 5 toward y+1 and column x-1.
                For x As Integer = iWidth - 1 To 0 Step -1
                    ' For each column, y runs top to bottom. A push toward y+1 is read again in
                    ' the same column, and a push toward x-1 lands in the column visited next.
                    For y As Integer = 0 To iHeight - 1
                        ' The whole grid is in memory, so the row-major index is the same as in
                        ' the row sweeps even though the scan goes by columns.
                        Dim index As Integer = x + y * iWidth
                        Dim posX As Integer
                        Dim posY As Integer

                        Dim minVal As Single = gridDistance(index)
                        If minVal < dMaxCost Then

                            If Not minVal = dNodata Then
                                Dim cCell As Single = gridCost(index)
                                ' Directions 2 to 5 take two from each row sweep's set. Under this
                                ' column order a value they write is read again later in the same
                                ' column or in the next column visited.
                                For i As Integer = 2 To 5
                                    posX = x + row(i)
                                    posY = y + col(i)
                                    If posX >= 0 And posX <= iWidth - 1 Then
                                        If posY >= 0 And posY <= iHeight - 1 Then
                                            Dim j As Integer = posX + posY * iWidth
                                            Dim cCell2 As Single = (minVal + (cCell * diag(i) * dCellSize))
                                            If cCell2 <= dMaxCost Then
                                                If gridDistance(j) = dNodata Then
                                                    gridDistance(j) = cCell2
                                                    gridCost(j) = cCell
                                                    flgChange = True
                                                Else
                                                    If cCell2 < gridDistance(j) Then
                                                        gridDistance(j) = cCell2
                                                        gridCost(j) = cCell
                                                        flgChange = True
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
                ' Fourth sweep by columns left to right, each in descending y, pushing along
                ' directions 6 to 9 toward y-1 and column x+1.
                For x As Integer = 0 To iWidth - 1
                    ' Columns left to right, each bottom to top, the mirror of the third sweep's
                    ' order.
                    For y As Integer = iHeight - 1 To 0 Step -1
                        Dim index As Integer = x + y * iWidth
                        Dim posX As Integer
                        Dim posY As Integer

                        Dim minVal As Single = gridDistance(index)
                        ' As in every sweep, a cell at or beyond the limit neither spreads nor has
                        ' its cost read.
                        If minVal < dMaxCost Then

                            If Not minVal = dNodata Then
                                Dim cCell As Single = gridCost(index)
                                For i As Integer = 6 To 9
                                    posX = x + row(i)
                                    posY = y + col(i)
                                    If posX >= 0 And posX <= iWidth - 1 Then
                                        If posY >= 0 And posY <= iHeight - 1 Then
                                            Dim j As Integer = posX + posY * iWidth
                                            Dim cCell2 As Single = (minVal + (cCell * diag(i) * dCellSize))
                                            If cCell2 <= dMaxCost Then
                                                If gridDistance(j) = dNodata Then
                                                    gridDistance(j) = cCell2
                                                    gridCost(j) = cCell
                                                    flgChange = True
                                                Else
                                                    If cCell2 < gridDistance(j) Then
                                                        gridDistance(j) = cCell2
                                                        gridCost(j) = cCell
                                                        flgChange = True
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
                ' All eight directions were tried from every cell this round, so a round with no
                ' write ends the loop.
                If flgChange = False Then Exit Do

            Loop

            ' Reached only after a round with no write; the grids then hold the final distances
            ' and their carried costs.
            Return True
        Catch ex As Exception
            Dim sErrMsg As String = ex.Message & ETR_GetErrorMsgLoc()
            ' The suggestion text names this function, so the log shows which sweep failed.
            Dim sErrSug As String = "<.>ETR_CostDistanceS"
            ETR_WriteLogEntry(sErrMsg, sErrSug, False)
            ' On False the caller in this file skips its write and returns False.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Disk form of ETR_CostDistanceS. Strip sizes, overlap and order follow ETR_CostDistanceRInc.
    ''' The carried cost changes during the sweep, so costRaster is written back with each strip as
    ''' well as distRaster.
    ''' </summary>
    Public Function ETR_CostDistanceSInc(ByRef distRaster As clsRaster, ByRef costRaster As clsRaster, _
        ByVal dMaxCost As Double, ByRef frmProg As frmRun) As Boolean

        ' The buffers are declared before the Try and start at one element; each strip reallocates
        ' them to its own size.
        Dim grid(0) As Single
        Dim grid2(0) As Single
        Try
            If Not frmProg Is Nothing Then
                frmProg.initStep("Process", "", 0, 10, 1)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            ' Sizes come from costRaster, but every window is read from both rasters at the same
            ' offsets. The caller in this file makes costRaster from outRaster and passes
            ' outRaster as distRaster, so the two match.
            Dim iWidth As Integer = costRaster.sizeX
            Dim iHeight As Integer = costRaster.sizeY
            ' The buffers hold Singles, so the tests below compare against CSng(noDataDist), the
            ' nodata as the buffer stores it.
            Dim noDataDist As Double = distRaster.bandList(0).noDataValue
            Dim noDataCost As Double = costRaster.bandList(0).noDataValue
            ' Cell size comes from distRaster, which is outRaster in the caller.
            Dim dCell As Double = distRaster.cellSize

            ' A width of 3000 gives 1398 rows per step and strips of 1399 rows. A width or height
            ' above 4194304 gives a zero step, the integer division throws, and the Catch returns
            ' False.
            Dim inc As Integer = BufferLimit \ iWidth
            ' Example: a height of 3000 with inc 1398 gives 3000 \ 1398 + 1 = 3 strips, at rows 0,
            ' 1398 and 2796, the last 204 rows tall.
            Dim intBlocksY As Integer = iHeight \ inc + 1
            ' inc2 is the column step of the vertical strips, found from the height just as inc
            ' was from the width, so a column buffer holds about as many values as a row buffer.
            Dim inc2 As Integer = BufferLimit \ iHeight
            ' Example: a width of 5000 with inc2 1398 gives 4 column strips, starting at 0, 1398,
            ' 2796 and 4194, the last 806 columns wide.
            Dim intBlocksX As Integer = iWidth \ inc2 + 1

            ' flgChange collects writes from every strip of all four sweeps in the round.
            Dim flgChange As Boolean = False
            Dim pos As Integer = 0
            ' Each round runs four strip sweeps in the four in-memory scan orders, repeated until
            ' a whole round writes nothing.
            Do
                flgChange = False
                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If

                ' First sweep, strips top to bottom. Each strip's bottom row is the next strip's
                ' first row, which that strip scans first, so a value written there is carried on
                ' at once.
                For py As Integer = 0 To intBlocksY - 1
                    ' Strips start inc rows apart; with inc 1398, strip 1 starts at row 1398, the
                    ' last row of strip 0.
                    Dim offY As Integer = py * inc
                    ' The extra row makes neighbouring strips share one row, through which values
                    ' cross the seam.
                    Dim incY As Integer = inc + 1
                    Dim npy As Integer = offY + incY
                    ' The last strip is cut at the raster edge. When iHeight is an exact multiple
                    ' of inc, it starts at iHeight and incY comes out 0.
                    If npy > iHeight Then incY = iHeight - offY

                    ' Shrinking and collecting first keeps the previous strip's buffers from being
                    ' held while the next are allocated.
                    ReDim grid(0)
                    ReDim grid2(0)
                    GC.Collect()
                    ' Each buffer then holds iWidth × incY values, e.g. 3000 × 1399 = 4,197,000.
                    ' With incY 0 the upper bound is -1 and the buffer is empty.
                    ReDim grid((iWidth * incY) - 1)
                    ReDim grid2((iWidth * incY) - 1)

                    ' grid holds the carried costs and grid2 the distances.
                    Dim flgRes1 As Boolean = costRaster.readBlock(0, offY, iWidth, incY, grid)
                    Dim flgRes2 As Boolean = distRaster.readBlock(0, offY, iWidth, incY, grid2)
                    ' A zero-row strip is exempt from the read test, so the empty last strip
                    ' passes with no cells to scan.
                    If incY > 0 And (flgRes1 = False Or flgRes2 = False) Then Return False

                    ' y is local to the strip: buffer row y is raster row offY + y.
                    For y As Integer = 0 To incY - 1
                        For x As Integer = 0 To iWidth - 1
                            ' The local index uses the full width, since row strips span every
                            ' column.
                            Dim index As Integer = x + y * iWidth
                            Dim posX As Integer
                            Dim posY As Integer

                            Dim minVal As Single = grid2(index)
                            If minVal < dMaxCost Then

                                If Not minVal = CSng(noDataDist) Then
                                    Dim cCell As Single = grid(index)

                                    ' Directions 0 to 3, as in the first in-memory sweep.
                                    For i As Integer = 0 To 3
                                        posX = x + row(i)
                                        posY = y + col(i)
                                        ' The x bound is the full width, so horizontal moves stay
                                        ' inside one strip.
                                        If posX >= 0 And posX <= iWidth - 1 Then
                                            ' The bound is the strip's own height, so a neighbour
                                            ' in the next strip is left to that strip's pass.
                                            If posY >= 0 And posY <= incY - 1 Then
                                                ' j uses the same strip-local layout as index.
                                                Dim j As Integer = posX + posY * iWidth
                                                ' Same step as in memory: the expanding cell's own
                                                ' cost times length times cell size, with no test on
                                                ' the neighbour's cost.
                                                Dim cCell2 As Single = (minVal + (cCell * diag(i) * dCell))
                                                If cCell2 <= dMaxCost Then
                                                    If grid2(j) = CSng(noDataDist) Then
                                                        grid2(j) = cCell2
                                                        ' The cost is copied into the buffer so it spreads
                                                        ' from this neighbour in later steps of the same
                                                        ' strip.
                                                        grid(j) = cCell
                                                        ' A change in any strip, even the last, runs the
                                                        ' whole round again over every strip.
                                                        flgChange = True
                                                    Else
                                                        If cCell2 < grid2(j) Then
                                                            grid2(j) = cCell2
                                                            grid(j) = cCell
                                                            flgChange = True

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

                    ' Both rasters are written before the next strip is read, so the shared row
                    ' hands over distance and cost together.
                    Dim flgRes3 As Boolean = distRaster.writeBlock(0, offY, iWidth, incY, grid2)
                    ' Without this write the carried cost would be lost at the end of the strip,
                    ' and the next read would bring back the old value.
                    Dim flgRes4 As Boolean = costRaster.writeBlock(0, offY, iWidth, incY, grid)
                Next

                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' The reverse row sweep walks strips from the bottom up, as directions 4 to 7
                ' move.
                For py As Integer = intBlocksY - 1 To 0 Step -1
                    ' Same strip layout as the first sweep, now visited from the last strip up.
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

                    ' Inside the strip, rows run bottom to top and x right to left. The strip's
                    ' top row, shared with the strip above, is finished last and is the first row
                    ' that strip scans.
                    For y As Integer = incY - 1 To 0 Step -1
                        For x As Integer = iWidth - 1 To 0 Step -1
                            Dim index As Integer = x + y * iWidth
                            Dim posX As Integer
                            Dim posY As Integer

                            Dim minVal As Single = grid2(index)
                            If minVal < dMaxCost Then

                                If Not minVal = CSng(noDataDist) Then
                                    Dim cCell As Single = grid(index)
                                    ' Directions 4 to 7, as in the second in-memory sweep.
                                    For i As Integer = 4 To 7
                                        posX = x + row(i)
                                        posY = y + col(i)
                                        If posX >= 0 And posX <= iWidth - 1 Then
                                            ' A neighbour above the strip's first row is outside
                                            ' this buffer. The strip above holds that first row as
                                            ' its last, and pushes from it when scanned next.
                                            If posY >= 0 And posY <= incY - 1 Then
                                                Dim j As Integer = posX + posY * iWidth
                                                Dim cCell2 As Single = (minVal + (cCell * diag(i) * dCell))
                                                If cCell2 <= dMaxCost Then
                                                    If grid2(j) = CSng(noDataDist) Then
                                                        grid2(j) = cCell2
                                                        grid(j) = cCell
                                                        flgChange = True
                                                    Else
                                                        If cCell2 < grid2(j) Then
                                                            grid2(j) = cCell2
                                                            grid(j) = cCell
                                                            flgChange = True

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

                    ' Both writes happen before the loop moves up, so the next read sees this
                    ' strip's shared row.
                    Dim flgRes3 As Boolean = distRaster.writeBlock(0, offY, iWidth, incY, grid2)
                    Dim flgRes4 As Boolean = costRaster.writeBlock(0, offY, iWidth, incY, grid)
                Next

                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' Column strips are inc2 + 1 columns wide and the full height. This sweep walks
                ' them right to left, as directions 2 to 5 move.
                For px As Integer = intBlocksX - 1 To 0 Step -1
                    ' Column strips start inc2 columns apart and take inc2 + 1 columns, so
                    ' neighbouring strips share one column.
                    Dim offX As Integer = px * inc2
                    Dim incX As Integer = inc2 + 1
                    Dim npx As Integer = offX + incX
                    If npx > iWidth Then incX = iWidth - offX

                    ReDim grid(0)
                    ReDim grid2(0)
                    GC.Collect()
                    ' A column buffer holds iHeight × incX values, incX to a row.
                    ReDim grid((iHeight * incX) - 1)
                    ReDim grid2((iHeight * incX) - 1)

                    ' The window is incX columns from offX over the full height, read from both
                    ' rasters at the same place.
                    Dim flgRes1 As Boolean = costRaster.readBlock(offX, 0, incX, iHeight, grid)
                    Dim flgRes2 As Boolean = distRaster.readBlock(offX, 0, incX, iHeight, grid2)
                    ' As with row strips, a zero-width last strip skips the read test.
                    If incX > 0 And (flgRes1 = False Or flgRes2 = False) Then Return False

                    ' Columns of the strip run right to left and each column top to bottom. The
                    ' shared left column is finished last and is the first column the strip to its
                    ' left scans.
                    For x As Integer = incX - 1 To 0 Step -1
                        For y As Integer = 0 To iHeight - 1
                            ' The row length in a vertical strip buffer is incX.
                            Dim index As Integer = x + y * incX
                            Dim posX As Integer
                            Dim posY As Integer

                            Dim minVal As Single = grid2(index)
                            If minVal < dMaxCost Then

                                If Not minVal = CSng(noDataDist) Then
                                    Dim cCell As Single = grid(index)
                                    ' Directions 2 to 5, as in the third in-memory sweep.
                                    For i As Integer = 2 To 5
                                        posX = x + row(i)
                                        posY = y + col(i)
                                        ' The x bound is the strip width, so a step past the
                                        ' strip's left column waits for the next strip.
                                        If posX >= 0 And posX <= incX - 1 Then
                                            If posY >= 0 And posY <= iHeight - 1 Then
                                                ' j uses incX as the row length, the same layout as
                                                ' index.
                                                Dim j As Integer = posX + posY * incX
                                                Dim cCell2 As Single = (minVal + (cCell * diag(i) * dCell))
                                                If cCell2 <= dMaxCost Then
                                                    If grid2(j) = CSng(noDataDist) Then
                                                        grid2(j) = cCell2
                                                        grid(j) = cCell
                                                        flgChange = True
                                                    Else
                                                        If cCell2 < grid2(j) Then
                                                            grid2(j) = cCell2
                                                            grid(j) = cCell
                                                            flgChange = True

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

                    ' Both column windows are written back before the strip to the left is read.
                    Dim flgRes3 As Boolean = distRaster.writeBlock(offX, 0, incX, iHeight, grid2)
                    Dim flgRes4 As Boolean = costRaster.writeBlock(offX, 0, incX, iHeight, grid)
                Next

                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' The last sweep walks strips left to right, matching directions 6 to 9.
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

                    ' Columns now run left to right and each column bottom to top. The shared
                    ' right column is finished last and read first by the strip to the right.
                    For x As Integer = 0 To incX - 1
                        For y As Integer = iHeight - 1 To 0 Step -1
                            Dim index As Integer = x + y * incX
                            Dim posX As Integer
                            Dim posY As Integer

                            Dim minVal As Single = grid2(index)
                            If minVal < dMaxCost Then

                                If Not minVal = CSng(noDataDist) Then
                                    Dim cCell As Single = grid(index)
                                    ' Directions 6 to 9, as in the fourth in-memory sweep.
                                    For i As Integer = 6 To 9
                                        posX = x + row(i)
                                        posY = y + col(i)
                                        ' A step past the strip's right column is taken when the
                                        ' next strip scans the shared column.
                                        If posX >= 0 And posX <= incX - 1 Then
                                            If posY >= 0 And posY <= iHeight - 1 Then
                                                Dim j As Integer = posX + posY * incX
                                                Dim cCell2 As Single = (minVal + (cCell * diag(i) * dCell))
                                                If cCell2 <= dMaxCost Then
                                                    If grid2(j) = CSng(noDataDist) Then
                                                        grid2(j) = cCell2
                                                        grid(j) = cCell
                                                        flgChange = True
                                                    Else
                                                        If cCell2 < grid2(j) Then
                                                            grid2(j) = cCell2
                                                            grid(j) = cCell
                                                            flgChange = True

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

                    ' After the last strip of this sweep the round is complete and flgChange
                    ' decides whether another runs.
                    Dim flgRes3 As Boolean = distRaster.writeBlock(offX, 0, incX, iHeight, grid2)
                    Dim flgRes4 As Boolean = costRaster.writeBlock(offX, 0, incX, iHeight, grid)
                Next

                ' The loop ends only after a round in which no strip wrote anything.
                If flgChange = False Then Exit Do

            Loop

            ' The last strip's buffers are shrunk and collected before returning.
            ReDim grid(0)
            ReDim grid2(0)
            GC.Collect()
            ' True means the loop settled: distRaster holds the distances and costRaster the
            ' carried costs.
            Return True
        Catch ex As Exception
            Dim sErrMsg As String = ex.Message & ETR_GetErrorMsgLoc()
            ' The suggestion text names this function for the log.
            Dim sErrSug As String = "<.>ETR_CostDistanceSInc"
            Dim flgResult2 As Boolean = ETR_WriteLogEntry(sErrMsg, sErrSug, False)
            ' A failure leaves both rasters with whatever strips were already written back.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Allocation from point sources with a carried cost. The spread is the same as in
    ''' ETR_CostDistanceSource, but allocRaster receives, for each cell, the allocation value of the
    ''' source that reached it cheapest. Distances and carried costs are working data only.
    ''' </summary>
    Public Function ETR_CostAllocationSource(ByRef inLayer As clsLayer, ByRef allocRaster As clsRaster, ByVal sWeightField As String, _
    ByVal dMaxCost As Double, ByRef frmProg As frmRun) As Boolean

        ' As in ETR_CostDistanceSource, an escaping exception is logged and returns False; it does
        ' not divert to the disk path.
        Try

            ' A limit of zero becomes Single.MaxValue, meaning no limit.
            If dMaxCost = 0 Then dMaxCost = 3.4028234663852886E+38

            ' allocRaster sets the size of all three working grids and the shape of both temporary
            ' rasters.
            Dim iWidth As Integer = allocRaster.sizeX
            Dim iHeight As Integer = allocRaster.sizeY
            ' The cell size also comes from allocRaster, the only raster the caller supplies.
            Dim dCell As Double = allocRaster.cellSize
            ' Distance and cost nodata are both fixed at the most negative Single, independent of
            ' any raster.
            Dim noDataLayer As Double = -3.4028234663852886E+38
            Dim noDataAlloc As Double = allocRaster.bandList(0).noDataValue
            Dim noDataCost As Double = -3.4028234663852886E+38
            Dim eType As wkbGeometryType = inLayer.geometryType
            Dim flgResult As Boolean

            ' grid holds distances and grid2 carried costs, the same roles as in
            ' ETR_CostDistanceSource.
            Dim grid(0) As Single
            Dim grid2(0) As Single
            ' Allocation labels are Integers, so they get their own Integer grid of the same
            ' shape.
            Dim gridAlloc(0) As Integer

            ' The three allocations run in order, each only when the previous succeeded; the first
            ' failure leaves flgResult False.
            flgResult = ETR_RedimSingle(grid, iWidth, iHeight)
            If flgResult = True Then flgResult = ETR_RedimSingle(grid2, iWidth, iHeight)
            If flgResult = True Then flgResult = ETR_RedimInteger(gridAlloc, iWidth, iHeight)
            If flgResult = True Then
                ' allocRaster's contents are the starting allocation values, and cells never
                ' reached keep what was read.
                flgResult = allocRaster.readBlock(0, 0, iWidth, iHeight, gridAlloc)
                ' The distance grid has no raster; it is set from noDataLayer, the constant the
                ' sweep is given for its nodata test.
                If flgResult = True Then flgResult = ETR_InitSingle(grid, noDataLayer)
            End If

            ' A failed allocation, read or fill switches to the disk path with two temporary
            ' rasters.
            If flgResult = False Then GoTo cont

            If eType = wkbGeometryType.wkbPoint Or eType = wkbGeometryType.wkbPoint25D Then
                ' Both inLayer.valueField and sWeightField are passed here, where
                ' ETR_CostDistanceSource passes String.Empty and the value field.
                Dim arrPts() As clsXYZt = ETR_PointsToCellsW(inLayer.hLayer, allocRaster, inLayer.valueField, sWeightField)
                ' A Nothing or empty array skips seeding. grid then holds only noDataLayer,
                ' nothing spreads, and gridAlloc is written back as it was read.
                If Not arrPts Is Nothing Then
                    If arrPts.Length > 0 Then
                        ' The order is distance grid, allocation grid, carried-cost grid.
                        flgResult = ETR_CostDistance_S(arrPts, grid, gridAlloc, grid2, iWidth, noDataCost)
                    End If
                End If
            Else
                ' As in ETR_CostDistanceSource, a layer that is not points is refused before any
                ' sweep, with allocRaster only read.
                Dim sErrMsg As String = "The input layer must be a Source layer (points only)." & ETR_GetErrorMsgLoc()
                Dim sErrSug As String = "The tool was not able to initialize."
                Dim flgResult2 As Boolean = ETR_WriteLogEntry(sErrMsg, sErrSug, False)
                ' Nothing has been written to allocRaster at this point.
                Return False
            End If

            ' Argument order here is allocation, distance, cost, which differs from
            ' ETR_CostAllocR.
            flgResult = ETR_CostAllocS(gridAlloc, grid, grid2, noDataLayer, iWidth, iHeight, dCell, dMaxCost, frmProg)
            ' Only after a successful sweep are the float grids dropped and the allocations
            ' written.
            If flgResult = True Then
                grid2 = Nothing
                grid = Nothing
                ' Only gridAlloc reaches a raster; distances and carried costs end with the
                ' working grids.
                flgResult = allocRaster.WriteIntBlock(gridAlloc)
            End If
            ' A sweep or write failure here is returned, not retried on disk; only setup failures
            ' reach cont.
            Return flgResult
' Reached only by the GoTo after a failed allocation, read or fill, before the geometry test.
cont:
            ' One-element arrays replace all three grids so the large ones from the failed attempt
            ' can be released.
            grid = New Single() {0}
            grid2 = New Single() {0}
            gridAlloc = New Integer() {0}

            ' Both temporary rasters go in the workspace from ETR_GetWSTempFGDB, each under its
            ' own name.
            Dim TempFC As String = ETR_GetWSTempFGDB()
            Dim TempRasName As String = ETR_GetTempRasterName(, "")
            Dim outTempRasFC As String = TempFC & gDataSetSep & TempRasName
            Dim outTempClRas As New clsRaster
            ' Two temporary Float32 rasters are shaped after allocRaster: this one carries costs
            ' and the next one distances.
            flgResult = outTempClRas.createFromRaster(outTempRasFC, allocRaster, DataType.GDT_Float32)

            ' A second call to ETR_GetTempRasterName gives the distance raster a name apart from
            ' the cost raster's.
            Dim outTempRasFC2 As String = TempFC & gDataSetSep & ETR_GetTempRasterName(, "")
            Dim outTempClRas2 As New clsRaster
            ' This Float32 raster holds distances. The allocations are swept in allocRaster
            ' itself, so no third temporary is made.
            flgResult = outTempClRas2.createFromRaster(outTempRasFC2, allocRaster, DataType.GDT_Float32)

            ' As in ETR_CostDistanceSource, the geometry test has not yet run on this path.
            If eType = wkbGeometryType.wkbPoint Or eType = wkbGeometryType.wkbPoint25D Then
                ' Same fields as the in-memory query, against allocRaster.
                Dim arrPts() As clsXYZt = ETR_PointsToCellsW(inLayer.hLayer, allocRaster, inLayer.valueField, sWeightField)
                If Not arrPts Is Nothing Then
                    ' When arrPts is Nothing, the If is skipped and control also reaches cont3, so
                    ' the sweep runs without seeding.
                    If 0 >= arrPts.Length Then GoTo cont3
                    ' The order is distance raster, allocation raster, cost raster.
                    flgResult = ETR_CostDistance_S(arrPts, outTempClRas2, allocRaster, outTempClRas)
                End If
            Else
                ' The disk path refuses a layer that is not points with the same message as the
                ' in-memory path.
                Dim sErrMsg As String = "The input layer must be a Source layer (points only)." & ETR_GetErrorMsgLoc()
                Dim sErrSug As String = "The tool was not able to initialize."
                Dim flgResult2 As Boolean = ETR_WriteLogEntry(sErrMsg, sErrSug, False)
                ' The sweep is never reached for such a layer.
                Return False
            End If
' Reached after seeding, directly with an empty point array, or by falling through when the array
' is Nothing.
cont3:
            ' Argument order is allocation raster, temporary distance raster, temporary cost
            ' raster.
            flgResult = ETR_CostAllocSInc(allocRaster, outTempClRas2, outTempClRas, dMaxCost, frmProg)
            ' When the sweep returns False, control reaches End Function and the function returns
            ' Boolean's default, False.
            If flgResult = True Then Return True


        Catch ex As Exception
            ' The exception's message with its location forms the logged text.
            Dim sErrMsg As String = ex.Message & ETR_GetErrorMsgLoc()
            Dim sErrSug As String = "The tool was not able to initialize."
            Dim flgResult2 As Boolean = ETR_WriteLogEntry(sErrMsg, sErrSug, False)
            ' Whichever path raised the exception, the caller sees only False.
            Return False
        End Try

    End Function


    ''' <summary>
    ''' In-memory allocation sweep with a carried cost. It applies ETR_CostDistanceS's step rule and
    ''' copies the spreading cell's allocation along with its distance and cost. Note that the
    ''' allocation grid comes first in the parameter list. Only a strictly lower distance wins, so
    ''' ties keep the source that arrived first in sweep order.
    ''' </summary>
    Public Function ETR_CostAllocS(ByRef gridAlloc() As Integer, ByRef gridDistance() As Single, ByRef gridCost() As Single, _
            ByVal dNodataDist As Double, ByVal iWidth As Integer, ByVal iHeight As Integer, _
            ByVal dCellSize As Double, ByVal dMaxCost As Double, ByRef frmProg As frmRun) As Boolean

        ' An exception in any of the four sweeps is logged under this function's name and gives
        ' False.
        Try
            If Not frmProg Is Nothing Then
                frmProg.initStep("Process", "", 0, 10, 1)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            ' flgChange is cleared each round and set by any write of distance, cost and label.
            Dim flgChange As Boolean = False
            Dim pos As Integer = 0

            ' Rounds of four sweeps repeat until one writes nothing, in the same scan orders as
            ' ETR_CostDistanceS.
            Do
                flgChange = False
                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If

                ' First sweep: rows top to bottom, x left to right, directions 0 to 3.
                For y As Integer = 0 To iHeight - 1
                    For x As Integer = 0 To iWidth - 1
                        Dim index As Integer = x + y * iWidth
                        Dim posX As Integer
                        Dim posY As Integer

                        Dim minVal As Single = gridDistance(index)
                        ' The label is read once per cell, before its pushes, so every neighbour
                        ' reached from this cell in this visit gets the same label.
                        Dim alloc As Integer = gridAlloc(index)
                        If minVal < dMaxCost Then

                            ' The caller passes -3.4028234663852886E+38, the most negative Single,
                            ' both as the fill of the distance grid and as this value, so
                            ' unreached cells match it exactly.
                            If Not minVal = dNodataDist Then
                                Dim cCell As Single = gridCost(index)
                                For i As Integer = 0 To 3
                                    posX = x + row(i)
                                    posY = y + col(i)
                                    If posX >= 0 And posX <= iWidth - 1 Then
                                        If posY >= 0 And posY <= iHeight - 1 Then
                                            Dim j As Integer = posX + posY * iWidth
                                            ' The Double sum is narrowed to Single here; e.g.
                                            ' minVal 20, cCell 2, a straight step and dCellSize 10
                                            ' give 40.
                                            Dim cCell2 As Single = CType((minVal + (cCell * diag(i) * dCellSize)), Single)
                                            If cCell2 <= dMaxCost Then
                                                ' gridDistance(j) is widened to Double for this
                                                ' test, and the most negative Single widens without
                                                ' change, so an unreached neighbour always compares
                                                ' equal.
                                                If gridDistance(j) = dNodataDist Then
                                                    gridDistance(j) = cCell2
                                                    gridCost(j) = cCell
                                                    ' All three values move together. A cell's
                                                    ' allocation, distance and carried cost must always
                                                    ' come from the same source.
                                                    gridAlloc(j) = alloc
                                                    flgChange = True
                                                Else
                                                    If cCell2 < gridDistance(j) Then
                                                        gridDistance(j) = cCell2
                                                        gridCost(j) = cCell
                                                        ' A strictly lower distance moves the cell to this
                                                        ' source: distance, cost and label are all replaced
                                                        ' together.
                                                        gridAlloc(j) = alloc
                                                        flgChange = True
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
                ' Second sweep: rows bottom to top, x right to left, directions 4 to 7.
                For y As Integer = iHeight - 1 To 0 Step -1
                    For x As Integer = iWidth - 1 To 0 Step -1
                        Dim index As Integer = x + y * iWidth
                        Dim posX As Integer
                        Dim posY As Integer

                        Dim minVal As Single = gridDistance(index)
                        ' As in the first sweep, the label is read before the pushes from this
                        ' cell.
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
                                            Dim cCell2 As Single = CType((minVal + (cCell * diag(i) * dCellSize)), Single)
                                            If cCell2 <= dMaxCost Then
                                                If gridDistance(j) = dNodataDist Then
                                                    gridDistance(j) = cCell2
                                                    gridCost(j) = cCell
                                                    gridAlloc(j) = alloc
                                                    flgChange = True
                                                Else
                                                    If cCell2 < gridDistance(j) Then
                                                        gridDistance(j) = cCell2
                                                        gridCost(j) = cCell
                                                        gridAlloc(j) = alloc
                                                        flgChange = True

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
                ' Third sweep: columns right to left, each top to bottom, directions 2 to 5, still
                ' with the row-major index.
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
                                            Dim cCell2 As Single = CType((minVal + (cCell * diag(i) * dCellSize)), Single)
                                            If cCell2 <= dMaxCost Then
                                                If gridDistance(j) = dNodataDist Then
                                                    gridDistance(j) = cCell2
                                                    gridCost(j) = cCell
                                                    gridAlloc(j) = alloc
                                                    flgChange = True
                                                Else
                                                    If cCell2 < gridDistance(j) Then
                                                        gridDistance(j) = cCell2
                                                        gridCost(j) = cCell
                                                        gridAlloc(j) = alloc
                                                        flgChange = True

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
                ' Fourth sweep: columns left to right, each bottom to top, directions 6 to 9.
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
                                            ' The narrowing to Single is implicit here and gives
                                            ' the same value as the CType in the other sweeps.
                                            Dim cCell2 As Single = (minVal + (cCell * diag(i) * dCellSize))
                                            If cCell2 <= dMaxCost Then
                                                If gridDistance(j) = dNodataDist Then
                                                    gridDistance(j) = cCell2
                                                    gridCost(j) = cCell
                                                    gridAlloc(j) = alloc
                                                    flgChange = True
                                                Else
                                                    If cCell2 < gridDistance(j) Then
                                                        gridDistance(j) = cCell2
                                                        gridCost(j) = cCell
                                                        gridAlloc(j) = alloc
                                                        flgChange = True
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
                ' A round with no write ends the loop; each reached cell's label is then that of
                ' the source with the lowest distance found.
                If flgChange = False Then Exit Do
            Loop
            Return True
        Catch ex As Exception
            Dim sErrMsg As String = ex.Message & ETR_GetErrorMsgLoc()
            ' The suggestion text names this function for the log.
            Dim sErrSug As String = "<.>ETR_CostAllocS"
            Dim flgResult2 As Boolean = ETR_WriteLogEntry(sErrMsg, sErrSug, False)
            ' On False the caller skips writing allocRaster and returns False.
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Disk form of ETR_CostAllocS. Strips are laid out as in ETR_CostDistanceSInc, with three
    ''' rasters read at the same window and all three written back per strip.
    ''' </summary>
    Public Function ETR_CostAllocSInc(ByRef allocRaster As clsRaster, ByRef distRaster As clsRaster, ByRef costRaster As clsRaster, _
        ByVal dMaxCost As Double, ByRef frmProg As frmRun) As Boolean

        ' grid carries costs, grid2 distances and grid3 labels. All start at one element and are
        ' resized for each strip.
        Dim grid(0) As Single
        Dim grid2(0) As Single
        Dim grid3(0) As Integer
        Try
            If Not frmProg Is Nothing Then
                frmProg.initStep("Process", "", 0, 10, 1)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            ' Sizes come from costRaster. The caller shapes both temporary rasters after
            ' allocRaster, so all three rasters share one window at every offset.
            Dim iWidth As Integer = costRaster.sizeX
            Dim iHeight As Integer = costRaster.sizeY
            ' The distance nodata, narrowed with CSng, is what marks an unreached cell in the
            ' tests below.
            Dim noDataDist As Double = distRaster.bandList(0).noDataValue
            Dim noDataCost As Double = costRaster.bandList(0).noDataValue
            Dim noDataAlloc As Double = allocRaster.bandList(0).noDataValue

            ' Cell size comes from distRaster, which is shaped after allocRaster.
            Dim dCell As Double = distRaster.cellSize

            ' The strip arithmetic matches ETR_CostDistanceSInc. A width or height above 4194304
            ' gives a zero step, and the division throws into the Catch.
            Dim inc As Integer = BufferLimit \ iWidth
            ' Example: width and height 3000 give inc 1398, three row strips and, from inc2, three
            ' column strips.
            Dim intBlocksY As Integer = iHeight \ inc + 1
            Dim inc2 As Integer = BufferLimit \ iHeight
            Dim intBlocksX As Integer = iWidth \ inc2 + 1
            ' flagChanged plays the part of flgChange in ETR_CostDistanceSInc.
            Dim flagChanged As Boolean = False
            Dim pos As Integer = 0

            Do
                flagChanged = False
                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If

                ' First sweep: strips top to bottom, directions 0 to 3, each strip sharing its
                ' last row with the next.
                For py As Integer = 0 To intBlocksY - 1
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
                    ' Three buffers of iWidth × incY: at 3000 × 1399 that is 4,197,000 values
                    ' each.
                    ReDim grid3((iWidth * incY) - 1)

                    Dim flgRes1 As Boolean = costRaster.readBlock(0, offY, iWidth, incY, grid)
                    Dim flgRes2 As Boolean = distRaster.readBlock(0, offY, iWidth, incY, grid2)
                    ' Allocation values go in an Integer buffer of the same shape as the two
                    ' Single buffers.
                    Dim flgRes4 As Boolean = allocRaster.readBlock(0, offY, iWidth, incY, grid3)
                    ' A failed read of any of the three rasters on a non-empty strip ends the
                    ' sweep with False.
                    If incY > 0 And (flgRes1 = False Or flgRes2 = False Or flgRes4 = False) Then Return False

                    For y As Integer = 0 To incY - 1
                        For x As Integer = 0 To iWidth - 1
                            Dim index As Integer = x + y * iWidth
                            Dim posX As Integer
                            Dim posY As Integer

                            Dim minVal As Single = grid2(index)
                            ' The label is read with the distance, so pushes from this cell carry
                            ' the label it holds at this moment.
                            Dim alloc As Integer = grid3(index)
                            If minVal < dMaxCost Then

                                If Not minVal = CSng(noDataDist) Then
                                    Dim cCell As Single = grid(index)

                                    ' Directions 0 to 3, as in the first in-memory sweep.
                                    For i As Integer = 0 To 3
                                        posX = x + row(i)
                                        posY = y + col(i)
                                        If posX >= 0 And posX <= iWidth - 1 Then
                                            ' A neighbour outside the strip's rows waits for the
                                            ' strip that holds it.
                                            If posY >= 0 And posY <= incY - 1 Then
                                                Dim j As Integer = posX + posY * iWidth
                                                Dim cCell2 As Single = (minVal + (cCell * diag(i) * dCell))
                                                If cCell2 <= dMaxCost Then
                                                    If grid2(j) = CSng(noDataDist) Then
                                                        grid2(j) = cCell2
                                                        grid(j) = cCell
                                                        ' The label also travels inside the buffer, so cells
                                                        ' reached later in this strip pass it on.
                                                        grid3(j) = alloc
                                                        flagChanged = True
                                                    Else
                                                        If cCell2 < grid2(j) Then
                                                            grid2(j) = cCell2
                                                            grid(j) = cCell
                                                            grid3(j) = alloc
                                                            flagChanged = True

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

                    ' Distance, carried cost and allocation are all written before the next strip
                    ' is read. The shared row then hands all three to the next strip.
                    Dim flgRes3 As Boolean = distRaster.writeBlock(0, offY, iWidth, incY, grid2)
                    Dim flgRes6 As Boolean = costRaster.writeBlock(0, offY, iWidth, incY, grid)
                    Dim flgRes5 As Boolean = allocRaster.writeBlock(0, offY, iWidth, incY, grid3)
                Next

                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' Second sweep: strips bottom up, each scanned bottom to top and right to left,
                ' directions 4 to 7.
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
                                    ' Directions 4 to 7, as in the second in-memory sweep.
                                    For i As Integer = 4 To 7
                                        posX = x + row(i)
                                        posY = y + col(i)
                                        If posX >= 0 And posX <= iWidth - 1 Then
                                            If posY >= 0 And posY <= incY - 1 Then
                                                Dim j As Integer = posX + posY * iWidth
                                                Dim cCell2 As Single = (minVal + (cCell * diag(i) * dCell))
                                                If cCell2 <= dMaxCost Then
                                                    If grid2(j) = CSng(noDataDist) Then
                                                        grid2(j) = cCell2
                                                        grid(j) = cCell
                                                        grid3(j) = alloc
                                                        flagChanged = True
                                                    Else
                                                        If cCell2 < grid2(j) Then
                                                            grid2(j) = cCell2
                                                            grid(j) = cCell
                                                            grid3(j) = alloc
                                                            flagChanged = True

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

                    ' All three windows go back before the strip above is read, which then sees
                    ' the shared row's distance, cost and label.
                    Dim flgRes3 As Boolean = distRaster.writeBlock(0, offY, iWidth, incY, grid2)
                    Dim flgRes6 As Boolean = costRaster.writeBlock(0, offY, iWidth, incY, grid)
                    Dim flgRes5 As Boolean = allocRaster.writeBlock(0, offY, iWidth, incY, grid3)
                Next

                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' Third sweep: column strips right to left, each column top to bottom, directions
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
                    ' Column buffers hold iHeight × incX values with incX to a row.
                    ReDim grid((iHeight * incX) - 1)
                    ReDim grid2((iHeight * incX) - 1)
                    ReDim grid3((iHeight * incX) - 1)

                    ' All three rasters are read at the same column window.
                    Dim flgRes1 As Boolean = costRaster.readBlock(offX, 0, incX, iHeight, grid)
                    Dim flgRes2 As Boolean = distRaster.readBlock(offX, 0, incX, iHeight, grid2)
                    Dim flgRes4 As Boolean = allocRaster.readBlock(offX, 0, incX, iHeight, grid3)
                    If incX > 0 And (flgRes1 = False Or flgRes2 = False Or flgRes4 = False) Then Return False

                    For x As Integer = incX - 1 To 0 Step -1
                        For y As Integer = 0 To iHeight - 1
                            ' index uses incX as the row length of a column buffer.
                            Dim index As Integer = x + y * incX
                            Dim posX As Integer
                            Dim posY As Integer

                            Dim minVal As Single = grid2(index)
                            Dim alloc As Integer = grid3(index)
                            If minVal < dMaxCost Then

                                If Not minVal = CSng(noDataDist) Then
                                    Dim cCell As Single = grid(index)
                                    ' Directions 2 to 5, as in the third in-memory sweep.
                                    For i As Integer = 2 To 5
                                        posX = x + row(i)
                                        posY = y + col(i)
                                        ' A neighbour left of the strip waits for the strip to its
                                        ' left, which is read next.
                                        If posX >= 0 And posX <= incX - 1 Then
                                            If posY >= 0 And posY <= iHeight - 1 Then
                                                ' j uses the same incX layout as index.
                                                Dim j As Integer = posX + posY * incX
                                                Dim cCell2 As Single = (minVal + (cCell * diag(i) * dCell))
                                                If cCell2 <= dMaxCost Then
                                                    If grid2(j) = CSng(noDataDist) Then
                                                        grid2(j) = cCell2
                                                        grid(j) = cCell
                                                        grid3(j) = alloc
                                                        flagChanged = True
                                                    Else
                                                        If cCell2 < grid2(j) Then
                                                            grid2(j) = cCell2
                                                            grid(j) = cCell
                                                            grid3(j) = alloc
                                                            flagChanged = True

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

                    ' All three column windows are written back before the next strip to the left
                    ' is read.
                    Dim flgRes3 As Boolean = distRaster.writeBlock(offX, 0, incX, iHeight, grid2)
                    Dim flgRes6 As Boolean = costRaster.writeBlock(offX, 0, incX, iHeight, grid)
                    Dim flgRes5 As Boolean = allocRaster.writeBlock(offX, 0, incX, iHeight, grid3)
                Next

                pos += 1
                If Not frmProg Is Nothing Then
                    Dim prog As Integer = pos Mod 10 + 1
                    frmProg.updateProgress("Process", "Processing", prog)
                End If
                ' Fourth sweep: column strips left to right, each column bottom to top, directions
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
                            ' The row length in a vertical strip buffer is incX.
                            Dim index As Integer = x + y * incX
                            Dim posX As Integer
                            Dim posY As Integer

                            Dim minVal As Single = grid2(index)
                            Dim alloc As Integer = grid3(index)
                            If minVal < dMaxCost Then

                                If Not minVal = CSng(noDataDist) Then
                                    Dim cCell As Single = grid(index)
                                    ' Directions 6 to 9, as in the fourth in-memory sweep.
                                    For i As Integer = 6 To 9
                                        posX = x + row(i)
                                        posY = y + col(i)
                                        ' The strip's width bounds x, so a step into the next
                                        ' strip is taken when that strip scans the shared column.
                                        If posX >= 0 And posX <= incX - 1 Then
                                            If posY >= 0 And posY <= iHeight - 1 Then
                                                Dim j As Integer = posX + posY * incX
                                                Dim cCell2 As Single = (minVal + (cCell * diag(i) * dCell))
                                                If cCell2 <= dMaxCost Then
                                                    If grid2(j) = CSng(noDataDist) Then
                                                        grid2(j) = cCell2
                                                        grid(j) = cCell
                                                        grid3(j) = alloc
                                                        flagChanged = True
                                                    Else
                                                        If cCell2 < grid2(j) Then
                                                            grid2(j) = cCell2
                                                            grid(j) = cCell
                                                            grid3(j) = alloc
                                                            flagChanged = True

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

                    ' The shared right column goes back to disk here with its distance, cost and
                    ' label.
                    Dim flgRes3 As Boolean = distRaster.writeBlock(offX, 0, incX, iHeight, grid2)
                    Dim flgRes6 As Boolean = costRaster.writeBlock(offX, 0, incX, iHeight, grid)
                    Dim flgRes5 As Boolean = allocRaster.writeBlock(offX, 0, incX, iHeight, grid3)
                Next
                ' Only a round with no write in any strip ends the loop.
                If flagChanged = False Then Exit Do
            Loop

            ' The last strip's buffers are shrunk and a collection is forced before returning.
            ReDim grid(0)
            ReDim grid2(0)
            ReDim grid3(0)
            GC.Collect()
            ' On True, allocRaster holds the labels, and the two temporary rasters hold distances
            ' and carried costs.
            Return True
        Catch ex As Exception
            Dim sErrMsg As String = ex.Message & ETR_GetErrorMsgLoc()
            ' The suggestion text names this function for the log.
            Dim sErrSug As String = "<.>ETR_CostAllocSInc"
            ETR_WriteLogEntry(sErrMsg, sErrSug, False)
            ' False goes back to ETR_CostAllocationSource, which then reaches its end and returns
            ' False.
            Return False
        End Try
    End Function

End Module
End Namespace
