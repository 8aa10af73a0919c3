Option Strict Off
Option Explicit On

Namespace App.Rasters
Partial Module RasterUtilities
    ''' <summary>
    ''' Reads the nodata values of band iBand of the input and the output raster into fNoData and
    ''' fNewNoData (as Single, the cell type the copy works in). Returns True when they differ, so
    ''' that the caller writes input cells equal to fNoData as fNewNoData.
    ''' </summary>
    Public Function ETR_CompareNoData(ByRef inRaster As clsRaster, ByRef outRaster As clsRaster, ByVal iBand As Integer, _
                                      ByRef fNoData As Single, ByRef fNewNoData As Single) As Boolean
        fNoData = CSng(inRaster.bandList(iBand).noDataValue)
        fNewNoData = CSng(outRaster.bandList(iBand).noDataValue)
        Return fNoData <> fNewNoData
    End Function
End Module
End Namespace
