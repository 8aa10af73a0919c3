Option Explicit On

Imports System.IO
Imports App.Rasters
Imports OSGeo
Imports OSGeo.GDAL
Imports OSGeo.GDALConst
Imports OSGeo.OGR
Imports OSGeo.OSR

Namespace DormeRia
''' <summary>
''' Class to read one input layer that is used in the water balance based sediment redistribution module
''' </summary>
''' <remarks></remarks>
Public Class clsLayer

    '/// <summary>
    '/// stores the path and filename of the input layer
    '/// </summary>
    Protected _fileName As String = String.Empty

    '/// <summary>
    '/// stores the data source to access the vector layer
    '/// </summary>
    Protected _hDS As OSGeo.OGR.DataSource = Nothing

    '/// <summary>
    '/// stores the access to the vector layer
    '/// </summary>
    Protected _hLayer As OSGeo.OGR.Layer = Nothing

    '/// <summary>
    '/// stores the layer definition of the vector layer content
    '/// </summary>
    Protected _featDef As OSGeo.OGR.FeatureDefn = Nothing

    '/// <summary>
    '/// stores the name for the vector layer
    '/// </summary>
    Protected _layerName As String = String.Empty

    '/// <summary>
    '/// stores the geometry type of the vector layer
    '/// </summary>
    Protected _geometryType As OSGeo.OGR.wkbGeometryType = Nothing

    '/// <summary>
    '/// stores a string that is used for the table field with the integer values defined in the table
    '/// For raster output these values will be used as raster values
    '/// </summary>
    Protected _valueField As String = String.Empty

    '/// <summary>
    '/// stores whether the vector layer access is an SQL result set of the data source
    '/// </summary>
    Private _isResultSet As Boolean = False


    '/// <summary>
    '/// constructor - initialise an empty clsLayer class instance
    '/// </summary>
    Public Sub New()
        ' empty constructor
    End Sub

    '/// <summary>
    '/// constructor - initialise an clsLayer class instance
    '/// </summary>
    '/// <param name="sLayerIn">full path and filename of the input vector layer</param>
    '/// <param name="sValueField">name of the field in the attribute table that contains the information used as raster specific values</param>
    '/// <param name="sPriorityField">name of the field in the attribute table that contains the information about the priority, when point data should be rasterized into a grid</param>
    Public Sub New(ByVal sLayerIn As String, Optional ByVal sValueField As String = "", Optional ByVal sPriorityField As String = "")

        Dim hDSPoints As OSGeo.OGR.DataSource
        Dim hLayerPoints As OSGeo.OGR.Layer
        Dim featDef As OSGeo.OGR.FeatureDefn
        Dim lPriority As Integer
        Dim iResult As MsgBoxResult

        ' register the ogr drivers for use from within this extension
        OSGeo.OGR.Ogr.RegisterAll()

        ' open the points data source that contains the distances for shelterbelts as point objects
        _fileName = sLayerIn
        ' Mode 1 opens the data source for update, which later field, feature and SyncToDisk calls
        ' on this layer need.
        _hDS = OSGeo.OGR.Ogr.Open(sLayerIn, 1)
        If _hDS Is Nothing Then
            iResult = MsgBox("Open input layer failed", MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End If

        ' get the access to the first (and only) layer
        _hLayer = _hDS.GetLayerByIndex(0)
        If _hLayer Is Nothing Then
            iResult = MsgBox("Couldn't fetch points layer.", MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End If

        ' get access to the attribute table layer information
        _featDef = _hLayer.GetLayerDefn()

        ' get layer name
        _layerName = _hLayer.GetName()

        ' get the geometry type of the currently handled layer
        _geometryType = _hLayer.GetGeomType()

        ' copy value field
        _valueField = sValueField

        ' if option is set to sort the input points according to priority number, a home made Sql query needs to be executed
        If sPriorityField <> String.Empty Then

            ' get index of priority field in the attribute table
            lPriority = _featDef.GetFieldIndex(sPriorityField)
            If lPriority < 0 Then
                iResult = MsgBox("Points layer doesn't have a field named 'Priority'.", MsgBoxStyle.OkOnly, Nothing)
                Exit Sub
            End If
            ' ExecuteSQL returns a new result layer with features in ascending priority order. It
            ' replaces _hLayer, while _featDef, _layerName and _geometryType keep describing the
            ' source layer read above. Both names pass through quoteName, so spaces or quotes in
            ' them do not break the statement.
            _hLayer = _hDS.ExecuteSQL("SELECT * FROM " & quoteName(_layerName) & " ORDER BY " & quoteName(sPriorityField), Nothing, "")
            _isResultSet = True
            If _hLayer Is Nothing Then
                MsgBox("Couldn't fetch points layer.", MsgBoxStyle.OkOnly, Nothing)
            End If
        End If
    End Sub

    '/// <summary>
    '/// get the vector database access
    '/// </summary>
    Public Property hDS As OSGeo.OGR.DataSource
        Get
            Return _hDS
        End Get
        Set(ByVal value As OSGeo.OGR.DataSource)
            _hDS = value
        End Set
    End Property

    '/// <summary>
    '/// get the access to the vector layer information
    '/// </summary>
    Public Property hLayer As OSGeo.OGR.Layer
        Get
            Return _hLayer
        End Get
        Set(ByVal value As OSGeo.OGR.Layer)
            _hLayer = value
        End Set
    End Property

    '/// <summary>
    '/// get or set the geometry type of the vector layer
    '/// </summary>
    Public Property geometryType As OSGeo.OGR.wkbGeometryType
        Get
            Return _geometryType
        End Get
        Set(ByVal value As OSGeo.OGR.wkbGeometryType)
            _geometryType = value
        End Set
    End Property

    '/// <summary>
    '/// get or set the field name in the attribute table that holds the values for the vector features
    '/// </summary>
    Public Property valueField As String
        Get
            Return _valueField
        End Get
        Set(ByVal value As String)
            _valueField = value
        End Set
    End Property

    '/// <summary>
    '/// new function: create a new layer from scratch
    '/// </summary>
    Public Function createFromLayer(ByVal sLayerName As String, ByRef inLayer As clsLayer) As Boolean

        ' Both create functions always write an ESRI Shapefile, whatever extension sLayerName
        ' carries.
        Dim sDriverName As String = "ESRI Shapefile"
        Dim outLayer As OSGeo.OGR.Layer
        Dim hDriver As OSGeo.OGR.Driver
        Dim outGeometryType As OSGeo.OGR.wkbGeometryType
        Dim inGeometryType As OSGeo.OGR.wkbGeometryType
        Dim iNumOfFields As Integer
        Dim inFeatDef As OSGeo.OGR.FeatureDefn

        Try

            ' open the OGR drivers 
            OSGeo.OGR.Ogr.RegisterAll()

            ' get geometry type of input layer
            Dim outSpatialRef As OSGeo.OSR.SpatialReference = inLayer.hLayer.GetSpatialRef()
            inGeometryType = inLayer.hLayer.GetGeomType()

            ' make sure to only create points, lines or polygons
            If inGeometryType = wkbGeometryType.wkbPoint Or inGeometryType = wkbGeometryType.wkbPoint25D Then
                ' 2D and 25D inputs both map to the 25D type, so the output always carries a Z
                ' value. MultiPoint maps to MultiPoint25D, and any other type leaves
                ' outGeometryType at its default value.
                outGeometryType = wkbGeometryType.wkbPoint25D
            ElseIf inGeometryType = wkbGeometryType.wkbLineString Or inGeometryType = wkbGeometryType.wkbLineString25D Then
                outGeometryType = wkbGeometryType.wkbLineString25D
            ElseIf inGeometryType = wkbGeometryType.wkbPolygon Or inGeometryType = wkbGeometryType.wkbPolygon25D Then
                outGeometryType = wkbGeometryType.wkbPolygon25D
            ElseIf inGeometryType = wkbGeometryType.wkbMultiPoint Then
                outGeometryType = wkbGeometryType.wkbMultiPoint25D
            End If


            ' create new shapefile
            _fileName = sLayerName
            ' _geometryType records the mapped type, not the input type, so a wkbPoint input reads
            ' back as wkbPoint25D.
            _geometryType = outGeometryType
            hDriver = OSGeo.OGR.Ogr.GetDriverByName(sDriverName)
            _hDS = hDriver.CreateDataSource(sLayerName, Nothing)

            ' get file path and name only
            Dim sLayer As String = Path.GetFileNameWithoutExtension(sLayerName)
            ' now create the layer (polygon geometry)
            _hLayer = _hDS.CreateLayer(sLayer, outSpatialRef, outGeometryType, Nothing)
            _isResultSet = False
            ' The layer name is the file name without extension, e.g. out\roads.shp gives roads.
            ' It is read back because getDataType queries by this name.
            _layerName = _hLayer.GetName()

            ' now also create the field definition in the attribute table
            inFeatDef = inLayer.hLayer.GetLayerDefn()
            iNumOfFields = inFeatDef.GetFieldCount

            For i As Integer = 0 To iNumOfFields - 1
                Dim oField As OSGeo.OGR.FieldDefn
                oField = inFeatDef.GetFieldDefn(i)
                ' approx_ok 0 asks the driver to create each field as defined in the input rather
                ' than an approximation. Fields are added in the input's order.
                Dim iCreateField As Integer = _hLayer.CreateField(oField, 0)
            Next

            ' now that the field is created, refresh the needed linked links
            _featDef = _hLayer.GetLayerDefn()
            ' The definition is read only after all fields exist, so later GetFieldIndex calls see
            ' the copied fields. A new layer starts with no value field chosen.
            _valueField = String.Empty

            Return True
        Catch ex As Exception
            ' Any exception, such as a missing input layer or a failed create, ends here as False
            ' with no message.
            Return False
        End Try

    End Function

    '/// <summary>
    '/// new function: create a new layer from input layer by copy
    '/// </summary>
    Public Function createFromLayerCopy(ByVal sLayerName As String, ByRef inLayer As clsLayer) As Boolean

        ' Builds the same empty layer as createFromLayer, then copies the features read from
        ' inLayer into it.
        Dim sDriverName As String = "ESRI Shapefile"
        Dim outLayer As OSGeo.OGR.Layer
        Dim hDriver As OSGeo.OGR.Driver
        Dim outGeometryType As OSGeo.OGR.wkbGeometryType
        Dim inGeometryType As OSGeo.OGR.wkbGeometryType
        Dim iNumOfFields As Integer
        Dim inFeatDef As OSGeo.OGR.FeatureDefn

        Try

            ' open the OGR drivers 
            OSGeo.OGR.Ogr.RegisterAll()

            ' get geometry type of input layer
            Dim outSpatialRef As OSGeo.OSR.SpatialReference = inLayer.hLayer.GetSpatialRef()
            inGeometryType = inLayer.hLayer.GetGeomType()

            ' make sure to only create points, lines or polygons
            If inGeometryType = wkbGeometryType.wkbPoint Or inGeometryType = wkbGeometryType.wkbPoint25D Then
                outGeometryType = wkbGeometryType.wkbPoint25D
            ElseIf inGeometryType = wkbGeometryType.wkbLineString Or inGeometryType = wkbGeometryType.wkbLineString25D Then
                outGeometryType = wkbGeometryType.wkbLineString25D
            ElseIf inGeometryType = wkbGeometryType.wkbPolygon Or inGeometryType = wkbGeometryType.wkbPolygon25D Then
                outGeometryType = wkbGeometryType.wkbPolygon25D
            ElseIf inGeometryType = wkbGeometryType.wkbMultiPoint Then
                outGeometryType = wkbGeometryType.wkbMultiPoint25D
            End If


            ' create new shapefile
            _fileName = sLayerName
            _geometryType = outGeometryType

            hDriver = OSGeo.OGR.Ogr.GetDriverByName(sDriverName)
            _hDS = hDriver.CreateDataSource(sLayerName, Nothing)

            ' get file path and name only
            Dim sLayer As String = Path.GetFileNameWithoutExtension(sLayerName)
            ' now create the layer (polygon geometry)
            _hLayer = _hDS.CreateLayer(sLayer, outSpatialRef, outGeometryType, Nothing)
            _isResultSet = False
            _layerName = _hLayer.GetName()

            ' now also create the field definition in the attribute table
            inFeatDef = inLayer.hLayer.GetLayerDefn()
            iNumOfFields = inFeatDef.GetFieldCount

            For i As Integer = 0 To iNumOfFields - 1
                Dim oField As OSGeo.OGR.FieldDefn
                oField = inFeatDef.GetFieldDefn(i)
                Dim iCreateField As Integer = _hLayer.CreateField(oField, 0)
            Next

            ' now that the field is created, refresh the needed linked links
            _featDef = _hLayer.GetLayerDefn()
            _valueField = String.Empty

            ' start copy process of layer features from input layer
            Dim featureCount As Integer = inLayer.hLayer.GetFeatureCount(0)
            Dim feature As OSGeo.OGR.Feature

            ' The loop ends when GetNextFeature returns Nothing. Each feature is cloned before
            ' being passed to CreateFeature.
            inLayer.hLayer.ResetReading()
            feature = inLayer.hLayer.GetNextFeature()
            Do While Not feature Is Nothing
                _hLayer.CreateFeature(feature.Clone)
                feature = inLayer.hLayer.GetNextFeature
            Loop

            ' write to disk
            Dim iSync As Integer = _hLayer.SyncToDisk()

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    '/// <summary>
    '/// Finds out the needed minimum datatype for storing the value field values
    '/// </summary>
    '/// <param name="sValueField">the attribute table value field</param>
    '/// <returns>target data type, if everything is okay, if there is a problem "Nothing" is returned</returns>
    Public Function getDataType(ByVal sValueField As String) As OSGeo.GDAL.DataType

        ' Nothing is the enum's zero value, GDT_Unknown. Callers get it for an empty field name,
        ' for POINT_IDS on a polygon layer, for a field type other than integer or real, and for
        ' any exception.
        Dim iRes As OSGeo.GDAL.DataType = Nothing
        Dim iFieldIndex As Integer
        Dim iLongMin As Integer

        Try
            ' make sure the attribute table velue field is set correctly
            Me._valueField = sValueField

            If sValueField = String.Empty Then

                ' attribute table has not been set yet

                Utilities.ETR_WriteLogEntry("TCI index calculation not possible", "no value field set for the layer", False)

            ElseIf sValueField = "POINT_IDS" Then

                ' Only wkbPolygon and wkbPolygon25D are excluded; every other geometry type gets
                ' Float32 for POINT_IDS.
                If Me._geometryType = OSGeo.OGR.wkbGeometryType.wkbPolygon Or Me.geometryType = OSGeo.OGR.wkbGeometryType.wkbPolygon25D Then

                    ' point ids are not available for polygon layers
                    Utilities.ETR_WriteLogEntry("TCI index calculation not possible", "no value field set for the layer", False)

                Else

                    ' the POINT_IDS are stored as 32bit float values for raster
                    iRes = OSGeo.GDAL.DataType.GDT_Float32

                End If

            Else

                ' get the id of the field in the attribute table of the line layer
                iFieldIndex = _featDef.GetFieldIndex(sValueField)

                ' make sure attribute table layer field does exist
                If iFieldIndex < 0 Then
                    Utilities.ETR_WriteLogEntry("TCI index calculation not possible", "no value field set for the layer", False)
                End If

                ' check what accuracy is needed for the value field of the layer to be rasterized
                Dim oValueFieldDefinition As OSGeo.OGR.FieldDefn
                Dim newType As OSGeo.OGR.FieldType
                Dim sSql As String

                ' determine what datatype to use
                oValueFieldDefinition = _featDef.GetFieldDefn(iFieldIndex)
                newType = oValueFieldDefinition.GetFieldType()

                If newType = OSGeo.OGR.FieldType.OFTInteger Then

                    ' select appropriate datatype
                    sSql = "SELECT MIN(" & quoteName(sValueField) & ") AS minLong FROM " & quoteName(_layerName)
                    Dim pResult As OSGeo.OGR.Layer
                    ' Each aggregate query returns a one-row result layer whose field 0 holds the
                    ' value; the alias minLong is never read by name. Both queries run on the data
                    ' source, so they see every feature of _layerName, not the sorted layer.
                    pResult = _hDS.ExecuteSQL(sSql, Nothing, "")
                    Dim pFeatureMin As OSGeo.OGR.Feature
                    pFeatureMin = pResult.GetNextFeature
                    iLongMin = pFeatureMin.GetFieldAsInteger(0)
                    pFeatureMin.Dispose()
                    _hDS.ReleaseResultSet(pResult)

                    Dim iLongMax As Integer
                    sSql = "SELECT MAX(" & quoteName(sValueField) & ") AS minLong FROM " & quoteName(_layerName)
                    pResult = _hDS.ExecuteSQL(sSql, Nothing, "")
                    Dim pFeatureMax As OSGeo.OGR.Feature
                    pFeatureMax = pResult.GetNextFeature
                    iLongMax = pFeatureMax.GetFieldAsInteger(0)
                    pFeatureMax.Dispose()
                    _hDS.ReleaseResultSet(pResult)

                    ' Int16 is chosen when the minimum and the maximum both lie within the Int16
                    ' range, e.g. min 0 and max 500 give Int16, while min 40000 gives Int32.
                    If iLongMin >= Int16.MinValue And iLongMax <= Int16.MaxValue Then
                        iRes = OSGeo.GDAL.DataType.GDT_Int16
                    Else
                        iRes = OSGeo.GDAL.DataType.GDT_Int32
                    End If

                ElseIf newType = OSGeo.OGR.FieldType.OFTReal Then

                    ' Real fields always map to Float32, whatever their range.
                    iRes = OSGeo.GDAL.DataType.GDT_Float32

                End If

            End If

            Return iRes

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    '/// <summary>
    '/// query the extent of the vector layer using the geo-processing functions of GDAL/OGR
    '/// </summary>
    '/// <returns>class instance with details of the calculated extent</returns>
    Public Function getExtent() As clsExtent

        Dim extent As clsExtent

        Try
            Dim envelope As New OSGeo.OGR.Envelope
            ' Force flag 0 lets the driver skip a full feature scan when it can. The envelope goes
            ' to clsExtent in MinX, MaxX, MinY, MaxY order.
            Dim iGetExtent As Integer = _hLayer.GetExtent(envelope, 0)

            extent = New clsExtent(envelope.MinX, envelope.MaxX, envelope.MinY, envelope.MaxY)

            Return extent
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    '/// <summary>
    '/// add an additional field to the attribute table of the current layer
    '/// </summary>
    '/// <param name="fieldName">the name of the new attribute table field</param>
    '/// <param name="fldType">the data type of the new attribute table field</param>
    '/// <returns>if adding the layer was successfull "True" is returned, otherwise "False"</returns>
    Public Function addField(ByVal fieldName As String, ByVal fldType As FieldType) As Boolean

        Try
            Dim oFieldDef As New OSGeo.OGR.FieldDefn(fieldName, fldType)
            Dim featDef As OSGeo.OGR.FeatureDefn
            featDef = _hLayer.GetLayerDefn()

            ' An existing field of that name makes this return False without adding a duplicate.
            Dim lIndex As Integer = featDef.GetFieldIndex(fieldName)
            If lIndex >= 0 Then
                Return False
            End If

            ' create the new field
            Dim iCreate As Integer = _hLayer.CreateField(oFieldDef, 0)

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    '/// <summary>
    '/// get the maximum value of a specific attribute table column
    '/// </summary>
    '/// <param name="fieldName">the name of the attribute table column, which should be used to extract the maximum value</param>
    '/// <returns>if extracting the maximum value was successfull the maximum value is returned, otherwise the minimum value of the Int32 domain is returned</returns>
    Public Function getMaxFieldValue(ByVal fieldName As String) As Int32

        ' Int32.MinValue is both the failure result and the result for a layer with no features,
        ' so the return value alone does not tell these cases apart.
        Dim m As Int32 = Int32.MinValue
        Dim tmp As Int32

        Try
            Dim featDef As OSGeo.OGR.FeatureDefn
            featDef = _hLayer.GetLayerDefn()
            Dim idx As Integer = featDef.GetFieldIndex(fieldName)
            If idx < 0 Then
                Utilities.ETR_WriteLogEntry("TCI index calculation not possible", "next step will not be possible", False)
                Return Int32.MinValue
            End If

            Dim fldDef As OSGeo.OGR.FieldDefn
            fldDef = _featDef.GetFieldDefn(idx)
            Dim fType As OSGeo.OGR.FieldType
            fType = fldDef.GetFieldType()
            ' Only OFTInteger fields are scanned; any other field type, real or string included,
            ' is rejected.
            If Not fType = OSGeo.OGR.FieldType.OFTInteger Then
                Utilities.ETR_WriteLogEntry("wrong data type", "next step will not be possible", False)
                Return Int32.MinValue
            End If

            ' ResetReading starts the scan at the first feature regardless of earlier reads. The
            ' reading position is left at the end afterwards.
            _hLayer.ResetReading()
            Dim f As OSGeo.OGR.Feature = _hLayer.GetNextFeature
            While Not f Is Nothing
                tmp = f.GetFieldAsInteger(idx)
                m = Math.Max(m, tmp)
                f = _hLayer.GetNextFeature
            End While
            Return m
        Catch ex As Exception
            Return Int32.MinValue
        End Try

    End Function

    '/// <summary>
    '/// finally, clean up the used memory
    '/// </summary>
    '/// <returns>if cleaning up was successfull "True" is returned</returns>
    Public Function finalise()

        Try
            ' write the final results to disk
            _hLayer.SyncToDisk()

            ' clean up the memory that was needed and used
            If _isResultSet Then
                _hDS.ReleaseResultSet(_hLayer)
            Else
                _hLayer.Dispose()
            End If
            ' The layer is released before the data source it belongs to, after SyncToDisk has
            ' flushed pending writes.
            _hDS.Dispose()

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    '/// <summary>
    '/// quote a layer or field name for use in an OGR SQL statement
    '/// </summary>
    Private Shared Function quoteName(ByVal sName As String) As String
        ' Wraps the name in double quotes and doubles any inner quote, so OGR SQL reads it as one
        ' identifier. For example, my"field becomes "my""field", and Nothing becomes an empty
        ' quoted name.
        Return """" & If(sName, String.Empty).Replace("""", """""") & """"
    End Function

End Class
End Namespace
