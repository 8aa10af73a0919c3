''' <summary>
''' Small test inputs written by the tests themselves: GeoTIFFs, shapefiles and the binary
''' point/line files that clsTopology and the TIN functions read. Rasters and shapefiles are
''' written straight through the OSGeo bindings (libgdal).
''' </summary>
Friend Module TestData

    ''' <summary>
    ''' A new empty folder under the system temp folder.
    ''' </summary>
    Friend Function NewTempDir() As String
        Dim d As String = IO.Path.Combine(IO.Path.GetTempPath(), "drtest_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' Writes cells(row, col) (row 0 = north) as a one-band GeoTIFF whose lower-left corner is
    ''' (xMin, yMin). noData is set on the band unless it is Double.NaN. GDAL converts the values
    ''' to dType. Returns path.
    ''' </summary>
    Friend Function WriteGeoTiff(ByVal path As String, ByVal cells As Single(,), ByVal xMin As Double, ByVal yMin As Double,
                                 ByVal cellSize As Double, Optional ByVal noData As Double = Double.NaN,
                                 Optional ByVal dType As OSGeo.GDAL.DataType = OSGeo.GDAL.DataType.GDT_Float32,
                                 Optional ByVal wkt As String = "") As String
        Dim nRows As Integer = cells.GetLength(0)
        Dim nCols As Integer = cells.GetLength(1)
        OSGeo.GDAL.Gdal.AllRegister()
        Dim ds As OSGeo.GDAL.Dataset = OSGeo.GDAL.Gdal.GetDriverByName("GTiff").Create(path, nCols, nRows, 1, dType, Nothing)
        Try
            ds.SetGeoTransform(New Double() {xMin, cellSize, 0, yMin + nRows * cellSize, 0, -cellSize})
            If wkt <> "" Then ds.SetProjection(wkt)
            Dim band As OSGeo.GDAL.Band = ds.GetRasterBand(1)
            If Not Double.IsNaN(noData) Then band.SetNoDataValue(noData)
            band.WriteRaster(0, 0, nCols, nRows, Flatten(cells), nCols, nRows, 0, 0)
        Finally
            ds.Dispose()
        End Try
        Return path
    End Function

    ''' <summary>
    ''' Opens a raster read-write as a clsRaster create method leaves it (those methods pick the
    ''' driver through hidden strings): grid, nodata and type from the file, dataset and band 1
    ''' open for update.
    ''' </summary>
    Friend Function OpenRasterForUpdate(ByVal path As String) As clsRaster
        Dim r As New clsRaster(path)
        r.dataset.Dispose()
        r.dataset = OSGeo.GDAL.Gdal.Open(path, OSGeo.GDAL.Access.GA_Update)
        r.bandList = New List(Of clsBand) From {New clsBand(r.dataset.GetRasterBand(1))}
        Return r
    End Function

    ''' <summary>
    ''' Reads band 1 of a raster as cells(row, col).
    ''' </summary>
    Friend Function ReadGeoTiff(ByVal path As String) As Single(,)
        OSGeo.GDAL.Gdal.AllRegister()
        Dim ds As OSGeo.GDAL.Dataset = OSGeo.GDAL.Gdal.Open(path, OSGeo.GDAL.Access.GA_ReadOnly)
        Try
            Dim nCols As Integer = ds.RasterXSize, nRows As Integer = ds.RasterYSize
            Dim buf(nCols * nRows - 1) As Single
            ds.GetRasterBand(1).ReadRaster(0, 0, nCols, nRows, buf, nCols, nRows, 0, 0)
            Dim cells(nRows - 1, nCols - 1) As Single
            For r As Integer = 0 To nRows - 1
                For c As Integer = 0 To nCols - 1
                    cells(r, c) = buf(r * nCols + c)
                Next
            Next
            Return cells
        Finally
            ds.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Row-by-row copy of cells(row, col), the layout the block functions use.
    ''' </summary>
    Friend Function Flatten(ByVal cells As Single(,)) As Single()
        Dim nRows As Integer = cells.GetLength(0), nCols As Integer = cells.GetLength(1)
        Dim buf(nRows * nCols - 1) As Single
        For r As Integer = 0 To nRows - 1
            For c As Integer = 0 To nCols - 1
                buf(r * nCols + c) = cells(r, c)
            Next
        Next
        Return buf
    End Function

    ''' <summary>
    ''' Point shapefile: one point per row of xyz (x, y[, z]). fieldSpec names the fields with
    ''' their type, e.g. "ID:I,VAL:R" (I = OFTInteger, R = OFTReal); values(i, j) is feature i's
    ''' value for field j. Three columns give a 2.5D layer.
    ''' </summary>
    Friend Function WritePointShapefile(ByVal path As String, ByVal xyz As Double(,), Optional ByVal fieldSpec As String = "",
                                        Optional ByVal values As Double(,) = Nothing) As String
        Dim parts As New List(Of Double(,))
        For i As Integer = 0 To xyz.GetLength(0) - 1
            Dim p(0, xyz.GetLength(1) - 1) As Double
            For j As Integer = 0 To xyz.GetLength(1) - 1
                p(0, j) = xyz(i, j)
            Next
            parts.Add(p)
        Next
        Return WriteShapefile(path, OSGeo.OGR.wkbGeometryType.wkbPoint, parts, fieldSpec, values)
    End Function

    ''' <summary>
    ''' Line shapefile: one feature per array of vertices (n x 2 or n x 3). Fields as in
    ''' WritePointShapefile.
    ''' </summary>
    Friend Function WriteLineShapefile(ByVal path As String, ByVal lines As IList(Of Double(,)), Optional ByVal fieldSpec As String = "",
                                       Optional ByVal values As Double(,) = Nothing) As String
        Return WriteShapefile(path, OSGeo.OGR.wkbGeometryType.wkbLineString, lines, fieldSpec, values)
    End Function

    ''' <summary>
    ''' Polygon shapefile: one single-ring polygon per array of vertices (n x 2 or n x 3); the
    ''' ring is closed here when the last vertex differs from the first. Fields as in
    ''' WritePointShapefile.
    ''' </summary>
    Friend Function WritePolygonShapefile(ByVal path As String, ByVal rings As IList(Of Double(,)), Optional ByVal fieldSpec As String = "",
                                          Optional ByVal values As Double(,) = Nothing) As String
        Return WriteShapefile(path, OSGeo.OGR.wkbGeometryType.wkbPolygon, rings, fieldSpec, values)
    End Function

    Private Function WriteShapefile(ByVal path As String, ByVal geomType As OSGeo.OGR.wkbGeometryType, ByVal shapes As IList(Of Double(,)),
                                    ByVal fieldSpec As String, ByVal values As Double(,)) As String
        Dim withZ As Boolean = shapes.Count > 0 AndAlso shapes(0).GetLength(1) > 2
        Dim layerType As OSGeo.OGR.wkbGeometryType = geomType
        If withZ Then layerType = CType(CInt(geomType) Or &H80000000, OSGeo.OGR.wkbGeometryType)
        OSGeo.OGR.Ogr.RegisterAll()
        Dim ds As OSGeo.OGR.DataSource = OSGeo.OGR.Ogr.GetDriverByName("ESRI Shapefile").CreateDataSource(path, Nothing)
        Try
            Dim layer As OSGeo.OGR.Layer = ds.CreateLayer(IO.Path.GetFileNameWithoutExtension(path), Nothing, layerType, Nothing)
            Dim names As New List(Of String)
            For Each spec As String In fieldSpec.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                Dim nt As String() = spec.Split(":"c)
                Dim ft As OSGeo.OGR.FieldType = If(nt(1).Trim().ToUpperInvariant() = "I", OSGeo.OGR.FieldType.OFTInteger, OSGeo.OGR.FieldType.OFTReal)
                Using fd As New OSGeo.OGR.FieldDefn(nt(0).Trim(), ft)
                    layer.CreateField(fd, 0)
                End Using
                names.Add(nt(0).Trim())
            Next
            Dim defn As OSGeo.OGR.FeatureDefn = layer.GetLayerDefn()
            For i As Integer = 0 To shapes.Count - 1
                Using f As New OSGeo.OGR.Feature(defn), g As OSGeo.OGR.Geometry = MakeGeometry(geomType, shapes(i), withZ)
                    f.SetGeometry(g)
                    For j As Integer = 0 To names.Count - 1
                        If defn.GetFieldDefn(j).GetFieldType() = OSGeo.OGR.FieldType.OFTInteger Then
                            f.SetField(j, CInt(values(i, j)))
                        Else
                            f.SetField(j, values(i, j))
                        End If
                    Next
                    layer.CreateFeature(f)
                End Using
            Next
            layer.SyncToDisk()
        Finally
            ds.Dispose()
        End Try
        Return path
    End Function

    Private Function MakeGeometry(ByVal geomType As OSGeo.OGR.wkbGeometryType, ByVal v As Double(,), ByVal withZ As Boolean) As OSGeo.OGR.Geometry
        Dim n As Integer = v.GetLength(0)
        Dim line As New OSGeo.OGR.Geometry(If(geomType = OSGeo.OGR.wkbGeometryType.wkbPolygon, OSGeo.OGR.wkbGeometryType.wkbLinearRing, geomType))
        For i As Integer = 0 To n - 1
            line.AddPoint(v(i, 0), v(i, 1), If(withZ, v(i, 2), 0))
        Next
        If geomType <> OSGeo.OGR.wkbGeometryType.wkbPolygon Then Return line
        If v(0, 0) <> v(n - 1, 0) OrElse v(0, 1) <> v(n - 1, 1) Then line.AddPoint(v(0, 0), v(0, 1), If(withZ, v(0, 2), 0))
        Dim poly As New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPolygon)
        poly.AddGeometryDirectly(line)
        Return poly
    End Function

    ''' <summary>
    ''' Binary line file as clsTopology.createTopology reads it: per line Int32 id (1, 2, ...),
    ''' Int32 vertex count, then per vertex Double x, Double y[, Double z when withZ], Int16 type.
    ''' Each line is n x 2 (x, y; type 0), n x 3 (x, y, type) or, with withZ, n x 4 (x, y, z, type).
    ''' </summary>
    Friend Function WriteLineBin(ByVal path As String, ByVal lines As IList(Of Double(,)), Optional ByVal withZ As Boolean = False) As String
        Using w As New IO.BinaryWriter(IO.File.Open(path, IO.FileMode.Create))
            For i As Integer = 0 To lines.Count - 1
                Dim v As Double(,) = lines(i)
                Dim typeCol As Integer = If(withZ, 3, 2)
                w.Write(i + 1)
                w.Write(v.GetLength(0))
                For k As Integer = 0 To v.GetLength(0) - 1
                    w.Write(v(k, 0))
                    w.Write(v(k, 1))
                    If withZ Then w.Write(v(k, 2))
                    w.Write(CShort(If(v.GetLength(1) > typeCol, v(k, typeCol), 0)))
                Next
            Next
        End Using
        Return path
    End Function

    ''' <summary>
    ''' Binary point file in the same record format: each point (row of xyz) is a one-vertex
    ''' record with id i + 1 and type 0; z is written only when withZ.
    ''' </summary>
    Friend Function WritePointBin(ByVal path As String, ByVal xyz As Double(,), Optional ByVal withZ As Boolean = False) As String
        Dim recs As New List(Of Double(,))
        For i As Integer = 0 To xyz.GetLength(0) - 1
            If withZ Then
                recs.Add(New Double(,) {{xyz(i, 0), xyz(i, 1), xyz(i, 2), 0}})
            Else
                recs.Add(New Double(,) {{xyz(i, 0), xyz(i, 1), 0}})
            End If
        Next
        Return WriteLineBin(path, recs, withZ)
    End Function

    ''' <summary>
    ''' Binary polygon file as clsTopology.createPolygons writes it: Int32 polygon count, then per
    ''' polygon Int32 n and n x (Double x, Double y, Int16 type 0), each ring closed and followed by
    ''' (0, 0, -1), and (0, 0, -1) once more at the end. polys(i) holds the rings (k x 2, unclosed)
    ''' of polygon i, the outer ring first.
    ''' </summary>
    Friend Function WritePolygonBin(ByVal path As String, ByVal polys As IList(Of List(Of Double(,)))) As String
        Using w As New IO.BinaryWriter(IO.File.Open(path, IO.FileMode.Create))
            w.Write(polys.Count)
            For Each rings As List(Of Double(,)) In polys
                w.Write(rings.Sum(Function(r) r.GetLength(0) + 2) + 1)
                For Each r As Double(,) In rings
                    For k As Integer = 0 To r.GetLength(0)
                        w.Write(r(k Mod r.GetLength(0), 0)) : w.Write(r(k Mod r.GetLength(0), 1)) : w.Write(0S)
                    Next
                    w.Write(0.0) : w.Write(0.0) : w.Write(-1S)
                Next
                w.Write(0.0) : w.Write(0.0) : w.Write(-1S)
            Next
        End Using
        Return path
    End Function

    ''' <summary>
    ''' Reads a polygon file in that layout: per polygon its rings, per ring its points {x, y} as
    ''' written (closed), without the (0, 0, -1) markers.
    ''' </summary>
    Friend Function ReadPolygonBin(ByVal path As String) As List(Of List(Of List(Of Double())))
        Dim polys As New List(Of List(Of List(Of Double())))
        Using r As New IO.BinaryReader(IO.File.OpenRead(path))
            Dim n As Integer = r.ReadInt32()
            For i As Integer = 1 To n
                Dim rings As New List(Of List(Of Double()))
                Dim ring As New List(Of Double())
                For k As Integer = 1 To r.ReadInt32()
                    Dim x As Double = r.ReadDouble(), y As Double = r.ReadDouble()
                    If r.ReadInt16() = -1 Then
                        If ring.Count > 0 Then rings.Add(ring)
                        ring = New List(Of Double())
                    Else
                        ring.Add(New Double() {x, y})
                    End If
                Next
                polys.Add(rings)
            Next
        End Using
        Return polys
    End Function

    ''' <summary>
    ''' Reads a line record file (the WriteLineBin layout): per record its points {x, y[, z]}.
    ''' </summary>
    Friend Function ReadLineBin(ByVal path As String, Optional ByVal withZ As Boolean = False) As List(Of List(Of Double()))
        Dim recs As New List(Of List(Of Double()))
        Using r As New IO.BinaryReader(IO.File.OpenRead(path))
            While r.BaseStream.Position < r.BaseStream.Length
                r.ReadInt32()
                Dim pts As New List(Of Double())
                For k As Integer = 1 To r.ReadInt32()
                    pts.Add(If(withZ, New Double() {r.ReadDouble(), r.ReadDouble(), r.ReadDouble()}, New Double() {r.ReadDouble(), r.ReadDouble()}))
                    r.ReadInt16()
                Next
                recs.Add(pts)
            End While
        End Using
        Return recs
    End Function
End Module
