' Raster routines that turn a contour raster into a filled surface and tidy the result. They seed
' cells beside no-data gaps, spread distance, allocation and accumulated cost outward by repeated
' directional sweeps, blend the spread values into new output rasters, and patch small gaps,
' diagonal-only links and border cells. ETR_CreateHoleRasters writes signed seed costs with
' distance 0, which is the form the ETR_CostDSource sweeps propagate, and ETR_ContourMath reads
' distance and allocation rasters of the kind ETR_CostDASource writes. Most raster access goes
' through clsRaster.readBlock and writeBlock on single rows, single columns or strips sized from
' BufferLimit, and the sweeps share the neighbour tables dx, dy and dClr. Most functions catch
' every exception and report failure as False or Nothing instead of throwing.
Imports DormeRia

Namespace App.Rasters
Partial Module RasterAlgorithms
    ''' <summary>
    ''' Column offsets of ten neighbour steps, running clockwise from east, with row numbers growing
    ''' downward: east, south-east, south, south-west, west, north-west, north, north-east, then
    ''' east and south-east again. The two repeated entries let a sweep take four consecutive
    ''' directions starting at index 6 without wrapping the index.
    ''' </summary>
    Private dx() As Integer = {1, 1, 0, -1, -1, -1, 0, 1, 1, 1}
    ''' <summary>
    ''' Row offsets paired index by index with dx. A sweep reads dx(k) and dy(k) together, so the
    ''' two tables must keep the same order and length.
    ''' </summary>
    Private dy() As Integer = {0, 1, 1, 1, 0, -1, -1, -1, 0, 1}
    ''' <summary>
    ''' Length factor of a diagonal step, used to fill dClr.
    ''' </summary>
    Private dD As Double = Math.Sqrt(2)
    ''' <summary>
    ''' Step length per direction in cell units, aligned with dx and dy: 1 for orthogonal steps and
    ''' the square root of two for diagonal ones. Sweeps multiply it by the cell size. With 30-unit
    ''' cells, a south-east step adds about 42.43 and an east step adds 30.
    ''' </summary>
    Private dClr() As Double = {1, dD, 1, dD, 1, dD, 1, dD, 1, dD}

    '******************************************************************************************
    '*** Corrects edge cells of distance grid. Edge rows and columns must have all equal
    'cell values.
    '****************************************************************************************
    Public Function ETR_EdgeCorrection(ByRef distRaster As clsRaster, ByRef allocRaster As clsRaster, _
                            ByRef maskRaster As clsRaster) As Boolean
        ' Walks the outer ring of the distance raster clockwise: top row left to right, right
        ' column downward, bottom row right to left, left column upward. One direction state is
        ' carried across all four sides. Where distances stop falling and start rising, it records
        ' an edge point. It then prunes points that project onto the same inner cell and hands
        ' each survivor to ETR_FixEdge, which rewrites mask cells. Returns True after the mask is
        ' flushed, or False when any step throws.
        Dim bResult As Boolean
        Dim bRedim As Boolean
        Dim lVal1(0) As Single
        Dim lVal2(0) As Single
        Dim lTemp As Integer
        Dim x, y As Integer
        Dim sx, sy, dirSign As Integer
        Dim inc As Double
        Dim oNewPt As clsXYcon
        Dim oNewPt2 As clsXYcon
        ' Edge points gathered during the walk. Tag 1 marks a one-cell minimum, and 10 and 11 mark
        ' the two ends of a flat run at a minimum. Tag -4 marks the bottom-left corner, and
        ' pruning later sets -9 on points it drops. Only tags 1, 10 and 11 are passed to
        ' ETR_FixEdge.
        Dim edgePoints As New List(Of clsXYcon)
        ' Pending start of a flat run (tag 10). It is committed, together with a tag 11 end point,
        ' only when values rise again after the run. A fall or a change of allocation value in
        ' between discards it.
        Dim oPolyCorner As clsXYcon = Nothing

        ' *****First pass (left to right) handles only grid top (outer edge) and
        '     left (start) cell
        bResult = False
        Try

            ' The allocation raster is read with the distance raster's sizes, so both must share
            ' these dimensions; the mask is addressed with the same coordinates in ETR_FixEdge.
            sx = distRaster.sizeX
            sy = distRaster.sizeY
            inc = distRaster.cellSize

            ' Both buffers are resized to one full row here and resized again before each side, so
            ' the same two arrays serve rows and columns.
            bRedim = RasterUtilities.ETR_RedimSingle(lVal1, sx, 1)
            bRedim = RasterUtilities.ETR_RedimSingle(lVal2, sx, 1)

            ' lVal1 holds distances and lVal2 allocation values for the same cells, index for
            ' index.
            bResult = distRaster.readBlock(0, 0, sx, 1, lVal1)
            bResult = allocRaster.readBlock(0, 0, sx, 1, lVal2)

            ' *************************Cell at start of top row
            If lVal1(1) < lVal1(0) Then
                ' dirSign records the trend along the walk: -1 while distances fall, 1 while they
                ' rise, 0 on a flat stretch. The first two cells of the top row set its starting
                ' value.
                dirSign = -1
            Else
                If lVal1(1) > lVal1(0) Then
                    dirSign = 1
                Else
                    dirSign = 0
                    ' Equal first two values start a flat run at the top-left corner, held as a
                    ' pending tag 10 point.
                    oPolyCorner = New clsXYcon(0, 0, lVal1(0), lVal2(0), 10)
                End If
            End If
            ' Compares each cell with the one before it. The loop stops at sx - 2, so the last
            ' cell of the row is next seen as the first cell of the right column scan.
            For x = 1 To sx - 2
                ' A falling value turns any trend into -1. A pending flat-run start is abandoned,
                ' because that run did not end at a minimum.
                If lVal1(x) < lVal1(x - 1) Then
                    If dirSign = 1 Then
                        dirSign = -1
                    Else
                        If dirSign = 0 Then
                            If Not oPolyCorner Is Nothing Then oPolyCorner = Nothing

                            dirSign = -1
                        End If
                    End If
                Else
                    If lVal1(x) > lVal1(x - 1) Then
                        ' Rising after falling means the previous cell is a one-cell minimum,
                        ' stored as a tag 1 point. Example: distances 30, 20, 30 store the 20
                        ' cell.
                        If dirSign = -1 Then
                            ' *****Save start of edge cell
                            edgePoints.Add(New clsXYcon(x - 1, 0, lVal1(x - 1), lVal2(x - 1), 1))
                            dirSign = 1
                        Else
                            If dirSign = 0 Then
                                ' Rising after a flat run that followed a fall stores both the run
                                ' start (tag 10) and the run's last cell (tag 11). Example: 30,
                                ' 20, 20, 20, 30 stores the first and the third 20. A flat run
                                ' that followed a rise has no pending start, so it stores nothing.
                                If Not oPolyCorner Is Nothing Then
                                    edgePoints.Add(oPolyCorner)
                                    edgePoints.Add(New clsXYcon(x - 1, 0, lVal1(x - 1), lVal2(x - 1), 11))
                                    oPolyCorner = Nothing
                                End If
                                dirSign = 1
                            End If
                        End If
                    Else
                        ' ********************Value same as previous value
                        If lVal1(x) = lVal1(x - 1) Then
                            If dirSign = -1 Then
                                ' Flat after a fall: the earlier cell of the equal pair becomes
                                ' the pending run start.
                                oPolyCorner = New clsXYcon(x - 1, 0, lVal1(x - 1), lVal2(x - 1), 10)
                                dirSign = 0
                            Else
                                ' *****If dirSign = 1 set it to 0. What we have then is
                                '    a corner cell but we don't know if end of edge until the
                                '    next cell
                                If dirSign = 1 Then dirSign = 0
                            End If
                        End If
                    End If

                End If
                ' A change of allocation value between neighbours drops any pending run start. A
                ' flat run that spans two allocations therefore never produces a tag 10 and 11
                ' pair.
                If lVal2(x) <> lVal2(x - 1) Then
                    If Not oPolyCorner Is Nothing Then oPolyCorner = Nothing
                End If
            Next
            ' The right column is read next. dirSign and any pending run start carry over
            ' unchanged from the top row.
            bRedim = RasterUtilities.ETR_RedimSingle(lVal1, 1, sy)
            bRedim = RasterUtilities.ETR_RedimSingle(lVal2, 1, sy)
            ' Reads column sx - 1 from top to bottom; stored points use x = sx - 1 and the index
            ' within this column as y.
            bResult = distRaster.readBlock(sx - 1, 0, 1, sy, lVal1)
            bResult = allocRaster.readBlock(sx - 1, 0, 1, sy, lVal2)
            ' **************************Last column
            For y = 1 To sy - 2
                If lVal1(y) < lVal1(y - 1) Then
                    If dirSign = 1 Then
                        dirSign = -1
                    Else
                        If dirSign = 0 Then
                            If Not oPolyCorner Is Nothing Then oPolyCorner = Nothing
                            dirSign = -1
                        End If
                    End If
                Else
                    If lVal1(y) > lVal1(y - 1) Then
                        If dirSign = -1 Then
                            ' *****Save start of edge cell
                            edgePoints.Add(New clsXYcon(sx - 1, y - 1, lVal1(y - 1), lVal2(y - 1), 1))
                            dirSign = 1
                        Else
                            If dirSign = 0 Then
                                If Not oPolyCorner Is Nothing Then
                                    edgePoints.Add(oPolyCorner)
                                    edgePoints.Add(New clsXYcon(sx - 1, y - 1, lVal1(y - 1), lVal2(y - 1), 11))
                                    oPolyCorner = Nothing
                                End If
                                dirSign = 1
                            End If

                        End If
                    Else
                        ' ********************Value same as previous value
                        If lVal1(y) = lVal1(y - 1) Then
                            If dirSign = -1 Then
                                oPolyCorner = New clsXYcon(sx - 1, y - 1, lVal1(y - 1), lVal2(y - 1), 10)
                                dirSign = 0
                            Else
                                ' *****If dirSign = 1 set it to 0. What we have then is
                                '    a corner cell but we don't know if end of edge until the
                                '    next cell
                                If dirSign = 1 Then dirSign = 0
                            End If
                        End If
                    End If

                End If
                If lVal2(y) <> lVal2(y - 1) Then
                    If Not oPolyCorner Is Nothing Then oPolyCorner = Nothing
                End If
            Next

            ' The bottom row is walked from right to left. Each cell is compared with the one to
            ' its right (x + 1), and stored points refer to that right-hand cell.
            bRedim = RasterUtilities.ETR_RedimSingle(lVal1, sx, 1)
            bRedim = RasterUtilities.ETR_RedimSingle(lVal2, sx, 1)
            bResult = distRaster.readBlock(0, sy - 1, sx, 1, lVal1)
            bResult = allocRaster.readBlock(0, sy - 1, sx, 1, lVal2)

            ' **********************Last row, start with end match
            For x = sx - 2 To 1 Step -1

                ' Same state machine as the top row, mirrored: lVal1(x + 1) is the earlier cell in
                ' walk order.
                If lVal1(x) < lVal1(x + 1) Then
                    If dirSign = 1 Then
                        dirSign = -1
                    Else
                        If dirSign = 0 Then
                            If Not oPolyCorner Is Nothing Then oPolyCorner = Nothing
                            dirSign = -1
                        End If
                    End If
                Else
                    If lVal1(x) > lVal1(x + 1) Then
                        If dirSign = -1 Then
                            ' *****Save start of edge cell
                            edgePoints.Add(New clsXYcon(x + 1, sy - 1, lVal1(x + 1), lVal2(x + 1), 1))
                            dirSign = 1
                        Else
                            If dirSign = 0 Then
                                ' *****Save start of edge cell
                                If Not oPolyCorner Is Nothing Then
                                    edgePoints.Add(oPolyCorner)
                                    edgePoints.Add(New clsXYcon(x + 1, sy - 1, lVal1(x + 1), lVal2(x + 1), 11))
                                    oPolyCorner = Nothing
                                End If
                                dirSign = 1
                            End If
                        End If
                    Else
                        ' ********************Value same as previous value
                        If lVal1(x) = lVal1(x + 1) Then
                            If dirSign = -1 Then
                                oPolyCorner = New clsXYcon(x + 1, sy - 1, lVal1(x + 1), lVal2(x + 1), 10)
                                dirSign = 0
                            Else
                                ' *****If dirSign = 1 set it to 0. What we have then is
                                '    a corner cell but we don't know if end of edge until the
                                '    next cell
                                If dirSign = 1 Then dirSign = 0
                            End If
                        End If
                    End If

                End If
                If lVal2(x) <> lVal2(x + 1) Then
                    If Not oPolyCorner Is Nothing Then oPolyCorner = Nothing
                End If
            Next

            ' The left column is read top to bottom but walked upward from row sy - 2, comparing
            ' each cell with the one below it.
            bRedim = RasterUtilities.ETR_RedimSingle(lVal1, 1, sy)
            bRedim = RasterUtilities.ETR_RedimSingle(lVal2, 1, sy)
            bResult = distRaster.readBlock(0, 0, 1, sy, lVal1)
            bResult = allocRaster.readBlock(0, 0, 1, sy, lVal2)
            ' ***************************First column, start with end match
            edgePoints.Add(New clsXYcon(0, sy - 1, lVal1(sy - 1), lVal2(sy - 1), -4))
            For y = sy - 2 To 1 Step -1

                If lVal1(y) < lVal1(y + 1) Then
                    If dirSign = 1 Then
                        dirSign = -1
                    Else
                        If dirSign = 0 Then
                            If Not oPolyCorner Is Nothing Then oPolyCorner = Nothing
                            dirSign = -1
                        End If
                    End If
                Else
                    If lVal1(y) > lVal1(y + 1) Then
                        If dirSign = -1 Then
                            ' *****Save start of edge cell
                            edgePoints.Add(New clsXYcon(0, y + 1, lVal1(y + 1), lVal2(y + 1), 1))
                            dirSign = 1
                        Else
                            If dirSign = 0 Then
                                ' *****Save start of edge cell
                                If Not oPolyCorner Is Nothing Then
                                    edgePoints.Add(oPolyCorner)
                                    edgePoints.Add(New clsXYcon(0, y + 1, lVal1(y + 1), lVal2(y + 1), 11))
                                    oPolyCorner = Nothing
                                End If
                                dirSign = 1
                            End If
                        End If

                    Else
                        ' ********************Value same as previous value
                        If lVal1(y) = lVal1(y + 1) Then
                            If dirSign = -1 Then
                                oPolyCorner = New clsXYcon(0, y + 1, lVal1(y + 1), lVal2(y + 1), 10)
                                dirSign = 0
                            Else
                                ' *****If dirSign = 1 set it to 0. What we have then is
                                '    a corner cell but we don't know if end of edge until the
                                '    next cell
                                If dirSign = 1 Then dirSign = 0
                            End If
                        End If
                    End If

                End If
                If lVal2(y) <> lVal2(y + 1) Then
                    If Not oPolyCorner Is Nothing Then oPolyCorner = Nothing
                End If
            Next

            ' ****************************************************
            '  Find nearest even cell grid row or col to edge point
            '****************************************************
            Dim edgeLines As New Dictionary(Of Integer, Integer)
            ' Pruning step. Each point is projected inward, perpendicular to its side, by its
            ' distance value in cells, and the linear index of that inner cell becomes a key.
            ' Points whose projections land on the same cell compete, and only the one with the
            ' smallest distance keeps its tag.
            For lTemp = 0 To edgePoints.Count - 1
                oNewPt = edgePoints(lTemp)
                ' Key for a top-row point: column x, row CInt(Weight / inc). Example: inc 10,
                ' Weight 30, x 5 and sx 100 give row 3 and key 305. Row 0 is tested first, so both
                ' top corner cells use this branch.
                If oNewPt.y = 0 Then
                    x = oNewPt.x + CInt(oNewPt.Weight / inc) * sx
                ElseIf oNewPt.y = sy - 1 Then
                    ' Bottom-row points project upward, to row sy - 1 - CInt(Weight / inc).
                    x = oNewPt.x + (sy - 1 - CInt(oNewPt.Weight / inc)) * sx
                ElseIf oNewPt.x = sx - 1 Then
                    ' Right-column points project leftward from column sx - 1.
                    x = oNewPt.x - CInt(oNewPt.Weight / inc) + oNewPt.y * sx
                ElseIf oNewPt.x = 0 Then
                    ' Left-column points project rightward from column 0. CInt rounds halves to
                    ' even, so Weight / inc of 2.5 gives 2 cells and 3.5 gives 4.
                    x = oNewPt.x + CInt(oNewPt.Weight / inc) + oNewPt.y * sx
                End If

                ' Collision case. dirSign is reused here as the index of the point that already
                ' owns the key. The point with the larger distance is tagged -9. On a tie, the
                ' earlier point is dropped and the new point takes over the key.
                If edgeLines.ContainsKey(x) Then

                    dirSign = edgeLines.Item(x)
                    oNewPt2 = edgePoints(dirSign)
                    If oNewPt2.Weight < oNewPt.Weight Then
                        oNewPt.Tag = -9
                    Else
                        oNewPt2.Tag = -9
                        edgeLines.Item(x) = lTemp
                    End If
                Else
                    edgeLines.Add(x, lTemp)
                End If
            Next
            ' Only points with a positive distance that still carry tag 1, 10 or 11 are fixed; a
            ' zero distance would give a depth of zero cells.
            For lTemp = 0 To edgePoints.Count - 1
                oNewPt = edgePoints(lTemp)
                If oNewPt.Weight > 0 Then
                    If (oNewPt.Tag = 1 Or oNewPt.Tag = 10 Or oNewPt.Tag = 11) Then
                        bResult = ETR_FixEdge(oNewPt, maskRaster)
                    End If
                End If
            Next

            ' Flushes the mask dataset's cache so the blocks written by ETR_FixEdge are committed
            ' before statistics are recomputed.
            maskRaster.dataset.FlushCache()
            bResult = maskRaster.UpdateStatistics()
            Return True

        Catch ex As Exception
            ' Any exception during reading, pruning or fixing ends the routine with False.
            Return False

        End Try

    End Function

    '**************************************************************************
    '*** Corrects edge cell values so only two distinct ranges of values occur.
    ''*************************************************************************
    Public Function ETR_FixEdge(ByRef edgePoint As clsXYcon, ByRef maskRaster As clsRaster) As Boolean
        ' Makes the mask strip between one edge point and the inner cell at its projected depth
        ' uniform. It reads a small window reaching edgeSize cells inward from the border and
        ' takes the mask value at that depth as the reference. Unless the reference already
        ' continues into the next inner row or column, it copies the reference outward over every
        ' cell between it and the border. The side comes from the point's coordinates, and the tag
        ' selects which inner neighbours count as continuation.
        Dim bResult As Boolean
        Dim maskBlock(0) As Single
        Dim bRedim As Boolean
        Dim iPtr As Integer
        Dim x, y, sx, sy, height, width As Integer
        Dim edgeSize As Integer
        Dim inc As Double
        Dim sCenter As Single

        ' sx and sy start as the mask size, for the side tests below. Each branch then reuses them
        ' as the reference cell's column and row inside the window.
        sx = maskRaster.sizeX
        sy = maskRaster.sizeY
        inc = maskRaster.cellSize

        Try

            ' Depth in cells, rounded with CInt. A Weight of 25 with a cell size of 10 gives 2,
            ' because half values round to even.
            edgeSize = CInt(edgePoint.Weight / inc)

            ' ***********************************left edge
            If edgePoint.y = 0 Then


                ' Point on row 0: the window is three columns wide, from one left of the point to
                ' one right, and edgeSize + 2 rows deep from the top row. The point therefore
                ' needs a column on each side inside the raster.
                x = edgePoint.x - 1
                y = edgePoint.y
                width = 3
                height = edgeSize + 2
                ReDim maskBlock(width * height - 1)
                bRedim = maskRaster.readBlock(x, y, width, height, maskBlock)
                sx = 1
                sy = edgeSize
                ' The reference cell is the middle column at row edgeSize. Example: edgeSize 2
                ' gives a 3 by 4 window and index 1 + 2 * 3 = 7; the row below it starts at index
                ' 9.
                iPtr = sx + sy * width
                sCenter = maskBlock(iPtr)

                ' ************Both ends have same value
                If edgePoint.Tag = 1 Then
                    ' A tag 1 point is left alone only when both diagonal cells in the next row
                    ' inward match the reference.
                    If maskBlock(sx - 1 + (sy + 1) * width) = sCenter Then
                        If maskBlock(sx + 1 + (sy + 1) * width) = sCenter Then
                            bResult = True
                            Return True
                        End If
                    End If
                Else
                    Select Case edgePoint.Tag
                        Case 10
                            ' Tag 10 is the end of the flat run the walk reached first, here the
                            ' left end. So a match below-left or straight below counts as
                            ' continuation.
                            If maskBlock(sx - 1 + (sy + 1) * width) = sCenter Or maskBlock(sx + (sy + 1) * width) = sCenter Then
                                bResult = True
                                Return True
                            End If
                        Case 11
                            ' Tag 11 is the later end of the run, so straight below or below-right
                            ' is checked.
                            If maskBlock(sx + (sy + 1) * width) = sCenter Or maskBlock(sx + 1 + (sy + 1) * width) = sCenter Then
                                bResult = True
                                Return True
                            End If
                    End Select
                End If


                ' Copies the reference into rows 0 to edgeSize - 1 of the middle column, then
                ' writes the whole window back, including the untouched side columns.
                For iPtr = 0 To sy - 1
                    maskBlock(sx + iPtr * width) = sCenter
                Next
                bResult = maskRaster.writeBlock(x, y, width, height, maskBlock)
            Else

                ' ***********************************bottom edge
                If edgePoint.y = sy - 1 Then
                    ' Bottom-row point: the window ends at the bottom row and starts edgeSize + 1
                    ' rows above it. The reference therefore sits in the window's second row, and
                    ' the continuation row is the window's top row.
                    x = edgePoint.x - 1
                    y = edgePoint.y - (edgeSize + 1)
                    width = 3
                    height = edgeSize + 2
                    ReDim maskBlock(width * height - 1)
                    bResult = maskRaster.readBlock(x, y, width, height, maskBlock)



                    ' The reference is at column 1, row 1 of the window, which is edgeSize rows
                    ' above the point's row.
                    sx = 1
                    sy = 1
                    iPtr = sx + sy * width
                    sCenter = maskBlock(iPtr)


                    Select Case edgePoint.Tag

                        Case 1
                            ' A tag 1 point is left alone when both diagonal cells in the row
                            ' above the reference match it.
                            If maskBlock(sx - 1 + (sy - 1) * width) = sCenter Then
                                If maskBlock(sx + 1 + (sy - 1) * width) = sCenter Then

                                    bResult = True
                                    Return True
                                End If
                            End If
                        Case 10
                            ' The bottom row was walked right to left, so tag 10 is the right end
                            ' and checks straight above or above-right. Tag 11 checks above-left
                            ' or straight above.
                            If maskBlock(sx + (sy - 1) * width) = sCenter Or maskBlock(sx + 1 + (sy - 1) * width) = sCenter Then
                                bResult = True
                                Return True
                            End If
                        Case 11
                            If maskBlock(sx - 1 + (sy - 1) * width) = sCenter Or maskBlock(sx + (sy - 1) * width) = sCenter Then
                                bResult = True
                                Return True
                            End If
                    End Select


                    ' Fills rows 2 to height - 1: edgeSize cells, from just below the reference
                    ' down to the border row.
                    For iPtr = sy + 1 To height - 1
                        maskBlock(sx + iPtr * width) = sCenter
                    Next
                    bResult = maskRaster.writeBlock(x, y, width, height, maskBlock)

                Else

                    ' **************************************************Right edge
                    If edgePoint.x = sx - 1 Then
                        ' Right-column point: the window is three rows high around the point and
                        ' edgeSize + 2 columns wide, ending at column sx - 1.
                        x = edgePoint.x - (edgeSize + 1)
                        y = edgePoint.y - 1
                        width = edgeSize + 2
                        height = 3
                        ReDim maskBlock(width * height - 1)
                        bResult = maskRaster.readBlock(x, y, width, height, maskBlock)

                        ' The reference is at column 1, row 1 of the window; column 0 is the
                        ' continuation column.
                        sx = 1
                        sy = 1
                        iPtr = sx + sy * width
                        sCenter = maskBlock(iPtr)

                        ' ************Both ends have same value
                        If edgePoint.Tag = 1 Then
                            ' A tag 1 point is left alone when the cells up-left and down-left of
                            ' the reference both match it.
                            If maskBlock(sx - 1 + (sy - 1) * width) = sCenter Then
                                If maskBlock(sx - 1 + (sy + 1) * width) = sCenter Then
                                    bResult = True
                                    Return True
                                End If
                            End If
                        Else
                            Select Case edgePoint.Tag
                                Case 10
                                    ' The right column was walked downward, so tag 10 is the upper
                                    ' end and checks up-left or left. Tag 11 checks left or
                                    ' down-left.
                                    If maskBlock(sx - 1 + (sy - 1) * width) = sCenter Or maskBlock(sx - 1 + sy * width) = sCenter Then
                                        bResult = True
                                        Return True
                                    End If
                                Case 11
                                    If maskBlock(sx - 1 + sy * width) = sCenter Or maskBlock(sx - 1 + (sy + 1) * width) = sCenter Then
                                        bResult = True
                                        Return True
                                    End If

                            End Select
                        End If
                        ' Fills columns 2 to width - 1 of the middle row, from beside the
                        ' reference out to the last raster column.
                        For iPtr = sx + 1 To width - 1
                            maskBlock(iPtr + sy * width) = sCenter
                        Next
                        bResult = maskRaster.writeBlock(x, y, width, height, maskBlock)
                    Else

                        If edgePoint.x = 0 Then

                            ' Left-column point: the window starts at column 0 and spans edgeSize
                            ' + 2 columns over three rows.
                            x = edgePoint.x
                            y = edgePoint.y - 1
                            height = 3
                            width = edgeSize + 2
                            ReDim maskBlock(width * height - 1)
                            bResult = maskRaster.readBlock(x, y, width, height, maskBlock)


                            ' The reference is at column edgeSize; column edgeSize + 1 is the
                            ' continuation column.
                            sx = edgeSize
                            sy = 1
                            iPtr = sx + sy * width
                            sCenter = maskBlock(iPtr)


                            ' ************Both ends have same value
                            Select Case edgePoint.Tag
                                Case 1
                                    ' A tag 1 point is left alone when the cells up-right and
                                    ' down-right of the reference both match it.
                                    If maskBlock(sx + 1 + (sy - 1) * width) = sCenter Then
                                        If maskBlock(sx + 1 + (sy + 1) * width) = sCenter Then
                                            bResult = True
                                            Return True
                                        End If
                                    End If
                                Case 10
                                    ' The left column was walked upward, so tag 10 is the lower
                                    ' end and checks right or down-right. Tag 11 checks up-right
                                    ' or right.
                                    If maskBlock(sx + 1 + sy * width) = sCenter Or maskBlock(sx + 1 + (sy + 1) * width) = sCenter Then
                                        bResult = True
                                        Return True
                                    End If
                                Case 11
                                    If maskBlock(sx + 1 + (sy - 1) * width) = sCenter Or maskBlock(sx + 1 + sy * width) = sCenter Then
                                        bResult = True
                                        Return True
                                    End If
                            End Select


                            ' Fills columns 0 to edgeSize - 1 of the middle row, the cells between
                            ' the border and the reference.
                            For iPtr = 0 To edgeSize - 1
                                maskBlock(iPtr + sy * width) = sCenter
                            Next

                            bResult = maskRaster.writeBlock(x, y, width, height, maskBlock)

                        End If
                    End If
                End If
            End If

            ' Reached after a write, or when the point lies on none of the four sides; the write
            ' result is not returned.
            Return True

        Catch ex As Exception
            Return False


        End Try

    End Function

    '**********************************************************************
    '*** Fills the nodata cells between a cell and its diagonal neighbour in
    '   the next row with the average of the two values, so contour cells
    '   stay connected. The raster is processed in blocks of rows.
    '***********************************************************************
    Public Function ETR_CheckContours(ByRef inRaster As clsRaster, ByRef frmProg As frmRun) As Boolean
        ' Only the side cell in the current row is ever filled, never the cell below. Both the
        ' side cell and the cell below must be no-data, so any existing orthogonal link blocks the
        ' fill. Returns False and logs the message when anything throws.
        Dim lTemp As Integer
        Dim lCenter, lVal As Integer
        Dim dTemp As Double
        Dim inData(0) As Single
        Dim offset1 As Double
        Dim n As Integer
        Dim iMsg As Integer = 1
        n = 0
        Dim offset2 As Double
        Dim blockHeight As Integer
        Dim bHoleCreated As Boolean
        Dim dNoData As Double
        Dim sy, sx As Integer
        Dim totCalcs As Long
        Dim blockIndex, colLen, startRow, colIndex, rowIndex, ckCols As Integer

        Try


            If Not frmProg Is Nothing Then


                ' The bar runs from 0 to lTemp in steps of iMsg. Updates are sent only when the
                ' rounded percentage n has moved by at least iMsg.
                Call Utilities.ETR_BarValues(100, lTemp, iMsg)
                frmProg.initBar(ResourceStrings.fa(7182), 0, lTemp, iMsg)

            End If
            sx = inRaster.sizeX
            sy = inRaster.sizeY

            dNoData = inRaster.bandList(0).noDataValue
            ' Rows per strip, chosen so a strip holds about BufferLimit cells. If a single row
            ' exceeds BufferLimit, the integer division gives 0, the following division by
            ' blockHeight throws, and the Catch returns False.
            blockHeight = BufferLimit \ sx
            ' One more strip than the number of full strips, so the remainder rows are covered.
            ' Example: sy 1000 and blockHeight 300 give 4 strips, starting at rows 0, 300, 600 and
            ' 900.
            blockIndex = (sy \ blockHeight) + 1

            bHoleCreated = False
            totCalcs = 0
            For colIndex = 0 To blockIndex - 1

                If Not frmProg Is Nothing Then
                    If blockIndex = 0 Then
                        lVal = 50
                    Else
                        lVal = CInt(totCalcs * 100 \ blockIndex)
                    End If
                    If lVal - n >= iMsg Then
                        n = (lVal \ iMsg) * iMsg
                        frmProg.updateProgress("", n.ToString & ResourceStrings.fa(7394), n)
                    End If
                End If

                ' Each strip reads one row past its own rows so the cells diagonally below its
                ' last row are visible. That extra row is read again as the first row of the next
                ' strip. The last strip is cut off at sy.
                startRow = colIndex * blockHeight
                colLen = blockHeight + 1
                If (startRow + colLen > sy) Then colLen = sy - startRow

                bHoleCreated = False
                ReDim inData(sx * colLen - 1)

                Call inRaster.readBlock(0, startRow, sx, colLen, inData)

                ' Stops at colLen - 2, because every test looks one row down.
                For rowIndex = 0 To colLen - 2
                    For ckCols = 0 To sx - 1
                        lCenter = ckCols + rowIndex * sx
                        dTemp = inData(lCenter)
                        If dTemp <> dNoData Then

                            ' *****Diagonal neighbour down to the left
                            If ckCols > 0 Then
                                ' Down-left diagonal. The fill goes into the cell left of the
                                ' centre, which this row has already passed, so the filled cell is
                                ' not examined again as a centre.
                                offset1 = inData(lCenter + sx - 1)
                                If offset1 <> dNoData Then
                                    If inData(lCenter - 1) = dNoData And inData(lCenter + sx) = dNoData Then
                                        inData(lCenter - 1) = CSng((dTemp + offset1) / 2)
                                        bHoleCreated = True
                                    End If
                                End If
                            End If

                            ' *****Diagonal neighbour down to the right
                            If ckCols < sx - 1 Then
                                ' Down-right diagonal. The filled cell lies right of the centre
                                ' and is visited next, so a freshly filled value can itself act as
                                ' a centre. Example: centre 100 and diagonal 110 write 105.
                                offset2 = inData(lCenter + sx + 1)
                                If offset2 <> dNoData Then
                                    If inData(lCenter + 1) = dNoData And inData(lCenter + sx) = dNoData Then
                                        inData(lCenter + 1) = CSng((dTemp + offset2) / 2)
                                        bHoleCreated = True
                                    End If
                                End If
                            End If

                        End If
                    Next 'ckCols
                Next 'rowIndex

                ' The strip is written back only when a fill happened. The overlap row is written
                ' unchanged, because fills only touch the rows above it.
                If bHoleCreated = True Then        'Write if true

                    Call inRaster.writeBlock(0, startRow, sx, colLen, inData)

                End If

                totCalcs = totCalcs + 1
            Next

            ' Band statistics are refreshed after all strips, whether or not any strip was
            ' rewritten.
            Call inRaster.UpdateStatistics()

            Return True


        Catch ex As Exception
            ' Logs the exception text together with the VB error description under a resource
            ' string, then returns False.
            Call Utilities.ETR_WriteLogEntry(ex.Message & Utilities.ETR_GetVBError(), ResourceStrings.fa(15305), False)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Fills isolated no-data cells with the mean of their valid neighbours, but only when at least
    ''' 7 of the 8 neighbours hold data. Border cells, which have at most 5 neighbours, are
    ''' therefore never filled. Filled values go straight into the working array, so a cell filled
    ''' earlier in the scan counts as a valid neighbour for later ones. The whole raster is
    ''' processed at once when its buffer can be allocated, otherwise in row strips with one padding
    ''' row on each side.
    ''' </summary>
    Public Function ETR_FixSmallNodata(ByRef inRaster As clsRaster, ByRef frmProg As frmRun) As Boolean

        Dim lMax As Integer
        Dim sum As Double
        Dim bResult, bFixedPoint As Boolean
        Dim iCount, iNbr, iPtr, lVal As Integer
        Dim dTemp As Double
        ' Eight neighbour offsets, running clockwise from north-east. Every neighbour is visited,
        ' unlike the four-direction subsets the sweeps take from dx and dy.
        Dim xIncr() As Integer = {1, 1, 1, 0, -1, -1, -1, 0}
        Dim yIncr() As Integer = {-1, 0, 1, 1, 1, 0, -1, -1}
        Dim a(0) As Single
        Dim outCol, outRow As Integer
        Dim totFixed As Integer = 0
        Dim iMsg As Integer = 1
        Dim n As Integer = 0
        Dim sx, sy As Integer
        Dim dNoData As Double
        Dim totCalcs As Long
        Dim rows, cols, colOff As Integer
        Dim blockHeight, lastPad, firstPad As Integer
        Dim blockCount As Long
        Dim blockIndex, readRow, readLen, startRow, blockLen, blockNo As Integer

        Try

            If Not frmProg Is Nothing Then


                Call Utilities.ETR_BarValues(100, lMax, iMsg)
                frmProg.initBar(ResourceStrings.fa(7182), 0, lMax, iMsg)

            End If

            sx = inRaster.sizeX
            sy = inRaster.sizeY

            dNoData = inRaster.bandList(0).noDataValue

            ' Tries to hold the whole raster in memory; a False result from ETR_RedimSingle sends
            ' the work to the strip branch instead.
            bResult = RasterUtilities.ETR_RedimSingle(a, sx, sy)
            bFixedPoint = False

            If bResult = True Then

                bResult = inRaster.readBlock(0, 0, sx, sy, a)

                totCalcs = 0

                For rows = 0 To sy - 1
                    If Not frmProg Is Nothing Then
                        lVal = CInt(totCalcs * 100 \ sy)
                        If lVal - n >= iMsg Then
                            n = (lVal \ iMsg) * iMsg
                            frmProg.updateProgress("", n.ToString & ResourceStrings.fa(7394), n)

                        End If

                    End If
                    For cols = 0 To sx - 1

                        iPtr = cols + rows * sx

                        dTemp = a(iPtr)

                        ' Only no-data cells are examined; dTemp is then reused for each neighbour
                        ' value.
                        If dTemp = dNoData Then
                            sum = 0.0#
                            iCount = 0
                            For colOff = 0 To 7

                                outCol = cols + xIncr(colOff)
                                outRow = rows + yIncr(colOff)

                                ' Neighbours outside the raster are skipped, which is what keeps
                                ' edge and corner cells below the threshold.
                                If outCol >= 0 And outCol <= sx - 1 Then

                                    If outRow >= 0 And outRow <= sy - 1 Then
                                        iNbr = outCol + outRow * sx
                                        dTemp = a(iNbr)

                                        If dTemp <> dNoData Then

                                            sum += dTemp
                                            iCount = iCount + 1

                                        End If
                                    End If


                                End If

                            Next


                            ' More than 6 means 7 or 8 valid neighbours. Example: 7 neighbours
                            ' summing 700 give 100, while a cell with 6 valid neighbours stays
                            ' no-data.
                            If iCount > 6 Then
                                dTemp = sum / iCount
                                a(iPtr) = CSng(dTemp)
                                bFixedPoint = True
                                totFixed += 1
                            End If

                        End If

                    Next
                    totCalcs += 1
                Next

                ' *******************Write file
                If bFixedPoint = True Then

                    ' The whole array is written back only if at least one cell changed; otherwise
                    ' bResult keeps the read result.
                    bResult = inRaster.WriteFloatBlock(a)

                End If
            Else

                ' *********Raster is too large. Do a block at a time

                ReDim a(0)
                ' Rows per strip for about BufferLimit cells. A row longer than BufferLimit gives
                ' 0, the following division throws, and the routine ends with False.
                blockHeight = BufferLimit \ sx

                ' Number of full strips. The loop runs to blockIndex inclusive, so the remainder
                ' rows form one extra strip.
                blockIndex = sy \ blockHeight
                blockCount = 0


                For blockNo = 0 To blockIndex

                    If Not frmProg Is Nothing Then
                        If blockIndex = 0 Then
                            lVal = 50
                        Else
                            lVal = CInt(blockCount * 100 \ blockIndex)
                        End If

                        If lVal - n >= iMsg Then
                            n = (lVal \ iMsg) * iMsg
                            frmProg.updateProgress("", n.ToString & ResourceStrings.fa(7394), n)

                        End If

                    End If

                    startRow = blockNo * blockHeight

                    blockLen = blockHeight

                    ' *****Read one extra row above and below the block where there is one
                    If startRow = 0 Then
                        firstPad = 0

                    Else
                        firstPad = 1

                    End If

                    ' A strip that would pass the bottom of the raster is cut to the remaining
                    ' rows and gets no padding row below.
                    If startRow + blockLen > sy Then
                        blockLen = sy - startRow
                        lastPad = 0

                    Else
                        lastPad = 1

                    End If

                    bFixedPoint = False

                    ' Reads the strip plus its padding rows. Example: with blockHeight 300, strip
                    ' 1 reads rows 299 to 600 (302 rows) but tests only the middle 300, so rows at
                    ' the strip edges still see their true neighbours.
                    readRow = startRow - firstPad
                    readLen = blockLen + firstPad + lastPad

                    ReDim a(sx * readLen - 1)

                    bResult = inRaster.readBlock(0, readRow, sx, readLen, a)

                    For rows = 0 To blockLen - 1

                        For cols = 0 To sx - 1
                            iPtr = cols + (rows + firstPad) * sx
                            dTemp = a(iPtr)

                            If dTemp = dNoData Then
                                sum = 0.0#
                                iCount = 0
                                colOff = 0
                                Do
                                    outCol = cols + xIncr(colOff)
                                    outRow = rows + yIncr(colOff)
                                    If outCol >= 0 And outCol <= sx - 1 Then
                                        ' Neighbour rows are bounded by the padded buffer, so a
                                        ' padding row counts as a neighbour. Rows beyond it, such
                                        ' as row -1 at the top of the raster, are skipped.
                                        If outRow + firstPad >= 0 And outRow + firstPad <= readLen - 1 Then
                                            iNbr = outCol + (outRow + firstPad) * sx

                                            dTemp = a(iNbr)
                                            If dTemp <> dNoData Then
                                                sum += dTemp
                                                iCount = iCount + 1

                                            End If

                                        End If

                                    End If

                                    colOff += 1
                                Loop Until colOff > 7
                                If iCount > 6 Then
                                    dTemp = sum / iCount
                                    a(iPtr) = CSng(dTemp)
                                    bFixedPoint = True
                                    totFixed += 1
                                End If


                            End If
                        Next

                    Next
                    ' Writes the padded buffer back at readRow. Padding rows go back unchanged,
                    ' and fills in this strip's last row reach the next strip through that strip's
                    ' top padding row.
                    If bFixedPoint = True Then
                        bResult = inRaster.writeBlock(0, readRow, sx, readLen, a)


                    End If
                    blockCount += 1
                Next


            End If
            ' Returns the last read or write result of whichever branch ran, not whether any cell
            ' was filled.
            Return bResult

        Catch ex As Exception
            Return False

        End Try

    End Function


    '  **************************************************************************************
    '  * Reads cost and dist raster creating aggrad and alloc rasters
    '  *
    '**************************************************************************************
    Public Function ETR_CostDASource(ByRef distRaster As clsRaster, ByRef allocRaster As clsRaster, _
                                     ByRef maskRaster As clsRaster, ByRef frmProg As frmRun) As Boolean

        ' Spreads distance and source allocation outward from every cell that already has a
        ' distance, into cells whose mask value is not no-data. Each pass makes four sweeps: rows
        ' forward, rows backward, columns backward, columns forward. Each sweep offers every valid
        ' cell's distance plus one step length to the four neighbours ahead in that sweep's order.
        ' A neighbour accepts when it is empty or holds a larger distance, taking the allocation
        ' too. Passes repeat until one changes nothing, leaving the shortest 8-connected step
        ' distance.
        Dim idTemp, xTemp As Integer
        Dim dMainVal As Single
        Dim distData() As Single = {0.0#}
        Dim allocData() As Single = {0.0#}
        Dim iMaskData() As Int16 = {0}
        Dim bTemp As Boolean
        Dim bPosUpdated As Boolean
        Dim sx, sy As Integer
        Dim iPtr, nPtr, inRow, inCol As Integer
        Dim dNoData, aNoData, mNoData As Double
        Dim sCellSize As Double
        Dim dummy, dAlloc As Single
        Dim blockHeight, BlockWidth As Integer
        Dim blockIndex, blockWidthInd As Integer
        Dim colIndex, colOff, nit, lVal As Integer
        Dim startRow, startCol, totalChanges As Integer
        Dim rowLen, colLen As Integer

        Try

            If Not frmProg Is Nothing Then

                frmProg.initBar(ResourceStrings.fa(7417), 0, 10, 1)

            End If

            sx = distRaster.sizeX
            sy = distRaster.sizeY

            ' Each raster has its own no-data value: the distance one marks unreached cells, and
            ' the mask one marks cells that may never be entered.
            dNoData = distRaster.bandList(0).noDataValue
            aNoData = allocRaster.bandList(0).noDataValue
            mNoData = maskRaster.bandList(0).noDataValue
            sCellSize = distRaster.cellSize

            ' Row strips are sized for about BufferLimit / 2 cells. Example: with BufferLimit
            ' 1,000,000 and sx 1000, a strip has 500 rows and there are sy \ 500 + 1 strips.
            blockHeight = BufferLimit \ (sx * 2)
            blockIndex = (sy \ blockHeight) + 1

            ' Column strips for the two column sweeps are sized the same way against sy.
            BlockWidth = BufferLimit \ (sy * 2)
            blockWidthInd = (sx \ BlockWidth) + 1

            bPosUpdated = False


            nit = 0
            ' Each turn of this loop is one full four-sweep pass. bPosUpdated is cleared at the
            ' start and set by any improvement, so the loop ends after the first pass that changes
            ' no cell.
            Do
                System.GC.Collect()
                bPosUpdated = False
                nit = nit + 1

                If Not frmProg Is Nothing Then

                    ' Progress cycles through 1 to 10 (nit Mod 10 + 1), advancing once per sweep
                    ' rather than showing a percentage.
                    lVal = (nit Mod 10) + 1
                    frmProg.updateProgress("", ResourceStrings.fa(7417), lVal)

                End If
                totalChanges = 0
                ' *******Scan each block of rows forward

                For colIndex = 0 To blockIndex - 1

                    ' Strips overlap by one row, so a value pushed into a strip's last row is read
                    ' back, after the write, as the first row of the next strip.
                    startRow = colIndex * blockHeight
                    rowLen = blockHeight + 1
                    If startRow + rowLen > sy Then rowLen = sy - startRow

                    ' Arrays are shrunk and the collector is run before each strip is allocated,
                    ' so the previous strip's buffers can be reclaimed first.
                    ReDim allocData(0)
                    ReDim distData(0)
                    ReDim iMaskData(0)
                    GC.Collect()

                    ReDim allocData(sx * rowLen - 1)
                    ReDim distData(sx * rowLen - 1)
                    ReDim iMaskData(sx * rowLen - 1)

                    ' Mask values are read into Int16 cells and widened when compared with the
                    ' mask no-data value.
                    bTemp = allocRaster.readBlock(0, startRow, sx, rowLen, allocData)
                    bTemp = distRaster.readBlock(0, startRow, sx, rowLen, distData)
                    bTemp = maskRaster.readBlock(0, startRow, sx, rowLen, iMaskData)


                    For inRow = 0 To rowLen - 1

                        For inCol = 0 To sx - 1

                            iPtr = inCol + inRow * sx
                            dMainVal = distData(iPtr)
                            dummy = allocData(iPtr)

                            ' Only cells with a distance can make an offer. The allocation offered
                            ' is this cell's current value, so a cell improved earlier in the same
                            ' sweep passes on its new allocation.
                            If dMainVal <> CSng(dNoData) Then

                                ' ***********Check the four forward neighbors
                                For colOff = 0 To 3

                                    ' Offsets 0 to 3 are east, south-east, south and south-west:
                                    ' the neighbours visited after this cell in a top-to-bottom,
                                    ' left-to-right scan. A value can therefore travel across the
                                    ' whole strip in one sweep.
                                    xTemp = inCol + dx(colOff)
                                    idTemp = inRow + dy(colOff)
                                    If xTemp >= 0 And xTemp <= sx - 1 Then
                                        If idTemp >= 0 And idTemp <= rowLen - 1 Then
                                            nPtr = xTemp + idTemp * sx
                                            ' A neighbour whose mask is no-data is never written,
                                            ' which confines the spread to the mask.
                                            If iMaskData(nPtr) <> mNoData Then

                                                ' The offered distance is this cell's distance plus
                                                ' one step. Example: distance 60, cell size 30 and a
                                                ' south-east step give 60 + 1.4142 * 30 = 102.43.
                                                dAlloc = dMainVal + dClr(colOff) * sCellSize
                                                If distData(nPtr) = dNoData Then
                                                    distData(nPtr) = dAlloc
                                                    allocData(nPtr) = dummy
                                                    bPosUpdated = True

                                                    totalChanges = totalChanges + 1
                                                Else
                                                    ' Only a strictly smaller distance replaces an
                                                    ' existing one, so on a tie the first allocation to
                                                    ' arrive is kept.
                                                    If dAlloc < distData(nPtr) Then

                                                        distData(nPtr) = dAlloc
                                                        allocData(nPtr) = dummy
                                                        bPosUpdated = True

                                                        totalChanges = totalChanges + 1

                                                    End If
                                                End If
                                            End If
                                        End If

                                    End If
                                Next 'colOff

                            End If

                        Next 'inCol
                    Next ' inRow
                    ' The distance and allocation strips are written back; the mask is only read.
                    bTemp = distRaster.writeBlock(0, startRow, sx, rowLen, distData)
                    bTemp = allocRaster.writeBlock(0, startRow, sx, rowLen, allocData)

                Next

                nit = nit + 1

                If Not frmProg Is Nothing Then
                    lVal = (nit Mod 10) + 1
                    frmProg.updateProgress("", ResourceStrings.fa(7417), lVal)

                End If

                ' *************Scan each block of rows backward
                For colIndex = blockIndex - 1 To 0 Step -1
                    ' Rows backward: strips from the bottom up and cells from bottom-right to
                    ' top-left, offering to offsets 4 to 7 (west, north-west, north, north-east).
                    startRow = colIndex * blockHeight
                    colLen = blockHeight + 1

                    If startRow + colLen > sy Then colLen = sy - startRow

                    ReDim allocData(0)
                    ReDim distData(0)
                    ReDim iMaskData(0)
                    GC.Collect()

                    ReDim distData(sx * colLen - 1)
                    ReDim allocData(sx * colLen - 1)
                    ReDim iMaskData(sx * colLen - 1)


                    bTemp = distRaster.readBlock(0, startRow, sx, colLen, distData)
                    bTemp = allocRaster.readBlock(0, startRow, sx, colLen, allocData)
                    bTemp = maskRaster.readBlock(0, startRow, sx, colLen, iMaskData)

                    For inRow = colLen - 1 To 0 Step -1

                        For inCol = sx - 1 To 0 Step -1
                            iPtr = inCol + inRow * sx
                            dMainVal = distData(iPtr)
                            dummy = allocData(iPtr)

                            If Not dMainVal = CSng(dNoData) Then

                                For colOff = 4 To 7

                                    xTemp = inCol + dx(colOff)
                                    idTemp = inRow + dy(colOff)
                                    If xTemp >= 0 And xTemp <= sx - 1 Then
                                        If idTemp >= 0 And idTemp <= colLen - 1 Then

                                            nPtr = xTemp + idTemp * sx

                                            If iMaskData(nPtr) <> mNoData Then

                                                dAlloc = dMainVal + dClr(colOff) * sCellSize
                                                If Not distData(nPtr) = dNoData Then

                                                    If dAlloc < distData(nPtr) Then

                                                        distData(nPtr) = dAlloc
                                                        allocData(nPtr) = dummy
                                                        bPosUpdated = True

                                                        totalChanges = totalChanges + 1

                                                    End If
                                                Else
                                                    distData(nPtr) = dAlloc
                                                    allocData(nPtr) = dummy
                                                    bPosUpdated = True

                                                    totalChanges = totalChanges + 1

                                                End If

                                            End If
                                        End If
                                    End If
                                Next 'colOff
                            End If
                        Next 'inCol
                    Next 'inRow


                    bTemp = distRaster.writeBlock(0, startRow, sx, colLen, distData)
                    bTemp = allocRaster.writeBlock(0, startRow, sx, colLen, allocData)

                Next 'colIndex

                nit = nit + 1

                If Not frmProg Is Nothing Then
                    lVal = (nit Mod 10) + 1
                    frmProg.updateProgress("", ResourceStrings.fa(7417), lVal)

                End If

                ' *******************Scan each block of columns backward
                For colIndex = blockWidthInd - 1 To 0 Step -1
                    ' Columns backward: column strips from the right, columns right to left and
                    ' rows top to bottom, offering to offsets 2 to 5 (south, south-west, west,
                    ' north-west). Column strips also overlap by one column.
                    startCol = colIndex * BlockWidth
                    colLen = BlockWidth + 1

                    If startCol + colLen > sx Then colLen = sx - startCol


                    ReDim allocData(0)
                    ReDim distData(0)
                    ReDim iMaskData(0)
                    GC.Collect()

                    ' Column strip buffers are colLen cells wide and sy rows high, so the indexes
                    ' below use colLen, not sx, as the row stride.
                    ReDim distData(sy * colLen - 1)
                    ReDim allocData(sy * colLen - 1)
                    ReDim iMaskData(sy * colLen - 1)

                    bTemp = distRaster.readBlock(startCol, 0, colLen, sy, distData)
                    bTemp = allocRaster.readBlock(startCol, 0, colLen, sy, allocData)
                    bTemp = maskRaster.readBlock(startCol, 0, colLen, sy, iMaskData)

                    For inCol = colLen - 1 To 0 Step -1
                        For inRow = 0 To sy - 1
                            iPtr = inCol + inRow * colLen
                            dMainVal = distData(iPtr)
                            dummy = allocData(iPtr)

                            If Not dMainVal = CSng(dNoData) Then

                                For colOff = 2 To 5

                                    xTemp = inCol + dx(colOff)
                                    idTemp = inRow + dy(colOff)

                                    If xTemp >= 0 And xTemp <= colLen - 1 Then
                                        If idTemp >= 0 And idTemp <= sy - 1 Then
                                            nPtr = xTemp + idTemp * colLen

                                            If iMaskData(nPtr) <> mNoData Then

                                                dAlloc = dMainVal + dClr(colOff) * sCellSize


                                                If Not distData(nPtr) = dNoData Then
                                                    If dAlloc < distData(nPtr) Then

                                                        distData(nPtr) = dAlloc
                                                        allocData(nPtr) = dummy
                                                        bPosUpdated = True
                                                        totalChanges = totalChanges + 1

                                                    End If

                                                Else

                                                    distData(nPtr) = dAlloc
                                                    allocData(nPtr) = dummy
                                                    bPosUpdated = True
                                                    totalChanges = totalChanges + 1

                                                End If


                                            End If
                                        End If
                                    End If

                                Next 'colOff

                            End If
                        Next 'inRow
                    Next 'inCol

                    bTemp = distRaster.writeBlock(startCol, 0, colLen, sy, distData)
                    bTemp = allocRaster.writeBlock(startCol, 0, colLen, sy, allocData)

                Next ' colIndex

                nit = nit + 1

                If Not frmProg Is Nothing Then
                    lVal = (nit Mod 10) + 1
                    frmProg.updateProgress("", ResourceStrings.fa(7417), lVal)

                End If

                ' *******************Scan each block of columns forward
                For colIndex = 0 To blockWidthInd - 1
                    ' Columns forward: column strips from the left, columns left to right and rows
                    ' bottom to top, offering to offsets 6 to 9 (north, north-east, east,
                    ' south-east). Indexes 8 and 9 repeat east and south-east.
                    startCol = colIndex * BlockWidth
                    colLen = BlockWidth + 1

                    If startCol + colLen > sx Then colLen = sx - startCol


                    ReDim allocData(0)
                    ReDim distData(0)
                    ReDim iMaskData(0)
                    GC.Collect()

                    ReDim distData(sy * colLen - 1)
                    ReDim allocData(sy * colLen - 1)
                    ReDim iMaskData(sy * colLen - 1)

                    bTemp = distRaster.readBlock(startCol, 0, colLen, sy, distData)
                    bTemp = allocRaster.readBlock(startCol, 0, colLen, sy, allocData)
                    bTemp = maskRaster.readBlock(startCol, 0, colLen, sy, iMaskData)


                    For inCol = 0 To colLen - 1

                        For inRow = sy - 1 To 0 Step -1

                            iPtr = inCol + inRow * colLen
                            dMainVal = distData(iPtr)
                            dummy = allocData(iPtr)

                            If Not dMainVal = CSng(dNoData) Then
                                For colOff = 6 To 9
                                    xTemp = inCol + dx(colOff)
                                    idTemp = inRow + dy(colOff)

                                    If xTemp >= 0 And xTemp <= colLen - 1 Then
                                        If idTemp >= 0 And idTemp <= sy - 1 Then

                                            nPtr = xTemp + idTemp * colLen
                                            If iMaskData(nPtr) <> mNoData Then

                                                dAlloc = dMainVal + dClr(colOff) * sCellSize

                                                If distData(nPtr) = dNoData Then

                                                    distData(nPtr) = dAlloc
                                                    allocData(nPtr) = dummy
                                                    bPosUpdated = True
                                                    totalChanges = totalChanges + 1

                                                Else
                                                    If dAlloc < distData(nPtr) Then

                                                        distData(nPtr) = dAlloc
                                                        allocData(nPtr) = dummy
                                                        bPosUpdated = True
                                                        totalChanges = totalChanges + 1
                                                    End If
                                                End If
                                            End If

                                        End If

                                    End If
                                Next 'colOff

                            End If

                        Next ' inRow
                    Next 'inCol

                    bTemp = distRaster.writeBlock(startCol, 0, colLen, sy, distData)
                    bTemp = allocRaster.writeBlock(startCol, 0, colLen, sy, allocData)

                Next 'colIndex

            Loop While bPosUpdated = True

            ' Releases the last strip's buffers and runs the collector before returning True.
            ReDim allocData(0)
            ReDim distData(0)
            ReDim iMaskData(0)

            GC.Collect()

            Return True


        Catch ex As Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message & Utilities.ETR_GetVBError(), ResourceStrings.fa(15340), False)

            Return False

        End Try

    End Function

    '  *********************************************************************************************
    '  * Reads cost and dist raster creating agg cost and alloc rasters
    '*********************************************************************************************
    Public Function ETR_CostDSource(ByRef distRaster As clsRaster, ByRef costRaster As clsRaster, _
                                     ByRef maskRaster As clsRaster, ByRef frmProg As frmRun) As Boolean

        ' Same four-sweep relaxation as ETR_CostDASource, but the value carried is an accumulated
        ' cost. A cell offers its distance plus its own cost value times the step length. The
        ' neighbour that accepts takes both the new total and that cost value. Comparison is by
        ' absolute value, so signed totals compete by magnitude, and a negative total can replace
        ' a larger positive one. Seeds written by ETR_CreateHoleRasters, a signed cost with
        ' distance 0, spread this way until a pass makes no change.
        Dim idTemp, xTemp As Integer
        Dim dCurVal As Single
        Dim distData() As Single = {0.0#}
        Dim costData() As Single = {0.0#}
        Dim iMaskData() As Int16 = {0}
        Dim bTemp As Boolean
        Dim bPosUpdated As Boolean
        Dim sx, sy As Integer
        Dim iPtr, nPtr, inRow, inCol As Integer
        Dim dNoData, cNoData, mNoData As Double
        Dim sCellSize As Double
        Dim dummy, dCost As Single
        Dim blockHeight, BlockWidth As Integer
        Dim blockIndex, blockWidthInd As Integer
        Dim colIndex, colOff, nit As Integer
        Dim startRow, startCol, totalChanges As Integer
        Dim rowLen, colLen As Integer
        Dim lVal As Integer

        Try

            ' ************Initialize resources
            If Not frmProg Is Nothing Then

                ' This routine also shows the progress form and pumps window messages once, so the
                ' form draws before the first sweep.
                frmProg.initBar("", 0, 10, 1)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            sx = distRaster.sizeX
            sy = distRaster.sizeY

            dNoData = distRaster.bandList(0).noDataValue
            cNoData = costRaster.bandList(0).noDataValue
            mNoData = maskRaster.bandList(0).noDataValue
            sCellSize = distRaster.cellSize

            ' Strips here are sized for a full BufferLimit cells, not half as in ETR_CostDASource.
            blockHeight = BufferLimit \ sx
            blockIndex = (sy \ blockHeight) + 1

            BlockWidth = BufferLimit \ sy
            blockWidthInd = (sx \ BlockWidth) + 1

            bPosUpdated = False


            nit = 0
            Do
                bPosUpdated = False
                System.GC.Collect()
                nit = nit + 1

                If Not frmProg Is Nothing Then

                    lVal = (nit Mod 10) + 1
                    frmProg.updateProgress("", ResourceStrings.fa(7417), lVal)

                End If
                totalChanges = 0
                ' *******Scan each block of rows forward

                For colIndex = 0 To blockIndex - 1

                    startRow = colIndex * blockHeight
                    rowLen = blockHeight + 1
                    If startRow + rowLen > sy Then rowLen = sy - startRow

                    ReDim costData(0)
                    ReDim distData(0)
                    ReDim iMaskData(0)
                    GC.Collect()

                    ReDim costData(sx * rowLen - 1)
                    ReDim distData(sx * rowLen - 1)
                    ReDim iMaskData(sx * rowLen - 1)

                    bTemp = costRaster.readBlock(0, startRow, sx, rowLen, costData)
                    bTemp = distRaster.readBlock(0, startRow, sx, rowLen, distData)
                    bTemp = maskRaster.readBlock(0, startRow, sx, rowLen, iMaskData)

                    For inRow = 0 To rowLen - 1

                        For inCol = 0 To sx - 1

                            iPtr = inCol + inRow * sx
                            dCurVal = distData(iPtr)

                            If Not dCurVal = CSng(dNoData) Then

                                ' The cost is read only for cells with a distance. That value is
                                ' both the multiplier for the step and what is copied to an
                                ' accepting neighbour.
                                dummy = costData(iPtr)

                                ' ***********Check the four forward neighbors
                                For colOff = 0 To 3

                                    xTemp = inCol + dx(colOff)
                                    idTemp = inRow + dy(colOff)
                                    If xTemp >= 0 And xTemp <= sx - 1 Then
                                        If idTemp >= 0 And idTemp <= rowLen - 1 Then
                                            nPtr = xTemp + idTemp * sx
                                            If iMaskData(nPtr) <> mNoData Then

                                                ' Example: distance 10, cost -0.5, cell size 30 and
                                                ' a diagonal step give 10 + (-0.5) * 1.4142 * 30 =
                                                ' -11.21. That replaces a neighbour holding 12,
                                                ' because 11.21 < 12.
                                                dCost = dCurVal + dummy * dClr(colOff) * sCellSize
                                                If distData(nPtr) = dNoData Then

                                                    distData(nPtr) = dCost
                                                    costData(nPtr) = dummy
                                                    bPosUpdated = True

                                                    totalChanges = totalChanges + 1
                                                Else
                                                    ' A strictly smaller magnitude wins; equal
                                                    ' magnitudes of opposite sign leave the neighbour
                                                    ' unchanged.
                                                    If Math.Abs(dCost) < Math.Abs(distData(nPtr)) Then

                                                        distData(nPtr) = dCost
                                                        costData(nPtr) = dummy
                                                        bPosUpdated = True

                                                        totalChanges = totalChanges + 1

                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If

                                Next 'colOff
                            End If

                        Next 'inCol
                    Next ' inRow
                    bTemp = distRaster.writeBlock(0, startRow, sx, rowLen, distData)
                    bTemp = costRaster.writeBlock(0, startRow, sx, rowLen, costData)

                Next

                nit = nit + 1

                If Not frmProg Is Nothing Then
                    lVal = (nit Mod 10) + 1
                    frmProg.updateProgress("", ResourceStrings.fa(7417), lVal)

                End If

                ' *************Scan each block of rows backward
                For colIndex = blockIndex - 1 To 0 Step -1
                    startRow = colIndex * blockHeight
                    colLen = blockHeight + 1

                    If startRow + colLen > sy Then colLen = sy - startRow

                    ReDim costData(0)
                    ReDim distData(0)
                    ReDim iMaskData(0)
                    GC.Collect()

                    ReDim distData(sx * colLen - 1)
                    ReDim costData(sx * colLen - 1)
                    ReDim iMaskData(sx * colLen - 1)


                    bTemp = distRaster.readBlock(0, startRow, sx, colLen, distData)
                    bTemp = costRaster.readBlock(0, startRow, sx, colLen, costData)
                    bTemp = maskRaster.readBlock(0, startRow, sx, colLen, iMaskData)

                    For inRow = colLen - 1 To 0 Step -1

                        For inCol = sx - 1 To 0 Step -1
                            iPtr = inCol + inRow * sx
                            dCurVal = distData(iPtr)

                            If Not dCurVal = CSng(dNoData) Then

                                dummy = costData(iPtr)

                                ' Rows backward with offsets 4 to 7, as in the allocation version.
                                For colOff = 4 To 7
                                    xTemp = inCol + dx(colOff)
                                    idTemp = inRow + dy(colOff)
                                    If xTemp >= 0 And xTemp <= sx - 1 Then
                                        If idTemp >= 0 And idTemp <= colLen - 1 Then


                                            nPtr = xTemp + idTemp * sx

                                            If iMaskData(nPtr) <> mNoData Then

                                                dCost = dCurVal + dummy * dClr(colOff) * sCellSize
                                                If Not distData(nPtr) = dNoData Then

                                                    If Math.Abs(dCost) < Math.Abs(distData(nPtr)) Then
                                                        distData(nPtr) = dCost
                                                        costData(nPtr) = dummy
                                                        bPosUpdated = True
                                                        totalChanges = totalChanges + 1

                                                    End If
                                                Else

                                                    distData(nPtr) = dCost
                                                    costData(nPtr) = dummy

                                                    bPosUpdated = True

                                                    totalChanges = totalChanges + 1


                                                End If
                                            End If
                                        End If
                                    End If
                                Next 'colOff
                            End If
                        Next 'inCol
                    Next 'inRow

                    bTemp = distRaster.writeBlock(0, startRow, sx, colLen, distData)
                    bTemp = costRaster.writeBlock(0, startRow, sx, colLen, costData)

                Next

                nit = nit + 1

                If Not frmProg Is Nothing Then
                    lVal = (nit Mod 10) + 1
                    frmProg.updateProgress("", ResourceStrings.fa(7417), lVal)

                End If

                ' *******************Scan each block of columns backward
                For colIndex = blockWidthInd - 1 To 0 Step -1
                    startCol = colIndex * BlockWidth
                    colLen = BlockWidth + 1

                    If startCol + colLen > sx Then colLen = sx - startCol


                    ReDim costData(0)
                    ReDim distData(0)
                    ReDim iMaskData(0)
                    GC.Collect()

                    ReDim distData(sy * colLen - 1)
                    ReDim costData(sy * colLen - 1)
                    ReDim iMaskData(sy * colLen - 1)

                    bTemp = distRaster.readBlock(startCol, 0, colLen, sy, distData)
                    bTemp = costRaster.readBlock(startCol, 0, colLen, sy, costData)
                    bTemp = maskRaster.readBlock(startCol, 0, colLen, sy, iMaskData)

                    For inCol = colLen - 1 To 0 Step -1
                        For inRow = 0 To sy - 1
                            iPtr = inCol + inRow * colLen
                            dCurVal = distData(iPtr)


                            If Not dCurVal = CSng(dNoData) Then


                                dummy = costData(iPtr)


                                ' Columns backward with offsets 2 to 5, using colLen as the row
                                ' stride of the column strip.
                                For colOff = 2 To 5

                                    xTemp = inCol + dx(colOff)
                                    idTemp = inRow + dy(colOff)

                                    If xTemp >= 0 And xTemp <= colLen - 1 Then
                                        If idTemp >= 0 And idTemp <= sy - 1 Then
                                            nPtr = xTemp + idTemp * colLen
                                            If Not iMaskData(nPtr) = mNoData Then

                                                dCost = dCurVal + dummy * dClr(colOff) * sCellSize
                                                If Not distData(nPtr) = dNoData Then
                                                    If Math.Abs(dCost) < Math.Abs(distData(nPtr)) Then

                                                        distData(nPtr) = dCost
                                                        costData(nPtr) = dummy
                                                        bPosUpdated = True
                                                        totalChanges = totalChanges + 1

                                                    End If
                                                Else

                                                    distData(nPtr) = dCost
                                                    costData(nPtr) = dummy
                                                    bPosUpdated = True
                                                    totalChanges = totalChanges + 1

                                                End If
                                            End If
                                        End If
                                    End If

                                Next 'colOff

                            End If
                        Next 'inRow
                    Next 'inCol

                    bTemp = distRaster.writeBlock(startCol, 0, colLen, sy, distData)
                    bTemp = costRaster.writeBlock(startCol, 0, colLen, sy, costData)

                Next

                nit = nit + 1

                If Not frmProg Is Nothing Then
                    lVal = (nit Mod 10) + 1
                    frmProg.updateProgress("", ResourceStrings.fa(7417), lVal)

                End If

                ' *******************Scan each block of columns forward
                For colIndex = 0 To blockWidthInd - 1
                    startCol = colIndex * BlockWidth
                    colLen = BlockWidth + 1

                    If startCol + colLen > sx Then colLen = sx - startCol


                    ReDim costData(0)
                    ReDim distData(0)
                    ReDim iMaskData(0)
                    GC.Collect()

                    ReDim distData(sy * colLen - 1)
                    ReDim costData(sy * colLen - 1)
                    ReDim iMaskData(sy * colLen - 1)

                    bTemp = distRaster.readBlock(startCol, 0, colLen, sy, distData)
                    bTemp = costRaster.readBlock(startCol, 0, colLen, sy, costData)
                    bTemp = maskRaster.readBlock(startCol, 0, colLen, sy, iMaskData)


                    For inCol = 0 To colLen - 1

                        For inRow = sy - 1 To 0 Step -1

                            iPtr = inCol + inRow * colLen
                            dCurVal = distData(iPtr)

                            If Not dCurVal = CSng(dNoData) Then

                                dummy = costData(iPtr)


                                ' Columns forward with offsets 6 to 9, with rows walked from
                                ' bottom to top.
                                For colOff = 6 To 9
                                    xTemp = inCol + dx(colOff)
                                    idTemp = inRow + dy(colOff)

                                    If xTemp >= 0 And xTemp <= colLen - 1 Then
                                        If idTemp >= 0 And idTemp <= sy - 1 Then

                                            nPtr = xTemp + idTemp * colLen
                                            If iMaskData(nPtr) <> mNoData Then

                                                dCost = dCurVal + dummy * dClr(colOff) * sCellSize
                                                If Not distData(nPtr) = dNoData Then

                                                    If Math.Abs(dCost) < Math.Abs(distData(nPtr)) Then
                                                        distData(nPtr) = dCost
                                                        costData(nPtr) = dummy
                                                        bPosUpdated = True
                                                        totalChanges = totalChanges + 1
                                                    End If
                                                Else

                                                    distData(nPtr) = dCost
                                                    costData(nPtr) = dummy
                                                    bPosUpdated = True
                                                    totalChanges = totalChanges + 1
                                                End If
                                            End If
                                        End If
                                    End If
                                Next 'colOff

                            End If

                        Next ' inRow
                    Next 'inCol

                    bTemp = distRaster.writeBlock(startCol, 0, colLen, sy, distData)
                    bTemp = costRaster.writeBlock(startCol, 0, colLen, sy, costData)

                Next 'colIndex

            Loop While bPosUpdated = True

            ' Frees the strip buffers before returning True. The loop only exits after a pass that
            ' made no change.
            ReDim costData(0)
            ReDim distData(0)
            ReDim iMaskData(0)

            GC.Collect()

            Return True

        Catch ex As Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message & Utilities.ETR_GetVBError(), ResourceStrings.fa(15373), False)

            Return False

        End Try
    End Function

    ''' <summary>
    ''' Builds a new single-precision raster at sRasterPath shaped like contRaster. Contour cells
    ''' keep their value. Every other cell gets a blend of the two allocated values, each weighted
    ''' by the distance to the opposite source. Cells missing any of the four inputs get rasterMax.
    ''' Works one row at a time across all six rasters, so every input must share contRaster's
    ''' dimensions. Returns the new raster, or Nothing after logging when anything throws.
    ''' </summary>
    Public Function ETR_ContourMath(ByRef contRaster As clsRaster, ByRef alloc1Raster As clsRaster, _
                                    ByRef dist1Raster As clsRaster, ByRef alloc2Raster As clsRaster, _
                                    ByRef dist2Raster As clsRaster, ByVal sRasterPath As String, ByRef frmProg As frmRun) As clsRaster
        Dim lVal As Integer
        Dim contRow(0), alloc1Row(0), dist1Row(0), alloc2Row(0), dist2Row(0) As Single
        Dim tempRaster As New clsRaster
        Dim tVal(0) As Single
        Dim iMsg As Integer = 1
        Dim n As Integer = 0
        Dim cP1, cP2, dRes As Single
        Dim bResult As Boolean
        Dim rasterMax, contNoData, a1NoData, d1NoData, a2NoData, d2NoData As Double
        Dim sx, sy As Integer
        Dim totCalcs As Long
        Dim dataType As OSGeo.GDAL.DataType
        Dim lctr, curCell As Integer

        Try

            If Not frmProg Is Nothing Then

                Call Utilities.ETR_BarValues(100, lVal, iMsg)
                frmProg.initBar(ResourceStrings.fa(7182), 0, lVal, iMsg)

            End If
            sx = contRaster.sizeX
            sy = contRaster.sizeY

            contNoData = contRaster.bandList(0).noDataValue
            a1NoData = alloc1Raster.bandList(0).noDataValue
            d1NoData = dist1Raster.bandList(0).noDataValue
            a2NoData = alloc2Raster.bandList(0).noDataValue
            d2NoData = dist2Raster.bandList(0).noDataValue

            dataType = OSGeo.GDAL.DataType.GDT_Float32
            ' The most negative Single value. It is passed when the output raster is created and
            ' is written to cells that cannot be computed.
            rasterMax = -3.4028234663852886E+38
            bResult = tempRaster.createFromRaster(sRasterPath, contRaster, 1, rasterMax, dataType)
            ' All six row buffers hold one full row; every raster is read and written at row lctr.
            bResult = RasterUtilities.ETR_RedimSingle(contRow, sx, 1)
            bResult = RasterUtilities.ETR_RedimSingle(alloc1Row, sx, 1)
            bResult = RasterUtilities.ETR_RedimSingle(dist1Row, sx, 1)
            bResult = RasterUtilities.ETR_RedimSingle(alloc2Row, sx, 1)
            bResult = RasterUtilities.ETR_RedimSingle(dist2Row, sx, 1)
            bResult = RasterUtilities.ETR_RedimSingle(tVal, sx, 1)

            totCalcs = 0
            For lctr = 0 To sy - 1

                If Not frmProg Is Nothing Then
                    lVal = CInt(totCalcs * 100 \ sy)
                    If lVal - n >= iMsg Then
                        n = (lVal \ iMsg) * iMsg
                        frmProg.updateProgress("", n.ToString & ResourceStrings.fa(7394), n)

                    End If

                End If
                ' *****get source cells in row
                bResult = contRaster.readBlock(0, lctr, sx, 1, contRow)
                bResult = alloc1Raster.readBlock(0, lctr, sx, 1, alloc1Row)
                bResult = dist1Raster.readBlock(0, lctr, sx, 1, dist1Row)
                bResult = alloc2Raster.readBlock(0, lctr, sx, 1, alloc2Row)
                bResult = dist2Raster.readBlock(0, lctr, sx, 1, dist2Row)
                ' ********Weight the two allocations by the distance to the other source
                For curCell = 0 To sx - 1
                    ' A contour value is copied as is, whatever the other inputs hold.
                    If Not contRow(curCell) = contNoData Then
                        tVal(curCell) = contRow(curCell)
                    Else
                        If Not alloc2Row(curCell) = a2NoData And Not dist2Row(curCell) = d2NoData And _
                                                        Not alloc1Row(curCell) = a1NoData And Not dist1Row(curCell) = d1NoData Then
                            ' Each allocation is weighted by the distance to the other source, so
                            ' the nearer source dominates. Example: alloc1 100 at distance 10 and
                            ' alloc2 110 at distance 30 give (110 * 10 + 100 * 30) / 40 = 102.5.
                            cP1 = alloc2Row(curCell) * dist1Row(curCell)
                            cP2 = alloc1Row(curCell) * dist2Row(curCell)
                            dRes = dist1Row(curCell) + dist2Row(curCell)
                            tVal(curCell) = (cP1 + cP2) / dRes
                        Else
                            ' A no-data value in any of the four inputs makes the cell rasterMax.
                            tVal(curCell) = CSng(rasterMax)

                        End If
                    End If

                Next
                ' Each row is written as soon as it is computed; statistics are refreshed once,
                ' after the last row.
                bResult = tempRaster.writeBlock(0, lctr, sx, 1, tVal)
                totCalcs += 1
            Next

            tempRaster.UpdateStatistics()
            Return tempRaster

        Catch ex As Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message & Utilities.ETR_GetVBError(), ResourceStrings.fa(15404), False)

            Return Nothing

        End Try

    End Function
    '  ***************************************************************************************
    '* Adds the hole values to the base values where the surface raster has no data
    '***************************************************************************************
    Public Function ETR_ContourMath2(ByRef surfRaster As clsRaster, ByRef baseRaster As clsRaster, _
                                    ByRef holeRaster As clsRaster, ByVal mathRasterPath As String, _
                                    ByRef frmProg As frmRun) As clsRaster
        ' Builds a new single-precision raster at mathRasterPath shaped like surfRaster, one row
        ' at a time. Surface values are kept. Gaps in the surface take the base value, plus the
        ' hole value where the hole raster has one. Cells with no base value get rasterMax.
        ' Returns the new raster, or Nothing after logging an exception.
        Dim lBar As Integer
        Dim baseBlock() As Single
        Dim c As Integer
        Dim holeBlock() As Single
        Dim mathRaster As New clsRaster
        Dim n, iMsg As Integer
        Dim mathBlock() As Single
        Dim surfBlock(0) As Single
        ReDim baseBlock(0)
        ReDim holeBlock(0)
        ReDim mathBlock(0)
        iMsg = 1
        n = 0
        Dim contSum As Single
        Dim bResult As Boolean
        Dim rasterMax, bNoData, hNoData, aNoData As Double
        Dim sy, sx As Integer
        Dim iVar As Long
        Dim dataType As OSGeo.GDAL.DataType
        Dim lCtr, curCells As Integer

        Try

            If Not frmProg Is Nothing Then

                Call Utilities.ETR_BarValues(100, lBar, iMsg)
                frmProg.initBar(ResourceStrings.fa(7182), 0, lBar, iMsg)

            End If

            sx = surfRaster.sizeX
            sy = surfRaster.sizeY

            aNoData = surfRaster.bandList(0).noDataValue
            bNoData = baseRaster.bandList(0).noDataValue
            hNoData = holeRaster.bandList(0).noDataValue

            dataType = OSGeo.GDAL.DataType.GDT_Float32

            ' The most negative Single value, passed at creation and written where no result
            ' exists.
            rasterMax = -3.4028234663852886E+38
            bResult = mathRaster.createFromRaster(mathRasterPath, surfRaster, 1, rasterMax, dataType)

            bResult = RasterUtilities.ETR_RedimSingle(surfBlock, sx, 1)
            bResult = RasterUtilities.ETR_RedimSingle(baseBlock, sx, 1)
            bResult = RasterUtilities.ETR_RedimSingle(holeBlock, sx, 1)
            bResult = RasterUtilities.ETR_RedimSingle(mathBlock, sx, 1)


            iVar = 0

            For lCtr = 0 To sy - 1
                If Not frmProg Is Nothing Then
                    c = CInt(iVar * 100 \ sy)

                    If c - n >= iMsg Then
                        n = (c \ iMsg) * iMsg
                        frmProg.updateProgress("", n.ToString & ResourceStrings.fa(7394), n)

                    End If
                End If
                bResult = surfRaster.readBlock(0, lCtr, sx, 1, surfBlock)
                bResult = baseRaster.readBlock(0, lCtr, sx, 1, baseBlock)
                bResult = holeRaster.readBlock(0, lCtr, sx, 1, holeBlock)

                For curCells = 0 To sx - 1
                    ' Surface cells that hold data are copied unchanged.
                    If Not surfBlock(curCells) = aNoData Then
                        mathBlock(curCells) = surfBlock(curCells)
                    Else

                        If Not baseBlock(curCells) = bNoData Then

                            ' The base value alone is used when the hole raster has no data here.
                            ' Example: base 250 and hole -3.5 give 246.5, while base 250 with no
                            ' hole value gives 250.
                            contSum = baseBlock(curCells)
                            If Not holeBlock(curCells) = hNoData Then
                                contSum += holeBlock(curCells)

                            End If
                            mathBlock(curCells) = contSum
                        Else
                            ' No base value means no result, even where the hole raster has a
                            ' value.
                            mathBlock(curCells) = CSng(rasterMax)

                        End If
                    End If
                Next ' sx

                bResult = mathRaster.writeBlock(0, lCtr, sx, 1, mathBlock)
                iVar += 1

            Next ' sy

            bResult = mathRaster.UpdateStatistics()
            ' Returns the new raster object after updating its statistics.
            Return mathRaster


        Catch ex As Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message & Utilities.ETR_GetVBError(), ResourceStrings.fa(15435), False)

            Return Nothing
        End Try

    End Function

    '  ************************************************************************************
    '  * Creates the base contour holes in the slope, dist, and cost rasters. Only original
    '  * input holes along outer edge.
    '*************************************************************************************
    Public Function ETR_CreateHoleRasters(ByRef inRaster As clsRaster, ByRef slopeRaster As clsRaster, _
                            ByRef distRaster As clsRaster, ByRef costRaster As clsRaster, _
                            ByRef maskRaster As clsRaster, ByRef frmProg As frmRun) As Boolean
        ' Seeds the cost and distance rasters beside no-data gaps in the contour raster, first
        ' along each column and then along each row. A valid cell with a no-data neighbour on one
        ' side and a valid one on the other gets a seed cost. The seed is that valid neighbour's
        ' slope value divided by 100, signed by ETR_GetSign looking away from the gap, with
        ' distance 0 when the cost cell was empty. The row pass also sets the mask to 1 on every
        ' no-data contour cell. Returns False if a buffer cannot be sized or anything throws.
        Dim inData(), slopeData(), distData(), costData() As Single
        Dim iSign As Integer
        Dim si As Double
        Dim sx, sy As Integer
        Dim bResult As Boolean
        Dim lctr As Long
        Dim cdl, dNoData, slopeNoData, distNoData, costNoData As Double
        Dim iMaskData() As Short
        Dim inRow, inCol, lVal As Integer
        Dim iMsg As Integer = 1
        Dim n As Integer = 0

        ReDim inData(0)
        ReDim slopeData(0)
        ReDim distData(0)
        ReDim costData(0)
        ReDim iMaskData(0)


        Try

            If Not frmProg Is Nothing Then

                Call Utilities.ETR_BarValues(100, lVal, iMsg)
                frmProg.initBar(ResourceStrings.fa(7182), 0, lVal, iMsg)

            End If

            ' All five rasters are read with the contour raster's sizes.
            sx = inRaster.sizeX
            sy = inRaster.sizeY
            cdl = inRaster.cellSize
            dNoData = inRaster.bandList(0).noDataValue
            slopeNoData = slopeRaster.bandList(0).noDataValue
            distNoData = distRaster.bandList(0).noDataValue
            costNoData = costRaster.bandList(0).noDataValue

            ' ****columns are scanned from left to right
            bResult = RasterUtilities.ETR_RedimSingle(inData, 1, sy)
            ' Column buffers are sized in a chain, so one failed allocation skips the rest and
            ' leaves bResult False, which skips both passes.
            If bResult = True Then
                bResult = RasterUtilities.ETR_RedimSingle(slopeData, 1, sy)
                If bResult = True Then
                    bResult = RasterUtilities.ETR_RedimSingle(distData, 1, sy)
                    If bResult = True Then
                        bResult = RasterUtilities.ETR_RedimSingle(costData, 1, sy)

                    End If
                End If
            End If
            If bResult = True Then

                lctr = 0
                For inCol = 0 To sx - 1

                    If Not frmProg Is Nothing Then

                        lVal = CInt(lctr * 100 \ sx)
                        If lVal - n >= iMsg Then
                            n = (lVal \ iMsg) * iMsg
                            frmProg.updateProgress("", n.ToString & ResourceStrings.fa(7394), n)

                        End If

                    End If


                    ' The column pass reads one whole column of each raster. Rows 0 and sy - 1 are
                    ' never centres, because each test needs a cell on both sides.
                    bResult = inRaster.readBlock(inCol, 0, 1, sy, inData)                   'get the contour values
                    bResult = slopeRaster.readBlock(inCol, 0, 1, sy, slopeData)
                    bResult = distRaster.readBlock(inCol, 0, 1, sy, distData)
                    bResult = costRaster.readBlock(inCol, 0, 1, sy, costData)
                    For inRow = 1 To sy - 2
                        ' *****if cell contains hole grid, then do nothing
                        If inData(inRow) = dNoData Then GoTo NextRow
                        si = 0.0#
                        ' ********isolated NoData cell
                        If inData(inRow - 1) = dNoData Then
                            If Not inData(inRow + 1) = dNoData Then
                                ' Gap above, data below: the cost comes from the slope of the cell
                                ' below. Example: slope 12 gives 0.12. If the next different value
                                ' further down is lower, ETR_GetSign returns 1 and the seed is
                                ' 0.12; if it is higher, the sign is -1 and the seed is -0.12.
                                si = slopeData(inRow + 1) / 100
                                ' A sign of 0, when only equal values run up to a gap or the edge,
                                ' leaves si at 0, so no seed is written.
                                iSign = ETR_GetSign(inData, inRow, 1, dNoData)


                                si = si * iSign
                            End If
                        Else
                            If inData(inRow + 1) = dNoData Then

                                If Not inData(inRow - 1) = dNoData Then
                                    si = slopeData(inRow - 1) / 100
                                    iSign = ETR_GetSign(inData, inRow, -1, dNoData)
                                    si = si * iSign
                                End If

                            End If
                        End If

                        ' ********Write the hole values
                        If Not si = 0 Then
                            ' An existing cost is replaced only by a seed of larger magnitude, and
                            ' its distance is left alone. An empty cost cell gets the seed and
                            ' distance 0.
                            If Not costData(inRow) = CSng(costNoData) Then
                                If Math.Abs(costData(inRow)) < Math.Abs(si) Then
                                    costData(inRow) = CSng(si)

                                End If
                            Else

                                costData(inRow) = CSng(si)
                                distData(inRow) = 0.0#

                            End If

                        End If

NextRow:
                    Next ' cr row
                    ' *******Write the arrays
                    Call distRaster.writeBlock(inCol, 0, 1, sy, distData)
                    Call costRaster.writeBlock(inCol, 0, 1, sy, costData)

                    lctr += 1
                Next

                'Scan the array from top to bottom.
                bResult = RasterUtilities.ETR_RedimSingle(inData, sx, 1)
                bResult = RasterUtilities.ETR_RedimSingle(slopeData, sx, 1)
                bResult = RasterUtilities.ETR_RedimSingle(distData, sx, 1)
                bResult = RasterUtilities.ETR_RedimSingle(costData, sx, 1)
                bResult = RasterUtilities.ETR_RedimShort(iMaskData, sx, 1)

                If Not frmProg Is Nothing Then

                    Call Utilities.ETR_BarValues(100, lVal, iMsg)
                    frmProg.initBar(ResourceStrings.fa(7182), 0, lVal, iMsg)

                End If
                ' *******write the cost and dist data
                lctr = 0
                ' Each row is read after the column pass has written it, so seeds from both passes
                ' meet in the same magnitude test.
                For inRow = 0 To sy - 1

                    If Not frmProg Is Nothing Then

                        lVal = CInt(lctr * 100 \ sy)
                        If lVal - n >= iMsg Then
                            n = (lVal \ iMsg) * iMsg
                            frmProg.updateProgress("", n.ToString & ResourceStrings.fa(7394), n)

                        End If


                    End If

                    bResult = inRaster.readBlock(0, inRow, sx, 1, inData)
                    bResult = slopeRaster.readBlock(0, inRow, sx, 1, slopeData)
                    bResult = distRaster.readBlock(0, inRow, sx, 1, distData)
                    bResult = costRaster.readBlock(0, inRow, sx, 1, costData)
                    bResult = maskRaster.readBlock(0, inRow, sx, 1, iMaskData)

                    ' The first and last columns are never centres, but their mask is still set
                    ' when their contour cell is no-data.
                    If inData(0) = dNoData Then
                        iMaskData(0) = 1
                    End If

                    For inCol = 1 To sx - 2
                        ' Every no-data contour cell in the row is marked with 1 in the mask;
                        ' other mask cells keep the values read.
                        If inData(inCol) = dNoData Then
                            iMaskData(inCol) = 1
                        Else
                            si = 0.0#
                            ' ********isolated NoData cell
                            If inData(inCol - 1) = dNoData Then
                                If Not inData(inCol + 1) = dNoData Then
                                    si = slopeData(inCol + 1) / 100
                                    iSign = ETR_GetSign(inData, inCol, 1, dNoData)

                                    si = si * iSign

                                End If
                            Else

                                If inData(inCol + 1) = dNoData Then
                                    If Not inData(inCol - 1) = dNoData Then
                                        si = slopeData(inCol - 1) / 100
                                        iSign = ETR_GetSign(inData, inCol, -1, dNoData)

                                        si = si * iSign

                                    End If

                                End If

                            End If

                            ' *******If cell has value but an adjacent cell is nodata, then
                            '   setup it up for future calcs
                            If Not si = 0 Then
                                ' Same merge rule as in the column pass.
                                If Not costData(inCol) = CSng(costNoData) Then
                                    If Math.Abs(costData(inCol)) < Math.Abs(si) Then
                                        costData(inCol) = CSng(si)

                                    End If
                                Else

                                    costData(inCol) = CSng(si)
                                    distData(inCol) = 0.0#

                                End If
                            End If

                        End If
                    Next

                    If inData(sx - 1) = dNoData Then
                        iMaskData(sx - 1) = 1
                    End If


                    Call distRaster.writeBlock(0, inRow, sx, 1, distData)

                    Call costRaster.writeBlock(0, inRow, sx, 1, costData)

                    ' The mask row is written after the distance and cost rows of the same row.
                    Call maskRaster.writeBlock(0, inRow, sx, 1, iMaskData)

                    lctr += 1
                Next
            End If

            ' Returns the result of the last read in the row pass, or False when the column
            ' buffers could not be sized.
            Return bResult

        Catch ex As Exception
            Return False


        End Try

    End Function

    ''' <summary>
    ''' Looks along a one-dimensional buffer from index in direction dir (1 or -1) for the first
    ''' value that differs from grid(index). Returns -1 if that value is larger and 1 if it is
    ''' smaller. Returns 0 if a no-data value or the end of the buffer comes first, or if anything
    ''' throws. Example: values 50, 50, 60, starting at index 0 with dir 1, skip the equal 50 and
    ''' return -1.
    ''' </summary>
    Public Function ETR_GetSign(ByRef grid() As Single, ByVal index As Integer, _
                                ByVal dir As Integer, ByVal dNoData As Double) As Integer
        Dim blnMoved As Boolean = False
        Dim curVal As Single
        Dim curIndex, iResult As Integer
        iResult = 0

        ' The search starts one step away; index itself only supplies the reference value.
        curIndex = index + dir
        Try

            curVal = grid(index)

            ' Equal values are stepped over, so a flat run is looked through until the values
            ' change.
            Do While blnMoved = False
                If curIndex >= 0 And curIndex < grid.Length Then
                    If Not grid(curIndex) = CSng(dNoData) Then
                        If grid(curIndex) > curVal Then
                            iResult = -1
                            blnMoved = True
                        Else
                            If grid(curIndex) < curVal Then
                                iResult = 1
                                blnMoved = True

                            Else
                                curIndex = curIndex + dir

                            End If
                        End If
                    Else
                        ' No-data stops the search with 0, even if a different value lies beyond
                        ' it.
                        blnMoved = True
                    End If

                Else
                    blnMoved = True

                End If

            Loop

            Return iResult


        Catch ex As Exception
            Return 0

        End Try

    End Function
    ''' <summary>
    ''' Converts the geometry of each feature to 3D using the z-values from a tin
    ''' and writes the features to the output layer.
    ''' </summary>
    ''' <param name="inLayer"></param>
    ''' <param name="inTin"></param>
    ''' <param name="outLayer"></param>
    ''' <param name="bVertex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ETR_FeaturesTo3DTin(ByRef inLayer As clsLayer, ByRef inTin As TinSurface, ByRef outLayer As clsLayer, bVertex As Boolean) As Boolean
        ' Copies features from inLayer to outLayer, replacing each geometry with the result of
        ' ETR_DrapeGeometryOnTin. The case is chosen by the layer's declared geometry type:
        ' points, multipoints, lines or polygons, each in 2D or 2.5D form. Layers of any other
        ' type write nothing and still return True. Returns False if anything throws, which may
        ' happen after some features were already written.
        Dim newGeom, inGeom As OSGeo.OGR.Geometry
        Dim inPtFeat, inMptFeat, inLineFeat, inPolyFeat As OSGeo.OGR.Feature
        Dim geomCount As Integer
        Dim polyGeom As OSGeo.OGR.Geometry
        Dim pType, polyType As OSGeo.OGR.wkbGeometryType
        Dim feat As Integer
        Dim iGeom As OSGeo.OGR.Geometry
        Dim geomTotal As Integer
        Dim ringType As OSGeo.OGR.wkbGeometryType
        Dim ring As Integer
        Dim ipGeom As OSGeo.OGR.Geometry
        Dim addResult As Integer

        Try

            ' Restarts the layer's feature iteration so reading begins at the first feature.
            inLayer.hLayer.ResetReading()
            If inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPoint Or inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPoint25D Then

                inPtFeat = inLayer.hLayer.GetNextFeature

                Do Until inPtFeat Is Nothing
                    inGeom = inPtFeat.GetGeometryRef
                    newGeom = ETR_DrapeGeometryOnTin(inGeom, inTin, bVertex)
                    ' Replaces the input feature's own geometry with the draped copy, then writes
                    ' that same feature object to the output layer.
                    Dim rFeat = inPtFeat.SetGeometry(newGeom)
                    Dim rlayer = outLayer.hLayer.CreateFeature(inPtFeat)
                    inPtFeat = inLayer.hLayer.GetNextFeature

                Loop
            ElseIf inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbMultiPoint Or inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbMultiPoint25D Then

                inMptFeat = inLayer.hLayer.GetNextFeature
                Do Until inMptFeat Is Nothing

                    inGeom = inMptFeat.GetGeometryRef
                    newGeom = ETR_DrapeGeometryOnTin(inGeom, inTin, bVertex)

                    Dim rFeat = inMptFeat.SetGeometry(newGeom)
                    Dim rlayer = outLayer.hLayer.CreateFeature(inMptFeat)

                    inMptFeat = inLayer.hLayer.GetNextFeature

                Loop


            ElseIf inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbLineString Or inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbLineString25D Then
                inLineFeat = inLayer.hLayer.GetNextFeature
                Do Until inLineFeat Is Nothing

                    inGeom = inLineFeat.GetGeometryRef
                    newGeom = ETR_DrapeGeometryOnTin(inGeom, inTin, bVertex)

                    Dim rFeat = inLineFeat.SetGeometry(newGeom)
                    Dim rlayer = outLayer.hLayer.CreateFeature(inLineFeat)
                    inLineFeat = inLayer.hLayer.GetNextFeature

                Loop


            ElseIf inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPolygon Or inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPolygon25D Then
                ' Polygon layers rebuild each geometry part by part, because the container type
                ' depends on whether the feature holds a multipolygon.
                inPolyFeat = inLayer.hLayer.GetNextFeature
                Do Until inPolyFeat Is Nothing

                    inGeom = inPolyFeat.GetGeometryRef
                    pType = inGeom.GetGeometryType
                    polyGeom = Nothing
                    ' A multipolygon feature gets a 2.5D multipolygon container; any other feature
                    ' gets a 2.5D polygon container.
                    If pType = OSGeo.OGR.wkbGeometryType.wkbMultiPolygon Or pType = OSGeo.OGR.wkbGeometryType.wkbMultiPolygon25D Then
                        polyGeom = New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbMultiPolygon25D)
                    Else
                        polyGeom = New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPolygon25D)
                    End If

                    geomCount = inGeom.GetGeometryCount

                    ' Walks the direct children of the feature geometry: rings for a polygon,
                    ' member polygons for a multipolygon.
                    For feat = 0 To geomCount - 1

                        iGeom = inGeom.GetGeometryRef(feat)
                        polyType = iGeom.GetGeometryType
                        If polyType = OSGeo.OGR.wkbGeometryType.wkbPolygon Or polyType = OSGeo.OGR.wkbGeometryType.wkbPolygon25D Then

                            geomTotal = iGeom.GetGeometryCount

                            ' For a member polygon with more than one ring, each ring of type
                            ' linestring is draped and added first. The whole polygon is then
                            ' draped and added as well.
                            If geomTotal > 1 Then

                                For ring = 0 To geomTotal - 1

                                    ipGeom = iGeom.GetGeometryRef(ring)
                                    ringType = ipGeom.GetGeometryType
                                    If ringType = OSGeo.OGR.wkbGeometryType.wkbLineString Or polyType = OSGeo.OGR.wkbGeometryType.wkbLineString25D Then
                                        newGeom = ETR_DrapeGeometryOnTin(ipGeom, inTin, bVertex)
                                        polyGeom.AddGeometry(newGeom)
                                    End If

                                Next

                            End If
                            newGeom = ETR_DrapeGeometryOnTin(iGeom, inTin, bVertex)
                            addResult = polyGeom.AddGeometry(newGeom)

                        ElseIf polyType = OSGeo.OGR.wkbGeometryType.wkbLineString Or polyType = OSGeo.OGR.wkbGeometryType.wkbLineString25D Then
                            ' A linestring child is draped and added to the container directly.
                            newGeom = ETR_DrapeGeometryOnTin(iGeom, inTin, bVertex)
                            addResult = polyGeom.AddGeometry(newGeom)

                        End If

                    Next
                    ' The rebuilt container becomes the feature's geometry before the feature is
                    ' written.
                    Dim rfGeom = inPolyFeat.SetGeometry(polyGeom)
                    Dim rfeat = outLayer.hLayer.CreateFeature(inPolyFeat)
                    inPolyFeat = inLayer.hLayer.GetNextFeature
                Loop

            End If


            Return True

        Catch ex As Exception
            Return False

        End Try
    End Function


    ''' <summary>
    ''' Sets each raster cell to the z-value of the tin at the cell center
    ''' </summary>
    ''' <param name="inTin"></param>
    ''' <param name="outRaster"></param>
    ''' <param name="frmProg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ETR_TinToRaster(ByRef inTin As TinSurface, ByRef outRaster As clsRaster, ByRef frmProg As frmRun) As Boolean
        ' Fills outRaster row by row with the TIN value at each cell centre. For each row it
        ' builds the centre points, asks inTin.getZfromTin for their values with the raster's
        ' no-data value, and writes the z values back in the same order. Returns the last write
        ' result, False if the raster has no rows, or False when anything throws.
        Dim bResult As Boolean
        Dim rData(0) As Single
        Dim x, y, rVal, c As Integer
        Dim nVal As Double
        Dim yCell, xCell As Double
        Dim outPts As New List(Of clsTPoint)
        Dim iMessage As Integer = 1
        Dim iCount As Integer = 0
        Dim pSize As Double
        Dim tData As List(Of clsTPoint)
        Dim totCalcs As Long


        Try

            If Not frmProg Is Nothing Then


                Call Utilities.ETR_BarValues(100, rVal, iMessage)
                frmProg.initStep(ResourceStrings.fa(7417), ResourceStrings.fa(7182), 0, rVal, iMessage)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            ' c holds the column count and rVal the row count from here on; earlier, rVal served
            ' as the progress bar maximum.
            c = outRaster.sizeX
            rVal = outRaster.sizeY
            pSize = outRaster.cellSize
            nVal = outRaster.bandList(0).noDataValue
            ' One buffer for a full row.
            ReDim rData(c - 1)

            totCalcs = 0
            For y = 0 To rVal - 1

                If Not frmProg Is Nothing Then

                    x = CInt(totCalcs * 100 \ rVal)
                    If x - iCount >= iMessage Then
                        iCount = (x \ iMessage) * iMessage
                        frmProg.updateProgress("", iCount.ToString & ResourceStrings.fa(7394), iCount)

                    End If

                End If

                ' The row is read first, but every cell is then overwritten from the TIN result.
                bResult = outRaster.readBlock(0, y, c, 1, rData)
                outPts.Clear()
                ' Row centres count down from the raster's top edge. Example: yMax 5000 and cell
                ' size 5 give 4997.5 for row 0 and 4992.5 for row 1.
                yCell = outRaster.yMax - (pSize * (y + 0.5))
                For x = 0 To c - 1
                    ' Column centres count up from the left edge. Example: xMin 1000 and cell size
                    ' 5 give 1012.5 for column 2.
                    xCell = outRaster.xMin + (pSize * (x + 0.5))
                    outPts.Add(New clsTPoint(xCell, yCell, 0.0F))
                Next

                ' The result is read by position, so it must hold one point per requested point,
                ' in request order.
                tData = inTin.getZfromTin(outPts, True, CSng(nVal))

                For x = 0 To c - 1
                    rData(x) = tData(x).z
                Next
                bResult = outRaster.writeBlock(0, y, c, 1, rData)
                totCalcs += 1

            Next

            Return bResult

        Catch ex As Exception
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Rasterizes two fixed outlines into pRaster, passing the raster's no-data value to
    ''' ETR_PolygonToRanges, inside a box within the raster's extent. Rasters with fewer than 10,000
    ''' cells are left unchanged and report True. Returns the result of RasterizePolygons, or False
    ''' if anything throws.
    ''' </summary>
    Public Function ETR_Test(ByRef pRaster As clsRaster) As Boolean
        Dim oFeatures As List(Of OSGeo.OGR.Geometry)
        Dim vPoly As clsPolyRange
        Dim srcPoly As New List(Of clsPolyRange)
        Dim cSize As Double
        Dim y As Integer
        Dim eX As Double
        Dim c As Integer
        Dim xMin, xMax, yMin, yMax As Double

        Try

            c = pRaster.sizeX
            y = pRaster.sizeY
            eX = pRaster.bandList(0).noDataValue
            cSize = pRaster.cellSize

            ' Example: a 90 by 100 raster has 9,000 cells and returns at once, while a 100 by 100
            ' raster goes on.
            Dim iRC As Integer = c * y
            If iRC < 10000 Then
                Return True
            End If
            ' The box's lower-left corner is 22% of the way across and 17% of the way up the
            ' extent.
            xMin = pRaster.xMin + (pRaster.xMax - pRaster.xMin) * 0.22
            yMin = pRaster.yMin + (pRaster.yMax - pRaster.yMin) * 0.17
            ' xMax and yMax hold the box's width and height, 56% and 66% of the extent, not corner
            ' coordinates; ETR_GetETPG uses them as scale factors.
            xMax = (pRaster.xMax - pRaster.xMin) * 0.56
            yMax = (pRaster.yMax - pRaster.yMin) * 0.66

            oFeatures = ETR_GetETPG(xMin, yMin, xMax, yMax)

            For Each shape As OSGeo.OGR.Geometry In oFeatures
                ' Each outline is turned into ranges against this raster, and all ranges are
                ' rasterized in one call.
                vPoly = GeometryRasterizer.ETR_PolygonToRanges(shape, pRaster, CSng(eX))
                srcPoly.Add(vPoly)
            Next

            Dim bR As Boolean = pRaster.RasterizePolygons(srcPoly, False, Nothing)

            Return bR

        Catch exc As Exception
            Return False


        End Try
    End Function

    ''' <summary>
    ''' Builds two closed 2.5D polygons from fixed outlines drawn on a 14 by 12 unit grid. The grid
    ''' is scaled to fill a box of size xScale by yScale whose lower-left corner is (xOff, yOff).
    ''' Returns the two polygons, or Nothing when geometry creation throws.
    ''' </summary>
    Public Function ETR_GetETPG(ByVal xOff As Double, ByVal yOff As Double, xScale As Double, yScale As Double) As List(Of OSGeo.OGR.Geometry)
        Dim cPt As clsTPoint
        Dim oFeatures As New List(Of OSGeo.OGR.Geometry)
        Dim oFeature As OSGeo.OGR.Geometry = Nothing
        Dim mFeature As OSGeo.OGR.Geometry = Nothing
        Dim geomCount As Integer
        Dim vPts As List(Of clsTPoint)
        Dim xPt, yPt As Double
        Dim dZ2 As Single = 0.0
        Dim pt As Integer
        Dim cX, cY As Double

        Try

            ' Size of one grid unit. Example: xScale 140 gives 10 per unit, so grid x 5 maps to
            ' xOff + 50.
            cX = xScale / 14
            cY = yScale / 12
            vPts = New List(Of clsTPoint)

            ' Each outline repeats its first vertex at the end, so the ring closes.
            vPts.Add(New clsTPoint(0, 0, 0.0))
            vPts.Add(New clsTPoint(0, 12, 0.0))
            vPts.Add(New clsTPoint(5, 12, 0.0))
            vPts.Add(New clsTPoint(5, 10, 0.0))
            vPts.Add(New clsTPoint(2, 10, 0.0))
            vPts.Add(New clsTPoint(2, 7, 0.0))
            vPts.Add(New clsTPoint(5, 7, 0.0))
            vPts.Add(New clsTPoint(5, 5, 0.0))
            vPts.Add(New clsTPoint(2, 5, 0.0))
            vPts.Add(New clsTPoint(2, 2, 0.0))
            vPts.Add(New clsTPoint(5, 2, 0.0))
            vPts.Add(New clsTPoint(5, 0, 0.0))
            vPts.Add(New clsTPoint(0, 0, 0.0))

            ' Vertices go into a linear ring with z 0, and that ring becomes the only ring of a
            ' new 2.5D polygon.
            oFeature = New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbLinearRing)

            For pt = 0 To vPts.Count - 1

                cPt = vPts(pt)
                ' Grid coordinates are scaled per axis and then shifted to the box corner; y grows
                ' upward from yOff.
                xPt = cPt.x * cX + xOff
                yPt = cPt.y * cY + yOff
                oFeature.AddPoint(xPt, yPt, dZ2)

            Next

            mFeature = New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPolygon25D)
            geomCount = mFeature.AddGeometry(oFeature)
            geomCount = mFeature.GetGeometryCount
            oFeatures.Add(mFeature)

            vPts.Clear()

            ' A fresh list and a fresh ring are used for the second outline, so the first
            ' polygon's ring is not extended.
            vPts = New List(Of clsTPoint)

            vPts.Add(New clsTPoint(10, 0, 0.0))
            vPts.Add(New clsTPoint(10, 10, 0.0))
            vPts.Add(New clsTPoint(8, 10, 0.0))
            vPts.Add(New clsTPoint(8, 12, 0.0))
            vPts.Add(New clsTPoint(14, 12, 0.0))
            vPts.Add(New clsTPoint(14, 10, 0.0))
            vPts.Add(New clsTPoint(12, 10, 0.0))
            vPts.Add(New clsTPoint(12, 0, 0.0))
            vPts.Add(New clsTPoint(10, 0, 0.0))

            oFeature = New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbLinearRing)

            For pt = 0 To vPts.Count - 1

                cPt = vPts(pt)
                xPt = cPt.x * cX + xOff
                yPt = cPt.y * cY + yOff
                oFeature.AddPoint(xPt, yPt, dZ2)

            Next

            mFeature = New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPolygon25D)
            geomCount = mFeature.AddGeometry(oFeature)

            oFeatures.Add(mFeature)

            Return oFeatures

        Catch ex As Exception
            Return Nothing
        End Try

    End Function
End Module
End Namespace
