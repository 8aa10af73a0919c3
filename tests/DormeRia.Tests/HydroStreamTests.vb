''' <summary>
''' Jobs etOutletsSnap, etSnap2Network, etStrahlerOrder, etStreamLink, etStreamFeat,
''' etWaterShedMaker, etWaterSheds, etStreamsDelin, etPointWatershed and etflowTrace
''' (DormeRia.gCommon_H) behind the licence gate, on the valley of HydroFlowTests: its D8 codes
''' {{2,4,8},{2,4,8},{1,0,16}} on 10 m cells with lower-left (0, 0), so cell (col, row) has its
''' centre at (10 col + 5, 25 - 10 row); the outlet is (1, 2).
''' </summary>
Public Class HydroStreamTests

    Private Const NoInt As Double = Integer.MinValue

    Private Shared Function D8(ByVal dir As String) As clsRaster
        Return SurfaceData.Grid(dir, "d8", HydroFlowTests.ValleyD8, 10, NoInt, OSGeo.GDAL.DataType.GDT_Int32)
    End Function

    ''' <summary>
    ''' A fork: the two top corners (heads) flow into the middle cell, which flows to the outlet.
    ''' </summary>
    Private Shared Function Fork(ByVal dir As String) As clsRaster
        Dim s As Single(,) = SurfaceData.Make(3, 3, Function(r, c) CSng(NoInt))
        s(0, 0) = 1 : s(0, 2) = 1 : s(1, 1) = 1 : s(2, 1) = 1
        Return SurfaceData.Grid(dir, "stream", s, 10, NoInt, OSGeo.GDAL.DataType.GDT_Int32)
    End Function

    Private Shared Function IntOut(ByVal dir As String, ByVal name As String, ByVal likeR As clsRaster) As clsRaster
        Return SurfaceData.OutGrid(dir, name, likeR, NoInt, OSGeo.GDAL.DataType.GDT_Int32, CSng(NoInt))
    End Function

    ''' <summary>
    ''' The cells of r that hold a value, as "col,row=value" in row order.
    ''' </summary>
    Private Shared Function Valued(ByVal r As clsRaster) As String
        Dim a As Single(,) = SurfaceData.Cells(r)
        Dim l As New List(Of String)
        For row As Integer = 0 To a.GetLength(0) - 1
            For col As Integer = 0 To a.GetLength(1) - 1
                If a(row, col) <> CSng(NoInt) Then l.Add(col & "," & row & "=" & a(row, col))
            Next
        Next
        Return String.Join(" ", l)
    End Function

    ''' <summary>
    ''' Runs an engine from the valley's D8 raster into an Int32 output that starts all nodata,
    ''' and returns the cells it filled (Valued).
    ''' </summary>
    Private Shared Function OnValley(ByVal engine As Func(Of clsRaster, clsRaster, Boolean)) As String
        Dim dir As String = TestData.NewTempDir()
        Dim d8r As clsRaster = D8(dir)
        Dim outR As clsRaster = IntOut(dir, "out", d8r)
        Assert.True(engine(d8r, outR))
        Return Valued(outR)
    End Function

    <Fact>
    Public Sub ExtractOutlets_OnePointAtTheCellWithoutDirection()
        Dim dir As String = TestData.NewTempDir()
        ' The outlet id field is the layer's first (index 0).
        Dim pts As String = TestData.WritePointShapefile(IO.Path.Combine(dir, "out.shp"), New Double(-1, 1) {}, ResourceStrings.GetString(13705) & ":I")

        Assert.True(RasterHydrology.ETR_ExtractOutlets(D8(dir), SurfaceData.Layer(pts), Nothing))
        Assert.Equal(New String() {"15 5 1"}, SurfaceData.Features(pts).Select(Function(f) f.Item1 & " " & f.Item2(0)).ToArray())
    End Sub

    <Fact>
    Public Sub CreateStreamRaster_CellsAtOrAboveTheThreshold()
        Dim dir As String = TestData.NewTempDir()
        Dim acc As clsRaster = SurfaceData.Grid(dir, "acc", New Single(,) {{1, 1, 1}, {1, 4, 1}, {1, 9, 1}})
        Dim outR As clsRaster = IntOut(dir, "str", acc)

        Assert.True(RasterHydrology.ETR_CreateStreamRaster(acc, outR, 4, Nothing))
        Assert.Equal("1,1=1 1,2=1", Valued(outR))
    End Sub

    <Fact>
    Public Sub StrahlerOrder_JunctionWaitsForItsInflows()
        Dim dir As String = TestData.NewTempDir()
        Dim str As clsRaster = Fork(dir), d8r As clsRaster = D8(dir)

        ' With the entry function's output nodata (Integer.MinValue) the junction waits until both
        ' heads hold 1: Strahler order 2, carried down to the outlet.
        Dim outR As clsRaster = IntOut(dir, "ord", str)
        Assert.True(RasterHydrology.ETR_StrahlerStreamOrder(str, d8r, outR, Nothing))
        Assert.Equal("0,0=1 2,0=1 1,1=2 1,2=2", Valued(outR))
    End Sub

    <Fact>
    Public Sub StreamLink_EachHeadAndTheJunctionStartALink()
        Dim dir As String = TestData.NewTempDir()
        Dim str As clsRaster = Fork(dir)
        Dim outR As clsRaster = IntOut(dir, "lnk", str)

        Assert.Equal(3, RasterHydrology.ETR_StreamLink(str, D8(dir), outR, Nothing))
        Assert.Equal("0,0=1 2,0=3 1,1=2 1,2=2", Valued(outR))
    End Sub

    <Fact>
    Public Sub StreamRasterToFeatures_StopsWhereTheTempRasterDriverIsHidden()
        Dim dir As String = TestData.NewTempDir()
        Dim lines As String = TestData.WriteLineShapefile(IO.Path.Combine(dir, "s.shp"), New List(Of Double(,)), "ID:I")

        Assert.False(RasterHydrology.ETR_StreamRasterToFeatures(Fork(dir), D8(dir), SurfaceData.Layer(lines), Nothing, Nothing))
        Assert.Empty(SurfaceData.Features(lines))
    End Sub

    <Fact>
    Public Sub StreamFeatures_OneLinePerLinkFromItsStartToTheNextNode()
        ' The steps of ETR_StreamRasterToFeatures after its temporary link and node rasters,
        ' which the test makes: link IDs, node IDs, then the segments of the one block and the
        ' lines.
        Dim dir As String = TestData.NewTempDir()
        Dim str As clsRaster = Fork(dir), d8r As clsRaster = D8(dir)
        Dim links As clsRaster = IntOut(dir, "lnk", str), nodes As clsRaster = IntOut(dir, "nod", str)
        Dim nLinks As Integer = RasterHydrology.ETR_StreamLink(str, d8r, links, Nothing)
        Assert.True(RasterHydrology.ETR_StreamNodes(str, d8r, nodes, Nothing))
        Dim aLink(8), aNode(8), aDir(8) As Integer
        links.readBlock(0, 0, 3, 3, aLink) : nodes.readBlock(0, 0, 3, 3, aNode) : d8r.readBlock(0, 0, 3, 3, aDir)
        Dim streams(nLinks) As clsStream

        Assert.True(RasterHydrology.ETR_WriteStreamFeatures(aLink, aNode, aDir, New Double() {5, 15, 25}, New Double() {25, 15, 5}, streams, NoInt, NoInt, NoInt))
        ' Nodes: heads 1 (0,0) and 2 (2,0), junction 3 (1,1), outlet 4 (1,2).
        Assert.Equal("1:1-3 2:3-4 3:2-3", String.Join(" ", streams.Skip(1).Select(Function(s) s.StreamId & ":" & s.fromNode & "-" & s.toNode)))
        ' The id fields come first in the output layers (the stream id at index 0).
        Dim path As String = TestData.WriteLineShapefile(IO.Path.Combine(dir, "s.shp"), New List(Of Double(,)),
            String.Join(",", New Integer() {14073, 14092, 14111}.Select(Function(id) ResourceStrings.GetString(id) & ":I")))
        Dim lyr As clsLayer = SurfaceData.Layer(path)
        Assert.Equal(3, RasterHydrology.ETR_WriteStreams(lyr, streams, Nothing))
        lyr.finalise()
        Assert.Equal(New String() {"5 25,15 15 1 1 3", "15 15,15 5 2 3 4", "25 25,15 15 3 2 3"},
                     SurfaceData.Features(path).Select(Function(f) f.Item1 & " " & String.Join(" ", f.Item2)).ToArray())
        path = TestData.WritePointShapefile(IO.Path.Combine(dir, "n.shp"), New Double(-1, 1) {}, ResourceStrings.GetString(14126) & ":I")
        lyr = SurfaceData.Layer(path)
        Assert.Equal(4, RasterHydrology.ETR_WriteStreamNodes(nodes, lyr, Nothing))
        lyr.finalise()
        Assert.Equal(New Double() {1, 2, 3, 4}, SurfaceData.Features(path).Select(Function(f) f.Item2(0)).OrderBy(Function(v) v).ToArray())
    End Sub

    <Fact>
    Public Sub SnapPourPoints_MovesThePointToTheNearestStreamCell()
        Dim dir As String = TestData.NewTempDir()
        ' (5, 5) lies in a cell off the stream; the outlet cell (15, 5) is 10 away, the middle
        ' one 14.1 and the heads 20.
        ' The snap distance field is the layer's first (index 0).
        Dim pts As String = TestData.WritePointShapefile(IO.Path.Combine(dir, "pp.shp"), New Double(,) {{5, 5}}, ResourceStrings.GetString(5655) & ":R", New Double(,) {{0}})

        Dim lyr As clsLayer = SurfaceData.Layer(pts)
        Assert.True(RasterHydrology.ETR_SnapPourPoints(Fork(dir), lyr, ResourceStrings.GetString(14215), 15, Nothing))
        lyr.finalise()
        Dim snapped = SurfaceData.Features(pts)(0)
        Assert.Equal("15 5 10", snapped.Item1 & " " & snapped.Item2(0))
    End Sub

    <Fact>
    Public Sub SnapPourPoints_LayerOfLines_ReturnsFalse()
        Dim dir As String = TestData.NewTempDir()
        Dim lines As String = TestData.WriteLineShapefile(IO.Path.Combine(dir, "l.shp"), New List(Of Double(,)) From {New Double(,) {{5, 5}, {15, 5}}})

        Assert.False(RasterHydrology.ETR_SnapPourPoints(Fork(dir), SurfaceData.Layer(lines), ResourceStrings.GetString(14215), 15, Nothing))
    End Sub

    <Fact>
    Public Sub Watershed_PourPointValueFillsItsUpstreamCells()
        Dim dir As String = TestData.NewTempDir()
        Dim pts As String = TestData.WritePointShapefile(IO.Path.Combine(dir, "pp.shp"), New Double(,) {{15, 15}}, "BASIN:I", New Double(,) {{7}})

        Assert.Equal("0,0=7 1,0=7 2,0=7 1,1=7", OnValley(Function(d, o) RasterHydrology.ETR_Watershed(d, o, SurfaceData.Layer(pts, "BASIN"), Nothing)))
    End Sub

    <Fact>
    Public Sub StreamsAndWatershed_StopsWhereTheTempRasterDriverIsHidden()
        Dim dir As String = TestData.NewTempDir()
        Dim dem As clsRaster = SurfaceData.Grid(dir, "dem", HydroFlowTests.Valley)
        Dim lines As String = TestData.WriteLineShapefile(IO.Path.Combine(dir, "s.shp"), New List(Of Double(,)), "ID:I")

        Assert.False(RasterHydrology.ETR_StreamsAndWatershed(dem, SurfaceData.Layer(lines), ResourceStrings.GetString(14443), 4, Nothing, Nothing, Nothing))
        Assert.Empty(SurfaceData.Features(lines))
    End Sub

    <Fact>
    Public Sub PointWatershed_CellsDrainingThroughThePoint()
        Assert.Equal("0,0=1 1,0=1 2,0=1 1,1=1", OnValley(Function(d, o) RasterHydrology.ETR_PointWatershed(d, o, 15, 15, Nothing)))
    End Sub

    <Fact>
    Public Sub FlowTrace_PathFromThePointToTheOutlet()
        Assert.Equal("0,0=1 1,1=1 1,2=1", OnValley(Function(d, o) RasterHydrology.ETR_FlowTrace(d, o, 5, 25, Nothing)))
    End Sub

    <Fact>
    Public Sub FlowTraceAndPointWatershed_PointOutsideTheRaster_ReturnFalse()
        Dim dir As String = TestData.NewTempDir()
        Dim d8r As clsRaster = D8(dir)

        Assert.False(RasterHydrology.ETR_FlowTrace(d8r, IntOut(dir, "tr", d8r), 50, 50, Nothing))
        Assert.False(RasterHydrology.ETR_PointWatershed(d8r, IntOut(dir, "ws", d8r), -5, 15, Nothing))
    End Sub
End Class
