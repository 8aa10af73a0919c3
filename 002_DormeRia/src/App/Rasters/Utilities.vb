' Shared helpers for the raster code: a log writer, Win32 window-rectangle declarations, and size
' and recursion limits. ETR_WriteLogEntry builds the log path from GetLogFolder and a resource
' string, and creates the file with a header when it is absent. It then appends one line per call
' holding the message and function name, with date and time when bDate is set. Failures are
' reported by a message box and a False return.
Option Strict Off
Option Explicit On
Imports System.IO

Namespace App.Rasters
Partial Module Utilities
    Public Const BufferLimit As Integer = 4194304
    Public RecursionDepth As Integer

    Public Declare Function GetWindowRect Lib "user32.dll" (ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer
    Private Declare Function GetDesktopWindow Lib "user32.dll" () As Integer

    Public MaxRecursionDepth As Integer = 2000

    Public Function ETR_WriteLogEntry(ByRef sMessage As String, ByRef sFunction As String, ByRef bDate As Boolean) As Boolean
        Try
            Dim logDir As DirectoryInfo
            Dim logFile As FileInfo
            Dim logFolder As String = GetLogFolder()
            Dim logPath As String = logFolder & ResourceStrings.GetString(6121)

            logDir = New DirectoryInfo(logFolder)
            ' The And with the ReadOnly flag is nonzero only when that attribute is set on the
            ' folder; nothing is written then.
            If (logDir.Attributes And FileAttributes.ReadOnly) > 0 Then
                MsgBox(ResourceStrings.GetString(6150), MsgBoxStyle.OkOnly)
                ETR_WriteLogEntry = False
                Exit Function
            End If

            logFile = New FileInfo(logPath)
            If Not logFile.Exists Then
                Using sw As StreamWriter = File.CreateText(logPath)
                    sw.WriteLine(ResourceStrings.GetString(6223) & CStr(Today) & ResourceStrings.GetString(6258) & CStr(TimeOfDay))
                    sw.WriteLine(ResourceStrings.GetString(6275))
                    sw.Close()
                End Using
                ' FileInfo is rebuilt so that the read-only check below sees the file just
                ' created.
                logFile = New FileInfo(logPath)
            End If

            If logFile.IsReadOnly Then
                MsgBox(ResourceStrings.GetString(6384), MsgBoxStyle.OkOnly)
                ETR_WriteLogEntry = False
                Exit Function
            End If

            Using sw As StreamWriter = File.AppendText(logPath)
                If bDate Then
                    sw.WriteLine(sMessage & ResourceStrings.GetString(6433) & sFunction & ResourceStrings.GetString(6438) & CStr(Today) & ResourceStrings.GetString(6258) & CStr(TimeOfDay))
                Else
                    sw.WriteLine(sMessage & ResourceStrings.GetString(6433) & sFunction)
                End If
                sw.Close()
            End Using
            ETR_WriteLogEntry = True
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(6455), MsgBoxStyle.OkOnly)
            ETR_WriteLogEntry = False
        End Try
    End Function

    ''' <summary>
    ''' The field order Left, Top, Right, Bottom matches the Win32 RECT layout that GetWindowRect
    ''' fills through its ByRef argument.
    ''' </summary>
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure
End Module
End Namespace
