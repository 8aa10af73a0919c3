' Wraps a GDAL raster dataset and keeps its grid description (pixel size, band count, data type,
' projection, geotransform, cell size and map bounds) in fields, next to a list of clsBand objects
' with one entry per band. An object gets this state in one of two ways: the path constructor
' opens an existing file, or a create or copy method runs on an object made with the parameterless
' constructor. Every create or copy path picks a driver from the file extension, sets the
' geotransform and projection, creates the file and wraps each band. Pixel work goes through
' readBlock and writeBlock, either on one whole-grid buffer or on rows or strips of rows when that
' buffer cannot be allocated. SaveStatistics and CloseDataset dispose the dataset, so they must be
' the last calls on an object.
Option Strict Off
Option Explicit On

Imports OSGeo.GDAL
Imports OSGeo.GDAL.Gdal
Imports OSGeo.GDAL.Driver
Imports OSGeo.GDAL.Band
Imports OSGeo.GDAL.ColorTable
Imports OSGeo.OGR
Imports OSGeo.OSR
Imports System.IO
Imports App.Rasters

Namespace DormeRia
Public Class clsRaster
    ''' <summary>
    ''' Set only by the create and copy methods. deleteRaster needs it, and the path constructor
    ''' never sets it.
    ''' </summary>
    Protected _fileName As String
    Protected _dataset As Dataset
    ''' <summary>
    ''' When a file is opened, this is taken from the first band. The create methods set it from
    ''' their argument or from the source raster.
    ''' </summary>
    Protected _rasDataType As DataType
    Protected _sizeX As Integer
    Protected _sizeY As Integer
    Protected _numBands As Integer
    ''' <summary>
    ''' Projection as a WKT string, as returned by GetProjectionRef or ExportToWkt. It is empty when
    ''' a layer has no spatial reference.
    ''' </summary>
    Protected _dataProj As String
    ''' <summary>
    ''' The six GDAL affine terms: (0) left edge x, (1) cell width, (2) row rotation, (3) top edge
    ''' y, (4) column rotation, (5) cell height, which is negative for north-up grids. Every
    ''' transform this class builds has zero rotation.
    ''' </summary>
    Protected _geoTransform(5) As Double
    ''' <summary>
    ''' Always taken from the cell width, term (1). It is also used for the y direction, so every
    ''' bound below assumes square cells.
    ''' </summary>
    Protected _cellSize As Double
    ''' <summary>
    ''' The four bounds are computed once from the transform and the grid size. They are plain
    ''' fields after that, and no setter recomputes them.
    ''' </summary>
    Protected _xMin As Double
    Protected _xMax As Double
    Protected _yMin As Double
    Protected _yMax As Double
    ''' <summary>
    ''' Index 0 in this list is GDAL band 1. The read, write and stat helpers below use index 0
    ''' whenever no band is given.
    ''' </summary>
    Protected _bandList As List(Of clsBand)

    ''' <summary>
    ''' Leaves the object with no dataset, so one of the create or copy methods must run next. The
    ''' empty list matters because createFromLayer, the createFromRaster variants,
    ''' createFromRasterEmpty, createFromRasterMask and copyFromRaster all add to _bandList rather
    ''' than replacing it.
    ''' </summary>
    Public Sub New()
        _dataset = Nothing
        _numBands = 0
        _bandList = New List(Of clsBand)
    End Sub

    ''' <summary>
    ''' Opens an existing raster and fills every field from it. There is no Try block here, so an
    ''' Open failure or any later exception goes straight to the caller instead of being logged.
    ''' </summary>
    Public Sub New(ByVal sRasterIn As String)
        Dim iBand As Integer

        ' Drivers must be registered before Open can recognise the file format.
        Gdal.AllRegister()
        ' The dataset is opened read-only, so an object made this way is meant to be read from,
        ' for example as the source of the create methods.
        _dataset = Gdal.Open(sRasterIn, Access.GA_ReadOnly)
        _sizeX = _dataset.RasterXSize
        _sizeY = _dataset.RasterYSize
        _numBands = _dataset.RasterCount
        _dataProj = _dataset.GetProjectionRef
        ' Fills the shared six-element array. The cell size and both upper-left coordinates are
        ' taken from it just below.
        _dataset.GetGeoTransform(_geoTransform)
        _cellSize = _geoTransform(1)
        _xMin = _geoTransform(0)
        _yMax = _geoTransform(3)
        ' Worked example: a left edge of 500000, cell size 30 and 100 columns give xMax 503000.
        ' yMin is found the same way, going down from the top edge, and term (5) is never read.
        _xMax = _xMin + _sizeX * _cellSize
        _yMin = _yMax - _sizeY * _cellSize
        _bandList = New List(Of clsBand)
        ' GDAL numbers bands from 1, while the list is zero-based, hence the iBand + 1.
        For iBand = 0 To _numBands - 1
            _bandList.Add(New clsBand(_dataset.GetRasterBand(iBand + 1)))
        Next iBand
        ' At least one band is required. With zero bands, Item(0) throws, and the exception leaves
        ' the constructor unlogged.
        _rasDataType = _bandList.Item(0).dataType
    End Sub

    ''' <summary>
    ''' None of the setters below touches the open dataset. Assigning sizeX or xMin does not resize
    ''' or move the file, and the other derived fields are not updated to match.
    ''' </summary>
    Public Property dataset() As Dataset
        Get
            dataset = _dataset
        End Get
        Set(ByVal myVal As Dataset)
            _dataset = myVal
        End Set
    End Property

    Public Property rasDataType() As DataType
        Get
            rasDataType = _rasDataType
        End Get
        Set(ByVal myVal As DataType)
            _rasDataType = myVal
        End Set
    End Property

    Public Property sizeX() As Integer
        Get
            sizeX = _sizeX
        End Get
        Set(ByVal myVal As Integer)
            _sizeX = myVal
        End Set
    End Property

    Public Property sizeY() As Integer
        Get
            sizeY = _sizeY
        End Get
        Set(ByVal myVal As Integer)
            _sizeY = myVal
        End Set
    End Property

    Public Property numBands() As Integer
        Get
            numBands = _numBands
        End Get
        Set(ByVal myVal As Integer)
            _numBands = myVal
        End Set
    End Property

    Public Property dataProj() As String
        Get
            dataProj = _dataProj
        End Get
        Set(ByVal myVal As String)
            _dataProj = myVal
        End Set
    End Property

    Public Property cellSize() As Double
        Get
            cellSize = _cellSize
        End Get
        Set(ByVal myVal As Double)
            _cellSize = myVal
        End Set
    End Property

    Public Property xMin() As Double
        Get
            xMin = _xMin
        End Get
        Set(ByVal myVal As Double)
            _xMin = myVal
        End Set
    End Property

    Public Property xMax() As Double
        Get
            xMax = _xMax
        End Get
        Set(ByVal myVal As Double)
            _xMax = myVal
        End Set
    End Property

    Public Property yMin() As Double
        Get
            yMin = _yMin
        End Get
        Set(ByVal myVal As Double)
            _yMin = myVal
        End Set
    End Property

    Public Property yMax() As Double
        Get
            yMax = _yMax
        End Get
        Set(ByVal myVal As Double)
            _yMax = myVal
        End Set
    End Property

    Public Property bandList() As List(Of clsBand)
        Get
            bandList = _bandList
        End Get
        Set(ByVal myVal As List(Of clsBand))
            _bandList = myVal
        End Set
    End Property

    ''' <summary>
    ''' Creates a new file from an explicit pixel size and a caller-supplied geotransform, and wraps
    ''' each new band. If the extension has no known driver, it returns False before any field
    ''' changes. If an exception occurs later, it logs it and returns False, and fields set before
    ''' the failure keep their new values.
    ''' </summary>
    Public Function createRaster(ByVal sRaster As String, ByVal numBands As Integer, ByVal xSize As Integer, ByVal ySize As Integer, ByVal dType As DataType, ByRef geoTransform() As Double, ByVal dataProj As String, ByVal dNoData As Double) As Boolean
        Dim iBand As Integer
        Dim sDriver As String = String.Empty

        Try
            Gdal.AllRegister()
            ' An empty driver name means the extension is not one of those mapped in
            ' getDriverNameByExt.
            sDriver = getDriverNameByExt(sRaster)
            If (sDriver = String.Empty) Then
                createRaster = False
            Else
                Dim myDriver As Driver = Gdal.GetDriverByName(sDriver)

                _fileName = sRaster
                _rasDataType = dType
                _numBands = numBands
                _sizeX = xSize
                _sizeY = ySize
                ' Arrays are reference types, so this stores the caller's array itself. Later
                ' changes made through the caller's reference also change _geoTransform.
                _geoTransform = geoTransform
                _dataProj = dataProj
                _cellSize = geoTransform(1)
                _xMin = _geoTransform(0)
                _yMax = _geoTransform(3)
                ' Bounds come only from terms (0), (3) and (1), so the transform passed in is
                ' assumed to be north-up with square cells.
                _xMax = _xMin + _sizeX * _cellSize
                _yMin = _yMax - _sizeY * _cellSize
                ' Nothing is passed as the creation option list, so the driver uses its default
                ' options.
                _dataset = myDriver.Create(_fileName, _sizeX, _sizeY, _numBands, _rasDataType, Nothing)
                Dim mapCoorRes As CPLErr = _dataset.SetGeoTransform(geoTransform)
                Dim projRes As CPLErr = _dataset.SetProjection(dataProj)
                _bandList = New List(Of clsBand)
                For iBand = 0 To _numBands - 1
                    ' The no-data value goes to the clsBand constructor together with each band,
                    ' rather than being set here with SetNoDataValue as the createFromRaster
                    ' variants do.
                    _bandList.Add(New clsBand(_dataset.GetRasterBand(iBand + 1), dNoData))
                Next iBand
                createRaster = True
            End If
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8172), False)
            createRaster = False
        End Try
    End Function

    ''' <summary>
    ''' Creates a north-up grid that covers an extent at a given cell size. The column and row
    ''' counts are rounded so that a partial last cell is kept only when the extent covers at least
    ''' half of it.
    ''' </summary>
    Public Function createRaster(ByVal sRaster As String, ByVal numBands As Integer, ByRef extent As clsExtent, ByVal dCellSize As Double, ByVal dType As DataType, ByVal dataProj As String, ByVal dNoData As Double) As Boolean
        Dim iBand As Integer
        Dim isTmp As Double
        Dim ieTmp As Double
        Dim sDriver As String = String.Empty

        Try
            Gdal.AllRegister()
            sDriver = getDriverNameByExt(sRaster)
            If (sDriver = String.Empty) Then
                createRaster = False
                Exit Function
            End If
            Dim myDriver As Driver = Gdal.GetDriverByName(sDriver)

            _fileName = sRaster
            _numBands = numBands
            ' Worked example: extent x from 0 to 10.4 with cell 1. Ceiling gives 11 columns, and
            ' the centre of the last one, 10.5, lies past 10.4, so sizeX drops to 10. With xMax
            ' 10.6, the centre 10.5 lies inside, so 11 columns are kept.
            _sizeX = Math.Ceiling((extent.xMax - extent.xMin) / dCellSize)
            isTmp = extent.xMin + _sizeX * dCellSize - (dCellSize / 2)
            If (isTmp > extent.xMax) Then
                _sizeX = _sizeX - 1
            End If
            ' Rows are rounded with the same half-cell test, measured up from extent.yMin.
            _sizeY = Math.Ceiling((extent.yMax - extent.yMin) / dCellSize)
            ieTmp = extent.yMin + _sizeY * dCellSize - (dCellSize / 2)
            If (ieTmp > extent.yMax) Then
                _sizeY = _sizeY - 1
            End If
            _geoTransform(0) = extent.xMin
            _geoTransform(1) = dCellSize
            _geoTransform(2) = 0.0
            ' The top edge is built up from extent.yMin, so the grid is anchored at its
            ' bottom-left corner. Example: yMin 0, yMax 10.4, cell 1 gives 10 rows and a top of
            ' 10, not 10.4.
            _geoTransform(3) = extent.yMin + _sizeY * dCellSize
            _geoTransform(4) = 0.0
            ' A negative cell height makes row 0 the top row, which getRow relies on.
            _geoTransform(5) = -dCellSize
            _rasDataType = dType
            _dataProj = dataProj
            _cellSize = dCellSize
            _xMin = _geoTransform(0)
            _yMax = _geoTransform(3)
            _xMax = _xMin + _sizeX * _cellSize
            _yMin = _yMax - _sizeY * _cellSize
            ' The dataset is created only after every field is set, so the fields describe the
            ' file even when later steps fail.
            _dataset = myDriver.Create(sRaster, _sizeX, _sizeY, numBands, dType, Nothing)
            Dim mapCoorRes As CPLErr = _dataset.SetGeoTransform(_geoTransform)
            Dim projRes As CPLErr = _dataset.SetProjection(_dataProj)
            _bandList = New List(Of clsBand)
            For iBand = 0 To _numBands - 1
                _bandList.Add(New clsBand(_dataset.GetRasterBand(iBand + 1), dNoData))
            Next iBand
            createRaster = True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8172), False)
            createRaster = False
        End Try
    End Function

    ''' <summary>
    ''' Creates an empty grid covering a vector layer, or a given extent, with the projection taken
    ''' from the layer. Every band gets the same no-data value. The cell count is rounded up without
    ''' the half-cell trimming that createRaster applies.
    ''' </summary>
    Public Function createFromLayer(ByVal sRaster As String, ByRef hLayer As OSGeo.OGR.Layer, ByVal numBands As Integer, ByVal dCellSize As Double, ByVal dNodata As Double, ByVal dType As DataType, ByRef extent As clsExtent, ByVal bAdd As Boolean) As Boolean
        Dim iBand As Integer
        Dim sDriver As String = String.Empty
        Dim cpe As CPLErr
        Dim cPath As OSGeo.GDAL.Driver
        Dim wktProjection As String
        Dim rasBand As Band
        Dim xMin, xMax, yMin, yMax As Double
        Dim spatialRef As SpatialReference
        Dim bForce As Boolean
        Dim env As Envelope
        Dim wktResult As Integer

        Try
            Gdal.AllRegister()

            sDriver = getDriverNameByExt(sRaster)
            If (sDriver = String.Empty) Then
                createFromLayer = False
                Exit Function
            End If
            cPath = Gdal.GetDriverByName(sDriver)
            _fileName = sRaster
            _numBands = numBands
            _cellSize = dCellSize
            _rasDataType = dType
            ' With no extent given, the layer's own envelope is used. A force value of True asks
            ' OGR to compute the envelope even when the layer cannot report it cheaply.
            If (extent Is Nothing) Then
                env = New Envelope
                bForce = True
                hLayer.GetExtent(env, bForce)
                xMin = env.MinX
                xMax = env.MaxX
                yMin = env.MinY
                yMax = env.MaxY
                ' bAdd moves only the minimum edges, by half a cell, and only when the layer
                ' envelope is used. Example: cell 10 and envelope xMin 100 give a grid starting at
                ' 95.
                If (bAdd = True) Then
                    xMin = xMin - (dCellSize / 2)
                    yMin = yMin - (dCellSize / 2)
                End If
            Else
                xMin = extent.xMin
                xMax = extent.xMax
                yMin = extent.yMin
                yMax = extent.yMax
            End If
            ' A layer with no spatial reference leaves the WKT empty, so the file gets an empty
            ' projection.
            spatialRef = hLayer.GetSpatialRef()
            wktProjection = String.Empty
            If (Not (spatialRef Is Nothing)) Then
                wktResult = spatialRef.ExportToWkt(wktProjection)
            End If
            ' Worked example: x from 0 to 25 with cell 10 gives ceiling(2.5) = 3 columns, so _xMax
            ' becomes 30. The top edge is likewise built up from yMin, so the grid overhangs the
            ' right and top sides.
            _sizeX = Math.Ceiling((xMax - xMin) / dCellSize)
            _sizeY = Math.Ceiling((yMax - yMin) / dCellSize)
            _xMin = xMin
            _xMax = _xMin + _sizeX * _cellSize
            _yMin = yMin
            _yMax = yMin + _sizeY * dCellSize
            _geoTransform(0) = _xMin
            _geoTransform(1) = _cellSize
            _geoTransform(2) = 0.0
            _geoTransform(3) = _yMax
            _geoTransform(4) = 0.0
            _geoTransform(5) = -_cellSize
            _dataProj = wktProjection
            _dataset = cPath.Create(_fileName, _sizeX, _sizeY, _numBands, _rasDataType, Nothing)
            Dim mapCoorRes As CPLErr = _dataset.SetGeoTransform(_geoTransform)
            cpe = _dataset.SetProjection(_dataProj)
            ' Each band's no-data value is set directly on the GDAL band before it is wrapped. The
            ' wrappers are appended to whatever _bandList already holds.
            For iBand = 0 To _numBands - 1
                rasBand = _dataset.GetRasterBand(iBand + 1)
                cpe = rasBand.SetNoDataValue(dNodata)
                _bandList.Add(New clsBand(rasBand))
            Next iBand
            createFromLayer = True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8197), False)
            createFromLayer = False
        End Try
    End Function

    ''' <summary>
    ''' Creates an empty raster on exactly the same grid and projection as fromRaster. The caller
    ''' chooses the band count, data type and one no-data value for all bands.
    ''' </summary>
    Public Function createFromRaster(ByVal sRaster As String, ByRef fromRaster As clsRaster, ByVal numBands As Integer, ByVal dNodata As Double, ByVal dType As DataType) As Boolean
        Dim iBand As Integer
        Dim sDriver As String = String.Empty
        Dim cpe As CPLErr
        Dim cPath As OSGeo.GDAL.Driver
        Dim rasBand As Band

        Try
            ' This method and the other create and copy methods from here on do not call
            ' AllRegister. The driver lookup relies on drivers registered by an earlier call, such
            ' as the path constructor of the source raster.
            sDriver = getDriverNameByExt(sRaster)
            If (sDriver = String.Empty) Then
                createFromRaster = False
                Exit Function
            End If
            cPath = Gdal.GetDriverByName(sDriver)
            _fileName = sRaster
            _numBands = numBands
            _cellSize = fromRaster.cellSize
            _rasDataType = dType

            ' Set raster properites
            _sizeX = fromRaster.sizeX
            _sizeY = fromRaster.sizeY
            _xMin = fromRaster.xMin
            _xMax = fromRaster.xMax
            _yMin = fromRaster.yMin
            _yMax = fromRaster.yMax
            ' The transform is rebuilt from the source's bounds and cell size rather than copied
            ' from the source, so any rotation or non-square cell height in the source is dropped.
            _geoTransform(0) = _xMin
            _geoTransform(1) = _cellSize
            _geoTransform(2) = 0.0
            _geoTransform(3) = _yMax
            _geoTransform(4) = 0.0
            _geoTransform(5) = -_cellSize
            _dataProj = fromRaster.dataProj
            _dataset = cPath.Create(sRaster, _sizeX, _sizeY, _numBands, _rasDataType, Nothing)
            Dim mapCoorRes As CPLErr = _dataset.SetGeoTransform(_geoTransform)
            cpe = _dataset.SetProjection(_dataProj)
            For iBand = 0 To _numBands - 1
                rasBand = _dataset.GetRasterBand(iBand + 1)
                cpe = rasBand.SetNoDataValue(dNodata)
                _bandList.Add(New clsBand(rasBand))
            Next iBand
            createFromRaster = True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8228), False)
            createFromRaster = False
        End Try
    End Function

    ''' <summary>
    ''' Same grid, band count and projection as fromRaster, but with a caller-chosen data type and a
    ''' no-data value picked from that type.
    ''' </summary>
    Public Function createFromRaster(ByVal sRaster As String, ByRef fromRaster As clsRaster, ByVal dType As DataType) As Boolean
        Dim iBand As Integer
        Dim sDriver As String = String.Empty
        Dim cpe As CPLErr
        Dim cPath As OSGeo.GDAL.Driver
        Dim rasBand As Band
        Dim dNoData As Double

        Try
            sDriver = getDriverNameByExt(sRaster)
            If (sDriver = String.Empty) Then
                createFromRaster = False
                Exit Function
            End If
            cPath = Gdal.GetDriverByName(sDriver)
            _fileName = sRaster
            _numBands = fromRaster.numBands
            _cellSize = fromRaster.cellSize
            _rasDataType = dType

            ' Set raster properites
            _sizeX = fromRaster.sizeX
            _sizeY = fromRaster.sizeY
            _xMin = fromRaster.xMin
            _xMax = fromRaster.xMax
            _yMin = fromRaster.yMin
            _yMax = fromRaster.yMax
            _geoTransform(0) = _xMin
            _geoTransform(1) = _cellSize
            _geoTransform(2) = 0.0
            _geoTransform(3) = _yMax
            _geoTransform(4) = 0.0
            _geoTransform(5) = -_cellSize
            _dataProj = fromRaster.dataProj
            _dataset = cPath.Create(sRaster, _sizeX, _sizeY, _numBands, _rasDataType, Nothing)
            Dim mapCoorRes As CPLErr = _dataset.SetGeoTransform(_geoTransform)
            cpe = _dataset.SetProjection(_dataProj)
            ' The sentinel is an extreme value of the chosen type: 255 for Byte, the minimum Int16
            ' and Int32 values, and the most negative Single for the rest.
            Select Case dType
                Case DataType.GDT_Byte
                    dNoData = 255
                Case DataType.GDT_Int16
                    dNoData = -32768
                Case DataType.GDT_Int32
                    dNoData = -2147483648
                Case DataType.GDT_Float32
                    dNoData = -3.4028234663852886E+38
                ' Float64 and all remaining types share the Float32 sentinel, so the value fits in
                ' a Single buffer as well.
                Case DataType.GDT_Float64
                    dNoData = -3.4028234663852886E+38
                Case Else
                    dNoData = -3.4028234663852886E+38
            End Select
            For iBand = 0 To _numBands - 1
                rasBand = _dataset.GetRasterBand(iBand + 1)
                cpe = rasBand.SetNoDataValue(dNoData)
                _bandList.Add(New clsBand(rasBand))
            Next iBand
            createFromRaster = True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8228), False)
            createFromRaster = False
        End Try
    End Function

   ''' <summary>
   ''' Creates an empty raster clipped from fromRaster to rExtent, with edges snapped outward to
   ''' whole source cells. The cell size, type, band count, projection and per-band no-data values
   ''' all come from the source. Indices are not clamped, so an extent reaching past the source
   ''' gives a larger grid.
   ''' </summary>
   Public Function createFromRaster11(ByVal sRaster As String, ByRef fromRaster As clsRaster, ByVal rExtent As clsExtent) As Boolean
        Dim iBand As Integer
        Dim sDriver As String = String.Empty
        Dim cpe As CPLErr
        Dim cPath As OSGeo.GDAL.Driver
        Dim rasBand As Band
        Dim noData As Double
        Dim dummy As Integer
        Dim iXmin, iXmax, iYmin, iYmax As Integer
        Dim tmpBand As Band

        Try
            sDriver = getDriverNameByExt(sRaster)
            If (sDriver = String.Empty) Then
                createFromRaster11 = False
                Exit Function
            End If
            cPath = Gdal.GetDriverByName(sDriver)
            _fileName = sRaster
            _numBands = fromRaster.numBands
            _cellSize = fromRaster.cellSize
            _rasDataType = fromRaster.rasDataType

            ' Worked example: source left 100, top 500, cell 10. rExtent x 125 to 158 gives iXmin
            ' floor(2.5) = 2 and iXmax ceiling(5.8) = 6. rExtent y 441 to 473 gives iYmax
            ' floor(2.7) = 2 and iYmin ceiling(5.9) = 6.
            iXmin = Math.Floor((rExtent.xMin - fromRaster.xMin) / _cellSize)
            iYmax = Math.Floor((fromRaster.yMax - rExtent.yMax) / _cellSize)
            iXmax = Math.Ceiling((rExtent.xMax - fromRaster.xMin) / _cellSize)
            iYmin = Math.Ceiling((fromRaster.yMax - rExtent.yMin) / _cellSize)

            ' Fit the boundaries 
            _xMin = fromRaster.xMin + (_cellSize * iXmin)
            _xMax = fromRaster.xMin + (_cellSize * iXmax)
            _yMin = fromRaster.yMax - (_cellSize * iYmin)
            ' Continuing the example, the bounds become x 120 to 160 and y 440 to 480. Rows count
            ' downward from the source top, so iYmax is the smaller index.
            _yMax = fromRaster.yMax - (_cellSize * iYmax)

            _sizeX = iXmax - iXmin
            ' iYmin is the larger row index because it belongs to the bottom edge. In the example,
            ' sizeY is 6 - 2 = 4.
            _sizeY = iYmin - iYmax
            _geoTransform(0) = _xMin
            _geoTransform(1) = _cellSize
            _geoTransform(2) = 0.0
            _geoTransform(3) = _yMax
            _geoTransform(4) = 0.0
            _geoTransform(5) = -_cellSize
            _dataProj = fromRaster.dataProj
            _dataset = cPath.Create(sRaster, _sizeX, _sizeY, _numBands, _rasDataType, Nothing)
            Dim mapCoorRes As CPLErr = _dataset.SetGeoTransform(_geoTransform)
            cpe = _dataset.SetProjection(_dataProj)
            For iBand = 0 To _numBands - 1
                ' Get noData value from source raster
                tmpBand = fromRaster.dataset.GetRasterBand(iBand + 1)
                tmpBand.GetNoDataValue(noData, dummy)
                rasBand = _dataset.GetRasterBand(iBand + 1)
                cpe = rasBand.SetNoDataValue(noData)
                _bandList.Add(New clsBand(rasBand))
            Next iBand
            createFromRaster11 = True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8228), False)
            createFromRaster11 = False
        End Try
    End Function

    ''' <summary>
    ''' Creates an empty grid over rExtent at a new cell size. The band count, type, projection and
    ''' per-band no-data values come from fromRaster. Sizes are rounded up, and the grid is anchored
    ''' at the extent's bottom-left corner.
    ''' </summary>
    Public Function createFromRaster(ByVal sRaster As String, ByRef fromRaster As clsRaster, ByVal rExtent As clsExtent, ByVal dCellsize As Double) As Boolean
        Dim iBand As Integer
        Dim sDriver As String = String.Empty
        Dim cpe As CPLErr
        Dim cPath As OSGeo.GDAL.Driver
        Dim noData As Double
        Dim dummy As Integer
        Dim tmpBand As Band
        Dim rasBand As Band

        Try
            sDriver = getDriverNameByExt(sRaster)
            If (sDriver = String.Empty) Then
                createFromRaster = False
                Exit Function
            End If
            cPath = Gdal.GetDriverByName(sDriver)
            _fileName = sRaster
            _numBands = fromRaster.numBands
            _cellSize = dCellsize
            _rasDataType = fromRaster.rasDataType
            ' Worked example: x from 0 to 25 with cell 10 gives 3 columns, and _xMax becomes 30.
            _sizeX = Math.Ceiling((rExtent.xMax - rExtent.xMin) / dCellsize)
            _sizeY = Math.Ceiling((rExtent.yMax - rExtent.yMin) / dCellsize)
            _xMin = rExtent.xMin
            _xMax = _xMin + _cellSize * _sizeX
            _yMin = rExtent.yMin
            ' The top edge comes from yMin plus whole rows, so it can lie above rExtent.yMax.
            _yMax = _yMin + _cellSize * _sizeY
            _geoTransform(0) = _xMin
            _geoTransform(1) = _cellSize
            _geoTransform(2) = 0.0
            _geoTransform(3) = _yMax
            _geoTransform(4) = 0.0
            _geoTransform(5) = -_cellSize
            _dataProj = fromRaster.dataProj
            _dataset = cPath.Create(sRaster, _sizeX, _sizeY, _numBands, _rasDataType, Nothing)
            Dim mapCoorRes As CPLErr = _dataset.SetGeoTransform(_geoTransform)
            cpe = _dataset.SetProjection(_dataProj)
            ' fromRaster needs at least as many bands as it reports in numBands, because each
            ' index is looked up in its dataset.
            For iBand = 0 To _numBands - 1
                ' Get noData value from source raster
                tmpBand = fromRaster.dataset.GetRasterBand(iBand + 1)
                tmpBand.GetNoDataValue(noData, dummy)
                ' Set the noDataValue to the destination raster...
                rasBand = _dataset.GetRasterBand(iBand + 1)
                cpe = rasBand.SetNoDataValue(noData)
                _bandList.Add(New clsBand(rasBand))
            Next iBand
            createFromRaster = True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8228), False)
            createFromRaster = False
        End Try
    End Function

    ''' <summary>
    ''' Clips fromRaster to rExtent like createFromRaster11, but also clamps the far edges to the
    ''' source grid. For Byte output, it also handles source no-data values that a byte cannot hold.
    ''' </summary>
    Public Function createFromRaster(ByVal sRaster As String, ByRef fromRaster As clsRaster, ByVal rExtent As clsExtent, ByVal bNoDataRequired As Boolean) As Boolean
        Dim iBand As Integer
        Dim sDriver As String = String.Empty
        Dim cpe As CPLErr
        Dim cPath As OSGeo.GDAL.Driver
        Dim rasBand As Band
        Dim noData As Double
        Dim dummy As Integer
        Dim iXmin, iXmax, iYmin, iYmax As Integer
        Dim tmpBand As Band

        Try
            sDriver = getDriverNameByExt(sRaster)
            If (sDriver = String.Empty) Then
                createFromRaster = False
                Exit Function
            End If
            cPath = Gdal.GetDriverByName(sDriver)
            _fileName = sRaster
            _numBands = fromRaster.numBands
            _cellSize = fromRaster.cellSize
            _rasDataType = fromRaster.rasDataType

            iXmin = Math.Floor((rExtent.xMin - fromRaster.xMin) / _cellSize)
            iYmax = Math.Floor((fromRaster.yMax - rExtent.yMax) / _cellSize)
            iXmax = Math.Ceiling((rExtent.xMax - fromRaster.xMin) / _cellSize)
            iYmin = Math.Ceiling((fromRaster.yMax - rExtent.yMin) / _cellSize)

            ' Fit the boundaries 
            If (iXmax > fromRaster.sizeX) Then
                iXmax = fromRaster.sizeX
            End If
            If (iYmin > fromRaster.sizeY) Then
                iYmin = fromRaster.sizeY
            End If

            _xMin = fromRaster.xMin + (_cellSize * iXmin)
            _xMax = fromRaster.xMin + (_cellSize * iXmax)
            _yMin = fromRaster.yMax - (_cellSize * iYmin)
            _yMax = fromRaster.yMax - (_cellSize * iYmax)

            _sizeX = iXmax - iXmin
            _sizeY = iYmin - iYmax
            _geoTransform(0) = _xMin
            _geoTransform(1) = _cellSize
            _geoTransform(2) = 0.0
            _geoTransform(3) = _yMax
            _geoTransform(4) = 0.0
            _geoTransform(5) = -_cellSize
            _dataProj = fromRaster.dataProj

            _dataset = cPath.Create(sRaster, _sizeX, _sizeY, _numBands, _rasDataType, Nothing)
            Dim mapCoorRes As CPLErr = _dataset.SetGeoTransform(_geoTransform)
            cpe = _dataset.SetProjection(_dataProj)
            For iBand = 0 To _numBands - 1
                ' Get noData value from source raster
                tmpBand = fromRaster.dataset.GetRasterBand(iBand + 1)
                tmpBand.GetNoDataValue(noData, dummy)
                rasBand = _dataset.GetRasterBand(iBand + 1)
                ' GDAL stores Byte pixels as 0 to 255, so a source no-data value outside that
                ' range is not copied. Other types copy it unchanged.
                Select Case _rasDataType
                    Case DataType.GDT_Byte
                        If ((noData >= 0) And (noData <= 255)) Then
                            cpe = rasBand.SetNoDataValue(noData)
                        Else
                            ' With bNoDataRequired False, an out-of-range Byte no-data value
                            ' leaves the new band with no no-data value set here. With True, 255
                            ' is used instead.
                            If (bNoDataRequired = True) Then
                                cpe = rasBand.SetNoDataValue(255)
                            End If
                        End If
                    Case Else
                        cpe = rasBand.SetNoDataValue(noData)
                End Select
                _bandList.Add(New clsBand(rasBand))
            Next iBand
            createFromRaster = True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8228), False)
            createFromRaster = False
        End Try
    End Function

    ''' <summary>
    ''' Creates an empty raster with the same grid, type, bands, projection and per-band no-data
    ''' values as fromRaster. No pixel values are copied.
    ''' </summary>
    Public Function createFromRasterEmpty(ByVal sRaster As String, ByRef fromRaster As clsRaster) As Boolean
        Dim iBand As Integer
        Dim sDriver As String = String.Empty
        Dim cpe As CPLErr
        Dim cPath As OSGeo.GDAL.Driver
        Dim noData As Double
        Dim dummy As Integer
        Dim tmpBand As Band
        Dim rasBand As Band

        Try
            sDriver = getDriverNameByExt(sRaster)
            If (sDriver = String.Empty) Then
                createFromRasterEmpty = False
                Exit Function
            End If
            cPath = Gdal.GetDriverByName(sDriver)
            _fileName = sRaster
            _numBands = fromRaster.numBands
            _cellSize = fromRaster.cellSize
            _rasDataType = fromRaster.rasDataType
            _xMin = fromRaster.xMin
            _xMax = fromRaster.xMax
            _yMin = fromRaster.yMin
            _yMax = fromRaster.yMax
            _sizeX = fromRaster.sizeX
            _sizeY = fromRaster.sizeY
            _geoTransform(0) = _xMin
            _geoTransform(1) = _cellSize
            _geoTransform(2) = 0.0
            _geoTransform(3) = _yMax
            _geoTransform(4) = 0.0
            _geoTransform(5) = -_cellSize
            _dataProj = fromRaster.dataProj
            _dataset = cPath.Create(sRaster, _sizeX, _sizeY, _numBands, _rasDataType, Nothing)
            Dim mapCoorRes As CPLErr = _dataset.SetGeoTransform(_geoTransform)
            cpe = _dataset.SetProjection(_dataProj)
            For iBand = 0 To _numBands - 1
                ' Get noData value from source raster
                tmpBand = fromRaster.dataset.GetRasterBand(iBand + 1)
                tmpBand.GetNoDataValue(noData, dummy)
                ' Set the noDataValue to the destination raster
                rasBand = _dataset.GetRasterBand(iBand + 1)
                cpe = rasBand.SetNoDataValue(noData)
                _bandList.Add(New clsBand(rasBand))
            Next iBand
            createFromRasterEmpty = True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8261), False)
            createFromRasterEmpty = False
        End Try
    End Function

    ''' <summary>
    ''' Creates a single-band Byte raster on fromRaster's grid and projection, whatever the source's
    ''' type or band count.
    ''' </summary>
    Public Function createFromRasterMask(ByVal sRaster As String, ByRef fromRaster As clsRaster) As Boolean
        Dim iBand As Integer
        Dim sDriver As String = String.Empty
        Dim cpe As CPLErr
        Dim cPath As OSGeo.GDAL.Driver
        Dim rasBand As Band

        Try
            sDriver = getDriverNameByExt(sRaster)
            If (sDriver = String.Empty) Then
                createFromRasterMask = False
                Exit Function
            End If
            cPath = Gdal.GetDriverByName(sDriver)
            _fileName = sRaster
            _numBands = 1
            _cellSize = fromRaster.cellSize
            _rasDataType = DataType.GDT_Byte
            _xMin = fromRaster.xMin
            _xMax = fromRaster.xMax
            _yMin = fromRaster.yMin
            _yMax = fromRaster.yMax
            _sizeX = fromRaster.sizeX
            _sizeY = fromRaster.sizeY
            _geoTransform(0) = _xMin
            _geoTransform(1) = _cellSize
            _geoTransform(2) = 0.0
            _geoTransform(3) = _yMax
            _geoTransform(4) = 0.0
            _geoTransform(5) = -_cellSize
            _dataProj = fromRaster.dataProj
            _dataset = cPath.Create(sRaster, _sizeX, _sizeY, _numBands, _rasDataType, Nothing)
            Dim mapCoorRes As CPLErr = _dataset.SetGeoTransform(_geoTransform)
            cpe = _dataset.SetProjection(_dataProj)
            For iBand = 0 To _numBands - 1
                rasBand = _dataset.GetRasterBand(iBand + 1)
                ' 255 is passed to the clsBand constructor with the band. Unlike its sibling
                ' methods, this one does not call SetNoDataValue on the GDAL band.
                _bandList.Add(New clsBand(rasBand, 255))
            Next iBand
            createFromRasterMask = True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8261), False)
            createFromRasterMask = False
        End Try
    End Function

    ''' <summary>
    ''' Creates a raster shaped like fromRaster and copies its first band's pixels through a Single
    ''' buffer. It tries one whole-grid buffer first and falls back to one row at a time if that
    ''' buffer cannot be allocated.
    ''' </summary>
    Public Function copyFromRaster(ByVal sRaster As String, ByRef fromRaster As clsRaster) As Boolean
        Dim iBand As Integer
        Dim sDriver As String = String.Empty
        Dim cpe As CPLErr
        Dim cPath As OSGeo.GDAL.Driver
        Dim rasBand As Band
        Dim bResult As Boolean
        Dim fOutData() As Single
        Dim noData As Double
        Dim iRow As Integer

        Try
            sDriver = getDriverNameByExt(sRaster)
            If (sDriver = String.Empty) Then
                copyFromRaster = False
                Exit Function
            End If
            cPath = Gdal.GetDriverByName(sDriver)
            _fileName = sRaster
            ' The protected field is read directly, which works because both objects are
            ' clsRaster.
            _numBands = fromRaster._numBands
            _cellSize = fromRaster.cellSize
            _rasDataType = fromRaster.rasDataType
            _sizeX = fromRaster.sizeX
            _sizeY = fromRaster.sizeY
            _xMin = fromRaster.xMin
            _xMax = fromRaster.xMax
            _yMin = fromRaster.yMin
            _yMax = fromRaster.yMax
            _geoTransform(0) = _xMin
            _geoTransform(1) = _cellSize
            _geoTransform(2) = 0.0
            _geoTransform(3) = _yMax
            _geoTransform(4) = 0.0
            _geoTransform(5) = -_cellSize
            _dataProj = fromRaster.dataProj
            _dataset = cPath.Create(sRaster, _sizeX, _sizeY, _numBands, _rasDataType, Nothing)
            Dim mapCoorRes As CPLErr = _dataset.SetGeoTransform(_geoTransform)
            cpe = _dataset.SetProjection(_dataProj)
            For iBand = 0 To _numBands - 1
                rasBand = _dataset.GetRasterBand(iBand + 1)
                ' The no-data value is read from the source's clsBand wrapper rather than from its
                ' GDAL band.
                noData = fromRaster.bandList.Item(iBand).noDataValue
                cpe = rasBand.SetNoDataValue(noData)
                _bandList.Add(New clsBand(rasBand))
            Next iBand
            ' Gives the ByRef resize helper an existing array to resize.
            ReDim fOutData(0)
            ' A False result here means the whole grid could not be held at once, which selects
            ' the row-by-row path.
            bResult = RasterUtilities.ETR_RedimSingle(fOutData, _sizeX, _sizeY)
            If (bResult = True) Then
                ' Only band 1 is read and written, so any further bands in the new file get no
                ' copied pixels. Integer data passes through Single on the way.
                bResult = fromRaster.readBlock(0, 0, _sizeX, _sizeY, fOutData)
                If (bResult = True) Then
                    bResult = WriteFloatBlock(fOutData)
                End If
            Else
                bResult = RasterUtilities.ETR_RedimSingle(fOutData, _sizeX, 1)
                If (bResult = True) Then
                    ' A failed read returns False at once. A failed write does not stop the loop,
                    ' so the value returned is the result of the last row's write.
                    For iRow = 0 To _sizeY - 1 Step 1
                        bResult = fromRaster.readBlock(0, iRow, _sizeX, 1, fOutData)
                        If (bResult = True) Then
                            bResult = writeBlock(0, iRow, _sizeX, 1, fOutData)
                        Else
                            copyFromRaster = bResult
                            Exit Function
                        End If
                    Next iRow
                Else
                    copyFromRaster = bResult
                    Exit Function
                End If
            End If
            copyFromRaster = bResult
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8304), False)
            copyFromRaster = False
        End Try
    End Function

    ''' <summary>
    ''' Writes a whole-grid buffer into band 1, starting at 0,0. The array must hold sizeX * sizeY
    ''' values in row-major order. The band map {1} picks the band, and zero spacings make GDAL use
    ''' packed default spacing.
    ''' </summary>
    Friend Function WriteFloatBlock(ByRef dataArray() As Single) As Boolean
        Dim cErr As CPLErr
        Dim band_map() As Integer
        ReDim band_map(0)

        Try
            band_map(0) = 1
            cErr = _dataset.WriteRaster(0, 0, _sizeX, _sizeY, dataArray, _sizeX, _sizeY, 1, band_map, 0, 0, 0)
            If (cErr = CPLErr.CE_None) Then
                WriteFloatBlock = True
            Else
                WriteFloatBlock = False
            End If
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8333), False)
            WriteFloatBlock = False
        End Try
    End Function

    ''' <summary>
    ''' The Integer counterpart of WriteFloatBlock, with the same whole-grid, band 1 rules.
    ''' </summary>
    Friend Function WriteIntBlock(ByRef dataArray() As Integer) As Boolean
        Dim cErr As CPLErr
        Dim band_map() As Integer
        ReDim band_map(0)

        Try
            band_map(0) = 1
            cErr = _dataset.WriteRaster(0, 0, _sizeX, _sizeY, dataArray, _sizeX, _sizeY, 1, band_map, 0, 0, 0)
            If (cErr = CPLErr.CE_None) Then
                WriteIntBlock = True
            Else
                WriteIntBlock = False
            End If
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8333), False)
            WriteIntBlock = False
        End Try
    End Function

    ''' <summary>
    ''' The Short counterpart of WriteFloatBlock, with the same whole-grid, band 1 rules.
    ''' </summary>
    Friend Function WriteShortBlock(ByRef dataArray() As Short) As Boolean
        Dim cErr As CPLErr
        Dim band_map() As Integer
        ReDim band_map(0)

        Try
            band_map(0) = 1
            cErr = _dataset.WriteRaster(0, 0, _sizeX, _sizeY, dataArray, _sizeX, _sizeY, 1, band_map, 0, 0, 0)
            If (cErr = CPLErr.CE_None) Then
                WriteShortBlock = True
            Else
                WriteShortBlock = False
            End If
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8333), False)
            WriteShortBlock = False
        End Try
    End Function

    ''' <summary>
    ''' Computes exact band 1 statistics, stores them on the band, flushes and disposes the dataset.
    ''' After a True result, the object's dataset is no longer usable, so this must be the final
    ''' call.
    ''' </summary>
    Friend Function SaveStatistics() As Boolean
        Dim cpe As CPLErr
        Dim iBand As Band
        Dim dMin, dMax, dMean, dStdDev As Double

        Try
            iBand = _dataset.GetRasterBand(1)
            ' A failure in the statistics scan is logged under its own message and returns before
            ' anything is flushed or disposed.
            Try
                ' False for approx_ok asks GDAL to scan every pixel rather than an overview or
                ' sample.
                cpe = iBand.ComputeStatistics(False, dMin, dMax, dMean, dStdDev, Nothing, String.Empty)
            Catch ex As Exception
                Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8356), False)
                SaveStatistics = False
                Exit Function
            End Try

            cpe = iBand.SetStatistics(dMin, dMax, dMean, dStdDev)
            _dataset.FlushCache()
            ' Dispose releases the native dataset, which is what makes the written data and
            ' statistics final.
            _dataset.Dispose()
            SaveStatistics = True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8425), False)
            SaveStatistics = False
        End Try
    End Function

    ''' <summary>
    ''' Like SaveStatistics, but it leaves the dataset open, so more reads and writes may follow.
    ''' </summary>
    Friend Function UpdateStatistics() As Boolean
        Dim cpe As CPLErr
        Dim iBand As Band
        Dim dMin, dMax, dMean, dStdDev As Double

        Try
            iBand = _dataset.GetRasterBand(1)
            cpe = iBand.ComputeStatistics(False, dMin, dMax, dMean, dStdDev, Nothing, String.Empty)
            cpe = iBand.SetStatistics(dMin, dMax, dMean, dStdDev)
            _dataset.FlushCache()
            UpdateStatistics = True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8454), False)
            UpdateStatistics = False
        End Try
    End Function

    ''' <summary>
    ''' Flushes and disposes without logging. A failure only shows up as False.
    ''' </summary>
    Friend Function CloseDataset() As Boolean
        Try
            _dataset.FlushCache()
            _dataset.Dispose()
            CloseDataset = True
        Catch ex As Exception
            CloseDataset = False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites band 1 from a mask: where the mask's band 1 cell equals the mask's no-data value,
    ''' the cell gets fillValue, and every other cell gets this raster's own no-data value. Example:
    ''' mask no-data -9999, this no-data 0, fill 1 make masked-out cells 1 and all others 0.
    ''' </summary>
    Friend Function ReplaceMatchingCells(ByRef noDataArray As clsRaster, ByVal fillValue As Single) As Boolean
        Dim bResult As Boolean
        Dim indexArray(0) As Single
        Dim dataArray(0) As Single
        Dim noDataIn, noDataOut As Double
        Dim iCol, iRow As Integer

        Try
            noDataIn = noDataArray.bandList.Item(0).noDataValue
            noDataOut = _bandList.Item(0).noDataValue
            ' Both buffers are sized to this raster's width, and the mask is read with this
            ' raster's dimensions, so the mask must cover at least the same grid.
            ReDim indexArray(_sizeX - 1)
            ReDim dataArray(_sizeX - 1)
            For iRow = 0 To _sizeY - 1 Step 1
                bResult = noDataArray.readBlock(0, iRow, _sizeX, 1, indexArray)
                bResult = readBlock(0, iRow, _sizeX, 1, dataArray)
                For iCol = 0 To _sizeX - 1 Step 1
                    If (indexArray(iCol) = noDataIn) Then
                        dataArray(iCol) = fillValue
                    Else
                        dataArray(iCol) = noDataOut
                    End If
                Next iCol
                bResult = writeBlock(0, iRow, _sizeX, 1, dataArray)
            Next iRow
            ' Only the last row's write result is returned. An earlier failed row does not change
            ' it.
            ReplaceMatchingCells = bResult
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8489), False)
            ReplaceMatchingCells = False
        End Try
    End Function

    ''' <summary>
    ''' The inverse of ReplaceMatchingCells. Cells that are no-data in the mask become this raster's
    ''' no-data value, and every other cell becomes fillValue. This raster's existing pixels are
    ''' never read, because every cell is overwritten.
    ''' </summary>
    Friend Function ReplaceNoData(ByVal fillValue As Single, ByRef noDataArray As clsRaster, ByRef frmR As frmRun) As Boolean
        Dim bResult As Boolean
        Dim indexArray(0) As Single
        Dim dataArray(0) As Single
        Dim noDataIn, noDataOut As Double
        Dim iCol, iRow As Integer

        Try
            noDataIn = noDataArray.bandList.Item(0).noDataValue
            noDataOut = _bandList.Item(0).noDataValue
            ReDim indexArray(_sizeX - 1)
            ReDim dataArray(_sizeX - 1)
            For iRow = 0 To _sizeY - 1 Step 1
                bResult = noDataArray.readBlock(0, iRow, _sizeX, 1, indexArray)
                For iCol = 0 To _sizeX - 1 Step 1
                    If (indexArray(iCol) = noDataIn) Then
                        dataArray(iCol) = noDataOut
                    Else
                        dataArray(iCol) = fillValue
                    End If
                Next iCol
                bResult = writeBlock(0, iRow, _sizeX, 1, dataArray)
            Next iRow
            ReplaceNoData = bResult
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8510), False)
            ReplaceNoData = False
        End Try
    End Function

    ''' <summary>
    ''' Sets every cell of band 1 to fillValue for Int16, Int32 and Float32 rasters. Any other type
    ''' leaves bResult False and writes nothing.
    ''' </summary>
    Friend Function FillAllCells(ByVal fillValue As Single, ByRef frmR As frmRun) As Boolean
        Dim bResult As Boolean
        Dim dataArrayInt(1) As Integer
        Dim dataArrayShort(1) As Short
        Dim dataArraySingle(1) As Single
        Dim iStart, percN, numCompl As Integer
        Dim stepPerc As Long
        Dim iCol, iRow, iIter As Integer

        iIter = 1
        numCompl = 0

        Try
            ' Progress reporting is set up only when a form is passed. Every later progress update
            ' checks for the same condition.
            If (frmR Is Nothing = False) Then
                Call Utilities.ETR_InitSteps(100, iStart, iIter)
                frmR.initStep(ResourceStrings.fa(7417), ResourceStrings.fa(7182), 0, iStart, iIter)
                frmR.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            ' A whole-grid buffer of the raster's type is tried first. A False result sends the
            ' work to the row-by-row branch.
            Select Case _rasDataType
                Case DataType.GDT_Int16
                    bResult = RasterUtilities.ETR_RedimShort(dataArrayShort, _sizeX, _sizeY)
                Case DataType.GDT_Int32
                    bResult = RasterUtilities.ETR_RedimInteger(dataArrayInt, _sizeX, _sizeY)
                Case DataType.GDT_Float32
                    bResult = RasterUtilities.ETR_RedimSingle(dataArraySingle, _sizeX, _sizeY)
            End Select
            If (bResult = True) Then
                stepPerc = 0
                Select Case _rasDataType
                    Case DataType.GDT_Int16
                        ' The grid is read before being overwritten. The read's result is replaced
                        ' by the write's result, so only the write decides the return value.
                        bResult = readBlock(0, 0, _sizeX, _sizeY, dataArrayShort)
                        For iCol = 0 To dataArrayShort.Length - 1
                            If (frmR Is Nothing = False) Then
                                ' updateProgress runs only once the percentage has moved by at
                                ' least iIter, and numCompl is rounded down to a multiple of
                                ' iIter. Example: iIter 5 and percN 13 show 10.
                                percN = (stepPerc * 100) \ dataArrayShort.Length
                                If ((percN - numCompl) >= iIter) Then
                                    numCompl = (percN \ iIter) * iIter
                                    frmR.updateProgress("", numCompl.ToString & ResourceStrings.fa(7394), numCompl)
                                End If
                            End If
                            ' Option Strict is off, so the Single fill value is converted to Short
                            ' here, and to Integer in the Int32 case, rounding to the nearest
                            ' whole number, with halves going to the even neighbour. Example: 2.5
                            ' becomes 2.
                            dataArrayShort(iCol) = fillValue
                            stepPerc = stepPerc + 1
                        Next iCol
                        bResult = WriteShortBlock(dataArrayShort)
                    Case DataType.GDT_Int32
                        bResult = readBlock(0, 0, _sizeX, _sizeY, dataArrayInt)
                        For iCol = 0 To dataArrayInt.Length - 1
                            If (frmR Is Nothing = False) Then
                                percN = (stepPerc * 100) \ dataArrayInt.Length
                                If ((percN - numCompl) >= iIter) Then
                                    numCompl = (percN \ iIter) * iIter
                                    frmR.updateProgress("", numCompl.ToString & ResourceStrings.fa(7394), numCompl)
                                End If
                            End If
                            dataArrayInt(iCol) = fillValue
                            stepPerc = stepPerc + 1
                        Next iCol
                        bResult = WriteIntBlock(dataArrayInt)
                    Case DataType.GDT_Float32
                        bResult = readBlock(0, 0, _sizeX, _sizeY, dataArraySingle)
                        For iCol = 0 To dataArraySingle.Length - 1
                            If (frmR Is Nothing = False) Then
                                percN = (stepPerc * 100) \ dataArraySingle.Length
                                If ((percN - numCompl) >= iIter) Then
                                    numCompl = (percN \ iIter) * iIter
                                    frmR.updateProgress("", numCompl.ToString & ResourceStrings.fa(7394), numCompl)
                                End If
                            End If
                            dataArraySingle(iCol) = fillValue
                            stepPerc = stepPerc + 1
                        Next iCol
                        bResult = WriteFloatBlock(dataArraySingle)
                End Select
            Else
                ' Fallback path: one row at a time, with progress counted in rows rather than
                ' cells.
                stepPerc = 0
                Select Case _rasDataType
                    Case DataType.GDT_Int16
                        bResult = RasterUtilities.ETR_RedimShort(dataArrayShort, _sizeX, 1)
                        For iRow = 0 To _sizeY - 1
                            If (frmR Is Nothing = False) Then
                                percN = (stepPerc * 100) \ _sizeY
                                If ((percN - numCompl) >= iIter) Then
                                    numCompl = (percN \ iIter) * iIter
                                    frmR.updateProgress("", numCompl.ToString & ResourceStrings.fa(7394), numCompl)
                                End If
                            End If
                            bResult = readBlock(0, iRow, _sizeX, 1, dataArrayShort)
                            For iCol = 0 To _sizeX - 1
                                dataArrayShort(iCol) = fillValue
                            Next iCol
                            bResult = writeBlock(0, iRow, _sizeX, 1, dataArrayShort)
                            stepPerc = stepPerc + 1
                        Next iRow
                    Case DataType.GDT_Int32
                        bResult = RasterUtilities.ETR_RedimInteger(dataArrayInt, _sizeX, 1)
                        For iRow = 0 To _sizeY - 1
                            If (frmR Is Nothing = False) Then
                                percN = (stepPerc * 100) \ _sizeY
                                If ((percN - numCompl) >= iIter) Then
                                    numCompl = (percN \ iIter) * iIter
                                    frmR.updateProgress("", numCompl.ToString & ResourceStrings.fa(7394), numCompl)
                                End If
                            End If
                            bResult = readBlock(0, iRow, _sizeX, 1, dataArrayInt)
                            For iCol = 0 To _sizeX - 1
                                dataArrayInt(iCol) = fillValue
                            Next iCol
                            bResult = writeBlock(0, iRow, _sizeX, 1, dataArrayInt)
                            stepPerc = stepPerc + 1
                        Next iRow
                    Case DataType.GDT_Float32
                        bResult = RasterUtilities.ETR_RedimSingle(dataArraySingle, _sizeX, 1)
                        For iRow = 0 To _sizeY - 1
                            If (frmR Is Nothing = False) Then
                                percN = (stepPerc * 100) \ _sizeY
                                If ((percN - numCompl) >= iIter) Then
                                    numCompl = (percN \ iIter) * iIter
                                    frmR.updateProgress("", numCompl.ToString & ResourceStrings.fa(7394), numCompl)
                                End If
                            End If
                            bResult = readBlock(0, iRow, _sizeX, 1, dataArraySingle)
                            For iCol = 0 To _sizeX - 1
                                dataArraySingle(iCol) = fillValue
                            Next iCol
                            bResult = writeBlock(0, iRow, _sizeX, 1, dataArraySingle)
                            stepPerc = stepPerc + 1
                        Next iRow
                End Select
            End If
            FillAllCells = bResult
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8510), False)
            FillAllCells = False
        End Try
    End Function

    ''' <summary>
    ''' Fills band 1 of an Int16 or Int32 raster with random integers from minValue to maxValue
    ''' inclusive. Other types leave bResult False and write nothing. The whole grid is used when it
    ''' can be allocated, otherwise one row at a time.
    ''' </summary>
    Friend Function FillRandom(ByVal minValue As Integer, ByVal maxValue As Integer, ByRef frmR As frmRun) As Boolean
        Dim iStart, percN, numCompl As Integer
        Dim stepPerc As Long
        Dim bResult As Boolean
        Dim iCol, iRow, iIterate As Integer
        Dim dataArrayInt(1) As Integer
        Dim dataArrayShort(1) As Short
        Dim dataArraySingle(1) As Single
        Dim rGen As New Random

        iIterate = 1
        numCompl = 0

        Try
            If (frmR Is Nothing = False) Then
                Call Utilities.ETR_InitSteps(100, iStart, iIterate)
                frmR.initStep(ResourceStrings.fa(7417), ResourceStrings.fa(7182), 0, iStart, iIterate)
                frmR.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            ' Random.Next excludes its upper bound, so adding one makes maxValue reachable.
            ' Example: 1 and 6 become Next(1, 7), which yields 1 to 6.
            maxValue = maxValue + 1
            ' No buffer is sized for Float32 or other types, so those rasters take the Else
            ' branch, where neither type test matches.
            If (_rasDataType = DataType.GDT_Int16) Then
                bResult = RasterUtilities.ETR_RedimShort(dataArrayShort, _sizeX, _sizeY)
            ElseIf (_rasDataType = DataType.GDT_Int32) Then
                bResult = RasterUtilities.ETR_RedimInteger(dataArrayInt, _sizeX, _sizeY)
            End If
            If (bResult = True) Then
                stepPerc = 0
                Select Case _rasDataType
                    Case DataType.GDT_Int16
                        bResult = readBlock(0, 0, _sizeX, _sizeY, dataArrayShort)
                        For iCol = 0 To dataArrayShort.Length - 1
                            If (frmR Is Nothing = False) Then
                                percN = (stepPerc * 100) \ dataArrayShort.Length
                                If ((percN - numCompl) >= iIterate) Then
                                    numCompl = (percN \ iIterate) * iIterate
                                    frmR.updateProgress("", numCompl.ToString & ResourceStrings.fa(7394), numCompl)
                                End If
                            End If
                            ' Each cell gets its own draw from the single Random made for this
                            ' call.
                            dataArrayShort(iCol) = rGen.Next(minValue, maxValue)
                            stepPerc = stepPerc + 1
                        Next iCol
                        bResult = WriteShortBlock(dataArrayShort)
                    Case DataType.GDT_Int32
                        bResult = readBlock(0, 0, _sizeX, _sizeY, dataArrayInt)
                        For iCol = 0 To dataArrayInt.Length - 1
                            If (frmR Is Nothing = False) Then
                                percN = (stepPerc * 100) \ dataArrayInt.Length
                                If ((percN - numCompl) >= iIterate) Then
                                    numCompl = (percN \ iIterate) * iIterate
                                    frmR.updateProgress("", numCompl.ToString & ResourceStrings.fa(7394), numCompl)
                                End If
                            End If
                            dataArrayInt(iCol) = rGen.Next(minValue, maxValue)
                            stepPerc = stepPerc + 1
                        Next iCol
                        bResult = WriteIntBlock(dataArrayInt)
                End Select
            Else
                stepPerc = 0

                If (_rasDataType = DataType.GDT_Int16) Then
                    bResult = RasterUtilities.ETR_RedimShort(dataArrayShort, _sizeX, 1)
                    For iRow = 0 To _sizeY - 1
                        If (frmR Is Nothing = False) Then
                            percN = (stepPerc * 100) \ _sizeY
                            If ((percN - numCompl) >= iIterate) Then
                                numCompl = (percN \ iIterate) * iIterate
                                frmR.updateProgress("", numCompl.ToString & ResourceStrings.fa(7394), numCompl)
                            End If
                        End If
                        ' The row is read and then fully overwritten, so the read only matters if
                        ' it throws.
                        bResult = readBlock(0, iRow, _sizeX, 1, dataArrayShort)
                        For iCol = 0 To _sizeX - 1
                            dataArrayShort(iCol) = rGen.Next(minValue, maxValue)
                        Next iCol
                        bResult = writeBlock(0, iRow, _sizeX, 1, dataArrayShort)
                        stepPerc = stepPerc + 1
                    Next iRow
                ElseIf (_rasDataType = DataType.GDT_Int32) Then
                    bResult = RasterUtilities.ETR_RedimInteger(dataArrayInt, _sizeX, 1)
                    For iRow = 0 To _sizeY - 1
                        If (frmR Is Nothing = False) Then
                            percN = (stepPerc * 100) \ _sizeY
                            If ((percN - numCompl) >= iIterate) Then
                                numCompl = (percN \ iIterate) * iIterate
                                frmR.updateProgress("", numCompl.ToString & ResourceStrings.fa(7394), numCompl)
                            End If
                        End If
                        bResult = readBlock(0, iRow, _sizeX, 1, dataArrayInt)
                        For iCol = 0 To _sizeX - 1
                            dataArrayInt(iCol) = rGen.Next(minValue, maxValue)
                        Next iCol
                        bResult = writeBlock(0, iRow, _sizeX, 1, dataArrayInt)
                        stepPerc = stepPerc + 1
                    Next iRow
                End If
            End If
            FillRandom = bResult
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8533), False)
            FillRandom = False
        End Try
    End Function

    ''' <summary>
    ''' x and y of each clsXYZ are used directly as column and row indices, not as map
    ''' coordinates. Only band 1 is read and written.
    ''' </summary>
    Friend Function RasterizePoints(ByRef peRanges() As clsXYZ, ByVal bNodata As Boolean, ByVal bZeroData As Boolean, _
                                    ByRef frmR As frmRun) As Boolean
        Dim bResult As Boolean
        Dim iStart, numCompl, percN As Integer
        Dim iIter As Integer = 1
        Dim iPoint, currIndex As Integer
        Dim xIndex, yIndex As Integer
        Dim iBlock, lastBlock, rowOffset, rowIndex, rowsPerRBR As Integer
        Dim cellCount, blockCount As Long
        Dim fOutData(0) As Single
        Dim iOutData(0) As Integer
        Dim sOutData(0) As Short
        Dim obandh As Band

        Try
            If (frmR Is Nothing = False) Then
                Call Utilities.ETR_InitSteps(100, iStart, iIter)
                frmR.initBar(ResourceStrings.fa(7182), 0, iStart, iIter)
            End If
            ' The whole-grid buffer is sized by type. Types other than Int16, Int32 and Float32
            ' leave bResult False and go to the strip branch.
            If (_rasDataType = DataType.GDT_Int16) Then
                bResult = RasterUtilities.ETR_RedimShort(sOutData, _sizeX, _sizeY)
            ElseIf (_rasDataType = DataType.GDT_Int32) Then
                bResult = RasterUtilities.ETR_RedimInteger(iOutData, _sizeX, _sizeY)
            ElseIf (_rasDataType = DataType.GDT_Float32) Then
                bResult = RasterUtilities.ETR_RedimSingle(fOutData, _sizeX, _sizeY)
            End If
            If (bResult = True) Then
                ' obandh is fetched, but all reads and writes below go through readBlock and the
                ' whole-block writers, which use band 1.
                obandh = _bandList.Item(0).Band
                If (_rasDataType = DataType.GDT_Int16) Then
                    bResult = readBlock(0, 0, _sizeX, _sizeY, sOutData)
                ElseIf (_rasDataType = DataType.GDT_Int32) Then
                    bResult = readBlock(0, 0, _sizeX, _sizeY, iOutData)
                ElseIf (_rasDataType = DataType.GDT_Float32) Then
                    bResult = readBlock(0, 0, _sizeX, _sizeY, fOutData)
                End If
                cellCount = 0
                If (bResult = False) Then
                    RasterizePoints = False
                    Exit Function
                End If
                ' Points are applied in array order, so when two points share a cell, the later
                ' one's value stays.
                For iPoint = 0 To peRanges.Length - 1
                    If (frmR Is Nothing = False) Then
                        ' Progress counts points processed, not cells written.
                        percN = (cellCount * 100) \ peRanges.Length
                        If ((percN - numCompl) >= iIter) Then
                            ' On cancel, the method logs and returns True. On this path nothing
                            ' has been written, because the write happens only after the loop.
                            If (frmR.cancelPressed = True) Then
                                Utilities.ETR_WriteLogEntry(ResourceStrings.fa(8552), ResourceStrings.fa(8581), False)
                                RasterizePoints = True
                                Exit Function
                            End If
                            numCompl = (percN \ iIter) * iIter
                            frmR.updateProgress("", numCompl.ToString & ResourceStrings.fa(7394), numCompl)
                        End If
                    End If
                    xIndex = peRanges(iPoint).x
                    yIndex = peRanges(iPoint).y
                    ' Points outside the grid are skipped silently.
                    If (((xIndex >= 0) And (xIndex < _sizeX)) And ((yIndex >= 0) And (yIndex < _sizeY))) Then
                        ' Row-major index. Example: sizeX 100, x 5 and y 2 give 5 + 200 = 205.
                        currIndex = xIndex + (yIndex * _sizeX)
                        If (_rasDataType = DataType.GDT_Int16) Then
                            ' bNodata takes precedence over bZeroData, and z is used only when
                            ' both are False.
                            If (bNodata = True) Then
                                sOutData(currIndex) = _bandList.Item(0).noDataValue
                            Else
                                If (bZeroData = True) Then
                                    sOutData(currIndex) = 0
                                Else
                                    sOutData(currIndex) = peRanges(iPoint).z
                                End If
                            End If
                        ElseIf (_rasDataType = DataType.GDT_Int32) Then
                            If (bNodata = True) Then
                                iOutData(currIndex) = _bandList.Item(0).noDataValue
                            Else
                                If (bZeroData = True) Then
                                    iOutData(currIndex) = 0
                                Else
                                    iOutData(currIndex) = peRanges(iPoint).z
                                End If
                            End If
                        ElseIf (_rasDataType = DataType.GDT_Float32) Then
                            If (bNodata = True) Then
                                fOutData(currIndex) = _bandList.Item(0).noDataValue
                            Else
                                If (bZeroData = True) Then
                                    fOutData(currIndex) = 0
                                Else
                                    fOutData(currIndex) = peRanges(iPoint).z
                                End If
                            End If
                        End If
                    End If
                    cellCount = cellCount + 1
                Next iPoint
                If (_rasDataType = DataType.GDT_Int16) Then
                    bResult = WriteShortBlock(sOutData)
                ElseIf (_rasDataType = DataType.GDT_Int32) Then
                    bResult = WriteIntBlock(iOutData)
                ElseIf (_rasDataType = DataType.GDT_Float32) Then
                    bResult = WriteFloatBlock(fOutData)
                End If
            Else
                ' Strip height is the shared buffer limit divided by the width. Example: a limit
                ' of 100000 and width 1000 give 100-row strips.
                rowsPerRBR = Utilities.BufferLimit \ _sizeX
                ' The loop below is inclusive. With 250 rows and 100-row strips, lastBlock is 2,
                ' and the strips start at rows 0, 100 and 200, the last one 50 rows high. With
                ' exactly 200 rows, the third pass has rowIndex 0.
                lastBlock = _sizeY \ rowsPerRBR
                blockCount = 0
                For iBlock = 0 To lastBlock
                    If (frmR Is Nothing = False) Then
                        ' Progress here counts strips, with lastBlock as the divisor.
                        percN = (blockCount * 100) \ lastBlock
                        If ((percN - numCompl) >= iIter) Then
                            If (frmR.cancelPressed = True) Then
                                Utilities.ETR_WriteLogEntry(ResourceStrings.fa(8552), ResourceStrings.fa(8581), False)
                                RasterizePoints = True
                                Exit Function
                            End If
                            numCompl = (percN \ iIter) * iIter
                            frmR.updateProgress("", numCompl.ToString & ResourceStrings.fa(7394), numCompl)
                        End If
                    End If
                    ' rowOffset is the first grid row of this strip, and rowIndex is how many rows
                    ' it really holds after trimming at the bottom edge.
                    rowOffset = iBlock * rowsPerRBR
                    rowIndex = rowsPerRBR
                    If (rowOffset + rowIndex > _sizeY) Then
                        rowIndex = _sizeY - rowOffset
                    End If
                    If (_rasDataType = DataType.GDT_Int16) Then
                        bResult = RasterUtilities.ETR_RedimShort(sOutData, _sizeX, rowIndex)
                        bResult = readBlock(0, rowOffset, _sizeX, rowIndex, sOutData)
                        For iPoint = 0 To peRanges.Length - 1
                            yIndex = peRanges(iPoint).y
                            ' Every point is tested against every strip, and only points whose row
                            ' falls in the current strip are applied, using a row index local to
                            ' the strip.
                            If ((yIndex >= rowOffset) And (yIndex <= rowOffset + rowsPerRBR - 1)) Then
                                xIndex = peRanges(iPoint).x
                                currIndex = xIndex + ((yIndex - rowOffset) * _sizeX)
                                If (bNodata = True) Then
                                    sOutData(currIndex) = _bandList.Item(0).noDataValue
                                Else
                                    If (bZeroData = True) Then
                                        sOutData(currIndex) = 0
                                    Else
                                        sOutData(currIndex) = peRanges(iPoint).z
                                    End If
                                End If
                            End If
                        Next iPoint
                        bResult = writeBlock(0, rowOffset, _sizeX, rowIndex, sOutData)
                    ElseIf (_rasDataType = DataType.GDT_Int32) Then
                        bResult = RasterUtilities.ETR_RedimInteger(iOutData, _sizeX, rowIndex)
                        bResult = readBlock(0, rowOffset, _sizeX, rowIndex, iOutData)
                        For iPoint = 0 To peRanges.Length - 1
                            yIndex = peRanges(iPoint).y
                            If ((yIndex >= rowOffset) And (yIndex <= rowOffset + rowsPerRBR - 1)) Then
                                xIndex = peRanges(iPoint).x
                                currIndex = xIndex + ((yIndex - rowOffset) * _sizeX)
                                If (bNodata = True) Then
                                    iOutData(currIndex) = _bandList.Item(0).noDataValue
                                Else
                                    If (bZeroData = True) Then
                                        iOutData(currIndex) = 0
                                    Else
                                        iOutData(currIndex) = peRanges(iPoint).z
                                    End If
                                End If
                            End If
                        Next iPoint
                        bResult = writeBlock(0, rowOffset, _sizeX, rowIndex, iOutData)
                    ElseIf (_rasDataType = DataType.GDT_Float32) Then
                        bResult = RasterUtilities.ETR_RedimSingle(fOutData, _sizeX, rowIndex)
                        bResult = readBlock(0, rowOffset, _sizeX, rowIndex, fOutData)
                        For iPoint = 0 To peRanges.Length - 1
                            yIndex = peRanges(iPoint).y
                            If ((yIndex >= rowOffset) And (yIndex <= rowOffset + rowsPerRBR - 1)) Then
                                xIndex = peRanges(iPoint).x
                                currIndex = xIndex + ((yIndex - rowOffset) * _sizeX)
                                If (bNodata = True) Then
                                    fOutData(currIndex) = _bandList.Item(0).noDataValue
                                Else
                                    If (bZeroData = True) Then
                                        fOutData(currIndex) = 0
                                    Else
                                        fOutData(currIndex) = peRanges(iPoint).z
                                    End If
                                End If
                            End If
                        Next iPoint
                        bResult = writeBlock(0, rowOffset, _sizeX, rowIndex, fOutData)
                    End If
                    blockCount = blockCount + 1
                Next iBlock
            End If
            RasterizePoints = bResult
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8581), False)
            RasterizePoints = False
        End Try
    End Function

    ''' <summary>
    ''' Burns scan-line ranges of polygons into band 1, strip by strip. Each clsRange gives a row y
    ''' and an inclusive column span x1 to x2. Each polygon's value comes from rangeValue, or is 0
    ''' when bZeroData is True.
    ''' </summary>
    Friend Function RasterizePolygons(ByRef polyRANGES As List(Of clsPolyRange), ByVal bZeroData As Boolean, ByRef frmR As frmRun) As Boolean
        Dim bResult As Boolean
        Dim iStart, numCompl, percN As Integer
        Dim iIter As Integer = 1
        Dim currIndex As Integer
        Dim xIndex, yIndex, xMin, xMax As Integer
        Dim iBlock, lastBlock, rowOffset, rowIndex, rowsPerRBR As Integer
        Dim blockCount As Long
        Dim fOutData(1) As Single
        Dim fillValue As Single
        Dim rangeList As List(Of clsRange)
        Dim rgRange As clsPolyRange
        Dim gRange As clsRange

        Try
            If (frmR Is Nothing = False) Then
                Call Utilities.ETR_InitSteps(100, iStart, iIter)
                frmR.initBar(ResourceStrings.fa(7182), 0, iStart, iIter)
            End If
            ' fillValue starts at 0 and is never changed when bZeroData is True, so every range is
            ' written as 0.
            fillValue = 0.0#
            ' Strip sizing matches RasterizePoints' fallback. Here, though, strips are used even
            ' when the whole grid would fit.
            rowsPerRBR = (Utilities.BufferLimit \ _sizeX)
            lastBlock = _sizeY \ rowsPerRBR
            blockCount = 0
            For iBlock = 0 To lastBlock
                If (frmR Is Nothing = False) Then
                    ' A single-strip raster would divide by lastBlock = 0, so progress is fixed at
                    ' 50 percent.
                    If (lastBlock = 0) Then
                        percN = 50
                    Else
                        percN = (blockCount * 100) \ lastBlock
                    End If
                    If ((percN - numCompl) >= iIter) Then
                        numCompl = (percN \ iIter) * iIter
                        frmR.updateProgress("", numCompl.ToString & ResourceStrings.fa(7394), numCompl)
                    End If
                End If
                rowOffset = iBlock * rowsPerRBR
                rowIndex = rowsPerRBR
                If ((rowOffset + rowIndex) > _sizeY) Then
                    rowIndex = _sizeY - rowOffset
                End If
                ' Each strip's buffer is resized to its trimmed height, then filled from the file,
                ' so cells outside any polygon keep their current values.
                bResult = RasterUtilities.ETR_RedimSingle(fOutData, _sizeX, rowIndex)
                bResult = readBlock(0, rowOffset, _sizeX, rowIndex, fOutData)
                ' Polygons are applied in list order, so where ranges overlap, the later polygon's
                ' value stays.
                For Each rgRange In polyRANGES
                    ' Get the ranges.
                    rangeList = rgRange.lineRanges
                    ' Get range value
                    If (bZeroData = False) Then
                        fillValue = rgRange.rangeValue
                    End If
                    For Each gRange In rangeList
                        ' Assign the value for the current range.
                        yIndex = gRange.y
                        ' Unlike RasterizePoints, this row test uses the trimmed strip height, so
                        ' ranges in rows past the grid are ignored.
                        If ((yIndex >= rowOffset) And (yIndex <= (rowOffset + rowIndex - 1))) Then
                            xMin = gRange.x1
                            xMax = gRange.x2
                            ' Both ends are inclusive. Example: x1 3 and x2 5 write columns 3, 4
                            ' and 5.
                            For xIndex = xMin To xMax
                                currIndex = xIndex + ((yIndex - rowOffset) * _sizeX)
                                fOutData(currIndex) = fillValue
                            Next xIndex
                        End If
                    Next gRange
                Next rgRange
                ' Strips are written through the dataset-level writeBlock, which targets band 1
                ' only.
                bResult = writeBlock(0, rowOffset, _sizeX, rowIndex, fOutData)
                blockCount = blockCount + 1
            Next iBlock
            RasterizePolygons = bResult
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8602), False)
            RasterizePolygons = False
        End Try
    End Function

    ''' <summary>
    ''' Like RasterizePolygons, but it tries one whole-grid buffer first and writes the result into
    ''' every band. The base values are read from band 1 only, so after the call, every band holds
    ''' band 1's old contents with the polygons burned in.
    ''' </summary>
    Friend Function RasterizePolygonsFull(ByRef currRanges As List(Of clsPolyRange), ByVal bZeroData As Boolean, ByRef frmR As frmRun) As Boolean
        Dim bResult As Boolean
        Dim bProgress As Boolean = False
        Dim iStart, numCompl, percN As Integer
        Dim iIter As Integer = 1
        Dim currIndex As Integer
        Dim xIndex, iBand As Integer
        Dim fillValue As Single
        Dim dataArraySingle(1) As Single
        Dim cellCount As Long
        Dim rangeList As List(Of clsRange)
        Dim rgRange As clsPolyRange
        Dim gRange As clsRange
        Dim iXmin, iXmax As Integer
        Dim iY As Integer
        Dim rowsPerRBR, lastBlock, iBlock, rowOffset, rowIndex As Integer

        Try
            If (Not (frmR Is Nothing)) Then
                bProgress = True
            End If
            If (bProgress = True) Then
                Call Utilities.ETR_InitSteps(100, iStart, iIter)
                frmR.initStep(ResourceStrings.fa(7417), ResourceStrings.fa(7182), 0, iStart, iIter)
                frmR.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            fillValue = 0.0#
            ' A False result means the whole grid cannot be buffered, which selects the strip
            ' branch.
            bResult = RasterUtilities.ETR_RedimSingle(dataArraySingle, _sizeX, _sizeY)
            If (bResult = True) Then
                bResult = readBlock(0, 0, _sizeX, _sizeY, dataArraySingle)
                cellCount = 0
                For Each rgRange In currRanges
                    If (bProgress = True) Then
                        ' Progress counts polygons processed. Cancelling returns True, and on this
                        ' path nothing has been written yet.
                        percN = (cellCount * 100) \ currRanges.Count
                        If ((percN - numCompl) >= iIter) Then
                            If (frmR.cancelPressed = True) Then
                                Utilities.ETR_WriteLogEntry(ResourceStrings.fa(8552), ResourceStrings.fa(8633), False)
                                RasterizePolygonsFull = True
                                Exit Function
                            End If
                            numCompl = (percN \ iIter) * iIter
                            frmR.updateProgress("", numCompl.ToString & ResourceStrings.fa(7394), numCompl)
                        End If
                    End If
                    ' Get the ranges.
                    rangeList = rgRange.lineRanges
                    ' Get range value
                    If (bZeroData = False) Then
                        fillValue = rgRange.rangeValue
                    End If
                    For Each gRange In rangeList
                        ' Assign the value for the current range.
                        iY = gRange.y
                        iXmin = gRange.x1
                        iXmax = gRange.x2
                        ' The whole-grid path does no row or column bounds check, so every range
                        ' must lie inside the grid.
                        For xIndex = iXmin To iXmax
                            currIndex = xIndex + (iY * _sizeX)
                            dataArraySingle(currIndex) = fillValue
                        Next xIndex
                    Next gRange
                    cellCount = cellCount + 1
                Next rgRange
                ' The same buffer is written to each band through the band-index overload of
                ' writeBlock. Only the last band's write result is kept.
                For iBand = 0 To _numBands - 1 Step 1
                    bResult = writeBlock(0, 0, _sizeX, _sizeY, iBand, dataArraySingle)
                Next iBand
            Else
                cellCount = 0
                ' Strips are sized as in RasterizePoints, from the shared buffer limit and the
                ' width.
                rowsPerRBR = Utilities.BufferLimit \ _sizeX
                lastBlock = _sizeY \ rowsPerRBR

                For iBlock = 0 To lastBlock Step 1
                    rowOffset = iBlock * rowsPerRBR
                    rowIndex = rowsPerRBR
                    If ((rowOffset + rowIndex) > _sizeY) Then
                        rowIndex = _sizeY - rowOffset
                    End If
                    bResult = RasterUtilities.ETR_RedimSingle(dataArraySingle, _sizeX, rowIndex)
                    bResult = readBlock(0, rowOffset, _sizeX, rowIndex, dataArraySingle)
                    For Each rgRange In currRanges
                        If (bProgress = True) Then
                            percN = (cellCount * 100) \ currRanges.Count
                            If ((percN - numCompl) >= iIter) Then
                                If (frmR.cancelPressed = True) Then
                                    Utilities.ETR_WriteLogEntry(ResourceStrings.fa(8552), ResourceStrings.fa(8633), False)
                                    RasterizePolygonsFull = True
                                    Exit Function
                                End If
                                numCompl = (percN \ iIter) * iIter
                                frmR.updateProgress("", numCompl.ToString & ResourceStrings.fa(7394), numCompl)
                            End If
                        End If
                        ' Get the ranges.
                        rangeList = rgRange.lineRanges
                        ' Get range value
                        If (bZeroData = False) Then
                            fillValue = rgRange.rangeValue
                        End If
                        For Each gRange In rangeList
                            ' Assign the value for the current range.
                            iY = gRange.y
                            If ((iY >= rowOffset) And (iY <= (rowOffset + rowIndex - 1))) Then
                                iXmin = gRange.x1
                                iXmax = gRange.x2
                                For xIndex = iXmin To iXmax
                                    currIndex = xIndex + ((iY - rowOffset) * _sizeX)
                                    dataArraySingle(currIndex) = fillValue
                                Next xIndex
                            End If
                        Next gRange
                        cellCount = cellCount + 1
                    Next rgRange
                    ' Every band gets the same strip, written at the same row offset.
                    For iBand = 0 To _numBands - 1 Step 1
                        bResult = writeBlock(0, rowOffset, _sizeX, rowIndex, iBand, dataArraySingle)
                    Next iBand
                Next iBlock
            End If
            RasterizePolygonsFull = bResult
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8633), False)
            RasterizePolygonsFull = False
        End Try
    End Function

    ''' <summary>
    ''' Reads a window of the band at a zero-based list index into a Single array, which GDAL
    ''' converts from the band's own type. The buffer size equals the window, so no resampling
    ''' happens, and zero spacings mean packed row-major layout. The array must already hold xSize *
    ''' ySize values.
    ''' </summary>
    Public Function readBlock(ByVal xOffset As Integer, ByVal yOffset As Integer, ByVal xSize As Integer, _
                              ByVal ySize As Integer, ByVal bandIndex As Integer, ByRef readArray() As Single) As Boolean
        Dim cpe As CPLErr
        Dim iBand As Band

        Try
            iBand = _bandList.Item(bandIndex).Band
            cpe = iBand.ReadRaster(xOffset, yOffset, xSize, ySize, readArray, xSize, ySize, 0, 0)
            If (cpe = CPLErr.CE_None) Then
                readBlock = True
            Else
                readBlock = False
            End If
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8670), False)
            readBlock = False
        End Try
    End Function

    ''' <summary>
    ''' The same as the band-index overload, but always band 1, meaning list index 0.
    ''' </summary>
    Public Function readBlock(ByVal xOffset As Integer, ByVal yOffset As Integer, ByVal xSize As Integer, _
                              ByVal ySize As Integer, ByRef readArray() As Single) As Boolean
        Dim cpe As CPLErr
        Dim iBand As Band

        Try
            iBand = _bandList.Item(0).Band
            cpe = iBand.ReadRaster(xOffset, yOffset, xSize, ySize, readArray, xSize, ySize, 0, 0)
            If (cpe = CPLErr.CE_None) Then
                readBlock = True
            Else
                readBlock = False
            End If
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8670), False)
            readBlock = False
        End Try
    End Function

    ''' <summary>
    ''' Band 1 read into Integer values, converted by GDAL from the band's type.
    ''' </summary>
    Public Function readBlock(ByVal xOffset As Integer, ByVal yOffset As Integer, ByVal xSize As Integer, _
                              ByVal ySize As Integer, ByRef readArray() As Integer) As Boolean
        Dim cpe As CPLErr
        Dim iBand As Band

        Try
            iBand = _bandList.Item(0).Band
            cpe = iBand.ReadRaster(xOffset, yOffset, xSize, ySize, readArray, xSize, ySize, 0, 0)
            If (cpe = CPLErr.CE_None) Then
                readBlock = True
            Else
                readBlock = False
            End If
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8670), False)
            readBlock = False
        End Try
    End Function

    ''' <summary>
    ''' Band 1 read into Short values, converted by GDAL from the band's type.
    ''' </summary>
    Public Function readBlock(ByVal xOffset As Integer, ByVal yOffset As Integer, ByVal xSize As Integer, _
                              ByVal ySize As Integer, ByRef readArray() As Short) As Boolean
        Dim cpe As CPLErr
        Dim iBand As Band

        Try
            iBand = _bandList.Item(0).Band
            cpe = iBand.ReadRaster(xOffset, yOffset, xSize, ySize, readArray, xSize, ySize, 0, 0)
            If (cpe = CPLErr.CE_None) Then
                readBlock = True
            Else
                readBlock = False
            End If
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8670), False)
            readBlock = False
        End Try
    End Function

    ''' <summary>
    ''' Band 1 read into Byte values, converted by GDAL from the band's type.
    ''' </summary>
    Public Function readBlock(ByVal xOffset As Integer, ByVal yOffset As Integer, ByVal xSize As Integer, _
                              ByVal ySize As Integer, ByRef readArray() As Byte) As Boolean
        Dim cpe As CPLErr
        Dim iBand As Band

        Try
            iBand = _bandList.Item(0).Band
            cpe = iBand.ReadRaster(xOffset, yOffset, xSize, ySize, readArray, xSize, ySize, 0, 0)
            If (cpe = CPLErr.CE_None) Then
                readBlock = True
            Else
                readBlock = False
            End If
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8670), False)
            readBlock = False
        End Try
    End Function

    ''' <summary>
    ''' Writes a window into band 1 through the dataset. The band map {1} selects the band, and zero
    ''' spacings mean a packed row-major buffer of xSize * ySize values.
    ''' </summary>
    Public Function writeBlock(ByVal xOffset As Integer, ByVal yOffset As Integer, _
                               ByVal xSize As Integer, ByVal ySize As Integer, ByRef writeArray() As Single) As Boolean
        Dim bandCount As Integer = 1
        Dim cErr As CPLErr
        Dim outData(0) As Integer

        Try
            outData(0) = 1
            cErr = _dataset.WriteRaster(xOffset, yOffset, xSize, ySize, writeArray, xSize, ySize, bandCount, outData, 0, 0, 0)
            If (cErr = CPLErr.CE_None) Then
                writeBlock = True
            Else
                writeBlock = False
            End If
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8689), False)
            writeBlock = False
        End Try
    End Function

    ''' <summary>
    ''' Writes a window into the band at a zero-based list index through its clsBand wrapper.
    ''' RasterizePolygonsFull relies on this overload to reach bands beyond the first.
    ''' </summary>
    Public Function writeBlock(ByVal xOffset As Integer, ByVal yOffset As Integer, _
                               ByVal xSize As Integer, ByVal ySize As Integer, ByVal bandIndex As Integer, ByRef writeArray() As Single) As Boolean
        Dim cpe As CPLErr
        Dim iBand As Band

        Try
            iBand = _bandList.Item(bandIndex).Band
            cpe = iBand.WriteRaster(xOffset, yOffset, xSize, ySize, writeArray, xSize, ySize, 0, 0)
            If (cpe = CPLErr.CE_None) Then
                writeBlock = True
            Else
                writeBlock = False
            End If
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8689), False)
            writeBlock = False
        End Try
    End Function

    ''' <summary>
    ''' The Integer version of the band 1 dataset-level write.
    ''' </summary>
    Public Function writeBlock(ByVal xOffset As Integer, ByVal yOffset As Integer, _
                               ByVal xSize As Integer, ByVal ySize As Integer, ByRef writeArray() As Integer) As Boolean
        Dim bandCount As Integer = 1
        Dim cErr As CPLErr
        Dim outData(0) As Integer

        Try
            outData(0) = 1
            cErr = _dataset.WriteRaster(xOffset, yOffset, xSize, ySize, writeArray, xSize, ySize, bandCount, outData, 0, 0, 0)
            If (cErr = CPLErr.CE_None) Then
                writeBlock = True
            Else
                writeBlock = False
            End If
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8689), False)
            writeBlock = False
        End Try
    End Function

    ''' <summary>
    ''' The Short version of the band 1 dataset-level write.
    ''' </summary>
    Public Function writeBlock(ByVal xOffset As Integer, ByVal yOffset As Integer, _
                               ByVal xSize As Integer, ByVal ySize As Integer, ByRef writeArray() As Short) As Boolean
        Dim bandCount As Integer = 1
        Dim cErr As CPLErr
        Dim outData(0) As Integer

        Try
            outData(0) = 1
            cErr = _dataset.WriteRaster(xOffset, yOffset, xSize, ySize, writeArray, xSize, ySize, bandCount, outData, 0, 0, 0)
            If (cErr = CPLErr.CE_None) Then
                writeBlock = True
            Else
                writeBlock = False
            End If
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8689), False)
            writeBlock = False
        End Try
    End Function

    ''' <summary>
    ''' The Byte version of the band 1 dataset-level write.
    ''' </summary>
    Public Function writeBlock(ByVal xOffset As Integer, ByVal yOffset As Integer, _
                               ByVal xSize As Integer, ByVal ySize As Integer, ByRef writeArray() As Byte) As Boolean
        Dim bandCount As Integer = 1
        Dim cErr As CPLErr
        Dim outData(0) As Integer

        Try
            outData(0) = 1
            cErr = _dataset.WriteRaster(xOffset, yOffset, xSize, ySize, writeArray, xSize, ySize, bandCount, outData, 0, 0, 0)
            If (cErr = CPLErr.CE_None) Then
                writeBlock = True
            Else
                writeBlock = False
            End If
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8689), False)
            writeBlock = False
        End Try
    End Function

    ''' <summary>
    ''' Converts a map x to a column counted from the left edge. Example: xMin 100, cell 10 and x
    ''' 137 give floor(3.7) = 3. A coordinate outside, or exactly on, either edge returns 0, the
    ''' same as the first column.
    ''' </summary>
    Public Function getColumn(ByRef xCoor As Double) As Integer
        Try
            If ((xCoor > _xMin) And (xCoor < _xMax)) Then
                getColumn = Math.Floor((xCoor - _xMin) / _cellSize)
            Else
                getColumn = 0
            End If
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8710), False)
            getColumn = 0
        End Try
    End Function

    ''' <summary>
    ''' Converts a map y to a row counted from the top. Example: yMin 0, 10 rows and cell 1: y 9.5
    ''' gives 10 - 9 - 1 = 0, and y 0.5 gives 9. Values outside, or exactly on, either edge return
    ''' 0, the same as the top row.
    ''' </summary>
    Public Function getRow(ByRef yCoor As Double) As Integer
        Dim iRowNumber As Integer

        Try
            If ((yCoor > _yMin) And (yCoor < _yMax)) Then
                iRowNumber = CInt(_sizeY - Math.Floor((yCoor - _yMin) / _cellSize)) - 1
            Else
                iRowNumber = 0
            End If
            getRow = iRowNumber
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8729), False)
            getRow = 0
        End Try
    End Function

    ''' <summary>
    ''' Runs an exact statistics scan of band 1 on every call. Calling this and getMinValue scans
    ''' the band twice, while getStatValues returns all four values from one scan.
    ''' </summary>
    Public Function getMaxValue() As Double
        Dim cpe As CPLErr
        Dim iBand As Band
        Dim dMin, dMax, dMean, dStdDev As Double

        Try
            iBand = _dataset.GetRasterBand(1)
            cpe = iBand.ComputeStatistics(False, dMin, dMax, dMean, dStdDev, Nothing, String.Empty)
            getMaxValue = dMax
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8742), False)
            getMaxValue = 0.0
        End Try
    End Function

    ''' <summary>
    ''' Also runs a full exact scan of band 1, and returns 0.0 after logging if the scan throws.
    ''' </summary>
    Public Function getMinValue() As Double
        Dim cpe As CPLErr
        Dim iBand As Band
        Dim dMin, dMax, dMean, dStdDev As Double

        Try
            iBand = _dataset.GetRasterBand(1)
            cpe = iBand.ComputeStatistics(False, dMin, dMax, dMean, dStdDev, Nothing, String.Empty)
            getMinValue = dMin
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8765), False)
            getMinValue = 0.0
        End Try
    End Function

    ''' <summary>
    ''' The four ByRef outputs receive the statistics directly. True means only that no exception
    ''' was thrown, because the CPLErr result is not checked.
    ''' </summary>
    Public Function getStatValues(ByRef minVal As Double, ByRef maxVal As Double, ByRef meanVal As Double, ByRef stdevVal As Double, ByVal bandNo As Integer) As Boolean
        Dim iBand As Band
        Dim cpe As CPLErr

        Try
            iBand = _dataset.GetRasterBand(bandNo + 1)
            ' Exact statistics from band bandNo, counted from 0 as in bandList.
            cpe = iBand.ComputeStatistics(False, minVal, maxVal, meanVal, stdevVal, Nothing, String.Empty)
            getStatValues = True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8788), False)
            getStatValues = False
        End Try
    End Function

    ''' <summary>
    ''' Builds a new clsExtent from the stored bounds, which reflect the grid as created or opened
    ''' unless a setter changed them afterwards.
    ''' </summary>
    Public Function getExtent() As clsExtent
        Try
            Dim newExtent As New clsExtent(_xMin, _xMax, _yMin, _yMax)
            getExtent = newExtent
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8815), False)
            getExtent = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps the upper-cased extension to a GDAL driver name through five pairs of resource strings.
    ''' An unmatched extension, or an exception, returns an empty string, which every create, copy
    ''' and delete method treats as failure.
    ''' </summary>
    Private Function getDriverNameByExt(ByVal sFilename As String) As String
        Try
            Dim sTmp As String
            ' Path.GetExtension keeps the leading dot, so the resource keys are compared with it
            ' included.
            Select Case Path.GetExtension(sFilename).ToUpper()
                Case ResourceStrings.fa(8834)
                    sTmp = ResourceStrings.fa(8843)
                Case ResourceStrings.fa(8852)
                    sTmp = ResourceStrings.fa(8861)
                Case ResourceStrings.fa(8868)
                    sTmp = ResourceStrings.fa(8877)
                Case ResourceStrings.fa(8884)
                    sTmp = ResourceStrings.fa(8893)
                Case ResourceStrings.fa(8904)
                    sTmp = ResourceStrings.fa(8913)
                Case Else
                    getDriverNameByExt = String.Empty
                    Exit Function
            End Select

            getDriverNameByExt = sTmp
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8920), False)
            getDriverNameByExt = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Deletes the file at _fileName through its format driver. A raster opened by the path
    ''' constructor has no _fileName, so the lookup inside getDriverNameByExt throws, is logged
    ''' there, and this returns False.
    ''' </summary>
    Public Function deleteRaster() As Boolean
        Dim sDriver As String = String.Empty

        Try
            Dim filePath As String = _fileName
            sDriver = getDriverNameByExt(filePath)
            If (sDriver = String.Empty) Then
                deleteRaster = False
                Exit Function
            End If
            Dim hDriver As OSGeo.GDAL.Driver = OSGeo.GDAL.Gdal.GetDriverByName(sDriver)
            ' A driver name that GDAL does not recognise returns False before anything is deleted.
            If (hDriver Is Nothing) Then
                deleteRaster = False
                Exit Function
            End If
            hDriver.Delete(filePath)
            deleteRaster = True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), ResourceStrings.fa(8947), False)
            deleteRaster = False
        End Try
    End Function

End Class
End Namespace
