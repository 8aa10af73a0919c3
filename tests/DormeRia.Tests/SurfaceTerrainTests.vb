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

    <Fact>
    Public Sub Slope_PlaneRisingOneInOne()
        Assert.Equal(45, Run(RampEast, Function(i, o) RasterTools2.ETR_Slope(i, o, True, Nothing))(1, 1), 4)
        ' Without bDegrees: percent rise.
        Assert.Equal(100, Run(RampEast, Function(i, o) RasterTools2.ETR_Slope(i, o, False, Nothing))(1, 1), 4)
    End Sub

    <Fact>
    Public Sub Aspect_PlaneRisingEastFacesWest()
        Assert.Equal(270, Run(RampEast, Function(i, o) RasterTools2.ETR_Aspect(i, o, Nothing))(1, 1), 4)
    End Sub

    <Fact>
    Public Sub Hillshade_FlatGroundIsTheSineOfTheSunAltitude()
        Dim shade As Single(,) = Run(SurfaceData.Make(3, 3, Function(r, c) 7), Function(i, o) RasterTools2.ETR_Hillshade(i, o, 315, 30, Nothing))
        Assert.Equal(0.5, shade(1, 1), 5)
    End Sub

    <Fact>
    Public Sub Curvature_ProfileOfAValleyAcrossTheColumns()
        ' Columns 0, 0, 20: D = 20 / 20 = 1, F = (0 + 20) / 2 / 100 = 0.1, G = 0; profile =
        ' -200 * (F + G) = -20. An unknown option leaves 0.
        Dim valley As Single(,) = SurfaceData.Make(3, 3, Function(r, c) If(c = 2, 20, 0))
        Assert.Equal(-20, Run(valley, Function(i, o) RasterTools2.ETR_RasterCurvature(i, o, "profile", Nothing))(1, 1), 4)
        Assert.Equal(0, Run(valley, Function(i, o) RasterTools2.ETR_RasterCurvature(i, o, "other", Nothing))(1, 1))
    End Sub

    <Fact>
    Public Sub Smooth_SpikeIsSpreadWithTheWindowWeights()
        ' Centre weight 6, neighbours 4 (straight) and 4 / sqrt(2) (diagonal): 100 * 6 / 33.31.
        Dim spike As Single(,) = SurfaceData.Make(3, 3, Function(r, c) If(r = 1 And c = 1, 100, 0))
        Assert.Equal(600 / (22 + 16 / Math.Sqrt(2)), Run(spike, Function(i, o) RasterTools2.ETR_RasterSmooth(i, o, 3, Nothing))(1, 1), 3)
    End Sub

    <Fact>
    Public Sub CleanBoundaries_LoneCellTakesTheMajority()
        Dim lone As Single(,) = SurfaceData.Make(3, 3, Function(r, c) If(r = 1 And c = 1, 5, 1))
        Assert.Equal(SurfaceData.Make(3, 3, Function(r, c) 1), Run(lone, Function(i, o) RasterTools2.ETR_RasterCleanBoundaries(i, o, Nothing)))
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
