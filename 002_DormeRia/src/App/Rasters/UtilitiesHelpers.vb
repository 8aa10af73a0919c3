Option Strict Off
Option Explicit On

Namespace App.Rasters
Partial Module Utilities

#Region "Progress steps"

    ''' <summary>
    ''' Splits a progress range into steps: iMax is iTotal and iStep a power of ten a tenth of
    ''' iTotal's order of magnitude, at least 1. 100 gives 10 steps of 10; 5000 gives steps of 100;
    ''' anything below 100 gives steps of 1. The bar runs from 0 to iMax and callers advance it in
    ''' multiples of iStep.
    ''' </summary>
    Public Sub ETR_InitSteps(ByVal iTotal As Integer, ByRef iMax As Integer, ByRef iStep As Integer)
        Dim c As Double
        iMax = iTotal
        iStep = 1
        If iTotal > 0 Then
            c = Math.Floor(Math.Log10(iTotal))
            If c > 1 Then iStep = CInt(10 ^ (c - 1))
        End If
    End Sub

    ''' <summary>
    ''' Same as ETR_InitSteps.
    ''' </summary>
    Public Sub ETR_BarValues(ByVal iTotal As Integer, ByRef iMax As Integer, ByRef iStep As Integer)
        ETR_InitSteps(iTotal, iMax, iStep)
    End Sub

    ''' <summary>
    ''' Same as ETR_InitSteps.
    ''' </summary>
    Public Sub ETR_SmartPercentage(ByVal iTotal As Integer, ByRef iMax As Integer, ByRef iStep As Integer)
        ETR_InitSteps(iTotal, iMax, iStep)
    End Sub

    ''' <summary>
    ''' Same as ETR_InitSteps.
    ''' </summary>
    Public Sub GetProgressInterval(ByVal iTotal As Integer, ByRef iMax As Integer, ByRef iStep As Integer)
        ETR_InitSteps(iTotal, iMax, iStep)
    End Sub

    ''' <summary>
    ''' Same as ETR_InitSteps.
    ''' </summary>
    Public Sub GetProgressStep(ByVal iTotal As Integer, ByRef iMax As Integer, ByRef iStep As Integer)
        ETR_InitSteps(iTotal, iMax, iStep)
    End Sub

    ''' <summary>
    ''' Same as ETR_InitSteps.
    ''' </summary>
    Public Sub InitProgressIncrement(ByVal iTotal As Integer, ByRef iMax As Integer, ByRef iStep As Integer)
        ETR_InitSteps(iTotal, iMax, iStep)
    End Sub

    ''' <summary>
    ''' Same as ETR_InitSteps.
    ''' </summary>
    Public Sub getStep(ByVal iTotal As Integer, ByRef iMax As Integer, ByRef iStep As Integer)
        ETR_InitSteps(iTotal, iMax, iStep)
    End Sub

#End Region

