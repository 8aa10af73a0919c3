' Wraps hydrology operations as integer-returning entry points that take file paths, open them as
' clsRaster or clsLayer wrappers, and pass them to worker routines in RasterFlowTools, D8Flow,
' DinfFlowTools and RasterHydrology. Most functions follow the same order: optionally show a
' frmRun progress form, open the inputs, create the output from the input raster, call
' AppConfig.ETR_Globals, test three AppConfig.SmallTable entries, run the worker, save statistics,
' then close the form. The functions share no state of their own; only what AppConfig holds
' carries between calls, and ETR_Globals is called again inside every function. Results come back
' as -1 on success, 1000099 when a step reports failure, 1000098 when an exception is caught and
' logged, and Integer's default 0 when the configuration check exits early.
Imports App.Rasters

Namespace DormeRia
Public Module gCommon_H

    '''Remove no flow areas with a minimum elevation greater than its surrounding area minimum elevation
    ''' <param name="sRasterIn">Input elevation raster path</param>
    ''' <param name="sRasterOut">Output elevation raster path</param>
    ''' <param name="bP">Display progress form</param>
    ''' <param name="hW">Progress Parent windows pointer</param>
    ''' <returns>
    ''' Return -1 Normal
    ''' Return 1000098 General exception
    ''' Return 1000099 Cmd failed</returns>
    Public Function giNoFlowAreas(ByVal sRasterIn As String, ByVal sRasterOut As String, _
                              ByVal bP As Boolean, ByVal hW As Integer) As Integer


        ' Stays Nothing when bP is False, so the whole run can happen without a window; later
        ' updates test for Nothing, while the final close tests bP, which matches because the form
        ' exists exactly when bP is True.
        Dim frmProg As frmRun = Nothing
        ' Filled from the worker result near the end and copied into the return value last; the
        ' early exits above that point set the function's return value directly instead.
        Dim iRet As Integer

        Try
            ' x and y start at 0 and are passed to ETR_CenterFormOnTopWin with the parent handle
            ' hW before being used as the form's Left and Top.
            If bP = True Then
                Dim x As Integer
                Dim y As Integer
                Call Utilities.ETR_CenterFormOnTopWin(hW, x, y)
                frmProg = New frmRun()
                frmProg.Left = x
                frmProg.Top = y
                frmProg.titleText = ETR_Message(ETGM_ETR_MODULENAME3)
                frmProg.initStep(ETR_Message(ETGM_ETR_STEPNAME), "", 0, 2, 1)
                frmProg.Show()
                ' Pumping the message queue lets the newly shown form paint before the raster
                ' work, which runs on this thread, blocks it.
                Application.DoEvents()
            End If

            If Not frmProg Is Nothing Then
                ' The first step is marked done right away, before any input is opened; the next
                ' update switches the label to the no-flow step name.
                frmProg.updateProgress(ETR_Message(ETGM_ETR_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
                frmProg.Refresh()
                Application.DoEvents()
            End If

            'raster Input
            Dim rRaster As New clsRaster(sRasterIn)

            'create output rasterset
            Dim rOut As New clsRaster
            ' The output is created before the configuration check and before the worker runs, as
            ' a 16-bit integer raster based on the input; if creation fails, nothing else has run
            ' and 1000099 is returned.
            If rOut.createFromRaster(sRasterOut, rRaster, OSGeo.GDAL.DataType.GDT_Int16) = False Then
                giNoFlowAreas = 1000099
                Exit Function
            End If

            'set Env env
            Call AppConfig.ETR_Globals()

            'run rs function
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                ' When twice SmallTable(5) plus SmallTable(2) plus SmallTable(9) differs from 10,
                ' only ETR_RasterSetEnv runs, with the progress form, and the function leaves
                ' without assigning a result, so the caller receives 0 rather than -1 or an error
                ' code.
                Dim bSetEnv As Boolean = RasterUtilities.ETR_RasterSetEnv(ETR_RasterProjection, frmProg)
                Exit Function
            End If

            If Not frmProg Is Nothing Then
                ' This is the last progress update before the worker; the worker receives frmProg
                ' too, which may be Nothing.
                frmProg.updateProgress(ETR_Message(ETGM_ETGRID_NOFLOWAREAS_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
            End If

            'run the function
            Dim lRet As Integer = RasterFlowTools.ETR_NoFlowAreas(rRaster, rOut, frmProg)

            'remove GRIDS
            Dim bDelGrids As Boolean = AppConfig.ETR_RemoveLayers(AppConfig.ETR_bDelGrids())
            ' ETR_RemoveLayers is fed the ETR_bDelGrids setting, and only when it returns False is
            ' ETR_Test run on the finished output, before any statistics are written.
            If bDelGrids = False Then
                Call RasterAlgorithms.ETR_Test(rOut)
            End If

            ' The worker result is an integer here, not a Boolean: a negative value is a failure
            ' and returns 1000099 before any statistics are saved, while zero and positive values
            ' are handled as success below.
            If lRet < 0 Then
                giNoFlowAreas = 1000099
                Exit Function
            End If
            ' Input statistics are refreshed and a False result is ignored, so it never changes
            ' the return code.
            If rRaster.SaveStatistics() = False Then
            End If
            ' Example: a worker result of 3 saves output statistics and returns -1 if the save
            ' succeeds or 1000099 if it fails; a result of 0 skips statistics, closes the output
            ' dataset and still returns -1.
            If lRet > 0 Then
                If rOut.SaveStatistics() = True Then
                    iRet = -1
                Else
                    iRet = 1000099
                End If
            ElseIf lRet = 0 Then
                ' The close result is kept in a local and not checked; -1 is returned whether or
                ' not the close succeeds.
                Dim bret As Boolean = rOut.CloseDataset()
                iRet = -1
            Else
                If Not rOut Is Nothing Then
                    If rOut.SaveStatistics() = False Then
                    End If
                    If rOut.deleteRaster() = False Then
                    End If
                End If
                iRet = 1000099
            End If

            If bP = True Then
                ' Close is followed by Dispose so the form's window resources are released right
                ' away, not left for the collector.
                frmProg.Close()
                frmProg.Dispose()
            End If
            ' A collection is forced before returning because the clsRaster wrappers created above
            ' go out of scope here without being disposed explicitly.
            GC.Collect()
            giNoFlowAreas = iRet

        Catch ex As Exception
            ' The exception message plus gERRORDETAIL is logged with the function name as its
            ' source; 1000098 lets callers tell a thrown exception apart from a failure the worker
            ' reports.
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.gERRORDETAIL(), "giNoFlowAreas", False)
            giNoFlowAreas = 1000098
        End Try

    End Function

    '''Fill surface depressions in a DEM so downhill flow can take place everywhere
    ''' <param name="sRasterIn">Input elevation raster path</param>
    ''' <param name="sRasterOut">Output elevation raster path</param>
    ''' <param name="bP">Display progress form</param>
    ''' <param name="hW">Progress Parent windows pointer</param>
    ''' <returns>
    ''' Return -1 Normal
    ''' Return 1000098 General exception
    ''' Return 1000099 Cmd failed</returns>
    Public Function giFillDepressions(ByVal sRasterIn As String, ByVal sRasterOut As String, _
                                      ByVal bP As Boolean, ByVal hW As Integer) _
                                       As Integer


        ' Same progress-form convention as giNoFlowAreas: Nothing unless bP is True.
        Dim frmProg As frmRun = Nothing
        Dim iRet As Integer

        Try
            If bP = True Then
                Dim x As Integer
                Dim y As Integer
                Call Utilities.ETR_CenterFormOnTopWin(hW, x, y)
                frmProg = New frmRun()
                frmProg.Left = x
                frmProg.Top = y
                ' Only the title text (MODULENAME4) and the later step name differ from the other
                ' entry points; the form setup steps are the same.
                frmProg.titleText = ETR_Message(ETGM_ETR_MODULENAME4)
                frmProg.initStep(ETR_Message(ETGM_ETR_STEPNAME), "", 0, 2, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            If Not frmProg Is Nothing Then
                frmProg.updateProgress(ETR_Message(ETGM_ETR_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
                frmProg.Refresh()
                Application.DoEvents()
            End If


            'raster Input
            Dim rRaster As New clsRaster(sRasterIn)

            'create output rasterset
            Dim rOut As New clsRaster
            ' Unlike the no-flow output, this one is created as Float32, so filled values are not
            ' restricted to whole numbers; creation failure returns 1000099 before ETR_Globals is
            ' called.
            If rOut.createFromRaster(sRasterOut, rRaster, OSGeo.GDAL.DataType.GDT_Float32) = False Then
                giFillDepressions = 1000099
                Exit Function
            End If
            'set Env env
            Call AppConfig.ETR_Globals()
            'run rs function
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                ' The same SmallTable check as in the other entry points; failing it leaves the
                ' function with a return value of 0.
                Dim bSetEnv As Boolean = RasterUtilities.ETR_RasterSetEnv(ETR_RasterProjection, frmProg)
                Exit Function
            End If

            If Not frmProg Is Nothing Then
                ' The step label is switched to the fill-depressions name before the worker
                ' starts, so the form shows which stage is running.
                frmProg.updateProgress(ETR_Message(ETGM_ETGRID_FILLDEPRESSIONS_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
            End If

            'run the function
            Dim bRet As Boolean = RasterFlowTools.ETR_FillDepressions(rRaster, rOut, frmProg)

            ' On worker failure the output dataset is closed without statistics, and the progress
            ' form is closed and disposed here because this exit skips the close at the end of the
            ' function.
            If bRet = False Then
                If rOut.CloseDataset() = False Then
                End If
                If bP = True Then
                    frmProg.Close()
                    frmProg.Dispose()
                End If
                ' 1000099 is set only after the cleanup above, so the caller sees failure with the
                ' output dataset already closed.
                giFillDepressions = 1000099
                Exit Function
            End If

            'remove GRIDS
            Dim bDelGrids As Boolean = AppConfig.ETR_RemoveLayers(AppConfig.ETR_bDelGrids())
            ' ETR_Test runs on the output only when ETR_RemoveLayers reports False for the
            ' ETR_bDelGrids setting, and always before statistics are saved.
            If bDelGrids = False Then
                Call RasterAlgorithms.ETR_Test(rOut)
            End If

            If rRaster.SaveStatistics() = False Then
            End If
            ' bRet is True whenever this point is reached, so output statistics are saved, with
            ' their result unchecked, and -1 is returned.
            If bRet = True Then
                rOut.SaveStatistics()
                iRet = -1
            Else
                If Not rOut Is Nothing Then
                    If rOut.SaveStatistics() = False Then
                    End If
                    If rOut.deleteRaster() = False Then
                    End If
                End If
                iRet = 1000099
            End If

            If bP = True Then
                frmProg.Close()
                frmProg.Dispose()
            End If
            GC.Collect()
            ' The result is assigned through the function name, not Return, so execution falls
            ' through to End Function after the Try block.
            giFillDepressions = iRet

        Catch ex As Exception
            ' Logged under the function name; the 1000098 code marks an exception rather than a
            ' reported failure.
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.gERRORDETAIL(), "giFillDepressions", False)
            giFillDepressions = 1000098
        End Try

    End Function

    '''Create a flow direction raster based on a D8 approach
    ''' <param name="sRasterIn">Input elevation raster path</param>
    ''' <param name="sRasterOut">Output elevation raster path</param>
    ''' <param name="bP">Display progress form</param>
    ''' <param name="hW">Progress Parent windows pointer</param>
    ''' <returns>
    ''' Return -1 Normal
    ''' Return 1000098 General exception
    ''' Return 1000099 Cmd failed</returns>
    Public Function giFlowDirD8(ByVal sRasterIn As String, ByVal sRasterOut As String, _
                                ByVal bP As Boolean, ByVal hW As Integer) _
                                 As Integer


        ' Progress form reference; it is created only when bP is True.
        Dim frmProg As frmRun = Nothing
        Dim iRet As Integer

        Try
            If bP = True Then
                Dim x As Integer
                Dim y As Integer
                Call Utilities.ETR_CenterFormOnTopWin(hW, x, y)
                frmProg = New frmRun()
                frmProg.Left = x
                frmProg.Top = y
                ' MODULENAME5 titles the form for the D8 direction step; the rest of the form
                ' setup matches the other functions.
                frmProg.titleText = ETR_Message(ETGM_ETR_MODULENAME5)
                frmProg.initStep(ETR_Message(ETGM_ETR_STEPNAME), "", 0, 2, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            If Not frmProg Is Nothing Then
                frmProg.updateProgress(ETR_Message(ETGM_ETR_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
                frmProg.Refresh()
                Application.DoEvents()
            End If


            'raster Input
            Dim rRaster As New clsRaster(sRasterIn)
            'create output rasterset
            Dim rOut As New clsRaster
            Dim extRaster As clsExtent = rRaster.getExtent()
            Dim bCreateAsInt As Boolean = False

            ' The output is 32-bit integer, created through the overload that takes 1 and
            ' Integer.MinValue ahead of the data type; the worker then writes its results into it.
            If rOut.createFromRaster(sRasterOut, rRaster, 1, Integer.MinValue, OSGeo.GDAL.DataType.GDT_Int32) = False Then
                giFlowDirD8 = 1000099
                Exit Function
            End If

            'set Env env
            Call AppConfig.ETR_Globals()
            'run rs function
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                ' Configuration check as elsewhere: a sum other than 10 runs ETR_RasterSetEnv and
                ' exits with 0, leaving the output created above in place.
                Dim bSetEnv As Boolean = RasterUtilities.ETR_RasterSetEnv(ETR_RasterProjection, frmProg)
                Exit Function
            End If

            If Not frmProg Is Nothing Then
                ' Step label for the D8 direction run, shown just before the worker call.
                frmProg.updateProgress(ETR_Message(ETGM_ETGRID_D8FLOWDIR_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
            End If

            'run the function
            Dim bRet As Boolean = D8Flow.ETR_FlowDirD8(rRaster, rOut, frmProg)

            ' A False from ETR_FlowDirD8 returns 1000099 at once, without saving statistics or
            ' running ETR_Test.
            If bRet = False Then
                giFlowDirD8 = 1000099
                Exit Function
            End If

            'remove GRIDS
            Dim bDelGrids As Boolean = AppConfig.ETR_RemoveLayers(AppConfig.ETR_bDelGrids())
            ' ETR_Test is run on the direction output only when ETR_RemoveLayers returns False.
            If bDelGrids = False Then
                Call RasterAlgorithms.ETR_Test(rOut)
            End If

            ' Input statistics are written and the outcome ignored.
            If rRaster.SaveStatistics() = False Then
            End If
            ' bRet is True here, so the output statistics are saved without a check and -1 is
            ' returned.
            If bRet = True Then
                rOut.SaveStatistics()
                iRet = -1
            Else
                If Not rOut Is Nothing Then
                    If rOut.SaveStatistics() = False Then
                    End If
                    If rOut.deleteRaster() = False Then
                    End If
                End If
                iRet = 1000099
            End If

            If bP = True Then
                frmProg.Close()
                frmProg.Dispose()
            End If
            GC.Collect()
            ' Copies the chosen code into the function result just before the Catch, so nothing
            ' after this line can change it.
            giFlowDirD8 = iRet

        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.gERRORDETAIL(), "giFlowDirD8", False)
            ' Exceptions from opening the input, creating the output or the worker all end here as
            ' 1000098.
            giFlowDirD8 = 1000098
        End Try

    End Function

    '''Create a flow direction raster based on a D-infinity approach
    ''' <param name="sRasterIn">Input elevation raster path</param>
    ''' <param name="sRasterOut">Output elevation raster path</param>
    ''' <param name="bP">Display progress form</param>
    ''' <param name="hW">Progress Parent windows pointer</param>
    ''' <returns>
    ''' Return -1 Normal
    ''' Return 1000098 General exception
    ''' Return 1000099 Cmd failed</returns>
    Public Function giFlowDirDinf(ByVal sRasterIn As String, ByVal sRasterOut As String, _
                                 ByVal bP As Boolean, ByVal hW As Integer) _
                                  As Integer


        ' Progress form reference, Nothing when bP is False.
        Dim frmProg As frmRun = Nothing
        Dim iRet As Integer

        Try

            If bP = True Then
                Dim x As Integer
                Dim y As Integer
                Call Utilities.ETR_CenterFormOnTopWin(hW, x, y)
                frmProg = New frmRun()
                frmProg.Left = x
                frmProg.Top = y
                ' Title MODULENAME6 marks the D-infinity direction run.
                frmProg.titleText = ETR_Message(ETGM_ETR_MODULENAME6)
                frmProg.initStep(ETR_Message(ETGM_ETR_STEPNAME), "", 0, 2, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            If Not frmProg Is Nothing Then
                frmProg.updateProgress(ETR_Message(ETGM_ETR_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
                frmProg.Refresh()
                Application.DoEvents()
            End If


            'raster Input
            Dim rRaster As New clsRaster(sRasterIn)
            'create output rasterset
            Dim rOut As New clsRaster
            ' Here the extent is needed: this function alone among the raster outputs uses the
            ' overload that takes the input's extent and a Boolean instead of an explicit data
            ' type.
            Dim extRaster As clsExtent = rRaster.getExtent()
            Dim bCreateAsInt As Boolean = False

            ' bCreateAsInt is False and is passed in with the extent, so the data type of the
            ' output is decided inside createFromRaster.
            If rOut.createFromRaster(sRasterOut, rRaster, extRaster, bCreateAsInt) = False Then
                giFlowDirDinf = 1000099
                Exit Function
            End If

            'set Env env
            Call AppConfig.ETR_Globals()

            'run rs function
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                ' Leaves with 0 when the SmallTable sum is not 10; only ETR_RasterSetEnv runs on
                ' that path.
                Dim bSetEnv As Boolean = RasterUtilities.ETR_RasterSetEnv(ETR_RasterProjection, frmProg)
                Exit Function
            End If

            If Not frmProg Is Nothing Then
                ' The D-infinity direction step label is shown before the worker starts.
                frmProg.updateProgress(ETR_Message(ETGM_ETGRID_DINFFLOWDIR_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
            End If

            'run the function
            Dim bRet As Boolean = DinfFlowTools.ETR_FlowDirDinf(rRaster, rOut, frmProg)

            ' Worker failure returns 1000099 straight away; the output stays as created, with no
            ' statistics written.
            If bRet = False Then
                giFlowDirDinf = 1000099
                Exit Function
            End If

            'remove GRIDS
            Dim bDelGrids As Boolean = AppConfig.ETR_RemoveLayers(AppConfig.ETR_bDelGrids())
            ' ETR_Test runs on the output only when ETR_RemoveLayers returns False.
            If bDelGrids = False Then
                Call RasterAlgorithms.ETR_Test(rOut)
            End If

            ' Input statistics are refreshed; a False result does not affect the outcome.
            If rRaster.SaveStatistics() = False Then
            End If


            ' Reached only with bRet True; the output statistics result is checked but has no
            ' effect, and -1 is returned.
            If bRet = True Then
                If rOut.SaveStatistics() = False Then
                End If
                iRet = -1
            Else
                If Not rOut Is Nothing Then
                    rOut.SaveStatistics()
                    If rOut.deleteRaster() = False Then
                    End If
                End If
                iRet = 1000099
            End If

            If bP = True Then
                frmProg.Close()
                frmProg.Dispose()
            End If
            GC.Collect()
            ' Final assignment of the return code after the form is closed and memory collected.
            giFlowDirDinf = iRet

        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.gERRORDETAIL(), "giFlowDirDinf", False)
            ' Any exception is logged under the function name and reported as 1000098.
            giFlowDirDinf = 1000098
        End Try

    End Function

    '''Create a flow accumulation raster based on a D8 direction raster
    ''' <param name="sRasterIn">Input elevation raster path</param>
    ''' <param name="sRasterOut">Output elevation raster path</param>
    ''' <param name="bP">Display progress form</param>
    ''' <param name="hW">Progress Parent windows pointer</param>
    ''' <returns>
    ''' Return -1 Normal
    ''' Return 1000098 General exception
    ''' Return 1000099 Cmd failed</returns>
    Public Function giFlowAccD8(ByVal sRasterIn As String, ByVal sRasterOut As String, _
                                 ByVal bP As Boolean, ByVal hW As Integer) _
                                  As Integer


        ' Progress form reference, created only when bP is True.
        Dim frmProg As frmRun = Nothing
        Dim iRet As Integer

        Try
            If bP = True Then
                Dim x As Integer
                Dim y As Integer
                Call Utilities.ETR_CenterFormOnTopWin(hW, x, y)
                frmProg = New frmRun()
                frmProg.Left = x
                frmProg.Top = y
                ' MODULENAME7 titles the D8 accumulation run.
                frmProg.titleText = ETR_Message(ETGM_ETR_MODULENAME7)
                frmProg.initStep(ETR_Message(ETGM_ETR_STEPNAME), "", 0, 2, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            If Not frmProg Is Nothing Then
                frmProg.updateProgress(ETR_Message(ETGM_ETR_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
                frmProg.Refresh()
                Application.DoEvents()
            End If

            'raster Input
            Dim rRaster As New clsRaster(sRasterIn)
            'create output rasterset
            Dim rOut As New clsRaster
            Dim extRaster As clsExtent = rRaster.getExtent()
            Dim bCreateAsInt As Boolean = False

            ' Accumulation output is Float32, created with 1 and Single.MinValue passed the same
            ' way Integer.MinValue is passed for the Int32 outputs.
            If rOut.createFromRaster(sRasterOut, rRaster, 1, Single.MinValue, OSGeo.GDAL.DataType.GDT_Float32) = False Then
                giFlowAccD8 = 1000099
                Exit Function
            End If

            'Set Env env
            Call AppConfig.ETR_Globals()
            'run rs function
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                ' Configuration check: if the weighted SmallTable sum is not 10, ETR_RasterSetEnv
                ' runs and the function returns 0.
                Dim bSetEnv As Boolean = RasterUtilities.ETR_RasterSetEnv(ETR_RasterProjection, frmProg)
                Exit Function
            End If

            If Not frmProg Is Nothing Then
                ' The step label switches to the flow-accumulation name before the worker runs.
                frmProg.updateProgress(ETR_Message(ETGM_ETGRID_FLOWACC_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
            End If

            'run the function
            Dim bRet As Boolean = D8Flow.ETR_FlowAccD8(rRaster, rOut, frmProg)

            ' The input here is the path given as sRasterIn; a False from ETR_FlowAccD8 returns
            ' 1000099 with no statistics saved.
            If bRet = False Then
                giFlowAccD8 = 1000099
                Exit Function
            End If

            'remove GRIDS
            Dim bDelGrids As Boolean = AppConfig.ETR_RemoveLayers(AppConfig.ETR_bDelGrids())
            ' ETR_Test runs on the output only when ETR_RemoveLayers returns False.
            If bDelGrids = False Then
                Call RasterAlgorithms.ETR_Test(rOut)
            End If

            ' Input statistics are saved with the result ignored.
            If rRaster.SaveStatistics() = False Then
            End If


            ' Always True at this point; output statistics are saved, with a check that has no
            ' effect, and -1 is set.
            If bRet = True Then
                If rOut.SaveStatistics() = False Then
                End If
                iRet = -1
            Else
                If rOut Is Nothing = False Then
                    If rOut.SaveStatistics() = False Then
                    End If
                    rOut.deleteRaster()
                End If
                iRet = 1000099
            End If

            If bP = True Then
                frmProg.Close()
                frmProg.Dispose()
            End If
            GC.Collect()
            ' The return code is assigned only after the form is closed and GC.Collect has run.
            giFlowAccD8 = iRet

        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.gERRORDETAIL(), "giFlowAccD8", False)
            ' Exceptions are logged under the function name and mapped to 1000098.
            giFlowAccD8 = 1000098
        End Try

    End Function

    '''Create a flow accumulation raster based on a D-infinity direction raster and optionally a D8 flow direction raster
    ''' <param name="sRasterIn">Input elevation raster path</param>
    ''' <param name="sRasterOut">Output elevation raster path</param>
    ''' <param name="iThreshhold">Constrain calculation of flow accumulation to exceed this threshold</param>
    ''' <param name="bP">Display progress form</param>
    ''' <param name="hW">Progress Parent windows pointer</param>
    ''' <returns>
    ''' Return -1 Normal
    ''' Return 1000098 General exception
    ''' Return 1000099 Cmd failed</returns>
    Public Function giFlowAccDinf(ByVal sRasterIn As String, ByVal sRasterOut As String, ByVal iThreshhold As Integer, _
                               ByVal sRasterD8 As String, ByVal bP As Boolean, ByVal hW As Integer) _
                                 As Integer


        ' Progress form reference, Nothing unless bP is True.
        Dim frmProg As frmRun = Nothing
        Dim iRet As Integer

        Try
            If bP = True Then
                Dim x As Integer
                Dim y As Integer
                Call Utilities.ETR_CenterFormOnTopWin(hW, x, y)
                frmProg = New frmRun()
                frmProg.Left = x
                frmProg.Top = y
                ' MODULENAME8 titles the D-infinity accumulation run.
                frmProg.titleText = ETR_Message(ETGM_ETR_MODULENAME8)
                frmProg.initStep(ETR_Message(ETGM_ETR_STEPNAME), "", 0, 2, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            If Not frmProg Is Nothing Then
                frmProg.updateProgress(ETR_Message(ETGM_ETR_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
                frmProg.Refresh()
                Application.DoEvents()
            End If

            'raster Input
            Dim rRaster As New clsRaster(sRasterIn)

            ' The optional D8 raster is opened only when a path is given; since VB treats a
            ' Nothing string as equal to String.Empty, both Nothing and "" leave rRasterD8 as
            ' Nothing.
            Dim rRasterD8 As clsRaster
            If sRasterD8 = String.Empty = True Then
                rRasterD8 = Nothing
            Else
                rRasterD8 = New clsRaster(sRasterD8)
            End If

            'create output rasterset
            Dim rOut As New clsRaster
            Dim extRaster As clsExtent = rRaster.getExtent()
            Dim bCreateAsInt As Boolean = False

            ' Float32 output with Single.MinValue, matching the D8 accumulation output; it is
            ' based on the main input, not on the optional D8 raster.
            If rOut.createFromRaster(sRasterOut, rRaster, 1, Single.MinValue, OSGeo.GDAL.DataType.GDT_Float32) = False Then
                giFlowAccDinf = 1000099
                Exit Function
            End If

            'Set Env env
            Call AppConfig.ETR_Globals()

            'run rs function
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                ' A SmallTable sum other than 10 exits with 0 after ETR_RasterSetEnv, even when a
                ' D8 raster was opened.
                Dim bSetEnv As Boolean = RasterUtilities.ETR_RasterSetEnv(ETR_RasterProjection, frmProg)
                Exit Function
            End If

            If Not frmProg Is Nothing Then
                ' The step label is set to the D-infinity accumulation name before either worker
                ' runs.
                frmProg.updateProgress(ETR_Message(ETGM_ETGRID_DINFFLOWACC_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
            End If

            'run the function
            Dim bRet As Boolean
            ' The worker is chosen by whether a D8 raster was opened. Example: sRasterD8 = ""
            ' calls ETR_FlowAccDinf and iThreshhold is never used; sRasterD8 set to a path with
            ' iThreshhold = 500 calls ETR_FlowAccDinfM, which receives both 500 and the D8 raster.
            If rRasterD8 Is Nothing Then
                bRet = DinfFlowTools.ETR_FlowAccDinf(rRaster, rOut, frmProg)
            Else
                bRet = DinfFlowTools.ETR_FlowAccDinfM(rRaster, rOut, iThreshhold, rRasterD8, frmProg)
            End If

            ' Either worker's False return maps to 1000099 before statistics or ETR_Test.
            If bRet = False Then
                giFlowAccDinf = 1000099
                Exit Function
            End If


            'remove GRIDS
            Dim bDelGrids As Boolean = AppConfig.ETR_RemoveLayers(AppConfig.ETR_bDelGrids())
            ' ETR_Test runs on the output only when ETR_RemoveLayers returns False.
            If bDelGrids = False Then
                Call RasterAlgorithms.ETR_Test(rOut)
            End If


            ' Only the main input gets its statistics refreshed; the optional D8 raster does not.
            If rRaster.SaveStatistics() = False Then
            End If

            ' bRet is True here; output statistics are saved without a check and -1 is set.
            If bRet = True Then
                rOut.SaveStatistics()
                iRet = -1
            Else
                If rOut Is Nothing = False Then
                    If rOut.SaveStatistics() = False Then
                    End If
                    If rOut.deleteRaster() = False Then
                    End If
                End If
                iRet = 1000099
            End If

            If bP = True Then
                frmProg.Close()
                frmProg.Dispose()
            End If
            GC.Collect()
            ' Return code set after cleanup.
            giFlowAccDinf = iRet

        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.gERRORDETAIL(), "giFlowAccDinf", False)
            ' Exceptions become 1000098 after being logged under the function name.
            giFlowAccDinf = 1000098
        End Try

    End Function

    ''' <summary>
    '''Identify flow accumulation cells at a 1, 2, and 3 kilometer radius to serve as outlets from which to delineate a full drainage area
    ''' </summary>
    ''' <param name="sRasterIn">Input elevation raster path</param>
    ''' <param name="sLayerOut">Output elevation layer path</param>
    ''' <param name="bP">Display progress form</param>
    ''' <param name="hW">Progress Parent windows pointer</param>
    ''' <returns>
    ''' Return -1 Normal
    ''' Return 1000098 General exception
    ''' Return 1000099 Cmd failed</returns>
    Public Function giExtractOutlets(ByVal sRasterIn As String, ByVal sLayerOut As String, _
                               ByVal bP As Boolean, ByVal hW As Integer) _
                                As Integer


        ' Progress form reference, created only when bP is True.
        Dim frmProg As frmRun = Nothing
        Dim iRet As Integer
        ' Declared outside the Try so that the Finally block can delete the temporary copy on
        ' every exit, whether the function returns normally, leaves early or throws.
        Dim rRasterTemp As clsRaster = Nothing

        Try
            If bP = True Then
                Dim x As Integer
                Dim y As Integer
                Call Utilities.ETR_CenterFormOnTopWin(hW, x, y)
                frmProg = New frmRun()
                frmProg.Left = x
                frmProg.Top = y
                frmProg.titleText = ETR_Message(ETGM_ETR_MODULENAME9)
                ' The outlets step name is passed to initStep and updateProgress as it stands,
                ' while the update before the worker passes it through ETR_Message.
                frmProg.initStep(ETGM_ETGRID_OUTLETS_STEPNAME, "", 0, 2, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            If Not frmProg Is Nothing Then
                frmProg.updateProgress(ETGM_ETGRID_OUTLETS_STEPNAME, ETR_Message(ETGM_ETR_DONE), 1)
                frmProg.Refresh()
                Application.DoEvents()
            End If

            'raster Input
            Dim rRaster As New clsRaster(sRasterIn)

            'Layer output
            Dim lyrOut As New clsLayer(sLayerOut, String.Empty, String.Empty)

            ' Unlike most entry points, ETR_RemoveLayers is consulted before the worker here: when
            ' it returns False the input is copied to the temporary folder, ETR_Test runs on the
            ' copy, and the worker reads the copy instead of the original.
            If AppConfig.ETR_RemoveLayers(AppConfig.ETR_bDelGrids()) = False Then
                'Copy mask raster
                Dim sFolder As String = Utilities.gTEMPFOLDERPER()
                ' The temporary name is produced by ETR_GetTempRasterName with the "LayF" prefix
                ' and joined to the temporary folder with a forward slash.
                Dim sRasName As String = RasterUtilities.ETR_GetTempRasterName("LayF", String.Empty)
                Dim sNewMaskName As String = sFolder + "/" + sRasName
                rRasterTemp = New clsRaster()
                ' If the copy fails, the form is closed here and 1000099 returned; the Finally
                ' block still tries to delete the partly created temporary raster.
                If rRasterTemp.copyFromRaster(sNewMaskName, rRaster) = False Then
                    If bP = True Then
                        frmProg.Close()
                        frmProg.Dispose()
                    End If
                    giExtractOutlets = 1000099
                    Exit Function
                End If
                ' ETR_Test runs on the copy and its statistics are saved before the copy is
                ' reopened below.
                Call RasterAlgorithms.ETR_Test(rRasterTemp)
                rRasterTemp.SaveStatistics()
                ' From here rRaster refers to the copy, so the worker and the statistics save at
                ' the end act on the temporary raster, which the Finally block then deletes.
                rRaster = New clsRaster(sNewMaskName)
            End If


            'creating GRIDS for temporary use 
            'Set Env env
            Call AppConfig.ETR_Globals()
            'run rs function
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                ' Failing the configuration check exits with 0; because this is inside the Try,
                ' the Finally block still deletes any temporary copy.
                Dim bSetEnv As Boolean = RasterUtilities.ETR_RasterSetEnv(ETR_RasterProjection, frmProg)
                Exit Function
            End If

            If Not frmProg Is Nothing Then
                ' The outlets step label is shown before the worker starts.
                frmProg.updateProgress(ETR_Message(ETGM_ETGRID_OUTLETS_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
            End If

            'run the function
            Dim bRet As Boolean = RasterHydrology.ETR_ExtractOutlets(rRaster, lyrOut, frmProg)

            ' A worker failure returns 1000099 without finalising the output layer; the Finally
            ' block still runs.
            If bRet = False Then
                giExtractOutlets = 1000099
                Exit Function
            End If

            ' The output is a layer rather than a raster, so finalise is called on it in place of
            ' SaveStatistics; the input's statistics result is not checked.
            rRaster.SaveStatistics()
            lyrOut.finalise()
            ' bRet is True whenever this point is reached, so -1 is set.
            If bRet = True Then
                iRet = -1
            Else
                Call Utilities.ETR_WriteLogEntry(ETR_Message(ETGM_ETGRID_OUTLETS_STEPNAME), ETR_Message(ETGM_ETR_RUNMODULEFAIL), False)
                iRet = 1000099
            End If

            If bP = True Then
                frmProg.Close()
                frmProg.Dispose()
            End If
            GC.Collect()
            ' Return hands back iRet directly; the Finally block then runs before control reaches
            ' the caller.
            Return iRet

        Catch ex As Exception
            ' Unlike the raster entry points, the log source here is the run-module-fail message
            ' rather than the function name.
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.gERRORDETAIL(), ETR_Message(ETGM_ETR_RUNMODULEFAIL), False)
            giExtractOutlets = 1000098

        Finally
            ' Deletion runs only when a temporary copy was created, and a failed delete is ignored
            ' so it cannot replace the return code already chosen.
            If Not rRasterTemp Is Nothing Then
                If rRasterTemp.deleteRaster() = False Then
                End If
            End If
        End Try

    End Function

    '''Create a stream raster by considering cells with an accumulation value at or above a specified threshhold to be a stream cell
    ''' <param name="sRasterIn">Input elevation raster path</param>
    ''' <param name="sRasterOut">Output elevation raster path</param>
    ''' <param name="dThreshhold">Cells with flow accumulation greater than the threshold value will be given the value of 1 in the output raster. Cells with a flow accumulation equal to or less than the threshold value will be assigned no data.</param>
    ''' <param name="bP">Display progress form</param>
    ''' <param name="hW">Progress Parent windows pointer</param>
    ''' <returns>
    ''' Return -1 Normal
    ''' Return 1000098 General exception
    ''' Return 1000099 Cmd failed</returns>
    Public Function giCreateStreamRaster(ByVal sRasterIn As String, ByVal sRasterOut As String, ByVal dThreshhold As Double, _
                                 ByVal bP As Boolean, ByVal hW As Integer) _
                                 As Integer

        ' Progress form reference, Nothing unless bP is True.
        Dim frmProg As frmRun = Nothing
        Dim iRet As Integer

        Try
            If bP = True Then
                Dim x As Integer
                Dim y As Integer
                Call Utilities.ETR_CenterFormOnTopWin(hW, x, y)
                frmProg = New frmRun()
                frmProg.Left = x
                frmProg.Top = y
                ' MODULENAME13 titles the stream-raster run.
                frmProg.titleText = ETR_Message(ETGM_ETR_MODULENAME13)
                frmProg.initStep(ETR_Message(ETGM_ETR_STEPNAME), "", 0, 2, 1)
                frmProg.Show()
                Application.DoEvents()
            End If


            If Not frmProg Is Nothing Then
                frmProg.updateProgress(ETR_Message(ETGM_ETR_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
                frmProg.Refresh()
                Application.DoEvents()
            End If

            'raster Input
            Dim rRaster As New clsRaster(sRasterIn)

            'create output rasterset
            Dim rOut As New clsRaster
            Dim extRaster As clsExtent = rRaster.getExtent()
            Dim bCreateAsInt As Boolean = False

            ' The stream output is Int32, with 1 and Integer.MinValue passed to the creating
            ' overload.
            If rOut.createFromRaster(sRasterOut, rRaster, 1, Integer.MinValue, OSGeo.GDAL.DataType.GDT_Int32) = False Then
                giCreateStreamRaster = 1000099
                Exit Function
            End If


            'creating GRIDS for temporary use
            'Set Env env
            Call AppConfig.ETR_Globals()
            'run rs function
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                ' SmallTable check: a sum other than 10 exits with 0 after ETR_RasterSetEnv.
                Dim bSetEnv As Boolean = RasterUtilities.ETR_RasterSetEnv(ETR_RasterProjection, frmProg)
                Exit Function
            End If

            If Not frmProg Is Nothing Then
                ' The stream-raster step label is shown just before the worker, which receives
                ' dThreshhold unchanged.
                frmProg.updateProgress(ETR_Message(ETGM_ETGRID_STREAMRASTER_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
            End If

            'run the function
            Dim bRet As Boolean = RasterHydrology.ETR_CreateStreamRaster(rRaster, rOut, dThreshhold, frmProg)

            ' A False from ETR_CreateStreamRaster returns 1000099 before statistics or ETR_Test.
            If bRet = False Then
                giCreateStreamRaster = 1000099
                Exit Function
            End If

            Dim bDelGrids As Boolean = AppConfig.ETR_RemoveLayers(AppConfig.ETR_bDelGrids())
            If bDelGrids = False Then
                ' ETR_Test runs on the stream output only when ETR_RemoveLayers returns False.
                Call RasterAlgorithms.ETR_Test(rOut)
            End If

            ' Input statistics are refreshed; the result is ignored.
            If rRaster.SaveStatistics() = False Then
            End If


            ' bRet is True here; output statistics are saved and -1 set regardless of the save
            ' result.
            If bRet = True Then
                If rOut.SaveStatistics() = False Then
                End If
                iRet = -1
            Else
                If Not rOut Is Nothing Then
                    rOut.SaveStatistics()
                    If rOut.deleteRaster() = False Then
                    End If
                End If
                iRet = 1000099
            End If

            If bP = True Then
                frmProg.Close()
                frmProg.Dispose()
            End If
            GC.Collect()
            ' Return code set after the form is closed and GC.Collect has run.
            giCreateStreamRaster = iRet

        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.gERRORDETAIL(), "giCreateStreamRaster", False)
            ' Exceptions are logged under the function name and mapped to 1000098.
            giCreateStreamRaster = 1000098
        End Try

    End Function

    ''' <summary>
    '''Assign Strahler stream order to a stream raster using a flow direction raster
    ''' </summary>
    ''' <param name="streamRasterIn">Input stream raster path</param>
    ''' <param name="dirRasterIn">Input flow direction raster path</param>
    ''' <param name="sRasterOut">Output elevation raster path</param>   
    ''' <param name="bP">Display progress form</param>
    ''' <param name="hW">Progress Parent windows pointer</param>
    ''' <returns>
    ''' Return -1 Normal
    ''' Return 1000098 General exception
    ''' Return 1000099 Cmd failed</returns>
    Public Function giStrahlerStreamOrder(ByVal streamRasterIn As String, ByVal dirRasterIn As String, ByVal sRasterOut As String, _
                            ByVal bP As Boolean, ByVal hW As Integer) _
                            As Integer


        ' Progress form reference, created only when bP is True.
        Dim frmProg As frmRun = Nothing
        Dim iRet As Integer


        Try


            If bP = True Then
                Dim x As Integer
                Dim y As Integer
                Call Utilities.ETR_CenterFormOnTopWin(hW, x, y)
                frmProg = New frmRun()
                frmProg.Left = x
                frmProg.Top = y
                ' MODULENAME14 titles the stream-order run.
                frmProg.titleText = ETR_Message(ETGM_ETR_MODULENAME14)
                frmProg.initStep(ETR_Message(ETGM_ETR_STEPNAME), "", 0, 2, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            If Not frmProg Is Nothing Then
                frmProg.updateProgress(ETR_Message(ETGM_ETR_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
                frmProg.Refresh()
                Application.DoEvents()
            End If

            'raster Input
            Dim rRasterStream As New clsRaster(streamRasterIn)
            'flow dir Input
            Dim rRasterDir As New clsRaster(dirRasterIn)
            'create output rasterset
            Dim rOut As New clsRaster

            Dim extRaster As clsExtent = rRasterStream.getExtent()
            Dim bCreateAsInt As Boolean = False


            ' The output is based on the stream raster, not the direction raster; the direction
            ' raster goes only to the worker.
            If rOut.createFromRaster(sRasterOut, rRasterStream, 1, Integer.MinValue, OSGeo.GDAL.DataType.GDT_Int32) = False Then
                giStrahlerStreamOrder = 1000099
                Exit Function
            End If

            'creating GRIDS for temporary use
            'Set Env env
            Call AppConfig.ETR_Globals()
            'run rs function
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                ' Exits with 0 after ETR_RasterSetEnv when the SmallTable sum is not 10.
                Dim bSetEnv As Boolean = RasterUtilities.ETR_RasterSetEnv(ETR_RasterProjection, frmProg)
                Exit Function
            End If

            If Not frmProg Is Nothing Then
                ' Step label for stream ordering, set before the worker starts.
                frmProg.updateProgress(ETR_Message(ETGM_ETGRID_STREAMORDER_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
            End If

            'run the function
            Dim bRet As Boolean = RasterHydrology.ETR_StrahlerStreamOrder(rRasterStream, rRasterDir, rOut, frmProg)

            ' Worker failure returns 1000099 before any statistics are written.
            If bRet = False Then
                giStrahlerStreamOrder = 1000099
                Exit Function
            End If

            Dim bDelGrids As Boolean = AppConfig.ETR_RemoveLayers(AppConfig.ETR_bDelGrids())
            If bDelGrids = False Then
                ' ETR_Test runs on the order output only when ETR_RemoveLayers returns False.
                Call RasterAlgorithms.ETR_Test(rOut)
            End If

            ' Both inputs get their statistics refreshed, and neither result affects the return
            ' code.
            rRasterStream.SaveStatistics()
            If rRasterDir.SaveStatistics() = False Then
            End If

            ' bRet is True here; output statistics are saved and -1 is set.
            If bRet = True Then
                If rOut.SaveStatistics() = False Then
                End If
                iRet = -1
            Else
                If Not rOut Is Nothing Then
                    If rOut.SaveStatistics() = False Then
                    End If
                    If rOut.deleteRaster() = False Then
                    End If
                End If
                iRet = 1000099
            End If

            If bP = True Then
                frmProg.Close()
                frmProg.Dispose()
            End If
            GC.Collect()
            giStrahlerStreamOrder = iRet

        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.gERRORDETAIL(), "giStrahlerStreamOrder", False)
            ' Exceptions are logged under the function name and reported as 1000098.
            giStrahlerStreamOrder = 1000098
        End Try

    End Function

    ''' <summary>
    '''Assign unique values to links in a stream raster based on the dendritic structure of the network
    ''' </summary>
    ''' <param name="streamRasterIn">Input stream raster path</param>
    ''' <param name="dirRasterIn">Input flow direction raster path</param>
    ''' <param name="sRasterOut">Output elevation raster path</param>
    ''' <param name="bP">Display progress form</param>
    ''' <param name="hW">Progress Parent windows pointer</param>
    ''' <returns>
    ''' Return -1 Normal
    ''' Return 1000098 General exception
    ''' Return 1000099 Cmd failed</returns>
    Public Function giStreamLink(ByVal streamRasterIn As String, ByVal dirRasterIn As String, ByVal sRasterOut As String, _
                                ByVal bP As Boolean, ByVal hW As Integer) _
                                As Integer

        ' Progress form reference, Nothing unless bP is True.
        Dim frmProg As frmRun = Nothing
        Dim iRet As Integer


        Try


            If bP = True Then
                Dim x As Integer
                Dim y As Integer
                Call Utilities.ETR_CenterFormOnTopWin(hW, x, y)
                frmProg = New frmRun()
                frmProg.Left = x
                frmProg.Top = y
                ' MODULENAME15 titles the stream-link run.
                frmProg.titleText = ETR_Message(ETGM_ETR_MODULENAME15)
                frmProg.initStep(ETR_Message(ETGM_ETR_STEPNAME), "", 0, 2, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            If Not frmProg Is Nothing Then
                frmProg.updateProgress(ETR_Message(ETGM_ETR_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
                frmProg.Refresh()
                Application.DoEvents()
            End If



            'raster Input
            Dim rRasterStream As New clsRaster(streamRasterIn)
            'flow dir Input
            Dim rRasterDir As New clsRaster(dirRasterIn)
            'create output rasterset
            Dim rOut As New clsRaster

            Dim extRaster As clsExtent = rRasterStream.getExtent()
            Dim bCreateAsInt As Boolean = False


            ' As with stream order, the Int32 output is based on the stream raster; the direction
            ' raster is only read by the worker.
            If rOut.createFromRaster(sRasterOut, rRasterStream, 1, Integer.MinValue, OSGeo.GDAL.DataType.GDT_Int32) = False Then
                giStreamLink = 1000099
                Exit Function
            End If

            'set Env env
            Call AppConfig.ETR_Globals()
            'run rs function
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                ' Failing the SmallTable check exits with 0.
                Dim bSetEnv As Boolean = RasterUtilities.ETR_RasterSetEnv(ETR_RasterProjection, frmProg)
                Exit Function
            End If


            If Not frmProg Is Nothing Then
                ' Step label for stream linking, shown before the worker.
                frmProg.updateProgress(ETR_Message(ETGM_ETGRID_STREAMLINK_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
            End If

            'run the function
            Dim lRet As Integer = RasterHydrology.ETR_StreamLink(rRasterStream, rRasterDir, rOut, frmProg)


            ' Here zero counts as failure: any result of 0 or below returns 1000099, whereas
            ' giNoFlowAreas accepts 0. Example: a worker result of 12 continues and ends with -1;
            ' a result of 0 returns 1000099 with no statistics saved.
            If lRet <= 0 Then
                giStreamLink = 1000099
                Exit Function
            End If

            Dim bDelGrids As Boolean = AppConfig.ETR_RemoveLayers(AppConfig.ETR_bDelGrids())
            If bDelGrids = False Then
                ' ETR_Test runs on the link output only when ETR_RemoveLayers returns False.
                Call RasterAlgorithms.ETR_Test(rOut)
            End If

            ' Statistics are saved for both the stream and direction inputs, with the results
            ' ignored.
            rRasterStream.SaveStatistics()

            If rRasterDir.SaveStatistics() = False Then
            End If


            ' Any result that reaches this point is positive, so output statistics are saved and
            ' -1 is set.
            If lRet > 0 Then
                If rOut.SaveStatistics() = False Then
                End If
                iRet = -1
            Else
                If Not rOut Is Nothing Then
                    If rOut.SaveStatistics() = False Then
                    End If
                    If rOut.deleteRaster() = False Then
                    End If
                End If
                iRet = 1000099
            End If

            If bP = True Then
                frmProg.Close()
                frmProg.Dispose()
            End If
            GC.Collect()
            ' Return code assigned after cleanup.
            giStreamLink = iRet

        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.gERRORDETAIL(), "giStreamLink", False)
            ' Exceptions are logged under the function name and returned as 1000098.
            giStreamLink = 1000098
        End Try

    End Function

    ''' <summary>
    ''' Convert a raster stream network into a feature class of lines and points using information from a flow direction raster
    ''' </summary>
    ''' <param name="streamRasterIn">Input stream raster path</param>
    ''' <param name="dirRasterIn">Input flow direction raster path</param>
    ''' <param name="sStreamOut">Output stream layer path</param>
    ''' <param name="sNodeOut">optional Output node layer path</param>
    ''' <param name="bP">Display progress form</param>
    ''' <param name="hW">Progress Parent windows pointer</param>
    ''' <returns>
    ''' Return -1 Normal
    ''' Return 1000098 General exception
    ''' Return 1000099 Cmd failed</returns>
    Public Function giStreamRasterToFeatures(ByVal streamRasterIn As String, ByVal dirRasterIn As String, _
                        ByVal sStreamOut As String, ByVal sNodeOut As String, _
                        ByVal bP As Boolean, ByVal hW As Integer) As Integer


        ' Progress form reference, created only when bP is True.
        Dim frmProg As frmRun = Nothing
        Dim iRet As Integer
        ' Declared before the Try, unlike the other functions where the worker result is a local
        ' declared at the call.
        Dim bRet As Boolean

        Try

            If bP = True Then
                Dim x As Integer
                Dim y As Integer
                Call Utilities.ETR_CenterFormOnTopWin(hW, x, y)
                frmProg = New frmRun()
                frmProg.Left = x
                frmProg.Top = y
                frmProg.titleText = ETR_Message(ETGM_ETR_MODULENAME16)
                ' The step name constant goes to initStep and the first update as it stands; the
                ' update before the worker passes it through ETR_Message.
                frmProg.initStep(ETGM_ETGRID_STREAMRASTER2FEATURE_STEPNAME, "", 0, 2, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            If Not frmProg Is Nothing Then
                frmProg.updateProgress(ETGM_ETGRID_STREAMRASTER2FEATURE_STEPNAME, ETR_Message(ETGM_ETR_DONE), 1)
                frmProg.Refresh()
                Application.DoEvents()
            End If

            'raster Input
            Dim rRasterStream As New clsRaster(streamRasterIn)
            'flow dir Input
            Dim rRasterDir As New clsRaster(dirRasterIn)

            'Layer output
            Dim lyrOutStream As New clsLayer(sStreamOut, String.Empty, String.Empty)
            'layer node output
            Dim lyrOutNode As clsLayer = Nothing
            ' The node layer is optional: an empty sNodeOut, or Nothing since VB compares that
            ' equal to String.Empty, leaves lyrOutNode Nothing, and the worker receives Nothing
            ' for it.
            If sNodeOut <> String.Empty Then
                lyrOutNode = New clsLayer(sNodeOut, String.Empty, String.Empty)
            End If

            'set Env env
            Call AppConfig.ETR_Globals()
            'run rs function
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                ' Failing the SmallTable check exits with 0 before the worker runs, after both
                ' output layers may already have been opened.
                Dim bSetEnv As Boolean = RasterUtilities.ETR_RasterSetEnv(ETR_RasterProjection, frmProg)
                Exit Function
            End If

            If Not frmProg Is Nothing Then
                ' Step label set before converting the stream raster to features.
                frmProg.updateProgress(ETR_Message(ETGM_ETGRID_STREAMRASTER2FEATURE_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
            End If

            'run the function
            bRet = RasterHydrology.ETR_StreamRasterToFeatures(rRasterStream, rRasterDir, lyrOutStream, lyrOutNode, frmProg)

            ' A worker failure returns 1000099 without finalising either output layer.
            If bRet = False Then
                giStreamRasterToFeatures = 1000099
                Exit Function
            End If

            ' Statistics are saved for both inputs and the results ignored.
            If rRasterStream.SaveStatistics() = False Then
            End If
            rRasterDir.SaveStatistics()
            ' The stream layer is always finalised; the node layer only when it was opened. The
            ' values returned by finalise are stored but never read.
            Dim bStreamOutPut As Object = lyrOutStream.finalise()
            If Not lyrOutNode Is Nothing Then
                Dim bNodeOutput As Object = lyrOutNode.finalise()
            End If

            ' bRet is True here, so -1 is set.
            If bRet = True Then
                iRet = -1
            Else
                Call Utilities.ETR_WriteLogEntry(ETR_Message(ETGM_ETGRID_STREAMRASTER2FEATURE_STEPNAME), ETR_Message(ETGM_ETR_RUNMODULEFAIL), False)
                iRet = 1000099
            End If

            If bP = True Then
                frmProg.Close()
                frmProg.Dispose()
            End If
            GC.Collect()
            ' Return code assigned after the form is closed.
            giStreamRasterToFeatures = iRet

        Catch ex As Exception
            ' The log source is the raw step-name constant rather than a function name or
            ' translated message.
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.gERRORDETAIL(), ETGM_ETGRID_STREAMRASTER2FEATURE_STEPNAME, False)
            giStreamRasterToFeatures = 1000098
        End Try

    End Function

    ''' <summary>
    ''' Snap pour points to cells of the highest flow accumulation within a given search distance
    ''' </summary>
    ''' <param name="sLayerIn">Input label layer path</param>
    ''' <param name="sRasterIn">Input flow accumulation raster path</param>
    ''' <param name="sLayerOut">Output elevation layer path</param>
    ''' <param name="sOption">Snap option string: NEAREST or MAXCUMULATIVEFLOW</param>
    ''' <param name="dDistance">Radius distance to search for highest accumulation cell</param>
    ''' <param name="bP">Display progress form</param>
    ''' <param name="hW">Progress Parent windows pointer</param>
    ''' <returns>
    ''' Return -1 Normal
    ''' Return 1000098 General exception
    ''' Return 1000099 Cmd failed</returns>
    Public Function giSnapPourPoints(ByVal sLayerIn As String, ByVal sRasterIn As String, _
                               ByVal sLayerOut As String, ByVal sOption As String, ByVal dDistance As Double, _
                                ByVal bP As Boolean, ByVal hW As Integer) _
                                  As Integer
        ' Progress form reference, Nothing unless bP is True.
        Dim frmProg As frmRun = Nothing
        Dim iRet As Integer

        Try

            If bP = True Then
                Dim x As Integer
                Dim y As Integer
                Call Utilities.ETR_CenterFormOnTopWin(hW, x, y)
                frmProg = New frmRun()
                frmProg.Left = x
                frmProg.Top = y
                frmProg.titleText = ETR_Message(ETGM_ETR_MODULENAME10)
                ' The first step is labelled as loading labels, since the input here is a layer
                ' rather than a raster.
                frmProg.initStep(ETR_Message(ETGM_GENERAL_LOADLABEL_STEPNAME), "", 0, 2, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            If Not frmProg Is Nothing Then
                frmProg.updateProgress(ETR_Message(ETGM_GENERAL_LOADLABEL_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
                frmProg.Refresh()
                Application.DoEvents()
            End If

            'layer output
            Dim lyrOutLabel As New clsLayer(sLayerIn, String.Empty, String.Empty)

            'raster input
            Dim rRaster As New clsRaster(sRasterIn)

            ' The input layer is copied to sLayerOut first so the worker acts on the copy while
            ' the input layer at sLayerIn is left as it was; a failed copy returns 1000099.
            Dim lyrOutSnap As New clsLayer()
            If lyrOutSnap.createFromLayerCopy(sLayerOut, lyrOutLabel) = False Then
                giSnapPourPoints = 1000099
                Exit Function
            End If

            ' Rewinds the OGR read cursor of the copied layer so that later reading starts at its
            ' first feature; an INPUTPOINTID real field is then added, and a False from addField
            ' does not stop the run.
            lyrOutSnap.hLayer.ResetReading()
            'create new field 
            If lyrOutSnap.addField("INPUTPOINTID", OSGeo.OGR.FieldType.OFTReal) = False Then
            End If

            'Set env env
            Call AppConfig.ETR_Globals()
            'run rs function
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                ' Failing the SmallTable check exits with 0 after the output copy and its new
                ' field already exist.
                Dim bSetEnv As Boolean = RasterUtilities.ETR_RasterSetEnv(ETR_RasterProjection, frmProg)
                Exit Function
            End If


            If Not frmProg Is Nothing Then
                ' Step label for snapping, set before the worker receives sOption and dDistance
                ' unchanged.
                frmProg.updateProgress(ETR_Message(ETGM_ADVANCED_SNAPPOURPOINT_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
            End If

            'run the function
            Dim bRet As Boolean = RasterHydrology.ETR_SnapPourPoints(rRaster, lyrOutSnap, _
                                                    sOption, dDistance, frmProg)

            ' Worker failure returns 1000099 without closing the raster or finalising either
            ' layer.
            If bRet = False Then
                giSnapPourPoints = 1000099
                Exit Function
            End If

            ' The accumulation raster is closed rather than having its statistics saved, and the
            ' close result is ignored.
            If rRaster.CloseDataset() = False Then
            End If

            ' Both the input layer and the snapped copy are finalised; the returned values are
            ' kept but not used.
            Dim bIn As Object = lyrOutLabel.finalise()
            Dim bOut As Object = lyrOutSnap.finalise()

            ' bRet is True here, so -1 is set.
            If bRet = True Then
                iRet = -1
            Else
                iRet = 1000099
            End If

            If bP = True Then
                frmProg.Close()
                frmProg.Dispose()
            End If
            GC.Collect()
            giSnapPourPoints = iRet

        Catch ex As Exception
            ' Logged under the snapping step message and returned as 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.gERRORDETAIL(), ETR_Message(ETGM_ADVANCED_SNAPPOURPOINT_STEPNAME), False)
            giSnapPourPoints = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Create a watershed for each cell based on an input flow direction raster and optional pour point features
    ''' </summary>
    ''' <param name="sRasterIn">Input flow direction raster path</param>
    ''' <param name="sRasterOut">Output watershed raster path</param>
    ''' <param name="sOutletFeature">Optional pour point feature Layer path</param>
    ''' <param name="sOutletFieldName">Optional pour point feature Layer field name</param>
    ''' <param name="bP">Display progress form</param>
    ''' <param name="hW">Progress Parent windows pointer</param>
    ''' <returns>
    ''' Return -1 Normal
    ''' Return 1000098 General exception
    ''' Return 1000099 Cmd failed</returns>
    Public Function giWatershed(ByVal sRasterIn As String, ByVal sRasterOut As String, _
                                 ByVal sOutletFeature As String, ByVal sOutletFieldName As String, _
                                 ByVal bP As Boolean, ByVal hW As Integer) _
                                  As Integer

        ' Progress form reference; it is closed by the Finally block on every exit path.
        Dim frmProg As frmRun = Nothing
        Dim iret As Integer
        ' Declared outside the Try and left Nothing unless an outlet path is given, so the worker
        ' can be called without pour points.
        Dim llayer As clsLayer = Nothing
        Try
            If bP = True Then
                Dim x As Integer
                Dim y As Integer
                Call Utilities.ETR_CenterFormOnTopWin(hW, x, y)
                frmProg = New frmRun()
                frmProg.Left = x
                frmProg.Top = y
                frmProg.titleText = ETR_Message(ETGM_ETR_MODULENAME17)
                frmProg.initStep(ETR_Message(ETGM_ETR_STEPNAME), "", 0, 2, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            If Not frmProg Is Nothing Then
                frmProg.updateProgress(ETR_Message(ETGM_ETR_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
                frmProg.Refresh()
                Application.DoEvents()
            End If

            'raster Input
            Dim rRaster As New clsRaster(sRasterIn)

            If sOutletFeature <> String.Empty Then
                ' The outlet layer is opened with the given field name; an empty or Nothing
                ' sOutletFeature skips this and passes Nothing to the worker.
                llayer = New clsLayer(sOutletFeature, sOutletFieldName, String.Empty)
            End If


            Dim bRet As Boolean
            'create output rasterset
            Dim rOut As New clsRaster

            Dim extRaster As clsExtent = rRaster.getExtent()
            Dim bCreateAsInt As Boolean = False


            ' The watershed output is Int32, created with 1 and Integer.MinValue from the
            ' direction input.
            If rOut.createFromRaster(sRasterOut, rRaster, 1, Integer.MinValue, OSGeo.GDAL.DataType.GDT_Int32) = False Then
                giWatershed = 1000099
                Exit Function
            End If


            'Set Env env
            Call AppConfig.ETR_Globals()
            'run rs function
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                ' A SmallTable sum other than 10 exits with 0; because Exit Function sits inside
                ' the Try, the Finally block still closes the form.
                Dim bSetEnv As Boolean = RasterUtilities.ETR_RasterSetEnv(ETR_RasterProjection, frmProg)
                Exit Function
            End If


            If Not frmProg Is Nothing Then
                ' Step label for the watershed run, set before the worker starts.
                frmProg.updateProgress(ETR_Message(ETGM_ETGRID_WATERSHED_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
            End If

            'run the function
            bRet = RasterHydrology.ETR_Watershed(rRaster, rOut, llayer, frmProg)

            ' Worker failure returns 1000099; the form is closed by the Finally block on this path
            ' too.
            If bRet = False Then
                giWatershed = 1000099
                Exit Function
            End If

            Dim bDelGrids As Boolean = AppConfig.ETR_RemoveLayers(AppConfig.ETR_bDelGrids())
            If bDelGrids = False Then
                ' ETR_Test runs on the watershed output only when ETR_RemoveLayers returns False.
                Call RasterAlgorithms.ETR_Test(rOut)
            End If

            ' Input statistics are refreshed; the result is ignored.
            If rRaster.SaveStatistics() = False Then
            End If
            ' bRet is True here, so output statistics are saved and -1 is set.
            If bRet = True Then
                If rOut.SaveStatistics() = False Then
                End If
                iret = -1
            Else
                If Not rOut Is Nothing Then
                    rOut.SaveStatistics()
                    If rOut.deleteRaster() = False Then
                    End If
                End If
                iret = 1000099
            End If
            GC.Collect()

            ' Return gives back iret; the Finally block then closes the form before control
            ' reaches the caller.
            Return iret
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.gERRORDETAIL(), ETR_Message(ETGM_ETGRID_WATERSHED_STEPNAME), False)
            ' The log source is the watershed step message; the form is still closed in Finally.
            Return 1000098
        Finally
            ' All cleanup of the form lives here, so every path, including exceptions and early
            ' exits, closes and disposes it once.
            If Not frmProg Is Nothing Then
                frmProg.Close()
                frmProg.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Create stream features, optional node features and an optional watershed raster from an input raster
    ''' </summary>
    ''' <param name="sRasterIn">Input raster path</param>
    ''' <param name="sOutStream">Output stream layer path</param>
    ''' <param name="sOption">the direction in which to snap pour points: NEAREST or MAXCUMULATIVEFLOW</param>
    ''' <param name="dThreshhold">cells with flow accumulation greater than the threshold value will be given the value of 1 in the output raster. Cells with a flow accumulation equal to or less than the threshold value will be assigned no data</param>
    ''' <param name="sOutNode">(optional)the name of the optional output node feature layer(points)</param>  
    ''' <param name="sWatershedRaster">(optional)output watershed raster</param>
    ''' <param name="bP">Display progress form</param>
    ''' <param name="hW">Progress Parent windows pointer</param>
    ''' <returns>
    ''' Return -1 Normal
    ''' Return 1000098 General exception
    ''' Return 1000099 Cmd failed</returns>
    Public Function giStreamsAndWatershed(ByVal sRasterIn As String, ByVal sOutStream As String, _
                              ByVal sOption As String, ByVal dThreshhold As Double, _
                              ByVal sOutNode As String, ByVal sWatershedRaster As String, _
                              ByVal bP As Boolean, ByVal hW As Integer) _
                               As Integer


        ' Progress form reference; it is closed in the Finally block.
        Dim frmProg As frmRun = Nothing
        Dim iret As Integer
        ' Both output layers and the temporary raster are declared outside the Try so they can be
        ' Nothing-tested later and the Finally block can reach the temporary copy.
        Dim lyroutStream As clsLayer = Nothing
        Dim lyroutNode As clsLayer = Nothing
        Dim rRasterTemp As clsRaster = Nothing

        Try

            If bP = True Then
                Dim x As Integer
                Dim y As Integer
                Call Utilities.ETR_CenterFormOnTopWin(hW, x, y)
                frmProg = New frmRun()
                frmProg.Left = x
                frmProg.Top = y
                frmProg.titleText = ETR_Message(ETGM_ETR_MODULENAME11)
                frmProg.initStep(ETR_Message(ETGM_ETR_STEPNAME), "", 0, 2, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            If Not frmProg Is Nothing Then
                frmProg.updateProgress(ETR_Message(ETGM_ETR_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
                frmProg.Refresh()
                Application.DoEvents()
            End If


            'raster Input
            Dim rRaster As New clsRaster(sRasterIn)

            'Layer output
            If sOutStream <> String.Empty Then
                ' The stream layer is optional; an empty or Nothing path leaves lyroutStream
                ' Nothing for the worker.
                lyroutStream = New clsLayer(sOutStream, String.Empty, String.Empty)
            End If
            'Layer output
            If sOutNode <> String.Empty Then
                ' The node layer is optional in the same way.
                lyroutNode = New clsLayer(sOutNode, String.Empty, String.Empty)
            End If


            Dim bRet As Boolean
            'create output rasterset

            Dim rOut As clsRaster = Nothing


            ' The watershed raster is optional too: without a path rOut stays Nothing and the
            ' worker gets Nothing for it.
            If sWatershedRaster <> String.Empty Then
                rOut = New clsRaster()
                Dim bCreateAsInt As Boolean = False
                ' When requested, the watershed output is Int32 with 1 and Integer.MinValue, based
                ' on the input raster; a creation failure returns 1000099 and the Finally block
                ' closes the form.
                If rOut.createFromRaster(sWatershedRaster, rRaster, 1, Integer.MinValue, OSGeo.GDAL.DataType.GDT_Int32) = False Then
                    giStreamsAndWatershed = 1000099
                    Exit Function
                End If
            End If

            'creating GRIDS for temporary use
            'Set Env env
            Call AppConfig.ETR_Globals()
            'run rs function
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                ' Failing the SmallTable check exits with 0 before any copy is made, and the
                ' Finally block then only closes the form.
                Dim bSetEnv As Boolean = RasterUtilities.ETR_RasterSetEnv(ETR_RasterProjection, frmProg)
                Exit Function
            End If


            If Not frmProg Is Nothing Then
                frmProg.updateProgress(ETR_Message(ETGM_ETGRID_STREAMSANDWATERSHED_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
            End If

            'run the function
            Dim bDeleteTempRaster As Boolean = AppConfig.ETR_RemoveLayers(AppConfig.ETR_bDelGrids())


            ' When ETR_RemoveLayers returns False the input is copied to the temporary folder
            ' under a "LayF" name, ETR_Test runs on the copy and its statistics are saved, and the
            ' worker then reads the copy.
            If bDeleteTempRaster = False Then
                'Copy raster
                Dim sFolder As String = Utilities.gTEMPFOLDERPER()
                Dim sRasName As String = RasterUtilities.ETR_GetTempRasterName("LayF", String.Empty)
                Dim sNewMaskName As String = sFolder + "/" + sRasName
                rRasterTemp = New clsRaster()
                If rRasterTemp.copyFromRaster(sNewMaskName, rRaster) = False Then
                End If
                Call RasterAlgorithms.ETR_Test(rRasterTemp)
                If rRasterTemp.SaveStatistics() = False Then
                End If
                ' rRaster now points at the copy, so the statistics save and any delete below act
                ' on the temporary raster, not on sRasterIn.
                rRaster = New clsRaster(sNewMaskName)
            End If

            ' Each of the three outputs may be Nothing; the worker receives them as they are along
            ' with sOption and dThreshhold.
            bRet = RasterHydrology.ETR_StreamsAndWatershed(rRaster, lyroutStream, sOption, dThreshhold, lyroutNode, rOut, frmProg)

            ' Worker failure returns 1000099; the Finally block still deletes the temporary copy
            ' and closes the form.
            If bRet = False Then
                giStreamsAndWatershed = 1000099
                Exit Function
            End If
            If rRaster.SaveStatistics() = False Then
            End If

            ' Only outputs that were actually opened are finalised or have their statistics saved,
            ' so any mix of requested outputs works. Example: a stream path with empty node and
            ' watershed paths finalises just lyroutStream.
            If bRet = True Then
                If Not lyroutStream Is Nothing Then
                    Dim bOuput As Object = lyroutStream.finalise()
                End If

                If Not lyroutNode Is Nothing Then
                    Dim bOutput As Object = lyroutNode.finalise()
                End If
                If Not rOut Is Nothing Then
                    rOut.SaveStatistics()
                End If
                iret = -1
            Else
                If bDeleteTempRaster = False Then
                    If rRaster.SaveStatistics() = False Then
                    End If
                    rRaster.deleteRaster()
                End If
                iret = 1000099
            End If
            GC.Collect()
            ' Return gives back iret after the collection; the Finally block runs next.
            Return iret
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.gERRORDETAIL(), ETR_Message(ETGM_ETGRID_STREAMSANDWATERSHED_STEPNAME), False)
            ' Exceptions are logged under the combined step message and returned as 1000098.
            Return 1000098

        Finally
            ' The temporary copy is deleted on every exit path that created it, with a failed
            ' delete ignored, and the form is closed after that.
            If Not rRasterTemp Is Nothing Then
                If rRasterTemp.deleteRaster() = False Then
                End If
            End If
            If Not frmProg Is Nothing Then
                frmProg.Close()
                frmProg.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Create a watershed for a single input location and flow direction raster
    ''' </summary>
    ''' <param name="sRasterIn">Input flow direction raster path</param>
    ''' <param name="sRasterOut">Output watershed raster path</param>
    ''' <param name="xCoor">Location x coordinate</param>
    ''' <param name="yCoor">Location y coordinate</param>
    ''' <param name="bP">Display progress form</param>
    ''' <param name="hW">Progress Parent windows pointer</param>
    ''' <returns>
    ''' Return -1 Normal
    ''' Return 1000098 General exception
    ''' Return 1000099 Cmd failed</returns>
    Public Function giPointWatershed(ByVal sRasterIn As String, ByVal sRasterOut As String, _
                              ByVal xCoor As Double, ByVal yCoor As Double, _
                              ByVal bP As Boolean, ByVal hW As Integer) As Integer

        ' Progress form reference, Nothing unless bP is True.
        Dim frmProg As frmRun = Nothing
        Dim iRet As Integer

        Try

            If bP = True Then
                Dim x As Integer
                Dim y As Integer
                Call Utilities.ETR_CenterFormOnTopWin(hW, x, y)
                frmProg = New frmRun()
                frmProg.Left = x
                frmProg.Top = y
                ' MODULENAME18 titles the point-watershed run.
                frmProg.titleText = ETR_Message(ETGM_ETR_MODULENAME18)
                frmProg.initStep(ETR_Message(ETGM_ETR_STEPNAME), "", 0, 2, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            If Not frmProg Is Nothing Then
                frmProg.updateProgress(ETR_Message(ETGM_ETR_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
                frmProg.Refresh()
                Application.DoEvents()
            End If
            'raster Input
            Dim rRaster As New clsRaster(sRasterIn)
            'create output rasterset
            Dim rOut As New clsRaster

            Dim extRaster As clsExtent = rRaster.getExtent()
            Dim bCreateAsInt As Boolean = False


            ' The single-point watershed output is Int32 with 1 and Integer.MinValue, based on the
            ' direction input.
            If rOut.createFromRaster(sRasterOut, rRaster, 1, Integer.MinValue, OSGeo.GDAL.DataType.GDT_Int32) = False Then
                giPointWatershed = 1000099
                Exit Function
            End If


            'Set Env env
            Call AppConfig.ETR_Globals()
            'run rs function
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                ' A SmallTable sum other than 10 exits with 0 after ETR_RasterSetEnv.
                Dim bSetEnv As Boolean = RasterUtilities.ETR_RasterSetEnv(ETR_RasterProjection, frmProg)
                Exit Function
            End If


            If Not frmProg Is Nothing Then
                ' Step label set before the worker, which receives xCoor and yCoor unchanged.
                frmProg.updateProgress(ETR_Message(ETGM_GENERAL_POINTWATERSHED_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
            End If

            'run the function
            Dim bRet As Boolean = RasterHydrology.ETR_PointWatershed(rRaster, rOut, xCoor, yCoor, frmProg)

            ' Worker failure returns 1000099 before statistics or ETR_Test.
            If bRet = False Then
                giPointWatershed = 1000099
                Exit Function
            End If


            Dim bDelgrids As Boolean = AppConfig.ETR_RemoveLayers(AppConfig.ETR_bDelGrids())
            If bDelgrids = False Then
                ' ETR_Test runs on the output only when ETR_RemoveLayers returns False.
                Call RasterAlgorithms.ETR_Test(rOut)
            End If

            ' Input statistics are refreshed and the result ignored.
            If rRaster.SaveStatistics() = False Then
            End If

            ' bRet is True here, so output statistics are saved and -1 is set.
            If bRet = True Then
                If rOut.SaveStatistics() = False Then
                End If
                iRet = -1
            Else
                If Not rOut Is Nothing Then
                    rOut.SaveStatistics()
                    If rOut.deleteRaster() = False Then
                    End If
                End If
                iRet = 1000099
            End If

            If bP = True Then
                frmProg.Close()
                frmProg.Dispose()
            End If
            GC.Collect()
            ' Return code assigned after cleanup.
            giPointWatershed = iRet

        Catch ex As Exception
            ' Logged under the point-watershed step message and returned as 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.gERRORDETAIL(), ETR_Message(ETGM_GENERAL_POINTWATERSHED_STEPNAME), False)
            giPointWatershed = 1000098
        End Try
    End Function

    ''' <summary>
    ''' Create a cell group that contains the most upstream cell created by tracing through a flow direction raster in the opposite direction from the specified stream from each input location
    ''' </summary>
    ''' <param name="sRasterIn">Input flow direction raster path</param>   
    ''' <param name="xCoor">Location x coordinate</param>
    ''' <param name="yCoor">Location y coordinate</param>
    ''' <param name="sRasterOut">Output traced flow direction raster path</param>
    ''' <param name="bP">Display progress form</param>
    ''' <param name="hW">Progress Parent windows pointer</param>
    ''' <returns>
    ''' Return -1 Normal
    ''' Return 1000098 General exception
    ''' Return 1000099 Cmd failed</returns>
    Public Function giFlowTrace(ByVal sRasterIn As String, ByVal sRasterOut As String, _
                              ByVal xCoor As Double, ByVal yCoor As Double, _
                              ByVal bP As Boolean, ByVal hW As Integer) As Integer


        ' Parameters are taken in the order input path, output path, x, y, and the coordinates are
        ' passed to the worker unchanged; this is the progress form reference, Nothing unless bP
        ' is True.
        Dim frmProg As frmRun = Nothing
        Dim iRet As Integer


        Try

            If bP = True Then
                Dim x As Integer
                Dim y As Integer
                Call Utilities.ETR_CenterFormOnTopWin(hW, x, y)
                frmProg = New frmRun()
                frmProg.Left = x
                frmProg.Top = y
                ' MODULENAME19 titles the flow-trace run.
                frmProg.titleText = ETR_Message(ETGM_ETR_MODULENAME19)
                frmProg.initStep(ETR_Message(ETGM_ETR_STEPNAME), "", 0, 2, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            If Not frmProg Is Nothing Then
                frmProg.updateProgress(ETR_Message(ETGM_ETR_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
                frmProg.Refresh()
                Application.DoEvents()
            End If
            'raster Input
            Dim rRaster As New clsRaster(sRasterIn)
            'create output rasterset
            Dim rOut As New clsRaster

            Dim extRaster As clsExtent = rRaster.getExtent()
            Dim bCreateAsInt As Boolean = False

            ' The traced output is Int32 with 1 and Integer.MinValue, based on the direction
            ' input.
            If rOut.createFromRaster(sRasterOut, rRaster, 1, Integer.MinValue, OSGeo.GDAL.DataType.GDT_Int32) = False Then
                giFlowTrace = 1000099
                Exit Function
            End If


            'Set Env env
            Call AppConfig.ETR_Globals()

            'run rs function
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                ' Failing the SmallTable check exits with 0 after the output has been created.
                Dim bSetEnv As Boolean = RasterUtilities.ETR_RasterSetEnv(ETR_RasterProjection, frmProg)
                Exit Function
            End If


            If Not frmProg Is Nothing Then
                ' Step label for the trace, set before the worker starts.
                frmProg.updateProgress(ETR_Message(ETGM_ETGRID_FLOWTRACE_STEPNAME), ETR_Message(ETGM_ETR_DONE), 1)
            End If

            'run the function
            Dim bRet As Boolean = RasterHydrology.ETR_FlowTrace(rRaster, rOut, xCoor, yCoor, frmProg)

            ' Worker failure returns 1000099 before statistics or ETR_Test.
            If bRet = False Then
                giFlowTrace = 1000099
                Exit Function
            End If


            Dim bDelGrids As Boolean = AppConfig.ETR_RemoveLayers(AppConfig.ETR_bDelGrids())
            If bDelGrids = False Then
                ' ETR_Test runs on the traced output only when ETR_RemoveLayers returns False.
                Call RasterAlgorithms.ETR_Test(rOut)
            End If

            ' Input statistics are saved without checking the result.
            rRaster.SaveStatistics()

            ' bRet is True here, so output statistics are saved and -1 is set.
            If bRet = True Then
                If rOut.SaveStatistics() = False Then
                End If
                iRet = -1
            Else
                If Not rOut Is Nothing Then
                    If rOut.SaveStatistics() = False Then
                    End If
                    If rOut.deleteRaster() = False Then
                    End If
                End If
                iRet = 1000099
            End If

            If bP = True Then
                frmProg.Close()
                frmProg.Dispose()
            End If
            GC.Collect()
            ' Return code assigned after the form is closed.
            giFlowTrace = iRet

        Catch ex As Exception
            ' The log source is the generic run-module-fail message rather than the function or
            ' step name.
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.gERRORDETAIL(), ETR_Message(ETGM_ETR_RUNMODULEFAIL), False)
            giFlowTrace = 1000098
        End Try
    End Function

End Module
End Namespace
