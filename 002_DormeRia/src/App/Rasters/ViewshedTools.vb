Imports DormeRia
Imports OSGeo.OGR

Namespace App.Rasters
Module ViewshedTools

    ''' <summary>
    ''' Performs a viewshed analysis
    ''' </summary>
    ''' <param name="inLayer">Input point layer of viewshed points</param>
    ''' <param name="inRaster">Elevation raster covering area of interest</param>
    ''' <param name="outRaster">Output raster, populated with computed viewshed</param>
    ''' <param name="dOffB">Do not change this value.</param>
    ''' <param name="bCurv">Earth Curve: true if considered</param>
    ''' <param name="dRetraction">Atmospheric Refraction Coefficient (range 0 to 1, default 0.15)</param>
    ''' <param name="dRadio">Adjust Radius of Earth (1-0) - can reduce Earth Curvature compensation</param>
    ''' <param name="dCutOff">Maximum Viewshed Distance (in same units as linear sapail units)</param>
    ''' <returns>True if successful, false if an error occurs</returns>
    Public Function ETR_ViewshedRaster(ByRef inLayer As clsLayer,
                                       ByRef inRaster As clsRaster,
                                       ByRef outRaster As clsRaster,
                                       ByVal dOffB As Double,
                                       ByVal bCurv As Boolean,
                                       ByVal dRetraction As Double,
                                       ByVal dRadio As Double,
                                       ByVal dCutOff As Double,
                                       ByRef frmProg As DormeRia.frmRun) As Boolean

        Dim i_StartPercent As Integer
        Dim i_MaxCellsPerLine As Integer
        Dim bErr As Boolean
        Dim i_PercentDone As Integer
        Dim vCurve As Single()
        Dim pIntVisible As Byte()
        ReDim vCurve(0)
        ReDim pIntVisible(0)
        Dim i_InterPercent As Integer = 1
        Dim i_LastPercent As Integer = 0
        Try

            Dim vViewshedPoints As clsXYZ()
            vViewshedPoints = Nothing
            ' Only point and 2.5D point layers are converted; any other geometry leaves
            ' vViewshedPoints as Nothing and the function returns False.
            If inLayer.geometryType = wkbGeometryType.wkbPoint Or inLayer.geometryType = wkbGeometryType.wkbPoint25D Then
                vViewshedPoints = ETR_PointsToCells(inLayer.hLayer, outRaster, inLayer.valueField, frmProg)
            End If

            ' With no points the function returns False before outRaster is touched.
            If vViewshedPoints Is Nothing Then Return False
            If vViewshedPoints.Length = 0 Then Return False

            ' Output starts at zero because every quadrant result is added onto what is already
            ' there; the final value is the number of points that see each cell.
            outRaster.FillAllCells(0, frmProg)
            If frmProg IsNot Nothing Then
                i_MaxCellsPerLine = 100
                ETR_CalculatePercent(i_MaxCellsPerLine, i_StartPercent, i_InterPercent)
                frmProg.initStep("Analyze", "Viewshed", 0, i_StartPercent, i_InterPercent)
                frmProg.Show()
                Application.DoEvents()
            End If
            'Get Input Raster Size
            Dim iWidth As Integer = inRaster.sizeX
            Dim iHeight As Integer = inRaster.sizeY
            Dim dNoData As Double = inRaster.bandList(0).noDataValue
            Dim dCellsize As Double = inRaster.cellSize
            Dim i_PointProgress As Long = 0

            ' Each point splits the raster into four blocks that all contain the point's row and
            ' column. ETR_ViewshedSingle zeroes the shared row or column in three of them, so each
            ' cell is counted at most once per point.
            For k As Integer = 0 To vViewshedPoints.Length - 1

                If Not frmProg Is Nothing Then
                    ' Integer percent, redrawn only after a full step. With i_InterPercent 5 and
                    ' 37 done, i_LastPercent becomes 35.
                    i_PercentDone = CInt(i_PointProgress * 100 \ vViewshedPoints.Length)
                    If i_PercentDone - i_LastPercent >= i_InterPercent Then
                        i_LastPercent = i_PercentDone \ i_InterPercent * i_InterPercent
                        frmProg.updateProgress("", i_LastPercent.ToString & "%", i_LastPercent)
                    End If
                End If

                Dim CurrentViewPoint As clsXYZ = vViewshedPoints(k)
                Dim x1 As Integer = 0
                Dim y1 As Integer = 0
                ' First block spans columns 0..x and rows 0..y, with the observer in its last
                ' cell.
                Dim sXdir As Integer = CurrentViewPoint.x + 1
                Dim sYdir As Integer = CurrentViewPoint.y + 1

                bErr = ETR_RedimSingle(vCurve, sXdir, sYdir)
                If bErr Then
                    bErr = ETR_RedimByte(pIntVisible, sXdir, sYdir)
                    If bErr Then
                        'Quad - southeast
                        bErr = inRaster.readBlock(x1, y1, sXdir, sYdir, vCurve)
                        ' Row-major index of the block's last cell. A point at (3,2) gives a 4 x 3
                        ' block and index 3 + 2*4 = 11. The point's value (CurrentViewPoint.z) is
                        ' added to the ground elevation.
                        Dim z As Single = vCurve((sXdir - 1) + ((sYdir - 1) * sXdir)) + CurrentViewPoint.z
                        Dim CenterCell As New clsXYZ(sXdir - 1, sYdir - 1, z)
                        bErr = ETR_ViewshedSingle(CenterCell, sXdir, sYdir, vCurve, pIntVisible, dOffB, dCellsize, dNoData, _
                        bCurv, dRetraction, dRadio, dCutOff, True, True, frmProg)
                        ' vCurve is reused, so the input elevations must be consumed by
                        ' ETR_ViewshedSingle before this read replaces them with the running
                        ' counts.
                        bErr = outRaster.readBlock(x1, y1, sXdir, sYdir, vCurve)
                        For CellWrite As Integer = 0 To vCurve.Length - 1
                            vCurve(CellWrite) = vCurve(CellWrite) + pIntVisible(CellWrite)
                        Next
                        bErr = outRaster.writeBlock(x1, y1, sXdir, sYdir, vCurve)
                    Else
                        ' An allocation failure skips only this quadrant; the remaining quadrants
                        ' for the point still run.
                        ETR_WriteLogEntry("Memory allocation error in Viewshed: " & k, "ETR_ViewshedRaster", False)
                    End If
                Else
                    ETR_WriteLogEntry("Memory allocation error in Viewshed: " & k, "ETR_ViewshedRaster", False)
                End If

                ' Second block spans columns x..width-1 and rows 0..y; the observer is at block
                ' column 0 of the last row.
                x1 = CurrentViewPoint.x
                y1 = 0
                sXdir = iWidth - CurrentViewPoint.x
                sYdir = CurrentViewPoint.y + 1
                bErr = ETR_RedimSingle(vCurve, sXdir, sYdir)
                If bErr Then
                    bErr = ETR_RedimByte(pIntVisible, sXdir, sYdir)
                    If bErr Then
                        'Quad - southwest
                        bErr = inRaster.readBlock(x1, y1, sXdir, sYdir, vCurve)
                        Dim z As Single = vCurve(((sYdir - 1) * sXdir)) + CurrentViewPoint.z
                        Dim CenterCell As New clsXYZ(0, sYdir - 1, z)
                        ' bLeft False makes ETR_ViewshedSingle zero block column 0, the point's
                        ' column, which the first block already counted.
                        bErr = ETR_ViewshedSingle(CenterCell, sXdir, sYdir, vCurve, pIntVisible, dOffB, dCellsize, dNoData, _
                        bCurv, dRetraction, dRadio, dCutOff, True, False, frmProg)
                        bErr = outRaster.readBlock(x1, y1, sXdir, sYdir, vCurve)
                        For CellWrite As Integer = 0 To vCurve.Length - 1
                            vCurve(CellWrite) = vCurve(CellWrite) + pIntVisible(CellWrite)
                        Next
                        bErr = outRaster.writeBlock(x1, y1, sXdir, sYdir, vCurve)
                    Else
                        ETR_WriteLogEntry("Memory allocation error in Viewshed: " & k, "ETR_ViewshedRaster", False)
                    End If
                Else
                    ETR_WriteLogEntry("Memory allocation error in Viewshed: " & k, "ETR_ViewshedRaster", False)
                End If

                ' Third block spans columns 0..x and rows y..height-1; the observer is at the last
                ' column of block row 0.
                x1 = 0
                y1 = CurrentViewPoint.y
                sXdir = CurrentViewPoint.x + 1
                sYdir = iHeight - CurrentViewPoint.y
                bErr = ETR_RedimSingle(vCurve, sXdir, sYdir)
                If bErr Then
                    bErr = ETR_RedimByte(pIntVisible, sXdir, sYdir)
                    If bErr Then
                        'Quad - northeast
                        bErr = inRaster.readBlock(x1, y1, sXdir, sYdir, vCurve)
                        Dim z As Single = vCurve((sXdir - 1)) + CurrentViewPoint.z
                        Dim CenterCell As New clsXYZ(sXdir - 1, 0, z)
                        ' bTop False zeroes block row 0, the point's row, which the first block
                        ' already counted.
                        bErr = ETR_ViewshedSingle(CenterCell, sXdir, sYdir, vCurve, pIntVisible, dOffB, dCellsize, dNoData, _
                        bCurv, dRetraction, dRadio, dCutOff, False, True, frmProg)
                        bErr = outRaster.readBlock(x1, y1, sXdir, sYdir, vCurve)
                        For CellWrite As Integer = 0 To vCurve.Length - 1
                            vCurve(CellWrite) = vCurve(CellWrite) + pIntVisible(CellWrite)
                        Next
                        bErr = outRaster.writeBlock(x1, y1, sXdir, sYdir, vCurve)
                    Else
                        ETR_WriteLogEntry("Memory allocation error in Viewshed: " & k, "ETR_ViewshedRaster", False)
                    End If
                Else
                    ETR_WriteLogEntry("Memory allocation error in Viewshed: " & k, "ETR_ViewshedRaster", False)
                End If

                'Quad - northwest
                x1 = CurrentViewPoint.x
                ' Fourth block runs from the point to the far corner. Both its shared row and
                ' column are zeroed, so the point's own cell is counted only through the first
                ' block.
                y1 = CurrentViewPoint.y
                sXdir = iWidth - CurrentViewPoint.x
                sYdir = iHeight - CurrentViewPoint.y

                bErr = ETR_RedimSingle(vCurve, sXdir, sYdir)
                If bErr Then
                    bErr = ETR_RedimByte(pIntVisible, sXdir, sYdir)
                    If bErr Then
                        bErr = inRaster.readBlock(x1, y1, sXdir, sYdir, vCurve)
                        Dim z As Single = vCurve(0) + CurrentViewPoint.z
                        Dim CenterCell As New clsXYZ(0, 0, z)
                        bErr = ETR_ViewshedSingle(CenterCell, sXdir, sYdir, vCurve, pIntVisible, dOffB, dCellsize, dNoData, _
                        bCurv, dRetraction, dRadio, dCutOff, False, False, frmProg)
                        bErr = outRaster.readBlock(x1, y1, sXdir, sYdir, vCurve)
                        For CellWrite As Integer = 0 To vCurve.Length - 1
                            vCurve(CellWrite) = vCurve(CellWrite) + pIntVisible(CellWrite)
                        Next
                        bErr = outRaster.writeBlock(x1, y1, sXdir, sYdir, vCurve)
                    Else
                        ETR_WriteLogEntry("Memory allocation error in Viewshed: " & k, "ETR_ViewshedRaster", False)
                    End If
                Else
                    ETR_WriteLogEntry("Memory allocation error in Viewshed: " & k, "ETR_ViewshedRaster", False)
                End If
                i_PointProgress += 1
            Next

            ETR_ViewshedRaster = True
        Catch exp As Exception
            ' Blocks already written before an exception stay in outRaster.
            ETR_ViewshedRaster = False
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole input raster and walks square rings outward from inCell, writing the ring
    ''' number into each cell on a ring. Cells on no ring keep 0, or the output nodata where the
    ''' input is nodata.
    ''' </summary>
    Public Function ETR_Viewshed_Next(ByVal inCell As clsXYZ,
                                      ByRef inRaster As clsRaster,
                                      ByRef outRaster As clsRaster,
                                      ByVal dOffB As Double,
                                      ByVal bCurv As Boolean,
                                      ByVal dRetraction As Double,
                                      ByVal dRadio As Double,
                                      ByVal dCutOff As Double) As Boolean


        Dim bErr As Boolean
        Dim sCell As Integer
        Dim vCurve As Single()
        Dim vDistance As Single()

        ReDim vCurve(0)
        ReDim vDistance(0)

        Try
            'Defines the input raster
            Dim iWidth As Integer = inRaster.sizeX
            Dim iHeight As Integer = inRaster.sizeY

            Dim dNoData As Double = inRaster.bandList(0).noDataValue
            Dim dNoDataOut As Double = outRaster.bandList(0).noDataValue
            Dim dCellsize As Double = inRaster.cellSize
            Dim sXdir As Integer = Math.Max(iWidth - inCell.x, inCell.x + 1)
            Dim sYdir As Integer = Math.Max(iHeight - inCell.y, inCell.y + 1)

            ' A cutoff of 0 means no distance limit.
            If dCutOff = 0 Then dCutOff = Double.MaxValue

            bErr = ETR_RedimSingle(vCurve, iWidth, iHeight)
            If bErr Then bErr = ETR_RedimSingle(vDistance, iWidth, iHeight)


            If bErr Then
                'Input data
                bErr = inRaster.readBlock(0, 0, iWidth, iHeight, vCurve)
                'Fill the distance with the null value where the input is null
                If bErr Then
                    For sCell = 0 To vCurve.Length - 1
                        If vCurve(sCell) = dNoData Then
                            ' CShort rounds the value and throws OverflowException outside
                            ' -32768..32767. That is caught, and the function returns False
                            ' without writing.
                            vDistance(sCell) = CShort(dNoDataOut)
                        Else
                            vDistance(sCell) = 0
                        End If
                    Next
                    ' Upper bound on the ring count; the loop also stops as soon as a ring has no
                    ' cells inside the raster.
                    Dim iMaxDist As Integer = Math.Max(sXdir, sYdir)
                    Dim pointelevation, cellelevation As Double
                    Dim sCellC As Integer = CInt(inCell.x + (inCell.y * iWidth)) ' takes the pointlocation at base elevation
                    pointelevation = vCurve(sCellC) 'takes base elevation value
                    Dim HorLine As New List(Of clsHorPoint)
                    Dim oldR As clsHorPoint = Nothing
                    For rad As Integer = 1 To iMaxDist ' do it for every ring
                        Dim radC As List(Of clsXY) = RasterUtilities.GetRadiusCells(inCell.x, inCell.y, iWidth, iHeight, rad) ' get the cells on current radius
                        If radC Is Nothing Then Exit For
                        If radC.Count = 0 Then Exit For ' if current radius is outside the raster, exit loop

                        For Each threeD As clsXY In radC ' do it for every cell in the radius
                            Dim sCellV As Integer = CInt(threeD.x + (threeD.y * iWidth)) 'find the pointer for visibility vector
                            cellelevation = vCurve(sCellV) 'set cell elevation from radius

                            Dim x, y As Integer
                            Dim distance, curveVi, theta As Double
                            x = threeD.x - inCell.x '  distance from the point
                            y = threeD.y - inCell.y
                            distance = ((x * x) + (y * y))

                            distance = Math.Sqrt(distance) * dCellsize ' save the distance units

                            theta = Math.Atan2(y, x) ' set the angle of the cell from the point
                            ' Moves theta into the range 0 to 2*pi, measured with y increasing
                            ' down the rows.
                            If theta < 0 Then theta = theta + (2 * Math.PI)

                            If distance = 0 Then
                                curveVi = 0 ' set curve at input point to zero
                            ElseIf distance < dCutOff Then
                                curveVi = (cellelevation - pointelevation) / distance 'find the curve of the point from the input point
                            End If

                            If rad = 1 Then 'save to list of horizon loop when radius is 1
                                Dim c As New clsHorPoint(threeD.x, threeD.y, cellelevation, curveVi, theta)
                                HorLine.Add(c)
                            Else ' if the radius is beyond the previous curve go through the values and add new horizons
                                Dim higher As Boolean = False
                                Dim ch As clsHorPoint = oldR ' start at the first value of the linked list
                                Do Until higher ' do until a curve angle is lower than existing point 
                                    If theta < ch.nextP.angle Then ' search for where the angle is lower 
                                        ch = ch.nextP
                                    Else ' then complare to the curve angle of the next cell to see if it is higher
                                        higher = True
                                    End If
                                Loop
                            End If

                            vDistance(sCellV) = rad  ' write the smallest radius 
                        Next
                        ' Ring 1 is never empty here, because an empty ring already left the loop.
                        ' The circular list indices are therefore valid; nextP and prevP wrap
                        ' around, and oldR is the first node.
                        If rad = 1 Then 'connect the linked list on the first run and create a look up table
                            For k As Integer = 0 To HorLine.Count - 2
                                HorLine(k).nextP = HorLine(k + 1)
                            Next
                            HorLine(HorLine.Count - 1).nextP = HorLine(0)

                            For k As Integer = 1 To HorLine.Count - 1
                                HorLine(k).prevP = HorLine(k - 1)
                            Next
                            HorLine(0).prevP = HorLine(HorLine.Count - 1)
                            oldR = HorLine(0)

                        End If
                    Next
                    ' The whole grid is written in one block after all rings are done.
                    bErr = outRaster.writeBlock(0, 0, iWidth, iHeight, vDistance)
                End If
            End If

            ' True is returned whenever no exception occurs; when allocation or the read reports
            ' failure, nothing is written.
            ETR_Viewshed_Next = True

        Catch exp As Exception
            ETR_Viewshed_Next = False
        End Try

    End Function

    ''' <summary>
    ''' Fills outGrid (row-major, iWidth*iHeight bytes) with 1 for visible and 0 for hidden cells of
    ''' one block. Lines are cast from the observer at inCell to every cell of the far row and the
    ''' far column.
    ''' </summary>
    Public Function ETR_ViewshedSingle(ByVal inCell As clsXYZ,
                                        ByVal iWidth As Integer, ByVal iHeight As Integer,
                                        ByRef inGrid() As Single, ByRef outGrid() As Byte,
                                        ByVal dOffB As Double, ByVal dCellsize As Double, ByVal dNoData As Double,
                                        ByVal bCurv As Boolean, ByVal dRefraction As Double, ByVal dRadio As Double,
                                        ByVal dCutOff As Double,
                                        ByVal bTop As Boolean, ByVal bLeft As Boolean, ByRef frmProg As DormeRia.frmRun) As Boolean


        'Variables for geometry and offests
        Dim dZo As Double             'In grid value
        Dim dZt As Double             'Target grid value
        Dim sCunts As Double = 1    'Units per cell
        Dim sGrid As Integer          'Cell pointer

        Dim dDkholl As Double         'Displacement of vertical

        Dim bErr As Boolean

        Dim sX As Integer
        Dim sY As Integer
        Dim sXo As Integer
        Dim sYo As Integer

        Dim tCell As clsXYZt()       'Dynamic array. Each cell has an x,y,z and distance

        Dim vSlopeA As Double
        Dim vSlopeB As Double
        Dim vSlopeT As Double

        Dim tX As Integer           'Temporary x variable
        Dim tY As Integer           'Temporary y variable
        Dim tZ As Single
        Dim dCellDist As Single 'temporary distance variable
        Dim dCellT As Single

        Dim i As Integer

        Try
            ' Cells at or beyond dCutOff are never assigned, so they keep whatever outGrid already
            ' held.
            If dCutOff = 0 Then dCutOff = Double.MaxValue

            'Set the input cell as viewable, in order to view the output correctly
            tX = inCell.x
            tY = inCell.y
            ' tZ already includes the observer offset the caller added to the ground elevation.
            tZ = inCell.z

            'set up the point as visible
            outGrid((tX) + (tY * iWidth)) = 1

            Dim sYoo As Integer

            ' With bTop the observer sits on the last row, so lines go to row 0; otherwise they go
            ' to the last row. bLeft selects the column the same way.
            If bTop Then
                sYoo = 0
            Else
                sYoo = iHeight - 1
            End If


            ' Cells crossed by both sweeps end with the value written by the later sweep.
            For sXo = 0 To iWidth - 1 'Loops through the width
                tCell = ETG_DrawCellLine(tX, tY, sXo, sYoo, dCellsize) 'Draws the within-cell line
                bErr = True
                ' Starts at index 1, skipping tCell(0).
                For i = 1 To tCell.Length - 1 ' Loop through cells
                    'Grid cell value
                    sX = tCell(i).x
                    sY = tCell(i).y
                    dCellDist = tCell(i).z
                    dCellT = tCell(i).t
                    sGrid = sX + (sY * iWidth)
                    dZo = inGrid(sGrid)

                    ' Nodata cells are hidden and do not raise the blocking slope vSlopeA.
                    If dZo = dNoData Then
                        outGrid(sGrid) = 0
                        Continue For
                    End If

                    'Correct for refraction
                    If bCurv Then
                        ' sCunts is fixed at 1, so EarthCurv2 receives MetersPerUnit = 1.
                        dDkholl = EarthCurv2(dCellDist, sCunts, dRefraction, dRadio)
                    Else
                        dDkholl = 0
                    End If
                    ' Subtracting the curvature drop lowers distant targets relative to the
                    ' observer.
                    dZo = dZo - dDkholl 'Reduces the observer point to account for the curve caused by elevations
                    dZt = dZo + dOffB 'dZt is the 0 horizon line e.g. if dOffB = 0 then
                    'dZo is seen and dZt is unseen.  dOffB is used for radial calculations

                    If dCellDist = 0 Then
                        vSlopeB = 0
                    ElseIf dCellDist < dCutOff Then
                        ' Using the near or far cell edge always raises the slope. With observer
                        ' 100, dist 100 and dCellT 5, a target at 90 gives -10/105 (about -0.095
                        ' instead of -0.1), and a target at 110 gives 10/95 (about 0.105 instead
                        ' of 0.1).
                        If tZ > dZo Then
                            vSlopeB = (dZo - tZ) / (dCellDist + dCellT)
                        Else
                            vSlopeB = (dZo - tZ) / (dCellDist - dCellT)
                        End If
                        If tZ > dZt Then
                            vSlopeT = (dZt - tZ) / (dCellDist + dCellT)
                        Else
                            vSlopeT = (dZt - tZ) / (dCellDist - dCellT)
                        End If
                        ' The cell at i = 2 is always visible and seeds vSlopeA with its ground
                        ' slope.
                        If i = 2 Then
                            vSlopeA = vSlopeB
                            outGrid(sGrid) = 1
                        Else
                            ' vSlopeA takes this cell's own ground slope before the test. A cell
                            ' is visible when the slope to its top, dOffB above ground, reaches
                            ' the steepest ground slope seen so far on the line.
                            If vSlopeB > vSlopeA Then vSlopeA = vSlopeB
                            If vSlopeT >= vSlopeA Then
                                outGrid(sGrid) = 1
                            Else
                                outGrid(sGrid) = 0
                            End If
                        End If

                    End If

                Next
            Next

            Dim sXoo As Integer
            If bLeft Then
                sXoo = 0
            Else
                sXoo = iWidth - 1
            End If

            ' Second sweep toward the far column, using the same slope rules as the row sweep.
            For sYo = 0 To iHeight - 1 'loop through rows
                tCell = ETG_DrawCellLine(tX, tY, sXoo, sYo, dCellsize)
                bErr = True
                For i = 1 To tCell.Length - 1 'Loop through cells
                    'Grid cell value
                    sX = tCell(i).x
                    sY = tCell(i).y
                    dCellDist = tCell(i).z
                    dCellT = tCell(i).t
                    sGrid = sX + (sY * iWidth)
                    dZo = inGrid(sGrid)

                    If dZo = dNoData Then
                        outGrid(sGrid) = 0
                        Continue For
                    End If

                    'Correct for refraction
                    If bCurv Then
                        dDkholl = EarthCurv2(dCellDist, sCunts, dRefraction, dRadio)
                    Else
                        dDkholl = 0
                    End If
                    dZo = dZo - dDkholl 'Reduces the observer point to account for the curve caused by elevations
                    dZt = dZo + dOffB 'dZt is the 0 horizon line e.g. if dOffB = 0 then
                    'dZo is seen and dZt is unseen.  dOffB is used for radial calculations


                    If dCellDist = 0 Then
                        vSlopeB = 0
                    ElseIf dCellDist < dCutOff Then
                        If tZ > dZo Then
                            vSlopeB = (dZo - tZ) / (dCellDist + dCellT)
                        Else
                            vSlopeB = (dZo - tZ) / (dCellDist - dCellT)
                        End If
                        If tZ > dZt Then
                            vSlopeT = (dZt - tZ) / (dCellDist + dCellT)
                        Else
                            vSlopeT = (dZt - tZ) / (dCellDist - dCellT)
                        End If
                        If i = 2 Then
                            vSlopeA = vSlopeB
                            outGrid(sGrid) = 1
                        Else
                            If vSlopeB > vSlopeA Then vSlopeA = vSlopeB
                            If vSlopeT >= vSlopeA Then
                                outGrid(sGrid) = 1
                            Else
                                outGrid(sGrid) = 0
                            End If
                        End If

                    End If

                Next
            Next

            ' Clears block row 0 when it is the row shared with another quadrant, so
            ' ETR_ViewshedRaster does not count it twice.
            If Not bTop Then
                For sXo = 0 To iWidth - 1
                    outGrid(sXo) = 0
                Next
            End If
            ' Clears block column 0 when it is the column shared with another quadrant.
            If Not bLeft Then
                For sYo = 0 To iHeight - 1
                    outGrid((sYo * iWidth)) = 0
                Next
            End If

            ''
            'End viewshed calcualations
            ''
            ETR_ViewshedSingle = True

        Catch exp As Exception
            ETR_ViewshedSingle = False
        End Try
    End Function


    ''' <summary>
    ''' Calculates an elevation offset from Earth curvature
    ''' </summary>
    ''' <param name="dDist">Distance between the observer and the object</param>
    ''' <param name="MetersPerUnit">Linear distance units</param>
    ''' <param name="dRefraction">Atmospheric refraction coefficient</param>
    ''' <param name="dRadio">1.0 to nothing Ratio to adjust the size of the Earth. Default radio = 1.0</param>
    ''' <returns>Double</returns>
    Public Function EarthCurv2(ByVal dDist As Double, ByVal MetersPerUnit As Double, Optional ByVal dRefraction As Double = 0.0, Optional ByVal dRadio As Double = 1) As Double

        Try
            'Dist is in "units" per dDist parameter;
            Dim dKholl As Double 'Earth diameter in linear units

            'Calculate a revised Radius of Earth using dRadio adjustment coefficient.
            dKholl = 12740000.0 * MetersPerUnit
            dKholl = dKholl * dRadio 'using revised Earth radius
            ' Drop = (1 - k) * d^2 / D, with D = 12,740,000 * MetersPerUnit * dRadio. For d =
            ' 10,000, k = 0.15 and both factors 1, this is 0.85 * 1e8 / 12,740,000, about 6.67. A
            ' dRadio of 0 gives Infinity (NaN when dDist is also 0), since floating division does
            ' not throw.
            EarthCurv2 = (1 - dRefraction) * dDist * dDist / dKholl
        Catch exp As Exception
            ETR_WriteLogEntry(exp.Message, "EarthCurv2", False)
            EarthCurv2 = 0
        End Try
    End Function
End Module
End Namespace
