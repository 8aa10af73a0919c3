' Stand-in for GDAL's C# bindings, namespace OSGeo.GDAL: the raster members the project calls,
' each handed on to Debian's libgdal.so.32 (GDAL 3.6 C API). Enum values equal GDAL's C values.
Namespace OSGeo.GDAL

Public Enum DataType
    GDT_Unknown = 0
    GDT_Byte = 1
    GDT_UInt16 = 2
    GDT_Int16 = 3
    GDT_UInt32 = 4
    GDT_Int32 = 5
    GDT_Float32 = 6
    GDT_Float64 = 7
    GDT_CInt16 = 8
    GDT_CInt32 = 9
    GDT_CFloat32 = 10
    GDT_CFloat64 = 11
    GDT_UInt64 = 12
    GDT_Int64 = 13
    GDT_TypeCount = 14
End Enum

Public Enum CPLErr
    CE_None = 0
    CE_Debug = 1
    CE_Warning = 2
    CE_Failure = 3
    CE_Fatal = 4
End Enum

Public Enum Access
    GA_ReadOnly = 0
    GA_Update = 1
End Enum

Public Enum RATFieldType
    GFT_Integer = 0
    GFT_Real = 1
    GFT_String = 2
End Enum

Public Enum RATFieldUsage
    GFU_Generic = 0
    GFU_PixelCount = 1
    GFU_Name = 2
    GFU_Min = 3
    GFU_Max = 4
    GFU_MinMax = 5
    GFU_Red = 6
    GFU_Green = 7
    GFU_Blue = 8
    GFU_Alpha = 9
    GFU_RedMin = 10
    GFU_GreenMin = 11
    GFU_BlueMin = 12
    GFU_AlphaMin = 13
    GFU_RedMax = 14
    GFU_GreenMax = 15
    GFU_BlueMax = 16
    GFU_AlphaMax = 17
    GFU_MaxCount = 18
End Enum

''' <summary>
''' GDAL progress callback (GDALProgressFunc).
''' </summary>
Public Delegate Function GDALProgressFuncDelegate(ByVal Complete As Double, ByVal Message As IntPtr, ByVal Data As IntPtr) As Integer

''' <summary>
''' Colour tables are not used; the type exists for the project's Imports.
''' </summary>
Public Class ColorTable
End Class

