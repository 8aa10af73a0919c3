' Stand-in for GDAL's C# bindings, namespace OSGeo.OGR: the vector members the project calls,
' each handed on to Debian's libgdal.so.32 (OGR C API). Enum values equal OGR's C values.
Namespace OSGeo.OGR

Public Enum wkbGeometryType
    wkbUnknown = 0
    wkbPoint = 1
    wkbLineString = 2
    wkbPolygon = 3
    wkbMultiPoint = 4
    wkbMultiLineString = 5
    wkbMultiPolygon = 6
    wkbGeometryCollection = 7
    wkbNone = 100
    wkbLinearRing = 101
    wkbPoint25D = -2147483647
    wkbLineString25D = -2147483646
    wkbPolygon25D = -2147483645
    wkbMultiPoint25D = -2147483644
    wkbMultiLineString25D = -2147483643
    wkbMultiPolygon25D = -2147483642
    wkbGeometryCollection25D = -2147483641
End Enum

Public Enum FieldType
    OFTInteger = 0
    OFTIntegerList = 1
    OFTReal = 2
    OFTRealList = 3
    OFTString = 4
    OFTStringList = 5
    OFTWideString = 6
    OFTWideStringList = 7
    OFTBinary = 8
    OFTDate = 9
    OFTTime = 10
    OFTDateTime = 11
    OFTInteger64 = 12
    OFTInteger64List = 13
End Enum

''' <summary>
''' A bounding box filled by Layer.GetExtent or Geometry.GetEnvelope.
''' </summary>
Public Class Envelope
    Public Property MinX As Double
    Public Property MaxX As Double
    Public Property MinY As Double
    Public Property MaxY As Double

    Friend Sub Fill(ByRef e As OSGeo.GdalApi.OGREnvelope)
        MinX = e.MinX
        MaxX = e.MaxX
        MinY = e.MinY
        MaxY = e.MaxY
    End Sub
End Class

''' <summary>
''' Driver registration, opening and driver lookup.
''' </summary>
Public NotInheritable Class Ogr
    Private Sub New()
    End Sub

    Public Shared Sub RegisterAll()
        GdalApi.RunSub(Sub() GdalApi.OGRRegisterAll())
    End Sub

    ''' <summary>
    ''' OGROpen; update 1 opens for writing. A source that cannot be opened raises
    ''' ApplicationException.
    ''' </summary>
    Public Shared Function Open(ByVal utf8_path As String, ByVal update As Integer) As DataSource
        GdalApi.Reset()
        Dim h As IntPtr = GdalApi.CheckHandle(GdalApi.OGROpen(utf8_path, update, IntPtr.Zero), "Open " & utf8_path)
        Return New DataSource(h)
    End Function

    ''' <summary>
    ''' Nothing when no driver has that name.
    ''' </summary>
    Public Shared Function GetDriverByName(ByVal name As String) As Driver
        Dim h As IntPtr = GdalApi.Run(Function() GdalApi.OGRGetDriverByName(name))
        If h = IntPtr.Zero Then Return Nothing
        Return New Driver(h)
    End Function
End Class

''' <summary>
''' Holds OGR's Driver inside a module, so that a plain Driver in files importing both
''' OSGeo.GDAL and OSGeo.OGR means GDAL's, while OSGeo.OGR.Driver still resolves here.
''' </summary>
Public Module OgrDriverHolder
    ''' <summary>
    ''' A vector driver (borrowed handle).
    ''' </summary>
    Public Class Driver
        Private ReadOnly _h As IntPtr

        Friend Sub New(ByVal h As IntPtr)
            _h = h
        End Sub

        Public Function CreateDataSource(ByVal utf8_path As String, ByVal options As String()) As DataSource
            GdalApi.Reset()
            Dim h As IntPtr = GdalApi.CheckHandle(GdalApi.OGR_Dr_CreateDataSource(_h, utf8_path, OSGeo.GDAL.Driver.ToCsl(options)), "CreateDataSource " & utf8_path)
            Return New DataSource(h)
        End Function
    End Class
