Imports Win32 = Microsoft.Win32
Imports System.Reflection
Module Utils
    '----------------------------------------------------------
    Friend Function ET_GetArcGISVersion() As String
        Dim rv As Object
        Dim sV As String
        rv = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ESRI\ArcGIS", "RealVersion", Nothing)
        sV = CStr(rv)
        Return sV
    End Function
    '----------------------------------------------------------
    Friend Function ET_GetArcGISInstallDir() As String
        Dim rv As Object
        ' Install and Uninstall compare against this exact "xxx" to pick the fallback tool path.
        ' It is returned when the registry read throws or finds no value.
        Dim sV As String = "xxx"
        Try
            rv = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ESRI\ArcGIS", "InstallDir", Nothing)
            If rv IsNot Nothing Then sV = CStr(rv)
            Return sV
        Catch ex As Exception
            Return "xxx"
        End Try
    End Function
End Module
