' Exposes TinSurface and clsTopology jobs as public functions, each running one whole job from
' input files to an output file and returning an integer status. Almost every function follows the
' same steps: it may show a frmRun progress window, builds or reads a TIN, runs one writer on it,
' closes the window, calls releaseTIN and forces a garbage collection. The build result decides
' whether the writer runs: some functions accept any negative value, others only exactly -1, and
' any other value is returned unchanged. An exception is logged with a resource-string caption and
' the function returns eRet.ETR_ErrorOther. The two feature functions also open an input layer,
' create an output layer from it and pass both, with the TIN, to
' RasterAlgorithms.ETR_FeaturesTo3DTin.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ETSCommonApp.clsMain.ETR_TypeFunctions
Imports App.Rasters


Namespace DormeRia
''' <summary>
''' The module holds no shared state, because every call builds its own TinSurface, clsTopology or
''' clsLayer objects and its own progress window. bP and hW mean the same thing in every function:
''' bP decides whether a progress window is shown, and hW is the window handle given to
''' ETR_GetFormPos to work out where that window goes.
''' </summary>
Public Module tCommon

    ' triangles****************************************************
    Public Function tiCreateESRITin(ByVal binFileName As String, ByVal sOutFName As String, ByVal dFuzzy As Double, _
     ByVal breakType As String, _
     ByVal bP As Boolean, ByVal hW As Integer) As Integer
        ' Builds a TIN from binFileName, from points only or with break lines of type breakType,
        ' and writes it to sOutFName with writeTin. It returns the writer's status, or the build
        ' status when the build result was not negative, or eRet.ETR_ErrorOther on an exception.
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer

        Dim oFrmRun As frmRun = Nothing
        Try
            ' When bP is False, oFrmRun stays Nothing and is passed on as Nothing to every
            ' TinSurface call below. When bP is True, ETR_GetFormPos fills lX and lY from hW, and
            ' these place the new window.
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(15710)
            End If
            Dim bRet As Boolean

            ' A new TinSurface per call holds the surface between the build step and the write
            ' step, and releaseTIN frees it at the end of the call.
            Dim oTin As New TinSurface

            ' An empty breakType gives a points-only build with createNPoints. Any other value is
            ' passed on as the break-line type to createTinLines, together with a fixed resource
            ' string.
            Select Case breakType
                Case Is = vbNullString
                    iRet = oTin.createNPoints(binFileName, dFuzzy, oFrmRun)
                Case Else
                    iRet = oTin.createTinLines(binFileName, dFuzzy, ResourceStrings.LRS(15769), breakType, oFrmRun)
            End Select
            ' Any negative build result lets writeTin run. For example, -1 continues to the write,
            ' while 0 or a positive value is returned as the result and nothing is written.
            If iRet < 0 Then
                iRet = oTin.writeTin(sOutFName, oFrmRun)
            End If

            ' The window is closed and disposed before releaseTIN, and the release result in bRet
            ' is never checked afterwards.
            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If

            bRet = oTin.releaseTIN()

            ' Forcing a collection right after releaseTIN reclaims the memory of the released
            ' surface before control goes back to the caller.
            Call System.GC.Collect()

            tiCreateESRITin = iRet
        Catch ex As System.Exception
            ' Logs the exception message under this function's caption. The function then returns
            ' eRet.ETR_ErrorOther instead of any TinSurface status.
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(15778), False)
            tiCreateESRITin = eRet.ETR_ErrorOther
        End Try
    End Function

    ''' <summary>
    ''' Builds a TIN from the points in binFileName and writes its triangles to outBinName with
    ''' wTriangles. Unlike tiCreateESRITin, only a build result of exactly -1 lets the writer run;
    ''' every other value, including other negatives, is returned as it is.
    ''' </summary>
    Public Function tiCreatePolygonZTin(ByVal binFileName As String, ByVal outBinName As String, ByVal dFuzzy As Double, _
   ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer
        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(15809)
            End If
            Dim bRet As Boolean

            Dim oTin As New TinSurface
            iRet = oTin.createNPoints(binFileName, dFuzzy, oFrmRun)
            If iRet = -1 Then
                iRet = oTin.wTriangles(outBinName, oFrmRun)
            End If
            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If
            bRet = oTin.releaseTIN()
            Call System.GC.Collect()

            tiCreatePolygonZTin = iRet
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(15876), False)
            tiCreatePolygonZTin = eRet.ETR_ErrorOther
        End Try
    End Function

    ''' <summary>
    ''' Reads an existing TIN from sInTinFullName with readTin and writes its triangles to
    ''' triFileName. readTin returns a Boolean rather than a status, so a failed read is turned into
    ''' eRet.ETR_ErrorOther.
    ''' </summary>
    Public Function tiESRITin2PolygonZTin(ByVal sInTinFullName As String, ByVal triFileName As String, _
  ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer
        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(15915)
            End If
            Dim bRet As Boolean

            Dim oTin As New TinSurface
            If oTin.readTin(sInTinFullName, oFrmRun) = True Then
                iRet = oTin.wTriangles(triFileName, oFrmRun)
            Else
                ' On a failed read the window is closed and the surface released before the early
                ' exit. This path skips the garbage collection that the success path runs.
                If bP = True Then oFrmRun.Close() : oFrmRun.Dispose()
                bRet = oTin.releaseTIN()
                tiESRITin2PolygonZTin = eRet.ETR_ErrorOther
                Exit Function
            End If
            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If

            bRet = oTin.releaseTIN()

            Call System.GC.Collect()

            tiESRITin2PolygonZTin = iRet
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(15994), False)
            tiESRITin2PolygonZTin = eRet.ETR_ErrorOther
        End Try
    End Function
    ''' <summary>
    ''' Converts points to a TIN file, like the points branch of tiCreateESRITin, but writes to
    ''' sOutTinName. This variant throws away the releaseTIN result and does not force a garbage
    ''' collection.
    ''' </summary>
    Public Function tiPolygonZTin2ESRITin(ByVal binFileName As String, ByVal sOutTinName As String, ByVal dFuzzy As Double, _
  ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer

        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(16037)
            End If

            Dim oTin As New TinSurface
            iRet = oTin.createNPoints(binFileName, dFuzzy, oFrmRun)
            ' Any negative result from createNPoints lets writeTin run; otherwise the build status
            ' itself is returned.
            If iRet < 0 Then iRet = oTin.writeTin(sOutTinName, oFrmRun)
            If bP = True Then oFrmRun.Close() : oFrmRun.Dispose()
            Call oTin.releaseTIN()

            tiPolygonZTin2ESRITin = iRet
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(16116), False)
            tiPolygonZTin2ESRITin = eRet.ETR_ErrorOther
        End Try
    End Function

    ''' <summary>
    ''' Builds a TIN from points and writes a concave hull to outBinName with wConcaveHull, passing
    ''' dDist through without any check here. Only a build result of exactly -1 lets the hull step
    ''' run.
    ''' </summary>
    Public Function tiCreateConcaveHull(ByVal binFileName As String, ByVal outBinName As String, ByVal dFuzzy As Double, _
  ByVal dDist As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim lX As Integer
        Dim lY As Integer
        Dim iRet As Integer
        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(16159)
            End If
            Dim bRet As Boolean

            Dim oTin As New TinSurface
            iRet = oTin.createNPoints(binFileName, dFuzzy, oFrmRun)
            If iRet = -1 Then
                iRet = oTin.wConcaveHull(dDist, outBinName, oFrmRun)
            End If
            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If

            bRet = oTin.releaseTIN()

            Call System.GC.Collect()

            tiCreateConcaveHull = iRet
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(16234), False)
            tiCreateConcaveHull = eRet.ETR_ErrorOther
        End Try
    End Function
    ''' <summary>
    ''' Follows the same flow as tiCreateConcaveHull but calls wClusterPolygons. dDist and bHoles
    ''' are passed through unchanged, and only -1 from the build lets clustering run.
    ''' </summary>
    Public Function tiCreateClusterPolygons(ByVal binFileName As String, ByVal outBinName As String, ByVal dFuzzy As Double, _
 ByVal dDist As Double, ByVal bHoles As Boolean, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim lX As Integer
        Dim lY As Integer

        Dim iRet As Integer
        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(16273)
            End If
            Dim bRet As Boolean

            Dim oTin As New TinSurface
            iRet = oTin.createNPoints(binFileName, dFuzzy, oFrmRun)
            If iRet = -1 Then
                iRet = oTin.wClusterPolygons(dDist, outBinName, bHoles, oFrmRun)
            End If
            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If

            bRet = oTin.releaseTIN()

            Call System.GC.Collect()

            tiCreateClusterPolygons = iRet
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(16356), False)
            tiCreateClusterPolygons = eRet.ETR_ErrorOther
        End Try
    End Function
    ''' <summary>
    ''' Builds a TIN from points and writes Thiessen polygons to outBinName with wThiessenPolygons,
    ''' passing dBufferDist through. Only -1 from createNPoints lets the polygon step run.
    ''' </summary>
    Public Function tiCreateThiessen(ByVal binFileName As String, ByVal outBinName As String, ByVal dFuzzy As Double, _
    ByVal dBufferDist As Double, _
    ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer

        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(16403)
            End If
            Dim bRet As Boolean

            Dim oTin As New TinSurface
            iRet = oTin.createNPoints(binFileName, dFuzzy, oFrmRun)
            If iRet = -1 Then
                iRet = oTin.wThiessenPolygons(outBinName, dBufferDist, oFrmRun)
            End If
            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If

            bRet = oTin.releaseTIN()

            Call System.GC.Collect()

            tiCreateThiessen = iRet
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(16234), False)
            tiCreateThiessen = eRet.ETR_ErrorOther
        End Try
    End Function

    ''' <summary>
    ''' Builds the surface with createNBPolys, which takes the polygon file, dFuzzy and two fixed
    ''' resource strings. dAggTol goes to wAggregatePolygons, and any negative build result lets the
    ''' aggregation run.
    ''' </summary>
    Public Function tiAggregatePolygons(ByVal binFileName As String, ByVal outBinName As String, _
   ByVal dFuzzy As Double, ByVal dAggTol As Double, _
   ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer
        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(16488)
            End If
            Dim bRet As Boolean
            Dim oTin As New TinSurface
            iRet = oTin.createNBPolys(binFileName, dFuzzy, ResourceStrings.LRS(16561), ResourceStrings.LRS(16566), oFrmRun)
            If iRet < 0 Then
                iRet = oTin.wAggregatePolygons(outBinName, dAggTol, oFrmRun)
            End If
            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If
            bRet = oTin.releaseTIN()
            Call System.GC.Collect()
            tiAggregatePolygons = iRet
            Exit Function
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(16575), False)
            tiAggregatePolygons = eRet.ETR_ErrorOther
            Exit Function
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Picks one of two centerline modes by comparing sType with two resource strings. Each mode
    ''' builds the surface with createNBPolys using a different first option string, then calls
    ''' wCenterLinesIn or wCenterlinesOut with dMin and dMax.
    ''' </summary>
    Public Function tiCreateCenterlines(ByVal binFileName As String, ByVal outBinName As String, ByVal dFuzzy As Double, ByVal dMin As Double, ByVal dMax As Double, ByVal sType As String, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer
        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(16612)
            End If
            Dim bRet As Boolean
            Dim oTin As New TinSurface
            ' If sType matches neither resource string, no branch runs. iRet then keeps its
            ' Integer default of 0, and the function releases the untouched surface and returns 0.
            Select Case sType
                Case Is = ResourceStrings.LRS(16685)
                    iRet = oTin.createNBPolys(binFileName, dFuzzy, ResourceStrings.LRS(16561), ResourceStrings.LRS(16566), oFrmRun)
                    ' In both modes only exactly -1 from createNBPolys lets the centerline writer
                    ' run; any other build status is returned.
                    If iRet = -1 Then
                        iRet = oTin.wCenterLinesIn(outBinName, dMin, dMax, oFrmRun)
                    End If
                Case Is = ResourceStrings.LRS(16698)
                    iRet = oTin.createNBPolys(binFileName, dFuzzy, ResourceStrings.LRS(16713), ResourceStrings.LRS(16566), oFrmRun)
                    If iRet = -1 Then
                        iRet = oTin.wCenterlinesOut(outBinName, dMin, dMax, oFrmRun)
                    End If
            End Select


            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If
            bRet = oTin.releaseTIN()
            Call System.GC.Collect()
            tiCreateCenterlines = iRet
            Exit Function
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(16720), False)
            tiCreateCenterlines = eRet.ETR_ErrorOther
            Exit Function
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Builds polygons from lines with clsTopology in four ordered steps, each gated on the one
    ''' before: createTopology, removeDangles, constructPolygons, then createPolygons writing
    ''' outBinName. No TinSurface is used, so there is no releaseTIN call and no forced collection.
    ''' </summary>
    Public Function tiBuildPolygonsP(ByVal binFileName As String, ByVal outBinName As String, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim lX As Integer
        Dim lY As Integer
        Dim iRet As Integer = 0
        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(16759)
            End If
            Dim oTop As New clsTopology
            iRet = oTop.createTopology(binFileName, oFrmRun)
            ' Any negative createTopology result lets removeDangles run, but constructPolygons and
            ' createPolygons each need exactly -1. For example, -2 from createTopology still
            ' reaches removeDangles, while -2 from removeDangles stops the chain and -2 is
            ' returned.
            If iRet < 0 Then iRet = oTop.removeDangles(oFrmRun)
            If iRet = -1 Then
                iRet = oTop.constructPolygons(oFrmRun)
                If iRet = -1 Then iRet = oTop.createPolygons(outBinName, oFrmRun)
            End If
            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If
            tiBuildPolygonsP = iRet
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(16824), False)
            tiBuildPolygonsP = eRet.ETR_ErrorOther
        End Try
    End Function

    ''' <summary>
    ''' Builds a line-based surface from binFileName with createNBLines, using dTol as its tolerance
    ''' plus two fixed resource strings, then makes polygons with wBuildPolygons. Any negative build
    ''' result continues to wBuildPolygons.
    ''' </summary>
    Public Function tiBuildPolygonsN(ByVal binFileName As String, ByVal outBinName As String, ByVal dTol As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer
        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(16857)
            End If
            Dim bRet As Boolean
            Dim oTin As New TinSurface
            iRet = oTin.createNBLines(binFileName, dTol, ResourceStrings.LRS(15769), ResourceStrings.LRS(16566), oFrmRun)
            If iRet < 0 Then
                iRet = oTin.wBuildPolygons(outBinName, oFrmRun)
            End If
            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If
            bRet = oTin.releaseTIN()
            Call System.GC.Collect()
            tiBuildPolygonsN = iRet
            Exit Function
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(16916), False)
            tiBuildPolygonsN = eRet.ETR_ErrorOther
            Exit Function
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Builds the surface from polygons with createNBPolys, using dTol, and writes the gaps found
    ''' by wPolygonGaps to outBinName. Only -1 from the build lets the gap step run.
    ''' </summary>
    Public Function tiCleanPolygonGaps(ByVal binFileName As String, ByVal outBinName As String, ByVal dTol As Double, ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer
        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(16949)
            End If
            Dim bRet As Boolean
            Dim oTin As New TinSurface
            iRet = oTin.createNBPolys(binFileName, dTol, ResourceStrings.LRS(16561), ResourceStrings.LRS(16566), oFrmRun)
            If iRet = -1 Then
                iRet = oTin.wPolygonGaps(outBinName, oFrmRun)
            End If
            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If
            bRet = oTin.releaseTIN()
            Call System.GC.Collect()
            tiCleanPolygonGaps = iRet
            Exit Function
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(16575), False)
            tiCleanPolygonGaps = eRet.ETR_ErrorOther
            Exit Function
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Loads the TIN in sInTinFullName, adds points, hard lines or soft lines from binFileName
    ''' depending on breakType, finalises it with finiliseN and writes it to sOutFName. Each stage
    ''' runs only if the stage before returned a negative value. Each stage that is skipped writes
    ''' its own log entry under a shared caption.
    ''' </summary>
    Public Function tiModifyESRITin(ByVal sInTinFullName As String, _
 ByVal binFileName As String, _
 ByVal sOutFName As String, _
 ByVal dFuzzy As Double, _
 ByVal breakType As String, _
 ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer

        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(17006)
            End If
            Dim bRet As Boolean
            Dim oTin As New TinSurface
            If oTin.readTin(sInTinFullName, oFrmRun) = True Then
                ' An empty breakType adds points. A breakType equal to the first compared resource
                ' string adds hard lines, and one equal to the second adds soft lines. The
                ' breakType itself is forwarded to both line methods, and any other value leaves
                ' iRet at 0.
                Select Case breakType
                    Case Is = vbNullString
                        iRet = oTin.addTinPoints(binFileName, dFuzzy, oFrmRun)
                    Case Is = ResourceStrings.LRS(16566)
                        iRet = oTin.addHardLines(binFileName, dFuzzy, ResourceStrings.LRS(15769), breakType, oFrmRun)
                    Case Is = ResourceStrings.LRS(17067)
                        iRet = oTin.addSoftLines(binFileName, dFuzzy, ResourceStrings.LRS(15769), breakType, oFrmRun)
                End Select
            Else
                ' If readTin fails, this entry is logged and iRet stays 0. Both checks below then
                ' log their own entries as well, nothing is written, and the function returns 0.
                Call Utilities.ETR_WriteLogEntry(ResourceStrings.LRS(17076), ResourceStrings.LRS(17113), False)
            End If
            ' finiliseN must complete the edited surface before writeTin. Its result replaces iRet
            ' and decides whether the write happens.
            If iRet < 0 Then
                iRet = oTin.finiliseN()
            Else
                Call Utilities.ETR_WriteLogEntry(ResourceStrings.LRS(17144), ResourceStrings.LRS(17113), False)
            End If
            If iRet < 0 Then
                iRet = oTin.writeTin(sOutFName, oFrmRun)
            Else
                Call Utilities.ETR_WriteLogEntry(ResourceStrings.LRS(17215), ResourceStrings.LRS(17113), False)
            End If

            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If

            bRet = oTin.releaseTIN()

            Call System.GC.Collect()

            tiModifyESRITin = iRet
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(17113), False)
            tiModifyESRITin = eRet.ETR_ErrorOther
        End Try
    End Function
    ''' <summary>
    ''' Builds a TIN from the points in binFileNameTin with tolerance dFuzzy, adds the points in
    ''' binFileNameFC with tolerance dFuzzy1, finalises it and writes its triangles to triFileName.
    ''' The value returned is the first non-negative status any step produces, or the writer's
    ''' status.
    ''' </summary>
    Public Function tiModifyPolygonZTin(ByVal binFileNameTin As String, _
 ByVal binFileNameFC As String, _
 ByVal triFileName As String, _
 ByVal dFuzzy As Double, _
 ByVal dFuzzy1 As Double, _
 ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer

        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(17258)
            End If
            Dim bRet As Boolean
            Dim oTin As New TinSurface
            iRet = oTin.createNPoints(binFileNameTin, dFuzzy, oFrmRun)
            ' addTinPoints is called on the same surface only after a negative build result, so
            ' the second file's points go into the surface built from the first file.
            If iRet < 0 Then
                iRet = oTin.addTinPoints(binFileNameFC, dFuzzy1, oFrmRun)
            End If
            ' Trace: if createNPoints returns 0, addTinPoints is skipped, this check logs the
            ' finalise message, the next check logs the write message, and the function returns 0.
            If iRet < 0 Then
                iRet = oTin.finiliseN()
            Else
                Call Utilities.ETR_WriteLogEntry(ResourceStrings.LRS(17144), ResourceStrings.LRS(17327), False)
            End If
            If iRet < 0 Then
                iRet = oTin.wTriangles(triFileName, oFrmRun)
            Else
                Call Utilities.ETR_WriteLogEntry(ResourceStrings.LRS(17215), ResourceStrings.LRS(17327), False)
            End If

            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If

            bRet = oTin.releaseTIN()

            Call System.GC.Collect()

            tiModifyPolygonZTin = iRet
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(17327), False)
            tiModifyPolygonZTin = eRet.ETR_ErrorOther
        End Try
    End Function

    '*************************Nodes
    Public Function tiNodesFromESRITin(ByVal sInTinFullName As String, _
   ByVal outFileName As String, _
   ByVal bP As Boolean, ByVal hW As Integer) As Integer
        ' Reads a TIN file and writes its nodes to outFileName with wNodes, with both Boolean
        ' options set to False. A failed read closes the window, releases the surface and returns
        ' eRet.ETR_ErrorOther.
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer

        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(17366)
            End If
            Dim bRet As Boolean

            Dim oTin As New TinSurface
            Dim bNoFlat As Boolean
            Dim bPeaks As Boolean
            Dim bReadit As Boolean
            bReadit = oTin.readTin(sInTinFullName, oFrmRun)
            ' Both flags are False, so their order in the wNodes call below does not matter here.
            ' The peaks functions pass True as the second argument instead.
            bNoFlat = False : bPeaks = False
            If bReadit = True Then
                iRet = oTin.wNodes(outFileName, bNoFlat, bPeaks, oFrmRun)
            Else
                If bP = True Then oFrmRun.Close() : oFrmRun.Dispose()
                bRet = oTin.releaseTIN()
                tiNodesFromESRITin = eRet.ETR_ErrorOther
                Exit Function
            End If
            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If

            bRet = oTin.releaseTIN()

            Call System.GC.Collect()

            tiNodesFromESRITin = iRet
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(15994), False)
            tiNodesFromESRITin = eRet.ETR_ErrorOther
        End Try
    End Function
    ''' <summary>
    ''' The points variant of tiNodesFromESRITin: it builds the surface with createNPoints and
    ''' continues on any negative result. A non-negative build result is replaced by
    ''' eRet.ETR_ErrorOther, not returned as it is.
    ''' </summary>
    Public Function tiNodesFromPolygonZTin(ByVal binFileName As String, ByVal outFileName As String, _
    ByVal dFuzzy As Double, _
    ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer

        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(17431)
            End If
            Dim bRet As Boolean

            Dim oTin As New TinSurface
            Dim bNoFlat As Boolean
            Dim bPeaks As Boolean
            iRet = oTin.createNPoints(binFileName, dFuzzy, oFrmRun)
            bNoFlat = False : bPeaks = False
            If iRet < 0 Then
                iRet = oTin.wNodes(outFileName, bNoFlat, bPeaks, oFrmRun)
            Else
                ' This early exit releases the surface but skips the forced collection done on the
                ' normal path.
                If bP = True Then oFrmRun.Close() : oFrmRun.Dispose()
                bRet = oTin.releaseTIN()
                tiNodesFromPolygonZTin = eRet.ETR_ErrorOther
                Exit Function
            End If
            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If

            bRet = oTin.releaseTIN()

            Call System.GC.Collect()

            tiNodesFromPolygonZTin = iRet
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(17504), False)
            tiNodesFromPolygonZTin = eRet.ETR_ErrorOther
        End Try
    End Function
    ''' <summary>
    ''' Reads a TIN and calls wNodes with True as its second argument and the caller's bNoFlat as
    ''' its third, writing to outFileName. A failed read returns eRet.ETR_ErrorOther.
    ''' </summary>
    Public Function tiPeaksAndSinksFromESRITin(ByVal sInTinFullName As String, _
   ByVal outFileName As String, _
   ByVal bNoFlat As Boolean, _
   ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer

        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(17549)
            End If
            Dim bRet As Boolean

            Dim oTin As New TinSurface
            Dim bReadit As Boolean
            bReadit = oTin.readTin(sInTinFullName, oFrmRun)
            Dim bPeaks As Boolean
            bPeaks = True
            If bReadit = True Then
                iRet = oTin.wNodes(outFileName, bPeaks, bNoFlat, oFrmRun)
            Else
                If bP = True Then oFrmRun.Close() : oFrmRun.Dispose()
                bRet = oTin.releaseTIN()
                tiPeaksAndSinksFromESRITin = eRet.ETR_ErrorOther
                Exit Function
            End If
            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If

            bRet = oTin.releaseTIN()

            Call System.GC.Collect()

            tiPeaksAndSinksFromESRITin = iRet
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(15994), False)
            tiPeaksAndSinksFromESRITin = eRet.ETR_ErrorOther
        End Try
    End Function

    ''' <summary>
    ''' Does the same as tiPeaksAndSinksFromESRITin, but the surface is built from points in
    ''' binFileName with dFuzzy. A non-negative build result becomes eRet.ETR_ErrorOther.
    ''' </summary>
    Public Function tiPeaksAndSinksFromPolygonZTin(ByVal binFileName As String, ByVal outFileName As String, _
 ByVal dFuzzy As Double, _
 ByVal bNoFlat As Boolean, _
  ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer

        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(17549)
            End If
            Dim bRet As Boolean

            Dim oTin As New TinSurface
            iRet = oTin.createNPoints(binFileName, dFuzzy, oFrmRun)
            Dim bPeaks As Boolean
            bPeaks = True
            ' The argument order matches the ESRI variant: the fixed True comes before the
            ' caller's bNoFlat.
            If iRet < 0 Then
                iRet = oTin.wNodes(outFileName, bPeaks, bNoFlat, oFrmRun)
            Else
                If bP = True Then oFrmRun.Close() : oFrmRun.Dispose()
                bRet = oTin.releaseTIN()
                tiPeaksAndSinksFromPolygonZTin = eRet.ETR_ErrorOther
                Exit Function
            End If
            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If

            bRet = oTin.releaseTIN()

            Call System.GC.Collect()

            tiPeaksAndSinksFromPolygonZTin = iRet
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(15994), False)
            tiPeaksAndSinksFromPolygonZTin = eRet.ETR_ErrorOther
        End Try
    End Function

    ''' <summary>
    ''' Reads a TIN and writes its edges to outFileName with wEdges, passing the caller's sOption on
    ''' unchanged. A failed read returns eRet.ETR_ErrorOther.
    ''' </summary>
    Public Function tiEdgesFromESRITin(ByVal sInTinFullName As String, _
 ByVal outFileName As String, _
 ByVal sOption As String, _
 ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer

        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(17628)
            End If
            Dim bRet As Boolean

            Dim oTin As New TinSurface
            Dim bReadit As Boolean
            bReadit = oTin.readTin(sInTinFullName, oFrmRun)
            If bReadit = True Then
                iRet = oTin.wEdges(outFileName, sOption, oFrmRun)
            Else
                If bP = True Then oFrmRun.Close() : oFrmRun.Dispose()
                bRet = oTin.releaseTIN()
                tiEdgesFromESRITin = eRet.ETR_ErrorOther
                Exit Function
            End If
            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If

            bRet = oTin.releaseTIN()

            Call System.GC.Collect()

            tiEdgesFromESRITin = iRet
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(15994), False)
            tiEdgesFromESRITin = eRet.ETR_ErrorOther
        End Try
    End Function
    ''' <summary>
    ''' Builds a TIN from points and calls wEdges with an option fixed to one resource string, so
    ''' callers cannot choose the edge option here. A non-negative build result becomes
    ''' eRet.ETR_ErrorOther.
    ''' </summary>
    Public Function tiEdgesFromPolygonZTin(ByVal binFileName As String, ByVal outFileName As String, _
     ByVal dFuzzy As Double, _
      ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer

        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(17693)
            End If
            Dim bRet As Boolean

            Dim oTin As New TinSurface
            iRet = oTin.createNPoints(binFileName, dFuzzy, oFrmRun)
            Dim sOption As String
            If iRet < 0 Then
                sOption = ResourceStrings.LRS(17766)
                iRet = oTin.wEdges(outFileName, sOption, oFrmRun)
            Else
                If bP = True Then oFrmRun.Close() : oFrmRun.Dispose()
                bRet = oTin.releaseTIN()
                tiEdgesFromPolygonZTin = eRet.ETR_ErrorOther
                Exit Function
            End If
            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If

            bRet = oTin.releaseTIN()

            Call System.GC.Collect()

            tiEdgesFromPolygonZTin = iRet
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(17773), False)
            tiEdgesFromPolygonZTin = eRet.ETR_ErrorOther
        End Try
    End Function

    ''' <summary>
    ''' Opens the input layer sLayerIn, creates the output layer sLayerOut from it, reads a TIN from
    ''' sInTinFullName, and has RasterAlgorithms.ETR_FeaturesTo3DTin combine the three using
    ''' bVertex. It returns eRet.OK or eRet.ETR_ErrorLayerNotExist from that call. It also returns
    ''' ETR_ErrorLayerNotExist when the output layer or the TIN cannot be made, and
    ''' eRet.ETR_ErrorOther on an exception.
    ''' </summary>
    Public Function tiFeaturesTo3DTin(ByVal sLayerIn As String, _
ByVal sInTinFullName As String, _
ByVal sLayerOut As String, _
ByVal bVertex As Boolean, _
ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer

        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(3949)
            End If
            Dim bRet As Boolean
            ' The constructor opens the input layer, so its handles have to be disposed even when
            ' creating the output layer fails.
            Dim oLayer As New clsLayer(sLayerIn)
            Dim oLayerOut As New clsLayer
            bRet = oLayerOut.createFromLayer(sLayerOut, oLayer)
            If bRet = False Then
                ' Each input handle is disposed only if it is not Nothing, and the layer is
                ' disposed before its data source.
                If oLayer.hLayer IsNot Nothing Then oLayer.hLayer.Dispose()
                If oLayer.hDS IsNot Nothing Then oLayer.hDS.Dispose()
                If bP = True Then oFrmRun.Close() : oFrmRun.Dispose()
                tiFeaturesTo3DTin = eRet.ETR_ErrorLayerNotExist
                Exit Function
            End If


            Dim oTin As New TinSurface
            bRet = oTin.readTin(sInTinFullName, oFrmRun)
            If bRet = False Then
                ' Here all four handles are disposed without Nothing checks, the window is closed
                ' and the surface released. A TIN read failure is reported with the same
                ' ETR_ErrorLayerNotExist code as a layer failure.
                oLayer.hLayer.Dispose() : oLayer.hDS.Dispose()
                oLayerOut.hLayer.Dispose() : oLayerOut.hDS.Dispose()
                If bP = True Then oFrmRun.Close() : oFrmRun.Dispose()
                bRet = oTin.releaseTIN()
                tiFeaturesTo3DTin = eRet.ETR_ErrorLayerNotExist
                Exit Function
            End If

            ' The Boolean from ETR_FeaturesTo3DTin is mapped to an eRet code, and the cleanup
            ' below runs whichever way it went.
            bRet = RasterAlgorithms.ETR_FeaturesTo3DTin(oLayer, oTin, oLayerOut, bVertex)
            If bRet = False Then
                iRet = eRet.ETR_ErrorLayerNotExist
            Else
                iRet = eRet.OK
            End If
            ' The input layer is released first. The output layer is synced with SyncToDisk while
            ' its handle is still open, and is then disposed, layer before data source.
            oLayer.hLayer.Dispose() : oLayer.hDS.Dispose()

            Dim i As Integer
            i = oLayerOut.hLayer.SyncToDisk()
            oLayerOut.hLayer.Dispose()
            oLayerOut.hDS.Dispose()

            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If


            bRet = oTin.releaseTIN()

            Call System.GC.Collect()

            tiFeaturesTo3DTin = iRet
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(15994), False)
            tiFeaturesTo3DTin = eRet.ETR_ErrorOther
        End Try
    End Function

    ''' <summary>
    ''' The TIN-from-points variant of tiFeaturesTo3DTin: the surface comes from createNPoints on
    ''' binFileName with dFuzzy, not from readTin. A non-negative build result, or False from
    ''' ETR_FeaturesTo3DTin, returns eRet.ETR_ErrorLayerNotExist after cleanup.
    ''' </summary>
    Public Function tiFeaturesTo3DETTin(ByVal sLayerIn As String, _
ByVal binFileName As String, _
ByVal sLayerOut As String, _
ByVal bVertex As Boolean, _
ByVal dFuzzy As Double, _
ByVal bP As Boolean, ByVal hW As Integer) As Integer
        Dim iRet As Integer
        Dim lX As Integer
        Dim lY As Integer

        Dim oFrmRun As frmRun = Nothing
        Try
            If bP = True Then
                Call Utilities.ETR_GetFormPos(hW, lX, lY)
                oFrmRun = New frmRun
                oFrmRun.Left = lX : oFrmRun.Top = lY
                oFrmRun.titleText = ResourceStrings.LRS(3949)
            End If
            Dim bRet As Boolean
            Dim oLayer As New clsLayer(sLayerIn)
            Dim oLayerOut As New clsLayer
            bRet = oLayerOut.createFromLayer(sLayerOut, oLayer)
            ' If the output layer cannot be created, the function returns ETR_ErrorLayerNotExist
            ' at once, before any TIN work.
            If bRet = False Then
                tiFeaturesTo3DETTin = eRet.ETR_ErrorLayerNotExist
                Exit Function
            End If

            Dim oTin As New TinSurface
            iRet = oTin.createNPoints(binFileName, dFuzzy, oFrmRun)
            ' Any negative createNPoints result lets ETR_FeaturesTo3DTin run. Otherwise both
            ' layers, the window and the surface are released and ETR_ErrorLayerNotExist is
            ' returned.
            If iRet < 0 Then
                bRet = RasterAlgorithms.ETR_FeaturesTo3DTin(oLayer, oTin, oLayerOut, bVertex)
            Else
                oLayer.hLayer.Dispose() : oLayer.hDS.Dispose()
                oLayerOut.hLayer.Dispose() : oLayerOut.hDS.Dispose()
                If bP = True Then oFrmRun.Close() : oFrmRun.Dispose()
                bRet = oTin.releaseTIN()
                tiFeaturesTo3DETTin = eRet.ETR_ErrorLayerNotExist
                Exit Function
            End If
            ' A failed transfer still syncs the output layer before its handles are disposed, so
            ' any partial output is written before the function returns ETR_ErrorLayerNotExist.
            If bRet = False Then
                oLayer.hLayer.Dispose() : oLayer.hDS.Dispose()
                Call oLayerOut.hLayer.SyncToDisk()
                oLayerOut.hLayer.Dispose() : oLayerOut.hDS.Dispose()
                If bP = True Then oFrmRun.Close() : oFrmRun.Dispose()
                bRet = oTin.releaseTIN()
                tiFeaturesTo3DETTin = eRet.ETR_ErrorLayerNotExist
                Exit Function
            End If
            ' Reaching this point means ETR_FeaturesTo3DTin returned True, so iRet becomes
            ' eRet.OK.
            If bRet = False Then
                iRet = eRet.ETR_ErrorLayerNotExist
            Else
                iRet = eRet.OK
            End If

            ' The success-path cleanup matches tiFeaturesTo3DTin: the input layer, then the output
            ' sync and disposal, the window, the surface release and the forced collection.
            oLayer.hLayer.Dispose() : oLayer.hDS.Dispose()

            Dim i As Integer
            i = oLayerOut.hLayer.SyncToDisk()
            oLayerOut.hLayer.Dispose()
            oLayerOut.hDS.Dispose()

            If bP = True Then
                oFrmRun.Close()
                oFrmRun.Dispose()
            End If


            bRet = oTin.releaseTIN()

            Call System.GC.Collect()

            tiFeaturesTo3DETTin = iRet
        Catch ex As System.Exception
            Call Utilities.ETR_WriteLogEntry(ex.Message, ResourceStrings.LRS(15994), False)
            tiFeaturesTo3DETTin = eRet.ETR_ErrorOther
        End Try
    End Function

End Module
End Namespace
