''' <summary>
''' The polygon and centerline jobs of tCommon that the library offers besides the program:
''' concave hull, clusters, Thiessen polygons, aggregation, centerlines, polygons from lines and gaps.
''' </summary>
Public Class TinPolygonTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test writes into its own fresh temp
    ''' folder and file names like pts.bin or in.bin never clash between tests.
    ''' </summary>
    Private ReadOnly _dir As String = TestData.NewTempDir()

    Private Function F(ByVal name As String) As String
        Return IO.Path.Combine(_dir, name)
    End Function

    ''' <summary>
    ''' Each row must have three columns, since the records are written with z. Every call writes
    ''' the same pts.bin, so a later call in a test replaces the earlier file.
    ''' </summary>
    Private Function Points(ByVal xyz As Double(,)) As String
        Return TestData.WritePointBin(F("pts.bin"), xyz, True)
    End Function

    ''' <summary>
    ''' Each argument must be a Double(,) ring, or CType fails. It becomes a polygon with that
    ''' single outer ring, and all of them go into in.bin.
    ''' </summary>
    Private Function Polygons(ByVal ParamArray rings() As Object) As String
        Return TestData.WritePolygonBin(F("in.bin"), rings.Select(Function(r) New List(Of Double(,)) From {CType(r, Double(,))}).ToList())
    End Function

    ''' <summary>
    ''' The corners run counterclockwise from the lower left and are left unclosed; WritePolygonBin
    ''' adds the closing point.
    ''' </summary>
    Private Shared Function Box(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double) As Double(,)
        Return {{x0, y0}, {x1, y0}, {x1, y1}, {x0, y1}}
    End Function

    ''' <summary>
    ''' Area of a polygon read by TestData.ReadPolygonBin: its outer ring less its holes.
    ''' </summary>
    Friend Shared Function Area(ByVal rings As List(Of List(Of Double()))) As Double
        ' Shoelace formula, which relies on ReadPolygonBin returning closed rings, so stopping at
        ' Count - 2 still covers every edge. Example: the ring (0,0), (10,0), (10,10), (0,10),
        ' (0,0) gives terms 0, 100, 100 and 0, so s is 200 and the area is 100. Abs makes the ring
        ' direction irrelevant; ring 0 adds and later rings subtract.
        Dim a As Double = 0
        For i As Integer = 0 To rings.Count - 1
            Dim s As Double = 0
            For k As Integer = 0 To rings(i).Count - 2
                s += rings(i)(k)(0) * rings(i)(k + 1)(1) - rings(i)(k + 1)(0) * rings(i)(k)(1)
            Next
            a += If(i = 0, 1, -1) * Math.Abs(s / 2)
        Next
        Return a
    End Function

    Private Function Areas(ByVal file As String) As Double()
        ' Rounding and sorting let the asserts ignore floating noise and the order in which the
        ' job writes its polygons.
        Return TestData.ReadPolygonBin(F(file)).Select(Function(p) Math.Round(Area(p), 6)).OrderBy(Function(a) a).ToArray()
    End Function

    <Fact>
    Public Sub ConcaveHull_CutsInAlongLongHullSides()
        ' a 20 x 20 square with its top side 20 long and a point 8 below it: dDist 15 cuts that
        ' triangle (area 80) away, dDist 25 keeps the convex hull
        Dim pts As String = Points({{100, 100, 0}, {110, 100, 0}, {120, 100, 0}, {100, 110, 0}, {120, 110, 0}, {100, 120, 0}, {120, 120, 0}, {110, 112, 0}})
        Assert.Equal(-1, tCommon.tiCreateConcaveHull(pts, F("h15.bin"), 0, 15, False, 0))
        Assert.Equal({320.0}, Areas("h15.bin"))
        Assert.Equal(-1, tCommon.tiCreateConcaveHull(pts, F("h25.bin"), 0, 25, False, 0))
        Assert.Equal({400.0}, Areas("h25.bin"))
    End Sub

    <Fact>
    Public Sub ClusterPolygons_SplitAtLongTriangles()
        Dim pts As String = Points({{100, 100, 0}, {110, 100, 0}, {110, 110, 0}, {100, 110, 0}, {105, 105, 0},
                                    {200, 100, 0}, {210, 100, 0}, {210, 110, 0}, {200, 110, 0}, {205, 105, 0}})
        ' Two 10 x 10 squares, each with a centre point, lie 90 apart; every triangle bridging
        ' them has sides far beyond 15, so only the two 100 m² squares remain.
        Assert.Equal(-1, tCommon.tiCreateClusterPolygons(pts, F("c.bin"), 0, 15, True, False, 0))
        Assert.Equal({100.0, 100.0}, Areas("c.bin"))
    End Sub

    <Fact>
    Public Sub ClusterPolygons_HolesOnlyWhenAsked()
        ' a 6 x 6 grid, 10 apart, without its four middle nodes: a ring of short triangles around
        ' an octagon of 700 with sides up to 22
        Dim xyz(31, 2) As Double
        Dim n As Integer = 0
        For i As Integer = 0 To 5
            For j As Integer = 0 To 5
                ' Skips i and j in {2, 3}, so 36 - 4 = 32 nodes fill xyz(31, 2) exactly.
                If (i = 2 OrElse i = 3) AndAlso (j = 2 OrElse j = 3) Then Continue For
                xyz(n, 0) = 100 + 10 * i : xyz(n, 1) = 100 + 10 * j : n += 1
            Next
        Next
        Assert.Equal(-1, tCommon.tiCreateClusterPolygons(Points(xyz), F("h.bin"), 0, 15, True, False, 0))
        ' The grid spans 100..150, 50 x 50 = 2500; with holes kept, the octagon's 700 comes off,
        ' giving 1800.
        Assert.Equal({1800.0}, Areas("h.bin"))
        Assert.Equal(-1, tCommon.tiCreateClusterPolygons(Points(xyz), F("n.bin"), 0, 15, False, False, 0))
        Assert.Equal({2500.0}, Areas("n.bin"))
    End Sub

    <Fact>
    Public Sub Thiessen_CentreCellIsTheDiamond()
        Dim pts As String = Points({{100, 100, 0}, {110, 100, 0}, {110, 110, 0}, {100, 110, 0}, {105, 105, 0}})
        Assert.Equal(-1, tCommon.tiCreateThiessen(pts, F("t.bin"), 0, 0, False, 0))
        Dim polys As List(Of List(Of List(Of Double()))) = TestData.ReadPolygonBin(F("t.bin"))
        Assert.Equal(5, polys.Count)
        ' The centre point is the fifth input and expects the fifth output polygon. Its diamond
        ' has vertices at the side midpoints, with diagonals of 10, so its area is 10 x 10 / 2 =
        ' 50.
        Assert.Equal(50.0, Area(polys(4)), 6)
        Assert.Contains(polys(4)(0), Function(p) p(0) = 105 AndAlso p(1) = 100)
        Assert.Equal(100.0, polys.Sum(Function(p) Area(p)), 6)
        Assert.Equal(-1, tCommon.tiCreateThiessen(pts, F("b.bin"), 0, 2, False, 0))
        ' With 2 the cells together cover 14 x 14 = 196, the 10 x 10 extent grown by 2 on each
        ' side.
        Assert.Equal(196.0, Areas("b.bin").Sum(), 6)
    End Sub

    <Fact>
    Public Sub AggregatePolygons_JoinGapsUpToTolerance()
        Dim polys As String = Polygons(Box(100, 100, 110, 110), Box(112, 100, 122, 110))
        Assert.Equal(-1, tCommon.tiAggregatePolygons(polys, F("a11.bin"), 0, 11, False, 0))
        ' 220 is both boxes plus the 2 x 10 gap between x = 110 and 112.
        Assert.Equal({220.0}, Areas("a11.bin"))
        Assert.Equal(-1, tCommon.tiAggregatePolygons(polys, F("a5.bin"), 0, 5, False, 0))
        Assert.Equal({100.0, 100.0}, Areas("a5.bin"))
    End Sub

    ''' <summary>
    ''' A 40 x 10 strip from (100, y0) with a vertex every 10 along its long sides.
    ''' </summary>
    Private Shared Function Strip(ByVal y0 As Double) As Double(,)
        ' Vertices 0 to 4 run east along y0 and vertices 5 to 9 run west along y0 + 10, giving an
        ' unclosed 10-vertex ring.
        Dim r(9, 1) As Double
        For i As Integer = 0 To 4
            r(i, 0) = 100 + 10 * i : r(i, 1) = y0
            r(5 + i, 0) = 140 - 10 * i : r(5 + i, 1) = y0 + 10
        Next
        Return r
    End Function

    <Fact>
    Public Sub Centerlines_InsideAndBetweenPolygons()
        Dim polys As String = Polygons(Strip(100), Strip(114))
        Assert.Equal(-1, tCommon.tiCreateCenterlines(polys, F("cin.bin"), 0, 0, 100, ResourceStrings.LRS(16685), False, 0))
        Dim inside As List(Of List(Of Double())) = TestData.ReadLineBin(F("cin.bin"))
        ' The strips cover y 100..110 and 114..124, so the inside lines run at their middles, 105
        ' and 119, and the line between them runs at 112.
        Assert.Equal({105.0, 119.0}, inside.SelectMany(Function(l) l).Select(Function(p) p(1)).Distinct().OrderBy(Function(y) y).ToArray())
        Assert.Equal(-1, tCommon.tiCreateCenterlines(polys, F("out.bin"), 0, 0, 100, ResourceStrings.LRS(16698), False, 0))
        Dim between As List(Of List(Of Double())) = TestData.ReadLineBin(F("out.bin"))
        Assert.Equal({112.0}, between.SelectMany(Function(l) l).Select(Function(p) p(1)).Distinct().ToArray())
        ' any other type builds nothing and returns 0
        Assert.Equal(0, tCommon.tiCreateCenterlines(polys, F("x.bin"), 0, 0, 100, "x", False, 0))
    End Sub

    <Fact>
    Public Sub BuildPolygonsP_LinesCloseIntoPolygon()
        ' The two open lines share the endpoints (110, 110) and (100, 100) and together outline
        ' one 10 x 10 square.
        Dim l As New List(Of Double(,)) From {New Double(,) {{100, 100}, {110, 100}, {110, 110}}, New Double(,) {{110, 110}, {100, 110}, {100, 100}}}
        Assert.Equal(-1, tCommon.tiBuildPolygonsP(TestData.WriteLineBin(F("l.bin"), l), F("p.bin"), False, 0))
        Assert.Equal({100.0}, Areas("p.bin"))
    End Sub

    <Fact>
    Public Sub CleanPolygonGaps_WritesTheEnclosedGap()
        ' four polygons framing an empty 10 x 10 square
        Dim polys As String = Polygons(Box(100, 100, 130, 110), Box(100, 120, 130, 130), Box(100, 110, 110, 120), Box(120, 110, 130, 120))
        Assert.Equal(-1, tCommon.tiCleanPolygonGaps(polys, F("g.bin"), 0, False, 0))
        Assert.Equal({100.0}, Areas("g.bin"))
    End Sub
End Class
