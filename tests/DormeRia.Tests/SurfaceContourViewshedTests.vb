''' <summary>
''' Shared setup of the Surface* and Hydro* tests: small grids written to a temp folder, and
''' output rasters made by the test (clsRaster's create methods pick the driver through hidden
''' strings), opened for update as the entry functions hand them on.
''' </summary>
Friend Module SurfaceData

    ''' <summary>
    ''' Writes cells (row 0 = north) with lower-left (0, 0) and opens it as the entry functions do.
    ''' </summary>
    Friend Function Grid(ByVal dir As String, ByVal name As String, ByVal cells As Single(,), Optional ByVal cellSize As Double = 10,
                         Optional ByVal noData As Double = -9999, Optional ByVal dType As OSGeo.GDAL.DataType = OSGeo.GDAL.DataType.GDT_Float32) As clsRaster
        Return New clsRaster(TestData.WriteGeoTiff(IO.Path.Combine(dir, name & ".tif"), cells, 0, 0, cellSize, noData, dType))
    End Function

    ''' <summary>
    ''' An output raster on the grid of likeR (all cells = fill), open for update.
    ''' </summary>
    Friend Function OutGrid(ByVal dir As String, ByVal name As String, ByVal likeR As clsRaster, ByVal noData As Double,
                            Optional ByVal dType As OSGeo.GDAL.DataType = OSGeo.GDAL.DataType.GDT_Float32,
                            Optional ByVal fill As Single = 0) As clsRaster
        Dim cells(likeR.sizeY - 1, likeR.sizeX - 1) As Single
        For r As Integer = 0 To likeR.sizeY - 1
            For c As Integer = 0 To likeR.sizeX - 1
                cells(r, c) = fill
            Next
        Next
        Dim path As String = TestData.WriteGeoTiff(IO.Path.Combine(dir, name & ".tif"), cells, likeR.xMin, likeR.yMin, likeR.cellSize, noData, dType)
        Return TestData.OpenRasterForUpdate(path)
    End Function

    ''' <summary>
    ''' Band 1 of a raster as cells(row, col), read through its open dataset.
    ''' </summary>
    Friend Function Cells(ByVal r As clsRaster) As Single(,)
        Dim buf(r.sizeX * r.sizeY - 1) As Single
        Assert.True(r.readBlock(0, 0, r.sizeX, r.sizeY, buf))
        Return Make(r.sizeY, r.sizeX, Function(row, col) buf(col + row * r.sizeX))
    End Function

    ''' <summary>
    ''' cells(row, col) = f(row, col) on a rows x cols grid.
    ''' </summary>
    Friend Function Make(ByVal rows As Integer, ByVal cols As Integer, ByVal f As Func(Of Integer, Integer, Single)) As Single(,)
        Dim a(rows - 1, cols - 1) As Single
        For r As Integer = 0 To rows - 1
            For c As Integer = 0 To cols - 1
                a(r, c) = f(r, c)
            Next
        Next
        Return a
    End Function

    ''' <summary>
    ''' Opens a layer the test wrote, as the entry functions open their inputs and outputs.
    ''' </summary>
    Friend Function Layer(ByVal path As String, Optional ByVal valueField As String = "") As clsLayer
        Return New clsLayer(path, valueField, String.Empty)
    End Function

    ''' <summary>
    ''' Features of a layer file as (shape, field values); the shape lists the vertices "x y"
    ''' joined by "," and the parts of a collection joined by "|".
    ''' </summary>
    Friend Function Features(ByVal path As String) As List(Of Tuple(Of String, Double()))
        Dim list As New List(Of Tuple(Of String, Double()))
        Dim ds As OSGeo.OGR.DataSource = OSGeo.OGR.Ogr.Open(path, 0)
        Try
            Dim lyr As OSGeo.OGR.Layer = ds.GetLayerByIndex(0)
            Dim n As Integer = lyr.GetLayerDefn().GetFieldCount()
            lyr.ResetReading()
            Dim f As OSGeo.OGR.Feature = lyr.GetNextFeature()
            Do Until f Is Nothing
                Dim vals(n - 1) As Double
                For i As Integer = 0 To n - 1
                    vals(i) = f.GetFieldAsDouble(i)
                Next
                list.Add(Tuple.Create(Shape(f.GetGeometryRef()), vals))
                f.Dispose()
                f = lyr.GetNextFeature()
            Loop
        Finally
            ds.Dispose()
        End Try
        Return list
    End Function

    Private Function Shape(ByVal g As OSGeo.OGR.Geometry) As String
        If g.GetGeometryCount() > 0 Then
            Return String.Join("|", Enumerable.Range(0, g.GetGeometryCount()).Select(Function(i) Shape(g.GetGeometryRef(i))))
        End If
        Dim xyz(2) As Double
        Return String.Join(",", Enumerable.Range(0, g.GetPointCount()).Select(Function(i)
                                                                                   g.GetPoint(i, xyz)
                                                                                   Return xyz(0) & " " & xyz(1)
                                                                               End Function))
    End Function
