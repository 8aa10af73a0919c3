
''' <summary>
''' Rules and error paths of the rasterising and distance engines the feature-to-raster jobs rest
''' on. Cells are 10 units.
''' </summary>
Public Class FeatureRasterRuleTests
    Inherits FeatureRasterTestBase

    Private Function Empty2x2() As clsRaster
        Return FRGrid.Open(InDir("out.tif"), {{NoF, NoF}, {NoF, NoF}}, 0, 0, NoF, DataType.GDT_Float32)
    End Function

    ' A thin burn steps diagonally from cell to cell; a thick burn takes every cell the line
    ' crosses, so nothing can pass between its cells.
    <Fact>
    Public Sub PolylinesToCells_ThickBurnLeavesNoDiagonalGap()
        Dim lines As New List(Of Double(,)) From {New Double(,) {{2, 3}, {28, 27}}}
        Dim layer As New clsLayer(TestData.WriteLineShapefile(InDir("l.shp"), lines), String.Empty, String.Empty)
        Dim grid As clsRaster = FRGrid.Open(InDir("g.tif"), New Single(2, 2) {}, 0, 0, NoF, DataType.GDT_Float32)

        Dim thin() As clsXYZ = GeometryRasterizer.ETR_PolylinesToCells(layer.hLayer, grid, String.Empty, False, Nothing)
        Dim thick() As clsXYZ = GeometryRasterizer.ETR_PolylinesToCells(layer.hLayer, grid, String.Empty, True, Nothing)

        Assert.Equal({"0,2", "1,1", "2,0"}, thin.Select(Function(c) c.x & "," & c.y))
        Assert.Equal({"0,2", "0,1", "1,1", "2,1", "2,0"}, thick.Select(Function(c) c.x & "," & c.y))
    End Sub

    ' A layer without features gives no cells: the burn and the distance tools refuse it and
    ' leave the raster as it was.
    <Fact>
    Public Sub EmptyLayer_IsRefusedWithoutWriting()
        Dim layer As New clsLayer(TestData.WritePointShapefile(InDir("e.shp"), New Double(-1, 1) {}, "val:R"), "val", String.Empty)
        Dim outR As clsRaster = Empty2x2()

        Assert.False(VectorToRasterConverter.ETR_FeaturesToRaster(layer, outR, False, Nothing))
        Assert.False(DistanceTools.ETR_EucledianDistance(layer, outR, Nothing))
        Assert.Equal({NoF, NoF, NoF, NoF}, FRGrid.Cells(outR))
    End Sub

    ' A value field the layer lacks gives no cells (Nothing) for points and lines and an empty
    ' list for polygons, so nothing is burnt.
    <Fact>
    Public Sub MissingValueField_GivesNoCells()
        Dim pts As New clsLayer(TestData.WritePointShapefile(InDir("p.shp"), {{5, 5}}, "val:R", {{1}}), "nope", String.Empty)
        Dim square As New List(Of Double(,)) From {New Double(,) {{0, 0}, {0, 20}, {20, 20}, {20, 0}}}
        Dim polys As New clsLayer(TestData.WritePolygonShapefile(InDir("q.shp"), square, "val:R", {{1}}), "nope", String.Empty)
        Dim outR As clsRaster = Empty2x2()

        Assert.Null(GeometryRasterizer.ETR_PointsToCells(pts.hLayer, outR, "nope", Nothing))
        Assert.Empty(GeometryRasterizer.ETR_PolygonsToRanges(polys.hLayer, outR, "nope", Nothing))
        Assert.False(VectorToRasterConverter.ETR_FeaturesToRaster(pts, outR, False, Nothing))
        Assert.Equal({NoF, NoF, NoF, NoF}, FRGrid.Cells(outR))
    End Sub

    ' Seeding the cost sweep: a source starts at distance 0 with its value as allocation, except
    ' on a cost-nodata cell, from which no step can be taken.
    <Fact>
    Public Sub CostDistanceSeeding_SkipsSourcesOnCostNodata()
        Dim dist() As Single = {NoF, NoF, NoF}
        Dim alloc() As Integer = {0, 0, 0}
        Dim cost() As Single = {1, -9999, 1}
        Dim cells() As clsXYZ = {New clsXYZ(0, 0, 4), New clsXYZ(1, 0, 5)}

        Assert.True(CostDistanceAlgorithms.ETR_CostDistance(cells, dist, alloc, cost, 3, -9999))

        Assert.Equal({0, NoF, NoF}, dist)
        Assert.Equal({4, 0, 0}, alloc)
    End Sub

    ' Draping from the file reads the same cell as draping from the grid in memory.
    <Fact>
    Public Sub DrapeGeometryFromFile_ReadsTheCellUnderEachVertex()
        Dim surf As New clsRaster(TestData.WriteGeoTiff(InDir("s.tif"), {{3, 8}}, 0, 0, 10, -9999))
        Dim zGrid() As Single = FRGrid.Cells(surf)
        Dim line As New Geometry(wkbGeometryType.wkbLineString)
        line.AddPoint(5, 5, 0)
        line.AddPoint(15, 5, 0)

        Dim fromFile As Geometry = VectorToRasterConverter.ETR_DrapeGeometryFromFile(line, surf)
        Dim fromGrid As Geometry = VectorToRasterConverter.ETR_DrapeGeometry(line, surf, zGrid)

        Dim a(2), b(2) As Double
        fromFile.GetPoint(1, a)
        fromGrid.GetPoint(1, b)
        Assert.Equal(8.0, a(2))
        Assert.Equal(8.0, b(2))
    End Sub

End Class
