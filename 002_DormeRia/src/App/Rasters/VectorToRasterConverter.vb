' Builds and rewrites rasters from OGR vector layers held in clsLayer, writing into GDAL-backed
' clsRaster objects. It covers direct rasterizing, draping features onto a surface, density,
' inverse-distance weighting, weighted Voronoi allocation, polygon masking and a multi-stage
' contour-to-surface pipeline. Entry points check the layer geometry type, turn features into cell
' lists or polygon row ranges through GeometryRasterizer, then hand them to a core routine or a
' raster method. ETR_IDW runs ETR_IDWCore twice and divides the results, and ETR_WVoronoi uses the
' same outward ring search. Progress goes to an optional frmRun, and failures are logged through
' ETR_WriteLogEntry and returned as False.
Option Explicit On
Imports DormeRia

Namespace App.Rasters
Partial Module VectorToRasterConverter
    ''' <summary>
    ''' Rasterizes features
    ''' </summary>
    Public Function ETR_FeaturesToRaster(ByRef inLayer As clsLayer, _
                                          ByRef outRaster As clsRaster, _
                                          ByVal bThick As Boolean, _
                                          ByRef frmProg As frmRun) As Boolean
        ' Dispatches on the layer's geometry type. Points and polylines become a clsXYZ cell array
        ' that outRaster.RasterizePoints burns in. Polygons become clsPolyRange row ranges for
        ' outRaster.RasterizePolygons. bResult starts False, so when a conversion yields no cells
        ' or no ranges the function returns False without a log entry. Only an unsupported type or
        ' an exception is logged. frmProg is passed on to the converters and raster methods, which
        ' decide what to do when it is Nothing.
        Dim bResult As Boolean
        Dim bCancel As Boolean = False


        Dim theseCells() As clsXYZ
        Dim theseRanges As List(Of clsPolyRange)
        Try
            ' Each type test accepts either the named OGR type or the numeric code paired with it.
            ' Multi-part layer types match none of the three branches, so they reach the Else
            ' branch, are logged as unsupported and return False.
            If inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPoint Or inLayer.geometryType = -2147483647 Then
                With inLayer
                    ' The layer's valueField names the attribute whose value each cell receives.
                    ' The With block only supplies .hLayer, the OGR layer handle.
                    theseCells = GeometryRasterizer.ETR_PointsToCells(.hLayer, outRaster, inLayer.valueField, frmProg)
                End With
                If theseCells IsNot Nothing AndAlso theseCells.Length <> 0 Then
                    bResult = outRaster.RasterizePoints(theseCells, False, False, frmProg)
                End If
            ElseIf inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbLineString Or inLayer.geometryType = -2147483646 Then
                With inLayer
                    ' bThick is passed through unchanged. How it widens the traced line cells is
                    ' decided inside ETR_PolylinesToCells, and it has no effect on the point or
                    ' polygon branches.
                    theseCells = GeometryRasterizer.ETR_PolylinesToCells(.hLayer, outRaster, inLayer.valueField, bThick, frmProg)
                End With
                If theseCells IsNot Nothing AndAlso theseCells.Length <> 0 Then
                    bResult = outRaster.RasterizePoints(theseCells, False, False, frmProg)
                End If
            ElseIf inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPolygon Or inLayer.geometryType = -2147483645 Then
                With inLayer
                    theseRanges = GeometryRasterizer.ETR_PolygonsToRanges(.hLayer, outRaster, inLayer.valueField, frmProg)
                End With
                ' Unlike the cell arrays above, the range list is not tested for Nothing. A
                ' Nothing result raises an exception here, and the Catch turns it into a logged
                ' False.
                If theseRanges.Count <> 0 Then
                    bResult = outRaster.RasterizePolygons(theseRanges, False, frmProg)
                End If
            Else
                Call ETR_WriteLogEntry(ResourceStrings.GetString(10893), ResourceStrings.GetString(10952), False)
                Return False
            End If
        Catch ex As Exception
            ' Exceptions are logged as the exception message plus Utilities.logSubLine(), under
            ' the same resource title as the unsupported-type entry, so both failures appear under
            ' one heading.
            Call ETR_WriteLogEntry(ex.Message & Utilities.logSubLine(), ResourceStrings.GetString(10952), False)
            Return False
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Rasterize features to a 3D raster
    ''' </summary>
    Public Function ETR_FeaturesTo3DRaster(ByRef inLayer As clsLayer, _
                                            ByRef inRaster As clsRaster, _
                                            ByRef outLayer As clsLayer, _
                                            ByVal dSample As Double, _
                                            ByRef frmProg As frmRun) As Boolean
        ' Copies every feature of inLayer into outLayer with its geometry replaced by a draped
        ' copy whose heights come from inRaster. When a Single array for the whole grid can be
        ' allocated, the grid is read once into zAvg and each geometry is draped in memory through
        ' ETR_DrapeGeometry. Otherwise the outer Else branch drapes through
        ' ETR_DrapeGeometryFromFile, which reads the raster itself. Both paths handle point,
        ' multipoint, line and polygon layers with the same loop shape. Returns True once the loop
        ' ends, and False on cancel, unsupported type or exception.
        Dim iMax As Integer
        Dim iLastProg As Integer
        ' zAvg starts with one element and is resized to the full grid by ETR_RedimSingle. Whether
        ' that resize succeeds decides which of the two draping paths runs.
        Dim zAvg(0) As Single
        Dim bResult As Boolean

        Dim bCancel As Boolean = False
        Dim iProg As Integer
        Dim iStep As Integer = 1

        Try

            ' bCancel is set exactly when a progress form was passed. In this function it gates
            ' progress display and cancel checks rather than recording a cancel request, and with
            ' frmProg Nothing every progress block below is skipped.
            If Not frmProg Is Nothing Then
                bCancel = True
            End If

            If bCancel Then
                ' GetProgressStep is given a range of 100 and supplies iMax and iStep. The
                ' percentage must grow by iStep before the form is refreshed.
                Call Utilities.GetProgressStep(100, iMax, iStep)
                frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, iMax, iStep)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If


            ' numFeatures is the divisor for the percentage in every loop below. GetFeatureCount
            ' is called with a force argument of 0.
            Dim numFeatures As Integer = inLayer.hLayer.GetFeatureCount(0)
            Dim curExtent As clsExtent
            curExtent = inRaster.getExtent
            Dim bnd As OSGeo.GDAL.Band
            bnd = inRaster.bandList(0).band

            ' When the resize succeeds, the whole grid is read once into zAvg starting at cell 0,0
            ' and shared by every ETR_DrapeGeometry call below, which trades memory for a single
            ' read. When it fails, control goes to the outer Else branch, which never touches
            ' zAvg.
            bResult = RasterUtilities.ETR_RedimSingle(zAvg, inRaster.sizeX, inRaster.sizeY)
            If bResult Then
                bResult = inRaster.readBlock(0, 0, inRaster.sizeX, inRaster.sizeY, zAvg)

                ' ResetReading rewinds the layer cursor, so GetNextFeature starts from the first
                ' feature even if the layer was read before. Each type branch then walks the layer
                ' once.
                inLayer.hLayer.ResetReading()

                If inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPoint Or inLayer.geometryType = -2147483647 Then
                    Dim curFeat As OSGeo.OGR.Feature
                    Dim lFCount As Long

                    Dim newGeom As OSGeo.OGR.Geometry
                    Dim oldGeom As OSGeo.OGR.Geometry
                    curFeat = inLayer.hLayer.GetNextFeature
                    lFCount = 0
                    Do Until curFeat Is Nothing
                        If bCancel Then
                            ' Integer division gives a whole percentage. For example, feature 37
                            ' of 200 gives 37 * 100 \ 200 = 18.
                            iProg = CInt(lFCount * 100 \ numFeatures)
                            ' The form is touched only when the percentage has grown by at least
                            ' iStep since the last update. This also limits how often
                            ' cancelPressed is polled.
                            If iProg - iLastProg >= iStep Then
                                ' A cancel is only seen at these throttled updates. On cancel a
                                ' log entry is written and False returned, and the features
                                ' already created stay in outLayer.
                                If frmProg.cancelPressed Then
                                    Call ETR_WriteLogEntry(ResourceStrings.GetString(8552), "", False)
                                    Return False
                                End If
                                ' iLastProg is snapped down to a multiple of iStep. With iStep 5
                                ' and iProg 18 it becomes 15, so the next update waits until the
                                ' percentage reaches at least 20.
                                iLastProg = iProg \ iStep * iStep
                                frmProg.updateProgress("", iLastProg.ToString & ResourceStrings.GetString(7394), iLastProg)
                            End If
                        End If
                        oldGeom = curFeat.GetGeometryRef
                        ' The draped geometry is computed from the feature's vertices and the
                        ' in-memory grid, then set on the same feature object.
                        newGeom = ETR_DrapeGeometry(oldGeom, inRaster, zAvg)
                        curFeat.SetGeometry(newGeom)
                        ' The input feature object, now carrying the draped geometry alongside its
                        ' original attributes, is written to outLayer. The status code from
                        ' CreateFeature is kept in t, and a rejected feature does not stop the
                        ' loop.
                        Dim t As Integer = outLayer.hLayer.CreateFeature(curFeat)
                        curFeat = inLayer.hLayer.GetNextFeature
                        lFCount = lFCount + 1

                    Loop

                ElseIf inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbMultiPoint Or inLayer.geometryType = -2147483644 Then
                    Dim curFeat As OSGeo.OGR.Feature
                    Dim lFCount As Long

                    Dim newGeom As OSGeo.OGR.Geometry
                    Dim oldGeom As OSGeo.OGR.Geometry
                    curFeat = inLayer.hLayer.GetNextFeature
                    lFCount = 0
                    Do Until curFeat Is Nothing
                        If bCancel Then
                            iProg = CInt(lFCount * 100 \ numFeatures)
                            If iProg - iLastProg >= iStep Then
                                If frmProg.cancelPressed Then
                                    Call ETR_WriteLogEntry(ResourceStrings.GetString(8552), "", False)
                                    Return False
                                End If
                                iLastProg = iProg \ iStep * iStep
                                frmProg.updateProgress("", iLastProg.ToString & ResourceStrings.GetString(7394), iLastProg)
                            End If
                        End If
                        oldGeom = curFeat.GetGeometryRef
                        newGeom = ETR_DrapeGeometry(oldGeom, inRaster, zAvg)
                        curFeat.SetGeometry(newGeom)
                        outLayer.hLayer.CreateFeature(curFeat)
                        curFeat = inLayer.hLayer.GetNextFeature
                        lFCount = lFCount + 1

                    Loop

                ElseIf inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbLineString Or inLayer.geometryType = -2147483646 Then
                    Dim curFeat As OSGeo.OGR.Feature
                    Dim lFCount As Long

                    Dim newGeom As OSGeo.OGR.Geometry
                    Dim oldGeom As OSGeo.OGR.Geometry
                    curFeat = inLayer.hLayer.GetNextFeature

                    lFCount = 0
                    Do Until curFeat Is Nothing
                        If bCancel Then
                            iProg = CInt(lFCount * 100 \ numFeatures)
                            If iProg - iLastProg >= iStep Then
                                If frmProg.cancelPressed Then
                                    Call ETR_WriteLogEntry(ResourceStrings.GetString(8552), "", False)
                                    Return False
                                End If
                                iLastProg = iProg \ iStep * iStep
                                frmProg.updateProgress("", iLastProg.ToString & ResourceStrings.GetString(7394), iLastProg)
                            End If
                        End If
                        oldGeom = curFeat.GetGeometryRef
                        ' With dSample > 0, Segmentize inserts vertices so that no segment is
                        ' longer than dSample, which gives the drape more sample points along the
                        ' line. For example, a 100-unit segment with dSample 25 is split into
                        ' four. The input feature's geometry is changed in place before draping.
                        ' Zero or a negative value leaves the line as it is.
                        If dSample > 0 Then
                            oldGeom.Segmentize(dSample)
                        End If
                        newGeom = ETR_DrapeGeometry(oldGeom, inRaster, zAvg)
                        curFeat.SetGeometry(newGeom)
                        Dim t As Integer = outLayer.hLayer.CreateFeature(curFeat)

                        curFeat = inLayer.hLayer.GetNextFeature

                        lFCount = lFCount + 1

                    Loop


                ElseIf inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPolygon Or inLayer.geometryType = -2147483645 Then
                    Dim curFeat As OSGeo.OGR.Feature
                    Dim lFCount As Long

                    Dim newGeom As OSGeo.OGR.Geometry
                    Dim oldGeom As OSGeo.OGR.Geometry
                    curFeat = inLayer.hLayer.GetNextFeature
                    lFCount = 0

                    Do Until curFeat Is Nothing
                        If bCancel Then
                            iProg = CInt(lFCount * 100 \ numFeatures)
                            If iProg - iLastProg >= iStep Then
                                If frmProg.cancelPressed Then
                                    Call ETR_WriteLogEntry(ResourceStrings.GetString(8552), "", False)
                                    Return False
                                End If
                                iLastProg = iProg \ iStep * iStep
                                frmProg.updateProgress("", iLastProg.ToString & ResourceStrings.GetString(7394), iLastProg)
                            End If
                        End If
                        oldGeom = curFeat.GetGeometryRef
                        ' A polygon layer may return polygon or multipolygon geometries, so the
                        ' output container is chosen per feature. Multipolygon input gets a 2.5D
                        ' multipolygon, and anything else gets a 2.5D polygon.
                        Dim geomType As OSGeo.OGR.wkbGeometryType = oldGeom.GetGeometryType
                        Dim newPoly As OSGeo.OGR.Geometry = Nothing
                        If geomType = OSGeo.OGR.wkbGeometryType.wkbMultiPolygon Or geomType = -2147483642 Then
                            newPoly = New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbMultiPolygon25D)
                        Else
                            newPoly = New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPolygon25D)
                        End If
                        ' Which parts are walked depends on the feature. A polygon's parts are its
                        ' rings and go to the linestring branch below. A multipolygon's parts are
                        ' polygons and go to the polygon branch.
                        Dim numParts As Integer = oldGeom.GetGeometryCount
                        Dim i As Integer
                        Dim curRing As OSGeo.OGR.Geometry

                        For i = 0 To numParts - 1
                            curRing = oldGeom.GetGeometryRef(i)
                            Dim ringType As OSGeo.OGR.wkbGeometryType = curRing.GetGeometryType
                            ' For a multipolygon part, each linestring ring is densified, draped
                            ' and added to newPoly. After that, the whole part, draped as one
                            ' geometry, is added as well.
                            If ringType = OSGeo.OGR.wkbGeometryType.wkbPolygon Or ringType = -2147483645 Then
                                Dim numPoly As Integer = curRing.GetGeometryCount
                                Dim j As Integer
                                Dim curPoly As OSGeo.OGR.Geometry
                                For j = 0 To numPoly - 1
                                    curPoly = curRing.GetGeometryRef(j)
                                    Dim polyType As OSGeo.OGR.wkbGeometryType = curPoly.GetGeometryType
                                    If polyType = OSGeo.OGR.wkbGeometryType.wkbLineString Or polyType = -2147483646 Then
                                        If dSample > 0 Then
                                            curPoly.Segmentize(dSample)
                                        End If
                                        newGeom = ETR_DrapeGeometry(curPoly, inRaster, zAvg)
                                        Dim polyTest As Integer = newPoly.AddGeometry(newGeom)
                                    End If

                                Next
                                newGeom = ETR_DrapeGeometry(curRing, inRaster, zAvg)
                                newPoly.AddGeometry(newGeom)
                            ElseIf ringType = OSGeo.OGR.wkbGeometryType.wkbLineString Or ringType = -2147483646 Then
                                ' For a plain polygon, each ring is draped and added to the new
                                ' 2.5D polygon in the order it was read, so ring order in the
                                ' output follows the source.
                                If dSample > 0 Then
                                    oldGeom.Segmentize(dSample)
                                End If
                                newGeom = ETR_DrapeGeometry(curRing, inRaster, zAvg)
                                Dim ringTest As Integer = newPoly.AddGeometry(newGeom)

                            End If
                        Next
                        Dim num As Integer = newPoly.GetGeometryCount
                        Dim isE As Boolean = newPoly.IsEmpty

                        ' The rebuilt polygon replaces the feature's geometry before the feature
                        ' is written, so the attributes travel with the draped shape.
                        curFeat.SetGeometry(newPoly)
                        Dim t As Integer = outLayer.hLayer.CreateFeature(curFeat)

                        curFeat = inLayer.hLayer.GetNextFeature


                        lFCount = lFCount + 1
                    Loop
                Else

                    ' Any other layer type, such as a multipolygon or multilinestring layer, is
                    ' logged as unsupported and returns False before any feature is written.
                    Call ETR_WriteLogEntry(ResourceStrings.GetString(10893), ResourceStrings.GetString(10993), False)
                    Return False
                End If
            Else
                ' This path runs when ETR_RedimSingle reports failure. Each geometry is draped by
                ' ETR_DrapeGeometryFromFile directly from inRaster. That call may return Nothing,
                ' and such features are skipped rather than written, so outLayer can end up with
                ' fewer features than inLayer.
                inLayer.hLayer.ResetReading()
                If inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPoint Or inLayer.geometryType = -2147483647 Then
                    Dim curFeat As OSGeo.OGR.Feature
                    Dim lFCount As Long

                    Dim newGeom As OSGeo.OGR.Geometry
                    Dim oldGeom As OSGeo.OGR.Geometry
                    curFeat = inLayer.hLayer.GetNextFeature
                    lFCount = 0
                    Do Until curFeat Is Nothing
                        If bCancel Then
                            iProg = CInt(lFCount * 100 \ numFeatures)
                            If iProg - iLastProg >= iStep Then
                                If frmProg.cancelPressed Then
                                    Call ETR_WriteLogEntry(ResourceStrings.GetString(8552), "", False)
                                    Return False
                                End If
                                iLastProg = iProg \ iStep * iStep
                                frmProg.updateProgress("", iLastProg.ToString & ResourceStrings.GetString(7394), iLastProg)
                            End If
                        End If

                        oldGeom = curFeat.GetGeometryRef
                        newGeom = ETR_DrapeGeometryFromFile(oldGeom, inRaster)
                        Dim i As Integer

                        If Not newGeom Is Nothing Then

                            ' SetGeometry's status is held in i and not used further. The feature
                            ' is written whenever a draped geometry came back.
                            i = curFeat.SetGeometry(newGeom)

                            outLayer.hLayer.CreateFeature(curFeat)

                        End If

                        curFeat = inLayer.hLayer.GetNextFeature
                        lFCount = lFCount + 1
                    Loop

                ElseIf inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbMultiPoint Or inLayer.geometryType = -2147483644 Then
                    Dim curFeat As OSGeo.OGR.Feature
                    Dim lFCount As Long

                    Dim newGeom As OSGeo.OGR.Geometry
                    Dim oldGeom As OSGeo.OGR.Geometry
                    curFeat = inLayer.hLayer.GetNextFeature
                    lFCount = 0
                    Do Until curFeat Is Nothing
                        If bCancel Then
                            iProg = CInt(lFCount * 100 \ numFeatures)
                            If iProg - iLastProg >= iStep Then
                                If frmProg.cancelPressed Then
                                    Call ETR_WriteLogEntry(ResourceStrings.GetString(8552), "", False)
                                    Return False
                                End If
                                iLastProg = iProg \ iStep * iStep
                                frmProg.updateProgress("", iLastProg.ToString & ResourceStrings.GetString(7394), iLastProg)
                            End If
                        End If

                        oldGeom = curFeat.GetGeometryRef
                        newGeom = ETR_DrapeGeometryFromFile(oldGeom, inRaster)

                        Dim i As Integer

                        If Not newGeom Is Nothing Then

                            i = curFeat.SetGeometry(newGeom)

                            outLayer.hLayer.CreateFeature(curFeat)

                        End If


                        curFeat = inLayer.hLayer.GetNextFeature
                        lFCount = lFCount + 1
                    Loop

                ElseIf inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbLineString Or inLayer.geometryType = -2147483646 Then
                    Dim curFeat As OSGeo.OGR.Feature
                    Dim lFCount As Long

                    Dim newGeom As OSGeo.OGR.Geometry
                    Dim oldGeom As OSGeo.OGR.Geometry
                    curFeat = inLayer.hLayer.GetNextFeature
                    lFCount = 0
                    Do Until curFeat Is Nothing
                        If bCancel Then
                            iProg = CInt(lFCount * 100 \ numFeatures)
                            If iProg - iLastProg >= iStep Then
                                If frmProg.cancelPressed Then
                                    Call ETR_WriteLogEntry(ResourceStrings.GetString(8552), "", False)
                                    Return False
                                End If
                                iLastProg = iProg \ iStep * iStep
                                frmProg.updateProgress("", iLastProg.ToString & ResourceStrings.GetString(7394), iLastProg)
                            End If
                        End If
                        oldGeom = curFeat.GetGeometryRef

                        If dSample > 0 Then
                            oldGeom.Segmentize(dSample)
                        End If
                        ' Line features are densified first, as on the in-memory path, and then
                        ' draped from the file.
                        newGeom = ETR_DrapeGeometryFromFile(oldGeom, inRaster)

                        Dim i As Integer

                        If Not newGeom Is Nothing Then

                            i = curFeat.SetGeometry(newGeom)
                            Dim t As Integer = outLayer.hLayer.CreateFeature(curFeat)
                        End If


                        curFeat = inLayer.hLayer.GetNextFeature
                        lFCount = lFCount + 1
                    Loop


                ElseIf inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPolygon Or inLayer.geometryType = -2147483645 Then
                    Dim curFeat As OSGeo.OGR.Feature
                    Dim lFCount As Long

                    Dim newGeom As OSGeo.OGR.Geometry
                    Dim oldGeom As OSGeo.OGR.Geometry
                    curFeat = inLayer.hLayer.GetNextFeature
                    lFCount = 0
                    Do Until curFeat Is Nothing
                        If bCancel Then
                            iProg = CInt(lFCount * 100 \ numFeatures)
                            If iProg - iLastProg >= iStep Then
                                If frmProg.cancelPressed Then
                                    Call ETR_WriteLogEntry(ResourceStrings.GetString(8552), "", False)
                                    Return False
                                End If
                                iLastProg = iProg \ iStep * iStep
                                frmProg.updateProgress("", iLastProg.ToString & ResourceStrings.GetString(7394), iLastProg)
                            End If
                        End If
                        oldGeom = curFeat.GetGeometryRef
                        Dim geomType As OSGeo.OGR.wkbGeometryType = oldGeom.GetGeometryType
                        Dim newPoly As OSGeo.OGR.Geometry = Nothing
                        If geomType = OSGeo.OGR.wkbGeometryType.wkbMultiPolygon Or geomType = -2147483642 Then
                            newPoly = New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbMultiPolygon25D)
                        Else
                            newPoly = New OSGeo.OGR.Geometry(OSGeo.OGR.wkbGeometryType.wkbPolygon25D)
                        End If

                        Dim numParts As Integer = oldGeom.GetGeometryCount
                        Dim i As Integer
                        Dim curRing As OSGeo.OGR.Geometry

                        For i = 0 To numParts - 1
                            curRing = oldGeom.GetGeometryRef(i)

                            Dim ringType As OSGeo.OGR.wkbGeometryType = curRing.GetGeometryType
                            If ringType = OSGeo.OGR.wkbGeometryType.wkbPolygon Or ringType = -2147483645 Then
                                Dim numPoly As Integer = curRing.GetGeometryCount
                                Dim j As Integer
                                Dim curPoly As OSGeo.OGR.Geometry
                                For j = 0 To numPoly - 1
                                    curPoly = curRing.GetGeometryRef(j)

                                    Dim polyType As OSGeo.OGR.wkbGeometryType = curPoly.GetGeometryType
                                    If polyType = OSGeo.OGR.wkbGeometryType.wkbLineString Or polyType = -2147483646 Then

                                        If dSample > 0 Then
                                            curPoly.Segmentize(dSample)

                                        End If
                                        ' Rings whose drape returns Nothing are left out of
                                        ' newPoly, so a polygon can be written with fewer rings
                                        ' than it had.
                                        newGeom = ETR_DrapeGeometryFromFile(curPoly, inRaster)

                                        If Not newGeom Is Nothing Then
                                            newPoly.AddGeometry(newGeom)
                                        End If


                                    End If

                                Next

                                newGeom = ETR_DrapeGeometryFromFile(curRing, inRaster)

                                If Not newGeom Is Nothing Then
                                    newPoly.AddGeometry(newGeom)
                                End If

                            ElseIf ringType = OSGeo.OGR.wkbGeometryType.wkbLineString Or ringType = -2147483646 Then

                                If dSample > 0 Then
                                    oldGeom.Segmentize(dSample)

                                End If
                                newGeom = ETR_DrapeGeometryFromFile(curRing, inRaster)

                                If Not newGeom Is Nothing Then
                                    Dim ringTest As Integer = newPoly.AddGeometry(newGeom)
                                End If


                            End If

                        Next
                        ' newPoly is always created above, so this test passes for every polygon
                        ' feature. The feature is written even when no ring could be draped and
                        ' newPoly is empty.
                        If Not newPoly Is Nothing Then
                            curFeat.SetGeometry(newPoly)
                            outLayer.hLayer.CreateFeature(curFeat)
                        End If
                        curFeat = inLayer.hLayer.GetNextFeature

                        lFCount = lFCount + 1
                    Loop
                Else

                    Call ETR_WriteLogEntry(ResourceStrings.GetString(10893), ResourceStrings.GetString(10993), False)
                    Return False
                End If
            End If

            ' Reaching here means every feature was read. Individual write or drape failures do
            ' not change the True result.
            Return True
        Catch ex As Exception
            Call ETR_WriteLogEntry(ex.Message & Utilities.logSubLine(), ResourceStrings.GetString(10993), False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Creates a density raster
    ''' </summary>
    Public Function ETR_DensityRaster(ByRef inLayer As clsLayer, _
                                       ByRef outRaster As clsRaster, _
                                       ByVal dRadius As Double, _
                                       ByVal dCoef As Double, _
                                       ByRef frmProg As frmRun) As Boolean
        ' Turns points, or polylines traced with the thick option always on, into a clsXYZ cell
        ' array of cell values. The array is passed with dRadius and dCoef to ETR_DensityCore,
        ' whose result is returned. Unlike ETR_FeaturesToRaster, the thick flag is fixed here
        ' rather than taken from the caller. A Nothing or empty cell array returns False without a
        ' log entry, and polygon or other layer types are logged as unsupported.
        Dim bResult As Boolean = False
        Try
            Dim theseCells() As clsXYZ = Nothing
            If inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPoint Or inLayer.geometryType = -2147483647 Then
                With inLayer
                    theseCells = GeometryRasterizer.ETR_PointsToCells(.hLayer, outRaster, inLayer.valueField, frmProg)
                End With
            ElseIf inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbLineString Or inLayer.geometryType = -2147483646 Then
                With inLayer
                    theseCells = GeometryRasterizer.ETR_PolylinesToCells(.hLayer, outRaster, inLayer.valueField, True, frmProg)
                End With

            Else

                Call ETR_WriteLogEntry(ResourceStrings.GetString(10893), ResourceStrings.GetString(11038), False)
                Return False
            End If

            If theseCells Is Nothing Then
                Return False
            ElseIf theseCells.Length = 0 Then
                Return False

            Else
                bResult = ETR_DensityCore(theseCells, outRaster, dRadius, dCoef, frmProg)
                Return bResult
            End If
        Catch ex As Exception
            Call ETR_WriteLogEntry(ex.Message & Utilities.logSubLine(), ResourceStrings.GetString(11038), False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Creates an IDW raster
    ''' </summary>
    Public Function ETR_IDW(ByRef inLayer As clsLayer, _
                             ByRef outRaster As clsRaster, _
                             ByVal dPower As Double, _
                             ByVal iNumPoints As Integer, _
                             ByVal dCutoff As Double, _
                             ByRef frmProg As frmRun) As Boolean

        ' Inverse distance weighting in two passes over the same cells. The first ETR_IDWCore pass
        ' writes, for each reached cell, the sum of value / distance^power into outRaster. The
        ' second writes the sum of 1 / distance^power into a temporary raster, and ETR_RasterDiv
        ' divides the first by the second. With power 2, a cell at distance 1 from value 10 and
        ' distance 2 from value 20 gets (10/1 + 20/4) / (1/1 + 1/4) = 15 / 1.25 = 12. Source cells
        ' hold z in the first pass and 1 in the second, so they keep their own value.
        Dim bResult As Boolean = False
        Try
            Dim theseCells() As clsXYZ = Nothing
            If inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPoint Or inLayer.geometryType = -2147483647 Then
                With inLayer
                    theseCells = GeometryRasterizer.ETR_PointsToCells(.hLayer, outRaster, inLayer.valueField, frmProg)
                End With
            ElseIf inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbLineString Or inLayer.geometryType = -2147483646 Then
                With inLayer
                    ' Polylines are traced without the thick option here, so only the cells on
                    ' each line become control points.
                    theseCells = GeometryRasterizer.ETR_PolylinesToCells(.hLayer, outRaster, inLayer.valueField, False, frmProg)
                End With
            Else

                Call ETR_WriteLogEntry(ResourceStrings.GetString(10893), ResourceStrings.GetString(11278), False)
                Return False
            End If

            If theseCells Is Nothing Then
                Return False
            ElseIf theseCells.Length = 0 Then
                Return False
            Else
                If Not frmProg Is Nothing Then

                    ' Each of the three stages resets the form to a 0-10 range. That matches the
                    ' 1-10 counter ETR_IDWCore cycles through while it spreads.
                    frmProg.initStep(ResourceStrings.GetString(11293), ResourceStrings.GetString(7417), 0, 10, 0)
                    frmProg.Show()
                    System.Windows.Forms.Application.DoEvents()

                End If

                ' Both passes receive the same cells, power, point limit and cutoff. ETR_IDWCore
                ' picks contributors in a fixed order, so the same points feed each cell's
                ' numerator and denominator, and the division depends on that.
                bResult = ETR_IDWCore(theseCells, outRaster, dPower, iNumPoints, False, dCutoff, frmProg)
                If bResult Then
                    ' Statistics are refreshed only after a successful first pass. A failure of
                    ' either step ends the function here with False.
                    bResult = outRaster.UpdateStatistics

                End If
                If Not bResult Then
                    Return False
                End If
                ' The denominator goes to a temporary raster in the temp folder, with outRaster as
                ' its template, a single Float32 band and Single.MinValue as nodata. Fractional
                ' weight sums are therefore stored without rounding to whole numbers.
                Dim tDir As String = Utilities.GetTempFolder()
                Dim sTempName As String = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), "")
                Dim sTempRast As String = tDir & ResourceStrings.GetString(4235) & sTempName
                Dim tempRaster As New clsRaster
                Dim tPType As OSGeo.GDAL.DataType = OSGeo.GDAL.DataType.GDT_Float32
                Dim tNData As Single = System.Single.MinValue
                bResult = tempRaster.createFromRaster(sTempRast, outRaster, 1, tNData, tPType)
                If Not bResult Then
                    Call ETR_WriteLogEntry(ResourceStrings.GetString(11316) & Utilities.logSubLine(), ResourceStrings.GetString(11278), False)
                    Return False
                End If

                If Not frmProg Is Nothing Then
                    frmProg.initStep(ResourceStrings.GetString(11363), ResourceStrings.GetString(7417), 0, 10, 0)
                    frmProg.Show()
                    System.Windows.Forms.Application.DoEvents()
                End If

                ' Second pass with bDistance True. Source cells hold 1, and each contribution adds
                ' 1 / distance^power instead of value / distance^power.
                bResult = ETR_IDWCore(theseCells, tempRaster, dPower, iNumPoints, True, dCutoff, frmProg)
                If Not bResult Then
                    ' On failure the temporary raster is closed before it is deleted, so the
                    ' dataset is released before its file is removed.
                    If Not tempRaster Is Nothing Then
                        tempRaster.CloseDataset()
                        Dim bDeleted As Boolean = tempRaster.deleteRaster

                    End If
                    Return False
                End If

                If Not frmProg Is Nothing Then

                    frmProg.initStep(ResourceStrings.GetString(11386), ResourceStrings.GetString(7417), 0, 10, 0)
                    frmProg.Show()
                    System.Windows.Forms.Application.DoEvents()
                End If


                bResult = tempRaster.UpdateStatistics
                ' The statistics result is overwritten straight away, and only the division
                ' decides whether the function goes on. Dividing the first pass by the second
                ' gives the weighted average of the contributing values.
                bResult = RasterTools2.ETR_RasterDiv(outRaster, tempRaster, ResourceStrings.GetString(11409), frmProg)
                If Not bResult Then
                    Return False
                End If

                ' After a successful division the temporary denominator raster is closed and then
                ' deleted.
                If Not tempRaster Is Nothing Then
                    Dim bClosed As Boolean = tempRaster.CloseDataset
                    Dim bDeleted As Boolean = tempRaster.deleteRaster
                End If

                Return bResult
            End If
        Catch ex As Exception
            Call ETR_WriteLogEntry(ex.Message & Utilities.logSubLine(), ResourceStrings.GetString(11278), False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Core code for making an IDW raster
    ''' </summary>
    Public Function ETR_IDWCore(ByVal cells() As clsXYZ, _
                                 ByRef outRaster As clsRaster, _
                                 ByVal dPower As Double, _
                                 ByVal iNumPoints As Integer, _
                                 ByVal bDistance As Boolean, _
                                 ByVal dCutOff As Double, _
                                 ByRef frmProg As frmRun) As Boolean
        ''Shorts should allow for up to 32,767 nearby control points

        Dim xSize As Integer = outRaster.sizeX
        ' Spreads each control cell outward over the whole grid in memory, one ring radius at a
        ' time, and writes the accumulated grid to outRaster with WriteFloatBlock. Each grid cell
        ' accepts at most iNumPoints contributions, taken ring by ring outward. Each contribution
        ' adds value / distance^power, or 1 / distance^power when bDistance is True. Distances are
        ' in cell units, and source cells are never changed by the spreading. ETR_IDW calls this
        ' once for the numerator and once for the denominator.
        Dim ySize As Integer = outRaster.sizeY
        Dim dCellXY As Double = outRaster.cellSize
        Dim sources(0) As Single
        Dim pointCount(0) As Short
        ' cellUsed has one slot per source. It holds the number of cells that source fed during
        ' the current ring, or -1 once the source is retired.
        Dim cellUsed(cells.Length - 1) As Short
        Dim cRadius As Integer
        ' maxDist caps how far ahead the distance table is built at first. incVal is how much
        ' further the table is extended each time the search reaches its end.
        Dim maxDist As Integer = 100
        Dim incVal As Integer = 50
        Dim currCell As Integer = 0
        Dim offX, offY As Integer
        Dim curX, curY As Integer
        Dim curVal As Single
        Dim totImp As Integer
        Dim currImpact As Integer
        Dim currCy As Integer
        Dim bResult As Boolean
        Dim numDist As Integer
        Dim i As Integer
        Dim j As Integer
        Dim distVal As Double
        Dim powDist As Double
        Dim nearbyCount As Integer
        Dim k As Integer

        Try
            ' cRadius is the search radius in cells. A cutoff of 0 means no cutoff and uses width
            ' plus height, which is never shorter than the grid diagonal. Otherwise the cutoff in
            ' map units is divided by the cell size, for example 250 / 10 = 25 cells, and capped
            ' at the same width-plus-height limit.
            If dCutOff = 0 Then
                cRadius = xSize + ySize
            Else
                cRadius = CInt(dCutOff / outRaster.cellSize)
                If cRadius > xSize + ySize Then
                    cRadius = xSize + ySize
                End If
            End If
            ' totImp is the distance the offset table currently covers. It starts at the smaller
            ' of cRadius and maxDist, so a 25-cell search builds a 25-cell table and a 400-cell
            ' search starts with 100.
            If cRadius > maxDist Then
                totImp = maxDist
            Else
                totImp = cRadius
            End If

            ' ETR_Distance supplies clsDist entries, each holding two offsets and their distance.
            ' The loop below reads them in list order through currDist, and the symmetry code
            ' expands each entry into its mirror images.
            Dim currRadiusDists As List(Of clsDist) = RasterUtilities.ETR_Distance(totImp)
            Dim currDist As Integer = 0
            Dim nearByCells As New List(Of clsDist)
            Dim currDistInfo As clsDist = currRadiusDists.Item(currDist)
            Dim cellsVisited As Integer = 0

            'populate our source array and mark all cells that are a source
            bResult = RasterUtilities.ETR_RedimSingle(sources, xSize, ySize)
            ' Both full-grid arrays must be allocated. If either resize fails, the function logs
            ' and returns before outRaster is touched.
            If bResult Then
                bResult = RasterUtilities.ETR_RedimShort(pointCount, xSize, ySize)
            End If


            If Not bResult Then
                Call ETR_WriteLogEntry(ResourceStrings.GetString(11073) & Utilities.logSubLine(), ResourceStrings.GetString(11416), False)
                Return False
            End If

            ' Every source is marked before any spreading starts, so no ring can write into a
            ' source cell. Cells are indexed row by row: x 3, y 2 on a 100-column grid gives 3 + 2
            ' * 100 = 203. Two sources in one cell leave the later value stored there, but both
            ' still spread.
            For i = 0 To cells.Length - 1
                curX = cells(i).x
                curY = cells(i).y
                curVal = cells(i).z
                currCell = curX + (curY * xSize)
                pointCount(currCell) = -1 'set non-IDW cells (source points) to -1.
                If bDistance Then
                    sources(currCell) = 1
                Else
                    sources(currCell) = curVal
                End If

                ' Every source starts active, with 0 contributions.
                cellUsed(i) = 0
            Next


            ' One pass of this loop per ring radius, from 1 cell out to cRadius, unless every
            ' source is retired first.
            For currImpact = 1 To cRadius

                ' The form only gets a counter cycling from 1 to 10, not a true percentage.
                ' currImpact 23 shows 23 Mod 10 + 1 = 4.
                currCy = currImpact Mod 10 + 1

                If Not frmProg Is Nothing Then

                    frmProg.updateProgress("", ResourceStrings.GetString(7417), currCy)

                End If

                'get the current distances we're searching
                ''cheat a little since distances are reflective

                Do While currDistInfo.distance <= currImpact

                    ' The enclosing loop consumes every table entry whose distance fits within the
                    ' current radius. currDistInfo is left on the first entry beyond it, which the
                    ' next ring starts from.
                    nearByCells.Clear()

                    ' Mirroring turns one table entry into every offset with the same distance. An
                    ' axis entry such as (3, 0) gives the four offsets (±3, 0) and (0, ±3). A
                    ' diagonal entry such as (2, 2) gives the four (±2, ±2). Any other entry, such
                    ' as (2, 1), gives eight: (±2, ±1) and (±1, ±2).
                    If (currDistInfo.FirstIndex = 0) Or (currDistInfo.SecondIndex = 0) Then
                        numDist = Math.Max(currDistInfo.FirstIndex, currDistInfo.SecondIndex)

                        nearByCells.Add(New clsDist(numDist, 0, currDistInfo.distance))
                        nearByCells.Add(New clsDist(-numDist, 0, currDistInfo.distance))
                        nearByCells.Add(New clsDist(0, numDist, currDistInfo.distance))
                        nearByCells.Add(New clsDist(0, -numDist, currDistInfo.distance))
                    ElseIf currDistInfo.FirstIndex = currDistInfo.SecondIndex Then

                        nearByCells.Add(New clsDist(currDistInfo.FirstIndex, currDistInfo.FirstIndex, currDistInfo.distance))
                        nearByCells.Add(New clsDist(-currDistInfo.FirstIndex, currDistInfo.FirstIndex, currDistInfo.distance))
                        nearByCells.Add(New clsDist(currDistInfo.FirstIndex, -currDistInfo.FirstIndex, currDistInfo.distance))
                        nearByCells.Add(New clsDist(-currDistInfo.FirstIndex, -currDistInfo.FirstIndex, currDistInfo.distance))
                    Else

                        nearByCells.Add(New clsDist(currDistInfo.FirstIndex, currDistInfo.SecondIndex, currDistInfo.distance))
                        nearByCells.Add(New clsDist(currDistInfo.FirstIndex, -currDistInfo.SecondIndex, currDistInfo.distance))
                        nearByCells.Add(New clsDist(-currDistInfo.FirstIndex, currDistInfo.SecondIndex, currDistInfo.distance))
                        nearByCells.Add(New clsDist(-currDistInfo.FirstIndex, -currDistInfo.SecondIndex, currDistInfo.distance))

                        nearByCells.Add(New clsDist(currDistInfo.SecondIndex, currDistInfo.FirstIndex, currDistInfo.distance))
                        nearByCells.Add(New clsDist(currDistInfo.SecondIndex, -currDistInfo.FirstIndex, currDistInfo.distance))
                        nearByCells.Add(New clsDist(-currDistInfo.SecondIndex, currDistInfo.FirstIndex, currDistInfo.distance))
                        nearByCells.Add(New clsDist(-currDistInfo.SecondIndex, -currDistInfo.FirstIndex, currDistInfo.distance))

                    End If

                    ' Each active source tries every mirrored offset of this entry. Retired
                    ' sources, marked -1, are skipped.
                    For j = 0 To cells.Length - 1
                        If cellUsed(j) >= 0 Then
                            curX = cells(j).x
                            curY = cells(j).y
                            curVal = cells(j).z
                            nearbyCount = 0
                            For k = 0 To nearByCells.Count - 1
                                offX = curX + nearByCells(k).FirstIndex
                                offY = curY + nearByCells(k).SecondIndex
                                distVal = nearByCells(k).distance
                                ' distance^power is the weight divisor. Distance 2 with power 2
                                ' gives 4, so that contribution is value / 4.
                                powDist = Math.Pow(distVal, dPower)
                                ' Offsets that fall off the grid are ignored, which is how sources
                                ' near an edge stop contributing in that direction.
                                If (offX >= 0 And offY >= 0) And offX < xSize And offY < ySize Then
                                    currCell = offX + (offY * xSize)
                                    ' A target cell accepts a contribution only while its count is
                                    ' below iNumPoints and it is not a source (-1). With
                                    ' iNumPoints 12, the first 12 sources to reach a cell, ring by
                                    ' ring outward, are summed and any farther ones are ignored.
                                    ' This selection is the same in both passes.
                                    If pointCount(currCell) < iNumPoints And pointCount(currCell) > -1 Then
                                        pointCount(currCell) = pointCount(currCell) + 1
                                        If bDistance Then
                                            sources(currCell) = sources(currCell) + CSng(1 / powDist)
                                        Else
                                            sources(currCell) = sources(currCell) + CSng(curVal / powDist)
                                        End If

                                        nearbyCount = nearbyCount + 1
                                    End If

                                End If

                            Next

                            ' The number of cells this source fed from the current entry is added
                            ' to its total for the ring.
                            cellUsed(j) = cellUsed(j) + CShort(nearbyCount)
                        End If
                    Next


                    ' When the next entry's distance reaches the covered distance totImp,
                    ' ETR_DistanceAdd extends the table by incVal and totImp grows to match. This
                    ' keeps entries in the list ahead of the search. If the extension fails, the
                    ' function logs and returns False.
                    currDist = currDist + 1
                    If currRadiusDists(currDist).distance >= totImp Then
                        bResult = RasterUtilities.ETR_DistanceAdd(currRadiusDists, totImp, incVal)
                        If Not bResult Then
                            Call ETR_WriteLogEntry(ResourceStrings.GetString(11073) & Utilities.logSubLine(), ResourceStrings.GetString(11416), False)
                            Return False
                        Else
                            totImp = totImp + incVal
                        End If
                    End If
                    currDistInfo = currRadiusDists(currDist)

                Loop

                'we're done if we've spread from every input cell
                For j = 0 To cells.Length - 1
                    ' After each ring, a source that fed at least one cell is reset to 0 for the
                    ' next ring. A source that fed none is retired to -1 and counted. One empty
                    ' ring is enough to retire a source, for example when every cell at that
                    ' distance is off the grid, already full or itself a source.
                    If cellUsed(j) > 0 Then
                        cellUsed(j) = 0
                    ElseIf cellUsed(j) = 0 Then
                        cellUsed(j) = -1
                        cellsVisited = cellsVisited + 1
                    End If

                Next

                ' The ring loop stops early once every source is retired. Otherwise it runs out to
                ' cRadius.
                If cellsVisited = cells.Length Then
                    Exit For
                End If

            Next

            ' The whole in-memory grid is written to outRaster in one call, and that result is the
            ' function's result. The arrays and the offset table are released afterwards.
            bResult = outRaster.WriteFloatBlock(sources)
            sources = Nothing
            pointCount = Nothing
            currRadiusDists.Clear()



            Return bResult

        Catch ex As Exception
            Call ETR_WriteLogEntry(ex.Message & Utilities.logSubLine(), ResourceStrings.GetString(11416), False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Creates a weighted voronoi diagram
    ''' </summary>
    Public Function ETR_WeightedVoronoi(ByRef inLayer As clsLayer, _
                                         ByRef outRaster As clsRaster, _
                                         ByVal sWeightField As String, _
                                         ByVal dCutoff As Double, _
                                         ByRef frmProg As frmRun) As Boolean
        ' Converts point features into clsXYZt cells that carry both the value field and a
        ' per-point weight from sWeightField. Every raster cell is then allocated to a point
        ' through ETR_WVoronoi, after which statistics are refreshed and outRaster's dataset is
        ' disposed. Only point layers are accepted, and other types are logged and return False.
        ' An empty or Nothing cell array returns False without a log entry.
        Dim bResult As Boolean = False
        Try
            Dim theseCells() As clsXYZt = Nothing
            If inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPoint Or inLayer.geometryType = -2147483647 Then
                With inLayer
                    theseCells = GeometryRasterizer.ETR_PointsToCellsW(.hLayer, outRaster, inLayer.valueField, sWeightField)
                End With
            Else

                Call ETR_WriteLogEntry(ResourceStrings.GetString(10893), ResourceStrings.GetString(11439), False)
                Return False
            End If

            If theseCells Is Nothing Then
                Return False
            ElseIf theseCells.Length = 0 Then
                Return False
            Else
                bResult = ETR_WVoronoi(theseCells, outRaster, dCutoff, frmProg)
                If bResult Then
                    bResult = outRaster.UpdateStatistics()
                    ' Disposal happens only after a successful allocation and statistics update.
                    ' After it, outRaster.dataset can no longer be used for reads or writes.
                    outRaster.dataset.Dispose()
                End If
                Return bResult
            End If
        Catch ex As Exception
            Call ETR_WriteLogEntry(ex.Message & Utilities.logSubLine(), ResourceStrings.GetString(11439), False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Core code for creating weighted voronoi diagrams
    ''' </summary>
    Public Function ETR_WVoronoi(ByRef cells() As clsXYZt, _
                                  ByRef allocRaster As clsRaster, _
                                  ByVal dRadius As Double, _
                                  ByRef frmProg As frmRun) As Boolean

        ' Weighted allocation: each raster cell receives the value of the source whose distance
        ' times weight is smallest. Owners are found by spreading all sources outward ring by
        ' ring, as ETR_IDWCore does. grid holds the best weighted distance so far (0 for
        ' unreached, -1 for a source cell), and allocGrid holds the value of the source that owns
        ' each cell. Only allocGrid is written to allocRaster. A larger weight makes a source's
        ' weighted distances grow faster, so it claims a smaller area.
        Dim bResult As Boolean = False
        Dim cursor As Integer = 0
        Dim incVal As Integer = 50
        Dim maxDist As Integer = 100
        Dim currCell As Integer
        Try
            If Not frmProg Is Nothing Then
                ' The form uses a 0-10 range for the same cycling counter as in ETR_IDWCore.
                frmProg.initStep(ResourceStrings.GetString(7417), "", 0, 10, 1)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If

            Dim srcColumns As Integer = allocRaster.sizeX
            Dim srcRows As Integer = allocRaster.sizeY
            Dim dCellXY As Double = allocRaster.cellSize
            Dim grid(0) As Single
            Dim allocGrid(0) As Single


            Dim offX, offY As Integer
            Dim curX, curY As Integer
            Dim curVal As Single
            Dim currImpact As Integer
            Dim cellVal As Single
            Dim origD As Double
            Dim radDist As Integer
            ' The search radius in cells follows ETR_IDWCore. A radius of 0 means width plus
            ' height; otherwise dRadius is divided by the cell size and capped at that sum, for
            ' example 300 / 30 = 10 cells.
            If dRadius = 0 Then
                radDist = srcColumns + srcRows
            Else
                radDist = CInt(dRadius / allocRaster.cellSize)
                If radDist > srcColumns + srcRows Then
                    radDist = srcColumns + srcRows
                End If
            End If
            Dim totImp As Integer
            ' The offset table first covers the smaller of radDist and maxDist cells and is
            ' extended by incVal when the search reaches its end.
            If radDist > maxDist Then
                totImp = maxDist
            Else
                totImp = radDist
            End If

            Dim currRadiusDists As List(Of clsDist) = RasterUtilities.ETR_Distance(totImp)
            Dim currDistInd As Integer = 0
            Dim cDists As New List(Of clsDist)

            Dim currDistInfo As clsDist = currRadiusDists(currDistInd)
            Dim noData As Single = CSng(allocRaster.bandList(0).noDataValue)
            bResult = RasterUtilities.ETR_RedimSingle(grid, srcColumns, srcRows)
            If bResult Then
                bResult = RasterUtilities.ETR_RedimSingle(allocGrid, srcColumns, srcRows)
            End If


            If Not bResult Then
                Call ETR_WriteLogEntry(ResourceStrings.GetString(11073) & Utilities.logSubLine(), ResourceStrings.GetString(11243), False)
                Return False
            End If

            Dim i As Integer
            Dim fillCount As Integer

            ' Zeroing grid is what makes 0 mean "not reached yet" in the fill test below.
            For i = 0 To grid.Length - 1
                grid(i) = 0
            Next

            For i = 0 To cells.Length - 1
                curX = cells(i).x
                curY = cells(i).y
                cellVal = cells(i).z
                currCell = curX + (curY * srcColumns)
                ' A source cell is marked -1 and takes its own value. Only sources with positive
                ' weight spread, so no weighted distance written later is below zero. The
                ' "smaller" test therefore never replaces -1, and sources keep their own values.
                ' Two points in one cell leave the later point's value.
                grid(currCell) = -1
                allocGrid(currCell) = cellVal
            Next


            Dim j As Integer
            Dim w As Integer
            For currImpact = 1 To radDist

                cursor = currImpact Mod 10 + 1

                If Not frmProg Is Nothing Then

                    frmProg.updateProgress("", ResourceStrings.GetString(7417), cursor)

                End If

                ' fillCount counts cells newly filled or improved during this ring, and it decides
                ' when the search stops.
                fillCount = 0

                'get the current distances we're searching
                'cheat a little since distances are reflective

                Do While currDistInfo.distance <= currImpact


                    ''currImpact goes from 1 outwards and is radius away.
                    ''we'll expand every cell that is an allocation source once.
                    ''we'll use the distance and source weight for each cell to figure out distance to each
                    ''cell.

                    cDists.Clear()
                    If (currDistInfo.FirstIndex = 0) Or (currDistInfo.SecondIndex = 0) Then
                        ''Change the maximum of the two values.
                        Dim maxOfTwo As Integer = Math.Max(currDistInfo.FirstIndex, currDistInfo.SecondIndex)
                        cDists.Add(New clsDist(maxOfTwo, 0, currDistInfo.distance))
                        cDists.Add(New clsDist(-maxOfTwo, 0, currDistInfo.distance))
                        cDists.Add(New clsDist(0, maxOfTwo, currDistInfo.distance))
                        cDists.Add(New clsDist(0, -maxOfTwo, currDistInfo.distance))

                    ElseIf currDistInfo.FirstIndex = currDistInfo.SecondIndex Then

                        cDists.Add(New clsDist(currDistInfo.FirstIndex, currDistInfo.FirstIndex, currDistInfo.distance))
                        cDists.Add(New clsDist(-currDistInfo.FirstIndex, currDistInfo.FirstIndex, currDistInfo.distance))
                        cDists.Add(New clsDist(currDistInfo.FirstIndex, -currDistInfo.FirstIndex, currDistInfo.distance))
                        cDists.Add(New clsDist(-currDistInfo.FirstIndex, -currDistInfo.FirstIndex, currDistInfo.distance))

                    Else

                        cDists.Add(New clsDist(currDistInfo.FirstIndex, currDistInfo.SecondIndex, currDistInfo.distance))
                        cDists.Add(New clsDist(currDistInfo.FirstIndex, -currDistInfo.SecondIndex, currDistInfo.distance))
                        cDists.Add(New clsDist(-currDistInfo.FirstIndex, currDistInfo.SecondIndex, currDistInfo.distance))
                        cDists.Add(New clsDist(-currDistInfo.FirstIndex, -currDistInfo.SecondIndex, currDistInfo.distance))
                        cDists.Add(New clsDist(currDistInfo.SecondIndex, currDistInfo.FirstIndex, currDistInfo.distance))
                        cDists.Add(New clsDist(currDistInfo.SecondIndex, -currDistInfo.FirstIndex, currDistInfo.distance))
                        cDists.Add(New clsDist(-currDistInfo.SecondIndex, currDistInfo.FirstIndex, currDistInfo.distance))
                        cDists.Add(New clsDist(-currDistInfo.SecondIndex, -currDistInfo.FirstIndex, currDistInfo.distance))

                    End If

                    For j = 0 To cells.Length - 1


                        curX = cells(j).x
                        curY = cells(j).y
                        cellVal = cells(j).z

                        ' Only sources with a weight above 0 that is not Single.MaxValue spread.
                        ' Any other source only holds its own cell.
                        If cells(j).t > 0 And Not (cells(j).t = System.Single.MaxValue) Then

                            curVal = cells(j).t  'the weighted value of each source cell
                            For w = 0 To cDists.Count - 1

                                offX = curX + cDists(w).FirstIndex
                                offY = curY + cDists(w).SecondIndex
                                ' origD is the weighted distance from this source: the ring
                                ' distance multiplied by the source's weight.
                                origD = cDists(w).distance * curVal  ''remember the distance from input cell to output cell

                                If (offX >= 0 And offY >= 0) And offX < srcColumns And offY < srcRows Then

                                    currCell = offX + (offY * srcColumns)

                                    ' A cell takes the first source to reach it and is later
                                    ' handed to any source with a smaller weighted distance. For
                                    ' example, source A with weight 1 reaches a cell at distance 3
                                    ' (weighted 3), and source B with weight 2 reaches it at
                                    ' distance 2 (weighted 4), so the cell stays with A. Equal
                                    ' weighted distances keep the earlier owner because the test
                                    ' is strictly smaller.
                                    If grid(currCell) = 0 Then

                                        grid(currCell) = CSng(origD) 'set the value if it is not filled.
                                        allocGrid(currCell) = cellVal

                                        fillCount = fillCount + 1

                                    ElseIf origD < grid(currCell) Then
                                        ''replace if the value is smaller
                                        grid(currCell) = CSng(origD)
                                        allocGrid(currCell) = cellVal
                                        fillCount = fillCount + 1

                                    End If

                                End If

                            Next
                        End If

                    Next

                    ' Same table extension as in ETR_IDWCore. Once the next entry reaches totImp,
                    ' ETR_DistanceAdd adds incVal more cells of offsets.
                    currDistInd = currDistInd + 1

                    If currRadiusDists(currDistInd).distance >= totImp Then
                        bResult = RasterUtilities.ETR_DistanceAdd(currRadiusDists, totImp, incVal)

                        If Not bResult Then
                            Call ETR_WriteLogEntry(ResourceStrings.GetString(11073) & Utilities.logSubLine(), ResourceStrings.GetString(11416), False)
                            Return False
                        Else
                            totImp = totImp + incVal
                        End If
                    End If
                    currDistInfo = currRadiusDists(currDistInd)

                Loop


                'we keep repeating until no new cells are set

                If fillCount = 0 Then
                    ' A ring with no new fill and no improvement ends the search before radDist.
                    ' For example, when no source has a usable weight, the first ring fills
                    ' nothing and the loop stops.
                    Exit For
                End If

            Next

            ' Only the allocation grid is written, and the weighted distances in grid are
            ' discarded. The function returns True after the write.
            bResult = allocRaster.WriteFloatBlock(allocGrid)


            Return True

        Catch ex As Exception
            Call ETR_WriteLogEntry(ex.Message & Utilities.logSubLine(), ResourceStrings.GetString(11478), False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Erases raster from feature polygons
    ''' </summary>
    Public Function ETR_EraseRasterPg(ByRef inLayer As clsLayer, _
                                       ByRef inRaster As clsRaster, _
                                       ByRef outRaster As clsRaster, _
                                       ByRef frmProg As frmRun) As Boolean
        ' Masks one raster by polygons. The polygons are burned into a temporary mask raster
        ' shaped like outRaster. Then, band by band and in blocks of rows, each output cell takes
        ' the input value where the mask is nonzero and the output band's nodata where it is zero.
        ' Input values come from the window of inRaster that lines up with outRaster, so both
        ' rasters are expected to share cell size and grid alignment. Only polygon layers are
        ' accepted, and an empty polygon list or any other type is logged and returns False.
        Dim iMax As Integer
        Dim currVal(0) As Single
        Dim theRet As Boolean
        Dim previous As Integer = 0
        Dim prog As Integer = 1
        Dim crap As Integer
        Dim zeroGrid(0) As Single
        Dim sourceVals() As Single
        Dim currBand As Integer

        Dim nYBlocks As Integer
        Dim yBlockNum As Integer
        Dim lStep As Long
        Dim i As Integer

        Try
            Dim sMaskName As String = Utilities.GetTempFolder
            Dim sTempName As String = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), "")
            Dim sRasterName As String = sMaskName & ResourceStrings.GetString(4235) & sTempName
            Dim tempRas As New clsRaster
            ' The mask raster is created in the temp folder with outRaster as its template.
            ' RasterizePolygons then burns the polygons into it, with its second argument True.
            theRet = tempRas.createFromRasterMask(sRasterName, outRaster)

            If inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPolygon Or inLayer.geometryType = -2147483645 Then
                Dim thePolys As List(Of clsPolyRange)
                With inLayer
                    ' No value field is named here, because the mask test below only distinguishes
                    ' zero from nonzero.
                    thePolys = GeometryRasterizer.ETR_PolygonsToRanges(.hLayer, outRaster, "", frmProg)
                End With
                If thePolys.Count <> 0 Then

                    theRet = tempRas.RasterizePolygons(thePolys, True, frmProg)
                Else

                    Call ETR_WriteLogEntry(ResourceStrings.GetString(11597), ResourceStrings.GetString(11648), False)
                    Return False
                End If

            Else

                Call ETR_WriteLogEntry(ResourceStrings.GetString(11681), ResourceStrings.GetString(11648), False)
                Return False
            End If
            ' The progress step and range are fetched once and reused for every band.
            Call Utilities.GetProgressStep(100, iMax, prog)

            If theRet Then
                Dim columnsX As Integer = outRaster.sizeX
                Dim rowsY As Integer = outRaster.sizeY
                Dim dCellXY As Double = outRaster.cellSize
                'find max blocks based on width passed in
                Dim maxBlocks As Integer = BufferLimit \ columnsX
                'find number of Y blocks
                nYBlocks = rowsY \ maxBlocks
                ' xOff and yOff locate outRaster's top-left cell inside inRaster, using
                ' outRaster's cell size for both. With xMin values 1050 and 1000, yMax values 4980
                ' and 5000 and cell size 10, xOff = 5 and yOff = 2. Floor rounds a partial cell
                ' towards the lower index.
                Dim xOff As Integer = CInt(Math.Floor((outRaster.xMin - inRaster.xMin) / dCellXY))
                Dim yOff As Integer = CInt(Math.Floor((inRaster.yMax - outRaster.yMax) / dCellXY))
                Dim noData As Single = 0
                Dim newNoData As Single = 0
                Dim bMatch As Boolean
                Dim inNodata As Double
                Dim outNodata As Double

                For currBand = 0 To inRaster.numBands - 1

                    previous = 0
                    If Not frmProg Is Nothing Then
                        Call frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, iMax, prog)
                    End If
                    inNodata = inRaster.bandList(currBand).noDataValue
                    outNodata = outRaster.bandList(currBand).noDataValue
                    ' ETR_CompareNoData supplies noData and newNoData for this band and reports in
                    ' bMatch whether input nodata needs translating. When it does, input cells
                    ' equal to noData are written as newNoData.
                    bMatch = RasterUtilities.ETR_CompareNoData(inRaster, outRaster, currBand, noData, newNoData)
                    lStep = 0
                    ' The block loop runs from 0 to nYBlocks inclusive so the final partial block
                    ' is read. For example, 250 rows at 100 rows per block gives nYBlocks 2 and
                    ' blocks starting at rows 0, 100 and 200, the last with 50 rows. When rows
                    ' divide evenly, say 200, the third block starts at row 200 and asks for 0
                    ' rows.
                    For yBlockNum = 0 To nYBlocks
                        If Not frmProg Is Nothing Then
                            If nYBlocks <> 0 Then
                                ' This is the percentage of blocks done, shown as a fixed 50 when
                                ' there is no whole block (nYBlocks 0). Updates are throttled as
                                ' elsewhere, with previous snapped down to a multiple of prog.
                                crap = CInt(lStep * 100 \ nYBlocks)
                            Else
                                crap = 50
                            End If
                            If crap - previous >= prog Then
                                previous = crap \ prog * prog
                                Call frmProg.updateProgress("", previous.ToString & ResourceStrings.GetString(7394), previous)
                            End If
                        End If


                        Dim nYStartRow As Integer = yBlockNum * maxBlocks
                        ' nThisYOff moves the block's start row into inRaster's rows by yOff.
                        ' Output and mask are read at the block's own row.
                        Dim nThisYOff As Integer = yOff + nYStartRow

                        Dim nYRowsToRead As Integer = maxBlocks
                        If (nYStartRow + nYRowsToRead) > rowsY Then
                            nYRowsToRead = rowsY - nYStartRow
                        End If

                        ReDim currVal(columnsX * nYRowsToRead)
                        ReDim sourceVals(columnsX * nYRowsToRead)
                        ReDim zeroGrid(columnsX * nYRowsToRead)

                        theRet = inRaster.readBlock(xOff, nThisYOff, columnsX, nYRowsToRead, currBand, currVal)

                        theRet = outRaster.readBlock(0, nYStartRow, columnsX, nYRowsToRead, currBand, sourceVals)

                        theRet = tempRas.readBlock(0, nYStartRow, columnsX, nYRowsToRead, zeroGrid)

                        ' For each cell, a nonzero mask keeps the input value, translated to
                        ' newNoData when bMatch is set and the value equals the input nodata. A
                        ' zero mask writes the output band's nodata. With an output nodata of
                        ' -9999, a cell whose mask value is 0 becomes -9999.
                        For i = 0 To currVal.Length - 1
                            If bMatch Then
                                If zeroGrid(i) <> 0 Then
                                    If currVal(i) = noData Then
                                        sourceVals(i) = newNoData
                                    Else
                                        sourceVals(i) = currVal(i)
                                    End If
                                Else
                                    sourceVals(i) = CSng(outNodata)
                                End If
                            Else
                                If zeroGrid(i) <> 0 Then
                                    sourceVals(i) = currVal(i)
                                Else
                                    sourceVals(i) = CSng(outNodata)
                                End If
                            End If

                        Next
                        ' The block is written back at its own rows of outRaster and the current
                        ' band, replacing what was there.
                        theRet = outRaster.writeBlock(0, nYStartRow, columnsX, nYRowsToRead, currBand, sourceVals)
                        lStep = lStep + 1

                    Next
                Next

            End If

            ' True is returned whenever no exception occurred. When the polygon burn reported
            ' failure, the block loop is skipped and outRaster is left as it was.
            Return True
        Catch ex As Exception
            Call ETR_WriteLogEntry(ex.Message & Utilities.logSubLine(), ResourceStrings.GetString(11722), False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Clips raster from feature polygons
    ''' </summary>
    Public Function ETR_ClipRasterPg(ByRef inLayer As clsLayer, _
                                      ByRef inRaster As clsRaster, _
                                      ByRef outRaster As clsRaster, _
                                      ByRef frmProg As frmRun) As Boolean
        ' Uses the same block-wise masking as ETR_EraseRasterPg but with the mask test reversed:
        ' output cells whose mask value is 0 take the input value, and nonzero cells take the
        ' output band's nodata. The progress form is also shown and repainted for each band. The
        ' mask raster's statistics are saved at the end.
        Dim iMax As Integer
        Dim currVal(0) As Single
        Dim theRet As Boolean
        Dim previous As Integer = 0
        Dim prog As Integer = 1
        Dim crap As Integer
        Dim zeroGrid(0) As Single
        Dim sourceVals() As Single
        Dim currBand As Integer
        Dim nYBlocks As Integer
        Dim yBlockNum As Integer
        Dim lStep As Long
        Dim i As Integer
        Try
            Dim sMaskName As String = Utilities.GetTempFolder
            Dim sTempName As String = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), "")
            Dim sRasterName As String = sMaskName & ResourceStrings.GetString(4235) & sTempName
            Dim tempRas As New clsRaster
            theRet = tempRas.createFromRasterMask(sRasterName, outRaster)
            If inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbPolygon Or inLayer.geometryType = -2147483645 Then
                Dim thePolys As List(Of clsPolyRange)
                With inLayer
                    thePolys = GeometryRasterizer.ETR_PolygonsToRanges(.hLayer, outRaster, "", frmProg)
                End With
                If thePolys.Count > 0 Then
                    theRet = tempRas.RasterizePolygons(thePolys, True, frmProg)
                Else

                    Call ETR_WriteLogEntry(ResourceStrings.GetString(11597), ResourceStrings.GetString(11648), False)
                    Return False

                End If

            Else

                Call ETR_WriteLogEntry(ResourceStrings.GetString(11681), ResourceStrings.GetString(11648), False)
                Return False

            End If

            Call Utilities.GetProgressStep(100, iMax, prog)
            If theRet Then
                Dim columnsX As Integer = outRaster.sizeX
                Dim rowsY As Integer = outRaster.sizeY
                Dim dCellXY As Double = outRaster.cellSize
                'find max blocks based on width passed in
                Dim maxBlocks As Integer = BufferLimit \ columnsX
                'find number of Y blocks
                nYBlocks = rowsY \ maxBlocks
                Dim xOff As Integer = CInt(Math.Floor((outRaster.xMin - inRaster.xMin) / dCellXY))
                Dim yOff As Integer = CInt(Math.Floor((inRaster.yMax - outRaster.yMax) / dCellXY))
                Dim noData As Single = 0
                Dim newNoData As Single = 0
                Dim bMatch As Boolean
                Dim inNodata As Double
                Dim outNodata As Double
                For currBand = 0 To inRaster.numBands - 1

                    ' Here previous is reset only when a form exists. The form is shown and
                    ' repainted at the start of each band.
                    If Not frmProg Is Nothing Then
                        previous = 0
                        Call frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, iMax, prog)
                        frmProg.Show()
                        System.Windows.Forms.Application.DoEvents()
                    End If

                    inNodata = inRaster.bandList(currBand).noDataValue
                    outNodata = outRaster.bandList(currBand).noDataValue
                    bMatch = RasterUtilities.ETR_CompareNoData(inRaster, outRaster, currBand, noData, newNoData)
                    lStep = 0
                    For yBlockNum = 0 To nYBlocks

                        If Not frmProg Is Nothing Then
                            'get progress and check for cancel

                            If nYBlocks <> 0 Then
                                crap = CInt(lStep * 100 \ nYBlocks)
                            Else
                                crap = 50
                            End If
                            If crap - previous >= prog Then
                                previous = crap \ prog * prog
                                Call frmProg.updateProgress("", previous.ToString & ResourceStrings.GetString(7394), previous)
                            End If

                        End If

                        Dim nYStartRow As Integer = yBlockNum * maxBlocks
                        Dim nThisYOff As Integer = yOff + nYStartRow

                        Dim nYRowsToRead As Integer = maxBlocks
                        If (nYStartRow + nYRowsToRead) > rowsY Then
                            nYRowsToRead = rowsY - nYStartRow
                        End If

                        ReDim currVal(columnsX * nYRowsToRead)
                        ReDim sourceVals(columnsX * nYRowsToRead)
                        ReDim zeroGrid(columnsX * nYRowsToRead)

                        theRet = inRaster.readBlock(xOff, nThisYOff, columnsX, nYRowsToRead, currBand, currVal)

                        theRet = outRaster.readBlock(0, nYStartRow, columnsX, nYRowsToRead, currBand, sourceVals)

                        theRet = tempRas.readBlock(0, nYStartRow, columnsX, nYRowsToRead, zeroGrid)

                        For i = 0 To currVal.Length - 1
                            If bMatch Then
                                ' The test is reversed relative to the erase routine: a zero mask
                                ' value keeps the input, and any other value writes nodata.
                                If zeroGrid(i) = 0 Then
                                    If currVal(i) = noData Then
                                        sourceVals(i) = newNoData
                                    Else
                                        sourceVals(i) = currVal(i)
                                    End If
                                Else
                                    sourceVals(i) = CSng(outNodata)
                                End If
                            Else
                                If zeroGrid(i) = 0 Then
                                    sourceVals(i) = currVal(i)
                                Else
                                    sourceVals(i) = CSng(outNodata)
                                End If
                            End If

                        Next
                        theRet = outRaster.writeBlock(0, nYStartRow, columnsX, nYRowsToRead, currBand, sourceVals)
                        lStep = lStep + 1
                    Next

                Next
            End If

            ' SaveStatistics runs on the mask raster after the band loop, whether or not the loop
            ' ran.
            theRet = tempRas.SaveStatistics

            Return True
        Catch ex As Exception
            Call ETR_WriteLogEntry(ex.Message & Utilities.logSubLine(), ResourceStrings.GetString(11648), False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Clips one raster to the extent of another
    ''' </summary>
    Public Function ETR_ClipRaster(ByRef inRaster As clsRaster, _
                                    ByRef outRaster As clsRaster, _
                                    ByRef frmProg As frmRun) As Boolean
        ' Copies from inRaster the window that lines up with outRaster's extent, band by band and
        ' in blocks of at most BufferLimit \ width rows, with no value translation. Offsets and
        ' block counts are computed as in the polygon masking routines, using outRaster's cell
        ' size for both rasters. The returned value is the last read or write result.
        Dim zOutput() As Single = New Single() {0}
        Dim bResult As Boolean
        Dim iMax As Integer
        Dim iProg As Integer
        Dim iPrev As Integer = 0
        Dim iLine As Integer = 1
        Dim nYBlocks As Integer
        Dim yBlockNum As Integer

        Try
            If Not frmProg Is Nothing Then
                Call Utilities.GetProgressStep(100, iMax, iLine)
                frmProg.initStep(ResourceStrings.GetString(7417), ResourceStrings.GetString(7182), 0, iMax, iLine)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If

            Dim iWidth As Integer = outRaster.sizeX
            Dim iHeight As Integer = outRaster.sizeY
            Dim dCellXY As Double = outRaster.cellSize
            Dim maxBlocks As Integer = BufferLimit \ iWidth
            nYBlocks = iHeight \ maxBlocks

            Dim xOffset As Integer = CInt(Math.Floor((outRaster.xMin - inRaster.xMin) / dCellXY))
            Dim yOffset As Integer = CInt(Math.Floor((inRaster.yMax - outRaster.yMax) / dCellXY))


            For j As Integer = 0 To inRaster.numBands - 1
                Dim inBand As clsBand = inRaster.bandList(j)
                Dim outBand As OSGeo.GDAL.Band = outRaster.bandList(j).Band
                Dim lStep As Long = 0
                For yBlockNum = 0 To nYBlocks

                    If Not frmProg Is Nothing Then
                        'get progress and check for cancel
                        If nYBlocks <> 0 Then
                            iProg = CInt(lStep * 100 \ nYBlocks)
                        Else
                            iProg = 50
                        End If
                        If iProg - iPrev >= iLine Then
                            iPrev = iProg \ iLine * iLine
                            Call frmProg.updateProgress("", iPrev.ToString & ResourceStrings.GetString(7394), iPrev)
                        End If

                    End If

                    Dim nYStartRow As Integer = yBlockNum * maxBlocks
                    Dim nThisYOff As Integer = yOffset + nYStartRow

                    Dim nYRowsToRead As Integer = maxBlocks
                    If (nYStartRow + nYRowsToRead) > iHeight Then
                        nYRowsToRead = iHeight - nYStartRow
                    End If

                    ReDim zOutput(iWidth * nYRowsToRead)

                    bResult = inRaster.readBlock(xOffset, nThisYOff, iWidth, nYRowsToRead, j, zOutput)

                    ' A failed read or write leaves only the block loop of the current band. The
                    ' band loop still continues, and a later band's results overwrite bResult, so
                    ' the return value reflects the last band processed.
                    If Not bResult Then
                        Exit For
                    End If

                    bResult = outRaster.writeBlock(0, nYStartRow, iWidth, nYRowsToRead, j, zOutput)

                    If Not bResult Then
                        Exit For
                    End If

                    lStep = lStep + 1

                Next

            Next


            Return bResult

        Catch ex As Exception
            Call ETR_WriteLogEntry(ex.Message & Utilities.logSubLine(), ResourceStrings.GetString(11757), False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Creates a raster from a vector layer of contour lines
    ''' </summary>
    Public Function ETR_ContoursToRaster(ByRef inLayer As clsLayer, _
                                          ByRef outRaster As clsRaster, _
                                          ByVal bThick As Boolean, _
                                          ByRef frmProg As frmRun) As Boolean
        'takes a layer of contours and creates a contour output raster
        ' outRaster should be floats
        Dim tempCells(0) As clsXYZ

        ' Turns contour lines into a continuous surface in outRaster through eleven stages, each
        ' announced on the form with initOne as step 1 to 11. The contour lines are burned into
        ' outRaster, and distances and allocations are computed from those cells. Cells from
        ' ETR_IMC then seed cost, contour math, slope and hole passes. A final smoothing with
        ' parameter 5 writes the result back into outRaster. Each intermediate raster is a
        ' temporary file made with outRaster or con2Raster as template, and the Finally block
        ' closes and deletes them on every exit path.
        Dim bResult As Boolean
        Dim tempDistance As clsRaster = Nothing
        Dim tempAlloc As clsRaster = Nothing
        Dim directionRast As clsRaster = Nothing
        Dim con1Raster As clsRaster = Nothing
        Dim dist1Raster As clsRaster = Nothing
        Dim con2Raster As clsRaster = Nothing
        Dim slopeRaster As clsRaster = Nothing
        Dim con3Raster As clsRaster = Nothing
        Dim con4Raster As clsRaster = Nothing
        Dim holeDirRaster As clsRaster = Nothing
        Dim con5Raster As clsRaster = Nothing
        Try

            If Not frmProg Is Nothing Then
                frmProg.initOne(ResourceStrings.GetString(11786), ResourceStrings.GetString(7417), 0, 11, 1, 1)
            End If

            If inLayer.geometryType = OSGeo.OGR.wkbGeometryType.wkbLineString Or inLayer.geometryType = -2147483646 Then
                With inLayer
                    ' Lines are traced with the thick option always on. The resulting cells are
                    ' used twice: first burned into outRaster, then as sources for the Euclidean
                    ' allocation.
                    tempCells = GeometryRasterizer.ETR_PolylinesToCells(.hLayer, outRaster, inLayer.valueField, True, frmProg)
                End With
                If tempCells Is Nothing Then
                    Call ETR_WriteLogEntry(ResourceStrings.GetString(10437), ResourceStrings.GetString(11811), False)
                    Return False
                ElseIf tempCells.Length = 0 Then
                    Call ETR_WriteLogEntry(ResourceStrings.GetString(10437), ResourceStrings.GetString(11811), False)
                    Return False
                Else
                    ' outRaster first holds the burned contour values. Later stages read it, and
                    ' the final smoothing overwrites it.
                    bResult = outRaster.RasterizePoints(tempCells, False, False, frmProg)
                    bResult = outRaster.UpdateStatistics
                End If

            Else
                Call ETR_WriteLogEntry(ResourceStrings.GetString(10893), ResourceStrings.GetString(11811), False)
                Return False
            End If


            ' ETR_CheckContours works on the freshly burned outRaster, and its result does not
            ' stop the pipeline.
            bResult = RasterAlgorithms.ETR_CheckContours(outRaster, frmProg)

            If Not frmProg Is Nothing Then
                frmProg.initOne(ResourceStrings.GetString(11852), ResourceStrings.GetString(7417), 0, 11, 1, 2)
            End If

            Dim tDir As String = Utilities.GetTempFolder
            Dim sTempName As String = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), "")
            Dim sTempRast As String = tDir & ResourceStrings.GetString(4235) & sTempName
            Dim tType As OSGeo.GDAL.DataType = OSGeo.GDAL.DataType.GDT_Float32
            Dim tNData As Single = System.Single.MinValue
            ' Two Float32 temporaries with Single.MinValue nodata receive the distance and
            ' allocation that ETR_EuclideanAllocation computes from the contour cells.
            tempDistance = New clsRaster
            bResult = tempDistance.createFromRaster(sTempRast, outRaster, 1, tNData, tType)

            sTempName = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), "")
            sTempRast = tDir & ResourceStrings.GetString(4235) & sTempName
            tType = OSGeo.GDAL.DataType.GDT_Float32
            tNData = System.Single.MinValue
            tempAlloc = New clsRaster
            bResult = tempAlloc.createFromRaster(sTempRast, outRaster, 1, tNData, tType)
            bResult = DistanceTools.ETR_EuclideanAllocation(tempCells, tempDistance, tempAlloc, frmProg)

            If frmProg IsNot Nothing Then
                frmProg.initOne(ResourceStrings.GetString(11877), ResourceStrings.GetString(7417), 0, 11, 1, 3)
            End If
            bResult = tempDistance.UpdateStatistics
            bResult = tempAlloc.UpdateStatistics

            ' Edge correction reads the distance and allocation rasters together with outRaster.
            ' Its result, like the allocation's, does not stop the pipeline.
            bResult = RasterAlgorithms.ETR_EdgeCorrection(tempDistance, tempAlloc, outRaster)

            sTempName = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), "")
            sTempRast = tDir & ResourceStrings.GetString(4235) & sTempName
            tType = OSGeo.GDAL.DataType.GDT_Int16
            tNData = System.Int16.MinValue
            ' The direction raster is Int16 with Int16.MinValue as nodata. ReplaceMatchingCells is
            ' then given outRaster and 0.
            directionRast = New clsRaster
            bResult = directionRast.createFromRaster(sTempRast, outRaster, 1, tNData, tType)

            bResult = directionRast.ReplaceMatchingCells(outRaster, 0)

            ' ETR_IMC builds a new cell list from the allocation and direction rasters, replacing
            ' the contour cells. A Nothing or empty list ends the function with False, after the
            ' Finally cleanup.
            tempCells = GeometryRasterizer.ETR_IMC(tempAlloc, directionRast, frmProg)

            If tempCells Is Nothing Then
                Return False
            End If

            If tempCells.Length = 0 Then
                Return False
            End If


            If Not frmProg Is Nothing Then
                frmProg.initOne(ResourceStrings.GetString(11902), ResourceStrings.GetString(7417), 0, 11, 1, 4)
            End If

            sTempName = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), "")
            sTempRast = tDir & ResourceStrings.GetString(4235) & sTempName
            tType = OSGeo.GDAL.DataType.GDT_Float32
            tNData = System.Single.MinValue
            con1Raster = New clsRaster

            bResult = con1Raster.createFromRaster(sTempRast, outRaster, 1, tNData, tType)

            sTempName = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), "")
            sTempRast = tDir & ResourceStrings.GetString(4235) & sTempName
            tType = OSGeo.GDAL.DataType.GDT_Float32
            tNData = System.Single.MinValue
            dist1Raster = New clsRaster

            bResult = dist1Raster.createFromRaster(sTempRast, outRaster, 1, tNData, tType)

            ' The same cells are burned twice: into con1Raster with the third argument True, and
            ' into dist1Raster with it False. One cell list thus produces two rasters.
            bResult = con1Raster.RasterizePoints(tempCells, False, True, frmProg)

            bResult = dist1Raster.RasterizePoints(tempCells, False, False, frmProg)

            If frmProg IsNot Nothing Then
                frmProg.initOne(ResourceStrings.GetString(11927), ResourceStrings.GetString(7417), 0, 11, 1, 5)
            End If

            ' Shrinks tempCells to one element so the large cell list can be released before the
            ' cost stage.
            ReDim tempCells(0)

            ' From this point, the cost, nodata-fix, slope, hole and smoothing stages each return
            ' False as soon as their step fails. The earlier steps do not stop the pipeline.
            bResult = RasterAlgorithms.ETR_CostDASource(con1Raster, dist1Raster, directionRast, frmProg)

            If Not bResult Then
                Return False

            End If

            sTempName = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), "")
            sTempRast = tDir & ResourceStrings.GetString(4235) & sTempName

            If frmProg IsNot Nothing Then
                frmProg.initOne(ResourceStrings.GetString(11952), ResourceStrings.GetString(7417), 0, 11, 1, 6)
            End If


            ' ETR_ContourMath returns a new raster at sTempRast, built from the burned contours,
            ' the allocation, the distance and the two cost rasters. con2Raster is cleaned up by
            ' this function's Finally block like the rasters it created itself.
            con2Raster = RasterAlgorithms.ETR_ContourMath(outRaster, tempAlloc, tempDistance, dist1Raster, con1Raster, sTempRast, frmProg)

            bResult = RasterAlgorithms.ETR_FixSmallNodata(con2Raster, frmProg)
            If Not bResult Then
                Return False
            End If

            If frmProg IsNot Nothing Then
                frmProg.initOne(ResourceStrings.GetString(11977), ResourceStrings.GetString(7417), 0, 11, 1, 7)
            End If

            Dim sTempName2 As String = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), "")
            Dim sTempRast2 As String = tDir & ResourceStrings.GetString(4235) & sTempName2
            Dim tType2 As OSGeo.GDAL.DataType = OSGeo.GDAL.DataType.GDT_Float32
            Dim tNData2 As Single = System.Single.MinValue
            slopeRaster = New clsRaster
            ' The slope raster uses con2Raster as its template rather than outRaster.
            bResult = slopeRaster.createFromRaster(sTempRast2, con2Raster, 1, tNData2, tType2)

            bResult = RasterTools2.ETR_Slope(con2Raster, slopeRaster, False, frmProg)

            If Not bResult Then
                Return False

            End If

            If frmProg IsNot Nothing Then
                frmProg.initOne(ResourceStrings.GetString(12002), ResourceStrings.GetString(7417), 0, 11, 1, 8)
            End If

            Dim con3Ras As String = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), "")
            Dim con3Rast As String = tDir & ResourceStrings.GetString(4235) & con3Ras
            Dim con3Type As OSGeo.GDAL.DataType = OSGeo.GDAL.DataType.GDT_Float32
            Dim con3Val As Single = System.Single.MinValue
            con3Raster = New clsRaster
            bResult = con3Raster.createFromRaster(con3Rast, outRaster, 1, con3Val, con3Type)

            sTempName = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), "")
            sTempRast = tDir & ResourceStrings.GetString(4235) & sTempName
            tType = OSGeo.GDAL.DataType.GDT_Float32
            tNData = System.Single.MinValue
            con4Raster = New clsRaster
            bResult = con4Raster.createFromRaster(sTempRast, outRaster, 1, tNData, tType)

            sTempName = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), "")
            sTempRast = tDir & ResourceStrings.GetString(4235) & sTempName
            tType = OSGeo.GDAL.DataType.GDT_Int16
            tNData = System.Int16.MinValue
            holeDirRaster = New clsRaster
            bResult = holeDirRaster.createFromRaster(sTempRast, outRaster, 1, tNData, tType)

            ' ETR_CreateHoleRasters fills three temporaries together from con2Raster and
            ' slopeRaster: two Float32 rasters and an Int16 direction raster.
            bResult = RasterAlgorithms.ETR_CreateHoleRasters(con2Raster, slopeRaster, con3Raster, con4Raster, holeDirRaster, frmProg)
            If Not bResult Then
                Return False
            End If

            If frmProg IsNot Nothing Then
                frmProg.initOne(ResourceStrings.GetString(12027), ResourceStrings.GetString(7417), 0, 11, 1, 9)
            End If

            bResult = RasterAlgorithms.ETR_CostDSource(con3Raster, con4Raster, holeDirRaster, frmProg)

            If Not bResult Then
                Return False
            End If

            sTempName = RasterUtilities.ETR_GetTempRasterName(ResourceStrings.GetString(4208), "")
            sTempRast = tDir & ResourceStrings.GetString(4235) & sTempName
            If frmProg IsNot Nothing Then
                frmProg.initOne(ResourceStrings.GetString(12052), ResourceStrings.GetString(7417), 0, 11, 1, 10)
            End If

            ' con5Raster is another raster returned at a new temporary path, and it is closed and
            ' deleted in Finally like the others.
            con5Raster = RasterAlgorithms.ETR_ContourMath2(con2Raster, tempAlloc, con3Raster, sTempRast, frmProg)

            If frmProg IsNot Nothing Then
                frmProg.initOne(ResourceStrings.GetString(12079), ResourceStrings.GetString(7417), 0, 11, 1, 11)
            End If

            ' The final smoothing reads con5Raster and writes outRaster, replacing the burned
            ' contours left there by the first stage. Its result becomes the return value.
            bResult = RasterTools2.ETR_RasterSmooth(con5Raster, outRaster, 5, frmProg)
            If Not bResult Then
                Return False
            End If

            Return bResult
        Catch ex As Exception
            Call ETR_WriteLogEntry(ex.Message & Utilities.logSubLine(), ResourceStrings.GetString(11811), False)
            Return False
        Finally
            'delete all the temp rasters
            If tempDistance IsNot Nothing Then
                ' Finally runs after every Return above, including the early False returns. Each
                ' temporary created so far is closed and then its file deleted, and rasters never
                ' created are still Nothing and are skipped. Assignments to bResult here happen
                ' after the return value is set and do not change it.
                bResult = tempDistance.CloseDataset()
                bResult = tempDistance.deleteRaster()
            End If
            If tempAlloc IsNot Nothing Then
                bResult = tempAlloc.CloseDataset()
                bResult = tempAlloc.deleteRaster()
            End If

            If directionRast IsNot Nothing Then
                directionRast.CloseDataset()
                directionRast.deleteRaster()
            End If

            If con1Raster IsNot Nothing Then
                bResult = con1Raster.CloseDataset()
                con1Raster.deleteRaster()
            End If

            If dist1Raster IsNot Nothing Then
                dist1Raster.CloseDataset()
                dist1Raster.deleteRaster()
            End If

            If con2Raster IsNot Nothing Then
                bResult = con2Raster.CloseDataset()
                bResult = con2Raster.deleteRaster()
            End If

            If slopeRaster IsNot Nothing Then
                bResult = slopeRaster.CloseDataset()
                slopeRaster.deleteRaster()
            End If

            If con3Raster IsNot Nothing Then
                bResult = con3Raster.CloseDataset()
                bResult = con3Raster.deleteRaster()
            End If

            If con4Raster IsNot Nothing Then
                bResult = con4Raster.CloseDataset()
                con4Raster.deleteRaster()
            End If

            If holeDirRaster IsNot Nothing Then
                bResult = holeDirRaster.CloseDataset()
                bResult = holeDirRaster.deleteRaster()
            End If

            If con5Raster IsNot Nothing Then
                bResult = con5Raster.CloseDataset()
                bResult = con5Raster.deleteRaster()
            End If

        End Try

    End Function


End Module
End Namespace