#Region "Error location"

    ''' <summary>
    ''' Text that tells where the exception being handled was caught, to append to its message in
    ''' the log: " @ Module.Method line N" (the line only when the debug symbols give one). It
    ''' reads the exception from Err, which every Catch block sets, so it must be called inside
    ''' the Catch block; elsewhere it returns "".
    ''' </summary>
    Public Function GetErrorDetails() As String
        Try
            Dim ex As Exception = Err.GetException()
            If ex Is Nothing Then Return String.Empty
            Dim st As New System.Diagnostics.StackTrace(ex, True)
            If st.FrameCount = 0 Then Return String.Empty
            ' The last frame of the exception's trace is the method whose Catch block holds it.
            Dim sf As System.Diagnostics.StackFrame = st.GetFrame(st.FrameCount - 1)
            Dim mi As System.Reflection.MethodBase = sf.GetMethod()
            If mi Is Nothing Then Return String.Empty
            Dim sLoc As String = " @ " & mi.DeclaringType.Name & "." & mi.Name
            If sf.GetFileLineNumber() > 0 Then sLoc = sLoc & " line " & sf.GetFileLineNumber().ToString()
            Return sLoc
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Same as GetErrorDetails.
    ''' </summary>
    Public Function GetLineNumberString() As String
        Return GetErrorDetails()
    End Function

    ''' <summary>
    ''' Same as GetErrorDetails.
    ''' </summary>
    Public Function ETR_GetVBError() As String
        Return GetErrorDetails()
    End Function

    ''' <summary>
    ''' Same as GetErrorDetails.
    ''' </summary>
    Public Function ETR_GetStackTrace() As String
        Return GetErrorDetails()
    End Function

    ''' <summary>
    ''' Same as GetErrorDetails.
    ''' </summary>
    Public Function getStackTrace() As String
        Return GetErrorDetails()
    End Function

    ''' <summary>
    ''' Same as GetErrorDetails.
    ''' </summary>
    Public Function logSubLine() As String
        Return GetErrorDetails()
    End Function

    ''' <summary>
    ''' Same as GetErrorDetails.
    ''' </summary>
    Public Function gERRORDETAIL() As String
        Return GetErrorDetails()
    End Function

    ''' <summary>
    ''' Same as GetErrorDetails.
    ''' </summary>
    Public Function gsGetMethodName() As String
        Return GetErrorDetails()
    End Function

#End Region

#Region "Temp and log folders"

    ''' <summary>
    ''' The folder for temporary rasters: the system temp folder, without a trailing separator
    ''' (callers append the separator and the name from ETR_GetTempRasterName).
    ''' </summary>
    Public Function GetTempFolder() As String
        Return System.IO.Path.GetTempPath().TrimEnd(System.IO.Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' Same as GetTempFolder.
    ''' </summary>
    Public Function ETR_GetTempDirectory() As String
        Return GetTempFolder()
    End Function

    ''' <summary>
    ''' Same as GetTempFolder.
    ''' </summary>
    Public Function ETR_GetTempPath() As String
        Return GetTempFolder()
    End Function

    ''' <summary>
    ''' Same as GetTempFolder.
    ''' </summary>
    Public Function getTempDir() As String
        Return GetTempFolder()
    End Function

    ''' <summary>
    ''' The working directory where ETR_GetTempRasterName looks for free names: the temp folder.
    ''' </summary>
    Public Function ETR_GetProjectDir() As String
        Return GetTempFolder()
    End Function

    ''' <summary>
    ''' Same as GetTempFolder.
    ''' </summary>
    Public Function gTEMPFOLDERPER() As String
        Return GetTempFolder()
    End Function

    ''' <summary>
    ''' Same as GetTempFolder.
    ''' </summary>
    Public Function gsGetPath() As String
        Return GetTempFolder()
    End Function

    ''' <summary>
    ''' The folder of the log file that ETR_WriteLogEntry writes: the temp folder, here with its
    ''' trailing separator, as the log file name is appended to it directly.
    ''' </summary>
    Private Function GetLogFolder() As String
        Return GetTempFolder() & System.IO.Path.DirectorySeparatorChar
    End Function

#End Region

#Region "Window placement and options"

    ''' <summary>
    ''' Position for the progress form so that it sits centred over the window hW: x and y are
    ''' the centre of that window less half the form's size (153, 111). With hW 0, or a handle
    ''' that is no window of this program, the centre of the primary screen's working area is
    ''' used; without any screen x and y are 0.
    ''' </summary>
    Public Sub GetFormPosition(ByVal hW As Integer, ByRef x As Integer, ByRef y As Integer)
        Dim area As System.Drawing.Rectangle
        x = 0
        y = 0
        Try
            Dim owner As Control = Nothing
            If hW <> 0 Then owner = Control.FromHandle(New IntPtr(hW))
            If owner Is Nothing Then
                area = Screen.PrimaryScreen.WorkingArea
            Else
                area = owner.RectangleToScreen(owner.ClientRectangle)
            End If
            x = (area.Left + area.Right) \ 2 - 153
            y = (area.Top + area.Bottom) \ 2 - 111
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same as GetFormPosition.
    ''' </summary>
    Public Sub ETR_GetFormPos(ByVal hW As Integer, ByRef x As Integer, ByRef y As Integer)
        GetFormPosition(hW, x, y)
    End Sub

    ''' <summary>
    ''' Same as GetFormPosition.
    ''' </summary>
    Public Sub ETR_CenterFormOnTopWin(ByVal hW As Integer, ByRef x As Integer, ByRef y As Integer)
        GetFormPosition(hW, x, y)
    End Sub

    ''' <summary>
    ''' The user's option to shift a raster made from a layer by half a cell (the bAdd argument of
    ''' clsRaster.createFromLayer), read from the settings; False unless set.
    ''' </summary>
    Public Function gsGetACOption() As Boolean
        Return My.Settings.ACOption
    End Function

#End Region

End Module
End Namespace
