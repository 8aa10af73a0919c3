''' <summary>
''' Example host of an installer assembly, doing installutil's part (Mono's installutil calls Install
''' even for /u): loads the assembly, makes each class marked RunInstaller(True) and calls its Install
''' or Uninstall with a state dictionary.
''' Usage: InstallHost.exe install|uninstall &lt;assembly&gt;
''' </summary>
Public Module InstallHost

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("Usage: InstallHost.exe install|uninstall <assembly>")
            Return 1
        End If

        Return Run(args(0), args(1))
    End Function

    ''' <summary>
    ''' Runs the installers of the assembly at <paramref name="sAssembly"/>: sWord "install" calls
    ''' Install, "uninstall" calls Uninstall. Returns 0, or 1 for another word.
    ''' </summary>
    Public Function Run(ByVal sWord As String, ByVal sAssembly As String) As Integer
        Dim bInstall As Boolean
        Select Case sWord.ToLower()
            Case "install" : bInstall = True
            Case "uninstall" : bInstall = False
            Case Else
                Console.Error.WriteLine("Unknown word " & sWord & ": install or uninstall")
                Return 1
        End Select

        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(sAssembly)

        For Each t As Type In asm.GetTypes()
            If t.IsAbstract OrElse Not GetType(System.Configuration.Install.Installer).IsAssignableFrom(t) Then Continue For
            Dim att As System.ComponentModel.RunInstallerAttribute = _
                CType(Attribute.GetCustomAttribute(t, GetType(System.ComponentModel.RunInstallerAttribute)), System.ComponentModel.RunInstallerAttribute)
            If att Is Nothing OrElse Not att.RunInstaller Then Continue For

            Dim inst As System.Configuration.Install.Installer = CType(Activator.CreateInstance(t), System.Configuration.Install.Installer)
            If bInstall Then
                inst.Install(New Hashtable)
            Else
                inst.Uninstall(New Hashtable)
            End If
        Next

        Return 0
    End Function

End Module
