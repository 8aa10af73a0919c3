''' <summary>
''' Runs GeoTools.exe as its own process under mono, as the README's start command does, and reads
''' its exit code. The system keeps only the low 8 bits of a process exit code, so the codes are
''' compared through ExitStatus (-1 arrives as 255, 1000099 as 163).
''' </summary>
Public Class ToolRunnerTests

    ''' <summary>
    ''' A 10 x 10 square at z 1 with a peak of 5 in its centre.
    ''' </summary>
    Private Shared ReadOnly SquareWithPeak As Double(,) = New Double(,) {{100, 100, 1}, {110, 100, 1}, {110, 110, 1}, {100, 110, 1}, {105, 105, 5}}

    Private Shared Function ExitStatus(ByVal iCode As Integer) As Integer
        Return iCode And &HFF
    End Function

    ''' <summary>
    ''' Starts GeoTools.exe (copied beside the tests) with the given arguments and returns its exit
    ''' code.
    ''' </summary>
    Private Shared Function RunGeoTools(ParamArray args() As String) As Integer
        Dim sExe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GeoTools.exe")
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
    Public Sub PolygonZTinToolWritesTrianglesAndExitsWithOK()
        Dim sDir As String = TestData.NewTempDir()
        Dim sPoints As String = TestData.WritePointBin(IO.Path.Combine(sDir, "pts.bin"), SquareWithPeak, True)
        Dim sOut As String = IO.Path.Combine(sDir, "tri.bin")
        Assert.Equal(ExitStatus(-1), RunGeoTools(CStr(lsp.etEsriPT2ASCII), sPoints & "," & sOut & ",0.0", "False", "0"))
        Assert.Equal(4, TestData.ReadLineBin(sOut, True).Count)
    End Sub

    <Fact>
    Public Sub FeaturesTo3DETTinToolDrapesOnTheTinOfAPointFile()
        Dim sDir As String = TestData.NewTempDir()
        Dim sPoints As String = TestData.WritePointBin(IO.Path.Combine(sDir, "pts.bin"), SquareWithPeak, True)
        Dim sLayer As String = TestData.WritePointShapefile(IO.Path.Combine(sDir, "p.shp"), New Double(,) {{105, 105}})
        Dim sOut As String = IO.Path.Combine(sDir, "p3d.shp")
        Assert.Equal(ExitStatus(-1), RunGeoTools(CStr(lsp.etFeaturesTo3DETTin), sLayer & "," & sPoints & "," & sOut & ",True,0", "False", "0"))
        Assert.True(IO.File.Exists(sOut))
    End Sub

    <Fact>
    Public Sub WrongArgumentCountExitsWith1000099()
        Assert.Equal(ExitStatus(1000099), RunGeoTools(CStr(lsp.etEsriPT2ASCII), "a,b,1", "False"))
    End Sub

    <Fact>
    Public Sub WrongParameterCountExitsWith1000099()
        Dim sOut As String = IO.Path.Combine(TestData.NewTempDir(), "out.bin")
        Assert.Equal(ExitStatus(1000099), RunGeoTools(CStr(lsp.etEsriPT2ASCII), "a.bin," & sOut, "False", "0"))
        Assert.False(IO.File.Exists(sOut))
    End Sub

End Class
