''' <summary>
''' Installer1's Install and Uninstall through the example host, with a private Mono registry whose
''' InstallDir points at the ESRIRegAsm stand-in, and ETSurface63.dll beside the installer assembly.
''' Run with MONO_IOMAP=all (the installer builds its paths with "\").
''' </summary>
Public Class InstallerTests

    <Fact>
    Public Sub InstallThenUninstall_StartsTheHostToolAndMakesThenRemovesTheComRecord()
        Dim sDir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ets63-" & Guid.NewGuid().ToString("N"))
        Dim sApp As String = System.IO.Path.Combine(sDir, "app")
        Dim sBin As String = System.IO.Path.Combine(sDir, "gis", "Bin")
        Dim sOut As String = AppDomain.CurrentDomain.BaseDirectory
        System.IO.Directory.CreateDirectory(sApp)
        System.IO.Directory.CreateDirectory(sBin)

        Try
            Dim sAsm As String = System.IO.Path.Combine(sApp, "RegisterETS63.dll")
            System.IO.File.Copy(System.IO.Path.Combine(sOut, "RegisterETS63.dll"), sAsm)
            System.IO.File.WriteAllBytes(System.IO.Path.Combine(sApp, "ETSurface63.dll"), New Byte() {})
            System.IO.File.Copy(System.IO.Path.Combine(sOut, "ESRIRegAsm.exe"), System.IO.Path.Combine(sBin, "ESRIRegAsm.exe"))
            ' Without the "\" mapping the installer would not find the component and would show a
            ' message box; stop here instead.
            Assert.True(System.IO.File.Exists(sApp & "\ETSurface63.dll"), "run with MONO_IOMAP=all")

            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", System.IO.Path.Combine(sDir, "registry"))
            Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ESRI\ArcGIS", "InstallDir", System.IO.Path.GetDirectoryName(sBin) & "/")
            Dim sComFile As String = sApp & "\ETSurface63.dll"
            Dim sLog As String = System.IO.Path.Combine(sBin, "ESRIRegAsm.log")

            Assert.Equal(0, InstallHost.InstallHost.Run("install", sAsm))
            Assert.Equal({"/p:Desktop /s " & sComFile}, WaitForLines(sLog, 1))
            Dim sClsid As String = CStr(Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("RegisterETS63.Installer1\CLSID").GetValue(""))
            Using server As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID\" & sClsid & "\InprocServer32")
                Assert.Equal("RegisterETS63.Installer1", server.GetValue("Class"))
                Assert.Equal(New Uri(sAsm).AbsoluteUri, server.GetValue("CodeBase"))
            End Using

            Assert.Equal(0, InstallHost.InstallHost.Run("uninstall", sAsm))
            Assert.Equal({"/p:Desktop /s " & sComFile, "/p:Desktop /s /u " & sComFile}, WaitForLines(sLog, 2))
            Assert.Null(Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("RegisterETS63.Installer1"))
            Assert.Null(Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID\" & sClsid))
        Finally
            System.IO.Directory.Delete(sDir, True)
        End Try
    End Sub

    ' Reads the tool's log lines, waiting up to 30 s for n of them.
    Private Function WaitForLines(ByVal sLog As String, ByVal n As Integer) As String()
        Dim lines As String() = {}
        For i As Integer = 1 To 300
            If System.IO.File.Exists(sLog) Then lines = System.IO.File.ReadAllLines(sLog)
            If lines.Length >= n Then Exit For
            System.Threading.Thread.Sleep(100)
        Next
        Return lines
    End Function

End Class
