' Each public function here runs one geoprocessing command and returns an Integer status. It opens
' the vector or raster inputs through clsLayer and clsRaster, creates the output with a GDAL data
' type and no-data value chosen in this module, and hands the real work to an engine routine such
' as VectorToRasterConverter, RasterTools2, DistanceTools, CostDistanceAlgorithms,
' ContourGenerator, ViewshedTools or a fill method on clsRaster. Most functions follow the same
' order: an optional progress form when bP is True, opening inputs, creating the output, a memory
' gate through AppConfig, the engine call, an ETR_Test pass when AppConfig reports the raster
' state as undefined, saving statistics, closing datasets and GC.Collect. The status codes are -1
' for success, 1000099 when a step reports failure and 1000098 when an exception is caught and
' logged; leaving through the memory gate returns the unassigned value 0.
Option Strict Off
Option Explicit On

Imports ETSCommonApp
Imports ETParserClass
Imports App.Rasters

Imports OSGeo.OGR
Imports OSGeo.GDAL

Namespace DormeRia
''' <summary>
''' The module has no fields of its own. Each function creates and releases its own layers, rasters
''' and progress form, so the calls share no state apart from what AppConfig, Utilities and
''' ResourceStrings hold.
''' </summary>
Public Module gCommon

    ''' <summary>
    ''' Rasterises the features of sLayerIn into a new single-band raster at sRasterOut. The output
    ''' data type follows the type of sValueField, sPriorityField goes to clsLayer with it, and
    ''' bThick goes to the engine unchanged. The four ext* bounds can fix the output extent,
    ''' dCellSize sets the cell size, and hW is used only to place the progress form. Unlike most of
    ''' the other functions, an engine failure here also finalises the layer, deletes the partial
    ''' output and closes the form before returning 1000099.
    ''' </summary>
    Public Function giFeaturesToRaster(sLayerIn As String, sRasterOut As String, dCellSize As Double, sValueField As String, sPriorityField As String, extXmin As Double, extXmax As Double, extYmin As Double, extYmax As Double, bThick As Boolean, bP As Boolean, hW As Integer) As Integer

        'kind of a layer to raster operation:
        'there are no manipulations done on sLayerIn, all calculated stuff going to sRasterOut

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        ' bErrOnCancel receives the result of StopRun at the memory gate. bInRasterDefined holds
        ' the AppConfig check that decides whether ETR_Test runs on the output.
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim oLayerMain As clsLayer
        Dim oRasterOut As clsRaster
        Dim dMinVal As Double
        Dim eOutputRasterType As DataType

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                ' GetFormPosition fills iLeft and iTop from hW, and these set where the progress
                ' form opens. The same two locals are passed in from every function in this
                ' module.
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                pfrmRun.titleText = ResourceStrings.GetString(278)
                ' initStep opens the first step with a fixed detail text of "Initialising...".
                ' Every function here passes the numeric arguments 0, 2, 1 in the same way, so the
                ' form always starts at the same point.
                pfrmRun.initStep(ResourceStrings.GetString(345), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                ' DoEvents lets the newly shown form paint before the long synchronous work blocks
                ' the UI thread. Without it, the window could stay blank until the run finishes.
                System.Windows.Forms.Application.DoEvents()
            End If

            ' This guard tests pfrmRun for Nothing rather than testing bP. A batch run has bP
            ' False and pfrmRun Nothing, so it skips every progress call. The same test guards
            ' each later update.
            If Not pfrmRun Is Nothing Then
                ' The step label and its detail both come from the resource table. Refresh and
                ' DoEvents below push the new text to the screen right away.
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'mandatory parameters go 'as is'
            oLayerMain = New clsLayer(sLayerIn, sValueField, sPriorityField)

            'get the output data type
            eOutputRasterType = oLayerMain.getDataType(sValueField)

            'change no data value accordingly
            Select Case eOutputRasterType
                ' getDataType returned GDT_Unknown for sValueField. The run stops with 1000099
                ' before any output file exists, so nothing on disk needs cleaning up.
                Case DataType.GDT_Unknown
                    giFeaturesToRaster = 1000099
                    Exit Function
                Case DataType.GDT_Float32
                    ' -3.4028234663852886E+38 is the lowest finite Float32 value. Using it as
                    ' no-data puts the marker at the bottom of the type's range.
                    dMinVal = -3.4028234663852886E+38
                Case DataType.GDT_Int16
                    ' -32768 is the smallest Int16 value, the no-data marker for 16-bit integer
                    ' output.
                    dMinVal = -32768
                Case DataType.GDT_Int32
                    ' -2147483648 is the smallest Int32 value. A type not listed in this Select,
                    ' such as GDT_Byte or GDT_Float64, falls through with dMinVal still at its
                    ' initial 0, and 0 is then passed on as the no-data value.
                    dMinVal = -2147483648.0#
            End Select

            'check if extents have been defined
            Dim extent As clsExtent = Nothing
            ' An explicit extent is built unless all four bounds are zero. A single bound of
            ' exactly 0, for instance xmin = 0 on a grid that starts at the origin, is kept;
            ' only when all four are 0 does extent stay Nothing for createFromLayer.
            If (extXmin <> 0 Or extXmax <> 0 Or extYmin <> 0 Or extYmax <> 0) Then
                ' clsExtent takes both x bounds first, then both y bounds: xmin, xmax, ymin, ymax.
                ' The same order is used everywhere in this module.
                extent = New clsExtent(extXmin, extXmax, extYmin, extYmax)
            End If

            ' The output object is created before createFromLayer runs. The failure branch below
            ' can then call deleteRaster on it once the file exists.
            oRasterOut = New clsRaster()
            ' createFromLayer builds sRasterOut from the layer handle with one band, cells of
            ' dCellSize, dMinVal as no-data and the type read from the field. When extent is
            ' Nothing the bounds are left to the method. The last argument comes from
            ' Utilities.gsGetACOption, just as in the other layer-based functions.
            bOK = oRasterOut.createFromLayer(sRasterOut, oLayerMain.hLayer, 1, dCellSize, dMinVal, eOutputRasterType, extent, Utilities.gsGetACOption())

            'return on error
            If (Not bOK) Then
                ' This function logs a creation failure, and it is the only failure it logs. The
                ' GDT_Unknown exit and the engine-failure exit return 1000099 without a log entry.
                Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(414), ResourceStrings.GetString(457), False)

                giFeaturesToRaster = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' CheckMemory runs first. Then the run goes on only while twice SmallTable(5), plus
            ' SmallTable(2), plus SmallTable(9), equals exactly 10. Any other total sends the run
            ' to StopRun with the progress form, which is Nothing in batch mode.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                ' Exit Function here leaves the return value unassigned, so the caller gets 0.
                ' That value differs from -1, 1000099 and 1000098.
                Exit Function
            End If

            'progress indication
            If Not pfrmRun Is Nothing Then
                ' Progress moves to the main processing step just before the engine call, so the
                ' form shows the step that can take longest.
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            'the main operation
            bOK = VectorToRasterConverter.ETR_FeaturesToRaster(oLayerMain, oRasterOut, bThick, pfrmRun)

            ' When the engine fails, the order of cleanup is: finalise the layer, then save
            ' statistics and delete the output file. This keeps a half-filled raster from being
            ' left at sRasterOut.
            If Not bOK Then
                oLayerMain.finalise()
                If Not oRasterOut Is Nothing Then
                    oRasterOut.SaveStatistics()
                    oRasterOut.deleteRaster()
                End If
                ' Testing bP here is the same as testing pfrmRun for Nothing, because the form is
                ' created only when bP is True.
                If bP Then
                    pfrmRun.Close()
                    pfrmRun.Dispose()
                End If
                giFeaturesToRaster = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            ' ETR_Test runs on the finished output only when AppConfig reports the raster state as
            ' not defined. It runs after the engine, so it sees the filled raster.
            If Not bInRasterDefined Then
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(oRasterOut)
            End If

            'clean up and invalidate object to free memory
            Dim bOK1 As Object = oLayerMain.finalise

            ' Reaching this point means the engine succeeded. The output's statistics are saved
            ' before the success code is set.
            If bOK Then

                Dim bOK2 As Boolean = oRasterOut.SaveStatistics()

                ' -1 is the success code used by every function in this module.
                giFeaturesToRaster = -1
            Else
                If Not oRasterOut Is Nothing Then

                    Dim bOK2 As Boolean = oRasterOut.SaveStatistics()

                    oRasterOut.deleteRaster()
                End If

                giFeaturesToRaster = 1000099
            End If

            ' The form is closed and disposed before the return, so a caller running inside the UI
            ' gets its window back before GC.Collect runs.
            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            ' Exit Function leaves the Try with -1 already stored and skips the Catch block.
            Exit Function

        Catch ex As Exception

            ' The log line joins the exception message with the current method name from
            ' gsGetMethodName. The second argument is a resource string chosen for this operation.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(457), False)

            ' 1000098 marks a caught exception, which lets the caller tell it apart from the
            ' 1000099 of a step that only reported failure.
            giFeaturesToRaster = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Rasterises the features of sLayerIn into a Float32 raster, taking values from sValueField
    ''' with no priority field. The output type is fixed rather than read from the field, there is
    ''' no way to pass an explicit extent, and the engine's third argument is always False.
    ''' </summary>
    Public Function giContoursToRaster(sLayerIn As String, sRasterOut As String, dCellSize As Double, sValueField As String, bP As Boolean, hW As Integer) As Integer

        'kind of a layer to raster operation
        'there are no manipulations done on sLayerIn, all calculated stuff going to sRasterOut

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim oLayerMain As clsLayer
        Dim oRasterOut As clsRaster
        Dim dNoData As Double
        Dim eOutputRasterType As DataType

        Dim oExtent As clsExtent

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                pfrmRun.titleText = ResourceStrings.GetString(536)
                ' The same resource string names the first step here and in the progress update
                ' below, so the form shows one label through initialisation.
                pfrmRun.initStep(ResourceStrings.GetString(603), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(603), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'mandatory parameters go 'as is'
            oLayerMain = New clsLayer(sLayerIn, sValueField, String.Empty)

            'defined
            eOutputRasterType = DataType.GDT_Float32
            ' Float32 output always uses the lowest finite Float32 value as no-data, whatever the
            ' type of sValueField.
            dNoData = -3.4028234663852886E+38

            ' A Nothing extent leaves the output bounds to createFromLayer, which receives only
            ' the layer handle.
            oExtent = Nothing

            'create output raster file and add allocate band with no data value
            oRasterOut = New clsRaster()
            ' createFromLayer gets one band, dCellSize, the fixed no-data value and type, and the
            ' option string from gsGetACOption.
            bOK = oRasterOut.createFromLayer(sRasterOut, oLayerMain.hLayer, 1, dCellSize, dNoData, eOutputRasterType, oExtent, Utilities.gsGetACOption())

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099 without a log entry, and the progress form is
                ' left as it is.
                giContoursToRaster = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' This is the same memory gate used by every function. A total other than 10 ends the
            ' run through StopRun with the return value still at 0.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            ' False is passed in the position where giFeaturesToRaster forwards its bThick
            ' argument.
            bOK = VectorToRasterConverter.ETR_ContoursToRaster(oLayerMain, oRasterOut, False, pfrmRun)

            If Not bOK Then
                giContoursToRaster = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            ' The output is tested only when the raster state is not defined, as in
            ' giFeaturesToRaster.
            If Not bInRasterDefined Then
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(oRasterOut)
            End If

            'clean up and invalidate object to free memory
            Dim bOK1 As Object = oLayerMain.finalise

            ' After a successful engine call, the statistics are saved first and then -1 is set.
            If bOK Then

                Dim bOK2 As Boolean = oRasterOut.SaveStatistics()

                giContoursToRaster = -1
            Else
                If Not oRasterOut Is Nothing Then

                    Dim bOK2 As Boolean = oRasterOut.SaveStatistics()

                    Dim bOK3 As Boolean = oRasterOut.deleteRaster()
                End If

                giContoursToRaster = 1000099
            End If

            ' The form exists only when bP was True, so only then is it closed here.
            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch myErr As Exception

            ' An exception is logged with this operation's own resource string as category and
            ' returns 1000098.
            Utilities.ETR_WriteLogEntry(myErr.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(634), False)

            giContoursToRaster = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Builds a Float32 density raster from the features of sLayerIn, using sElField as the value
    ''' field. dRadius and dCoef go to ETR_DensityRaster unchanged. The output extent is left to
    ''' createFromLayer, and dCellSize sets the resolution.
    ''' </summary>
    Public Function giDensityRaster(sLayerIn As String, sRasterOut As String, sElField As String, dCellSize As Double, dRadius As Double, dCoef As Double, bP As Boolean, hW As Integer) As Integer

        'kind of a layer to raster operation
        'there are no manipulations done on sLayerIn, all calculated stuff going to sRasterOut

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim oLayerMain As clsLayer
        Dim oRasterOut As clsRaster
        Dim dNoData As Double
        Dim eOutputRasterType As DataType

        Dim oExtent As clsExtent

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                pfrmRun.titleText = ResourceStrings.GetString(671)
                ' The resource string used for the step label here is the same one used by most
                ' raster-input functions, unlike giContoursToRaster.
                pfrmRun.initStep(ResourceStrings.GetString(345), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(345), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'mandatory parameters go 'as is'
            oLayerMain = New clsLayer(sLayerIn, sElField, String.Empty)
            ' sElField reaches the layer twice, through the constructor and through this property.
            ' After this line, valueField holds sElField no matter what the constructor stored.
            oLayerMain.valueField = sElField

            'defined
            dNoData = -3.4028234663852886E+38
            eOutputRasterType = DataType.GDT_Float32

            ' With no extent, the output covers whatever bounds createFromLayer takes from the
            ' layer handle.
            oExtent = Nothing

            'create output raster file and add allocate band with no data value
            oRasterOut = New clsRaster()
            ' The layer's handle, not the clsLayer object, drives the output layout. The clsLayer
            ' itself goes to the engine later.
            bOK = oRasterOut.createFromLayer(sRasterOut, oLayerMain.hLayer, 1, dCellSize, dNoData, eOutputRasterType, oExtent, Utilities.gsGetACOption())

            'return on error
            If Not bOK Then
                ' If creation fails, the run stops before the memory gate and before the engine
                ' touches any data.
                giDensityRaster = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' The memory gate runs after the output file exists. A failed check therefore leaves
            ' that file in place and returns 0.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            'call the main engine
            If Not pfrmRun Is Nothing Then
                ' The form moves to the processing step only after the output is created and
                ' memory has passed.
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' Nothing here checks the range of dRadius or dCoef. Zero or negative values reach
            ' ETR_DensityRaster as given.
            bOK = VectorToRasterConverter.ETR_DensityRaster(oLayerMain, oRasterOut, dRadius, dCoef, pfrmRun)

            If Not bOK Then
                giDensityRaster = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            ' ETR_Test sees the output only after the density values have been written.
            If Not bInRasterDefined Then
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(oRasterOut)
            End If

            'clean up and invalidate object to free memory
            oLayerMain.finalise()

            ' With the engine done, the statistics on the output are written before reporting -1.
            If bOK Then

                oRasterOut.SaveStatistics()
                giDensityRaster = -1
            Else
                If Not oRasterOut Is Nothing Then

                    Dim bFree As Boolean = oRasterOut.SaveStatistics()
                    oRasterOut.deleteRaster()
                End If

                giDensityRaster = 1000099
            End If

            ' The progress form is released only in the interactive case, since pfrmRun is Nothing
            ' otherwise.
            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch myErr As Exception

            ' The exception text and method name are logged under this function's own resource
            ' string.
            Utilities.ETR_WriteLogEntry(myErr.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(716), False)

            giDensityRaster = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Interpolates the point values in sElField by inverse distance weighting into a Float32
    ''' raster at sRasterOut. dPower, iNumPoints and dCutoff go to ETR_IDW unchanged, and the output
    ''' extent comes from createFromLayer.
    ''' </summary>
    Public Function giIDW(sLayerIn As String, sRasterOut As String, sElField As String, dCellSize As Double, dPower As Double, iNumPoints As Integer, dCutoff As Double, bP As Boolean, hW As Integer) As Integer

        'kind of a layer to raster operation
        'there are no manipulations done on sLayerIn, all calculated stuff going to sRasterOut

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim oLayerMain As clsLayer
        Dim oRasterOut As clsRaster
        Dim dNoData As Double
        Dim eOutputRasterType As DataType

        Dim oExtent As clsExtent

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                pfrmRun.titleText = ResourceStrings.GetString(747)
                ' The initial step label matches the one in giDensityRaster, and the title
                ' resource is specific to this operation.
                pfrmRun.initStep(ResourceStrings.GetString(345), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(345), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'mandatory parameters go 'as is'
            oLayerMain = New clsLayer(sLayerIn, sElField, String.Empty)
            ' As in giDensityRaster, valueField is assigned again after construction, so it holds
            ' sElField.
            oLayerMain.valueField = sElField

            'defined
            dNoData = -3.4028234663852886E+38
            eOutputRasterType = DataType.GDT_Float32

            ' No extent is passed, so the grid covers the bounds that createFromLayer gets from
            ' the layer.
            oExtent = Nothing

            'create output raster file and add allocate band with no data value
            oRasterOut = New clsRaster()
            ' The output is created before the memory gate, with one band at dCellSize.
            bOK = oRasterOut.createFromLayer(sRasterOut, oLayerMain.hLayer, 1, dCellSize, dNoData, eOutputRasterType, oExtent, Utilities.gsGetACOption())

            'return on error
            If Not bOK Then
                ' A failed creation ends the run with 1000099 before any interpolation.
                giIDW = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' Failing the memory gate stops the run through StopRun and returns 0.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            'call the main engine
            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' dPower, iNumPoints and dCutoff pass straight through; this function does not check
            ' them.
            bOK = VectorToRasterConverter.ETR_IDW(oLayerMain, oRasterOut, dPower, iNumPoints, dCutoff, pfrmRun)

            If Not bOK Then
                giIDW = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            ' When the raster state is undefined, ETR_Test runs over the interpolated output.
            If Not bInRasterDefined Then
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(oRasterOut)
            End If

            'clean up and invalidate object to free memory
            Dim bOK1 As Object = oLayerMain.finalise

            ' On success, statistics are saved and -1 is returned.
            If bOK Then

                Dim bOK2 As Boolean = oRasterOut.SaveStatistics()
                giIDW = -1
            Else
                If Not oRasterOut Is Nothing Then

                    oRasterOut.SaveStatistics()

                    Dim bDelete As Boolean = oRasterOut.deleteRaster()
                End If

                giIDW = 1000099
            End If

            ' The form is closed and disposed only when it was created, that is, when bP is True.
            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' An exception is logged with the method name and returns 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(784), False)

            giIDW = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Computes curvature from the raster at sRasterIn into a new Float32 raster at sRasterOut. The
    ''' output has the layout of the input and one band. sOption is forwarded unchanged to
    ''' RasterTools2.ETR_RasterCurvature, which picks what to compute.
    ''' </summary>
    Public Function giRasterCurvature(sRasterIn As String, sRasterOut As String, sOption As String, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim dMinVal As Double
        Dim eOutputRasterType As DataType

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The form title is specific to curvature, while the step label is the shared one
                ' for raster inputs.
                pfrmRun.titleText = ResourceStrings.GetString(795)
                pfrmRun.initStep(ResourceStrings.GetString(345), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(345), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'create output raster file and add allocate band with no data value
            Dim rsIn As clsRaster = New clsRaster(sRasterIn)

            Dim rsOut As clsRaster = New clsRaster()

            ' The output is always Float32, whatever the input type.
            eOutputRasterType = DataType.GDT_Float32
            ' This is the lowest finite Float32 value, used as the output's no-data marker.
            dMinVal = -3.4028234663852886E+38
            ' This createFromRaster overload takes the output path, the source raster, a band
            ' count of 1, the no-data value and the type. The output therefore copies the layout
            ' of rsIn but has a single band.
            bOK = rsOut.createFromRaster(sRasterOut, rsIn, 1, dMinVal, eOutputRasterType)

            'return on error
            If Not bOK Then
                ' If the output file cannot be created, the function returns 1000099 at once.
                giRasterCurvature = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' The memory gate comes after creation, and failing it returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            'Main function
            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' sOption is passed through as text, so unknown option values are handled, or not,
            ' inside ETR_RasterCurvature.
            bOK = RasterTools2.ETR_RasterCurvature(rsIn, rsOut, sOption, pfrmRun)

            If Not bOK Then
                giRasterCurvature = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' The curvature output is tested only when the raster state is not defined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up 
            Dim bFree As Boolean = rsIn.CloseDataset()

            ' The input dataset was closed just above. Then the output gets its statistics and the
            ' run reports -1.
            If bOK Then
                rsOut.SaveStatistics()
                giRasterCurvature = -1
            Else
                If Not rsOut Is Nothing Then

                    Dim bFree1 As Boolean = rsOut.SaveStatistics()

                    Dim bDelete1 As Boolean = rsOut.deleteRaster()
                End If

                giRasterCurvature = 1000099
            End If

            ' The form is closed at the end of the interactive path.
            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' An exception is logged with the method name and returns 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(844), False)

            giRasterCurvature = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Inverts the raster at sRasterIn into sRasterOut. The output takes its type from the
    ''' extent-plus-flag overload of createFromRaster rather than a type chosen here, and no no-data
    ''' value is passed.
    ''' </summary>
    Public Function giRasterInvert(sRasterIn As String, sRasterOut As String, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' This title resource is specific to the invert operation.
                pfrmRun.titleText = ResourceStrings.GetString(879)
                pfrmRun.initStep(ResourceStrings.GetString(345), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(345), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'create output raster file and add allocate band with no data value
            Dim rsIn As clsRaster = New clsRaster(sRasterIn)

            Dim rsOut As clsRaster = New clsRaster()

            ' The input's full extent becomes the output extent, so the output covers the same
            ' area as the input.
            Dim rsIn_extent As clsExtent = rsIn.getExtent()
            ' This is the extent-plus-flag overload, called with False. giRasterErase and
            ' giRasterClipWithPolygons call it with True.
            bOK = rsOut.createFromRaster(sRasterOut, rsIn, rsIn_extent, False)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099 before the memory gate.
                giRasterInvert = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                ' StopRun ends the run when the memory total differs from 10, and the return value
                ' stays at 0.
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            'Main function
            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' ETR_RasterInvert reads rsIn and writes rsOut and takes no other options.
            bOK = RasterTools2.ETR_RasterInvert(rsIn, rsOut, pfrmRun)

            If Not bOK Then
                giRasterInvert = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test runs on the inverted output when the raster state is undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up 
            Dim bFree1 As Boolean = rsIn.CloseDataset()

            ' On success, the statistics are saved and -1 is returned.
            If bOK Then
                Dim bFree As Boolean = rsOut.SaveStatistics()
                giRasterInvert = -1
            Else
                If Not rsOut Is Nothing Then

                    rsOut.SaveStatistics()

                    rsOut.deleteRaster()
                End If

                giRasterInvert = 1000099
            End If

            ' The progress form is closed only in the interactive case.
            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(936), False)

            giRasterInvert = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Smooths sRasterIn with a filter of filterSize into sRasterOut. The output is laid out from
    ''' rsIn as Float32.
    ''' </summary>
    Public Function giRasterSmooth(sRasterIn As String, sRasterOut As String, filterSize As Integer, bP As Boolean, hW As Integer) As Integer

        ' The progress form stays Nothing in batch mode, so every guarded update below is skipped.
        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim dMinVal As Double
        Dim eOutputRasterType As DataType

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                pfrmRun.titleText = ResourceStrings.GetString(965)
                pfrmRun.initStep(ResourceStrings.GetString(345), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(345), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'create output raster file and add allocate band with no data value
            Dim rsIn As clsRaster = New clsRaster(sRasterIn)

            Dim rsOut As clsRaster = New clsRaster()

            ' The output type is always Float32, so smoothed values are not rounded to the input's
            ' integer type.
            eOutputRasterType = DataType.GDT_Float32
            ' This is the lowest finite Float32 value, the marker for output cells with no data.
            dMinVal = -3.4028234663852886E+38

            ' The output uses the same five-argument overload as the curvature and slope
            ' functions: one band, this no-data value and Float32.
            bOK = rsOut.createFromRaster(sRasterOut, rsIn, 1, dMinVal, eOutputRasterType)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099 and does not go on to the memory gate.
                giRasterSmooth = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' Failing the memory gate stops the run through StopRun with the result left at 0.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' filterSize goes to the engine unchanged. Nothing here checks it for zero, negative
            ' or even values.
            bOK = RasterTools2.ETR_RasterSmooth(rsIn, rsOut, filterSize, pfrmRun)

            If Not bOK Then
                giRasterSmooth = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            ' When AppConfig reports the raster state as undefined, ETR_Test runs on the smoothed
            ' output.
            If Not bInRasterDefined Then
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up 
            Dim bFree1 As Boolean = rsIn.CloseDataset()

            ' On success, statistics are saved to the output and -1 is returned.
            If bOK Then
                rsOut.SaveStatistics()
                giRasterSmooth = -1
            Else
                If Not rsOut Is Nothing Then

                    rsOut.SaveStatistics()

                    Dim bDelete1 As Boolean = rsOut.deleteRaster()
                End If

                giRasterSmooth = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(1022), False)

            giRasterSmooth = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Cleans the boundaries of the raster at sRasterIn into sRasterOut. It uses
    ''' createFromRasterEmpty, so neither a type nor a no-data value is chosen here. Apart from
    ''' that, it follows the usual order: create, memory gate, engine, optional test, statistics.
    ''' </summary>
    Public Function giRasterCleanBoundaries(sRasterIn As String, sRasterOut As String, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the clean-boundaries operation.
                pfrmRun.titleText = ResourceStrings.GetString(1051)
                pfrmRun.initStep(ResourceStrings.GetString(345), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(345), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'create output raster file and add allocate band with no data value
            Dim rsIn As clsRaster = New clsRaster(sRasterIn)

            Dim rsOut As clsRaster = New clsRaster()

            ' createFromRasterEmpty takes only the path and the source raster, so the output's
            ' layout, type and no-data all come from rsIn inside that method.
            bOK = rsOut.createFromRasterEmpty(sRasterOut, rsIn)

            'return on error
            If Not bOK Then
                ' If creation fails, 1000099 is returned before any processing.
                giRasterCleanBoundaries = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' The memory gate is the same as everywhere else, and on failure the result stays 0.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The engine reads rsIn and writes rsOut with no other options.
            bOK = RasterTools2.ETR_RasterCleanBoundaries(rsIn, rsOut, pfrmRun)

            If Not bOK Then
                giRasterCleanBoundaries = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test runs on the cleaned output only when the raster state is undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up 
            rsIn.CloseDataset()

            ' On success, statistics are saved and -1 is returned.
            If bOK Then
                Dim bFree As Boolean = rsOut.SaveStatistics()
                giRasterCleanBoundaries = -1
            Else
                If Not rsOut Is Nothing Then

                    Dim bFree2 As Boolean = rsOut.SaveStatistics()

                    Dim bDelete1 As Boolean = rsOut.deleteRaster()
                End If

                giRasterCleanBoundaries = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' An exception is logged with the method name and returns 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(1114), False)

            giRasterCleanBoundaries = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Converts the raster at sRasterIn to the data type named by sType and writes the result to
    ''' sRasterOut. The text is matched against resource strings to pick Byte, Int16, Int32, Float32
    ''' or Float64, and ETR_RasterChangeDataType then copies the cell values.
    ''' </summary>
    Public Function giChangeRasterType(sRasterIn As String, sRasterOut As String, sType As String, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim eOutputRasterType As DataType

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The form title is specific to the type-change operation.
                pfrmRun.titleText = ResourceStrings.GetString(1161)
                pfrmRun.initStep(ResourceStrings.GetString(345), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(345), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            ' The input is opened before the type is parsed, so a bad path fails here and goes to
            ' the Catch block.
            Dim rsIn As clsRaster = New clsRaster(sRasterIn)

            Dim rsOut As clsRaster = New clsRaster()

            'determine data type from string
            Select Case LCase(sType)
                Case ResourceStrings.GetString(1238)
                    eOutputRasterType = DataType.GDT_Byte
                Case ResourceStrings.GetString(1247)
                    eOutputRasterType = DataType.GDT_Int16
                Case ResourceStrings.GetString(1258)
                    eOutputRasterType = DataType.GDT_Int32
                Case ResourceStrings.GetString(1267)
                    eOutputRasterType = DataType.GDT_Float32
                Case ResourceStrings.GetString(1280)
                    ' There is no Case Else, so an unmatched sType leaves eOutputRasterType at its
                    ' zero value. In GDAL's enumeration that is GDT_Unknown, and it is passed on
                    ' to createFromRaster.
                    eOutputRasterType = DataType.GDT_Float64
            End Select

            ' This three-argument overload takes only the path, the source raster and the type. No
            ' no-data value is chosen here, unlike the Float32 overload used by the terrain
            ' functions.
            bOK = rsOut.createFromRaster(sRasterOut, rsIn, eOutputRasterType)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099 before any cells are converted.
                giChangeRasterType = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' The memory gate comes after creation, and failing it returns 0.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The conversion engine reads rsIn and writes rsOut, whose type was fixed when it was
            ' created.
            bOK = RasterTools2.ETR_RasterChangeDataType(rsIn, rsOut, pfrmRun)

            If Not bOK Then
                giChangeRasterType = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' The converted output is tested only when the raster state is not defined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up 
            Dim bFree1 As Boolean = rsIn.CloseDataset()

            ' On success, statistics are saved and -1 is returned.
            If bOK Then
                Dim bFree As Boolean = rsOut.SaveStatistics()
                giChangeRasterType = -1
            Else
                If Not rsOut Is Nothing Then

                    Dim bFree2 As Boolean = rsOut.SaveStatistics()

                    rsOut.deleteRaster()
                End If

                giChangeRasterType = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' An exception is logged with this operation's resource string and returns 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(1293), False)

            giChangeRasterType = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Writes a copy of sRasterIn to sRasterOut and then replaces its no-data cells. The
    ''' replacement uses dValue and, when sRasterInB is given, a second raster. The input file is
    ''' never passed to the engine; only the copy is.
    ''' </summary>
    Public Function giChangeNoData(sRasterIn As String, sRasterOut As String, sRasterInB As String, dValue As Double, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' This title resource names the change-no-data operation.
                pfrmRun.titleText = ResourceStrings.GetString(1330)
                pfrmRun.initStep(ResourceStrings.GetString(345), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(345), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            Dim rsIn As clsRaster = New clsRaster(sRasterIn)

            Dim rsOut As clsRaster = New clsRaster()

            ' copyFromRaster duplicates the input first. ETR_ReplaceNoData then edits rsOut in
            ' place, and the source file stays unchanged.
            bOK = rsOut.copyFromRaster(sRasterOut, rsIn)

            'return on error
            If Not bOK Then
                ' If the copy fails, the run stops with 1000099 before the optional second raster
                ' is opened.
                giChangeNoData = 1000099
                Exit Function
            End If

            Dim rsInB As clsRaster
            rsInB = Nothing
            ' An empty sRasterInB leaves rsInB as Nothing. ETR_ReplaceNoData then gets Nothing in
            ' that position and only dValue to work with.
            If sRasterInB <> String.Empty Then
                rsInB = New clsRaster(sRasterInB)
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' The memory gate runs after both rasters are open, and failing it returns 0.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The engine gets the copy, the optional second raster, the replacement value and the
            ' form. rsIn is not among its arguments.
            bOK = RasterTools.ETR_ReplaceNoData(rsOut, rsInB, dValue, pfrmRun)

            If Not bOK Then
                giChangeNoData = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' The result of ETR_Test is discarded here; the call runs only when the raster
                ' state is undefined.
                RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up 
            Dim bFree1 As Boolean = rsIn.CloseDataset()

            ' The second raster is closed only if it was opened, which matches the empty-path
            ' check above.
            If Not rsInB Is Nothing Then
                rsInB.CloseDataset()
            End If

            ' On success, statistics are saved on the edited copy and -1 is returned.
            If bOK Then
                Dim bFree As Boolean = rsOut.SaveStatistics()
                giChangeNoData = -1
            Else
                If Not rsOut Is Nothing Then

                    Dim bFree2 As Boolean = rsOut.SaveStatistics()

                    rsOut.deleteRaster()
                End If

                giChangeNoData = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' An exception is logged with this operation's resource string and returns 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(1399), False)

            giChangeNoData = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Computes focal statistics over the raster at sRasterIn into a Float32 raster at sRasterOut.
    ''' sStatsType, sNeighborhoodType and iSize go to RasterTools2.ETR_FocalStatistics unchanged, so
    ''' the kind of statistic and the window shape and size are decided there.
    ''' </summary>
    Public Function giFocalStatistics(sRasterIn As String, sRasterOut As String, sStatsType As String, sNeighborhoodType As String, iSize As Integer, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim dMinVal As Double
        Dim eOutputRasterType As DataType

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the focal statistics operation.
                pfrmRun.titleText = ResourceStrings.GetString(1428)
                pfrmRun.initStep(ResourceStrings.GetString(345), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(345), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'defined
            Dim rsIn As clsRaster = New clsRaster(sRasterIn)

            ' The output is created with the same layout as rsIn.
            Dim rsOut As clsRaster = New clsRaster()
            ' Float32 output lets statistics such as means keep their fractions, whatever the
            ' input type.
            eOutputRasterType = DataType.GDT_Float32
            ' This is the lowest finite Float32 value, marking output cells with no data.
            dMinVal = -3.4028234663852886E+38

            ' The output has one band, this no-data value and Float32, and it is created from the
            ' input's layout.
            bOK = rsOut.createFromRaster(sRasterOut, rsIn, 1, dMinVal, eOutputRasterType)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099 before any statistics are computed.
                giFocalStatistics = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' The memory gate runs after the output file exists, and a failed check returns 0.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The statistic name, neighbourhood name and size pass through as given. Nothing here
            ' checks for zero or negative iSize.
            bOK = RasterTools2.ETR_FocalStatistics(rsIn, rsOut, sStatsType, sNeighborhoodType, iSize, pfrmRun)

            If Not bOK Then
                giFocalStatistics = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test runs on the focal output only when the raster state is undefined.
                RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up 
            Dim bFree1 As Boolean = rsIn.CloseDataset()

            ' On success, statistics are saved and -1 is returned.
            If bOK Then
                rsOut.SaveStatistics()
                giFocalStatistics = -1
            Else
                If Not rsOut Is Nothing Then

                    rsOut.SaveStatistics()

                    Dim bDelete1 As Boolean = rsOut.deleteRaster()
                End If

                giFocalStatistics = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(1491), False)

            giFocalStatistics = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Copies the layer at sLayerIn to sLayerOut and has ETR_PointStatistics write values from the
    ''' raster at sRasterIn into that copy. sKernelType, iSize and sPrefix are forwarded. The output
    ''' is a layer, so there is no ETR_Test, no statistics saving and no deleteRaster.
    ''' </summary>
    Public Function giPointStatistics(sLayerIn As String, sRasterIn As String, sLayerOut As String, sKernelType As String, iSize As Integer, sPrefix As String, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel As Boolean
        Dim iLeft, iTop As Integer

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' This title resource names the point statistics operation, and the step label is
                ' the one used for layer-based work.
                pfrmRun.titleText = ResourceStrings.GetString(1526)
                pfrmRun.initStep(ResourceStrings.GetString(603), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(603), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'actual function
            Dim oLayerIn As clsLayer = New clsLayer(sLayerIn, String.Empty, String.Empty)
            ' The raster is only read; it is closed before the layer objects are finalised.
            Dim oRasterIn As clsRaster = New clsRaster(sRasterIn)

            ' The output layer object is created empty and gets its data from the copy call below.
            Dim oLayerOut As clsLayer = New clsLayer()
            ' createFromLayerCopy builds sLayerOut from oLayerIn. The engine is then given the
            ' copy and the raster but not oLayerIn.
            bOK = oLayerOut.createFromLayerCopy(sLayerOut, oLayerIn)

            'return on error
            If Not bOK Then
                ' If the copy fails, 1000099 is returned before the raster is read.
                giPointStatistics = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory check returns 0 and leaves the copied layer at sLayerOut.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            'progress indication
            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' sKernelType, iSize and sPrefix pass through unchanged. sPrefix goes to the engine
            ' with the output layer and is not checked here.
            bOK = RasterTools2.ETR_PointStatistics(oRasterIn, oLayerOut, sKernelType, iSize, sPrefix, pfrmRun)

            If Not bOK Then
                giPointStatistics = 1000099
                Exit Function
            End If

            'clean up and invalidate object to free memory
            Dim bOK2 As Boolean = oRasterIn.CloseDataset()

            ' Both layers are finalised after the raster is closed, so the copy's writes go
            ' through the same finalise step as the input.
            oLayerIn.finalise()

            Dim bOK3 As Object = oLayerOut.finalise

            ' bOK is the engine's result. Because the output is a layer, a failure here only
            ' changes the status code.
            If bOK Then
                giPointStatistics = -1
            Else
                giPointStatistics = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' An exception is logged with this operation's resource string and returns 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(1589), False)

            giPointStatistics = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Copies the layer at sLayerIn to sLayerOut and has ETR_ZonalStatistics fill that copy from
    ''' the raster at sRasterIn, using sPrefix for the engine. It works like giPointStatistics but
    ''' has no kernel type or size.
    ''' </summary>
    Public Function giZonalStatistics(sLayerIn As String, sRasterIn As String, sLayerOut As String, sPrefix As String, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel As Boolean
        Dim iLeft, iTop As Integer

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the zonal statistics operation.
                pfrmRun.titleText = ResourceStrings.GetString(1624)
                pfrmRun.initStep(ResourceStrings.GetString(603), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(603), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'actual function
            Dim oLayerIn As clsLayer = New clsLayer(sLayerIn, String.Empty, String.Empty)
            ' The raster is opened alongside the input layer and stays open until the engine
            ' returns.
            Dim oRasterIn As clsRaster = New clsRaster(sRasterIn)

            ' The output layer starts empty and is filled by the copy call below.
            Dim oLayerOut As clsLayer = New clsLayer()
            ' The copy becomes the target for the engine's results, and the input layer is not
            ' handed to the engine.
            bOK = oLayerOut.createFromLayerCopy(sLayerOut, oLayerIn)

            'return on error
            If Not bOK Then
                ' A copy failure returns 1000099 before the memory gate.
                giZonalStatistics = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' Failing the memory gate returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            'progress indication
            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The engine gets the raster, the copied layer and the prefix.
            bOK = RasterTools2.ETR_ZonalStatistics(oRasterIn, oLayerOut, sPrefix, pfrmRun)

            If Not bOK Then
                giZonalStatistics = 1000099
                Exit Function
            End If

            'clean up and invalidate object to free memory
            Dim bOK2 As Boolean = oRasterIn.CloseDataset()

            ' The input layer is finalised after the raster is closed, and the output layer after
            ' that.
            oLayerIn.finalise()

            Dim bOK3 As Object = oLayerOut.finalise

            ' Without a raster output there are no statistics to save; only the status code is
            ' set.
            If bOK Then
                giZonalStatistics = -1
            Else
                giZonalStatistics = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(1687), False)

            giZonalStatistics = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Computes slope from the raster at sRasterIn into a Float32 raster at sRasterOut. bDegrees
    ''' goes to ETR_Slope unchanged. The output copies the input layout with one band and the lowest
    ''' Float32 value as no-data.
    ''' </summary>
    Public Function giSlopeRaster(sRasterIn As String, sRasterOut As String, bDegrees As Boolean, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim dMinVal As Double
        Dim eOutputRasterType As DataType

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource is specific to slope. This function updates the first step
                ' without Refresh or DoEvents.
                pfrmRun.titleText = ResourceStrings.GetString(1722)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
            End If

            'create output raster file and add allocate band with no data value
            Dim rsIn As clsRaster = New clsRaster(sRasterIn)

            ' The output object is created before the type and no-data values are chosen.
            Dim rsOut As clsRaster = New clsRaster()

            ' Slope values are fractional, and the output is Float32 whatever the input type.
            eOutputRasterType = DataType.GDT_Float32
            ' This is the lowest finite Float32 value, marking output cells with no data.
            dMinVal = -3.4028234663852886E+38

            ' The five-argument overload gives a one-band output laid out like rsIn.
            bOK = rsOut.createFromRaster(sRasterOut, rsIn, 1, dMinVal, eOutputRasterType)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099 before the memory gate.
                giSlopeRaster = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' The memory gate stops the run through StopRun and returns 0 when the total is not
            ' 10.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' bDegrees is forwarded as given; the engine chooses the unit from it.
            bOK = RasterTools2.ETR_Slope(rsIn, rsOut, bDegrees, pfrmRun)

            If Not bOK Then
                giSlopeRaster = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test runs on the slope output only when the raster state is undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up 
            Dim bFree1 As Boolean = rsIn.CloseDataset()

            ' On success, the input is closed first, then statistics are saved and -1 is returned.
            If bOK Then
                Dim bFree As Boolean = rsOut.SaveStatistics()
                giSlopeRaster = -1
            Else
                If Not rsOut Is Nothing Then

                    Dim bFree2 As Boolean = rsOut.SaveStatistics()

                    Dim bDelete1 As Boolean = rsOut.deleteRaster()
                End If

                giSlopeRaster = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(1777), False)

            giSlopeRaster = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Computes aspect from the raster at sRasterIn into a Float32 raster at sRasterOut. It has the
    ''' same creation, memory gate, engine, test and cleanup order as giSlopeRaster, but no options.
    ''' </summary>
    Public Function giAspectRaster(sRasterIn As String, sRasterOut As String, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim dMinVal As Double
        Dim eOutputRasterType As DataType

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' This title resource is specific to aspect.
                pfrmRun.titleText = ResourceStrings.GetString(1804)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'create output raster file and add allocate band with no data value
            Dim rsIn As clsRaster = New clsRaster(sRasterIn)

            Dim rsOut As clsRaster = New clsRaster()

            ' Aspect values are fractional, and the output is always Float32.
            eOutputRasterType = DataType.GDT_Float32
            ' This is the lowest finite Float32 value, used as the no-data marker.
            dMinVal = -3.4028234663852886E+38

            ' The output has one band, this no-data value and Float32, laid out like rsIn.
            bOK = rsOut.createFromRaster(sRasterOut, rsIn, 1, dMinVal, eOutputRasterType)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giAspectRaster = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' The memory gate returns 0 through StopRun on failure.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The engine reads rsIn and writes rsOut and has no other parameters.
            bOK = RasterTools2.ETR_Aspect(rsIn, rsOut, pfrmRun)

            If Not bOK Then
                giAspectRaster = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test runs on the aspect output only when the raster state is undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up 
            rsIn.CloseDataset()

            ' On success, statistics are saved and -1 is returned.
            If bOK Then
                Dim bFree As Boolean = rsOut.SaveStatistics()
                giAspectRaster = -1
            Else
                If Not rsOut Is Nothing Then

                    rsOut.SaveStatistics()

                    rsOut.deleteRaster()
                End If

                giAspectRaster = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' An exception is logged with this operation's resource string and returns 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(1861), False)

            giAspectRaster = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Computes a hillshade from the raster at sRasterIn into a Float32 raster at sRasterOut. The
    ''' light direction dAz and height dAlt go to ETR_Hillshade unchanged. The output layout and
    ''' no-data follow the other terrain functions.
    ''' </summary>
    Public Function giHillshadeRaster(sRasterIn As String, sRasterOut As String, dAz As Double, dAlt As Double, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim dMinVal As Double
        Dim eOutputRasterType As DataType

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource is specific to hillshade.
                pfrmRun.titleText = ResourceStrings.GetString(1890)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'create output raster file and add allocate band with no data value
            Dim rsIn As clsRaster = New clsRaster(sRasterIn)

            Dim rsOut As clsRaster = New clsRaster()

            ' The output is Float32, even though shading values are often whole numbers.
            eOutputRasterType = DataType.GDT_Float32
            ' This is the lowest finite Float32 value, the no-data marker for shaded cells.
            dMinVal = -3.4028234663852886E+38

            ' The output is created with one band, laid out like rsIn.
            bOK = rsOut.createFromRaster(sRasterOut, rsIn, 1, dMinVal, eOutputRasterType)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giHillshadeRaster = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' Failing the memory gate returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' dAz and dAlt pass through as given. Nothing here checks their ranges.
            bOK = RasterTools2.ETR_Hillshade(rsIn, rsOut, dAz, dAlt, pfrmRun)

            If Not bOK Then
                giHillshadeRaster = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' The result of ETR_Test is discarded; the call runs only when the raster state is
                ' undefined.
                RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up 
            Dim bFree1 As Boolean = rsIn.CloseDataset()

            ' On success, statistics are saved and -1 is returned.
            If bOK Then
                Dim bFree As Boolean = rsOut.SaveStatistics()
                giHillshadeRaster = -1
            Else
                If Not rsOut Is Nothing Then

                    Dim bFree2 As Boolean = rsOut.SaveStatistics()

                    Dim bDelete1 As Boolean = rsOut.deleteRaster()
                End If

                giHillshadeRaster = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(1953), False)

            giHillshadeRaster = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Computes a volume from the raster at sRasterIn. It can also use a second raster from
    ''' sAfterRaster, with sOption and dLevel going to the engine. No output raster is created here:
    ''' ETR_RasterVolume gets a Nothing rsOut together with the output path sRasterOut.
    ''' </summary>
    Public Function giRasterVolume(sRasterIn As String, sRasterOut As String, sAfterRaster As String, sOption As String, dLevel As Double, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the volume operation.
                pfrmRun.titleText = ResourceStrings.GetString(1988)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                ' The first update has no Refresh or DoEvents, so the label may show only at the
                ' next repaint.
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
            End If

            'defined
            Dim rsIn As clsRaster = New clsRaster(sRasterIn)

            Dim rsIn2 As clsRaster
            rsIn2 = Nothing
            ' An empty sAfterRaster leaves rsIn2 as Nothing, and the engine gets Nothing in that
            ' position.
            If sAfterRaster <> String.Empty Then
                rsIn2 = New clsRaster(sAfterRaster)
            End If

            ' rsOut stays Nothing in this function. The output is named only by the sRasterOut
            ' path passed to the engine.
            Dim rsOut As clsRaster = Nothing

            'Memory check
            AppConfig.CheckMemory()
            ' The memory gate runs before any output exists, so a failed check leaves no file
            ' behind and returns 0.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The engine gets the inputs, the Nothing output variable, the output path, the
            ' optional second raster, sOption and dLevel.
            bOK = RasterTools2.ETR_RasterVolume(rsIn, rsOut, sRasterOut, rsIn2, sOption, dLevel, pfrmRun)

            If Not bOK Then
                giRasterVolume = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test receives whatever the rsOut variable holds after the engine call, and
                ' only when the raster state is undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up 
            Dim bFree1 As Boolean = rsIn.CloseDataset()

            ' The second raster is closed only if it was opened, which matches the empty-path
            ' check above.
            If Not rsIn2 Is Nothing Then
                Dim bFree2 As Boolean = rsIn2.CloseDataset()
            End If

            'if everything is OK, the rsOut is closed inside the function 'ETR_RasterVolume'
            If bOK Then
                ' No statistics are saved here; this function only sets the status code.
                giRasterVolume = -1
            Else
                giRasterVolume = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(2045), False)

            giRasterVolume = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Computes cut and fill between the features of sLayerIn and the raster at sRasterIn, with
    ''' sElField as the layer's value field. Like giRasterVolume, it creates no output here and
    ''' passes a Nothing rsOut with the path sRasterOut to ETR_CutFillRasterPg. This function makes
    ''' no progress update before the engine call.
    ''' </summary>
    Public Function giRasterCutFillPg(sLayerIn As String, sRasterIn As String, sRasterOut As String, sElField As String, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the cut-and-fill operation.
                pfrmRun.titleText = ResourceStrings.GetString(2074)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'defined
            Dim layerIn As clsLayer = New clsLayer(sLayerIn, sElField, String.Empty)
            ' The raster is opened alongside the layer, and both go to the engine.
            Dim rsIn As clsRaster = New clsRaster(sRasterIn)
            ' rsOut stays Nothing here. The output location reaches the engine only as the
            ' sRasterOut string.
            Dim rsOut As clsRaster = Nothing

            'Memory check
            AppConfig.CheckMemory()
            ' The memory gate runs before any output exists, and a failed check returns 0.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            ' sElField goes to the engine again, even though the layer was already constructed
            ' with it.
            bOK = RasterTools2.ETR_CutFillRasterPg(layerIn, rsIn, rsOut, sRasterOut, sElField, pfrmRun)

            If Not bOK Then
                ' An engine failure returns 1000099.
                giRasterCutFillPg = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test gets the rsOut variable after the engine call, and only when the raster
                ' state is undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up 
            Dim bOK1 As Object = layerIn.finalise()

            ' The raster is closed after the layer is finalised.
            rsIn.CloseDataset()

            ' No statistics are saved here; only the status code depends on bOK.
            If bOK Then
                giRasterCutFillPg = -1
            Else
                giRasterCutFillPg = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(2153), False)

            giRasterCutFillPg = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Erases the areas covered by the features of sLayerIn from the raster at sRasterIn and writes
    ''' the result to sRasterOut. The output has the input's full extent and is created through the
    ''' extent-plus-flag overload with True. The layer's features then drive ETR_EraseRasterPg.
    ''' </summary>
    Public Function giRasterErase(sLayerIn As String, sRasterIn As String, sRasterOut As String, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim oLayerIn As clsLayer
        Dim oRasterIn, oRasterOut As clsRaster

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the erase operation.
                pfrmRun.titleText = ResourceStrings.GetString(2188)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'create output raster file and add allocate band with no data value
            oLayerIn = New clsLayer(sLayerIn, String.Empty, String.Empty)
            ' The input raster gives both the layout and the extent of the output.
            oRasterIn = New clsRaster(sRasterIn)

            ' Taking the full input extent means the output covers the whole input, including any
            ' area outside the polygons.
            Dim oExtent_rsIn As clsExtent = oRasterIn.getExtent()
            oRasterOut = New clsRaster()
            ' True is passed here, as in giRasterClipWithPolygons. giRasterInvert and
            ' giRasterClipWithEnvelope pass False.
            bOK = oRasterOut.createFromRaster(sRasterOut, oRasterIn, oExtent_rsIn, True)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giRasterErase = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' Failing the memory gate returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The engine gets the layer, the input and the prepared output.
            bOK = VectorToRasterConverter.ETR_EraseRasterPg(oLayerIn, oRasterIn, oRasterOut, pfrmRun)

            If Not bOK Then
                giRasterErase = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' The result of ETR_Test is discarded; the call runs only when the raster state is
                ' undefined.
                RasterAlgorithms.ETR_Test(oRasterOut)
            End If

            'clean up 
            Dim bOK1 As Object = oLayerIn.finalise()

            ' The input raster is closed after the layer is finalised and before the output's
            ' statistics are saved.
            oRasterIn.CloseDataset()

            ' On success, statistics are saved and -1 is returned.
            If bOK Then
                oRasterOut.SaveStatistics()
                giRasterErase = -1
            Else
                If Not oRasterOut Is Nothing Then

                    Dim bOK3 As Boolean = oRasterOut.SaveStatistics()

                    Dim bOK4 As Boolean = oRasterOut.deleteRaster()
                End If

                giRasterErase = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(2271), False)

            giRasterErase = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Clips the raster at sRasterIn to the features of sLayerIn. The output extent is the overlap
    ''' of the raster's extent with the layer's extent. When there is no overlap, the run is logged
    ''' and stops before any file is created. ETR_ClipRasterPg then works within that window.
    ''' </summary>
    Public Function giRasterClipWithPolygons(sLayerIn As String, sRasterIn As String, sRasterOut As String, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim myErr As Exception
        Try
            ' bOK1 receives the OGRErr code returned by GetExtent.
            Dim bOK1 As Integer

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                pfrmRun.titleText = ResourceStrings.GetString(2298)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                ' This initial block has no DoEvents. The guarded update right after it calls
                ' DoEvents, so the form still paints before the work starts.
                pfrmRun.Show()
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            ' This update repeats the one just above with the same label and detail.
            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'create output raster file and add allocate band with no data value
            Dim layerIn As clsLayer = New clsLayer(sLayerIn, String.Empty, String.Empty)
            Dim rsIn As clsRaster = New clsRaster(sRasterIn)

            'get the extent of the input layer
            Dim envlp As OSGeo.OGR.Envelope = New OSGeo.OGR.Envelope()

            ' Passing 0 as the force flag asks OGR not to compute the extent by a full feature
            ' scan when the driver cannot supply it cheaply.
            bOK1 = layerIn.hLayer.GetExtent(envlp, 0)
            ' The Envelope fields are reordered into clsExtent's order of x minimum, x maximum, y
            ' minimum, y maximum.
            Dim envlp_extent As clsExtent = New clsExtent(envlp.MinX, envlp.MaxX, envlp.MinY, envlp.MaxY)

            Dim rsIn_extent As clsExtent = rsIn.getExtent()

            ' intersect returns Nothing when the two extents do not overlap. That case is logged
            ' and returns 1000099.
            Dim rsIn_extent_new As clsExtent = rsIn_extent.intersect(envlp_extent)
            If rsIn_extent_new Is Nothing Then
                ' This log entry uses the same category resource as the Catch block below, so both
                ' kinds of failure are filed under this operation.
                Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(2379), ResourceStrings.GetString(2426), False)

                giRasterClipWithPolygons = 1000099
                Exit Function
            End If

            Dim rsOut As clsRaster = New clsRaster()
            ' The output covers only the overlap window and is created with True, as in
            ' giRasterErase.
            bOK = rsOut.createFromRaster(sRasterOut, rsIn, rsIn_extent_new, True)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giRasterClipWithPolygons = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory gate returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The engine gets the layer, the input and the clipped output.
            bOK = VectorToRasterConverter.ETR_ClipRasterPg(layerIn, rsIn, rsOut, pfrmRun)

            If Not bOK Then
                giRasterClipWithPolygons = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' The result of ETR_Test is discarded; the call runs only when the raster state is
                ' undefined.
                RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up 
            layerIn.finalise()

            ' The input raster is closed after the layer is finalised.
            Dim bOK3 As Boolean = rsIn.CloseDataset()

            ' On success, statistics are saved on the clipped output and -1 is returned.
            If bOK Then
                Dim bOK4 As Boolean = rsOut.SaveStatistics()
                giRasterClipWithPolygons = -1
            Else
                If Not rsOut Is Nothing Then
                    Dim bOK6 As Boolean = rsOut.SaveStatistics()
                    Dim bOK5 As Boolean = rsOut.deleteRaster()
                End If
                giRasterClipWithPolygons = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception
            ' The exception is copied to myErr before its message is logged together with the
            ' method name.
            myErr = ex
            Utilities.ETR_WriteLogEntry(myErr.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(2426), False)

            ' A caught exception returns 1000098.
            giRasterClipWithPolygons = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Clips the raster at sRasterIn to a caller-given envelope. The envelope is first narrowed to
    ''' the raster's own bounds, and an empty result stops the run. Note the parameter order:
    ''' envXMin, envYMin, envXMax, envYMax. It differs from clsExtent's order of x pair, then y
    ''' pair.
    ''' </summary>
    Public Function giRasterClipWithEnvelope(sRasterIn As String, sRasterOut As String, envXMin As Double, envYMin As Double, envXMax As Double, envYMax As Double, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the envelope clip operation.
                pfrmRun.titleText = ResourceStrings.GetString(2475)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'create output raster file and add allocate band with no data value
            Dim rsIn As clsRaster = New clsRaster(sRasterIn)

            ' Each side is the tighter of the raster bound and the envelope bound. Example: a
            ' raster spanning x 0..100 and y 0..50 with an envelope of x 40..200 and y -10..30
            ' gives a window of x 40..100 and y 0..30.
            Dim newExtent As clsExtent = New clsExtent(System.Math.Max(rsIn.xMin, envXMin), System.Math.Min(rsIn.xMax, envXMax), System.Math.Max(rsIn.yMin, envYMin), System.Math.Min(rsIn.yMax, envYMax))

            ' The test uses >=, so a window with no overlap and a window of zero width or height
            ' are both rejected. Example: an envelope of x 120..200 on a raster ending at x 100
            ' gives xMin 120 and xMax 100, so the run is logged and returns 1000099.
            If newExtent.xMin >= newExtent.xMax OrElse newExtent.yMin >= newExtent.yMax Then
                Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(2379), ResourceStrings.GetString(2528), False)

                giRasterClipWithEnvelope = 1000099
                Exit Function
            End If

            ' The output is created only after the window has been checked, so a rejected envelope
            ' leaves no file behind.
            Dim rsOut As clsRaster = New clsRaster()
            Dim iNumBands As Integer = rsIn.numBands
            ' The extent-plus-flag overload is called with the narrowed window and False.
            bOK = rsOut.createFromRaster(sRasterOut, rsIn, newExtent, False)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giRasterClipWithEnvelope = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory gate returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' ETR_ClipRaster gets only the two rasters; the window is already fixed in rsOut's
            ' extent.
            bOK = VectorToRasterConverter.ETR_ClipRaster(rsIn, rsOut, pfrmRun)

            If Not bOK Then
                giRasterClipWithEnvelope = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' The result of ETR_Test is discarded; the call runs only when the raster state is
                ' undefined.
                RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up 
            Dim bFree As Boolean = rsIn.CloseDataset()

            ' On success, statistics are saved on the clipped output and -1 is returned.
            If bOK Then
                rsOut.SaveStatistics()
                giRasterClipWithEnvelope = -1
            Else
                If Not rsOut Is Nothing Then
                    Dim bFree2 As Boolean = rsOut.SaveStatistics()
                    Dim bDelete As Boolean = rsOut.deleteRaster()
                End If
                giRasterClipWithEnvelope = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under the same resource category as the empty-window message
            ' and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(2528), False)

            giRasterClipWithEnvelope = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Resamples the raster at sRasterIn to cell size dCellsize over a caller-given envelope. The
    ''' envelope parameters come in the order x minimum, y minimum, x maximum, y maximum. The
    ''' resampling method passed to RasterResampler comes from the resource table, not from the
    ''' caller.
    ''' </summary>
    Public Function giResampleRaster(sRasterIn As String, sRasterOut As String, dCellsize As Double, envXMin As Double, envYMin As Double, envXMax As Double, envYMax As Double, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the resample operation.
                pfrmRun.titleText = ResourceStrings.GetString(2577)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'create output raster file and add allocate band with no data value
            Dim rsIn As clsRaster = New clsRaster(sRasterIn)

            ' Unlike giRasterClipWithEnvelope, the envelope is used as given. It is not
            ' intersected with the input's bounds, and min < max is not checked.
            Dim rsNewExtent As clsExtent = New clsExtent(envXMin, envXMax, envYMin, envYMax)

            Dim rsOut As clsRaster = New clsRaster()
            ' This overload takes a cell size instead of the flag, so the output grid can have a
            ' different resolution from rsIn.
            bOK = rsOut.createFromRaster(sRasterOut, rsIn, rsNewExtent, dCellsize)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giResampleRaster = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory gate returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The third argument, a fixed resource string, picks the resampling choice. Callers of
            ' this function cannot change it.
            bOK = RasterResampler.ETR_ResampleRaster(rsIn, rsOut, ResourceStrings.GetString(2638), pfrmRun)

            If Not bOK Then
                giResampleRaster = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test runs on the resampled output only when the raster state is undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up 
            Dim bFree As Boolean = rsIn.CloseDataset()

            ' On success, statistics are saved and -1 is returned.
            If bOK Then
                rsOut.SaveStatistics()
                giResampleRaster = -1
            Else
                If Not rsOut Is Nothing Then
                    rsOut.SaveStatistics()
                    rsOut.deleteRaster()
                End If
                giResampleRaster = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(2653), False)

            giResampleRaster = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Creates a new single-band raster over a caller-given envelope and fills every cell with
    ''' constValue. The data type and its no-data value come from the text in sDataType, and unknown
    ''' text is logged and rejected. There is no input raster, so nothing is opened or closed
    ''' besides the output.
    ''' </summary>
    Public Function giCreateConstantRaster(sRasterOut As String, sDataType As String, dCellSize As Double, constValue As Single, envXMin As Double, envYMin As Double, envXMax As Double, envYMax As Double, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim dMinVal As Double
        Dim eOutputRasterType As DataType

        Dim oExtent As clsExtent

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the constant raster operation.
                pfrmRun.titleText = ResourceStrings.GetString(2686)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'determine data type from string
            Select Case LCase(sDataType)
                Case ResourceStrings.GetString(1238)
                    eOutputRasterType = DataType.GDT_Byte
                    ' Byte uses 255 as no-data, the top of its 0..255 range, because GDAL's Byte
                    ' type is unsigned and has no negative minimum.
                    dMinVal = 255
                Case ResourceStrings.GetString(1247)
                    eOutputRasterType = DataType.GDT_Int16
                    dMinVal = -32768
                ' Two different resource texts select GDT_Int32 here, and both get the Int32
                ' minimum as no-data.
                Case ResourceStrings.GetString(2761)
                    eOutputRasterType = DataType.GDT_Int32
                    dMinVal = -2147483648.0#
                Case ResourceStrings.GetString(1258)
                    eOutputRasterType = DataType.GDT_Int32
                    dMinVal = -2147483648.0#
                ' The Float32 branch matches a different resource text from the one
                ' giChangeRasterType uses for Float32.
                Case ResourceStrings.GetString(2776)
                    eOutputRasterType = DataType.GDT_Float32
                    dMinVal = -3.4028234663852886E+38
                Case ResourceStrings.GetString(1280)
                    eOutputRasterType = DataType.GDT_Float64
                    ' Double.MinValue is the lowest finite Double, the no-data value for Float64
                    ' output.
                    dMinVal = Double.MinValue
                Case Else
                    ' Unknown type text is logged and returns 1000099 before any extent or file is
                    ' built.
                    Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(2787), ResourceStrings.GetString(2830), False)

                    giCreateConstantRaster = 1000099
                    Exit Function
            End Select

            ' The envelope is used as given, with no check that the minima are below the maxima.
            oExtent = New clsExtent(envXMin, envXMax, envYMin, envYMax)

            Dim rsOut As clsRaster = New clsRaster()
            ' createRaster builds the file from scratch: one band, the extent, dCellSize, the
            ' chosen type and the chosen no-data value.
            bOK = rsOut.createRaster(sRasterOut, 1, oExtent, dCellSize, eOutputRasterType, String.Empty, dMinVal)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giCreateConstantRaster = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory gate returns 0 and leaves the empty raster on disk.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' constValue is a Single, so a Float64 or Int32 output gets only Single precision. For
            ' example, 16777217 arrives as 16777216. A constant equal to the no-data value, such
            ' as 255 for Byte, fills every cell with that marker.
            bOK = rsOut.FillAllCells(constValue, pfrmRun)

            If Not bOK Then
                giCreateConstantRaster = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test runs on the filled raster only when the raster state is undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up 
            If bOK Then
                rsOut.SaveStatistics()
                giCreateConstantRaster = -1
            Else
                If Not rsOut Is Nothing Then
                    Dim bFree1 As Boolean = rsOut.SaveStatistics()
                    Dim bDelete As Boolean = rsOut.deleteRaster()
                End If
                giCreateConstantRaster = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' The exception shares its log category with the unknown-type message and returns
            ' 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(2830), False)

            giCreateConstantRaster = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Creates a new single-band integer raster over a caller-given envelope and fills it through
    ''' FillRandom between minValue and maxValue. The integer width is chosen from that range, not
    ''' from caller text.
    ''' </summary>
    Public Function giCreateRandomRaster(sRasterOut As String, dCellSize As Double, minValue As Integer, maxValue As Integer, envXMin As Double, envYMin As Double, envXMax As Double, envYMax As Double, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim dMinVal As Double
        Dim eOutputRasterType As DataType

        Dim oExtent As clsExtent

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the random raster operation.
                pfrmRun.titleText = ResourceStrings.GetString(2875)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            Dim dtype As String
            'determine data type from the value range
            If ((minValue > -32768) And (maxValue < 32767)) Then
                dtype = ResourceStrings.GetString(1247)
            Else
                dtype = ResourceStrings.GetString(1258)
            End If

            ' The chosen text is mapped to a type and a no-data value: Int16 with -32768, or Int32
            ' with the Int32 minimum.
            Select Case LCase(dtype)
                Case ResourceStrings.GetString(1238)
                    eOutputRasterType = DataType.GDT_Byte
                    dMinVal = 255
                Case ResourceStrings.GetString(1247)
                    eOutputRasterType = DataType.GDT_Int16
                    dMinVal = -32768
                Case ResourceStrings.GetString(1258)
                    eOutputRasterType = DataType.GDT_Int32
                    dMinVal = -2147483648.0#
                Case ResourceStrings.GetString(1267)
                    eOutputRasterType = DataType.GDT_Float32
                    dMinVal = -3.4028234663852886E+38
                Case ResourceStrings.GetString(1280)
                    eOutputRasterType = DataType.GDT_Float64
                    dMinVal = Double.MinValue
            End Select

            ' The envelope is used as given, in clsExtent's order of x pair, then y pair.
            oExtent = New clsExtent(envXMin, envXMax, envYMin, envYMax)

            Dim rsOut As clsRaster = New clsRaster()
            ' The file is built with one band, the extent, the cell size, the chosen type and the
            ' chosen no-data value.
            bOK = rsOut.createRaster(sRasterOut, 1, oExtent, dCellSize, eOutputRasterType, String.Empty, dMinVal)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giCreateRandomRaster = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory gate returns 0 and leaves the unfilled raster on disk.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' FillRandom gets the two bounds as they were passed. Nothing here checks that
            ' minValue is at most maxValue.
            bOK = rsOut.FillRandom(minValue, maxValue, pfrmRun)

            If Not bOK Then
                giCreateRandomRaster = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test runs on the filled raster only when the raster state is undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up 
            If bOK Then
                Dim bFree As Boolean = rsOut.SaveStatistics()
                giCreateRandomRaster = -1
            Else
                If Not rsOut Is Nothing Then
                    Dim bFree1 As Boolean = rsOut.SaveStatistics()
                    Dim bDelete As Boolean = rsOut.deleteRaster()
                End If
                giCreateRandomRaster = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(2946), False)

            giCreateRandomRaster = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Builds a Float32 raster from the geometry of sLayerIn and lets
    ''' DistanceTools.ETR_EucledianDistance fill it. No value field is involved. The extent is left
    ''' to createFromLayer, and dCellSize sets the resolution.
    ''' </summary>
    Public Function giEucledeanDistance(sLayerIn As String, sRasterOut As String, dCellSize As Double, bP As Boolean, hW As Integer) As Integer

        'kind of a layer to raster operation: 
        'there are no manipulations done on sLayerIn, all calculated stuff going to sRasterOut

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim oLayerMain As clsLayer
        Dim oRasterOut As clsRaster
        Dim dMinVal As Double
        Dim eOutputRasterType As DataType

        Dim oExtent As clsExtent

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the distance operation.
                pfrmRun.titleText = ResourceStrings.GetString(2987)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'mandatory parameters go 'as is'
            oLayerMain = New clsLayer(sLayerIn, String.Empty, String.Empty)

            'defined
            eOutputRasterType = DataType.GDT_Float32
            ' Distances are fractional, so the output is Float32 with the lowest finite Float32
            ' value as no-data.
            dMinVal = -3.4028234663852886E+38

            ' With no extent, the output grid comes from what createFromLayer takes from the
            ' layer.
            oExtent = Nothing

            'create output raster file and add allocate band with no data value
            oRasterOut = New clsRaster()
            ' The output takes its layout from the layer handle, with one band and the option
            ' string from gsGetACOption.
            bOK = oRasterOut.createFromLayer(sRasterOut, oLayerMain.hLayer, 1, dCellSize, dMinVal, eOutputRasterType, oExtent, Utilities.gsGetACOption())

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giEucledeanDistance = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory gate returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            'call the main engine
            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The engine gets the layer object and the prepared output.
            bOK = DistanceTools.ETR_EucledianDistance(oLayerMain, oRasterOut, pfrmRun)

            If Not bOK Then
                giEucledeanDistance = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test runs on the distance output only when the raster state is undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(oRasterOut)
            End If

            'clean up and invalidate object to free memory
            Dim bOK1 As Object = oLayerMain.finalise

            ' On success, statistics are saved and -1 is returned.
            If bOK Then
                Dim bOK2 As Boolean = oRasterOut.SaveStatistics()
                giEucledeanDistance = -1
            Else
                If Not oRasterOut Is Nothing Then
                    Dim bOK4 As Boolean = oRasterOut.SaveStatistics()
                    oRasterOut.deleteRaster()
                End If
                giEucledeanDistance = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(3054), False)

            giEucledeanDistance = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Builds a Float32 raster from the geometry of sLayerIn and lets
    ''' DistanceTools.ETR_EucledianDirection fill it. Creation, the memory gate and cleanup are the
    ''' same as in giEucledeanDistance.
    ''' </summary>
    Public Function giEucledeanDirection(sLayerIn As String, sRasterOut As String, dCellSize As Double, bP As Boolean, hW As Integer) As Integer

        'kind of a layer to raster operation: 
        'there are no manipulations done on sLayerIn, all calculated stuff going to sRasterOut

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim oLayerMain As clsLayer
        Dim oRasterOut As clsRaster
        Dim dMinVal As Double
        Dim eOutputRasterType As DataType

        Dim oExtent As clsExtent

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the direction operation.
                pfrmRun.titleText = ResourceStrings.GetString(3093)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'mandatory parameters go 'as is'
            oLayerMain = New clsLayer(sLayerIn, String.Empty, String.Empty)

            'defined
            eOutputRasterType = DataType.GDT_Float32
            ' Direction values are fractional, so the output is Float32 with the lowest finite
            ' Float32 value as no-data.
            dMinVal = -3.4028234663852886E+38

            ' No extent is passed; createFromLayer decides the bounds.
            oExtent = Nothing

            'create output raster file and add allocate band with no data value
            oRasterOut = New clsRaster()
            ' The output has one band, with its layout taken from the layer handle.
            bOK = oRasterOut.createFromLayer(sRasterOut, oLayerMain.hLayer, 1, dCellSize, dMinVal, eOutputRasterType, oExtent, Utilities.gsGetACOption())

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giEucledeanDirection = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory gate returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            'call the main engine
            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The engine gets the layer object and the prepared output.
            bOK = DistanceTools.ETR_EucledianDirection(oLayerMain, oRasterOut, pfrmRun)

            If Not bOK Then
                giEucledeanDirection = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test runs on the direction output only when the raster state is undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(oRasterOut)
            End If

            'clean up and invalidate object to free memory
            oLayerMain.finalise()

            ' On success, statistics are saved and -1 is returned.
            If bOK Then

                Dim bOK2 As Boolean = oRasterOut.SaveStatistics()
                giEucledeanDirection = -1
            Else
                If Not oRasterOut Is Nothing Then

                    Dim bOK2 As Boolean = oRasterOut.SaveStatistics()

                    Dim bOK3 As Boolean = oRasterOut.deleteRaster()
                End If

                giEucledeanDirection = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(3162), False)

            giEucledeanDirection = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Builds a raster from sLayerIn whose data type follows sValueField, then lets
    ''' DistanceTools.ETR_EucledianAllocation fill it. Types are chosen as in giFeaturesToRaster,
    ''' but no explicit extent can be passed.
    ''' </summary>
    Public Function giEucledeanAllocation(sLayerIn As String, sRasterOut As String, dCellSize As Double, sValueField As String, bP As Boolean, hW As Integer) As Integer

        'kind of a layer to raster operation: 
        'there are no manipulations done on sLayerIn, all calculated stuff going to sRasterOut

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim oLayerMain As clsLayer
        Dim oRasterOut As clsRaster
        Dim dMinVal As Double
        Dim eOutputRasterType As DataType

        Dim oExtent As clsExtent

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the allocation operation.
                pfrmRun.titleText = ResourceStrings.GetString(3203)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'mandatory parameters go 'as is'
            oLayerMain = New clsLayer(sLayerIn, sValueField, String.Empty)

            'get the output data type
            eOutputRasterType = oLayerMain.getDataType(sValueField)

            'change no data value accordingly
            Select Case eOutputRasterType
                ' GDT_Unknown from getDataType stops the run with 1000099 before any file exists.
                Case DataType.GDT_Unknown
                    giEucledeanAllocation = 1000099
                    Exit Function
                Case DataType.GDT_Float32
                    ' For Float32, the lowest finite Float32 value is the no-data marker.
                    dMinVal = -3.4028234663852886E+38
                Case DataType.GDT_Int16
                    ' For Int16, -32768 is the no-data marker.
                    dMinVal = -32768
                Case DataType.GDT_Int32
                    ' For Int32, the Int32 minimum is the no-data marker. Types not listed keep
                    ' dMinVal at its initial 0.
                    dMinVal = -2147483648.0#
            End Select

            ' No extent is passed; the bounds come from the layer through createFromLayer.
            oExtent = Nothing

            'create output raster file and add allocate band with no data value
            oRasterOut = New clsRaster()
            ' The output has one band, with the field-derived type and no-data value.
            bOK = oRasterOut.createFromLayer(sRasterOut, oLayerMain.hLayer, 1, dCellSize, dMinVal, eOutputRasterType, oExtent, Utilities.gsGetACOption())

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giEucledeanAllocation = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory gate returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            'call the main engine
            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The engine gets the layer, whose value field was set at construction, and the
            ' prepared output.
            bOK = DistanceTools.ETR_EucledianAllocation(oLayerMain, oRasterOut, pfrmRun)

            If Not bOK Then
                giEucledeanAllocation = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test runs on the allocation output only when the raster state is undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(oRasterOut)
            End If

            'clean up and invalidate object to free memory
            Dim bOK1 As Object = oLayerMain.finalise

            ' On success, statistics are saved and -1 is returned.
            If bOK Then

                Dim bOK2 As Boolean = oRasterOut.SaveStatistics()
                giEucledeanAllocation = -1
            Else
                If Not oRasterOut Is Nothing Then
                    Dim bOK4 As Boolean = oRasterOut.SaveStatistics()
                    Dim bOK3 As Boolean = oRasterOut.deleteRaster()
                End If
                giEucledeanAllocation = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(3274), False)

            giEucledeanAllocation = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Computes cost distance from the features of sLayerIn over the cost raster at sCostRaster
    ''' into a Float32 raster laid out like that cost raster. The cost raster's minimum must be
    ''' positive, or the run is logged and stopped. dCutOff is forwarded to the engine.
    ''' </summary>
    Public Function giCostDistRaster(sLayerIn As String, sRasterOut As String, sCostRaster As String, dCutOff As Double, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim dMinVal As Double
        Dim eOutputRasterType As DataType
        Dim myErr As Exception

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the cost distance operation.
                pfrmRun.titleText = ResourceStrings.GetString(3317)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'create output raster file and add allocate band with no data value
            Dim layerIn As clsLayer = New clsLayer(sLayerIn, String.Empty, String.Empty)
            ' The cost raster is both a data input and the layout template for the output.
            Dim rsIn As clsRaster = New clsRaster(sCostRaster)

            'the minimum value of the cost raster has to be positive
            Dim minValue As Double = rsIn.getMinValue()
            ' Costs must be strictly positive. A cost raster whose getMinValue reports 0 or a
            ' negative value is logged and returns 1000099 before any output is created. A raster
            ' with a minimum of 0.5 passes.
            If (minValue <= 0) Then
                Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(3374), ResourceStrings.GetString(3481), False)

                giCostDistRaster = 1000099
                Exit Function
            End If

            ' The output object is created only after the cost check passes.
            Dim rsOut As clsRaster = New clsRaster()
            eOutputRasterType = DataType.GDT_Float32
            dMinVal = -3.4028234663852886E+38
            ' The output is Float32 with one band and the lowest finite Float32 value as no-data,
            ' laid out like the cost raster.
            bOK = rsOut.createFromRaster(sRasterOut, rsIn, 1, dMinVal, eOutputRasterType)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giCostDistRaster = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory gate returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            'progress indication
            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The argument order is source layer, output, cost raster, then cutoff. dCutOff is not
            ' checked here.
            bOK = CostDistanceAlgorithms.ETR_CostDistanceRaster(layerIn, rsOut, rsIn, dCutOff, pfrmRun)

            If Not bOK Then
                giCostDistRaster = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test runs on the cost distance output only when the raster state is
                ' undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up and invalidate object to free memory
            layerIn.finalise()

            ' The cost raster is closed after the layer is finalised and before the output's
            ' statistics are saved.
            Dim bOK2 As Boolean = rsIn.CloseDataset()

            ' On success, statistics are saved and -1 is returned.
            If bOK Then

                Dim bOK3 As Boolean = rsOut.SaveStatistics()
                giCostDistRaster = -1
            Else
                If Not rsOut Is Nothing Then
                    Dim bOK5 As Boolean = rsOut.SaveStatistics()
                    Dim bOK4 As Boolean = rsOut.deleteRaster()
                End If
                giCostDistRaster = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception
            myErr = ex
            ' The exception is copied to myErr, logged with the method name, and returns 1000098.
            Utilities.ETR_WriteLogEntry(myErr.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(3508), False)

            giCostDistRaster = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Allocates cells of the cost raster at sCostRaster to the features of sLayerIn, with
    ''' sValueField giving each feature's value. The output is an integer raster laid out like the
    ''' cost raster, and its width is chosen from the largest field value.
    ''' </summary>
    Public Function giCostAllocRaster(sLayerIn As String, sRasterOut As String, sCostRaster As String, dCutOff As Double, sValueField As String, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim dMinVal As Double
        Dim eOutputRasterType As DataType

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the cost allocation operation.
                pfrmRun.titleText = ResourceStrings.GetString(3541)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'create output raster file and add allocate band with no data value
            Dim layerIn As clsLayer = New clsLayer(sLayerIn, sValueField, String.Empty)
            ' The largest value in sValueField decides the integer width of the output below.
            Dim maxValue As Integer = layerIn.getMaxFieldValue(sValueField)
            Dim rsIn As clsRaster = New clsRaster(sCostRaster)

            Dim rsOut As clsRaster = New clsRaster()
            ' Int16 is chosen when the field maximum is below 32767. Example: a maximum of 500
            ' gives Int16 with -32768 as no-data, while 32767 or 40000 gives Int32 with the Int32
            ' minimum.
            If (maxValue < 32767) Then
                eOutputRasterType = DataType.GDT_Int16
                dMinVal = -32768
            Else
                eOutputRasterType = DataType.GDT_Int32
                dMinVal = -2147483648.0#
            End If

            ' The output is laid out like the cost raster, with one band, the chosen type and the
            ' chosen no-data value.
            bOK = rsOut.createFromRaster(sRasterOut, rsIn, 1, dMinVal, eOutputRasterType)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giCostAllocRaster = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory gate returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            'progress indication
            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The engine gets the layer, the output, the cost raster and the cutoff in that order,
            ' the same order as giCostDistRaster.
            bOK = CostDistanceAlgorithms.ETR_CostAllocationRaster(layerIn, rsOut, rsIn, dCutOff, pfrmRun)

            If Not bOK Then
                giCostAllocRaster = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test runs on the allocation output only when the raster state is undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up and invalidate object to free memory
            Dim bOK1 As Object = layerIn.finalise

            ' The cost raster is closed after the layer is finalised.
            Dim bOK2 As Boolean = rsIn.CloseDataset()

            ' On success, statistics are saved and -1 is returned.
            If bOK Then

                Dim bOK3 As Boolean = rsOut.SaveStatistics()
                giCostAllocRaster = -1
            Else
                If Not rsOut Is Nothing Then
                    Dim bOK5 As Boolean = rsOut.SaveStatistics()
                    Dim bOK4 As Boolean = rsOut.deleteRaster()
                End If
                giCostAllocRaster = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(3602), False)

            giCostAllocRaster = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Builds a Float32 raster from the extent of sLayerIn and lets ETR_CostDistanceSource fill it.
    ''' The layer is opened with sWeightField as its value field, and dCutOff is forwarded. No cost
    ''' raster is involved; dCellsize sets the resolution.
    ''' </summary>
    Public Function giCostDistSource(sLayerIn As String, sRasterOut As String, sWeightField As String, dCellsize As Double, dCutOff As Double, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim dMinVal As Double
        Dim eOutputRasterType As DataType

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names this source-based cost distance operation.
                pfrmRun.titleText = ResourceStrings.GetString(3637)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'create output raster file and add allocate band with no data value
            Dim layerIn As clsLayer = New clsLayer(sLayerIn, sWeightField, String.Empty)

            ' The output is Float32, so fractional cost distances are kept.
            eOutputRasterType = DataType.GDT_Float32
            ' This is the lowest finite Float32 value, the no-data marker.
            dMinVal = -3.4028234663852886E+38
            Dim rsOut As clsRaster = New clsRaster()
            ' Nothing is passed directly as the extent, so the output bounds come from the layer
            ' through createFromLayer.
            bOK = rsOut.createFromLayer(sRasterOut, layerIn.hLayer, 1, dCellsize, dMinVal, eOutputRasterType, Nothing, Utilities.gsGetACOption())

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giCostDistSource = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory gate returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            'progress indication
            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The weight field reaches the engine only through the layer's value field, which was
            ' set at construction.
            bOK = CostDistanceAlgorithms.ETR_CostDistanceSource(layerIn, rsOut, dCutOff, pfrmRun)

            If Not bOK Then
                giCostDistSource = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' The result of ETR_Test is discarded; the call runs only when the raster state is
                ' undefined.
                RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up and invalidate object to free memory
            layerIn.finalise()

            ' On success, statistics are saved and -1 is returned.
            If bOK Then

                Dim bFree As Boolean = rsOut.SaveStatistics()
                giCostDistSource = -1
            Else
                If Not rsOut Is Nothing Then
                    Dim bFree1 As Boolean = rsOut.SaveStatistics()
                    Dim bDelete As Boolean = rsOut.deleteRaster()
                End If
                giCostDistSource = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(3708), False)

            giCostDistSource = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Allocates cells to the features of sLayerIn over a grid taken from the layer's extent.
    ''' sValueField supplies the allocated values and sets the integer width. sWeightField is passed
    ''' to the engine by name, and dCutOff is forwarded.
    ''' </summary>
    Public Function giCostAllocSource(sLayerIn As String, sRasterOut As String, sValueField As String, sWeightField As String, dCellsize As Double, dCutOff As Double, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim dMinVal As Double
        Dim eOutputRasterType As DataType

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names this source-based allocation operation.
                pfrmRun.titleText = ResourceStrings.GetString(3741)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'create output raster file and add allocate band with no data value
            Dim layerIn As clsLayer = New clsLayer(sLayerIn, sValueField, String.Empty)
            ' The largest value in sValueField decides the integer width of the output.
            Dim maxValue As Integer = layerIn.getMaxFieldValue(sValueField)

            ' This test is written as >= 32767, but it picks the same types as the < 32767 test in
            ' giCostAllocRaster: 32767 and above goes to Int32, and anything lower goes to Int16.
            If (maxValue >= 32767) Then
                eOutputRasterType = DataType.GDT_Int32
                dMinVal = -2147483648.0#
            Else
                eOutputRasterType = DataType.GDT_Int16
                dMinVal = -32768
            End If

            Dim rsOut As clsRaster = New clsRaster()
            ' The output has one band, with its extent from the layer, the chosen type and the
            ' chosen no-data value.
            bOK = rsOut.createFromLayer(sRasterOut, layerIn.hLayer, 1, dCellsize, dMinVal, eOutputRasterType, Nothing, Utilities.gsGetACOption())

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giCostAllocSource = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory gate returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            'progress indication
            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' sValueField reaches the engine through the layer, and sWeightField is passed as a
            ' separate string.
            bOK = CostDistanceAlgorithms.ETR_CostAllocationSource(layerIn, rsOut, sWeightField, dCutOff, pfrmRun)

            If Not bOK Then
                giCostAllocSource = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test runs on the allocation output only when the raster state is undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up and invalidate object to free memory
            Dim bOK1 As Object = layerIn.finalise

            ' On success, statistics are saved and -1 is returned.
            If bOK Then

                Dim bOK2 As Boolean = rsOut.SaveStatistics()
                giCostAllocSource = -1
            Else
                If Not rsOut Is Nothing Then
                    rsOut.SaveStatistics()
                    Dim bOK3 As Boolean = rsOut.deleteRaster()
                End If
                giCostAllocSource = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(3816), False)

            giCostAllocSource = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Builds a weighted Voronoi raster from the features of sLayerIn. sValueField gives the cell
    ''' values and the integer width, sWeightField is passed to the engine by name, and dCutOff is
    ''' forwarded. The integer width is chosen the same way as in the cost allocation functions.
    ''' </summary>
    Public Function giWeightedVoronoi(sLayerIn As String, sRasterOut As String, sValueField As String, sWeightField As String, dCellsize As Double, dCutOff As Double, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim dMinVal As Double
        Dim eOutputRasterType As DataType

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the weighted Voronoi operation.
                pfrmRun.titleText = ResourceStrings.GetString(3851)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'create output raster file and add allocate band with no data value
            Dim layerIn As clsLayer = New clsLayer(sLayerIn, sValueField, String.Empty)
            ' The largest value in sValueField decides whether the output is Int16 or Int32.
            Dim maxValue As Integer = layerIn.getMaxFieldValue(sValueField)

            ' Below 32767 the output is Int16 with -32768 as no-data; otherwise it is Int32 with
            ' the Int32 minimum.
            If (maxValue < 32767) Then
                eOutputRasterType = DataType.GDT_Int16
                dMinVal = -32768
            Else
                eOutputRasterType = DataType.GDT_Int32
                dMinVal = -2147483648.0#
            End If

            Dim rsOut As clsRaster = New clsRaster()
            ' The output extent comes from the layer, since Nothing is passed for the extent.
            bOK = rsOut.createFromLayer(sRasterOut, layerIn.hLayer, 1, dCellsize, dMinVal, eOutputRasterType, Nothing, Utilities.gsGetACOption())

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giWeightedVoronoi = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory gate returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            'progress indication
            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The engine gets the layer, the output, the weight field name and the cutoff.
            bOK = VectorToRasterConverter.ETR_WeightedVoronoi(layerIn, rsOut, sWeightField, dCutOff, pfrmRun)

            If Not bOK Then
                giWeightedVoronoi = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test runs on the Voronoi output only when the raster state is undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rsOut)
            End If

            'clean up and invalidate object to free memory
            Dim bOK1 As Object = layerIn.finalise

            ' On success, statistics are saved and -1 is returned.
            If bOK Then

                Dim bOK2 As Boolean = rsOut.SaveStatistics()
                giWeightedVoronoi = -1
            Else
                If Not rsOut Is Nothing Then
                    Dim bOK4 As Boolean = rsOut.SaveStatistics()
                    Dim bOK3 As Boolean = rsOut.deleteRaster()
                End If
                giWeightedVoronoi = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(3914), False)

            giWeightedVoronoi = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Creates the output layer sLayerOut from the features of sLayerIn and has
    ''' ETR_FeaturesTo3DRaster write into it using the raster at sRasterIn and the spacing dSample.
    ''' The output is a layer, so there is no ETR_Test and no statistics.
    ''' </summary>
    Public Function giFeaturesTo3DRaster(sLayerIn As String, sRasterIn As String, sLayerOut As String, dSample As Double, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel As Boolean
        Dim iLeft, iTop As Integer

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names this operation, and the step label is the layer-based
                ' one.
                pfrmRun.titleText = ResourceStrings.GetString(3949)
                pfrmRun.initStep(ResourceStrings.GetString(603), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(603), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'mandatory parameters go 'as is'
            Dim layerIn As clsLayer = New clsLayer(sLayerIn, String.Empty, String.Empty)
            ' The raster is only read, and it is closed before the layers are finalised.
            Dim rasterIn As clsRaster = New clsRaster(sRasterIn)

            ' The output layer starts empty.
            Dim layerOut As clsLayer = New clsLayer()
            ' This uses createFromLayer, not the createFromLayerCopy used by the statistics
            ' functions, to set up sLayerOut from layerIn.
            bOK = layerOut.createFromLayer(sLayerOut, layerIn)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giFeaturesTo3DRaster = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory gate returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            'Main function
            bOK = VectorToRasterConverter.ETR_FeaturesTo3DRaster(layerIn, rasterIn, layerOut, dSample, pfrmRun)

            ' An engine failure returns 1000099.
            If Not bOK Then
                giFeaturesTo3DRaster = 1000099
                Exit Function
            End If

            'clean up and invalidate object to free memory
            Dim bOK1 As Boolean = rasterIn.CloseDataset()

            ' The input layer is finalised after the raster is closed, and the output layer after
            ' that.
            Dim bOK2 As Object = layerIn.finalise

            Dim bOK3 As Object = layerOut.finalise

            ' Only the status code depends on bOK, because there is no raster output to finish.
            If bOK Then
                giFeaturesTo3DRaster = -1
            Else
                giFeaturesTo3DRaster = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(4008), False)

            giFeaturesTo3DRaster = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Evaluates sExpression over up to four input rasters and writes the result to outRasName
    ''' through RasterTools.ETR_CalcRasters. Each input slot is optional, no output object is
    ''' created here, and every opened input is closed whether the calculation succeeded or not.
    ''' </summary>
    Public Function giCalcRasters(sRasNameA As String, sRasNameB As String, sRasNameC As String, sRasNameD As String, outRasName As String, sExpression As String, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel As Boolean
        Dim iLeft, iTop As Integer

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the raster calculator operation.
                pfrmRun.titleText = ResourceStrings.GetString(4049)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'mandatory parameters go 'as is'
            Dim rsOne As clsRaster = Nothing
            ' Each slot is opened only when its path is non-empty, so any of the four can be left
            ' out. An absent input reaches the engine as Nothing.
            If sRasNameA <> String.Empty Then
                rsOne = New clsRaster(sRasNameA)
            End If

            Dim rsTwo As clsRaster = Nothing
            If sRasNameB <> String.Empty Then
                rsTwo = New clsRaster(sRasNameB)
            End If

            Dim rsThree As clsRaster = Nothing
            If sRasNameC <> String.Empty Then
                rsThree = New clsRaster(sRasNameC)
            End If

            Dim rsFour As clsRaster = Nothing
            If sRasNameD <> String.Empty Then
                rsFour = New clsRaster(sRasNameD)
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' The memory gate runs after the inputs are open, and a failed check returns 0.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            'Main function
            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The output goes in only as the name outRasName. The three trailing False flags are
            ' fixed for this entry point.
            bOK = RasterTools.ETR_CalcRasters(outRasName, rsOne, rsTwo, rsThree, rsFour, sExpression, pfrmRun, False, False, False)

            'clean up
            If Not rsOne Is Nothing Then
                ' Each input is closed only if it was opened. These closes run whatever the engine
                ' returned.
                Dim bFree1 As Boolean = rsOne.CloseDataset()
            End If
            If Not rsTwo Is Nothing Then
                Dim bFree2 As Boolean = rsTwo.CloseDataset()
            End If
            If Not rsThree Is Nothing Then
                Dim bFree3 As Boolean = rsThree.CloseDataset()
            End If
            If Not rsFour Is Nothing Then
                Dim bFree4 As Boolean = rsFour.CloseDataset()
            End If

            ' There is no separate early exit after the engine, so both outcomes pass through the
            ' cleanup above before the code is set.
            If bOK Then
                giCalcRasters = -1
            Else
                giCalcRasters = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(4114), False)

            giCalcRasters = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Generates contour lines into the layer at sLayerOut from a temporary copy of the raster at
    ''' sRasterIn. The start level baseC, interval contInt, smoothing iSmooth and flag bZ go to
    ''' ContourGenerator unchanged. A Finally block closes and deletes the temporary copy on every
    ''' exit path.
    ''' </summary>
    Public Function giRasterToContours(sRasterIn As String, sLayerOut As String, baseC As Double, contInt As Double, iSmooth As Integer, bZ As Boolean, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        ' rasterHelper is declared outside the Try so that Finally can reach it. It stays Nothing
        ' until the copy is made, so an early failure skips the deletion.
        Dim rasterHelper As clsRaster = Nothing
        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the contour operation.
                pfrmRun.titleText = ResourceStrings.GetString(4141)
                pfrmRun.initStep(ResourceStrings.GetString(603), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(603), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'create the output layer and a temporary copy of the input raster
            Dim lyrOut As clsLayer = New clsLayer(sLayerOut, String.Empty, String.Empty)
            ' Despite its name, myRasterCopy is the opened input; the copy the engine works on is
            ' rasterHelper below.
            Dim myRasterCopy As clsRaster = New clsRaster(sRasterIn)

            ' The temporary path is the folder from gsGetPath, then a resource string, then a name
            ' from ETR_GetTempRasterName.
            Dim sPath As String = Utilities.gsGetPath()
            Dim tempRasterName As String = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), String.Empty)
            Dim sTmpOut As String = sPath & ResourceStrings.GetString(4235) & tempRasterName

            rasterHelper = New clsRaster()
            ' The engine reads this copy, not sRasterIn itself.
            rasterHelper.copyFromRaster(sTmpOut, myRasterCopy)

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' This ETR_Test runs on the temporary copy before the engine, while the other
                ' functions test their output afterwards.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rasterHelper)
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory gate returns 0, and Finally still deletes the temporary copy.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            'Main function
            bOK = ContourGenerator.ETR_RasterToContours(rasterHelper, lyrOut, baseC, contInt, iSmooth, bZ, pfrmRun)

            ' On engine failure, the input is closed, the layer finalised and the form released
            ' before returning 1000099. Finally then removes the temporary copy.
            If Not bOK Then
                myRasterCopy.CloseDataset()
                lyrOut.finalise()
                If bP Then
                    pfrmRun.Close()
                    pfrmRun.Dispose()
                End If
                giRasterToContours = 1000099
                Exit Function
            End If

            'clean up
            myRasterCopy.CloseDataset()
            lyrOut.finalise()

            ' On success, the code is -1 and the Try ends without Exit Function, so Finally runs
            ' straight after.
            If bOK Then
                giRasterToContours = -1
            Else

                ' This log entry shares its category with the Catch block below.
                Utilities.ETR_WriteLogEntry(ResourceStrings.GetString(4238), ResourceStrings.GetString(4285), False)

                giRasterToContours = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

        Catch ex As Exception
            ' An exception is logged with the method name and returns 1000098, and Finally still
            ' deletes the temporary copy.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(4285), False)

            giRasterToContours = 1000098

        Finally
            ' The temporary copy is closed before it is deleted.
            If Not rasterHelper Is Nothing Then
                rasterHelper.CloseDataset()
                Dim bDelete1 As Boolean = rasterHelper.deleteRaster()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Computes a viewshed over the raster at sRasterIn from the features of sLayerIn into an Int16
    ''' raster laid out like the input. The layer's value field is sOffsetFieldName, and dOffB,
    ''' bCurv, dRetraction, dRadio and dCutOff go to ViewshedTools unchanged.
    ''' </summary>
    Public Function giViewshedRaster(sLayerIn As String, sRasterIn As String, sRasterOut As String, sOffsetFieldName As String, dOffB As Double, bCurv As Boolean, dRetraction As Double, dRadio As Double, dCutOff As Double, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Dim dMinVal As Double
        Dim eOutputRasterType As DataType

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the viewshed operation.
                pfrmRun.titleText = ResourceStrings.GetString(4322)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            ' The observer offset field becomes the layer's value field, so the engine gets it
            ' through the layer object.
            Dim layerIn As clsLayer = New clsLayer(sLayerIn, sOffsetFieldName, String.Empty)
            Dim rasterIn As clsRaster = New clsRaster(sRasterIn)

            Dim rasterOut As clsRaster = New clsRaster()

            ' Int16 output with -32768 as no-data, whatever the type of the input surface.
            eOutputRasterType = DataType.GDT_Int16
            dMinVal = -32768

            ' The output has one band, this type and this no-data value, laid out like rasterIn.
            bOK = rasterOut.createFromRaster(sRasterOut, rasterIn, 1, dMinVal, eOutputRasterType)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giViewshedRaster = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory gate returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The engine gets the layer, the input and output rasters, and the five numeric and
            ' Boolean options in declaration order.
            bOK = ViewshedTools.ETR_ViewshedRaster(layerIn, rasterIn, rasterOut, dOffB, bCurv, dRetraction, dRadio, dCutOff, pfrmRun)

            If Not bOK Then
                giViewshedRaster = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test runs on the viewshed output only when the raster state is undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rasterOut)
            End If

            'clean up and invalidate object to free memory
            Dim bOK1 As Object = layerIn.finalise

            ' The input raster is closed after the layer is finalised.
            rasterIn.CloseDataset()

            ' On success, statistics are saved and -1 is returned.
            If bOK Then
                Dim bFree As Boolean = rasterOut.SaveStatistics()
                giViewshedRaster = -1
            Else
                If Not rasterOut Is Nothing Then
                    Dim bFree1 As Boolean = rasterOut.SaveStatistics()
                    Dim bDelete As Boolean = rasterOut.deleteRaster()
                End If
                giViewshedRaster = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(4383), False)

            giViewshedRaster = 1000098

        End Try

    End Function

    ''' <summary>
    ''' Reads the TIN named by sInTinName into a TinSurface and converts it into a Float32 raster at
    ''' sRasterOut. The raster covers the TIN's bounding box at dCellSize cells. No input file stays
    ''' open, so there is nothing to close besides the output.
    ''' </summary>
    Public Function giTinToRaster(sInTinName As String, sRasterOut As String, dCellSize As Double, bP As Boolean, hW As Integer) As Integer

        Dim pfrmRun As frmRun = Nothing
        Dim bOK As Boolean
        Dim bErrOnCancel, bInRasterDefined As Boolean
        Dim iLeft, iTop As Integer

        Try

            'the parent form is passed, when operation is run without batch (then bP is true)
            If bP Then
                Utilities.GetFormPosition(hW, iLeft, iTop)

                pfrmRun = New frmRun
                pfrmRun.Left = iLeft
                pfrmRun.Top = iTop
                ' The title resource names the TIN-to-raster operation.
                pfrmRun.titleText = ResourceStrings.GetString(4416)
                pfrmRun.initStep(ResourceStrings.GetString(376), "Initialising...", 0, 2, 1)
                pfrmRun.Show()
                System.Windows.Forms.Application.DoEvents()
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(376), ResourceStrings.GetString(407), 1)
                pfrmRun.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If

            'read the input tin
            Dim myTin As TinSurface = New TinSurface()
            ' readTin gets the progress form, which is Nothing in batch mode, so it can report
            ' progress while loading.
            bOK = myTin.readTin(sInTinName, pfrmRun)

            If Not bOK Then
                ' A failed read returns 1000099 before any raster file is created.
                giTinToRaster = 1000099
                Exit Function
            End If

            ' The TIN's own x and y bounds become the output extent, so the raster just covers the
            ' surface.
            Dim dXMin As Double = myTin.xMin
            Dim dXMax As Double = myTin.xMax
            Dim dYMin As Double = myTin.yMin
            Dim dYMax As Double = myTin.yMax
            ' The bounds are passed in clsExtent's order of x pair, then y pair.
            Dim extent As clsExtent = New clsExtent(dXMin, dXMax, dYMin, dYMax)

            ' The output is Float32, which keeps the fractional heights found between TIN
            ' vertices.
            Dim eOutputRasterType As DataType = DataType.GDT_Float32
            ' This is the lowest finite Float32 value, marking cells that get no surface value.
            Dim dMinVal As Double = -3.4028234663852886E+38

            'create empty output raster (hardcoded single band)
            Dim rsOut As clsRaster = New clsRaster()
            ' createRaster builds the file from scratch with one band, the TIN extent, dCellSize,
            ' Float32 and this no-data value.
            bOK = rsOut.createRaster(sRasterOut, 1, extent, dCellSize, eOutputRasterType, String.Empty, dMinVal)

            'return on error
            If Not bOK Then
                ' A creation failure returns 1000099.
                giTinToRaster = 1000099
                Exit Function
            End If

            'Memory check
            AppConfig.CheckMemory()
            ' A failed memory gate returns 0 through StopRun.
            If 2 * AppConfig.SmallTable(5) + AppConfig.SmallTable(2) + AppConfig.SmallTable(9) <> 10 Then
                bErrOnCancel = RasterUtilities.StopRun(ResourceStrings.GetString(494), pfrmRun)
                Exit Function
            End If

            If Not pfrmRun Is Nothing Then
                pfrmRun.updateProgress(ResourceStrings.GetString(515), ResourceStrings.GetString(407), 1)
            End If

            ' The engine gets the loaded TIN and the prepared output.
            bOK = RasterAlgorithms.ETR_TinToRaster(myTin, rsOut, pfrmRun)

            If Not bOK Then
                giTinToRaster = 1000099
                Exit Function
            End If

            'give result
            bInRasterDefined = AppConfig.IsRasterDefined(AppConfig.GetRasterState())
            If Not bInRasterDefined Then
                ' ETR_Test runs on the output only when the raster state is undefined.
                Dim bETR_Test As Boolean = RasterAlgorithms.ETR_Test(rsOut)
            End If

            ' On success, statistics are saved and -1 is returned.
            If bOK Then
                rsOut.SaveStatistics()
                giTinToRaster = -1
            Else
                'clean the raster from disk if it was under creation
                If Not rsOut Is Nothing Then
                    rsOut.SaveStatistics()
                    Dim bOK3 As Boolean = rsOut.deleteRaster()
                End If
                giTinToRaster = 1000099
            End If

            If bP Then
                pfrmRun.Close()
                pfrmRun.Dispose()
            End If

            'free memory
            GC.Collect()

            Exit Function

        Catch ex As Exception

            ' Exceptions are logged under this operation's resource string and return 1000098.
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.gsGetMethodName(), ResourceStrings.GetString(4483), False)

            giTinToRaster = 1000098

        End Try

    End Function

End Module
End Namespace
