Imports DormeRia
Imports OSGeo.GDAL
Imports OSGeo.OGR
Namespace App.Rasters
Module RasterTools
    'Diverse functions for raster calculations
    Public Function ETR_CalcRasters(ByVal sOutRaster As String, ByRef pRA As clsRaster, ByRef pRB As clsRaster, ByVal pRC As clsRaster, ByVal pRD As clsRaster, ByVal sExpression As String, ByRef frmProg As frmRun, Optional ByVal bPerm As Boolean = False, _
                                    Optional ByVal bInt As Boolean = False, Optional ByVal bSilent As Boolean = False) As Boolean
        'Function to calculate expressions with rasters

        'IN:
        'sOutRaster...ouput raster path
        'pRA...first raster (raster variable "r") [clsRaster]
        'pRB ,pRC, pRD..optional rasters (raster variables "s", "t", "u") [clsRaster]
        'sExpression...mathematical expression to calculate with raster values
        'frmProg...form to display progress [frmRun]
        'bPerm...flag to switch on permutation [boolean]
        'bInt...flag to indicate 32bit output file (float/int) [boolean]
        'bSilent...flag to control displaying of error messages [boolean]

        'OUT:
        'True/False

        'Remarks:
        'Mathematical represenation for missing observations within expression ==> if###-value
        'Boolean values:
        'False=0
        'True=some other number
        'not True=0

        'local variables
        Dim pRAOut As clsRaster  'output raster
        Dim pBlockRaster As clsRaster  'raster block
        Dim pExOut As clsExtent  'output extent
        Dim pExA As clsExtent 'extent object
        Dim pExB As clsExtent   'extent object
        Dim pExC As clsExtent  'extent object
        Dim pExD As clsExtent  'extent object
        Dim sProjA As String = String.Empty 'projection of raster A
        Dim sProjB As String = String.Empty  'projection of raster B
        Dim sProjC As String = String.Empty  'projection of raster C
        Dim sProjD As String = String.Empty  'projection of raster D
        Dim sTempDir As String 'temporary directory
        Dim sRandomName As String 'random file name
        Dim sTempA As String 'temporary raster path
        Dim sTempB As String  'temporary raster path
        Dim sTempC As String  'temporary raster path
        Dim sTempD As String  'temporary raster path
        Dim dCAOld As Double  'current old cell size
        Dim eDTA As DataType   'data type
        Dim dNDA As Double  'current no data value
        Dim dNDB As Double  'current no data value
        Dim dNDC As Double  'current no data value
        Dim dNDD As Double  'current no data value
        Dim dCB As Double   'current cell size
        Dim dCC As Double   'current cell size
        Dim dCD As Double   'current cell size
        Dim eDTB As DataType  'data type
        Dim eDTC As DataType  'data type
        Dim eDTD As DataType  'data type
        Dim dNDO As Double 'output no data value

        Dim bPermutationFlag As Boolean 'permutation setting
        Dim bPermResult As Boolean 'result of permutation test
        Dim bError As Boolean
        Dim bRstB As Boolean  'flag for variable declaration
        Dim bRstC As Boolean   'flag for variable declaration
        Dim bRstD As Boolean 'flag for variable declaration
        Dim powVarA As muParser.ParserVariable 'variable
        Dim powVarB As muParser.ParserVariable 'variable
        Dim powVarC As muParser.ParserVariable 'variable
        Dim powVarD As muParser.ParserVariable 'variable
        Dim dLayerNDa As muParser.ParserVariable 'variable
        Dim pParser As muParser.Parser  'muparser object
        Dim oldPerc As Integer
        Dim curPerc As Integer  'current percentage
        Dim resPerc As Integer  'last displayed percentage
        Dim stepPerc As Integer 'percentage step
        Dim xBlockSize As Integer 'columns of output raster
        Dim yBlockSize As Integer 'rows of output raster
        Dim xBlocks As Integer  'rows per block
        Dim yBlocks As Integer  'number of blocks in raster
        Dim yBlock As Integer   'current y block
        Dim yBlockOff As Integer  'row offset for block
        Dim xBlockProc As Integer 'columns in current block
        Dim yBlockProc As Integer   'rows in current block
        Dim xLast As Integer  'last row index
        Dim pBandA() As Single  'data array raster A
        Dim pBandB() As Single  'data array raster B
        Dim pBandC() As Single  'data array raster C
        Dim pBandD() As Single
        Dim pBandOut() As Single  'data array of output raster
        Dim bReadA As Boolean   'flag to indicate successful reading of raster A
        Dim bReadOut As Boolean  'flag to indicate successful reading of output raster
        Dim bReadB As Boolean   'flag to indicate successful reading of raster B
        Dim bReadC As Boolean   'flag to indicate successful reading of raster C
        Dim bReadD As Boolean   'flag to indicate successful reading of raster D
        Dim sValue As String   'current output value as string
        Dim dValue As Double   'return value
        Dim sErrorType As String = ""
        Dim i As Integer   'counter
        Dim j As Integer   'counter

        Dim totBlocksRead As Long  'total number of blocks read
        Dim countD As Integer   'counter for pos in array

        Dim sFormat As String = ""
        Dim sUnit As String = ""
        Dim sMessage As String = ""
        Dim outputType As OSGeo.GDAL.DataType

        'init variables
        pExA = Nothing
        pExB = Nothing
        pExC = Nothing
        pExD = Nothing
        pRAOut = Nothing
        outputType = OSGeo.GDAL.DataType.GDT_Float32 'default type
        dNDO = -3.4028234663852886E+38 'no data value for output
        powVarA = New muParser.ParserVariable
        powVarB = New muParser.ParserVariable
        powVarC = New muParser.ParserVariable
        powVarD = New muParser.ParserVariable
        dLayerNDa = New muParser.ParserVariable
        stepPerc = 1
        resPerc = 0

        Try

            If Not (frmProg Is Nothing) Then
                'display progress form
                Call Utilities.ETR_SmartPercentage(100, oldPerc, stepPerc)
                frmProg.initStep(RM.GetString("rmp_calculate_raster"), RM.GetString("rmp_processed_pixels"), 0, oldPerc, stepPerc)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            'parse expression with muparser
            Dim sDecimalSign As String = ETR_GetDecimalSign()
            ' The parser gets the current culture's decimal sign.
            pParser = MathFunctions.ETR_GetParserWithSettings(sDecimalSign)


            'check if first raster exists
            If (pRA Is Nothing) = False Then
                pParser.DefineVar("r", powVarA) 'define variable
                powVarA.Value = 1.0 'initialization
                ' Pixels are read into Single arrays, so raster A's no-data value is rounded to
                ' Single here. That keeps the exact equality test against tmpA matching the stored
                ' value.
                dNDA = CType(pRA.bandList.Item(0).noDataValue, Single)
                ' "ndr" gives expressions access to raster A's no-data value.
                pParser.DefineVar("ndr", dLayerNDa) 'non data value of layer
                dLayerNDa.Value = dNDA
                dCAOld = CType(pRA.cellSize, Double)
                eDTA = pRA.bandList.Item(0).dataType
                pExA = pRA.getExtent()
                sProjA = pRA.dataProj
                ' The output extent starts as A's extent and is narrowed by each further raster.
                ' Intersect returns Nothing when there is no overlap, which aborts the
                ' calculation.
                pExOut = pExA
            Else
                'no first raster
                Return False
            End If

            'Check if B-Raster was commited
            If (pRB Is Nothing) = False Then
                sProjB = pRB.dataProj
                bRstB = True
                pParser.DefineVar("s", powVarB) 'define variable
                powVarB.Value = 1.0 'initialization
                dNDB = CType(pRB.bandList.Item(0).noDataValue, Single)
                dCB = CType(pRB.cellSize, Double)
                eDTB = pRB.bandList.Item(0).dataType
                pExB = pRB.getExtent()

                'intersect next raster with current area
                pExOut = pExOut.intersect(pExB)

                If pExOut Is Nothing Then

                    Call Utilities.ETR_WriteLogEntry(RM.GetString("pub_no_overlap"), RM.GetString("ra_err_11"), False)

                    Return False
                End If
            Else
                'no second raster
                bRstB = False
            End If

            'Check if C-raster was commited
            If (pRC Is Nothing) = False Then
                sProjC = pRC.dataProj
                bRstC = True
                pParser.DefineVar("t", powVarC) 'define variable
                powVarC.Value = 1.0 'initialization
                dNDC = CType(pRC.bandList.Item(0).noDataValue, Single)
                dCC = CType(pRC.cellSize, Double)
                eDTC = pRC.bandList.Item(0).dataType
                pExC = pRC.getExtent


                pExOut = pExOut.intersect(pExC)

                If pExOut Is Nothing Then

                    Call Utilities.ETR_WriteLogEntry(RM.GetString("pub_no_overlap"), RM.GetString("ra_err_11"), False)

                    Return False
                End If
            Else
                'no third raster
                bRstC = False
            End If

            'Check if fourth raster was commited
            If (pRD Is Nothing) = False Then
                sProjD = pRD.dataProj
                bRstD = True
                pParser.DefineVar("u", powVarD) 'define variable
                powVarD.Value = 1.0 'initialization
                dNDD = CType(pRD.bandList.Item(0).noDataValue, Single)
                dCD = pRD.cellSize
                eDTD = pRD.bandList.Item(0).dataType
                pExD = pRD.getExtent

                'intersect next raster with current area
                pExOut = pExOut.intersect(pExD)

                If pExOut Is Nothing Then

                    Call Utilities.ETR_WriteLogEntry(RM.GetString("pub_no_overlap"), RM.GetString("ra_err_11"), False)

                    Return False
                End If
            Else
                bRstD = False
            End If


            'Check if Rasters have to be resampled to the new cellsize; 
            'in this case the new outside extents of raster "A" will be used
            If (pExA.isEqual(pExOut) = False) Then

                sTempDir = My.Computer.FileSystem.SpecialDirectories.Temp
                sRandomName = System.IO.Path.GetRandomFileName()
                sTempA = sTempDir + "\" + sRandomName + ".tif"
                pBlockRaster = New clsRaster

                bError = pBlockRaster.createRaster(sTempA, 1, pExOut, dCAOld, eDTA, sProjA, dNDA)
                If (bError = True) Then bError = RasterResampler.ETR_ResampleRaster(pRA, pBlockRaster, "NearestNeighbour", frmProg)

                If (bError = False) Then
                    Call Utilities.ETR_WriteLogEntry(RM.GetString("ra_err_13"), RM.GetString("ra_err_11"), False)
                    Return False
                End If

                'update object
                pRA = pBlockRaster
            End If


            'resample B
            'don´t resample if resolution and extent are equal (use tolerance of +/- half pixel due to floating point error issue)
            If (bRstB = True) Then
                If (dCB <> dCAOld) Or (pExB.isEqual(pExOut) = False) Then

                    sTempDir = My.Computer.FileSystem.SpecialDirectories.Temp
                    sRandomName = System.IO.Path.GetRandomFileName()
                    sTempB = sTempDir + "\" + sRandomName + ".tif"
                    pBlockRaster = New clsRaster

                    bError = pBlockRaster.createRaster(sTempB, 1, pExOut, dCAOld, eDTB, sProjB, dNDB)
                    If (bError = True) Then bError = RasterResampler.ETR_ResampleRaster(pRB, pBlockRaster, "NearestNeighbour", frmProg)

                    If (bError = False) Then
                        Call Utilities.ETR_WriteLogEntry(RM.GetString("ra_err_13"), RM.GetString("ra_err_11"), False)
                        Return False
                    End If

                    'update object
                    pRB = pBlockRaster

                End If
            End If

            'Resample C
            'don´t resample if resolution and extent are equal (use tolerance of +/- half pixel due to floating point error issue)
            If (bRstC = True) Then
                If (dCC <> dCAOld) Or (pExC.isEqual(pExOut) = False) Then
                    'resample to new resolution and extent
                    sTempDir = My.Computer.FileSystem.SpecialDirectories.Temp
                    sRandomName = System.IO.Path.GetRandomFileName()
                    sTempC = sTempDir + "\" + sRandomName + ".tif"
                    pBlockRaster = New clsRaster

                    bError = pBlockRaster.createRaster(sTempC, 1, pExOut, dCAOld, eDTC, sProjC, dNDC)
                    If (bError = True) Then bError = RasterResampler.ETR_ResampleRaster(pRC, pBlockRaster, "NearestNeighbour", frmProg)

                    If (bError = False) Then
                        Call Utilities.ETR_WriteLogEntry(RM.GetString("ra_err_13"), RM.GetString("ra_err_11"), False)
                        Return False
                    End If

                    'update object
                    pRC = pBlockRaster

                End If
            End If

            'Resample D
            'don´t resample if resolution and extent are equal (use tolerance of +/- half pixel due to floating point error issue)
            If (bRstD = True) Then
                If (dCD <> dCAOld) Or (pExD.isEqual(pExOut) = False) Then
                    'resample to new resolution and extent
                    sTempDir = My.Computer.FileSystem.SpecialDirectories.Temp
                    sRandomName = System.IO.Path.GetRandomFileName()
                    sTempD = sTempDir + "\" + sRandomName + ".tif"
                    pBlockRaster = New clsRaster

                    bError = pBlockRaster.createRaster(sTempD, 1, pExOut, dCAOld, eDTD, sProjD, dNDD)
                    If (bError = True) Then bError = RasterResampler.ETR_ResampleRaster(pRD, pBlockRaster, "NearestNeighbour", frmProg)

                    If (bError = False) Then
                        Call Utilities.ETR_WriteLogEntry(RM.GetString("ra_err_13"), RM.GetString("ra_err_11"), False)
                        Return False
                    End If

                    'update object
                    pRD = pBlockRaster

                End If
            End If

            ' The variables are defined in lower case ("r", "s", "t", "u", "ndr"), so the
            ' expression is lower-cased to match them whatever case the user typed.
            pParser.SetExpr(LCase(sExpression))

            ' Evaluates the expression once before any output file is created. A syntax error or
            ' unknown variable throws here and goes to the Catch. The variables hold 1.0 at this
            ' point, so the trial run has defined inputs.
            Dim tmpParseResult As Double = pParser.Eval
            sValue = tmpParseResult.ToString()

            'create output raster
            pRAOut = New clsRaster

            'create file
            bError = pRAOut.createRaster(sOutRaster, 1, pExOut, dCAOld, outputType, sProjA, dNDO)

            If (bError = False) Then

                Call Utilities.ETR_WriteLogEntry(RM.GetString("ra_err_13"), RM.GetString("ra_err_11"), False)

                Return False
            End If

            xBlockSize = pRAOut.sizeX
            yBlockSize = pRAOut.sizeY

            ' Despite the name, xBlocks is the number of rows per block (128) and yBlocks is the
            ' index of the last block. With the integer division and the inclusive loop below, 300
            ' rows give yBlocks = 2 and blocks starting at rows 0, 128 and 256. When the row count
            ' is a multiple of 128, the last pass gets yBlockProc = 0.
            xBlocks = 128 'rows per block
            yBlocks = yBlockSize \ xBlocks

            'last row
            xLast = yBlockSize - 1
            'columns of data
            xBlockProc = xBlockSize

            'output raster
            ReDim pBandA(0)
            ReDim pBandB(0)
            ReDim pBandC(0)
            ReDim pBandD(0)
            ReDim pBandOut(0)

            'totalblocks
            totBlocksRead = 0

            'start from here
            For yBlock = 0 To yBlocks

                If Not (frmProg Is Nothing) Then
                    'new progress bar
                    If (yBlocks = 0) Then
                        curPerc = 50
                    Else
                        ' With a single block (yBlocks = 0) there is no meaningful fraction, so a
                        ' fixed 50 % is shown.
                        curPerc = CInt((totBlocksRead * 100) \ yBlocks)
                    End If

                    If (curPerc - resPerc) >= stepPerc Then

                        ' The displayed percentage is rounded down to a multiple of the step. With
                        ' a step of 5, a current value of 13 shows 10.
                        resPerc = (curPerc \ stepPerc) * stepPerc
                        frmProg.updateProgress(RM.GetString("rmp_calculate_raster"), resPerc.ToString + " %", resPerc)

                    End If
                End If

                'rows per block
                yBlockOff = yBlock * xBlocks
                yBlockProc = xBlocks

                ' This clips the last block to the rows that remain. For 300 rows the block at
                ' offset 256 gets (299 - 256) + 1 = 44 rows instead of 128.
                If ((yBlockOff + yBlockProc) > xLast) Then
                    yBlockProc = (xLast - yBlockOff) + 1
                End If

                ReDim pBandA(xBlockProc * yBlockProc - 1)
                bReadA = pRA.readBlock(0, yBlockOff, xBlockProc, yBlockProc, pBandA)


                'loop through all data
                ReDim pBandOut(xBlockProc * yBlockProc - 1)
                ' Every cell of pBandOut is assigned in the loop below, either dNDO or the result,
                ' so the values read here are all overwritten.
                bReadOut = pRAOut.readBlock(0, yBlockOff, xBlockProc, yBlockProc, pBandOut)

                If (bRstB = True) Then
                    ReDim pBandB(xBlockProc * yBlockProc - 1)
                    bReadB = pRB.readBlock(0, yBlockOff, xBlockProc, yBlockProc, pBandB)
                End If

                If (bRstC = True) Then
                    ReDim pBandC(xBlockProc * yBlockProc - 1)
                    bReadC = pRC.readBlock(0, yBlockOff, xBlockProc, yBlockProc, pBandC)
                End If

                If (bRstD = True) Then
                    ReDim pBandD(xBlockProc * yBlockProc - 1)
                    bReadD = pRD.readBlock(0, yBlockOff, xBlockProc, yBlockProc, pBandD)
                End If


                For j = 0 To yBlockProc - 1
                    For i = 0 To xBlockProc - 1
                        'define array position variable with help of for-loop
                        countD = j * xBlockSize + i

                        'get value at array position countD of raster
                        Dim tmpA As Single = pBandA(countD)
                        powVarA.Value = CType(tmpA, Double)

                        ' If any input cell holds its raster's no-data value, the output cell gets
                        ' dNDO and the expression is skipped. The first raster that matches ends
                        ' the checks for that cell.
                        If (tmpA = dNDA) Then
                            pBandOut(countD) = CType(dNDO, Single)
                            Continue For
                        End If

                        If (bRstB = True) Then
                            Dim tmpB As Single = pBandB(countD)

                            'translate nodata value
                            If (tmpB = dNDB) Then
                                pBandOut(countD) = CType(dNDO, Single)
                                Continue For
                            End If

                            powVarB.Value = CType(tmpB, Double)
                        End If

                        If (bRstC = True) Then
                            Dim tmpC As Single = pBandC(countD)

                            'translate nodata value
                            If (tmpC = dNDC) Then
                                pBandOut(countD) = CType(dNDO, Single)
                                Continue For
                            End If

                            powVarC.Value = CType(tmpC, Double)
                        End If

                        If (bRstD = True) Then
                            Dim tmpD As Single = pBandD(countD)

                            'translate nodata value
                            If (tmpD = dNDD) Then
                                pBandOut(countD) = CType(dNDO, Single)
                                Continue For
                            End If

                            powVarD.Value = CType(tmpD, Double)
                        End If

                        ' The parser reads the variables bound with DefineVar, so the .Value
                        ' assignments above are what feed the current cell into this evaluation.
                        dValue = MathFunctions.ETR_SolveMuparserExpression(pParser, CSng(dNDO), sErrorType, sFormat, sUnit, sMessage)
                        pBandOut(countD) = CType(dValue, Single)

                    Next i
                Next j

                'write data
                bError = pRAOut.writeBlock(0, yBlockOff, xBlockProc, yBlockProc, pBandOut)

                totBlocksRead = totBlocksRead + 1
            Next yBlock

            bPermutationFlag = AppConfig.ETR_ReadFlag(AppConfig.ETR_Permutation())

            If (bPermutationFlag = False) Then

                'calculate permutation relations
                bPermResult = RasterAlgorithms.ETR_Test(pRAOut)

            End If

            'save statistics of output raster
            If (bError = True) Then

                ' bError here holds only the result of the last writeBlock. Statistics are written
                ' only when that succeeded.
                bError = pRAOut.SaveStatistics()

            End If


            'everything went fine
            Return bError

        Catch ex As Exception
            'write error in logfile
            Call Utilities.ETR_WriteLogEntry(ex.Message + Utilities.ETR_GetStackTrace(), RM.GetString("ra_err_11"), False)

            ' The partly written output raster is closed before it is deleted.
            If (pRAOut Is Nothing) = False Then

                Call pRAOut.CloseDataset()
                Call pRAOut.deleteRaster()

            End If

            Return False

        End Try

    End Function
    ''' <summary>
    ''' Replaces no-data cells of pRaster in place, writing back into the same raster. With no
    ''' second raster, dValue is used everywhere. Otherwise B's valid values fill the gaps where the
    ''' rasters overlap.
    ''' </summary>
    Public Function ETR_ReplaceNoData(ByRef pRaster As clsRaster, ByRef pRasterB As clsRaster, ByVal dValue As Double, ByRef frmProg As frmRun) As Boolean
        ' replaces No data values with dValue in pRaster; if pRasterB is Nothing, dValue is used in entire raster, else cells from pRasterB with identical coordinates are used

        'IN
        'pRaster
        'pRasterB...second Raster
        'dValue

        'OUT
        'True/False


        'local variables
        Dim bError As Boolean 'boolean variable for error handling
        Dim stepPerc As Integer = 1 'percentage step
        Dim percOld As Integer
        Dim percRes As Integer = 0
        Dim percCur As Integer 'current percentage
        Dim singArray() As Single = New Single(0) {}
        Dim x As Integer       'counter
        Dim y As Integer       'counter
        Dim sizeX As Integer   'columns of raster
        Dim sizeY As Integer   'rows of raster
        Dim sizeXB As Integer  'columns of second raster
        Dim sizeYB As Integer  'rows of second raster
        Dim dNDValue As Double 'no data value
        Dim dCellsize As Double  'cell size of output raster
        Dim dCellB As Double 'cellsize of second raster
        Dim eINT As OSGeo.GDAL.DataType 'Datatype of second raster
        Dim singArrayB() As Single
        Dim xOff As Integer       'start raster x direction
        Dim yOff As Integer       'start raster y direction
        Dim cellCount As Long     'number of data values in array
        Dim exDataA As clsExtent  'extent of first raster
        Dim exDataB As clsExtent  'extent of second raster
        Dim sName As String       'name of (new) output raster
        Dim sPath As String
        Dim sFile As String
        Dim pRasterb2 As clsRaster
        Dim sProjB As String 'projection of second raster
        Dim dNDB As Double  'no data value of second raster
        Dim exMerged As clsExtent 'merged raster extent

        Try

            'progess form
            If Not (frmProg Is Nothing) Then
                'display progress form
                Call Utilities.ETR_SmartPercentage(100, percOld, stepPerc)
                frmProg.initStep(RM.GetString("rmp_repl_nodata"), RM.GetString("rmp_processed_pixels"), 0, percOld, stepPerc)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()

            End If

            'get input raster data for extent A
            sizeX = pRaster.sizeX
            sizeY = pRaster.sizeY
            dNDValue = CType(pRaster.bandList.Item(0).noDataValue, Single)
            dCellsize = pRaster.cellSize

            If (pRasterB Is Nothing) Then
                'Raster B is not commited; replace nodata with dValue
                bError = RasterUtilities.ETR_RedimSingle(singArray, sizeX, sizeY)

                If (bError = True) Then
                    'whole raster at once
                    bError = pRaster.readBlock(0, 0, sizeX, sizeY, singArray)

                    If (bError = True) Then
                        cellCount = 0

                        For x = 0 To singArray.Length - 1

                            If Not (frmProg Is Nothing) Then
                                'new progress bar
                                percCur = CInt((cellCount * 100) \ singArray.Length)

                                If (percCur - percRes) >= stepPerc Then

                                    percRes = (percCur \ stepPerc) * stepPerc
                                    frmProg.updateProgress("", percRes.ToString + " %", percRes)

                                End If

                            End If

                            ' The replacement is stored as Single because the buffer is Single.
                            If singArray(x) = dNDValue Then singArray(x) = CType(dValue, Single)

                            cellCount = cellCount + 1
                        Next x

                        bError = pRaster.writeBlock(0, 0, sizeX, sizeY, singArray)
                    End If

                    If (bError = False) Then Return False

                Else
                    ' loading data per row

                    'read line of data
                    bError = RasterUtilities.ETR_RedimSingle(singArray, sizeX, 1)

                    If (bError = True) Then
                        cellCount = 0

                        For y = 0 To sizeY - 1

                            If Not (frmProg Is Nothing) Then
                                'new progress bar
                                percCur = CInt((cellCount * 100) \ sizeY)

                                If (percCur - percRes) >= stepPerc Then

                                    percRes = (percCur \ stepPerc) * stepPerc
                                    frmProg.updateProgress("", percRes.ToString + " %", percRes)

                                End If

                            End If

                            bError = pRaster.readBlock(0, y, sizeX, 1, singArray)

                            If (bError = True) Then

                                'replace values in row
                                For x = 0 To singArray.Length - 1

                                    If singArray(x) = dNDValue Then singArray(x) = CType(dValue, Single)

                                Next x

                                bError = pRaster.writeBlock(0, y, sizeX, 1, singArray)
                                If (bError = False) Then Return False

                            Else

                                ' Rows processed before a failed read stay written. The raster is
                                ' then left partly replaced.
                                Return bError

                            End If

                            cellCount = cellCount + 1
                        Next y

                    End If

                End If

            Else
                'Raster B is commited; replace nodata with Cells of same coordinates/extent in raster B

                'check if cellsize and extent are identical
                dCellB = pRasterB.cellSize
                exDataA = pRaster.getExtent
                exDataB = pRasterB.getExtent
                eINT = pRasterB.bandList.Item(0).dataType
                sProjB = pRasterB.dataProj

                dNDB = CType(pRasterB.bandList.Item(0).noDataValue, Single)

                'values are equal: cells with identical geolocation can be directly replaced
                If (dCellB <> dCellsize) Or (exDataB.isEqual(exDataA) = False) Then
                    'Cellsize and Extent are different: Resampling needed

                    sPath = Utilities.ETR_GetTempDirectory()
                    sName = RasterUtilities.ETR_GetTempRasterName("ReplaceNoData", "")
                    sFile = sPath + "\" + sName

                    exMerged = exDataA.intersect(exDataB)
                    pRasterb2 = New clsRaster

                    bError = pRasterb2.createRaster(sFile, 1, exMerged, dCellsize, eINT, sProjB, dNDB)

                    'resample
                    bError = RasterResampler.ETR_ResampleRaster(pRasterB, pRasterb2, "NearestNeighbour", frmProg)

                    If (bError = False) Then

                        Call Utilities.ETR_WriteLogEntry(RM.GetString("rmp_merge_process"), RM.GetString("ra_err_12"), False)
                        Return False

                    End If

                Else
                    ' No copy is made; B itself is read directly.
                    pRasterb2 = pRasterB
                End If

                sizeXB = pRasterb2.sizeX
                sizeYB = pRasterb2.sizeY

                ' Offsets of the B grid inside A, counted in whole cells from A's top-left corner.
                ' Example: A xMin 1000, B xMin 1250, cell 50 gives xOff 5. A yMax 5000, B yMax
                ' 4900 gives yOff 2.
                xOff = CInt(Math.Floor((pRasterb2.xMin - pRaster.xMin) / dCellsize))
                yOff = CInt(Math.Floor((pRaster.yMax - pRasterb2.yMax) / dCellsize))

                ReDim singArrayB(0)

                'redim arrays
                bError = RasterUtilities.ETR_RedimSingle(singArray, sizeXB, 1)
                bError = RasterUtilities.ETR_RedimSingle(singArrayB, sizeXB, 1)

                cellCount = 0

                For y = 0 To sizeYB - 1

                    If Not (frmProg Is Nothing) Then
                        'new progress bar

                        percCur = CInt((cellCount * 100) \ sizeYB)

                        If (percCur - percRes) >= stepPerc Then

                            percRes = (percCur \ stepPerc) * stepPerc
                            frmProg.updateProgress(RM.GetString("rmp_calculate_raster"), percRes.ToString + " %", percRes)

                        End If
                    End If


                    bError = pRaster.readBlock(xOff, y + yOff, sizeXB, 1, singArray)
                    If (bError = True) Then bError = pRasterb2.readBlock(0, y, sizeXB, 1, singArrayB)

                    If (bError = True) Then

                        'replace values in row
                        For x = 0 To singArray.Length - 1

                            ' Only cells that are no-data in A are changed. Where B is also
                            ' no-data, A keeps its no-data value.
                            If (singArray(x) <> dNDValue) Then Continue For

                            If singArrayB(x) <> dNDB Then singArray(x) = singArrayB(x)

                        Next x

                        bError = pRaster.writeBlock(xOff, y + yOff, sizeXB, 1, singArray)
                    Else

                        Return bError

                    End If

                    cellCount = cellCount + 1

                Next y
            End If

            Return True
        Catch ex As Exception

            Call Utilities.ETR_WriteLogEntry(ex.Message + Utilities.ETR_GetStackTrace(), RM.GetString("ra_err_12"), False)

            Return False

        End Try
    End Function
    Public Function ETR_GetDecimalSign() As String
        'Returns current decimal sign 

        Dim currentCulture As Globalization.CultureInfo
        currentCulture = Globalization.CultureInfo.CurrentCulture

        Dim sLanguage As String = currentCulture.DisplayName
        Dim sDecimalSeparator As String = currentCulture.NumberFormat.NumberDecimalSeparator
        ' Only the first character of the culture's separator is used, e.g. "," for German or "."
        ' for US English.
        Dim cPoint As Char = sDecimalSeparator.Chars(0)
        Return CType(cPoint, String)

    End Function

End Module
End Namespace
