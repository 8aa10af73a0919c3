Imports DormeRia

Namespace App.Rasters
    Module RasterTools2
#Region "Raster slope"
        ''' <summary>
        ''' Computes one slope value per cell into outRaster by calling ETR_CellSlope on the
        ''' neighbourhood held in readGrid; bDegrees is handed unchanged to every call and nothing
        ''' here interprets it. Only inRaster's column and row counts shape the buffers and the
        ''' write offsets, so outRaster must already exist with the same grid. Returns False when a
        ''' read or a strip write fails or an exception is logged; otherwise it returns the result
        ''' of the last write.
        ''' </summary>
        Function ETR_Slope(ByRef inRaster As clsRaster, ByRef outRaster As clsRaster, ByVal bDegrees As Boolean, ByRef frmProg As frmRun) As Boolean
            ' measures the slope in a raster.  it finds the change in elevation from each cells
            ' surrounding the cell under consideration and calculates the slope from the eight
            ' different possible outcomes
            Dim okay As Boolean
            ' Starts as a one-element array so a real array is passed ByRef; the whole-grid path
            ' relies on ETR_RedimSingle to size it, and the strip path reallocates it with ReDim
            ' for every strip.
            Dim readGrid() As Single = {0}
            Dim writeIndex As Integer
            Dim dSlope As Double
            ' processStep and runMax drive throttled progress: runMax is the last percentage
            ' shown, and a new update is sent only when the computed percentage has moved at least
            ' processStep past it.
            Dim iTmp, processStep, runMax, progMax As Integer
            Dim writeGrid() As Single = {0}
            processStep = 1
            runMax = 0
            Dim numCols, numRows As Integer
            Dim cellSize, noDataValue, outNoDataValue As Double
            ' Counts finished rows in the whole-grid path; it is kept separate from the loop
            ' variable so the percentage formula reads the same in every tool.
            Dim stepCount As Long
            Dim row, col As Integer
            Dim y, x As Integer
            ' Counts finished strips in the strip path and feeds the strip-based percentage.
            Dim rowOff As Long
            Dim maxLines As Integer
            Dim topBuf, bottomBuf As Integer
            Dim nBlockSize As Integer
            Dim blockYoff As Integer
            Dim nTotYsize As Integer
            Dim nYCount, nLinesThisPass, nXCount As Integer
            Try
                ' The progress form is optional; every later update sits behind the same Nothing
                ' test, so the function also runs with no UI at all.
                If Not frmProg Is Nothing Then
                    ' SetProgressSteps receives progMax and processStep as arguments, and initBar
                    ' is called with the values they hold afterwards, so the bar range and step
                    ' come from that call.
                    SetProgressSteps(100, progMax, processStep)
                    frmProg.initBar("Processing Cells", 0, progMax, processStep)
                    frmProg.Show()
                    ' DoEvents lets the newly shown form paint before the long cell loop keeps the
                    ' UI thread busy.
                    Application.DoEvents()
                End If
                numCols = inRaster.sizeX
                numRows = inRaster.sizeY
                cellSize = inRaster.cellSize
                ' No data values come from band 0 of each raster only; cells equal to the input
                ' value are expected to become the output value inside the cell helper, which
                ' receives both.
                noDataValue = inRaster.bandList(0).noDataValue
                outNoDataValue = outRaster.bandList(0).noDataValue
                ' Both buffers must be allocated for the whole-raster path; if either
                ' ETR_RedimSingle call reports failure the code falls through to the strip path,
                ' which needs only a strip and its buffer rows at a time.
                okay = ETR_RedimSingle(readGrid, numCols, numRows)
                If okay Then
                    okay = ETR_RedimSingle(writeGrid, numCols, numRows)
                End If
                If okay Then
                    ' the whole grid fits in memory, read it as a single block
                    okay = inRaster.readBlock(0, 0, numCols, numRows, readGrid)
                    If Not okay Then
                        Return False
                    End If
                    stepCount = 0
                    ' process each row
                    For row = 0 To numRows - 1
                        If Not frmProg Is Nothing Then
                            ' Percentage of rows done, by integer division before the update: with
                            ' 250 rows, after 100 rows stepCount is 100 and iTmp is 40.
                            iTmp = CInt((stepCount * 100) \ numRows)
                            ' With processStep 1 and runMax 39, an iTmp of 40 triggers an update;
                            ' with processStep 5 and runMax 35, an iTmp of 38 is held back until
                            ' it reaches 40, and runMax is then snapped down to that multiple of
                            ' processStep.
                            If iTmp - runMax >= processStep Then
                                runMax = (iTmp \ processStep) * processStep
                                frmProg.updateProgress("", runMax.ToString & "%", runMax)
                            End If
                        End If
                        For col = 0 To numCols - 1
                            ' calculate the slope from the eight neighbors of the cell
                            dSlope = ETR_CellSlope(col, row, readGrid, numCols, numRows, cellSize, noDataValue,
                                                   outNoDataValue, bDegrees)
                            ' Row-major index: cell (col, row) sits at col + row * numCols, the
                            ' layout used by both the block read and the single write; with 500
                            ' columns, cell (3, 2) is index 1003.
                            writeIndex = col + row * numCols
                            ' The Double result is narrowed to Single on store, so it keeps only
                            ' Single precision in the output buffer.
                            writeGrid(writeIndex) = CSng(dSlope)
                        Next col
                        stepCount += 1
                    Next row
                    ' write data once the entire raster is processed
                    okay = outRaster.WriteFloatBlock(writeGrid)
                Else
                    ' read the grid in by block lines and write by block too
                    readGrid = New Single(0) {0}
                    ' Both buffers are cut back to one element before the strip loop, which
                    ' releases a whole-raster buffer that may have been allocated before the
                    ' second allocation failed.
                    writeGrid = New Single(0) {0}
                    ' Strip height in rows is BufferLimit divided by the row width, so wider
                    ' rasters get shorter strips; with 2,000 columns and a quotient of 400, strips
                    ' start at rows 0, 400 and 800.
                    nBlockSize = BufferLimit \ numCols          ' 4 Mb blocks
                    ' Number of full strips; the loop runs from 0 to this value inclusive so that
                    ' a trailing partial strip is processed too. For 1,000 rows in strips of 400
                    ' this is 2, giving passes over rows 0-399, 400-799 and 800-999.
                    nTotYsize = numRows \ nBlockSize
                    rowOff = 0
                    For nYCount = 0 To nTotYsize
                        If Not frmProg Is Nothing Then
                            ' When the raster fits in a single strip there is no denominator, so
                            ' progress shows a fixed midpoint instead.
                            If nTotYsize = 0 Then
                                iTmp = 50
                            Else
                                ' Progress counted in strips: with nTotYsize 2, the three passes
                                ' report 0, 50 and 100 percent.
                                iTmp = CInt((rowOff * 100) \ nTotYsize)
                            End If
                            If iTmp - runMax >= processStep Then
                                runMax = (iTmp \ processStep) * processStep
                                frmProg.updateProgress("", runMax.ToString & "%", runMax)
                            End If
                        End If
                        ' First raster row produced by this strip, and the row at which its
                        ' results are written.
                        blockYoff = nYCount * nBlockSize
                        nLinesThisPass = nBlockSize
                        ' add a row above and below the block where the raster has one
                        If blockYoff = 0 Then
                            ' The first strip begins at raster row 0, so there is no row above to
                            ' borrow.
                            topBuf = 0
                        Else
                            ' Every later strip reads one extra row above so cells on its first
                            ' line still have their upper neighbours available in readGrid.
                            topBuf = 1
                        End If
                        ' A strip that reaches or passes the last row is trimmed to the rows left
                        ' and gets no lower buffer; with strips of 400 over 1,000 rows the third
                        ' strip becomes 200 lines.
                        If blockYoff + nLinesThisPass >= numRows Then
                            nLinesThisPass = numRows - blockYoff
                            bottomBuf = 0
                        Else
                            ' Interior strips borrow one row below for the lower neighbours of
                            ' their last line; that row is read but not written, since only
                            ' nLinesThisPass rows go to the output.
                            bottomBuf = 1
                        End If
                        ' nXCount is the first raster row to read: the strip start moved up by the
                        ' top buffer. For the second strip in the example above this is 400 - 1 =
                        ' 399.
                        nXCount = blockYoff - topBuf
                        ' Rows actually read: for that second strip 400 + 1 + 1 = 402 lines,
                        ' raster rows 399 through 800.
                        maxLines = nLinesThisPass + topBuf + bottomBuf
                        ' The read buffer holds the strip plus its buffer rows, while the write
                        ' buffer holds only the strip's own rows.
                        ReDim readGrid(numCols * maxLines - 1)
                        ReDim writeGrid(numCols * nLinesThisPass - 1)
                        ' Full-width rows are read from nXCount; a failed read returns False at
                        ' once, leaving strips already written in place in outRaster.
                        okay = inRaster.readBlock(0, nXCount, numCols, maxLines, readGrid)
                        If Not okay Then
                            Return False
                        End If
                        ' y counts output rows of the strip; adding topBuf maps it to the matching
                        ' row of readGrid, so on a non-first strip y = 0 reads buffer row 1 with
                        ' the borrowed row 0 above it.
                        For y = 0 To nLinesThisPass - 1 Step 1
                            For x = 0 To numCols - 1 Step 1
                                ' maxLines rather than numRows is passed as the row count, so the
                                ' helper works against the height readGrid has for this strip.
                                dSlope = ETR_CellSlope(x, y + topBuf, readGrid, numCols, maxLines,
                                                       cellSize, noDataValue, outNoDataValue, bDegrees)
                                ' The output index is relative to the strip, so each strip's
                                ' writeGrid starts at its own first row.
                                writeIndex = x + y * numCols
                                writeGrid(writeIndex) = CSng(dSlope)
                            Next x
                        Next y
                        ' Written at blockYoff, the strip's real start row, not at the buffered
                        ' read start nXCount.
                        okay = outRaster.writeBlock(0, blockYoff, numCols, nLinesThisPass, writeGrid)
                        If Not okay Then
                            Return False
                        End If
                        ' move to the next block
                        rowOff = rowOff + 1
                    Next nYCount
                End If
                ' Returns the outcome of the final write in whichever path ran.
                Return okay
            Catch ex As Exception
                ' Any exception, including one raised by a cell helper or an allocation, is logged
                ' with its details and reported to the caller as False.
                ETR_WriteLogEntry(ex.Message & GetErrorDetails(), "clsMath.ETR_Slope", False)
                Return False
            End Try
        End Function
#End Region
#Region "Raster aspect"
        ''' <summary>
        ''' Same whole-grid or strip layout as ETR_Slope, with each cell's value coming from
        ''' ETR_CellAspect, which takes no unit flag. Results are narrowed to Single and written to
        ''' outRaster, which must share inRaster's grid because only the input size shapes the
        ''' buffers.
        ''' </summary>
        Function ETR_Aspect(ByRef inRaster As clsRaster, ByRef outRaster As clsRaster,
                            ByRef frmProg As frmRun) As Boolean
            ' measures the aspect in the raster.  it finds the change in elevation from each
            ' cell surrounding the cell under consideration and calculates the arctan of the 
            ' slope from the eight different possible outcomes
            Dim okay As Boolean
            Dim readGrid() As Single = {0}
            Dim writeIndex As Integer
            Dim dAspect As Double
            Dim iTmp, processStep, runMax, progMax As Integer
            Dim writeGrid() As Single = {0}
            processStep = 1
            runMax = 0
            Dim numCols, numRows As Integer
            Dim cellSize As Double
            Dim band As OSGeo.GDAL.Band
            Dim noDataValue, outNoDataValue As Double
            Dim stepCount As Long
            Dim row, col As Integer
            Dim y, x As Integer
            Dim rowOff As Long
            Dim maxLines As Integer
            Dim topBuf, bottomBuf As Integer
            Dim nBlockSize As Integer
            Dim blockYoff As Integer
            Dim nTotYsize As Integer
            Dim nYCount, nLinesThisPass, nXCount As Integer
            Try
                If Not frmProg Is Nothing Then
                    SetProgressSteps(100, progMax, processStep)
                    ' initStep takes a heading as well as the bar label and range, where ETR_Slope
                    ' uses initBar with only the label.
                    frmProg.initStep("Running Focal Function", "Processing Cells", 0, progMax, processStep)
                    frmProg.Show()
                    Application.DoEvents()
                End If
                ' get raster information, set up the value and point grids,
                numCols = inRaster.sizeX
                numRows = inRaster.sizeY
                band = inRaster.bandList(0).band
                ' Input and output no data values are both passed to the helper, so the mapping of
                ' missing cells is decided per cell there.
                noDataValue = inRaster.bandList(0).noDataValue
                cellSize = inRaster.cellSize
                outNoDataValue = outRaster.bandList(0).noDataValue
                ' Both whole-raster buffers are tried first; only if both succeed is the single
                ' read and single write path used.
                okay = ETR_RedimSingle(readGrid, numCols, numRows)
                If okay Then
                    okay = ETR_RedimSingle(writeGrid, numCols, numRows)
                End If
                If okay Then
                    ' the whole grid fits in memory, read it as a single block
                    okay = inRaster.readBlock(0, 0, numCols, numRows, readGrid)
                    If Not okay Then
                        Return False
                    End If
                    stepCount = 0
                    ' process each row
                    For row = 0 To numRows - 1
                        If Not frmProg Is Nothing Then
                            ' Integer percentage of rows done; it is compared with runMax so the
                            ' form is refreshed at most once per processStep.
                            iTmp = CInt((stepCount * 100) \ numRows)
                            If iTmp - runMax >= processStep Then
                                runMax = (iTmp \ processStep) * processStep
                                frmProg.updateProgress("", runMax.ToString & "%", runMax)
                            End If
                        End If
                        For col = 0 To numCols - 1
                            ' The helper receives the full row count here, since readGrid holds
                            ' every row of the raster.
                            dAspect = ETR_CellAspect(col, row, readGrid, numCols, numRows, cellSize,
                                                     noDataValue, outNoDataValue)
                            ' Same row-major layout as the read, so writeGrid can be written in
                            ' one block.
                            writeIndex = col + row * numCols
                            writeGrid(writeIndex) = CSng(dAspect)
                        Next col
                        stepCount += 1
                    Next row
                    ' write data once the entire raster is processed
                    okay = outRaster.WriteFloatBlock(writeGrid)
                Else
                    ' read the grid in by block lines and write by block too
                    readGrid = New Single(0) {0}
                    ' The one-element reassignments drop any whole-raster buffer before strip
                    ' buffers are allocated.
                    writeGrid = New Single(0) {0}
                    ' Strip height from BufferLimit and the row width, exactly as in ETR_Slope, so
                    ' the two tools cut the raster at the same rows.
                    nBlockSize = BufferLimit \ numCols
                    nTotYsize = numRows \ nBlockSize
                    rowOff = 0
                    ' Runs nTotYsize + 1 passes so rows left over after the full strips are also
                    ' covered.
                    For nYCount = 0 To nTotYsize
                        If Not frmProg Is Nothing Then
                            If nTotYsize = 0 Then
                                iTmp = 50
                            Else
                                ' Strip count rather than row count drives progress in this path.
                                iTmp = CInt((rowOff * 100) \ nTotYsize)
                            End If
                            If iTmp - runMax >= processStep Then
                                runMax = (iTmp \ processStep) * processStep
                                frmProg.updateProgress("", runMax.ToString & "%", runMax)
                            End If
                        End If
                        blockYoff = nYCount * nBlockSize
                        nLinesThisPass = nBlockSize
                        ' Only the first strip lacks an upper buffer row; all others start their
                        ' read one row earlier.
                        If blockYoff = 0 Then
                            topBuf = 0
                        Else
                            topBuf = 1
                        End If
                        ' The last strip is shortened to the remaining rows and reads no row
                        ' below, since none exists.
                        If blockYoff + nLinesThisPass >= numRows Then
                            nLinesThisPass = numRows - blockYoff
                            bottomBuf = 0
                        Else
                            bottomBuf = 1
                        End If
                        ' Read start row: one row above the strip except for the first strip.
                        nXCount = blockYoff - topBuf
                        ' Rows to read equals strip rows plus whichever buffer rows exist; a
                        ' middle strip of 400 rows reads 402.
                        maxLines = nLinesThisPass + topBuf + bottomBuf
                        ReDim readGrid(numCols * maxLines - 1)
                        ReDim writeGrid(numCols * nLinesThisPass - 1)
                        ' One read per strip; buffer rows are read again by the neighbouring
                        ' strip, so each boundary row is read twice.
                        okay = inRaster.readBlock(0, nXCount, numCols, maxLines, readGrid)
                        If Not okay Then
                            Return False
                        End If
                        For y = 0 To nLinesThisPass - 1 Step 1
                            For x = 0 To numCols - 1 Step 1
                                ' y + topBuf selects the buffer row for output row y, and maxLines
                                ' tells the helper how many rows readGrid currently holds.
                                dAspect = ETR_CellAspect(x, y + topBuf, readGrid, numCols, maxLines,
                                                         cellSize, noDataValue, outNoDataValue)
                                writeIndex = x + y * numCols
                                writeGrid(writeIndex) = CSng(dAspect)
                            Next x
                        Next y
                        ' Only the strip's own rows are written, starting at its real first row.
                        okay = outRaster.writeBlock(0, blockYoff, numCols, nLinesThisPass, writeGrid)
                        If Not okay Then
                            Return False
                        End If
                        ' move to the next block
                        rowOff = rowOff + 1
                    Next nYCount
                End If
                ' The result of the last write decides the return value.
                Return okay
            Catch ex As Exception
                ' Exceptions are logged with the stack details and become a False result.
                ETR_WriteLogEntry(ex.Message & GetErrorDetails(), "clsMath.ETR_Aspect", False)
                Return False
            End Try
        End Function
