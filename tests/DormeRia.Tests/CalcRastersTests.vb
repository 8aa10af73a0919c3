''' <summary>
''' The raster calculator behind its licence gate: RasterTools.ETR_CalcRasters with the rasters
''' giCalcRasters opens. The output driver is chosen by a hidden string, so every run ends before
''' an output file exists; the log tells how far the expression got.
''' </summary>
Public Class CalcRastersTests

    ''' <summary>
    ''' A good expression (two inputs, a function of MathFunctions, typed in upper case) passes the
    ''' parser's trial evaluation and stops at the output creation (ra_err_13); an unknown name
    ''' fails in the parser and is logged with the parser's message.
    ''' </summary>
    <Theory>
    <InlineData("SQUARE(r) + S", "ra_err_13")>
    <InlineData("square(r) + q", """q""")>
    Public Sub CalcRastersLogsWhereTheExpressionStops(ByVal sExpression As String, ByVal sExpected As String)
        Dim sDir As String = TestData.NewTempDir()
        Dim rA As New clsRaster(TestData.WriteGeoTiff(IO.Path.Combine(sDir, "a.tif"), New Single(,) {{1, 2}, {3, 4}}, 0, 0, 10, -9999))
        Dim rB As New clsRaster(TestData.WriteGeoTiff(IO.Path.Combine(sDir, "b.tif"), New Single(,) {{4, 3}, {2, 1}}, 0, 0, 10, -9999))
        Dim sOut As String = IO.Path.Combine(sDir, "out.tif")
        Dim sLog As String = IO.Path.Combine(IO.Path.GetTempPath(), ResourceStrings.GetString(6121))
        Dim iBefore As Integer = If(IO.File.Exists(sLog), IO.File.ReadAllLines(sLog).Length, 0)
        Dim sMessage As String = If(sExpected = "ra_err_13", ResourceText.ResourceManager.GetString(sExpected), sExpected)
        Dim sTitle As String = ResourceStrings.GetString(6433) & ResourceText.ResourceManager.GetString("ra_err_11")

        Assert.False(RasterTools.ETR_CalcRasters(sOut, rA, rB, Nothing, Nothing, sExpression, Nothing))

        Assert.Contains(IO.File.ReadAllLines(sLog).Skip(iBefore), Function(l) l.Contains(sMessage) AndAlso l.EndsWith(sTitle))
        Assert.False(IO.File.Exists(sOut))
    End Sub

End Class
