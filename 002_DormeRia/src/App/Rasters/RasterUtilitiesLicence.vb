Namespace App.Rasters
''' <summary>
''' What a tool does when it stops at the licence gate. The tools run in batch, so the stop is
''' written to the log and the progress window is closed; no message box is opened.
''' </summary>
Partial Module RasterUtilities

    ''' <summary>
    ''' The stop message the gCommon_H tools hand to ETR_RasterSetEnv at their gate; the same
    ''' hidden string (494) the gCommon tools hand to StopRun.
    ''' </summary>
    Public ReadOnly Property ETR_RasterProjection As String
        Get
            Return ResourceStrings.GetString(494)
        End Get
    End Property

    ''' <summary>
    ''' Stops a gCommon tool at the licence gate: logs sMessage and closes the progress window
    ''' (frmProg is Nothing afterwards). Returns True once the stop is logged.
    ''' </summary>
    Public Function StopRun(ByVal sMessage As String, ByRef frmProg As DormeRia.frmRun) As Boolean
        If Not frmProg Is Nothing Then
            frmProg.Close()
            frmProg.Dispose()
            frmProg = Nothing
        End If
        Return Utilities.ETR_WriteLogEntry(sMessage, "StopRun", True)
    End Function

    ''' <summary>
    ''' The same stop for the gCommon_H tools, which pass ETR_RasterProjection.
    ''' </summary>
    Public Function ETR_RasterSetEnv(ByVal sMessage As String, ByRef frmProg As DormeRia.frmRun) As Boolean
        Return StopRun(sMessage, frmProg)
    End Function

End Module
End Namespace
