''' <summary>
''' Jobs etPointStats, etZonalStats, etRasterVolume and etRasterCutFill (DormeRia.gCommon) behind
''' the licence gate, on the 3 x 3 grid 1..9 (row 0 = 1, 2, 3) of 10 m cells from (0, 0).
''' </summary>
Public Class SurfaceStatsTests

    Private Shared ReadOnly Nine As Single(,) = {{1, 2, 3}, {4, 5, 6}, {7, 8, 9}}

    ''' <summary>
    ''' Runs an engine that adds statistics fields to a layer the test wrote and returns the field
    ''' values of its first feature.
    ''' </summary>
    Private Shared Function Stats(ByVal path As String, ByVal engine As Func(Of clsRaster, clsLayer, Boolean)) As Double()
        Dim lyr As clsLayer = SurfaceData.Layer(path)
        Assert.True(engine(SurfaceData.Grid(IO.Path.GetDirectoryName(path), "in", Nine), lyr))
        lyr.finalise()
        Return SurfaceData.Features(path)(0).Item2
    End Function

    ''' <summary>
    ''' The values of the named fields of the layer file (a missing name fails the test).
    ''' </summary>
    Private Shared Function Named(ByVal path As String, ByVal values As Double(), ParamArray names() As String) As Double()
        Dim ds As OSGeo.OGR.DataSource = OSGeo.OGR.Ogr.Open(path, 0)
        Try
            Dim defn As OSGeo.OGR.FeatureDefn = ds.GetLayerByIndex(0).GetLayerDefn()
            Return names.Select(Function(n) values(defn.GetFieldIndex(n))).ToArray()
        Finally
            ds.Dispose()
        End Try
    End Function

    <Fact>
    Public Sub PointStatistics_SquareKernelAroundTheMiddleCell()
        Dim pts As String = TestData.WritePointShapefile(IO.Path.Combine(TestData.NewTempDir(), "p.shp"), New Double(,) {{15, 15}}, "ID:I", New Double(,) {{1}})

        Dim v As Double() = Stats(pts, Function(r, l) RasterTools2.ETR_PointStatistics(r, l, "square", 3, "P_", Nothing))
        Assert.Equal(New Double() {5, 9, 45, 1, 9, 8, 5, 5}, Named(pts, v, "P_SITE", "P_COUNT", "P_SUM", "P_MIN", "P_MAX", "P_RANGE", "P_MEAN", "P_MEDIAN"))
    End Sub

    <Fact>
    Public Sub ZonalStatistics_PolygonOverTheTwoWestColumns()
        Dim poly As String = TestData.WritePolygonShapefile(IO.Path.Combine(TestData.NewTempDir(), "z.shp"), New List(Of Double(,)) From {New Double(,) {{0, 0}, {20, 0}, {20, 30}, {0, 30}}}, "ID:I", New Double(,) {{1}})

        ' Cells 1, 2, 4, 5, 7, 8: count 6, sum 27, min 1, max 8, range 7, mean 4.5, median 4.5.
        Dim v As Double() = Stats(poly, Function(r, l) RasterTools2.ETR_ZonalStatistics(r, l, "Z_", Nothing))
        Assert.Equal(New Double() {6, 27, 1, 8, 7, 4.5, 4.5}, Named(poly, v, "Z_COUNT", "Z_SUM", "Z_MIN", "Z_MAX", "Z_RANGE", "Z_MEAN", "Z_MEDIAN"))
    End Sub

    <Fact>
    Public Sub CutFillTable_AreaAndVolumePerZone()
        ' The table that ends etRasterVolume and etRasterCutFill, from a zone raster and the
        ' surface-minus-level differences: zone 1 (two cells, differences -2 and -1) and zone 2
        ' (one cell, +3) on 10 m cells.
        Dim dir As String = TestData.NewTempDir()
        Dim zones As clsRaster = SurfaceData.Grid(dir, "z", New Single(,) {{1, 1}, {2, -32768}}, 10, -32768, OSGeo.GDAL.DataType.GDT_Int16)
        zones.UpdateStatistics()
        Dim diff As clsRaster = SurfaceData.Grid(dir, "d", New Single(,) {{-2, -1}, {3, 0}})

        Assert.True(RasterTools2.ETR_CreateCutFillVat(zones, diff, Nothing))
        zones.dataset.Dispose()

        ' Columns VALUE, COUNT, AREA (cells x cell area), VOLUME (sum of differences x cell area),
        ' CUTFILL (a volume above 0 is cut).
        Dim rat = XDocument.Load(IO.Path.Combine(dir, "z.tif.aux.xml")).Descendants("GDALRasterAttributeTable").Single()
        Assert.Equal(New String() {"VALUE", "COUNT", "AREA", "VOLUME", "CUTFILL"}, rat.Elements("FieldDefn").Select(Function(f) f.Element("Name").Value).ToArray())
        Dim rows = rat.Elements("Row").Select(Function(r) String.Join(" ", r.Elements("F").Select(Function(f) f.Value))).ToArray()
        Assert.Equal(New String() {"1 2 200 -300 FILL", "2 1 100 300 CUT"}, rows.Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub VolumeAndCutFill_StopWhereTheTempRasterDriverIsHidden()
        ' Both build their difference and zone rasters as temporary .img files, whose driver comes
        ' from a hidden string (README).
        Dim dir As String = TestData.NewTempDir()
        Dim inR As clsRaster = SurfaceData.Grid(dir, "in", Nine)
        Dim poly As String = TestData.WritePolygonShapefile(IO.Path.Combine(dir, "z.shp"), New List(Of Double(,)) From {New Double(,) {{0, 0}, {30, 0}, {30, 30}, {0, 30}}}, "LEVEL:R", New Double(,) {{5}})

        Assert.False(RasterTools2.ETR_RasterVolume(inR, Nothing, IO.Path.Combine(dir, "v.tif"), Nothing, "BOTH", 5, Nothing))
        Assert.False(RasterTools2.ETR_CutFillRasterPg(SurfaceData.Layer(poly, "LEVEL"), inR, Nothing, IO.Path.Combine(dir, "cf.tif"), "LEVEL", Nothing))
        Assert.False(IO.File.Exists(IO.Path.Combine(dir, "v.tif")))
    End Sub
End Class
