' Implements grid hydrology on D8 flow-direction rasters: outlet and pour-point extraction, stream
' thresholding of an accumulation raster, Strahler ordering, stream link and node numbering,
' conversion of stream cells to line and point features, pour-point snapping, downstream flow
' tracing and upstream watershed growth. Direction codes are powers of two, and log base 2 of a
' code gives the index into the shared DX/dY step tables. pointerArray holds, for each step, the
' code a neighbour there must carry to drain into the centre cell. Each raster method first tries
' to hold whole bands in memory and, when the redimension helper reports False, falls back to
' blocks of about four million cells, adding one overlap row or column on inner edges where
' neighbours matter. The recursive cell routines share Utilities.RecursionDepth, which each driver
' resets to 0, and the iterative drivers repeat full sweeps until a sweep changes no cell, so
' cells skipped at the depth limit are picked up later.
Option Strict Off
Option Explicit On
Imports System.Math
Imports OSGeo.OGR
Imports OSGeo.GDAL
Imports OSGeo.OSR
Imports DormeRia

Namespace App.Rasters
Partial Module RasterHydrology

    ''' <summary>
    ''' Column step for direction index 0 to 7; together with dY, index 0 is east, 2 is south, 4 is
    ''' west and 6 is north, since rows grow downward. A direction code c selects index CInt(Log(c)
    ''' / LN2), so code 8 gives index 3 and the step (-1, +1), the lower-left neighbour.
    ''' </summary>
    Dim DX() As Integer = {1, 1, 0, -1, -1, -1, 0, 1}     'change in X for pointers 1-8
    ''' <summary>
    ''' Row step paired with DX; a negative step moves toward row 0, the top edge, which matches the
    ''' yMax - (row + 0.5) * cellSize centre formula used by the feature writers.
    ''' </summary>
    Dim dY() As Integer = {0, 1, 1, 1, 0, -1, -1, -1}     'change in Y for pointers 1-8
    ''' <summary>
    ''' For the neighbour at step m, the code that neighbour must carry to drain into the centre
    ''' cell, which is the code of the opposite step. For m = 0, the east neighbour, the entry is
    ''' 16, whose index 4 is the westward step (-1, 0), so an east neighbour coded 16 flows in.
    ''' Every upstream test in this module compares a neighbour's code with this table.
    ''' </summary>
    Dim pointerArray() As Integer = {16, 32, 64, 128, 1, 2, 4, 8}   'pointer value array
    ''' <summary>
    ''' Divisor that turns the natural Log into log base 2; CInt rounds the quotient, so 64 gives
    ''' exactly 6, while a code that is not a power of two, such as 3 (about 1.585), rounds to index
    ''' 2.
    ''' </summary>
    Dim LN2 As Double = Log(2)
    ''' <summary>
    ''' Deepest Utilities.RecursionDepth reached by ETR_BasinCellD8; ETR_StrahlerStreamOrder and the
    ''' in-memory path of the three-argument ETR_Watershed set it back to 0 before they start.
    ''' </summary>
    Dim basinPointerCount As Integer = 0
    '
    Public Function ETR_ExtractOutlets(ByRef inRaster As clsRaster, _
                                       ByRef outLayer As clsLayer, _
                                       ByRef frmProg As frmRun) As Boolean
        '
        Dim iSteps As Integer
        Dim bOK As Boolean
        Dim iCell As Integer
        Dim iProgress As Integer
        Dim cellValue As Single
        Dim oField As FeatureDefn
        Dim iPct(0) As Single
        Dim iResult As Integer
        Dim iCol As Integer
        Dim outletCount As Integer = 0
        Dim iOutlet As Feature
        Dim outGeom As Geometry = Nothing

        ' ETR_ExtractOutlets writes one point per cell of the direction raster that holds exactly
        ' 0, numbering the points 1, 2, 3 in row-major scan order. That number becomes the point's
        ' z value and, when the field exists, its field value. Any other cell value produces no
        ' point. The method returns True after the layer is synced, and False when the in-memory
        ' read fails or an exception is logged.
        oField = outLayer.hLayer.GetLayerDefn()
        ' The field index is looked up once, before the scan, and reused for every feature.
        Dim fID1 As Integer = oField.GetFieldIndex(ResourceStrings.GetString(13705))

        Dim iStep As Integer = 1
        Dim lastProgress As Integer = 0
        Try
            '
            'initialize progress monitor
            If Not frmProg Is Nothing Then
                ' The 100 passed as iResult is the full percentage range; iStep, 1 unless
                ' ETR_InitSteps changes it, is the smallest percentage rise that triggers the next
                ' progress update below.
                iResult = 100
                Utilities.ETR_InitSteps(iResult, iSteps, iStep)
                frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, iSteps, iStep)
                frmProg.Show()
                ' DoEvents lets the progress form paint before the scan, which runs on the calling
                ' thread and would otherwise hold off redraws until it ends.
                System.Windows.Forms.Application.DoEvents()
            End If
            '
            'get the raster size
            Dim blockX As Integer = inRaster.sizeX
            Dim blockY As Integer = inRaster.sizeY
            Dim cellSize As Double = inRaster.cellSize
            Dim inNoData As Double = inRaster.bandList(0).noDataValue
            '
            'redimension the arrays to hold the raster data
            bOK = RasterUtilities.ETR_RedimSingle(iPct, blockX, blockY)
            ' ETR_RedimSingle sizes iPct for blockX * blockY cells; when it returns False the band
            ' is instead read in row blocks in the Else branch below.
            If bOK Then
                '
                'read the direction band
                bOK = inRaster.readBlock(0, 0, blockX, blockY, iPct)
                '
                If Not bOK Then
                    ' A failed read ends the method before any feature is created.
                    Return False
                End If
                '
                Dim iRow As Integer
                Dim counter As Long = 0
                'For each row in the raster block
                For iRow = 0 To blockY - 1
                    '
                    'update the progress monitor
                    If Not frmProg Is Nothing Then
                        ' counter equals the number of rows already scanned, so with 400 rows the
                        ' update before row 100 computes 25 percent.
                        iProgress = CInt(counter * 100 \ blockY)
                        ' An update is sent only once progress has risen by at least iStep, and
                        ' the shown value is rounded down to a multiple of iStep: with iStep 5, a
                        ' progress of 23 shows as 20 and the next update waits for 25.
                        If (iProgress - lastProgress) >= iStep Then
                            lastProgress = (iProgress \ iStep) * iStep
                            frmProg.updateProgress("", lastProgress.ToString + ResourceStrings.GetString(7394), lastProgress)
                        End If
                    End If
                    '
                    'check each cell
                    For iCol = 0 To blockX - 1
                        ' Cells are stored row by row from the top-left, so column 3 of row 2 in a
                        ' 100-column raster sits at index 203.
                        iCell = iCol + iRow * blockX
                        cellValue = iPct(iCell)
                        '
                        'a cell without a flow direction is an outlet
                        If cellValue = 0 Then
                            '
                            'add a point feature to the outlets layer
                            outletCount = outletCount + 1
                            ' The centre is half a cell in from the left edge; for y the row is
                            ' subtracted from yMax because row 0 lies at the top. With xMin 500,
                            ' yMax 900 and cellSize 10, column 2 of row 4 is centred at (525,
                            ' 855).
                            Dim center_x As Double = inRaster.xMin + (iCol + 0.5) * cellSize
                            Dim center_y As Double = inRaster.yMax - (iRow + 0.5) * cellSize
                            outGeom = New Geometry(wkbGeometryType.wkbPoint)
                            ' The running outlet number is stored as the point's z value as well
                            ' as in the field.
                            outGeom.AddPoint(center_x, center_y, outletCount)
                            iOutlet = New Feature(oField)
                            iOutlet.SetGeometry(outGeom)
                            ' GetFieldIndex returns -1 when the field does not exist.
                            If fID1 >= 0 Then
                                iOutlet.SetField(fID1, outletCount)
                            End If
                            iResult = outLayer.hLayer.CreateFeature(iOutlet)
                            ' Disposing the point and the feature right after CreateFeature
                            ' releases their native GDAL objects on every iteration rather than
                            ' leaving them for garbage collection, however many outlets the raster
                            ' has.
                            outGeom.Dispose()
                            iOutlet.Dispose()
                        End If
                    Next iCol
                    '
                    counter = counter + 1
                Next iRow
            Else

                'redimension the arrays to hold the raster data
                ReDim iPct(0)
                'get the limit of the readblock array
                Dim limBlock As Integer = (1024 * 1024 * 4)

                'calculate the number of blocks
                Dim blockSize As Integer = limBlock \ blockX
                Dim iBlocks As Integer
                ' About four million cells make one block, and blockSize is the number of whole
                ' rows that fit. With blockX 10000, blockSize is 419; with blockY 1000, iBlocks is
                ' 2, so the loop reads blocks starting at rows 0, 419 and 838, the last one
                ' trimmed to 162 rows.
                iBlocks = blockY \ blockSize
                Dim counter As Long = 0
                Dim i As Integer
                ' The loop runs iBlocks + 1 times so the partial block left over by the integer
                ' division is still read.
                For i = 0 To iBlocks
                    '
                    'update the progress monitor
                    If Not frmProg Is Nothing Then
                        ' With only one block the percentage would divide by zero, so a fixed 50
                        ' percent is shown instead.
                        If iBlocks = 0 Then
                            iProgress = 50
                        Else
                            iProgress = CInt(counter * 100 \ iBlocks)
                        End If
                        If (iProgress - lastProgress) >= iStep Then
                            If (iProgress - lastProgress) >= iStep Then
                                lastProgress = (iProgress \ iStep) * iStep
                                frmProg.updateProgress("", lastProgress.ToString + ResourceStrings.GetString(7394), lastProgress)
                            End If
                        End If
                    End If
                    '
                    'get the block start row
                    Dim startRow As Integer = i * blockSize
                    ' The final block is trimmed to the rows that remain. Outlet tests look only
                    ' at each cell itself, so the blocks need no overlapping rows.
                    Dim iUpper As Integer = blockSize
                    If startRow + iUpper >= blockY Then
                        iUpper = blockY - startRow
                    End If
                    '
                    'redimension the arrays to hold the raster data
                    ReDim iPct(0 To blockX * iUpper - 1)
                    '
                    'read this block of data
                    bOK = inRaster.readBlock(0, startRow, blockX, iUpper, iPct)
                    '
                    Dim iRow As Integer
                    'For each row in the block
                    For iRow = 0 To iUpper - 1
                        '
                        'check each cell
                        For iCol = 0 To blockX - 1
                            iCell = iCol + iRow * blockX
                            cellValue = iPct(iCell)
                            '
                            'a cell without a flow direction is an outlet
                            If cellValue = 0 Then
                                outletCount = outletCount + 1
                                Dim center_x As Double = inRaster.xMin + (iCol + 0.5) * cellSize
                                ' Block rows are local, so startRow is added back to place the
                                ' centre at the right raster row.
                                Dim center_y As Double = inRaster.yMax - (iRow + startRow + 0.5) * cellSize
                                outGeom = New Geometry(wkbGeometryType.wkbPoint)
                                outGeom.AddPoint(center_x, center_y, outletCount)
                                iOutlet = New Feature(oField)
                                iResult = iOutlet.SetGeometry(outGeom)
                                If fID1 >= 0 Then
                                    iOutlet.SetField(fID1, outletCount)
                                End If
                                iResult = outLayer.hLayer.CreateFeature(iOutlet)
                                outGeom.Dispose()
                                iOutlet.Dispose()
                            End If
                        Next iCol
                    Next iRow
                    '
                    counter = counter + 1
                Next i

            End If 'bOK

            ' Flushes the new point features to the data source before success is reported.
            outLayer.hLayer.SyncToDisk()
            Return True
        Catch ex As Exception
            ' Errors are logged with the stack trace and reported as False rather than passed to
            ' the caller.
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.getStackTrace(), ResourceStrings.GetString(13724), False)
            Return False
        End Try
        '
    End Function
    ''' <summary>
    ''' Thresholds an accumulation raster into a stream raster: every cell at or above dThreshhold
    ''' becomes 1, and every other cell, input nodata included, becomes the output band's nodata
    ''' value. Output is written at the same offsets and size as the input is read, so both rasters
    ''' share one grid. The result is False on a failed read or write or a logged exception.
    ''' </summary>
    Public Function ETR_CreateStreamRaster(ByRef inRaster As clsRaster, _
                                           ByRef outRaster As clsRaster, _
                                           ByVal dThreshhold As Double, _
                                           ByRef frmProg As frmRun) As Boolean
        '
        Dim iSteps As Integer
        Dim bOK As Boolean
        Dim iCell As Integer
        Dim iProgress As Integer
        Dim cellValue As Single
        Dim iPct(0) As Single
        Dim i As Integer
        Dim iStep As Integer
        Dim iOffset As Integer
        ' Output values are Integers while the input is read as Singles, so the output nodata is
        ' converted with CInt before it is stored.
        Dim iValue(0) As Integer
        iStep = 1
        iOffset = 0
        '
        Try
            '
            'initialize progress monitor
            If Not frmProg Is Nothing Then
                Dim iResult As Integer = 100
                Utilities.ETR_InitSteps(iResult, iSteps, iStep)
                frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, iSteps, iStep)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            '
            'get the raster size
            Dim blockX As Integer = inRaster.sizeX
            Dim blockY As Integer = inRaster.sizeY
            Dim cellSize As Double = inRaster.cellSize
            Dim inNoData As Double = inRaster.bandList(0).noDataValue
            Dim outNoData As Double = outRaster.bandList(0).noDataValue
            '
            'redimension the arrays to hold the raster data
            bOK = RasterUtilities.ETR_RedimSingle(iPct, blockX, blockY)
            If bOK Then
                ' Both full-size arrays must be available for the single-pass path; if either
                ' redimension fails, the method works in row blocks.
                bOK = RasterUtilities.ETR_RedimInteger(iValue, blockX, blockY)
            End If

            If bOK Then
                '
                'read the upstream count block
                bOK = inRaster.readBlock(0, 0, blockX, blockY, iPct)
                '
                If Not bOK Then
                    Return False
                End If
                '
                Dim counter As Long = 0
                'for each row
                For iRow As Integer = 0 To blockY - 1
                    '
                    'update the progress monitor
                    If Not frmProg Is Nothing Then
                        ' iOffset holds the last percentage shown, playing the role lastProgress
                        ' has in ETR_ExtractOutlets.
                        iProgress = CInt(counter * 100 \ blockY)
                        If (iProgress - iOffset) >= iStep Then
                            iOffset = (iProgress \ iStep) * iStep
                            frmProg.updateProgress("", iOffset.ToString + ResourceStrings.GetString(7394), iOffset)
                        End If
                    End If
                    '
                    'for each column in the block
                    For iCol As Integer = 0 To blockX - 1
                        '
                        'get the cell number
                        iCell = iCol + iRow * blockX
                        ' Nodata is tested before the threshold. That order matters when the
                        ' nodata value is at or above dThreshhold, such as a large positive fill
                        ' value, which would otherwise be marked as stream.
                        cellValue = iPct(iCell)

                        'if input cell is nodata, set output cell to nodata
                        If cellValue = CSng(inNoData) Then
                            i = CInt(outNoData)

                            'if up stream area is below the threshold then set it to nodata
                        ElseIf cellValue < dThreshhold Then
                            ' With dThreshhold 100: a value of 250 gives 1, 99.5 gives nodata, and
                            ' exactly 100 gives 1, because only values strictly below the
                            ' threshold are dropped.
                            i = CInt(outNoData)
                        Else
                            'otherwise it is a stream cell with a value of 1
                            i = 1
                        End If
                        ' iValue shares iPct's indexes, so each output cell lands at the position
                        ' of its input cell.
                        iValue(iCell) = i
                    Next iCol
                    '
                    counter = counter + 1
                Next iRow
                '
                'write the block of data to the output raster
                bOK = outRaster.writeBlock(0, 0, blockX, blockY, iValue)
            Else

                ' Replacing the full-size arrays with one-element arrays drops the references to
                ' them before the per-block arrays are allocated.
                ReDim iPct(0)
                ReDim iValue(0)
                'get the limit of the readblock array
                Dim limBlock As Integer = (1024 * 1024 * 4)
                '
                'calculate the number of blocks
                Dim blockSize As Integer = limBlock \ blockX
                Dim iBlocks As Integer
                ' Blocks are counted as in ETR_ExtractOutlets: iBlocks + 1 blocks of up to
                ' blockSize rows.
                iBlocks = blockY \ blockSize
                Dim counter As Long = 0
                Dim iTop As Integer
                Dim iFeedback As Integer
                '
                'for each block
                For iBlock As Integer = 0 To iBlocks
                    '
                    'update the progress monitor
                    If Not frmProg Is Nothing Then
                        If iBlocks = 0 Then
                            iProgress = 50
                        Else
                            iProgress = CInt(counter * 100 \ iBlocks)
                        End If

                        If (iProgress - iOffset) >= iStep Then
                            iOffset = (iProgress \ iStep) * iStep
                            frmProg.updateProgress("", iOffset.ToString + ResourceStrings.GetString(7394), iOffset)
                        End If
                    End If
                    '
                    'get the start row of the block to read
                    Dim startRow As Integer = iBlock * blockSize
                    Dim iSize As Integer = blockSize
                    ' Both overlap margins stay 0 here, unlike the ordering and linking routines,
                    ' because each output cell depends only on the matching input cell. firstRow
                    ' therefore equals startRow and nRows equals iSize, so iPct and iValue use the
                    ' same indexes.
                    If startRow = 0 Then
                        iTop = 0
                    Else
                        iTop = 0
                    End If
                    'if the starting row plus the block size is larger than the
                    'number of rows, set the block size to the remaining rows
                    If startRow + iSize >= blockY Then
                        iSize = blockY - startRow
                        iFeedback = 0
                    Else
                        iFeedback = 0
                    End If
                    Dim firstRow As Integer = startRow - iTop
                    Dim nRows As Integer = iSize + iTop + iFeedback
                    '
                    'redimension the arrays to hold the raster data
                    ReDim iPct(0 To blockX * nRows - 1)
                    ' The output array holds only the block's own rows, which is the same count as
                    ' the input while the margins are 0.
                    ReDim iValue(0 To blockX * iSize - 1)
                    '
                    'read the upstream count block
                    bOK = inRaster.readBlock(0, firstRow, blockX, nRows, iPct)
                    ' A failed block read stops the method; blocks already written stay in the
                    ' output.
                    If Not bOK Then
                        Return False
                    End If
                    '
                    'for each row in the block
                    For iRow As Integer = 0 To iSize - 1
                        '
                        'for each col in the row
                        For iCol As Integer = 0 To blockX - 1

                            iCell = iCol + iRow * blockX
                            cellValue = iPct(iCell)
                            If cellValue = CSng(inNoData) Then
                                i = CInt(outNoData)
                            ElseIf cellValue < dThreshhold Then
                                i = CInt(outNoData)
                            Else
                                i = 1
                            End If

                            iValue(iCell) = i
                        Next iCol
                    Next iRow
                    '
                    'write the block of data to the output raster
                    bOK = outRaster.writeBlock(0, startRow, blockX, iSize, iValue)
                    ' A failed write stops the method with False, and the blocks after it are not
                    ' written.
                    If Not bOK Then
                        Return False
                    End If
                    counter = counter + 1
                Next iBlock

            End If 'bOK

            ' bOK is the result of the last write, so True means every block, or the single full
            ' band, was read and written.
            Return bOK

        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.getStackTrace(), ResourceStrings.GetString(13761), False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Computes Strahler stream order: a stream cell with no inflowing stream neighbour gets 1, a
    ''' cell where two or more inflows share the highest order gets that order plus one, and any
    ''' other cell takes the highest inflowing order. aOrder starts from the values already in
    ''' outRaster, and only cells equal to its nodata are computed. ETR_CellOrder does the per-cell
    ''' work; this driver repeats whole sweeps until one orders no new cell and returns the last
    ''' write result.
    ''' </summary>
    Public Function ETR_StrahlerStreamOrder( _
                                       ByRef streamRaster As clsRaster, _
                                       ByRef dirRaster As clsRaster, _
                                       ByRef outRaster As clsRaster, _
                                       ByRef frmProg As frmRun) As Boolean

        Dim iSteps As Integer
        Dim bOK As Boolean
        Dim iProgress As Integer
        Dim aDir() As Integer
        Dim aStream() As Integer
        Dim aOrder() As Integer
        ' One-element placeholders; ETR_RedimInteger resizes them for the full band, and the
        ' blocked path resizes them for each block.
        ReDim aStream(0)
        ReDim aOrder(0)
        ReDim aDir(0)
        Dim updateCount As Integer = 0
        Dim iStep As Integer
        Dim iCount As Integer
        iStep = 1
        iCount = 0
        Try
            If Not frmProg Is Nothing Then
                Dim iResult As Integer = 100
                Utilities.ETR_InitSteps(iResult, iSteps, iStep)
                frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, iSteps, iStep)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            '
            basinPointerCount = 0
            '
            'get the raster size
            Dim blockX As Integer = streamRaster.sizeX
            Dim blockY As Integer = streamRaster.sizeY
            Dim cellSize As Double = streamRaster.cellSize
            Dim inNoData As Double = streamRaster.bandList(0).noDataValue
            Dim outNoData As Double = outRaster.bandList(0).noDataValue
            Dim dirNo As Double = dirRaster.bandList(0).noDataValue
            '
            'redimension the arrays to hold the raster data
            bOK = RasterUtilities.ETR_RedimInteger(aStream, blockX, blockY)
            ' All three arrays must fit for the in-memory path; the first failed redimension sends
            ' the method to row blocks.
            If bOK Then
                bOK = RasterUtilities.ETR_RedimInteger(aDir, blockX, blockY)
                If bOK Then
                    bOK = RasterUtilities.ETR_RedimInteger(aOrder, blockX, blockY)
                End If
            End If
            ' RecursionDepth starts at 0 so the recursion depth limit applies to this run alone.
            Utilities.RecursionDepth = 0
            '
            If bOK Then
                '
                'read the stream band
                bOK = streamRaster.readBlock(0, 0, blockX, blockY, aStream)
                If Not bOK Then
                    Return False
                End If
                'read the direction band
                bOK = dirRaster.readBlock(0, 0, blockX, blockY, aDir)
                If Not bOK Then
                    Return False
                End If
                ' The stream, direction and order bands are read with the stream raster's size, so
                ' all three rasters must share one grid for the common indexes to line up.
                bOK = outRaster.readBlock(0, 0, blockX, blockY, aOrder)
                '
                Dim counter As Long = 0
                Dim iCounter As Integer = 0
                ' Each pass calls ETR_CellOrder on every cell. A cell skipped because an inflow is
                ' still unordered, or because the depth limit was reached, stays nodata and is
                ' tried again in the next pass; the loop ends when a pass orders nothing.
                Do
                    updateCount = 0
                    iCounter = iCounter + 1
                    counter = 0
                    iCount = 0
                    '
                    'for each row in the raster block
                    For startY As Integer = 0 To blockY - 1
                        '
                        'update the progress monitor
                        If Not frmProg Is Nothing Then
                            iProgress = CInt(counter * 100 \ blockY)
                            If (iProgress - iCount) >= iStep Then
                                iCount = (iProgress \ iStep) * iStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) + iCounter.ToString, iCount.ToString + ResourceStrings.GetString(7394), iCount)
                            End If
                        End If
                        '
                        'check each cell
                        For startX As Integer = 0 To blockX - 1
                            ' Passing 0 for both margins lets the downstream walk reach every row
                            ' of the full band.
                            bOK = ETR_CellOrder(aDir, aStream, aOrder, startX, startY, blockX, blockY, inNoData, outNoData, dirNo, 0, 0, updateCount)
                        Next startX
                        '
                        counter = counter + 1
                    Next startY

                Loop Until updateCount <= 0 'stream update count <=0

                'write the block of data to the output raster
                bOK = outRaster.writeBlock(0, 0, blockX, blockY, aOrder)

            Else
                'redimension the arrays to hold the raster data
                ReDim aStream(0)
                ReDim aOrder(0)
                ReDim aDir(0)
                Dim iTotal As Integer = 0
                updateCount = 0
                ' Each block is about four million cells plus two rows, leaving room for one
                ' overlap row above (iTop) and one below (iFeedback) so ETR_CellOrder can see
                ' inflowing neighbours across block edges.
                Dim dStep As Integer = (4 * 1024 * 1024) \ blockX + 2
                Dim iBlocks As Integer = blockY \ dStep
                Dim iTop As Integer
                Dim iFeedback As Integer

                Dim counter As Long = 0
                ' A full pass over all blocks repeats until it orders nothing. Repeating also
                ' carries orders across block edges: a cell whose inflow lies in a later block can
                ' only be ordered in a pass after that block has ordered the inflow.
                Do
                    updateCount = 0
                    iTotal = iTotal + 1
                    counter = 0
                    iCount = 0
                    '
                    'For each block
                    For i As Integer = 0 To iBlocks

                        If Not frmProg Is Nothing Then
                            If iBlocks = 0 Then
                                iProgress = 50
                            Else
                                iProgress = CInt(counter * 100 \ iBlocks)
                            End If
                            If (iProgress - iCount) >= iStep Then
                                iCount = (iProgress \ iStep) * iStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) + iTotal.ToString, iCount.ToString + ResourceStrings.GetString(7394), iCount)
                            End If
                        End If
                        '
                        'get the block start row
                        Dim startRow As Integer = i * dStep
                        Dim iUpper As Integer = dStep

                        ' The first block has no row above it and the last none below, so iTop and
                        ' iFeedback are 0 there and 1 elsewhere.
                        If startRow = 0 Then
                            iTop = 0
                        Else
                            iTop = 1
                        End If
                        If startRow + iUpper >= blockY Then
                            iUpper = blockY - startRow
                            iFeedback = 0
                        Else
                            iFeedback = 1
                        End If

                        Dim firstRow As Integer = startRow - iTop
                        ' With dStep 421 and blockY 1000: block 1 starts at row 421 with both
                        ' margins 1, reading rows 420 to 842 (nRows 423) and ordering local rows 1
                        ' to 421; block 2 starts at row 842, trims iUpper to 158 and sets
                        ' iFeedback 0.
                        Dim nRows As Integer = iUpper + iTop + iFeedback
                        ReDim aStream(0 To blockX * nRows - 1)
                        ReDim aOrder(0 To blockX * nRows - 1)
                        ReDim aDir(0 To blockX * nRows - 1)
                        bOK = streamRaster.readBlock(0, firstRow, blockX, nRows, aStream)
                        ' Orders are read back from outRaster for each block, so values written by
                        ' earlier blocks and passes are seen here.
                        bOK = outRaster.readBlock(0, firstRow, blockX, nRows, aOrder)
                        bOK = dirRaster.readBlock(0, firstRow, blockX, nRows, aDir)
                        If Not bOK Then
                            Return False
                        End If
                        '
                        'for each row in the block
                        For iRow As Integer = iTop To iTop + iUpper - 1
                            '
                            'check each cell
                            For iCol As Integer = 0 To blockX - 1
                                ' iTop and iFeedback keep the downstream walk inside the block's
                                ' own rows, while neighbour lookups may still read the overlap
                                ' rows.
                                bOK = ETR_CellOrder(aDir, aStream, aOrder, iCol, iRow, blockX, nRows, inNoData, outNoData, dirNo, iTop, iFeedback, updateCount)
                            Next iCol
                        Next iRow

                        ' All nRows rows are written back, overlap rows included; no cell in those
                        ' rows is assigned in this block, so they return with the values just
                        ' read.
                        bOK = outRaster.writeBlock(0, firstRow, blockX, nRows, aOrder)
                        If Not bOK Then
                            Return False
                        End If
                        counter = counter + 1
                    Next i
                Loop Until updateCount <= 0

            End If 'bOK

            'return the result
            Return bOK

        Catch ex As Exception
            ' Logs the error with its stack trace and reports False.
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.getStackTrace(), ResourceStrings.GetString(13806), False)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Orders one cell, then walks downstream ordering each cell it reaches. The walk stops at a
    ''' cell that already has an order, is not a stream cell, cannot yet be ordered, has no usable
    ''' direction or lies outside the usable rows, and it also stops once the depth limit is
    ''' reached. Each order assigned adds one to updateCount. The result is True when this cell
    ''' received an order and False when it was skipped, deferred or refused.
    ''' </summary>
    Public Function ETR_CellOrder(ByRef dirGrid As Integer(), _
                                   ByRef streamGrid As Integer(), _
                                   ByRef orderGrid As Integer(), _
                                   ByVal col As Integer, _
                                   ByVal row As Integer, _
                                   ByVal blockW As Integer, _
                                   ByVal blockH As Integer, _
                                   ByVal streamNodata As Double, _
                                   ByVal orderNodata As Double, _
                                   ByVal dirNodata As Double, _
                                   ByVal iTop As Integer, _
                                   ByVal iBottom As Integer, _
                                   ByRef updateCount As Integer) As Boolean
        '
        'ETR_CellOrder checks upstream cells to assign Strahler stream order numbers.
        '
        Dim result As Boolean
        Dim i As Integer
        Dim direc As Integer
        Dim j As Integer = 0
        Dim k As Integer
        Dim l As Integer
        Dim hioder As Integer = 0
        Dim higordcount As Integer = 0
        '
        'assign default value
        result = False
        Try
            'check the recursion limit
            If Utilities.RecursionDepth > Utilities.MaxRecursionDepth Then
                ' The limit is checked before the increment, so a refused call leaves the shared
                ' counter as it was and needs no matching decrement.
                Return False
            End If
            'add one to the recursion
            Utilities.RecursionDepth = Utilities.RecursionDepth + 1
            ' Index into the grid passed in; in a blocked run that grid is the block with its
            ' overlap rows, and blockW is the raster width.
            i = col + row * blockW
            Dim pointer As Integer
            Dim nextorder As Integer
            'get the stream ID number
            Dim streamID As Integer = streamGrid(i)
            ' Only cells still holding the order nodata are computed, so reaching an already
            ' ordered cell ends the downstream walk with False.
            nextorder = orderGrid(i)
            'only cells that have no order yet
            If nextorder = CInt(orderNodata) Then
                ' Non-stream cells are never ordered and keep the nodata value.
                If streamID <> CInt(streamNodata) Then
                    pointer = 0
                    j = 0
                    hioder = 0
                    higordcount = 0

                    For m As Integer = 0 To 7
                        '
                        'get the upstream cell
                        k = col + DX(m)
                        l = row + dY(m)

                        ' Neighbours outside the grid are ignored; for a block that means anything
                        ' beyond its overlap rows, so inflow from there is not seen.
                        If (k >= 0 And k <= blockW - 1) Then
                            If (l >= 0 And l <= blockH - 1) Then
                                streamID = streamGrid(k + l * blockW)
                                If streamID <> CInt(streamNodata) Then
                                    ' Only stream neighbours count, and only if their code,
                                    ' compared with pointerArray below, drains into this cell.
                                    direc = dirGrid(k + l * blockW)
                                    'does the upstream cell flow into this cell
                                    If direc = pointerArray(m) Then
                                        pointer = pointer + 1
                                        ' Inflows whose order is 0 or negative, other than nodata,
                                        ' still count in pointer but take no part in the
                                        ' highest-order tally.
                                        If orderGrid(k + l * blockW) > 0 Or orderGrid(k + l * blockW) = CInt(orderNodata) Then
                                            ' An inflowing neighbour still unordered (it holds
                                            ' orderNodata) defers this cell, and the cell stays
                                            ' unassigned for a later sweep.
                                            If orderGrid(k + l * blockW) = CInt(orderNodata) Then
                                                Utilities.RecursionDepth = Utilities.RecursionDepth - 1
                                                Return False
                                            End If
                                            ' j tracks the highest inflowing order and higordcount
                                            ' how many inflows share it; a higher value restarts
                                            ' the count at 1 and a lower one changes nothing.
                                            ' Inflows of 2, 1 and 2, in any order, end with j 2
                                            ' and higordcount 2.
                                            If j = 0 Then
                                                j = orderGrid(k + l * blockW)
                                                hioder = j
                                                higordcount = 1
                                            Else
                                                If j = orderGrid(k + l * blockW) Then
                                                    higordcount = higordcount + 1
                                                Else
                                                    If (j < orderGrid(k + l * blockW)) Then
                                                        j = orderGrid(k + l * blockW)
                                                        hioder = j
                                                        higordcount = 1
                                                    ElseIf j > orderGrid(k + l * blockW) Then
                                                    Else
                                                    End If

                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next m
                    ' A headwater with no inflow gets order 1. Two or more inflows sharing the
                    ' highest order raise it by one, so inflows 2 and 2 give 3 while 2 and 1 give
                    ' 2. If inflows exist but none held a positive order, j is still 0 and the
                    ' cell is stored as 0.
                    If pointer = 0 Then
                        j = 1
                    Else
                        If higordcount > 1 Then
                            j = j + 1
                        End If
                    End If
                    'assign the new order value
                    orderGrid(i) = j
                    ' Counting each assignment lets the driver stop once a whole pass assigns
                    ' nothing.
                    updateCount = updateCount + 1

                    'Now step through to the downstream cell and cell order upstream
                    direc = dirGrid(i)
                    ' Codes of 0 or below and the direction nodata mean no downstream step, so the
                    ' walk ends after this cell.
                    If direc > 0 Then
                        If direc <> CInt(dirNodata) Then
                            ' The code becomes a step index through log2; an index above 7, for
                            ' example 8 from code 256, ends the walk with False after the counter
                            ' is restored.
                            Dim comp As Integer = CInt(Log(direc) / LN2)
                            If comp > 7 Then
                                Utilities.RecursionDepth = Utilities.RecursionDepth - 1
                                Return False
                            End If
                            k = col + DX(comp)
                            l = row + dY(comp)
                            If (k >= 0 And k <= blockW - 1) Then

                                ' The downstream cell must lie between rows iTop and blockH -
                                ' iBottom - 1, so in a blocked run the walk never assigns an
                                ' overlap row that another block handles.
                                If (l >= iTop And l <= blockH - iBottom - 1) Then
                                    'call cell order on the downstream cell
                                    result = ETR_CellOrder(dirGrid, streamGrid, _
                                                           orderGrid, k, l, _
                                                           blockW, blockH, _
                                                           streamNodata, orderNodata, _
                                                           dirNodata, iTop, iBottom, _
                                                           updateCount)
                                End If
                            End If
                        End If

                    End If
                    ' True reports that this cell was ordered, whatever the downstream call
                    ' returned.
                    result = True
                End If
            End If
            ' This decrement, like those before the early returns above, undoes the increment made
            ' on entry.
            Utilities.RecursionDepth = Utilities.RecursionDepth - 1
            Return result

        Catch ex As Exception
            ' Exceptions are reported as False without a log entry.
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Numbers stream links: a new link ID starts at each headwater cell and at each cell with two
    ''' or more inflowing stream cells, and every other stream cell takes the ID of its single
    ''' inflow. linkID is shared by reference with ETR_CellLink, so IDs run 1, 2, 3 in the order
    ''' links are started, and its final value, the number of IDs given out, is returned.
    ''' CInt(False) is 0, so a failure returns 0, the same as a raster without stream cells.
    ''' </summary>
    Public Function ETR_StreamLink( _
                                    ByRef streamRaster As clsRaster, _
                                    ByRef dirRaster As clsRaster, _
                                    ByRef outRaster As clsRaster, _
                                    ByRef frmProg As frmRun) As Integer

        Dim iSteps As Integer
        Dim bOK As Boolean
        Dim iProgress As Integer
        Dim aDir() As Integer
        Dim aLink() As Integer
        Dim aStream() As Integer
        ReDim aStream(0)
        ReDim aLink(0)
        ReDim aDir(0)
        Dim updateCount As Integer = 0
        Dim linkID As Integer
        Dim iStep As Integer
        Dim iCount As Integer
        linkID = 0
        iStep = 1
        iCount = 0
        '
        Try
            '
            If Not frmProg Is Nothing Then
                Dim iResult As Integer = 100
                Utilities.ETR_InitSteps(iResult, iSteps, iStep)
                frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, iSteps, iStep)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            '
            Utilities.RecursionDepth = 0
            '
            'get the raster size
            Dim blockX As Integer = streamRaster.sizeX
            Dim blockY As Integer = streamRaster.sizeY
            Dim cellSize As Double = streamRaster.cellSize
            Dim inNoData As Double = streamRaster.bandList(0).noDataValue
            Dim outNoData As Double = outRaster.bandList(0).noDataValue
            Dim dirNo As Double = dirRaster.bandList(0).noDataValue
            '
            'redimension the arrays to hold the raster data
            bOK = RasterUtilities.ETR_RedimInteger(aStream, blockX, blockY)
            If bOK Then
                bOK = RasterUtilities.ETR_RedimInteger(aDir, blockX, blockY)
                If bOK Then
                    bOK = RasterUtilities.ETR_RedimInteger(aLink, blockX, blockY)
                End If
            End If
            '
            If bOK Then
                '
                'read the stream band
                bOK = streamRaster.readBlock(0, 0, blockX, blockY, aStream)
                If Not bOK Then
                    Return CInt(False)
                End If
                'read the direction band
                bOK = dirRaster.readBlock(0, 0, blockX, blockY, aDir)
                If Not bOK Then
                    Return CInt(False)
                End If
                ' Links are read from the output raster, so cells must start at its nodata value
                ' to be labelled; cells already holding another value are left as they are.
                bOK = outRaster.readBlock(0, 0, blockX, blockY, aLink)
                '
                Dim counter As Long = 0
                Dim iCounter As Integer = 0
                ' Each pass calls ETR_CellLink on every cell; cells whose single inflow has no ID
                ' yet are deferred, and passes repeat until one labels nothing.
                Do
                    updateCount = 0
                    iCounter = iCounter + 1
                    counter = 0
                    iCount = 0
                    '
                    'for each row in the raster block
                    For startY As Integer = 0 To blockY - 1
                        '
                        'update the progress monitor
                        If Not frmProg Is Nothing Then
                            iProgress = CInt(counter * 100 \ blockY)
                            If (iProgress - iCount) >= iStep Then
                                iCount = (iProgress \ iStep) * iStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) + iCounter.ToString, iCount.ToString + ResourceStrings.GetString(7394), iCount)
                            End If
                        End If
                        '
                        'check each cell
                        For startX As Integer = 0 To blockX - 1
                            ' Margins of 0 let the downstream walk cover the full band.
                            bOK = ETR_CellLink(aDir, aStream, aLink, startX, startY, blockX, blockY, inNoData, outNoData, _
                                            dirNo, 0, 0, linkID, updateCount)
                        Next startX
                        '
                        counter = counter + 1
                    Next startY
                Loop Until updateCount <= 0

                'write the block of data to the output raster
                bOK = outRaster.writeBlock(0, 0, blockX, blockY, aLink)
            Else
                'redimension the arrays to hold the raster data
                ReDim aStream(0)
                ReDim aLink(0)
                ReDim aDir(0)
                Dim iTotal As Integer = 0
                updateCount = 0
                ' Blocks here are about four million cells, without the two extra rows
                ' ETR_StrahlerStreamOrder adds; the overlap rows work the same way.
                Dim dStep As Integer = 4 * 1024 * 1024 \ blockX
                Dim iBlocks As Integer = blockY \ dStep
                Dim iTop As Integer
                Dim iFeedback As Integer
                Dim counter As Long = 0
                Do
                    updateCount = 0
                    iTotal = iTotal + 1
                    counter = 0
                    iCount = 0
                    '
                    'For each block
                    For i As Integer = 0 To iBlocks
                        '
                        'update the progress monitor
                        If Not frmProg Is Nothing Then
                            If iBlocks = 0 Then
                                iProgress = 50
                            Else
                                iProgress = CInt(counter * 100 \ iBlocks)
                            End If
                            If (iProgress - iCount) >= iStep Then
                                iCount = (iProgress \ iStep) * iStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) + iTotal.ToString, iCount.ToString + ResourceStrings.GetString(7394), iCount)
                            End If
                        End If
                        '
                        'get the start row for this block of data
                        Dim startRow As Integer = i * dStep
                        Dim iUpper As Integer = dStep

                        If startRow = 0 Then
                            iTop = 0
                        Else
                            iTop = 1
                        End If
                        If startRow + iUpper >= blockY Then
                            iUpper = blockY - startRow
                            iFeedback = 0
                        Else
                            iFeedback = 1
                        End If

                        Dim firstRow As Integer = startRow - iTop
                        ' With dStep 419 and blockY 1000, block 1 reads rows 418 to 838 (nRows
                        ' 421) and labels local rows 1 to 419.
                        Dim nRows As Integer = iUpper + iTop + iFeedback
                        ReDim aStream(0 To blockX * nRows - 1)
                        ReDim aLink(0 To blockX * nRows - 1)
                        ReDim aDir(0 To blockX * nRows - 1)
                        bOK = streamRaster.readBlock(0, firstRow, blockX, nRows, aStream)
                        ' Link IDs are read back per block so labels from earlier blocks and
                        ' passes are visible to the neighbour tests.
                        bOK = outRaster.readBlock(0, firstRow, blockX, nRows, aLink)
                        bOK = dirRaster.readBlock(0, firstRow, blockX, nRows, aDir)
                        If Not bOK Then
                            Return CInt(False)
                        End If
                        '
                        'for each row in the block
                        For iRow As Integer = iTop To iTop + iUpper - 1
                            '
                            'check each cell
                            For iCol As Integer = 0 To blockX - 1
                                ' iTop and iFeedback confine the downstream walk to the block's
                                ' own rows.
                                bOK = ETR_CellLink(aDir, aStream, aLink, iCol, iRow, blockX, nRows, inNoData, outNoData, _
                                                dirNo, iTop, iFeedback, linkID, updateCount)
                            Next iCol
                        Next iRow

                        ' The overlap rows are written back unchanged, since only rows iTop to
                        ' iTop + iUpper - 1 are labelled.
                        bOK = outRaster.writeBlock(0, firstRow, blockX, nRows, aLink)

                        If Not bOK Then
                            Return CInt(False)
                        End If

                        counter = counter + 1

                    Next i

                Loop Until updateCount <= 0

            End If 'bOK

            ' linkID only grows, across all passes and blocks, so this is the count of IDs given
            ' out.
            Return linkID

        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.getStackTrace(), ResourceStrings.GetString(13853), False)
            Return CInt(False)
        End Try

    End Function
    ''' <summary>
    ''' Labels one stream cell with a link ID and then walks downstream labelling each cell it
    ''' reaches. The walk stops where a cell is already labelled, is not a stream cell, must wait
    ''' for its inflow, has no usable direction or lies outside the usable rows, and also when the
    ''' depth limit is reached. Each label adds one to updateCount. The result is True when this
    ''' cell was labelled.
    ''' </summary>
    Public Function ETR_CellLink(ByRef dirGrid As Integer(), _
                                  ByRef streamGrid As Integer(), _
                                  ByRef linkGrid As Integer(), _
                                  ByVal col As Integer, _
                                  ByVal row As Integer, _
                                  ByVal blockW As Integer, _
                                  ByVal blockH As Integer, _
                                  ByVal streamNodata As Double, _
                                  ByVal linkNodata As Double, _
                                  ByVal dirNodata As Double, _
                                  ByVal iTop As Integer, _
                                  ByVal iBottom As Integer, _
                                  ByRef linkID As Integer, _
                                  ByRef updateCount As Integer) As Boolean
        '
        'ETR_CellLink assigns link numbers for all upstream cells relative to a starting cell.
        '
        Dim result As Boolean
        Dim i As Integer
        Dim k As Integer = 0
        result = False
        Dim direc As Integer
        Try
            ' Checked before the increment, so a refused call leaves the shared counter unchanged.
            If Utilities.RecursionDepth > Utilities.MaxRecursionDepth Then
                Return False
            End If
            'add one to the recursion
            Utilities.RecursionDepth = Utilities.RecursionDepth + 1
            '
            i = col + row * blockW
            Dim pointer As Integer
            Dim j As Integer
            Dim streamID As Integer = streamGrid(i)
            ' Only cells holding the link nodata are labelled; an already labelled cell ends the
            ' walk with False.
            j = linkGrid(i)
            'only cells that have no link yet
            If j = CInt(linkNodata) Then
                If streamID <> CInt(streamNodata) Then

                    pointer = 0
                    k = 0
                    For m As Integer = 0 To 7
                        '
                        'get the upstream cell
                        Dim x As Integer = col + DX(m)
                        Dim y As Integer = row + dY(m)
                        If x >= 0 And x <= blockW - 1 Then
                            If y >= 0 And y <= blockH - 1 Then
                                streamID = streamGrid(x + y * blockW)
                                If streamID <> CInt(streamNodata) Then
                                    ' Only stream neighbours whose code matches pointerArray(m)
                                    ' drain into this cell and count as inflows.
                                    direc = dirGrid(x + y * blockW)
                                    'does the upstream cell flow into this cell
                                    If direc = pointerArray(m) Then
                                        pointer = pointer + 1
                                        ' k keeps the last positive ID among the inflows. With
                                        ' exactly one inflow that is its ID; with two or more it
                                        ' is replaced by a new ID below.
                                        If linkGrid(x + y * blockW) > 0 Then
                                            If linkGrid(x + y * blockW) <> CInt(linkNodata) Then
                                                k = linkGrid(x + y * blockW)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next m

                    'add a new value
                    If pointer = 0 Then
                        ' A headwater (no inflow) or a junction (two or more inflows) starts a new
                        ' link from the shared counter: if linkID stood at 7, a junction below
                        ' links 3 and 5 becomes link 8.
                        linkID = linkID + 1
                        k = linkID
                    ElseIf pointer >= 2 Then
                        linkID = linkID + 1
                        k = linkID
                    ElseIf k = 0 Then
                        ' A single inflow with no ID yet defers this cell to a later pass without
                        ' consuming an ID, after the counter is restored.
                        Utilities.RecursionDepth = Utilities.RecursionDepth - 1
                        Return False
                    End If

                    linkGrid(i) = k
                    ' Counted so the driver can stop when a pass labels nothing.
                    updateCount = updateCount + 1

                    'Now move on to the downstream cell
                    direc = dirGrid(i)
                    ' The first two cases end the walk for codes of 0 or below and for the
                    ' direction nodata; Select Case takes the first match, so a negative nodata is
                    ' caught by the first case.
                    Select Case direc
                        Case Is <= 0
                            Exit Select
                        Case CInt(dirNodata)
                            Exit Select
                        Case Is > 0
                            ' log2 of the code gives the step index; an index above 7 ends the
                            ' walk with False.
                            Dim result2 As Integer = CInt(Log(direc) / LN2)

                            If result2 > 7 Then
                                Utilities.RecursionDepth = Utilities.RecursionDepth - 1
                                Return False
                            End If
                            Dim col_next As Integer = col + DX(result2)
                            Dim row_next As Integer = row + dY(result2)
                            If col_next >= 0 And col_next <= blockW - 1 Then
                                ' The next cell must stay in the rows this block owns, iTop to
                                ' blockH - iBottom - 1.
                                If row_next >= iTop And row_next <= blockH - iBottom - 1 Then
                                    result = ETR_CellLink(dirGrid, _
                                                           streamGrid, linkGrid, _
                                                           col_next, row_next, _
                                                           blockW, blockH, _
                                                           streamNodata, linkNodata, _
                                                           dirNodata, iTop, iBottom, _
                                                           linkID, updateCount)
                                End If
                            End If
                    End Select
                    ' True reports that this cell was labelled, whatever the downstream call
                    ' returned.
                    result = True
                End If
            End If
            '
            Utilities.RecursionDepth = Utilities.RecursionDepth - 1
            Return result
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Converts a stream raster into line features. It labels links into a temporary Int32 raster
    ''' with ETR_StreamLink and marks nodes into a second one with ETR_StreamNodes. It then reads
    ''' links, nodes and directions in row blocks and passes each block, with its cell-centre
    ''' coordinates, to ETR_WriteStreamFeatures together with the aStreams array that
    ''' ETR_WriteStreams later writes to streamLayer. Node points are written too when nodeLayer is
    ''' given. The Finally block deletes both temporary rasters on every exit.
    ''' </summary>
    Public Function ETR_StreamRasterToFeatures(ByRef streamRaster As clsRaster, _
                                           ByRef dirRaster As clsRaster, _
                                           ByRef streamLayer As clsLayer, _
                                           ByRef nodeLayer As clsLayer, _
                                           ByRef frmProg As frmRun) As Boolean

        Dim iSteps As Integer
        Dim bOK As Boolean
        Dim iProgress As Integer
        Dim aDir() As Integer
        Dim aStream() As Integer
        Dim linkUL As clsRaster
        Dim aNode() As Integer
        Dim nodeUL As clsRaster
        Dim iPct As Integer
        Dim iStep As Integer
        Dim aLink(0) As Integer
        ReDim aStream(0)
        ReDim aNode(0)
        ReDim aDir(0)
        Dim linkID As Integer = 0
        linkUL = Nothing
        nodeUL = Nothing
        iStep = 1
        iPct = 0
        '
        Try
            '
            If Not frmProg Is Nothing Then
                Dim iResult As Integer = 100
                Utilities.ETR_InitSteps(iResult, iSteps, iStep)
                frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, iSteps, iStep)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            '
            Dim blockX As Integer = streamRaster.sizeX
            Dim blockY As Integer = streamRaster.sizeY
            '
            Dim cellSize As Double = streamRaster.cellSize
            Dim outNoData As Double = streamRaster.bandList(0).noDataValue
            Dim dirNo As Double = dirRaster.bandList(0).noDataValue
            '
            'First use stream cell as link ID and compute node raster
            Dim tempFolder As String = Utilities.getTempDir()
            Dim linkName As String = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), String.Empty)
            Dim linkFile As String = tempFolder + ResourceStrings.GetString(4235) + linkName
            linkUL = New clsRaster
            ' The smallest Int32 value is the nodata of the temporary link raster, and the same
            ' value is used for the node raster; link and node numbers are positive, so they never
            ' equal it.
            Dim linkNoData As Double = -2147483648.0
            bOK = linkUL.createFromRaster(linkFile, streamRaster, 1, linkNoData, DataType.GDT_Int32)
            If Not bOK Then Return False
            ' The number of link IDs given out is kept to size aStreams below.
            Dim resultStreamNodeCount As Integer = ETR_StreamLink(streamRaster, dirRaster, linkUL, frmProg)
            If Not bOK Then Return False
            '
            'create node raster
            Dim nodeName As String = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), String.Empty)
            Dim nodeFile As String = tempFolder + ResourceStrings.GetString(4235) + nodeName
            nodeUL = New clsRaster
            Dim nodeNoData As Double = -2147483648.0
            bOK = nodeUL.createFromRaster(nodeFile, streamRaster, 1, nodeNoData, DataType.GDT_Int32)
            If Not bOK Then Return False
            ' Nodes are numbered from the stream raster itself, not from the link labels.
            bOK = ETR_StreamNodes(streamRaster, dirRaster, nodeUL, frmProg)
            If Not bOK Then Return False

            '
            'get the most number of rows we can break the block into
            Dim aX() As Double
            ReDim aX(0)
            Dim aY() As Double
            ReDim aY(0)
            Dim limBlock As Integer = (1024 * 1024 * 4)
            Dim blockSize As Integer = limBlock \ blockX
            Dim iBlocks As Integer
            ' Blocks hold whole rows of about four million cells in total; with blockX 10000 that
            ' is 419 rows.
            iBlocks = blockY \ blockSize
            'get some georeferencing variables
            Dim xCell As Double = streamRaster.cellSize
            Dim xStart As Double = streamRaster.xMin
            Dim yStart As Double = streamRaster.yMax
            ReDim aX(blockX - 1)
            Dim iCol As Integer
            For iCol = 0 To blockX - 1
                ' Every block spans all columns, so the column-centre x values are computed once;
                ' column 0 of a raster starting at x 500 with 10-unit cells is centred at 505.
                aX(iCol) = xStart + (iCol + 0.5) * xCell
            Next iCol
            'dim the stream array
            Dim aStreams() As clsStream
            ' ReDim gives indexes 0 to the link count, one more element than the number of IDs, so
            ' every ID from 1 up has a slot.
            ReDim aStreams(resultStreamNodeCount)
            Dim iTotal As Long = 0
            iPct = 0
            Dim iStart As Integer
            Dim iSize As Integer
            Dim iRow As Integer
            '
            For i As Integer = 0 To iBlocks 'block loop
                'update the progress monitor
                If Not frmProg Is Nothing Then
                    If iBlocks = 0 Then
                        iProgress = 50
                    Else
                        iProgress = CInt(iTotal * 100 \ iBlocks)
                    End If

                    If (iProgress - iPct) >= iStep Then
                        iPct = (iProgress \ iStep) * iStep
                        frmProg.updateProgress(ResourceStrings.GetString(13882), iPct.ToString + ResourceStrings.GetString(7394), iPct)
                    End If
                End If
                '
                iStart = i * blockSize 'row offset
                iSize = blockSize
                'if the remaining rows < block size, then decrease block size to last row
                If iStart + iSize >= blockY Then
                    ' Each read takes iSize + 1 rows. Inner blocks read blockSize + 1 rows, so
                    ' their last row is also the next block's first. In the last block iSize is
                    ' one less than the rows left, so the read ends at the bottom row. With
                    ' blockSize 419 and blockY 1000, the blocks read rows 0 to 419, 419 to 838 and
                    ' 838 to 999.
                    iSize = blockY - iStart - 1
                End If
                '
                'read the link ID block
                bOK = RasterUtilities.ETR_RedimInteger(aStream, blockX, iSize + 1)
                bOK = linkUL.readBlock(0, iStart, blockX, iSize + 1, aStream)
                'read the node block
                bOK = RasterUtilities.ETR_RedimInteger(aNode, blockX, iSize + 1)
                bOK = nodeUL.readBlock(0, iStart, blockX, iSize + 1, aNode)
                'read the direction block
                bOK = RasterUtilities.ETR_RedimInteger(aDir, blockX, iSize + 1)
                bOK = dirRaster.readBlock(0, iStart, blockX, iSize + 1, aDir)
                'define ay (row y coords)
                ReDim aY(iSize)
                For iRow = 0 To iSize
                    ' Row-centre y values for this block use the same cell size as x, so square
                    ' cells are taken for granted.
                    aY(iRow) = yStart - (iStart + iRow + 0.5) * xCell
                Next
                ' The node block is written back right after this call, so changes the call makes
                ' to aNode reach the node raster that ETR_WriteStreamNodes reads later.
                bOK = ETR_WriteStreamFeatures(aStream, aNode, aDir, aX, aY, aStreams, linkNoData, nodeNoData, dirNo)
                'write the node block back
                bOK = nodeUL.writeBlock(0, iStart, blockX, iSize + 1, aNode)
                iTotal = iTotal + 1
            Next i 'block loop
            '
            Dim iWriteStreams As Integer = ETR_WriteStreams(streamLayer, aStreams, frmProg)

            ' Flushes the stream features; the count returned by ETR_WriteStreams is not part of
            ' the result.
            Dim iResult1 As Integer = streamLayer.hLayer.SyncToDisk()

            'write the stream nodes if a node layer is given
            If Not nodeLayer Is Nothing Then
                ' Node points come from nodeUL, which by now includes the node blocks written back
                ' during the block loop.
                iWriteStreams = ETR_WriteStreamNodes(nodeUL, nodeLayer, frmProg)
            End If
            Dim bOK2 As Boolean = linkUL.SaveStatistics()
            Dim bOK3 As Boolean = nodeUL.SaveStatistics()

            ' bOK holds the result of the last node-block write.
            Return bOK

        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.getStackTrace(), ResourceStrings.GetString(13917), False)
            Return False
        Finally
            If Not linkUL Is Nothing Then
                ' Because the deletes sit in Finally, the temporary rasters are removed after
                ' success, after each early return and after a logged exception.
                linkUL.deleteRaster()
            End If
            If Not nodeUL Is Nothing Then
                Dim bOK01 As Boolean = nodeUL.deleteRaster
            End If
        End Try

    End Function

    ''' <summary>
    ''' Numbers stream nodes in outRaster. A stream cell becomes a node when its direction is 0, or
    ''' when it has no inflowing stream neighbour or two or more, and nodes are numbered 1, 2, 3 in
    ''' row-major scan order, continuing across blocks. Stream cells with exactly one inflow, stream
    ''' cells whose direction equals the direction nodata, and non-stream cells keep whatever
    ''' outRaster already held. Each test reads only a cell and its eight neighbours, so one pass is
    ''' enough and no recursion is used.
    ''' </summary>
    Public Function ETR_StreamNodes(ByRef streamRaster As clsRaster, _
                                       ByRef dirRaster As clsRaster, _
                                       ByRef outRaster As clsRaster, _
                                       ByRef frmProg As frmRun) As Boolean
        '
        Dim streamNodeCount As Integer
        Dim iSteps As Integer
        Dim bOK As Boolean
        Dim iCell As Integer
        Dim iProgress As Integer
        Dim aDir() As Integer
        Dim pntr As Integer
        Dim upcount As Integer
        Dim iStep As Integer
        Dim iCount As Integer
        Dim aNode() As Integer
        Dim aStrm() As Integer
        ReDim aStrm(0)
        ReDim aNode(0)
        ReDim aDir(0)
        Dim ID As Integer
        Dim iTotal As Integer = 0
        Dim iCounter As Integer
        iCounter = 0
        iStep = 1
        iCount = 0
        Try
            '
            If Not frmProg Is Nothing Then
                Dim iResult As Integer = 100
                Utilities.ETR_InitSteps(iResult, iSteps, iStep)
                frmProg.initStep(ResourceStrings.GetString(13970), ResourceStrings.GetString(7182), 0, iSteps, iStep)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            '
            'get the raster size
            Dim blockX As Integer = streamRaster.sizeX
            Dim blockY As Integer = streamRaster.sizeY
            Dim cellSize As Double = streamRaster.cellSize
            Dim inNoData As Double = streamRaster.bandList(0).noDataValue
            Dim outNoData As Double = outRaster.bandList(0).noDataValue
            Dim dirNo As Double = dirRaster.bandList(0).noDataValue
            '
            'redimension the arrays to hold the raster data
            bOK = RasterUtilities.ETR_RedimInteger(aStrm, blockX, blockY)
            If bOK Then
                bOK = RasterUtilities.ETR_RedimInteger(aDir, blockX, blockY)
                If bOK Then
                    bOK = RasterUtilities.ETR_RedimInteger(aNode, blockX, blockY)
                End If
            End If

            If bOK Then
                'read the Stream ID raster block
                bOK = streamRaster.readBlock(0, 0, blockX, blockY, aStrm)
                If Not bOK Then
                    Return False
                End If
                '
                'read the direction raster block
                bOK = dirRaster.readBlock(0, 0, blockX, blockY, aDir)
                If Not bOK Then
                    Return False
                End If
                '
                'read the output raster block
                bOK = outRaster.readBlock(0, 0, blockX, blockY, aNode)
                ' aNode was read from outRaster, so only node cells are overwritten and every
                ' other cell keeps its stored value.
                Dim counter As Long = 0
                'for each row in the block
                For startY As Integer = 0 To blockY - 1
                    '
                    'update the progress monitor
                    If Not frmProg Is Nothing Then
                        iProgress = CInt(counter * 100 \ blockY)
                        If (iProgress - iCount) >= iStep Then
                            iCount = (iProgress \ iStep) * iStep
                            frmProg.updateProgress("", iCount.ToString + ResourceStrings.GetString(7394), iCount)
                        End If
                    End If
                    '
                    'for each column
                    For startX As Integer = 0 To blockX - 1
                        'get the cell index
                        iCell = startX + startY * blockX
                        'get the stream ID value
                        ID = aStrm(iCell)
                        'if not nodata
                        If ID <> CInt(inNoData) Then
                            'get the direction value
                            pntr = aDir(iCell)
                            'if direction = 0
                            If pntr = 0 Then
                                'add a node to the stream
                                streamNodeCount = streamNodeCount + 1
                                ' An outlet cell with direction 0 is a node whatever its inflows.
                                aNode(iCell) = streamNodeCount
                            ElseIf pntr = CInt(dirNo) Then
                            Else
                                'otherwise
                                upcount = 0
                                'find number of upstream cells
                                For x As Integer = 0 To 7
                                    ' Each neighbour inside the raster that is a stream cell and
                                    ' whose code matches pointerArray(x) drains here and counts
                                    ' toward upcount.
                                    Dim j As Integer = startX + DX(x)
                                    Dim l As Integer = startY + dY(x)
                                    If (j >= 0 And j <= blockX - 1) Then
                                        If (l >= 0 And l <= blockY - 1) Then
                                            ID = aStrm(j + l * blockX)
                                            If ID <> CInt(inNoData) Then
                                                pntr = aDir(j + l * blockX)
                                                If pntr = pointerArray(x) Then
                                                    upcount = upcount + 1
                                                End If
                                            End If
                                        End If
                                    End If
                                Next x

                                ' A cell fed by three stream neighbours is a junction node, a cell
                                ' fed by one is an ordinary link cell and gets no node, and a cell
                                ' fed by none is a headwater node.
                                If upcount = 0 Then
                                    'if no upstream cells, add a node
                                    streamNodeCount = streamNodeCount + 1
                                    aNode(iCell) = streamNodeCount

                                ElseIf upcount >= 2 Then
                                    'if two or more upstream cells, add a node
                                    streamNodeCount = streamNodeCount + 1
                                    aNode(iCell) = streamNodeCount
                                End If

                            End If

                        End If
                    Next startX
                    '
                    counter = counter + 1
                Next startY

                'write the block of data to the output raster
                bOK = outRaster.writeBlock(0, 0, blockX, blockY, aNode)
            Else

                ReDim aStrm(0)
                ReDim aNode(0)
                ReDim aDir(0)
                ' This path makes one pass over the blocks, since no node depends on another
                ' node's result.
                Dim iPass As Integer = 0
                iTotal = 0
                Dim dStep As Integer = 4 * 1024 * 1024 \ blockX
                Dim iBlocks As Integer = blockY \ dStep
                Dim counter As Long = 0
                iTotal = 0
                iPass = iPass + 1
                counter = 0
                Dim iTop As Integer
                Dim iFeedback As Integer
                '
                'For each block
                For i As Integer = 0 To iBlocks
                    '
                    'update the progress monitor
                    If Not frmProg Is Nothing Then
                        If iBlocks = 0 Then
                            iProgress = 50
                        Else
                            iProgress = CInt(counter * 100 \ iBlocks)
                        End If
                        If (iProgress - iCount) >= iStep Then
                            iCount = (iProgress \ iStep) * iStep
                            frmProg.updateProgress("", iCount.ToString + ResourceStrings.GetString(7394), iCount)
                        End If
                    End If
                    '
                    'get the block start row
                    Dim startRow As Integer = i * dStep
                    Dim iUpper As Integer = dStep
                    ' Inner blocks carry one overlap row above and one below so that neighbour
                    ' tests at block edges see the adjacent rows; the first and last blocks have
                    ' none on their outer side.
                    If startRow = 0 Then
                        iTop = 0
                    Else
                        iTop = 1
                    End If
                    If startRow + iUpper >= blockY Then
                        iUpper = blockY - startRow
                        iFeedback = 0
                    Else
                        iFeedback = 1
                    End If

                    Dim firstRow As Integer = startRow - iTop
                    ' With dStep 419 and blockY 1000, block 1 reads rows 418 to 838 and tests
                    ' local rows 1 to 419.
                    Dim nRows As Integer = iUpper + iTop + iFeedback
                    ReDim aStrm(0 To blockX * nRows - 1)
                    ReDim aNode(0 To blockX * nRows - 1)
                    ReDim aDir(0 To blockX * nRows - 1)
                    bOK = streamRaster.readBlock(0, firstRow, blockX, nRows, aStrm)
                    bOK = outRaster.readBlock(0, firstRow, blockX, nRows, aNode)
                    bOK = dirRaster.readBlock(0, firstRow, blockX, nRows, aDir)
                    If Not bOK Then
                        Return False
                    End If
                    '
                    'for each row in the block
                    For iRow As Integer = iTop To iTop + iUpper - 1
                        '
                        'for each column in the row
                        For iCol As Integer = 0 To blockX - 1
                            'get the cell in the block
                            iCell = iCol + iRow * blockX
                            ID = aStrm(iCell)
                            If ID <> CInt(inNoData) Then
                                pntr = aDir(iCell)
                                ' Cells are tested only in the block's own rows, and those rows do
                                ' not overlap from block to block, so each raster row is tested
                                ' once and the numbering stays unique.
                                If pntr = 0 Then
                                    streamNodeCount = streamNodeCount + 1
                                    aNode(iCell) = streamNodeCount
                                ElseIf pntr <> CInt(dirNo) Then
                                    upcount = 0
                                    For x As Integer = 0 To 7
                                        Dim j As Integer = iCol + DX(x)
                                        Dim l As Integer = iRow + dY(x)
                                        If (j >= 0 And j <= blockX - 1) Then
                                            ' Neighbour rows are bounded by nRows, so the overlap
                                            ' rows supply inflows from the adjacent blocks.
                                            If (l >= 0 And l <= nRows - 1) Then
                                                ID = aStrm(j + l * blockX)
                                                If ID <> CInt(inNoData) Then
                                                    pntr = aDir(j + l * blockX)
                                                    If pntr = pointerArray(x) Then
                                                        upcount = upcount + 1
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next x
                                    If upcount = 0 Then
                                        'add a node if no upstream cells
                                        streamNodeCount = streamNodeCount + 1
                                        aNode(iCell) = streamNodeCount
                                    ElseIf upcount >= 2 Then
                                        'add a node if two or more
                                        streamNodeCount = streamNodeCount + 1
                                        aNode(iCell) = streamNodeCount
                                    End If
                                End If
                            End If
                        Next iCol
                    Next iRow
                    '
                    bOK = outRaster.writeBlock(0, firstRow, blockX, nRows, aNode)
                    ' A failed write stops the method; the overlap rows were only read, so writing
                    ' them back leaves the rows of neighbouring blocks as they were.
                    If Not bOK Then
                        Return False
                    End If

                    counter = counter + 1
                Next i

            End If 'bOK

            'return the result
            Return bOK

        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.getStackTrace(), ResourceStrings.GetString(14003), False)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Writes one line feature per clsStream entry that yields at least two points and returns how
    ''' many were created, or 0 if an exception occurs. A stream with a single segment is written as
    ''' that segment; a stream with several is chained into one path from its start point, and
    ''' segments that never connect to that path are left out. StreamId, fromNode and toNode go into
    ''' their fields when the layer has them.
    ''' </summary>
    Public Function ETR_WriteStreams(ByRef outLayer As clsLayer, ByRef streamArray() As clsStream, ByRef frmProg As frmRun) As Integer
        'Now copy the newly filled streams object to the stream layer
        Dim iSteps As Integer
        Dim iProg As Integer
        Dim defn As FeatureDefn
        Dim iStepCount As Integer
        Dim outGeom As Geometry = Nothing
        defn = outLayer.hLayer.GetLayerDefn()
        iStepCount = 0
        Dim newFeature As Feature
        Dim tmpSeg As List(Of clsTopPnt)
        Dim iTotal As Integer
        Dim iStep As Integer = 1
        iTotal = 0
        Dim cellSize As Double
        Dim iResult As Integer
        Dim iResult2 As Integer
        Try
            If Not frmProg Is Nothing Then
                Dim iInit As Integer = 100
                Utilities.ETR_InitSteps(iInit, iSteps, iStep)
                frmProg.initStep(ResourceStrings.GetString(14034), ResourceStrings.GetString(7182), 0, iSteps, iStep)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            '
            'get the field index values
            Dim fID As Integer = defn.GetFieldIndex(ResourceStrings.GetString(14073))
            Dim fFromNode As Integer = defn.GetFieldIndex(ResourceStrings.GetString(14092))
            ' Field indexes are looked up once; an index below 0 skips that attribute for every
            ' feature.
            Dim fToNode As Integer = defn.GetFieldIndex(ResourceStrings.GetString(14111))
            '
            'make sure the stream layer is reset to first feature
            outLayer.hLayer.ResetReading()
            Dim iStatus As Integer
            For j As Integer = 0 To streamArray.Length - 1
                If Not frmProg Is Nothing Then
                    ' Progress follows the array index, so with 200 entries, entry 50 shows 25
                    ' percent.
                    iProg = (j * 100) \ streamArray.Length
                    If (iProg - iTotal) >= iStep Then
                        iTotal = (iProg \ iStep) * iStep
                        frmProg.updateProgress("", iTotal.ToString + ResourceStrings.GetString(7394), iTotal)
                    End If
                End If

                Dim oStream As clsStream
                oStream = streamArray(j)
                ' Entries left as Nothing produce no feature.
                If Not oStream Is Nothing Then
                    Dim sgmList As List(Of List(Of clsTopPnt)) = oStream.segmentList
                    If sgmList.Count = 1 Then
                        Dim FirstPath As List(Of clsTopPnt) = sgmList.First
                        Dim cnt As Integer = FirstPath.Count
                        ' A single segment needs at least two points to form a line.
                        If cnt > 1 Then
                            'create a line string
                            outGeom = New Geometry(wkbGeometryType.wkbLineString)
                            For pnt As Integer = 0 To FirstPath.Count - 1
                                outGeom.AddPoint(FirstPath(pnt).x, FirstPath(pnt).y, 0.0)
                            Next
                            'create a new feature
                            newFeature = New Feature(defn)
                            cellSize = outGeom.Length
                            'set the geometry to this feature
                            newFeature.SetGeometry(outGeom)
                            'add the attributes
                            If fID >= 0 Then
                                newFeature.SetField(fID, oStream.StreamId)
                            End If
                            If fFromNode >= 0 Then
                                newFeature.SetField(fFromNode, oStream.fromNode)
                            End If
                            If fToNode >= 0 Then
                                newFeature.SetField(fToNode, oStream.toNode)
                            End If

                            iResult = outLayer.hLayer.CreateFeature(newFeature)
                            outGeom.Dispose()
                            newFeature.Dispose()
                            iStepCount = iStepCount + 1
                        End If 'cnt <=1
                    ElseIf sgmList.Count <> 0 Then 'sgmList.Count = 1
                        ' Chaining starts from the stream's recorded start point, so its segments
                        ' are joined only if one of them begins exactly there.
                        Dim currentX As Double = oStream.startX
                        Dim currentY As Double = oStream.startY
                        Dim notfnd As Boolean = False
                        'make a new list for the mainpath
                        Dim mainPath As New List(Of clsTopPnt)
                        mainPath.Add(New clsTopPnt(currentX, currentY, 0))
                        ' Each scan walks all remaining segments. A segment whose first point
                        ' equals the current end is appended without that duplicate first point,
                        ' and the end moves to its last point, so several segments can be chained
                        ' in one scan. notfnd is set True when a segment was appended, and scans
                        ' repeat until one finds nothing. Points are compared with exact Double
                        ' equality. With segments (0,0)-(1,0) and (1,0)-(2,1) and a start of
                        ' (0,0), the path becomes (0,0), (1,0), (2,1).
                        Do
                            notfnd = False
                            'find the path that has a matching point
                            For iPath As Integer = 0 To sgmList.Count - 1
                                ' Cleared entries are skipped, so a segment is appended at most
                                ' once and a closed ring of segments cannot repeat forever.
                                If Not sgmList(iPath) Is Nothing Then
                                    'get the current path
                                    tmpSeg = sgmList(iPath)
                                    'see if the start point matches the current point
                                    If tmpSeg.First.x = currentX Then
                                        If tmpSeg.First.y = currentY Then
                                            For pnt As Integer = 1 To tmpSeg.Count - 1
                                                'add this point to the mainpath
                                                mainPath.Add(tmpSeg(pnt))
                                            Next
                                            'remove this segment path from the collection
                                            sgmList(iPath) = Nothing
                                            currentX = mainPath.Last.x
                                            currentY = mainPath.Last.y
                                            'indicate that a match has been found
                                            notfnd = True
                                        End If

                                    End If

                                End If
                            Next
                        Loop While notfnd
                        ' If no segment began at the start point, mainPath holds only that point
                        ' and no feature is written.
                        If mainPath.Count > 1 Then
                            'create a line string
                            outGeom = New Geometry(wkbGeometryType.wkbLineString)
                            For pnt As Integer = 0 To mainPath.Count - 1
                                outGeom.AddPoint(mainPath(pnt).x, mainPath(pnt).y, 0.0)
                            Next
                            'create a new feature
                            newFeature = New Feature(defn)
                            cellSize = outGeom.Length
                            'set the geometry to this feature
                            iStatus = newFeature.SetGeometry(outGeom)
                            'add the attributes
                            If fID >= 0 Then
                                newFeature.SetField(fID, oStream.StreamId)
                            End If
                            If fFromNode >= 0 Then
                                newFeature.SetField(fFromNode, oStream.fromNode)
                            End If
                            If fToNode >= 0 Then
                                newFeature.SetField(fToNode, oStream.toNode)
                            End If

                            iResult2 = outLayer.hLayer.CreateFeature(newFeature)
                            outGeom.Dispose()
                            newFeature.Dispose()
                            iStepCount = iStepCount + 1
                        End If 'mainpath
                    End If 'sgmList.count <> 0
                End If
            Next
            ' Only created features are counted, not entries skipped for having too few points.
            Return iStepCount
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Writes a point feature at the centre of every node-raster cell holding a positive value
    ''' other than the band nodata. The cell value is used as the point's z and, when the field
    ''' exists, as its field value. Returns the number of points written, or -1 when the in-memory
    ''' read fails or an exception is logged.
    ''' </summary>
    Public Function ETR_WriteStreamNodes(ByRef inRaster As clsRaster, _
                                         ByRef outLayer As clsLayer, _
                                         ByRef frmProg As frmRun) As Integer
        '
        Dim iSteps As Integer
        Dim bOK As Boolean
        Dim iCell As Integer
        Dim iProgress As Integer
        Dim cellValue As Single
        Dim oField As FeatureDefn
        Dim iPct(0) As Single
        Dim fID1 As Integer
        Dim iResult As Integer
        Dim outletCount As Integer
        Dim nodeID As Integer = 0
        Dim iOutlet As Feature
        Dim outGeom As Geometry = Nothing

        oField = outLayer.hLayer.GetLayerDefn
        ' Field index looked up once; a negative value skips the field for every point.
        fID1 = oField.GetFieldIndex(ResourceStrings.GetString(14126))
        outletCount = 0

        Dim lastProgress As Integer
        Dim iStep As Integer = 1
        lastProgress = 0
        '
        Try
            '
            'initialize progress monitor
            If Not frmProg Is Nothing Then
                Dim iInit As Integer = 100
                Utilities.ETR_InitSteps(iInit, iSteps, iStep)
                frmProg.initStep(ResourceStrings.GetString(14141), ResourceStrings.GetString(7182), 0, iSteps, iStep)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            '
            'get the raster size
            Dim blockX As Integer = inRaster.sizeX
            Dim blockY As Integer = inRaster.sizeY
            Dim cellSize As Double = inRaster.cellSize
            Dim inNoData As Double = inRaster.bandList(0).noDataValue
            '
            'redimension the arrays to hold the raster data
            bOK = RasterUtilities.ETR_RedimSingle(iPct, blockX, blockY)
            Dim iCol As Integer
            If bOK Then
                '
                'read the node band
                bOK = inRaster.readBlock(0, 0, blockX, blockY, iPct)
                '
                If Not bOK Then
                    Return -1
                End If
                '
                Dim iRow As Integer
                Dim counter As Long = 0
                'For each row in the raster block
                For iRow = 0 To blockY - 1
                    '
                    'update the progress monitor
                    If Not frmProg Is Nothing Then
                        iProgress = CInt(counter * 100 \ blockY)
                        If (iProgress - lastProgress) >= iStep Then
                            lastProgress = (iProgress \ iStep) * iStep
                            frmProg.updateProgress("", lastProgress.ToString + ResourceStrings.GetString(7394), lastProgress)
                        End If
                    End If
                    '
                    'check each cell
                    For iCol = 0 To blockX - 1
                        iCell = iCol + iRow * blockX
                        cellValue = iPct(iCell)
                        '
                        'if cell is > 0 and not equal to the NoData value, then write point feature
                        If cellValue > 0 Then
                            ' The positive-value test before this excludes 0 and negative nodata
                            ' values such as the smallest Int32 used by
                            ' ETR_StreamRasterToFeatures; this second test covers a positive
                            ' nodata.
                            If cellValue <> CInt(inNoData) Then
                                'add a point feature to the nodes layer
                                nodeID = CInt(cellValue)
                                Dim center_x As Double = inRaster.xMin + (iCol + 0.5) * cellSize
                                ' Centre y counts rows down from yMax; with yMax 900 and cellSize
                                ' 10, row 0 is centred at 895.
                                Dim center_y As Double = inRaster.yMax - (iRow + 0.5) * cellSize
                                outGeom = New Geometry(wkbGeometryType.wkbPoint)
                                outGeom.AddPoint(center_x, center_y, nodeID)
                                iOutlet = New Feature(oField)
                                iResult = iOutlet.SetGeometry(outGeom)
                                If fID1 >= 0 Then
                                    iOutlet.SetField(fID1, nodeID)
                                End If
                                iResult = outLayer.hLayer.CreateFeature(iOutlet)
                                ' Counts the points written, which is the return value.
                                outletCount = outletCount + 1
                                outGeom.Dispose()
                                iOutlet.Dispose()
                            End If
                        End If
                        '
                    Next iCol
                    '
                    counter = counter + 1
                Next iRow
            Else

                'redimension the arrays to hold the raster data
                ReDim iPct(0)
                'get the limit of the readblock array
                Dim limBlock As Integer = (1024 * 1024 * 4)

                'calculate the number of blocks
                Dim blockSize As Integer = limBlock \ blockX
                Dim iBlocks As Integer
                ' Row blocks hold about four million cells, and the loop runs iBlocks + 1 times so
                ' the remainder rows are read; each point depends only on its own cell, so blocks
                ' need no overlap.
                iBlocks = blockY \ blockSize
                Dim counter As Long = 0
                For i As Integer = 0 To iBlocks
                    '
                    'update the progress monitor
                    If Not frmProg Is Nothing Then
                        If iBlocks = 0 Then
                            iProgress = 50
                        Else
                            iProgress = CInt(counter * 100 \ iBlocks)
                        End If
                        If (iProgress - lastProgress) >= iStep Then
                            If (iProgress - lastProgress) >= iStep Then
                                lastProgress = (iProgress \ iStep) * iStep
                                frmProg.updateProgress("", lastProgress.ToString + ResourceStrings.GetString(7394), lastProgress)
                            End If
                        End If
                    End If
                    '
                    'get the block start row
                    Dim startRow As Integer = i * blockSize
                    Dim iUpper As Integer = blockSize
                    If startRow + iUpper >= blockY Then
                        iUpper = blockY - startRow
                    End If
                    '
                    'redimension the arrays to hold the raster data
                    ReDim iPct(0 To blockX * iUpper - 1)
                    '
                    'read this block of data
                    bOK = inRaster.readBlock(0, startRow, blockX, iUpper, iPct)
                    '
                    Dim iRow As Integer
                    'For each row in the block
                    For iRow = 0 To iUpper - 1
                        '
                        'check each cell
                        For iCol = 0 To blockX - 1
                            iCell = iCol + iRow * blockX
                            cellValue = iPct(iCell)
                            '
                            'if cell is > 0 and not equal to the NoData value, then write point feature
                            If cellValue > 0 Then
                                If cellValue <> CInt(inNoData) Then
                                    'add a point feature to the nodes layer
                                    nodeID = CInt(cellValue)
                                    Dim center_x As Double = inRaster.xMin + (iCol + 0.5) * cellSize
                                    ' startRow is added back because iRow counts rows within the
                                    ' block.
                                    Dim center_y As Double = inRaster.yMax - (iRow + startRow + 0.5) * cellSize
                                    outGeom = New Geometry(wkbGeometryType.wkbPoint)
                                    outGeom.AddPoint(center_x, center_y, nodeID)
                                    iOutlet = New Feature(oField)
                                    iResult = iOutlet.SetGeometry(outGeom)
                                    If fID1 >= 0 Then
                                        iOutlet.SetField(fID1, nodeID)
                                    End If
                                    iResult = outLayer.hLayer.CreateFeature(iOutlet)
                                    outletCount = outletCount + 1
                                    outGeom.Dispose()
                                    iOutlet.Dispose()
                                End If
                            End If
                        Next iCol
                    Next iRow
                    '
                    counter = counter + 1
                Next i

            End If 'bOK

            ' Flushes the point features before the count is returned.
            outLayer.hLayer.SyncToDisk()
            Return outletCount
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.getStackTrace(), ResourceStrings.GetString(14174), False)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Moves each point feature of outLayer in place to a cell of inRaster chosen by sOption within
    ''' dDistance, and stores the distance moved in the looked-up field when the layer has it. The
    ''' first option snaps to the nearest cell holding a positive value other than nodata, unless
    ''' the point's own cell already holds one. The second moves to the lowest value in range below
    ''' the point's own cell, the third to the highest above it. A point outside the extent, or an
    ''' option matching no case, stays put with a distance of 0.
    ''' </summary>
    Public Function ETR_SnapPourPoints(ByRef inRaster As clsRaster, _
                                    ByRef outLayer As clsLayer, _
                                    ByVal sOption As String, ByVal dDistance As Double, _
                                    ByRef frmProg As frmRun) As Boolean
        '
        Dim xCoorMin As Integer
        Dim yCoorMin As Integer
        Dim iTotal As Integer
        Dim iPct As Integer
        Dim bOK As Boolean
        Dim UseFrm As Boolean
        Dim index As Integer
        Dim iRead As Integer
        Dim iSingle(0) As Single
        Dim xCoorUL As Integer
        Dim xOffset As Integer
        Dim yCoorUL As Integer
        Dim yOffset As Integer
        Dim outGeom As Geometry
        ' Receives x, y and z from GetPoint; z is put back unchanged when the point is rewritten.
        Dim iSteps(3) As Double
        UseFrm = False
        Dim iStep As Integer = 1
        Try
            If Not frmProg Is Nothing Then
                UseFrm = True
            End If
            '
            'initialize progress monitor
            If UseFrm Then
                Dim iResult As Integer = 100
                Utilities.ETR_InitSteps(iResult, iTotal, iStep)
                frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, iTotal, iStep)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If

            ' The feature count scales the progress, which is checked once per feature.
            Dim iTotFeat As Integer = outLayer.hLayer.GetFeatureCount(0)
            Dim extent As clsExtent = inRaster.getExtent
            Dim iBand As Band = inRaster.bandList(0).band
            Dim dNodata As Double = inRaster.bandList(0).noDataValue
            Dim dCellsize As Double = inRaster.cellSize
            '
            'get the field that receives the snapping distance
            Dim fDef As FeatureDefn = outLayer.hLayer.GetLayerDefn
            ' Field for the distance moved; a negative index means it is not written.
            Dim fHandle As Integer = fDef.GetFieldIndex(ResourceStrings.GetString(5655))
            outLayer.hLayer.ResetReading()
            Dim dDist As Double = 0.0
            Dim gType As wkbGeometryType = outLayer.geometryType
            ' Only point layers, with or without z, are snapped; any other geometry type logs an
            ' entry and returns False without changing any feature.
            If gType = wkbGeometryType.wkbPoint Or gType = wkbGeometryType.wkbPoint25D Then
                'get the feature
                Dim oFeat As Feature = outLayer.hLayer.GetNextFeature
                Dim iCount As Long = 0

                Do Until oFeat Is Nothing
                    'update the progress monitor
                    If UseFrm Then
                        iRead = CInt(iCount * 100 \ iTotFeat)
                        If (iRead - iPct) >= iStep Then
                            ' Cancel is checked only when progress advances by a step, and
                            ' returning then leaves the features already updated as they are.
                            If frmProg.cancelPressed Then
                                Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(8552), "", False)
                                Return False
                            End If
                            iPct = (iRead \ iStep) * iStep
                            frmProg.updateProgress("", iPct.ToString + ResourceStrings.GetString(7394), iPct)
                        End If
                    End If
                    'get the geometry of the feature
                    Dim inPt As Geometry = oFeat.GetGeometryRef
                    'get the point value
                    inPt.GetPoint(0, iSteps)
                    Dim iResultX As Double = iSteps(0)
                    Dim iResultY As Double = iSteps(1)
                    dDist = 0.0
                    Dim dDeviation As Double = 0.0
                    ' is point within extent of raster?
                    If extent.contains(iResultX, iResultY) Then
                        'get the cell of the point
                        xCoorUL = CInt(Math.Floor((iResultX - extent.xMin) / inRaster.cellSize))
                        ' The column counts from xMin and the row from the top: floor((y - yMin) /
                        ' cellSize) counts rows up from the bottom, so it is subtracted from sizeY
                        ' minus 1. With an extent of 0 to 100 on both axes, 10 rows, cellSize 10
                        ' and the point (25, 73), the cell is column 2, row 10 - 7 - 1 = 2.
                        yCoorUL = CInt(inRaster.sizeY - Math.Floor((iResultY - extent.yMin) / inRaster.cellSize)) - 1
                        'find minimum pixel col subregion
                        Dim colMin As Integer = CInt(Math.Floor((iResultX - dDistance - inRaster.xMin) / inRaster.cellSize))
                        If colMin < 0 Then colMin = 0
                        Dim colMax As Integer = CInt(Math.Ceiling((iResultX + dDistance - inRaster.xMin) / inRaster.cellSize))
                        ' The search window is the square of cells covering dDistance on every
                        ' side, clamped to the raster. For the same point with dDistance 15:
                        ' colMin floor(10 / 10) = 1, colMax ceil(40 / 10) = 4.
                        If colMax > (inRaster.sizeX - 1) Then colMax = inRaster.sizeX - 1
                        'find minimum pixel row subregion
                        Dim rowMin As Integer = CInt(Math.Floor((inRaster.yMax - iResultY - dDistance) / inRaster.cellSize))
                        If rowMin < 0 Then rowMin = 0
                        Dim rowMax As Integer = CInt(Math.Ceiling((inRaster.yMax - iResultY + dDistance) / inRaster.cellSize))
                        ' Rows use yMax - y: rowMin floor((100 - 73 - 15) / 10) = 1 and rowMax
                        ' ceil((100 - 73 + 15) / 10) = 5, both clamped to 0 and sizeY - 1.
                        If rowMax > (inRaster.sizeY - 1) Then rowMax = inRaster.sizeY - 1

                        'size the raster read array to the subregion size
                        Dim subColCount As Integer = (colMax - colMin) + 1
                        ' Window size in cells; the example gives 4 columns and 5 rows, read below
                        ' as one block.
                        Dim subRowCount As Integer = (rowMax - rowMin) + 1

                        'redimension the arrays to hold the raster data
                        bOK = RasterUtilities.ETR_RedimSingle(iSingle, subColCount, subRowCount)
                        inRaster.readBlock(colMin, rowMin, subColCount, subRowCount, iSingle)
                        dDeviation = 0.0
                        ' dDist is reset for each point, while dDeviation, the value stored in the
                        ' field, starts at 0, so any path that does not move the point records 0.
                        dDist = dDistance
                        'get the value at the pour point
                        xOffset = xCoorUL - colMin
                        yOffset = yCoorUL - rowMin
                        ' Position of the point's own cell inside the window: offsets 2 - 1 = 1
                        ' and 2 - 1 = 1 give index 1 + 1 * 4 = 5 in the example.
                        index = xOffset + yOffset * subColCount
                        Dim iReadValue As Single = iSingle(index)

                        Select Case LCase(sOption)
                            ' sOption is lower-cased before it is compared with each resource
                            ' string.
                            Case ResourceStrings.GetString(14215)
                                ' if current pourpoint is stream, pourpoint is already snapped
                                If Not (iReadValue = dNodata) And iReadValue > 0 Then
                                    ' Nothing to search: the point keeps its position and
                                    ' dDeviation stays 0.
                                    dDist = 0.0
                                Else
                                    'Initialize minimum distance
                                    xCoorMin = -1
                                    yCoorMin = -1
                                    ' Starting the best distance at dDistance admits only cells
                                    ' strictly closer than dDistance, so window corners farther
                                    ' away are ignored even though they were read.
                                    dDeviation = dDistance

                                    'For each pixel in subregion find the closest stream cell
                                    For iCol As Integer = 0 To subColCount - 1
                                        For iRow As Integer = 0 To subRowCount - 1
                                            index = iCol + iRow * subColCount
                                            iReadValue = iSingle(index)
                                            If iReadValue <> dNodata AndAlso iReadValue > 0 Then
                                                Dim cellX As Double = inRaster.xMin + ((colMin + iCol) + 0.5) * dCellsize
                                                Dim cellY As Double = inRaster.yMax - ((rowMin + iRow) + 0.5) * dCellsize
                                                ' Distance runs from the original point to the cell
                                                ' centre; on a tie the first cell found is kept,
                                                ' scanning column by column.
                                                dDist = Math.Sqrt((iResultX - cellX) * (iResultX - cellX) + (iResultY - cellY) * (iResultY - cellY))
                                                'Is distance < current closest pixel
                                                If (dDist < dDeviation) Then
                                                    'If so set new closest pixel
                                                    xCoorMin = iCol
                                                    yCoorMin = iRow
                                                    dDeviation = dDist
                                                End If
                                            End If

                                        Next iRow
                                    Next iCol
                                    '
                                    If dDeviation < dDistance Then
                                        'If pour is within threshold distance,
                                        'reset pourpoint coordinates
                                        iResultX = inRaster.xMin + ((colMin + xCoorMin) + 0.5) * dCellsize
                                        ' The point moves to the centre of the closest qualifying
                                        ' cell, and dDeviation keeps that distance. If no cell
                                        ' qualified, dDeviation still equals dDistance, so the
                                        ' Else branch records 0 and the point does not move.
                                        iResultY = inRaster.yMax - ((rowMin + yCoorMin) + 0.5) * dCellsize
                                    Else
                                        dDeviation = 0.0
                                    End If
                                End If
                            Case ResourceStrings.GetString(14228)
                                'find the lowest value within the distance
                                Dim iMax As Double = iSingle(index)
                                ' The point's own cell value is the bar to beat. Each qualifying
                                ' cell within dDistance lowers it, so the pick is the lowest value
                                ' in range rather than the nearest lower cell, and on a tie the
                                ' first cell found is kept.
                                Dim iMaxDeviation As Double = iMax
                                dDeviation = 0.0
                                For iCol As Integer = 0 To subColCount - 1
                                    For iRow As Integer = 0 To subRowCount - 1
                                        index = iCol + iRow * subColCount
                                        Dim cellValue As Single = iSingle(index)
                                        If cellValue <> dNodata Then
                                            If cellValue < iMaxDeviation Then
                                                Dim cellX As Double = inRaster.xMin + ((colMin + iCol) + 0.5) * dCellsize
                                                Dim cellY As Double = inRaster.yMax - ((rowMin + iRow) + 0.5) * dCellsize
                                                dDist = Math.Sqrt((iResultX - cellX) * (iResultX - cellX) + (iResultY - cellY) * (iResultY - cellY))
                                                If (dDist < dDistance) Then
                                                    xCoorMin = iCol
                                                    yCoorMin = iRow
                                                    iMaxDeviation = cellValue
                                                    dDeviation = dDist
                                                End If
                                            End If
                                        End If
                                    Next iRow
                                Next iCol
                                ' The point moves only if some cell in range was lower than its
                                ' own; dDeviation then holds that cell's distance.
                                If iMaxDeviation < iMax Then
                                    'set output to new cell coordinates
                                    iResultX = inRaster.xMin + ((colMin + xCoorMin) + 0.5) * dCellsize
                                    iResultY = inRaster.yMax - ((rowMin + yCoorMin) + 0.5) * dCellsize
                                Else
                                    'otherwise indicate that the point did not move
                                    dDeviation = 0.0
                                End If

                            Case ResourceStrings.GetString(14247)
                                'find the highest value within the distance
                                Dim iMin As Double = iSingle(index)
                                ' Mirror of the previous case: the bar rises with each higher cell
                                ' within dDistance, so the pick is the highest value in range.
                                Dim iMinDeviation As Double = iMin
                                dDeviation = 0.0
                                For iCol As Integer = 0 To subColCount - 1
                                    For iRow As Integer = 0 To subRowCount - 1
                                        index = iCol + iRow * subColCount
                                        Dim cellValue As Single = iSingle(index)
                                        If cellValue <> dNodata Then
                                            If cellValue > iMinDeviation Then
                                                Dim cellX As Double = inRaster.xMin + ((colMin + iCol) + 0.5) * dCellsize
                                                Dim cellY As Double = inRaster.yMax - ((rowMin + iRow) + 0.5) * dCellsize
                                                dDist = Math.Sqrt((iResultX - cellX) * (iResultX - cellX) + (iResultY - cellY) * (iResultY - cellY))
                                                If (dDist < dDistance) Then
                                                    xCoorMin = iCol
                                                    yCoorMin = iRow
                                                    iMinDeviation = cellValue
                                                    dDeviation = dDist
                                                End If
                                            End If
                                        End If
                                    Next iRow
                                Next iCol
                                ' Moves only when a higher cell was found; otherwise the point
                                ' stays and records 0.
                                If iMinDeviation > iMin Then
                                    'set output to new cell coordinates
                                    iResultX = inRaster.xMin + ((colMin + xCoorMin) + 0.5) * dCellsize
                                    iResultY = inRaster.yMax - ((rowMin + yCoorMin) + 0.5) * dCellsize
                                Else
                                    'otherwise indicate that the point did not move
                                    dDeviation = 0.0
                                End If
                        End Select
                        outGeom = New Geometry(gType)
                        ' A new point of the layer's geometry type carries the chosen x and y and
                        ' the original z.
                        outGeom.SetPoint(0, iResultX, iResultY, iSteps(2))
                    Else
                        outGeom = New Geometry(gType)
                        ' Points outside the raster extent are rewritten at their original
                        ' position with a distance of 0.
                        outGeom.SetPoint(0, iResultX, iResultY, iSteps(2))
                    End If
                    '
                    If Not outGeom Is Nothing Then
                        oFeat.SetGeometry(outGeom)
                        If fHandle >= 0 Then
                            oFeat.SetField(fHandle, dDeviation)
                        End If
                        ' SetFeature rewrites the existing feature in the layer, so the input
                        ' points themselves are replaced.
                        outLayer.hLayer.SetFeature(oFeat)
                    End If

                    oFeat = outLayer.hLayer.GetNextFeature()
                    iCount = iCount + 1
                Loop
            Else
                Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(10893), ResourceStrings.GetString(14272), False)
                Return False
            End If
            Return True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.getStackTrace(), ResourceStrings.GetString(14272), False)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Seeds outRaster and grows basins from the seeds. Without an outlet layer, every direction-0
    ''' cell of inRaster gets its own number through ETR_CreatePourPoints; with one, its features
    ''' are converted into outRaster by VectorToRasterConverter. The three-argument ETR_Watershed
    ''' then spreads each seed value to the cells that drain to it. A failed seeding step logs an
    ''' entry and returns False without growing.
    ''' </summary>
    Public Function ETR_Watershed(ByRef inRaster As clsRaster, _
                                  ByRef outRaster As clsRaster, _
                                  ByRef outletLayer As clsLayer, _
                                  ByRef frmProg As frmRun) As Boolean

        '
        Try
            Dim bOK As Boolean
            'create the outlet raster from the outlets layer
            If outletLayer Is Nothing Then
                'create source raster or pour point centers
                bOK = ETR_CreatePourPoints(inRaster, outRaster, frmProg)
            Else
                bOK = VectorToRasterConverter.ETR_FeaturesToRaster(outletLayer, outRaster, False, frmProg)
            End If

            'analyse the extracted outlets
            If bOK Then
                bOK = ETR_Watershed(inRaster, outRaster, frmProg)
            Else
                Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(14309), ResourceStrings.GetString(14416), False)
            End If
            Return bOK

        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.getStackTrace(), ResourceStrings.GetString(14416), False)
            Return False
        End Try

    End Function
    '
    Public Function ETR_StreamsAndWatershed( _
                                       ByRef demRaster As clsRaster, _
                                       ByRef outStreamLayer As clsLayer, _
                                       ByVal sOption As String, _
                                       ByVal dThreshold As Double, _
                                       ByRef outNodeLayer As clsLayer, _
                                       ByRef outWatershedRaster As clsRaster, _
                                       ByRef frmProg As frmRun) As Boolean
        '
        Dim iSteps As Integer
        ' ETR_StreamsAndWatershed runs the whole chain from a DEM. It writes D8 directions into a
        ' temporary Int32 raster and accumulation into a temporary Float32 raster by the path
        ' sOption selects. It then thresholds a binary stream raster with dThreshold, builds
        ' stream and node features from it, and optionally grows watershed basins seeded at every
        ' direction-0 cell.
        Dim uaRaster As clsRaster
        Dim bOK As Boolean
        Dim dirRaster As clsRaster = Nothing
        uaRaster = Nothing
        Dim uaTempRaster As clsRaster = Nothing
        Dim iResult As Integer
        Dim iStep As Integer
        Dim uaBinaryRaster As clsRaster = Nothing
        iStep = 1
        iResult = 0
        '
        Try
            '
            If Not frmProg Is Nothing Then
                Dim iInit As Integer = 100
                Utilities.ETR_InitSteps(iInit, iSteps, iStep)
                frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, iSteps, iStep)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            '
            Dim cellCountX As Integer = demRaster.sizeX
            Dim cellCountY As Integer = demRaster.sizeY
            Dim inCellSize As Double = demRaster.cellSize
            Dim inNoData As Double = demRaster.bandList(0).noDataValue
            Dim tempFolder As String = Utilities.getTempDir()
            Dim dirName As String = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), String.Empty)
            Dim dirFile As String = tempFolder + ResourceStrings.GetString(4235) + dirName
            dirRaster = New clsRaster
            ' Int32 direction raster whose nodata is the smallest Int32, a value no direction code
            ' can take.
            bOK = dirRaster.createFromRaster(dirFile, demRaster, 1, -2147483648.0, DataType.GDT_Int32)
            If Not bOK Then Return False
            'calculate the flow direction
            bOK = D8Flow.ETR_FlowDirD8(demRaster, dirRaster, frmProg)
            '
            'create the accumulation raster
            Dim uaName As String = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), String.Empty)
            Dim uaFile As String = tempFolder + ResourceStrings.GetString(4235) + uaName
            uaRaster = New clsRaster
            ' Float32 accumulation raster whose nodata is the most negative finite Single;
            ' ETR_CreateStreamRaster tests nodata before the threshold, so these cells never
            ' become stream.
            bOK = uaRaster.createFromRaster(uaFile, demRaster, 1, -3.4028234663852886E+38, DataType.GDT_Float32)
            If Not bOK Then Return False
            '
            Select Case LCase(sOption)
                ' When sOption, lower-cased, matches this resource string, accumulation comes from
                ' the DinfFlowTools routines, which also receive dThreshold and the D8 direction
                ' raster; any other option uses D8 accumulation from the direction raster.
                Case ResourceStrings.GetString(14443)

                    'calculate the D-infinity direction into a temporary raster
                    Dim outTempName As String = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), String.Empty)
                    Dim outTempFile As String = tempFolder + ResourceStrings.GetString(4235) + outTempName
                    uaTempRaster = New clsRaster
                    ' Temporary Int32 raster that holds the DinfFlowTools direction output before
                    ' the accumulation step reads it.
                    bOK = uaTempRaster.createFromRaster(outTempFile, demRaster, 1, -2147483648.0, DataType.GDT_Int32)
                    '
                    'call the dInfinite function
                    bOK = DinfFlowTools.ETR_FlowDirDinf(demRaster, uaTempRaster, frmProg)
                    '
                    bOK = DinfFlowTools.ETR_FlowAccDinfM(uaTempRaster, uaRaster, dThreshold, dirRaster, frmProg)

                Case Else

                    'calculate the D8 flow accumulation
                    bOK = D8Flow.ETR_FlowAccD8(dirRaster, uaRaster, frmProg)

            End Select

            'create the stream raster
            '
            Dim binaryName As String = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), String.Empty)
            Dim binaryFile As String = tempFolder + ResourceStrings.GetString(4235) + binaryName
            uaBinaryRaster = New clsRaster
            ' Int32 raster for the thresholded streams: stream cells hold 1 and all others the
            ' smallest Int32.
            bOK = uaBinaryRaster.createFromRaster(binaryFile, demRaster, 1, -2147483648.0, DataType.GDT_Int32)
            If Not bOK Then Return False
            'call the create streams function
            bOK = ETR_CreateStreamRaster(uaRaster, uaBinaryRaster, dThreshold, frmProg)
            'call the create feature function
            bOK = ETR_StreamRasterToFeatures(uaBinaryRaster, dirRaster, outStreamLayer, outNodeLayer, frmProg)

            'call the watershed function if output has been specified
            If Not outWatershedRaster Is Nothing Then
                ' Passing Nothing for the outlet layer makes ETR_Watershed seed from every
                ' direction-0 cell; it runs before Finally deletes dirRaster.
                bOK = ETR_Watershed(dirRaster, outWatershedRaster, Nothing, frmProg)
            End If

            ' The value returned is that of the last step run: the watershed when an output raster
            ' is given, otherwise the feature conversion.
            Return bOK

        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.getStackTrace(), ResourceStrings.GetString(14416), False)
            Return False
        Finally
            'clean up
            If Not dirRaster Is Nothing Then
                ' Statistics are saved before each temporary raster is deleted; these steps run
                ' after success, early returns and exceptions alike.
                dirRaster.SaveStatistics()
                dirRaster.deleteRaster()
            End If
            If Not uaRaster Is Nothing Then
                uaRaster.SaveStatistics()
                uaRaster.deleteRaster()
            End If
            If Not uaTempRaster Is Nothing Then
                Dim bOK01 As Boolean = uaTempRaster.SaveStatistics()
                Dim bOK02 As Boolean = uaTempRaster.deleteRaster()
            End If
            If Not uaBinaryRaster Is Nothing Then
                Dim bOk03 As Boolean = uaBinaryRaster.SaveStatistics()
                Dim bOK04 As Boolean = uaBinaryRaster.deleteRaster()
            End If
        End Try
        '
    End Function

    ''' <summary>
    ''' Marks the downstream flow path from one map coordinate: the point's cell in outRaster is
    ''' rasterized as a single seed, and ETR_PointFlow then copies that seed value along the D8 path
    ''' read from inRaster. The column and row come from outRaster's extent and are used directly in
    ''' inRaster's arrays, so both rasters are treated as one grid. A coordinate outside outRaster's
    ''' extent is logged and returns False.
    ''' </summary>
    Public Function ETR_FlowTrace(ByRef inRaster As clsRaster, _
                                     ByRef outRaster As clsRaster, _
                                     ByVal xCoor As Double, ByVal yCoor As Double, _
                                     ByRef frmProg As frmRun) As Boolean
        '
        Dim bOK As Boolean
        Dim iCount As Integer = 0
        '
        Try
            Dim iPoint As clsXYZ
            Dim iList As New List(Of clsXYZ)
            Dim iPoints As clsXYZ()
            '
            Dim xCoorOut As Integer
            Dim yCoorOut As Integer
            Dim cellSize As Double
            Dim rExtent As clsExtent = outRaster.getExtent
            cellSize = outRaster.cellSize
            '
            'load the iList with the pour point
            If rExtent.contains(xCoor, yCoor) Then
                iCount = iCount + 1
                'get the cell of the pour point
                xCoorOut = CInt(Math.Floor((xCoor - rExtent.xMin) / cellSize))
                ' Column and row count from the top-left corner: with xMin 0, yMax 100 and
                ' cellSize 10, the point (25, 73) falls in column 2, row floor(27 / 10) = 2.
                yCoorOut = CInt(Math.Floor((rExtent.yMax - yCoor) / cellSize))
                'add the location to be processed
                iPoint = New clsXYZ(xCoorOut, yCoorOut, 1)
                iList.Add(iPoint)
                iPoints = iList.ToArray
            Else
                Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(14454), ResourceStrings.GetString(14521), False)
                Return False
            End If
            '
            'load the outRaster with value of 1
            If iPoints IsNot Nothing Then
                If iPoints.Length > 0 Then
                    bOK = outRaster.RasterizePoints(iPoints, False, False, frmProg)
                Else
                    Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(14548), ResourceStrings.GetString(14521), False)
                    Return False
                End If
            Else
                Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(14548), ResourceStrings.GetString(14521), False)
                Return False
            End If
            ' Follows the path downstream from the seed, writing into outRaster.
            bOK = ETR_PointFlow(inRaster, outRaster, frmProg)
            Return bOK
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.getStackTrace(), ResourceStrings.GetString(14521), False)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' In memory, each sweep starts ETR_ParticleD8 at every cell holding a value, and a walk stops
    ''' at the first downstream cell that already holds one, so a sweep after the paths are marked
    ''' fills nothing and the loop ends. In blocks, a row-block pass alternates with a column-block
    ''' pass until a pass fills nothing, each inner block edge carrying one overlap row or column.
    ''' </summary>
    Public Function ETR_PointFlow(ByRef inRaster As clsRaster, _
                                       ByRef outRaster As clsRaster, _
                                       ByRef frmProg As frmRun) As Boolean
        'scan the dataset looking for cells that have a value flagged in them
        'when found follow the downstream path and fill it with the same value
        'repeat until no more cells are updated

        Dim iSteps As Integer
        Dim bOK As Boolean
        Dim iCell As Integer
        Dim iProgress As Integer
        Dim dirArray(0) As Integer
        Dim flowPass As Integer
        Dim iOffset As Integer
        Dim flowPointer As Integer
        Dim iStep As Integer
        Dim flowOut(0) As Integer
        iStep = 1
        iOffset = 0
        flowPointer = 0
        flowPass = 0
        Dim iFillCount As Integer
        Dim lCellCount As Long
        '
        Try
            '
            If Not frmProg Is Nothing Then
                Dim iResult As Integer = 100
                Utilities.ETR_InitSteps(iResult, iSteps, iStep)
                frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, iSteps, iStep)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            '
            Dim blockX As Integer = inRaster.sizeX
            Dim blockY As Integer = inRaster.sizeY
            Dim cellSize As Double = inRaster.cellSize
            Dim inNoData As Double = inRaster.bandList(0).noDataValue
            ' fillInt is the output nodata: cells equal to it are empty, and any other value is a
            ' flag to carry downstream.
            Dim fillInt As Double = outRaster.bandList(0).noDataValue
            '
            'redimension the arrays to hold the raster data
            bOK = RasterUtilities.ETR_RedimInteger(dirArray, blockX, blockY)
            If bOK Then
                bOK = RasterUtilities.ETR_RedimInteger(flowOut, blockX, blockY)
            End If
            ' RecursionDepth starts at 0 so the depth limit in ETR_ParticleD8 applies to this run
            ' alone.
            Utilities.RecursionDepth = 0
            If bOK Then
                '
                'read the direction band
                bOK = inRaster.readBlock(0, 0, blockX, blockY, dirArray)
                If bOK Then
                    'read the flow output band
                    bOK = outRaster.readBlock(0, 0, blockX, blockY, flowOut)
                    If Not bOK Then
                        Return False
                    End If
                Else
                    Return False
                End If
                '
                lCellCount = 0
                Utilities.RecursionDepth = 0
                Do
                    iFillCount = 0
                    flowPass = flowPass + 1
                    lCellCount = 0
                    iOffset = 0
                    '
                    'for each row
                    For startY As Integer = 0 To blockY - 1
                        '
                        'update the progress monitor
                        If Not frmProg Is Nothing Then
                            iProgress = CInt(lCellCount * 100 \ blockY)
                            If (iProgress - iOffset) >= iStep Then
                                iOffset = (iProgress \ iStep) * iStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) + flowPass.ToString, iOffset.ToString + ResourceStrings.GetString(7394), iOffset)
                            End If
                        End If
                        '
                        'follow the flow path from each flagged cell
                        For startX As Integer = 0 To blockX - 1
                            iCell = startX + startY * blockX
                            flowPointer = flowOut(iCell)
                            ' Only flagged cells start a walk; empty cells are skipped.
                            If flowPointer <> CInt(fillInt) Then
                                bOK = ETR_ParticleD8(dirArray, flowOut, startX, startY, blockX, blockY, inNoData, fillInt, iFillCount)
                            End If
                        Next startX
                        '
                        lCellCount = lCellCount + 1
                    Next startY
                Loop Until iFillCount <= 0
                '
                'write the block of data to the output raster
                bOK = outRaster.writeBlock(0, 0, blockX, blockY, flowOut)

            Else
                'redimension the arrays to hold the raster data
                ReDim dirArray(0)
                ReDim flowOut(0)
                'row blocks
                Dim dStep As Integer = 4 * 1024 * 1024 \ blockX
                ' Row blocks hold about four million cells; with blockX 10000 and blockY 8000,
                ' dStep is 419 rows and iBlocks 19, so 20 row blocks are read.
                Dim iBlocks As Integer = blockY \ dStep
                'column blocks
                Dim dStepX As Integer = 4 * 1024 * 1024 \ blockY
                ' Column blocks hold the same number of cells but span every row: with blockY
                ' 8000, dStepX is 524 columns and iBlocksX is 19.
                Dim iBlocksX As Integer = blockX \ dStepX
                Dim iTop As Integer
                Dim iFeedback As Integer
                Dim iLeft As Integer
                Dim iRight As Integer
                '
                Do
                    iFillCount = 0
                    flowPass = flowPass + 1
                    lCellCount = 0
                    iOffset = 0
                    '
                    'process the raster in blocks of rows
                    For rowCounter As Integer = 0 To iBlocks
                        '
                        'update the progress monitor
                        If Not frmProg Is Nothing Then
                            If iBlocks = 0 Then
                                iProgress = 50
                            Else
                                iProgress = CInt(lCellCount * 100 \ iBlocks)
                            End If
                            If (iProgress - iOffset) >= iStep Then
                                iOffset = (iProgress \ iStep) * iStep
                                frmProg.updateProgress("", iOffset.ToString + ResourceStrings.GetString(7394), iOffset)
                            End If
                        End If
                        '
                        'get the block start row
                        Dim startRow As Integer = rowCounter * dStep
                        Dim iUpper As Integer = dStep

                        If startRow = 0 Then
                            iTop = 0
                        Else
                            iTop = 1
                        End If
                        If startRow + iUpper >= blockY Then
                            iUpper = blockY - startRow
                            iFeedback = 0
                        Else
                            iFeedback = 1
                        End If

                        'redimension the arrays to hold the raster data
                        Dim firstRow As Integer = startRow - iTop
                        ' One overlap row on each inner side, as in the ordering routines; with
                        ' dStep 419, row block 1 reads rows 418 to 838.
                        Dim nRows As Integer = iUpper + iTop + iFeedback

                        ReDim dirArray(0 To blockX * nRows - 1)
                        ReDim flowOut(0 To blockX * nRows - 1)

                        'read this block of data
                        bOK = inRaster.readBlock(0, firstRow, blockX, nRows, dirArray)
                        bOK = outRaster.readBlock(0, firstRow, blockX, nRows, flowOut)
                        If Not bOK Then
                            Return False
                        End If
                        '
                        'for each row in the block
                        For iRow As Integer = 0 To nRows - 1
                            'check each cell
                            For iCol As Integer = 0 To blockX - 1
                                iCell = iCol + iRow * blockX
                                flowPointer = flowOut(iCell)
                                If flowPointer <> CInt(fillInt) Then
                                    ' Unlike the ordering and linking drivers, every row of the
                                    ' block is scanned, overlap rows included, and the walk is
                                    ' bounded only by nRows, so it may fill overlap cells that are
                                    ' then written back with the block.
                                    bOK = ETR_ParticleD8(dirArray, flowOut, iCol, iRow, blockX, nRows, inNoData, fillInt, iFillCount)
                                End If
                            Next iCol
                        Next iRow
                        '
                        'write the block of data to the output raster
                        bOK = outRaster.writeBlock(0, firstRow, blockX, nRows, flowOut)
                        If Not bOK Then
                            Return False
                        End If

                        lCellCount = lCellCount + 1
                    Next rowCounter

                    ' If the row pass filled nothing, the column pass is skipped and the method
                    ' finishes.
                    If iFillCount = 0 Then Exit Do

                    ' Column blocks span all rows, so a walk that would leave a row block through
                    ' its top or bottom can continue here until it crosses a column edge.
                    flowPass = flowPass + 1
                    iFillCount = 0
                    lCellCount = 0
                    iOffset = 0
                    '
                    'process the raster in blocks of columns
                    For colCounter As Integer = 0 To iBlocksX
                        '
                        'update the progress monitor
                        If Not frmProg Is Nothing Then
                            If iBlocksX = 0 Then
                                iProgress = 50
                            Else
                                iProgress = CInt(lCellCount * 100 \ iBlocksX)
                            End If
                            If (iProgress - iOffset) >= iStep Then
                                iOffset = (iProgress \ iStep) * iStep
                                frmProg.updateProgress("", iOffset.ToString + ResourceStrings.GetString(7394), iOffset)
                            End If
                        End If
                        '
                        'get the block start column
                        Dim startCol As Integer = colCounter * dStepX
                        Dim iWidth As Integer = dStepX
                        If startCol = 0 Then
                            iLeft = 0
                        Else
                            iLeft = 1
                        End If
                        If startCol + iWidth > blockX Then
                            iWidth = blockX - startCol
                            iRight = 0
                        Else
                            iRight = 1
                        End If

                        Dim firstCol As Integer = startCol - iLeft
                        ' One overlap column on each inner side; with dStepX 524, column block 1
                        ' starts at column 524 and reads columns 523 to 1048.
                        Dim nCols As Integer = iWidth + iLeft + iRight

                        ReDim dirArray(0 To nCols * blockY - 1)
                        ReDim flowOut(0 To nCols * blockY - 1)

                        'read this block of data
                        bOK = inRaster.readBlock(firstCol, 0, nCols, blockY, dirArray)
                        bOK = outRaster.readBlock(firstCol, 0, nCols, blockY, flowOut)
                        If Not bOK Then
                            Return False
                        End If
                        '
                        'for each row in the block
                        For iRow As Integer = 0 To blockY - 1
                            'check each cell
                            For iCol As Integer = 0 To nCols - 1
                                ' Here rows are nCols wide, so the index uses nCols rather than
                                ' the raster width.
                                iCell = iCol + iRow * nCols
                                flowPointer = flowOut(iCell)
                                If flowPointer <> CInt(fillInt) Then
                                    bOK = ETR_ParticleD8(dirArray, flowOut, iCol, iRow, nCols, blockY, inNoData, fillInt, iFillCount)
                                End If
                            Next iCol
                        Next iRow
                        '
                        'write the block of data to the output raster
                        bOK = outRaster.writeBlock(firstCol, 0, nCols, blockY, flowOut)
                        If Not bOK Then
                            Return False
                        End If

                        lCellCount = lCellCount + 1
                    Next colCounter

                Loop While iFillCount > 0

            End If 'bOK

            'return the result
            Return bOK
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.getStackTrace(), ResourceStrings.GetString(14603), False)
            Return False
        End Try

        '
    End Function
    '
    '
    Public Function ETR_PointWatershed(ByRef inRaster As clsRaster, _
                                     ByRef outRaster As clsRaster, _
                                     ByVal xCoor As Double, ByVal yCoor As Double, _
                                     ByRef frmProg As frmRun) As Boolean
        '
        Dim bOK As Boolean
        ' ETR_PointWatershed finds the watershed of one map coordinate: its cell in outRaster
        ' becomes a single seed, as in ETR_FlowTrace, and the three-argument ETR_Watershed spreads
        ' that seed upstream over inRaster's directions.
        Dim iCount As Integer = 0
        '
        Try
            Dim iPoint As clsXYZ
            Dim iList As New List(Of clsXYZ)
            Dim iPoints As clsXYZ()
            '
            Dim xCoorOut As Integer
            Dim yCoorOut As Integer
            Dim cellSize As Double
            Dim rExtent As clsExtent = outRaster.getExtent
            cellSize = outRaster.cellSize
            '
            'load the iList with the pour point
            If rExtent.contains(xCoor, yCoor) Then
                iCount = iCount + 1
                'get the cell of the pour point
                xCoorOut = CInt(Math.Floor((xCoor - rExtent.xMin) / cellSize))
                ' Same cell arithmetic as ETR_FlowTrace: column from xMin, row counted down from
                ' yMax.
                yCoorOut = CInt(Math.Floor((rExtent.yMax - yCoor) / cellSize))
                'add the location to be processed
                iPoint = New clsXYZ(xCoorOut, yCoorOut, 1)
                iList.Add(iPoint)
                iPoints = iList.ToArray
            Else
                Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(14454), ResourceStrings.GetString(14630), False)
                Return False
            End If
            '
            'load the outRaster with value of 1
            If iPoints IsNot Nothing Then
                If iPoints.Length > 0 Then
                    bOK = outRaster.RasterizePoints(iPoints, False, False, frmProg)
                Else
                    Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(14548), ResourceStrings.GetString(14630), False)
                    Return False
                End If
            Else
                Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(14548), ResourceStrings.GetString(14630), False)
                Return False
            End If
            bOK = ETR_Watershed(inRaster, outRaster, frmProg)
            Return bOK

        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.getStackTrace(), ResourceStrings.GetString(14630), False)
            Return False
        End Try
        '
    End Function
    ''' <summary>
    ''' Spreads seed values upstream: every cell of outRaster holding a value other than its nodata
    ''' passes that value to each neighbour that drains into it and still holds nodata, recursively
    ''' through ETR_BasinCellD8. Sweeps repeat until one assigns nothing, so cells missed when the
    ''' depth limit stops a walk are reached from their labelled neighbours in a later sweep. Cells
    ''' that drain to no seed stay nodata. Blocked runs alternate row-block and column-block passes,
    ''' each inner edge carrying one overlap row or column.
    ''' </summary>
    Public Function ETR_Watershed( _
                                    ByRef inRaster As clsRaster, _
                                    ByRef outRaster As clsRaster, _
                                    ByRef frmProg As frmRun) As Boolean

        Dim iSteps As Integer
        Dim basinValue As Integer
        Dim bOK As Boolean
        Dim iCell As Integer
        Dim iProgress As Integer
        Dim dirArray(0) As Integer
        Dim iPass As Integer
        Dim iOffset As Integer
        Dim iStep As Integer
        Dim basinOut(0) As Integer
        iStep = 1
        iOffset = 0
        basinValue = 0
        iPass = 0
        Dim updateCount As Integer
        Dim lCellCount As Long
        '
        Try
            '
            If Not frmProg Is Nothing Then
                Dim iResult As Integer = 100
                Utilities.ETR_InitSteps(iResult, iSteps, iStep)
                frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, iSteps, iStep)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            Dim blockX As Integer = inRaster.sizeX
            Dim blockY As Integer = inRaster.sizeY
            Dim cellSize As Double = inRaster.cellSize
            Dim inNoData As Double = inRaster.bandList(0).noDataValue
            ' Seeds and results share the output band, so its nodata marks the cells still
            ' unassigned.
            Dim outNoData As Double = outRaster.bandList(0).noDataValue

            'redimension the arrays to hold the raster data
            bOK = RasterUtilities.ETR_RedimInteger(dirArray, blockX, blockY)
            If bOK Then
                bOK = RasterUtilities.ETR_RedimInteger(basinOut, blockX, blockY)
            End If

            If bOK Then
                '
                basinPointerCount = 0
                'read the direction band
                bOK = inRaster.readBlock(0, 0, blockX, blockY, dirArray)
                If bOK Then
                    'read the basin output band
                    bOK = outRaster.readBlock(0, 0, blockX, blockY, basinOut)
                    If Not bOK Then
                        Return False
                    End If
                Else
                    Return False
                End If

                lCellCount = 0
                ' Cleared once before the sweeps; ETR_BasinCellD8 decrements it before its normal
                ' return, so each top-level call starts from the same depth.
                Utilities.RecursionDepth = 0
                Do
                    updateCount = 0
                    iPass = iPass + 1
                    lCellCount = 0
                    iOffset = 0
                    'for each row
                    For startY As Integer = 0 To blockY - 1
                        'update the progress monitor
                        If Not frmProg Is Nothing Then
                            iProgress = CInt(lCellCount * 100 \ blockY)
                            If (iProgress - iOffset) >= iStep Then
                                iOffset = (iProgress \ iStep) * iStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) + iPass.ToString, iOffset.ToString + ResourceStrings.GetString(7394), iOffset)
                            End If
                        End If
                        '
                        'for each column
                        For startX As Integer = 0 To blockX - 1
                            'grow the basin from each cell that has a basin value
                            iCell = startX + startY * blockX
                            basinValue = basinOut(iCell)
                            If basinValue <> CInt(outNoData) Then
                                ' Each seed or already labelled cell pushes its value upstream; in
                                ' later sweeps this reaches only cells still left at nodata.
                                bOK = ETR_BasinCellD8(dirArray, basinOut, startX, startY, blockX, blockY, outNoData, updateCount)
                            End If
                        Next startX
                        '
                        lCellCount = lCellCount + 1
                    Next startY
                Loop Until updateCount <= 0

                'write the block of data to the output raster
                bOK = outRaster.writeBlock(0, 0, blockX, blockY, basinOut)

            Else
                'redimension the arrays to hold the raster data
                ReDim dirArray(0)
                ReDim basinOut(0)
                'row blocks
                Dim dStep As Integer = (4 * 1024 * 1024) \ blockX
                ' Row and column block sizes follow the same four-million-cell rule as in
                ' ETR_PointFlow.
                Dim iBlocks As Integer = blockY \ dStep
                'column blocks
                Dim dStepX As Integer = (4 * 1024 * 1024) \ blockY
                Dim iBlocksX As Integer = blockX \ dStepX
                Dim iTop As Integer
                Dim iFeedback As Integer
                Dim iLeft As Integer
                Dim iRight As Integer
                '
                Do
                    updateCount = 0
                    iPass = iPass + 1
                    lCellCount = 0
                    iOffset = 0

                    'process the raster in blocks of rows
                    For rowCounter As Integer = 0 To iBlocks
                        '
                        'update the progress monitor
                        If Not frmProg Is Nothing Then
                            If iBlocks = 0 Then
                                iProgress = 50
                            Else
                                iProgress = CInt(lCellCount * 100 \ iBlocks)
                            End If
                            If (iProgress - iOffset) >= iStep Then
                                iOffset = (iProgress \ iStep) * iStep
                                frmProg.updateProgress(ResourceStrings.GetString(13626) + iPass.ToString, iOffset.ToString + ResourceStrings.GetString(7394), iOffset)
                            End If
                        End If
                        '
                        'get the block start row
                        Dim startRow As Integer = rowCounter * dStep
                        Dim iUpper As Integer = dStep

                        If startRow = 0 Then
                            iTop = 0
                        Else
                            iTop = 1
                        End If
                        If startRow + iUpper >= blockY Then
                            iUpper = blockY - startRow
                            iFeedback = 0
                        Else
                            iFeedback = 1
                        End If

                        'redimension the arrays to hold the raster data
                        Dim firstRow As Integer = startRow - iTop
                        ' One overlap row on each inner side. Unlike the ordering routines, the
                        ' loop below scans all nRows rows and lets the recursion label overlap
                        ' cells, which are written back with the block.
                        Dim nRows As Integer = iUpper + iTop + iFeedback
                        ReDim dirArray(0 To blockX * nRows - 1)
                        ReDim basinOut(0 To blockX * nRows - 1)
                        'read this block of data
                        bOK = inRaster.readBlock(0, firstRow, blockX, nRows, dirArray)
                        bOK = outRaster.readBlock(0, firstRow, blockX, nRows, basinOut)

                        If Not bOK Then
                            Return False
                        End If
                        ' Reset for each block so the limit counts only this block's calls.
                        Utilities.RecursionDepth = 0
                        '
                        'for each row in the block
                        For iRow As Integer = 0 To nRows - 1
                            '
                            'check each cell
                            For iCol As Integer = 0 To blockX - 1
                                'get the cell in the block
                                iCell = iCol + iRow * blockX
                                basinValue = basinOut(iCell)
                                If basinValue <> CInt(outNoData) Then
                                    bOK = ETR_BasinCellD8(dirArray, basinOut, iCol, iRow, blockX, nRows, outNoData, updateCount)
                                End If
                            Next iCol
                        Next iRow
                        '
                        'write the block of data to the output raster
                        bOK = outRaster.writeBlock(0, firstRow, blockX, nRows, basinOut)
                        If Not bOK Then
                            Return False
                        End If

                        lCellCount = lCellCount + 1
                    Next rowCounter

                    ' The column pass runs only when the row pass changed something, and the outer
                    ' loop repeats while the column pass does.
                    If updateCount <> 0 Then
                        iPass = iPass + 1
                        updateCount = 0
                        lCellCount = 0
                        iOffset = 0
                        '
                        'process the raster in blocks of columns
                        For colCounter As Integer = 0 To iBlocksX
                            '
                            'update the progress monitor
                            If Not frmProg Is Nothing Then
                                If iBlocksX = 0 Then
                                    iProgress = 50
                                Else
                                    iProgress = CInt(lCellCount * 100 \ iBlocksX)
                                End If
                                If (iProgress - iOffset) >= iStep Then
                                    iOffset = (iProgress \ iStep) * iStep
                                    frmProg.updateProgress("", iOffset.ToString + ResourceStrings.GetString(7394), iOffset)
                                End If
                            End If
                            '
                            'get the block start column
                            Dim startCol As Integer = colCounter * dStepX
                            Dim iWidth As Integer = dStepX
                            If startCol = 0 Then
                                iLeft = 0
                            Else
                                iLeft = 1
                            End If
                            If startCol + iWidth > blockX Then
                                iWidth = blockX - startCol
                                iRight = 0
                            Else
                                iRight = 1
                            End If

                            Dim firstCol As Integer = startCol - iLeft
                            Dim nCols As Integer = iWidth + iLeft + iRight
                            ReDim dirArray(0 To nCols * blockY - 1)
                            ReDim basinOut(0 To nCols * blockY - 1)
                            'read this block of data
                            bOK = inRaster.readBlock(firstCol, 0, nCols, blockY, dirArray)
                            bOK = outRaster.readBlock(firstCol, 0, nCols, blockY, basinOut)
                            If Not bOK Then
                                Return False
                            End If
                            '
                            'for each row in the block
                            For iRow As Integer = 0 To blockY - 1
                                'check each cell
                                For iCol As Integer = 0 To nCols - 1
                                    ' Column-block rows are nCols wide, so the index and the
                                    ' ETR_BasinCellD8 call use nCols as the width.
                                    iCell = iCol + iRow * nCols
                                    basinValue = basinOut(iCell)
                                    If basinValue <> CInt(outNoData) Then
                                        bOK = ETR_BasinCellD8(dirArray, basinOut, iCol, iRow, nCols, blockY, outNoData, updateCount)
                                    End If
                                Next iCol
                            Next iRow
                            '
                            'write the block of data to the output raster
                            bOK = outRaster.writeBlock(firstCol, 0, nCols, blockY, basinOut)
                            If Not bOK Then
                                Return False
                            End If

                            lCellCount = lCellCount + 1
                        Next colCounter
                    End If
                Loop While updateCount > 0

            End If 'bOK

            'return the result
            Return bOK

        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.getStackTrace(), ResourceStrings.GetString(14667), False)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Gives one cell's basin value to every neighbour that drains into it and still holds nodata,
    ''' then recurses from each such neighbour, so one call can label a whole upstream tree until
    ''' the depth limit stops it. Each label adds one to updateCount. Cells already holding a value
    ''' are never overwritten, so where two seeds compete, the first to reach a cell keeps it.
    ''' </summary>
    Public Function ETR_BasinCellD8(ByRef dirGrid As Integer(), _
                                    ByRef basinGrid As Integer(), _
                                    ByVal col As Integer, _
                                    ByVal row As Integer, _
                                    ByVal blockW As Integer, _
                                    ByVal blockH As Integer, _
                                    ByVal basinNodata As Double, _
                                    ByRef updateCount As Integer) As Boolean
        '
        'ETR_BasinCellD8 assigns the basin value to all upstream cells
        '
        Dim basinID As Integer
        Dim result As Boolean = False
        Dim i As Integer
        Dim j As Integer
        '
        Try
            If Utilities.RecursionDepth > Utilities.MaxRecursionDepth Then
                ' Checked before the increment, so a refused call changes nothing and leaves its
                ' cells for the next sweep.
                Return False
            End If
            'add one to the counter
            Utilities.RecursionDepth = Utilities.RecursionDepth + 1
            'get the cellID
            i = col + row * blockW
            'get the basin ID of this cell
            basinID = basinGrid(i)
            Dim direc As Integer
            Dim k As Integer
            Dim l As Integer

            For m As Integer = 0 To 7
                'get the pixel adjacent to the starter pixel
                k = col + DX(m)
                l = row + dY(m)

                If (k >= 0 And k <= blockW - 1) Then
                    If (l >= 0 And l <= blockH - 1) Then
                        'GDAL coordinates are referenced top left
                        direc = dirGrid(k + l * blockW)
                        ' The neighbour drains here when its code equals pointerArray(m); no
                        ' stream test is made, so basins cover every draining cell, not only
                        ' streams.
                        If direc = pointerArray(m) Then

                            'is this pixel equal to no data
                            j = k + l * blockW
                            ' Only nodata neighbours are labelled, which also keeps the recursion
                            ' from revisiting cells around a loop of directions.
                            If basinGrid(j) = CInt(basinNodata) Then
                                'if so, change to the basin value
                                basinGrid(j) = basinID
                                ' The neighbour is labelled before the recursive call, so deeper
                                ' calls already see it as taken.
                                updateCount = updateCount + 1
                                'go to the next pixel
                                result = ETR_BasinCellD8(dirGrid, basinGrid, _
                                                         k, l, blockW, blockH, _
                                                         basinNodata, updateCount)
                            End If

                        End If
                    End If
                End If

            Next m
            '
            'see if we have a new pointer high level
            If Utilities.RecursionDepth > basinPointerCount Then
                ' Records the deepest nesting reached in this run.
                basinPointerCount = Utilities.RecursionDepth
            End If
            Utilities.RecursionDepth = Utilities.RecursionDepth - 1
            '
            Return result
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(14690) + ex.Message + Utilities.getStackTrace(), ResourceStrings.GetString(14693), False)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Copies a cell's value one step downstream along its D8 direction and recurses from there.
    ''' The value runs down the path until a cell already holds a value, the step leaves the grid,
    ''' the cell has no usable direction, or the depth limit is reached. Each filled cell adds one
    ''' to updateCount. The drivers call it only at cells that already hold a value.
    ''' </summary>
    Public Function ETR_ParticleD8(ByRef dirGrid As Integer(), _
                                    ByRef particleGrid As Integer(), _
                                    ByVal col As Integer, _
                                    ByVal row As Integer, _
                                    ByVal blockW As Integer, _
                                    ByVal blockH As Integer, _
                                    ByVal dirNoData As Double, _
                                    ByVal particleNodata As Double, _
                                    ByRef updateCount As Integer) As Boolean
        '
        'ETR_ParticleD8 follows the flow path downstream from a cell
        '
        Dim result As Boolean = False
        Dim pointer As Integer
        Dim index As Integer

        Try
            'Check for fatal recursion
            If Utilities.RecursionDepth > Utilities.MaxRecursionDepth Then
                Return False
            End If
            'add one to the counter
            Utilities.RecursionDepth = Utilities.RecursionDepth + 1
            'get the cellID
            index = col + row * blockW
            Dim direc As Integer
            Dim i As Integer
            Dim j As Integer
            ' basinID is the value carried downstream and copied unchanged into each filled cell.
            Dim basinID As Integer = particleGrid(index)
            direc = dirGrid(index)
            ' Codes of 0 or below and the direction nodata end the path at this cell.
            If direc > 0 Then
                If direc <> CInt(dirNoData) Then
                    ' log2 of the code selects the DX/dY step; code 4, for instance, gives index
                    ' 2, one row down.
                    pointer = CInt(Log(direc) / LN2)
                    If pointer > 7 Then
                        Return False
                    End If
                    'get the downstream cell
                    i = col + DX(pointer)
                    j = row + dY(pointer)
                    If (i >= 0 And i <= blockW - 1) Then
                        If (j >= 0 And j <= blockH - 1) Then
                            ' Stopping at the first filled cell means a path already marked is not
                            ' walked again, and where two paths merge the shared downstream cells
                            ' keep the value that reached them first.
                            If particleGrid(i + j * blockW) = CInt(particleNodata) Then
                                particleGrid(i + j * blockW) = basinID
                                updateCount = updateCount + 1
                                'go to the next pixel
                                result = ETR_ParticleD8(dirGrid, particleGrid, i, j, blockW, blockH, dirNoData, particleNodata, updateCount)
                            Else
                                Utilities.RecursionDepth = Utilities.RecursionDepth - 1
                                Return False
                            End If
                        End If
                    End If
                End If
            End If
            Utilities.RecursionDepth = Utilities.RecursionDepth - 1
            Return result
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(14690) + ex.Message + Utilities.getStackTrace(), ResourceStrings.GetString(14724), False)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Builds a seed raster from a direction raster: each cell whose direction is 0 gets the next
    ''' number 1, 2, 3 in row-major order, and every other cell gets the output nodata. The counter
    ''' runs on across blocks, so numbers stay unique in blocked runs, and blocks need no overlap
    ''' because each cell depends only on itself. Returns the last write result, or False on a
    ''' failed read or a logged exception.
    ''' </summary>
    Public Function ETR_CreatePourPoints(ByRef inRaster As clsRaster, _
                                        ByRef outRaster As clsRaster, _
                                        ByRef frmProg As frmRun) As Boolean
        '
        Dim iSteps As Integer
        Dim bOK As Boolean
        Dim iCell As Integer
        Dim iProgress As Integer
        Dim iValue As Single
        Dim rowArray(0) As Integer
        Dim iCount As Integer
        Dim iOffset As Integer
        Dim iStep As Integer
        Dim flowOut(0) As Integer
        iStep = 1
        iOffset = 0
        iCount = 0
        Dim lCellCount As Long
        '
        Try
            '
            If Not frmProg Is Nothing Then
                Dim iResult As Integer = 100
                Utilities.ETR_InitSteps(iResult, iSteps, iStep)
                frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, iSteps, iStep)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If

            Dim blockX As Integer = inRaster.sizeX
            Dim blockY As Integer = inRaster.sizeY
            Dim cellSize As Double = inRaster.cellSize
            Dim inNoData As Double = inRaster.bandList(0).noDataValue
            Dim outNoData As Double = outRaster.bandList(0).noDataValue

            'redimension the arrays to hold the raster data
            bOK = RasterUtilities.ETR_RedimInteger(rowArray, blockX, blockY)
            If bOK Then
                bOK = RasterUtilities.ETR_RedimInteger(flowOut, blockX, blockY)
            End If

            If bOK Then
                '
                'read the direction band
                bOK = inRaster.readBlock(0, 0, blockX, blockY, rowArray)
                '
                If Not bOK Then
                    Return False
                End If
                '
                lCellCount = 0

                For iRow As Integer = 0 To blockY - 1

                    If Not frmProg Is Nothing Then
                        iProgress = CInt(lCellCount * 100 \ blockY)
                        If (iProgress - iOffset) >= iStep Then
                            iOffset = (iProgress \ iStep) * iStep
                            frmProg.updateProgress("", iOffset.ToString + ResourceStrings.GetString(7394), iOffset)
                        End If
                    End If
                    '
                    For startX As Integer = 0 To blockX - 1

                        iCell = startX + iRow * blockX
                        ' Directions are read as Integers and compared through a Single, so only
                        ' an exact 0 starts a seed.
                        iValue = rowArray(iCell)

                        'a cell without a flow direction gets a new pour point number
                        If iValue = 0 Then
                            iCount = iCount + 1
                            flowOut(iCell) = iCount
                        Else
                            ' Every non-outlet cell is written as nodata, so whatever outRaster
                            ' held before is replaced.
                            flowOut(iCell) = CInt(outNoData)
                        End If

                    Next startX

                    lCellCount = lCellCount + 1

                Next iRow

                bOK = outRaster.writeBlock(0, 0, blockX, blockY, flowOut)

            Else
                'redimension the arrays to hold the raster data
                ReDim rowArray(0)
                ReDim flowOut(0)

                Dim dStep As Integer = 4 * 1024 * 1024 \ blockX
                ' About four million cells per block, read as iBlocks + 1 blocks so that the
                ' remainder rows are covered.
                Dim iBlocks As Integer = blockY \ dStep

                'For each block of data
                lCellCount = 0
                For rowCounter As Integer = 0 To iBlocks

                    If Not frmProg Is Nothing Then
                        If iBlocks = 0 Then
                            iProgress = 50
                        Else
                            iProgress = CInt(lCellCount * 100 \ iBlocks)
                        End If
                        If (iProgress - iOffset) >= iStep Then
                            iOffset = (iProgress \ iStep) * iStep
                            frmProg.updateProgress("", iOffset.ToString + ResourceStrings.GetString(7394), iOffset)
                        End If
                    End If
                    '
                    'get the block start row
                    Dim startRow As Integer = rowCounter * dStep
                    Dim iUpper As Integer = dStep
                    If startRow + iUpper >= blockY Then
                        iUpper = blockY - startRow
                    End If

                    ReDim rowArray(0 To blockX * iUpper - 1)
                    ReDim flowOut(0 To blockX * iUpper - 1)
                    bOK = inRaster.readBlock(0, startRow, blockX, iUpper, rowArray)
                    '
                    If Not bOK Then
                        Return False
                    End If
                    '
                    'for each block write the output
                    For iRow As Integer = 0 To iUpper - 1
                        '
                        'check each cell
                        For startX As Integer = 0 To blockX - 1
                            iCell = startX + iRow * blockX
                            iValue = rowArray(iCell)
                            If iValue = 0 Then
                                iCount = iCount + 1
                                flowOut(iCell) = iCount
                            Else
                                flowOut(iCell) = CInt(outNoData)
                            End If
                        Next startX
                    Next iRow
                    '
                    'write the block of data to the output raster
                    bOK = outRaster.writeBlock(0, startRow, blockX, iUpper, flowOut)
                    lCellCount = lCellCount + 1
                Next rowCounter

            End If 'bOK

            Return bOK

        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(14690) + ex.Message + Utilities.getStackTrace(), ResourceStrings.GetString(14753), False)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Moves pour points from one raster onto another grid. Each pour cell that is neither nodata
    ''' nor 0 and whose centre lies inside outRaster's extent becomes one point at the matching
    ''' outRaster column and row, and all points are rasterized into outRaster in one call. Points
    ''' are numbered 1, 2, 3 in scan order rather than keeping the pour cell values. Returns False
    ''' when no point falls inside or an exception occurs.
    ''' </summary>
    Public Function ETR_TransferPourPoints(ByRef pourRaster As clsRaster, _
                                       ByRef outRaster As clsRaster, _
                                       ByRef frmProg As frmRun) As Boolean

        Dim iSteps As Integer
        Dim bOK As Boolean
        Dim outPnt As clsXYZ
        Dim oPnts As List(Of clsXYZ)
        Dim outPnts As clsXYZ()
        Dim idx As Integer
        Dim iRead As Integer
        Dim oSingle As Single
        Dim iValue(0) As Integer
        Dim iTotal As Integer
        Dim iStep As Integer
        Dim momentCount As Integer
        iStep = 1
        iTotal = 0
        oPnts = New List(Of clsXYZ)
        momentCount = 0
        Try
            '
            If Not frmProg Is Nothing Then
                Dim iResult As Integer = 100
                Utilities.ETR_InitSteps(iResult, iSteps, iStep)
                frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, iSteps, iStep)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            'get the raster properties
            Dim pxCountX As Integer = pourRaster.sizeX
            Dim pxCountY As Integer = pourRaster.sizeY
            Dim pSizeX As Double = pourRaster.cellSize
            Dim xStart As Double = pourRaster.xMin
            Dim yStart As Double = pourRaster.yMax
            Dim oExt As clsExtent = outRaster.getExtent()
            Dim oCellsize As Double = outRaster.cellSize
            Dim pNodata As Double = pourRaster.bandList(0).noDataValue
            Dim outNodata As Double = outRaster.bandList(0).noDataValue
            '
            'assume area of each pixel is the same in x and y
            bOK = RasterUtilities.ETR_RedimInteger(iValue, pxCountX, pxCountY)

            ' When the whole pour raster fits in one array it is scanned at once; otherwise the
            ' Else branch reads row blocks.
            If bOK Then

                bOK = pourRaster.readBlock(0, 0, pxCountX, pxCountY, iValue)
                If Not bOK Then
                    Return False
                End If

                'now for each cell not equal to no data, compute X and Y coors
                Dim counter As Long = 0
                For iRow As Integer = 0 To pxCountY - 1
                    If Not frmProg Is Nothing Then
                        iRead = CInt(counter * 100 \ pxCountY)
                        If (iRead - iTotal) >= iStep Then
                            iTotal = (iRead \ iStep) * iStep
                            frmProg.updateProgress("", iTotal.ToString + ResourceStrings.GetString(7394), iTotal)
                        End If
                    End If
                    For iCol As Integer = 0 To pxCountX - 1
                        idx = iCol + iRow * pxCountX
                        oSingle = iValue(idx)
                        ' Integer cells are compared as Singles against the nodata, and zero cells
                        ' are skipped as well.
                        If oSingle <> CSng(pNodata) Then
                            If oSingle <> 0 Then
                                Dim xpnt As Double = xStart + ((iCol + 0.5) * pSizeX)
                                Dim ypnt As Double = yStart - ((iRow + 0.5) * pSizeX)
                                Dim bInside As Boolean = oExt.contains(xpnt, ypnt)
                                If bInside Then
                                    momentCount = momentCount + 1
                                    Dim x As Integer = CInt(Math.Floor((xpnt - oExt.xMin) / oCellsize))
                                    ' The centre is mapped into outRaster's grid from its top-left
                                    ' corner. With 10-unit pour cells starting at (0, 100), column
                                    ' 2 of row 3 is centred at (25, 65); in an output grid
                                    ' starting at (20, 90) with 5-unit cells, that is column
                                    ' floor(5 / 5) = 1, row floor(25 / 5) = 5.
                                    Dim y As Integer = CInt(Math.Floor((oExt.yMax - ypnt) / oCellsize))
                                    ' momentCount, not the pour cell value, is the value given to
                                    ' the point.
                                    outPnt = New clsXYZ(x, y, momentCount)
                                    oPnts.Add(outPnt)
                                End If
                            End If
                        End If
                    Next iCol
                    counter = counter + 1
                Next iRow
            Else
                'get the limit of the readblock array
                Dim limBlock As Integer = (1024 * 1024 * 4)

                'calculate the number of blocks
                Dim blockSize As Integer = limBlock \ pourRaster.sizeX
                ' The integer division happens before Math.Ceiling, so iBlocks is the whole-block
                ' count and the loop's extra pass picks up the remainder rows.
                Dim iBlocks As Integer = CInt(Math.Ceiling(pourRaster.sizeY \ blockSize))
                'For each block
                Dim counter As Long = 0
                For iBlock As Integer = 0 To iBlocks
                    If Not frmProg Is Nothing Then
                        iRead = CInt(counter * 100 \ iBlocks)
                        If (iRead - iTotal) >= iStep Then
                            If frmProg.cancelPressed Then
                                Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(8552), ResourceStrings.GetString(8581), False)
                                Return False
                            End If
                            iTotal = (iRead \ iStep) * iStep
                            frmProg.updateProgress("", iTotal.ToString + ResourceStrings.GetString(7394), iTotal)
                        End If
                    End If
                    'get the start row of the block
                    Dim startRow As Integer = iBlock * blockSize
                    Dim iSize As Integer = blockSize
                    If startRow + iSize >= pourRaster.sizeY Then
                        iSize = pourRaster.sizeY - startRow
                    End If

                    'redimension the arrays to hold the raster data
                    bOK = RasterUtilities.ETR_RedimInteger(iValue, pourRaster.sizeX, iSize)
                    'read the pour point raster block
                    bOK = pourRaster.readBlock(0, startRow, pourRaster.sizeX, iSize, iValue)
                    '
                    For iCell As Integer = 0 To iSize - 1  'for each row in the block
                        For iCol As Integer = 0 To pxCountX - 1 'for each column
                            'get index value
                            idx = iCol + iCell * pxCountX
                            oSingle = iValue(idx)
                            'test if no data val then add to outPnt list
                            If oSingle <> CSng(pNodata) Then
                                If oSingle <> 0 Then
                                    'generate geospatial coors
                                    Dim xpnt As Double = xStart + ((iCol + 0.5) * pSizeX)
                                    ' startRow is added back because iCell counts rows within the
                                    ' block.
                                    Dim ypnt As Double = yStart - ((startRow + iCell + 0.5) * pSizeX)
                                    'add a point to the outPnts for each cell within the output extent
                                    Dim bInside As Boolean = oExt.contains(xpnt, ypnt)
                                    If bInside Then
                                        momentCount = momentCount + 1
                                        Dim x As Integer = CInt(Math.Floor((xpnt - oExt.xMin) / oCellsize))
                                        Dim y As Integer = CInt(Math.Floor((oExt.yMax - ypnt) / oCellsize))
                                        outPnt = New clsXYZ(x, y, momentCount)
                                        oPnts.Add(outPnt)
                                    End If
                                End If
                            End If
                        Next iCol
                    Next iCell
                    counter = counter + 1
                Next iBlock
            End If
            '
            outPnts = oPnts.ToArray()

            '
            'Load the output raster
            If Not outPnts Is Nothing Then
                If outPnts.Length > 0 Then
                    ' Rasterizes all collected points at once; an empty list makes the method
                    ' return False without touching outRaster.
                    bOK = outRaster.RasterizePoints(outPnts, False, False, frmProg)
                Else
                    bOK = False
                End If
            Else
                bOK = False
            End If
            '
            Return bOK
        Catch ex As Exception
            Return False
        End Try
    End Function
    '
End Module
End Namespace
