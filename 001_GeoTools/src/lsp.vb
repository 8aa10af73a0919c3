''' <summary>
''' The tool codes of the command line (first argument) and the separator of the parameter list
''' (second argument). Each code is a fixed number that selects one Case of ToolRunner.Main.
''' </summary>
Module lsp

    Public Const etAsciiFeaturesToRaster As Integer = 1
    Public Const etAsciiTINToRaster As Integer = 2
    Public Const etAsciiFeaturesTo3DRaster As Integer = 3
    Public Const etEsriTinToPolygon3DTin As Integer = 4
    Public Const etPolygon3DTinToEsriTin As Integer = 5
    Public Const etFeaturesTo3DETTin As Integer = 6
    Public Const etFeaturesTo3DTin As Integer = 7
    Public Const etEsriTinToEdges As Integer = 8
    Public Const et3DTinToEdges As Integer = 9
    Public Const etEsriTinToNodes As Integer = 10
    Public Const etPolygon3DTinToNodes As Integer = 11
    Public Const etEsriDataToPeakAndSink As Integer = 12
    Public Const et3DTinToPeakAndSink As Integer = 13
    Public Const etEsriTinToEdgePolygon As Integer = 14
    Public Const etContJSpline As Integer = 15
    Public Const etPoint2Density As Integer = 16
    Public Const etPoint2IDW As Integer = 17
    Public Const etASCII2EsriT As Integer = 18
    Public Const etEsriPT2ASCII As Integer = 19
    Public Const etEdit3DTIN As Integer = 20
    Public Const etEditPJ As Integer = 21
    Public Const etEucDist As Integer = 22
    Public Const etEucDir As Integer = 23
    Public Const etEucAlloc As Integer = 24
    Public Const etWeightedVoronoi As Integer = 25
    Public Const etCostAllocSource As Integer = 26
    Public Const etCostDistSource As Integer = 27
    Public Const etCostAlloc As Integer = 28
    Public Const etcostDist As Integer = 29
    Public Const etSlope As Integer = 30
    Public Const etAspect As Integer = 31
    Public Const etHillShade As Integer = 32
    Public Const etRaster2Cont As Integer = 33
    Public Const etViewShed As Integer = 34
    Public Const etRasterCutFill As Integer = 35
    Public Const etRasterVolume As Integer = 36
    Public Const etRasterCurve As Integer = 37
    Public Const etRasterClipEnv As Integer = 38
    Public Const etRasterClipPG As Integer = 39
    Public Const etRasterErase As Integer = 40
    Public Const etRasterSmooth As Integer = 41
    Public Const etCleanBoundariesRaster As Integer = 42
    Public Const etCreateConstantRaster As Integer = 43
    Public Const etCreateRandomRaster As Integer = 44
    Public Const etChangeRasterType As Integer = 45
    Public Const etinvertInputData As Integer = 46
    Public Const etResampleRaster As Integer = 47
    Public Const etFocalStats As Integer = 48
    Public Const etPointStats As Integer = 49
    Public Const etZonalStats As Integer = 50
    Public Const etCalcRasterMath As Integer = 51
    Public Const etChangeNoData As Integer = 52
    Public Const etNoFlow As Integer = 53
    Public Const etFillDepressions As Integer = 54
    Public Const etFlowDirD8 As Integer = 55
    Public Const etFlowDirDinf As Integer = 56
    Public Const etFlowAccumD8 As Integer = 57
    Public Const etFlowAccumDinf As Integer = 58
    Public Const etOutletsSnap As Integer = 59
    Public Const etSnap2Network As Integer = 60
    Public Const etStrahlerOrder As Integer = 61
    Public Const etStreamLink As Integer = 62
    Public Const etStreamFeat As Integer = 63
    Public Const etWaterShedMaker As Integer = 64
    Public Const etWaterSheds As Integer = 65
    Public Const etStreamsDelin As Integer = 66
    Public Const etPointWatershed As Integer = 67
    Public Const etflowTrace As Integer = 68

    ''' <summary>
    ''' Characters of the command line.
    ''' </summary>
    Public NotInheritable Class [Char]
        ''' <summary>
        ''' Joins the values of the parameter list.
        ''' </summary>
        Public Const Comma As String = ","
    End Class

    ''' <summary>
    ''' Reads a number of the parameter list the same way in every culture: "." is the decimal
    ''' sign, with an optional sign and exponent and surrounding blanks. A text that is no such
    ''' number raises an exception, as the CDbl calls do on bad text.
    ''' </summary>
    Public Function ParseDouble(ByVal sValue As String) As Double
        Return Double.Parse(sValue, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)
    End Function

End Module
