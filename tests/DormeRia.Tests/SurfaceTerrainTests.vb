''' <summary>
''' Jobs etSlope, etAspect, etHillShade, etRasterCurve, etRasterSmooth, etCleanBoundariesRaster,
''' etinvertInputData, etChangeRasterType and etFocalStats (DormeRia.gCommon) behind the licence
''' gate: the RasterTools2 engines, with a Float32 output (nodata Single.MinValue) as the entry
''' functions create it, on 3 x 3 grids of 10 m cells.
''' </summary>
Public Class SurfaceTerrainTests

    ''' <summary>
    ''' Runs one engine on cells and returns the output cells.
    ''' </summary>
    Private Shared Function Run(ByVal cells As Single(,), ByVal engine As Func(Of clsRaster, clsRaster, Boolean)) As Single(,)
        Dim dir As String = TestData.NewTempDir()
        Dim inR As clsRaster = SurfaceData.Grid(dir, "in", cells)
        Dim outR As clsRaster = SurfaceData.OutGrid(dir, "out", inR, Single.MinValue)
        Assert.True(engine(inR, outR))
        Return SurfaceData.Cells(outR)
    End Function

    ''' <summary>
    ''' Rising 10 per column to the east: a 45 degree slope facing west.
    ''' </summary>
    Private Shared ReadOnly RampEast As Single(,) = SurfaceData.Make(3, 3, Function(r, c) 10 * c)
    Private Shared ReadOnly RampNorth As Single(,) = SurfaceData.Make(3, 3, Function(r, c) 10 * (2 - r))
    Private Shared ReadOnly RampSouth As Single(,) = SurfaceData.Make(3, 3, Function(r, c) 10 * r)

    <Fact>
    Public Sub Slope_PlaneRisingOneInOne()
        Assert.Equal(45, Run(RampEast, Function(i, o) RasterTools2.ETR_Slope(i, o, True, Nothing))(1, 1), 4)
        ' Without bDegrees: percent rise.
        Assert.Equal(100, Run(RampEast, Function(i, o) RasterTools2.ETR_Slope(i, o, False, Nothing))(1, 1), 4)
    End Sub

    <Fact>
    Public Sub Aspect_PlaneRisingEastFacesWest()
        Assert.Equal(270, Run(RampEast, Function(i, o) RasterTools2.ETR_Aspect(i, o, Nothing))(1, 1), 4)
        ' Rising to the north faces south, rising to the south faces north; only level ground is -1.
        Assert.Equal(180, Run(RampNorth, Function(i, o) RasterTools2.ETR_Aspect(i, o, Nothing))(1, 1), 4)
        Assert.Equal(0, Run(RampSouth, Function(i, o) RasterTools2.ETR_Aspect(i, o, Nothing))(1, 1) Mod 360, 4)
        Assert.Equal(-1, Run(SurfaceData.Make(3, 3, Function(r, c) 7), Function(i, o) RasterTools2.ETR_Aspect(i, o, Nothing))(1, 1))
    End Sub

    <Fact>
    Public Sub Hillshade_FlatGroundIsTheSineOfTheSunAltitude()
        Dim shade As Single(,) = Run(SurfaceData.Make(3, 3, Function(r, c) 7), Function(i, o) RasterTools2.ETR_Hillshade(i, o, 315, 30, Nothing))
        Assert.Equal(0.5, shade(1, 1), 5)
        ' A 45 degree slope facing the sun (south, then north) at 45 degrees is fully lit.
        Assert.Equal(1, Run(RampNorth, Function(i, o) RasterTools2.ETR_Hillshade(i, o, 180, 45, Nothing))(1, 1), 5)
        Assert.Equal(1, Run(RampSouth, Function(i, o) RasterTools2.ETR_Hillshade(i, o, 0, 45, Nothing))(1, 1), 5)
    End Sub

    <Fact>
    Public Sub Curvature_ProfileOfAValleyAcrossTheColumns()
        ' Columns 0, 0, 20: D = 20 / 20 = 1, F = (0 + 20) / 2 / 100 = 0.1, G = 0; profile =
        ' -200 * (F + G) = -20. An unknown option leaves 0.
        Dim valley As Single(,) = SurfaceData.Make(3, 3, Function(r, c) If(c = 2, 20, 0))
        Assert.Equal(-20, Run(valley, Function(i, o) RasterTools2.ETR_RasterCurvature(i, o, "profile", Nothing))(1, 1), 4)
        Assert.Equal(0, Run(valley, Function(i, o) RasterTools2.ETR_RasterCurvature(i, o, "other", Nothing))(1, 1))
        ' The bowl z = (c - 2)^2 + (r - 2)^2: the diagonal cells (D = -E) curve as the others do.
        Dim bowl As Single(,) = Run(SurfaceData.Make(5, 5, Function(r, c) (c - 2) ^ 2 + (r - 2) ^ 2), Function(i, o) RasterTools2.ETR_RasterCurvature(i, o, "gaussian", Nothing))
        Assert.NotEqual(0, bowl(1, 3))
        Assert.Equal(New Single() {bowl(1, 3), bowl(1, 3)}, New Single() {bowl(1, 1), bowl(3, 3)})
    End Sub

    <Fact>
    Public Sub Smooth_SpikeIsSpreadWithTheWindowWeights()
        ' Centre weight 6, neighbours 4 (straight) and 4 / sqrt(2) (diagonal): 100 * 6 / 33.31; an
        ' integer input keeps the fraction in the Float32 output.
        Dim dir As String = TestData.NewTempDir()
        Dim inR As clsRaster = SurfaceData.Grid(dir, "in", SurfaceData.Make(3, 3, Function(r, c) If(r = 1 And c = 1, 100, 0)), 10, -9999, OSGeo.GDAL.DataType.GDT_Int16)
        Dim outR As clsRaster = SurfaceData.OutGrid(dir, "out", inR, -3.4028234663852886E+38)
        Assert.True(RasterTools2.ETR_RasterSmooth(inR, outR, 3, Nothing))
        Assert.Equal(600 / (22 + 16 / Math.Sqrt(2)), SurfaceData.Cells(outR)(1, 1), 4)
    End Sub

    <Fact>
    Public Sub CleanBoundaries_LoneCellTakesTheMajority()
        Dim lone As Single(,) = SurfaceData.Make(3, 3, Function(r, c) If(r = 1 And c = 1, 5, 1))
        Assert.Equal(SurfaceData.Make(3, 3, Function(r, c) 1), Run(lone, Function(i, o) RasterTools2.ETR_RasterCleanBoundaries(i, o, Nothing)))
        ' Classes 1 | 2 with a lone 2 among the 1s, on a Byte raster with nodata 255: only the lone
        ' cell changes.
        Dim dir As String = TestData.NewTempDir()
        Dim two As Single(,) = SurfaceData.Make(5, 5, Function(r, c) If(c >= 3 Or (r = 2 And c = 1), 2, 1))
        Dim inR As clsRaster = SurfaceData.Grid(dir, "in", two, 10, 255, OSGeo.GDAL.DataType.GDT_Byte)
        Dim outR As clsRaster = SurfaceData.OutGrid(dir, "out", inR, 255, OSGeo.GDAL.DataType.GDT_Byte)
        Assert.True(RasterTools2.ETR_RasterCleanBoundaries(inR, outR, Nothing))
        Assert.Equal(SurfaceData.Make(5, 5, Function(r, c) If(c >= 3, 2, 1)), SurfaceData.Cells(outR))
    End Sub

    <Fact>
    Public Sub Invert_ValuesMirroredBetweenMinimumAndMaximum()
        Dim dir As String = TestData.NewTempDir()
        Dim inR As clsRaster = SurfaceData.Grid(dir, "in", New Single(,) {{10, 20}, {-9999, 50}})
        Dim outR As clsRaster = SurfaceData.OutGrid(dir, "out", inR, -1)

        Assert.True(RasterTools2.ETR_RasterInvert(inR, outR, Nothing))
        Assert.Equal(New Single(,) {{50, 40}, {-1, 10}}, SurfaceData.Cells(outR))
        ' A band whose range is 0..0 counts as having no statistics.
        Dim zeros As clsRaster = SurfaceData.Grid(dir, "zero", New Single(,) {{0, 0}, {0, 0}})
        Assert.False(RasterTools2.ETR_RasterInvert(zeros, SurfaceData.OutGrid(dir, "out0", zeros, -1), Nothing))
    End Sub

    <Fact>
    Public Sub ChangeType_CopiesValuesAndSwapsNoData()
        Dim dir As String = TestData.NewTempDir()
        Dim inR As clsRaster = SurfaceData.Grid(dir, "in", New Single(,) {{1, 2}, {-9999, 300}})
        Dim outR As clsRaster = SurfaceData.OutGrid(dir, "out", inR, -32768, OSGeo.GDAL.DataType.GDT_Int16)

        Assert.True(RasterTools2.ETR_RasterChangeDataType(inR, outR, Nothing))
        Assert.Equal(New Single(,) {{1, 2}, {-32768, 300}}, SurfaceData.Cells(outR))
    End Sub

    <Fact>
    Public Sub FocalMedian_MiddleValueOrMeanOfTheTwoMiddleValues()
        Dim nine As Single(,) = {{1, 2, 3}, {4, 5, 6}, {7, 8, 9}}
        Dim med As Single(,) = Run(nine, Function(i, o) RasterTools2.ETR_FocalStatistics(i, o, "median", "square", 3, Nothing))
        ' Centre: 1..9 gives 5; corner {1, 2, 4, 5} gives 3; top edge {1..6} gives 3.5.
        Assert.Equal(New Single() {5, 3, 3.5F}, New Single() {med(1, 1), med(0, 0), med(0, 1)})
    End Sub
End Class