#End Region
#Region "Evaluate cell Hillshade"
        ''' <summary>
        ''' Shades each cell for a light source at azimuth dAz and altitude dAlt using
        ''' ETR_CellHillshade; both angles go unchanged to every call, so the lighting direction is
        ''' uniform across the raster. Reading, strip layout and writing are the same as in
        ''' ETR_Slope, and outRaster must match inRaster's grid.
        ''' </summary>
        Function ETR_Hillshade(ByRef inRaster As clsRaster, ByRef outRaster As clsRaster, ByVal dAz As Double, ByVal dAlt As Double, ByRef frmProg As frmRun) As Boolean
            ' this tool measures the location of each cell's incline and aspect based on given 
            ' azimuth and altitude values then gives each cell a 0-255 value based on the ideal 
            ' 255
            Dim okay As Boolean
            Dim readGrid() As Single = {0}
            Dim writeIndex As Integer
            Dim dHillshade As Double
            Dim iTmp, processStep, runMax, progMax As Integer
            Dim writeGrid() As Single = {0}
            processStep = 1
            runMax = 0
            Dim numCols, numRows As Integer
            Dim cellSize As Double
            Dim band As OSGeo.GDAL.Band
            Dim noDataValue, outNoDataValue As Double
            Dim stepCount As Long
            Dim row, col As Integer
            Dim y, x As Integer
            Dim rowOff As Long
            Dim maxLines As Integer
            Dim topBuf, bottomBuf As Integer
            Dim nBlockSize As Integer
            Dim blockYoff As Integer
            Dim nTotYsize As Integer
            Dim nYCount, nLinesThisPass, nXCount As Integer
            Try
                ' Progress reporting is skipped entirely when no form is passed.
                If Not frmProg Is Nothing Then
                    SetProgressSteps(100, progMax, processStep)
                    frmProg.initStep("Running Focal Function", "Processing Cells", 0, progMax, processStep)
                    frmProg.Show()
                    Application.DoEvents()
                End If
                ' get raster information, set up the value and point grids,
                numCols = inRaster.sizeX
                numRows = inRaster.sizeY
                band = inRaster.bandList(0).band
                ' Input no data comes from band 0; the helper decides what a missing centre or
                ' neighbour produces, using outNoDataValue for the output side.
                noDataValue = inRaster.bandList(0).noDataValue
                cellSize = inRaster.cellSize
                outNoDataValue = outRaster.bandList(0).noDataValue
                ' Whole-raster allocation for both buffers decides between the single-block path
                ' and the strip path.
                okay = ETR_RedimSingle(readGrid, numCols, numRows)
                If okay Then
                    okay = ETR_RedimSingle(writeGrid, numCols, numRows)
                End If
                If okay Then
                    ' the whole grid fits in memory, read it as a single block
                    okay = inRaster.readBlock(0, 0, numCols, numRows, readGrid)
                    If Not okay Then
                        Return False
                    End If
                    stepCount = 0
                    ' process each row
                    For row = 0 To numRows - 1
                        If Not frmProg Is Nothing Then
                            ' Percentage of rows done by integer division; with 1,200 rows, 600
                            ' finished rows give 50.
                            iTmp = CInt((stepCount * 100) \ numRows)
                            If iTmp - runMax >= processStep Then
                                runMax = (iTmp \ processStep) * processStep
                                frmProg.updateProgress("", runMax.ToString & "%", runMax)
                            End If
                        End If
                        For col = 0 To numCols - 1
                            ' Each call sees the full raster height, as readGrid holds every row
                            ' here.
                            dHillshade = ETR_CellHillshade(col, row, readGrid, numCols, numRows,
                                                           cellSize, noDataValue, outNoDataValue,
                                                           dAz, dAlt)
                            ' Cell (col, row) is stored at col + row * numCols, matching the read
                            ' layout.
                            writeIndex = col + row * numCols
                            ' The hillshade value is narrowed to Single before storage.
                            writeGrid(writeIndex) = CSng(dHillshade)
                        Next col
                        stepCount += 1
                    Next row
                    ' write data once the entire raster is processed
                    okay = outRaster.WriteFloatBlock(writeGrid)
                Else
                    ' read the grid in by block lines and write by block too
                    readGrid = New Single(0) {0}
                    ' Both buffers are reduced to one element so the strip buffers are the only
                    ' large allocations in this path.
                    writeGrid = New Single(0) {0}
                    ' Strip height is the number of full rows that fit in BufferLimit cells.
                    nBlockSize = BufferLimit \ numCols
                    nTotYsize = numRows \ nBlockSize
                    rowOff = 0
                    ' The final pass may cover fewer rows than nBlockSize, or be the only pass
                    ' when nTotYsize is 0.
                    For nYCount = 0 To nTotYsize
                        If Not frmProg Is Nothing Then
                            If nTotYsize = 0 Then
                                ' A single-strip raster has no strip count to divide by, so
                                ' progress is shown as a fixed 50.
                                iTmp = 50
                            Else
                                iTmp = CInt((rowOff * 100) \ nTotYsize)
                            End If
                            If iTmp - runMax >= processStep Then
                                runMax = (iTmp \ processStep) * processStep
                                frmProg.updateProgress("", runMax.ToString & "%", runMax)
                            End If
                        End If
                        ' Strip start row in raster coordinates.
                        blockYoff = nYCount * nBlockSize
                        nLinesThisPass = nBlockSize
                        If blockYoff = 0 Then
                            ' The first strip has no row above it to borrow.
                            topBuf = 0
                        Else
                            ' Other strips take one extra row above so their top line has upper
                            ' neighbours.
                            topBuf = 1
                        End If
                        ' A strip that reaches the bottom is shortened to the rows remaining and
                        ' reads nothing below.
                        If blockYoff + nLinesThisPass >= numRows Then
                            nLinesThisPass = numRows - blockYoff
                            bottomBuf = 0
                        Else
                            ' Interior strips read one extra row below for their bottom line.
                            bottomBuf = 1
                        End If
                        ' First raster row read: strip start minus the top buffer.
                        nXCount = blockYoff - topBuf
                        ' Total rows read: strip rows plus both buffers, e.g. 400 + 1 + 1 = 402
                        ' for a middle strip.
                        maxLines = nLinesThisPass + topBuf + bottomBuf
                        ReDim readGrid(numCols * maxLines - 1)
                        ReDim writeGrid(numCols * nLinesThisPass - 1)
                        ' A failed read ends the run with False; strips written before it remain
                        ' in outRaster.
                        okay = inRaster.readBlock(0, nXCount, numCols, maxLines, readGrid)
                        If Not okay Then
                            Return False
                        End If
                        For y = 0 To nLinesThisPass - 1 Step 1
                            For x = 0 To numCols - 1 Step 1
                                ' The row offset topBuf skips the borrowed upper row, and maxLines
                                ' is the buffer height the helper works against.
                                dHillshade = ETR_CellHillshade(x, y + topBuf, readGrid, numCols,
                                                               maxLines, cellSize, noDataValue, outNoDataValue,
                                                               dAz, dAlt)
                                writeIndex = x + y * numCols
                                writeGrid(writeIndex) = CSng(dHillshade)
                            Next x
                        Next y
                        ' Writes only the strip's own rows, at the strip's real start.
                        okay = outRaster.writeBlock(0, blockYoff, numCols, nLinesThisPass, writeGrid)
                        If Not okay Then
                            Return False
                        End If
                        ' move to the next block
                        rowOff = rowOff + 1
                    Next nYCount
                End If
                ' Returns the last write's outcome.
                Return okay
            Catch ex As Exception
                ETR_WriteLogEntry(ex.Message & GetErrorDetails(), "clsMath.ETR_Hillshade", False)
                Return False
            End Try
        End Function
#End Region
#Region "Raster curvature statistics"
        ''' <summary>
        ''' Computes a curvature value per cell with ETR_CellCurvature; sOp is passed through to
        ''' that helper to choose which curvature it returns and is not checked here. Reading and
        ''' strip handling follow ETR_Slope, with one buffer row above and below interior strips.
        ''' </summary>
        Function ETR_RasterCurvature(ByRef inRaster As clsRaster, ByRef outRaster As clsRaster, ByVal sOp As String, ByRef frmProg As frmRun) As Boolean
            ' this tool measures plan and profile curvatures for each cell.  curvature is measured in degrees 
            ' and values that are not 0 will be labeled as slope.  outputs are signed for direction
            Dim okay As Boolean
            Dim readGrid() As Single = {0}
            Dim writeIndex As Integer
            Dim dCurvature As Double
            Dim iTmp, processStep, runMax, progMax As Integer
            Dim writeGrid() As Single = {0}
            processStep = 1
            runMax = 0
            Dim numCols, numRows As Integer
            Dim cellSize As Double
            Dim noDataValue, outNoDataValue As Double
            Dim stepCount As Long
            Dim row, col As Integer
            Dim y, x As Integer
            Dim rowOff As Long
            Dim maxLines As Integer
            Dim topBuf, bottomBuf As Integer
            Dim nBlockSize As Integer
            Dim blockYoff As Integer
            Dim nTotYsize As Integer
            Dim nYCount, nLinesThisPass, nXCount As Integer
            Try
                If Not frmProg Is Nothing Then
                    SetProgressSteps(100, progMax, processStep)
                    frmProg.initStep("Running Focal Function", "Processing Cells", 0, progMax, processStep)
                    frmProg.Show()
                    Application.DoEvents()
                End If
                ' get raster information, set up the value and point grids,
                numCols = inRaster.sizeX
                numRows = inRaster.sizeY
                noDataValue = inRaster.bandList(0).noDataValue
                cellSize = inRaster.cellSize
                ' The output raster's no data value is handed to the helper along with the
                ' input's, so missing cells are mapped there.
                outNoDataValue = outRaster.bandList(0).noDataValue
                ' Success of both whole-raster allocations selects the single read and single
                ' write path.
                okay = ETR_RedimSingle(readGrid, numCols, numRows)
                If okay Then
                    okay = ETR_RedimSingle(writeGrid, numCols, numRows)
                End If
                If okay Then
                    ' the whole grid fits in memory, read it as a single block
                    okay = inRaster.readBlock(0, 0, numCols, numRows, readGrid)
                    If Not okay Then
                        Return False
                    End If
                    stepCount = 0
                    ' process each row
                    For row = 0 To numRows - 1
                        If Not frmProg Is Nothing Then
                            ' Percentage of rows processed, compared against runMax to throttle
                            ' form updates.
                            iTmp = CInt((stepCount * 100) \ numRows)
                            If iTmp - runMax >= processStep Then
                                runMax = (iTmp \ processStep) * processStep
                                frmProg.updateProgress("", runMax.ToString & "%", runMax)
                            End If
                        End If
                        For col = 0 To numCols - 1
                            ' The full raster height is passed because readGrid holds all rows in
                            ' this path.
                            dCurvature = ETR_CellCurvature(col, row, readGrid, numCols, numRows, cellSize,
                                                           noDataValue, outNoDataValue, sOp)
                            ' Row-major index shared by the read buffer and the output buffer.
                            writeIndex = col + row * numCols
                            writeGrid(writeIndex) = CSng(dCurvature)
                        Next col
                        stepCount += 1
                    Next row
                    ' write data once the entire raster is processed
                    okay = outRaster.WriteFloatBlock(writeGrid)
                Else
                    ' read the grid in by block lines and write by block too
                    readGrid = New Single(0) {0}
                    ' Large buffers are released before strip buffers are allocated.
                    writeGrid = New Single(0) {0}
                    ' Strip height in rows; strips are full-width, so only rows are divided.
                    nBlockSize = BufferLimit \ numCols
                    ' Count of full strips; the inclusive loop adds the remainder strip.
                    nTotYsize = numRows \ nBlockSize
                    rowOff = 0
                    For nYCount = 0 To nTotYsize
                        If Not frmProg Is Nothing Then
                            If nTotYsize = 0 Then
                                iTmp = 50
                            Else
                                ' Strip-based percentage: with nTotYsize 4, passes report 0, 25,
                                ' 50, 75 and 100.
                                iTmp = CInt((rowOff * 100) \ nTotYsize)
                            End If
                            If iTmp - runMax >= processStep Then
                                runMax = (iTmp \ processStep) * processStep
                                frmProg.updateProgress("", runMax.ToString & "%", runMax)
                            End If
                        End If
                        ' Strip start row, used both for the read offset and for the write
                        ' position.
                        blockYoff = nYCount * nBlockSize
                        nLinesThisPass = nBlockSize
                        If blockYoff = 0 Then
                            ' No upper buffer for the first strip.
                            topBuf = 0
                        Else
                            ' One upper buffer row for every later strip.
                            topBuf = 1
                        End If
                        ' The last strip is trimmed to the rows left and gets no lower buffer.
                        If blockYoff + nLinesThisPass >= numRows Then
                            nLinesThisPass = numRows - blockYoff
                            bottomBuf = 0
                        Else
                            bottomBuf = 1
                        End If
                        ' Read begins one row above the strip except at the top of the raster.
                        nXCount = blockYoff - topBuf
                        ' Read height including buffer rows.
                        maxLines = nLinesThisPass + topBuf + bottomBuf
                        ReDim readGrid(numCols * maxLines - 1)
                        ReDim writeGrid(numCols * nLinesThisPass - 1)
                        ' A failed read returns False immediately.
                        okay = inRaster.readBlock(0, nXCount, numCols, maxLines, readGrid)
                        If Not okay Then
                            Return False
                        End If
                        For y = 0 To nLinesThisPass - 1 Step 1
                            For x = 0 To numCols - 1 Step 1
                                ' Output row y maps to buffer row y + topBuf, and the helper is
                                ' given the buffer height maxLines.
                                dCurvature = ETR_CellCurvature(x, y + topBuf, readGrid, numCols, maxLines,
                                                               cellSize, noDataValue, outNoDataValue, sOp)
                                writeIndex = x + y * numCols
                                writeGrid(writeIndex) = CSng(dCurvature)
                            Next x
                        Next y
                        ' The strip's own rows are written at blockYoff; a failure returns False.
                        okay = outRaster.writeBlock(0, blockYoff, numCols, nLinesThisPass, writeGrid)
                        If Not okay Then
                            Return False
                        End If
                        ' move to the next block
                        rowOff = rowOff + 1
                    Next nYCount
                End If
                ' Strip-path read and write failures have already returned False before this
                ' point.
                Return True
            Catch ex As Exception
                ETR_WriteLogEntry(ex.Message & GetErrorDetails(), "clsMath.ETR_RasterCurvature", False)
                Return False
            End Try
        End Function
#End Region
#Region "Raster invert values"
        ''' <summary>
        ''' Flips each band's values end for end within that band's statistical range and writes
        ''' them into the same band number of outRaster, row by row. Unlike the neighbourhood tools
        ''' it needs no buffer rows and handles every band, not only band 0. A band without usable
        ''' statistics stops the run with False.
        ''' </summary>
        Function ETR_RasterInvert(ByRef inRaster As clsRaster, ByRef outRaster As clsRaster, ByRef frmProg As frmRun) As Boolean
            ' this tool takes a set of cell values and transposes them vertically with
            ' the lower value becoming higher and the higher one becoming lower
            Dim okay As Boolean
            Dim readGrid() As Single = {0}
            Dim min, max, max2, min2 As Double
            Dim writeValue As Double
            Dim iTmp, processStep, runMax, progMax As Integer
            processStep = 1
            runMax = 0
            Dim numCols, numRows As Integer
            Dim cellSize, noDataValue As Double
            Dim band As Integer
            Dim outNoDataValue As Double
            Dim stepCount As Long
            Dim row, col As Integer
            Dim sErr, sHead As String
            Dim bIgnoreErr As Boolean
            Try
                If Not frmProg Is Nothing Then
                    SetProgressSteps(100, progMax, processStep)
                    frmProg.initStep("Running Focal Function", "Processing Cells", 0, progMax, processStep)
                    frmProg.Show()
                    Application.DoEvents()
                End If
                ' get raster information, set up the value and point grids,
                numCols = inRaster.sizeX
                numRows = inRaster.sizeY
                cellSize = inRaster.cellSize
                noDataValue = inRaster.bandList(0).noDataValue
                outNoDataValue = outRaster.bandList(0).noDataValue
                ' A single row of Single values is reused for reading, transforming and writing
                ' every row of every band.
                ReDim readGrid(numCols - 1)
                ' read and write the grid a row at a time for each band
                For band = 0 To inRaster.numBands - 1
                    ' Four statistics are fetched but only max2 and min2 take part in the formula
                    ' below; a failed lookup stops the run before anything for this band is
                    ' written.
                    okay = inRaster.getStatValues(max2, min2, max, min, band)
                    If Not okay Then
                        sErr = "Need statistics for each raster band"
                        sHead = "clsMath.ETR_RasterInvert"
                        bIgnoreErr = False
                        ETR_WriteLogEntry(sErr, sHead, bIgnoreErr)
                        Return False
                    End If
                    ' Both values being zero is treated as missing statistics, so a band whose
                    ' whole range is 0 to 0 is rejected as well.
                    If max2 = 0 And min2 = 0 Then
                        sErr = "Need statistics for each raster band"
                        sHead = "clsMath.ETR_RasterInvert"
                        bIgnoreErr = False
                        ETR_WriteLogEntry(sErr, sHead, bIgnoreErr)
                        Return False
                    End If
                    ' stepCount restarts for each band, so the percentage counts rows within the
                    ' current band.
                    stepCount = 0
                    For row = 0 To numRows - 1
                        If Not frmProg Is Nothing Then
                            iTmp = CInt((stepCount * 100) \ numRows)
                            If iTmp - runMax >= processStep Then
                                runMax = (iTmp \ processStep) * processStep
                                frmProg.updateProgress("", runMax.ToString & "%", runMax)
                            End If
                        End If
                        ' Reads one row of the current band; band is passed explicitly, unlike the
                        ' whole-raster reads in the other tools.
                        okay = inRaster.readBlock(0, row, numCols, 1, band, readGrid)
                        If Not okay Then
                            Return False
                        End If
                        For col = 0 To numCols - 1 Step 1
                            Dim dTmp As Double = readGrid(col)
                            ' The no data value of band 0 is tested for every band; matching cells
                            ' receive the output raster's band 0 no data value.
                            If dTmp <> noDataValue Then
                                ' Reflection about the middle of the range: max2 - (value - min2).
                                ' With min2 = 10 and max2 = 50, 20 becomes 40, 10 becomes 50 and
                                ' 50 becomes 10.
                                writeValue = ((dTmp - min2) * -1) + max2
                            Else
                                writeValue = outNoDataValue
                            End If
                            ' Because each output cell depends only on its own input value, the
                            ' row is overwritten in place and written from the same array.
                            readGrid(col) = CSng(writeValue)
                        Next col
                        ' The transformed row goes to the same row and band of outRaster; a failed
                        ' write returns False.
                        okay = outRaster.writeBlock(0, row, numCols, 1, band, readGrid)
                        If Not okay Then
                            Return False
                        End If
                        stepCount += 1
                    Next row
                Next band
                ' Returns the outcome of the last row written.
                Return okay
            Catch ex As Exception
                ' The exception message and details are logged under the function's heading and
                ' the run reports False.
                Dim sMsg As String = ex.Message & GetErrorDetails()
                sHead = "clsMath.ETR_RasterInvert"
                bIgnoreErr = False
                ETR_WriteLogEntry(sMsg, sHead, bIgnoreErr)
                Return False
            End Try
        End Function
#End Region
#Region "Raster clean edges"
        ''' <summary>
        ''' Replaces each cell with the value ETR_CellMajority returns for its neighbourhood, using
        ''' the same whole-grid or strip layout with one buffer row as ETR_Slope. The helper's
        ''' Single result is stored without conversion.
        ''' </summary>
        Function ETR_RasterCleanBoundaries(ByRef inRaster As clsRaster, ByRef outRaster As clsRaster, ByRef frmProg As frmRun) As Boolean
            ' gives each cell the majority value of its surrounding cells
            Dim okay As Boolean
            Dim readGrid() As Single = {0}
            Dim writeIndex As Integer
            Dim dAvgNum As Single
            Dim iTmp, processStep, runMax, progMax As Integer
            Dim writeGrid() As Single = {0}
            processStep = 1
            runMax = 0
            Dim numCols, numRows As Integer
            Dim cellSize, noDataValue, outNoDataValue As Double
            Dim stepCount As Long
            Dim row, col As Integer
            Dim y, x As Integer
            Dim rowOff As Long
            Dim maxLines As Integer
            Dim topBuf, bottomBuf As Integer
            Dim nBlockSize As Integer
            Dim blockYoff As Integer
            Dim nTotYsize As Integer
            Dim nYCount, nLinesThisPass, nXCount As Integer
            Try
                If Not frmProg Is Nothing Then
                    SetProgressSteps(100, progMax, processStep)
                    frmProg.initStep("Running Focal Function", "Processing Cells", 0, progMax, processStep)
                    frmProg.Show()
                    Application.DoEvents()
                End If
                ' get raster information, set up the value and point grids,
                numCols = inRaster.sizeX
                numRows = inRaster.sizeY
                cellSize = inRaster.cellSize
                ' Band 0's no data value is passed to the helper together with the output's, so
                ' missing cells are handled there.
                noDataValue = inRaster.bandList(0).noDataValue
                outNoDataValue = outRaster.bandList(0).noDataValue
                ' Whole-raster buffers for both input and output decide the path.
                okay = ETR_RedimSingle(readGrid, numCols, numRows)
                If okay Then
                    okay = ETR_RedimSingle(writeGrid, numCols, numRows)
                End If
                If okay Then
                    ' the whole grid fits in memory, read it as a single block
                    okay = inRaster.readBlock(0, 0, numCols, numRows, readGrid)
                    If Not okay Then
                        Return False
                    End If
                    stepCount = 0
                    ' process each row
                    For row = 0 To numRows - 1
                        If Not frmProg Is Nothing Then
                            ' Percentage of rows processed, throttled through runMax.
                            iTmp = CInt((stepCount * 100) \ numRows)
                            If iTmp - runMax >= processStep Then
                                runMax = (iTmp \ processStep) * processStep
                                frmProg.updateProgress("", runMax.ToString & "%", runMax)
                            End If
                        End If
                        For col = 0 To numCols - 1
                            ' The helper sees the full raster height since every row is in
                            ' readGrid.
                            dAvgNum = ETR_CellMajority(col, row, readGrid, numCols, numRows, cellSize,
                                                       noDataValue, outNoDataValue)
                            ' Row-major position of the cell in the output buffer.
                            writeIndex = col + row * numCols
                            writeGrid(writeIndex) = dAvgNum
                        Next col
                        stepCount += 1
                    Next row
                    ' write data once the entire raster is processed
                    okay = outRaster.writeBlock(0, 0, numCols, numRows, writeGrid)
                Else
                    ' read the grid in by block lines and write by block too
                    readGrid = New Single(0) {0}
                    ' Whole-raster buffers are dropped before strip-sized ones are made.
                    writeGrid = New Single(0) {0}
                    ' Strip height from BufferLimit and the row width.
                    nBlockSize = BufferLimit \ numCols
                    ' Number of full strips; the inclusive loop handles the remainder.
                    nTotYsize = numRows \ nBlockSize
                    rowOff = 0
                    For nYCount = 0 To nTotYsize
                        If Not frmProg Is Nothing Then
                            If nTotYsize = 0 Then
                                iTmp = 50
                            Else
                                ' Progress counts strips in this path.
                                iTmp = CInt((rowOff * 100) \ nTotYsize)
                            End If
                            If iTmp - runMax >= processStep Then
                                runMax = (iTmp \ processStep) * processStep
                                frmProg.updateProgress("", runMax.ToString & "%", runMax)
                            End If
                        End If
                        ' Strip start row in the raster.
                        blockYoff = nYCount * nBlockSize
                        nLinesThisPass = nBlockSize
                        If blockYoff = 0 Then
                            ' No upper buffer row at the top of the raster.
                            topBuf = 0
                        Else
                            ' One upper buffer row for later strips, so a cell's upper neighbours
                            ' are present.
                            topBuf = 1
                        End If
                        ' The final strip is shortened and reads no lower buffer.
                        If blockYoff + nLinesThisPass >= numRows Then
                            nLinesThisPass = numRows - blockYoff
                            bottomBuf = 0
                        Else
                            ' Interior strips read one row below their last line.
                            bottomBuf = 1
                        End If
                        ' First row read is the strip start minus the upper buffer.
                        nXCount = blockYoff - topBuf
                        ' Rows read: strip rows plus the buffer rows that exist.
                        maxLines = nLinesThisPass + topBuf + bottomBuf
                        ReDim readGrid(numCols * maxLines - 1)
                        ReDim writeGrid(numCols * nLinesThisPass - 1)
                        ' A failed read ends the run with False.
                        okay = inRaster.readBlock(0, nXCount, numCols, maxLines, readGrid)
                        If Not okay Then
                            Return False
                        End If
                        For y = 0 To nLinesThisPass - 1 Step 1
                            For x = 0 To numCols - 1 Step 1
                                ' Output row y is buffer row y + topBuf; maxLines is the buffer
                                ' height given to the helper.
                                dAvgNum = ETR_CellMajority(x, y + topBuf, readGrid, numCols, maxLines,
                                                           cellSize, noDataValue, outNoDataValue)
                                writeIndex = x + y * numCols
                                writeGrid(writeIndex) = dAvgNum
                            Next x
                        Next y
                        ' The strip's own rows are written at their real start row.
                        okay = outRaster.writeBlock(0, blockYoff, numCols, nLinesThisPass, writeGrid)
                        If Not okay Then
                            Return False
                        End If
                        ' move to the next block
                        rowOff = rowOff + 1
                    Next nYCount
                End If
                ' Returns the last write's outcome.
                Return okay
            Catch ex As Exception
                ETR_WriteLogEntry(ex.Message & GetErrorDetails(), "clsMath.ETR_RasterCleanBoundaries", False)
                Return False
            End Try
        End Function
