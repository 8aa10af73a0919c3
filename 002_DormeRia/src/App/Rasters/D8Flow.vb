' Computes D8 flow directions from an elevation raster and flow accumulation from a D8 direction
' raster, with each result written to a second raster. Each entry point first tries to hold the
' whole grid in memory. If that allocation fails, it works in horizontal strips with one halo row
' above and below, so neighbour lookups can cross strip borders. ETR_FlowDirD8 asks
' ETR_CellFlowDirD8 for the code of each cell. ETR_FlowAccD8 reads those codes back, counts how
' many neighbours drain into each cell, and then pushes accumulation downstream from cells whose
' inflow is complete; in strip mode the counts are kept in a temporary raster between sweeps.
Option Strict Off
Option Explicit On

Imports OSGeo.GDAL
Namespace App.Rasters
Module D8Flow

    'offsets for D8 flow direction
    Dim ETR_nXOffsetD8() As Integer = {1, 1, 0, -1, -1, -1, 0, 1}
    ''' <summary>
    ''' Together with the X offsets above, index k gives the step to neighbour k in the order east,
    ''' south-east, south, south-west, west, north-west, north, north-east, with y growing downward
    ''' by row. Choosing neighbour k is encoded as 1 &lt;&lt; k, so east is 1 and north-east is 128.
    ''' </summary>
    Dim ETR_nYOffsetD8() As Integer = {0, 1, 1, 1, 0, -1, -1, -1}
    ''' <summary>
    ''' Entry i is the code that the neighbour at offset i carries when it drains back into the
    ''' centre cell, which is the code of the opposite direction (i + 4) mod 8. For example, the
    ''' east neighbour (i = 0) drains into the centre only if its code is 16 (west).
    ''' </summary>
    Dim ETR_EncodeDir() As Integer = {16, 32, 64, 128, 1, 2, 4, 8}


    ''' <summary>
    ''' Fills outRaster with one D8 code per cell of inRaster and returns True only if every read
    ''' and write reported success. frmProg may be Nothing, in which case no progress is shown.
    ''' </summary>
    Public Function ETR_FlowDirD8(ByRef inRaster As DormeRia.clsRaster, ByRef outRaster As DormeRia.clsRaster, ByRef frmProg As DormeRia.frmRun) As Boolean
        Dim tmpProg As Integer
        Dim lastProg As Integer
        Dim nStepProg As Integer = 1

        ' Stays False unless the last raster write succeeds, so any early Exit Function reports
        ' failure.
        ETR_FlowDirD8 = False
        Try
            Dim nXSize As Integer
            Dim nYSize As Integer
            Dim dCellSize As Double
            Dim nNoDataIn As Double
            Dim nNoDataOut As Double
            Dim bln As Boolean
            Dim arrDEM(0) As Single
            Dim arrDir(0) As Integer
            Dim nNewDir As Integer
            Dim nIdx As Integer
            Dim nAreaPercent As Integer
            Dim iCurRow As Integer
            Dim iCellX As Integer
            Dim nRowCount As Long

            ' Progress runs from 0 to 100. ETR_GetProgressNumbers sets the step size used below to
            ' throttle updates.
            If (Not (frmProg Is Nothing)) Then
                Call ETR_GetProgressNumbers(100, tmpProg, nStepProg)
                frmProg.initStep(ResourceStrings.fa(7417), ResourceStrings.fa(7182), 0, tmpProg, nStepProg)
                frmProg.Show()
                Call System.Windows.Forms.Application.DoEvents()
            End If 'progress bar---------------------------------------------------------

            'Get input raster extents
            nXSize = inRaster.sizeX
            nYSize = inRaster.sizeY
            dCellSize = inRaster.cellSize
            nNoDataIn = inRaster.bandList(0).noDataValue
            nNoDataOut = outRaster.bandList(0).noDataValue

            ' Tries to size both buffers for the whole grid. If either fails, bln is False and the
            ' Else branch handles the raster in strips instead.
            bln = ETR_RedimSingle(arrDEM, nXSize, nYSize)
            If (bln = True) Then
                bln = ETR_RedimInteger(arrDir, nXSize, nYSize)
            End If

            If (bln = True) Then
                ' Whole-grid path: one read, a per-cell pass, and one write at the end.
                bln = inRaster.readBlock(0, 0, nXSize, nYSize, arrDEM) 'read input
                If (bln = False) Then
                    ETR_FlowDirD8 = False
                    Exit Function
                End If
                nRowCount = 0
                For iCurRow = 0 To nYSize - 1
                    If (Not (frmProg Is Nothing)) Then
                        ' Percent done by rows. With nStepProg 5, the bar moves only after five
                        ' more percent; at 17 percent it shows 15, because lastProg is snapped
                        ' down to a multiple of the step.
                        nAreaPercent = CInt(nRowCount * 100 \ nYSize)
                        If (nAreaPercent - lastProg >= nStepProg) Then
                            lastProg = (nAreaPercent \ nStepProg) * nStepProg
                            frmProg.updateProgress("", lastProg.ToString & ResourceStrings.fa(7394), lastProg)
                        End If
                    End If 'progress bar
                    ' Here the buffer is the full raster, so nYSize is passed as the block height
                    ' and row indices are absolute.
                    For iCellX = 0 To nXSize - 1
                        'compute flow direction
                        nNewDir = ETR_CellFlowDirD8(iCellX, iCurRow, arrDEM, nXSize, nYSize, dCellSize, nNoDataIn, nNoDataOut)
                        'set value to output raster
                        nIdx = iCellX + iCurRow * nXSize
                        arrDir(nIdx) = nNewDir
                    Next iCellX
                    nRowCount = nRowCount + 1
                Next iCurRow


                'write block
                bln = outRaster.writeBlock(0, 0, nXSize, nYSize, arrDir)

            Else
                ' Shrinks both arrays before strip buffers are allocated, so the failed full-size
                ' attempt holds no memory.
                ReDim arrDEM(0)
                ReDim arrDir(0)

                Dim bandMaxLines As Integer 'maximum number of lines that would be read
                Dim nBlocksNumberY As Integer
                Dim nAreaY As Long
                Dim iAreaY As Integer
                Dim areaStartY As Integer
                Dim areaSizeY As Integer
                Dim aStartJ As Integer
                Dim aSizeJ As Integer
                Dim addFirstLine As Integer
                Dim addLastLine As Integer

                ' Rows per strip so that one strip fits BufferLimit values. For example, a limit
                ' of 300000 with 1000 columns gives 300 rows, and 1000 rows then give
                ' nBlocksNumberY = 3.
                bandMaxLines = BufferLimit \ nXSize
                nBlocksNumberY = CInt(nYSize \ bandMaxLines)
                nAreaY = 0
                ' The loop is inclusive, so nBlocksNumberY + 1 strips are visited. In the example,
                ' strips start at 0, 300, 600 and 900, and the last one is clipped to 100 rows
                ' below.
                For iAreaY = 0 To nBlocksNumberY
                    If (Not (frmProg Is Nothing)) Then
                        'progress bar
                        If (nBlocksNumberY = 0) Then
                            ' With a single strip the division below would be by zero, so the bar
                            ' is parked at 50 percent.
                            nAreaPercent = 50
                        Else
                            nAreaPercent = CInt(nAreaY * 100 \ nBlocksNumberY)
                        End If
                        If (nAreaPercent - lastProg >= nStepProg) Then
                            lastProg = (nAreaPercent \ nStepProg) * nStepProg
                            frmProg.updateProgress("", lastProg.ToString & ResourceStrings.fa(7394), lastProg)
                        End If 'progress bar
                    End If

                    areaStartY = iAreaY * bandMaxLines
                    areaSizeY = bandMaxLines
                    ' Each strip except the first reads one extra row above, so cells on its top
                    ' row can see their northern neighbours.
                    If (areaStartY = 0) Then addFirstLine = 0 Else addFirstLine = 1
                    ' A strip reaching the bottom is clipped to the rows left and gets no extra
                    ' row below; every other strip reads one row past its end.
                    If ((areaStartY + areaSizeY) >= nYSize) Then
                        areaSizeY = nYSize - areaStartY
                        addLastLine = 0
                    Else
                        addLastLine = 1
                    End If

                    ' For the strip starting at 300 in the example, aStartJ is 299 and aSizeJ is
                    ' 302: 300 own rows plus one halo row on each side.
                    aStartJ = areaStartY - addFirstLine
                    aSizeJ = areaSizeY + addFirstLine + addLastLine
                    ReDim arrDEM(nXSize * aSizeJ - 1)
                    ReDim arrDir(nXSize * areaSizeY - 1)

                    ' Reads the strip together with its halo rows. Row r of the strip sits at
                    ' buffer row r + addFirstLine.
                    bln = inRaster.readBlock(0, aStartJ, nXSize, aSizeJ, arrDEM) 'read block
                    If (bln = False) Then
                        ETR_FlowDirD8 = False
                        Exit Function
                    End If

                    'Compute direction
                    For iCurRow = 0 To areaSizeY - 1
                        ' Block height aSizeJ lets halo rows count as valid neighbours, while rows
                        ' beyond the raster edge still fall outside the bounds check.
                        For iCellX = 0 To nXSize - 1
                            'compute flow direction
                            nNewDir = ETR_CellFlowDirD8(iCellX, iCurRow + addFirstLine, arrDEM, nXSize, aSizeJ, dCellSize, nNoDataIn, nNoDataOut)

                            'set value to output raster
                            nIdx = iCellX + iCurRow * nXSize
                            arrDir(nIdx) = nNewDir
                        Next iCellX
                    Next iCurRow
                    ' Only the strip's own rows are written; halo rows are read for context and
                    ' belong to the neighbouring strips.
                    bln = outRaster.writeBlock(0, areaStartY, nXSize, areaSizeY, arrDir)
                    If (bln = False) Then
                        ETR_FlowDirD8 = False
                        Exit Function
                    End If

                    nAreaY = nAreaY + 1

                Next iAreaY

            End If


            ' Result of the last write: the single write in the whole-grid path, or the last
            ' strip's write.
            ETR_FlowDirD8 = bln

        Catch ex As Exception
            ' Any exception is logged with the current stack frame and reported as failure.
            ETR_WriteLogEntry(ex.Message & ETR_CurrentStackFrame(), ResourceStrings.fa(13599), False)
            ETR_FlowDirD8 = False
        End Try

    End Function


    ''' <summary>
    ''' Returns the D8 code for cell (x, y) of a row-major buffer blockW wide and blockH tall: a
    ''' power of two from 1 to 128, 0 when no neighbour is lower, or outNoData for a no-data centre.
    ''' </summary>
    Public Function ETR_CellFlowDirD8(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, ByVal dCellSize As Double, _
                                          ByVal inNodata As Double, ByVal outNoData As Double) As Integer

        Try
            ' Factors applied to the drop, indexed in the same neighbour order as the offset
            ' tables.
            Dim dDistWE As Double = Math.Sqrt(2)
            Dim dDistWE2 As Double = 1
            Dim nDist(7) As Double
            nDist(0) = dDistWE
            nDist(1) = dDistWE2
            nDist(2) = dDistWE
            nDist(3) = dDistWE2
            nDist(4) = dDistWE
            nDist(5) = dDistWE2
            nDist(6) = dDistWE
            nDist(7) = dDistWE2


            ' x and y are buffer coordinates, so in strip mode y already includes the halo offset.
            Dim idx As Integer = x + y * blockW
            Dim nCenter As Single = inData(idx)

            Dim predecessor As Integer
            ' A no-data centre gets the output no-data value and no neighbour is examined.
            If nCenter <> inNodata Then
                'compute slope and direction
                Dim nNewSlope As Single
                ' Starts far below any real slope, so the first valid neighbour always becomes the
                ' current best.
                Dim nMaxSlope As Single = -100000000
                Dim val As Single

                Dim nDir As Integer

                Dim nContor As Integer
                Dim nCellX As Integer
                Dim nCellY As Integer
                For nContor = 0 To 7 'for all neighbours
                    nCellX = x + ETR_nXOffsetD8(nContor)
                    nCellY = y + ETR_nYOffsetD8(nContor)
                    ' Neighbours outside the buffer are skipped, so edge cells choose only among
                    ' the neighbours present.
                    If ((nCellX >= 0) And (nCellX <= (blockW - 1)) And (nCellY >= 0) And (nCellY <= (blockH - 1))) Then
                        val = inData(nCellX + nCellY * blockW)
                        'if no data, continue
                        If val = CSng(inNodata) Then Continue For
                        ' Drop per cell size times the direction factor. A centre of 105 and a
                        ' neighbour of 100 with a cell size of 10 give 0.5 times the factor; a
                        ' higher neighbour gives a negative value.
                        nNewSlope = CSng(((nCenter - val) / dCellSize) * nDist(nContor))
                        ' Strictly greater, so on a tie the neighbour earliest in offset order
                        ' (east first) keeps the direction.
                        If nNewSlope > nMaxSlope Then
                            nMaxSlope = nNewSlope
                            nDir = 1 << nContor
                        End If
                    End If

                Next nContor 'for all neighbours
                'check if we have a direction
                If (nMaxSlope > 0) Then
                    ' Only a positive best slope yields a direction. Flat cells, pits and cells
                    ' whose neighbours are all no-data (sentinel unchanged) get 0.
                    predecessor = nDir
                Else
                    'If we fall into a pit (negative slope), set flow direction as undefined
                    predecessor = 0
                End If
            Else
                predecessor = CInt(outNoData)
            End If
            ETR_CellFlowDirD8 = predecessor

        Catch ex As Exception
            ' A failure for a single cell yields the no-data value instead of stopping the
            ' caller's loop.
            ETR_CellFlowDirD8 = CInt(outNoData)
        End Try
    End Function

    ''' <summary>
    ''' Reads D8 codes from inRaster and writes to outRaster, for each valid cell, 1 plus the
    ''' accumulation of all cells draining into it; no-data cells get the output no-data value.
    ''' Returns True only if the raster operations succeed.
    ''' </summary>
    Public Function ETR_FlowAccD8(ByRef inRaster As DormeRia.clsRaster, ByRef outRaster As DormeRia.clsRaster, ByRef frmProg As DormeRia.frmRun) As Boolean
        Dim tmpProg As Integer
        Dim lastProg As Integer
        Dim nStepProg As Integer = 1
        ' Declared outside the Try so the Finally block can close and delete the temporary raster
        ' on every exit.
        Dim clsTmp As DormeRia.clsRaster = Nothing
        Try

            If (Not (frmProg Is Nothing)) Then
                Call ETR_GetProgressNumbers(100, tmpProg, nStepProg)
                frmProg.initStep(ResourceStrings.fa(7417), ResourceStrings.fa(7182), 0, tmpProg, nStepProg)
                frmProg.Show()
                Call System.Windows.Forms.Application.DoEvents()
            End If 'progress bar---------------------------------------------------------

            Dim bln As Boolean
            Dim nXSize As Integer
            Dim nYSize As Integer
            Dim dCellSize As Double
            Dim nNoDataIn As Double
            Dim nNoDataOut As Double
            Dim LinClosed() As Integer
            Dim nAreaPercent As Integer
            Dim arrAcc() As Single
            Dim arrDird8() As Integer
            ' Natural log of 2, used to turn a power-of-two code into its neighbour index.
            Dim l2R As Double = Math.Log(2)
            Dim iCurRow As Integer
            Dim iCurCol As Integer
            Dim nIdx As Integer
            Dim nRowCount As Long



            Dim dBand As Single
            ReDim arrAcc(0)
            ReDim arrDird8(0)
            ReDim LinClosed(0)

            'Get input raster extents
            nXSize = inRaster.sizeX
            nYSize = inRaster.sizeY
            dCellSize = inRaster.cellSize
            nNoDataIn = inRaster.bandList(0).noDataValue
            nNoDataOut = outRaster.bandList(0).noDataValue

            ' All three whole-grid buffers must be allocated for the in-memory path; otherwise the
            ' strip path in the Else branch runs.
            bln = ETR_RedimInteger(arrDird8, nXSize, nYSize)
            If (bln = True) Then
                bln = ETR_RedimSingle(arrAcc, nXSize, nYSize)
            End If
            If (bln = True) Then
                bln = ETR_RedimInteger(LinClosed, nXSize, nYSize)
            End If

            If (bln = True) Then
                ' The input holds direction codes, so it is read into an Integer buffer.
                bln = inRaster.readBlock(0, 0, nXSize, nYSize, arrDird8) 'read input
                If (bln = False) Then
                    ETR_FlowAccD8 = False
                    Exit Function
                End If

                nRowCount = 0
                For iCurRow = 0 To nYSize - 1
                    If (Not (frmProg Is Nothing)) Then
                        nAreaPercent = CInt(nRowCount * 100 \ nYSize)
                        If (nAreaPercent - lastProg >= nStepProg) Then
                            lastProg = (nAreaPercent \ nStepProg) * nStepProg
                            frmProg.updateProgress("", lastProg.ToString & ResourceStrings.fa(7394), lastProg)
                        End If
                    End If 'progress bar

                    For iCurCol = 0 To nXSize - 1
                        nIdx = iCurCol + iCurRow * nXSize

                        dBand = arrDird8(nIdx)
                        'keep NoData Values
                        If dBand <> nNoDataIn Then

                            ' Counts the neighbours whose code points at this cell, which is its
                            ' number of upstream inflows.
                            Dim nCount As Integer = 0
                            For i As Integer = 0 To 7
                                Dim nCellX As Integer = iCurCol + ETR_nXOffsetD8(i)
                                Dim nCellY As Integer = iCurRow + ETR_nYOffsetD8(i)
                                If ((nCellX < 0) Or (nCellX > (nXSize - 1))) Then Continue For
                                If ((nCellY < 0) Or (nCellY > (nYSize - 1))) Then Continue For
                                Dim nDir As Single = arrDird8(nCellX + nCellY * nXSize)

                                If nDir = ETR_EncodeDir(i) Then
                                    nCount += 1
                                End If
                            Next i
                            ' LinClosed holds the inflows not yet delivered; accumulation starts
                            ' at 1 for the cell itself.
                            LinClosed(nIdx) = nCount
                            arrAcc(nIdx) = 1

                        Else
                            ' No-data cells keep count 0 but are never started, because the pass
                            ' below skips them by the same test.
                            arrAcc(nIdx) = CSng(nNoDataOut)
                        End If

                    Next iCurCol
                    nRowCount = nRowCount + 1
                Next iCurRow


                nRowCount = 0
                ' The second pass restarts the progress bar from zero.
                lastProg = 0
                For iCurRow = 0 To nYSize - 1
                    If (Not (frmProg Is Nothing)) Then
                        nAreaPercent = CInt(nRowCount * 100 \ nYSize)
                        If (nAreaPercent - lastProg >= nStepProg) Then
                            lastProg = (nAreaPercent \ nStepProg) * nStepProg
                            frmProg.updateProgress("", lastProg.ToString & ResourceStrings.fa(7394), lastProg)
                        End If
                    End If 'progress bar
                    For iCurCol = 0 To nXSize - 1
                        nIdx = iCurCol + iCurRow * nXSize
                        dBand = arrDird8(nIdx)
                        'keep NoData Values
                        If dBand <> nNoDataIn Then

                            Dim nNewSlope As Single
                            nNewSlope = LinClosed(nIdx)
                            ' A count of zero means every inflow has been delivered (or there was
                            ' none), so this cell's total is final and can be passed downstream.
                            If nNewSlope = 0 Then

                                ' -1 marks the cell as drained, so the row scan never starts from
                                ' it again.
                                LinClosed(nIdx) = -1

                                Dim bOK As Boolean = False
                                Dim nCellX As Integer = iCurCol
                                Dim nCellY As Integer = iCurRow
                                Do
                                    Dim nIdxNew As Integer = nCellX + nCellY * nXSize
                                    ' The current cell's final total, converted to Integer, is
                                    ' what gets added to the downstream cell.
                                    Dim nAccNew As Integer = arrAcc(nIdxNew)

                                    Dim nIdxD8 As Integer = arrDird8(nIdxNew)
                                    Dim nDirNew As Integer
                                    ' Code 0 (pit or flat) or a negative value has no neighbour to
                                    ' follow. In a Do ... Loop While, Continue Do jumps to the
                                    ' While test, and bOK False ends the walk.
                                    If (nIdxD8 <= 0) Then
                                        bOK = False
                                        Continue Do
                                    End If
                                    ' Log base 2 of the code gives the neighbour index: 64 gives
                                    ' 6, which is north (0, -1).
                                    nDirNew = CInt(Math.Log(nIdxD8) / l2R)
                                    nCellX += ETR_nXOffsetD8(nDirNew)
                                    nCellY += ETR_nYOffsetD8(nDirNew)


                                    ' Flow leaving the grid ends the walk, with the total staying
                                    ' on the edge cell.
                                    If ((nCellX < 0) Or (nCellX > (nXSize - 1))) Then
                                        bOK = False
                                        Continue Do
                                    End If
                                    If ((nCellY < 0) Or (nCellY > (nYSize - 1))) Then
                                        bOK = False
                                        Continue Do
                                    End If

                                    Dim nNextIdx As Integer = nCellX + nCellY * nXSize

                                    ' Example: A and C both drain to B, and B drains to D. B
                                    ' starts with count 2. Starting at A gives B 1 + 1 = 2 with
                                    ' count 1, and the walk stops. Starting at C gives B 3 with
                                    ' count 0, so the walk continues from B and gives D 1 + 3 = 4.
                                    arrAcc(nNextIdx) += nAccNew
                                    LinClosed(nNextIdx) -= 1
                                    ' The downstream cell just received its last inflow, so it is
                                    ' marked drained and the walk continues from it. Otherwise it
                                    ' waits for a later walk to bring its remaining inflows.
                                    If LinClosed(nNextIdx) = 0 Then
                                        LinClosed(nNextIdx) = -1
                                        bOK = True
                                    Else
                                        bOK = False
                                    End If
                                Loop While bOK = True
                            End If
                        End If 'no data
                    Next iCurCol
                    nRowCount = nRowCount + 1
                Next iCurRow

                'write block
                bln = outRaster.writeBlock(0, 0, nXSize, nYSize, arrAcc)

            Else

                ' Strip path. LinClosed must survive between strips and sweeps, so it is kept in a
                ' temporary Int32 raster shaped like the input.
                ReDim arrDird8(0)
                ReDim arrAcc(0)
                ReDim LinClosed(0)
                'temp raster for LinClosed
                Dim sFilePath As String = ETR_GetTempPath()
                Dim sTmpRaster As String = ETR_GetTempRasterName(ResourceStrings.fa(4208), String.Empty)
                Dim sLinPath As String = sFilePath & ResourceStrings.fa(4235) & sTmpRaster
                clsTmp = New DormeRia.clsRaster
                Dim eDataType As DataType = DataType.GDT_Int32
                ' Int32 minimum as no-data, far from the count values, which range from -1 to 8.
                Dim nTmpNoData As Single = -2147483648.0!
                bln = clsTmp.createFromRaster(sLinPath, inRaster, 1, nTmpNoData, eDataType)


                Dim bandMaxLines As Integer 'maximum number of lines that would be read
                Dim nBlocksNumberY As Integer
                Dim nAreaY As Long
                Dim iAreaY As Integer
                Dim areaStartY As Integer
                Dim areaSizeY As Integer
                Dim aStartJ As Integer
                Dim aSizeJ As Integer

                Dim addFirstLine As Integer
                Dim addLastLine As Integer

                ' Same strip sizing as ETR_FlowDirD8: nBlocksNumberY + 1 strips of bandMaxLines
                ' rows, with the last one clipped.
                bandMaxLines = BufferLimit \ nXSize
                nBlocksNumberY = CInt(nYSize \ bandMaxLines)


                nAreaY = 0
                lastProg = 0
                For iAreaY = 0 To nBlocksNumberY
                    If (Not (frmProg Is Nothing)) Then
                        'progress bar
                        If (nBlocksNumberY = 0) Then
                            nAreaPercent = 50
                        Else
                            nAreaPercent = CInt(nAreaY * 100 \ nBlocksNumberY)
                        End If
                        If (nAreaPercent - lastProg >= nStepProg) Then
                            lastProg = (nAreaPercent \ nStepProg) * nStepProg
                            frmProg.updateProgress("", lastProg.ToString & ResourceStrings.fa(7394), lastProg)
                        End If 'progress bar
                    End If

                    areaStartY = iAreaY * bandMaxLines
                    areaSizeY = bandMaxLines
                    If (areaStartY = 0) Then addFirstLine = 0 Else addFirstLine = 1
                    If ((areaStartY + areaSizeY) >= nYSize) Then
                        areaSizeY = nYSize - areaStartY
                        addLastLine = 0
                    Else
                        addLastLine = 1
                    End If

                    aStartJ = areaStartY - addFirstLine
                    aSizeJ = areaSizeY + addFirstLine + addLastLine

                    ' Each buffer covers the strip plus its halo rows, so all three share the same
                    ' row-major indexing.
                    ReDim arrDird8(nXSize * aSizeJ - 1)
                    ReDim arrAcc(nXSize * aSizeJ - 1)
                    ReDim LinClosed(nXSize * aSizeJ - 1)


                    bln = inRaster.readBlock(0, aStartJ, nXSize, aSizeJ, arrDird8)
                    ' The accumulation and count rasters are read as well, so halo rows keep what
                    ' earlier strips wrote when the whole buffer is written back.
                    If (bln = True) Then bln = outRaster.readBlock(0, aStartJ, nXSize, aSizeJ, arrAcc)
                    If (bln = True) Then bln = clsTmp.readBlock(0, aStartJ, nXSize, aSizeJ, LinClosed)

                    If (bln = False) Then
                        ETR_FlowAccD8 = False
                        Exit Function
                    End If

                    Dim nCellX As Integer
                    Dim nCellY As Integer
                    ' Only the strip's own rows are initialised; buffer rows run from addFirstLine
                    ' because of the top halo.
                    For iCurRow = addFirstLine To areaSizeY + addFirstLine - 1
                        For iCurCol = 0 To nXSize - 1
                            nIdx = iCurCol + iCurRow * nXSize
                            dBand = arrDird8(nIdx)
                            'keep NoData Values
                            If dBand <> nNoDataIn Then

                                Dim nCount As Integer = 0
                                For i As Integer = 0 To 7
                                    nCellX = iCurCol + ETR_nXOffsetD8(i)
                                    nCellY = iCurRow + ETR_nYOffsetD8(i)
                                    If ((nCellX < 0) Or (nCellX > (nXSize - 1))) Then Continue For
                                    ' Neighbours may lie in halo rows, so inflow from the adjacent
                                    ' strip is counted correctly.
                                    If ((nCellY < 0) Or (nCellY > (aSizeJ - 1))) Then Continue For
                                    Dim nDir As Single = arrDird8(nCellX + nCellY * nXSize)

                                    If (nDir = ETR_EncodeDir(i)) Then
                                        nCount += 1
                                    End If
                                Next i
                                LinClosed(nIdx) = nCount
                                arrAcc(nIdx) = 1

                            Else
                                arrAcc(nIdx) = CSng(nNoDataOut)
                            End If
                        Next iCurCol
                    Next iCurRow

                    ' All aSizeJ rows are written back. Halo rows were only read, so they return
                    ' unchanged and a later strip overwrites its own rows when it initialises
                    ' them.
                    bln = outRaster.writeBlock(0, aStartJ, nXSize, aSizeJ, arrAcc)
                    If (bln = False) Then
                        ETR_FlowAccD8 = False
                        Exit Function
                    End If
                    bln = clsTmp.writeBlock(0, aStartJ, nXSize, aSizeJ, LinClosed)
                    If (bln = False) Then
                        ETR_FlowAccD8 = False
                        Exit Function
                    End If
                    nAreaY = nAreaY + 1
                Next iAreaY

                ' Sweeps over all strips repeat until a full sweep moves no accumulation. Walks
                ' stop at strip edges, so water crossing a border is picked up on a later strip or
                ' sweep.
                Dim nMoved As Integer = 0
                Dim nAreaPercent1 As Integer = 0
                Do
                    nMoved = 0
                    nAreaPercent1 += 1
                    nAreaY = 0
                    lastProg = 0
                    For iAreaY = 0 To nBlocksNumberY
                        If (Not (frmProg Is Nothing)) Then
                            'progress bar
                            If (nBlocksNumberY = 0) Then
                                nAreaPercent = 50
                            Else
                                nAreaPercent = CInt(nAreaY * 100 \ nBlocksNumberY)
                            End If
                            If (nAreaPercent - lastProg >= nStepProg) Then
                                lastProg = (nAreaPercent \ nStepProg) * nStepProg
                                ' The progress caption includes the sweep number, counted from 1.
                                frmProg.updateProgress(ResourceStrings.fa(13626) & nAreaPercent1.ToString, lastProg.ToString & ResourceStrings.fa(7394), lastProg)
                            End If 'progress bar
                        End If

                        areaStartY = iAreaY * bandMaxLines
                        areaSizeY = bandMaxLines
                        If (areaStartY = 0) Then addFirstLine = 0 Else addFirstLine = 1
                        If ((areaStartY + areaSizeY) >= nYSize) Then
                            areaSizeY = nYSize - areaStartY
                            addLastLine = 0
                        Else
                            addLastLine = 1
                        End If

                        aStartJ = areaStartY - addFirstLine
                        aSizeJ = areaSizeY + addFirstLine + addLastLine

                        ReDim arrDird8(nXSize * aSizeJ - 1)
                        ReDim arrAcc(nXSize * aSizeJ - 1)
                        ReDim LinClosed(nXSize * aSizeJ - 1)

                        bln = inRaster.readBlock(0, aStartJ, nXSize, aSizeJ, arrDird8)
                        If (bln = True) Then bln = outRaster.readBlock(0, aStartJ, nXSize, aSizeJ, arrAcc)
                        If (bln = True) Then bln = clsTmp.readBlock(0, aStartJ, nXSize, aSizeJ, LinClosed)

                        If (bln = False) Then
                            ETR_FlowAccD8 = False
                            Exit Function
                        End If

                        Dim nCellX As Integer
                        Dim nCellY As Integer
                        For iCurRow = addFirstLine To areaSizeY + addFirstLine - 1
                            For iCurCol = 0 To nXSize - 1
                                nIdx = iCurCol + iCurRow * nXSize
                                dBand = arrDird8(nIdx)
                                If dBand <> nNoDataIn Then
                                    Dim nNewSlope As Single = LinClosed(nIdx)

                                    ' Unlike the in-memory pass, the start cell is not pre-marked;
                                    ' it is set to -1 only once its total has been moved, so a
                                    ' cell whose walk cannot move stays at 0.
                                    If nNewSlope = 0 Then
                                        Dim bOK As Boolean = False
                                        nCellX = iCurCol
                                        nCellY = iCurRow
                                        Do
                                            Dim nIdxNew As Integer = nCellX + nCellY * nXSize
                                            Dim nAccNew As Integer = arrAcc(nIdxNew)

                                            Dim nDirNew As Integer
                                            Dim nIdxD8 As Integer = arrDird8(nIdxNew)
                                            If (nIdxD8 <= 0) Then
                                                bOK = False
                                                Continue Do
                                            End If
                                            nDirNew = CInt(Math.Log(nIdxD8) / l2R)
                                            nCellX += ETR_nXOffsetD8(nDirNew)
                                            nCellY += ETR_nYOffsetD8(nDirNew)
                                            If ((nCellX < 0) Or (nCellX > (nXSize - 1))) Then
                                                bOK = False
                                                Continue Do
                                            End If
                                            ' Walks may step into halo rows but not beyond the
                                            ' buffer. A halo cell reaching count 0 is left at 0
                                            ' for its own strip to continue later.
                                            If ((nCellY < 0) Or (nCellY > (aSizeJ - 1))) Then
                                                bOK = False
                                                Continue Do
                                            End If

                                            Dim nNextIdx As Integer = nCellX + nCellY * nXSize

                                            ' Pushes the total downstream and removes one pending
                                            ' inflow from the receiving cell.
                                            arrAcc(nNextIdx) += nAccNew
                                            LinClosed(nNextIdx) -= 1
                                            ' Marks the cell just drained with -1, so later sweeps
                                            ' never move its total a second time.
                                            LinClosed(nIdxNew) = -1
                                            ' Only actual moves are counted, so pits and edge
                                            ' outlets left at count 0 do not keep the sweeps
                                            ' running.
                                            nMoved += 1
                                            If LinClosed(nNextIdx) = 0 Then
                                                bOK = True
                                            Else
                                                bOK = False
                                            End If
                                        Loop While bOK = True

                                    End If 'new slope
                                Else
                                    arrAcc(nIdx) = CSng(nNoDataOut)
                                End If 'no data

                            Next iCurCol
                        Next iCurRow

                        ' Strips run top to bottom and each reads after the previous one has
                        ' written, so totals and counts pushed into halo rows reach the
                        ' neighbouring strip.
                        bln = outRaster.writeBlock(0, aStartJ, nXSize, aSizeJ, arrAcc)
                        If (bln = False) Then
                            ETR_FlowAccD8 = False
                            Exit Function
                        End If
                        bln = clsTmp.writeBlock(0, aStartJ, nXSize, aSizeJ, LinClosed)
                        If (bln = False) Then
                            ETR_FlowAccD8 = False
                            Exit Function
                        End If

                        nAreaY = nAreaY + 1
                    Next iAreaY
                Loop While nMoved > 0

                ' Normal completion: statistics are saved on the temporary raster, which is then
                ' deleted and released so the Finally block does not repeat the cleanup.
                If (Not (clsTmp Is Nothing)) Then
                    Dim bSaved As Boolean = clsTmp.SaveStatistics()
                    Dim bDeleted As Boolean = clsTmp.deleteRaster()
                    clsTmp = Nothing
                End If

                ETR_FlowAccD8 = bln
            End If
            ' Both paths return the status of their last raster operation.
            ETR_FlowAccD8 = bln


        Catch ex As Exception
            ' Any exception is logged with the current stack frame and reported as failure.
            ETR_WriteLogEntry(ex.Message & ETR_CurrentStackFrame(), ResourceStrings.fa(13647), False)

            ETR_FlowAccD8 = False
        Finally
            ' Runs on every exit, including the Exit Function failures inside the Try, so the
            ' temporary raster is closed and removed even after a failed read or write.
            If (Not (clsTmp Is Nothing)) Then
                clsTmp.CloseDataset()
                clsTmp.deleteRaster()
            End If
        End Try

    End Function

End Module
End Namespace
