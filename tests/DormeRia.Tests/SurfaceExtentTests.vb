''' <summary>
''' Jobs etRasterClipEnv, etRasterClipPG, etRasterErase, etResampleRaster,
''' etCreateConstantRaster, etCreateRandomRaster and etChangeNoData (DormeRia.gCommon) behind the
''' licence gate: the engines their entry functions call, with output rasters the test creates on
''' the grid the entry function would give them.
''' </summary>
Public Class SurfaceExtentTests

    ''' <summary>
    ''' 4 x 4 cells of 10 m from (0, 0), cell (col, row) holding 4 row + col.
    ''' </summary>
    Private Shared Function Sixteen(ByVal dir As String) As clsRaster
        Return SurfaceData.Grid(dir, "in", SurfaceData.Make(4, 4, Function(r, c) 4 * r + c))
    End Function

    ''' <summary>
    ''' An output raster of rows x cols cells of size cellSize from (xMin, yMin), all nodata.
    ''' </summary>
    Private Shared Function OutAt(ByVal dir As String, ByVal rows As Integer, ByVal cols As Integer, ByVal xMin As Double, ByVal yMin As Double,
                                  ByVal cellSize As Double, Optional ByVal noData As Single = -9999,
                                  Optional ByVal dType As OSGeo.GDAL.DataType = OSGeo.GDAL.DataType.GDT_Float32) As clsRaster
        Dim path As String = TestData.WriteGeoTiff(IO.Path.Combine(dir, "out.tif"), SurfaceData.Make(rows, cols, Function(r, c) noData), xMin, yMin, cellSize, noData, dType)
        Return TestData.OpenRasterForUpdate(path)
    End Function

    <Fact>
    Public Sub ClipWithEnvelope_CopiesTheCellsInsideIt()
        Dim dir As String = TestData.NewTempDir()
        ' Envelope (10, 10)-(30, 30): columns 1-2 of rows 1-2.
        Dim outR As clsRaster = OutAt(dir, 2, 2, 10, 10, 10)

        Assert.True(VectorToRasterConverter.ETR_ClipRaster(Sixteen(dir), outR, Nothing))
        Assert.Equal(New Single(,) {{5, 6}, {9, 10}}, SurfaceData.Cells(outR))
    End Sub

    <Fact>
    Public Sub ClipWithPolygonsAndErase_LayerWithoutPolygons_ReturnFalse()
        Dim dir As String = TestData.NewTempDir()
        Dim lines As String = TestData.WriteLineShapefile(IO.Path.Combine(dir, "l.shp"), New List(Of Double(,)) From {New Double(,) {{0, 0}, {40, 40}}})
        Dim inR As clsRaster = Sixteen(dir)

        Assert.False(VectorToRasterConverter.ETR_ClipRasterPg(SurfaceData.Layer(lines), inR, OutAt(dir, 4, 4, 0, 0, 10), Nothing))
        Assert.False(VectorToRasterConverter.ETR_EraseRasterPg(SurfaceData.Layer(lines), inR, OutAt(TestData.NewTempDir(), 4, 4, 0, 0, 10), Nothing))
    End Sub

    <Fact>
    Public Sub ClipWithPolygonsAndErase_MaskRasterDriverIsHidden_OutputLeftAsCreated()
        ' The polygon mask goes to a temporary raster whose driver comes from a hidden string, so
        ' the engines end without writing (README).
        Dim dir As String = TestData.NewTempDir()
        Dim poly As String = TestData.WritePolygonShapefile(IO.Path.Combine(dir, "p.shp"), New List(Of Double(,)) From {New Double(,) {{0, 0}, {20, 0}, {20, 20}, {0, 20}}})
        Dim inR As clsRaster = Sixteen(dir)
        Dim clipR As clsRaster = OutAt(dir, 4, 4, 0, 0, 10)
        Dim eraseR As clsRaster = OutAt(TestData.NewTempDir(), 4, 4, 0, 0, 10)

        Assert.True(VectorToRasterConverter.ETR_ClipRasterPg(SurfaceData.Layer(poly), inR, clipR, Nothing))
        Assert.True(VectorToRasterConverter.ETR_EraseRasterPg(SurfaceData.Layer(poly), inR, eraseR, Nothing))
        Assert.Equal(SurfaceData.Make(4, 4, Function(r, c) -9999), SurfaceData.Cells(clipR))
        Assert.Equal(SurfaceData.Make(4, 4, Function(r, c) -9999), SurfaceData.Cells(eraseR))
    End Sub

    <Fact>
    Public Sub Resample_HalfTheCellSizeRepeatsEachCell()
        Dim dir As String = TestData.NewTempDir()
        Dim inR As clsRaster = SurfaceData.Grid(dir, "in", New Single(,) {{1, 2}, {3, 4}})
        Dim outR As clsRaster = OutAt(dir, 4, 4, 0, 0, 5)

        Assert.True(RasterResampler.ETR_ResampleRaster(inR, outR, ResourceStrings.GetString(2638), Nothing))
        Assert.Equal(SurfaceData.Make(4, 4, Function(r, c) 1 + (c \ 2) + 2 * (r \ 2)), SurfaceData.Cells(outR))
        ' 4 m cells from (1, -1) over 40 m: the last column (centre x 39) and the last row (centre
        ' y 1) lie inside the input and are filled from its last column and row.
        dir = TestData.NewTempDir()
        outR = OutAt(dir, 10, 10, 1, -1, 4)
        Assert.True(RasterResampler.ETR_ResampleRaster(Sixteen(dir), outR, ResourceStrings.GetString(2638), Nothing))
        Dim o As Single(,) = SurfaceData.Cells(outR)
        Assert.Equal(New Single() {3, 3, 7, 7, 7, 11, 11, 15, 15, 15}, Enumerable.Range(0, 10).Select(Function(r) o(r, 9)).ToArray())
        Assert.Equal(New Single() {12, 12, 13, 13, 13, 14, 14, 15, 15, 15}, Enumerable.Range(0, 10).Select(Function(c) o(9, c)).ToArray())
    End Sub

    <Fact>
    Public Sub Resample_NoOverlap_ReturnsFalse()
        Dim dir As String = TestData.NewTempDir()
        Assert.False(RasterResampler.ETR_ResampleRaster(Sixteen(dir), OutAt(dir, 2, 2, 100, 100, 10), ResourceStrings.GetString(2638), Nothing))
    End Sub

    <Fact>
    Public Sub CreateConstantRaster_EveryCellHoldsTheValue()
        Dim outR As clsRaster = OutAt(TestData.NewTempDir(), 3, 4, 0, 0, 10)

        Assert.True(outR.FillAllCells(7.5F, Nothing))
        Assert.Equal(SurfaceData.Make(3, 4, Function(r, c) 7.5F), SurfaceData.Cells(outR))
    End Sub

    <Fact>
    Public Sub CreateRandomRaster_WholeNumbersWithinTheRange()
        ' Range 1..3 gives the entry function's Int16 output.
        Dim outR As clsRaster = OutAt(TestData.NewTempDir(), 10, 10, 0, 0, 10, -32768, OSGeo.GDAL.DataType.GDT_Int16)

        Assert.True(outR.FillRandom(1, 3, Nothing))
        Dim vals As Single() = TestData.Flatten(SurfaceData.Cells(outR))
        Assert.All(vals, Sub(v) Assert.Contains(v, New Single() {1, 2, 3}))
        Assert.True(vals.Distinct().Count() > 1)
    End Sub

    <Fact>
    Public Sub ChangeNoData_NoDataCellsTakeTheValue()
        ' The entry function hands on a copy of the input; the test writes that copy.
        Dim dir As String = TestData.NewTempDir()
        Dim copyR As clsRaster = TestData.OpenRasterForUpdate(TestData.WriteGeoTiff(IO.Path.Combine(dir, "c.tif"), New Single(,) {{1, -9999}, {3, 4}}, 0, 0, 10, -9999))

        Assert.True(RasterTools.ETR_ReplaceNoData(copyR, Nothing, 0, Nothing))
        Assert.Equal(New Single(,) {{1, 0}, {3, 4}}, SurfaceData.Cells(copyR))
    End Sub
End Class
