''' <summary>
''' Runs GeoTools.exe as its own process under mono, as the README's start command does, and reads
''' its exit code. The system keeps only the low 8 bits of a process exit code, so the codes are
''' compared through ExitStatus (-1 arrives as 255, 1000099 as 163).
''' </summary>
Public Class ToolRunnerTests

    Private Shared Function ExitStatus(ByVal iCode As Integer) As Integer
        Return iCode And &HFF
    End Function

    ''' <summary>
    ''' Starts GeoTools.exe (copied beside the tests) with the given arguments and returns its exit
    ''' code.
    ''' </summary>
    Private Shared Function RunGeoTools(ParamArray args() As String) As Integer
        Dim sExe As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GeoTools.exe")
        Dim psi As New System.Diagnostics.ProcessStartInfo("mono")
        psi.Arguments = """" & sExe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)
            Assert.True(p.WaitForExit(120000), "GeoTools.exe did not end")
            Return p.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub WrongArgumentCountExitsWith1000099()
        Assert.Equal(ExitStatus(1000099), RunGeoTools(CStr(lsp.etEsriPT2ASCII), "a,b,1", "False"))
    End Sub

    <Fact>
    Public Sub WrongParameterCountExitsWith1000099()
        Dim sDir As String = NewFolder()
        Dim sOut As String = System.IO.Path.Combine(sDir, "out.bin")
        Assert.Equal(ExitStatus(1000099), RunGeoTools(CStr(lsp.etEsriPT2ASCII), "a.bin," & sOut, "False", "0"))
        Assert.False(System.IO.File.Exists(sOut))
    End Sub

    Private Shared Function NewFolder() As String
        Dim sDir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "geotools-" & Guid.NewGuid().ToString("N"))
        System.IO.Directory.CreateDirectory(sDir)
        Return sDir
    End Function

End Class