End Module

''' <summary>
''' An open vector data source. Owned: Dispose (or the finalizer, or process exit) closes it,
''' which writes pending changes.
''' </summary>
Public Class DataSource
    Inherits NativeHandleOwner

    Friend Sub New(ByVal h As IntPtr)
        MyBase.New(True)
        _h = h
    End Sub

    Friend ReadOnly Property IsOpen As Boolean
        Get
            Return _h <> IntPtr.Zero
        End Get
    End Property

    Public Function GetLayerByIndex(ByVal index As Integer) As Layer
        Dim h As IntPtr = GdalApi.Run(Function() GdalApi.OGR_DS_GetLayer(Handle, index))
        If h = IntPtr.Zero Then Return Nothing
        Return New Layer(h, Me, False)
    End Function

    Public Function CreateLayer(ByVal name As String, ByVal srs As OSGeo.OSR.SpatialReference, ByVal geom_type As wkbGeometryType, ByVal options As String()) As Layer
        GdalApi.Reset()
        Dim hSrs As IntPtr = If(srs Is Nothing, IntPtr.Zero, srs.Handle)
        Dim h As IntPtr = GdalApi.CheckHandle(GdalApi.OGR_DS_CreateLayer(Handle, name, hSrs, CInt(geom_type), OSGeo.GDAL.Driver.ToCsl(options)), "CreateLayer " & name)
        GC.KeepAlive(srs)
        Return New Layer(h, Me, False)
    End Function

    ''' <summary>
    ''' The result layer is owned; Layer.Dispose gives it back to this data source.
    ''' </summary>
    Public Function ExecuteSQL(ByVal statement As String, ByVal spatialFilter As Geometry, ByVal dialect As String) As Layer
        GdalApi.Reset()
        Dim hFilter As IntPtr = If(spatialFilter Is Nothing, IntPtr.Zero, spatialFilter.Handle)
        Dim h As IntPtr = GdalApi.OGR_DS_ExecuteSQL(Handle, statement, hFilter, dialect)
        GC.KeepAlive(spatialFilter)
        GdalApi.Check()
        If h = IntPtr.Zero Then Return Nothing
        Return New Layer(h, Me, True)
    End Function

    Public Function SyncToDisk() As Integer
        GdalApi.Reset()
        Return GdalApi.CheckOgr(GdalApi.OGR_DS_SyncToDisk(Handle))
    End Function

    ''' <summary>
    ''' Gives an ExecuteSQL result back to this data source, as its Dispose does.
    ''' </summary>
    Public Sub ReleaseResultSet(ByVal layer As Layer)
        layer.Dispose()
    End Sub

    Friend Sub ReleaseResultSet(ByVal hLayer As IntPtr)
        SyncLock GdalApi.CloseLock
            If _h <> IntPtr.Zero Then GdalApi.OGR_DS_ReleaseResultSet(_h, hLayer)
        End SyncLock
    End Sub

    Protected Overrides Sub Free(ByVal h As IntPtr)
        GdalApi.OGR_DS_Destroy(h)
    End Sub
End Class

