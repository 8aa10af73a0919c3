Namespace DormeRia
''' <summary>
''' Triangulated irregular network: a constrained Delaunay triangulation of the input points with the
''' input lines as hard or soft breaklines (lines are split where they cross). Points closer than
''' dFuzzy merge into the first one.
''' Build and write methods return -1 on success, 1000001 on cancel, 1000098 for a missing input file
''' and 1000099 on error, as clsTopology does.
''' Binary inputs and outputs with z (points, lines, triangles) use clsTopology's line record with a
''' Double z after y: Int32 id, Int32 n, n x (Double x, Double y, Double z, Int16 type). Lines without
''' z and polygons use clsTopology's own layouts.
''' </summary>
Public Class TinSurface
    ''' <summary>
    ''' Nodes of the surface; half-edges number them from 1.
    ''' </summary>
    Protected _v As New List(Of clsVertex)
    ''' <summary>
    ''' Breakline segments {from node, to node, type}, nodes from 0, type 1 hard or 2 soft.
    ''' </summary>
    Protected _cons As New List(Of Integer())
    ''' <summary>
    ''' Input polygons (createNBPolys): per polygon its rings of {x, y, z}.
    ''' </summary>
    Protected _polys As New List(Of List(Of List(Of Double())))
    Protected _tri As New List(Of clsTriangle)
    ''' <summary>
    ''' Triangles inside an input polygon.
    ''' </summary>
    Protected _in As New HashSet(Of clsTriangle)
    Protected _fuzzy As Double
    Protected _cell As New Dictionary(Of Long, List(Of Integer))
    Protected _xMin, _xMax, _yMin, _yMax As Double

    ' Working triangulation: vertex w is node w - 3, w = 0..2 are the corners of a super triangle.
    Protected _sx(2), _sy(2) As Double
    Protected _wt As List(Of Integer())
    Protected _em As Dictionary(Of Long, Integer)
    Protected _ct As Dictionary(Of Long, Integer)
    Protected _last As Integer
    ''' <summary>
    ''' A working triangle at each working vertex.
    ''' </summary>
    Protected _vt() As Integer

    ' Search grid of the finished triangles.
    Protected _g As Dictionary(Of Long, List(Of clsTriangle))
    Protected _gs As Double

    Public ReadOnly Property xMin() As Double
        Get
            Return _xMin
        End Get
    End Property
    Public ReadOnly Property xMax() As Double
        Get
            Return _xMax
        End Get
    End Property
    Public ReadOnly Property yMin() As Double
        Get
            Return _yMin
        End Get
    End Property
    Public ReadOnly Property yMax() As Double
        Get
            Return _yMax
        End Get
    End Property

    '*********************************************************** build
    ''' <summary>
    ''' Triangulates the points (all vertices of the records) of a binary file with z.
    ''' </summary>
    Public Function createNPoints(ByVal binFileName As String, ByVal dFuzzy As Double, ByRef frmProg As frmRun) As Integer
        Return load(binFileName, dFuzzy, True, False, 0, frmProg, True)
    End Function

    ''' <summary>
    ''' Triangulates a binary file with z; records of two or more points are breaklines, soft when
    ''' breakType is the soft-line option of tiModifyESRITin, hard otherwise.
    ''' </summary>
    Public Function createTinLines(ByVal binFileName As String, ByVal dFuzzy As Double, ByVal typeA As String, ByVal breakType As String, ByRef frmProg As frmRun) As Integer
        Return load(binFileName, dFuzzy, True, False, lineType(breakType), frmProg, True)
    End Function

    ''' <summary>
    ''' Triangulates lines (clsTopology's line records) as breaklines, noded where they cross.
    ''' </summary>
    Public Function createNBLines(ByVal binFileName As String, ByVal dTol As Double, ByVal typeA As String, ByVal typeB As String, ByRef frmProg As frmRun) As Integer
        Return load(binFileName, dTol, False, False, lineType(typeB), frmProg, True)
    End Function

    ''' <summary>
    ''' Triangulates polygons (clsTopology's polygon file) with their rings as breaklines and marks
    ''' the triangles inside them.
    ''' </summary>
    Public Function createNBPolys(ByVal binFileName As String, ByVal dTol As Double, ByVal typeA As String, ByVal typeB As String, ByRef frmProg As frmRun) As Integer
        Return load(binFileName, dTol, False, True, lineType(typeB), frmProg, True)
    End Function

    ''' <summary>
    ''' Adds points; finiliseN triangulates again.
    ''' </summary>
    Public Function addTinPoints(ByVal binFileName As String, ByVal dFuzzy As Double, ByRef frmProg As frmRun) As Integer
        Return load(binFileName, dFuzzy, True, False, 0, frmProg, False)
    End Function

    Public Function addHardLines(ByVal binFileName As String, ByVal dFuzzy As Double, ByVal typeA As String, ByVal breakType As String, ByRef frmProg As frmRun) As Integer
        Return load(binFileName, dFuzzy, True, False, 1, frmProg, False)
    End Function

    Public Function addSoftLines(ByVal binFileName As String, ByVal dFuzzy As Double, ByVal typeA As String, ByVal breakType As String, ByRef frmProg As frmRun) As Integer
        Return load(binFileName, dFuzzy, True, False, 2, frmProg, False)
    End Function

    ''' <summary>
    ''' Triangulates the nodes and breaklines again after add*.
    ''' </summary>
    Public Function finiliseN() As Integer
        Try
            Return triangulate(Nothing)
        Catch ex As Exception
            Return logError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads a TIN dataset and triangulates its nodes with its hard and soft edges.
    ''' </summary>
    Public Function readTin(ByVal tinPath As String, ByRef frmProg As frmRun) As Boolean
        Try
            Dim ds As TinStore.TinDataset = TinStore.TinDataset.Open(tinPath)
            If ds Is Nothing Then Return False
            releaseTIN()
            For Each p As Double() In ds.Nodes
                node(p(0), p(1), p(2))
            Next
            Dim seen As New HashSet(Of Long)
            For Each t As Integer() In ds.Triangles
                For e As Integer = 0 To 2
                    If t(3 + e) > 0 AndAlso seen.Add(UndirectedEdgeKey(t(e), t((e + 1) Mod 3))) Then _cons.Add({t(e), t((e + 1) Mod 3), t(3 + e)})
                Next
            Next
            Return triangulate(frmProg) < 0
        Catch ex As Exception
            logError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the surface as a TIN dataset (nodes, triangles and the type of each triangle side).
    ''' </summary>
    Public Function writeTin(ByVal tinPath As String, ByRef frmProg As frmRun) As Integer
        Try
            Dim ds As New TinStore.TinDataset
            For Each v As clsVertex In _v
                ds.Nodes.Add({v.x, v.y, v.z})
            Next
            For Each t As clsTriangle In _tri
                Dim h As clsHEdge = t.HalfEdge
                ds.Triangles.Add({StartNode(h) - 1, h.EndVertex - 1, h.nextHE.EndVertex - 1, h.edgeType, h.nextHE.edgeType, h.nextHE.nextHE.edgeType})
            Next
            ds.Save(tinPath)
            Return -1
        Catch ex As Exception
            Return logError(ex)
        End Try
    End Function

    Public Function releaseTIN() As Boolean
        _v.Clear() : _cons.Clear() : _polys.Clear() : _tri.Clear() : _in.Clear() : _cell.Clear()
        _wt = Nothing : _em = Nothing : _ct = Nothing : _g = Nothing
        Return True
    End Function

    '*********************************************************** outputs
    ''' <summary>
    ''' Writes one record per triangle: its closed ring of four points with z.
    ''' </summary>
    Public Function wTriangles(ByVal outBinName As String, ByRef frmProg As frmRun) As Integer
        Try
            Using w As New IO.BinaryWriter(IO.File.Open(outBinName, IO.FileMode.Create))
                For i As Integer = 0 To _tri.Count - 1
                    If stopped(frmProg, i, _tri.Count) Then Return 1000001
                    w.Write(i + 1) : w.Write(4)
                    Dim h As clsHEdge = _tri(i).HalfEdge
                    For k As Integer = 0 To 3
                        Dim v As clsVertex = _v(h.EndVertex - 1)
                        w.Write(v.x) : w.Write(v.y) : w.Write(CDbl(v.z)) : w.Write(CShort(IPEPointType.kIPEStartPoint))
                        h = h.nextHE
                    Next
                Next
            End Using
            Return -1
        Catch ex As Exception
            Return logError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes the nodes as ASCII generate points "id,x,y,z,kind" closed by END; kind is 1 for a peak
    ''' (higher than all its neighbours), -1 for a sink and 0 otherwise; hull nodes are 0. With bPeaks
    ''' only peaks and sinks are written; bNoFlat asks neighbours strictly lower (higher), otherwise
    ''' neighbours of equal height are allowed as long as one is lower (higher).
    ''' </summary>
    Public Function wNodes(ByVal outFileName As String, ByVal bPeaks As Boolean, ByVal bNoFlat As Boolean, ByRef frmProg As frmRun) As Integer
        Try
            Dim nb As List(Of Integer)() = neighbours()
            Using w As New IO.StreamWriter(outFileName)
                For i As Integer = 1 To _v.Count
                    If stopped(frmProg, i - 1, _v.Count) Then Return 1000001
                    Dim v As clsVertex = _v(i - 1)
                    Dim kind As Integer = 0
                    If Not v.bHull AndAlso nb(i).Count > 0 Then
                        Dim nLo As Integer = 0, nHi As Integer = 0, nEq As Integer = 0
                        For Each u As Integer In nb(i)
                            If _v(u - 1).z < v.z Then
                                nLo += 1
                            ElseIf _v(u - 1).z > v.z Then
                                nHi += 1
                            Else
                                nEq += 1
                            End If
                        Next
                        If nHi = 0 AndAlso nLo > 0 AndAlso (nEq = 0 OrElse Not bNoFlat) Then kind = 1
                        If nLo = 0 AndAlso nHi > 0 AndAlso (nEq = 0 OrElse Not bNoFlat) Then kind = -1
                    End If
                    If bPeaks AndAlso kind = 0 Then Continue For
                    w.WriteLine(String.Join(",", i, num(v.x), num(v.y), num(v.z), kind))
                Next
                w.WriteLine("END")
            End Using
            Return -1
        Catch ex As Exception
            Return logError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes the edges as ASCII generate lines (id, the two points "x,y,z", END; END at the end).
    ''' sOption equal to the hard (soft) line option of tiModifyESRITin writes only hard (soft)
    ''' breakline edges; any other option writes all edges.
    ''' </summary>
    Public Function wEdges(ByVal outFileName As String, ByVal sOption As String, ByRef frmProg As frmRun) As Integer
        Try
            Dim only As Integer = 0
            If sOption = App.Rasters.ResourceStrings.LRS(16566) Or sOption = App.Rasters.ResourceStrings.LRS(17067) Then only = lineType(sOption)
            Dim id As Integer = 0
            Using w As New IO.StreamWriter(outFileName)
                For i As Integer = 0 To _tri.Count - 1
                    If stopped(frmProg, i, _tri.Count) Then Return 1000001
                    Dim h As clsHEdge = _tri(i).HalfEdge
                    For k As Integer = 0 To 2
                        If (h.twinHE.triangle Is Nothing OrElse StartNode(h) < h.EndVertex) AndAlso (only = 0 OrElse h.edgeType = only) Then
                            id += 1
                            w.WriteLine(id)
                            For Each n As Integer In {StartNode(h), h.EndVertex}
                                w.WriteLine(String.Join(",", num(_v(n - 1).x), num(_v(n - 1).y), num(_v(n - 1).z)))
                            Next
                            w.WriteLine("END")
                        End If
                        h = h.nextHE
                    Next
                Next
                w.WriteLine("END")
            End Using
            Return -1
        Catch ex As Exception
            Return logError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Concave hull: boundary triangles whose outer side is longer than dDist are removed until none
    ''' is left; the rest is written as polygons.
    ''' </summary>
    Public Function wConcaveHull(ByVal dDist As Double, ByVal outBinName As String, ByRef frmProg As frmRun) As Integer
        Dim keep As New HashSet(Of clsTriangle)(_tri)
        Dim stk As New Stack(Of clsTriangle)(_tri)
        While stk.Count > 0
            Dim t As clsTriangle = stk.Pop()
            If Not keep.Contains(t) Then Continue While
            Dim h As clsHEdge = t.HalfEdge
            For k As Integer = 0 To 2
                If (h.twinHE.triangle Is Nothing OrElse Not keep.Contains(h.twinHE.triangle)) AndAlso h.edgeLength(_v) > dDist Then
                    keep.Remove(t)
                    For j As Integer = 0 To 2
                        If h.twinHE.triangle IsNot Nothing Then stk.Push(h.twinHE.triangle)
                        h = h.nextHE
                    Next
                    Exit For
                End If
                h = h.nextHE
            Next
        End While
        Return wSelection(outBinName, Function(t) keep.Contains(t), Function(h) False, False, True, frmProg)
    End Function

    ''' <summary>
    ''' Cluster polygons: connected triangles with no side longer than dDist; holes only with bHoles.
    ''' </summary>
    Public Function wClusterPolygons(ByVal dDist As Double, ByVal outBinName As String, ByVal bHoles As Boolean, ByRef frmProg As frmRun) As Integer
        Return wSelection(outBinName, Function(t) t.getMaxSideLength(_v) <= dDist, Function(h) False, False, bHoles, frmProg)
    End Function

    ''' <summary>
    ''' Input polygons joined with the gaps between them whose triangles have no side longer than
    ''' dAggTol.
    ''' </summary>
    Public Function wAggregatePolygons(ByVal outBinName As String, ByVal dAggTol As Double, ByRef frmProg As frmRun) As Integer
        Return wSelection(outBinName, Function(t) _in.Contains(t) OrElse t.getMaxSideLength(_v) <= dAggTol, Function(h) False, False, True, frmProg)
    End Function

    ''' <summary>
    ''' Gaps: areas outside the input polygons that the polygons enclose (not open to the hull).
    ''' </summary>
    Public Function wPolygonGaps(ByVal outBinName As String, ByRef frmProg As frmRun) As Integer
        Return wSelection(outBinName, Function(t) Not _in.Contains(t), Function(h) False, True, True, frmProg)
    End Function

    ''' <summary>
    ''' Polygons enclosed by the hard breaklines (areas open to the hull are not polygons).
    ''' </summary>
    Public Function wBuildPolygons(ByVal outBinName As String, ByRef frmProg As frmRun) As Integer
        Return wSelection(outBinName, Function(t) True, Function(h) h.edgeType = 1, True, True, frmProg)
    End Function

    ''' <summary>
    ''' Thiessen polygon of each node, clipped to the node extent widened by dBufferDist.
    ''' </summary>
    Public Function wThiessenPolygons(ByVal outBinName As String, ByVal dBufferDist As Double, ByRef frmProg As frmRun) As Integer
        Try
            Dim nb As List(Of Integer)() = neighbours()
            Dim polys As New List(Of List(Of List(Of Double())))
            For i As Integer = 1 To _v.Count
                If stopped(frmProg, i - 1, _v.Count) Then Return 1000001
                Dim v As clsVertex = _v(i - 1)
                Dim cell As New List(Of Double()) From {New Double() {_xMin - dBufferDist, _yMin - dBufferDist}, New Double() {_xMax + dBufferDist, _yMin - dBufferDist}, _
                    New Double() {_xMax + dBufferDist, _yMax + dBufferDist}, New Double() {_xMin - dBufferDist, _yMax + dBufferDist}}
                For Each n As Integer In nb(i)
                    ' keeps the side of the bisector of v and u that holds v
                    Dim u As clsVertex = _v(n - 1)
                    Dim dx As Double = u.x - v.x, dy As Double = u.y - v.y
                    Dim c As Double = ((u.x + v.x) * dx + (u.y + v.y) * dy) / 2
                    Dim clip As New List(Of Double())
                    For k As Integer = 0 To cell.Count - 1
                        Dim p As Double() = cell(k), q As Double() = cell((k + 1) Mod cell.Count)
                        Dim fp As Double = p(0) * dx + p(1) * dy - c, fq As Double = q(0) * dx + q(1) * dy - c
                        If fp <= 0 Then clip.Add(p)
                        If (fp < 0 AndAlso fq > 0) OrElse (fp > 0 AndAlso fq < 0) Then
                            Dim r As Double = fp / (fp - fq)
                            clip.Add(New Double() {p(0) + r * (q(0) - p(0)), p(1) + r * (q(1) - p(1))})
                        End If
                    Next
                    cell = clip
                Next
                If cell.Count > 2 Then polys.Add(New List(Of List(Of Double())) From {cell})
            Next
            Return writePolygons(outBinName, polys)
        Catch ex As Exception
            Return logError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Centerlines inside the input polygons (medial axis of each polygon).
    ''' </summary>
    Public Function wCenterLinesIn(ByVal outBinName As String, ByVal dMin As Double, ByVal dMax As Double, ByRef frmProg As frmRun) As Integer
        Return wCenterlines(outBinName, dMin, dMax, True, frmProg)
    End Function

    ''' <summary>
    ''' Centerlines between the input polygons (the line halfway between neighbouring polygons).
    ''' </summary>
    Public Function wCenterlinesOut(ByVal outBinName As String, ByVal dMin As Double, ByVal dMax As Double, ByRef frmProg As frmRun) As Integer
        Return wCenterlines(outBinName, dMin, dMax, False, frmProg)
    End Function

    ''' <summary>
    ''' One point per input point, in order, with z interpolated on the surface; a point off the
    ''' surface gets fNoData when bNoData is True and keeps its z otherwise.
    ''' </summary>
    Public Function getZfromTin(ByVal pts As List(Of clsTPoint), ByVal bNoData As Boolean, ByVal fNoData As Single) As List(Of clsTPoint)
        Dim res As New List(Of clsTPoint)(pts.Count)
        For Each p As clsTPoint In pts
            Dim t As clsTriangle = findTri(p.x, p.y)
            Dim z As Single = p.z
            If t IsNot Nothing Then
                z = zAt(t, p.x, p.y)
            ElseIf bNoData Then
                z = fNoData
            End If
            res.Add(New clsTPoint(p.x, p.y, z))
        Next
        Return res
    End Function

    ''' <summary>
    ''' Fractions (0..1, sorted) along the segment from (x1, y1) to (x2, y2) where it crosses a
    ''' triangle side.
    ''' </summary>
    Friend Function crossings(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As List(Of Double)
        Dim res As New List(Of Double)
        Dim seen As New HashSet(Of clsHEdge)
        If _g Is Nothing Then findTri(x1, y1)
        For Each key As Long In cellsOf(Math.Min(x1, x2), Math.Min(y1, y2), Math.Max(x1, x2), Math.Max(y1, y2))
            If Not _g.ContainsKey(key) Then Continue For
            For Each t As clsTriangle In _g(key)
                Dim h As clsHEdge = t.HalfEdge
                For k As Integer = 0 To 2
                    If seen.Add(h) AndAlso seen.Add(h.twinHE) Then
                        Dim a As clsVertex = _v(StartNode(h) - 1), b As clsVertex = _v(h.EndVertex - 1)
                        Dim d As Double = (x2 - x1) * (b.y - a.y) - (y2 - y1) * (b.x - a.x)
                        If d <> 0 Then
                            Dim r As Double = ((a.x - x1) * (b.y - a.y) - (a.y - y1) * (b.x - a.x)) / d
                            Dim s2 As Double = ((a.x - x1) * (y2 - y1) - (a.y - y1) * (x2 - x1)) / d
                            If r > 0 AndAlso r < 1 AndAlso s2 >= 0 AndAlso s2 <= 1 Then res.Add(r)
                        End If
                    End If
                    h = h.nextHE
                Next
            Next
        Next
        res.Sort()
        Return res
    End Function

    '*********************************************************** reading and building
    Private Function load(ByVal binFileName As String, ByVal dFuzzy As Double, ByVal bZ As Boolean, ByVal bPoly As Boolean, ByVal iLines As Integer, ByRef frmProg As frmRun, ByVal bBuild As Boolean) As Integer
        Try
            If Not IO.File.Exists(binFileName) Then Return 1000098
            Dim recs As New List(Of List(Of List(Of Double())))
            Using r As New IO.BinaryReader(IO.File.OpenRead(binFileName))
                Dim nPoly As Integer = If(bPoly, r.ReadInt32(), 0)
                Dim k As Integer = 0
                While If(bPoly, k < nPoly, r.BaseStream.Position < r.BaseStream.Length)
                    If Not bPoly Then r.ReadInt32()
                    Dim n As Integer = r.ReadInt32()
                    Dim rec As New List(Of List(Of Double()))
                    Dim part As New List(Of Double())
                    For i As Integer = 1 To n
                        Dim x As Double = r.ReadDouble(), y As Double = r.ReadDouble()
                        Dim z As Double = If(bZ, r.ReadDouble(), 0)
                        ' type -1 separates the rings of a polygon
                        If r.ReadInt16() = -1 Then
                            If part.Count > 0 Then rec.Add(part) : part = New List(Of Double())
                        Else
                            part.Add(New Double() {x, y, z})
                        End If
                    Next
                    If part.Count > 0 Then rec.Add(part)
                    recs.Add(rec)
                    k += 1
                End While
            End Using
            _fuzzy = dFuzzy
            For i As Integer = 0 To recs.Count - 1
                If stopped(frmProg, i, recs.Count) Then Return 1000001
                For Each part As List(Of Double()) In recs(i)
                    Dim last As Integer = -1
                    For Each p As Double() In part
                        Dim n As Integer = node(p(0), p(1), p(2))
                        If iLines > 0 AndAlso last >= 0 AndAlso n <> last Then _cons.Add({last, n, iLines})
                        last = n
                    Next
                Next
            Next
            If bPoly Then _polys.AddRange(recs)
            If bBuild Then Return triangulate(frmProg)
            Return -1
        Catch ex As Exception
            Return logError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Number (from 0) of the node at (x, y), a new one unless a node lies within the fuzzy tolerance.
    ''' </summary>
    Private Function node(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Integer
        Dim cs As Double = If(_fuzzy > 0, _fuzzy, 0.000001)
        Dim cx As Long = CLng(Math.Floor(x / cs)), cy As Long = CLng(Math.Floor(y / cs))
        Dim lst As List(Of Integer) = Nothing
        For i As Long = cx - 1 To cx + 1
            For j As Long = cy - 1 To cy + 1
                If _cell.TryGetValue(i * 1000003L Xor j, lst) Then
                    For Each n As Integer In lst
                        Dim dx As Double = _v(n).x - x, dy As Double = _v(n).y - y
                        If dx * dx + dy * dy <= _fuzzy * _fuzzy Then Return n
                    Next
                End If
            Next
        Next
        If Not _cell.TryGetValue(cx * 1000003L Xor cy, lst) Then
            lst = New List(Of Integer)
            _cell.Add(cx * 1000003L Xor cy, lst)
        End If
        lst.Add(_v.Count)
        _v.Add(New clsVertex(x, y, CSng(z)))
        Return _v.Count - 1
    End Function

    Private Function triangulate(ByRef frmProg As frmRun) As Integer
        If _v.Count < 3 Then Return 1000099
        nodeLines()
        Dim x0 As Double = _v.Min(Function(v) v.x), x1 As Double = _v.Max(Function(v) v.x)
        Dim y0 As Double = _v.Min(Function(v) v.y), y1 As Double = _v.Max(Function(v) v.y)
        Dim d As Double = Math.Max(Math.Max(x1 - x0, y1 - y0), 1)
        _sx(0) = (x0 + x1) / 2 - 100 * d : _sy(0) = y0 - 100 * d
        _sx(1) = (x0 + x1) / 2 + 100 * d : _sy(1) = y0 - 100 * d
        _sx(2) = (x0 + x1) / 2 : _sy(2) = y1 + 100 * d
        _wt = New List(Of Integer()) : _em = New Dictionary(Of Long, Integer) : _ct = New Dictionary(Of Long, Integer)
        ReDim _vt(_v.Count + 2)
        addT(0, 1, 2)
        For i As Integer = 0 To _v.Count - 1
            If stopped(frmProg, i, _v.Count) Then Return 1000001
            insert(i + 3)
        Next
        For Each c As Integer() In _cons.ToArray()
            force(c(0) + 3, c(1) + 3, c(2))
        Next
        mesh()
        Return -1
    End Function

    ''' <summary>
    ''' Splits crossing breaklines at their crossing point, so that both stay edges.
    ''' </summary>
    Private Sub nodeLines()
        Dim i As Integer = 0
        While i < _cons.Count
            Dim j As Integer = i + 1
            While j < _cons.Count
                Dim a As clsVertex = _v(_cons(i)(0)), b As clsVertex = _v(_cons(i)(1))
                Dim c As clsVertex = _v(_cons(j)(0)), e As clsVertex = _v(_cons(j)(1))
                Dim d As Double = (b.x - a.x) * (e.y - c.y) - (b.y - a.y) * (e.x - c.x)
                ' lines joined at a node do not cross
                If d <> 0 AndAlso Not (_cons(j).Take(2).Contains(_cons(i)(0)) OrElse _cons(j).Take(2).Contains(_cons(i)(1))) Then
                    Dim r As Double = ((c.x - a.x) * (e.y - c.y) - (c.y - a.y) * (e.x - c.x)) / d
                    Dim s2 As Double = ((c.x - a.x) * (b.y - a.y) - (c.y - a.y) * (b.x - a.x)) / d
                    If r > 0 AndAlso r < 1 AndAlso s2 > 0 AndAlso s2 < 1 Then
                        Dim n As Integer = node(a.x + r * (b.x - a.x), a.y + r * (b.y - a.y), a.z + r * (b.z - a.z))
                        For Each k As Integer In {i, j}
                            Dim seg As Integer() = _cons(k)
                            If n <> seg(0) AndAlso n <> seg(1) Then
                                _cons.Add({n, seg(1), seg(2)})
                                _cons(k) = {seg(0), n, seg(2)}
                            End If
                        Next
                    End If
                End If
                j += 1
            End While
            i += 1
        End While
    End Sub

    Private Function X(ByVal w As Integer) As Double
        Return If(w < 3, _sx(w), _v(w - 3).x)
    End Function
    Private Function Y(ByVal w As Integer) As Double
        Return If(w < 3, _sy(w), _v(w - 3).y)
    End Function
    Private Shared Function EdgeKey(ByVal a As Integer, ByVal b As Integer) As Long
        Return (CLng(a) << 32) Or CLng(b)
    End Function
    Private Shared Function UndirectedEdgeKey(ByVal a As Integer, ByVal b As Integer) As Long
        Return EdgeKey(Math.Min(a, b), Math.Max(a, b))
    End Function
    ''' <summary>
    ''' 1 when p lies left of a->b, -1 right, 0 on the line.
    ''' </summary>
    Private Function orient(ByVal a As Integer, ByVal b As Integer, ByVal p As Integer) As Integer
        Return Algorithms.detSign(X(b) - X(a), Y(b) - Y(a), X(p) - X(b), Y(p) - Y(b))
    End Function

    Private Sub addT(ByVal a As Integer, ByVal b As Integer, ByVal c As Integer)
        _last = _wt.Count
        _wt.Add({a, b, c})
        _em(EdgeKey(a, b)) = _last : _em(EdgeKey(b, c)) = _last : _em(EdgeKey(c, a)) = _last
        _vt(a) = _last : _vt(b) = _last : _vt(c) = _last
    End Sub

    ''' <summary>
    ''' True when p lies inside the circumcircle of the anticlockwise triangle a, b, c.
    ''' </summary>
    Private Function inCircle(ByVal a As Integer, ByVal b As Integer, ByVal c As Integer, ByVal p As Integer) As Boolean
        Dim adx As Double = X(a) - X(p), ady As Double = Y(a) - Y(p)
        Dim bdx As Double = X(b) - X(p), bdy As Double = Y(b) - Y(p)
        Dim cdx As Double = X(c) - X(p), cdy As Double = Y(c) - Y(p)
        Return (adx * adx + ady * ady) * (bdx * cdy - cdx * bdy) + (bdx * bdx + bdy * bdy) * (cdx * ady - adx * cdy) + _
            (cdx * cdx + cdy * cdy) * (adx * bdy - bdx * ady) > 0
    End Function

    ''' <summary>
    ''' Working triangle holding vertex p: a walk from the last triangle, a full search if it fails.
    ''' </summary>
    Private Function locate(ByVal p As Integer) As Integer
        Dim k As Integer = _last
        For s As Integer = 0 To _wt.Count
            Dim moved As Boolean = False
            For e As Integer = 0 To 2
                Dim a As Integer = _wt(k)(e), b As Integer = _wt(k)((e + 1) Mod 3)
                If orient(a, b, p) < 0 AndAlso _em.ContainsKey(EdgeKey(b, a)) Then
                    k = _em(EdgeKey(b, a)) : moved = True : Exit For
                End If
            Next
            If Not moved Then Return k
        Next
        For k = 0 To _wt.Count - 1
            If _wt(k) IsNot Nothing AndAlso orient(_wt(k)(0), _wt(k)(1), p) >= 0 AndAlso orient(_wt(k)(1), _wt(k)(2), p) >= 0 AndAlso orient(_wt(k)(2), _wt(k)(0), p) >= 0 Then Return k
        Next
        Return _last
    End Function

    ''' <summary>
    ''' Bowyer-Watson insertion: the triangles whose circumcircle holds p are replaced by a fan
    ''' around p.
    ''' </summary>
    Private Sub insert(ByVal p As Integer)
        Dim cav As New HashSet(Of Integer) From {locate(p)}
        Dim stk As New Stack(Of Integer)(cav)
        While stk.Count > 0
            Dim t As Integer() = _wt(stk.Pop())
            For e As Integer = 0 To 2
                Dim nb As Integer
                If _em.TryGetValue(EdgeKey(t((e + 1) Mod 3), t(e)), nb) AndAlso Not cav.Contains(nb) AndAlso inCircle(_wt(nb)(0), _wt(nb)(1), _wt(nb)(2), p) Then
                    cav.Add(nb) : stk.Push(nb)
                End If
            Next
        End While
        Dim bnd As New List(Of Integer())
        For Each k As Integer In cav
            Dim t As Integer() = _wt(k)
            For e As Integer = 0 To 2
                Dim nb As Integer
                If Not _em.TryGetValue(EdgeKey(t((e + 1) Mod 3), t(e)), nb) OrElse Not cav.Contains(nb) Then bnd.Add({t(e), t((e + 1) Mod 3)})
            Next
        Next
        removeT(cav)
        For Each e As Integer() In bnd
            addT(e(0), e(1), p)
        Next
    End Sub

    Private Sub removeT(ByVal lst As IEnumerable(Of Integer))
        For Each k As Integer In lst
            Dim t As Integer() = _wt(k)
            _em.Remove(EdgeKey(t(0), t(1))) : _em.Remove(EdgeKey(t(1), t(2))) : _em.Remove(EdgeKey(t(2), t(0)))
            _wt(k) = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Makes a-b an edge of type typ: the triangles it crosses are removed and the two holes on
    ''' either side are triangulated again (constrained Delaunay). A node on the way splits it.
    ''' </summary>
    Private Sub force(ByVal a As Integer, ByVal b As Integer, ByVal typ As Integer)
        If _em.ContainsKey(EdgeKey(a, b)) OrElse _em.ContainsKey(EdgeKey(b, a)) Then
            _ct(UndirectedEdgeKey(a, b)) = typ
            Return
        End If
        ' the triangle (a, u, v) around a that a-b leaves through its side u-v
        Dim k As Integer = _vt(a), u, v As Integer
        Do
            Dim t As Integer() = _wt(k)
            Dim i As Integer = Array.IndexOf(t, a)
            u = t((i + 1) Mod 3) : v = t((i + 2) Mod 3)
            For Each w As Integer In {u, v}
                If orient(a, b, w) = 0 AndAlso (X(w) - X(a)) * (X(b) - X(a)) + (Y(w) - Y(a)) * (Y(b) - Y(a)) > 0 Then
                    _ct(UndirectedEdgeKey(a, w)) = typ
                    force(w, b, typ)
                    Return
                End If
            Next
            If orient(a, b, u) < 0 AndAlso orient(a, b, v) > 0 Then Exit Do
            k = _em(EdgeKey(a, v))
        Loop
        ' walk along a-b collecting the crossed triangles and the nodes right and left of it
        Dim gone As New List(Of Integer) From {k}
        Dim right As New List(Of Integer) From {u}, left As New List(Of Integer) From {v}
        Dim c As Integer = b
        Do
            k = _em(EdgeKey(v, u))
            gone.Add(k)
            Dim t As Integer() = _wt(k)
            Dim w As Integer = t((Array.IndexOf(t, v) + 2) Mod 3)
            If w = b Then Exit Do
            Dim o As Integer = orient(a, b, w)
            If o = 0 Then
                c = w
                Exit Do
            ElseIf o < 0 Then
                right.Add(w) : u = w
            Else
                left.Add(w) : v = w
            End If
        Loop
        removeT(gone)
        fill(a, c, right)
        left.Reverse()
        fill(c, a, left)
        _ct(UndirectedEdgeKey(a, c)) = typ
        If c <> b Then force(c, b, typ)
    End Sub

    ''' <summary>
    ''' Triangulates the hole right of p->q bounded by the chain of nodes from p to q.
    ''' </summary>
    Private Sub fill(ByVal p As Integer, ByVal q As Integer, ByVal chain As List(Of Integer))
        If chain.Count = 0 Then Return
        Dim ci As Integer = 0
        For i As Integer = 1 To chain.Count - 1
            If inCircle(p, chain(ci), q, chain(i)) Then ci = i
        Next
        fill(p, chain(ci), chain.GetRange(0, ci))
        fill(chain(ci), q, chain.GetRange(ci + 1, chain.Count - ci - 1))
        addT(p, chain(ci), q)
    End Sub

    ''' <summary>
    ''' Turns the working triangles without a super-triangle corner into the half-edge mesh.
    ''' </summary>
    Private Sub mesh()
        _tri.Clear() : _in.Clear() : _g = Nothing
        Dim he As New Dictionary(Of Long, clsHEdge)
        For Each w As Integer() In _wt
            If w Is Nothing OrElse w(0) < 3 OrElse w(1) < 3 OrElse w(2) < 3 Then Continue For
            Dim t As New clsTriangle
            Dim hs(2) As clsHEdge
            For e As Integer = 0 To 2
                Dim a As Integer = w(e), b As Integer = w((e + 1) Mod 3), typ As Integer = 0
                hs(e) = New clsHEdge(a - 2, b - 2)
                hs(e).triangle = t
                If _ct.TryGetValue(UndirectedEdgeKey(a, b), typ) Then hs(e).edgeType = typ
                he(EdgeKey(a, b)) = hs(e)
            Next
            hs(0).nextHE = hs(1) : hs(1).nextHE = hs(2) : hs(2).nextHE = hs(0)
            t.HalfEdge = hs(0)
            _tri.Add(t)
        Next
        For Each kv As KeyValuePair(Of Long, clsHEdge) In he.ToArray()
            Dim a As Integer = CInt(kv.Key >> 32), b As Integer = CInt(kv.Key And &HFFFFFFFFL)
            Dim tw As clsHEdge = Nothing
            If Not he.TryGetValue(EdgeKey(b, a), tw) Then
                ' hull side: its twin has no triangle
                tw = New clsHEdge(b - 2, a - 2)
                tw.edgeType = kv.Value.edgeType
                tw.twinHE = kv.Value
                _v(a - 3).bHull = True : _v(b - 3).bHull = True
            End If
            kv.Value.twinHE = tw
        Next
        _wt = Nothing : _em = Nothing : _vt = Nothing
        _xMin = _v.Min(Function(v) v.x) : _xMax = _v.Max(Function(v) v.x)
        _yMin = _v.Min(Function(v) v.y) : _yMax = _v.Max(Function(v) v.y)
        For Each t As clsTriangle In _tri
            Dim h As clsHEdge = t.HalfEdge
            Dim cx As Double = (_v(h.EndVertex - 1).x + _v(h.nextHE.EndVertex - 1).x + _v(StartNode(h) - 1).x) / 3
            Dim cy As Double = (_v(h.EndVertex - 1).y + _v(h.nextHE.EndVertex - 1).y + _v(StartNode(h) - 1).y) / 3
            For Each poly As List(Of List(Of Double())) In _polys
                Dim bIn As Boolean = False
                For Each ring As List(Of Double()) In poly
                    bIn = bIn Xor inRing(ring, cx, cy)
                Next
                If bIn Then _in.Add(t) : Exit For
            Next
        Next
    End Sub

    '*********************************************************** helpers of the outputs
    ''' <summary>
    ''' Start node (from 1) of a half-edge.
    ''' </summary>
    Private Shared Function StartNode(ByVal h As clsHEdge) As Integer
        Return h.nextHE.nextHE.EndVertex
    End Function

    ''' <summary>
    ''' Neighbour nodes of each node (index and items from 1).
    ''' </summary>
    Private Function neighbours() As List(Of Integer)()
        Dim nb(_v.Count) As List(Of Integer)
        For i As Integer = 0 To _v.Count
            nb(i) = New List(Of Integer)
        Next
        For Each t As clsTriangle In _tri
            Dim h As clsHEdge = t.HalfEdge
            For k As Integer = 0 To 2
                If Not nb(StartNode(h)).Contains(h.EndVertex) Then nb(StartNode(h)).Add(h.EndVertex) : nb(h.EndVertex).Add(StartNode(h))
                h = h.nextHE
            Next
        Next
        Return nb
    End Function

    Private Shared Function inRing(ByVal ring As List(Of Double()), ByVal x As Double, ByVal y As Double) As Boolean
        Dim bIn As Boolean = False
        Dim j As Integer = ring.Count - 1
        For i As Integer = 0 To ring.Count - 1
            If (ring(i)(1) > y) <> (ring(j)(1) > y) AndAlso x < (ring(j)(0) - ring(i)(0)) * (y - ring(i)(1)) / (ring(j)(1) - ring(i)(1)) + ring(i)(0) Then bIn = Not bIn
            j = i
        Next
        Return bIn
    End Function

    ''' <summary>
    ''' Writes as polygons the connected parts of the triangles that sel picks, not crossing a side
    ''' that bar picks; bOpen drops parts that reach the hull through a side bar does not pick.
    ''' </summary>
    Private Function wSelection(ByVal outBinName As String, ByVal sel As Func(Of clsTriangle, Boolean), ByVal bar As Func(Of clsHEdge, Boolean), _
                                ByVal bOpen As Boolean, ByVal bHoles As Boolean, ByRef frmProg As frmRun) As Integer
        Try
            Dim picked As New HashSet(Of clsTriangle)(_tri.Where(sel))
            For Each t As clsTriangle In _tri
                t.inDA = 0
            Next
            Dim region As Integer = 0
            Dim open As New HashSet(Of Integer)
            For i As Integer = 0 To _tri.Count - 1
                If stopped(frmProg, i, _tri.Count) Then Return 1000001
                If _tri(i).inDA <> 0 OrElse Not picked.Contains(_tri(i)) Then Continue For
                region += 1
                _tri(i).inDA = region
                Dim stk As New Stack(Of clsTriangle)
                stk.Push(_tri(i))
                While stk.Count > 0
                    Dim h As clsHEdge = stk.Pop().HalfEdge
                    For k As Integer = 0 To 2
                        Dim nt As clsTriangle = h.twinHE.triangle
                        If nt Is Nothing Then
                            If Not bar(h) Then open.Add(region)
                        ElseIf Not bar(h) AndAlso nt.inDA = 0 AndAlso picked.Contains(nt) Then
                            nt.inDA = region : stk.Push(nt)
                        End If
                        h = h.nextHE
                    Next
                End While
            Next
            ' rings: boundary sides of each part, the part on their left
            Dim polys As New Dictionary(Of Integer, List(Of List(Of Double())))
            Dim done As New HashSet(Of clsHEdge)
            For Each t As clsTriangle In _tri
                Dim r As Integer = t.inDA
                If r = 0 OrElse (bOpen AndAlso open.Contains(r)) Then Continue For
                Dim h As clsHEdge = t.HalfEdge
                For k As Integer = 0 To 2
                    If edgeOf(h, r) AndAlso Not done.Contains(h) Then
                        Dim ring As New List(Of Double())
                        Dim c As clsHEdge = h
                        Do
                            done.Add(c)
                            ring.Add(New Double() {_v(StartNode(c) - 1).x, _v(StartNode(c) - 1).y})
                            c = c.nextHE
                            While Not edgeOf(c, r)
                                c = c.twinHE.nextHE
                            End While
                        Loop Until c Is h
                        If Not polys.ContainsKey(r) Then polys.Add(r, New List(Of List(Of Double())))
                        ' the outer ring (anticlockwise here) goes first
                        If area(ring) > 0 Then
                            polys(r).Insert(0, ring)
                        ElseIf bHoles Then
                            polys(r).Add(ring)
                        End If
                    End If
                    h = h.nextHE
                Next
            Next
            Return writePolygons(outBinName, polys.Values.ToList())
        Catch ex As Exception
            Return logError(ex)
        End Try
    End Function

    Private Shared Function edgeOf(ByVal h As clsHEdge, ByVal r As Integer) As Boolean
        Return h.twinHE.triangle Is Nothing OrElse h.twinHE.triangle.inDA <> r
    End Function

    Private Shared Function area(ByVal ring As List(Of Double())) As Double
        Dim a As Double = 0
        For i As Integer = 0 To ring.Count - 1
            Dim q As Double() = ring((i + 1) Mod ring.Count)
            a += ring(i)(0) * q(1) - q(0) * ring(i)(1)
        Next
        Return a / 2
    End Function

    ''' <summary>
    ''' Writes polygons (first ring outer, the others holes) in clsTopology's polygon layout: outer
    ''' rings clockwise, holes anticlockwise, each closed and followed by (0, 0, -1), one more at the end.
    ''' </summary>
    Private Function writePolygons(ByVal outBinName As String, ByVal polys As List(Of List(Of List(Of Double())))) As Integer
        Using w As New IO.BinaryWriter(IO.File.Open(outBinName, IO.FileMode.Create))
            w.Write(polys.Count)
            For Each poly As List(Of List(Of Double())) In polys
                w.Write(poly.Sum(Function(ring) ring.Count + 2) + 1)
                For i As Integer = 0 To poly.Count - 1
                    Dim ring As New List(Of Double())(poly(i))
                    If (area(ring) > 0) = (i = 0) Then ring.Reverse()
                    ring.Add(ring(0))
                    ring.Add(New Double() {0, 0})
                    For k As Integer = 0 To ring.Count - 1
                        w.Write(ring(k)(0)) : w.Write(ring(k)(1))
                        w.Write(If(k = ring.Count - 1, CShort(-1), CShort(IPEPointType.kIPEStartPoint)))
                    Next
                Next
                w.Write(0.0) : w.Write(0.0) : w.Write(CShort(-1))
            Next
        End Using
        Return -1
    End Function

    ''' <summary>
    ''' Centerlines through the triangles inside (bIn) or outside the input polygons: a triangle with
    ''' two open sides joins their midpoints, one with three joins them to its centroid. A side is open
    ''' when the next triangle is on the same side, it is no hard breakline and not longer than dMax.
    ''' Dangles shorter than dMin are left out. Written as clsTopology's line records.
    ''' </summary>
    Private Function wCenterlines(ByVal outBinName As String, ByVal dMin As Double, ByVal dMax As Double, ByVal bIn As Boolean, ByRef frmProg As frmRun) As Integer
        Try
            Dim pts As New List(Of Double())
            Dim mid As New Dictionary(Of Long, Integer)
            Dim adj As New List(Of List(Of Integer))
            Dim addPt As Func(Of Double, Double, Integer) = Function(px, py)
                                                             pts.Add(New Double() {px, py}) : adj.Add(New List(Of Integer))
                                                             Return pts.Count - 1
                                                         End Function
            For i As Integer = 0 To _tri.Count - 1
                If stopped(frmProg, i, _tri.Count) Then Return 1000001
                Dim t As clsTriangle = _tri(i)
                If _in.Contains(t) <> bIn Then Continue For
                Dim ends As New List(Of Integer)
                Dim h As clsHEdge = t.HalfEdge
                For k As Integer = 0 To 2
                    Dim nt As clsTriangle = h.twinHE.triangle
                    If nt IsNot Nothing AndAlso _in.Contains(nt) = bIn AndAlso h.edgeType <> 1 AndAlso h.edgeLength(_v) <= dMax Then
                        Dim key As Long = UndirectedEdgeKey(StartNode(h), h.EndVertex)
                        If Not mid.ContainsKey(key) Then mid.Add(key, addPt((_v(StartNode(h) - 1).x + _v(h.EndVertex - 1).x) / 2, (_v(StartNode(h) - 1).y + _v(h.EndVertex - 1).y) / 2))
                        ends.Add(mid(key))
                    End If
                    h = h.nextHE
                Next
                If ends.Count = 2 Then
                    adj(ends(0)).Add(ends(1)) : adj(ends(1)).Add(ends(0))
                ElseIf ends.Count = 3 Then
                    Dim c As Integer = addPt(ends.Average(Function(n) pts(n)(0)), ends.Average(Function(n) pts(n)(1)))
                    For Each n As Integer In ends
                        adj(c).Add(n) : adj(n).Add(c)
                    Next
                End If
            Next
            ' chains between nodes that are no plain line vertex (then closed loops)
            Dim lines As New List(Of List(Of Integer))
            Dim used As New HashSet(Of Long)
            For pass As Integer = 0 To 1
                For n As Integer = 0 To pts.Count - 1
                    If pass = 0 AndAlso adj(n).Count = 2 Then Continue For
                    For Each m As Integer In adj(n)
                        If used.Contains(UndirectedEdgeKey(n, m)) Then Continue For
                        Dim ln As New List(Of Integer) From {n}
                        Dim p As Integer = n, q As Integer = m
                        Do
                            used.Add(UndirectedEdgeKey(p, q)) : ln.Add(q)
                            If adj(q).Count <> 2 Then Exit Do
                            Dim nx As Integer = If(adj(q)(0) = p, adj(q)(1), adj(q)(0))
                            p = q : q = nx
                        Loop Until used.Contains(UndirectedEdgeKey(p, q))
                        Dim len As Double = 0
                        For k As Integer = 1 To ln.Count - 1
                            len += Math.Sqrt((pts(ln(k))(0) - pts(ln(k - 1))(0)) ^ 2 + (pts(ln(k))(1) - pts(ln(k - 1))(1)) ^ 2)
                        Next
                        Dim d0 As Integer = adj(ln(0)).Count, d1 As Integer = adj(ln(ln.Count - 1)).Count
                        If len < dMin AndAlso ((d0 = 1 AndAlso d1 > 2) OrElse (d1 = 1 AndAlso d0 > 2)) Then Continue For
                        lines.Add(ln)
                    Next
                Next
            Next
            Using w As New IO.BinaryWriter(IO.File.Open(outBinName, IO.FileMode.Create))
                For i As Integer = 0 To lines.Count - 1
                    w.Write(i + 1) : w.Write(lines(i).Count)
                    For Each n As Integer In lines(i)
                        w.Write(pts(n)(0)) : w.Write(pts(n)(1)) : w.Write(CShort(IPEPointType.kIPEStartPoint))
                    Next
                Next
            End Using
            Return -1
        Catch ex As Exception
            Return logError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Triangle holding (x, y), found through a grid of triangle extents; Nothing off the surface.
    ''' </summary>
    Private Function findTri(ByVal px As Double, ByVal py As Double) As clsTriangle
        If _g Is Nothing Then
            _g = New Dictionary(Of Long, List(Of clsTriangle))
            _gs = Math.Max(Math.Max(_xMax - _xMin, _yMax - _yMin), 1) / Math.Max(1, Math.Sqrt(_tri.Count))
            For Each t As clsTriangle In _tri
                Dim h As clsHEdge = t.HalfEdge
                Dim xs As Double() = {_v(h.EndVertex - 1).x, _v(h.nextHE.EndVertex - 1).x, _v(StartNode(h) - 1).x}
                Dim ys As Double() = {_v(h.EndVertex - 1).y, _v(h.nextHE.EndVertex - 1).y, _v(StartNode(h) - 1).y}
                For Each key As Long In cellsOf(xs.Min, ys.Min, xs.Max, ys.Max)
                    If Not _g.ContainsKey(key) Then _g.Add(key, New List(Of clsTriangle))
                    _g(key).Add(t)
                Next
            Next
        End If
        Dim lst As List(Of clsTriangle) = Nothing
        If Not _g.TryGetValue(cellsOf(px, py, px, py)(0), lst) Then Return Nothing
        For Each t As clsTriangle In lst
            Dim h As clsHEdge = t.HalfEdge
            Dim bIn As Boolean = True
            For k As Integer = 0 To 2
                Dim a As clsVertex = _v(StartNode(h) - 1), b As clsVertex = _v(h.EndVertex - 1)
                If Algorithms.detSign(b.x - a.x, b.y - a.y, px - b.x, py - b.y) < 0 Then bIn = False
                h = h.nextHE
            Next
            If bIn Then Return t
        Next
        Return Nothing
    End Function

    Private Function cellsOf(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double) As List(Of Long)
        Dim res As New List(Of Long)
        For i As Long = CLng(Math.Floor((x0 - _xMin) / _gs)) To CLng(Math.Floor((x1 - _xMin) / _gs))
            For j As Long = CLng(Math.Floor((y0 - _yMin) / _gs)) To CLng(Math.Floor((y1 - _yMin) / _gs))
                res.Add(i * 1000003L Xor j)
            Next
        Next
        Return res
    End Function

    ''' <summary>
    ''' Height of the plane of the triangle at (x, y).
    ''' </summary>
    Private Function zAt(ByVal t As clsTriangle, ByVal px As Double, ByVal py As Double) As Single
        Dim h As clsHEdge = t.HalfEdge
        Dim a As clsVertex = _v(StartNode(h) - 1), b As clsVertex = _v(h.EndVertex - 1), c As clsVertex = _v(h.nextHE.EndVertex - 1)
        Dim d As Double = (b.x - a.x) * (c.y - a.y) - (c.x - a.x) * (b.y - a.y)
        Dim u As Double = ((px - a.x) * (c.y - a.y) - (c.x - a.x) * (py - a.y)) / d
        Dim w As Double = ((b.x - a.x) * (py - a.y) - (px - a.x) * (b.y - a.y)) / d
        Return CSng(a.z + u * (b.z - a.z) + w * (c.z - a.z))
    End Function

    ''' <summary>
    ''' Breakline type of an option: 2 (soft) for the soft-line option of tiModifyESRITin, else 1.
    ''' </summary>
    Private Shared Function lineType(ByVal sType As String) As Integer
        Return If(sType = App.Rasters.ResourceStrings.LRS(17067), 2, 1)
    End Function

    Private Shared Function num(ByVal d As Double) As String
        Return d.ToString("R", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Shows progress; True when the user has cancelled.
    ''' </summary>
    Private Shared Function stopped(ByRef frmProg As frmRun, ByVal i As Integer, ByVal n As Integer) As Boolean
        If frmProg Is Nothing Then Return False
        If i = 0 Then
            frmProg.initStep("", "", 0, 100, 1)
            frmProg.Show()
        End If
        If frmProg.cancelPressed Then
            App.Rasters.Utilities.ETR_WriteLogEntry(TextConstants.ERR_FuncCancel, "TinSurface", False)
            Return True
        End If
        If i Mod Math.Max(1, n \ 100) = 0 Then
            frmProg.updateProgress("", "", CInt(CLng(i) * 100 \ Math.Max(1, n)))
            Windows.Forms.Application.DoEvents()
        End If
        Return False
    End Function

    Private Shared Function logError(ByVal ex As Exception) As Integer
        App.Rasters.Utilities.ETR_WriteLogEntry(ex.Message, "TinSurface", False)
        Return 1000099
    End Function
End Class
End Namespace
