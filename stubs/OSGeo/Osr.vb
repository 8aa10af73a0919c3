' Stand-in for GDAL's C# bindings, namespace OSGeo.OSR: the spatial reference members the project
' calls, handed on to Debian's libgdal.so.32 (OSR C API).
Namespace OSGeo.OSR

''' <summary>
''' A spatial reference borrowed from a layer (Layer.GetSpatialRef); passed on to
''' DataSource.CreateLayer or written out as WKT.
''' </summary>
Public Class SpatialReference
    Private ReadOnly _h As IntPtr
    Private ReadOnly _parent As OSGeo.OGR.Layer

    Friend Sub New(ByVal h As IntPtr, ByVal parent As OSGeo.OGR.Layer)
        _h = h
        _parent = parent
    End Sub

    Friend ReadOnly Property Handle As IntPtr
        Get
            Dim p As IntPtr = _parent.Handle
            Return _h
        End Get
    End Property

    ''' <summary>
    ''' OSRExportToWkt; the native string is freed after copying.
    ''' </summary>
    Public Function ExportToWkt(ByRef argout As String) As Integer
        Dim p As IntPtr = IntPtr.Zero
        GdalApi.Reset()
        Dim r As Integer = GdalApi.OSRExportToWkt(Handle, p)
        Try
            argout = GdalApi.PtrToText(p)
        Finally
            If p <> IntPtr.Zero Then GdalApi.VSIFree(p)
        End Try
        Return GdalApi.CheckOgr(r)
    End Function
End Class

End Namespace