''' <summary>
''' A layer of a DataSource (borrowed), or an ExecuteSQL result (owned until Dispose). Using it
''' after its DataSource is closed raises ApplicationException.
''' </summary>
Public Class Layer
    Implements IDisposable

    Private _h As IntPtr
    Private ReadOnly _ds As DataSource
    Private ReadOnly _isResult As Boolean

    Friend Sub New(ByVal h As IntPtr, ByVal ds As DataSource, ByVal isResult As Boolean)
        _h = h
        _ds = ds
        _isResult = isResult
    End Sub

    Friend ReadOnly Property Handle As IntPtr
        Get
            Dim d As IntPtr = _ds.Handle
            If _h = IntPtr.Zero Then Throw New ApplicationException("Layer is disposed")
            Return _h
        End Get
    End Property

    ''' <summary>
    ''' Nothing after the last feature. The caller owns the feature.
    ''' </summary>
    Public Function GetNextFeature() As Feature
        Dim h As IntPtr = GdalApi.Run(Function() GdalApi.OGR_L_GetNextFeature(Handle))
        If h = IntPtr.Zero Then Return Nothing
        Return New Feature(h)
    End Function

    Public Sub ResetReading()
        GdalApi.RunSub(Sub() GdalApi.OGR_L_ResetReading(Handle))
    End Sub

    Public Function CreateFeature(ByVal feature As Feature) As Integer
        GdalApi.Reset()
        Dim r As Integer = GdalApi.OGR_L_CreateFeature(Handle, feature.Handle)
        GC.KeepAlive(feature)
        Return GdalApi.CheckOgr(r)
    End Function

    Public Function SetFeature(ByVal feature As Feature) As Integer
        GdalApi.Reset()
        Dim r As Integer = GdalApi.OGR_L_SetFeature(Handle, feature.Handle)
        GC.KeepAlive(feature)
        Return GdalApi.CheckOgr(r)
    End Function

    Public Function CreateField(ByVal field_def As FieldDefn, ByVal approx_ok As Integer) As Integer
        GdalApi.Reset()
        Dim r As Integer = GdalApi.OGR_L_CreateField(Handle, field_def.Handle, approx_ok)
        GC.KeepAlive(field_def)
        Return GdalApi.CheckOgr(r)
    End Function

    Public Function GetLayerDefn() As FeatureDefn
        GdalApi.Reset()
        Dim h As IntPtr = GdalApi.CheckHandle(GdalApi.OGR_L_GetLayerDefn(Handle), "GetLayerDefn")
        Return New FeatureDefn(h, Me)
    End Function

    Public Function GetName() As String
        Dim s As String = GdalApi.Run(Function() GdalApi.PtrToText(GdalApi.OGR_L_GetName(Handle)))
        Return s
    End Function

    Public Function GetGeomType() As wkbGeometryType
        Return CType(GdalApi.Run(Function() GdalApi.OGR_L_GetGeomType(Handle)), wkbGeometryType)
    End Function

    ''' <summary>
    ''' Nothing when the layer has no spatial reference. Borrowed from the layer.
    ''' </summary>
    Public Function GetSpatialRef() As OSGeo.OSR.SpatialReference
        Dim h As IntPtr = GdalApi.Run(Function() GdalApi.OGR_L_GetSpatialRef(Handle))
        If h = IntPtr.Zero Then Return Nothing
        Return New OSGeo.OSR.SpatialReference(h, Me)
    End Function

    Public Function GetExtent(ByVal extent As Envelope, ByVal force As Integer) As Integer
        GdalApi.Reset()
        Dim e As New GdalApi.OGREnvelope
        Dim r As Integer = GdalApi.OGR_L_GetExtent(Handle, e, force)
        GdalApi.CheckOgr(r)
        extent.Fill(e)
        Return r
    End Function

    Public Function GetFeatureCount(ByVal force As Integer) As Long
        Return GdalApi.Run(Function() GdalApi.OGR_L_GetFeatureCount(Handle, force))
    End Function

    Public Function SyncToDisk() As Integer
        GdalApi.Reset()
        Return GdalApi.CheckOgr(GdalApi.OGR_L_SyncToDisk(Handle))
    End Function

    ''' <summary>
    ''' A data source's own layer stays with it; an ExecuteSQL result is released while its data
    ''' source is still open.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim h As IntPtr = _h
        _h = IntPtr.Zero
        If _isResult AndAlso h <> IntPtr.Zero Then _ds.ReleaseResultSet(h)
    End Sub
End Class

''' <summary>
''' A layer's field list (borrowed from the layer).
''' </summary>
Public Class FeatureDefn
    Private ReadOnly _h As IntPtr
    Private ReadOnly _layer As Layer

    Friend Sub New(ByVal h As IntPtr, ByVal layer As Layer)
        _h = h
        _layer = layer
    End Sub

    Friend ReadOnly Property Handle As IntPtr
        Get
            Dim l As IntPtr = _layer.Handle
            Return _h
        End Get
    End Property

    Public Function GetFieldCount() As Integer
        Return GdalApi.Run(Function() GdalApi.OGR_FD_GetFieldCount(Handle))
    End Function

    Public Function GetFieldDefn(ByVal i As Integer) As FieldDefn
        GdalApi.Reset()
        Dim h As IntPtr = GdalApi.CheckHandle(GdalApi.OGR_FD_GetFieldDefn(Handle, i), "GetFieldDefn " & i)
        Return New FieldDefn(h, Me)
    End Function

    ''' <summary>
    ''' -1 when there is no field of that name.
    ''' </summary>
    Public Function GetFieldIndex(ByVal field_name As String) As Integer
        Return GdalApi.Run(Function() GdalApi.OGR_FD_GetFieldIndex(Handle, field_name))
    End Function
End Class

''' <summary>
''' A field definition: owned when made with New, borrowed from a FeatureDefn otherwise.
''' </summary>
Public Class FieldDefn
    Inherits NativeHandleOwner

    Private ReadOnly _owned As Boolean
    Private ReadOnly _parent As FeatureDefn

    Public Sub New(ByVal name As String, ByVal field_type As FieldType)
        MyBase.New(False)
        GdalApi.Reset()
        _h = GdalApi.CheckHandle(GdalApi.OGR_Fld_Create(name, CInt(field_type)), "FieldDefn " & name)
        _owned = True
    End Sub

    Friend Sub New(ByVal h As IntPtr, ByVal parent As FeatureDefn)
        MyBase.New(False)
        _h = h
        _parent = parent
    End Sub

    Friend Overrides ReadOnly Property Handle As IntPtr
        Get
            If _parent IsNot Nothing Then
                Dim p As IntPtr = _parent.Handle
            End If
            Return MyBase.Handle
        End Get
    End Property

    Public Function GetFieldType() As FieldType
        Return CType(GdalApi.Run(Function() GdalApi.OGR_Fld_GetType(Handle)), FieldType)
    End Function

    Protected Overrides Sub Free(ByVal h As IntPtr)
        If _owned Then GdalApi.OGR_Fld_Destroy(h)
    End Sub
