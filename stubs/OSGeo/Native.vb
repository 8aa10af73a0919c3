' Stand-in for GDAL's C# bindings (OSGeo.*): the native entry points of Debian's libgdal.so.32
' (GDAL 3.6 C API), the error check the real bindings run around every call, and the tracking
' that closes datasets and data sources still open when the process ends.
Namespace OSGeo

''' <summary>
''' Base of the classes that own a native handle: Dispose, the finalizer and (for tracked datasets
''' and data sources) process exit release it once. Not for use outside this assembly.
''' </summary>
Public MustInherit Class NativeHandleOwner
    Implements IDisposable

    Protected _h As IntPtr
    Private ReadOnly _tracked As Boolean

    ''' <summary>
    ''' A tracked owner is closed at process exit if nobody closed it; it is released under
    ''' GdalApi.CloseLock.
    ''' </summary>
    Friend Sub New(ByVal tracked As Boolean)
        _tracked = tracked
        If tracked Then GdalApi.Track(Me)
    End Sub

    ''' <summary>
    ''' The live handle; raises ApplicationException once released.
    ''' </summary>
    Friend Overridable ReadOnly Property Handle As IntPtr
        Get
            If _h = IntPtr.Zero Then Throw New ApplicationException(Me.GetType().Name & If(_tracked, " is closed", " is disposed"))
            Return _h
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Release()
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overrides Sub Finalize()
        Release()
    End Sub

    Friend Sub Release()
        If _tracked Then System.Threading.Monitor.Enter(GdalApi.CloseLock)
        Try
            Dim h As IntPtr = System.Threading.Interlocked.Exchange(_h, IntPtr.Zero)
            If h <> IntPtr.Zero Then Free(h)
        Finally
            If _tracked Then System.Threading.Monitor.Exit(GdalApi.CloseLock)
        End Try
    End Sub

    ''' <summary>
    ''' Frees the (nonzero) native handle.
    ''' </summary>
    Protected MustOverride Sub Free(ByVal h As IntPtr)
End Class

''' <summary>
''' Native GDAL 3.6 C API (libgdal.so.32). Strings go in as UTF-8 (Ansi on Mono); returned
''' const char* come back as IntPtr and are never freed here.
''' </summary>
Friend Module GdalApi

    ' --- errors ---
    Friend Declare Sub CPLErrorReset Lib "libgdal.so.32" ()
    ''' <summary>
    ''' Like every other Declare in this module, this one calls the GDAL C library directly, while
    ''' the public OSGeo bindings reach GDAL through their own SWIG-generated wrapper libraries; the
    ''' names, argument order and integer return codes here are therefore those of the C API, not of
    ''' the managed OSGeo classes.
    ''' </summary>
    Friend Declare Function CPLGetLastErrorType Lib "libgdal.so.32" () As Integer
    Friend Declare Function CPLGetLastErrorMsg Lib "libgdal.so.32" () As IntPtr
    Friend Declare Sub VSIFree Lib "libgdal.so.32" (ByVal p As IntPtr)

    ' --- GDAL ---
    Friend Declare Sub GDALAllRegister Lib "libgdal.so.32" ()
    Friend Declare Ansi Function GDALOpen Lib "libgdal.so.32" (ByVal path As String, ByVal access As Integer) As IntPtr
    Friend Declare Ansi Function GDALGetDriverByName Lib "libgdal.so.32" (ByVal name As String) As IntPtr
    Friend Declare Ansi Function GDALCreate Lib "libgdal.so.32" (ByVal hDriver As IntPtr, ByVal path As String, ByVal xSize As Integer, ByVal ySize As Integer, ByVal bands As Integer, ByVal eType As Integer, ByVal options As String()) As IntPtr
    Friend Declare Ansi Function GDALDeleteDataset Lib "libgdal.so.32" (ByVal hDriver As IntPtr, ByVal path As String) As Integer
    Friend Declare Function GDALGetRasterXSize Lib "libgdal.so.32" (ByVal hDS As IntPtr) As Integer
    Friend Declare Function GDALGetRasterYSize Lib "libgdal.so.32" (ByVal hDS As IntPtr) As Integer
    Friend Declare Function GDALGetRasterCount Lib "libgdal.so.32" (ByVal hDS As IntPtr) As Integer
    Friend Declare Function GDALGetRasterBand Lib "libgdal.so.32" (ByVal hDS As IntPtr, ByVal n As Integer) As IntPtr
    Friend Declare Function GDALGetProjectionRef Lib "libgdal.so.32" (ByVal hDS As IntPtr) As IntPtr
    Friend Declare Ansi Function GDALSetProjection Lib "libgdal.so.32" (ByVal hDS As IntPtr, ByVal wkt As String) As Integer
    Friend Declare Function GDALGetGeoTransform Lib "libgdal.so.32" (ByVal hDS As IntPtr, <[In], Out> ByVal gt As Double()) As Integer
    Friend Declare Function GDALSetGeoTransform Lib "libgdal.so.32" (ByVal hDS As IntPtr, <[In]> ByVal gt As Double()) As Integer
    Friend Declare Sub GDALFlushCache Lib "libgdal.so.32" (ByVal hDS As IntPtr)
    Friend Declare Sub GDALClose Lib "libgdal.so.32" (ByVal hDS As IntPtr)
    Friend Declare Function GDALDatasetRasterIO Lib "libgdal.so.32" (ByVal hDS As IntPtr, ByVal rw As Integer, ByVal xOff As Integer, ByVal yOff As Integer, ByVal xSize As Integer, ByVal ySize As Integer, ByVal buf As IntPtr, ByVal bufX As Integer, ByVal bufY As Integer, ByVal bufType As Integer, ByVal bandCount As Integer, <[In]> ByVal bandMap As Integer(), ByVal pixelSpace As Integer, ByVal lineSpace As Integer, ByVal bandSpace As Integer) As Integer
    Friend Declare Function GDALRasterIO Lib "libgdal.so.32" (ByVal hBand As IntPtr, ByVal rw As Integer, ByVal xOff As Integer, ByVal yOff As Integer, ByVal xSize As Integer, ByVal ySize As Integer, ByVal buf As IntPtr, ByVal bufX As Integer, ByVal bufY As Integer, ByVal bufType As Integer, ByVal pixelSpace As Integer, ByVal lineSpace As Integer) As Integer
    Friend Declare Function GDALGetRasterDataType Lib "libgdal.so.32" (ByVal hBand As IntPtr) As Integer
    Friend Declare Function GDALGetRasterNoDataValue Lib "libgdal.so.32" (ByVal hBand As IntPtr, ByRef success As Integer) As Double
    Friend Declare Function GDALSetRasterNoDataValue Lib "libgdal.so.32" (ByVal hBand As IntPtr, ByVal value As Double) As Integer
    Friend Declare Function GDALComputeRasterStatistics Lib "libgdal.so.32" (ByVal hBand As IntPtr, ByVal approxOK As Integer, ByRef min As Double, ByRef max As Double, ByRef mean As Double, ByRef stdDev As Double, ByVal progress As OSGeo.GDAL.GDALProgressFuncDelegate, ByVal progressData As IntPtr) As Integer
    Friend Declare Function GDALSetRasterStatistics Lib "libgdal.so.32" (ByVal hBand As IntPtr, ByVal min As Double, ByVal max As Double, ByVal mean As Double, ByVal stdDev As Double) As Integer
    Friend Declare Function GDALGetRasterMinimum Lib "libgdal.so.32" (ByVal hBand As IntPtr, ByRef success As Integer) As Double
    Friend Declare Function GDALGetRasterMaximum Lib "libgdal.so.32" (ByVal hBand As IntPtr, ByRef success As Integer) As Double
    Friend Declare Function GDALSetDefaultRAT Lib "libgdal.so.32" (ByVal hBand As IntPtr, ByVal hRAT As IntPtr) As Integer
    Friend Declare Function GDALCreateRasterAttributeTable Lib "libgdal.so.32" () As IntPtr
    Friend Declare Sub GDALDestroyRasterAttributeTable Lib "libgdal.so.32" (ByVal hRAT As IntPtr)
    Friend Declare Ansi Function GDALRATCreateColumn Lib "libgdal.so.32" (ByVal hRAT As IntPtr, ByVal name As String, ByVal fieldType As Integer, ByVal usage As Integer) As Integer
    Friend Declare Sub GDALRATSetRowCount Lib "libgdal.so.32" (ByVal hRAT As IntPtr, ByVal n As Integer)
    Friend Declare Function GDALRATGetRowCount Lib "libgdal.so.32" (ByVal hRAT As IntPtr) As Integer
    Friend Declare Sub GDALRATSetValueAsInt Lib "libgdal.so.32" (ByVal hRAT As IntPtr, ByVal row As Integer, ByVal field As Integer, ByVal value As Integer)
    Friend Declare Sub GDALRATSetValueAsDouble Lib "libgdal.so.32" (ByVal hRAT As IntPtr, ByVal row As Integer, ByVal field As Integer, ByVal value As Double)
    Friend Declare Ansi Sub GDALRATSetValueAsString Lib "libgdal.so.32" (ByVal hRAT As IntPtr, ByVal row As Integer, ByVal field As Integer, ByVal value As String)

    ' --- OGR ---
    Friend Declare Sub OGRRegisterAll Lib "libgdal.so.32" ()
    Friend Declare Ansi Function OGROpen Lib "libgdal.so.32" (ByVal path As String, ByVal update As Integer, ByVal driverOut As IntPtr) As IntPtr
    Friend Declare Ansi Function OGRGetDriverByName Lib "libgdal.so.32" (ByVal name As String) As IntPtr
    Friend Declare Ansi Function OGR_Dr_CreateDataSource Lib "libgdal.so.32" (ByVal hDriver As IntPtr, ByVal name As String, ByVal options As String()) As IntPtr
    Friend Declare Function OGR_DS_GetLayer Lib "libgdal.so.32" (ByVal hDS As IntPtr, ByVal i As Integer) As IntPtr
    Friend Declare Ansi Function OGR_DS_CreateLayer Lib "libgdal.so.32" (ByVal hDS As IntPtr, ByVal name As String, ByVal hSRS As IntPtr, ByVal geomType As Integer, ByVal options As String()) As IntPtr
    Friend Declare Ansi Function OGR_DS_ExecuteSQL Lib "libgdal.so.32" (ByVal hDS As IntPtr, ByVal sql As String, ByVal hFilter As IntPtr, ByVal dialect As String) As IntPtr
    Friend Declare Sub OGR_DS_ReleaseResultSet Lib "libgdal.so.32" (ByVal hDS As IntPtr, ByVal hLayer As IntPtr)
    Friend Declare Function OGR_DS_SyncToDisk Lib "libgdal.so.32" (ByVal hDS As IntPtr) As Integer
    Friend Declare Sub OGR_DS_Destroy Lib "libgdal.so.32" (ByVal hDS As IntPtr)
    Friend Declare Function OGR_L_GetNextFeature Lib "libgdal.so.32" (ByVal hL As IntPtr) As IntPtr
    Friend Declare Sub OGR_L_ResetReading Lib "libgdal.so.32" (ByVal hL As IntPtr)
    Friend Declare Function OGR_L_CreateFeature Lib "libgdal.so.32" (ByVal hL As IntPtr, ByVal hF As IntPtr) As Integer
    Friend Declare Function OGR_L_SetFeature Lib "libgdal.so.32" (ByVal hL As IntPtr, ByVal hF As IntPtr) As Integer
    Friend Declare Function OGR_L_CreateField Lib "libgdal.so.32" (ByVal hL As IntPtr, ByVal hFld As IntPtr, ByVal approxOK As Integer) As Integer
    Friend Declare Function OGR_L_GetLayerDefn Lib "libgdal.so.32" (ByVal hL As IntPtr) As IntPtr
    Friend Declare Function OGR_L_GetName Lib "libgdal.so.32" (ByVal hL As IntPtr) As IntPtr
    Friend Declare Function OGR_L_GetGeomType Lib "libgdal.so.32" (ByVal hL As IntPtr) As Integer
    Friend Declare Function OGR_L_GetSpatialRef Lib "libgdal.so.32" (ByVal hL As IntPtr) As IntPtr
    Friend Declare Function OGR_L_GetExtent Lib "libgdal.so.32" (ByVal hL As IntPtr, ByRef env As OGREnvelope, ByVal force As Integer) As Integer
    Friend Declare Function OGR_L_GetFeatureCount Lib "libgdal.so.32" (ByVal hL As IntPtr, ByVal force As Integer) As Long
    Friend Declare Function OGR_L_SyncToDisk Lib "libgdal.so.32" (ByVal hL As IntPtr) As Integer
    Friend Declare Function OGR_F_Create Lib "libgdal.so.32" (ByVal hDefn As IntPtr) As IntPtr
    Friend Declare Function OGR_F_Clone Lib "libgdal.so.32" (ByVal hF As IntPtr) As IntPtr
    Friend Declare Sub OGR_F_Destroy Lib "libgdal.so.32" (ByVal hF As IntPtr)
    Friend Declare Function OGR_F_GetGeometryRef Lib "libgdal.so.32" (ByVal hF As IntPtr) As IntPtr
    Friend Declare Function OGR_F_SetGeometry Lib "libgdal.so.32" (ByVal hF As IntPtr, ByVal hG As IntPtr) As Integer
    Friend Declare Sub OGR_F_SetFieldInteger Lib "libgdal.so.32" (ByVal hF As IntPtr, ByVal i As Integer, ByVal value As Integer)
    Friend Declare Sub OGR_F_SetFieldDouble Lib "libgdal.so.32" (ByVal hF As IntPtr, ByVal i As Integer, ByVal value As Double)
    Friend Declare Ansi Function OGR_F_GetFieldIndex Lib "libgdal.so.32" (ByVal hF As IntPtr, ByVal name As String) As Integer
    Friend Declare Function OGR_F_GetFieldCount Lib "libgdal.so.32" (ByVal hF As IntPtr) As Integer
    Friend Declare Function OGR_F_GetFieldAsInteger Lib "libgdal.so.32" (ByVal hF As IntPtr, ByVal i As Integer) As Integer
    Friend Declare Function OGR_F_GetFieldAsDouble Lib "libgdal.so.32" (ByVal hF As IntPtr, ByVal i As Integer) As Double
    Friend Declare Function OGR_FD_GetFieldCount Lib "libgdal.so.32" (ByVal hDefn As IntPtr) As Integer
    Friend Declare Function OGR_FD_GetFieldDefn Lib "libgdal.so.32" (ByVal hDefn As IntPtr, ByVal i As Integer) As IntPtr
    Friend Declare Ansi Function OGR_FD_GetFieldIndex Lib "libgdal.so.32" (ByVal hDefn As IntPtr, ByVal name As String) As Integer
    Friend Declare Ansi Function OGR_Fld_Create Lib "libgdal.so.32" (ByVal name As String, ByVal fieldType As Integer) As IntPtr
    Friend Declare Sub OGR_Fld_Destroy Lib "libgdal.so.32" (ByVal hFld As IntPtr)
    Friend Declare Function OGR_Fld_GetType Lib "libgdal.so.32" (ByVal hFld As IntPtr) As Integer
    Friend Declare Function OGR_G_CreateGeometry Lib "libgdal.so.32" (ByVal geomType As Integer) As IntPtr
    Friend Declare Sub OGR_G_DestroyGeometry Lib "libgdal.so.32" (ByVal hG As IntPtr)
    Friend Declare Sub OGR_G_AddPoint Lib "libgdal.so.32" (ByVal hG As IntPtr, ByVal x As Double, ByVal y As Double, ByVal z As Double)
    Friend Declare Sub OGR_G_SetPoint Lib "libgdal.so.32" (ByVal hG As IntPtr, ByVal i As Integer, ByVal x As Double, ByVal y As Double, ByVal z As Double)
    Friend Declare Function OGR_G_GetPointCount Lib "libgdal.so.32" (ByVal hG As IntPtr) As Integer
    Friend Declare Sub OGR_G_GetPoint Lib "libgdal.so.32" (ByVal hG As IntPtr, ByVal i As Integer, ByRef x As Double, ByRef y As Double, ByRef z As Double)
    Friend Declare Function OGR_G_AddGeometry Lib "libgdal.so.32" (ByVal hG As IntPtr, ByVal hOther As IntPtr) As Integer
    Friend Declare Function OGR_G_AddGeometryDirectly Lib "libgdal.so.32" (ByVal hG As IntPtr, ByVal hOther As IntPtr) As Integer
    Friend Declare Function OGR_G_GetGeometryCount Lib "libgdal.so.32" (ByVal hG As IntPtr) As Integer
    Friend Declare Function OGR_G_GetGeometryRef Lib "libgdal.so.32" (ByVal hG As IntPtr, ByVal i As Integer) As IntPtr
    Friend Declare Function OGR_G_GetGeometryType Lib "libgdal.so.32" (ByVal hG As IntPtr) As Integer
    Friend Declare Function OGR_G_GetGeometryName Lib "libgdal.so.32" (ByVal hG As IntPtr) As IntPtr
    Friend Declare Sub OGR_G_Segmentize Lib "libgdal.so.32" (ByVal hG As IntPtr, ByVal maxLength As Double)
    Friend Declare Function OGR_G_Length Lib "libgdal.so.32" (ByVal hG As IntPtr) As Double
    Friend Declare Function OGR_G_IsEmpty Lib "libgdal.so.32" (ByVal hG As IntPtr) As Integer
    Friend Declare Sub OGR_G_GetEnvelope Lib "libgdal.so.32" (ByVal hG As IntPtr, ByRef env As OGREnvelope)

    ' --- OSR ---
    Friend Declare Function OSRExportToWkt Lib "libgdal.so.32" (ByVal hSRS As IntPtr, ByRef wkt As IntPtr) As Integer

    ''' <summary>
    ''' OGREnvelope as laid out in C: MinX, MaxX, MinY, MaxY.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure OGREnvelope
        Public MinX As Double
        Public MaxX As Double
        Public MinY As Double
        Public MaxY As Double
    End Structure

    ''' <summary>
    ''' UTF-8 C string to .NET; Nothing for a null pointer.
    ''' </summary>
    Friend Function PtrToText(ByVal p As IntPtr) As String
        If p = IntPtr.Zero Then Return Nothing
        Dim n As Integer = 0
        While Marshal.ReadByte(p, n) <> 0
            n += 1
        End While
        Dim bytes(n - 1) As Byte
        Marshal.Copy(p, bytes, 0, n)
        Return System.Text.Encoding.UTF8.GetString(bytes)
    End Function

    ''' <summary>
    ''' Run before every wrapped call, as the real bindings do.
    ''' </summary>
    Friend Sub Reset()
        CPLErrorReset()
    End Sub

    ''' <summary>
    ''' After a wrapped call: CE_Failure (3) or CE_Fatal (4) raises ApplicationException with
    ''' GDAL's last error message.
    ''' </summary>
    Friend Sub Check()
        Dim t As Integer = CPLGetLastErrorType()
        If t = 3 OrElse t = 4 Then
            Throw New ApplicationException(PtrToText(CPLGetLastErrorMsg()))
        End If
    End Sub

    ''' <summary>
    ''' The frame of a wrapped call that returns a value: Reset, the call, Check.
    ''' </summary>
    Friend Function Run(Of T)(ByVal f As Func(Of T)) As T
        Reset()
        Dim r As T = f()
        Check()
        Return r
    End Function

    ''' <summary>
    ''' The same frame for a call without a result.
    ''' </summary>
    Friend Sub RunSub(ByVal f As Action)
        Reset()
        f()
        Check()
    End Sub

    ''' <summary>
    ''' Check, then also fail on a null handle from a call that must return one.
    ''' </summary>
    Friend Function CheckHandle(ByVal h As IntPtr, ByVal what As String) As IntPtr
        Check()
        If h = IntPtr.Zero Then
            Dim msg As String = PtrToText(CPLGetLastErrorMsg())
            If String.IsNullOrEmpty(msg) Then msg = what & " failed"
            Throw New ApplicationException(msg)
        End If
        Return h
    End Function

    ''' <summary>
    ''' OGRErr results: nonzero raises, as in the real bindings.
    ''' </summary>
    Friend Function CheckOgr(ByVal err As Integer) As Integer
        Check()
        If err <> 0 Then
            Dim msg As String = PtrToText(CPLGetLastErrorMsg())
            If String.IsNullOrEmpty(msg) Then msg = OgrErrText(err)
            Throw New ApplicationException(msg)
        End If
        Return err
    End Function

    Private Function OgrErrText(ByVal err As Integer) As String
        Select Case err
            Case 1 : Return "OGR Error: Not enough data to deserialize"
            Case 2 : Return "OGR Error: Not enough memory"
            Case 3 : Return "OGR Error: Unsupported geometry type"
            Case 4 : Return "OGR Error: Unsupported operation"
            Case 5 : Return "OGR Error: Corrupt data"
            Case 6 : Return "OGR Error: General Error"
            Case 7 : Return "OGR Error: Unsupported SRS"
            Case 8 : Return "OGR Error: Invalid handle"
            Case 9 : Return "OGR Error: Non existing feature"
            Case Else : Return "OGR Error: " & err.ToString()
        End Select
    End Function

    ''' <summary>
    ''' Pins a managed buffer for one native call.
    ''' </summary>
    Friend Function Pin(ByVal buf As Array, ByVal needed As Long) As GCHandle
        If buf Is Nothing Then Throw New ArgumentNullException("buffer")
        If buf.Length < needed Then Throw New ApplicationException("Buffer too small: " & buf.Length & " < " & needed)
        Return GCHandle.Alloc(buf, GCHandleType.Pinned)
    End Function

    ' --- lifetimes: open datasets/data sources are closed when the process ends ---
    Private ReadOnly _open As New List(Of WeakReference)
    Private _hooked As Boolean = False
    Friend ReadOnly CloseLock As New Object

    ''' <summary>
    ''' Remembers an open dataset or data source (long weak reference, so the GC can still
    ''' finalize it) so that it is flushed and closed at process exit if nobody closed it.
    ''' </summary>
    Friend Sub Track(ByVal o As NativeHandleOwner)
        SyncLock _open
            If Not _hooked Then
                AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf CloseAll
                AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf CloseAll
                _hooked = True
            End If
            _open.RemoveAll(Function(w) Not w.IsAlive)
            _open.Add(New WeakReference(o, True))
        End SyncLock
    End Sub

    Private Sub CloseAll(ByVal sender As Object, ByVal e As EventArgs)
        Dim items As List(Of WeakReference)
        SyncLock _open
            items = New List(Of WeakReference)(_open)
            _open.Clear()
        End SyncLock
        ' Latest first, so that later outputs built from earlier ones close before them.
        For i As Integer = items.Count - 1 To 0 Step -1
            Try
                Dim c As NativeHandleOwner = TryCast(items(i).Target, NativeHandleOwner)
                If c IsNot Nothing Then c.Release()
            Catch
            End Try
        Next
    End Sub
End Module

End Namespace
