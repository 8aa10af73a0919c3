Namespace App.Rasters
Partial Module VectorToRasterConverter

    ''' <summary>
    ''' Simple density: every cell gets dCoef times the sum of z of the source cells whose centres
    ''' lie within dRadius of its centre, divided by the circle's area (pi * dRadius^2). Cells with
    ''' no source in reach get 0. The whole grid is written in one block.
    ''' </summary>
    Public Function ETR_DensityCore(ByVal cells() As clsXYZ, ByRef outRaster As DormeRia.clsRaster, ByVal dRadius As Double, _
                                    ByVal dCoef As Double, ByRef frmProg As DormeRia.frmRun) As Boolean
        Dim xSize As Integer = outRaster.sizeX
        Dim ySize As Integer = outRaster.sizeY
        Dim sums(0) As Single
        Dim offsets As New List(Of Integer())

        Try
            If dRadius <= 0 Then
                Call ETR_WriteLogEntry("The search radius must be above 0." & Utilities.logSubLine(), "<.>ETR_DensityCore", False)
                Return False
            End If
            If Not RasterUtilities.ETR_RedimSingle(sums, xSize, ySize) Then
                Call ETR_WriteLogEntry("The grid could not be held in memory." & Utilities.logSubLine(), "<.>ETR_DensityCore", False)
                Return False
            End If
            ' The offset table holds one octant; each entry is mirrored into all eight, and a
            ' mirror that lands on an offset already taken (on an axis or diagonal) is dropped.
            Dim rCells As Double = dRadius / outRaster.cellSize
            Dim n As Integer = CInt(Math.Floor(rCells))
            Dim taken As New HashSet(Of Integer)
            offsets.Add(New Integer() {0, 0})
            For Each d As DormeRia.clsDist In RasterUtilities.ETR_Distance(n)
                If d.distance <= rCells Then
                    Dim a As Integer = d.FirstIndex
                    Dim b As Integer = d.SecondIndex
                    For Each xy As Integer() In New Integer()() {New Integer() {a, b}, New Integer() {-a, b}, New Integer() {a, -b}, New Integer() {-a, -b}, _
                                                                New Integer() {b, a}, New Integer() {-b, a}, New Integer() {b, -a}, New Integer() {-b, -a}}
                        If taken.Add((xy(0) + n) * (2 * n + 1) + xy(1) + n) Then offsets.Add(xy)
                    Next
                End If
            Next
            Dim fScale As Single = CSng(dCoef / (Math.PI * dRadius * dRadius))
            For i As Integer = 0 To cells.Length - 1
                If Not frmProg Is Nothing Then
                    frmProg.updateProgress("", CStr(i * 100 \ cells.Length) & "%", i * 100 \ cells.Length)
                End If
                For Each xy As Integer() In offsets
                    Dim px As Integer = cells(i).x + xy(0)
                    Dim py As Integer = cells(i).y + xy(1)
                    If px >= 0 And px < xSize And py >= 0 And py < ySize Then
                        sums(px + py * xSize) += cells(i).z * fScale
                    End If
                Next
            Next
            Return outRaster.WriteFloatBlock(sums)
        Catch ex As Exception
            Call ETR_WriteLogEntry(ex.Message & Utilities.logSubLine(), "<.>ETR_DensityCore", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A 2.5D copy of geom whose vertices take z from zGrid, the whole first band of inRaster
    ''' (sizeX * sizeY values, row by row). A vertex off the raster gets the band's nodata.
    ''' </summary>
    Public Function ETR_DrapeGeometry(ByVal geom As OSGeo.OGR.Geometry, ByRef inRaster As DormeRia.clsRaster, ByRef zGrid() As Single) As OSGeo.OGR.Geometry
        Return ETR_DrapeCopy(geom, inRaster, zGrid)
    End Function

    ''' <summary>
    ''' As ETR_DrapeGeometry, reading each vertex's cell from the raster file. Nothing on an error.
    ''' </summary>
    Public Function ETR_DrapeGeometryFromFile(ByVal geom As OSGeo.OGR.Geometry, ByRef inRaster As DormeRia.clsRaster) As OSGeo.OGR.Geometry
        Try
            Return ETR_DrapeCopy(geom, inRaster, Nothing)
        Catch ex As Exception
            Call ETR_WriteLogEntry(ex.Message & Utilities.logSubLine(), "<.>ETR_DrapeGeometryFromFile", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the draped copy part by part. A ring of a polygon (GDAL reports its type as a line
    ''' string; its name is LINEARRING) is copied as a linear ring. zGrid Nothing: values are read
    ''' from the file.
    ''' </summary>
    Private Function ETR_DrapeCopy(ByVal geom As OSGeo.OGR.Geometry, ByRef inRaster As DormeRia.clsRaster, ByRef zGrid() As Single) As OSGeo.OGR.Geometry
        Dim iFlat As Integer = CInt(geom.GetGeometryType()) And &H7FFFFFFF
        Dim newGeom As OSGeo.OGR.Geometry
        Dim iCol, iRow As Integer
        Dim cellVal(0) As Single
        Dim xyz(2) As Double

        If geom.GetGeometryName() = "LINEARRING" Then
            newGeom = New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbLinearRing)
        Else
            newGeom = New OSGeo.OGR.Geometry(CType(iFlat Or &H80000000, OSGeo.OGR.wkbGeometryType))
        End If
        If geom.GetGeometryCount() > 0 Then
            For i As Integer = 0 To geom.GetGeometryCount() - 1
                newGeom.AddGeometry(ETR_DrapeCopy(geom.GetGeometryRef(i), inRaster, zGrid))
            Next
            Return newGeom
        End If
        For i As Integer = 0 To geom.GetPointCount() - 1
            geom.GetPoint(i, xyz)
            Dim z As Double = inRaster.bandList(0).noDataValue
            If GeometryRasterizer.ETR_CoordToCell(xyz(0), xyz(1), inRaster.xMin, inRaster.yMax, inRaster.cellSize, inRaster.sizeX, inRaster.sizeY, iCol, iRow) Then
                If zGrid Is Nothing Then
                    If inRaster.readBlock(iCol, iRow, 1, 1, cellVal) Then z = cellVal(0)
                Else
                    z = zGrid(iCol + iRow * inRaster.sizeX)
                End If
            End If
            newGeom.AddPoint(xyz(0), xyz(1), z)
        Next
        Return newGeom
    End Function

End Module
End Namespace