End Class

''' <summary>
''' A feature (owned). It keeps its own reference on its layer's field list, so it may outlive
''' the layer.
''' </summary>
Public Class Feature
    Inherits NativeHandleOwner

    Public Sub New(ByVal feature_def As FeatureDefn)
        MyBase.New(False)
        GdalApi.Reset()
        _h = GdalApi.CheckHandle(GdalApi.OGR_F_Create(feature_def.Handle), "Feature")
        GC.KeepAlive(feature_def)
    End Sub

    Friend Sub New(ByVal h As IntPtr)
        MyBase.New(False)
        _h = h
    End Sub

    Public Function Clone() As Feature
        GdalApi.Reset()
        Return New Feature(GdalApi.CheckHandle(GdalApi.OGR_F_Clone(Handle), "Clone"))
    End Function

    ''' <summary>
    ''' Nothing when the feature has no geometry. Borrowed: edits change the feature's geometry.
    ''' </summary>
    Public Function GetGeometryRef() As Geometry
        Dim h As IntPtr = GdalApi.Run(Function() GdalApi.OGR_F_GetGeometryRef(Handle))
        If h = IntPtr.Zero Then Return Nothing
        Return New Geometry(h, Me)
    End Function

    ''' <summary>
    ''' The feature stores a copy; the caller keeps its geometry.
    ''' </summary>
    Public Function SetGeometry(ByVal geom As Geometry) As Integer
        GdalApi.Reset()
        Dim r As Integer = GdalApi.OGR_F_SetGeometry(Handle, If(geom Is Nothing, IntPtr.Zero, geom.Handle))
        GC.KeepAlive(geom)
        Return GdalApi.CheckOgr(r)
    End Function

    Public Sub SetField(ByVal field_name As String, ByVal value As Double)
        SetField(NameToIndex(field_name), value)
    End Sub

    Public Sub SetField(ByVal field_name As String, ByVal value As Integer)
        SetField(NameToIndex(field_name), value)
    End Sub

    Public Sub SetField(ByVal id As Integer, ByVal value As Integer)
        Dim h As IntPtr = CheckIndex(id)
        GdalApi.RunSub(Sub() GdalApi.OGR_F_SetFieldInteger(h, id, value))
    End Sub

    Public Sub SetField(ByVal id As Integer, ByVal value As Double)
        Dim h As IntPtr = CheckIndex(id)
        GdalApi.RunSub(Sub() GdalApi.OGR_F_SetFieldDouble(h, id, value))
    End Sub

    Public Function GetFieldAsInteger(ByVal id As Integer) As Integer
        Dim h As IntPtr = CheckIndex(id)
        Return GdalApi.Run(Function() GdalApi.OGR_F_GetFieldAsInteger(h, id))
    End Function

    Public Function GetFieldAsDouble(ByVal id As Integer) As Double
        Dim h As IntPtr = CheckIndex(id)
        Return GdalApi.Run(Function() GdalApi.OGR_F_GetFieldAsDouble(h, id))
    End Function

    ''' <summary>
    ''' As the real bindings: an unknown field name raises "No such field".
    ''' </summary>
    Private Function NameToIndex(ByVal field_name As String) As Integer
        Dim i As Integer = GdalApi.Run(Function() GdalApi.OGR_F_GetFieldIndex(Handle, field_name))
        If i < 0 Then Throw New ApplicationException("No such field: '" & field_name & "'")
        Return i
    End Function

    ''' <summary>
    ''' As the real bindings: an index outside the field list raises "Index out of range".
    ''' </summary>
    Private Function CheckIndex(ByVal id As Integer) As IntPtr
        Dim h As IntPtr = Handle
        If id < 0 OrElse id >= GdalApi.OGR_F_GetFieldCount(h) Then
            Throw New ApplicationException("Index " & id & " out of range")
        End If
        Return h
    End Function

    Protected Overrides Sub Free(ByVal h As IntPtr)
        GdalApi.OGR_F_Destroy(h)
    End Sub