#End Region
#Region "Raster smooth"
        ''' <summary>
        ''' Mean filter over a 3 by 3 or 5 by 5 window, dispatched per cell to ETR_CellSmooth3 or
        ''' ETR_CellSmooth5 according to filterSize. The strip path borrows as many rows above and
        ''' below each strip as the window reaches past its centre.
        ''' </summary>
        Function ETR_RasterSmooth(ByRef inRaster As clsRaster, ByRef outRaster As clsRaster, ByVal filterSize As Integer, ByRef frmProg As frmRun) As Boolean
            ' gives each cell the average value of the cells in the filter window around it
            Dim okay As Boolean
            Dim readGrid() As Single = {0}
            Dim writeIndex As Integer
            Dim dFilterValue As Double
            Dim iTmp, processStep, runMax, progMax As Integer
            Dim writeGrid() As Single = {0}
            processStep = 1
            runMax = 0
            Dim numCols, numRows As Integer
            Dim cellSize, noDataValue, outNoDataValue As Double
            Dim stepCount As Long
            Dim row, col As Integer
            Dim y, x As Integer
            Dim yInc As Integer
            Dim rowOff As Long
            Dim maxLines As Integer
            Dim topBuf, bottomBuf As Integer
            Dim nBlockSize As Integer
            Dim blockYoff As Integer
            Dim nTotYsize As Integer
            Dim nYCount, nLinesThisPass, nXCount As Integer
            Try
                If Not frmProg Is Nothing Then
                    SetProgressSteps(100, progMax, processStep)
                    frmProg.initBar("Processing Cells", 0, progMax, processStep)
                    frmProg.Show()
                    Application.DoEvents()
                End If
                ' get raster information, set up the value and point grids,
                numCols = inRaster.sizeX
                numRows = inRaster.sizeY
                cellSize = inRaster.cellSize
                noDataValue = inRaster.bandList(0).noDataValue
                outNoDataValue = outRaster.bandList(0).noDataValue
                ' Both whole-raster buffers must be allocated for the single-block path.
                okay = ETR_RedimSingle(readGrid, numCols, numRows)
                If okay Then
                    okay = ETR_RedimSingle(writeGrid, numCols, numRows)
                End If
                If okay Then
                    ' the whole grid fits in memory, read it as a single block
                    okay = inRaster.readBlock(0, 0, numCols, numRows, readGrid)
                    If Not okay Then
                        Return False
                    End If
                    stepCount = 0
                    For row = 0 To numRows - 1
                        If Not frmProg Is Nothing Then
                            iTmp = CInt((stepCount * 100) \ numRows)
                            If iTmp - runMax >= processStep Then
                                runMax = (iTmp \ processStep) * processStep
                                frmProg.updateProgress("", runMax.ToString & "%", runMax)
                            End If
                        End If
                        For col = 0 To numCols - 1
                            ' Only filter sizes 3 and 5 select a helper; the choice is made per
                            ' cell inside the loop.
                            Select Case filterSize
                                Case 3
                                    dFilterValue = ETR_CellSmooth3(col, row, readGrid,
                                                    numCols, numRows, cellSize, noDataValue, outNoDataValue)
                                Case 5
                                    dFilterValue = ETR_CellSmooth5(col, row, readGrid,
                                                    numCols, numRows, cellSize, noDataValue, outNoDataValue)
                            End Select
                            ' Row-major position in the output buffer.
                            writeIndex = col + row * numCols
                            writeGrid(writeIndex) = CSng(dFilterValue)
                        Next col
                        stepCount += 1
                    Next row
                    ' write data once the entire raster is processed
                    okay = outRaster.writeBlock(0, 0, numCols, numRows, writeGrid)
                Else
                    ' read the grid in by block lines and write by block too
                    readGrid = New Single(0) {0}
                    ' Large buffers are released before the strip loop.
                    writeGrid = New Single(0) {0}
                    ' Strip height in rows from BufferLimit and the row width.
                    nBlockSize = BufferLimit \ numCols
                    nTotYsize = numRows \ nBlockSize
                    ' allow for outer cells in smoother
                    Select Case filterSize
                        Case 3
                            ' A 3-cell window reaches one row past the centre on each side and a
                            ' 5-cell window two, so these are the buffer depths.
                            yInc = 1
                        Case 5
                            yInc = 2
                    End Select
                    rowOff = 0
                    For nYCount = 0 To nTotYsize
                        If Not frmProg Is Nothing Then
                            If nTotYsize = 0 Then
                                iTmp = 50
                            Else
                                ' Strip-based percentage for the progress bar.
                                iTmp = CInt((rowOff * 100) \ nTotYsize)
                            End If
                            If iTmp - runMax >= processStep Then
                                runMax = (iTmp \ processStep) * processStep
                                frmProg.updateProgress("", runMax.ToString & "%", runMax)
                            End If
                        End If
                        ' Strip start row in the raster.
                        blockYoff = nYCount * nBlockSize
                        nLinesThisPass = nBlockSize
                        If blockYoff = 0 Then
                            ' The first strip has nothing above it to borrow.
                            topBuf = 0
                        Else
                            ' Later strips borrow yInc rows above so their top lines have full
                            ' windows.
                            topBuf = yInc
                        End If
                        ' The final strip is cut to the remaining rows and reads nothing below.
                        If blockYoff + nLinesThisPass >= numRows Then
                            nLinesThisPass = numRows - blockYoff
                            bottomBuf = 0
                        Else
                            ' The lower buffer is capped at the rows that exist below the strip;
                            ' with yInc 2 and only one row left after the strip, one row is
                            ' borrowed.
                            bottomBuf = Math.Min(yInc, numRows - blockYoff - nLinesThisPass)
                        End If
                        ' Read start row: the strip start moved up by the top buffer.
                        nXCount = blockYoff - topBuf
                        ' Read height: strip rows plus both buffers, e.g. 400 + 2 + 2 = 404 for a
                        ' middle strip with a 5-cell window.
                        maxLines = nLinesThisPass + topBuf + bottomBuf
                        ReDim readGrid(numCols * maxLines - 1)
                        ReDim writeGrid(numCols * nLinesThisPass - 1)
                        ' A failed read returns False at once.
                        okay = inRaster.readBlock(0, nXCount, numCols, maxLines, readGrid)
                        If Not okay Then
                            Return False
                        End If
                        For y = 0 To nLinesThisPass - 1 Step 1
                            For x = 0 To numCols - 1 Step 1
                                Select Case filterSize
                                    Case 3
                                        ' y + topBuf skips the borrowed upper rows, and maxLines
                                        ' bounds the buffer the helper reads.
                                        dFilterValue = ETR_CellSmooth3(x, y + topBuf, readGrid, numCols, maxLines,
                                                                       cellSize, noDataValue, outNoDataValue)
                                    Case 5
                                        dFilterValue = ETR_CellSmooth5(x, y + topBuf, readGrid, numCols, maxLines,
                                                                       cellSize, noDataValue, outNoDataValue)
                                End Select
                                ' Strip-relative output index.
                                writeIndex = x + y * numCols
                                writeGrid(writeIndex) = CSng(dFilterValue)
                            Next x
                        Next y
                        ' Only the strip's rows are written, at their real start row.
                        okay = outRaster.writeBlock(0, blockYoff, numCols, nLinesThisPass, writeGrid)
                        If Not okay Then
                            Return False
                        End If
                        ' move to the next block
                        rowOff = rowOff + 1
                    Next nYCount
                End If
                Return okay
            Catch ex As Exception
                ETR_WriteLogEntry(ex.Message & GetErrorDetails(), "clsMath.ETR_RasterSmooth", False)
                Return False
            End Try
        End Function
#End Region
#Region "Focal Statistics Function"
        ''' <summary>
        ''' Applies the statistic named by sStatsType over a kernel built from iFilterSize and
        ''' sNeighborhoodType, calling ActiveFocalStat once per cell with the kernel and both no
        ''' data values. defStats is checked before any buffer is allocated. The strip path borrows
        ''' iFilterSize \ 2 rows on each side and clamps the read to the raster.
        ''' </summary>
        Function ETR_FocalStatistics(ByRef inRaster As clsRaster, ByRef outRaster As clsRaster, ByVal sStatsType As String, ByVal sNeighborhoodType As String, ByVal iFilterSize As Integer, ByRef frmProg As frmRun) As Boolean
            ' calculates statistics for each cell based on the surrounding cell pattern given in the kernel
            Dim okay As Boolean
            Dim readGrid() As Single = {0}
            Dim writeIndex As Integer
            Dim dFocalStats As Double
            Dim iTmp, processStep, runMax, progMax As Integer
            Dim writeGrid() As Single = {0}
            processStep = 1
            runMax = 0
            Dim numCols, numRows As Integer
            Dim cellSize As Double
            Dim noDataValue, outNoDataValue As Double
            Dim nGridBuf As Integer
            Dim kernel As List(Of clsXY)
            Dim stepCount As Long
            Dim row, col As Integer
            Dim y, x As Integer
            Dim rowOff As Long
            Dim topBuf, bottomBuf As Integer
            Dim nBlockSize As Integer
            Dim blockYoff As Integer
            Dim nTotYsize As Integer
            Dim nYCount, nLinesThisPass As Integer
            Dim nOutLines, yBOff As Integer
            Try
                If Not frmProg Is Nothing Then
                    SetProgressSteps(100, progMax, processStep)
                    frmProg.initStep("Running Focal Function", "Processing Cells", 0, progMax, processStep)
                    frmProg.Show()
                    Application.DoEvents()
                End If
                ' get raster information, set up the value and point grids,
                numCols = inRaster.sizeX
                numRows = inRaster.sizeY
                cellSize = inRaster.cellSize
                noDataValue = inRaster.bandList(0).noDataValue
                outNoDataValue = outRaster.bandList(0).noDataValue
                ' The kernel is built once and shared by every cell call in both paths.
                kernel = ETR_GetKernel(iFilterSize, sNeighborhoodType)
                ' Rows of buffer needed on each side of a strip: half the filter size rounded
                ' down, so 3 gives 1, 5 gives 2 and 7 gives 3.
                nGridBuf = iFilterSize \ 2
                ' check for stats type
                okay = defStats(sStatsType)
                ' An unrecognised statistic ends the call with False before any allocation or
                ' read.
                If Not okay Then
                    Return False
                End If
                ' Both whole-raster allocations must succeed for the single-block path.
                okay = ETR_RedimSingle(readGrid, numCols, numRows)
                If okay Then
                    okay = ETR_RedimSingle(writeGrid, numCols, numRows)
                End If
                If okay Then
                    ' the whole grid fits in memory, read it as a single block
                    okay = inRaster.readBlock(0, 0, numCols, numRows, readGrid)
                    If Not okay Then
                        Return False
                    End If
                    stepCount = 0
                    For row = 0 To numRows - 1
                        If Not frmProg Is Nothing Then
                            ' Percentage of rows processed, throttled against runMax.
                            iTmp = CInt((stepCount * 100) \ numRows)
                            If iTmp - runMax >= processStep Then
                                runMax = (iTmp \ processStep) * processStep
                                frmProg.updateProgress("", runMax.ToString & "%", runMax)
                            End If
                        End If
                        For col = 0 To numCols - 1
                            ' ActiveFocalStat is invoked only after defStats has returned True for
                            ' sStatsType.
                            dFocalStats = ActiveFocalStat.Invoke(col, row, readGrid, numCols, numRows,
                                            cellSize, kernel, noDataValue, outNoDataValue)
                            ' Row-major index matching the read layout.
                            writeIndex = col + row * numCols
                            writeGrid(writeIndex) = CSng(dFocalStats)
                        Next col
                        stepCount += 1
                    Next row
                    ' write data once the entire raster is processed
                    okay = outRaster.writeBlock(0, 0, numCols, numRows, writeGrid)
                Else
                    ' read the grid in by block lines and write by block too
                    readGrid = New Single(0) {0}
                    ' Whole-raster buffers are dropped before strips are allocated.
                    writeGrid = New Single(0) {0}
                    ' Strip height from BufferLimit and the row width.
                    nBlockSize = BufferLimit \ numCols
                    nTotYsize = numRows \ nBlockSize
                    rowOff = 0
                    For nYCount = 0 To nTotYsize
                        If Not frmProg Is Nothing Then
                            If nTotYsize = 0 Then
                                iTmp = 50
                            Else
                                ' Strip-based percentage in this path.
                                iTmp = CInt((rowOff * 100) \ nTotYsize)
                            End If
                            If iTmp - runMax >= processStep Then
                                runMax = (iTmp \ processStep) * processStep
                                frmProg.updateProgress("", runMax.ToString & "%", runMax)
                            End If
                        End If
                        ' Strip start row in the raster.
                        blockYoff = nYCount * nBlockSize
                        nLinesThisPass = nBlockSize
                        ' add the kernel buffer above and below the block where the raster has one
                        If blockYoff = 0 Then
                            ' The first strip has no rows above it.
                            topBuf = 0
                        Else
                            ' Later strips try to borrow a full kernel half-height above.
                            topBuf = nGridBuf
                        End If
                        ' The test here is strictly greater: a strip ending exactly on the last
                        ' row keeps a lower buffer of nGridBuf, which the clamp on nOutLines below
                        ' then trims back.
                        If blockYoff + nLinesThisPass > numRows Then
                            nLinesThisPass = numRows - blockYoff
                            bottomBuf = 0
                        Else
                            ' Interior strips try to borrow a kernel half-height below.
                            bottomBuf = nGridBuf
                        End If
                        ' adjust offsets if outside of the main raster
                        yBOff = blockYoff - topBuf
                        ' A top buffer larger than the strip's start row would reach above the
                        ' raster, so the read start is clamped to row 0 and topBuf shrinks to the
                        ' rows actually there. With strips one row high and nGridBuf 2, the second
                        ' strip starts at row 1, yBOff would be -1, so it becomes 0 and topBuf
                        ' becomes 1.
                        If yBOff < 0 Then
                            yBOff = 0
                            topBuf = blockYoff - yBOff
                        End If
                        ' Rows wanted: strip rows plus both buffers.
                        nOutLines = nLinesThisPass + topBuf + bottomBuf
                        ' Keeps the read inside the raster at the bottom; only trailing rows are
                        ' cut, so topBuf remains the right offset to the strip's first row.
                        If yBOff + nOutLines > numRows Then
                            nOutLines = numRows - yBOff
                        End If
                        ReDim readGrid(numCols * nOutLines - 1)
                        ReDim writeGrid(numCols * nLinesThisPass - 1)
                        ' Reads from the clamped start row for the clamped height.
                        okay = inRaster.readBlock(0, yBOff, numCols, nOutLines, readGrid)
                        If Not okay Then
                            Return False
                        End If
                        ' Output rows of the strip, mapped into readGrid by adding topBuf.
                        For y = 0 To nLinesThisPass - 1 Step 1
                            For x = 0 To numCols - 1 Step 1
                                ' calculate focal statistics for current cell
                                dFocalStats = ActiveFocalStat.Invoke(x, y + topBuf, readGrid, numCols, nOutLines,
                                            cellSize, kernel, noDataValue, outNoDataValue)
                                ' Strip-relative output index.
                                writeIndex = x + y * numCols
                                writeGrid(writeIndex) = CSng(dFocalStats)
                            Next x
                        Next y
                        ' The strip's own rows go to the output at their real start row.
                        okay = outRaster.writeBlock(0, blockYoff, numCols, nLinesThisPass, writeGrid)
                        If Not okay Then
                            Return False
                        End If
                        ' move to the next block
                        rowOff = rowOff + 1
                    Next nYCount
                End If
                Return okay
            Catch ex As Exception
                ETR_WriteLogEntry(ex.Message & GetErrorDetails(), "clsMath.ETR_FocalStatistics", False)
                Return False
            End Try
        End Function
#End Region
#Region "Point Statistics"
        ''' <summary>
        ''' For each point feature of outLayer, computes statistics of inRaster values under a
        ''' kernel centred on the point's cell and stores them in fields named sPrefix plus SITE,
        ''' COUNT, SUM and the rest. Three reading strategies are tried in order: the whole raster,
        ''' then the window covering the layer extent widened by half a kernel, then a separate read
        ''' of just the kernel window around each point. Features are rewritten in place with
        ''' SetFeature, and the layer and its data source are synced at the end.
        ''' </summary>
        Function ETR_PointStatistics(ByRef inRaster As clsRaster, ByRef outLayer As clsLayer,
                                     ByVal sKernelType As String,
                                     ByVal iFilterSize As Integer, ByVal sPrefix As String,
                                     ByRef frmProg As frmRun) As Boolean
            Dim iTmp, iProcessStep, iRunMax, iProgMax As Integer
            Dim okay As Boolean
            Dim inVal() As Single = {0}
            Dim pointStats As New clsStats(0)
            iProcessStep = 1
            iRunMax = 0
            Dim bCreateField As Boolean = False
            Dim bIsInt As Boolean
            Dim cellSize As Double
            Dim pointGeom As OSGeo.OGR.Geometry
            Dim numCols, numRows As Integer
            Dim noDataValue As Double
            Dim nGridBuf As Integer
            Dim gp As Integer
            Dim colNum, rowNum As Integer
            Dim kernel As List(Of clsXY)
            Dim layDef As OSGeo.OGR.FeatureDefn
            Dim pointGeoms() As Double
            Dim dataType As OSGeo.GDAL.DataType
            Dim extent As clsExtent
            Dim sSite, sCount, sSum, sMin, sMax, sRange, sMean, sMedian As String
            Dim sStdDev, sMajor, sMinor, sVariety As String
            Dim xcoord, ycoord As Double
            Dim iNumValues As Integer
            Dim newFeature As OSGeo.OGR.Feature
            Dim idx As Long
            Dim halfWidth As Double
            Dim iNumCols, iNumRows As Integer
            Dim layerExtent, minExtent As clsExtent
            Dim colStart, colEnd, rowStart, rowEnd As Integer
            Dim subExtent As clsExtent
            Dim iNumCellsThisPass, blockY As Integer
            Try
                If Not frmProg Is Nothing Then
                    SetProgressSteps(100, iProgMax, iProcessStep)
                    frmProg.initStep("Running Focal Function", "Processing Cells", 0, iProgMax, iProcessStep)
                    frmProg.Show()
                    Application.DoEvents()
                End If
                ' get input raster information, set up value and point grids
                numCols = inRaster.sizeX
                numRows = inRaster.sizeY
                cellSize = inRaster.cellSize
                ' The raster's data type decides below whether the integer-only statistics are
                ' produced.
                dataType = inRaster.rasDataType
                noDataValue = inRaster.bandList(0).noDataValue
                ' find central radius
                kernel = ETR_GetKernel(iFilterSize, sKernelType)
                ' Half the filter size rounded down: the number of cells the kernel reaches past
                ' its centre, e.g. 2 for a 5-cell kernel.
                nGridBuf = iFilterSize \ 2
                ' Field names are prefix plus a fixed suffix, so one layer can carry results of
                ' several runs under different prefixes; with prefix A_ the mean lands in A_MEAN.
                sSite = sPrefix & "SITE"
                sCount = sPrefix & "COUNT"
                sSum = sPrefix & "SUM"
                sMin = sPrefix & "MIN"
                sMax = sPrefix & "MAX"
                sRange = sPrefix & "RANGE"
                sMean = sPrefix & "MEAN"
                sMedian = sPrefix & "MEDIAN"
                sStdDev = sPrefix & "STDEV"
                sMajor = sPrefix & "MAJORITY"
                sMinor = sPrefix & "MINORITY"
                sVariety = sPrefix & "VARIETY"
                bIsInt = False
                ' GDAL DataType values 1 to 5 are Byte, UInt16, Int16, UInt32 and Int32; only for
                ' these are the majority, minority and variety fields created and filled.
                If CInt(dataType) > 0 And CInt(dataType) < 6 Then bIsInt = True
                ' Rewinds the layer so the GetNextFeature loops below start at the first feature.
                outLayer.hLayer.ResetReading()
                ' SITE and the other statistics are real-valued, while COUNT is an integer field.
                bCreateField = outLayer.addField(sSite, OSGeo.OGR.FieldType.OFTReal)
                bCreateField = outLayer.addField(sCount, OSGeo.OGR.FieldType.OFTInteger)
                bCreateField = outLayer.addField(sSum, OSGeo.OGR.FieldType.OFTReal)
                bCreateField = outLayer.addField(sMin, OSGeo.OGR.FieldType.OFTReal)
                bCreateField = outLayer.addField(sMax, OSGeo.OGR.FieldType.OFTReal)
                bCreateField = outLayer.addField(sRange, OSGeo.OGR.FieldType.OFTReal)
                bCreateField = outLayer.addField(sMean, OSGeo.OGR.FieldType.OFTReal)
                bCreateField = outLayer.addField(sMedian, OSGeo.OGR.FieldType.OFTReal)
                bCreateField = outLayer.addField(sStdDev, OSGeo.OGR.FieldType.OFTReal)
                If bIsInt Then
                    outLayer.addField(sMajor, OSGeo.OGR.FieldType.OFTInteger)
                    outLayer.addField(sMinor, OSGeo.OGR.FieldType.OFTInteger)
                    outLayer.addField(sVariety, OSGeo.OGR.FieldType.OFTInteger)
                End If
                layDef = outLayer.hLayer.GetLayerDefn()
                ' Room for x, y and z, since GetPoint fills three coordinates.
                ReDim pointGeoms(2)
                ' Map extent of the raster, used to decide whether a point lies on it and to turn
                ' coordinates into cells.
                extent = inRaster.getExtent()
                ' First strategy: a single buffer for the entire raster.
                okay = ETR_RedimSingle(inVal, numCols, numRows)
                If okay Then
                    ' the whole raster fits in memory
                    okay = inRaster.readBlock(0, 0, numCols, numRows, inVal)
                    If Not okay Then
                        Return False
                    End If
                    ' Only point and 2.5D point layers are processed; other geometry types still
                    ' get the new fields but no feature is updated.
                    If outLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPoint Or
                        outLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPoint25D Then
                        newFeature = outLayer.hLayer.GetNextFeature()
                        ' GetFeatureCount with force 0 supplies the denominator for the progress
                        ' percentage.
                        iNumValues = CInt(outLayer.hLayer.GetFeatureCount(0))
                        idx = 0
                        Do While Not newFeature Is Nothing
                            If Not frmProg Is Nothing Then
                                ' Percentage of features processed, throttled through iRunMax.
                                iTmp = CInt((idx * 100) \ iNumValues)
                                If iTmp - iRunMax >= iProcessStep Then
                                    iRunMax = (iTmp \ iProcessStep) * iProcessStep
                                    frmProg.updateProgress("", iRunMax.ToString & "%", iRunMax)
                                End If
                            End If
                            ' find the pixel around which to calculate the stats
                            pointGeom = newFeature.GetGeometryRef()
                            ' Only the first vertex is read, which for a point geometry is the
                            ' point itself.
                            pointGeom.GetPoint(0, pointGeoms)
                            xcoord = pointGeoms(0)
                            ycoord = pointGeoms(1)
                            ' if the point is located in the main raster
                            If xcoord >= extent.xMin And xcoord <= extent.xMax And
                                (ycoord >= extent.yMin And ycoord <= extent.yMax) Then
                                ' Column counted from the left edge and row counted down from the
                                ' top, since raster rows run north to south: with yMin 0, cell
                                ' size 10 and 100 rows, y = 995 gives floor 99 and row 0, while y
                                ' = 5 gives row 99.
                                colNum = CInt(Math.Floor((xcoord - extent.xMin) / inRaster.cellSize))
                                rowNum = CInt(inRaster.sizeY - Math.Floor((ycoord - extent.yMin) / inRaster.cellSize)) - 1
                                ' calculate numbers within kernel expanse around feature observation
                                pointStats = ETR_PointStats(colNum, rowNum, inVal, numCols, numRows,
                                                            cellSize, kernel, noDataValue, bIsInt)
                                ' A Nothing result from ETR_PointStats leaves only SITE set, to 0.
                                If Not pointStats Is Nothing Then
                                    ' SITE receives zVal from the statistics object; the remaining
                                    ' fields come from its matching members.
                                    newFeature.SetField(sSite, pointStats.zVal)
                                    newFeature.SetField(sCount, pointStats.count)
                                    newFeature.SetField(sSum, pointStats.dSum)
                                    newFeature.SetField(sMin, pointStats.dMin)
                                    newFeature.SetField(sMax, pointStats.dMax)
                                    newFeature.SetField(sRange, pointStats.dRange)
                                    newFeature.SetField(sMean, pointStats.dMean)
                                    newFeature.SetField(sMedian, pointStats.dMedian)
                                    newFeature.SetField(sStdDev, pointStats.StandardDeviation)
                                    ' Integer-only fields exist only for integer rasters, so they
                                    ' are set only then.
                                    If bIsInt Then
                                        newFeature.SetField(sMajor, pointStats.major)
                                        newFeature.SetField(sMinor, pointStats.minor)
                                        newFeature.SetField(sVariety, pointStats.variety)
                                    End If
                                Else
                                    ' Points without statistics are still written back, with SITE
                                    ' marking them as 0.
                                    newFeature.SetField(sSite, 0)
                                End If
                            Else
                                ' point outside of raster
                                newFeature.SetField(sSite, 0)
                            End If
                            ' SetFeature stores the edited feature back into the layer; the
                            ' feature is then disposed before the next one is fetched, so one
                            ' native feature is held at a time.
                            gp = outLayer.hLayer.SetFeature(newFeature)
                            newFeature.Dispose()
                            newFeature = outLayer.hLayer.GetNextFeature()
                            idx += 1
                        Loop
                    End If
                Else
                    ' read only the part of the raster covered by the layer and the kernel
                    layerExtent = outLayer.getExtent()
                    ' Half a kernel in map units: iFilterSize 5 with cell size 10 gives 25, so
                    ' points near the layer's edge keep their whole kernel inside the window.
                    halfWidth = iFilterSize * cellSize / 2
                    layerExtent.xMin = layerExtent.xMin - halfWidth
                    layerExtent.xMax = layerExtent.xMax + halfWidth
                    layerExtent.yMin = layerExtent.yMin - halfWidth
                    layerExtent.yMax = layerExtent.yMax + halfWidth
                    ' The widened layer extent is cut to the raster extent so the window never
                    ' reaches outside the raster.
                    minExtent = layerExtent.intersect(extent)
                    ' Window edges are snapped outward to whole cells: starts round down, ends
                    ' round up, and rows are measured down from the top. With the raster's xMin 0,
                    ' cell size 10 and a window from x 23 to 57, columns 2 to 6 are taken, four
                    ' cells wide.
                    colStart = CInt(Math.Floor((minExtent.xMin - extent.xMin) / cellSize))
                    rowStart = CInt(Math.Floor((extent.yMax - minExtent.yMax) / cellSize))
                    colEnd = CInt(Math.Ceiling((minExtent.xMax - extent.xMin) / cellSize))
                    rowEnd = CInt(Math.Ceiling((extent.yMax - minExtent.yMin) / cellSize))
                    ' Window size in cells, the difference of the snapped edges.
                    iNumCols = colEnd - colStart
                    iNumRows = rowEnd - rowStart
                    ' Second strategy: a buffer covering only the window; if even this cannot be
                    ' allocated, the per-point strategy follows.
                    okay = ETR_RedimSingle(inVal, iNumCols, iNumRows)
                    If okay Then
                        okay = inRaster.readBlock(colStart, rowStart, iNumCols, iNumRows, inVal)
                        ' subExtent is the snapped window in map coordinates, so point-to-cell
                        ' conversions below are relative to the window and not to the whole
                        ' raster.
                        subExtent = New clsExtent(extent.xMin + colStart * cellSize, extent.xMin + colEnd * cellSize,
                                                  extent.yMax - rowEnd * cellSize, extent.yMax - rowStart * cellSize)
                        If Not okay Then
                            Return False
                        End If
                        If outLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPoint Or
                            outLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPoint25D Then
                            ' Same feature loop as the whole-raster case, but cells are looked up
                            ' in the window buffer.
                            newFeature = outLayer.hLayer.GetNextFeature()
                            iNumValues = CInt(outLayer.hLayer.GetFeatureCount(0))
                            idx = 0
                            Do While Not newFeature Is Nothing
                                If Not frmProg Is Nothing Then
                                    ' Percentage of features processed for the progress form.
                                    iTmp = CInt((idx * 100) \ iNumValues)
                                    If iTmp - iRunMax >= iProcessStep Then
                                        iRunMax = (iTmp \ iProcessStep) * iProcessStep
                                        frmProg.updateProgress("", iRunMax.ToString & "%", iRunMax)
                                    End If
                                End If
                                pointGeom = newFeature.GetGeometryRef()
                                pointGeom.GetPoint(0, pointGeoms)
                                xcoord = pointGeoms(0)
                                ycoord = pointGeoms(1)
                                ' if the point is located in the raster part read in
                                If xcoord >= subExtent.xMin And xcoord <= subExtent.xMax And
                                    (ycoord >= subExtent.yMin And ycoord <= subExtent.yMax) Then
                                    ' Same conversion as before but measured from the window's
                                    ' lower-left corner and using the window's row count; with the
                                    ' window's yMin 500, cell size 10 and 40 rows, y = 505 gives
                                    ' row 39.
                                    colNum = CInt(Math.Floor((xcoord - subExtent.xMin) / cellSize))
                                    rowNum = CInt(iNumRows - Math.Floor((ycoord - subExtent.yMin) / cellSize)) - 1
                                    ' The window's own size is passed, so the helper indexes inVal
                                    ' as an iNumCols by iNumRows grid.
                                    pointStats = ETR_PointStats(colNum, rowNum, inVal, iNumCols, iNumRows,
                                                                cellSize, kernel, noDataValue, bIsInt)
                                    ' Missing statistics again mark SITE as 0 and leave the other
                                    ' fields as they were.
                                    If Not pointStats Is Nothing Then
                                        newFeature.SetField(sSite, pointStats.zVal)
                                        newFeature.SetField(sCount, pointStats.count)
                                        newFeature.SetField(sSum, pointStats.dSum)
                                        newFeature.SetField(sMin, pointStats.dMin)
                                        newFeature.SetField(sMax, pointStats.dMax)
                                        newFeature.SetField(sRange, pointStats.dRange)
                                        newFeature.SetField(sMean, pointStats.dMean)
                                        newFeature.SetField(sMedian, pointStats.dMedian)
                                        newFeature.SetField(sStdDev, pointStats.StandardDeviation)
                                        If bIsInt Then
                                            newFeature.SetField(sMajor, pointStats.major)
                                            newFeature.SetField(sMinor, pointStats.minor)
                                            newFeature.SetField(sVariety, pointStats.variety)
                                        End If
                                    Else
                                        newFeature.SetField(sSite, 0)
                                    End If
                                Else
                                    ' point outside of raster
                                    newFeature.SetField(sSite, 0)
                                End If
                                ' The edited feature is written back, disposed and replaced by the
                                ' next one.
                                gp = outLayer.hLayer.SetFeature(newFeature)
                                newFeature.Dispose()
                                newFeature = outLayer.hLayer.GetNextFeature()
                                idx += 1
                            Loop
                        End If
                    Else
                        ' read only the kernel around each point
                        iNumCellsThisPass = iFilterSize
                        ' Third strategy: the buffer is sized once for a full iFilterSize by
                        ' iFilterSize kernel; windows clipped at raster edges are smaller and fit
                        ' inside it.
                        blockY = iFilterSize
                        ' The per-point reads below reuse this one buffer.
                        okay = ETR_RedimSingle(inVal, iNumCellsThisPass, blockY)
                        If outLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPoint Or
                            outLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPoint25D Then
                            newFeature = outLayer.hLayer.GetNextFeature()
                            ' Feature count for the progress percentage in this strategy.
                            iNumValues = CInt(outLayer.hLayer.GetFeatureCount(0))
                            idx = 0
                            Do While Not newFeature Is Nothing
                                If Not frmProg Is Nothing Then
                                    iTmp = CInt((idx * 100) \ iNumValues)
                                    If iTmp - iRunMax >= iProcessStep Then
                                        iRunMax = (iTmp \ iProcessStep) * iProcessStep
                                        frmProg.updateProgress("", iRunMax.ToString & "%", iRunMax)
                                    End If
                                End If
                                pointGeom = newFeature.GetGeometryRef()
                                pointGeom.GetPoint(0, pointGeoms)
                                xcoord = pointGeoms(0)
                                ycoord = pointGeoms(1)
                                ' if the point is located in the main raster
                                If xcoord >= extent.xMin And xcoord <= extent.xMax And
                                    (ycoord >= extent.yMin And ycoord <= extent.yMax) Then
                                    ' Point position in whole-raster cells, computed as in the
                                    ' first strategy.
                                    colNum = CInt(Math.Floor((xcoord - extent.xMin) / inRaster.cellSize))
                                    rowNum = CInt(inRaster.sizeY - Math.Floor((ycoord - extent.yMin) / inRaster.cellSize)) - 1
                                    ' Kernel window clamped to the raster: for a point in column 1
                                    ' with nGridBuf 2, colStart is 0 and colEnd is 3, so four
                                    ' columns are read and the point sits at local column 1.
                                    colStart = Math.Max(colNum - nGridBuf, 0)
                                    colEnd = Math.Min(colNum + nGridBuf, numCols - 1)
                                    rowStart = Math.Max(rowNum - nGridBuf, 0)
                                    rowEnd = Math.Min(rowNum + nGridBuf, numRows - 1)
                                    ' Window size in cells; the +1 is because the ends here are
                                    ' inclusive cell indices.
                                    iNumCols = colEnd - colStart + 1
                                    iNumRows = rowEnd - rowStart + 1
                                    ' Reads only the clamped window; the point's position inside
                                    ' it becomes colNum - colStart and rowNum - rowStart.
                                    okay = inRaster.readBlock(colStart, rowStart, iNumCols, iNumRows, inVal)
                                    ' calculate numbers within kernel expanse around feature observation
                                    pointStats = ETR_PointStats(colNum - colStart, rowNum - rowStart, inVal,
                                                                iNumCols, iNumRows,
                                                                cellSize, kernel, noDataValue, bIsInt)
                                    ' Fields are filled the same way as in the other strategies.
                                    If Not pointStats Is Nothing Then
                                        newFeature.SetField(sSite, pointStats.zVal)
                                        newFeature.SetField(sCount, pointStats.count)
                                        newFeature.SetField(sSum, pointStats.dSum)
                                        newFeature.SetField(sMin, pointStats.dMin)
                                        newFeature.SetField(sMax, pointStats.dMax)
                                        newFeature.SetField(sRange, pointStats.dRange)
                                        newFeature.SetField(sMean, pointStats.dMean)
                                        newFeature.SetField(sMedian, pointStats.dMedian)
                                        newFeature.SetField(sStdDev, pointStats.StandardDeviation)
                                        If bIsInt Then
                                            newFeature.SetField(sMajor, pointStats.major)
                                            newFeature.SetField(sMinor, pointStats.minor)
                                            newFeature.SetField(sVariety, pointStats.variety)
                                        End If
                                    Else
                                        ' No statistics for the point marks SITE as 0.
                                        newFeature.SetField(sSite, 0)
                                    End If
                                Else
                                    ' point outside of raster
                                    newFeature.SetField(sSite, 0)
                                End If
                                ' Each edited feature is written back, disposed, and the next one
                                ' fetched.
                                gp = outLayer.hLayer.SetFeature(newFeature)
                                newFeature.Dispose()
                                newFeature = outLayer.hLayer.GetNextFeature()
                                idx += 1
                            Loop
                        End If
                    End If
                End If
                ' Both the layer and its data source are flushed so new fields and values reach
                ' the file.
                gp = outLayer.hLayer.SyncToDisk()
                gp = outLayer.hDS.SyncToDisk()
                ' okay holds the result of the last allocation or read in the path that ran.
                Return okay
            Catch ex As Exception
                Dim sMsg As String = ex.Message & GetErrorDetails()
                Dim sHead As String = "clsMath.ETR_PointStatistics"
                ' The exception is logged with its details and the run reports False.
                ETR_WriteLogEntry(sMsg, sHead, False)
                Return False
            End Try
        End Function
#End Region
#Region "Zonal Statisitics"
        ''' <summary>
        ''' For each polygon feature, gathers the raster values inside the polygon and writes count,
        ''' sum, minimum, maximum, range, mean, median, standard deviation and, for integer rasters,
        ''' majority, minority and variety into prefixed fields. Polygons become row ranges through
        ''' ETR_PolygonToRanges and are summarised by ETR_ZonalStats. When the whole raster cannot
        ''' be held, each polygon's envelope window is read on its own, with ETR_ZonalStats2 as a
        ''' fallback that is handed the raster itself.
        ''' </summary>
        Function ETR_ZonalStatistics(ByRef inRaster As clsRaster, ByRef outLayer As clsLayer, ByVal sPrefix As String,
                                     ByRef frmProg As frmRun) As Boolean
            Dim iTmp, iProcessStep, iRunMax, iProgMax As Integer
            Dim okay As Boolean
            Dim inVal() As Single = {0}
            Dim zoneStats As New clsStats(0)
            iProcessStep = 1
            iRunMax = 0
            Dim bCreateField As Boolean = False
            Dim bIsInt As Boolean
            Dim cellSize As Double
            Dim numCols, numRows As Integer
            Dim noDataValue As Double
            Dim gp As Integer
            Dim dataType As OSGeo.GDAL.DataType
            Dim extent As clsExtent
            Dim sSite, sCount, sSum, sMin, sMax, sRange, sMean, sMedian As String
            Dim sStdDev, sMajor, sMinor, sVariety As String
            Dim pointGeom As OSGeo.OGR.Geometry
            Dim maxValue As Integer
            Dim polyFeature As OSGeo.OGR.Feature
            Dim i As Long
            Dim polyRanges As clsPolyRange
            Dim exten As clsExtent
            Dim env As OSGeo.OGR.Envelope
            Dim iNumCols, iNumRows As Integer
            Dim minextent As clsExtent
            Dim colStart, colEnd, rowStart, rowEnd As Integer
            Try
                If Not frmProg Is Nothing Then
                    SetProgressSteps(100, iProgMax, iProcessStep)
                    frmProg.initStep("Running Focal Function", "Processing Cells", 0, iProgMax, iProcessStep)
                    frmProg.Show()
                    Application.DoEvents()
                End If
                ' get input raster information
                numCols = inRaster.sizeX
                numRows = inRaster.sizeY
                cellSize = inRaster.cellSize
                dataType = inRaster.rasDataType
                noDataValue = inRaster.bandList(0).noDataValue
                ' The SITE name is built as in point statistics, but no SITE field is added or set
                ' for polygons.
                sSite = sPrefix & "SITE"
                sCount = sPrefix & "COUNT"
                sSum = sPrefix & "SUM"
                sMin = sPrefix & "MIN"
                sMax = sPrefix & "MAX"
                sRange = sPrefix & "RANGE"
                sMean = sPrefix & "MEAN"
                sMedian = sPrefix & "MEDIAN"
                sStdDev = sPrefix & "STDEV"
                sMajor = sPrefix & "MAJORITY"
                sMinor = sPrefix & "MINORITY"
                sVariety = sPrefix & "VARIETY"
                bIsInt = False
                ' GDAL type codes 1 to 5 are the integer types Byte through Int32; only these get
                ' majority, minority and variety.
                If CInt(dataType) > 0 And CInt(dataType) < 6 Then
                    bIsInt = True
                End If
                ' Rewinds the layer before the field additions and the feature loops that follow.
                outLayer.hLayer.ResetReading()
                bCreateField = outLayer.addField(sCount, OSGeo.OGR.FieldType.OFTInteger)
                bCreateField = outLayer.addField(sSum, OSGeo.OGR.FieldType.OFTReal)
                bCreateField = outLayer.addField(sMin, OSGeo.OGR.FieldType.OFTReal)
                bCreateField = outLayer.addField(sMax, OSGeo.OGR.FieldType.OFTReal)
                bCreateField = outLayer.addField(sRange, OSGeo.OGR.FieldType.OFTReal)
                bCreateField = outLayer.addField(sMean, OSGeo.OGR.FieldType.OFTReal)
                bCreateField = outLayer.addField(sMedian, OSGeo.OGR.FieldType.OFTReal)
                bCreateField = outLayer.addField(sStdDev, OSGeo.OGR.FieldType.OFTReal)
                If bIsInt Then
                    bCreateField = outLayer.addField(sMajor, OSGeo.OGR.FieldType.OFTInteger)
                    bCreateField = outLayer.addField(sMinor, OSGeo.OGR.FieldType.OFTInteger)
                    bCreateField = outLayer.addField(sVariety, OSGeo.OGR.FieldType.OFTInteger)
                End If
                ' Raster map extent, used for envelope intersection and window snapping in the
                ' second path.
                extent = inRaster.getExtent()
                ' Tries a buffer for the entire raster first.
                okay = ETR_RedimSingle(inVal, numCols, numRows)
                If okay Then
                    ' the whole raster fits in memory
                    okay = inRaster.readBlock(0, 0, numCols, numRows, inVal)
                    If Not okay Then
                        Return False
                    End If
                    ' Only polygon and 2.5D polygon layers are processed; others keep only their
                    ' new fields.
                    If outLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPolygon Or
                        outLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPolygon25D Then
                        polyFeature = outLayer.hLayer.GetNextFeature()
                        ' GetFeatureCount with force 0 supplies the progress denominator.
                        maxValue = CInt(outLayer.hLayer.GetFeatureCount(0))
                        i = 0
                        Do While Not polyFeature Is Nothing
                            If Not frmProg Is Nothing Then
                                iTmp = CInt((i * 100) \ maxValue)
                                If iTmp - iRunMax >= iProcessStep Then
                                    iRunMax = (iTmp \ iProcessStep) * iProcessStep
                                    frmProg.updateProgress("", iRunMax.ToString & "%", iRunMax)
                                End If
                            End If
                            pointGeom = polyFeature.GetGeometryRef()
                            ' Ranges are built against the whole raster, matching the full-grid
                            ' inVal they index.
                            polyRanges = ETR_PolygonToRanges(pointGeom, inRaster, 0.0F)
                            ' Statistics are computed over the cells the ranges select, ignoring
                            ' input no data cells as the helper decides.
                            zoneStats = ETR_ZonalStats(inVal, numCols, numRows, cellSize, polyRanges,
                                                       noDataValue, bIsInt)
                            ' Features without statistics are left untouched; SetFeature is called
                            ' only when values were set.
                            If Not zoneStats Is Nothing Then
                                polyFeature.SetField(sCount, zoneStats.count)
                                polyFeature.SetField(sSum, zoneStats.dSum)
                                polyFeature.SetField(sMin, zoneStats.dMin)
                                polyFeature.SetField(sMax, zoneStats.dMax)
                                polyFeature.SetField(sRange, zoneStats.dRange)
                                polyFeature.SetField(sMean, zoneStats.dMean)
                                polyFeature.SetField(sMedian, zoneStats.dMedian)
                                polyFeature.SetField(sStdDev, zoneStats.StandardDeviation)
                                If bIsInt Then
                                    polyFeature.SetField(sMajor, zoneStats.major)
                                    polyFeature.SetField(sMinor, zoneStats.minor)
                                    polyFeature.SetField(sVariety, zoneStats.variety)
                                End If
                                gp = outLayer.hLayer.SetFeature(polyFeature)
                            End If
                            ' Each feature is disposed before the next is fetched so native memory
                            ' does not pile up.
                            polyFeature.Dispose()
                            polyFeature = outLayer.hLayer.GetNextFeature()
                            i += 1
                        Loop
                    End If
                Else
                    If outLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPolygon Or
                        outLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPolygon25D Then
                        polyFeature = outLayer.hLayer.GetNextFeature()
                        maxValue = CInt(outLayer.hLayer.GetFeatureCount(0))
                        i = 0
                        Do While Not polyFeature Is Nothing
                            If Not frmProg Is Nothing Then
                                iTmp = CInt((i * 100) \ maxValue)
                                If iTmp - iRunMax >= iProcessStep Then
                                    iRunMax = (iTmp \ iProcessStep) * iProcessStep
                                    frmProg.updateProgress("", iRunMax.ToString & "%", iRunMax)
                                End If
                            End If
                            ' A full collection before each polygon releases the previous
                            ' polygon's window buffers before a new one is allocated.
                            System.GC.Collect()
                            pointGeom = polyFeature.GetGeometryRef()
                            env = New OSGeo.OGR.Envelope()
                            ' The polygon's bounding box in map units is the starting point for
                            ' the window read.
                            pointGeom.GetEnvelope(env)
                            exten = New clsExtent(env.MinX, env.MaxX, env.MinY, env.MaxY)
                            ' The window is limited to where the polygon's box overlaps the
                            ' raster.
                            minextent = exten.intersect(extent)
                            ' A polygon whose box misses the raster is skipped: disposed, advanced
                            ' and counted with no field change.
                            If minextent Is Nothing Then
                                polyFeature.Dispose()
                                polyFeature = outLayer.hLayer.GetNextFeature()
                                i += 1
                                Continue Do
                            End If
                            ' Window snapped outward to whole cells: with the raster's xMin 0,
                            ' cell size 10 and a box from x 23 to 57, columns 2 to 6 are read,
                            ' four columns wide; rows are measured down from the raster's top edge
                            ' the same way.
                            colStart = CInt(Math.Floor((minextent.xMin - extent.xMin) / cellSize))
                            rowStart = CInt(Math.Floor((extent.yMax - minextent.yMax) / cellSize))
                            colEnd = CInt(Math.Ceiling((minextent.xMax - extent.xMin) / cellSize))
                            rowEnd = CInt(Math.Ceiling((extent.yMax - minextent.yMin) / cellSize))
                            ' Window size in cells from the snapped edges.
                            iNumCols = colEnd - colStart
                            iNumRows = rowEnd - rowStart
                            ' minextent is rewritten to the snapped cell edges so the ranges line
                            ' up with the cells actually read.
                            minextent.xMin = extent.xMin + (colStart * cellSize)
                            minextent.xMax = extent.xMin + (colEnd * cellSize)
                            minextent.yMin = extent.yMax - (rowEnd * cellSize)
                            minextent.yMax = extent.yMax - (rowStart * cellSize)
                            ' get the polygon boundary and create a raster for that
                            polyRanges = ETR_PolygonToRanges(pointGeom, minextent, iNumCols, iNumRows, cellSize, 0.0F)
                            ' Tries a buffer for just this window.
                            okay = ETR_RedimSingle(inVal, iNumCols, iNumRows)
                            If okay Then
                                ' Reads the window at its column and row offsets; a failed read
                                ' ends the run with False.
                                okay = inRaster.readBlock(colStart, rowStart, iNumCols, iNumRows, inVal)
                                If Not okay Then
                                    Return False
                                End If
                                ' The window's own size is passed, matching how the ranges were
                                ' built.
                                zoneStats = ETR_ZonalStats(inVal, iNumCols, iNumRows,
                                                           cellSize, polyRanges,
                                                           noDataValue, bIsInt)
                                ' If the window-based summary gives nothing, the buffer is shrunk
                                ' and memory collected before ETR_ZonalStats2 is tried with the
                                ' raster and the window offsets.
                                If zoneStats Is Nothing Then
                                    ' try alternative for tight polygons that fit smaller than a gdal block
                                    okay = True
                                    ReDim inVal(0)
                                    GC.Collect()
                                    zoneStats = ETR_ZonalStats2(inRaster, colStart, rowStart, iNumCols, iNumRows,
                                                                cellSize, polyRanges,
                                                                noDataValue, bIsInt)
                                End If
                            Else
                                ' When the window buffer itself cannot be allocated, the same
                                ' fallback runs after releasing inVal.
                                okay = True
                                ReDim inVal(0)
                                GC.Collect()
                                zoneStats = ETR_ZonalStats2(inRaster, colStart, rowStart, iNumCols, iNumRows,
                                                            cellSize, polyRanges,
                                                            noDataValue, bIsInt)
                            End If
                            ' update zonal values
                            If Not zoneStats Is Nothing Then
                                ' Statistics are written and the feature saved only when a result
                                ' exists.
                                polyFeature.SetField(sCount, zoneStats.count)
                                polyFeature.SetField(sSum, zoneStats.dSum)
                                polyFeature.SetField(sMin, zoneStats.dMin)
                                polyFeature.SetField(sMax, zoneStats.dMax)
                                polyFeature.SetField(sRange, zoneStats.dRange)
                                polyFeature.SetField(sMean, zoneStats.dMean)
                                polyFeature.SetField(sMedian, zoneStats.dMedian)
                                polyFeature.SetField(sStdDev, zoneStats.StandardDeviation)
                                If bIsInt Then
                                    polyFeature.SetField(sMajor, zoneStats.major)
                                    polyFeature.SetField(sMinor, zoneStats.minor)
                                    polyFeature.SetField(sVariety, zoneStats.variety)
                                End If
                                gp = outLayer.hLayer.SetFeature(polyFeature)
                            End If
                            ' The feature is released before moving on, whether or not it was
                            ' updated.
                            polyFeature.Dispose()
                            polyFeature = outLayer.hLayer.GetNextFeature()
                            i += 1
                        Loop
                    End If
                End If
                ' Layer and data source are flushed so the new values are on disk.
                gp = outLayer.hLayer.SyncToDisk()
                outLayer.hDS.SyncToDisk()
                ' Returns True once every feature has been visited, whether or not each one
                ' received statistics.
                Return True
            Catch ex As Exception
                Dim sMsg As String = ex.Message & GetErrorDetails()
                Dim sHead As String = "clsMath.ETR_ZonalStatistics"
                ETR_WriteLogEntry(sMsg, sHead, False)
                Return False
            End Try
        End Function
#End Region
#Region "Change Raster Data Type"
        ''' <summary>
        ''' Copies every band of inRaster into outRaster through Single buffers, swapping band 0's
        ''' input no data value for outRaster's band 0 no data value; the storage type of the result
        ''' is whatever outRaster's bands use. The whole raster is handled per band when it fits,
        ''' otherwise each row is copied band by band.
        ''' </summary>
        Function ETR_RasterChangeDataType(ByRef inRaster As clsRaster, ByRef outRaster As clsRaster, ByRef frmProg As frmRun) As Boolean
            ' copies the raster band by band, replacing the input no data value
            ' with the no data value of the output raster
            Dim okay As Boolean
            Dim readGrid() As Single = {0}
            Dim iTmp, processStep, runMax, progMax As Integer
            processStep = 1
            runMax = 0
            Dim cellSize As Double
            Dim numRows As Integer
            Dim gdalBand As OSGeo.GDAL.Band
            Dim noDataValue As Double
            Dim numCols As Integer
            Dim outNoDataValue As Double
            Dim band As Integer
            Dim stepCount As Long
            Dim x, y As Integer
            Try
                If Not frmProg Is Nothing Then
                    SetProgressSteps(100, progMax, processStep)
                    frmProg.initStep("Running Focal Function", "Processing Cells", 0, progMax, processStep)
                    frmProg.Show()
                    Application.DoEvents()
                End If
                ' get raster information, set up the value and point grids,
                numCols = inRaster.sizeX
                numRows = inRaster.sizeY
                gdalBand = inRaster.bandList(0).band
                noDataValue = inRaster.bandList(0).noDataValue
                cellSize = inRaster.cellSize
                outNoDataValue = outRaster.bandList(0).noDataValue
                ' One whole-raster buffer, reused for every band, decides between the two paths.
                okay = ETR_RedimSingle(readGrid, numCols, numRows)
                If okay Then
                    ' the whole grid fits in memory, process one band at a time
                    For band = 0 To inRaster.numBands - 1
                        ' Each band is read into the same buffer; a failed read skips that band's
                        ' write and the loop moves on.
                        okay = inRaster.readBlock(0, 0, numCols, numRows, band, readGrid)
                        ' stepCount restarts per band, so progress counts cells within the current
                        ' band.
                        stepCount = 0
                        For y = 0 To readGrid.Length - 1 Step 1
                            If Not frmProg Is Nothing Then
                                ' Progress here is per cell: with 1,000,000 cells, 250,000 done
                                ' shows 25.
                                iTmp = CInt((stepCount * 100) \ readGrid.Length)
                                If iTmp - runMax >= processStep Then
                                    runMax = (iTmp \ processStep) * processStep
                                    frmProg.updateProgress("", runMax.ToString & "%", runMax)
                                End If
                            End If
                            ' Both sides are narrowed to Single, so the comparison uses the
                            ' precision the buffer holds and still matches a no data value stored
                            ' with Single rounding.
                            If readGrid(y) = CSng(noDataValue) Then readGrid(y) = CSng(outNoDataValue)
                            stepCount += 1
                        Next
                        ' The band is written back at the same band number of the output raster.
                        If okay Then outRaster.writeBlock(0, 0, numCols, numRows, band, readGrid)
                    Next
                Else
                    ' read the grid in by row and write by row too
                    okay = ETR_RedimSingle(readGrid, numCols, 1)
                    ' Row path: one row buffer reused for every band of every row.
                    If okay Then
                        stepCount = 0
                        For y = 0 To numRows - 1
                            If Not frmProg Is Nothing Then
                                ' Percentage of rows done, with all bands of a row counted as one
                                ' step.
                                iTmp = CInt((stepCount * 100) \ numRows)
                                If iTmp - runMax >= processStep Then
                                    runMax = (iTmp \ processStep) * processStep
                                    frmProg.updateProgress("", runMax.ToString & "%", runMax)
                                End If
                            End If
                            ' read the row of data a band at a time
                            For band = 0 To inRaster.numBands - 1
                                ' For each row, all bands are copied before the next row is
                                ' started.
                                okay = inRaster.readBlock(0, y, numCols, 1, band, readGrid)
                                For x = 0 To readGrid.Length - 1
                                    ' Same Single-precision no data swap as in the whole-raster
                                    ' path.
                                    If readGrid(x) = CSng(noDataValue) Then readGrid(x) = CSng(outNoDataValue)
                                Next
                                If okay Then
                                    okay = outRaster.writeBlock(0, y, numCols, 1, band, readGrid)
                                Else
                                    ' A failed read in the row path stops the copy and returns
                                    ' False.
                                    Return okay
                                End If
                            Next
                            stepCount += 1
                        Next
                    End If
                End If
                ' Returns True once every band or row has been processed.
                Return True
            Catch ex As Exception
                Dim sMsg As String = ex.Message & GetErrorDetails()
                Dim sHead As String = "clsMath.ETR_RasterChangeDataType"
                ETR_WriteLogEntry(sMsg, sHead, False)
                Return False
            End Try
        End Function
#End Region
#Region "Volume Calculation"
        ''' <summary>
        ''' Builds a numbered cut/fill zone raster at sRasterOut and its attribute table. The
        ''' difference is inRaster minus afterRaster, or inRaster minus the constant dLevel when
        ''' afterRaster is Nothing. sOption BEFORE keeps positive (cut) zones, AFTER negative (fill)
        ''' zones and BOTH merges the two. Intermediate rasters are .img files in the temp folder,
        ''' removed before returning True.
        ''' </summary>
        Function ETR_RasterVolume(ByRef inRaster As clsRaster, ByRef outRaster As clsRaster, ByVal sRasterOut As String, ByRef afterRaster As clsRaster, ByVal sOption As String, ByVal dLevel As Double, ByRef frmProg As frmRun) As Boolean
            ' this calculates cut and fill for a set cut level
            Dim okay As Boolean
            Dim izone As Short
            Dim cutRaster, fillRaster, diffRaster As clsRaster
            Dim newRaster3, tmpRaster As clsRaster
            Dim tmpName, tmpPath, sPath As String
            cutRaster = Nothing
            fillRaster = Nothing
            tmpRaster = Nothing
            newRaster3 = Nothing
            ' Zone numbering starts at 1; the attribute table step treats 0 and negative values as
            ' non-zones.
            izone = 1
            Try
                If Not frmProg Is Nothing Then
                    ' initOne walks through four stages; the later calls advance the stage number
                    ' from 1 to 4.
                    frmProg.initOne("Creating final cut/fill raster...", "Running Focal Function", 0, 4, 1, 1)
                End If
                Dim numCols As Integer
                Dim numRows As Integer
                Dim band As OSGeo.GDAL.Band
                Dim outDType As OSGeo.GDAL.DataType
                Dim outNoData As Double
                ' All temporary rasters are created under this folder.
                sPath = GetTempFolder()
                ' get size/extent and reconcile any differences of the two input rasters before
                ' doing calculations
                If Not afterRaster Is Nothing Then
                    ' run some checks for resolution, extent, etc:
                    Dim beforeExtent As clsExtent = inRaster.getExtent()
                    Dim afterExtent As clsExtent
                    ' Cell sizes and extents are compared so both surfaces share one grid before
                    ' cells are subtracted.
                    Dim beforeCellSize As Double = inRaster.cellSize
                    Dim afterCellSize As Double
                    Dim inDataType, afterDataType As OSGeo.GDAL.DataType
                    Dim afterRasterProj As String
                    Dim inRasterProj As String = inRaster.dataProj
                    Dim afterNoData, inNoData As Double
                    inDataType = inRaster.bandList(0).dataType
                    inNoData = inRaster.bandList(0).noDataValue
                    afterExtent = afterRaster.getExtent()
                    afterCellSize = afterRaster.cellSize
                    afterRasterProj = afterRaster.dataProj
                    afterDataType = afterRaster.bandList(0).dataType
                    afterNoData = afterRaster.bandList(0).noDataValue
                    ' if either extent or resolution is not a match
                    ' then reconcile and match the two
                    If beforeCellSize <> afterCellSize Or
                        Not beforeExtent.isEqual(afterExtent) Then
                        ' Common extent for both resampled rasters.
                        Dim newExtent As clsExtent
                        ' resample the inputs first
                        If beforeExtent.isEqual(afterExtent) Then
                            ' Reached when the cell sizes differ but the extents are equal.
                            newExtent = beforeExtent
                        Else
                            ' When the extents differ, only their overlap is kept.
                            newExtent = beforeExtent.intersect(afterExtent)
                        End If
                        ' A fresh temporary file name for the resampled before raster.
                        tmpName = ETR_GetTempRasterName(".img", "")
                        tmpPath = sPath & "\" & tmpName
                        tmpRaster = New clsRaster()
                        ' create a new raster to hold the resampled data and match positions
                        okay = tmpRaster.createRaster(tmpPath, 1, newExtent, beforeCellSize,
                                                      inDataType, inRasterProj, inNoData)
                        ' A failed create stops the run with False before any resampling.
                        If Not okay Then Return False
                        ' Bilinear resampling fills the temporary raster at the before cell size
                        ' within the common extent.
                        okay = ETR_ResampleRaster(inRaster, tmpRaster, "BILINEAR", frmProg)
                        If Not okay Then Return False
                        ' set beforeRaster to the new resampled
                        inRaster = tmpRaster
                        tmpName = ETR_GetTempRasterName(".img", "")
                        tmpPath = sPath & "\" & tmpName
                        ' Second temporary raster for the resampled after surface.
                        newRaster3 = New clsRaster()
                        ' create a new raster to hold the resampled data and match positions
                        okay = newRaster3.createRaster(tmpPath, 1, newExtent, beforeCellSize,
                                                       afterDataType, inRasterProj, afterNoData)
                        ' A failed create stops the run.
                        If Not okay Then Return False
                        ' The after raster is resampled onto the same grid, taking the before
                        ' raster's projection but keeping its own data type and no data value.
                        okay = ETR_ResampleRaster(afterRaster, newRaster3, "BILINEAR", frmProg)
                        If Not okay Then Return False
                        ' set afterRaster to the new resampled
                        afterRaster = newRaster3
                    End If
                End If
                ' From here inRaster may be the resampled copy; because both raster parameters are
                ' ByRef, the caller's variables are repointed as well.
                numCols = inRaster.sizeX
                numRows = inRaster.sizeY
                band = inRaster.bandList(0).band
                outRaster = New clsRaster()
                ' Zone output is Int16 with -32768 as no data, the value ETR_DefineRegions also
                ' uses, so ETR_MergeRasters can test both inputs against one value.
                outDType = OSGeo.GDAL.DataType.GDT_Int16
                outNoData = -32768
                ' Temp name for the difference raster.
                tmpName = ETR_GetTempRasterName(".img", "")
                tmpPath = sPath & "\" & tmpName
                If Not frmProg Is Nothing Then
                    frmProg.initOne("Creating difference raster ...", "Running Focal Function", 0, 4, 1, 2)
                End If
                ' create the difference raster using raster math and tmp rasters
                If afterRaster Is Nothing Then
                    ' With no after raster the surface is compared to a flat level: value minus
                    ' dLevel, positive where the surface is above the level.
                    diffRaster = ETR_RasterValueMath(inRaster, dLevel,
                                          tmpPath, "DIFFERENCE", frmProg)
                Else
                    ' Difference is inRaster minus afterRaster cell by cell; positive cells stood
                    ' higher before than after.
                    diffRaster = ETR_RasterMath(inRaster, afterRaster,
                                       tmpPath, "DIFFERENCE", frmProg)
                End If
                If Not frmProg Is Nothing Then
                    frmProg.initOne("Calculating cut/fill volumes ...", "Running Focal Function", 0, 4, 1, 3)
                End If
                ' get the cut and fill values and rasters
                Select Case sOption
                    Case "BEFORE"
                        ' BEFORE writes cut zones straight to sRasterOut.
                        okay = ETR_DefineRegions(diffRaster, outRaster,
                                                 sRasterOut, "BEFORE", izone, frmProg)
                        If Not okay Then Return False
                    Case "AFTER"
                        ' AFTER writes fill zones straight to sRasterOut.
                        okay = ETR_DefineRegions(diffRaster, outRaster,
                                                 sRasterOut, "AFTER", izone, frmProg)
                        If Not okay Then Return False
                    Case "BOTH"
                        ' set up tmp raster names
                        tmpName = ETR_GetTempRasterName(".img", "")
                        ' Temporary file for the cut zones in the BOTH case.
                        tmpPath = sPath & "\" & tmpName
                        cutRaster = New clsRaster()
                        ' izone is ByRef, so fill zones continue numbering after the last cut
                        ' zone; with cut zones 1 to 4 the first fill zone is 5, keeping the two
                        ' sets distinct in the merged raster.
                        okay = ETR_DefineRegions(diffRaster, cutRaster, tmpPath, "BEFORE", izone, frmProg)
                        If Not okay Then Return False
                        tmpName = ETR_GetTempRasterName(".img", "")
                        tmpPath = sPath & "\" & tmpName
                        fillRaster = New clsRaster()
                        ' Fill zones are built from the same difference raster with the opposite
                        ' sign test.
                        okay = ETR_DefineRegions(diffRaster, fillRaster, tmpPath, "AFTER", izone, frmProg)
                        If Not okay Then Return False
                        ' The final raster copies inRaster's grid and is created before merging
                        ' because ETR_MergeRasters writes into an existing raster.
                        okay = outRaster.createFromRaster(sRasterOut, inRaster, 1, outNoData, outDType)
                        If Not okay Then Return False
                        ' merge the two to get the final raster
                        okay = ETR_MergeRasters(cutRaster, fillRaster, outRaster, frmProg)
                        If Not okay Then Return False
                End Select
                If Not frmProg Is Nothing Then
                    frmProg.initOne("Creating attribute table for output raster ...", "Running Focal Function", 0, 4, 1, 4)
                End If
                ' build the attribute table for the output raster
                okay = ETR_CreateCutFillVat(outRaster, diffRaster, frmProg)
                ' delete tmp rasters if created
                If Not tmpRaster Is Nothing Then
                    ' Disposing the GDAL dataset closes its file before deleteRaster is asked to
                    ' remove it.
                    tmpRaster.dataset.Dispose()
                    tmpRaster.deleteRaster()
                End If
                If Not newRaster3 Is Nothing Then
                    newRaster3.dataset.Dispose()
                    newRaster3.deleteRaster()
                End If
                ' The difference raster exists in every option and is removed here.
                If Not diffRaster Is Nothing Then
                    diffRaster.dataset.Dispose()
                    diffRaster.deleteRaster()
                End If
                If Not cutRaster Is Nothing Then
                    cutRaster.dataset.Dispose()
                    cutRaster.deleteRaster()
                End If
                If Not fillRaster Is Nothing Then
                    fillRaster.dataset.Dispose()
                    fillRaster.deleteRaster()
                End If
                Return True
            Catch ex As Exception
                Dim sMsg As String = ex.Message & GetErrorDetails()
                Dim sHead As String = "clsMath.ETR_RasterVolume"
                ETR_WriteLogEntry(sMsg, sHead, False)
                ' On an exception, any output raster built so far is closed and deleted so no
                ' partial result is left at sRasterOut.
                If Not outRaster Is Nothing Then
                    outRaster.CloseDataset()
                    okay = outRaster.deleteRaster()
                End If
                Return False
            End Try
        End Function
