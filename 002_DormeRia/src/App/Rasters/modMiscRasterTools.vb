Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Windows.Forms
Imports DormeRia

Namespace App.Rasters
Module RasterResampler

    '
    Public Function ETR_ResampleRaster(ByRef inRaster As clsRaster, ByRef outRaster As clsRaster, ByVal resampleMethod As String, ByRef frmProg As frmRun) As Boolean

        Dim blockAvail As Boolean
        Dim numDone As Long
        '
        'dimension our image arrays
        Dim outGridArray(0) As Single
        Dim inGridArray(0) As Single
        Dim outPos As Integer, inPos As Integer
        Dim inColNum As Integer, inRowNum As Integer
        Dim block_size As Integer = 1
        '
        Dim progressTotalBlocks As Integer
        Dim propTotalDone As Integer        'proportion of blocks analyzed
        Dim lastProgressUpdate As Integer   'last proportion of blocks analyzed
        Dim progStepUpdate As Integer
        Dim outColNum As Integer
        Dim outRowNum As Integer
        Dim colResize As Double
        Dim inColStart As Double, inColPos As Double, inRowPos As Double
        '
        Dim outExt As clsExtent, inExt As clsExtent, resampleExt As clsExtent
        Dim outStartCol As Integer, outEndCol As Integer, outStartRow As Integer, outEndRow As Integer, outBlockWidth As Integer, outBlockHeight As Integer
        Dim outStartX As Double, outEndX As Double, outStartY As Double, outEndY As Double
        Dim blockHeight As Integer
        Dim blockCounter As Integer
        Dim outBlockStartCol As Integer, outBlockStartRow As Integer
        Dim inStartCol As Integer, inStartRow As Integer
        Dim inBlockWidth As Integer, inBlockHeight As Integer
        '
        Try
            '
            'initialize progress bar
            If Not frmProg Is Nothing Then
                Call ETR_Raster_SetProgressParams(100, progressTotalBlocks, block_size)
                frmProg.initStep("Resampling Grid", "Resampling Grid...", 0, progressTotalBlocks, block_size)
                frmProg.Show()
                Application.DoEvents()
            End If
            '
            'first, figure out if intersectBlock exists within both grids
            '
            inExt = inRaster.getExtent
            outExt = outRaster.getExtent
            resampleExt = outExt.intersect(inExt)
            ' Grids with no overlap return False before any block is read or written.
            If resampleExt Is Nothing Then
                Return False
            End If
            '
            'figure out start and end blocks for new (output) grid
            '
            outStartCol = CInt(Math.Floor((resampleExt.xMin - outRaster.xMin) / outRaster.cellSize))
            ' Only output cells whose centres fall inside the overlap are written. With xMin 0 and
            ' cell 10, an overlap starting at 16 gives column 1 (centre 15 < 16), so the start
            ' moves to column 2.
            outStartX = outRaster.xMin + (outStartCol * outRaster.cellSize) + (0.5 * outRaster.cellSize)
            If outStartX < resampleExt.xMin Then
                outStartCol = outStartCol + 1
            End If
            '
            outEndCol = CInt(Math.Floor((resampleExt.xMax - outRaster.xMin) / outRaster.cellSize))
            outEndX = outRaster.xMin + (outEndCol * outRaster.cellSize) + (0.5 * outRaster.cellSize)
            If outEndX > resampleExt.xMax Then
                outEndCol = outEndCol - 1
            End If
            '
            outStartRow = CInt(Math.Floor((outRaster.yMax - resampleExt.yMax) / outRaster.cellSize))
            outEndY = outRaster.yMax - (outStartRow * outRaster.cellSize) - (0.5 * outRaster.cellSize)
            If outEndY > resampleExt.yMax Then
                outStartRow = outStartRow + 1
            End If
            '
            outEndRow = CInt(Math.Floor((outRaster.yMax - resampleExt.yMin) / outRaster.cellSize))
            outStartY = outRaster.yMax - (outEndRow * outRaster.cellSize) - (0.5 * outRaster.cellSize)
            If outStartY < resampleExt.yMin Then
                outEndRow = outEndRow - 1
            End If
            '
            outBlockWidth = outEndCol - outStartCol + 1
            outBlockHeight = outEndRow - outStartRow + 1
            ' An overlap that holds no output cell centre leaves nothing to resample.
            If (outBlockWidth < 1) Or (outBlockHeight < 1) Then
                Return False
            End If
            '
            '   limit each block to 4194304 cells to ensure no
            '   allocation errors for large grids
            blockHeight = BufferLimit \ outBlockWidth
            '   calculate the number of blocks to iterate through
            blockCounter = outBlockHeight \ blockHeight
            numDone = 0
            '
            '
            For outBlockCounter As Integer = 0 To blockCounter
                If Not frmProg Is Nothing Then
                    ' With a single block there is no ratio to compute, so the bar shows 50%.
                    If blockCounter = 0 Then
                        propTotalDone = 50
                    Else
                        ' For example, 3 of 4 blocks done gives 75.
                        propTotalDone = CInt((numDone * 100 \ blockCounter))
                    End If
                    progStepUpdate = propTotalDone - lastProgressUpdate
                    If progStepUpdate >= block_size Then 'update the progress bar
                        ' Progress is rounded down to a multiple of block_size. For example, 37
                        ' with a step of 5 shows 35.
                        lastProgressUpdate = CInt(propTotalDone \ block_size) * block_size
                        frmProg.updateProgress("", lastProgressUpdate.ToString & "%", lastProgressUpdate)
                    End If
                End If
                outBlockStartCol = outStartCol
                outBlockWidth = outEndCol - outStartCol + 1
                outBlockStartRow = outStartRow + outBlockCounter * blockHeight
                outBlockHeight = blockHeight
                If outBlockStartRow + outBlockHeight > outEndRow Then
                    outBlockHeight = outEndRow - outBlockStartRow + 1
                End If
                '
                '
                'calculate outBlock coordinates...
                outStartX = outRaster.xMin + outStartCol * outRaster.cellSize + 0.5 * outRaster.cellSize
                outEndY = outRaster.yMax - (outBlockStartRow * outRaster.cellSize) - (0.5 * outRaster.cellSize)
                '
                outEndX = outRaster.xMin + outEndCol * outRaster.cellSize + 0.5 * outRaster.cellSize
                outStartY = outRaster.yMax - (outBlockStartRow + outBlockHeight) * outRaster.cellSize + (0.5 * outRaster.cellSize)
                '
                '   calculate corresponding inRastreBlock coordinates...
                inStartCol = CInt(Math.Floor((outStartX - inRaster.xMin) / inRaster.cellSize))
                inStartRow = CInt(Math.Floor((inRaster.yMax - outEndY) / inRaster.cellSize))
                inBlockWidth = CInt(Math.Floor((outEndX - inRaster.xMin) / inRaster.cellSize)) - inStartCol + 1
                inBlockHeight = CInt(Math.Floor((inRaster.yMax - outStartY) / inRaster.cellSize)) - inStartRow + 1
                '
                '   resize block arrays for each grid as necessary
                ReDim outGridArray(outBlockWidth * outBlockHeight - 1)
                ReDim inGridArray(inBlockWidth * inBlockHeight - 1)
                'read output data to outGridArray
                blockAvail = outRaster.readBlock(outBlockStartCol, outBlockStartRow, outBlockWidth, outBlockHeight, outGridArray)
                '
                blockAvail = inRaster.readBlock(inStartCol, inStartRow, inBlockWidth, inBlockHeight, inGridArray)
                If Not blockAvail Then
                    Exit For
                End If
                '
                '   get the cell size ratio and the starting position within the input block
                colResize = outRaster.cellSize / inRaster.cellSize
                ' This is the fractional input column of the first output cell centre, relative to
                ' the block just read. For example, outStartX 15, input xMin 0, cell 10 and
                ' inStartCol 1 give 0.5.
                inColStart = (outStartX - inRaster.xMin) / inRaster.cellSize - inStartCol
                inRowPos = (inRaster.yMax - outEndY) / inRaster.cellSize - inStartRow
                '
                For outRowNum = 0 To outBlockHeight - 1
                    ' Each output cell takes the input cell that contains its centre. No
                    ' interpolation is done.
                    inRowNum = CInt(Math.Floor(inRowPos))
                    inColPos = inColStart
                    For outColNum = 0 To outBlockWidth - 1
                        inColNum = CInt(Math.Floor(inColPos))
                        ' Both blocks are row-major, with rows running from the top. Each block's
                        ' own width is its stride.
                        inPos = inRowNum * inBlockWidth + inColNum
                        outPos = outRowNum * outBlockWidth + outColNum
                        outGridArray(outPos) = inGridArray(inPos)
                        inColPos = inColPos + colResize
                    Next
                    inRowPos = inRowPos + colResize
                Next
                blockAvail = outRaster.writeBlock(outBlockStartCol, outBlockStartRow, outBlockWidth, outBlockHeight, outGridArray)
                ' A failed write stops the remaining blocks. The function then returns False
                ' through blockAvail.
                If Not blockAvail Then
                    Exit For
                End If
                numDone = numDone + 1
            Next
            'update the statistics of the output grid
            outRaster.UpdateStatistics()
            'return successful
            ETR_ResampleRaster = blockAvail
        Catch e As Exception
            ' Any exception during reading, writing or allocation ends the resample as a failure.
            ETR_ResampleRaster = False
        End Try
    End Function

