Namespace App.Rasters
Partial Module RasterAlgorithms
    ''' <summary>
    ''' Drapes a geometry on the tin: a 3D copy (point, multipoint, line, ring, polygon or a
    ''' collection of them) with z interpolated from the tin. With bVertex only the geometry's own
    ''' vertices get a z; otherwise a vertex is also added where a segment crosses a triangle side.
    ''' Vertices off the tin keep their z.
    ''' </summary>
    Function ETR_DrapeGeometryOnTin(ByVal geom As OSGeo.OGR.Geometry, ByRef tin As DormeRia.TinSurface, ByVal bVertex As Boolean) As OSGeo.OGR.Geometry
        Dim gType As OSGeo.OGR.wkbGeometryType = geom.GetGeometryType
        ' GDAL reports a ring as a line string, its name tells it apart; a linear ring has no 25D
        ' type, its points get z all the same
        If geom.GetGeometryName = "LINEARRING" Then
            gType = OSGeo.OGR.wkbGeometryType.wkbLinearRing
        Else
            gType = CType(CInt(gType) Or &H80000000, OSGeo.OGR.wkbGeometryType)
        End If
        Dim newGeom As New OSGeo.OGR.Geometry(gType)
        If geom.GetGeometryCount > 0 Then
            For i As Integer = 0 To geom.GetGeometryCount - 1
                newGeom.AddGeometry(ETR_DrapeGeometryOnTin(geom.GetGeometryRef(i), tin, bVertex))
            Next
            Return newGeom
        End If
        Dim pts As New List(Of DormeRia.clsTPoint)
        Dim p(2), q(2) As Double
        For i As Integer = 0 To geom.GetPointCount - 1
            geom.GetPoint(i, p)
            If i > 0 AndAlso Not bVertex Then
                For Each r As Double In tin.crossings(q(0), q(1), p(0), p(1))
                    pts.Add(New DormeRia.clsTPoint(q(0) + r * (p(0) - q(0)), q(1) + r * (p(1) - q(1)), CSng(q(2) + r * (p(2) - q(2)))))
                Next
            End If
            pts.Add(New DormeRia.clsTPoint(p(0), p(1), CSng(p(2))))
            q = CType(p.Clone, Double())
        Next
        For Each pt As DormeRia.clsTPoint In tin.getZfromTin(pts, False, 0)
            newGeom.AddPoint(pt.x, pt.y, pt.z)
        Next
        Return newGeom
    End Function
End Module
End Namespace
