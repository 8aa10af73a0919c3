' Stand-in for GDAL's C# bindings, namespace OSGeo.GDALConst. The project imports the namespace
' but uses none of its constants, so only the type that carries them is here.
Namespace OSGeo.GDALConst

''' <summary>
''' Holder of GDAL's constants; none are called.
''' </summary>
Public NotInheritable Class GdalConst
    Private Sub New()
    End Sub
End Class

End Namespace
