''' <summary>
''' 002's GDAL wrappers (clsRaster, clsBand, clsLayer, clsExtent) over files the tests write.
''' </summary>
Public Class GdalWrapperTests

    ' 3 rows x 4 columns, lower-left (1000, 4500), cell 25; one no-data cell.
    Private Shared ReadOnly Cells As Single(,) = {{1, 2, 3, 4}, {5, -9999, 7, 8}, {9, 10, 11, 12}}

    ''' <summary>
    ''' The grid spans 4 × 25 = 100 units east and 3 × 25 = 75 units north of the lower-left corner,
    ''' so its extent is x 1000 to 1100 and y 4500 to 4575.
    ''' </summary>
    Private Shared Function MakeRaster(ByVal dir As String) As String
        Return TestData.WriteGeoTiff(IO.Path.Combine(dir, "dem.tif"), Cells, 1000, 4500, 25, -9999)
    End Function

    <Fact>
    Public Sub OpenRaster_ReadsGridNoDataAndCells()
        Dim r As New clsRaster(MakeRaster(TestData.NewTempDir()))

        Assert.Equal(4, r.sizeX)
        Assert.Equal(3, r.sizeY)
        Assert.Equal(25.0, r.cellSize)
        Assert.Equal(OSGeo.GDAL.DataType.GDT_Float32, r.rasDataType)
        Dim ext As clsExtent = r.getExtent()
        ' clsExtent takes xMin, xMax, yMin, yMax, matching the 100 by 75 span worked out in
        ' MakeRaster.
        Assert.True(ext.isEqual(New clsExtent(1000, 1100, 4500, 4575)))
        Assert.Equal(-9999.0, r.bandList(0).noDataValue)

        Dim all(11) As Single
        Assert.True(r.readBlock(0, 0, 4, 3, all))
        Assert.Equal(TestData.Flatten(Cells), all)
        ' Row 0 is the northern row: (1060, 4560) lies in column 2, row 0.
        Dim one(0) As Integer
        ' Column (1060 − 1000) / 25 = 2.4 falls in column 2. Rows count down from yMax: (4575 −
        ' 4560) / 25 = 0.6 falls in row 0. Cells(0, 2) is 3, and it is read here into an Integer
        ' buffer.
        Assert.True(r.readBlock(r.getColumn(1060.0), r.getRow(4560.0), 1, 1, one))
        Assert.Equal(3, one(0))
        ' Statistics skip the no-data cell.
        Assert.Equal(12.0, r.getMaxValue())
        Assert.Equal(1.0, r.getMinValue())
    End Sub

    <Fact>
    Public Sub WriteBlock_SavedRasterReadsBackWithNoDataAndStatistics()
        Dim path As String = MakeRaster(TestData.NewTempDir())
        ' Opening for update is what lets writeBlock succeed here; the read-only open in the next
        ' test makes it fail.
        Dim r As clsRaster = TestData.OpenRasterForUpdate(path)
        ' The two-argument clsBand writes its no-data value into the band.
        r.bandList(0) = New clsBand(r.dataset.GetRasterBand(1), -1)

        Dim block() As Single = {50, 60, -1, 70}
        ' The 2 × 2 block covers columns 1–2 and rows 1–2, overwriting the old −9999 cell. Its −1
        ' now counts as no-data, so the valid maximum is 70, not 12.
        Assert.True(r.writeBlock(1, 1, 2, 2, block))
        Assert.True(r.SaveStatistics())

        Dim back As New clsRaster(path)
        Assert.Equal(-1.0, back.bandList(0).noDataValue)
        Dim got(3) As Single
        Assert.True(back.readBlock(1, 1, 2, 2, 0, got))
        Assert.Equal(block, got)
        Dim mn, mx, mean, sd As Double
        Assert.True(back.getStatValues(mn, mx, mean, sd, 0))
        Assert.Equal(70.0, mx)
    End Sub

    <Fact>
    Public Sub BlockAccessOutsideGridOrReadOnly_ReturnsFalse()
        Dim path As String = MakeRaster(TestData.NewTempDir())
        Dim r As New clsRaster(path)

        Dim buf(3) As Single
        ' Starting at column 3, two columns reach column 5 of only 4. Starting at row 2, two rows
        ' reach row 4 of only 3. The block lies partly outside the grid.
        Assert.False(r.readBlock(3, 2, 2, 2, buf))
        ' New(sRasterIn) opens read-only, so GDAL refuses the write and the file keeps its cells.
        Dim block() As Single = {0, 0, 0, 0}
        Assert.False(r.writeBlock(0, 0, 2, 2, block))
        r.CloseDataset()
        ' The dataset is closed before the file is read back independently.
        Assert.Equal(Cells, TestData.ReadGeoTiff(path))
    End Sub

    Private Shared Function MakePoints(ByVal dir As String) As String
        ' All four points lie inside the raster extent. The attribute columns are ID, VAL, PRIO
        ' and BIG, and ID 40000 and BIG 32767–60000 exceed the Int16 range.
        Dim xy As Double(,) = {{1010, 4510}, {1030, 4560}, {1090, 4520}, {1050, 4540}}
        Dim vals As Double(,) = {{7, 1.5, 3, 40000}, {40000, 2.5, 1, 50000}, {-3, 3.5, 4, 32767}, {12, 4.5, 2, 60000}}
        Return TestData.WritePointShapefile(IO.Path.Combine(dir, "pts.shp"), xy, "ID:I,VAL:R,PRIO:I,BIG:I", vals)
    End Function

    Private Shared Function ReadIds(ByVal layer As OSGeo.OGR.Layer) As List(Of Integer)
        Dim ids As New List(Of Integer)
        ' Resetting first makes the list start at the first feature whatever earlier reads left
        ' the cursor at.
        layer.ResetReading()
        Dim f As OSGeo.OGR.Feature = layer.GetNextFeature()
        While f IsNot Nothing
            ' Field 0 is ID, so the list shows feature order by ID.
            ids.Add(f.GetFieldAsInteger(0))
            f = layer.GetNextFeature()
        End While
        Return ids
    End Function

    <Fact>
    Public Sub OpenPointLayer_ReadsExtentFieldsAndFeatures()
        Dim lyr As New clsLayer(MakePoints(TestData.NewTempDir()), "VAL", String.Empty)

        Assert.Equal(OSGeo.OGR.wkbGeometryType.wkbPoint, lyr.geometryType)
        Assert.True(lyr.getExtent().isEqual(New clsExtent(1010, 1090, 4510, 4560)))
        Assert.Equal(New List(Of Integer) From {7, 40000, -3, 12}, ReadIds(lyr.hLayer))
        Assert.Equal(40000, lyr.getMaxFieldValue("ID"))
        ' Only integer fields are scanned; a real or missing field gives Int32.MinValue.
        Assert.Equal(Int32.MinValue, lyr.getMaxFieldValue("VAL"))
        Assert.Equal(Int32.MinValue, lyr.getMaxFieldValue("NOPE"))
        Assert.True(lyr.finalise())
    End Sub

    <Fact>
    Public Sub PriorityField_OrdersFeaturesAscending()
        Dim lyr As New clsLayer(MakePoints(TestData.NewTempDir()), "ID", "PRIO")

        ' PRIO is 3, 1, 4, 2 for IDs 7, 40000, −3, 12, so ascending PRIO yields 40000, 12, 7, −3.
        Assert.Equal(New List(Of Integer) From {40000, 12, 7, -3}, ReadIds(lyr.hLayer))
        Assert.True(lyr.finalise())
    End Sub

    <Fact>
    Public Sub GetDataType_FollowsFieldTypeAndRange()
        Dim dir As String = TestData.NewTempDir()
        Dim lyr As New clsLayer(MakePoints(dir), "ID", String.Empty)
        ' Int16 needs min and max inside its range: PRIO (1..4) is Int16, ID (-3..40000) and BIG
        ' (min 32767) are Int32; reals map to Float32.
        Assert.Equal(OSGeo.GDAL.DataType.GDT_Int16, lyr.getDataType("PRIO"))
        Assert.Equal(OSGeo.GDAL.DataType.GDT_Int32, lyr.getDataType("ID"))
        Assert.Equal(OSGeo.GDAL.DataType.GDT_Int32, lyr.getDataType("BIG"))
        Assert.Equal(OSGeo.GDAL.DataType.GDT_Float32, lyr.getDataType("VAL"))
        ' POINT_IDS is not among the shapefile's fields, yet the point layer reports Float32 for
        ' it, while the polygon layer below reports Unknown.
        Assert.Equal(OSGeo.GDAL.DataType.GDT_Float32, lyr.getDataType("POINT_IDS"))
        Assert.Equal(OSGeo.GDAL.DataType.GDT_Unknown, lyr.getDataType("NOPE"))
        lyr.finalise()

        Dim poly As New clsLayer(TestData.WritePolygonShapefile(IO.Path.Combine(dir, "poly.shp"),
            New List(Of Double(,)) From {New Double(,) {{0, 0}, {10, 0}, {10, 10}}}), String.Empty, String.Empty)
        Assert.Equal(OSGeo.GDAL.DataType.GDT_Unknown, poly.getDataType("POINT_IDS"))
        poly.finalise()
    End Sub

    <Fact>
    Public Sub CreateFromLayerCopy_CopiesFeaturesAsZLayer_AndAddFieldRefusesDuplicates()
        Dim dir As String = TestData.NewTempDir()
        Dim src As New clsLayer(MakePoints(dir), "ID", String.Empty)
        Dim outPath As String = IO.Path.Combine(dir, "copy.shp")

        ' The copy starts from the first feature even after the source was read to its end.
        Assert.Equal(40000, src.getMaxFieldValue("ID"))
        Dim copy As New clsLayer()
        Assert.True(copy.createFromLayerCopy(outPath, src))
        ' The copy is written as a 2.5D point layer even though the source points carry no z.
        Assert.Equal(OSGeo.OGR.wkbGeometryType.wkbPoint25D, copy.geometryType)
        Assert.True(copy.addField("NEWF", OSGeo.OGR.FieldType.OFTReal))
        Assert.False(copy.addField("ID", OSGeo.OGR.FieldType.OFTInteger))
        Assert.True(copy.finalise())
        src.finalise()

        Dim back As New clsLayer(outPath, "ID", String.Empty)
        Assert.Equal(OSGeo.OGR.wkbGeometryType.wkbPoint25D, back.hLayer.GetGeomType())
        Assert.Equal(New List(Of Integer) From {7, 40000, -3, 12}, ReadIds(back.hLayer))
        ' Five fields means the four copied ones plus NEWF; the refused duplicate ID added
        ' nothing.
        Assert.Equal(5, back.hLayer.GetLayerDefn().GetFieldCount())
        back.finalise()
    End Sub

    <Fact>
    Public Sub LayerAndRasterExtents_IntersectOnlyWhenOverlapping()
        Dim dir As String = TestData.NewTempDir()
        Dim rasExt As clsExtent = New clsRaster(MakeRaster(dir)).getExtent()
        Dim lyrExt As clsExtent = New clsLayer(MakePoints(dir), "ID", String.Empty).getExtent()

        ' Every point lies inside the raster, so the overlap equals the layer's own extent.
        Dim both As clsExtent = rasExt.intersect(lyrExt)
        Assert.True(both.isEqual(New clsExtent(1010, 1090, 4510, 4560)))
        ' Touching along an edge is no overlap; containment includes the edge.
        Assert.Null(rasExt.intersect(New clsExtent(1100, 1200, 4500, 4575)))
        ' (1100, 4575) is the top-right corner, and edges count as inside. 1100.5 is half a unit
        ' past xMax.
        Assert.True(rasExt.contains(1100, 4575))
        Assert.False(rasExt.contains(1100.5, 4575))
    End Sub
End Class