End Class

''' <summary>
''' A geometry: owned when made with New (until handed over by AddGeometryDirectly), borrowed
''' from a Feature or a parent Geometry otherwise.
''' </summary>
Public Class Geometry
    Inherits NativeHandleOwner

    Private _owned As Boolean
    Private _parent As Object

    Public Sub New(ByVal type As wkbGeometryType)
        MyBase.New(False)
        GdalApi.Reset()
        _h = GdalApi.CheckHandle(GdalApi.OGR_G_CreateGeometry(CInt(type)), "Geometry")
        _owned = True
    End Sub

    Friend Sub New(ByVal h As IntPtr, ByVal parent As Object)
        MyBase.New(False)
        _h = h
        _parent = parent
    End Sub

    Friend Overrides ReadOnly Property Handle As IntPtr
        Get
            Dim f As Feature = TryCast(_parent, Feature)
            If f IsNot Nothing Then
                Dim p As IntPtr = f.Handle
            End If
            Dim g As Geometry = TryCast(_parent, Geometry)
            If g IsNot Nothing Then
                Dim p As IntPtr = g.Handle
            End If
            Return MyBase.Handle
        End Get
    End Property

    Public Sub AddPoint(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        GdalApi.RunSub(Sub() GdalApi.OGR_G_AddPoint(Handle, x, y, z))
    End Sub

    Public Sub SetPoint(ByVal point As Integer, ByVal x As Double, ByVal y As Double, ByVal z As Double)
        GdalApi.RunSub(Sub() GdalApi.OGR_G_SetPoint(Handle, point, x, y, z))
    End Sub

    Public Function GetPointCount() As Integer
        Return GdalApi.Run(Function() GdalApi.OGR_G_GetPointCount(Handle))
    End Function

    ''' <summary>
    ''' Fills argout(0..2) with x, y, z.
    ''' </summary>
    Public Sub GetPoint(ByVal iPoint As Integer, ByVal argout As Double())
        Dim x, y, z As Double
        GdalApi.RunSub(Sub() GdalApi.OGR_G_GetPoint(Handle, iPoint, x, y, z))
        argout(0) = x
        argout(1) = y
        argout(2) = z
    End Sub

    ''' <summary>
    ''' Adds a copy of other.
    ''' </summary>
    Public Function AddGeometry(ByVal other As Geometry) As Integer
        GdalApi.Reset()
        Dim r As Integer = GdalApi.OGR_G_AddGeometry(Handle, other.Handle)
        GC.KeepAlive(other)
        Return GdalApi.CheckOgr(r)
    End Function

    ''' <summary>
    ''' Hands other over to this geometry; other then belongs to it (GDAL frees other on failure).
    ''' </summary>
    Public Function AddGeometryDirectly(ByVal other_disown As Geometry) As Integer
        Dim hOther As IntPtr = other_disown.Handle
        other_disown._owned = False
        GdalApi.Reset()
        Dim r As Integer = GdalApi.OGR_G_AddGeometryDirectly(Handle, hOther)
        If r = 0 Then
            other_disown._parent = Me
        Else
            other_disown._h = IntPtr.Zero
        End If
        Return GdalApi.CheckOgr(r)
    End Function

    Public Function GetGeometryCount() As Integer
        Return GdalApi.Run(Function() GdalApi.OGR_G_GetGeometryCount(Handle))
    End Function

    ''' <summary>
    ''' Borrowed part geometry; Nothing when there is none.
    ''' </summary>
    Public Function GetGeometryRef(ByVal geom As Integer) As Geometry
        Dim h As IntPtr = GdalApi.Run(Function() GdalApi.OGR_G_GetGeometryRef(Handle, geom))
        If h = IntPtr.Zero Then Return Nothing
        Return New Geometry(h, Me)
    End Function

    Public Function GetGeometryType() As wkbGeometryType
        Return CType(GdalApi.Run(Function() GdalApi.OGR_G_GetGeometryType(Handle)), wkbGeometryType)
    End Function

    ''' <summary>
    ''' WKT name of the geometry; "LINEARRING" for a polygon's ring, whose type GDAL reports as a line string.
    ''' </summary>
    Public Function GetGeometryName() As String
        Return GdalApi.Run(Function() GdalApi.PtrToText(GdalApi.OGR_G_GetGeometryName(Handle)))
    End Function

    Public Sub Segmentize(ByVal dfMaxLength As Double)
        GdalApi.RunSub(Sub() GdalApi.OGR_G_Segmentize(Handle, dfMaxLength))
    End Sub

    Public Function Length() As Double
        Return GdalApi.Run(Function() GdalApi.OGR_G_Length(Handle))
    End Function

    Public Function IsEmpty() As Boolean
        Return GdalApi.Run(Function() GdalApi.OGR_G_IsEmpty(Handle)) <> 0
    End Function

    Public Sub GetEnvelope(ByVal env As Envelope)
        GdalApi.Reset()
        Dim e As New GdalApi.OGREnvelope
        GdalApi.OGR_G_GetEnvelope(Handle, e)
        GdalApi.Check()
        env.Fill(e)
    End Sub

    Protected Overrides Sub Free(ByVal h As IntPtr)
        If _owned Then GdalApi.OGR_G_DestroyGeometry(h)
    End Sub
End Class

End Namespace
