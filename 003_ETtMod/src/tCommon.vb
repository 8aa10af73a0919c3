Option Strict Off
Option Explicit On
Imports System.IO

''' <summary>
''' Each public routine returns whatever the last clsTin or clsTopology step it reached returned, or
''' 1000098 when an exception is caught. A negative value from a build step is what lets the next
''' step run.
''' </summary>
Public Module tCommon

#Region "Declarations..."

    'PURPOSE: Define constants for application versioning
    Public Const cETGW_Version As String = "10.1"
    Public Const cETS_Version As String = "4.0"
    Public Const cET_ArcGISversion As String = "9.2"
    Public Const cET_Build As String = "15 Sept 2011"

    ''' <summary>
    ''' Both delegates stay Nothing until defLog is called with one of its two recognised names.
    ''' Every routine below logs through ET_WriteLogEntry from its Catch block, so defLog must run
    ''' first.
    ''' </summary>
    Public ET_WriteLogEntry As logDel
    ''' <summary>
    ''' The ByRef signature matches both ETGW_WriteLogEntry and ETS_WriteLogEntry, so either can be
    ''' bound to ET_WriteLogEntry.
    ''' </summary>
    Public Delegate Function logDel(ByRef sMessage As String, ByRef sFunction As String, ByRef bDate As Boolean) As Boolean
    Public ET_GetVerString As verDel
    Public Delegate Function verDel() As String
    ''' <summary>
    ''' Set only by defLog. Read only where the progress form is set up in tiCreatePolygonZTin and
    ''' tiESRITin2PolygonZTin.
    ''' </summary>
    Private sAppMode As String

