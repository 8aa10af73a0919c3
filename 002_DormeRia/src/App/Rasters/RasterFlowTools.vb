' Finds cells in an elevation raster that have no downhill neighbour, and builds a
' depression-filled copy of the surface. ETR_NoFlowAreas runs ETR_CellNoFlow over every cell,
' writes an integer raster that marks pits and flats, and returns how many cells it marked.
' ETR_FillDepressions first calls ETR_InitElevation, which uses ETR_CellInitElevation to seed the
' output raster: the input height on the raster border and beside NoData, and Single.MaxValue
' elsewhere. It then sweeps the grid in eight scan orders, lowering seeded values towards the
' input until a pass changes nothing. Each driver first tries to hold the whole band in memory and
' otherwise works on strips read with a one-cell halo, while the cell functions see only a flat
' buffer, its width and height, and the shared cElev and cFlow offset tables. Progress goes to an
' optional frmRun form, and failures are logged and reported as -1 or False.
Imports System.Math
Imports DormeRia

Namespace App.Rasters
    Module RasterFlowTools

        ''' <summary>
        ''' Column offsets of the eight neighbours, read together with cFlow at the same index.
        ''' Index 0 is (x+1, y), and the indices turn once round the ring, so even indices are the
        ''' four orthogonal steps and odd indices the four diagonal ones. Every neighbour loop in
        ''' this module depends on that pairing, and dOutSlopeMult depends on the odd-is-diagonal
        ''' layout.
        ''' </summary>
        Private cElev() As Integer = {1, 1, 0, -1, -1, -1, 0, 1}
        ''' <summary>
        ''' Row offsets paired with cElev. For example, index 3 combines cElev(3) = -1 with cFlow(3)
        ''' = 1, the diagonal step to (x-1, y+1), and index 6 is the step to (x, y-1).
        ''' </summary>
        Private cFlow() As Integer = {0, 1, 1, 1, 0, -1, -1, -1}
        ''' <summary>
        ''' Length factor of one diagonal step. It must stay declared above dOutSlopeMult, because
        ''' module fields initialise in declaration order and that array reads this value; declared
        ''' below it, the diagonal entries would be built from 0.
        ''' </summary>
        Private dSqrt2 As Double = Math.Sqrt(2)
        ''' <summary>
        ''' Distance factor for each direction index: 1 for the orthogonal steps and the square root
        ''' of 2 for the odd, diagonal ones, matching cElev and cFlow. ETR_FillDepressions
        ''' multiplies it by the cell size, so the minimum rise demanded across a diagonal is scaled
        ''' to the longer centre-to-centre distance.
        ''' </summary>
        Private dOutSlopeMult() As Double = {1, dSqrt2, 1, dSqrt2, 1, dSqrt2, 1, dSqrt2}
        ''' <summary>
        ''' Seed value that ETR_CellInitElevation gives cells to be lowered later.
        ''' ETR_FillDepressions only ever lowers a filled value, so starting from the largest Single
        ''' lets the first neighbour-based value always win.
        ''' </summary>
        Private dMaxValueSingle As Single = Single.MaxValue
        ''' <summary>
        ''' Factor from degrees to radians (pi divided by 180). It turns the fill slope, given in
        ''' degrees, into the radians that Math.Tan expects.
        ''' </summary>
        Private DegreesToRadians As Double = 0.017453292519943295

        ''' <summary>
        ''' Classes every cell of band 0 of inRaster with ETR_CellNoFlow and writes the classes to
        ''' band 0 of outRaster. That band's NoData value is what the cell function returns for
        ''' cells that drain, are NoData, or lie on the border. The function returns the number of
        ''' written cells whose value differs from that NoData value, or -1 when a read or write
        ''' fails or an exception is caught. Only inRaster's sizeX and sizeY are used to address
        ''' both rasters, so the two are expected to share that size.
        ''' </summary>
        Public Function ETR_NoFlowAreas(ByRef inRaster As clsRaster, ByRef outRaster As clsRaster, _
           ByRef frmProg As frmRun) As Integer

            Dim nProgSteps As Integer
            Dim ok As Boolean
            Dim ci As Integer
            Dim inData(0) As Single
            Dim idx As Integer
            Dim outValue As Integer
            Dim nPercentComplete As Integer
            Dim nPercentStep As Integer
            Dim outData(0) As Integer
            ' Running tally of cells classed as pit or flat, that is, cells whose class differs
            ' from the output NoData value. It runs across both code paths and becomes the return
            ' value.
            Dim nNoFlowCount As Integer = 0
            'Get the progress bar set up
            nPercentStep = 1
            ' nPercentStep is handed to SetupProgBar when a form is present, and the progress
            ' updates below use its value after that call.
            nPercentComplete = 0

            Try
                ' With no form, the same work runs without any progress display; every later
                ' progress block repeats this check.
                If Not frmProg Is Nothing Then
                    SetupProgBar(100, nProgSteps, nPercentStep)
                    frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, _
                                     nProgSteps, nPercentStep)
                    frmProg.Show()
                    ' DoEvents lets the newly shown form paint before the long loops start, since
                    ' the work below runs inside this call.
                    Application.DoEvents()
                End If

                'Get some information about the rasters
                Dim nX As Integer = inRaster.sizeX
                Dim nY As Integer = inRaster.sizeY
                Dim nCellSize As Double = inRaster.cellSize
                ' Only band 0 is processed. ETR_CellNoFlow narrows this NoData value to Single
                ' before comparing, so only an exact Single match marks a missing cell.
                Dim inNodata As Double = inRaster.bandList(0).noDataValue
                ' The output NoData value doubles as the "drains" class: cells that are not pits
                ' or flats receive it, and the tally below skips them.
                Dim outNoData As Double = outRaster.bandList(0).noDataValue
                Dim nBlocksWritten As Long

                ' ETR_RedimSingle and ETR_RedimInteger size the whole-raster buffers from nX and
                ' nY. If either reports failure, the work carries on in row strips at L06 rather
                ' than stopping.
                ok = ETR_RedimSingle(inData, nX, nY)
                If ok Then ok = ETR_RedimInteger(outData, nX, nY)
                If Not ok Then GoTo L06

                ' Reads the full band in one call, row-major, so cell (x, y) sits at x + y * nX in
                ' inData.
                ok = inRaster.readBlock(0, 0, nX, nY, inData)
                If Not ok Then
                    ETR_NoFlowAreas = -1
                    Exit Function
                End If

                nBlocksWritten = 0

                ' Each step here is one row of the in-memory grid, and nBlocksWritten counts
                ' finished rows for the progress figure.
                For blockY As Integer = 0 To nY - 1
                    If Not frmProg Is Nothing Then
                        ' Percentage of rows done. nBlocksWritten is a Long, so the product is
                        ' formed in Long before the integer division; with nY = 400 and 150 rows
                        ' done, 15000 \ 400 gives 37.
                        ci = CInt((nBlocksWritten * 100) \ nY)
                        ' The form is updated only when the figure has moved by at least one step,
                        ' and the shown value is rounded down to a multiple of the step. With a
                        ' step of 5, 30 already shown and ci = 37, the display becomes 37 \ 5 * 5
                        ' = 35.
                        If ci - nPercentComplete >= nPercentStep Then
                            nPercentComplete = (ci \ nPercentStep) * nPercentStep
                            frmProg.updateProgress("", nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                        End If
                    End If
                    For blockX As Integer = 0 To nX - 1
                        ' The whole grid is passed with its true height nY, so every cell in the
                        ' first or last row or column finds a neighbour outside the buffer and
                        ' comes back with the output NoData value.
                        outValue = ETR_CellNoFlow(blockX, blockY, inData, nX, nY, nCellSize, inNodata, outNoData)
                        idx = blockX + blockY * nX
                        ' Compares against CInt(outNoData), the same conversion ETR_CellNoFlow
                        ' uses when it returns that value, so drained and missing cells are never
                        ' counted.
                        If outValue <> CInt(outNoData) Then nNoFlowCount = nNoFlowCount + 1
                        outData(idx) = outValue
                    Next
                    nBlocksWritten = nBlocksWritten + 1
                Next

                ' One write covers the whole band; a failed write returns -1 instead of the tally.
                ok = outRaster.writeBlock(0, 0, nX, nY, outData)
                If Not ok Then
                    ETR_NoFlowAreas = -1
                    Exit Function
                End If
                ' Skips the strip path once the whole-raster result is written.
                GoTo L16

' Strip path. Each strip of rows is read with one extra row above and below wherever the raster
' continues, so a cell on a strip's first or last row still sees all eight neighbours and is
' classed exactly as in the whole-raster path.
L06:
                'Work through the raster in blocks of rows
                ReDim inData(0)
                ' Shrinks both buffers back to one element, so a buffer already sized for the
                ' whole raster is dropped before the strip buffers are allocated.
                ReDim outData(0)

                Dim nYBlockSize As Integer
                Dim nBlocksToWriteTot As Integer
                Dim nBlocksWrittenTot As Long
                Dim nYStart As Integer
                Dim nBlockH As Integer
                Dim nYOff As Integer
                Dim nYEndOff As Integer
                Dim nYStartRead As Integer
                Dim nBufferHeight As Integer

                ' Rows per strip is the BufferLimit cell budget divided by the row width. For
                ' example, a budget of 1,000,000 cells with nX = 4,000 gives 250 rows. nX must not
                ' exceed BufferLimit, so that the strip height is at least one row for the
                ' division below.
                nYBlockSize = BufferLimit \ nX
                ' Integer count of whole strips. The loop runs from 0 to this value inclusive, so
                ' a final partial strip is covered: with nY = 250 and 100-row strips this is 2,
                ' giving strips that start at rows 0, 100 and 200, the last clipped to 50 rows.
                nBlocksToWriteTot = nY \ nYBlockSize
                nBlocksWrittenTot = 0
                For blockNum As Integer = 0 To nBlocksToWriteTot
                    If Not frmProg Is Nothing Then
                        ' With only one strip the divisor would be zero, so a fixed 50 percent is
                        ' shown instead.
                        If nBlocksToWriteTot = 0 Then
                            ci = 50
                        Else
                            ci = CInt((nBlocksWrittenTot * 100) \ nBlocksToWriteTot)
                        End If
                        If ci - nPercentComplete >= nPercentStep Then
                            nPercentComplete = (ci \ nPercentStep) * nPercentStep
                            frmProg.updateProgress("", nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                        End If
                    End If
                    ' First raster row that this strip writes to the output.
                    nYStart = blockNum * nYBlockSize
                    nBlockH = nYBlockSize
                    ' The top strip has no row above it to borrow; every later strip reads one
                    ' halo row from the strip before it.
                    If nYStart = 0 Then
                        nYOff = 0
                    Else
                        nYOff = 1
                    End If
                    ' The strip that reaches the last raster row is clipped to the rows left and
                    ' reads no halo row below; the others read one.
                    If nYStart + nBlockH >= nY Then
                        nBlockH = nY - nYStart
                        nYEndOff = 0
                    Else
                        nYEndOff = 1
                    End If
                    ' Continuing the 250-row example: strip 1 reads from row 99 with height 102,
                    ' covering rows 99 to 200, and strip 2 reads from row 199 with height 51,
                    ' covering rows 199 to 249.
                    nYStartRead = nYStart - nYOff
                    nBufferHeight = nBlockH + nYOff + nYEndOff

                    'put everything together by reading in the input data
                    ReDim inData(nX * nBufferHeight - 1)
                    ' The input buffer holds the halo rows, but the output buffer holds only the
                    ' strip's own rows. Output row 0 is therefore the strip's first row, while the
                    ' matching input row is offset by nYOff.
                    ReDim outData(nX * nBlockH - 1)
                    ' Reads the strip and its halo rows, starting at nYStartRead.
                    ok = inRaster.readBlock(0, nYStartRead, nX, nBufferHeight, inData)
                    If Not ok Then
                        ETR_NoFlowAreas = -1
                        Exit Function
                    End If

                    For blockY As Integer = 0 To nBlockH - 1
                        For blockX As Integer = 0 To nX - 1
                            ' The row is shifted by nYOff into the input buffer, and nBufferHeight
                            ' is passed as the height. ETR_CellNoFlow's neighbour bounds therefore
                            ' stop at the halo, and only the true top and bottom raster rows lack
                            ' neighbours.
                            outValue = ETR_CellNoFlow(blockX, blockY + nYOff, inData, nX, nBufferHeight, _
                                        nCellSize, inNodata, outNoData)
                            ' Output index without the halo offset, since outData starts at the
                            ' strip's first real row.
                            idx = blockX + blockY * nX
                            If outValue <> CInt(outNoData) Then nNoFlowCount = nNoFlowCount + 1
                            outData(idx) = outValue
                        Next
                    Next

                    ' Writes only the strip's own rows, at nYStart; the halo rows are written by
                    ' the strips that own them.
                    ok = outRaster.writeBlock(0, nYStart, nX, nBlockH, outData)
                    If Not ok Then
                        ETR_NoFlowAreas = -1
                        Exit Function
                    End If
                    nBlocksWrittenTot = nBlocksWrittenTot + 1
                Next

L16:
                ' Both paths arrive here with the tally of marked cells.
                ETR_NoFlowAreas = nNoFlowCount

            Catch ex As Exception
                ' Logs the exception message with GetLineNum's text and reports -1. Strips written
                ' before the failure are not undone here.
                Dim sErr As String = ex.Message & GetLineNum()
                Dim se As String = ResourceStrings.GetString(14794)
                ETR_WriteLogEntry(sErr, se, False)
                ETR_NoFlowAreas = -1
            End Try

        End Function

        ''' <summary>
        ''' Classes one cell of a row-major Single buffer that is blockW cells wide and blockH rows
        ''' high. It returns 1 when no neighbour is lower and at least one is level with the cell,
        ''' and 2 when all eight neighbours are strictly higher. It returns the output NoData value
        ''' when the cell is NoData, has a NoData neighbour, has a neighbour outside the buffer, or
        ''' has a lower neighbour. x and y are buffer coordinates, so callers add any halo rows to
        ''' y.
        ''' </summary>
        Public Function ETR_CellNoFlow( _
               ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, _
               ByVal blockW As Integer, ByVal blockH As Integer, ByVal dCellSize As Double, _
               ByVal inNodata As Double, ByVal outNoData As Double) As Integer

            Dim nResult As Integer
            Dim inIDX As Integer
            Dim d As Single
            Dim sqrt2 As Double = Math.Sqrt(2)
            Dim scanX As Integer
            Dim scanY As Integer
            Dim sval As Single
            Dim scanIDX As Integer

            Try
                ' Row-major index; the same x + y * blockW formula addresses each neighbour below.
                inIDX = x + y * blockW
                d = inData(inIDX)

                ' The Double NoData value is narrowed to Single before the exact equality test,
                ' since the buffer holds Single values.
                If d = CSng(inNodata) Then
                    nResult = CInt(outNoData)
                Else
                    ' maxDrop keeps the largest d - sval seen; it starts at the lowest Single, so
                    ' the first checked neighbour always replaces it.
                    Dim maxDrop As Single = Single.MinValue
                    Dim nChecked As Integer = 0

                    ' Visits the neighbours in cElev/cFlow order and stops at the first one that
                    ' shows the cell drains or cannot be judged.
                    For cnt As Integer = 0 To 7 Step 1
                        scanX = x + cElev(cnt)
                        scanY = y + cFlow(cnt)
                        ' A neighbour beyond the left or right edge of the buffer ends the scan
                        ' with the NoData class, so border columns are never marked.
                        If scanX >= 0 And scanX <= blockW - 1 Then
                            If scanY >= 0 And scanY <= blockH - 1 Then
                                scanIDX = scanX + scanY * blockW
                                sval = inData(scanIDX)
                                ' A missing neighbour leaves the cell's drainage unknown, so the
                                ' cell gets the NoData class rather than being counted as a pit.
                                If sval = CSng(inNodata) Then
                                    nResult = CInt(outNoData)
                                    Exit For
                                End If
                                If d > sval Then
                                    'A lower neighbour, so the cell drains
                                    nResult = CInt(outNoData)
                                    Exit For
                                End If
                                ' Reached only when the neighbour is at least as high as the cell,
                                ' so d - sval is zero or negative, and maxDrop ends at 0 exactly
                                ' when some neighbour is level. For d = 5 with neighbours 5, 6 and
                                ' 7, maxDrop is 0; with 6, 7 and 8 it is -1.
                                maxDrop = Math.Max(d - sval, maxDrop)
                                ' Counts neighbours that passed every test; only a full scan with
                                ' no early exit reaches 8.
                                nChecked = nChecked + 1
                            Else
                                ' A neighbour row outside the buffer is handled like a missing
                                ' column: the scan stops and the cell keeps the NoData class.
                                nResult = CInt(outNoData)
                                Exit For
                            End If
                        Else
                            nResult = CInt(outNoData)
                            Exit For
                        End If
                    Next

                    ' Every early exit left nResult equal to outNoData. Only a cell whose eight
                    ' neighbours all passed the checks is classed here.
                    If nChecked = 8 Then
                        ' A level neighbour gives class 1 (flat); lying strictly below all eight
                        ' neighbours gives class 2 (pit).
                        If maxDrop = 0 Then
                            nResult = 1
                        Else
                            nResult = 2
                        End If
                    End If
                End If

                Return nResult

            Catch ex As Exception
                ' Any exception yields the NoData class, so one failing cell does not stop the
                ' driver's loop.
                Return CInt(outNoData)
            End Try

        End Function

        ''' <summary>
        ''' Seeds outRaster for ETR_FillDepressions. Each cell of band 0 of inRaster goes through
        ''' ETR_CellInitElevation, and the results are written to outRaster in the same layout. It
        ''' returns True when the final write succeeded, and False when a read or a strip write
        ''' fails or an exception is caught. As in ETR_NoFlowAreas, inRaster's size addresses both
        ''' rasters, and the same whole-raster-then-strips scheme is used.
        ''' </summary>
        Public Function ETR_InitElevation(ByRef inRaster As clsRaster, ByRef outRaster As clsRaster, _
    ByRef frmProg As frmRun) As Boolean
            Dim nProgSteps As Integer
            Dim ok As Boolean
            Dim ci As Integer
            Dim inData(0) As Single
            Dim idx As Integer
            Dim outValue As Single
            Dim nPercentComplete As Integer
            Dim nPercentStep As Integer
            Dim outData(0) As Single
            'Get the progress bar set up
            nPercentStep = 1
            nPercentComplete = 0

            Try
                If Not frmProg Is Nothing Then
                    SetupProgBar(100, nProgSteps, nPercentStep)
                    frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, nProgSteps, nPercentStep)
                    frmProg.Show()
                    Application.DoEvents()
                End If

                'Get some information about the rasters
                Dim nX As Integer = inRaster.sizeX
                Dim nY As Integer = inRaster.sizeY
                Dim nCellSize As Double = inRaster.cellSize
                Dim inNodata As Double = inRaster.bandList(0).noDataValue
                Dim outNoData As Double = outRaster.bandList(0).noDataValue
                Dim nBlocksWritten As Long

                ' Both buffers are Single here because the seeded values are heights, not classes;
                ' a failed sizing sends the work to the strip path at L06.
                ok = ETR_RedimSingle(inData, nX, nY)
                If ok Then ok = ETR_RedimSingle(outData, nX, nY)
                If Not ok Then GoTo L06

                ' A failed read returns False before anything is written.
                ok = inRaster.readBlock(0, 0, nX, nY, inData)
                If Not ok Then
                    ETR_InitElevation = False
                    Exit Function
                End If

                nBlocksWritten = 0

                For blockY As Integer = 0 To nY - 1
                    If Not frmProg Is Nothing Then
                        ci = CInt((nBlocksWritten * 100) \ nY)
                        If ci - nPercentComplete >= nPercentStep Then
                            nPercentComplete = (ci \ nPercentStep) * nPercentStep
                            frmProg.updateProgress("", nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                        End If
                    End If
                    For blockX As Integer = 0 To nX - 1
                        ' The grid height nY is passed, so each cell in the outer rows and columns
                        ' finds an out-of-range neighbour and keeps its own height. These cells
                        ' become the fixed outlets for filling.
                        outValue = ETR_CellInitElevation(blockX, blockY, inData, nX, nY, nCellSize, inNodata, outNoData)
                        idx = blockX + blockY * nX
                        outData(idx) = outValue
                    Next
                    nBlocksWritten = nBlocksWritten + 1
                Next

                ' The write result is carried to L16 as the return value, so a failed whole-raster
                ' write gives False.
                ok = outRaster.writeBlock(0, 0, nX, nY, outData)
                GoTo L16

' Strip path with one halo row on each inner side, so a strip's edge cells see the same
' neighbours, and are seeded the same way, as in the whole-raster path.
L06:
                'Work through the raster in blocks of rows
                ReDim inData(0)
                ReDim outData(0)

                Dim nYBlockSize As Integer
                Dim nBlocksToWriteTot As Integer
                Dim nBlocksWrittenTot As Long
                Dim nYStart As Integer
                Dim nBlockH As Integer
                Dim nYOff As Integer
                Dim nYEndOff As Integer
                Dim nYStartRead As Integer
                Dim nBufferHeight As Integer

                ' Strip height from the BufferLimit cell budget; as in ETR_NoFlowAreas, nX must
                ' not exceed BufferLimit, so that the height is at least one row.
                nYBlockSize = BufferLimit \ nX
                nBlocksToWriteTot = nY \ nYBlockSize
                nBlocksWrittenTot = 0

                ' Runs up to strip index nY \ nYBlockSize inclusive, so the clipped last strip is
                ' included.
                For blockNum As Integer = 0 To nBlocksToWriteTot
                    If Not frmProg Is Nothing Then
                        ' 50 percent is shown when there is only one strip, avoiding a division by
                        ' zero.
                        If nBlocksToWriteTot = 0 Then
                            ci = 50
                        Else
                            ci = CInt((nBlocksWrittenTot * 100) \ nBlocksToWriteTot)
                        End If
                        If ci - nPercentComplete >= nPercentStep Then
                            nPercentComplete = (ci \ nPercentStep) * nPercentStep
                            frmProg.updateProgress("", nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                        End If
                    End If
                    nYStart = blockNum * nYBlockSize
                    nBlockH = nYBlockSize
                    ' Halo rows: there is none above the first strip and none below the strip that
                    ' reaches the last raster row.
                    If nYStart = 0 Then
                        nYOff = 0
                    Else
                        nYOff = 1
                    End If
                    If nYStart + nBlockH >= nY Then
                        nBlockH = nY - nYStart
                        nYEndOff = 0
                    Else
                        nYEndOff = 1
                    End If
                    nYStartRead = nYStart - nYOff
                    ' Buffer height covers the strip plus its halo rows, for example 100 + 1 + 1 =
                    ' 102 rows for a middle strip of 100.
                    nBufferHeight = nBlockH + nYOff + nYEndOff

                    'put everything together by reading in the input data
                    ReDim inData(nX * nBufferHeight - 1)
                    ' The output buffer holds only the strip's own rows; the input buffer also
                    ' holds the halo.
                    ReDim outData(nX * nBlockH - 1)
                    ok = inRaster.readBlock(0, nYStartRead, nX, nBufferHeight, inData)
                    If Not ok Then
                        ETR_InitElevation = False
                        Exit Function
                    End If

                    For blockY As Integer = 0 To nBlockH - 1
                        For blockX As Integer = 0 To nX - 1
                            ' The input row is offset by nYOff, so blockY = 0 maps to the strip's
                            ' first real row rather than the halo row above it.
                            outValue = ETR_CellInitElevation(blockX, blockY + nYOff, inData, nX, nBufferHeight, _
                                        nCellSize, inNodata, outNoData)
                            idx = blockX + blockY * nX
                            outData(idx) = outValue
                        Next
                    Next

                    ' Only the strip's own rows are written; a failure returns False at once.
                    ok = outRaster.writeBlock(0, nYStart, nX, nBlockH, outData)
                    If Not ok Then
                        ETR_InitElevation = False
                        Exit Function
                    End If
                    nBlocksWrittenTot = nBlocksWrittenTot + 1
                Next

L16:
                ' In the strip path ok is True here, after the last successful write.
                ETR_InitElevation = ok

            Catch ex As Exception
                ' Logs the message with GetLineNum's text and returns False; strips already
                ' written stay in outRaster.
                Dim sErr As String = ex.Message & GetLineNum()
                Dim se As String = ResourceStrings.GetString(14825)
                ETR_WriteLogEntry(sErr, se, False)
                ETR_InitElevation = False
            End Try

        End Function

        ''' <summary>
        ''' Gives the starting filled height for one buffer cell. A NoData cell gets the output
        ''' NoData value; a cell with a NoData neighbour or any neighbour outside the buffer keeps
        ''' its own height; every other cell gets dMaxValueSingle. ETR_FillDepressions never changes
        ''' a cell whose filled height equals its input height, so the cells that keep their height
        ''' become the outlets that every seeded cell is lowered towards.
        ''' </summary>
        Public Function ETR_CellInitElevation( _
                   ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, _
                   ByVal blockW As Integer, ByVal blockH As Integer, ByVal dCellSize As Double, _
                   ByVal inNodata As Double, ByVal outNoData As Double) As Single

            'Cells on the edge or next to NoData keep their elevation, all others start at the maximum value

            Dim inIDX As Integer
            Dim d As Single
            Dim sqrt2 As Double = Math.Sqrt(2)
            Dim scanX As Integer
            Dim scanY As Integer
            Dim sval As Single
            Dim scanIDX As Integer
            Dim minDrop As Single

            Try
                ' Same row-major addressing as ETR_CellNoFlow, with y already moved past any halo
                ' rows by the caller.
                inIDX = x + y * blockW
                d = inData(inIDX)

                ' A NoData cell takes the output raster's NoData value instead of a height.
                If d = CSng(inNodata) Then
                    minDrop = CSng(outNoData)
                Else
                    ' The cell is treated as interior until a neighbour check shows otherwise.
                    minDrop = dMaxValueSingle
                    For cnt As Integer = 0 To 7 Step 1
                        scanX = x + cElev(cnt)
                        scanY = y + cFlow(cnt)
                        If scanX >= 0 And scanX <= blockW - 1 Then
                            If scanY >= 0 And scanY <= blockH - 1 Then
                                scanIDX = scanX + scanY * blockW
                                sval = inData(scanIDX)
                                ' A NoData neighbour makes the cell an outlet: it keeps its height
                                ' and the scan stops.
                                If sval = CSng(inNodata) Then
                                    minDrop = d
                                    Exit For
                                End If
                            Else
                                ' A neighbour row outside the buffer also makes the cell an
                                ' outlet. The strip callers allow this only at the true top and
                                ' bottom raster rows.
                                minDrop = d
                                Exit For
                            End If
                        Else
                            ' The same applies to a column outside the buffer, so the left and
                            ' right raster borders are outlets.
                            minDrop = d
                            Exit For
                        End If
                    Next
                End If

                ' Neighbour heights are never compared here; only their presence and NoData status
                ' decide the value.
                ETR_CellInitElevation = minDrop

            Catch ex As Exception
                ' On any exception the output NoData value is returned, rounded through CInt to a
                ' whole number and widened back to Single.
                ETR_CellInitElevation = CInt(outNoData)
            End Try

        End Function

        ''' <summary>
        ''' Builds a depression-filled surface in outRaster from band 0 of inRaster. Each cell's
        ''' filled height W starts from ETR_InitElevation and is only ever lowered, never below the
        ''' input height Z. A cell with W &gt; Z takes Z when some neighbour's W plus a small
        ''' per-direction rise is no higher than Z. Otherwise it drops to that neighbour's W plus
        ''' the rise, when that is below its current W. Sweeps in eight scan orders repeat until a
        ''' pass lowers nothing. The result is True on success and False on a failed read or write
        ''' or a caught exception.
        ''' </summary>
        Public Function ETR_FillDepressions(ByRef inRaster As clsRaster, ByRef outRaster As clsRaster, _
                  ByRef frmProg As frmRun) As Boolean

            Dim nProgSteps As Integer
            Dim ok As Boolean
            Dim dSlopeRatio As Double
            Dim nInd As Integer
            Dim nScanInd As Integer
            Dim nOutSlope(8) As Single
            Dim nProgress As Integer
            Dim inData(0) As Single
            Dim nPercentComplete As Integer
            Dim nBlocksWritten As Long
            Dim nPercentStep As Integer
            Dim outData(0) As Single
            Dim bFoundDepress As Boolean
            Dim nPeeled As Integer
            Dim nNoFlow As Integer
            Dim nPeel As Single
            Dim nTally As Integer
            Dim xScan As Integer
            Dim yScan As Integer
            Dim dTarget As Single
            Dim dFilled As Single
            Dim dScanIn As Single
            Dim dScanOut As Single
            Dim nBlockRows As Integer
            Dim nRowBlocks As Integer
            Dim nBlockCols As Integer
            Dim nColBlocks As Integer
            Dim nStart As Integer
            Dim nSize As Integer
            Dim nFirstOff As Integer
            Dim nLastOff As Integer
            Dim nReadStart As Integer
            Dim nReadSize As Integer

            'Get the progress bar set up
            nPercentStep = 1
            nPercentComplete = 0
            ' Minimum slope, in degrees, by which the filled surface must fall from a cell towards
            ' the neighbour that lowers it.
            dSlopeRatio = 0.001

            Try
                If Not frmProg Is Nothing Then
                    SetupProgBar(100, nProgSteps, nPercentStep)
                    frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, nProgSteps, nPercentStep)
                    frmProg.Show()
                    Application.DoEvents()
                End If

                ' Seeds outRaster from inRaster first. The fill then reads outRaster back, so this
                ' call must finish writing before the reads below; it also drives the same
                ' progress form.
                ok = ETR_InitElevation(inRaster, outRaster, frmProg)
                If Not ok Then
                    ETR_FillDepressions = False
                    Exit Function
                End If

                'Get some information about the rasters
                Dim nX As Integer = inRaster.sizeX
                Dim nY As Integer = inRaster.sizeY
                Dim nCellSize As Double = inRaster.cellSize
                Dim inNodata As Double = inRaster.bandList(0).noDataValue
                Dim outNoData As Double = outRaster.bandList(0).noDataValue
                bFoundDepress = False
                nTally = 0
                nPeel = 0.001
                nPeeled = 0
                nNoFlow = 0

                ' Per-direction rise is tan(slope) times step length. With a 0.001-degree slope,
                ' tan is about 1.745e-5, so a 30-unit cell gives about 0.00052 for orthogonal
                ' steps and about 0.00074 for diagonal ones.
                For cnt As Integer = 0 To 7 Step 1
                    nOutSlope(cnt) = CSng(Math.Tan(dSlopeRatio * DegreesToRadians) * dOutSlopeMult(cnt) * nCellSize)
                Next

                ' Same whole-raster-or-strips choice as the other drivers, here needing two Single
                ' buffers.
                ok = ETR_RedimSingle(inData, nX, nY)
                If ok Then ok = ETR_RedimSingle(outData, nX, nY)
                If Not ok Then GoTo L06
                ' inData holds the fixed target heights Z.
                ok = inRaster.readBlock(0, 0, nX, nY, inData)
                If Not ok Then
                    ETR_FillDepressions = False
                    Exit Function
                End If

                ' outData holds the seeded heights W just written by ETR_InitElevation; the sweeps
                ' below change only this buffer.
                ok = outRaster.readBlock(0, 0, nX, nY, outData)
                If Not ok Then
                    ETR_FillDepressions = False
                    Exit Function
                End If

                ' Each pass visits every cell once in its own order, and the loop leaves as soon
                ' as one pass changes no cell. Within a pass, a value lowered earlier is read by
                ' the next cell visited, so changes travel far along the scan direction in one
                ' pass. Rotating through eight orders lets them spread in every direction.
                Do
                    'Pass 1: rows top to bottom, columns left to right
                    bFoundDepress = False
                    ' nTally counts passes across all rounds and is appended to the progress
                    ' caption.
                    nTally = nTally + 1
                    nPeeled = 0
                    nNoFlow = 0
                    ' Progress restarts at zero for every pass.
                    nPercentComplete = 0
                    nBlocksWritten = 0
                    For yRead As Integer = 0 To nY - 1
                        If Not frmProg Is Nothing Then
                            ' Progress is the share of rows finished in this pass.
                            nProgress = CInt((nBlocksWritten * 100) \ nY)
                            If nProgress - nPercentComplete >= nPercentStep Then
                                nPercentComplete = (nProgress \ nPercentStep) * nPercentStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & nTally.ToString, _
                                    nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                            End If
                        End If
                        For xRead As Integer = 0 To nX - 1
                            ' Row-major index into both buffers, which share the width nX here.
                            nInd = xRead + yRead * nX
                            dTarget = inData(nInd)
                            dFilled = outData(nInd)
                            ' Only cells still above their input height are worked on. Outlets and
                            ' cells already brought down to Z are skipped, and this is what lets
                            ' the passes settle.
                            If dFilled > dTarget Then
                                nNoFlow = nNoFlow + 1
                                For nDir As Integer = 0 To 7
                                    xScan = xRead + cElev(nDir)
                                    yScan = yRead + cFlow(nDir)
                                    ' Neighbours outside the raster are ignored; border cells were
                                    ' seeded at their own height and fail the test above anyway.
                                    If (xScan >= 0 And xScan <= nX - 1) AndAlso (yScan >= 0 And yScan <= nY - 1) Then
                                        nScanInd = xScan + yScan * nX
                                        dScanIn = inData(nScanInd)
                                        dScanOut = outData(nScanInd)
                                        ' Rise required towards this neighbour, larger for
                                        ' diagonals.
                                        nPeel = nOutSlope(nDir)
                                        ' The cell can drain straight to this neighbour at its own
                                        ' height, so W takes Z and later passes skip the cell.
                                        ' With Z = 10, a neighbour W of 9.5 and a rise of 0.0005,
                                        ' 10 >= 9.5005, so W becomes 10.
                                        If dTarget >= dScanOut + nPeel Then
                                            outData(nInd) = dTarget
                                            ' dFilled is kept in step with outData, so the
                                            ' remaining directions in this same visit compare
                                            ' against the lowered value.
                                            dFilled = dTarget
                                            bFoundDepress = True
                                            nPeeled = nPeeled + 1
                                        ElseIf dFilled > dScanOut + nPeel Then
                                            outData(nInd) = dScanOut + nPeel
                                            dFilled = dScanOut + nPeel
                                            bFoundDepress = True
                                            nPeeled = nPeeled + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        nBlocksWritten = nBlocksWritten + 1
                    Next
                    ' Ends the fill as soon as a full pass changes nothing; the remaining orders
                    ' of the round are not run.
                    If Not bFoundDepress Then Exit Do

                    'Pass 2: columns left to right, rows top to bottom
                    bFoundDepress = False
                    nTally = nTally + 1
                    nPeeled = 0
                    nNoFlow = 0
                    nPercentComplete = 0
                    nBlocksWritten = 0
                    ' Column-major order: each outer step is one column, so changes travel down
                    ' the columns within this pass.
                    For xRead As Integer = 0 To nX - 1
                        If Not frmProg Is Nothing Then
                            ' Progress here is the share of columns finished, so it divides by nX.
                            nProgress = CInt((nBlocksWritten * 100) \ nX)
                            If nProgress - nPercentComplete >= nPercentStep Then
                                nPercentComplete = (nProgress \ nPercentStep) * nPercentStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & nTally.ToString, _
                                    nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                            End If
                        End If
                        For yRead As Integer = 0 To nY - 1
                            ' Same index formula as pass 1; only the order of visits differs.
                            nInd = xRead + yRead * nX
                            dTarget = inData(nInd)
                            dFilled = outData(nInd)
                            If dFilled > dTarget Then
                                nNoFlow = nNoFlow + 1
                                For nDir As Integer = 0 To 7
                                    xScan = xRead + cElev(nDir)
                                    yScan = yRead + cFlow(nDir)
                                    If (xScan >= 0 And xScan <= nX - 1) AndAlso (yScan >= 0 And yScan <= nY - 1) Then
                                        nScanInd = xScan + yScan * nX
                                        dScanIn = inData(nScanInd)
                                        dScanOut = outData(nScanInd)
                                        nPeel = nOutSlope(nDir)
                                        If dTarget >= dScanOut + nPeel Then
                                            outData(nInd) = dTarget
                                            dFilled = dTarget
                                            bFoundDepress = True
                                            nPeeled = nPeeled + 1
                                        ElseIf dFilled > dScanOut + nPeel Then
                                            outData(nInd) = dScanOut + nPeel
                                            dFilled = dScanOut + nPeel
                                            bFoundDepress = True
                                            nPeeled = nPeeled + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        nBlocksWritten = nBlocksWritten + 1
                    Next
                    If Not bFoundDepress Then Exit Do

                    'Pass 3: rows top to bottom, columns right to left
                    bFoundDepress = False
                    nTally = nTally + 1
                    nPeeled = 0
                    nNoFlow = 0
                    nPercentComplete = 0
                    nBlocksWritten = 0
                    ' Row order as in pass 1, but each row is walked the other way.
                    For yRead As Integer = 0 To nY - 1
                        If Not frmProg Is Nothing Then
                            nProgress = CInt((nBlocksWritten * 100) \ nY)
                            If nProgress - nPercentComplete >= nPercentStep Then
                                nPercentComplete = (nProgress \ nPercentStep) * nPercentStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & nTally.ToString, _
                                    nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                            End If
                        End If
                        ' Walking right to left lets a low value found at a row's right end reach
                        ' its left end in this one pass.
                        For xRead As Integer = nX - 1 To 0 Step -1
                            nInd = xRead + yRead * nX
                            dTarget = inData(nInd)
                            dFilled = outData(nInd)
                            If dFilled > dTarget Then
                                nNoFlow = nNoFlow + 1
                                For nDir As Integer = 0 To 7
                                    xScan = xRead + cElev(nDir)
                                    yScan = yRead + cFlow(nDir)
                                    If (xScan >= 0 And xScan <= nX - 1) AndAlso (yScan >= 0 And yScan <= nY - 1) Then
                                        nScanInd = xScan + yScan * nX
                                        dScanIn = inData(nScanInd)
                                        dScanOut = outData(nScanInd)
                                        nPeel = nOutSlope(nDir)
                                        If dTarget >= dScanOut + nPeel Then
                                            outData(nInd) = dTarget
                                            dFilled = dTarget
                                            bFoundDepress = True
                                            nPeeled = nPeeled + 1
                                        ElseIf dFilled > dScanOut + nPeel Then
                                            outData(nInd) = dScanOut + nPeel
                                            dFilled = dScanOut + nPeel
                                            bFoundDepress = True
                                            nPeeled = nPeeled + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        nBlocksWritten = nBlocksWritten + 1
                    Next
                    If Not bFoundDepress Then Exit Do

                    'Pass 4: columns left to right, rows bottom to top
                    bFoundDepress = False
                    nTally = nTally + 1
                    nPeeled = 0
                    nNoFlow = 0
                    nPercentComplete = 0
                    nBlocksWritten = 0
                    ' Columns left to right again, but each column is walked upward.
                    For xRead As Integer = 0 To nX - 1
                        If Not frmProg Is Nothing Then
                            nProgress = CInt((nBlocksWritten * 100) \ nX)
                            If nProgress - nPercentComplete >= nPercentStep Then
                                nPercentComplete = (nProgress \ nPercentStep) * nPercentStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & nTally.ToString, _
                                    nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                            End If
                        End If
                        ' Walking bottom to top carries lowered values up each column within the
                        ' pass.
                        For yRead As Integer = nY - 1 To 0 Step -1
                            nInd = xRead + yRead * nX
                            dTarget = inData(nInd)
                            dFilled = outData(nInd)
                            If dFilled > dTarget Then
                                nNoFlow = nNoFlow + 1
                                For nDir As Integer = 0 To 7
                                    xScan = xRead + cElev(nDir)
                                    yScan = yRead + cFlow(nDir)
                                    If (xScan >= 0 And xScan <= nX - 1) AndAlso (yScan >= 0 And yScan <= nY - 1) Then
                                        nScanInd = xScan + yScan * nX
                                        dScanIn = inData(nScanInd)
                                        dScanOut = outData(nScanInd)
                                        nPeel = nOutSlope(nDir)
                                        If dTarget >= dScanOut + nPeel Then
                                            outData(nInd) = dTarget
                                            dFilled = dTarget
                                            bFoundDepress = True
                                            nPeeled = nPeeled + 1
                                        ElseIf dFilled > dScanOut + nPeel Then
                                            outData(nInd) = dScanOut + nPeel
                                            dFilled = dScanOut + nPeel
                                            bFoundDepress = True
                                            nPeeled = nPeeled + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        nBlocksWritten = nBlocksWritten + 1
                    Next
                    If Not bFoundDepress Then Exit Do

                    'Pass 5: rows bottom to top, columns left to right
                    bFoundDepress = False
                    nTally = nTally + 1
                    nPeeled = 0
                    nNoFlow = 0
                    nPercentComplete = 0
                    nBlocksWritten = 0
                    ' Starting at the bottom row lets changes near the lower edge reach the top
                    ' rows in one pass.
                    For yRead As Integer = nY - 1 To 0 Step -1
                        If Not frmProg Is Nothing Then
                            nProgress = CInt((nBlocksWritten * 100) \ nY)
                            If nProgress - nPercentComplete >= nPercentStep Then
                                nPercentComplete = (nProgress \ nPercentStep) * nPercentStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & nTally.ToString, _
                                    nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                            End If
                        End If
                        For xRead As Integer = 0 To nX - 1
                            nInd = xRead + yRead * nX
                            dTarget = inData(nInd)
                            dFilled = outData(nInd)
                            If dFilled > dTarget Then
                                nNoFlow = nNoFlow + 1
                                For nDir As Integer = 0 To 7
                                    xScan = xRead + cElev(nDir)
                                    yScan = yRead + cFlow(nDir)
                                    If (xScan >= 0 And xScan <= nX - 1) AndAlso (yScan >= 0 And yScan <= nY - 1) Then
                                        nScanInd = xScan + yScan * nX
                                        dScanIn = inData(nScanInd)
                                        dScanOut = outData(nScanInd)
                                        nPeel = nOutSlope(nDir)
                                        If dTarget >= dScanOut + nPeel Then
                                            outData(nInd) = dTarget
                                            dFilled = dTarget
                                            bFoundDepress = True
                                            nPeeled = nPeeled + 1
                                        ElseIf dFilled > dScanOut + nPeel Then
                                            outData(nInd) = dScanOut + nPeel
                                            dFilled = dScanOut + nPeel
                                            bFoundDepress = True
                                            nPeeled = nPeeled + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        nBlocksWritten = nBlocksWritten + 1
                    Next
                    If Not bFoundDepress Then Exit Do

                    'Pass 6: columns right to left, rows top to bottom
                    bFoundDepress = False
                    nTally = nTally + 1
                    nPeeled = 0
                    nNoFlow = 0
                    nPercentComplete = 0
                    nBlocksWritten = 0
                    ' Column strips from the right edge, so changes found there move left through
                    ' the grid in this pass.
                    For xRead As Integer = nX - 1 To 0 Step -1
                        If Not frmProg Is Nothing Then
                            nProgress = CInt((nBlocksWritten * 100) \ nX)
                            If nProgress - nPercentComplete >= nPercentStep Then
                                nPercentComplete = (nProgress \ nPercentStep) * nPercentStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & nTally.ToString, _
                                    nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                            End If
                        End If
                        ' Progress still counts columns finished, whatever the direction.
                        For yRead As Integer = 0 To nY - 1
                            nInd = xRead + yRead * nX
                            dTarget = inData(nInd)
                            dFilled = outData(nInd)
                            If dFilled > dTarget Then
                                nNoFlow = nNoFlow + 1
                                For nDir As Integer = 0 To 7
                                    xScan = xRead + cElev(nDir)
                                    yScan = yRead + cFlow(nDir)
                                    If (xScan >= 0 And xScan <= nX - 1) AndAlso (yScan >= 0 And yScan <= nY - 1) Then
                                        nScanInd = xScan + yScan * nX
                                        dScanIn = inData(nScanInd)
                                        dScanOut = outData(nScanInd)
                                        nPeel = nOutSlope(nDir)
                                        If dTarget >= dScanOut + nPeel Then
                                            outData(nInd) = dTarget
                                            dFilled = dTarget
                                            bFoundDepress = True
                                            nPeeled = nPeeled + 1
                                        ElseIf dFilled > dScanOut + nPeel Then
                                            outData(nInd) = dScanOut + nPeel
                                            dFilled = dScanOut + nPeel
                                            bFoundDepress = True
                                            nPeeled = nPeeled + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        nBlocksWritten = nBlocksWritten + 1
                    Next
                    If Not bFoundDepress Then Exit Do

                    'Pass 7: rows bottom to top, columns right to left
                    bFoundDepress = False
                    nTally = nTally + 1
                    nPeeled = 0
                    nNoFlow = 0
                    nPercentComplete = 0
                    nBlocksWritten = 0
                    ' Rows bottom to top and columns right to left: the reverse of pass 1 in both
                    ' directions.
                    For yRead As Integer = nY - 1 To 0 Step -1
                        If Not frmProg Is Nothing Then
                            nProgress = CInt((nBlocksWritten * 100) \ nY)
                            If nProgress - nPercentComplete >= nPercentStep Then
                                nPercentComplete = (nProgress \ nPercentStep) * nPercentStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & nTally.ToString, _
                                    nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                            End If
                        End If
                        ' Walking right to left within each row.
                        For xRead As Integer = nX - 1 To 0 Step -1
                            nInd = xRead + yRead * nX
                            dTarget = inData(nInd)
                            dFilled = outData(nInd)
                            If dFilled > dTarget Then
                                nNoFlow = nNoFlow + 1
                                For nDir As Integer = 0 To 7
                                    xScan = xRead + cElev(nDir)
                                    yScan = yRead + cFlow(nDir)
                                    If (xScan >= 0 And xScan <= nX - 1) AndAlso (yScan >= 0 And yScan <= nY - 1) Then
                                        nScanInd = xScan + yScan * nX
                                        dScanIn = inData(nScanInd)
                                        dScanOut = outData(nScanInd)
                                        nPeel = nOutSlope(nDir)
                                        If dTarget >= dScanOut + nPeel Then
                                            outData(nInd) = dTarget
                                            dFilled = dTarget
                                            bFoundDepress = True
                                            nPeeled = nPeeled + 1
                                        ElseIf dFilled > dScanOut + nPeel Then
                                            outData(nInd) = dScanOut + nPeel
                                            dFilled = dScanOut + nPeel
                                            bFoundDepress = True
                                            nPeeled = nPeeled + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        nBlocksWritten = nBlocksWritten + 1
                    Next
                    If Not bFoundDepress Then Exit Do

                    'Pass 8: columns right to left, rows bottom to top
                    bFoundDepress = False
                    nTally = nTally + 1
                    nPeeled = 0
                    nNoFlow = 0
                    nPercentComplete = 0
                    nBlocksWritten = 0
                    ' Last order of the round, the reverse of pass 2 in both directions.
                    For xRead As Integer = nX - 1 To 0 Step -1
                        If Not frmProg Is Nothing Then
                            nProgress = CInt((nBlocksWritten * 100) \ nX)
                            If nProgress - nPercentComplete >= nPercentStep Then
                                nPercentComplete = (nProgress \ nPercentStep) * nPercentStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & nTally.ToString, _
                                    nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                            End If
                        End If
                        ' After this pass the Loop While test checks bFoundDepress; the early
                        ' exits above mean the test is reached only when every earlier pass
                        ' changed something.
                        For yRead As Integer = nY - 1 To 0 Step -1
                            nInd = xRead + yRead * nX
                            dTarget = inData(nInd)
                            dFilled = outData(nInd)
                            If dFilled > dTarget Then
                                nNoFlow = nNoFlow + 1
                                For nDir As Integer = 0 To 7
                                    xScan = xRead + cElev(nDir)
                                    yScan = yRead + cFlow(nDir)
                                    If (xScan >= 0 And xScan <= nX - 1) AndAlso (yScan >= 0 And yScan <= nY - 1) Then
                                        nScanInd = xScan + yScan * nX
                                        dScanIn = inData(nScanInd)
                                        dScanOut = outData(nScanInd)
                                        nPeel = nOutSlope(nDir)
                                        If dTarget >= dScanOut + nPeel Then
                                            outData(nInd) = dTarget
                                            dFilled = dTarget
                                            bFoundDepress = True
                                            nPeeled = nPeeled + 1
                                        ElseIf dFilled > dScanOut + nPeel Then
                                            outData(nInd) = dScanOut + nPeel
                                            dFilled = dScanOut + nPeel
                                            bFoundDepress = True
                                            nPeeled = nPeeled + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        nBlocksWritten = nBlocksWritten + 1
                    Next
                Loop While bFoundDepress

                ' The whole filled surface is written over the seeded outRaster in one call, and
                ' its result becomes the return value.
                ok = outRaster.writeBlock(0, 0, nX, nY, outData)
                ' Skips the strip path once the in-memory fill is written.
                GoTo L16

' Strip path. The row-ordered passes work on horizontal strips and the column-ordered passes on
' vertical strips, each read with one halo line on every inner side. Both rasters are read for
' each strip, and the updated W strip is written back.
L06:
                'Work through the raster in blocks of rows and blocks of columns
                ReDim inData(0)
                ReDim outData(0)

                ' Strip sizes come from the BufferLimit cell budget. With 1,000,000 cells on a
                ' 4,000 by 2,600 raster, row strips are 250 rows (indices 0 to 10, the last 100
                ' rows) and column strips are 384 columns (indices 0 to 10, the last 160 columns).
                nBlockRows = BufferLimit \ nX
                nRowBlocks = nY \ nBlockRows
                nBlockCols = BufferLimit \ nY
                nColBlocks = nX \ nBlockCols

                ' Unlike the in-memory path, all eight passes run every round. Each pass resets
                ' bFoundDepress, so only pass 8's flag reaches the test at the bottom.
                Do
                    'Pass 1: row blocks top to bottom, rows top to bottom, columns left to right
                    nTally = nTally + 1
                    nBlocksWritten = 0
                    nPercentComplete = 0
                    bFoundDepress = False
                    nPeeled = 0
                    nNoFlow = 0
                    ' Row strips in order. Each strip reads its top halo row from outRaster after
                    ' the strip above has been written, so changes still cross strip boundaries in
                    ' the scan direction within one pass.
                    For nBlock As Integer = 0 To nRowBlocks
                        If Not frmProg Is Nothing Then
                            If nRowBlocks = 0 Then
                                nProgress = 50
                            Else
                                nProgress = CInt((nBlocksWritten * 100) \ nRowBlocks)
                            End If
                            If nProgress - nPercentComplete >= nPercentStep Then
                                nPercentComplete = (nProgress \ nPercentStep) * nPercentStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & nTally.ToString, _
                                    nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                            End If
                        End If
                        nStart = nBlock * nBlockRows
                        nSize = nBlockRows
                        If nStart = 0 Then
                            nFirstOff = 0
                        Else
                            nFirstOff = 1
                        End If
                        If nStart + nSize >= nY Then
                            nSize = nY - nStart
                            nLastOff = 0
                        Else
                            nLastOff = 1
                        End If
                        ' With 250-row strips, strip 1 starts reading at row 249 and reads 252
                        ' rows, covering rows 249 to 500.
                        nReadStart = nStart - nFirstOff
                        nReadSize = nSize + nFirstOff + nLastOff
                        ' Both buffers include the halo rows, because the neighbouring W values
                        ' above and below the strip are needed.
                        ReDim inData(nX * nReadSize - 1)
                        ReDim outData(nX * nReadSize - 1)
                        ok = inRaster.readBlock(0, nReadStart, nX, nReadSize, inData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        ' Reads the current W values, including changes written by earlier strips
                        ' and passes.
                        ok = outRaster.readBlock(0, nReadStart, nX, nReadSize, outData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        ' Only the strip's own rows are updated; the halo rows supply neighbour
                        ' values but belong to the adjacent strips.
                        For yRead As Integer = nFirstOff To nFirstOff + nSize - 1
                            For xRead As Integer = 0 To nX - 1
                                nInd = xRead + yRead * nX
                                dTarget = inData(nInd)
                                dFilled = outData(nInd)
                                If dFilled > dTarget Then
                                    nNoFlow = nNoFlow + 1
                                    For nDir As Integer = 0 To 7
                                        xScan = xRead + cElev(nDir)
                                        yScan = yRead + cFlow(nDir)
                                        ' The bounds are the buffer's, but halo rows exist
                                        ' wherever the raster continues, so the only neighbours
                                        ' excluded are those beyond the true raster edges.
                                        If (xScan >= 0 And xScan <= nX - 1) AndAlso (yScan >= 0 And yScan <= nReadSize - 1) Then
                                            nScanInd = xScan + yScan * nX
                                            dScanIn = inData(nScanInd)
                                            dScanOut = outData(nScanInd)
                                            nPeel = nOutSlope(nDir)
                                            If dTarget >= dScanOut + nPeel Then
                                                outData(nInd) = dTarget
                                                dFilled = dTarget
                                                bFoundDepress = True
                                                nPeeled = nPeeled + 1
                                            ElseIf dFilled > dScanOut + nPeel Then
                                                outData(nInd) = dScanOut + nPeel
                                                dFilled = dScanOut + nPeel
                                                bFoundDepress = True
                                                nPeeled = nPeeled + 1
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        Next
                        ' The whole buffer, halo rows included, is written back at nReadStart.
                        ' Halo cells are never assigned in this strip, so they are rewritten with
                        ' the values just read.
                        ok = outRaster.writeBlock(0, nReadStart, nX, nReadSize, outData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        nBlocksWritten = nBlocksWritten + 1
                    Next

                    'Pass 2: column blocks left to right, columns left to right, rows top to bottom
                    nTally = nTally + 1
                    nBlocksWritten = 0
                    nPercentComplete = 0
                    bFoundDepress = False
                    nPeeled = 0
                    nNoFlow = 0
                    ' Vertical strips: each buffer is nReadSize columns wide and the full nY rows
                    ' high.
                    For nBlock As Integer = 0 To nColBlocks
                        If Not frmProg Is Nothing Then
                            If nColBlocks = 0 Then
                                nProgress = 50
                            Else
                                nProgress = CInt((nBlocksWritten * 100) \ nColBlocks)
                            End If
                            If nProgress - nPercentComplete >= nPercentStep Then
                                nPercentComplete = (nProgress \ nPercentStep) * nPercentStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & nTally.ToString, _
                                    nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                            End If
                        End If
                        nStart = nBlock * nBlockCols
                        nSize = nBlockCols
                        If nStart = 0 Then
                            nFirstOff = 0
                        Else
                            nFirstOff = 1
                        End If
                        If nStart + nSize >= nX Then
                            nSize = nX - nStart
                            nLastOff = 0
                        Else
                            nLastOff = 1
                        End If
                        nReadStart = nStart - nFirstOff
                        ' With 384-column strips, strip 2 starts reading at column 767 and reads
                        ' 386 columns, covering columns 767 to 1152.
                        nReadSize = nSize + nFirstOff + nLastOff
                        ReDim inData(nReadSize * nY - 1)
                        ReDim outData(nReadSize * nY - 1)
                        ' Reads a column strip: nReadSize columns starting at nReadStart, across
                        ' all rows.
                        ok = inRaster.readBlock(nReadStart, 0, nReadSize, nY, inData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        ok = outRaster.readBlock(nReadStart, 0, nReadSize, nY, outData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        ' Only the strip's own columns are updated; the halo columns supply
                        ' neighbours only.
                        For xRead As Integer = nFirstOff To nFirstOff + nSize - 1
                            For yRead As Integer = 0 To nY - 1
                                ' Row stride is the strip width nReadSize, not nX, because the
                                ' buffer holds only this strip's columns.
                                nInd = xRead + yRead * nReadSize
                                dTarget = inData(nInd)
                                dFilled = outData(nInd)
                                If dFilled > dTarget Then
                                    nNoFlow = nNoFlow + 1
                                    For nDir As Integer = 0 To 7
                                        xScan = xRead + cElev(nDir)
                                        yScan = yRead + cFlow(nDir)
                                        ' Column bounds are the strip's, and the halo columns mean
                                        ' only neighbours beyond the raster's left and right edges
                                        ' are excluded.
                                        If (xScan >= 0 And xScan <= nReadSize - 1) AndAlso (yScan >= 0 And yScan <= nY - 1) Then
                                            nScanInd = xScan + yScan * nReadSize
                                            dScanIn = inData(nScanInd)
                                            dScanOut = outData(nScanInd)
                                            nPeel = nOutSlope(nDir)
                                            If dTarget >= dScanOut + nPeel Then
                                                outData(nInd) = dTarget
                                                dFilled = dTarget
                                                bFoundDepress = True
                                                nPeeled = nPeeled + 1
                                            ElseIf dFilled > dScanOut + nPeel Then
                                                outData(nInd) = dScanOut + nPeel
                                                dFilled = dScanOut + nPeel
                                                bFoundDepress = True
                                                nPeeled = nPeeled + 1
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        Next
                        ' Writes the whole column strip back, including the unchanged halo
                        ' columns.
                        ok = outRaster.writeBlock(nReadStart, 0, nReadSize, nY, outData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        nBlocksWritten = nBlocksWritten + 1
                    Next

                    'Pass 3: row blocks top to bottom, rows top to bottom, columns right to left
                    nTally = nTally + 1
                    nBlocksWritten = 0
                    nPercentComplete = 0
                    bFoundDepress = False
                    nPeeled = 0
                    nNoFlow = 0
                    ' Row strips top to bottom again, with each row walked right to left below.
                    For nBlock As Integer = 0 To nRowBlocks
                        If Not frmProg Is Nothing Then
                            If nRowBlocks = 0 Then
                                nProgress = 50
                            Else
                                nProgress = CInt((nBlocksWritten * 100) \ nRowBlocks)
                            End If
                            If nProgress - nPercentComplete >= nPercentStep Then
                                nPercentComplete = (nProgress \ nPercentStep) * nPercentStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & nTally.ToString, _
                                    nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                            End If
                        End If
                        nStart = nBlock * nBlockRows
                        nSize = nBlockRows
                        If nStart = 0 Then
                            nFirstOff = 0
                        Else
                            nFirstOff = 1
                        End If
                        If nStart + nSize >= nY Then
                            nSize = nY - nStart
                            nLastOff = 0
                        Else
                            nLastOff = 1
                        End If
                        nReadStart = nStart - nFirstOff
                        nReadSize = nSize + nFirstOff + nLastOff
                        ReDim inData(nX * nReadSize - 1)
                        ReDim outData(nX * nReadSize - 1)
                        ok = inRaster.readBlock(0, nReadStart, nX, nReadSize, inData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        ok = outRaster.readBlock(0, nReadStart, nX, nReadSize, outData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        For yRead As Integer = nFirstOff To nFirstOff + nSize - 1
                            ' Walking right to left within the strip's rows.
                            For xRead As Integer = nX - 1 To 0 Step -1
                                nInd = xRead + yRead * nX
                                dTarget = inData(nInd)
                                dFilled = outData(nInd)
                                If dFilled > dTarget Then
                                    nNoFlow = nNoFlow + 1
                                    For nDir As Integer = 0 To 7
                                        xScan = xRead + cElev(nDir)
                                        yScan = yRead + cFlow(nDir)
                                        If (xScan >= 0 And xScan <= nX - 1) AndAlso (yScan >= 0 And yScan <= nReadSize - 1) Then
                                            nScanInd = xScan + yScan * nX
                                            dScanIn = inData(nScanInd)
                                            dScanOut = outData(nScanInd)
                                            nPeel = nOutSlope(nDir)
                                            If dTarget >= dScanOut + nPeel Then
                                                outData(nInd) = dTarget
                                                dFilled = dTarget
                                                bFoundDepress = True
                                                nPeeled = nPeeled + 1
                                            ElseIf dFilled > dScanOut + nPeel Then
                                                outData(nInd) = dScanOut + nPeel
                                                dFilled = dScanOut + nPeel
                                                bFoundDepress = True
                                                nPeeled = nPeeled + 1
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        Next
                        ok = outRaster.writeBlock(0, nReadStart, nX, nReadSize, outData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        nBlocksWritten = nBlocksWritten + 1
                    Next

                    'Pass 4: column blocks left to right, columns left to right, rows bottom to top
                    nTally = nTally + 1
                    nBlocksWritten = 0
                    nPercentComplete = 0
                    bFoundDepress = False
                    nPeeled = 0
                    nNoFlow = 0
                    ' Column strips left to right, with each column walked upward below.
                    For nBlock As Integer = 0 To nColBlocks
                        If Not frmProg Is Nothing Then
                            If nColBlocks = 0 Then
                                nProgress = 50
                            Else
                                nProgress = CInt((nBlocksWritten * 100) \ nColBlocks)
                            End If
                            If nProgress - nPercentComplete >= nPercentStep Then
                                nPercentComplete = (nProgress \ nPercentStep) * nPercentStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & nTally.ToString, _
                                    nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                            End If
                        End If
                        nStart = nBlock * nBlockCols
                        nSize = nBlockCols
                        If nStart = 0 Then
                            nFirstOff = 0
                        Else
                            nFirstOff = 1
                        End If
                        If nStart + nSize >= nX Then
                            nSize = nX - nStart
                            nLastOff = 0
                        Else
                            nLastOff = 1
                        End If
                        nReadStart = nStart - nFirstOff
                        nReadSize = nSize + nFirstOff + nLastOff
                        ReDim inData(nReadSize * nY - 1)
                        ReDim outData(nReadSize * nY - 1)
                        ok = inRaster.readBlock(nReadStart, 0, nReadSize, nY, inData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        ok = outRaster.readBlock(nReadStart, 0, nReadSize, nY, outData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        For xRead As Integer = nFirstOff To nFirstOff + nSize - 1
                            ' Walking each column bottom to top carries lowered values upward
                            ' within the strip.
                            For yRead As Integer = nY - 1 To 0 Step -1
                                nInd = xRead + yRead * nReadSize
                                dTarget = inData(nInd)
                                dFilled = outData(nInd)
                                If dFilled > dTarget Then
                                    nNoFlow = nNoFlow + 1
                                    For nDir As Integer = 0 To 7
                                        xScan = xRead + cElev(nDir)
                                        yScan = yRead + cFlow(nDir)
                                        If (xScan >= 0 And xScan <= nReadSize - 1) AndAlso (yScan >= 0 And yScan <= nY - 1) Then
                                            nScanInd = xScan + yScan * nReadSize
                                            dScanIn = inData(nScanInd)
                                            dScanOut = outData(nScanInd)
                                            nPeel = nOutSlope(nDir)
                                            If dTarget >= dScanOut + nPeel Then
                                                outData(nInd) = dTarget
                                                dFilled = dTarget
                                                bFoundDepress = True
                                                nPeeled = nPeeled + 1
                                            ElseIf dFilled > dScanOut + nPeel Then
                                                outData(nInd) = dScanOut + nPeel
                                                dFilled = dScanOut + nPeel
                                                bFoundDepress = True
                                                nPeeled = nPeeled + 1
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        Next
                        ok = outRaster.writeBlock(nReadStart, 0, nReadSize, nY, outData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        nBlocksWritten = nBlocksWritten + 1
                    Next

                    'Pass 5: row blocks bottom to top, rows bottom to top, columns left to right
                    nTally = nTally + 1
                    nBlocksWritten = 0
                    nPercentComplete = 0
                    bFoundDepress = False
                    nPeeled = 0
                    nNoFlow = 0
                    ' Row strips from the bottom strip up; nBlocksWritten still counts upward, so
                    ' the progress figure rises normally.
                    For nBlock As Integer = nRowBlocks To 0 Step -1
                        If Not frmProg Is Nothing Then
                            If nRowBlocks = 0 Then
                                nProgress = 50
                            Else
                                nProgress = CInt((nBlocksWritten * 100) \ nRowBlocks)
                            End If
                            If nProgress - nPercentComplete >= nPercentStep Then
                                nPercentComplete = (nProgress \ nPercentStep) * nPercentStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & nTally.ToString, _
                                    nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                            End If
                        End If
                        nStart = nBlock * nBlockRows
                        nSize = nBlockRows
                        If nStart = 0 Then
                            nFirstOff = 0
                        Else
                            nFirstOff = 1
                        End If
                        If nStart + nSize >= nY Then
                            nSize = nY - nStart
                            nLastOff = 0
                        Else
                            nLastOff = 1
                        End If
                        nReadStart = nStart - nFirstOff
                        nReadSize = nSize + nFirstOff + nLastOff
                        ReDim inData(nX * nReadSize - 1)
                        ReDim outData(nX * nReadSize - 1)
                        ok = inRaster.readBlock(0, nReadStart, nX, nReadSize, inData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        ok = outRaster.readBlock(0, nReadStart, nX, nReadSize, outData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        ' Rows inside the strip also run bottom to top, matching the reversed
                        ' strip order so changes carry upward across strip boundaries.
                        For yRead As Integer = nFirstOff + nSize - 1 To nFirstOff Step -1
                            For xRead As Integer = 0 To nX - 1
                                nInd = xRead + yRead * nX
                                dTarget = inData(nInd)
                                dFilled = outData(nInd)
                                If dFilled > dTarget Then
                                    nNoFlow = nNoFlow + 1
                                    For nDir As Integer = 0 To 7
                                        xScan = xRead + cElev(nDir)
                                        yScan = yRead + cFlow(nDir)
                                        If (xScan >= 0 And xScan <= nX - 1) AndAlso (yScan >= 0 And yScan <= nReadSize - 1) Then
                                            nScanInd = xScan + yScan * nX
                                            dScanIn = inData(nScanInd)
                                            dScanOut = outData(nScanInd)
                                            nPeel = nOutSlope(nDir)
                                            If dTarget >= dScanOut + nPeel Then
                                                outData(nInd) = dTarget
                                                dFilled = dTarget
                                                bFoundDepress = True
                                                nPeeled = nPeeled + 1
                                            ElseIf dFilled > dScanOut + nPeel Then
                                                outData(nInd) = dScanOut + nPeel
                                                dFilled = dScanOut + nPeel
                                                bFoundDepress = True
                                                nPeeled = nPeeled + 1
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        Next
                        ok = outRaster.writeBlock(0, nReadStart, nX, nReadSize, outData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        nBlocksWritten = nBlocksWritten + 1
                    Next

                    'Pass 6: column blocks right to left, columns right to left, rows top to bottom
                    nTally = nTally + 1
                    nBlocksWritten = 0
                    nPercentComplete = 0
                    bFoundDepress = False
                    nPeeled = 0
                    nNoFlow = 0
                    ' Column strips from the rightmost strip leftwards; progress still counts
                    ' strips done.
                    For nBlock As Integer = nColBlocks To 0 Step -1
                        If Not frmProg Is Nothing Then
                            If nColBlocks = 0 Then
                                nProgress = 50
                            Else
                                nProgress = CInt((nBlocksWritten * 100) \ nColBlocks)
                            End If
                            If nProgress - nPercentComplete >= nPercentStep Then
                                nPercentComplete = (nProgress \ nPercentStep) * nPercentStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & nTally.ToString, _
                                    nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                            End If
                        End If
                        nStart = nBlock * nBlockCols
                        nSize = nBlockCols
                        If nStart = 0 Then
                            nFirstOff = 0
                        Else
                            nFirstOff = 1
                        End If
                        If nStart + nSize >= nX Then
                            nSize = nX - nStart
                            nLastOff = 0
                        Else
                            nLastOff = 1
                        End If
                        nReadStart = nStart - nFirstOff
                        nReadSize = nSize + nFirstOff + nLastOff
                        ReDim inData(nReadSize * nY - 1)
                        ReDim outData(nReadSize * nY - 1)
                        ok = inRaster.readBlock(nReadStart, 0, nReadSize, nY, inData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        ok = outRaster.readBlock(nReadStart, 0, nReadSize, nY, outData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        ' Columns inside the strip run right to left, matching the strip order.
                        For xRead As Integer = nFirstOff + nSize - 1 To nFirstOff Step -1
                            For yRead As Integer = 0 To nY - 1
                                nInd = xRead + yRead * nReadSize
                                dTarget = inData(nInd)
                                dFilled = outData(nInd)
                                If dFilled > dTarget Then
                                    nNoFlow = nNoFlow + 1
                                    For nDir As Integer = 0 To 7
                                        xScan = xRead + cElev(nDir)
                                        yScan = yRead + cFlow(nDir)
                                        If (xScan >= 0 And xScan <= nReadSize - 1) AndAlso (yScan >= 0 And yScan <= nY - 1) Then
                                            nScanInd = xScan + yScan * nReadSize
                                            dScanIn = inData(nScanInd)
                                            dScanOut = outData(nScanInd)
                                            nPeel = nOutSlope(nDir)
                                            If dTarget >= dScanOut + nPeel Then
                                                outData(nInd) = dTarget
                                                dFilled = dTarget
                                                bFoundDepress = True
                                                nPeeled = nPeeled + 1
                                            ElseIf dFilled > dScanOut + nPeel Then
                                                outData(nInd) = dScanOut + nPeel
                                                dFilled = dScanOut + nPeel
                                                bFoundDepress = True
                                                nPeeled = nPeeled + 1
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        Next
                        ok = outRaster.writeBlock(nReadStart, 0, nReadSize, nY, outData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        nBlocksWritten = nBlocksWritten + 1
                    Next

                    'Pass 7: row blocks bottom to top, rows bottom to top, columns right to left
                    nTally = nTally + 1
                    nBlocksWritten = 0
                    nPercentComplete = 0
                    bFoundDepress = False
                    nPeeled = 0
                    nNoFlow = 0
                    ' Row strips bottom to top, with each row walked right to left: the reverse of
                    ' pass 1 at every level.
                    For nBlock As Integer = nRowBlocks To 0 Step -1
                        If Not frmProg Is Nothing Then
                            If nRowBlocks = 0 Then
                                nProgress = 50
                            Else
                                nProgress = CInt((nBlocksWritten * 100) \ nRowBlocks)
                            End If
                            If nProgress - nPercentComplete >= nPercentStep Then
                                nPercentComplete = (nProgress \ nPercentStep) * nPercentStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & nTally.ToString, _
                                    nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                            End If
                        End If
                        nStart = nBlock * nBlockRows
                        nSize = nBlockRows
                        If nStart = 0 Then
                            nFirstOff = 0
                        Else
                            nFirstOff = 1
                        End If
                        If nStart + nSize >= nY Then
                            nSize = nY - nStart
                            nLastOff = 0
                        Else
                            nLastOff = 1
                        End If
                        nReadStart = nStart - nFirstOff
                        nReadSize = nSize + nFirstOff + nLastOff
                        ReDim inData(nX * nReadSize - 1)
                        ReDim outData(nX * nReadSize - 1)
                        ok = inRaster.readBlock(0, nReadStart, nX, nReadSize, inData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        ok = outRaster.readBlock(0, nReadStart, nX, nReadSize, outData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        For yRead As Integer = nFirstOff + nSize - 1 To nFirstOff Step -1
                            ' Walking right to left within each row.
                            For xRead As Integer = nX - 1 To 0 Step -1
                                nInd = xRead + yRead * nX
                                dTarget = inData(nInd)
                                dFilled = outData(nInd)
                                If dFilled > dTarget Then
                                    nNoFlow = nNoFlow + 1
                                    For nDir As Integer = 0 To 7
                                        xScan = xRead + cElev(nDir)
                                        yScan = yRead + cFlow(nDir)
                                        If (xScan >= 0 And xScan <= nX - 1) AndAlso (yScan >= 0 And yScan <= nReadSize - 1) Then
                                            nScanInd = xScan + yScan * nX
                                            dScanIn = inData(nScanInd)
                                            dScanOut = outData(nScanInd)
                                            nPeel = nOutSlope(nDir)
                                            If dTarget >= dScanOut + nPeel Then
                                                outData(nInd) = dTarget
                                                dFilled = dTarget
                                                bFoundDepress = True
                                                nPeeled = nPeeled + 1
                                            ElseIf dFilled > dScanOut + nPeel Then
                                                outData(nInd) = dScanOut + nPeel
                                                dFilled = dScanOut + nPeel
                                                bFoundDepress = True
                                                nPeeled = nPeeled + 1
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        Next
                        ok = outRaster.writeBlock(0, nReadStart, nX, nReadSize, outData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        nBlocksWritten = nBlocksWritten + 1
                    Next

                    'Pass 8: column blocks right to left, columns right to left, rows bottom to top
                    nTally = nTally + 1
                    nBlocksWritten = 0
                    nPercentComplete = 0
                    ' The round repeats only if this last pass lowered at least one cell, since
                    ' each earlier flag is cleared before this point.
                    bFoundDepress = False
                    nPeeled = 0
                    nNoFlow = 0
                    ' Column strips right to left, with columns and rows both reversed: the
                    ' reverse of pass 2 at every level.
                    For nBlock As Integer = nColBlocks To 0 Step -1
                        If Not frmProg Is Nothing Then
                            If nColBlocks = 0 Then
                                nProgress = 50
                            Else
                                nProgress = CInt((nBlocksWritten * 100) \ nColBlocks)
                            End If
                            If nProgress - nPercentComplete >= nPercentStep Then
                                nPercentComplete = (nProgress \ nPercentStep) * nPercentStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & nTally.ToString, _
                                    nPercentComplete.ToString & ResourceStrings.GetString(7394), nPercentComplete)
                            End If
                        End If
                        nStart = nBlock * nBlockCols
                        nSize = nBlockCols
                        If nStart = 0 Then
                            nFirstOff = 0
                        Else
                            nFirstOff = 1
                        End If
                        If nStart + nSize >= nX Then
                            nSize = nX - nStart
                            nLastOff = 0
                        Else
                            nLastOff = 1
                        End If
                        nReadStart = nStart - nFirstOff
                        nReadSize = nSize + nFirstOff + nLastOff
                        ReDim inData(nReadSize * nY - 1)
                        ReDim outData(nReadSize * nY - 1)
                        ok = inRaster.readBlock(nReadStart, 0, nReadSize, nY, inData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        ok = outRaster.readBlock(nReadStart, 0, nReadSize, nY, outData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        For xRead As Integer = nFirstOff + nSize - 1 To nFirstOff Step -1
                            ' Walking each column bottom to top.
                            For yRead As Integer = nY - 1 To 0 Step -1
                                nInd = xRead + yRead * nReadSize
                                dTarget = inData(nInd)
                                dFilled = outData(nInd)
                                If dFilled > dTarget Then
                                    nNoFlow = nNoFlow + 1
                                    For nDir As Integer = 0 To 7
                                        xScan = xRead + cElev(nDir)
                                        yScan = yRead + cFlow(nDir)
                                        If (xScan >= 0 And xScan <= nReadSize - 1) AndAlso (yScan >= 0 And yScan <= nY - 1) Then
                                            nScanInd = xScan + yScan * nReadSize
                                            dScanIn = inData(nScanInd)
                                            dScanOut = outData(nScanInd)
                                            nPeel = nOutSlope(nDir)
                                            If dTarget >= dScanOut + nPeel Then
                                                outData(nInd) = dTarget
                                                dFilled = dTarget
                                                bFoundDepress = True
                                                nPeeled = nPeeled + 1
                                            ElseIf dFilled > dScanOut + nPeel Then
                                                outData(nInd) = dScanOut + nPeel
                                                dFilled = dScanOut + nPeel
                                                bFoundDepress = True
                                                nPeeled = nPeeled + 1
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        Next
                        ok = outRaster.writeBlock(nReadStart, 0, nReadSize, nY, outData)
                        If Not ok Then
                            ETR_FillDepressions = False
                            Exit Function
                        End If
                        nBlocksWritten = nBlocksWritten + 1
                    Next
                Loop While bFoundDepress

L16:
                ' In the in-memory path ok is the final write result; in the strip path it is True
                ' after the last successful strip write.
                ETR_FillDepressions = ok

            Catch ex As Exception
                ' Logs the message with GetLineNum's text and returns False; strips or passes
                ' already written to outRaster are left as they are.
                Dim sErr As String = ex.Message & GetLineNum()
                Dim se As String = ResourceStrings.GetString(14860)
                ETR_WriteLogEntry(sErr, se, False)
                ETR_FillDepressions = False
            End Try

        End Function

    End Module
End Namespace
