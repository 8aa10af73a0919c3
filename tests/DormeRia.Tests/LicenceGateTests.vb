''' <summary>
''' The licence gate of the gi* jobs. The common library's stand-in knows no licensed state, so a
''' job on good input stops at its gate: it returns 0 and StopRun leaves the stop message in the log.
''' </summary>
Public Class LicenceGateTests

    <Fact>
    Public Sub CalcRastersStopsAtGateAndLogsTheStop()
        Dim sDir As String = TestData.NewTempDir()
        Dim sIn As String = TestData.WriteGeoTiff(IO.Path.Combine(sDir, "a.tif"), New Single(,) {{1, 2}, {3, 4}}, 0, 0, 10)
        Dim sOut As String = IO.Path.Combine(sDir, "out.tif")
        Dim sLog As String = IO.Path.Combine(IO.Path.GetTempPath(), ResourceStrings.GetString(6121))
        Dim iBefore As Integer = If(IO.File.Exists(sLog), IO.File.ReadAllLines(sLog).Length, 0)

        Assert.Equal(0, gCommon.giCalcRasters(sIn, "", "", "", sOut, "r + 1", False, 0))

        Dim sStop As String = ResourceStrings.GetString(494) & ResourceStrings.GetString(6433) & "StopRun"
        Assert.Contains(IO.File.ReadAllLines(sLog).Skip(iBefore), Function(l) l.StartsWith(sStop))
        Assert.False(IO.File.Exists(sOut))
    End Sub

End Class
