Namespace App.Rasters
Partial Module RasterFunctions
    ''' <summary>
    ''' The median of the values, as ETR_GetStats computes it (the mean of the two middle values
    ''' for an even count). An empty list raises an exception.
    ''' </summary>
    Function ETR_GetMedian(ByVal values As List(Of Single)) As Double
        Return ETR_GetStats(values).dMedian
    End Function
End Module
End Namespace