''' <summary>
''' Driver registration, opening and driver lookup.
''' </summary>
Public NotInheritable Class Gdal
    Private Sub New()
    End Sub

    Public Shared Sub AllRegister()
        GdalApi.RunSub(Sub() GdalApi.GDALAllRegister())
    End Sub

    ''' <summary>
    ''' GDALOpen; a file that cannot be opened raises ApplicationException.
    ''' </summary>
    Public Shared Function Open(ByVal utf8_path As String, ByVal eAccess As Access) As Dataset
        GdalApi.Reset()
        Dim h As IntPtr = GdalApi.CheckHandle(GdalApi.GDALOpen(utf8_path, CInt(eAccess)), "Open " & utf8_path)
        Return New Dataset(h)
    End Function

    ''' <summary>
    ''' Nothing when no driver has that short name.
    ''' </summary>
    Public Shared Function GetDriverByName(ByVal name As String) As Driver
        Dim h As IntPtr = GdalApi.Run(Function() GdalApi.GDALGetDriverByName(name))
        If h = IntPtr.Zero Then Return Nothing
        Return New Driver(h)
    End Function
End Class

''' <summary>
''' A GDAL raster driver (borrowed handle, owned by GDAL's driver manager).
''' </summary>
Public Class Driver
    Private ReadOnly _h As IntPtr

    Friend Sub New(ByVal h As IntPtr)
        _h = h
    End Sub

    Public Function Create(ByVal utf8_path As String, ByVal xsize As Integer, ByVal ysize As Integer, ByVal bands As Integer, ByVal eType As DataType, ByVal options As String()) As Dataset
        GdalApi.Reset()
        Dim h As IntPtr = GdalApi.CheckHandle(GdalApi.GDALCreate(_h, utf8_path, xsize, ysize, bands, CInt(eType), ToCsl(options)), "Create " & utf8_path)
        Return New Dataset(h)
    End Function

    Public Function Delete(ByVal utf8_path As String) As Integer
        Return GdalApi.Run(Function() GdalApi.GDALDeleteDataset(_h, utf8_path))
    End Function

    ''' <summary>
    ''' String list for char** options: the array plus a closing null; Nothing stays NULL.
    ''' </summary>
    Friend Shared Function ToCsl(ByVal options As String()) As String()
        If options Is Nothing Then Return Nothing
        Dim a(options.Length) As String
        Array.Copy(options, a, options.Length)
        Return a
    End Function
End Class

''' <summary>
''' An open raster dataset. Owned: Dispose (or the finalizer, or process exit) closes it with
''' GDALClose, which flushes written data.
''' </summary>
Public Class Dataset
    Inherits NativeHandleOwner

    Friend Sub New(ByVal h As IntPtr)
        MyBase.New(True)
        _h = h
    End Sub

    Public ReadOnly Property RasterXSize As Integer
        Get
            Return GdalApi.GDALGetRasterXSize(Handle)
        End Get
    End Property

    Public ReadOnly Property RasterYSize As Integer
        Get
            Return GdalApi.GDALGetRasterYSize(Handle)
        End Get
    End Property

    Public ReadOnly Property RasterCount As Integer
        Get
            Return GdalApi.GDALGetRasterCount(Handle)
        End Get
    End Property

    Public Function GetRasterBand(ByVal nBand As Integer) As Band
        GdalApi.Reset()
        Dim h As IntPtr = GdalApi.CheckHandle(GdalApi.GDALGetRasterBand(Handle, nBand), "GetRasterBand " & nBand)
        Return New Band(h, Me)
    End Function

    Public Function GetProjectionRef() As String
        Dim s As String = GdalApi.Run(Function() GdalApi.PtrToText(GdalApi.GDALGetProjectionRef(Handle)))
        Return If(s, String.Empty)
    End Function

    Public Function SetProjection(ByVal prj As String) As CPLErr
        Return CType(GdalApi.Run(Function() GdalApi.GDALSetProjection(Handle, prj)), CPLErr)
    End Function

    ''' <summary>
    ''' Fills the caller's 6-element array.
    ''' </summary>
    Public Sub GetGeoTransform(ByVal argout As Double())
        GdalApi.RunSub(Sub() GdalApi.GDALGetGeoTransform(Handle, argout))
    End Sub

    Public Function SetGeoTransform(ByVal argin As Double()) As CPLErr
        Return CType(GdalApi.Run(Function() GdalApi.GDALSetGeoTransform(Handle, argin)), CPLErr)
    End Function

    Public Sub FlushCache()
        GdalApi.RunSub(Sub() GdalApi.GDALFlushCache(Handle))
    End Sub

    Public Function WriteRaster(ByVal xOff As Integer, ByVal yOff As Integer, ByVal xSize As Integer, ByVal ySize As Integer, ByVal buffer As Single(), ByVal buf_xSize As Integer, ByVal buf_ySize As Integer, ByVal bandCount As Integer, ByVal bandMap As Integer(), ByVal pixelSpace As Integer, ByVal lineSpace As Integer, ByVal bandSpace As Integer) As CPLErr
        Return RasterIO(xOff, yOff, xSize, ySize, buffer, buf_xSize, buf_ySize, DataType.GDT_Float32, bandCount, bandMap, pixelSpace, lineSpace, bandSpace)
    End Function

    Public Function WriteRaster(ByVal xOff As Integer, ByVal yOff As Integer, ByVal xSize As Integer, ByVal ySize As Integer, ByVal buffer As Integer(), ByVal buf_xSize As Integer, ByVal buf_ySize As Integer, ByVal bandCount As Integer, ByVal bandMap As Integer(), ByVal pixelSpace As Integer, ByVal lineSpace As Integer, ByVal bandSpace As Integer) As CPLErr
        Return RasterIO(xOff, yOff, xSize, ySize, buffer, buf_xSize, buf_ySize, DataType.GDT_Int32, bandCount, bandMap, pixelSpace, lineSpace, bandSpace)
    End Function

    Public Function WriteRaster(ByVal xOff As Integer, ByVal yOff As Integer, ByVal xSize As Integer, ByVal ySize As Integer, ByVal buffer As Short(), ByVal buf_xSize As Integer, ByVal buf_ySize As Integer, ByVal bandCount As Integer, ByVal bandMap As Integer(), ByVal pixelSpace As Integer, ByVal lineSpace As Integer, ByVal bandSpace As Integer) As CPLErr
        Return RasterIO(xOff, yOff, xSize, ySize, buffer, buf_xSize, buf_ySize, DataType.GDT_Int16, bandCount, bandMap, pixelSpace, lineSpace, bandSpace)
    End Function

    Public Function WriteRaster(ByVal xOff As Integer, ByVal yOff As Integer, ByVal xSize As Integer, ByVal ySize As Integer, ByVal buffer As Byte(), ByVal buf_xSize As Integer, ByVal buf_ySize As Integer, ByVal bandCount As Integer, ByVal bandMap As Integer(), ByVal pixelSpace As Integer, ByVal lineSpace As Integer, ByVal bandSpace As Integer) As CPLErr
        Return RasterIO(xOff, yOff, xSize, ySize, buffer, buf_xSize, buf_ySize, DataType.GDT_Byte, bandCount, bandMap, pixelSpace, lineSpace, bandSpace)
    End Function

    Private Function RasterIO(ByVal xOff As Integer, ByVal yOff As Integer, ByVal xSize As Integer, ByVal ySize As Integer, ByVal buffer As Array, ByVal bufX As Integer, ByVal bufY As Integer, ByVal bufType As DataType, ByVal bandCount As Integer, ByVal bandMap As Integer(), ByVal pixelSpace As Integer, ByVal lineSpace As Integer, ByVal bandSpace As Integer) As CPLErr
        Dim h As IntPtr = Handle
        Dim pin As GCHandle = GdalApi.Pin(buffer, CLng(bufX) * bufY * Math.Max(bandCount, 1))
        Try
            Return CType(GdalApi.Run(Function() GdalApi.GDALDatasetRasterIO(h, 1, xOff, yOff, xSize, ySize, pin.AddrOfPinnedObject(), bufX, bufY, CInt(bufType), bandCount, bandMap, pixelSpace, lineSpace, bandSpace)), CPLErr)
        Finally
            pin.Free()
        End Try
    End Function

    Protected Overrides Sub Free(ByVal h As IntPtr)
        GdalApi.GDALClose(h)
    End Sub
