' Turns a raster surface into contour line features. ETR_RasterToContours works out the contour
' levels from the raster's value range, then reads the grid in horizontal strips of whole rows.
' For each strip it computes cell-centre coordinates, traces segments with buildSegments, hands
' them to writeSegments for the output layer, and syncs the layer to disk.
' ETR_WriteContourSegments is a separate writer that merges a segment list into one
' geometry-collection feature per level. When a progress form is given, it is advanced once per
' strip.
Option Strict Off
Option Explicit On
Imports OSGeo.OGR
Imports DormeRia

Namespace App.Rasters
Partial Module ContourGenerator
    ''' <summary>
    ''' Upper bound on cells read per strip. The row count per strip is this value divided by the
    ''' column count, so wider rasters get shorter strips.
    ''' </summary>
    Private blockCellLimit As Integer = 262144

    ''' <summary>
    ''' Returns False as soon as levels cannot be found, a strip cannot be read or written, or an
    ''' exception is raised; level errors and exceptions are logged first. Segments already written
    ''' by earlier strips stay in the layer.
    ''' </summary>
    Public Function ETR_RasterToContours(ByRef inRaster As clsRaster, ByRef outLayer As clsLayer, _
            ByVal baseC As Double, ByVal contInt As Double, ByVal iSmooth As Integer, ByVal bZ As Boolean, ByRef frmProg As frmRun) As Boolean
        '--------------------------------------------------------------------------------------------
        ' requires a GDAL compliant raster on disk as input
        ' iSmooth 0 means no smoothing, increases to (9x9 filters) depend on interval
        '--------------------------------------------------------------------------------------------
        Dim k As Integer
        Dim w As Integer
        Dim progInterval As Integer
        Dim counter As Integer = 1
        Dim lastProg As Integer = 0
        Dim pVal As Integer

        Dim pData As Single() = New Single(0) {}
        Dim pX() As Double = New Double(0) {}
        Dim pY() As Double = New Double(0) {}

        Try
            If Not (frmProg Is Nothing) Then
                Utilities.GetProgressInterval(100, progInterval, counter)
                frmProg.initBar("Tracing Contour Segments", 0, progInterval, counter)
            End If

            Dim cols As Integer = inRaster.sizeX
            Dim rows As Integer = inRaster.sizeY
            Dim minVal As Double = inRaster.getMinValue()
            Dim maxVal As Double = inRaster.getMaxValue()
            Dim pLevels() As Double = Nothing
            Dim ok As Boolean = getContourLevels(pLevels, contInt, baseC, minVal, maxVal)

            If Not ok Then
                Utilities.ETR_WriteLogEntry("Error in getContourLevels", "ERROR", False)
                ETR_RasterToContours = False
                Exit Function
            End If

            ' getContourLevels can succeed yet return no levels inside the minimum–maximum range;
            ' that is treated as a failure and nothing is traced.
            If pLevels.Length = 0 Then
                Utilities.ETR_WriteLogEntry("No contour levels found within data range of: ", "ERROR", False)
                ETR_RasterToContours = False
                Exit Function
            End If

            ' Example: 1000 columns gives 262144 \ 1000 = 262 rows per strip, and 600 rows gives
            ' 600 \ 262 = 2, so the loop below runs for k = 0, 1 and 2, which is three strips.
            Dim maxRows As Integer = blockCellLimit \ cols
            Dim yBlocks As Integer = rows \ maxRows

            Dim cSize As Double = inRaster.cellSize

            Dim xMin As Double
            Dim yMax As Double
            xMin = inRaster.xMin
            yMax = inRaster.yMax

            Dim pSegments As Collections.Generic.List(Of clsSegment) = Nothing

            'set up the x coordinates matrix as a function of only the cols
            ReDim pX(cols - 1)
            For w = 0 To cols - 1
                ' X of each column's cell centre, measured from the left edge; with xMin 500 and
                ' cell size 10, column 0 is 505 and column 3 is 535. It is the same for every
                ' strip, so it is built once.
                pX(w) = xMin + (w * cSize) + (cSize / 2)
            Next

            Dim j As Long = 0

            For k = 0 To yBlocks
                'update progress bar
                If Not (frmProg Is Nothing) Then
                    If (yBlocks = 0) Then
                        pVal = 50
                    Else
                        ' j counts strips already done, so the bar starts at 0 and reaches 100
                        ' only at the last strip. A report is sent once the value has moved by at
                        ' least counter since the last one, and it is snapped down to a multiple
                        ' of counter.
                        pVal = CInt((j * 100) \ yBlocks) 'make sure to do the multiplication first to avoid integer truncation
                    End If
                    If pVal - lastProg >= counter Then
                        lastProg = (pVal \ counter) * counter
                        frmProg.updateProgress("", lastProg.ToString & " percent completed tracing segments", lastProg)
                    End If
                End If

                ' Each strip reads nRows + 1 rows starting at startRow, so its last row is also
                ' the first row of the next strip; the shared row lets segments be traced across
                ' the cells between strips.
                Dim startRow As Integer = k * maxRows
                Dim nRows As Integer = maxRows

                If (startRow + nRows) >= rows Then
                    ' Trims the last strip so it ends at the final row: with 600 rows and 262 rows
                    ' per strip, k = 2 starts at 524 and gets nRows = 600 - 524 - 1 = 75, reading
                    ' rows 524 to 599.
                    nRows = rows - startRow - 1
                End If

                ' The buffer is resized to cols × (nRows + 1) values before the full-width read
                ' that starts at column 0.
                ok = RasterUtilities.ETR_RedimSingle(pData, cols, nRows + 1)
                If ok Then ok = inRaster.readBlock(0, startRow, cols, nRows + 1, pData)
                If Not ok Then
                    ETR_RasterToContours = False
                    Exit Function
                End If
                pY = New Double(nRows) {}
                For w = 0 To nRows
                    ' Y of each row's cell centre, counted down from the top edge because row
                    ' numbers grow southward; with yMax 5000, cell size 10 and startRow 262, row w
                    ' = 0 gives 5000 - 262.5 × 10 = 2375.
                    pY(w) = yMax - ((startRow + w) + 0.5) * cSize
                Next

                'accumulate segments in the 'rowSegs' list
                pSegments = buildSegments(pData, pX, pY, pLevels)
                'write the completed segments to the file on disk
                ok = writeSegments(outLayer, pSegments, iSmooth, bZ, cSize)
                If Not ok Then
                    ETR_RasterToContours = False
                    Exit Function
                End If
                ' Written segments are dropped so that only one strip's worth is held at a time.
                pSegments.Clear()
                ' The layer is flushed after every strip, so a later failure still leaves the
                ' earlier strips' output on disk.
                outLayer.hLayer.SyncToDisk()
                j = j + 1
            Next k

            ETR_RasterToContours = True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), "ERROR", False)
            ETR_RasterToContours = False
        End Try
    End Function
    ''' <summary>
    ''' Builds one two-point linestring per segment, with Z set to the segment level, and groups the
    ''' lines by level so that each distinct level becomes one feature. For example, segments at 10,
    ''' 10 and 20 produce two features, one holding two lines and one holding one line. Levels are
    ''' grouped by exact Double equality.
    ''' </summary>
    Public Function ETR_WriteContourSegments(ByVal outLayer As clsLayer, ByRef segList As Collections.Generic.List(Of clsSegment), ByVal bZ As Boolean) As Boolean
        '---------------------------------------------------------------------------------------
        'Goal:  Assemble GDAL contour geometries and flush to output file in single transaction
        '
        'Assumptions
        '   output layer fields:  long key; double value
        '
        '----------------------------------------------------------------------------------------
        Dim Geo As Geometry = Nothing
        Dim pFields As FeatureDefn
        Dim s As Geometry = Nothing
        Dim feat As Feature

        pFields = outLayer.hLayer.GetLayerDefn
        Dim geoDict As New Dictionary(Of Double, Geometry)

        Try
            Dim valFld As Integer

            'get field indexes
            valFld = pFields.GetFieldIndex("HEIGHT")

            'Fill geoDict with geometries for single features
            'e.g. geometry collection for each level
            For Each seg As clsSegment In segList
                If bZ Then
                    Geo = New Geometry(wkbGeometryType.wkbLineString25D)
                Else
                    Geo = New Geometry(wkbGeometryType.wkbLineString)
                End If
                Geo.AddPoint(seg.x1, seg.y1, seg.level)
                Geo.AddPoint(seg.x2, seg.y2, seg.level)
                If geoDict.ContainsKey(seg.level) Then
                    s = geoDict(seg.level)
                    s.AddGeometryDirectly(Geo)
                Else
                    s = New Geometry(wkbGeometryType.wkbGeometryCollection)
                    ' AddGeometryDirectly passes ownership of the line to the collection, so the
                    ' lines are not disposed separately.
                    Dim g1 As Integer = s.AddGeometryDirectly(Geo)
                    geoDict.Add(seg.level, s)
                End If
            Next

            'Write to disk
            Dim result As Integer
            ' HEIGHT is set to the level only if the layer has that field; GetFieldIndex returns
            ' -1 otherwise, and the feature is written with geometry only.
            For Each pair As KeyValuePair(Of Double, Geometry) In geoDict
                feat = New Feature(pFields)
                s = pair.Value
                feat.SetGeometry(s)
                'field value (the key in the KVP)
                If valFld >= 0 Then feat.SetField(valFld, pair.Key)
                'add feature to layer
                result = outLayer.hLayer.CreateFeature(feat)
                ' Disposing the collection also releases the lines it owns; native handles are
                ' freed on each pass rather than left to the garbage collector.
                s.Dispose()
                feat.Dispose()
            Next
            ETR_WriteContourSegments = True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), "ETR_WriteContourSegments", False)
            ETR_WriteContourSegments = False
        End Try
    End Function

End Module
End Namespace