#End Region
#Region "Cut and Fill Layer Volume"
        ''' <summary>
        ''' Burns the sElField values of inLayer into a temporary raster on inRaster's grid,
        ''' subtracts that surface from inRaster, builds cut and fill zones, merges them into
        ''' sRasterOut and attaches the attribute table. The order is fixed: burn, difference, cut
        ''' zones, fill zones, merge, table, cleanup of the four temporary rasters. outRaster is
        ''' replaced with the new merged raster.
        ''' </summary>
        Function ETR_CutFillRasterPg(ByRef inLayer As clsLayer, ByRef inRaster As clsRaster,
                                     ByRef outRaster As clsRaster, ByVal sRasterOut As String,
                                     ByVal sElField As String, ByRef frmProg As frmRun) As Boolean
            ' this calculates cut and fill areas and volumes from the layer values and the
            ' input raster.  it returns volume as a VAT table
            Dim okay As Boolean
            Dim izone As Short
            Dim cutRaster, fillRaster, newRaster2, diffRaster As clsRaster
            Dim layNoData As Double
            Dim layType As OSGeo.GDAL.DataType
            cutRaster = Nothing
            fillRaster = Nothing
            izone = 1
            Try
                If Not frmProg Is Nothing Then
                    ' initOne counts five stages here, one more than ETR_RasterVolume because of
                    ' the burn step.
                    frmProg.initOne("Creating final cut/fill raster...", "Running Focal Function", 0, 5, 1, 1)
                End If
                Dim numCols As Integer = inRaster.sizeX
                Dim numRows As Integer = inRaster.sizeY
                Dim band As OSGeo.GDAL.Band = inRaster.bandList(0).band
                Dim outNoData As Double
                ' Int16 with -32768 as no data for the final zone raster, matching the zone
                ' rasters ETR_DefineRegions creates.
                Dim outDType As OSGeo.GDAL.DataType = OSGeo.GDAL.DataType.GDT_Int16
                outNoData = -32768
                Dim sTmpDir As String = GetTempFolder()
                Dim sTmp As String = ETR_GetTempRasterName(".img", "")
                Dim sPath1 As String = sTmpDir & "\" & sTmp
                ' create a blank raster based on the input raster to hold the layer values
                newRaster2 = New clsRaster()
                ' The field's type chooses the burned raster's data type.
                layType = inLayer.getDataType(sElField)
                ' A field type with no raster equivalent stops the run.
                If layType = OSGeo.GDAL.DataType.GDT_Unknown Then
                    Return False
                End If
                Select Case layType
                    ' use the layer data type to define the no data value
                    Case OSGeo.GDAL.DataType.GDT_Float32
                        ' No data for the burned raster is the most negative value of its type:
                        ' -Single.MaxValue for Float32, -32768 for Int16 and -2147483648 for
                        ' Int32.
                        layNoData = -3.4028234663852886E+38
                    Case OSGeo.GDAL.DataType.GDT_Int16
                        layNoData = -32768
                    Case OSGeo.GDAL.DataType.GDT_Int32
                        layNoData = -2147483648
                End Select
                ' Same grid as inRaster, so the raster math below lines up cell for cell.
                okay = newRaster2.createFromRaster(sPath1, inRaster, 1, layNoData, layType)
                If Not okay Then Return False
                ' Writes the field values of the features into the blank raster.
                okay = ETR_FeaturesToRaster(inLayer, newRaster2, False, frmProg)
                If Not okay Then Return False
                If Not frmProg Is Nothing Then
                    frmProg.initOne("Creating difference raster ...", "Running Focal Function", 0, 5, 1, 2)
                End If
                ' create the difference raster using raster math and tmp rasters
                sTmp = ETR_GetTempRasterName(".img", "")
                Dim sPath2 As String = sTmpDir & "\" & sTmp
                ' inRaster minus the burned surface; cells the features did not cover keep the
                ' burned no data value and so become no data in the difference.
                diffRaster = ETR_RasterMath(inRaster, newRaster2,
                                           sPath2, "DIFFERENCE", frmProg)
                If Not frmProg Is Nothing Then
                    frmProg.initOne("Calculating cut/fill volumes ...", "Running Focal Function", 0, 5, 1, 3)
                End If
                ' set up tmp raster names
                sTmp = ETR_GetTempRasterName(".img", "")
                Dim sPath3 As String = sTmpDir & "\" & sTmp
                cutRaster = New clsRaster()
                ' izone carries from the cut call into the fill call, so fill zones are numbered
                ' after cut zones.
                okay = ETR_DefineRegions(diffRaster, cutRaster, sPath3, "BEFORE", izone, frmProg)
                If Not okay Then Return False
                ' Statistics are refreshed on each zone raster after it is built.
                cutRaster.UpdateStatistics()
                sTmp = ETR_GetTempRasterName(".img", "")
                Dim sPath4 As String = sTmpDir & "\" & sTmp
                fillRaster = New clsRaster()
                okay = ETR_DefineRegions(diffRaster, fillRaster, sPath4, "AFTER", izone, frmProg)
                If Not okay Then Return False
                fillRaster.UpdateStatistics()
                ' merge the cut and fill results
                If Not frmProg Is Nothing Then
                    frmProg.initOne("Creating final cut/fill raster ...", "Running Focal Function", 0, 5, 1, 4)
                End If
                ' outRaster is replaced by a new object; being ByRef, the caller receives this
                ' raster.
                outRaster = New clsRaster()
                ' The merged output copies inRaster's grid with the Int16 type and no data chosen
                ' above.
                okay = outRaster.createFromRaster(sRasterOut, inRaster, 1, outNoData, outDType)
                If Not okay Then Return False
                ' Cut zones take priority where both inputs have data; since one comes from
                ' positive and the other from negative differences, no cell has both.
                okay = ETR_MergeRasters(cutRaster, fillRaster, outRaster, frmProg)
                If Not okay Then Return False
                ' build the attribute table for the output raster
                If Not frmProg Is Nothing Then
                    frmProg.initOne("Creating attribute table for output raster ...", "Running Focal Function", 0, 5, 1, 5)
                End If
                ' The table goes on the merged raster's band, with volumes taken from diffRaster.
                okay = ETR_CreateCutFillVat(outRaster, diffRaster, frmProg)
                ' delete tmp rasters
                If Not newRaster2 Is Nothing Then
                    ' Each temporary dataset is closed before its file is deleted.
                    newRaster2.dataset.Dispose()
                    newRaster2.deleteRaster()
                End If
                If Not diffRaster Is Nothing Then
                    diffRaster.dataset.Dispose()
                    diffRaster.deleteRaster()
                End If
                If Not cutRaster Is Nothing Then
                    cutRaster.dataset.Dispose()
                    cutRaster.deleteRaster()
                End If
                If Not fillRaster Is Nothing Then
                    fillRaster.dataset.Dispose()
                    fillRaster.deleteRaster()
                End If
                Return True
            Catch ex As Exception
                Dim sMsg As String = ex.Message & GetErrorDetails()
                Dim sHead As String = "clsMath.ETR_CutFillRasterPg"
                ETR_WriteLogEntry(sMsg, sHead, False)
                Return False
            End Try
        End Function
#End Region
#Region "Create Histogram for Cut Fill"
        ''' <summary>
        ''' Attaches a raster attribute table to band 0 of the zone raster, one row per zone value
        ''' from 0 up to cellCount. Each row has the cell COUNT, the area, the volume (sum of
        ''' difference values times cell area) and CUT or FILL from the sign of the volume. Both
        ''' rasters are read in matching strips of rows, so they must share size.
        ''' </summary>
        Function ETR_CreateCutFillVat(ByVal inRaster As clsRaster, ByVal difRaster As clsRaster, ByRef frmProg As frmRun) As Boolean
            Dim rowStart As Integer
            Dim iTmp, processStep, runMax, progMax As Integer
            processStep = 1
            runMax = 0
            ' Zone values are read as Int16, matching the zone rasters built with GDT_Int16.
            Dim inBuffer() As Int16 = {0}
            Dim difBuffer() As Single = {0}
            Dim nVal As Short
            Dim dDif As Single
            Dim rowLength As Integer
            Dim areaArray() As Integer
            Dim volArray() As Single
            Dim i, cellCount, blockCountX, numCols, numRows As Integer
            Dim maxBlockY, rowBlock, row, col, index As Integer
            Dim rowCount As Long
            Dim cellSize, totalCellArea As Double
            Dim inBand, difBand As OSGeo.GDAL.Band
            Dim minInt, maxInt As Double
            Dim hasVal As Integer
            Dim DTatt As OSGeo.GDAL.RasterAttributeTable
            Dim rows As Integer
            Dim area As Integer
            Dim volume, dCellArea As Double
            Try
                ' read the zone and difference rasters and create the cut and fill table
                If Not frmProg Is Nothing Then
                    SetProgressSteps(100, progMax, processStep)
                    frmProg.initBar("Processing Cells", 0, progMax, processStep)
                End If
                ' set up based on read/write block size desired
                numCols = inRaster.sizeX
                numRows = inRaster.sizeY
                ' Strip height from BufferLimit and the zone raster's row width.
                blockCountX = BufferLimit \ numCols
                ' Number of full strips; the inclusive loop adds the remainder strip.
                maxBlockY = numRows \ blockCountX
                inBand = inRaster.bandList(0).band
                difBand = difRaster.bandList(0).band
                hasVal = 0
                ' The band's stored minimum and maximum bound the zone values; ETR_MergeRasters
                ' and ETR_DefineRegions refresh statistics after writing so these reflect the
                ' zones.
                inBand.GetMinimum(minInt, hasVal)
                hasVal = 0
                inBand.GetMaximum(maxInt, hasVal)
                cellSize = inRaster.cellSize
                ' Cell area in squared map units: cell size 2 gives 4.
                totalCellArea = cellSize * cellSize
                ' setup area holder and volume holder
                cellCount = CInt(maxInt - minInt) + 1
                ' With zones 1 to 7, minimum 1 and maximum 7 give cellCount 7, and the arrays get
                ' upper bound 7, so zone values index them directly.
                ReDim areaArray(cellCount)
                ReDim volArray(cellCount)
                ' read in both the zone values and the difference values
                rowCount = 0
                For rowBlock = 0 To maxBlockY
                    If Not frmProg Is Nothing Then
                        If maxBlockY = 0 Then
                            iTmp = 50
                        Else
                            ' Strip-based percentage for the progress bar.
                            iTmp = CInt((rowCount * 100) \ maxBlockY)
                        End If
                        If iTmp - runMax >= processStep Then
                            runMax = (iTmp \ processStep) * processStep
                            frmProg.updateProgress("", runMax.ToString & "%", runMax)
                        End If
                    End If
                    ' First row of this strip and its height, trimmed for the last strip.
                    rowStart = rowBlock * blockCountX
                    rowLength = blockCountX
                    If (rowStart + rowLength) > numRows Then rowLength = numRows - rowStart
                    ReDim inBuffer(numCols * rowLength - 1)
                    ReDim difBuffer(numCols * rowLength - 1)
                    ' GDAL's ReadRaster fills the Int16 and Single buffers at full resolution with
                    ' no resampling, both from the same rows.
                    Dim iErr As OSGeo.GDAL.CPLErr = inBand.ReadRaster(0, rowStart, numCols, rowLength, inBuffer,
                                                                    numCols, rowLength, 0, 0)
                    difBand.ReadRaster(0, rowStart, numCols, rowLength, difBuffer,
                                       numCols, rowLength, 0, 0)
                    For row = 0 To rowLength - 1
                        For col = 0 To numCols - 1
                            index = col + row * numCols
                            ' Zone number and difference value of the same cell.
                            nVal = inBuffer(index)
                            dDif = difBuffer(index)
                            ' Cells with zone 0 or the negative no data value are skipped; only
                            ' positive zone numbers accumulate.
                            If nVal > 0 Then
                                ' One more cell counted for this zone.
                                areaArray(nVal) += 1
                                ' The volume sum is the sum of the differences. It is
                                ' multiplied by the cell area below.
                                volArray(nVal) += dDif
                            End If
                        Next
                    Next
                    ' move to the next block
                    rowCount += 1
                Next
                ' make an attribute table and assign it to the inraster band
                DTatt = New OSGeo.GDAL.RasterAttributeTable()
                ' Column order matters: the values below are set by column index 0 to 4 in the
                ' order these columns are created.
                DTatt.CreateColumn("VALUE", OSGeo.GDAL.RATFieldType.GFT_Integer, OSGeo.GDAL.RATFieldUsage.GFU_MinMax)
                DTatt.CreateColumn("COUNT", OSGeo.GDAL.RATFieldType.GFT_Integer, OSGeo.GDAL.RATFieldUsage.GFU_PixelCount)
                DTatt.CreateColumn(sAreaField, OSGeo.GDAL.RATFieldType.GFT_Real, OSGeo.GDAL.RATFieldUsage.GFU_Generic)
                DTatt.CreateColumn(sVolField, OSGeo.GDAL.RATFieldType.GFT_Real, OSGeo.GDAL.RATFieldUsage.GFU_Generic)
                DTatt.CreateColumn("CUTFILL", OSGeo.GDAL.RATFieldType.GFT_String, OSGeo.GDAL.RATFieldUsage.GFU_Generic)
                ' Rows 0 to cellCount, one per possible zone value; row 0 stays at zero count and
                ' volume and gets no CUTFILL text.
                DTatt.SetRowCount(cellCount + 1)
                rows = DTatt.GetRowCount()
                For i = 0 To cellCount
                    area = areaArray(i)
                    ' Worked example: a zone of 5 cells whose differences sum to 1.5, with cell
                    ' area 4, gets COUNT 5, area 20 and volume 6, labelled CUT.
                    volume = volArray(i) * totalCellArea
                    dCellArea = area * totalCellArea
                    DTatt.SetValueAsInt(i, 0, i)
                    DTatt.SetValueAsInt(i, 1, area)
                    DTatt.SetValueAsDouble(i, 2, dCellArea)
                    DTatt.SetValueAsDouble(i, 3, volume)
                    ' Positive volume means the earlier surface was higher, hence CUT; negative
                    ' means FILL; zero leaves the text unset.
                    If volume > 0 Then
                        DTatt.SetValueAsString(i, 4, "CUT")
                    ElseIf volume < 0 Then
                        DTatt.SetValueAsString(i, 4, "FILL")
                    End If
                Next
                ' The table is attached to band 0 of the zone raster.
                inBand.SetDefaultRAT(DTatt)
                Return True
            Catch ex As Exception
                Dim sMsg As String = ex.Message & GetErrorDetails()
                Dim sHead As String = "clsMath.ETR_CreateCutFillVat"
                ETR_WriteLogEntry(sMsg, sHead, False)
                Return False
            End Try
        End Function
#End Region
#Region "Merge Cut and Fill Rasters"
        ''' <summary>
        ''' Combines two zone rasters strip by strip into finalRaster: a cell takes aboveRaster's
        ''' value if it is not no data, else belowRaster's, else keeps finalRaster's existing value.
        ''' All three are read as Int16, and finalRaster's no data value is the one tested for both
        ''' inputs. Statistics of the result are refreshed at the end.
        ''' </summary>
        Function ETR_MergeRasters(ByRef aboveRaster As clsRaster, ByRef belowRaster As clsRaster, ByRef finalRaster As clsRaster, ByRef frmProg As frmRun) As Boolean
            ' takes the value of the above raster where it has data, otherwise the value of the
            ' below raster where it has data, and writes the merged values to the final raster
            Dim i, iTmp, processStep, runMax, progMax As Integer
            processStep = 1
            runMax = 0
            Dim inBuffer(), belowBuffer() As Int16
            Dim mergeBuffer() As Int16
            ' Both inputs are tested against this one value, which matches them because all the
            ' zone rasters in this module use -32768.
            Dim nodata As Double = finalRaster.bandList(0).noDataValue
            Dim rowLength As Integer
            Dim blockCountX, numCols, numRows As Integer
            Dim maxBlockY, rowBlock, row, col As Integer
            Dim inBand, belowBand, finalBand As OSGeo.GDAL.Band
            Dim rowStart As Integer
            Dim rowCount As Long
            Try
                If Not frmProg Is Nothing Then
                    SetProgressSteps(100, progMax, processStep)
                    frmProg.initBar("Processing Cells", 0, progMax, processStep)
                End If
                ' set up based on read/write block size desired
                numCols = finalRaster.sizeX
                numRows = finalRaster.sizeY
                ' Strips are sized from the final raster's width, so all three rasters must share
                ' its grid.
                blockCountX = BufferLimit \ numCols
                ' Full strips; the inclusive loop adds any remainder.
                maxBlockY = numRows \ blockCountX
                inBand = aboveRaster.bandList(0).band
                belowBand = belowRaster.bandList(0).band
                finalBand = finalRaster.bandList(0).band
                rowCount = 0
                For rowBlock = 0 To maxBlockY
                    If Not frmProg Is Nothing Then
                        If maxBlockY = 0 Then
                            iTmp = 50
                        Else
                            ' Strip-based percentage shown on the form.
                            iTmp = CInt((rowCount * 100) \ maxBlockY)
                        End If
                        If iTmp - runMax >= processStep Then
                            runMax = (iTmp \ processStep) * processStep
                            frmProg.updateProgress("", runMax.ToString & "%", runMax)
                        End If
                    End If
                    ' Get one block worth of cells for the raster
                    rowStart = rowBlock * blockCountX
                    ' Strip height, trimmed to the rows left for the final strip.
                    rowLength = blockCountX
                    If (rowStart + rowLength) > numRows Then rowLength = numRows - rowStart
                    ReDim inBuffer(numCols * rowLength - 1)
                    ReDim belowBuffer(numCols * rowLength - 1)
                    ReDim mergeBuffer(numCols * rowLength - 1)
                    Dim iErr As OSGeo.GDAL.CPLErr = inBand.ReadRaster(0, rowStart, numCols, rowLength, inBuffer,
                                                                    numCols, rowLength, 0, 0)
                    iErr = belowBand.ReadRaster(0, rowStart, numCols, rowLength, belowBuffer,
                                                numCols, rowLength, 0, 0)
                    ' The final raster's current values are read first, so cells neither input
                    ' covers keep what is already there.
                    iErr = finalBand.ReadRaster(0, rowStart, numCols, rowLength, mergeBuffer,
                                                numCols, rowLength, 0, 0)
                    ' loop through the cells and take the value from whichever raster has data
                    For row = 0 To rowLength - 1
                        For col = 0 To numCols - 1
                            i = col + row * numCols
                            ' The above raster wins when both have data; otherwise the below
                            ' raster fills in.
                            If inBuffer(i) <> nodata Then
                                mergeBuffer(i) = inBuffer(i)
                            ElseIf belowBuffer(i) <> nodata Then
                                mergeBuffer(i) = belowBuffer(i)
                            End If
                        Next
                    Next
                    ' write a block of cells to the output file
                    finalRaster.writeBlock(0, rowStart, numCols, rowLength, mergeBuffer)
                    ' Counts finished strips for progress.
                    rowCount += 1
                Next
                ' Statistics are refreshed after the last strip so later minimum and maximum
                ' lookups in ETR_CreateCutFillVat see the zone range.
                finalRaster.UpdateStatistics()
                Return True
            Catch ex As Exception
                Dim sMsg As String = ex.Message & GetErrorDetails()
                Dim sHead As String = "clsMath.ETR_MergeRasters"
                ETR_WriteLogEntry(sMsg, sHead, False)
                Return False
            End Try
        End Function
#End Region
#Region "Cut and Fill Regions"
        ''' <summary>
        ''' Turns the cut or fill cells of a difference raster into numbered zones of connected
        ''' cells and writes them to a new Int16 raster at sRasterOut. ETR_CreateMask marks
        ''' candidate cells -1 in a column-by-row grid, ETR_FloodZonesInteger relabels each
        ''' connected group with the current zone number, and the grid is then written out with
        ''' non-positive cells as no data. iZone is ByRef and ends one past the last zone used, so a
        ''' second call continues the numbering.
        ''' </summary>
        Function ETR_DefineRegions(ByRef inRaster As clsRaster, ByRef outRaster As clsRaster, ByVal sRasterOut As String, ByVal sOption As String, ByRef iZone As Short, ByRef frmProg As frmRun) As Boolean
            ' defines the cut (greater than zero) or fill (less than zero) areas of the difference
            ' raster as numbered zones of connected cells
            Dim okay As Boolean
            ' Indexed (column, row) throughout, the reverse of the row-major write buffer.
            Dim maskGrid(,) As Int16 = {{0}}
            Dim writeIndex, blockCountX, maxBlockY As Integer
            Dim writeGrid() As Int16 = {0}
            Dim iTmp, processStep, runMax, progMax As Integer
            processStep = 1
            runMax = 0
            Dim dataType As OSGeo.GDAL.DataType
            Dim outNoDataValue As Double
            Dim bHasZones As Boolean
            Dim row, col As Integer
            Dim rowStart, rowLength As Integer
            Dim rowCount As Long
            Dim rowOff As Integer
            Dim xOff, yOff, numCols, numRows As Integer
            Try
                ' A fresh clsRaster is assigned to the ByRef parameter, so whatever the caller
                ' passed is replaced.
                outRaster = New clsRaster()
                If Not frmProg Is Nothing Then
                    SetProgressSteps(100, progMax, processStep)
                    frmProg.initBar("Processing Cells", 0, progMax, processStep)
                End If
                numCols = inRaster.sizeX
                numRows = inRaster.sizeY
                ' create zone mask
                okay = ETR_CreateMask(inRaster, maskGrid, sOption, frmProg)
                ' Int16 zones with -32768 as no data, the convention ETR_MergeRasters and
                ' ETR_CreateCutFillVat rely on.
                dataType = OSGeo.GDAL.DataType.GDT_Int16
                outNoDataValue = -32768
                bHasZones = False
                ' The output copies the difference raster's grid.
                okay = outRaster.createFromRaster(sRasterOut, inRaster, 1, outNoDataValue, dataType)
                ' create zones
                For row = 0 To numRows - 1
                    For col = 0 To numCols - 1
                        ' Each cell still marked -1 when the scan reaches it starts a new zone;
                        ' cells already relabelled by an earlier fill are no longer -1 and are
                        ' passed over.
                        If maskGrid(col, row) = -1 Then
                            okay = ETR_FloodZonesInteger(maskGrid, col, row, iZone, -1)
                            ' CShort raises an OverflowException past 32767 zones, which the Catch
                            ' logs and returns as False.
                            iZone = CShort(iZone + 1)
                        End If
                    Next
                Next
                ' If a whole-raster Int16 buffer can be had, it is filled and written in one call;
                ' otherwise strips are written.
                okay = ETR_RedimShort(writeGrid, numCols, numRows)
                If okay Then
                    rowCount = 0
                    For yOff = 0 To numRows - 1
                        If Not frmProg Is Nothing Then
                            ' Percentage of rows copied, throttled through runMax.
                            iTmp = CInt((rowCount * 100) \ numRows)
                            If iTmp - runMax >= processStep Then
                                runMax = (iTmp \ processStep) * processStep
                                frmProg.updateProgress("", runMax.ToString & "%", runMax)
                            End If
                        End If
                        For xOff = 0 To numCols - 1
                            writeIndex = xOff + yOff * numCols
                            ' Only positive values are zones; 0, never a candidate, becomes no
                            ' data.
                            If maskGrid(xOff, yOff) > 0 Then
                                writeGrid(writeIndex) = maskGrid(xOff, yOff)
                                bHasZones = True
                            Else
                                writeGrid(writeIndex) = CShort(outNoDataValue)
                            End If
                        Next
                        rowCount += 1
                    Next
                    okay = outRaster.WriteShortBlock(writeGrid)
                Else
                    ' Strip height from BufferLimit for the block write path.
                    blockCountX = BufferLimit \ numCols          ' 4 Mb blocks
                    maxBlockY = numRows \ blockCountX
                    rowCount = 0
                    For rowOff = 0 To maxBlockY
                        If Not frmProg Is Nothing Then
                            If maxBlockY = 0 Then
                                iTmp = 50
                            Else
                                ' Strip-based percentage for the progress bar.
                                iTmp = CInt((rowCount * 100) \ maxBlockY)
                            End If
                            If iTmp - runMax >= processStep Then
                                runMax = (iTmp \ processStep) * processStep
                                frmProg.updateProgress("", runMax.ToString & "%", runMax)
                            End If
                        End If
                        ' Strip start row and height, trimmed for the final strip.
                        rowStart = rowOff * blockCountX
                        rowLength = blockCountX
                        If (rowStart + rowLength) > numRows Then
                            rowLength = numRows - rowStart
                        End If
                        ReDim writeGrid(numCols * rowLength - 1)
                        For yOff = rowStart To rowStart + rowLength - 1
                            For xOff = 0 To numCols - 1
                                ' Index is relative to the strip: raster row yOff sits at row yOff
                                ' - rowStart of writeGrid.
                                writeIndex = xOff + (yOff - rowStart) * numCols
                                If maskGrid(xOff, yOff) > 0 Then
                                    writeGrid(writeIndex) = maskGrid(xOff, yOff)
                                    bHasZones = True
                                Else
                                    writeGrid(writeIndex) = CShort(outNoDataValue)
                                End If
                            Next
                        Next
                        ' Each strip is written at its real start row.
                        okay = outRaster.writeBlock(0, rowStart, numCols, rowLength, writeGrid)
                        rowCount += 1
                    Next
                End If
                ' Statistics are refreshed only when at least one zone was written.
                If bHasZones Then
                    outRaster.UpdateStatistics()
                End If
                Return True
            Catch ex As Exception
                Dim sMsg As String = ex.Message & GetErrorDetails()
                Dim sHead As String = "clsMath.ETR_DefineRegions"
                ETR_WriteLogEntry(sMsg, sHead, False)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Scanline flood fill. setRange is called for a seed cell and returns a span (x1 to x2 on
        ''' row y) or Nothing; for each queued span the rows above and below are probed column by
        ''' column, and any cell still equal to iValue seeds a further span. Spans are handled first
        ''' in, first out until the list empties, so every cell reachable through vertical and
        ''' horizontal steps from the seed is visited.
        ''' </summary>
        Function ETR_FloodZonesInteger(ByRef maskGrid(,) As Int16, ByRef i As Integer, ByRef j As Integer, ByVal iZone As Short, ByVal iValue As Integer) As Boolean
            ' fills the connected cells of the given value starting at col i row j with the zone number
            Dim lineList As New List(Of clsRange)
            Dim tmpLine As clsRange
            Dim newLine As clsRange
            Dim xLeft, xRight, x, xUpleft, xUpright As Integer
            ' maskCols is UBound of the second dimension, which for a grid indexed (column, row)
            ' is the last row index; it bounds the downward probe.
            Dim maskCols As Integer = UBound(maskGrid, 2)
            Try
                ' The seed span is built first; if setRange returns Nothing the list stays empty
                ' and the loop does not run.
                tmpLine = setRange(maskGrid, i, j, iZone, iValue)
                ' add starting segment to list of line segments
                If Not tmpLine Is Nothing Then
                    lineList.Add(tmpLine)
                End If
                ' start scanning
                Do While lineList.Count > 0
                    ' The loop ends only when no span is queued, so setRange must change the cells
                    ' it returns away from iValue; otherwise the same cells would be found and
                    ' queued again.
                    tmpLine = lineList(0)
                    ' xUpleft and xUpright are row numbers, one above and one below the span's
                    ' row.
                    xUpleft = tmpLine.y - 1
                    xUpright = tmpLine.y + 1
                    ' Span bounds on its own row.
                    xLeft = tmpLine.x1
                    xRight = tmpLine.x2
                    ' scan the rows above and below the segment
                    For x = xLeft To xRight
                        ' AndAlso short-circuits, so row -1 is never indexed for a span on the top
                        ' row.
                        If xUpleft >= 0 AndAlso maskGrid(x, xUpleft) = iValue Then
                            newLine = setRange(maskGrid, x, xUpleft, iZone, iValue)
                            If Not newLine Is Nothing Then
                                lineList.Add(newLine)
                            End If
                        End If
                        ' The same short-circuit keeps the probe below the last row from indexing
                        ' past the grid.
                        If xUpright <= maskCols AndAlso maskGrid(x, xUpright) = iValue Then
                            newLine = setRange(maskGrid, x, xUpright, iZone, iValue)
                            If Not newLine Is Nothing Then
                                lineList.Add(newLine)
                            End If
                        End If
                    Next
                    ' remove the processed segment
                    lineList.RemoveAt(0)
                Loop
                Return True
            Catch ex As Exception
                Dim sMsg As String = ex.Message & GetErrorDetails()
                Dim sHead As String = "clsMath.ETR_FloodZonesInteger"
                ETR_WriteLogEntry(sMsg, sHead, False)
                Return False
            End Try
        End Function