End Class

''' <summary>
''' A raster band, borrowed from its Dataset. Using it after the Dataset is closed raises
''' ApplicationException instead of touching freed memory.
''' </summary>
Public Class Band
    Private ReadOnly _h As IntPtr
    Private ReadOnly _ds As Dataset

    Friend Sub New(ByVal h As IntPtr, ByVal ds As Dataset)
        _h = h
        _ds = ds
    End Sub

    Friend ReadOnly Property Handle As IntPtr
        Get
            Dim d As IntPtr = _ds.Handle
            Return _h
        End Get
    End Property

    Public Sub GetNoDataValue(ByRef val As Double, ByRef hasval As Integer)
        GdalApi.Reset()
        val = GdalApi.GDALGetRasterNoDataValue(Handle, hasval)
        GdalApi.Check()
    End Sub

    Public Function SetNoDataValue(ByVal d As Double) As CPLErr
        Return CType(GdalApi.Run(Function() GdalApi.GDALSetRasterNoDataValue(Handle, d)), CPLErr)
    End Function

    ''' <summary>
    ''' The callback_data argument is ignored in this stub, so the callback always gets IntPtr.Zero
    ''' as its Data pointer. GDAL's C# binding passes callback_data on to the progress callback.
    ''' </summary>
    Public Function ComputeStatistics(ByVal approx_ok As Boolean, ByRef min As Double, ByRef max As Double, ByRef mean As Double, ByRef stddev As Double, ByVal callback As GDALProgressFuncDelegate, ByVal callback_data As String) As CPLErr
        GdalApi.Reset()
        Dim r As Integer = GdalApi.GDALComputeRasterStatistics(Handle, If(approx_ok, 1, 0), min, max, mean, stddev, callback, IntPtr.Zero)
        GC.KeepAlive(callback)
        GdalApi.Check()
        Return CType(r, CPLErr)
    End Function

    Public Function SetStatistics(ByVal min As Double, ByVal max As Double, ByVal mean As Double, ByVal stddev As Double) As CPLErr
        Return CType(GdalApi.Run(Function() GdalApi.GDALSetRasterStatistics(Handle, min, max, mean, stddev)), CPLErr)
    End Function

    Public Sub GetMinimum(ByRef val As Double, ByRef hasval As Integer)
        GdalApi.Reset()
        val = GdalApi.GDALGetRasterMinimum(Handle, hasval)
        GdalApi.Check()
    End Sub

    Public Sub GetMaximum(ByRef val As Double, ByRef hasval As Integer)
        GdalApi.Reset()
        val = GdalApi.GDALGetRasterMaximum(Handle, hasval)
        GdalApi.Check()
    End Sub

    Public Function ReadRaster(ByVal xOff As Integer, ByVal yOff As Integer, ByVal xSize As Integer, ByVal ySize As Integer, ByVal buffer As Single(), ByVal buf_xSize As Integer, ByVal buf_ySize As Integer, ByVal pixelSpace As Integer, ByVal lineSpace As Integer) As CPLErr
        Return RasterIO(0, xOff, yOff, xSize, ySize, buffer, buf_xSize, buf_ySize, DataType.GDT_Float32, pixelSpace, lineSpace)
    End Function

    Public Function ReadRaster(ByVal xOff As Integer, ByVal yOff As Integer, ByVal xSize As Integer, ByVal ySize As Integer, ByVal buffer As Integer(), ByVal buf_xSize As Integer, ByVal buf_ySize As Integer, ByVal pixelSpace As Integer, ByVal lineSpace As Integer) As CPLErr
        Return RasterIO(0, xOff, yOff, xSize, ySize, buffer, buf_xSize, buf_ySize, DataType.GDT_Int32, pixelSpace, lineSpace)
    End Function

    Public Function ReadRaster(ByVal xOff As Integer, ByVal yOff As Integer, ByVal xSize As Integer, ByVal ySize As Integer, ByVal buffer As Short(), ByVal buf_xSize As Integer, ByVal buf_ySize As Integer, ByVal pixelSpace As Integer, ByVal lineSpace As Integer) As CPLErr
        Return RasterIO(0, xOff, yOff, xSize, ySize, buffer, buf_xSize, buf_ySize, DataType.GDT_Int16, pixelSpace, lineSpace)
    End Function

    Public Function ReadRaster(ByVal xOff As Integer, ByVal yOff As Integer, ByVal xSize As Integer, ByVal ySize As Integer, ByVal buffer As Byte(), ByVal buf_xSize As Integer, ByVal buf_ySize As Integer, ByVal pixelSpace As Integer, ByVal lineSpace As Integer) As CPLErr
        Return RasterIO(0, xOff, yOff, xSize, ySize, buffer, buf_xSize, buf_ySize, DataType.GDT_Byte, pixelSpace, lineSpace)
    End Function

    ''' <summary>
    ''' In this stub, a Band can write only Single buffers. GDAL's C# Band.WriteRaster also has
    ''' Byte, Short, Integer and Double overloads, and a band write with one of those buffer types
    ''' has no matching overload here.
    ''' </summary>
    Public Function WriteRaster(ByVal xOff As Integer, ByVal yOff As Integer, ByVal xSize As Integer, ByVal ySize As Integer, ByVal buffer As Single(), ByVal buf_xSize As Integer, ByVal buf_ySize As Integer, ByVal pixelSpace As Integer, ByVal lineSpace As Integer) As CPLErr
        Return RasterIO(1, xOff, yOff, xSize, ySize, buffer, buf_xSize, buf_ySize, DataType.GDT_Float32, pixelSpace, lineSpace)
    End Function

    Private Function RasterIO(ByVal rw As Integer, ByVal xOff As Integer, ByVal yOff As Integer, ByVal xSize As Integer, ByVal ySize As Integer, ByVal buffer As Array, ByVal bufX As Integer, ByVal bufY As Integer, ByVal bufType As DataType, ByVal pixelSpace As Integer, ByVal lineSpace As Integer) As CPLErr
        Dim h As IntPtr = Handle
        Dim pin As GCHandle = GdalApi.Pin(buffer, CLng(bufX) * bufY)
        Try
            Return CType(GdalApi.Run(Function() GdalApi.GDALRasterIO(h, rw, xOff, yOff, xSize, ySize, pin.AddrOfPinnedObject(), bufX, bufY, CInt(bufType), pixelSpace, lineSpace)), CPLErr)
        Finally
            pin.Free()
        End Try
    End Function

    ''' <summary>
    ''' The band copies the table.
    ''' </summary>
    Public Function SetDefaultRAT(ByVal table As RasterAttributeTable) As Integer
        GdalApi.Reset()
        Dim r As Integer = GdalApi.GDALSetDefaultRAT(Handle, If(table Is Nothing, IntPtr.Zero, table.Handle))
        GC.KeepAlive(table)
        GdalApi.Check()
        Return r
    End Function

    Friend Function NativeDataType() As DataType
        Return CType(GdalApi.Run(Function() GdalApi.GDALGetRasterDataType(Handle)), DataType)
    End Function
