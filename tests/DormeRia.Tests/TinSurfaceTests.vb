''' <summary>
''' The TIN jobs of tCommon that build, read, edit and write a surface, write its nodes and edges,
''' and the engines that sample it (raster, drape). Inputs are binary point/line files with z and
''' TIN folders, written here.
''' </summary>
Public Class TinSurfaceTests
    ' Square 100..110 with corners at z 1 and the centre at z 5: four triangles around the centre.
    Private Shared ReadOnly Square As Double(,) = {{100, 100, 1}, {110, 100, 1}, {110, 110, 1}, {100, 110, 1}, {105, 105, 5}}
    ' Kite whose Delaunay diagonal is (110, 97)-(110, 103); the line from node 0 to node 2 crosses it.
    Private Shared ReadOnly Kite As Double(,) = {{100, 100, 2}, {110, 97, 2}, {120, 100, 2}, {110, 103, 2}}
    ''' <summary>
    ''' Line from Kite's node 0 to node 2, with z 2 and a fourth value of 0 on each vertex, the same
    ''' layout the one-vertex records below use; it crosses the Delaunay diagonal 1-3, so a TIN that
    ''' keeps it as a breakline must trade that diagonal for the side 0-2.
    ''' </summary>
    Private Shared ReadOnly KiteLine As Double(,) = {{100, 100, 2, 0}, {120, 100, 2, 0}}

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test writes into its own fresh folder
    ''' and names such as "t", "tri.bin" or "pts.bin" never clash between tests.
    ''' </summary>
    Private ReadOnly _dir As String = TestData.NewTempDir()

    Private Function F(ByVal name As String) As String
        Return IO.Path.Combine(_dir, name)
    End Function

    Private Function Points(ByVal xyz As Double(,), Optional ByVal name As String = "pts.bin") As String
        ' Returns the written path so it can go straight into a job; with the default name a
        ' second call in one test overwrites the first file unless it is given a name of its own.
        Return TestData.WritePointBin(F(name), xyz, True)
    End Function

    Private Function SquareTin() As String
        ' Rebuilds the "sq" folder from pts.bin on each call, with tolerance 0 and no break type;
        ' -1 is the success code every tCommon job in these tests returns.
        Assert.Equal(-1, tCommon.tiCreateESRITin(Points(Square), F("sq"), 0, "", False, 0))
        Return F("sq")
    End Function

    ''' <summary>
    ''' Triangles of a TIN folder with the side a-b (either way round) of type typ.
    ''' </summary>
    Private Shared Function WithSide(ByVal tin As String, ByVal a As Integer, ByVal b As Integer, ByVal typ As Integer) As Integer
        ' Columns 0..2 of a triangle are node indices and 3..5 the types of its sides, side e
        ' running from t(e) to t((e+1) Mod 3); comparing min and max ignores direction. An inner
        ' side lies in two triangles, so a kept diagonal counts 2, e.g. Kite's side 1-3 of type 0.
        Return TinStore.TinDataset.Open(tin).Triangles.Where(Function(t) Enumerable.Range(0, 3).Any(
            Function(e) t(3 + e) = typ AndAlso Math.Min(t(e), t((e + 1) Mod 3)) = Math.Min(a, b) AndAlso Math.Max(t(e), t((e + 1) Mod 3)) = Math.Max(a, b))).Count()
    End Function

    ''' <summary>
    ''' The four triangles of Square: closed rings of four points, each through the centre at z 5.
    ''' </summary>
    Private Shared Sub AssertSquareTriangles(ByVal triFile As String)
        Dim tris As List(Of List(Of Double())) = TestData.ReadLineBin(triFile, True)
        Assert.Equal(4, tris.Count)
        For Each t As List(Of Double()) In tris
            Assert.Equal(4, t.Count)
            ' Assert.Equal compares the arrays element by element, so each ring must end on
            ' exactly its first vertex.
            Assert.Equal(t(0), t(3))
            ' Only a fan of four triangles round the centre puts the centre in every triangle; a
            ' split along a square diagonal would leave two triangles without it.
            Assert.Contains(t, Function(p) p(0) = 105 AndAlso p(1) = 105 AndAlso p(2) = 5)
        Next
    End Sub

    Private Function Lines(ByVal name As String) As String()
        Return IO.File.ReadAllLines(F(name))
    End Function

    <Fact>
    Public Sub CreateESRITin_BreaklineStaysEdgeOfItsType()
        Dim kitePts As New List(Of Double(,))
        For i As Integer = 0 To 3
            ' Each Kite point becomes a one-vertex line record, so both files carry the same four
            ' nodes and only kiteline.bin adds the breakline.
            kitePts.Add(New Double(,) {{Kite(i, 0), Kite(i, 1), Kite(i, 2), 0}})
        Next
        Dim plain As String = TestData.WriteLineBin(F("kite.bin"), kitePts, True)
        kitePts.Add(KiteLine)
        Dim withLine As String = TestData.WriteLineBin(F("kiteline.bin"), kitePts, True)

        Assert.Equal(-1, tCommon.tiCreateESRITin(plain, F("t0"), 0, "", False, 0))
        Assert.Equal(2, WithSide(F("t0"), 1, 3, 0))
        ' The break type is passed as a resource string: LRS(16566) makes side 0-2 type 1,
        ' LRS(17067) type 2.
        Assert.Equal(-1, tCommon.tiCreateESRITin(withLine, F("t1"), 0, ResourceStrings.LRS(16566), False, 0))
        ' The breakline's endpoints are already nodes 0 and 2, so it adds no node.
        Assert.Equal(4, TinStore.TinDataset.Open(F("t1")).Nodes.Count)
        ' Side 0-2 now lies in both triangles, in place of the Delaunay diagonal 1-3.
        Assert.Equal(2, WithSide(F("t1"), 0, 2, 1))
        Assert.Equal(-1, tCommon.tiCreateESRITin(withLine, F("t2"), 0, ResourceStrings.LRS(17067), False, 0))
        Assert.Equal(2, WithSide(F("t2"), 0, 2, 2))
    End Sub

    <Fact>
    Public Sub CreateESRITin_FuzzyMergesNearPoints()
        ' The fourth point lies sqrt(0.3² + 0.2²) ≈ 0.36 from (100, 100): inside a tolerance of
        ' 0.5, outside one of 0.1.
        Dim pts As Double(,) = {{100, 100, 1}, {110, 100, 1}, {105, 108, 1}, {100.3, 100.2, 9}}
        Assert.Equal(-1, tCommon.tiCreateESRITin(Points(pts), F("t"), 0.5, "", False, 0))
        Dim ds As TinStore.TinDataset = TinStore.TinDataset.Open(F("t"))
        Assert.Equal(3, ds.Nodes.Count)
        ' The merged node keeps the z of the first point, 1, not the later 9 or their mean 5.
        Assert.Equal(1.0, ds.Nodes(0)(2))
        Assert.Equal(-1, tCommon.tiCreateESRITin(Points(pts), F("t2"), 0.1, "", False, 0))
        Assert.Equal(4, TinStore.TinDataset.Open(F("t2")).Nodes.Count)
    End Sub

    <Fact>
    Public Sub CreatePolygonZTin_WritesTrianglesWithZ()
        Assert.Equal(-1, tCommon.tiCreatePolygonZTin(Points(Square), F("tri.bin"), 0, False, 0))
        AssertSquareTriangles(F("tri.bin"))
    End Sub

    <Fact>
    Public Sub ESRITin2PolygonZTin_WritesTrianglesOfTheTin()
        Assert.Equal(-1, tCommon.tiESRITin2PolygonZTin(SquareTin(), F("tri.bin"), False, 0))
        AssertSquareTriangles(F("tri.bin"))
    End Sub

    <Fact>
    Public Sub PolygonZTin2ESRITin_TrianglesFileBecomesTin()
        ' the four triangles as closed rings with z; shared corners merge into five nodes
        Dim tris As New List(Of Double(,))
        For Each c As Integer() In {New Integer() {0, 1}, New Integer() {1, 2}, New Integer() {2, 3}, New Integer() {3, 0}}
            ' Each ring is two neighbouring corners at z 1, the centre, then the first corner
            ' again; corners shared by two rings have equal coordinates, so at tolerance 0 the
            ' rings give five nodes.
            tris.Add(New Double(,) {{Square(c(0), 0), Square(c(0), 1), 1, 0}, {Square(c(1), 0), Square(c(1), 1), 1, 0}, {105, 105, 5, 0}, {Square(c(0), 0), Square(c(0), 1), 1, 0}})
        Next
        Assert.Equal(-1, tCommon.tiPolygonZTin2ESRITin(TestData.WriteLineBin(F("tri.bin"), tris, True), F("t"), 0, False, 0))
        Dim ds As TinStore.TinDataset = TinStore.TinDataset.Open(F("t"))
        Assert.Equal(5, ds.Nodes.Count)
        Assert.Equal(4, ds.Triangles.Count)
    End Sub

    <Fact>
    Public Sub ModifyESRITin_AddsHardLinePointsOrNothing()
        Dim kTin As String = F("kite")
        Assert.Equal(-1, tCommon.tiCreateESRITin(Points(Kite), kTin, 0, "", False, 0))
        Dim line As String = TestData.WriteLineBin(F("line.bin"), {KiteLine}, True)

        Assert.Equal(-1, tCommon.tiModifyESRITin(kTin, line, F("hard"), 0, ResourceStrings.LRS(16566), False, 0))
        Assert.Equal(2, WithSide(F("hard"), 0, 2, 1))
        ' (110, 100) lies on the diagonal 1-3 inside the kite; adding it raises the node count
        ' from 4 to 5.
        Assert.Equal(-1, tCommon.tiModifyESRITin(kTin, Points({{110, 100, 7}}, "p.bin"), F("pt"), 0, "", False, 0))
        Assert.Equal(5, TinStore.TinDataset.Open(F("pt")).Nodes.Count)
        ' an unknown break type adds nothing, writes nothing and returns 0
        Assert.Equal(0, tCommon.tiModifyESRITin(kTin, line, F("none"), 0, "x", False, 0))
        Assert.False(IO.Directory.Exists(F("none")))
    End Sub

    <Fact>
    Public Sub ModifyPolygonZTin_AddedPointJoinsTriangles()
        Dim corners As Double(,) = {{100, 100, 1}, {110, 100, 1}, {110, 110, 1}, {100, 110, 1}}
        ' Both arguments are evaluated before the call, so the added point needs its own "c.bin";
        ' under the default name it would overwrite the corners' pts.bin. Corners plus centre give
        ' Square's triangulation.
        Assert.Equal(-1, tCommon.tiModifyPolygonZTin(Points(corners), Points({{105, 105, 5}}, "c.bin"), F("tri.bin"), 0, 0, False, 0))
        AssertSquareTriangles(F("tri.bin"))
    End Sub

    <Fact>
    Public Sub EdgesFromESRITin_OptionPicksHardEdges()
        Dim recs As New List(Of Double(,)) From {KiteLine}
        For i As Integer = 0 To 3
            recs.Add(New Double(,) {{Kite(i, 0), Kite(i, 1), Kite(i, 2), 0}})
        Next
        Dim kTin As String = F("kite")
        ' KiteLine is the first record and the four one-vertex records follow; LRS(16566) keeps
        ' the line as a type-1 side.
        Assert.Equal(-1, tCommon.tiCreateESRITin(TestData.WriteLineBin(F("k.bin"), recs, True), kTin, 0, ResourceStrings.LRS(16566), False, 0))

        Assert.Equal(-1, tCommon.tiEdgesFromESRITin(kTin, F("hard.txt"), ResourceStrings.LRS(16566), False, 0))
        ' Each edge is written as an id, its vertices as x,y,z and "END", and a last "END" closes
        ' the file; with LRS(16566) only the hard side 0-2 is written.
        Assert.Equal({"1", "100,100,2", "120,100,2", "END", "END"}, Lines("hard.txt"))
        Assert.Equal(-1, tCommon.tiEdgesFromESRITin(kTin, F("all.txt"), "", False, 0))
        ' Dropping the closing "END" leaves the edge count: two triangles on four nodes share one
        ' side, 3 + 3 - 1 = 5.
        Assert.Equal(5, Lines("all.txt").Count(Function(s) s = "END") - 1)
    End Sub

    <Fact>
    Public Sub EdgesFromPolygonZTin_WritesEachEdgeOnce()
        Assert.Equal(-1, tCommon.tiEdgesFromPolygonZTin(Points(Square), F("e.txt"), 0, False, 0))
        Dim l As String() = Lines("e.txt")
        ' Square's TIN has four outer sides and four spokes to the centre; each edge takes four
        ' lines (id, two vertices, "END"), plus the closing "END": 8 * 4 + 1 = 33.
        Assert.Equal(8 * 4 + 1, l.Length)
        ' The centre ends each spoke once, giving 4 lines; a spoke written once per triangle would
        ' give 8.
        Assert.Equal(4, l.Count(Function(s) s = "105,105,5"))
    End Sub

    <Fact>
    Public Sub NodesFromESRITin_WritesAllNodes()
        Assert.Equal(-1, tCommon.tiNodesFromESRITin(SquareTin(), F("n.txt"), False, 0))
        Dim l As String() = Lines("n.txt")
        ' Five nodes and the closing "END".
        Assert.Equal(6, l.Length)
        ' Lines read id,x,y,z,flag with 1-based ids in input order; the corner's flag is 0 and the
        ' centre's 1, the value the peak job writes for a peak.
        Assert.Equal("1,100,100,1,0", l(0))
        Assert.Equal("5,105,105,5,1", l(4))
        Assert.Equal("END", l(5))
    End Sub

    <Fact>
    Public Sub NodesFromPolygonZTin_WritesAllNodes()
        Assert.Equal(-1, tCommon.tiNodesFromPolygonZTin(Points(Square), F("n.txt"), 0, False, 0))
        Assert.Equal(6, Lines("n.txt").Length)
    End Sub

    <Fact>
    Public Sub PeaksAndSinksFromESRITin_FindsThePeak()
        ' The centre is above all four neighbours, so it alone is listed, with 1.
        Assert.Equal(-1, tCommon.tiPeaksAndSinksFromESRITin(SquareTin(), F("p.txt"), True, False, 0))
        Assert.Equal({"5,105,105,5,1", "END"}, Lines("p.txt"))
    End Sub

    <Fact>
    Public Sub PeaksAndSinksFromPolygonZTin_SinkAndFlatTop()
        ' Shared ReadOnly only guards the reference, so the pit is made on a copy to leave Square
        ' intact for the other tests.
        Dim pit As Double(,) = CType(Square.Clone(), Double(,))
        pit(4, 2) = -5
        Assert.Equal(-1, tCommon.tiPeaksAndSinksFromPolygonZTin(Points(pit), F("s.txt"), 0, True, False, 0))
        ' A centre below all its neighbours is listed as a sink with -1.
        Assert.Equal({"5,105,105,-5,-1", "END"}, Lines("s.txt"))
        ' a peak listed before a sink: each node counts its own neighbours
        Dim ps As Double(,) = {{0, 0, 0}, {30, 0, 0}, {30, 20, 0}, {0, 20, 0}, {10, 10, 9}, {22, 10, -3}}
        Assert.Equal(-1, tCommon.tiPeaksAndSinksFromPolygonZTin(Points(ps, "ps.bin"), F("ps.txt"), 0, True, False, 0))
        Assert.Equal({"5,10,10,9,1", "6,22,10,-3,-1", "END"}, Lines("ps.txt"))
        ' two inner nodes of equal height: peaks only when flat tops are allowed
        Dim flat As Double(,) = {{100, 100, 1}, {110, 100, 1}, {110, 110, 1}, {100, 110, 1}, {104, 105, 5}, {106, 105, 5}}
        Assert.Equal(-1, tCommon.tiPeaksAndSinksFromPolygonZTin(Points(flat, "f.bin"), F("f1.txt"), 0, True, False, 0))
        ' With the fourth argument True, neither node at 5 is above the other, so no peak is
        ' listed.
        Assert.Equal({"END"}, Lines("f1.txt"))
        Assert.Equal(-1, tCommon.tiPeaksAndSinksFromPolygonZTin(Points(flat, "f.bin"), F("f2.txt"), 0, False, False, 0))
        ' With False both count as peaks: two lines and "END".
        Assert.Equal(3, Lines("f2.txt").Length)
    End Sub

    <Fact>
    Public Sub BuildPolygonsN_CrossingLinesAreNoded()
        ' the square's four sides and a line across it that ends outside: two polygons of 50
        Dim l As New List(Of Double(,)) From {New Double(,) {{100, 100}, {110, 100}}, New Double(,) {{110, 100}, {110, 110}},
            New Double(,) {{110, 110}, {100, 110}}, New Double(,) {{100, 110}, {100, 100}}, New Double(,) {{105, 95}, {105, 115}}}
        ' This file is written without the z flag, as plain x,y lines.
        Assert.Equal(-1, tCommon.tiBuildPolygonsN(TestData.WriteLineBin(F("l.bin"), l), F("p.bin"), 0, False, 0))
        Dim polys As List(Of List(Of List(Of Double()))) = TestData.ReadPolygonBin(F("p.bin"))
        Assert.Equal(2, polys.Count)
        ' The line at x 105 splits the 10 x 10 square into two 5 x 10 halves of 50; its pieces
        ' outside the square close no polygon.
        Assert.All(polys, Sub(p) Assert.Equal(50.0, TinPolygonTests.Area(p), 6))
    End Sub

    <Fact>
    Public Sub FeaturesTo3DTin_DrapesLineAddingEdgeCrossings()
        Dim shp As String = TestData.WriteLineShapefile(F("in.shp"), {New Double(,) {{101, 104}, {109, 104}}})
        Assert.Equal(-1, tCommon.tiFeaturesTo3DTin(shp, SquareTin(), F("out.shp"), False, False, 0))
        ' The left triangle's plane is z = 1 + 0.8 * (x - 100): x 101 gives 1.8 and the spoke
        ' crossing at x 104 gives 4.2; the bottom triangle holds 4.2 along y 104 to the crossing
        ' at x 106, and the right triangle falls back to 1.8 at x 109.
        Assert.Equal({1.8, 4.2, 4.2, 1.8}, DrapedZ(F("out.shp")))
        Assert.Equal(-1, tCommon.tiFeaturesTo3DTin(shp, SquareTin(), F("out2.shp"), True, False, 0))
        ' With the fourth argument True only the two endpoints are kept.
        Assert.Equal({1.8, 1.8}, DrapedZ(F("out2.shp")))
        ' a polygon's ring stays a ring, its vertices on the surface
        Assert.Equal(-1, tCommon.tiFeaturesTo3DTin(Triangle(), SquareTin(), F("out3.shp"), True, False, 0))
        ' (105, 105) is the centre at 5; (109, 105) and (105, 109) lie 1 from the right and top
        ' sides, 1 + 0.8 * 1 = 1.8, and the closed ring repeats its first vertex.
        Assert.Equal({5, 1.8, 1.8, 5}, DrapedZ(F("out3.shp")))
    End Sub

    Private Function Triangle() As String
        Return TestData.WritePolygonShapefile(F("tri.shp"), {New Double(,) {{105, 105}, {109, 105}, {105, 109}}})
    End Function

    <Fact>
    Public Sub FeaturesTo3DETTin_PointGetsSurfaceHeight()
        Dim shp As String = TestData.WritePointShapefile(F("in.shp"), {{102.5, 105}})
        ' The job triangulates the point file itself; (102.5, 105) lies in the left triangle, 1 +
        ' 0.8 * 2.5 = 3.0.
        Assert.Equal(-1, tCommon.tiFeaturesTo3DETTin(shp, Points(Square), F("out.shp"), True, 0, False, 0))
        Assert.Equal({3.0}, DrapedZ(F("out.shp")))
        Assert.Equal(-1, tCommon.tiFeaturesTo3DETTin(Triangle(), Points(Square), F("out2.shp"), True, 0, False, 0))
        Assert.Equal({5, 1.8, 1.8, 5}, DrapedZ(F("out2.shp")))
    End Sub

    ''' <summary>
    ''' z of the vertices of the first feature of a shapefile (of its first ring for a polygon),
    ''' rounded to 4 decimals.
    ''' </summary>
    Private Shared Function DrapedZ(ByVal shp As String) As Double()
        ' Update flag 0 opens the shapefile read-only.
        Dim ds As OSGeo.OGR.DataSource = OSGeo.OGR.Ogr.Open(shp, 0)
        Try
            Dim g As OSGeo.OGR.Geometry = ds.GetLayerByIndex(0).GetNextFeature().GetGeometryRef()
            ' A polygon's first sub-geometry is its outer ring; a line or point has none and is
            ' read directly.
            If g.GetGeometryCount() > 0 Then g = g.GetGeometryRef(0)
            Dim z As New List(Of Double)
            Dim p(2) As Double
            For i As Integer = 0 To g.GetPointCount() - 1
                g.GetPoint(i, p)
                ' Rounding lets computed heights such as 1.8 match the literals exactly.
                z.Add(Math.Round(p(2), 4))
            Next
            Return z.ToArray()
        Finally
            ' Disposing in Finally releases the shapefile even when a call above throws.
            ds.Dispose()
        End Try
    End Function

    <Fact>
    Public Sub TinToRaster_CellCentresGetSurfaceHeightElseNoData()
        ' behind giTinToRaster's gate: the TIN it reads and a Float32 raster over 100..112 x 100..110
        Dim tin As New TinSurface
        Assert.True(tin.readTin(SquareTin(), Nothing))
        ' The TIN's extent is Square's box, so the raster's last two columns, 110..112, lie
        ' outside it.
        Assert.Equal({100.0, 110.0, 100.0, 110.0}, {tin.xMin, tin.xMax, tin.yMin, tin.yMax})
        ' New Single(9, 11) is 10 rows by 12 columns of 1-unit cells, with -9999 as no-data.
        Dim path As String = TestData.WriteGeoTiff(F("r.tif"), New Single(9, 11) {}, 100, 100, 1, -9999)
        Dim ras As New clsRaster(path)
        ' Opened for update so the algorithm can write into band 1.
        ras.dataset = OSGeo.GDAL.Gdal.Open(path, OSGeo.GDAL.Access.GA_Update)
        ras.bandList(0) = New clsBand(ras.dataset.GetRasterBand(1), -9999)

        Assert.True(RasterAlgorithms.ETR_TinToRaster(tin, ras, Nothing))
        ras.CloseDataset()
        Dim cells As Single(,) = TestData.ReadGeoTiff(path)
        ' This corner cell's centre lies 0.5 from two sides, on a spoke: 1 + 0.8 * 0.5 = 1.4.
        Assert.Equal(1.4F, cells(9, 0), 4)
        ' Cell (4, 4) is centred 4.5 from a side, next to the peak: 1 + 0.8 * 4.5 = 4.6.
        Assert.Equal(4.6F, cells(4, 4), 4)
        ' Column 10 is centred at x 110.5, beyond the TIN, so it keeps no-data.
        Assert.Equal(-9999.0F, cells(5, 10))
    End Sub

    <Fact>
    Public Sub ErrorPaths_MissingInputsCancelAndTooFewPoints()
        ' A missing point file gives 1000098, a missing TIN folder ETR_ErrorOther, and two points,
        ' too few for a triangle, 1000099.
        Assert.Equal(1000098, tCommon.tiCreatePolygonZTin(F("none.bin"), F("t.bin"), 0, False, 0))
        Assert.Equal(ETSCommonApp.clsMain.ETR_TypeFunctions.eRet.ETR_ErrorOther, tCommon.tiESRITin2PolygonZTin(F("none"), F("t.bin"), False, 0))
        Assert.Equal(1000099, tCommon.tiCreatePolygonZTin(Points({{100, 100, 1}, {110, 100, 1}}), F("t.bin"), 0, False, 0))
        Using frm As New frmRun
            ' the Cancel button as the user presses it once the window is up
            frm.Show()
            frm.cancelPressed = True
            ' With the cancel flag already set, createNPoints stops with 1000001.
            Assert.Equal(1000001, New TinSurface().createNPoints(Points(Square), 0, frm))
        End Using
    End Sub
End Class
