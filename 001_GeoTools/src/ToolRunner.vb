''' <summary>
''' Command-line dispatcher: Main takes exactly four arguments (a tool id, one string packing all of
''' that tool's inputs, a Boolean and an integer) and runs the one routine in DormeRia's gCommon,
''' gCommon_H or tCommon that the id selects. The packed string is split into an array whose length
''' must equal the count the selected routine expects. Each item is then passed on as text or
''' converted by position to Double, Boolean, Integer, Short or Single. The Boolean and integer
''' arguments are kept in module fields and handed on to the routines, the integer to every call.
''' Results come back as the process exit code: 1000099 when an argument or item count is wrong,
''' otherwise any nonzero value the routine returned.
''' </summary>
Module ToolRunner

    ''' <summary>
    ''' Kept as the raw first argument text rather than a number; the Select Case in Main compares
    ''' this string against the lsp tool constants.
    ''' </summary>
    Dim gTool As String ' Variable to contain the tool name
    ''' <summary>
    ''' Reaches the tCommon routines in the position just before gLoadToArc, except
    ''' tiFeaturesTo3DTin and tiFeaturesTo3DETTin; those two, and every gCommon and gCommon_H call,
    ''' get a literal True in that position instead, so this argument has no effect on them.
    ''' </summary>
    Dim gToolBool As Boolean ' Variable to contain a bool if the tool does not use 2 outputs (inside and outside)
    ''' <summary>
    ''' Passed as the last argument of every tool call, so it has to be assigned before the Select
    ''' Case runs.
    ''' </summary>
    Dim gLoadToArc As Integer 'Contains bool if gLoadToArc

    ''' <summary>
    ''' Runs exactly one tool per process. Input is checked at two levels: the command-line argument
    ''' count first, then the item count for the chosen tool. If either check fails, no routine is
    ''' called and the exit code becomes 1000099. An id that matches no Case runs nothing and leaves
    ''' the exit code at its default of zero. Conversion errors from CBool, CInt, CShort, CDbl and
    ''' the implicit conversions are not caught here, so they propagate out of Main.
    ''' </summary>
    Public Sub Main()

        ' Only assigned when a routine actually runs. When an item-count check fails it stays 0,
        ' so the 1000099 set in that Else survives the final check.
        Dim iRet As Integer 'hold the code returned from the tool (exit code)

        ' All four positions are read by index below, so any other count must stop here, before
        ' anything is indexed or any module field is assigned.
        If My.Application.CommandLineArgs.Count <> 4 Then
            Environment.ExitCode = 1000099 'Invalid number of input parameters
            Exit Sub
        End If

        gTool = My.Application.CommandLineArgs(0)
        'Run the tool

        Dim tmpStr As String = My.Application.CommandLineArgs(1)

        ' Every input of a tool travels in this one argument, split on lsp.Char.Comma with no
        ' trimming. An item that itself contains the separator becomes extra items and fails the
        ' length check. For example, three separated items give a three-element array, which
        ' etAsciiTINToRaster accepts and etAsciiFeaturesTo3DRaster rejects.
        Dim lstInputs() As String = Split(tmpStr, lsp.Char.Comma)
        ' Implicit String-to-Boolean conversion, so the text must be something CBool accepts, such
        ' as True, False or a number (nonzero gives True); anything else throws
        ' InvalidCastException.
        gToolBool = My.Application.CommandLineArgs(2)

        ' Implicit String-to-Integer conversion: non-numeric text throws, and fractional text is
        ' rounded to the nearest integer.
        gLoadToArc = My.Application.CommandLineArgs(3)

        Dim iTool As Integer = gTool

        ' Every Case follows one pattern. It compares lstInputs.Length for equality with the exact
        ' count the routine needs, then converts items by position and stores the routine's return
        ' in iRet; on a mismatch it sets 1000099 instead. When adding or changing a tool, keep
        ' that count equal to the highest index used plus one, or the call indexes past the array.
        Select Case gTool

            'Raster Conversion
            'from Features to Raster
            Case lsp.etAsciiFeaturesToRaster
                ' Ten items: indexes 2 and 5 to 8 go through ParseDouble, index 9 through CBool,
                ' and indexes 0, 1, 3 and 4 are passed as text.
                If lstInputs.Length = 10 Then
                    iRet = DormeRia.gCommon.giFeaturesToRaster(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), lstInputs(3), lstInputs(4), ParseDouble(lstInputs(5)), ParseDouble(lstInputs(6)), ParseDouble(lstInputs(7)), ParseDouble(lstInputs(8)), CBool(lstInputs(9)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

                'From Tin to Raster
            Case lsp.etAsciiTINToRaster
                If lstInputs.Length = 3 Then
                    ' Only the third item is numeric; the first two are passed through as text
                    ' unchanged.
                    iRet = DormeRia.gCommon.giTinToRaster(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), True, gLoadToArc)

                Else
                    Environment.ExitCode = 1000099
                End If

                'From ASCII features to 3D raster
            Case lsp.etAsciiFeaturesTo3DRaster
                If lstInputs.Length = 4 Then
                    ' Four items, of which only index 3 is parsed as a Double.
                    iRet = DormeRia.gCommon.giFeaturesTo3DRaster(lstInputs(0), lstInputs(1), lstInputs(2), ParseDouble(lstInputs(3)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

                'From ESRI Tin to 3D polygon
            Case lsp.etEsriTinToPolygon3DTin
                If lstInputs.Length = 2 Then
                    ' Takes two items only; the remaining parameters come from the third and
                    ' fourth command-line arguments through gToolBool and gLoadToArc.
                    iRet = DormeRia.tCommon.tiESRITin2PolygonZTin(lstInputs(0), lstInputs(1), gToolBool, gLoadToArc)

                Else
                    Environment.ExitCode = 1000099
                End If

                'From 3D polygon to ESRI Tin
            Case lsp.etPolygon3DTinToEsriTin
                If lstInputs.Length = 3 Then
                    ' Index 2 is parsed as a Double; the other two items are text.
                    iRet = DormeRia.tCommon.tiPolygonZTin2ESRITin(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), gToolBool, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

                'From Features to 3D Tin
            Case lsp.etFeaturesTo3DTin
                If lstInputs.Length = 4 Then
                    ' Passes True where most tCommon calls pass gToolBool, so the third
                    ' command-line argument does not reach this routine; index 3 is converted with
                    ' CBool.
                    iRet = DormeRia.tCommon.tiFeaturesTo3DTin(lstInputs(0), lstInputs(1), lstInputs(2), CBool(lstInputs(3)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

                'From Features to 3DETTin
            Case lsp.etFeaturesTo3DETTin
                If lstInputs.Length = 5 Then
                    ' Five items: index 3 through CBool and index 4 through ParseDouble, with True
                    ' again in the position other tCommon calls give to gToolBool.
                    iRet = DormeRia.tCommon.tiFeaturesTo3DETTin(lstInputs(0), lstInputs(1), lstInputs(2), CBool(lstInputs(3)), ParseDouble(lstInputs(4)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

                ''from ESRI Tin to Edges shapefile
            Case lsp.etEsriTinToEdges
                If lstInputs.Length = 3 Then
                    ' All three items are passed as text, with no numeric conversion.
                    iRet = DormeRia.tCommon.tiEdgesFromESRITin(lstInputs(0), lstInputs(1), lstInputs(2), gToolBool, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

                'From 3D polygon to Edges shapefile
            Case lsp.et3DTinToEdges
                If lstInputs.Length = 3 Then
                    ' Three items, the last parsed as a Double; the same layout as the polygon-TIN
                    ' nodes case below.
                    iRet = DormeRia.tCommon.tiEdgesFromPolygonZTin(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), gToolBool, gLoadToArc)

                Else
                    Environment.ExitCode = 1000099
                End If

                'From ESRI Tin to Nodes shapefile
            Case lsp.etEsriTinToNodes
                If lstInputs.Length = 2 Then
                    ' Two text items.
                    iRet = DormeRia.tCommon.tiNodesFromESRITin(lstInputs(0), lstInputs(1), gToolBool, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

                'From 3D polygon TIN to Nodes shapefile
            Case lsp.etPolygon3DTinToNodes
                If lstInputs.Length = 3 Then
                    iRet = DormeRia.tCommon.tiNodesFromPolygonZTin(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), gToolBool, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

                'From ESRI Tin to Peak and Sink points
            Case lsp.etEsriDataToPeakAndSink
                If lstInputs.Length = 3 Then
                    ' Index 2 goes through CBool, so it must be True, False or numeric text.
                    iRet = DormeRia.tCommon.tiPeaksAndSinksFromESRITin(lstInputs(0), lstInputs(1), CBool(lstInputs(2)), gToolBool, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

                'From Polygon to Peak & Sink
            Case lsp.et3DTinToPeakAndSink
                If lstInputs.Length = 4 Then
                    ' Index 2 is converted with CDbl, not ParseDouble, so its text is read under
                    ' the current culture's number format; index 3 goes through CBool.
                    iRet = DormeRia.tCommon.tiPeaksAndSinksFromPolygonZTin(lstInputs(0), lstInputs(1), CDbl(lstInputs(2)), CBool(lstInputs(3)), gToolBool, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

                'From Tin to breakline polygons
            Case lsp.etEsriTinToEdgePolygon
                If lstInputs.Length = 3 Then
                    ' Index 2 is also converted with CDbl rather than ParseDouble.
                    iRet = DormeRia.tCommon.tiBuildPolygonsN(lstInputs(0), lstInputs(1), CDbl(lstInputs(2)), gToolBool, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

                'From contours to raster
            Case lsp.etContJSpline
                If lstInputs.Length = 4 Then
                    ' Four items: index 2 is parsed as a Double, and index 3 stays text.
                    iRet = DormeRia.gCommon.giContoursToRaster(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), lstInputs(3), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

                'From Point to Density raster
            Case lsp.etPoint2Density
                If lstInputs.Length = 6 Then
                    ' Six items: three text items followed by three values parsed as Doubles.
                    iRet = DormeRia.gCommon.giDensityRaster(lstInputs(0), lstInputs(1), lstInputs(2), ParseDouble(lstInputs(3)), ParseDouble(lstInputs(4)), ParseDouble(lstInputs(5)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

                'From point to IDW raster
            Case lsp.etPoint2IDW
                If lstInputs.Length = 7 Then
                    ' Seven items. CInt on index 5 rounds ties to the nearest even number, so
                    ' "2.5" gives 2 and "3.5" gives 4, and it throws on non-numeric text.
                    iRet = DormeRia.gCommon.giIDW(lstInputs(0), lstInputs(1), lstInputs(2), ParseDouble(lstInputs(3)), ParseDouble(lstInputs(4)), CInt(lstInputs(5)), ParseDouble(lstInputs(6)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etASCII2EsriT
                If lstInputs.Length = 4 Then
                    ' Four items: index 2 is parsed as a Double, and index 3 is passed as text.
                    iRet = DormeRia.tCommon.tiCreateESRITin(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), lstInputs(3), gToolBool, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etEsriPT2ASCII
                If lstInputs.Length = 3 Then
                    ' Three items, the third parsed as a Double.
                    iRet = DormeRia.tCommon.tiCreatePolygonZTin(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), gToolBool, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etEdit3DTIN
                If lstInputs.Length = 5 Then
                    ' Five items: text at indexes 0 to 2 and 4, with only index 3 parsed as a
                    ' Double.
                    iRet = DormeRia.tCommon.tiModifyESRITin(lstInputs(0), lstInputs(1), lstInputs(2), ParseDouble(lstInputs(3)), lstInputs(4), gToolBool, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etEditPJ
                If lstInputs.Length = 5 Then
                    ' Five items: the last two are both parsed as Doubles.
                    iRet = DormeRia.tCommon.tiModifyPolygonZTin(lstInputs(0), lstInputs(1), lstInputs(2), ParseDouble(lstInputs(3)), ParseDouble(lstInputs(4)), gToolBool, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

                'Raster Analysis
            Case lsp.etEucDist
                If lstInputs.Length = 3 Then
                    ' Three items; the distance, direction and allocation cases below share this
                    ' layout, and allocation adds a fourth text item.
                    iRet = DormeRia.gCommon.giEucledeanDistance(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etEucDir
                If lstInputs.Length = 3 Then
                    iRet = DormeRia.gCommon.giEucledeanDirection(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etEucAlloc
                If lstInputs.Length = 4 Then
                    iRet = DormeRia.gCommon.giEucledeanAllocation(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), lstInputs(3), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etWeightedVoronoi
                If lstInputs.Length = 6 Then
                    ' Six items: four text items, then two Doubles at indexes 4 and 5.
                    iRet = DormeRia.gCommon.giWeightedVoronoi(lstInputs(0), lstInputs(1), lstInputs(2), lstInputs(3), ParseDouble(lstInputs(4)), ParseDouble(lstInputs(5)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etCostAllocSource
                If lstInputs.Length = 6 Then
                    ' Same layout as the weighted Voronoi case: four text items and two Doubles.
                    iRet = DormeRia.gCommon.giCostAllocSource(lstInputs(0), lstInputs(1), lstInputs(2), lstInputs(3), ParseDouble(lstInputs(4)), ParseDouble(lstInputs(5)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etCostDistSource
                If lstInputs.Length = 5 Then
                    ' Five items: three text items, then two Doubles.
                    iRet = DormeRia.gCommon.giCostDistSource(lstInputs(0), lstInputs(1), lstInputs(2), ParseDouble(lstInputs(3)), ParseDouble(lstInputs(4)), True, gLoadToArc)

                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etCostAlloc
                If lstInputs.Length = 5 Then
                    ' Five items: index 3 is parsed as a Double and index 4 is passed as text.
                    iRet = DormeRia.gCommon.giCostAllocRaster(lstInputs(0), lstInputs(1), lstInputs(2), ParseDouble(lstInputs(3)), lstInputs(4), True, gLoadToArc)

                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etcostDist
                If lstInputs.Length = 4 Then
                    ' Four items, only the last numeric.
                    iRet = DormeRia.gCommon.giCostDistRaster(lstInputs(0), lstInputs(1), lstInputs(2), ParseDouble(lstInputs(3)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etSlope
                If lstInputs.Length = 3 Then
                    ' Index 2 goes through CBool.
                    iRet = DormeRia.gCommon.giSlopeRaster(lstInputs(0), lstInputs(1), CBool(lstInputs(2)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etAspect
                If lstInputs.Length = 2 Then
                    ' Two text items and no numeric conversion.
                    iRet = DormeRia.gCommon.giAspectRaster(lstInputs(0), lstInputs(1), True, gLoadToArc)

                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etHillShade
                If lstInputs.Length = 4 Then
                    ' Four items: the last two are parsed as Doubles.
                    iRet = DormeRia.gCommon.giHillshadeRaster(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), ParseDouble(lstInputs(3)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etRaster2Cont
                If lstInputs.Length = 6 Then
                    ' Six items. CShort on index 4 accepts only values from -32768 to 32767 and
                    ' throws OverflowException beyond that; index 5 goes through CBool.
                    iRet = DormeRia.gCommon.giRasterToContours(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), ParseDouble(lstInputs(3)), CShort(lstInputs(4)), CBool(lstInputs(5)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etViewShed
                If lstInputs.Length = 9 Then
                    ' Nine items: text at indexes 0 to 3, Doubles at 4 and 6 to 8, and CBool at 5.
                    iRet = DormeRia.gCommon.giViewshedRaster(lstInputs(0), lstInputs(1), lstInputs(2), lstInputs(3), ParseDouble(lstInputs(4)), _
                    CBool(lstInputs(5)), ParseDouble(lstInputs(6)), ParseDouble(lstInputs(7)), ParseDouble(lstInputs(8)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etRasterCutFill
                If lstInputs.Length = 4 Then
                    ' Four text items passed straight through.
                    iRet = DormeRia.gCommon.giRasterCutFillPg(lstInputs(0), lstInputs(1), lstInputs(2), lstInputs(3), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etRasterVolume
                If lstInputs.Length = 5 Then
                    ' Five items: four text items and a Double at index 4.
                    iRet = DormeRia.gCommon.giRasterVolume(lstInputs(0), lstInputs(1), lstInputs(2), lstInputs(3), ParseDouble(lstInputs(4)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etRasterCurve
                If lstInputs.Length = 3 Then
                    iRet = DormeRia.gCommon.giRasterCurvature(lstInputs(0), lstInputs(1), lstInputs(2), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etRasterClipEnv
                If lstInputs.Length = 6 Then
                    ' Six items: two text items followed by four Doubles.
                    iRet = DormeRia.gCommon.giRasterClipWithEnvelope(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), ParseDouble(lstInputs(3)), ParseDouble(lstInputs(4)), ParseDouble(lstInputs(5)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etRasterClipPG
                If lstInputs.Length = 3 Then
                    iRet = DormeRia.gCommon.giRasterClipWithPolygons(lstInputs(0), lstInputs(1), lstInputs(2), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etRasterErase
                If lstInputs.Length = 3 Then
                    iRet = DormeRia.gCommon.giRasterErase(lstInputs(0), lstInputs(1), lstInputs(2), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etRasterSmooth
                If lstInputs.Length = 3 Then
                    ' Index 2 goes through CInt, so fractional text is rounded rather than
                    ' rejected.
                    iRet = DormeRia.gCommon.giRasterSmooth(lstInputs(0), lstInputs(1), CInt(lstInputs(2)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etCleanBoundariesRaster
                If lstInputs.Length = 2 Then
                    iRet = DormeRia.gCommon.giRasterCleanBoundaries(lstInputs(0), lstInputs(1), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etCreateConstantRaster
                If lstInputs.Length = 8 Then
                    ' Eight items. CSng narrows the Double parsed from index 3 to Single, about
                    ' seven significant digits, so 123456789 becomes 123456792; the other numeric
                    ' items stay Double.
                    iRet = DormeRia.gCommon.giCreateConstantRaster(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), CSng(ParseDouble(lstInputs(3))), ParseDouble(lstInputs(4)), ParseDouble(lstInputs(5)), ParseDouble(lstInputs(6)), ParseDouble(lstInputs(7)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etCreateRandomRaster
                If lstInputs.Length = 8 Then
                    ' Eight items: index 0 is text, indexes 2 and 3 go through CInt, and indexes 1
                    ' and 4 to 7 are parsed as Doubles.
                    iRet = DormeRia.gCommon.giCreateRandomRaster(lstInputs(0), ParseDouble(lstInputs(1)), CInt(lstInputs(2)), CInt(lstInputs(3)), ParseDouble(lstInputs(4)), ParseDouble(lstInputs(5)), ParseDouble(lstInputs(6)), ParseDouble(lstInputs(7)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etChangeRasterType
                If lstInputs.Length = 3 Then
                    iRet = DormeRia.gCommon.giChangeRasterType(lstInputs(0), lstInputs(1), lstInputs(2), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etinvertInputData
                If lstInputs.Length = 2 Then
                    iRet = DormeRia.gCommon.giRasterInvert(lstInputs(0), lstInputs(1), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etResampleRaster
                If lstInputs.Length = 7 Then
                    ' Seven items: two text items followed by five Doubles.
                    iRet = DormeRia.gCommon.giResampleRaster(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), ParseDouble(lstInputs(3)), ParseDouble(lstInputs(4)), _
                    ParseDouble(lstInputs(5)), ParseDouble(lstInputs(6)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etFocalStats
                If lstInputs.Length = 5 Then
                    ' Five items: four text items and an integer from CInt at index 4.
                    iRet = DormeRia.gCommon.giFocalStatistics(lstInputs(0), lstInputs(1), lstInputs(2), lstInputs(3), CInt(lstInputs(4)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etPointStats
                If lstInputs.Length = 6 Then
                    ' Six items: index 4 goes through CInt, and the rest are text, including index
                    ' 5.
                    iRet = DormeRia.gCommon.giPointStatistics(lstInputs(0), lstInputs(1), lstInputs(2), lstInputs(3), CInt(lstInputs(4)), lstInputs(5), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etZonalStats
                If lstInputs.Length = 4 Then
                    iRet = DormeRia.gCommon.giZonalStatistics(lstInputs(0), lstInputs(1), lstInputs(2), lstInputs(3), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etCalcRasterMath
                If lstInputs.Length = 6 Then
                    ' Six items, all passed as text with no conversion.
                    iRet = DormeRia.gCommon.giCalcRasters(lstInputs(0), lstInputs(1), lstInputs(2), lstInputs(3), lstInputs(4), lstInputs(5), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etChangeNoData
                If lstInputs.Length = 4 Then
                    ' Four items: index 3 is parsed as a Double.
                    iRet = DormeRia.gCommon.giChangeNoData(lstInputs(0), lstInputs(1), lstInputs(2), ParseDouble(lstInputs(3)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

                'Watershed Modeling
            Case lsp.etNoFlow
                If lstInputs.Length = 2 Then
                    ' From here on every routine is in gCommon_H and receives True in the flag
                    ' position, like the gCommon calls.
                    iRet = DormeRia.gCommon_H.giNoFlowAreas(lstInputs(0), lstInputs(1), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etFillDepressions
                If lstInputs.Length = 2 Then
                    iRet = DormeRia.gCommon_H.giFillDepressions(lstInputs(0), lstInputs(1), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etFlowDirD8
                If lstInputs.Length = 2 Then
                    iRet = DormeRia.gCommon_H.giFlowDirD8(lstInputs(0), lstInputs(1), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etFlowDirDinf
                If lstInputs.Length = 2 Then
                    iRet = DormeRia.gCommon_H.giFlowDirDinf(lstInputs(0), lstInputs(1), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etFlowAccumD8
                If lstInputs.Length = 2 Then
                    iRet = DormeRia.gCommon_H.giFlowAccD8(lstInputs(0), lstInputs(1), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etFlowAccumDinf
                If lstInputs.Length = 4 Then
                    ' Four items: index 2 goes through CInt and index 3 stays text.
                    iRet = DormeRia.gCommon_H.giFlowAccDinf(lstInputs(0), lstInputs(1), CInt(lstInputs(2)), lstInputs(3), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etOutletsSnap
                If lstInputs.Length = 2 Then
                    iRet = DormeRia.gCommon_H.giExtractOutlets(lstInputs(0), lstInputs(1), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etSnap2Network
                If lstInputs.Length = 3 Then
                    ' Three items: index 2 is parsed as a Double.
                    iRet = DormeRia.gCommon_H.giCreateStreamRaster(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etStrahlerOrder
                If lstInputs.Length = 3 Then
                    iRet = DormeRia.gCommon_H.giStrahlerStreamOrder(lstInputs(0), lstInputs(1), lstInputs(2), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etStreamLink
                If lstInputs.Length = 3 Then
                    iRet = DormeRia.gCommon_H.giStreamLink(lstInputs(0), lstInputs(1), lstInputs(2), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etStreamFeat
                If lstInputs.Length = 4 Then
                    ' Four text items.
                    iRet = DormeRia.gCommon_H.giStreamRasterToFeatures(lstInputs(0), lstInputs(1), lstInputs(2), lstInputs(3), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etWaterShedMaker
                If lstInputs.Length = 5 Then
                    ' Five items: four text items and a Double at index 4.
                    iRet = DormeRia.gCommon_H.giSnapPourPoints(lstInputs(0), lstInputs(1), lstInputs(2), lstInputs(3), ParseDouble(lstInputs(4)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etWaterSheds
                If lstInputs.Length = 4 Then
                    iRet = DormeRia.gCommon_H.giWatershed(lstInputs(0), lstInputs(1), lstInputs(2), lstInputs(3), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etStreamsDelin
                If lstInputs.Length = 6 Then
                    ' Six items: index 3 is parsed as a Double, and indexes 4 and 5 stay text.
                    iRet = DormeRia.gCommon_H.giStreamsAndWatershed(lstInputs(0), lstInputs(1), lstInputs(2), ParseDouble(lstInputs(3)), lstInputs(4), lstInputs(5), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etPointWatershed
                If lstInputs.Length = 4 Then
                    ' Four items: the last two are parsed as Doubles; the flow-trace case below
                    ' uses the same layout.
                    iRet = DormeRia.gCommon_H.giPointWatershed(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), ParseDouble(lstInputs(3)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

            Case lsp.etflowTrace
                If lstInputs.Length = 4 Then
                    iRet = DormeRia.gCommon_H.giFlowTrace(lstInputs(0), lstInputs(1), ParseDouble(lstInputs(2)), ParseDouble(lstInputs(3)), True, gLoadToArc)
                Else
                    Environment.ExitCode = 1000099
                End If

        End Select

        ' Runs after the Select, so a nonzero routine result overwrites the exit code. A zero
        ' result leaves it unchanged: 0 on success, or 1000099 when an item-count check failed,
        ' because iRet is never assigned in that branch.
        If iRet <> 0 Then Environment.ExitCode = iRet

    End Sub

End Module