End Class

''' <summary>
''' Band.DataType as an extension, so that a Band member does not make the enum name DataType
''' ambiguous in files that import the Band type.
''' </summary>
Public Module BandExtensions
    <System.Runtime.CompilerServices.Extension>
    Public Function DataType(ByVal band As Band) As DataType
        Return band.NativeDataType()
    End Function
End Module

''' <summary>
''' A raster attribute table built in memory (owned; destroyed by Dispose or the finalizer).
''' </summary>
Public Class RasterAttributeTable
    Inherits NativeHandleOwner

    Public Sub New()
        MyBase.New(False)
        GdalApi.Reset()
        _h = GdalApi.CheckHandle(GdalApi.GDALCreateRasterAttributeTable(), "RasterAttributeTable")
    End Sub

    Public Function CreateColumn(ByVal pszName As String, ByVal eType As RATFieldType, ByVal eUsage As RATFieldUsage) As Integer
        Return GdalApi.Run(Function() GdalApi.GDALRATCreateColumn(Handle, pszName, CInt(eType), CInt(eUsage)))
    End Function

    Public Sub SetRowCount(ByVal nCount As Integer)
        GdalApi.RunSub(Sub() GdalApi.GDALRATSetRowCount(Handle, nCount))
    End Sub

    Public Function GetRowCount() As Integer
        Return GdalApi.Run(Function() GdalApi.GDALRATGetRowCount(Handle))
    End Function

    Public Sub SetValueAsInt(ByVal iRow As Integer, ByVal iField As Integer, ByVal nValue As Integer)
        GdalApi.RunSub(Sub() GdalApi.GDALRATSetValueAsInt(Handle, iRow, iField, nValue))
    End Sub

    Public Sub SetValueAsDouble(ByVal iRow As Integer, ByVal iField As Integer, ByVal dfValue As Double)
        GdalApi.RunSub(Sub() GdalApi.GDALRATSetValueAsDouble(Handle, iRow, iField, dfValue))
    End Sub

    Public Sub SetValueAsString(ByVal iRow As Integer, ByVal iField As Integer, ByVal pszValue As String)
        GdalApi.RunSub(Sub() GdalApi.GDALRATSetValueAsString(Handle, iRow, iField, pszValue))
    End Sub

    Protected Overrides Sub Free(ByVal h As IntPtr)
        GdalApi.GDALDestroyRasterAttributeTable(h)
    End Sub
End Class

End Namespace
