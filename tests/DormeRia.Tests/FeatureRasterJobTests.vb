
''' <summary>
''' One test per job that turns features into a raster. Each starts behind the licence gate: the
''' layer is opened as the entry function opens it, the output raster has the grid the entry
''' function gives it (written here as a GeoTIFF, since clsRaster picks its driver through hidden
''' strings), and the engine the entry function calls is run on them. Cells are 10 units.
''' </summary>
Public Class FeatureRasterJobTests
    Inherits FeatureRasterTestBase

    ''' <summary>
    ''' Runs engine on two sources at opposite corners, (0, 0) and (30, 30), and the 3 x 3 Float32 grid
    ''' made for them; returns the cells.
    ''' </summary>
    Private Function OnCornerSources(ByVal engine As Func(Of clsLayer, clsRaster, Boolean)) As Single()
        Dim layer As New clsLayer(TestData.WritePointShapefile(InDir("p.shp"), {{0, 0}, {30, 30}}), String.Empty, String.Empty)
        Dim outR As clsRaster = FRGrid.ForLayer(layer, InDir("out.tif"), DataType.GDT_Float32, NoF)
        Assert.True(engine(layer, outR))
        Return FRGrid.Cells(outR)
    End Function

    ' etAsciiFeaturesToRaster (giFeaturesToRaster): a polygon's value is burnt into every cell whose
    ' centre it covers; the notch of the U stays nodata.
    <Fact>
    Public Sub FeaturesToRaster_BurnsPolygonValueIntoCoveredCells()
        Dim u As Double(,) = {{0, 0}, {30, 0}, {30, 30}, {20, 30}, {20, 10}, {10, 10}, {10, 30}, {0, 30}}
        Dim layer As New clsLayer(TestData.WritePolygonShapefile(InDir("u.shp"), {u}, "val:R", {{7}}), "val", String.Empty)
        Dim outR As clsRaster = FRGrid.ForLayer(layer, InDir("out.tif"), DataType.GDT_Float32, NoF)

        Assert.True(VectorToRasterConverter.ETR_FeaturesToRaster(layer, outR, False, Nothing))

        Assert.Equal({7, NoF, 7, 7, NoF, 7, 7, 7, 7}, FRGrid.Cells(outR))
    End Sub

    ' etContJSpline (giContoursToRaster): the contours are burnt thick, allocated to their nearest
    ' cells, and the seeds halfway between two contours get the mean of their values. The later
    ' stages need temporary rasters whose driver is hidden, so the test runs the first stages.
    <Fact>
    Public Sub ContoursToRaster_SeedsHalfwayCellsWithTheMeanOfTwoContours()
        Dim lines As New List(Of Double(,)) From {New Double(,) {{0, 0}, {0, 30}}, New Double(,) {{60, 0}, {60, 30}}}
        Dim layer As New clsLayer(TestData.WriteLineShapefile(InDir("cont.shp"), lines, "z:R", {{10}, {20}}), "z", String.Empty)
        Dim outR As clsRaster = FRGrid.ForLayer(layer, InDir("out.tif"), DataType.GDT_Float32, NoF)
        Dim cells() As clsXYZ = GeometryRasterizer.ETR_PolylinesToCells(layer.hLayer, outR, "z", True, Nothing)
        Assert.True(outR.RasterizePoints(cells, False, False, Nothing))
        Dim dist As clsRaster = FRGrid.Like(outR, InDir("dist.tif"), DataType.GDT_Float32, Single.MinValue)
        Dim alloc As clsRaster = FRGrid.Like(outR, InDir("alloc.tif"), DataType.GDT_Float32, Single.MinValue)
        Dim dirR As clsRaster = FRGrid.Like(outR, InDir("dir.tif"), DataType.GDT_Int16, Int16.MinValue)

        Assert.True(DistanceTools.ETR_EuclideanAllocation(cells, dist, alloc, Nothing))
        Assert.True(dirR.ReplaceMatchingCells(outR, 0))
        Dim seeds() As clsXYZ = GeometryRasterizer.ETR_IMC(alloc, dirR, Nothing)

        Assert.Equal({10.0F, 10.0F, 10.0F, 20.0F, 20.0F, 20.0F}, FRGrid.Cells(alloc).Take(6))
        Assert.Equal(20.0F, FRGrid.Cells(dist)(2))
        Assert.Equal(6, seeds.Length)
        Assert.All(seeds, Sub(c)
                              Assert.Equal(15.0F, c.z)
                              Assert.Contains(c.x, {2, 3})
                          End Sub)
    End Sub

    ' etPoint2Density (giDensityRaster): each cell sums the values within the radius over the
    ' circle's area.
    <Fact>
    Public Sub DensityRaster_SpreadsValueOverCellsWithinRadius()
        Dim layer As New clsLayer(TestData.WritePointShapefile(InDir("pop.shp"), {{0, 0}, {40, 40}}, "pop:R", {{2}, {0}}), "pop", String.Empty)
        Dim outR As clsRaster = FRGrid.ForLayer(layer, InDir("out.tif"), DataType.GDT_Float32, NoF)

        Assert.True(VectorToRasterConverter.ETR_DensityRaster(layer, outR, 10, 1, Nothing))

        Dim v() As Single = FRGrid.Cells(outR)
        Dim d As Double = 2 / (Math.PI * 100)
        Assert.Equal(d, v(12), 5)   ' the point's own cell (0, 3)
        Assert.Equal(d, v(13), 5)
        Assert.Equal(d, v(8), 5)
        Assert.Equal(0.0F, v(9))    ' diagonal, 1.41 cells away
    End Sub

    ' etPoint2IDW (giIDW): the value pass and the weight pass divide to the inverse-distance mean;
    ' a source cell keeps its value. The division needs a temporary raster (hidden driver), so the
    ' two passes run on rasters made here.
    <Fact>
    Public Sub IDW_ValueAndWeightPassesGiveInverseDistanceMean()
        Dim layer As New clsLayer(TestData.WritePointShapefile(InDir("z.shp"), {{0, 0}, {30, 10}}, "z:R", {{10}, {40}}), "z", String.Empty)
        Dim outR As clsRaster = FRGrid.ForLayer(layer, InDir("out.tif"), DataType.GDT_Float32, NoF)
        Dim weights As clsRaster = FRGrid.Like(outR, InDir("weights.tif"), DataType.GDT_Float32, Single.MinValue)
        Dim cells() As clsXYZ = GeometryRasterizer.ETR_PointsToCells(layer.hLayer, outR, "z", Nothing)

        Assert.True(VectorToRasterConverter.ETR_IDWCore(cells, outR, 2, 12, False, 0, Nothing))
        Assert.True(VectorToRasterConverter.ETR_IDWCore(cells, weights, 2, 12, True, 0, Nothing))

        Dim v() As Single = FRGrid.Cells(outR)
        Dim w() As Single = FRGrid.Cells(weights)
        Assert.Equal({10.0F, 25.0F, 40.0F}, {v(0) / w(0), v(1) / w(1), v(2) / w(2)})
    End Sub

    ' etEucDist (giEucledeanDistance): distance in map units to the nearest source cell.
    <Fact>
    Public Sub EucledianDistance_GivesDistanceToNearestSource()
        Dim v() As Single = OnCornerSources(Function(l, r) DistanceTools.ETR_EucledianDistance(l, r, Nothing))

        Assert.Equal(0.0F, v(6))           ' (0, 2): the source at (0, 0)
        Assert.Equal(10.0F, v(7))
        Assert.Equal(14.142, v(4), 3)      ' centre, diagonal to both
        Assert.Equal(20.0F, v(8))
    End Sub

    ' etEucDir (giEucledeanDirection): degrees clockwise from north towards the nearest source.
    <Fact>
    Public Sub EucledianDirection_PointsToNearestSource()
        Dim v() As Single = OnCornerSources(Function(l, r) DistanceTools.ETR_EucledianDirection(l, r, Nothing))

        Assert.Equal({0.0F, 270.0F, 360.0F, 90.0F, 180.0F}, {v(6), v(7), v(5), v(1), v(3)})
    End Sub

    ' etEucAlloc (giEucledeanAllocation): each cell takes the value of its nearest source; an
    ' integer field gives an Int32 raster.
    <Fact>
    Public Sub EucledianAllocation_GivesNearestSourceValue()
        Dim layer As New clsLayer(TestData.WritePointShapefile(InDir("id.shp"), {{0, 0}, {40, 10}}, "id:I", {{1}, {2}}), "id", String.Empty)
        Dim outR As clsRaster = FRGrid.ForLayer(layer, InDir("out.tif"), DataType.GDT_Int32, -2147483648.0#)

        Assert.True(DistanceTools.ETR_EucledianAllocation(layer, outR, Nothing))

        Assert.Equal({1.0F, 1.0F, 2.0F, 2.0F}, FRGrid.Cells(outR))
    End Sub

    ' etcostDist (giCostDistRaster): a step costs the mean of the two cells' costs times its length.
    <Fact>
    Public Sub CostDistRaster_AccumulatesMeanCostAlongSteps()
        Dim cost As clsRaster = FRGrid.Open(InDir("cost.tif"), {{2, 2, 2}, {2, 2, 2}, {2, 2, 2}}, 0, 0, -9999, DataType.GDT_Float32)
        Dim layer As New clsLayer(TestData.WritePointShapefile(InDir("s.shp"), {{5, 25}}), String.Empty, String.Empty)
        Dim outR As clsRaster = FRGrid.Like(cost, InDir("out.tif"), DataType.GDT_Float32, NoF)

        Assert.True(CostDistanceAlgorithms.ETR_CostDistanceRaster(layer, outR, cost, 1000, Nothing))

        Dim v() As Single = FRGrid.Cells(outR)
        Assert.Equal({0.0F, 20.0F, 40.0F}, v.Take(3))
        Assert.Equal(28.284, v(4), 3)
        Assert.Equal(56.569, v(8), 3)
    End Sub

    ' etCostAlloc (giCostAllocRaster): each cell takes the value of the source cheapest to reach.
    <Fact>
    Public Sub CostAllocRaster_GivesCheapestSourceValue()
        Dim cost As clsRaster = FRGrid.Open(InDir("cost.tif"), {{1, 1, 1}, {1, 1, 1}, {1, 1, 1}}, 0, 0, -9999, DataType.GDT_Float32)
        Dim layer As New clsLayer(TestData.WritePointShapefile(InDir("id.shp"), {{5, 25}, {25, 5}}, "id:I", {{1}, {2}}), "id", String.Empty)
        Dim outR As clsRaster = FRGrid.Like(cost, InDir("out.tif"), DataType.GDT_Int16, -32768)

        Assert.True(CostDistanceAlgorithms.ETR_CostAllocationRaster(layer, outR, cost, 1000, Nothing))

        Dim v() As Single = FRGrid.Cells(outR)
        Assert.Equal({1.0F, 1.0F, 1.0F, 2.0F, 2.0F, 2.0F}, {v(0), v(1), v(3), v(5), v(7), v(8)})

        ' Polygon sources: value 1 bottom left, 2 top right.
        Dim squares As New List(Of Double(,)) From {New Double(,) {{0, 0}, {0, 10}, {10, 10}, {10, 0}}, New Double(,) {{20, 20}, {20, 30}, {30, 30}, {30, 20}}}
        layer = New clsLayer(TestData.WritePolygonShapefile(InDir("pg.shp"), squares, "id:I", {{1}, {2}}), "id", String.Empty)
        outR = FRGrid.Like(cost, InDir("outpg.tif"), DataType.GDT_Int16, -32768)

        Assert.True(CostDistanceAlgorithms.ETR_CostAllocationRaster(layer, outR, cost, 1000, Nothing))

        v = FRGrid.Cells(outR)
        Assert.Equal({1.0F, 1.0F, 1.0F, 2.0F, 2.0F, 2.0F}, {v(6), v(3), v(7), v(2), v(1), v(5)})
    End Sub

    ' etCostDistSource (giCostDistSource): each source spreads at the cost of its weight field.
    <Fact>
    Public Sub CostDistSource_SpreadsEachSourceAtItsOwnCost()
        Dim layer As New clsLayer(TestData.WritePointShapefile(InDir("w.shp"), {{0, 0}, {30, 30}}, "w:R", {{2}, {1}}), "w", String.Empty)
        Dim outR As clsRaster = FRGrid.ForLayer(layer, InDir("out.tif"), DataType.GDT_Float32, NoF)

        Assert.True(CostDistanceAlgorithms.ETR_CostDistanceSource(layer, outR, 0, Nothing))

        Dim v() As Single = FRGrid.Cells(outR)
        Assert.Equal(20.0F, v(7))          ' one step east of the cost-2 source
        Assert.Equal(14.142, v(4), 3)      ' one diagonal from the cost-1 source
        Assert.Equal(10.0F, v(5))
    End Sub

    ' etCostAllocSource (giCostAllocSource): the value of the source that reaches a cell cheapest.
    <Fact>
    Public Sub CostAllocSource_GivesValueOfCheapestWeightedSource()
        Dim layer As New clsLayer(TestData.WritePointShapefile(InDir("iw.shp"), {{0, 0}, {30, 30}}, "id:I,w:R", {{1, 2}, {2, 1}}), "id", String.Empty)
        Dim outR As clsRaster = FRGrid.ForLayer(layer, InDir("out.tif"), DataType.GDT_Int32, -2147483648.0#)

        Assert.True(CostDistanceAlgorithms.ETR_CostAllocationSource(layer, outR, "w", 0, Nothing))

        Dim v() As Single = FRGrid.Cells(outR)
        Assert.Equal({1.0F, 1.0F, 2.0F, 2.0F}, {v(6), v(7), v(4), v(5)})
    End Sub

    ' etWeightedVoronoi (giWeightedVoronoi): distance times weight decides; the heavier source
    ' claims less.
    <Fact>
    Public Sub WeightedVoronoi_ShiftsBorderTowardHeavierSource()
        Dim layer As New clsLayer(TestData.WritePointShapefile(InDir("iw.shp"), {{0, 0}, {80, 10}}, "id:I,w:R", {{1, 1}, {2, 3}}), "id", String.Empty)
        Dim outR As clsRaster = FRGrid.ForLayer(layer, InDir("out.tif"), DataType.GDT_Int32, -2147483648.0#)

        Assert.True(VectorToRasterConverter.ETR_WeightedVoronoi(layer, outR, "w", 0, Nothing))

        ' The engine closes the dataset, so the file is read again.
        Assert.Equal({1.0F, 1.0F, 1.0F, 1.0F, 1.0F, 1.0F, 2.0F, 2.0F}, TestData.Flatten(TestData.ReadGeoTiff(InDir("out.tif"))))
    End Sub

    ' etAsciiFeaturesTo3DRaster (giFeaturesTo3DRaster): every vertex takes z from the surface cell
    ' under it, in the copy of the layer.
    <Fact>
    Public Sub FeaturesTo3DRaster_DrapesVerticesOnTheSurface()
        Dim surf As New clsRaster(TestData.WriteGeoTiff(InDir("surf.tif"), {{1, 2, 3}, {4, 5, 6}, {7, 8, 9}}, 0, 0, 10, -9999))
        Dim lines As New List(Of Double(,)) From {New Double(,) {{5, 25}, {25, 5}}}
        Dim layerIn As New clsLayer(TestData.WriteLineShapefile(InDir("l.shp"), lines), String.Empty, String.Empty)
        Dim layerOut As New clsLayer()
        Assert.True(layerOut.createFromLayer(InDir("l3d.shp"), layerIn))

        Assert.True(VectorToRasterConverter.ETR_FeaturesTo3DRaster(layerIn, surf, layerOut, 0, Nothing))

        layerOut.hLayer.ResetReading()
        Dim g As Geometry = layerOut.hLayer.GetNextFeature().GetGeometryRef()
        Dim p0(2), p1(2) As Double
        g.GetPoint(0, p0)
        g.GetPoint(1, p1)
        Assert.Equal({1.0, 9.0}, {p0(2), p1(2)})

        ' A polygon comes out a polygon whose ring holds the cells' values.
        Dim rings As New List(Of Double(,)) From {New Double(,) {{5, 25}, {25, 25}, {25, 5}}}
        layerIn = New clsLayer(TestData.WritePolygonShapefile(InDir("p.shp"), rings), String.Empty, String.Empty)
        layerOut = New clsLayer()
        Assert.True(layerOut.createFromLayer(InDir("p3d.shp"), layerIn))

        Assert.True(VectorToRasterConverter.ETR_FeaturesTo3DRaster(layerIn, surf, layerOut, 0, Nothing))

        layerOut.hLayer.ResetReading()
        g = layerOut.hLayer.GetNextFeature().GetGeometryRef().GetGeometryRef(0)
        Dim z As New List(Of Double)
        For i As Integer = 0 To g.GetPointCount() - 1
            g.GetPoint(i, p0)
            z.Add(p0(2))
        Next
        Assert.Equal({1.0, 3.0, 9.0, 1.0}, z)
    End Sub

End Class

''' <summary>
''' Temp folder and nodata value of the feature-to-raster tests.
''' </summary>
Public MustInherit Class FeatureRasterTestBase
    Protected Const NoF As Single = -3.4028234663852886E+38
    Protected ReadOnly dir As String = TestData.NewTempDir()

    Protected Function InDir(ByVal name As String) As String
        Return IO.Path.Combine(dir, name)
    End Function
End Class

''' <summary>
''' Output grids for the feature-to-raster tests: GeoTIFFs with 10-unit cells, opened for update.
''' </summary>
Friend Module FRGrid
    ''' <summary>
    ''' A nodata grid shaped as clsRaster.createFromLayer shapes it (no half-cell shift): lower left
    ''' at the layer's envelope, columns and rows rounded up.
    ''' </summary>
    Friend Function ForLayer(ByVal layer As clsLayer, ByVal sPath As String, ByVal dType As DataType, ByVal dNoData As Double) As clsRaster
        Dim env As New Envelope
        layer.hLayer.GetExtent(env, 1)
        Dim nRows As Integer = CInt(Math.Ceiling((env.MaxY - env.MinY) / 10))
        Dim nCols As Integer = CInt(Math.Ceiling((env.MaxX - env.MinX) / 10))
        Return Open(sPath, Filled(nRows, nCols, dNoData), env.MinX, env.MinY, dNoData, dType)
    End Function

    ''' <summary>
    ''' A nodata grid on the grid of r.
    ''' </summary>
    Friend Function [Like](ByVal r As clsRaster, ByVal sPath As String, ByVal dType As DataType, ByVal dNoData As Double) As clsRaster
        Return Open(sPath, Filled(r.sizeY, r.sizeX, dNoData), r.xMin, r.yMin, dNoData, dType)
    End Function

    Friend Function Open(ByVal sPath As String, ByVal cells As Single(,), ByVal xMin As Double, ByVal yMin As Double, ByVal dNoData As Double,
                         ByVal dType As DataType) As clsRaster
        Return TestData.OpenRasterForUpdate(TestData.WriteGeoTiff(sPath, cells, xMin, yMin, 10, dNoData, dType))
    End Function

    Private Function Filled(ByVal nRows As Integer, ByVal nCols As Integer, ByVal dValue As Double) As Single(,)
        Dim cells(nRows - 1, nCols - 1) As Single
        For r As Integer = 0 To nRows - 1
            For c As Integer = 0 To nCols - 1
                cells(r, c) = CSng(dValue)
            Next
        Next
        Return cells
    End Function

    Friend Function Cells(ByVal r As clsRaster) As Single()
        Dim data(r.sizeX * r.sizeY - 1) As Single
        r.readBlock(0, 0, r.sizeX, r.sizeY, data)
        Return data
    End Function
End Module
