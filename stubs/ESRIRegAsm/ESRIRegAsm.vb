' Stand-in for the GIS host's component registration tool (ESRIRegAsm.exe), which the installer
' 005_RegisterETS63 starts as "<InstallDir>Bin\ESRIRegAsm.exe /p:<product> /s [/u] <component dll>".
' The host's tool is a Windows program; this one records what it was asked to register or unregister:
' it appends its arguments, one run per line, to ESRIRegAsm.log beside itself.

''' <summary>
''' Appends this run's arguments to ESRIRegAsm.log in the folder of the program.
''' </summary>
Module ESRIRegAsm

    Function Main(ByVal args() As String) As Integer
        ' The installer names the program with "\" (Bin\ESRIRegAsm.exe); read as a path of this system.
        Dim sExe As String = System.Reflection.Assembly.GetEntryAssembly().Location.Replace("\"c, System.IO.Path.DirectorySeparatorChar)
        Dim sLog As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(sExe), "ESRIRegAsm.log")
        ' Arguments holding a blank are quoted again, so the line reads as the command was given.
        Dim parts As String() = Array.ConvertAll(args, Function(a) If(a.Contains(" "), Chr(34) & a & Chr(34), a))
        System.IO.File.AppendAllText(sLog, String.Join(" ", parts) & Environment.NewLine)
        Return 0
    End Function

End Module