#End Region

    'PURPOSE: Set the ET DLL in ET GeoWizards or ET solutions mode.
    Public Sub defLog(ByVal s As String)
        Try
            If s = "ETGeoWizards" Then
                ET_WriteLogEntry = AddressOf ETGW_WriteLogEntry
                ET_GetVerString = AddressOf ETGW_GetVerString
                sAppMode = s
            ElseIf s = "ETSolutions" Then
                ET_WriteLogEntry = AddressOf ETS_WriteLogEntry
                ET_GetVerString = AddressOf ETS_GetVerString
                sAppMode = s
            End If
        Catch Ex As Exception
        End Try
    End Sub

    'PURPOSE: Retrieve the details of the specified window (generally, containing control hwnd).
    Private Sub iGetCenter(ByVal hwnd As Integer, ByRef myx As Integer, ByRef myy As Integer)
        Dim mycx As Integer
        Dim mycy As Integer
        Dim mywnd As RECT
        Dim res As Integer
        Dim myhwnd As Integer

        mywnd = New RECT

        myhwnd = hwnd
        Select Case myhwnd
            ' A handle of 0 means there is no calling window, so the desktop rectangle is used
            ' instead.
            Case 0
                myhwnd = GetDesktopWindow
            Case Else
        End Select

        res = GetWindowRect(myhwnd, mywnd)
        ' Integer division truncates. A rectangle from 0 to 1919 gives a centre of 959.
        mycx = (mywnd.Left + mywnd.Right) \ 2
        mycy = (mywnd.Top + mywnd.Bottom) \ 2
        ' The progress form's top-left is the window centre minus fixed offsets. Example: a window
        ' from 0,0 to 1920,1080 has its centre at 960,540, which puts the form at 807,429.
        myx = mycx - 153
        myy = mycy - 111
    End Sub

    'PURPOSE: Create an ESRI TIN (bin format) using control points only.
    Public Function tiCreateESRITin(ByVal binFileName As String, ByVal sOutFName As String, _
                    ByVal dFuzzy As Double, ByVal breakType As String, ByVal bP As Boolean, ByVal hW As Integer) As Integer

        Dim thisTin As clsTin
        Dim numb As Integer
        Dim pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing

        ' With bP False, theForm stays Nothing and is passed that way to every clsTin call. It is
        ' closed only when bP is True.
        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            thisTin = New clsTin
            ' vbNullString and an empty string compare equal in VB, so either one builds from
            ' points alone. Any other text is passed to createTinLines as the break type.
            If breakType = vbNullString Then
                numb = thisTin.createNPoints(binFileName, dFuzzy, theForm)
            Else
                numb = thisTin.createTinLines(binFileName, dFuzzy, "", breakType, theForm)
            End If
            'PURPOSE: If (createNPoints or createTinLines) is successful...
            If numb < 0 Then
                ' Runs on any negative build result. Zero or a positive value is returned
                ' unchanged and nothing is written.
                numb = thisTin.writeTin(sOutFName, theForm) 'export to ESRI tin format
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            ' releaseTIN runs whether or not the build succeeded, and its result is not used.
            pb = thisTin.releaseTIN
            GC.Collect()
            tiCreateESRITin = numb
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiCreateESRITin = 1000098
        End Try
    End Function

    'PURPOSE: Create a TIN (in bin format) that is Native and will conform to planar topology...
    '         so may be used subsequently to create ESRI TIN in ET Solutions; or TRI format ET GeoWizards.
    Public Function tiCreatePolygonZTin(ByVal binFileName As String, ByVal outBinName As String, _
                    ByVal dFuzzy As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim thisTin As clsTin
        Dim numb As Integer
        Dim pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                If sAppMode = "ETGeoWizards" Then
                    theForm.titleText = ""
                ElseIf sAppMode = "ETSolutions" Then
                    theForm.titleText = ""
                End If
            End If
            thisTin = New clsTin
            ' if E_GW or E_S then the input is a CLEAN c-lines binARCS only.
            numb = thisTin.createNPoints(binFileName, dFuzzy, theForm)
            'PURPOSE: If (createNPoints) is successful...
            If numb = -1 Then
                ' Only exactly -1 goes on to wTriangles here. Any other negative value is returned
                ' as it is.
                numb = thisTin.wTriangles(outBinName, theForm)
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            GC.Collect()
            tiCreatePolygonZTin = numb
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiCreatePolygonZTin = 1000098
        End Try
    End Function

    'PURPOSE: 1. If (readESRITin and wNoDataPolygons) successful returns number of polygons generated.
    '        2. Generate a triangle or hull coverage in the form of NO_DATA polygons...
    '      from an ESRI Tin. Result may demonstrate gaps where there are NO_DATA areas.
    'PARAMETERS: sInTinFullName ESRI TIN name; triFileName NO_DATA tris file name. 
    Public Function tiESRITin2PolygonZTin(ByVal sInTinFullName As String, ByVal triFileName As String, _
                    ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim bl As Boolean
        Dim pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing
        Dim numb As Integer
        Dim thisTin As clsTin

        Try
            If bP Then
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                If sAppMode = "ETGeoWizards" Then
                    theForm.titleText = ""
                ElseIf sAppMode = "ETSolutions" Then
                    theForm.titleText = ""
                End If
            End If
            thisTin = New clsTin
            bl = thisTin.readTin(sInTinFullName, theForm)
            'PURPOSE: Reads the ESRI TIN created previously. If success...
            If bl Then
                numb = thisTin.wTriangles(triFileName, theForm)
            Else
                If bP Then theForm.Close() : theForm.Dispose()
                pb = thisTin.releaseTIN
                ' A failed read returns 1000098 straight away through errexit. Everything from
                ' here to the end of the Try is skipped.
                tiESRITin2PolygonZTin = 1000098
                GoTo errexit
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            GC.Collect()
            tiESRITin2PolygonZTin = numb
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiESRITin2PolygonZTin = 1000098
        End Try
errexit:
    End Function

    'PURPOSE: Create an ESRI TIN (bin format) using both control and (existing NO_DATA) check points.
    Public Function tiPolygonZTin2ESRITin(ByVal binFileName As String, ByVal sOutTinName As String, _
                    ByVal dFuzzy As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim thisTin As clsTin
        Dim numb As Integer
        Dim pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            thisTin = New clsTin
            ' if E_GW or E_S then the input is any c-lines binARCS NO_DATA or NOT.
            numb = thisTin.createNPoints(binFileName, dFuzzy, theForm)
            ' Any negative result from createNPoints goes on to writeTin. Other values are
            ' returned without writing.
            If numb < 0 Then
                'PURPOSE: If (createNPoints) is successful...
                numb = thisTin.writeTin(sOutTinName, theForm)
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            tiPolygonZTin2ESRITin = numb
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiPolygonZTin2ESRITin = 1000098
        End Try
    End Function

    'PURPOSE: Create a "concave" around input points within a specified tolerance.
    'PARAMETER: dDist the minimum distance between points on the hull to the concave hull.
    Public Function tiCreateConcaveHull(ByVal binFileName As String, ByVal outBinName As String, _
                    ByVal dFuzzy As Double, ByVal dDist As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim thisTin As clsTin
        Dim numb As Integer
        Dim pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            thisTin = New clsTin
            numb = thisTin.createNPoints(binFileName, dFuzzy, theForm)
            'PURPOSE: If (createNPoints) is successful...
            If numb = -1 Then
                ' Only -1 from createNPoints leads to the hull. dDist is used only by
                ' wConcaveHull, not by the build.
                numb = thisTin.wConcaveHull(dDist, outBinName, theForm)
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            GC.Collect()
            tiCreateConcaveHull = numb
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiCreateConcaveHull = 1000098
        End Try
    End Function

    'PURPOSE: Create cluster polygons...
    'PARAMETER: dDist the maximum distance between two points on the hull to the polygon.
    Public Function tiCreateClusterPolygons(ByVal binFileName As String, ByVal outBinName As String, _
                    ByVal dFuzzy As Double, ByVal dDist As Double, ByVal bHoles As Boolean, _
                    ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim thisTin As clsTin
        Dim numb As Integer
        Dim pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            thisTin = New clsTin
            numb = thisTin.createNPoints(binFileName, dFuzzy, theForm)
            'PURPOSE: If (createNPoints) is successful...
            If numb = -1 Then
                ' Only -1 continues. dDist and bHoles are used only by wClusterPolygons.
                numb = thisTin.wClusterPolygons(dDist, outBinName, bHoles, theForm)
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            GC.Collect()
            tiCreateClusterPolygons = numb
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiCreateClusterPolygons = 1000098
        End Try
    End Function

    'PURPOSE: Create Thiessen polygons based at node locations.
    Public Function tiCreateThiessen(ByVal binFileName As String, ByVal outBinName As String, _
                    ByVal dFuzzy As Double, ByVal dBufferDist As Double, ByVal bP As Boolean, _
                    ByVal hW As Integer) As Integer
        Dim thisTin As clsTin
        Dim numb As Integer
        Dim pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            thisTin = New clsTin
            numb = thisTin.createNPoints(binFileName, dFuzzy, theForm)
            'PURPOSE: If (createNPoints) is successful...
            If numb = -1 Then
                ' Only -1 continues. dBufferDist is used only when the polygons are written, not
                ' when the points are built.
                numb = thisTin.wThiessenPolygons(outBinName, dBufferDist, theForm)
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            GC.Collect()
            tiCreateThiessen = numb
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiCreateThiessen = 1000098
        End Try
    End Function

    'PURPOSE: Create aggregated polygons.
    'PARAMETER: dAggTol the aggregate tolerance to use to perform irregular clustering.
    Public Function tiAggregatePolygons(ByVal binFileName As String, ByVal outBinName As String, _
                    ByVal dFuzzy As Double, ByVal dAggTol As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim thisTin As clsTin
        Dim numb As Integer
        Dim pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            thisTin = New clsTin
            ' Input is read as polygons whose boundaries are hard lines, with dFuzzy as the build
            ' tolerance. dAggTol is used only by the aggregation step.
            numb = thisTin.createNBPolys(binFileName, dFuzzy, "", "HARD LINE", theForm)
            'PURPOSE: If (createNBPolys) is successful...
            If numb < 0 Then
                numb = thisTin.wAggregatePolygons(outBinName, dAggTol, theForm)
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            GC.Collect()
            tiAggregatePolygons = numb
            ' This jump only leaves the Try block. errexit is the function's last line, so the
            ' result set above is kept.
            GoTo errexit
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiAggregatePolygons = 1000098
        Finally
        End Try
errexit:
    End Function

    'PURPOSE: Generate centerlines or medialaxis from TIN.
    'NOTE: use the default triangle to line assumption i.e. b is a "hard" breakline.
    'PARAMETER: dMin the minimum length of the dangle to be deleted.
    'PARAMETER: dMax the maximum width a branch no longer spans.
    'PARAMETER: sType the centerline type, "CENTERLINES" indicates the bisector bond of adjacent
    '           polygons split by the c-line; "MEDIALAXIS" indicates the medial axis which is
    '           usually set off-axis from the c-line.
    Public Function tiCreateCenterlines(ByVal binFileName As String, ByVal outBinName As String, _
                    ByVal dFuzzy As Double, ByVal dMin As Double, ByVal dMax As Double, _
                    ByVal sType As String, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim thisTin As clsTin
        Dim numb As Integer
        Dim pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            thisTin = New clsTin
            ' sType must match one of the two names exactly. Both branches build the input the
            ' same way and differ only in the writer. Any other value builds nothing and returns
            ' 0, the default of numb.
            If sType = "CENTERLINES" Then
                numb = thisTin.createNBPolys(binFileName, dFuzzy, "", "HARD LINE", theForm)
                'PURPOSE: If (createNBPolys) is successful...
                If numb = -1 Then
                    numb = thisTin.wCenterLinesIn(outBinName, dMin, dMax, theForm)
                End If
            ElseIf sType = "MEDIALAXIS" Then
                numb = thisTin.createNBPolys(binFileName, dFuzzy, "", "HARD LINE", theForm)
                'PURPOSE: If (createNBPolys) is successful...
                If numb = -1 Then
                    numb = thisTin.wCenterlinesOut(outBinName, dMin, dMax, theForm)
                End If
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            GC.Collect()
            tiCreateCenterlines = numb
            GoTo errexit
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiCreateCenterlines = 1000098
        Finally
        End Try
errexit:
    End Function

    'PURPOSE: Build polygons from planar c-lines or SDO Line string.
    Public Function tiBuildPolygonsP(ByVal binFileName As String, ByVal outBinName As String, _
                    ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim myX As Integer
        Dim myY As Integer
        Dim numb As Integer = 0
        Dim theForm As frmRun = Nothing

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            ' Built on clsTopology instead of clsTin, so this path takes no tolerance and has no
            ' releaseTIN call.
            Dim thisTopo As clsTopology = New clsTopology
            numb = thisTopo.createTopology(binFileName, theForm)
            ' Each stage runs only when the one before reports success. createTopology needs any
            ' negative value, while the later stages need exactly -1. The first stage that fails
            ' has its value returned.
            If numb < 0 Then
                numb = thisTopo.removeDangles(theForm)
                If numb = -1 Then
                    numb = thisTopo.constructPolygons(theForm)
                    If numb = -1 Then numb = thisTopo.createPolygons(outBinName, theForm)
                End If
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            tiBuildPolygonsP = numb
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiBuildPolygonsP = 1000098
        End Try
    End Function

    'PURPOSE: Build polygons from non-planar edit lines.
    Public Function tiBuildPolygonsN(ByVal binFileName As String, ByVal outBinName As String, _
                    ByVal dTol As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim thisTin As clsTin
        Dim numb As Integer
        Dim pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            thisTin = New clsTin
            ' Edit lines are read as hard lines with dTol as the tolerance before polygons are
            ' built.
            numb = thisTin.createNBLines(binFileName, dTol, "", "HARD LINE", theForm)
            'PURPOSE: If (createNBLines) is successful...
            If numb < 0 Then
                numb = thisTin.wBuildPolygons(outBinName, theForm)
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            GC.Collect()
            tiBuildPolygonsN = numb
            GoTo errexit
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiBuildPolygonsN = 1000098
        Finally
        End Try
errexit:
    End Function

    'PURPOSE: Clean traversal from tile to tile...
    Public Function tiCleanPolygonGaps(ByVal binFileName As String, ByVal outBinName As String, _
                    ByVal dTol As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim thisTin As clsTin
        Dim numb As Integer
        Dim pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            thisTin = New clsTin
            numb = thisTin.createNBPolys(binFileName, dTol, "", "HARD LINE", theForm)
            'PURPOSE: If (createNBPolys) is successful...
            If numb = -1 Then
                ' Only -1 from createNBPolys leads to wPolygonGaps.
                numb = thisTin.wPolygonGaps(outBinName, theForm)
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            GC.Collect()
            tiCleanPolygonGaps = numb
            GoTo errexit
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiCleanPolygonGaps = 1000098
        Finally
        End Try
errexit:
    End Function

    'PURPOSE: Modify an ESRI TIN with soft or hard lines and/or points.
    Public Function tiModifyESRITin(ByVal sInTinFullName As String, ByVal binFileName As String, _
                    ByVal sOutFName As String, ByVal dFuzzy As Double, ByVal breakType As String, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim thisTin As clsTin
        Dim numb As Integer
        Dim bl, pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            thisTin = New clsTin
            bl = thisTin.readTin(sInTinFullName, theForm)
            If bl = True Then
                ' HARD LINE and SOFT LINE are compared exactly, and the same text is passed on as
                ' the break type.
                If breakType = vbNullString Then
                    numb = thisTin.addTinPoints(binFileName, dFuzzy, theForm)
                ElseIf breakType = "HARD LINE" Then
                    numb = thisTin.addHardLines(binFileName, dFuzzy, "", breakType, theForm)
                ElseIf breakType = "SOFT LINE" Then
                    numb = thisTin.addSoftLines(binFileName, dFuzzy, "", breakType, theForm)
                End If
            Else
                ET_WriteLogEntry("", "", False)
            End If
            ' If readTin fails, or breakType is none of the three accepted values, numb keeps its
            ' default of 0. finiliseN and writeTin are then skipped and 0 is returned after a log
            ' entry.
            If numb < 0 Then
                ' finiliseN sits between adding the new data and writing. writeTin is reached only
                ' when it also returns a negative value.
                numb = thisTin.finiliseN
            Else
                ET_WriteLogEntry("", "", False)
            End If

            If numb < 0 Then
                numb = thisTin.writeTin(sOutFName, theForm)
            Else
                ET_WriteLogEntry("", "", False)
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            GC.Collect()
            tiModifyESRITin = numb
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiModifyESRITin = 1000098
        End Try

    End Function

    'PURPOSE: Modify a Polygon Z TIN with additional points; may optionally be of NO_DATA type.
    'ALGORITHM: if TIN is DELETED existing NO_DATA points in the vicinity are deleted before adding check points
    '         else if TIN is UPDATED, NO_DATA points have only the type-field updated.
    Public Function tiModifyPolygonZTin(ByVal binFileNameTin As String, ByVal binFileNameFC As String, _
                    ByVal triFileName As String, ByVal dFuzzy As Double, ByVal dFuzzy1 As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer

        Dim thisTin As clsTin
        Dim numb As Integer
        Dim pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            thisTin = New clsTin
            ' The existing TIN is rebuilt from binFileNameTin with dFuzzy. The added points from
            ' binFileNameFC use their own tolerance, dFuzzy1.
            numb = thisTin.createNPoints(binFileNameTin, dFuzzy, theForm)
            'PURPOSE: If (createNPoints) is successful...
            If numb < 0 Then
                numb = thisTin.addTinPoints(binFileNameFC, dFuzzy1, theForm)
            End If
            'PURPOSE: If (createNPoints or addTinPoints) is successful...
            If numb < 0 Then
                numb = thisTin.finiliseN
            Else
                ET_WriteLogEntry("", "", False)
            End If
            'PURPOSE: If finilise is successful...
            If numb < 0 Then
                ' wTriangles runs only after both the added points and finiliseN have returned
                ' negative values.
                numb = thisTin.wTriangles(triFileName, theForm)
            Else
                ET_WriteLogEntry("", "", False)
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            GC.Collect()
            tiModifyPolygonZTin = numb
            GoTo errexit
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiModifyPolygonZTin = 1000098
        Finally
        End Try
errexit:
    End Function

    'PURPOSE: Read ESRI TIN and create ARC INFO coverage in SDC for all nodes.
    Public Function tiNodesFromESRITin(ByVal sInTinFullName As String, ByVal outFileName As String, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim thisTin As clsTin
        Dim numb As Integer
        Dim bl, pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing
        Dim bPeak, bNoFlat As Boolean

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            thisTin = New clsTin
            bl = thisTin.readTin(sInTinFullName, theForm)
            ' Both flags are off here. The peaks-and-sinks routines call the same wNodes with
            ' bPeak True and the caller's bNoFlat.
            bPeak = False : bNoFlat = False
            If bl = True Then
                'PURPOSE: If file read is successful...
                numb = thisTin.wNodes(outFileName, bPeak, bNoFlat, theForm)
            Else
                If bP Then theForm.Close() : theForm.Dispose()
                pb = thisTin.releaseTIN
                tiNodesFromESRITin = 1000098
                GoTo errexit
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            GC.Collect()
            tiNodesFromESRITin = numb
            GoTo errexit
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiNodesFromESRITin = 1000098
        Finally
        End Try
errexit:
    End Function

    'PURPOSE: Read Polygon Z TIN and create ARC INFO coverage for all nodes.
    'PARAMETERS: outFileName will be of Ascii Arc_info format.
    Public Function tiNodesFromPolygonZTin(ByVal binFileName As String, ByVal outFileName As String, _
                    ByVal dFuzzy As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim thisTin As clsTin
        Dim numb As Integer
        Dim pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing
        Dim bPeak, bNoFlat As Boolean

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            thisTin = New clsTin
            numb = thisTin.createNPoints(binFileName, dFuzzy, theForm)
            ' Both flags are off. The same wNodes call with bPeak True gives the peaks-and-sinks
            ' output.
            bPeak = False : bNoFlat = False
            'PURPOSE: If (createNPoints) is successful...
            If numb < 0 Then
                numb = thisTin.wNodes(outFileName, bPeak, bNoFlat, theForm)
            Else
                If bP Then theForm.Close() : theForm.Dispose()
                pb = thisTin.releaseTIN
                tiNodesFromPolygonZTin = 1000098
                GoTo errexit
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            GC.Collect()
            tiNodesFromPolygonZTin = numb
            GoTo errexit
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiNodesFromPolygonZTin = 1000098
        Finally
        End Try
errexit:
    End Function

    'PURPOSE: Read ESRI TIN and create ARC INFO coverage in SDC for peaks and/or sinks.
    Public Function tiPeaksAndSinksFromESRITin(ByVal sInTinFullName As String, ByVal outFileName As String, _
    ByVal bNoFlat As Boolean, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim thisTin As clsTin
        Dim numb As Integer
        Dim bl, pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing
        Dim bPeak As Boolean

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            thisTin = New clsTin
            bl = thisTin.readTin(sInTinFullName, theForm)
            ' bNoFlat comes from the caller, while bPeak is fixed to True.
            bPeak = True
            'PURPOSE: If file read is successful...
            If bl = True Then
                numb = thisTin.wNodes(outFileName, bPeak, bNoFlat, theForm)
            Else
                If bP Then theForm.Close() : theForm.Dispose()
                pb = thisTin.releaseTIN
                tiPeaksAndSinksFromESRITin = 1000098
                GoTo errexit
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            GC.Collect()
            tiPeaksAndSinksFromESRITin = numb
            GoTo errexit
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiPeaksAndSinksFromESRITin = 1000098
        Finally
        End Try
errexit:
    End Function

    'PURPOSE: Read Polygon Z TIN and create ARC INFO coverage in SDC for peaks and/or sinks.
    'PARAMETERS: outFileName will be of Ascii Arc_info format.
    Public Function tiPeaksAndSinksFromPolygonZTin(ByVal binFileName As String, ByVal outFileName As String, _
                    ByVal dFuzzy As Double, ByVal bNoFlat As Boolean, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim thisTin As clsTin
        Dim numb As Integer
        Dim pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing
        Dim bPeak As Boolean

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            thisTin = New clsTin
            numb = thisTin.createNPoints(binFileName, dFuzzy, theForm)
            bPeak = True
            'PURPOSE: If (createNPoints) is successful...
            If numb < 0 Then
                numb = thisTin.wNodes(outFileName, bPeak, bNoFlat, theForm)
            Else
                If bP Then theForm.Close() : theForm.Dispose()
                pb = thisTin.releaseTIN
                tiPeaksAndSinksFromPolygonZTin = 1000098
                GoTo errexit
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            GC.Collect()
            tiPeaksAndSinksFromPolygonZTin = numb
            GoTo errexit
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiPeaksAndSinksFromPolygonZTin = 1000098
        Finally
        End Try
errexit:
    End Function

    'PURPOSE: Read ESRI TIN and create ARC INFO coverage in SDC for tins.
    Public Function tiEdgesFromESRITin(ByVal sInTinFullName As String, ByVal outFileName As String, _
                    ByVal sOption As String, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim thisTin As clsTin
        Dim numb As Integer
        Dim bl, pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim theForm As frmRun = Nothing

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            thisTin = New clsTin
            bl = thisTin.readTin(sInTinFullName, theForm)
            'PURPOSE: If file-read is successful...
            If bl Then
                numb = thisTin.wEdges(outFileName, sOption, theForm)
            Else
                If bP Then theForm.Close() : theForm.Dispose()
                pb = thisTin.releaseTIN
                tiEdgesFromESRITin = 1000098
                GoTo errexit
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            GC.Collect()
            tiEdgesFromESRITin = numb
            GoTo errexit
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiEdgesFromESRITin = 1000098
        Finally
        End Try
errexit:
    End Function

    'PURPOSE: Read Polygon Z TIN and create ARC INFO coverage in SDC for tins.
    'PARAMETERS: outFileName will be of Ascii Arc_info format.
    Public Function tiEdgesFromPolygonZTin(ByVal binFileName As String, ByVal outFileName As String, _
                    ByVal dFuzzy As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim thisTin As clsTin
        Dim numb As Integer
        Dim pb As Boolean
        Dim myX As Integer
        Dim myY As Integer
        Dim sOption As String
        Dim theForm As frmRun = Nothing

        Try
            If bP Then
                'PURPOSE: Set the progress bar location with respect to the calling window.
                iGetCenter(hW, myX, myY)
                theForm = New frmRun()
                theForm.Left = myX
                theForm.Top = myY
                theForm.titleText = ""
            End If
            thisTin = New clsTin
            numb = thisTin.createNPoints(binFileName, dFuzzy, theForm)
            'PURPOSE: If (createNPoints) is successful...
            If numb < 0 Then
                ' Unlike tiEdgesFromESRITin, which passes the caller's sOption, this routine
                ' always passes an empty option.
                sOption = ""
                numb = thisTin.wEdges(outFileName, sOption, theForm)
            Else
                If bP Then theForm.Close() : theForm.Dispose()
                pb = thisTin.releaseTIN
                tiEdgesFromPolygonZTin = 1000098
                GoTo errexit
            End If
            If bP Then
                theForm.Close()
                theForm.Dispose()
            End If
            pb = thisTin.releaseTIN
            GC.Collect()
            tiEdgesFromPolygonZTin = numb
        Catch Ex As Exception
            ET_WriteLogEntry(Ex.Message, "", False)

            tiEdgesFromPolygonZTin = 1000098
        End Try
errexit:
    End Function

#Region "Internal Low Level Functions..."

    'PURPOSE: Perform 10 equal divisions of the input number. 
    'PARAMETER: o input number as an integer
    '         : q returned unmodified input number
    '         : s returned number converted into division of 10 domain
    Friend Sub iGetDivisions(ByRef o As Integer, ByRef q As Integer, ByRef s As Integer)
        Dim c As Double
        ' q is a plain copy of o; o itself is never changed.
        q = o
        ' c is Floor(Log10(o)), and s stays 1 unless c exceeds 1. Examples: o = 50 gives c = 1 and
        ' s = 1; o = 99 still gives s = 1; o = 150 gives c = 2 and s = 10; o = 5000 gives c = 3
        ' and s = 100. For o of 0 or below, Log10 gives -Infinity or NaN, the test fails, and s
        ' stays 1.
        c = System.Math.Floor(Math.Log10(o)) : s = 1
        ' The Double result is converted to Integer under Option Strict Off. Even Integer.MaxValue
        ' only reaches s = 100000000, which fits.
        If c > 1 Then s = 10 ^ (c - 1)
    End Sub

#End Region

#Region "Common Error Logging Functions..."

    'PURPOSE: Write error message to temp specific log file.
    Friend Function ETGW_WriteLogEntry(ByRef o As String, ByRef q As String, ByRef s As Boolean) As Boolean
        Dim fileset1 As DirectoryInfo
        Dim fileset2 As FileInfo
        Dim c, y As String
        Dim sw As StreamWriter
        Try
            c = ETGW_CheckTempDir() : y = c & "\ET_GeoWizards.log"
            fileset1 = New DirectoryInfo(c)
            ' A read-only temp directory ends the call with False after a message box. No file is
            ' created or appended.
            If (fileset1.Attributes And FileAttributes.ReadOnly) > 0 Then
                Dim result As MsgBoxResult = MsgBox("")
                ETGW_WriteLogEntry = False : GoTo endproc
            End If
            fileset2 = New FileInfo(y)
            If Not fileset2.Exists Then
                sw = File.CreateText(y)
                Try
                    ' A new log file starts with a two-line header stamped with its creation date
                    ' and time.
                    sw.WriteLine("" & Today() & "" & TimeOfDay())
                    sw.WriteLine("")
                    sw.Close()
                Finally
                    sw.Dispose()
                End Try
                ' A new FileInfo is needed because the old one cached the state from before the
                ' file existed. IsReadOnly below must see the file just created.
                fileset2 = New FileInfo(y)   'reload fileset2 after creating file.
            End If
            If fileset2.IsReadOnly Then
                Dim result As MsgBoxResult = MsgBox("")
                ETGW_WriteLogEntry = False : GoTo endproc
            End If
            Using swa As StreamWriter = File.AppendText(y)
                ' Only when s is True does the entry end with the date and time. Every caller in
                ' this module passes False.
                If s Then
                    swa.WriteLine(o & "" & q & "" & Today() & "" & TimeOfDay())
                Else
                    swa.WriteLine(o & "" & q)
                End If
                ' Closing inside Using is harmless, because Using disposes the writer again on
                ' exit, including after an exception.
                swa.Close()
            End Using
            ETGW_WriteLogEntry = True
        Catch Ex As Exception
            Dim result As MsgBoxResult = MsgBox("")
            ETGW_WriteLogEntry = False
        End Try
endproc:
    End Function

    'PURPOSE: Stores the location of the temp directory in win registry and ensures that it exists. 
    Friend Function ETGW_CheckTempDir() As String
        Dim myd As Boolean
        ETGW_CheckTempDir = String.Empty
        Try
            ' The stored path is looked up first. The system temp folder is consulted only when
            ' that lookup fails or points at a missing directory.
            ETGW_CheckTempDir = ETGW_GetTempDirectory("")
            ' An empty result means the path file is missing or holds no entry. The system temp
            ' path is stored and the file is read again, so the value returned is whatever is
            ' stored after that.
            If ETGW_CheckTempDir = String.Empty Then
                myd = ETGW_EnsureDirectory() : ETGW_CheckTempDir = ETGW_GetTempDirectory("")
            Else
                Dim di As IO.DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(ETGW_CheckTempDir)
                ' A stored path whose directory no longer exists is replaced the same way.
                If Not di.Exists Then
                    myd = ETGW_EnsureDirectory() : ETGW_CheckTempDir = ETGW_GetTempDirectory("")
                End If
            End If
        Catch Ex As Exception
            ETGW_CheckTempDir = String.Empty : GoTo endproc
        End Try
endproc:
    End Function

    'PURPOSE: Retrieve location of the temp directory from win registry    
    Friend Function ETGW_GetTempDirectory(ByVal o As String) As String
        Dim c As String = String.Empty
        ETGW_GetTempDirectory = String.Empty
        Try
            Dim myt As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Dim myf As String = myt & "\ET_Geo_Wizards.dat"
            Dim fi As New FileInfo(myf)
            ' The "registry" is a text file of key=value lines named ET_Geo_Wizards.dat in the
            ' local application data folder. A missing file gives an empty result.
            If Not fi.Exists Then c = String.Empty : GoTo endproc
            Using myp As New Microsoft.VisualBasic.FileIO.TextFieldParser(myf)
                myp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                myp.SetDelimiters("=")
                Dim currentRecord() As String
                While Not myp.EndOfData
                    currentRecord = myp.ReadFields()
                    ' Every line is read, so when a key appears more than once the last line wins.
                    ' Only the first two "="-separated fields are used, so a value containing "="
                    ' is cut there. A matching line with no "=" throws, and the function then
                    ' returns an empty string.
                    If currentRecord(0) = o Then c = currentRecord(1)
                End While
            End Using
            ETGW_GetTempDirectory = c
        Catch Ex As Exception
            ETGW_GetTempDirectory = String.Empty
        End Try
endproc:
    End Function

    'PURPOSE: Configure the temp diectory and enter location to the win registry database.
    ' NOTES: win registry backup pathname is - "Documents and Settings\..\Local Settings\Application Data\ET_Geo_Wizards.dat"
    '        win registry backup filename is  - ET_Geo_Wizards.dat
    Friend Function ETGW_EnsureDirectory() As Boolean
        Dim c As String
        Dim di As IO.DirectoryInfo
        Dim b As Boolean
        ETGW_EnsureDirectory = False
        Try
            c = My.Computer.FileSystem.SpecialDirectories.Temp
            di = My.Computer.FileSystem.GetDirectoryInfo(c)
            If (di.Attributes And FileAttributes.ReadOnly) > 0 Then
                Dim result As MsgBoxResult = MsgBox("Cannot configure your windows temp directory path.")
                ETGW_EnsureDirectory = False : GoTo endproc
            End If
            ' Only the system temp folder is ever stored. True here means only that the folder was
            ' not read-only, since the result of storing is not checked.
            b = ETGW_SetTempDirectory("", c)
            ETGW_EnsureDirectory = True
        Catch Ex As Exception
            ETGW_EnsureDirectory = False : GoTo endproc
        End Try
endproc:
    End Function

    'PURPOSE: Store the location of the temp directory in win registry.
    Friend Function ETGW_SetTempDirectory(ByVal o As String, ByVal q As String) As Boolean
        Dim c As String
        Dim fi As IO.FileInfo
        Dim sa As New Dictionary(Of String, String)
        Dim f As Boolean = False
        Try
            c = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Dim myf As String = c & "\ET_Geo_Wizards.dat"
            fi = New FileInfo(myf)
            If fi.Exists Then
                Using myp As New Microsoft.VisualBasic.FileIO.TextFieldParser(myf)
                    myp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                    myp.SetDelimiters("=")
                    Dim currentRecord() As String
                    While Not myp.EndOfData
                        currentRecord = myp.ReadFields()
                        ' Dictionary.Add throws when a key appears twice in the file, and a line
                        ' without "=" has no second field. Either case lands in the Catch and
                        ' returns False before DeleteFile runs, so the file on disk is left as it
                        ' was.
                        sa.Add(currentRecord(0), currentRecord(1))
                    End While
                End Using
                For Each k As String In sa.Keys
                    ' Exit For has to follow the assignment at once. Replacing a value bumps the
                    ' dictionary's version, so stepping the For Each over Keys again would throw
                    ' InvalidOperationException.
                    If k = o Then sa(k) = q : f = True : Exit For
                Next
                If Not f Then sa.Add(o, q)
                ' The file is rebuilt whole. Every pair read above is written back, with the new
                ' or changed pair included.
                My.Computer.FileSystem.DeleteFile(myf)
                Dim sw As StreamWriter = File.CreateText(myf)
                Try
                    For Each k As String In sa.Keys
                        sw.WriteLine(k & "=" & sa(k))
                    Next
                Finally
                    sw.Dispose()
                End Try
            Else
                ' With no path file yet, the file is created holding just this one pair.
                Dim di As New DirectoryInfo(c)
                di.CreateSubdirectory("")
                Dim sw As StreamWriter = File.CreateText(myf)
                Try
                    sw.WriteLine(o & "=" & q)
                Finally
                    sw.Dispose()
                End Try
            End If
            ETGW_SetTempDirectory = True : GoTo endproc
        Catch Ex As Exception
            ETGW_SetTempDirectory = False : GoTo endproc
        End Try
endproc:
    End Function

    'PURPOSE: Retrieve ET Geowizards version string from the registry
    Friend Function ETGW_GetVerString() As String
        Dim sVer As String
        Dim sVernum As String
        Try
            sVer = ET_GetRegStringValue()
            ' Trim and Len treat Nothing as an empty string, so a missing registry value does not
            ' throw here.
            If Len(Trim(sVer)) = 0 Then sVer = ""
            sVernum = ""
            sVernum = sVernum & "" & sVer & ""
            ETGW_GetVerString = sVernum
        Catch Ex As Exception
            ETGW_GetVerString = ""
        End Try
    End Function

#End Region

#Region "ETS Log Entry Functions..."

    ''' <summary>
    ''' Same steps as ETGW_WriteLogEntry, but writing to ET_Solutions.log. It is bound through
    ''' ET_WriteLogEntry when defLog selects ETSolutions.
    ''' </summary>
    Public Function ETS_WriteLogEntry(ByRef sMessage As String, ByRef sFunction As String, ByRef bDate As Boolean) As Boolean
        Dim myDir As DirectoryInfo
        Dim logFileInfo As FileInfo
        Dim sDir, sErrLog As String

        Try
            sDir = ETS_CheckTempDir()
            sErrLog = sDir & "\ET_Solutions.log"

            'PURPOSE: If the user's windows temp directory is read-only, then exit.
            myDir = New DirectoryInfo(sDir)
            If (myDir.Attributes And FileAttributes.ReadOnly) > 0 Then
                Dim result As MsgBoxResult = MsgBox("")
                ETS_WriteLogEntry = False
                Exit Function
            End If

            'PURPOSE: If the log file does not exist, create one.
            logFileInfo = New FileInfo(sErrLog)
            ' Only a file that does not yet exist gets the header. Later calls only append.
            If Not logFileInfo.Exists Then
                Using sw As StreamWriter = File.CreateText(sErrLog)
                    sw.WriteLine("" & Today() & "" & TimeOfDay())
                    sw.WriteLine("")
                    sw.Close()
                End Using
                'PURPOSE: reload logfileInfo after creating file.
                logFileInfo = New FileInfo(sErrLog)
            End If

            'PURPOSE: If you cannot write to the file then exit.
            If logFileInfo.IsReadOnly Then
                Dim result As MsgBoxResult = MsgBox("")
                ETS_WriteLogEntry = False
                Exit Function
            End If

            'PURPOSE: write the error message to the log file.
            Using swErrorLog As StreamWriter = File.AppendText(sErrLog)
                ' Only when bDate is True is the date and time appended. Every caller in this
                ' module passes False.
                If bDate Then
                    swErrorLog.WriteLine(sMessage & "" & _
                        sFunction & "" & Today() & "" & TimeOfDay())
                Else
                    swErrorLog.WriteLine(sMessage & "" & sFunction)
                End If
                swErrorLog.Close()
            End Using
            ETS_WriteLogEntry = True

        Catch Ex As Exception
            MsgBox("")
            ETS_WriteLogEntry = False
        End Try
    End Function

    'PURPOSE: Stores the location of the temp directory in win registry and ensures that it exists. 
    Friend Function ETS_CheckTempDir() As String

        Dim bDirExists As Boolean
        Dim sTempDir As String = String.Empty
        ETS_CheckTempDir = String.Empty

        Try

            sTempDir = ETS_GetTempDirectory("")
            ' An empty result covers both a missing path file and a missing entry. In either case
            ' the system temp path is stored and read back.
            If sTempDir = String.Empty Then
                'PURPOSE: If there's no registry entry, then try to create the directory and write the registry
                bDirExists = tmpEnsureDirectory()
                sTempDir = ETS_GetTempDirectory("")
            Else
                'PURPOSE: If there is a registry entry, then make sure the directory exists
                Dim tempDirInfo As IO.DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(sTempDir)
                If Not tempDirInfo.Exists Then
                    'PURPOSE: If the directory does not exist, configure it again.
                    bDirExists = tmpEnsureDirectory()
                    sTempDir = ETS_GetTempDirectory("")
                End If

            End If

        Catch Ex As Exception
            ETS_CheckTempDir = String.Empty
            Exit Function
        End Try

        ' The Catch path returns String.Empty. Otherwise this is the path from the last lookup,
        ' which is empty when nothing could be stored.
        Return sTempDir

    End Function

    'PURPOSE: Retrieve location of the temp directory from win registry    
    Friend Function ETS_GetTempDirectory(ByVal sKey As String) As String
        ETS_GetTempDirectory = String.Empty
        Dim sMsg As String = String.Empty
        Try
            Dim strDataPath As String
            Dim strRegistryPath As String
            Dim TempDirInfo As FileInfo

            strDataPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            strRegistryPath = strDataPath & "\ET_Solutions.dat"
            TempDirInfo = New FileInfo(strRegistryPath)

            If Not TempDirInfo.Exists Then
                sMsg = String.Empty
                GoTo endproc
            End If

            ' Use the TextFieldParser object from the 
            ' Microsoft.VisualBasic.FileIO namespace
            ' to read a text file containing "="-
            ' delimited values
            Using pTextParser As New Microsoft.VisualBasic.FileIO.TextFieldParser(strRegistryPath)
                pTextParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                pTextParser.SetDelimiters("=")

                Dim sLine() As String
                Do Until pTextParser.EndOfData
                    sLine = pTextParser.ReadFields()
                    ' Every line is read and the last matching key wins. A matching line with no
                    ' "=" throws and ends in the Catch with an empty result.
                    If sLine(0) = sKey Then
                        sMsg = sLine(1)
                    End If
                Loop
            End Using

            ETS_GetTempDirectory = sMsg
        Catch Ex As Exception
            ETS_GetTempDirectory = String.Empty
        End Try

endproc:
    End Function

    'PURPOSE: Configure the temp diectory and enter location to the win registry database.
    ' NOTES: win registry backup pathname is - "Documents and Settings\..\Application Data\ET_Solutions.dat"
    '        win registry backup filename is  - ET_Solutions.dat
    Friend Function tmpEnsureDirectory() As Boolean

        Dim sTempDir As String
        Dim TempDirInfo As DirectoryInfo

        tmpEnsureDirectory = False

        Try

            sTempDir = My.Computer.FileSystem.SpecialDirectories.Temp
            TempDirInfo = My.Computer.FileSystem.GetDirectoryInfo(sTempDir)

            'PURPOSE: Check that the directory is not read-only.
            If (TempDirInfo.Attributes And FileAttributes.ReadOnly) > 0 Then
                Dim result As MsgBoxResult = MsgBox("Cannot configure your windows temp directory path.")
                tmpEnsureDirectory = False
                Exit Function
            End If

            ' The result of storing the path is ignored. True means only that the temp folder was
            ' not read-only.
            tmpSetTempDirectory("", sTempDir)
            tmpEnsureDirectory = True

        Catch Ex As Exception

            tmpEnsureDirectory = False
            Exit Function

        End Try


    End Function

    'PURPOSE: Store the location of the temp directory in win registry.
    Friend Function tmpSetTempDirectory(ByVal sKey As String, ByVal sPath As String) As Boolean
        Dim sDir As String
        Dim TempDirInfo As FileInfo
        Dim dicRegistry As New Dictionary(Of String, String)
        Dim bFound As Boolean = False

        Try

            sDir = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Dim strRegDbLocation As String = sDir & "\ET_Solutions.dat"
            TempDirInfo = New FileInfo(strRegDbLocation)

            ' When the path file exists, it is read in full, updated and rewritten. Otherwise a
            ' one-line file is created.
            If TempDirInfo.Exists Then

                Using pTextParser As New Microsoft.VisualBasic.FileIO.TextFieldParser(strRegDbLocation)
                    pTextParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                    pTextParser.SetDelimiters("=")

                    Dim sLine() As String
                    Do Until pTextParser.EndOfData
                        sLine = pTextParser.ReadFields()
                        ' A repeated key or a line without "=" throws here, before the file is
                        ' deleted, so the function returns False and the file is unchanged.
                        dicRegistry.Add(sLine(0), sLine(1))
                    Loop
                End Using

                For Each sdicKey As String In dicRegistry.Keys
                    If sdicKey = sKey Then
                        dicRegistry(sdicKey) = sPath
                        bFound = True
                        ' Leaving the loop here is required. Once dicRegistry(sdicKey) has been
                        ' replaced, moving the Keys enumerator on would throw
                        ' InvalidOperationException.
                        Exit For
                    End If
                Next

                If Not bFound Then
                    dicRegistry.Add(sKey, sPath)
                End If

                ' Every pair read above is written back into a fresh file, including the new or
                ' replaced one.
                My.Computer.FileSystem.DeleteFile(strRegDbLocation)

                Using sw As StreamWriter = File.CreateText(strRegDbLocation)
                    Dim sFileKey As String
                    For Each sFileKey In dicRegistry.Keys
                        sw.WriteLine(sFileKey & "=" & dicRegistry(sFileKey))
                    Next
                End Using

            Else

                Dim myDir As New DirectoryInfo(sDir)
                Dim myDir2 As DirectoryInfo = myDir.CreateSubdirectory("")

                Using sw As StreamWriter = File.CreateText(strRegDbLocation)
                    sw.WriteLine(sKey & "=" & sPath)
                End Using


            End If

            tmpSetTempDirectory = True

        Catch Ex As Exception
            tmpSetTempDirectory = False
            Exit Function
        End Try
    End Function

    Public Function ETS_GetVerString() As String
        Dim sVer As String
        Dim sVernum As String = String.Empty
        Try
            sVer = ET_GetRegStringValue()
            ' Nothing from the registry counts as blank here, as it does in ETGW_GetVerString.
            If Len(Trim(sVer)) = 0 Then sVer = ""
            sVernum = ""
            sVernum = sVernum & "" & sVer & ""
            ETS_GetVerString = sVernum
        Catch Ex As Exception
            ETS_GetVerString = ""
        End Try
    End Function

    Friend Function ET_GetRegStringValue() As String
        Dim _ETS_Version As Object
        Dim returnstring As String

        ' GetValue returns Object, which is converted to String under Option Strict Off. A missing
        ' value arrives as Nothing. This function has no Try, so an exception reaches the caller's
        ' Catch.
        _ETS_Version = My.Computer.Registry.GetValue("", "", Nothing)
        returnstring = _ETS_Version
        ET_GetRegStringValue = returnstring
    End Function

#End Region

#Region "Windows API Functions for Sizing Progress Bar..."

    Public Declare Function GetWindowRect Lib "user32.dll" (ByVal hWnd As Integer, ByRef lpRect As RECT) As Integer
    Private Declare Function GetDesktopWindow Lib "user32.dll" () As Integer

    ''' <summary>
    ''' Keep the field order Left, Top, Right, Bottom to match the Win32 RECT. The structure is
    ''' passed ByRef to GetWindowRect and filled by position.
    ''' </summary>
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

#End Region

End Module
