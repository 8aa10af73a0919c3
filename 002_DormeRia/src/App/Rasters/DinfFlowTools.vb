' Computes D-infinity flow directions from an elevation raster and accumulates flow along them.
' The work runs either on the whole raster in memory or on row blocks read and written through
' clsRaster, with one padding row above and below each block. ETR_FlowDirDinf asks
' ETR_CellFlowDirDinf for each cell's bearing in degrees clockwise from north, with 0 meaning no
' downslope facet. ETR_FlowAccDinf and ETR_FlowAccDinfM take such a bearing raster, count the
' neighbours whose bearing sends flow into each cell, give each data cell a start value of 1, then
' repeatedly hand cells with no pending inflow to the recursive ETR_CellDinfAcc or
' ETR_CellDinfAccM. Those split a cell's value between its receivers, lower the receivers' counts,
' and recurse when a count reaches 0, using Utilities.RecursionDepth as a nesting limit. In block
' mode the counts travel between passes in a temporary Int32 raster, and passes repeat until one
' moves no flow.
Imports DormeRia

Namespace App.Rasters
Module DinfFlowTools

    'ETRM--------------------------------------------------------------------------------
    ' Revision History
    '
    ' 2009-06-07    Added function ETR_FlowDirDinf()
    '               Added function ETR_CellFlowDirDinf()
    '               Added function ETR_FlowAccDinf()
    '               Added function ETR_CellDinfAcc()
    '
    ' 2009-06-08    Added function ETR_FlowAccDinfM()
    '               Added function ETR_CellDinfAccM()
    '
    ' 2009-06-14    Debugging. 
    '
    '------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------

    Private x8_Dir() As Integer = New Integer() {1, 1, 1, 0, -1, -1, -1, 0}
    ''' <summary>
    ''' With x8_Dir on the line above, gives the column and row offsets of the eight neighbours in
    ''' the order NE, E, SE, S, SW, W, NW, N, where row -1 is the row above. Index gID in this pair
    ''' must address the same neighbour as index gID in inflowAngleMin and inflowAngleMax, or
    ''' inflows are counted for the wrong cells.
    ''' </summary>
    Private y8_Dir() As Integer = New Integer() {-1, 0, 1, 1, 1, 0, -1, -1}
    'angle limits used to count the neighbours that flow into a cell
    Private inflowAngleMin() As Single = New Single() {180, 225, 270, 315, 0, 45, 90, 135}
    ''' <summary>
    ''' For neighbour gID the window is the bearing from that neighbour back to the centre cell,
    ''' plus or minus 45, open at both ends. The NE neighbour (gID 0) sees the centre at 225, so its
    ''' bearings strictly between 180 and 270 send some flow in. Entry 3 (the south neighbour,
    ''' centre at 360) wraps past north, so its min is larger than its max and the callers test it
    ''' with OrElse. The open ends match the f1 &gt; 0 and r &gt; 0 tests in the accumulation
    ''' routines, where an exact multiple of 45 sends everything to one cell.
    ''' </summary>
    Private inflowAngleMax() As Single = New Single() {270, 315, 360, 45, 90, 135, 180, 225}
    'D8 neighbour offsets, indexed by Log2 of the D8 direction code
    Private gdi_x8_Dir() As Integer = New Integer() {1, 1, 0, -1, -1, -1, 0, 1}
    ''' <summary>
    ''' Index order is E, SE, S, SW, W, NW, N, NE, so a D8 code of 2 to the power i maps to index i:
    ''' code 1 is east, 4 south, 16 west, 64 north and 128 north-east. This order differs from
    ''' x8_Dir and y8_Dir, so the two table pairs cannot be swapped for each other.
    ''' </summary>
    Private gdi_y8_Dir() As Integer = New Integer() {0, 1, 1, 1, 0, -1, -1, -1}

    ''' <summary>
    ''' Reads elevations from inRaster and writes one bearing per cell to outRaster at the same
    ''' offsets, so both rasters are used with the same width and height. A failed read or write
    ''' returns False at once. An exception is logged and also gives False; otherwise the result of
    ''' the last write is returned.
    ''' </summary>
    Public Function ETR_FlowDirDinf(ByRef inRaster As clsRaster, _
                                    ByRef outRaster As clsRaster, _
                                    ByRef frmProg As DormeRia.frmRun) As Boolean
        'Purpose:
        '   Calculates direction surfaces corresponding to the direction of max tan(a) / max len
        '	in Dinf (D-infinity) flow routing model
        'See:
        '   Tarboton (1997). A new Method for Determination of Flow Directions and Upslope Areas in Grid 
        '   Digital Elevation Models. Water Resourc Res, Vol 33, no. 2, pp. 309-319.

        Dim lngProgressSteps As Integer
        ' Despite its name, True means the previous step worked: the full-size buffers were
        ' allocated, or a read or write completed. Its final value becomes the return value.
        Dim bTooSmall As Boolean
        Dim lngPercentDone As Integer
        Dim retVal As Boolean
        ' Holds elevations from inRaster, row-major with index col + row * width; in block mode it
        ' also holds the padding rows.
        Dim tanGrid(0) As Single
        Dim lngCellLocation As Integer
        Dim nEng As Single
        ' Holds the computed bearings; in block mode it covers only the block's own rows, without
        ' padding.
        Dim angGrid(0) As Single
        ' Progress is redrawn only when the percentage has moved by at least this step;
        ' InitProgressIncrement receives it together with lngProgressSteps before the loops start.
        Dim lngProgressUpdateIncrement As Integer = 1
        Dim lngLastPercentDone As Integer = 0
        Dim dCellSize As Double
        Dim nY As Integer
        Dim inNodata As Double
        Dim nX As Integer
        Dim outNodata As Double
        Dim lngRowCounter As Long
        Dim i As Integer
        Dim j As Integer
        ' Rows per block in the streaming path.
        Dim lngBlockSize As Integer
        ' bTopEdge and bBottomEdge hold 0 or 1 and are used as row counts: the number of padding
        ' rows read above and below the block.
        Dim bBottomEdge As Integer
        Dim bTopEdge As Integer
        Dim lngBlockCounter As Long
        Dim lngNumBlocks As Integer
        ' First raster row actually read; one row above the block when a top padding row exists.
        Dim bReadOffset As Integer
        Dim bReadSize As Integer
        Dim lngYLocationInRaster As Integer
        Dim lngNumRows As Integer
        Dim r As Integer
        Dim msgString As String
        Dim logMsg As Boolean

        Try

            If Not frmProg Is Nothing Then
                ' Progress is set up only when a form is passed, and every later update has the
                ' same Nothing test, so callers can pass Nothing to run without a display.
                Utilities.InitProgressIncrement(100, lngProgressSteps, lngProgressUpdateIncrement)
                frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, lngProgressSteps, lngProgressUpdateIncrement)
                frmProg.Show()
                ' Lets the form paint before the long loop begins, because the computation runs on
                ' the calling thread.
                Application.DoEvents()
            End If

            nX = inRaster.sizeX 'columns
            nY = inRaster.sizeY 'rows
            dCellSize = inRaster.cellSize
            ' Only band 0 is used on both rasters. The input no-data value marks cells to skip,
            ' and the output no-data value is written for them.
            inNodata = inRaster.bandList(0).noDataValue
            outNodata = outRaster.bandList(0).noDataValue

            ' Both full-size buffers must allocate for the one-read path. A False from either call
            ' selects the block path, which sizes the buffers per block instead.
            bTooSmall = RasterUtilities.ETR_RedimSingle(tanGrid, nX, nY)
            If bTooSmall = True Then bTooSmall = RasterUtilities.ETR_RedimSingle(angGrid, nX, nY)

            If bTooSmall = True Then

                '-------------------------------------------------------
                'for small rasters, read the entire raster in one I/O call
                'and run the calc functions
                '-------------------------------------------------------

                bTooSmall = inRaster.readBlock(0, 0, nX, nY, tanGrid)
                ' A failed read returns False before anything is written to outRaster.
                If bTooSmall = False Then
                    ETR_FlowDirDinf = False
                    Exit Function
                End If

                lngRowCounter = 0

                For j = 0 To nY - 1
                    If Not (frmProg Is Nothing) Then
                        ' The percentage is based on rows already finished, so it starts at 0 and
                        ' stays below 100 inside the loop; for example, row 37 of 200 gives 18.
                        lngPercentDone = CInt(lngRowCounter * 100 \ nY)
                        'show progress
                        If (lngPercentDone - lngLastPercentDone) >= lngProgressUpdateIncrement Then
                            ' Rounds the shown value down to a multiple of the step: with a step
                            ' of 5, 18 percent shows as 15, and the next update waits until 20.
                            lngLastPercentDone = lngPercentDone \ lngProgressUpdateIncrement * lngProgressUpdateIncrement
                            frmProg.updateProgress("", lngLastPercentDone.ToString & ResourceStrings.GetString(7394), lngLastPercentDone)
                        End If
                    End If

                    'main loop
                    For i = 0 To nX - 1

                        ' Passes the full raster height, so every row except the real top and
                        ' bottom edges sees neighbours above and below.
                        nEng = ETR_CellFlowDirDinf(i, j, tanGrid, nX, nY, dCellSize, inNodata, outNodata)

                        'Save result
                        lngCellLocation = i + (j * nX)
                        ' Input and output share the same index because both buffers cover the
                        ' whole raster.
                        angGrid(lngCellLocation) = nEng

                    Next i
                    lngRowCounter = lngRowCounter + 1
                Next j

                ' This write result becomes the return value through retVal below.
                bTooSmall = outRaster.writeBlock(0, 0, nX, nY, angGrid)
            Else

                '-------------------------------------------
                'for large rasters, read the raster in blocks according to row
                'and run the calc functions with 1-cell borders 
                '-------------------------------------------

                ReDim tanGrid(0)
                ReDim angGrid(0)

                ' BufferLimit is divided by the row width, so this is the number of whole rows
                ' that fit; a limit of 1,000,000 cells and 2,500 columns gives 400 rows.
                lngBlockSize = BufferLimit \ nX
                ' Integer division drops the remainder, so the loop below runs up to lngNumBlocks
                ' inclusive. With 1,000 rows and 400 rows per block this is 2; blocks start at
                ' rows 0, 400 and 800, and the last one holds 200 rows.
                lngNumBlocks = nY \ lngBlockSize
                lngBlockCounter = 0

                For r = 0 To lngNumBlocks

                    If Not (frmProg Is Nothing) Then
                        If lngNumBlocks = 0 Then
                            ' A single block would make the division below use zero, so a fixed
                            ' midpoint is shown instead.
                            lngPercentDone = 50
                        Else
                            lngPercentDone = CInt(lngBlockCounter * 100 \ lngNumBlocks)
                        End If

                        'show progress
                        If (lngPercentDone - lngLastPercentDone) >= lngProgressUpdateIncrement Then
                            lngLastPercentDone = lngPercentDone \ lngProgressUpdateIncrement * lngProgressUpdateIncrement
                            frmProg.updateProgress("", lngLastPercentDone.ToString & ResourceStrings.GetString(7394), lngLastPercentDone)
                        End If
                    End If

                    lngYLocationInRaster = r * lngBlockSize
                    lngNumRows = lngBlockSize

                    ' The first block has no row above it, so no top padding row is read.
                    If lngYLocationInRaster = 0 Then
                        bTopEdge = 0
                    Else
                        bTopEdge = 1
                    End If

                    ' The last block is cut down to the rows that remain and gets no bottom
                    ' padding; every other block reads one extra row below.
                    If lngYLocationInRaster + lngNumRows >= nY Then
                        lngNumRows = nY - lngYLocationInRaster
                        bBottomEdge = 0
                    Else
                        bBottomEdge = 1
                    End If

                    ' Example: a block starting at row 400 with 400 rows and both paddings reads
                    ' rows 399 to 800, 402 rows in all, so block row j sits at buffer row j + 1.
                    bReadOffset = lngYLocationInRaster - bTopEdge
                    bReadSize = lngNumRows + bTopEdge + bBottomEdge

                    ' The input buffer includes the padding rows so facets across block boundaries
                    ' can be evaluated; the output buffer holds only the block's own rows.
                    ReDim tanGrid((nX * bReadSize) - 1)
                    ReDim angGrid((nX * lngNumRows) - 1)

                    bTooSmall = inRaster.readBlock(0, bReadOffset, nX, bReadSize, tanGrid)
                    If bTooSmall = False Then
                        ETR_FlowDirDinf = False
                        Exit Function
                    End If

                    For j = 0 To lngNumRows - 1
                        For i = 0 To nX - 1
                            ' Shifts the row by bTopEdge into the padded buffer and passes
                            ' bReadSize as the height. Facets reaching into padding rows are
                            ' therefore evaluated, and in the first and last blocks the buffer
                            ' edge is the raster edge.
                            nEng = ETR_CellFlowDirDinf(i, j + bTopEdge, tanGrid, nX, bReadSize, dCellSize, inNodata, outNodata)
                            lngCellLocation = i + (j * nX)
                            angGrid(lngCellLocation) = nEng
                        Next i
                    Next j

                    ' Writes only the block's own rows at their raster offset, never the padding
                    ' rows, so no other block's rows are touched.
                    bTooSmall = outRaster.writeBlock(0, lngYLocationInRaster, nX, lngNumRows, angGrid)
                    If bTooSmall = False Then
                        ETR_FlowDirDinf = False
                        Exit Function
                    End If
                    lngBlockCounter = lngBlockCounter + 1
                Next r

            End If

            'successful
            retVal = bTooSmall

        Catch ex As Exception
            ' The error is logged with a line-number string instead of being raised; the caller
            ' only sees False.
            msgString = ex.Message & Utilities.GetLineNumberString()
            logMsg = Utilities.ETR_WriteLogEntry(msgString, ResourceStrings.GetString(13674), False)
            retVal = False
        End Try

        Return retVal
    End Function


    ''' <summary>
    ''' Returns the D-infinity direction of cell (x, y) in a row-major buffer of blockW by blockH
    ''' cells as a bearing in degrees clockwise from north, where north is the row above. It returns
    ''' 0 when no facet slopes down from the cell, and outNoData for a no-data cell or on an
    ''' exception. Each of the eight triangular facets is made of the cell, one side neighbour e1
    ''' and one diagonal neighbour e2, and the steepest downward slope found over all facets wins.
    ''' </summary>
    Public Function ETR_CellFlowDirDinf(ByVal x As Integer, _
                                        ByVal y As Integer, _
                                        ByRef inData() As Single, _
                                        ByVal blockW As Integer, _
                                        ByVal blockH As Integer, _
                                        ByVal dCellSize As Double, _
                                        ByVal inNodata As Double, _
                                        ByVal outNoData As Double) As Single
        'Code translated from David Tarboton's function in TauDEM
        'This determines flow direction using the algorithm in Tarboton, 1997, "A New Method for the
        'determination of Flow Direction and Upslope Areas in Grid Digital Elevation Models"

        Dim acVal As Single
        Dim afVal As Single
        Dim lngCellLocation As Integer
        Dim e0 As Single
        Dim e1 As Single
        Dim e2 As Single
        ' Positions of the facet's two neighbours; they are checked against the buffer before any
        ' read.
        Dim e1X, e1Y, e2X, e2Y As Integer
        Dim ang As Single
        Dim s As Single
        Dim ei As Single
        Dim r As Single
        Dim s1 As Single
        Dim s2 As Single
        Dim k As Integer

        ' Multiples of 90 degrees giving each facet's base direction, counterclockwise from east:
        ' facet k spans from its base toward base + 45 or base - 45.
        Dim e1Offsets() As Integer = New Integer() {0, 1, 1, 2, 2, 3, 3, 4}
        ' Sign applied to the angle inside the facet: +1 turns counterclockwise from the base
        ' direction and -1 clockwise, so neighbouring facets share a base edge.
        Dim e2Offsets() As Integer = New Integer() {1, -1, 1, -1, 1, -1, 1, -1}
        ' ac1 and ac2 give the side neighbour e1 of facet k: east, north, north, west, west,
        ' south, south, east.
        Dim ac1() As Integer = New Integer() {1, 0, 0, -1, -1, 0, 0, 1}
        Dim ac2() As Integer = New Integer() {0, -1, -1, 0, 0, 1, 1, 0}
        ' af1 and af2 give the diagonal neighbour e2: NE, NE, NW, NW, SW, SW, SE, SE. With row -1
        ' upward, facet 0 spans from east to north-east.
        Dim af1() As Integer = New Integer() {1, 1, -1, -1, -1, -1, 1, 1}
        Dim af2() As Integer = New Integer() {-1, -1, -1, -1, 1, 1, 1, 1}
        ' Pi/4, the widest angle that fits inside one facet.
        Dim maxAngle As Double = Math.Atan(1)
        ' Distance to a diagonal neighbour, used when the slope runs straight toward e2.
        Dim diagCellLength As Double = dCellSize * 1.4142135623730951

        Try

            lngCellLocation = x + y * blockW
            e0 = inData(lngCellLocation)

            ' Select Case compares the Single elevation with the Double no-data value for exact
            ' equality.
            Select Case e0
                Case inNodata
                    ang = outNoData

                Case Else
                    ' Starts below any real slope so the first usable facet sets s; ang is only a
                    ' placeholder until then.
                    s = Single.MinValue
                    ang = 360
                    For k = 0 To 7
                        acVal = e1Offsets(k)
                        afVal = e2Offsets(k)
                        e1X = x + ac1(k)
                        e1Y = y + ac2(k)
                        e2X = x + af1(k)
                        e2Y = y + af2(k)

                        ' Both neighbours must lie inside the buffer. Facets that cross the buffer
                        ' edge are ignored, so edge cells weigh fewer facets.
                        If e1X >= 0 And e1X <= blockW - 1 And e2X >= 0 And e2X <= blockW - 1 Then
                            If e1Y >= 0 And e1Y <= blockH - 1 And e2Y >= 0 And e2Y <= blockH - 1 Then
                                'e1 and e2 are the adjacent points of the facet
                                e1 = inData(x + ac1(k) + (y + ac2(k)) * blockW)
                                e2 = inData(x + af1(k) + (y + af2(k)) * blockW)

                                Select Case e1
                                    Case inNodata
                                        'skip
                                    Case Else

                                        ' A facet is used only when both of its neighbours hold
                                        ' data.
                                        If e2 <> inNodata Then
                                            ' Both neighbours are lower, so the direction may lie
                                            ' inside the facet. Example with cell size 1, e0 10,
                                            ' e1 8 and e2 7: s1 = 2, s2 = 1, ei = atan(0.5), about
                                            ' 0.464 rad or 26.6 degrees, and r = the square root
                                            ' of 5, about 2.24.
                                            If e0 > e1 AndAlso e0 > e2 Then
                                                ' Slope toward the side neighbour; it is positive in
                                                ' this branch because e0 > e1.
                                                s1 = (e0 - e1) / dCellSize

                                                If s1 = 0 Then s1 = 0.00001F  'to avoid division by 0

                                                ' Cross slope from the side neighbour down to the
                                                ' diagonal one; it is negative when the diagonal
                                                ' neighbour is higher than the side neighbour.
                                                s2 = (e1 - e2) / dCellSize
                                                '--------------------------
                                                'calculate the direction and slope.
                                                ei = Math.Atan(s2 / s1)
                                                ' Magnitude of the slope vector made from the two
                                                ' component slopes.
                                                r = (s1 ^ 2 + s2 ^ 2) ^ 0.5

                                                If s1 < 0 Then
                                                    If s2 < 0 Then r = -1 * r
                                                End If

                                                If s1 < 0 Then
                                                    If s2 = 0 Then r = -1 * r
                                                End If

                                                If s1 = 0 AndAlso s2 < 0 Then r = -1 * r

                                                If s1 = 0.001 AndAlso s2 < 0 Then r = -1 * r

                                                'keep the flow direction within the facet
                                                If ei < 0 OrElse ei > maxAngle Then
                                                    If ei < 0 Then
                                                        ei = 0
                                                        r = s1
                                                    Else
                                                        ei = maxAngle
                                                        r = (e0 - e2) / diagCellLength
                                                    End If
                                                End If

                                                ' Because of >=, a later facet with an equal slope
                                                ' replaces an earlier one, so ties resolve to the
                                                ' higher k.
                                                If r >= s AndAlso r <> 0.00001 Then
                                                    'assign the parameters
                                                    s = r
                                                    ' Turns the angle inside the facet into an angle
                                                    ' counterclockwise from east. In facet 0 the
                                                    ' example's 0.464 rad stays 0.464; in facet 1 the
                                                    ' same ei gives pi/2 - 0.464.
                                                    ang = afVal * ei + acVal * (Math.PI / 2)
                                                End If

                                            ElseIf e0 > e1 OrElse e0 > e2 Then
                                                ' Only one neighbour is lower, so flow can only run
                                                ' straight along that facet edge: toward e1 with the
                                                ' drop divided by the cell size, or toward e2 with
                                                ' the drop divided by the diagonal length.
                                                If e0 > e1 Then
                                                    ei = 0
                                                    r = (e0 - e1) / dCellSize
                                                Else
                                                    ei = maxAngle
                                                    r = (e0 - e2) / diagCellLength
                                                End If

                                                'assign the parameters
                                                If r >= s AndAlso r <> 0.00001 Then
                                                    s = r
                                                    ang = afVal * ei + acVal * (Math.PI / 2)
                                                End If
                                            End If
                                        End If

                                End Select
                            End If
                        End If

                    Next k

                    ' s stays at 0 or below when no facet was usable or none slopes down, as in a
                    ' pit or a flat. Such cells get 0, which the accumulation routines treat as no
                    ' outflow.
                    If s <= 0 Then
                        ang = 0
                    Else
                        ' Converts radians to degrees rounded to one decimal; the angle is still
                        ' counterclockwise from east.
                        ang = Math.Round(ang * (180 / Math.PI), 1)   'keep the value in degrees

                        ' Turns the mathematical angle into a clockwise bearing from north. East
                        ' (0) gives 450 and wraps to 90, and the example's 26.6 gives 63.4. North
                        ' (90) gives 360, which is kept rather than wrapped to 0, so 0 remains
                        ' reserved for no flow.
                        ang = 360 - ang + 90

                        If ang > 360 Then
                            ang = ang - 360
                        End If
                    End If

            End Select

            ETR_CellFlowDirDinf = ang

        Catch ex As Exception
            ' Any exception, such as an index outside the buffer, returns no-data for this cell
            ' only; the caller carries on with the next cell.
            ETR_CellFlowDirDinf = outNoData
        End Try

    End Function


    ''' <summary>
    ''' Reads bearings of the kind ETR_FlowDirDinf writes and writes to outRaster, for each cell,
    ''' its own 1 plus the fractions of upslope cells that drain through it along D-infinity
    ''' directions. Read and write failures return False at once and exceptions are logged;
    ''' otherwise the result of the last write is returned.
    ''' </summary>
    Public Function ETR_FlowAccDinf(ByRef inRaster As clsRaster, _
                                    ByRef outRaster As clsRaster, _
                                    ByRef frmProg As DormeRia.frmRun) As Boolean
        'Purpose:
        '   Calculates the D-Infinity flow accumulation surface from the D-Infinity direction surface
        'See:
        '   Tarboton (1997). A new Method for Determination of Flow Directions and Upslope Areas in Grid 
        '   Digital Elevation Models. Water Resourc Res, Vol 33, no. 2, pp. 309-319.

        Dim lngProgressSteps As Integer
        ' True means the last allocation, read or write worked. Values returned by ETR_CellDinfAcc
        ' are stored here as well but are replaced by the next read or write before being tested.
        Dim bTooSmall As Boolean
        Dim angle As Single
        Dim lngCellLocation As Integer
        Dim rowColToColumn As Integer
        Dim lngPercentDone As Integer
        Dim Dc As Single
        Dim retVal As Boolean
        ' Holds bearings, not elevations, in this routine.
        Dim tanGrid(0) As Single
        Dim c_tmp As Integer
        Dim r_tmp As Integer
        ' Accumulated flow per cell; each data cell starts at 1.
        Dim angGrid(0) As Single
        ' Pending inflow count per cell: the number of neighbours that have not yet passed flow
        ' in. It becomes -1 once the cell has passed on its own value.
        Dim tempGridInteger(0) As Integer
        Dim lngProgressUpdateIncrement As Integer = 1
        Dim lngLastPercentDone As Integer = 0
        Dim inflowCount As Single = 0
        ' Number of flow transfers in the current pass; a pass that ends with 0 stops the repeat
        ' loop.
        Dim updateCount As Integer
        Dim tempCount As Integer
        Dim dCellSize As Double
        Dim nY As Integer
        Dim inNodata As Double
        Dim nX As Integer
        Dim outNodata As Double
        Dim lngRowCounter As Long
        Dim row As Integer
        Dim col As Integer
        Dim gID As Integer
        Dim accRow As Integer
        Dim accCol As Integer
        ' Holds the number of rows per block, not the number of blocks.
        Dim NumBlocks As Integer
        Dim infNoDataVal As Single
        Dim bottomPadding As Integer
        Dim topPadding As Integer
        Dim passCount As Integer
        Dim lngBlockCounter As Long
        Dim tempPath As String
        Dim tempRasterName As String
        Dim strGRIDPath As String
        ' Index of the last block; blocks run from 0 to this value inclusive.
        Dim outGridSize As Integer
        Dim dt_dsInfRaster As OSGeo.GDAL.DataType
        ' Temporary Int32 raster that carries the inflow counts between block passes in the
        ' streaming path.
        Dim dsInfRaster As clsRaster
        Dim readRowStart As Integer
        Dim readRowCount As Integer
        Dim curRowStart As Integer
        Dim curRowCount As Integer
        Dim blockIndex As Integer
        Dim row_tmp As Integer
        Dim col_tmp As Integer
        Dim boolStat As Boolean
        Dim msgString As String

        Try

            If Not frmProg Is Nothing Then
                Utilities.InitProgressIncrement(100, lngProgressSteps, lngProgressUpdateIncrement)
                frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, lngProgressSteps, lngProgressUpdateIncrement)
                frmProg.Show()
                Application.DoEvents()
            End If

            nX = inRaster.sizeX 'columns
            nY = inRaster.sizeY 'rows
            dCellSize = inRaster.cellSize
            inNodata = inRaster.bandList(0).noDataValue
            outNodata = outRaster.bandList(0).noDataValue

            ' All three full-size buffers must allocate for the in-memory path; if any fails, the
            ' block path is used.
            bTooSmall = RasterUtilities.ETR_RedimSingle(tanGrid, nX, nY)
            If bTooSmall = True Then
                bTooSmall = RasterUtilities.ETR_RedimSingle(angGrid, nX, nY)
                If bTooSmall = True Then
                    bTooSmall = RasterUtilities.ETR_RedimInteger(tempGridInteger, nX, nY)
                End If
            End If

            If bTooSmall = True Then

                '-------------------------------------------------------
                'for small rasters, read the entire raster in one I/O call
                'and run the calc functions
                '-------------------------------------------------------

                bTooSmall = inRaster.readBlock(0, 0, nX, nY, tanGrid)
                If bTooSmall = False Then
                    ETR_FlowAccDinf = False
                    Exit Function
                End If

                'count the neighbours that flow into each cell
                lngRowCounter = 0
                For row = 0 To nY - 1
                    If Not frmProg Is Nothing Then
                        'show progress
                        lngPercentDone = CInt(lngRowCounter * 100 \ nY)
                        If lngPercentDone - lngLastPercentDone >= lngProgressUpdateIncrement Then
                            lngLastPercentDone = lngPercentDone \ lngProgressUpdateIncrement * lngProgressUpdateIncrement
                            frmProg.updateProgress("", lngLastPercentDone.ToString & ResourceStrings.GetString(7394), lngLastPercentDone)
                        End If
                    End If

                    For col = 0 To nX - 1
                        lngCellLocation = col + row * nX
                        Dc = tanGrid(lngCellLocation)
                        ' No-data cells get count -1, so the scan never starts them, and they get
                        ' output no-data.
                        If Dc = inNodata Then
                            tempGridInteger(lngCellLocation) = -1
                            angGrid(lngCellLocation) = outNodata
                        Else
                            tempCount = 0

                            'Search the 8 cells around the current cell
                            For gID = 0 To 7
                                ' Neighbour gID in x8_Dir and y8_Dir order; its bearing is tested
                                ' against the window for the same gID.
                                c_tmp = col + x8_Dir(gID)
                                r_tmp = row + y8_Dir(gID)

                                If c_tmp >= 0 And c_tmp <= nX - 1 Then
                                    If r_tmp >= 0 And r_tmp <= nY - 1 Then
                                        rowColToColumn = c_tmp + r_tmp * nX
                                        angle = tanGrid(rowColToColumn)
                                        ' A bearing of 0 (no outflow) is never counted as inflow,
                                        ' and neither is any value outside 0 to 360, which covers
                                        ' no-data whenever it lies outside that range.
                                        If angle > 0 Then
                                            If angle <= 360 Then
                                                ' Every window except gID 3 is a plain open
                                                ' interval; gID 3 wraps past 360 and needs OrElse.
                                                ' Example: a north neighbour (gID 7) with bearing
                                                ' 200 lies between 135 and 225, so part of its flow
                                                ' runs south into this cell.
                                                If gID <> 3 Then
                                                    If angle > inflowAngleMin(gID) Then
                                                        If angle < inflowAngleMax(gID) Then
                                                            tempCount = tempCount + 1
                                                        End If
                                                    End If
                                                Else
                                                    If angle > inflowAngleMin(gID) OrElse angle < inflowAngleMax(gID) Then
                                                        tempCount = tempCount + 1
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next  'gID
                            ' This count must equal the number of neighbours that will later lower
                            ' it in ETR_CellDinfAcc. If the windows and the split rules disagree,
                            ' the cell never reaches 0 and is never processed.
                            tempGridInteger(lngCellLocation) = tempCount
                            ' Each data cell contributes its own area of 1 before any inflow is
                            ' added.
                            angGrid(lngCellLocation) = 1
                        End If

                    Next   'col
                    lngRowCounter = lngRowCounter + 1
                Next 'row

                'accumulate from every cell that has no unprocessed inflow, until no cell is updated
                Do
                ' Reset for each pass so the loop ends after the first pass in which no transfer
                ' happens.
                updateCount = 0
                lngRowCounter = 0
                ' The progress display restarts at 0 for each pass.
                lngLastPercentDone = 0
                For accRow = 0 To nY - 1
                    If Not frmProg Is Nothing Then
                        'show progress
                        lngPercentDone = CInt(lngRowCounter * 100 \ nY)
                        If lngPercentDone - lngLastPercentDone >= lngProgressUpdateIncrement Then
                            lngLastPercentDone = lngPercentDone \ lngProgressUpdateIncrement * lngProgressUpdateIncrement
                            frmProg.updateProgress("", lngLastPercentDone.ToString & ResourceStrings.GetString(7394), lngLastPercentDone)
                        End If
                    End If

                    For accCol = 0 To nX - 1
                        lngCellLocation = accCol + accRow * nX
                        Dc = tanGrid(lngCellLocation)
                        If Dc <> inNodata Then
                            inflowCount = tempGridInteger(lngCellLocation)
                            ' This path repeats its scan until a pass moves no flow. ETR_CellDinfAcc follows each cell downstream
                            ' as soon as its count reaches 0 and marks processed cells -1, so the
                            ' scan does not start them twice.
                            If inflowCount = 0 Then
                                ' Passes zero padding rows because the whole raster is in memory,
                                ' so recursion may enter any row. A receiver reached beyond the
                                ' depth limit is left unmarked with count 0, so a later scan
                                ' starts it from there.
                                bTooSmall = ETR_CellDinfAcc(accCol, accRow, tanGrid, tempGridInteger, angGrid, nX, nY, 0, 0, updateCount)
                            End If
                        End If
                    Next ' col
                    lngRowCounter = lngRowCounter + 1
                Next  ' row
                Loop While updateCount > 0

                ' Writes the finished accumulation in one call; its result becomes the return
                ' value.
                bTooSmall = outRaster.writeBlock(0, 0, nX, nY, angGrid)

            Else

                '-------------------------------------------
                'for large rasters, read the raster in blocks according to row
                'and run the calc functions with 1-cell borders 
                '-------------------------------------------

                ReDim tanGrid(0)
                ReDim angGrid(0)
                ReDim tempGridInteger(0)

                ' Builds the temporary raster path from the temp folder and a generated name.
                tempPath = Utilities.ETR_GetTempPath()
                tempRasterName = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), String.Empty)
                strGRIDPath = tempPath & ResourceStrings.GetString(4235) & tempRasterName
                dsInfRaster = New clsRaster()

                'temporary raster holding the inflow counts
                dt_dsInfRaster = OSGeo.GDAL.DataType.GDT_Int32
                infNoDataVal = -2.1474836E+09F
                ' Creates a single-band Int32 count raster with inRaster's shape. It exists only
                ' for this call and is deleted on success below, or in Finally otherwise.
                bTooSmall = dsInfRaster.createFromRaster(strGRIDPath, inRaster, 1, infNoDataVal, dt_dsInfRaster)

                ' Same rows-per-block rule as in ETR_FlowDirDinf.
                NumBlocks = BufferLimit \ nX   'the number of rows per block
                ' Example: 1,000 rows at 400 rows per block gives 2, so blocks 0, 1 and 2 are
                ' visited.
                outGridSize = nY \ NumBlocks

                'first pass: count the inflows of each cell
                lngBlockCounter = 0
                For blockIndex = 0 To outGridSize

                    If Not frmProg Is Nothing Then
                        'Show progress
                        If outGridSize = 0 Then
                            ' A single block would make the division below use zero, so a fixed
                            ' midpoint is shown.
                            lngPercentDone = 50
                        Else
                            lngPercentDone = CInt(lngBlockCounter * 100 \ outGridSize)
                        End If
                        If lngPercentDone - lngLastPercentDone >= lngProgressUpdateIncrement Then
                            lngLastPercentDone = lngPercentDone \ lngProgressUpdateIncrement * lngProgressUpdateIncrement
                            frmProg.updateProgress("", lngLastPercentDone.ToString & ResourceStrings.GetString(7394), lngLastPercentDone)
                        End If
                    End If

                    curRowStart = blockIndex * NumBlocks
                    curRowCount = NumBlocks

                    If curRowStart = 0 Then
                        topPadding = 0
                    Else
                        topPadding = 1   'padding row at the top
                    End If

                    If curRowStart + curRowCount >= nY Then  'the end of the grid
                        curRowCount = nY - curRowStart
                        bottomPadding = 0
                    Else
                        bottomPadding = 1   'add a padding row to every block except the last
                    End If

                    ' Example with 400 rows per block: block 1 reads rows 399 to 800. Its own rows
                    ' are buffer rows 1 to 400, buffer row 0 belongs to block 0, and buffer row
                    ' 401 belongs to block 2.
                    readRowStart = curRowStart - topPadding
                    readRowCount = curRowCount + topPadding + bottomPadding

                    ' Unlike ETR_FlowDirDinf, all buffers here include the padding rows, because
                    ' the whole window is written back.
                    ReDim tanGrid((nX * readRowCount) - 1)
                    ReDim angGrid((nX * readRowCount) - 1)
                    ReDim tempGridInteger((nX * readRowCount) - 1)

                    bTooSmall = inRaster.readBlock(0, readRowStart, nX, readRowCount, tanGrid)
                    ' Also reads the stored accumulation and counts, so padding rows keep the
                    ' values already saved for the neighbouring blocks when the window is written
                    ' back.
                    If bTooSmall = True Then bTooSmall = outRaster.readBlock(0, readRowStart, nX, readRowCount, angGrid)
                    If bTooSmall = True Then bTooSmall = dsInfRaster.readBlock(0, readRowStart, nX, readRowCount, tempGridInteger)

                    If bTooSmall = False Then
                        ETR_FlowAccDinf = False
                        Exit Function
                    End If

                    ' Counts are computed only for the block's own rows; padding rows pass through
                    ' unchanged.
                    For row_tmp = topPadding To topPadding + curRowCount - 1
                        For col_tmp = 0 To nX - 1
                            lngCellLocation = col_tmp + row_tmp * nX
                            Dc = tanGrid(lngCellLocation)
                            If Dc = inNodata Then
                                angGrid(lngCellLocation) = outNodata
                            Else
                                tempCount = 0
                                For gID = 0 To 7
                                    c_tmp = col_tmp + x8_Dir(gID)
                                    r_tmp = row_tmp + y8_Dir(gID)

                                    If c_tmp >= 0 And c_tmp <= nX - 1 Then
                                        ' Rows are bounded by the padded window, so neighbours in
                                        ' padding rows are seen; in the first and last block the
                                        ' window edge is the raster edge.
                                        If r_tmp >= 0 And r_tmp <= readRowCount - 1 Then
                                            angle = tanGrid(c_tmp + r_tmp * nX)
                                            If angle > 0 Then
                                                If angle <= 360 Then
                                                    If gID <> 3 Then
                                                        If angle > inflowAngleMin(gID) Then
                                                            If angle < inflowAngleMax(gID) Then
                                                                tempCount = tempCount + 1
                                                            End If
                                                        End If
                                                    Else
                                                        If angle > inflowAngleMin(gID) OrElse angle < inflowAngleMax(gID) Then
                                                            tempCount = tempCount + 1
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next 'gID
                                tempGridInteger(lngCellLocation) = tempCount
                                ' Start value of 1 for the cell's own area, as in the in-memory
                                ' path.
                                angGrid(lngCellLocation) = 1
                            End If
                        Next   'col_tmp
                    Next   'row_tmp

                    ' Writes the whole window, padding included. Blocks are handled top to bottom
                    ' and each one reads after the previous one wrote, so rows shared between
                    ' neighbouring blocks stay consistent.
                    bTooSmall = outRaster.writeBlock(0, readRowStart, nX, readRowCount, angGrid)
                    If bTooSmall = False Then
                        ETR_FlowAccDinf = False
                        Exit Function
                    End If
                    ' Counts go to the temporary raster so the accumulation passes can read them
                    ' block by block.
                    bTooSmall = dsInfRaster.writeBlock(0, readRowStart, nX, readRowCount, tempGridInteger)
                    If bTooSmall = False Then
                        ETR_FlowAccDinf = False
                        Exit Function
                    End If
                    lngBlockCounter = lngBlockCounter + 1
                Next   'blockIndex

                'repeat the accumulation over all blocks until no cell is updated
                passCount = 0
                ' Each pass visits all blocks from top to bottom. Flow pushed into a padding row
                ' is stored in the neighbouring block's rows but not followed here, so a receiver
                ' in the block above is started only on the next pass; passes repeat until one
                ' moves no flow.
                Do
                    updateCount = 0
                    passCount = passCount + 1
                    lngBlockCounter = 0
                    lngLastPercentDone = 0
                    For blockIndex = 0 To outGridSize

                        If Not frmProg Is Nothing Then
                            If outGridSize = 0 Then
                                lngPercentDone = 50
                            Else
                                lngPercentDone = CInt(lngBlockCounter * 100 \ outGridSize)
                            End If
                            If lngPercentDone - lngLastPercentDone >= lngProgressUpdateIncrement Then
                                lngLastPercentDone = lngPercentDone \ lngProgressUpdateIncrement * lngProgressUpdateIncrement
                                ' The pass number is shown in front of the progress text.
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & passCount.ToString, lngLastPercentDone.ToString & ResourceStrings.GetString(7394), lngLastPercentDone)
                            End If
                        End If

                        curRowStart = blockIndex * NumBlocks
                        curRowCount = NumBlocks
                        If curRowStart = 0 Then
                            topPadding = 0
                        Else
                            topPadding = 1
                        End If

                        If curRowStart + curRowCount >= nY Then  'the final block
                            curRowCount = nY - curRowStart
                            bottomPadding = 0
                        Else
                            bottomPadding = 1
                        End If

                        readRowStart = curRowStart - topPadding
                        readRowCount = curRowCount + topPadding + bottomPadding

                        ReDim tanGrid((nX * readRowCount) - 1)
                        ReDim angGrid((nX * readRowCount) - 1)
                        ReDim tempGridInteger((nX * readRowCount) - 1)

                        bTooSmall = inRaster.readBlock(0, readRowStart, nX, readRowCount, tanGrid)
                        If bTooSmall = True Then bTooSmall = outRaster.readBlock(0, readRowStart, nX, readRowCount, angGrid)
                        If bTooSmall = True Then bTooSmall = dsInfRaster.readBlock(0, readRowStart, nX, readRowCount, tempGridInteger)

                        If bTooSmall = False Then
                            ETR_FlowAccDinf = False
                            Exit Function
                        End If

                        For row_tmp = topPadding To topPadding + curRowCount - 1
                            For col_tmp = 0 To nX - 1
                                lngCellLocation = col_tmp + row_tmp * nX
                                Dc = tanGrid(lngCellLocation)
                                If Dc = inNodata Then
                                    angGrid(lngCellLocation) = outNodata
                                Else
                                    inflowCount = tempGridInteger(lngCellLocation)
                                    If inflowCount = 0 Then
                                        ' topPadding and bottomPadding keep the recursion out of
                                        ' padding rows, which belong to other blocks. Transfers
                                        ' into those rows are still recorded and written back.
                                        bTooSmall = ETR_CellDinfAcc(col_tmp, row_tmp, tanGrid, tempGridInteger, angGrid, nX, readRowCount, topPadding, bottomPadding, updateCount)
                                    End If
                                End If
                            Next ' col
                        Next  ' row

                        ' Written after every block so the next block, and the next pass, read the
                        ' updated accumulation and counts.
                        bTooSmall = outRaster.writeBlock(0, readRowStart, nX, readRowCount, angGrid)
                        If bTooSmall = False Then
                            ETR_FlowAccDinf = False
                            Exit Function
                        End If
                        bTooSmall = dsInfRaster.writeBlock(0, readRowStart, nX, readRowCount, tempGridInteger)
                        If bTooSmall = False Then
                            ETR_FlowAccDinf = False
                            Exit Function
                        End If
                        lngBlockCounter = lngBlockCounter + 1
                    Next   'blockIndex
                Loop While updateCount > 0

                ' On success the count raster is deleted and the reference cleared, so the Finally
                ' block below has nothing left to do.
                If Not dsInfRaster Is Nothing Then
                    dsInfRaster.SaveStatistics()
                    boolStat = dsInfRaster.deleteRaster()
                    dsInfRaster = Nothing
                End If

            End If

            'successful
            retVal = bTooSmall

        Catch ex As Exception
            msgString = ex.Message & Utilities.GetLineNumberString()
            Utilities.ETR_WriteLogEntry(msgString, ResourceStrings.GetString(13647), False)
            retVal = False
        Finally
            ' Runs after an early Exit Function or an exception as well, closing and deleting the
            ' temporary count raster. On the in-memory path the reference was never set, and on
            ' block success it is already Nothing.
            If Not dsInfRaster Is Nothing Then
                boolStat = dsInfRaster.CloseDataset()
                boolStat = dsInfRaster.deleteRaster()
            End If
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Handles one cell whose inflows are all in: marks it done, adds its value to its one or two
    ''' D-infinity receivers in the fractions given by its bearing, lowers each receiver's count,
    ''' and recurses into any receiver whose count reaches 0. Receivers outside the blockW by blockH
    ''' buffer get nothing. iTop and iBottom are the numbers of padding rows at the top and bottom;
    ''' those rows may receive flow but are never recursed into.
    ''' </summary>
    Public Function ETR_CellDinfAcc(ByVal col As Integer, _
                                    ByVal row As Integer, _
                                    ByRef inGrid() As Single, _
                                    ByRef tempGrid() As Integer, _
                                    ByRef resultGrid() As Single, _
                                    ByVal blockW As Integer, _
                                    ByVal blockH As Integer, _
                                    ByVal iTop As Integer, _
                                    ByVal iBottom As Integer, _
                                    ByRef updateCount As Integer) As Boolean
        'Recursive function: passes the accumulated flow of a cell to its two
        'D-Infinity receiving cells and follows them once all their inflows are processed

        Dim bResult As Boolean
        ' f1 and (t, u) are the share and position of the receiver at the lower 45-degree boundary
        ' of the bearing.
        Dim f1 As Single
        ' r and (v, w) are the share and position of the receiver at the upper boundary; f1 + r is
        ' 1 whenever a branch below matches.
        Dim r As Single
        Dim t As Integer
        Dim v As Integer
        Dim u As Integer
        Dim w As Integer
        Dim lngCellLocation As Integer
        ' The cell's value is complete here because it is processed only after every counted
        ' inflow has been added.
        Dim tempresultGrid As Single
        Dim fDirection As Single
        Dim lngCellLocationThreshCurrent As Integer
        Dim tempCellLocation As Integer

        Try

            'limit the recursion depth
            If Utilities.RecursionDepth > Utilities.MaxRecursionDepth Then
                ' Returns before the cell is marked, so a refused cell keeps count 0 and a later
                ' scan processes it.
                ETR_CellDinfAcc = False
                Exit Function
            End If
            ' Utilities.RecursionDepth counts the nested calls of both recursive functions and is
            ' lowered again before a normal return.
            Utilities.RecursionDepth = Utilities.RecursionDepth + 1

            lngCellLocation = col + (row * blockW)

            'Set the cell to be processed
            tempGrid(lngCellLocation) = -1
            ' A bearing of 0, or one outside 0 to 360, matches no branch below, so f1 and r stay 0
            ' and the cell passes nothing on.
            fDirection = inGrid(lngCellLocation)
            tempresultGrid = resultGrid(lngCellLocation)

            'Split the flow between the two cells of the facet
            If fDirection > 0 AndAlso fDirection < 45 Then
                ' Example: bearing 30 gives f1 = 15/45, about 0.33, to the cell above and r =
                ' 30/45, about 0.67, to the cell above-right; with a value of 6 they receive 2 and
                ' 4.
                f1 = (45 - fDirection) / 45
                t = col
                u = row - 1
                r = fDirection / 45
                v = col + 1
                w = row - 1

            ElseIf fDirection >= 45 AndAlso fDirection < 90 Then
                ' A bearing of exactly 45 lands here with f1 = 1 to the north-east cell and r = 0,
                ' so only one receiver is updated; this matches the open windows used when
                ' counting inflows.
                f1 = (90 - fDirection) / 45
                t = col + 1
                u = row - 1
                r = (fDirection - 45) / 45
                v = col + 1
                w = row

            ElseIf fDirection >= 90 AndAlso fDirection < 135 Then
                f1 = (135 - fDirection) / 45
                t = col + 1
                u = row
                r = (fDirection - 90) / 45
                v = col + 1
                w = row + 1

            ElseIf fDirection >= 135 AndAlso fDirection < 180 Then
                f1 = (180 - fDirection) / 45
                t = col + 1
                u = row + 1
                r = (fDirection - 135) / 45
                v = col
                w = row + 1

            ElseIf fDirection >= 180 AndAlso fDirection < 225 Then
                f1 = (225 - fDirection) / 45
                t = col
                u = row + 1
                r = (fDirection - 180) / 45
                v = col - 1
                w = row + 1

            ElseIf fDirection >= 225 AndAlso fDirection < 270 Then
                f1 = (270 - fDirection) / 45
                t = col - 1
                u = row + 1
                r = (fDirection - 225) / 45
                v = col - 1
                w = row

            ElseIf fDirection >= 270 AndAlso fDirection < 315 Then
                f1 = (315 - fDirection) / 45
                t = col - 1
                u = row
                r = (fDirection - 270) / 45
                v = col - 1
                w = row - 1

            ElseIf fDirection >= 315 AndAlso fDirection <= 360 Then
                ' Bearing 360 is north: f1 = 0 and r = 1, so all the flow goes to the cell above.
                f1 = (360 - fDirection) / 45
                t = col - 1
                u = row - 1
                r = (fDirection - 315) / 45
                v = col
                w = row - 1
            End If

            ' Zero shares are skipped, so a receiver's count is lowered only by neighbours that
            ' were counted as its inflows.
            If f1 > 0 Then
                If t >= 0 And t <= blockW - 1 Then
                    If u >= 0 And u <= blockH - 1 Then
                        lngCellLocationThreshCurrent = t + (u * blockW)
                        resultGrid(lngCellLocationThreshCurrent) += f1 * tempresultGrid

                        'one inflow of the target cell is processed
                        tempGrid(lngCellLocationThreshCurrent) -= 1

                        'Counts the current number of cells that are processed
                        updateCount = updateCount + 1

                        'process the target cell once all of its inflows are processed
                        If tempGrid(lngCellLocationThreshCurrent) = 0 Then
                            ' Recursion stays inside the block's own rows. A receiver in a padding
                            ' row keeps its lowered count, which is written back and acted on when
                            ' its own block is scanned.
                            If u >= iTop And u <= blockH - 1 - iBottom Then
                                bResult = ETR_CellDinfAcc(t, u, inGrid, tempGrid, resultGrid, blockW, blockH, iTop, iBottom, updateCount)
                            End If
                        End If
                    End If
                End If
            End If

            If r > 0 Then
                If v >= 0 And v <= blockW - 1 Then
                    If w >= 0 And w <= blockH - 1 Then
                        tempCellLocation = v + (w * blockW)
                        resultGrid(tempCellLocation) += r * tempresultGrid

                        tempGrid(tempCellLocation) -= 1

                        updateCount = updateCount + 1

                        If tempGrid(tempCellLocation) = 0 Then
                            If w >= iTop And w <= blockH - 1 - iBottom Then
                                bResult = ETR_CellDinfAcc(v, w, inGrid, tempGrid, resultGrid, blockW, blockH, iTop, iBottom, updateCount)
                            End If
                        End If
                    End If
                End If
            End If

            ' Balances the increment made on entry; a call refused at the depth check made no
            ' increment, so it needs no decrement.
            Utilities.RecursionDepth = Utilities.RecursionDepth - 1
            ' bResult only receives the results of nested calls, so a cell that recurses nowhere
            ' returns False; the callers shown do not act on this value.
            ETR_CellDinfAcc = bResult

        Catch ex As Exception
            ETR_CellDinfAcc = False
        End Try
    End Function


    ''' <summary>
    ''' Accumulates flow like ETR_FlowAccDinf, reading bearings from dirInfRaster and D8 codes from
    ''' dir8Raster with the same windows, and writes to outRaster. A cell whose accumulated value
    ''' reaches threshHold passes its whole value to its D8 neighbour instead of splitting it.
    ''' Inflow counts are still taken from the D-infinity bearings only. It returns the result of
    ''' the last write, or False on a failed read or write or an exception.
    ''' </summary>
    Public Function ETR_FlowAccDinfM(ByRef dirInfRaster As clsRaster, _
                                     ByRef outRaster As clsRaster, _
                                     ByVal threshHold As Double, _
                                     ByRef dir8Raster As clsRaster, _
                                     ByRef frmProg As DormeRia.frmRun) As Boolean
        'Purpose:
        '   Calculates flow accumulation surface from the D-Inf direction surface;
        '   cells above the threshold pass their flow along the D8 direction surface
        'See:
        '   Tarboton (1997). A new Method for Determination of Flow Directions and Upslope Areas in Grid 
        '   Digital Elevation Models. Water Resourc Res, Vol 33, no. 2, pp. 309-319.

        Dim lngProgressSteps As Integer
        ' True means the last read or write worked; its final value becomes the return value.
        Dim bTooSmall As Boolean
        Dim angle As Single
        Dim lngCellLocation As Integer
        Dim rowColToColumn As Integer
        Dim lngPercentDone As Integer
        Dim Dc As Single
        ' D8 codes for the same cells, read with the same window as tanGrid so the indexes line
        ' up.
        Dim tanDir8Grid(0) As Single
        Dim tanGrid(0) As Single
        Dim retVal As Boolean
        Dim c_tmp As Integer
        Dim r_tmp As Integer
        Dim angGrid(0) As Single
        Dim tempGridInteger(0) As Integer
        Dim lngProgressUpdateIncrement As Integer = 1
        Dim lngLastPercentDone As Integer = 0
        Dim inflowCount As Single = 0
        Dim updateCount As Integer
        Dim tempCount As Integer
        Dim dCellSize As Double
        Dim nY As Integer
        Dim inNodata As Double
        Dim nX As Integer
        Dim outNodata As Double
        Dim passCount As Integer
        Dim lngRowCounter As Long
        Dim row As Integer
        Dim col As Integer
        Dim gID As Integer
        Dim accRow As Integer
        Dim accCol As Integer
        Dim NumBlocks As Integer
        Dim infNoDataVal As Single
        Dim bottomPadding As Integer
        Dim topPadding As Integer
        Dim lngBlockCounter As Long
        Dim tempPath As String
        Dim tempRasterName As String
        Dim strGRIDPath As String
        Dim outGridSize As Integer
        Dim dt_dsInfRaster As OSGeo.GDAL.DataType
        Dim dsInfRaster As clsRaster
        Dim readRowStart As Integer
        Dim readRowCount As Integer
        Dim curRowStart As Integer
        Dim curRowCount As Integer
        Dim blockIndex As Integer
        Dim row_tmp As Integer
        Dim col_tmp As Integer
        Dim boolStat As Boolean
        Dim msgString As String
        Dim logMsg As Boolean

        Try

            If Not frmProg Is Nothing Then
                Utilities.InitProgressIncrement(100, lngProgressSteps, lngProgressUpdateIncrement)
                frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, lngProgressSteps, lngProgressUpdateIncrement)
                frmProg.Show()
                Application.DoEvents()
            End If

            ' dirInfRaster sets the grid size; dir8Raster and outRaster are read and written with
            ' the same windows, so their shape must match it.
            nX = dirInfRaster.sizeX 'columns
            nY = dirInfRaster.sizeY 'rows
            dCellSize = dirInfRaster.cellSize
            inNodata = dirInfRaster.bandList(0).noDataValue
            outNodata = outRaster.bandList(0).noDataValue

            bTooSmall = RasterUtilities.ETR_RedimSingle(tanGrid, nX, nY)
            If bTooSmall = True Then
                bTooSmall = RasterUtilities.ETR_RedimSingle(tanDir8Grid, nX, nY)
                If bTooSmall = True Then
                    bTooSmall = RasterUtilities.ETR_RedimSingle(angGrid, nX, nY)
                    If bTooSmall = True Then
                        bTooSmall = RasterUtilities.ETR_RedimInteger(tempGridInteger, nX, nY)
                    End If
                End If
            End If

            'always use the block processing
            bTooSmall = False

            If bTooSmall = True Then

                '-------------------------------------------------------
                'for small rasters, read the entire raster in one I/O call
                'and run the calc functions
                '-------------------------------------------------------

                bTooSmall = dirInfRaster.readBlock(0, 0, nX, nY, tanGrid)
                If bTooSmall = False Then
                    ETR_FlowAccDinfM = False
                    Exit Function
                End If
                bTooSmall = dir8Raster.readBlock(0, 0, nX, nY, tanDir8Grid)
                If bTooSmall = False Then
                    ETR_FlowAccDinfM = False
                    Exit Function
                End If

                'count the neighbours that flow into each cell
                lngRowCounter = 0
                For row = 0 To nY - 1
                    'show progress
                    If Not frmProg Is Nothing Then
                        lngPercentDone = CInt(lngRowCounter * 100 \ nY)
                        If lngPercentDone - lngLastPercentDone >= lngProgressUpdateIncrement Then
                            lngLastPercentDone = lngPercentDone \ lngProgressUpdateIncrement * lngProgressUpdateIncrement
                            frmProg.updateProgress("", lngLastPercentDone.ToString & ResourceStrings.GetString(7394), lngLastPercentDone)
                        End If
                    End If

                    For col = 0 To nX - 1
                        lngCellLocation = col + row * nX
                        Dc = tanGrid(lngCellLocation)
                        If Dc <> inNodata Then
                            tempCount = 0
                            For gID = 0 To 7
                                c_tmp = col + x8_Dir(gID)
                                r_tmp = row + y8_Dir(gID)

                                If c_tmp >= 0 And c_tmp <= nX - 1 Then
                                    If r_tmp >= 0 And r_tmp <= nY - 1 Then
                                        rowColToColumn = c_tmp + r_tmp * nX
                                        angle = tanGrid(rowColToColumn)

                                        If angle > 0 Then
                                            If angle <= 360 Then
                                                If gID <> 3 Then
                                                    If angle > inflowAngleMin(gID) Then
                                                        If angle < inflowAngleMax(gID) Then
                                                            tempCount = tempCount + 1
                                                        End If
                                                    End If
                                                Else
                                                    If angle > inflowAngleMin(gID) OrElse angle < inflowAngleMax(gID) Then
                                                        tempCount = tempCount + 1
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next 'gID
                            tempGridInteger(lngCellLocation) = tempCount
                            angGrid(lngCellLocation) = 1
                        Else
                            tempGridInteger(lngCellLocation) = -1
                            angGrid(lngCellLocation) = outNodata
                        End If

                    Next 'col
                    lngRowCounter = lngRowCounter + 1
                Next 'row

                'repeat the accumulation until no cell is updated
                passCount = 0
                Do
                    passCount = passCount + 1
                    updateCount = 0
                    lngRowCounter = 0
                    lngLastPercentDone = 0
                    For accRow = 0 To nY - 1
                        If Not frmProg Is Nothing Then
                            'show progress
                            lngPercentDone = CInt(lngRowCounter * 100 \ nY)
                            If lngPercentDone - lngLastPercentDone >= lngProgressUpdateIncrement Then
                                lngLastPercentDone = lngPercentDone \ lngProgressUpdateIncrement * lngProgressUpdateIncrement
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & passCount.ToString, lngLastPercentDone.ToString & ResourceStrings.GetString(7394), lngLastPercentDone)
                            End If
                        End If

                        For accCol = 0 To nX - 1
                            lngCellLocation = accCol + accRow * nX
                            Dc = tanGrid(lngCellLocation)

                            If Dc <> inNodata Then
                                inflowCount = tempGridInteger(lngCellLocation)
                                If inflowCount = 0 Then
                                    bTooSmall = ETR_CellDinfAccM(accCol, accRow, tanGrid, tanDir8Grid, tempGridInteger, angGrid, threshHold, nX, nY, 0, 0, updateCount)
                                End If
                            End If
                        Next ' col
                        lngRowCounter = lngRowCounter + 1
                    Next  ' row
                Loop While updateCount > 0

                bTooSmall = outRaster.writeBlock(0, 0, nX, nY, angGrid)

            Else

                '-------------------------------------------
                'for large rasters, read the raster in blocks according to row
                'and run the calc functions with 1-cell borders 
                '-------------------------------------------

                ReDim tanGrid(0)
                ReDim tanDir8Grid(0)
                ReDim angGrid(0)
                ReDim tempGridInteger(0)

                ' Builds the temporary raster path from the temp folder and a generated name, as
                ' in ETR_FlowAccDinf.
                tempPath = Utilities.ETR_GetTempPath()
                tempRasterName = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), String.Empty)
                strGRIDPath = tempPath & ResourceStrings.GetString(4235) & tempRasterName
                dsInfRaster = New clsRaster()

                'temporary raster holding the inflow counts
                dt_dsInfRaster = OSGeo.GDAL.DataType.GDT_Int32
                infNoDataVal = -2.1474836E+09F
                ' Single-band Int32 count raster shaped like dirInfRaster; it is deleted on
                ' success below, or in Finally otherwise.
                bTooSmall = dsInfRaster.createFromRaster(strGRIDPath, dirInfRaster, 1, infNoDataVal, dt_dsInfRaster)

                ' Rows per block, as in the other streaming paths.
                NumBlocks = BufferLimit \ nX   'the number of rows per block
                ' Last block index; the loops run up to it inclusive so the remainder rows form a
                ' final, shorter block.
                outGridSize = nY \ NumBlocks

                'first pass: count the inflows of each cell
                lngBlockCounter = 0
                For blockIndex = 0 To outGridSize
                    'show progress
                    If Not frmProg Is Nothing Then
                        If outGridSize = 0 Then
                            lngPercentDone = 50
                        Else
                            lngPercentDone = CInt(lngBlockCounter * 100 \ outGridSize)
                        End If
                        If lngPercentDone - lngLastPercentDone >= lngProgressUpdateIncrement Then
                            lngLastPercentDone = lngPercentDone \ lngProgressUpdateIncrement * lngProgressUpdateIncrement
                            frmProg.updateProgress("", lngLastPercentDone.ToString & ResourceStrings.GetString(7394), lngLastPercentDone)
                        End If
                    End If

                    curRowStart = blockIndex * NumBlocks
                    curRowCount = NumBlocks

                    If curRowStart = 0 Then
                        topPadding = 0
                    Else
                        topPadding = 1   'padding row at the top
                    End If

                    If curRowStart + curRowCount >= nY Then  'the end of the grid
                        curRowCount = nY - curRowStart
                        bottomPadding = 0
                    Else
                        bottomPadding = 1   'add a padding row to every block except the last
                    End If

                    ' Same padded window as in ETR_FlowAccDinf: one row above unless it is the
                    ' first block, and one row below unless it is the last.
                    readRowStart = curRowStart - topPadding
                    readRowCount = curRowCount + topPadding + bottomPadding

                    ReDim tanGrid((nX * readRowCount) - 1)
                    ReDim tanDir8Grid((nX * readRowCount) - 1)
                    ReDim angGrid((nX * readRowCount) - 1)
                    ReDim tempGridInteger((nX * readRowCount) - 1)

                    bTooSmall = dirInfRaster.readBlock(0, readRowStart, nX, readRowCount, tanGrid)
                    ' Reads the D8 codes with the same window so tanDir8Grid and tanGrid share
                    ' indexes; ETR_CellDinfAccM looks up the code of the cell it is processing.
                    If bTooSmall = True Then bTooSmall = dir8Raster.readBlock(0, readRowStart, nX, readRowCount, tanDir8Grid)
                    If bTooSmall = True Then bTooSmall = outRaster.readBlock(0, readRowStart, nX, readRowCount, angGrid)
                    If bTooSmall = True Then bTooSmall = dsInfRaster.readBlock(0, readRowStart, nX, readRowCount, tempGridInteger)

                    If bTooSmall = False Then
                        ETR_FlowAccDinfM = False
                        Exit Function
                    End If

                    For row_tmp = topPadding To topPadding + curRowCount - 1
                        For col_tmp = 0 To nX - 1
                            lngCellLocation = col_tmp + row_tmp * nX
                            Dc = tanGrid(lngCellLocation)
                            ' No-data cells also get count -1 in the stored counts here, so the
                            ' scan can never start them.
                            If Dc = inNodata Then
                                tempGridInteger(lngCellLocation) = -1
                                angGrid(lngCellLocation) = outNodata
                            Else
                                tempCount = 0
                                For gID = 0 To 7
                                    c_tmp = col_tmp + x8_Dir(gID)
                                    r_tmp = row_tmp + y8_Dir(gID)

                                    ' The row bound is the padded window, so neighbours in padding
                                    ' rows are counted too.
                                    If (c_tmp >= 0 And c_tmp <= nX - 1) AndAlso (r_tmp >= 0 And r_tmp <= readRowCount - 1) Then
                                        angle = tanGrid(c_tmp + r_tmp * nX)
                                        If angle > 0 Then
                                            If angle <= 360 Then
                                                If gID <> 3 Then
                                                    If angle > inflowAngleMin(gID) Then
                                                        If angle < inflowAngleMax(gID) Then
                                                            tempCount = tempCount + 1
                                                        End If
                                                    End If
                                                Else
                                                    If angle > inflowAngleMin(gID) OrElse angle < inflowAngleMax(gID) Then
                                                        tempCount = tempCount + 1
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next 'gID
                                tempGridInteger(lngCellLocation) = tempCount
                                ' Start value of 1 for the cell's own area.
                                angGrid(lngCellLocation) = 1
                            End If
                        Next   'col_tmp
                    Next   'row_tmp

                    ' Writes the whole window, padding included; blocks are handled in order, so
                    ' shared rows stay consistent.
                    bTooSmall = outRaster.writeBlock(0, readRowStart, nX, readRowCount, angGrid)
                    If bTooSmall = False Then
                        ETR_FlowAccDinfM = False
                        Exit Function
                    End If
                    bTooSmall = dsInfRaster.writeBlock(0, readRowStart, nX, readRowCount, tempGridInteger)
                    If bTooSmall = False Then
                        ETR_FlowAccDinfM = False
                        Exit Function
                    End If
                    lngBlockCounter = lngBlockCounter + 1
                Next   'blockIndex

                'repeat the accumulation over all blocks until no cell is updated
                passCount = 0
                ' Each pass visits all blocks from top to bottom and repeats until a pass moves no
                ' flow; receivers in the block above are only reached on a later pass.
                Do
                    updateCount = 0
                    passCount = passCount + 1
                    lngBlockCounter = 0
                    lngLastPercentDone = 0
                    For blockIndex = 0 To outGridSize
                        'show progress
                        If Not frmProg Is Nothing Then
                            If outGridSize = 0 Then
                                lngPercentDone = 50
                            Else
                                lngPercentDone = CInt(lngBlockCounter * 100 \ outGridSize)
                            End If
                            If lngPercentDone - lngLastPercentDone >= lngProgressUpdateIncrement Then
                                lngLastPercentDone = lngPercentDone \ lngProgressUpdateIncrement * lngProgressUpdateIncrement
                                ' The pass number is shown in front of the progress text.
                                frmProg.updateProgress(ResourceStrings.GetString(13626) & passCount.ToString, lngLastPercentDone.ToString & ResourceStrings.GetString(7394), lngLastPercentDone)
                            End If
                        End If

                        curRowStart = blockIndex * NumBlocks
                        curRowCount = NumBlocks
                        If curRowStart = 0 Then
                            topPadding = 0
                        Else
                            topPadding = 1
                        End If

                        If curRowStart + curRowCount >= nY Then  'the final block
                            curRowCount = nY - curRowStart
                            bottomPadding = 0
                        Else
                            bottomPadding = 1
                        End If

                        readRowStart = curRowStart - topPadding
                        readRowCount = curRowCount + topPadding + bottomPadding

                        ReDim tanGrid((nX * readRowCount) - 1)
                        ReDim tanDir8Grid((nX * readRowCount) - 1)
                        ReDim angGrid((nX * readRowCount) - 1)
                        ReDim tempGridInteger((nX * readRowCount) - 1)

                        bTooSmall = dirInfRaster.readBlock(0, readRowStart, nX, readRowCount, tanGrid)
                        If bTooSmall = True Then bTooSmall = dir8Raster.readBlock(0, readRowStart, nX, readRowCount, tanDir8Grid)
                        If bTooSmall = True Then bTooSmall = outRaster.readBlock(0, readRowStart, nX, readRowCount, angGrid)
                        If bTooSmall = True Then bTooSmall = dsInfRaster.readBlock(0, readRowStart, nX, readRowCount, tempGridInteger)

                        If bTooSmall = False Then
                            ETR_FlowAccDinfM = False
                            Exit Function
                        End If

                        For row_tmp = topPadding To topPadding + curRowCount - 1
                            For col_tmp = 0 To nX - 1
                                lngCellLocation = col_tmp + row_tmp * nX
                                Dc = tanGrid(lngCellLocation)
                                If Dc <> inNodata Then
                                    inflowCount = tempGridInteger(lngCellLocation)
                                    If inflowCount = 0 Then
                                        ' Same call pattern as in ETR_FlowAccDinf, plus the D8
                                        ' buffer and the threshold; padding rows are not recursed
                                        ' into.
                                        bTooSmall = ETR_CellDinfAccM(col_tmp, row_tmp, tanGrid, tanDir8Grid, tempGridInteger, angGrid, threshHold, nX, readRowCount, topPadding, bottomPadding, updateCount)
                                    End If
                                Else
                                    ' Keeps output no-data for no-data cells on every pass, since
                                    ' the whole window is written back.
                                    angGrid(lngCellLocation) = outNodata
                                End If
                            Next ' col
                        Next  ' row

                        ' Saved after every block so the following block and pass see the updated
                        ' values.
                        bTooSmall = outRaster.writeBlock(0, readRowStart, nX, readRowCount, angGrid)
                        If bTooSmall = False Then
                            ETR_FlowAccDinfM = False
                            Exit Function
                        End If
                        bTooSmall = dsInfRaster.writeBlock(0, readRowStart, nX, readRowCount, tempGridInteger)
                        If bTooSmall = False Then
                            ETR_FlowAccDinfM = False
                            Exit Function
                        End If
                        lngBlockCounter = lngBlockCounter + 1
                    Next   'blockIndex
                Loop While updateCount > 0

                ' On success the count raster is deleted and the reference cleared, so Finally has
                ' nothing left to do.
                If Not dsInfRaster Is Nothing Then
                    boolStat = dsInfRaster.SaveStatistics()
                    boolStat = dsInfRaster.deleteRaster()
                    dsInfRaster = Nothing
                End If

            End If

            'successful
            retVal = bTooSmall

        Catch ex As Exception
            msgString = ex.Message & Utilities.GetLineNumberString()
            logMsg = Utilities.ETR_WriteLogEntry(msgString, ResourceStrings.GetString(13647), False)
            retVal = False
        Finally
            ' Closes and deletes the temporary raster after an early Exit Function or an
            ' exception; on success the reference is already Nothing.
            If Not dsInfRaster Is Nothing Then
                boolStat = dsInfRaster.CloseDataset()
                boolStat = dsInfRaster.deleteRaster()
            End If
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Uses the same bookkeeping as ETR_CellDinfAcc, but the cell's value decides the routing.
    ''' Below threshHold the value is split over the two D-infinity receivers. At or above it, the
    ''' whole value goes to the one D8 neighbour named by dir8Grid, and the two D-infinity receivers
    ''' only have their pending counts lowered. Keeping the counts tied to the D-infinity pattern in
    ''' both branches lets the same zero-count scan decide the processing order.
    ''' </summary>
    Public Function ETR_CellDinfAccM(ByVal col As Integer, _
                                    ByVal row As Integer, _
                                    ByRef dirInfGrid() As Single, _
                                    ByRef dir8Grid() As Single, _
                                    ByRef tempGrid() As Integer, _
                                    ByRef resultGrid() As Single, _
                                    ByVal threshHold As Double, _
                                    ByVal blockW As Integer, _
                                    ByVal blockH As Integer, _
                                    ByVal iTop As Integer, _
                                    ByVal iBottom As Integer, _
                                    ByRef updateCount As Integer) As Boolean
        'Recursive function
        'Below the threshold the flow is split between the two D-Infinity receiving cells,
        'above it the whole flow is passed along the D8 direction.

        Dim bResult As Boolean
        Dim f1 As Single
        Dim r As Single
        Dim t As Integer
        Dim v As Integer
        Dim u As Integer
        Dim w As Integer
        ' Exponent of the D8 code, used as the index into gdi_x8_Dir and gdi_y8_Dir.
        Dim cellDir8Modder As Integer
        Dim lngCellLocation As Integer
        Dim tempResult As Single
        Dim cellEnergy As Single
        Dim cellDir8 As Single
        Dim tempLocX As Integer
        Dim tempLocY As Integer
        ' Natural log of 2, used to turn a power-of-two D8 code into its exponent.
        Dim logVal As Double = Math.Log(2)
        Dim lngCellLocationThreshCurrent As Integer
        Dim tempCellLocation As Integer
        Dim dir8CellLocation As Integer
        Dim targetCellLocation As Integer
        Dim pairedCellLocation As Integer

        Try

            'limit the recursion depth
            If Utilities.RecursionDepth > Utilities.MaxRecursionDepth Then
                ' Same depth guard as ETR_CellDinfAcc: a refused cell is not marked and keeps
                ' count 0 for a later scan.
                ETR_CellDinfAccM = False
                Exit Function
            End If
            Utilities.RecursionDepth = Utilities.RecursionDepth + 1

            lngCellLocation = col + (row * blockW)

            'Set the cell to be processed
            tempGrid(lngCellLocation) = -1

            cellEnergy = dirInfGrid(lngCellLocation)
            tempResult = resultGrid(lngCellLocation)

            ' Compares the cell's value when it is processed with the threshold. With threshHold
            ' 100, a value of 80 is split over the facet, while 100 or 150 goes whole along the D8
            ' direction.
            If tempResult < threshHold Then
                '*************************************************************************
                If cellEnergy > 0 AndAlso cellEnergy < 45 Then
                    f1 = (45 - cellEnergy) / 45
                    t = col
                    u = row - 1
                    r = cellEnergy / 45
                    v = col + 1
                    w = row - 1

                ElseIf cellEnergy >= 45 AndAlso cellEnergy < 90 Then
                    ' Example: bearing 60 gives (90 - 60) / 45, two thirds, to the cell
                    ' above-right and one third to the cell on the right.
                    f1 = (90 - cellEnergy) / 45
                    t = col + 1
                    u = row - 1
                    r = (cellEnergy - 45) / 45
                    v = col + 1
                    w = row

                ElseIf cellEnergy >= 90 AndAlso cellEnergy < 135 Then
                    f1 = (135 - cellEnergy) / 45
                    t = col + 1
                    u = row
                    r = (cellEnergy - 90) / 45
                    v = col + 1
                    w = row + 1

                ElseIf cellEnergy >= 135 AndAlso cellEnergy < 180 Then
                    f1 = (180 - cellEnergy) / 45
                    t = col + 1
                    u = row + 1
                    r = (cellEnergy - 135) / 45
                    v = col
                    w = row + 1

                ElseIf cellEnergy >= 180 AndAlso cellEnergy < 225 Then
                    f1 = (225 - cellEnergy) / 45
                    t = col
                    u = row + 1
                    r = (cellEnergy - 180) / 45
                    v = col - 1
                    w = row + 1

                ElseIf cellEnergy >= 225 AndAlso cellEnergy < 270 Then
                    f1 = (270 - cellEnergy) / 45
                    t = col - 1
                    u = row + 1
                    r = (cellEnergy - 225) / 45
                    v = col - 1
                    w = row

                ElseIf cellEnergy >= 270 AndAlso cellEnergy < 315 Then
                    f1 = (315 - cellEnergy) / 45
                    t = col - 1
                    u = row
                    r = (cellEnergy - 270) / 45
                    v = col - 1
                    w = row - 1

                ElseIf cellEnergy >= 315 AndAlso cellEnergy <= 360 Then
                    f1 = (360 - cellEnergy) / 45
                    t = col - 1
                    u = row - 1
                    r = (cellEnergy - 315) / 45
                    v = col
                    w = row - 1
                End If

                ' Same transfer, count and recursion rules as in ETR_CellDinfAcc.
                If f1 > 0 Then
                    If t >= 0 And t <= blockW - 1 Then
                        If u >= 0 And u <= blockH - 1 Then
                            lngCellLocationThreshCurrent = t + (u * blockW)
                            resultGrid(lngCellLocationThreshCurrent) += f1 * tempResult
                            tempGrid(lngCellLocationThreshCurrent) -= 1
                            updateCount = updateCount + 1

                            If tempGrid(lngCellLocationThreshCurrent) = 0 Then
                                If u >= iTop And u <= blockH - 1 - iBottom Then
                                    bResult = ETR_CellDinfAccM(t, u, dirInfGrid, dir8Grid, tempGrid, resultGrid, _
                                        threshHold, blockW, blockH, iTop, iBottom, updateCount)
                                End If
                            End If
                        End If
                    End If
                End If

                If r > 0 Then
                    If v >= 0 And v <= blockW - 1 Then
                        If w >= 0 And w <= blockH - 1 Then
                            tempCellLocation = v + (w * blockW)
                            resultGrid(tempCellLocation) += r * tempResult

                            'one inflow of the target cell is processed
                            tempGrid(tempCellLocation) -= 1
                            updateCount = updateCount + 1

                            'process the target cell once all of its inflows are processed
                            If tempGrid(tempCellLocation) = 0 Then
                                If w >= iTop And w <= blockH - 1 - iBottom Then
                                    bResult = ETR_CellDinfAccM(v, w, dirInfGrid, dir8Grid, tempGrid, resultGrid, _
                                        threshHold, blockW, blockH, iTop, iBottom, updateCount)
                                End If
                            End If
                        End If
                    End If
                End If

            Else
                '---------------------------------------------------
                'above the threshold: pass the whole flow along the D8 direction
                '---------------------------------------------------
                If cellEnergy > 0 AndAlso cellEnergy < 45 Then
                    ' The facet receivers are still worked out here only to know which pending
                    ' counts to lower; f1 and r act as flags in this branch and no value is split.
                    f1 = (45 - cellEnergy) / 45
                    t = col
                    u = row - 1
                    r = cellEnergy / 45
                    v = col + 1
                    w = row - 1

                ElseIf cellEnergy >= 45 AndAlso cellEnergy < 90 Then
                    f1 = (90 - cellEnergy) / 45
                    t = col + 1
                    u = row - 1
                    r = (cellEnergy - 45) / 45
                    v = col + 1
                    w = row

                ElseIf cellEnergy >= 90 AndAlso cellEnergy < 135 Then
                    f1 = (135 - cellEnergy) / 45
                    t = col + 1
                    u = row
                    r = (cellEnergy - 90) / 45
                    v = col + 1
                    w = row + 1

                ElseIf cellEnergy >= 135 AndAlso cellEnergy < 180 Then
                    f1 = (180 - cellEnergy) / 45
                    t = col + 1
                    u = row + 1
                    r = (cellEnergy - 135) / 45
                    v = col
                    w = row + 1

                ElseIf cellEnergy >= 180 AndAlso cellEnergy < 225 Then
                    f1 = (225 - cellEnergy) / 45
                    t = col
                    u = row + 1
                    r = (cellEnergy - 180) / 45
                    v = col - 1
                    w = row + 1

                ElseIf cellEnergy >= 225 AndAlso cellEnergy < 270 Then
                    f1 = (270 - cellEnergy) / 45
                    t = col - 1
                    u = row + 1
                    r = (cellEnergy - 225) / 45
                    v = col - 1
                    w = row

                ElseIf cellEnergy >= 270 AndAlso cellEnergy < 315 Then
                    f1 = (315 - cellEnergy) / 45
                    t = col - 1
                    u = row
                    r = (cellEnergy - 270) / 45
                    v = col - 1
                    w = row - 1

                ElseIf cellEnergy >= 315 AndAlso cellEnergy <= 360 Then
                    f1 = (360 - cellEnergy) / 45
                    t = col - 1
                    u = row - 1
                    r = (cellEnergy - 315) / 45
                    v = col
                    w = row - 1
                End If

                'D8 direction codes are powers of 2
                cellDir8 = CInt(dir8Grid(lngCellLocation))

                ' Codes of 0 or below pass nothing along D8. Example: code 16 gives log2 = 4 and
                ' offset (-1, 0), so the whole value goes to the cell on the left; codes 1 to 128
                ' map to indexes 0 to 7.
                If cellDir8 > 0 Then
                    ' CInt rounds the floating-point quotient, so exact powers of two give exact
                    ' indexes despite rounding error in Math.Log.
                    cellDir8Modder = CInt(Math.Log(cellDir8) / logVal)
                    tempLocX = col + gdi_x8_Dir(cellDir8Modder)
                    tempLocY = row + gdi_y8_Dir(cellDir8Modder)

                    ' A D8 target outside the buffer receives nothing. This branch adds to the
                    ' target's value but does not change its pending count, does not recurse into
                    ' it and does not add to updateCount.
                    If tempLocX >= 0 And tempLocX <= blockW - 1 Then
                        If tempLocY >= 0 And tempLocY <= blockH - 1 Then
                            dir8CellLocation = tempLocX + (tempLocY * blockW)
                            resultGrid(dir8CellLocation) += tempResult
                        End If
                    End If
                End If

                'the D-Infinity receiving cells still count this inflow as processed
                If f1 > 0 Then
                    If t >= 0 And t <= blockW - 1 Then
                        If u >= 0 And u <= blockH - 1 Then
                            targetCellLocation = t + (u * blockW)
                            ' Lowers the count exactly as a split would, so the receiver still
                            ' reaches 0 once all its D-infinity contributors are done, even though
                            ' none of this cell's value went to it.
                            tempGrid(targetCellLocation) -= 1

                            If tempGrid(targetCellLocation) = 0 Then
                                If u >= iTop And u <= blockH - 1 - iBottom Then
                                    bResult = ETR_CellDinfAccM(t, u, dirInfGrid, dir8Grid, tempGrid, resultGrid, _
                                        threshHold, blockW, blockH, iTop, iBottom, updateCount)
                                End If
                            End If
                        End If
                    End If
                End If

                If r > 0 Then
                    If v >= 0 And v <= blockW - 1 Then
                        If w >= 0 And w <= blockH - 1 Then
                            pairedCellLocation = v + (w * blockW)
                            tempGrid(pairedCellLocation) -= 1

                            ' A receiver whose count reaches 0 is followed only inside the block's
                            ' own rows, as in the split branch.
                            If tempGrid(pairedCellLocation) = 0 Then
                                If w >= iTop And w <= blockH - 1 - iBottom Then
                                    bResult = ETR_CellDinfAccM(v, w, dirInfGrid, dir8Grid, tempGrid, resultGrid, _
                                        threshHold, blockW, blockH, iTop, iBottom, updateCount)
                                End If
                            End If
                        End If
                    End If
                End If
            End If 'Threshhold check end

            ' Balances the increment made on entry to this call.
            Utilities.RecursionDepth = Utilities.RecursionDepth - 1
            ' Like ETR_CellDinfAcc, the result only reflects nested calls and is False when none
            ' was made.
            ETR_CellDinfAccM = bResult

        Catch ex As Exception
            ETR_CellDinfAccM = False
        End Try

    End Function

End Module
End Namespace