#End Region
#Region "Raster math - constant value"
        ''' <summary>
        ''' Applies a constant to every cell of band 0: ADDITION adds dValue and DIFFERENCE
        ''' subtracts it. The output is a new Float32 raster at sRasterPath shaped like inRaster,
        ''' returned open with statistics updated, or Nothing on an exception.
        ''' </summary>
        Function ETR_RasterValueMath(ByRef inRaster As clsRaster, ByVal dValue As Double, ByVal sRasterPath As String, ByVal op As String, ByRef frmProg As frmRun) As clsRaster
            Dim iTmp, processStep, runMax, progMax As Integer
            Dim okay As Boolean
            Dim readGrid() As Single = {0}
            Dim writeIndex As Integer
            Dim dInputValue As Single
            Dim processGrid() As Single = {0}
            Dim outNoData As Double
            Dim outRaster As New clsRaster()
            Dim runIntCount, numFullInts, remainLines As Integer
            Dim stepCount As Long
            Dim x, y As Integer
            Dim ulx, lrx As Integer
            Dim lyrDataType As OSGeo.GDAL.DataType
            processStep = 1
            runMax = 0
            Try
                If Not frmProg Is Nothing Then
                    SetProgressSteps(100, progMax, processStep)
                    frmProg.initBar("Processing Cells", 0, progMax, processStep)
                End If
                Dim numCols As Integer = inRaster.sizeX
                Dim numRows As Integer = inRaster.sizeY
                Dim band As OSGeo.GDAL.Band = inRaster.bandList(0).band
                Dim inNoDataValue As Double = inRaster.bandList(0).noDataValue
                ' create outRaster using data type to cover largest possibility
                lyrDataType = OSGeo.GDAL.DataType.GDT_Float32
                ' Float32 output holds results of any input type; its no data value is
                ' Single.MinValue, that is -Single.MaxValue.
                outNoData = -3.4028234663852886E+38
                okay = outRaster.createFromRaster(sRasterPath, inRaster, 1, outNoData, lyrDataType)
                ' Strip height in rows from BufferLimit and the row width.
                runIntCount = BufferLimit \ numCols
                ' Full strips; the inclusive loop covers the remainder.
                numFullInts = numRows \ runIntCount
                ' read in as much as possible and write as you go along
                stepCount = 0
                For remainLines = 0 To numFullInts
                    If Not frmProg Is Nothing Then
                        If numFullInts = 0 Then
                            iTmp = 50
                        Else
                            ' Strip-based percentage for the progress bar.
                            iTmp = CInt((stepCount * 100) \ numFullInts)
                        End If
                        If iTmp - runMax >= processStep Then
                            runMax = (iTmp \ processStep) * processStep
                            frmProg.updateProgress("", runMax.ToString & "%", runMax)
                        End If
                    End If
                    ' ulx is the strip's first row and lrx its height; strips of 400 over 1,000
                    ' rows give (0, 400), (400, 400) and (800, 200).
                    ulx = remainLines * runIntCount
                    lrx = runIntCount
                    If (ulx + lrx) > numRows Then
                        lrx = numRows - ulx
                    End If
                    ReDim readGrid(numCols * lrx - 1)
                    ReDim processGrid(numCols * lrx - 1)
                    ' Reads the strip from band 0 directly with GDAL at full resolution.
                    Dim iErr As OSGeo.GDAL.CPLErr = band.ReadRaster(0, ulx, numCols, lrx, readGrid,
                                                                    numCols, lrx, 0, 0)
                    ' loop through value in grid and adjust value and assign to process grid
                    For y = 0 To lrx - 1
                        For x = 0 To numCols - 1
                            writeIndex = x + y * numCols
                            dInputValue = readGrid(writeIndex)
                            ' Input no data cells go straight to the output no data value and skip
                            ' the operation.
                            If dInputValue = inNoDataValue Then
                                processGrid(writeIndex) = CSng(outNoData)
                                Continue For
                            End If
                            ' Any other op leaves the cell at 0, the value ReDim gave it.
                            Select Case op
                                Case "ADDITION"
                                    processGrid(writeIndex) = CSng(readGrid(writeIndex) + dValue)
                                Case "DIFFERENCE"
                                    ' With dValue 100, a cell of 112.5 becomes 12.5 for DIFFERENCE
                                    ' and 212.5 for ADDITION.
                                    processGrid(writeIndex) = CSng(readGrid(writeIndex) - dValue)
                            End Select
                        Next x
                    Next y
                    ' write results back out to disk
                    okay = outRaster.writeBlock(0, ulx, numCols, lrx, processGrid)
                    stepCount += 1
                Next
                ' update the output raster statistics
                okay = outRaster.UpdateStatistics()
                ' The open output raster is handed to the caller, which owns closing or deleting
                ' it.
                Return outRaster
            Catch ex As Exception
                ETR_WriteLogEntry(ex.Message & GetErrorDetails(), "clsMath.ETR_RasterMath", False)
                Return Nothing
            End Try
        End Function
#End Region
#Region "Raster math - raster to raster"
        ''' <summary>
        ''' Cell-by-cell ADDITION or DIFFERENCE of two rasters' band 0, inRaster minus
        ''' subtractRaster for DIFFERENCE, into a new Float32 raster at sRasterPath. Only inRaster's
        ''' size shapes the strips, so subtractRaster must share its grid; ETR_RasterVolume
        ''' resamples the after raster first for this reason. Returns the open raster, or Nothing on
        ''' an exception.
        ''' </summary>
        Function ETR_RasterMath(ByRef inRaster As clsRaster, ByRef subtractRaster As clsRaster, ByVal sRasterPath As String, ByVal op As String, ByRef frmProg As frmRun) As clsRaster
            Dim iTmp, processStep, runMax, progMax As Integer
            Dim okay As Boolean
            Dim readGrid() As Single = {0}
            Dim writeIndex As Integer
            Dim dInputValue As Single
            Dim dSubtractValue As Single
            Dim processGrid() As Single = {0}
            Dim processGrid2() As Single = {0}
            Dim outRaster As New clsRaster()
            Dim numFullInts, remainLines, runCount As Integer
            Dim stepCount As Long
            Dim x, y As Integer
            Dim ulx, lrx As Integer
            Dim lyrDataType As OSGeo.GDAL.DataType
            Dim inNoData, subtractNoData As Double
            Dim outNoData As Double
            processStep = 1
            runMax = 0
            Try
                If Not frmProg Is Nothing Then
                    SetProgressSteps(100, progMax, processStep)
                    frmProg.initBar("Processing Cells", 0, progMax, processStep)
                End If
                Dim numCols As Integer = inRaster.sizeX
                Dim numRows As Integer = inRaster.sizeY
                Dim band As OSGeo.GDAL.Band = inRaster.bandList(0).band
                Dim subBand As OSGeo.GDAL.Band = subtractRaster.bandList(0).band
                inNoData = inRaster.bandList(0).noDataValue
                subtractNoData = subtractRaster.bandList(0).noDataValue
                ' create outRaster using data type to cover largest possibility
                lyrDataType = OSGeo.GDAL.DataType.GDT_Float32
                ' Single.MinValue marks no data in the Float32 output.
                outNoData = -3.4028234663852886E+38
                okay = outRaster.createFromRaster(sRasterPath, inRaster, 1, outNoData, lyrDataType)
                ' Strip height in rows from BufferLimit and the row width.
                runCount = BufferLimit \ numCols
                numFullInts = numRows \ runCount
                ' read in as much as possible and write as you go along
                stepCount = 0
                For remainLines = 0 To numFullInts
                    If Not frmProg Is Nothing Then
                        If numFullInts = 0 Then
                            iTmp = 50
                        Else
                            ' Strip-based percentage for the progress bar.
                            iTmp = CInt((stepCount * 100) \ numFullInts)
                        End If
                        If iTmp - runMax >= processStep Then
                            runMax = (iTmp \ processStep) * processStep
                            frmProg.updateProgress("", runMax.ToString & "%", runMax)
                        End If
                    End If
                    ' First row and height of this strip, trimmed for the last one.
                    ulx = remainLines * runCount
                    lrx = runCount
                    If (ulx + lrx) > numRows Then
                        lrx = numRows - ulx
                    End If
                    ReDim readGrid(numCols * lrx - 1)
                    ReDim processGrid(numCols * lrx - 1)
                    ReDim processGrid2(numCols * lrx - 1)
                    Dim iErr As OSGeo.GDAL.CPLErr = band.ReadRaster(0, ulx, numCols, lrx, readGrid,
                                                                    numCols, lrx, 0, 0)
                    ' processGrid holds the second raster's values and processGrid2 the results,
                    ' so both inputs stay intact while computing.
                    iErr = subBand.ReadRaster(0, ulx, numCols, lrx, processGrid,
                                              numCols, lrx, 0, 0)
                    ' loop through value in grid and adjust value and assign to process grid
                    For y = 0 To lrx - 1
                        For x = 0 To numCols - 1
                            writeIndex = x + y * numCols
                            dInputValue = readGrid(writeIndex)
                            dSubtractValue = processGrid(writeIndex)
                            ' A cell is computed only if both inputs have data; either no data
                            ' gives the output no data. So 12.5 minus 10.0 gives 2.5, but 12.5
                            ' against the second raster's no data gives Single.MinValue.
                            If dInputValue <> inNoData And dSubtractValue <> subtractNoData Then
                                Select Case op
                                    Case "ADDITION"
                                        processGrid2(writeIndex) = CSng(readGrid(writeIndex) + processGrid(writeIndex))
                                    Case "DIFFERENCE"
                                        processGrid2(writeIndex) = CSng(readGrid(writeIndex) - processGrid(writeIndex))
                                End Select
                            Else
                                processGrid2(writeIndex) = CSng(outNoData)
                            End If
                        Next x
                    Next y
                    ' write results back out to disk
                    okay = outRaster.writeBlock(0, ulx, numCols, lrx, processGrid2)
                    ' Counts finished strips for progress.
                    stepCount += 1
                Next
                ' update the output raster statistics
                okay = outRaster.UpdateStatistics()
                ' The open output raster is returned to the caller.
                Return outRaster
            Catch ex As Exception
                ETR_WriteLogEntry(ex.Message & GetErrorDetails(), "clsMath.ETR_RasterMath", False)
                Return Nothing
            End Try
        End Function