End Module

Module RasterUtilities

    ''' <summary>
    ''' An output type that is an extension (".img") gives a name with that extension, any other
    ''' type (the default "ASCII Grid" included) a ".grd" name. An empty type returns "".
    ''' </summary>
    Public Function ETR_GetTempRasterName(Optional ByVal sOutputType As String = "ASCII Grid", Optional ByVal sReserved As String = "") As String
        'returns a non-existing raster filename in active working dir or db
        '   sReserved if something else should be protected

        Dim qRast As Boolean
        Dim inSuffix As Long
        Dim pPath As String, pName As String, queryName As String
        Dim searchPath As String = ""

        Try
            Dim sExt As String = If(Left(sOutputType, 1) = ".", sOutputType, ".grd")
            If sOutputType <> String.Empty Then
                'get path to active project directory
                pPath = Utilities.ETR_GetProjectDir()
                pName = "~rst_"
                qRast = True
                inSuffix = 0
                'append the suffix to the name...
                queryName = pName & CStr(inSuffix) & sExt
                '
                'loop through grids until we find one that doesn't exist...
                Do While qRast
                    ' The suffix is raised before the first test, so the first candidate is
                    ' "~rst_1.grd". The loop has no upper bound and ends only on a name that is
                    ' free.
                    inSuffix = inSuffix + 1
                    queryName = pName & CStr(inSuffix) & sExt
                    searchPath = pPath & "\" & queryName
                    ' This compares only the file name, without case, so a name the caller has
                    ' claimed but not yet written is skipped too.
                    If UCase(queryName) = UCase(sReserved) Then
                        qRast = True
                    Else
                        ' The result is the bare file name. The project directory is used only for
                        ' the existence test.
                        qRast = ETR_DoesRasterExist(searchPath, "ASCII Grid") OrElse System.IO.File.Exists(searchPath)
                    End If
                Loop
                '
                ETR_GetTempRasterName = queryName
            Else
                ETR_GetTempRasterName = ""
            End If

        Catch e As Exception
            Dim sMessage As String, sProcName As String, bShowUser As Boolean
            sMessage = "Could not create a temporary raster name"
            sProcName = "ETR_GetTempRasterName"
            bShowUser = False
            ETR_WriteLogEntry(sMessage, sProcName, bShowUser)
            ' Failures are logged without showing the user, and "" is returned.
            Return ""
        End Try
        '
    End Function

    ''' <summary>
    ''' Any one companion file counts as the raster existing, so a leftover .hdr or .prj alone makes
    ''' a name taken.
    ''' </summary>
    Public Function ETR_DoesRasterExist(ByVal pPath As String, ByVal sOutputType As String) As Boolean
        'returns true/false if a raster file or grid directory exists at the location specified

        Dim searchName As String

        Try
            If sOutputType = "ASCII Grid" Then
                'remove the extension from the current string
                If InStr(1, pPath, ".grd") > 0 Then
                    searchName = Left(pPath, InStr(1, pPath, ".grd") - 1)
                Else
                    searchName = pPath
                End If
                'now search for the raster files that constitute an ascii grid
                If (My.Computer.FileSystem.FileExists(searchName & ".grd")) Or _
                    (My.Computer.FileSystem.FileExists(searchName & ".hdr")) Or _
                    (My.Computer.FileSystem.FileExists(searchName & ".asc")) Or _
                    (My.Computer.FileSystem.FileExists(searchName & ".prj")) Then
                    'we assume that if these are present, the grid exists
                    ETR_DoesRasterExist = True
                Else
                    ETR_DoesRasterExist = False
                End If
            ElseIf (sOutputType = "EsriBIL") Then
                If InStr(1, pPath, ".bil") > 0 Then
                    searchName = Left(pPath, InStr(1, pPath, ".bil") - 1)
                Else
                    searchName = pPath
                End If
                'now search for the raster files that constitute a BIL grid
                If (My.Computer.FileSystem.FileExists(searchName & ".bil")) Or _
                    (My.Computer.FileSystem.FileExists(searchName & ".hdr")) Or _
                    (My.Computer.FileSystem.FileExists(searchName & ".not")) Or _
                    (My.Computer.FileSystem.FileExists(searchName & ".prj")) Then
                    ETR_DoesRasterExist = True
                Else
                    ETR_DoesRasterExist = False
                End If

            ElseIf (sOutputType = "NetCDF") Then
                ' NetCDF is tested as a directory, not as a file.
                If (My.Computer.FileSystem.DirectoryExists(pPath)) Then
                    ETR_DoesRasterExist = True
                Else
                    ETR_DoesRasterExist = False
                End If
            Else
                'assume exists
                ETR_DoesRasterExist = True
            End If
        Catch
            ETR_WriteLogEntry(Err.Description & Utilities.GetErrorDetails(), "ETR_DoesRASTERExist", False)
            ' Errors and unknown types report True, so a caller searching for a free name treats
            ' the name as taken.
            ETR_DoesRasterExist = True
        End Try

    End Function

    ''' <summary>
    ''' Offsets cover one octant only: dx 1 to num and dy 0 to dx, without the origin. num = 2 gives
    ''' (1,0) 1, (1,1) 1.414, (2,0) 2, (2,1) 2.236 and (2,2) 2.828. The list holds num*(num+3)/2
    ''' entries, and num below 1 gives an empty list.
    ''' </summary>
    Public Function ETR_Distance(ByVal num As Integer) As List(Of clsDist)
        'builds a sorted list of grid increments as delta cell x and delta cell y,
        'and the distance between cell centers
        Dim dist As Double
        Dim distList As New List(Of clsDist)
        Dim distCompare As DistanceComparer

        Try
            For i As Integer = 1 To num
                For j As Integer = 0 To i
                    dist = Math.Sqrt(i * i + j * j)
                    distList.Add(New clsDist(i, j, dist))
                Next
            Next
            distCompare = New DistanceComparer
            ' The order comes from DistanceComparer.
            distList.Sort(distCompare)
            Return distList

        Catch e As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This adds dx rings startValue+1 through startValue+addValue to the existing list and
    ''' re-sorts all of it. startValue must equal the largest dx already present, or offsets are
    ''' repeated or skipped.
    ''' </summary>
    Public Function ETR_DistanceAdd(ByRef distList As List(Of clsDist), ByVal startValue As Integer, ByVal addValue As Integer) As Boolean
        'builds a sorted list of grid increments as delta cell x and delta cell y,
        'and the distance between cell centers
        Dim dist As Double
        Dim distCompare As DistanceComparer

        Try
            For i As Integer = startValue + 1 To startValue + addValue
                For j As Integer = 0 To i
                    dist = Math.Sqrt(i * i + j * j)
                    distList.Add(New clsDist(i, j, dist))
                Next
            Next
            distCompare = New DistanceComparer
            distList.Sort(distCompare)
            Return True

        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ReDim without Preserve discards the old contents and zero-fills the new array. A zero i or j
    ''' gives an empty array, and an overflowing i * j returns False.
    ''' </summary>
    Public Function ETR_RedimSingle(ByRef gridArray() As Single, ByVal i As Integer, ByVal j As Integer) As Boolean
        '
        'handy function to redimension gridArrays. should set values to single
        '
        Dim alen As Integer
        '
        Try
            alen = i * j - 1
            ReDim gridArray(alen)
            Return True
        Catch e As Exception
            Return False
        End Try

    End Function

    Public Function ETR_RedimShort(ByRef gridArray() As Short, ByVal i As Integer, ByVal j As Integer) As Boolean
        Dim alen As Integer
        '
        Try
            alen = i * j - 1

            ReDim gridArray(alen)

            Return True

        Catch e As Exception
            Return False
        End Try
    End Function

    Public Function ETR_RedimInteger(ByRef gridArray() As Integer, ByVal i As Integer, ByVal j As Integer) As Boolean
        Dim alen As Integer
        '
        Try
            alen = i * j - 1

            ReDim gridArray(alen)

            Return True

        Catch e As Exception
            Return False
        End Try
    End Function

    Public Function ETR_RedimByte(ByRef gridArray() As Byte, ByVal i As Integer, ByVal j As Integer) As Boolean
        Dim alen As Integer
        '
        Try
            alen = i * j - 1

            ReDim gridArray(alen)

            Return True

        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An array that is Nothing throws here and returns False.
    ''' </summary>
    Public Function ETR_InitSingle(ByRef gridArray() As Single, ByVal initValue As Single) As Boolean

        Dim igo As Integer, alen As Integer
        '
        Try
            '   get the length of the gridArray
            alen = gridArray.Length - 1

            For igo = 0 To alen
                gridArray(igo) = initValue
            Next
            Return True

        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An even iWidth rounds down, so 4 and 5 both give radius 2. "square" yields (2r+1)^2 offsets
    ''' including the origin: 25 for r = 2. "circle" keeps offsets with dx^2 + dy^2 &lt;= r^2: 13
    ''' for r = 2. The type is matched without case, and any other type returns an empty list.
    ''' </summary>
    Public Function ETR_GetKernel(ByVal iWidth As Integer, ByVal sKernelType As String) As List(Of clsXY)
        '
        'iWidth is int(diameter / (2 * cellradius))
        '
        'return a list of all the OFFSETS (not locations) where a cell center
        'is within the radius of the origin

        Dim radSq As Integer
        Dim kernel As New List(Of clsXY)
        Dim distSq As Integer
        Dim iRad As Integer
        '
        Try
            iRad = iWidth \ 2

            'see if this is a square or circular kernel
            Select Case LCase(sKernelType)
                Case "square"
                    For irow As Integer = -iRad To iRad
                        For icol As Integer = -iRad To iRad
                            kernel.Add(New clsXY(icol, irow))
                        Next
                    Next
                Case "circle"
                    radSq = iRad * iRad
                    For irow As Integer = -iRad To iRad
                        For icol As Integer = -iRad To iRad
                            distSq = icol * icol + irow * irow
                            If distSq <= radSq Then
                                kernel.Add(New clsXY(icol, irow))
                            End If
                        Next
                    Next
            End Select
            Return kernel

        Catch e As Exception
            Return Nothing
        End Try
    End Function

    '
    Public Function ETR_AngleRadDeg(ByVal dTop As Double, ByVal dBot As Double) As Double
        'convert two component vector to angle from north according to geographic coords
        'start at north (+y) going east
        'angle in degrees is always positive
        'return -1 if we encounter problems

        Dim pi As Double, dResult As Double

        'just cover all cases up front
        pi = 4 * Math.Atan(1)
        Try
            ' Exit Try jumps straight to the final Return with the value set here.
            If dTop = 0 And dBot = 1 Then
                dResult = 180
                Exit Try
            End If
            If dTop = 1 And dBot = 0 Then
                dResult = 90
                Exit Try
            End If
            If dTop = 0 And dBot = -1 Then
                dResult = 0
                Exit Try
            End If
            If dTop = -1 And dBot = 0 Then
                dResult = 270
                Exit Try
            End If
            ' A zero vector has no direction and returns the -1 marker.
            If dTop = 0 And dBot = 0 Then
                dResult = -1
                Exit Try
            End If
            'else for everything else...
            Select Case dBot
                Case Is <> 0
                    dResult = Math.Atan(-1 * dTop / dBot)
                    dResult = dResult * 180 / pi
                    'adjust this result based on top/bottom relationship...
                    If dBot > 0 Then
                        dResult = 180 + dResult
                    ElseIf dTop < 0 Then
                        dResult = 360 + dResult
                    End If
                    'Do nothing if between 0 and 180...
                Case 0
                    'adjust based on particular use cases...
                    Select Case dTop
                        Case Is > 0
                            dResult = 90
                        Case Is < 0
                            dResult = 270
                        Case Else
                            'should never be here
                            dResult = -1
                    End Select
            End Select

        Catch e As Exception
            Dim sProcName As String, bShowUser As Boolean
            sProcName = "ETR_AngleRadDeg"
            bShowUser = False
            ETR_WriteLogEntry(e.Message & Utilities.GetErrorDetails(), sProcName, bShowUser)
            Return (0)
        End Try
        Return dResult

    End Function

End Module
End Namespace
