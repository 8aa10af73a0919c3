Option Strict Off
Option Explicit On

' The progress-step, error-location and temp-folder helpers under the names that single modules
' call them by (without a qualifier). Each hands on to the one routine in Utilities.
Namespace App.Rasters
Partial Module RasterTools2
    ''' <summary>
    ''' Same as Utilities.ETR_InitSteps.
    ''' </summary>
    Public Sub SetProgressSteps(ByVal iTotal As Integer, ByRef iMax As Integer, ByRef iStep As Integer)
        Utilities.ETR_InitSteps(iTotal, iMax, iStep)
    End Sub
End Module

Partial Module RasterFlowTools
    ''' <summary>
    ''' Same as Utilities.ETR_InitSteps.
    ''' </summary>
    Public Sub SetupProgBar(ByVal iTotal As Integer, ByRef iMax As Integer, ByRef iStep As Integer)
        Utilities.ETR_InitSteps(iTotal, iMax, iStep)
    End Sub

    ''' <summary>
    ''' Same as Utilities.GetErrorDetails.
    ''' </summary>
    Public Function GetLineNum() As String
        Return Utilities.GetErrorDetails()
    End Function
End Module

Partial Module D8Flow
    ''' <summary>
    ''' Same as Utilities.ETR_InitSteps.
    ''' </summary>
    Public Sub ETR_GetProgressNumbers(ByVal iTotal As Integer, ByRef iMax As Integer, ByRef iStep As Integer)
        Utilities.ETR_InitSteps(iTotal, iMax, iStep)
    End Sub

    ''' <summary>
    ''' Same as Utilities.GetErrorDetails.
    ''' </summary>
    Public Function ETR_CurrentStackFrame() As String
        Return Utilities.GetErrorDetails()
    End Function
End Module

Partial Module RasterResampler
    ''' <summary>
    ''' Same as Utilities.ETR_InitSteps.
    ''' </summary>
    Public Sub ETR_Raster_SetProgressParams(ByVal iTotal As Integer, ByRef iMax As Integer, ByRef iStep As Integer)
        Utilities.ETR_InitSteps(iTotal, iMax, iStep)
    End Sub
End Module

Partial Module ViewshedTools
    ''' <summary>
    ''' Same as Utilities.ETR_InitSteps.
    ''' </summary>
    Public Sub ETR_CalculatePercent(ByVal iTotal As Integer, ByRef iMax As Integer, ByRef iStep As Integer)
        Utilities.ETR_InitSteps(iTotal, iMax, iStep)
    End Sub
End Module

Partial Module CostDistanceAlgorithms
    ''' <summary>
    ''' Separator between the temp workspace from ETR_GetWSTempFGDB and a temp raster name.
    ''' </summary>
    Public ReadOnly gDataSetSep As String = System.IO.Path.DirectorySeparatorChar

    ''' <summary>
    ''' Same as Utilities.GetErrorDetails.
    ''' </summary>
    Public Function ETR_GetErrorMsgLoc() As String
        Return Utilities.GetErrorDetails()
    End Function

    ''' <summary>
    ''' The workspace for temporary rasters: Utilities.GetTempFolder.
    ''' </summary>
    Public Function ETR_GetWSTempFGDB() As String
        Return Utilities.GetTempFolder()
    End Function
End Module
End Namespace
