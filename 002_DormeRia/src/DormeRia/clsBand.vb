' Wraps a GDAL raster band together with cached copies of its data type and no-data value, which
' are filled in by whichever constructor is used.
Imports OSGeo.GDAL
Namespace DormeRia
    Public Class clsBand

        Protected _band As OSGeo.GDAL.Band  'A gdal.Band object
        Protected _dataType As OSGeo.GDAL.DataType
        Protected _noDataValue As Double
        Protected _hasNoDataValue As Integer

        Public Sub New(ByRef inBand As OSGeo.GDAL.Band)
            _band = inBand
            _dataType = _band.DataType
            ' GDAL writes the band's no-data value and a flag into the two fields; the flag is
            ' nonzero only when the band defines one.
            _band.GetNoDataValue(_noDataValue, _hasNoDataValue)
        End Sub
        Public Sub New(ByRef inBand As OSGeo.GDAL.Band, ByVal dNoData As Double)
            _band = inBand
            _dataType = _band.DataType
            _noDataValue = dNoData
            Dim eResult As OSGeo.GDAL.CPLErr

            ' This constructor both caches the value and writes it to the band itself.
            eResult = _band.SetNoDataValue(dNoData)
        End Sub
        ''' <summary>
        ''' The setters change only the cached fields. Assigning a new band does not refresh
        ''' dataType or noDataValue, and setting noDataValue does not update the band.
        ''' </summary>
        Public Property Band() As OSGeo.GDAL.Band
            Get
                Return _band
            End Get
            Set(ByVal value As OSGeo.GDAL.Band)
                _band = value
            End Set
        End Property
        Public Property dataType() As OSGeo.GDAL.DataType
            Get
                Return _dataType
            End Get
            Set(ByVal value As OSGeo.GDAL.DataType)
                _dataType = value
            End Set
        End Property
        Public Property noDataValue() As Double
            Get
                Return _noDataValue
            End Get
            Set(ByVal value As Double)
                _noDataValue = value
            End Set
        End Property
    End Class
End Namespace
