Namespace App.Rasters
Partial Module RasterTools

    ''' <summary>
    ''' Messages and log titles of the raster calculator (ResourceText.resx, base name
    ''' "DormeRia.Resources").
    ''' </summary>
    Private ReadOnly Property RM() As Global.System.Resources.ResourceManager
        Get
            Return ResourceText.ResourceManager
        End Get
    End Property

End Module
End Namespace