#End Region
#Region "Raster division"
        ''' <summary>
        ''' Divides (DIVISION) or multiplies (MULTIPLICATION) inRaster's cells by divRaster's,
        ''' writing the results back into inRaster itself, strip by strip; no new raster is made.
        ''' Both rasters are read with inRaster's size, so they must share a grid.
        ''' </summary>
        Function ETR_RasterDiv(ByRef inRaster As clsRaster, ByRef divRaster As clsRaster, ByVal op As String, ByRef frmProg As frmRun) As Boolean
            ' divides or multiplies the raster cell values by the values of a second raster
            Dim okay As Boolean
            Dim readGrid() As Single = {0}
            Dim outGrid() As Single = {0}
            Dim writeIndex As Integer
            Dim dRead1, dRead2 As Single
            Dim iTmp, processStep, runMax, progMax As Integer
            processStep = 1
            Dim numCols, numRows As Integer
            Dim noDataValue, noDataValue2 As Double
            Dim stepCount As Long
            Dim x, y, xOff, yOff, lenY As Integer
            Dim numFullInts, numloops As Integer
            Try
                If Not frmProg Is Nothing Then
                    SetProgressSteps(100, progMax, processStep)
                    frmProg.initStep("Running Focal Function", "Processing Cells", 0, progMax, processStep)
                    frmProg.Show()
                    Application.DoEvents()
                End If
                ' get raster information
                numCols = inRaster.sizeX
                numRows = inRaster.sizeY
                noDataValue = inRaster.bandList(0).noDataValue
                noDataValue2 = divRaster.bandList(0).noDataValue
                ' numFullInts is the strip height in rows here and numloops the count of full
                ' strips.
                numFullInts = BufferLimit \ numCols
                numloops = numRows \ numFullInts
                stepCount = 0
                For yOff = 0 To numloops
                    If Not frmProg Is Nothing Then
                        If numloops = 0 Then
                            iTmp = 50
                        Else
                            ' Strip-based percentage for the progress bar.
                            iTmp = CInt((stepCount * 100) \ numloops)
                        End If
                        If iTmp - runMax >= processStep Then
                            runMax = (iTmp \ processStep) * processStep
                            frmProg.updateProgress("", runMax.ToString & "%", runMax)
                        End If
                    End If
                    ' read the grid in by block lines and write by block too
                    xOff = yOff * numFullInts
                    ' xOff is the strip's first row; lenY its height, trimmed for the final strip.
                    lenY = numFullInts
                    If xOff + lenY > numRows Then lenY = numRows - xOff
                    ReDim readGrid(numCols * lenY - 1)
                    ReDim outGrid(numCols * lenY - 1)
                    okay = inRaster.readBlock(0, xOff, numCols, lenY, readGrid)
                    ' outGrid holds divRaster's values for this strip, not the output.
                    okay = divRaster.readBlock(0, xOff, numCols, lenY, outGrid)
                    ' iterate through values and divide or multiply them
                    For y = 0 To lenY - 1
                        For x = 0 To numCols - 1
                            writeIndex = x + y * numCols
                            dRead1 = readGrid(writeIndex)
                            dRead2 = outGrid(writeIndex)
                            ' Both inputs must have data for the operation to run.
                            If dRead1 <> noDataValue And dRead2 <> noDataValue2 Then
                                Select Case op
                                    Case "DIVISION"
                                        ' A zero divisor leaves the dividend unchanged: 8 / 2
                                        ' gives 4, but 8 / 0 keeps 8.
                                        If dRead2 <> 0.0F Then readGrid(writeIndex) = CSng(dRead1 / dRead2)
                                    Case "MULTIPLICATION"
                                        readGrid(writeIndex) = CSng(dRead1 * dRead2)
                                End Select
                            Else
                                ' If either side is no data, the cell gets inRaster's no data
                                ' value.
                                readGrid(writeIndex) = CSng(noDataValue)
                            End If
                        Next x
                    Next y
                    ' The strip overwrites the same rows of inRaster it was read from.
                    okay = inRaster.writeBlock(0, xOff, numCols, lenY, readGrid)
                    stepCount += 1
                    ' move to the next block
                Next
                ' Returns the result of the last strip's write.
                Return okay
            Catch ex As Exception
                Dim sMsg As String = ex.Message & GetErrorDetails()
                Dim sHead As String = "clsMath.ETR_RasterDiv"
                ETR_WriteLogEntry(sMsg, sHead, False)
                Return False
            End Try
        End Function
#End Region
#Region "Create Mask"
        ''' <summary>
        ''' Fills maskGrid, indexed (column, row) and sized to inRaster, with -1 where band 0 is
        ''' positive (BEFORE) or negative (AFTER) and 0 elsewhere, reading the raster in strips.
        ''' ETR_DefineRegions then floods the -1 cells into numbered zones.
        ''' </summary>
        Function ETR_CreateMask(ByRef inRaster As clsRaster, ByRef maskGrid(,) As Int16, ByVal sOption As String, ByRef frmProg As frmRun) As Boolean
            Dim iTmp, processStep, runMax, progMax As Integer
            processStep = 1
            runMax = 0
            Dim numCols, numRows As Integer
            Dim numFullInts, numloops As Integer
            Dim band As OSGeo.GDAL.Band
            Dim noDataValue As Double
            Dim stepCount As Long
            Dim yOff, lenY, xOff, uly As Integer
            Dim x, y As Integer
            Dim readGrid() As Single = {0}
            Dim writeIndex As Integer
            Dim dInputValue As Single
            Try
                If Not frmProg Is Nothing Then
                    SetProgressSteps(100, progMax, processStep)
                    frmProg.initBar("Processing Cells", 0, progMax, processStep)
                End If
                ' get raster information, set up the mask grid
                numCols = inRaster.sizeX
                numRows = inRaster.sizeY
                ' ReDim creates a zeroed array, so every cell not marked below stays 0, including
                ' no data cells.
                ReDim maskGrid(numCols - 1, numRows - 1)
                band = inRaster.bandList(0).band
                noDataValue = inRaster.bandList(0).noDataValue
                ' Strip height from BufferLimit; the mask itself is still allocated for the whole
                ' raster.
                numFullInts = BufferLimit \ numCols
                numloops = numRows \ numFullInts
                ' read the grid in by block lines
                stepCount = 0
                For yOff = 0 To numloops
                    If Not frmProg Is Nothing Then
                        If numloops = 0 Then
                            iTmp = 50
                        Else
                            ' Strip-based percentage for the progress bar.
                            iTmp = CInt((stepCount * 100) \ numloops)
                        End If
                        If iTmp - runMax >= processStep Then
                            runMax = (iTmp \ processStep) * processStep
                            frmProg.updateProgress("", runMax.ToString & "%", runMax)
                        End If
                    End If
                    ' First row of the strip and its height, trimmed for the final strip.
                    xOff = yOff * numFullInts
                    lenY = numFullInts
                    If xOff + lenY > numRows Then
                        lenY = numRows - xOff
                    End If
                    ReDim readGrid(numCols * lenY - 1)
                    ' Reads the strip from band 0 at full resolution into Single values.
                    Dim iErr As OSGeo.GDAL.CPLErr = band.ReadRaster(0, xOff, numCols, lenY, readGrid,
                                                                    numCols, lenY, 0, 0)
                    ' mark the cells of the cut or fill areas
                    uly = xOff * numCols
                    For y = 0 To lenY - 1
                        For x = 0 To numCols - 1
                            writeIndex = x + y * numCols
                            dInputValue = readGrid(writeIndex)
                            ' No data cells are never marked, whatever the option.
                            If dInputValue <> noDataValue Then
                                Select Case sOption
                                    Case "BEFORE"
                                        ' Strictly positive: a difference of exactly 0 is neither
                                        ' cut nor fill. A value of 0.3 is marked for BEFORE and
                                        ' -0.2 for AFTER; the mask row is the strip start xOff
                                        ' plus the local row y.
                                        If dInputValue > 0.0F Then maskGrid(x, xOff + y) = -1
                                    Case "AFTER"
                                        If dInputValue < 0.0F Then maskGrid(x, xOff + y) = -1
                                End Select
                            End If
                        Next x
                    Next y
                    ' Counts finished strips for progress.
                    stepCount += 1
                    ' move to the next block
                Next
                Return True
            Catch ex As Exception
                Dim sMsg As String = ex.Message & GetErrorDetails()
                Dim sHead As String = "clsMath.ETR_CreateMask"
                ETR_WriteLogEntry(sMsg, sHead, False)
                Return False
            End Try
        End Function
#End Region
    End Module
End Namespace