End Module

''' <summary>
''' Jobs etRaster2Cont (giRasterToContours) and etViewShed (giViewshedRaster) behind the licence
''' gate: the engines they call, with the objects the entry functions build.
''' </summary>
Public Class SurfaceContourViewshedTests

    ''' <summary>
    ''' An empty GeoPackage layer with the fields HEIGHT (the first, index 0) and ID, as the caller
    ''' of the contour job provides it (a level is written as a collection of segments, which a
    ''' shapefile refuses).
    ''' </summary>
    Private Shared Function ContourLayer(ByVal dir As String) As String
        Dim path As String = IO.Path.Combine(dir, "cont.gpkg")
        OSGeo.OGR.Ogr.RegisterAll()
        Dim ds As OSGeo.OGR.DataSource = OSGeo.OGR.Ogr.GetDriverByName("GPKG").CreateDataSource(path, Nothing)
        Dim lyr As OSGeo.OGR.Layer = ds.CreateLayer("cont", Nothing, OSGeo.OGR.wkbGeometryType.wkbUnknown, Nothing)
        lyr.CreateField(New OSGeo.OGR.FieldDefn("HEIGHT", OSGeo.OGR.FieldType.OFTReal), 0)
        lyr.CreateField(New OSGeo.OGR.FieldDefn("ID", OSGeo.OGR.FieldType.OFTInteger), 0)
        ds.Dispose()
        Return path
    End Function

    <Fact>
    Public Sub Contours_PlaneGivesOneStraightLinePerLevel()
        Dim dir As String = TestData.NewTempDir()
        ' z = 10 * column on 10 m cells: cell centres 5, 15, 25, 35 hold 0, 10, 20, 30.
        Dim dem As clsRaster = SurfaceData.Grid(dir, "dem", SurfaceData.Make(3, 4, Function(r, c) 10 * c))
        Dim path As String = ContourLayer(dir)
        Dim lyr As clsLayer = SurfaceData.Layer(path)

        Assert.True(ContourGenerator.ETR_RasterToContours(dem, lyr, 5, 10, 0, False, Nothing))
        lyr.finalise()

        ' Levels 5, 15, 25 lie halfway between the centres, at x = 10, 20, 30, from the top row
        ' centre (y 25) to the bottom one (y 5).
        Dim feats = SurfaceData.Features(path)
        Assert.Equal(New Double() {5, 15, 25}, feats.Select(Function(f) f.Item2(0)).OrderBy(Function(v) v).ToArray())
        For Each f In feats
            Dim x As Integer = CInt(f.Item2(0) + 5)
            Assert.Equal(String.Format("{0} 25,{0} 15|{0} 15,{0} 5", x), f.Item1)
        Next

        ' 256 rows of 2048 columns are two whole blocks of 128 rows: the level in the second block
        ' is traced too.
        dem = SurfaceData.Grid(dir, "dem2", SurfaceData.Make(256, 2048, Function(r, c) r), 1)
        path = IO.Path.Combine(dir, "c2")
        IO.Directory.CreateDirectory(path)
        path = ContourLayer(path)
        lyr = SurfaceData.Layer(path)
        Assert.True(ContourGenerator.ETR_RasterToContours(dem, lyr, 64, 64, 0, False, Nothing))
        lyr.finalise()
        Assert.Equal(New Double() {64, 128, 192}, SurfaceData.Features(path).Select(Function(f) f.Item2(0)).OrderBy(Function(v) v).ToArray())
    End Sub

    <Fact>
    Public Sub Contours_SmoothingMovesTheInnerVerticesToTheMeanOfTheirNeighbours()
        Dim dir As String = TestData.NewTempDir()
        ' A peak of 10 in the middle of zeros: level 5 is the diamond (10 15), (15 20), (20 15),
        ' (15 10) around the centre (15 15), traced as one closed line.
        Dim dem As clsRaster = SurfaceData.Grid(dir, "dem", SurfaceData.Make(3, 3, Function(r, c) If(r = 1 And c = 1, 10, 0)))
        Dim path As String = ContourLayer(dir)
        Dim lyr As clsLayer = SurfaceData.Layer(path)

        Assert.True(ContourGenerator.ETR_RasterToContours(dem, lyr, 5, 100, 1, False, Nothing))
        lyr.finalise()

        ' With iSmooth 1 each inner vertex is the mean of itself and its two neighbours, 5 / 3
        ' from the centre; the line's end (its start again) stays 5 away.
        Dim pts = SurfaceData.Features(path).Single().Item1.Split("|"c, ","c).Distinct()
        Dim dist = pts.Select(Function(p) Math.Round(Math.Sqrt(p.Split(" "c).Sum(Function(v) (CDbl(v) - 15) ^ 2)), 4)).OrderBy(Function(d) d)
        Assert.Equal(New Double() {1.6667, 1.6667, 1.6667, 5}, dist.ToArray())
    End Sub

    <Fact>
    Public Sub Contours_NoLevelInRangeOrARefusedWrite_ReturnsFalse()
        Dim dir As String = TestData.NewTempDir()
        Dim dem As clsRaster = SurfaceData.Grid(dir, "dem", SurfaceData.Make(3, 4, Function(r, c) 10 * c))
        Dim lyr As clsLayer = SurfaceData.Layer(ContourLayer(dir))

        Assert.False(ContourGenerator.ETR_RasterToContours(dem, lyr, 5, 0, 0, False, Nothing))
        ' Interval 100 from base 50 has no level within 0..30.
        Assert.False(ContourGenerator.ETR_RasterToContours(dem, lyr, 50, 100, 0, False, Nothing))
        ' A point layer refuses a level's collection of segments.
        Dim shp As String = TestData.WritePointShapefile(IO.Path.Combine(dir, "cont.shp"), New Double(,) {}, "HEIGHT:R")
        Assert.False(ContourGenerator.ETR_RasterToContours(dem, SurfaceData.Layer(shp), 5, 10, 0, False, Nothing))
    End Sub

    <Fact>
    Public Sub Viewshed_WallHidesTheCellsBehindIt()
        Dim dir As String = TestData.NewTempDir()
        ' Flat ground at 0 with a wall of 50 in column 2; observer at ground level in column 0,
        ' row 2 (centre 5, 25).
        Dim dem As clsRaster = SurfaceData.Grid(dir, "dem", SurfaceData.Make(5, 5, Function(r, c) If(c = 2, 50, 0)))
        Dim pts As String = TestData.WritePointShapefile(IO.Path.Combine(dir, "obs.shp"), New Double(,) {{5, 25}}, "OFFSET:R", New Double(,) {{0}})
        Dim outR As clsRaster = SurfaceData.OutGrid(dir, "vis", dem, -9999)

        Assert.True(ViewshedTools.ETR_ViewshedRaster(SurfaceData.Layer(pts, "OFFSET"), dem, outR, 0, False, 0.15, 1, 0, Nothing))

        Dim vis As Single(,) = SurfaceData.Cells(outR)
        ' Along the observer's row: the observer's cell and the wall are seen, the two cells
        ' behind the wall are not.
        Assert.Equal(New Single() {1, 1, 0, 0}, New Single() {vis(2, 0), vis(2, 2), vis(2, 3), vis(2, 4)})

        ' Observer 2 m above the centre of a flat 7 x 7 grid: every cell is seen. A wall of 100 in
        ' the cell east of the observer hides the cells behind it.
        Dim obs As clsLayer = SurfaceData.Layer(TestData.WritePointShapefile(IO.Path.Combine(dir, "obs2.shp"), New Double(,) {{35, 35}}, "OFFSET:R", New Double(,) {{2}}), "OFFSET")
        dem = SurfaceData.Grid(dir, "flat", SurfaceData.Make(7, 7, Function(r, c) 0))
        outR = SurfaceData.OutGrid(dir, "visflat", dem, -9999)
        Assert.True(ViewshedTools.ETR_ViewshedRaster(obs, dem, outR, 0, False, 0.15, 1, 0, Nothing))
        Assert.Equal(SurfaceData.Make(7, 7, Function(r, c) 1), SurfaceData.Cells(outR))

        dem = SurfaceData.Grid(dir, "wall", SurfaceData.Make(7, 7, Function(r, c) If(r = 3 And c = 4, 100, 0)))
        outR = SurfaceData.OutGrid(dir, "viswall", dem, -9999)
        Assert.True(ViewshedTools.ETR_ViewshedRaster(obs, dem, outR, 0, False, 0.15, 1, 0, Nothing))
        vis = SurfaceData.Cells(outR)
        Assert.Equal(New Single() {1, 1, 0, 0}, New Single() {vis(3, 3), vis(3, 4), vis(3, 5), vis(3, 6)})
    End Sub

    <Fact>
    Public Sub Viewshed_LayerWithoutPoints_ReturnsFalse()
        Dim dir As String = TestData.NewTempDir()
        Dim dem As clsRaster = SurfaceData.Grid(dir, "dem", SurfaceData.Make(3, 3, Function(r, c) 0))
        Dim line As String = TestData.WriteLineShapefile(IO.Path.Combine(dir, "l.shp"), New List(Of Double(,)) From {New Double(,) {{5, 5}, {25, 25}}}, "OFFSET:R", New Double(,) {{0}})

        Assert.False(ViewshedTools.ETR_ViewshedRaster(SurfaceData.Layer(line, "OFFSET"), dem, SurfaceData.OutGrid(dir, "vis", dem, -9999), 0, False, 0.15, 1, 0, Nothing))
    End Sub
End Class
