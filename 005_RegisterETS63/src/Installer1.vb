' Registers this assembly for COM when setup runs it as an installer, and registers the companion
' ETSurface63.dll with ArcGIS by running the ESRIRegAsm tool. Install and Uninstall take the same
' path. First comes the base installer step, then .NET COM registration through
' RegistrationServices. Next the tool is located from the registry install directory, or the
' common program files ArcGIS bin folder as a fallback. Finally the tool runs against the DLL
' found beside this assembly.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO

''' <summary>
''' RunInstaller(True) lets installer tools and setup custom actions discover this class and call
''' Install and Uninstall.
''' </summary>
<RunInstaller(True)> Public Class Installer1
    Inherits System.Configuration.Install.Installer

#Region " Component Designer generated code "

    Private components As System.ComponentModel.IContainer

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso Not components Is Nothing Then
                components.Dispose()
            End If
        Finally
            ' Sits in Finally so the base component is disposed even if disposing the container
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required for Designer support - do not modify
    'the following method
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#End Region

    Public Sub New()
        MyBase.New()

        'This call is required for Designer support.
        InitializeComponent()

    End Sub

    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)

        '--- register .NET assembly
        Dim registrationServices As RegistrationServices = New RegistrationServices
        ' SetCodeBase records the assembly's file path in the registry, so COM clients can load it
        ' from its install folder.
        registrationServices.RegisterAssembly(Me.GetType().Assembly, AssemblyRegistrationFlags.SetCodeBase)

        '--- register ESRI components in the component library
        Dim sArcGISVersion As String = ET_GetArcGISVersion()
        Dim sArcDir As String = ET_GetArcGISInstallDir()

        Dim sArcGISMainVersion As String = Left(ET_GetArcGISVersion(), 4)
        Dim ESRIRegAsm As String
        If sArcDir = "xxx" Then
            ESRIRegAsm = Chr(34) + System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonProgramFiles) + "\ArcGIS\bin\ESRIRegAsm.exe" + Chr(34)
        Else
            ' The registry value is appended directly, so it must already end with a path
            ' separator to form a valid path.
            ESRIRegAsm = sArcDir + "Bin\ESRIRegAsm.exe"
        End If

        Dim regFlags As String
        Dim assemblyPath = Me.GetType().Assembly.Location

        Dim path As String
        Dim inComFilename As String = ""
        path = System.IO.Path.GetDirectoryName(assemblyPath)
        inComFilename = "ETSurface63.dll"
        ' The DLL is expected in the same folder as this installer assembly.
        Dim inComFile = path + "\ETSurface63.dll"

        If (System.IO.File.Exists(inComFile)) Then
            ' For example, this yields /p:Desktop /s "C:\App\ETSurface63.dll"; the quotes keep
            ' paths with spaces as one argument.
            regFlags = "/p:" & "Desktop" & " /s " & Chr(34) & inComFile & Chr(34)
            ' Setup waits for registration to finish and fails if the tool reports an error.
            Using regProcess As Process = Process.Start(ESRIRegAsm, regFlags)
                regProcess.WaitForExit()
                If regProcess.ExitCode <> 0 Then
                    Throw New InstallException("ESRIRegAsm exited with code " & regProcess.ExitCode & " for " & inComFilename)
                End If
            End Using
        Else
            ' A missing DLL only shows a message, and Install still completes.
            MsgBox("File not found " & inComFilename)
        End If

    End Sub

    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        MyBase.Uninstall(savedState)

        '--- unregister .NET assembly
        Dim registrationServices As RegistrationServices = New RegistrationServices
        registrationServices.UnregisterAssembly(Me.GetType().Assembly)

        '--- unregister ESRI components in the component library
        Dim sArcGISVersion As String = ET_GetArcGISVersion()
        Dim sArcDir As String = ET_GetArcGISInstallDir()

        Dim sArcGISMainVersion As String = Left(ET_GetArcGISVersion(), 4)
        Dim ESRIRegAsm As String
        If sArcDir = "xxx" Then
            ESRIRegAsm = Chr(34) + System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonProgramFiles) + "\ArcGIS\bin\ESRIRegAsm.exe" + Chr(34)
        Else
            ESRIRegAsm = sArcDir + "Bin\ESRIRegAsm.exe"
        End If

        Dim regFlags As String
        Dim assemblyPath = Me.GetType().Assembly.Location

        Dim path As String
        Dim inComFilename As String = ""
        path = System.IO.Path.GetDirectoryName(assemblyPath)
        inComFilename = "ETSurface63.dll"
        Dim inComFile = path + "\ETSurface63.dll"

        If (System.IO.File.Exists(inComFile)) Then
            ' Same arguments as Install plus /u, which asks the tool to unregister.
            regFlags = "/p:" & "Desktop" & " /s /u " & Chr(34) & inComFile & Chr(34)
            Using unregProcess As Process = Process.Start(ESRIRegAsm, regFlags)
                ' The exit code is not inspected, so Uninstall proceeds whatever the tool reports.
                unregProcess.WaitForExit()
            End Using
        Else
            MsgBox("File not found " & inComFilename)
        End If

    End Sub
End Class
