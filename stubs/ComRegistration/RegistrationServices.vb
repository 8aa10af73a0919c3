' Stand-in for System.Runtime.InteropServices.RegistrationServices (COM registration of a .NET assembly),
' whose RegisterAssembly and UnregisterAssembly Mono does not implement. It is compiled into
' 005_RegisterETS63 and sits in its root namespace, so Installer1's "New RegistrationServices" finds it
' before the System type. It writes and removes the same COM record (HKEY_CLASSES_ROOT\CLSID and ProgId
' keys) in the registry, which Mono keeps under ~/.mono/registry (or MONO_REGISTRY_PATH).

''' <summary>
''' Registers and unregisters an assembly's COM-creatable classes in the registry.
''' </summary>
Friend Class RegistrationServices

    ''' <summary>
    ''' Writes the COM record of each COM-creatable class of <paramref name="assembly"/>; True when it
    ''' had any. With SetCodeBase the record also holds the assembly's file location.
    ''' </summary>
    Public Function RegisterAssembly(ByVal assembly As System.Reflection.Assembly, ByVal flags As System.Runtime.InteropServices.AssemblyRegistrationFlags) As Boolean
        Dim types As Type() = GetComTypes(assembly)

        For Each t As Type In types
            Dim sClsid As String = GetClsid(t).ToString("B").ToUpper()
            Dim sProgId As String = System.Runtime.InteropServices.Marshal.GenerateProgIdForType(t)

            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey("CLSID\" & sClsid)
                key.SetValue("", t.FullName)
                Using server As Microsoft.Win32.RegistryKey = key.CreateSubKey("InprocServer32")
                    server.SetValue("", "mscoree.dll")
                    server.SetValue("ThreadingModel", "Both")
                    server.SetValue("Class", t.FullName)
                    server.SetValue("Assembly", assembly.FullName)
                    server.SetValue("RuntimeVersion", assembly.ImageRuntimeVersion)
                    If (flags And System.Runtime.InteropServices.AssemblyRegistrationFlags.SetCodeBase) <> 0 Then
                        server.SetValue("CodeBase", assembly.CodeBase)
                    End If
                End Using
                If sProgId <> "" Then key.CreateSubKey("ProgId").SetValue("", sProgId)
            End Using

            If sProgId <> "" Then
                Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(sProgId)
                    key.SetValue("", t.FullName)
                    key.CreateSubKey("CLSID").SetValue("", sClsid)
                End Using
            End If
        Next

        Return types.Length > 0
    End Function

    ''' <summary>
    ''' Removes the COM record of each COM-creatable class of <paramref name="assembly"/>; True when it
    ''' had any.
    ''' </summary>
    Public Function UnregisterAssembly(ByVal assembly As System.Reflection.Assembly) As Boolean
        Dim types As Type() = GetComTypes(assembly)

        For Each t As Type In types
            Dim sProgId As String = System.Runtime.InteropServices.Marshal.GenerateProgIdForType(t)
            Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree("CLSID\" & GetClsid(t).ToString("B").ToUpper(), False)
            If sProgId <> "" Then Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree(sProgId, False)
        Next

        Return types.Length > 0
    End Function

    ' COM-creatable: a visible, concrete, non-generic class with a public parameterless constructor
    ' that ComVisible (on the class, else on the assembly; True when unset) does not hide.
    Private Function GetComTypes(ByVal assembly As System.Reflection.Assembly) As Type()
        Dim lst As New List(Of Type)

        For Each t As Type In assembly.GetTypes()
            If Not t.IsClass OrElse Not t.IsVisible OrElse t.IsAbstract OrElse t.ContainsGenericParameters Then Continue For
            If t.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For

            Dim vis As System.Runtime.InteropServices.ComVisibleAttribute = _
                CType(Attribute.GetCustomAttribute(t, GetType(System.Runtime.InteropServices.ComVisibleAttribute)), System.Runtime.InteropServices.ComVisibleAttribute)
            If vis Is Nothing Then
                vis = CType(Attribute.GetCustomAttribute(assembly, GetType(System.Runtime.InteropServices.ComVisibleAttribute)), System.Runtime.InteropServices.ComVisibleAttribute)
            End If
            If vis IsNot Nothing AndAlso Not vis.Value Then Continue For

            lst.Add(t)
        Next

        Return lst.ToArray()
    End Function

    ' The class's Guid attribute, else a GUID made from its full name and its assembly's name (Mono's
    ' Marshal.GenerateGuidForType gives an empty GUID).
    Private Function GetClsid(ByVal t As Type) As Guid
        If t.GUID <> Guid.Empty Then Return t.GUID

        Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Return New Guid(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(t.FullName & "," & t.Assembly.GetName().Name)))
        End Using
    End Function

End Class
