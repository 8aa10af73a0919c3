Namespace App.Rasters
''' <summary>
''' Straight-line (Euclidean) distance, direction and allocation from source cells. Every cell
''' of the grid is tied to its nearest source cell, measured between cell centres; the sources are
''' the cells of the layer's points, lines (thin burn) or polygons.
''' </summary>
Module DistanceTools

    ''' <summary>
    ''' Fills outRaster with the distance in map units from each cell to the nearest source cell;
    ''' source cells get 0. False (and nothing written) when the layer gives no source cells.
    ''' </summary>
    Public Function ETR_EucledianDistance(ByRef inLayer As DormeRia.clsLayer, ByRef outRaster As DormeRia.clsRaster, ByRef frmProg As DormeRia.frmRun) As Boolean
        Return ETR_EucledianOutput(inLayer, outRaster, 0, frmProg)
    End Function

    ''' <summary>
    ''' Fills outRaster with the direction from each cell to its nearest source cell, in degrees
    ''' clockwise from north (east 90, south 180, west 270, north 360); source cells get 0.
    ''' </summary>
    Public Function ETR_EucledianDirection(ByRef inLayer As DormeRia.clsLayer, ByRef outRaster As DormeRia.clsRaster, ByRef frmProg As DormeRia.frmRun) As Boolean
        Return ETR_EucledianOutput(inLayer, outRaster, 1, frmProg)
    End Function

    ''' <summary>
    ''' Fills outRaster with the value (the layer's value field) of each cell's nearest source.
    ''' </summary>
    Public Function ETR_EucledianAllocation(ByRef inLayer As DormeRia.clsLayer, ByRef outRaster As DormeRia.clsRaster, ByRef frmProg As DormeRia.frmRun) As Boolean
        Return ETR_EucledianOutput(inLayer, outRaster, 2, frmProg)
    End Function

    ''' <summary>
    ''' Fills distRaster with the distance to the nearest of the cells and allocRaster with that
    ''' cell's z. Both rasters share one grid.
    ''' </summary>
    Public Function ETR_EuclideanAllocation(ByRef cells() As clsXYZ, ByRef distRaster As DormeRia.clsRaster, ByRef allocRaster As DormeRia.clsRaster, _
                                            ByRef frmProg As DormeRia.frmRun) As Boolean
        Try
            Dim nearest() As Integer = ETR_NearestSource(cells, distRaster.sizeX, distRaster.sizeY, frmProg)
            If nearest Is Nothing Then Return False
            If Not ETR_WriteNearest(cells, nearest, distRaster, 0) Then Return False
            Return ETR_WriteNearest(cells, nearest, allocRaster, 2)
        Catch ex As Exception
            ETR_WriteLogEntry(ex.Message & ETR_GetErrorMsgLoc(), "<.>ETR_EuclideanAllocation", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Source cells from the layer, then one of the three outputs (0 distance, 1 direction, 2
    ''' allocation) into outRaster.
    ''' </summary>
    Private Function ETR_EucledianOutput(ByRef inLayer As DormeRia.clsLayer, ByRef outRaster As DormeRia.clsRaster, ByVal iKind As Integer, _
                                         ByRef frmProg As DormeRia.frmRun) As Boolean
        Dim cells() As clsXYZ = Nothing
        Dim eType As OSGeo.OGR.wkbGeometryType = inLayer.geometryType

        Try
            If eType = OSGeo.OGR.wkbGeometryType.wkbPoint Or eType = OSGeo.OGR.wkbGeometryType.wkbPoint25D Or _
               eType = OSGeo.OGR.wkbGeometryType.wkbMultiPoint Or eType = OSGeo.OGR.wkbGeometryType.wkbMultiPoint25D Then
                cells = GeometryRasterizer.ETR_PointsToCells(inLayer.hLayer, outRaster, inLayer.valueField, frmProg)
            ElseIf eType = OSGeo.OGR.wkbGeometryType.wkbLineString Or eType = OSGeo.OGR.wkbGeometryType.wkbLineString25D Then
                cells = GeometryRasterizer.ETR_PolylinesToCells(inLayer.hLayer, outRaster, inLayer.valueField, False, frmProg)
            ElseIf eType = OSGeo.OGR.wkbGeometryType.wkbPolygon Or eType = OSGeo.OGR.wkbGeometryType.wkbPolygon25D Then
                Dim polyCells As New List(Of clsXYZ)
                For Each poly As DormeRia.clsPolyRange In GeometryRasterizer.ETR_PolygonsToRanges(inLayer.hLayer, outRaster, inLayer.valueField, frmProg)
                    For Each rng As DormeRia.clsRange In poly.lineRanges
                        For x As Integer = rng.x1 To rng.x2
                            polyCells.Add(New clsXYZ(x, rng.y, poly.rangeValue))
                        Next
                    Next
                Next
                cells = polyCells.ToArray()
            End If
            If cells Is Nothing OrElse cells.Length = 0 Then
                ETR_WriteLogEntry("No source cells in the input layer." & ETR_GetErrorMsgLoc(), "<.>DistanceTools", False)
                Return False
            End If
            Dim nearest() As Integer = ETR_NearestSource(cells, outRaster.sizeX, outRaster.sizeY, frmProg)
            If nearest Is Nothing Then Return False
            Return ETR_WriteNearest(cells, nearest, outRaster, iKind)
        Catch ex As Exception
            ETR_WriteLogEntry(ex.Message & ETR_GetErrorMsgLoc(), "<.>DistanceTools", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For each cell of an sx by sy grid, the index in cells of the nearest source (-1 where there
    ''' is none). Sources mark their own cells (a later source in one cell wins), then rounds of a
    ''' forward and a backward sweep hand each cell's nearest source on to its neighbours until a
    ''' round changes nothing. Nothing when there are no cells or the grid cannot be held.
    ''' </summary>
    Private Function ETR_NearestSource(ByRef cells() As clsXYZ, ByVal sx As Integer, ByVal sy As Integer, ByRef frmProg As DormeRia.frmRun) As Integer()
        If cells Is Nothing OrElse cells.Length = 0 Then Return Nothing
        Dim nearest(sx * sy - 1) As Integer
        Dim d2(sx * sy - 1) As Double
        Dim bChange As Boolean
        Dim pos As Integer = 0
        ' Forward sweep takes from the left and the row above, backward from the right and below.
        Dim fx() As Integer = {-1, -1, 0, 1}
        Dim fy() As Integer = {0, -1, -1, -1}

        For i As Integer = 0 To nearest.Length - 1
            nearest(i) = -1
        Next
        For i As Integer = 0 To cells.Length - 1
            nearest(cells(i).x + cells(i).y * sx) = i
        Next
        If Not frmProg Is Nothing Then frmProg.initStep("Process", "", 0, 10, 1)
        Do
            bChange = False
            For pass As Integer = 0 To 1
                pos += 1
                If Not frmProg Is Nothing Then frmProg.updateProgress("Process", "Processing", pos Mod 10 + 1)
                Dim sgn As Integer = If(pass = 0, 1, -1)
                For yy As Integer = 0 To sy - 1
                    Dim y As Integer = If(pass = 0, yy, sy - 1 - yy)
                    For xx As Integer = 0 To sx - 1
                        Dim x As Integer = If(pass = 0, xx, sx - 1 - xx)
                        Dim index As Integer = x + y * sx
                        For k As Integer = 0 To 3
                            Dim px As Integer = x + sgn * fx(k)
                            Dim py As Integer = y + sgn * fy(k)
                            If px >= 0 And px < sx And py >= 0 And py < sy Then
                                Dim s As Integer = nearest(px + py * sx)
                                If s >= 0 And s <> nearest(index) Then
                                    Dim ddx As Double = x - cells(s).x
                                    Dim ddy As Double = y - cells(s).y
                                    Dim dd As Double = ddx * ddx + ddy * ddy
                                    If nearest(index) < 0 OrElse dd < d2(index) Then
                                        nearest(index) = s
                                        d2(index) = dd
                                        bChange = True
                                    End If
                                End If
                            End If
                        Next
                    Next
                Next
            Next
        Loop While bChange
        Return nearest
    End Function

    ''' <summary>
    ''' Writes one output of the nearest-source grid into band 1 of outRaster: 0 distance in map
    ''' units, 1 direction in degrees, 2 the source's z. Cells with no source get nodata.
    ''' </summary>
    Private Function ETR_WriteNearest(ByRef cells() As clsXYZ, ByRef nearest() As Integer, ByRef outRaster As DormeRia.clsRaster, ByVal iKind As Integer) As Boolean
        Dim sx As Integer = outRaster.sizeX
        Dim sy As Integer = outRaster.sizeY
        Dim dCell As Double = outRaster.cellSize
        Dim fNoData As Single = CSng(outRaster.bandList(0).noDataValue)
        Dim outData(sx * sy - 1) As Single

        For y As Integer = 0 To sy - 1
            For x As Integer = 0 To sx - 1
                Dim s As Integer = nearest(x + y * sx)
                Dim v As Single = fNoData
                If s >= 0 Then
                    Dim ddx As Double = cells(s).x - x
                    Dim ddy As Double = y - cells(s).y
                    Select Case iKind
                        Case 0
                            v = CSng(Math.Sqrt(ddx * ddx + ddy * ddy) * dCell)
                        Case 1
                            If ddx = 0 And ddy = 0 Then
                                v = 0
                            Else
                                ' Rows grow southward, so ddy is the step north.
                                Dim dAngle As Double = Math.Atan2(ddx, ddy) * 180.0 / Math.PI
                                If dAngle <= 0 Then dAngle += 360.0
                                v = CSng(dAngle)
                            End If
                        Case Else
                            v = cells(s).z
                    End Select
                End If
                outData(x + y * sx) = v
            Next
        Next
        Return outRaster.writeBlock(0, 0, sx, sy, outData)
    End Function

End Module
End Namespace
