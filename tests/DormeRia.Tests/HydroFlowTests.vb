''' <summary>
''' Jobs etNoFlow, etFillDepressions, etFlowDirD8, etFlowDirDinf, etFlowAccumD8 and
''' etFlowAccumDinf (DormeRia.gCommon_H) behind the licence gate: the engines their entry
''' functions call, with the rasters those build (output types and nodata as the entry functions
''' choose them).
''' </summary>
Public Class HydroFlowTests

    Private Const NoInt As Double = Integer.MinValue

    ''' <summary>
    ''' A V-shaped valley on 10 m cells draining south to the middle of the bottom row. Its D8
    ''' codes (1 east, 2 south-east, 4 south, 8 south-west, 16 west, 0 no lower neighbour) are
    ''' ValleyD8.
    ''' </summary>
    Friend Shared ReadOnly Valley As Single(,) = {{5, 4, 5}, {4, 3, 4}, {3, 2, 3}}
    Friend Shared ReadOnly ValleyD8 As Single(,) = {{2, 4, 8}, {2, 4, 8}, {1, 0, 16}}

    ''' <summary>
    ''' A 3 x 3 pit: 1 in the middle, 5 around it.
    ''' </summary>
    Private Shared Function Pit(ByVal dir As String) As clsRaster
        Return SurfaceData.Grid(dir, "pit", SurfaceData.Make(3, 3, Function(r, c) If(r = 1 And c = 1, 1, 5)))
    End Function

    ''' <summary>
    ''' A plane falling 10 per column to the east.
    ''' </summary>
    Private Shared Function EastPlane(ByVal dir As String) As clsRaster
        Return SurfaceData.Grid(dir, "plane", SurfaceData.Make(3, 3, Function(r, c) 30 - 10 * c))
    End Function

    <Fact>
    Public Sub NoFlow_MarksOnlyThePit()
        Dim dir As String = TestData.NewTempDir()
        Dim dem As clsRaster = Pit(dir)
        Dim outR As clsRaster = SurfaceData.OutGrid(dir, "nf", dem, -32768, OSGeo.GDAL.DataType.GDT_Int16)

        Assert.Equal(1, RasterFlowTools.ETR_NoFlowAreas(dem, outR, Nothing))
        ' 2: every neighbour is higher; edge cells have no full neighbourhood and stay nodata.
        Assert.Equal(SurfaceData.Make(3, 3, Function(r, c) If(r = 1 And c = 1, 2, -32768)), SurfaceData.Cells(outR))
    End Sub

    <Fact>
    Public Sub FillDepressions_RaisesThePitToItsRimPlusTheMinimumRise()
        Dim dir As String = TestData.NewTempDir()
        Dim dem As clsRaster = Pit(dir)
        Dim outR As clsRaster = SurfaceData.OutGrid(dir, "fill", dem, -3.4028234663852886E+38)

        Assert.True(RasterFlowTools.ETR_FillDepressions(dem, outR, Nothing))
        Dim filled As Single(,) = SurfaceData.Cells(outR)
        Assert.InRange(filled(1, 1), 5.000001F, 5.001F)
        filled(1, 1) = 5
        Assert.Equal(SurfaceData.Make(3, 3, Function(r, c) 5), filled)
    End Sub

    <Fact>
    Public Sub FlowDirD8_ValleyGivesTheSteepestDownhillCode()
        Dim dir As String = TestData.NewTempDir()
        Dim dem As clsRaster = SurfaceData.Grid(dir, "dem", Valley)
        Dim outR As clsRaster = SurfaceData.OutGrid(dir, "d8", dem, Integer.MinValue, OSGeo.GDAL.DataType.GDT_Int32)

        Assert.True(D8Flow.ETR_FlowDirD8(dem, outR, Nothing))
        Assert.Equal(ValleyD8, SurfaceData.Cells(outR))
    End Sub

    <Fact>
    Public Sub FlowAccD8_OutletCollectsEveryCell()
        Dim dir As String = TestData.NewTempDir()
        Dim d8 As clsRaster = SurfaceData.Grid(dir, "d8", ValleyD8, 10, Integer.MinValue, OSGeo.GDAL.DataType.GDT_Int32)
        Dim outR As clsRaster = SurfaceData.OutGrid(dir, "acc", d8, Single.MinValue)

        Assert.True(D8Flow.ETR_FlowAccD8(d8, outR, Nothing))
        ' The middle cell drains the three above it; the outlet all nine.
        Assert.Equal(New Single(,) {{1, 1, 1}, {1, 4, 1}, {1, 9, 1}}, SurfaceData.Cells(outR))
    End Sub

    <Fact>
    Public Sub FlowDirDinf_PlaneFallingEastGivesBearing90()
        Dim dir As String = TestData.NewTempDir()
        Dim dem As clsRaster = EastPlane(dir)
        Dim outR As clsRaster = SurfaceData.OutGrid(dir, "dinf", dem, -9999)

        Assert.True(DinfFlowTools.ETR_FlowDirDinf(dem, outR, Nothing))
        ' The east column has no lower neighbour: 0.
        Assert.Equal(SurfaceData.Make(3, 3, Function(r, c) If(c < 2, 90, 0)), SurfaceData.Cells(outR))
    End Sub

    <Fact>
    Public Sub FlowAccDinf_EastBearingsAccumulateAlongEachRow()
        Dim dir As String = TestData.NewTempDir()
        Dim dinf As clsRaster = SurfaceData.Grid(dir, "dinf", SurfaceData.Make(3, 3, Function(r, c) If(c < 2, 90, 0)))
        Dim outR As clsRaster = SurfaceData.OutGrid(dir, "acc", dinf, Single.MinValue)

        Assert.True(DinfFlowTools.ETR_FlowAccDinf(dinf, outR, Nothing))
        Assert.Equal(SurfaceData.Make(3, 3, Function(r, c) c + 1), SurfaceData.Cells(outR))

        ' A west-running row longer than the recursion limit: the chain from the east end stops
        ' at the limit, and a repeated scan carries it on to column 0.
        Dim n As Integer = Utilities.MaxRecursionDepth + 100
        Dim west As clsRaster = SurfaceData.Grid(dir, "west", SurfaceData.Make(1, n, Function(r, c) If(c > 0, 270, 0)))
        Dim accW As clsRaster = SurfaceData.OutGrid(dir, "accw", west, Single.MinValue)
        Assert.True(DinfFlowTools.ETR_FlowAccDinf(west, accW, Nothing))
        Assert.Equal(SurfaceData.Make(1, n, Function(r, c) n - c), SurfaceData.Cells(accW))
    End Sub

    <Fact>
    Public Sub FlowAccDinf_WithD8Raster_StopsWhereTheTempRasterDriverIsHidden()
        ' With a D8 raster the job takes ETR_FlowAccDinfM, which always works through a temporary
        ' raster whose driver comes from a hidden string (README).
        Dim dir As String = TestData.NewTempDir()
        Dim dinf As clsRaster = SurfaceData.Grid(dir, "dinf", New Single(,) {{112.5, 0}, {0, 0}})
        Dim d8r As clsRaster = SurfaceData.Grid(dir, "d8", New Single(,) {{1, 0}, {0, 0}}, 10, NoInt, OSGeo.GDAL.DataType.GDT_Int32)

        Assert.False(DinfFlowTools.ETR_FlowAccDinfM(dinf, SurfaceData.OutGrid(dir, "acc", dinf, Single.MinValue), 1, d8r, Nothing))
    End Sub
End Class
