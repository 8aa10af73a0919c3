' Builds a planar line topology from a binary file of point segments, finds the closed rings it
' forms and writes the outer rings, each with its inner rings, to a new binary file.
' createTopology fills _segDict with each segment's points and _nDict with twin edges keyed by
' end-node text. removeDangles then prunes chains of edges that end at a node with no other edge.
' constructPolygons orders the edges around each node, walks nextE links into rings in _pList,
' gives each ring an orientation and attaches clockwise-coded rings to an enclosing ring.
' createPolygons reads those rings and writes them out, so the calls have to run in that order on
' one instance.
Option Strict On

Imports System.IO


Public Class clsTopology

    ''' <summary>
    ''' Node key (x text, separator string, y text of a segment end point) mapped to the edges that
    ''' leave that node; each segment puts one edge in the list of each of its two end nodes.
    ''' </summary>
    Protected _nDict As Dictionary(Of String, List(Of clsTopEdge))
    ''' <summary>
    ''' Segment id from the input file mapped to its points in file order; edges refer to a segment
    ''' only by this id.
    ''' </summary>
    Protected _segDict As Dictionary(Of Integer, List(Of clsTopPnt))
    ''' <summary>
    ''' Rings found by constructPolygons, numbered from 1 in the order they are added;
    ''' createPolygons writes from this list.
    ''' </summary>
    Protected _pList As List(Of clsTopRing)

    Protected _zNAN As Single
    ''' <summary>
    ''' 4·atan(1) is π, used to turn Atan2 radians into degrees and to wrap the arc tangent angles.
    ''' </summary>
    Protected Pi As Double = 4.0 * Math.Atan(1.0)
    Protected dZero As Double = 0.0
    ''' <summary>
    ''' With dZero this makes the (0, 0, -1) point that createPolygons writes after every ring and
    ''' once more at the end of each polygon.
    ''' </summary>
    Protected iMinusOne As Short = -1


#Region "Constructor"


    ''' <summary>
    ''' The three collections start empty and no method here clears them, so a second createTopology
    ''' on the same instance adds to the existing graph, and a repeated segment id makes
    ''' _segDict.Add throw.
    ''' </summary>
    Public Sub New()
        _nDict = New Dictionary(Of String, List(Of clsTopEdge))
        _segDict = New Dictionary(Of Integer, List(Of clsTopPnt))
        _pList = New List(Of clsTopRing)
    End Sub

#End Region

#Region "public methods"


    ''' <summary>
    ''' Returns the negated node count on success (for example -42 for 42 nodes), 1000098 if the
    ''' file is missing, 1000001 on cancel and 1000099 on any read or parse error; positive values
    ''' are therefore errors and negative values are results.
    ''' </summary>
    Public Function createTopology(ByVal binFileName As String, ByRef frmProg As frmRun) As Integer

        Dim ok As Boolean = False
        Dim sReader As FileStream = Nothing
        Dim bReader As BinaryReader = Nothing
        Try
            Dim segID As Integer
            Dim nIDfrom As String
            Dim nIDto As String

            Dim nCount As Integer = 0
            ' Checked before any stream is opened, so the Finally block has nothing to close on
            ' this path.
            If Not File.Exists(binFileName) Then
                nCount = 1000098
                Return nCount
            End If
            Dim fInfo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(binFileName)
            Dim fLength As Long = fInfo.Length
            sReader = New FileStream(binFileName, FileMode.Open, FileAccess.Read)
            bReader = New BinaryReader(sReader)
            Dim bytesRead As Long = 0
            If Not frmProg Is Nothing Then
                ok = True
            End If
            Dim nDots As Integer
            Dim stepString As Integer
            Dim step2 As Integer
            Dim lastProgressStep As Integer
            Dim stepNow As Integer
            If ok Then
                ' Progress here is measured in percent of bytes read, so the file length sets the
                ' step values that initStep and the loop below use.
                dz(CInt(fLength), stepString, step2)
                frmProg.initStep(mod_resource.getString(7772), "", 0, stepString, step2)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()

            End If
            Do While bytesRead < fLength
                If ok Then
                    ' Integer percent of the file consumed so far; the form is only touched when
                    ' this has moved at least step2 past the last reported step.
                    stepNow = CInt(bytesRead * 100 \ fLength)
                    If stepNow - lastProgressStep >= step2 Then
                        If frmProg.cancelPressed Then
                            ET_WriteLogEntry(mod_resource.getString(3897), mod_resource.getString(7811), False)
                            Return 1000001
                        Else
                            ' Rounds down to a multiple of step2, e.g. step2 = 5 and stepNow = 37
                            ' gives 35, so reported steps stay on the step grid.
                            lastProgressStep = stepNow \ step2 * step2
                            frmProg.progressMessage = lastProgressStep.ToString + mod_resource.getString(4341)
                            frmProg.updateProgress("", "", lastProgressStep)
                        End If
                    End If
                End If
                ' Each record is an Int32 segment id and an Int32 point count followed by that
                ' many points of Double x, Double y and Int16 type, 18 bytes each; bytesRead
                ' tracks this to stop at the file length.
                segID = bReader.ReadInt32
                nDots = bReader.ReadInt32
                bytesRead += 8
                Dim segPnts As New List(Of clsTopPnt)
                Dim xIn As Double
                Dim yIn As Double
                Dim pType As Short
                Dim i As Integer
                ' A count of zero or a negative count reads no points, which leaves segPnts empty
                ' and makes segPnts(0) below throw, ending in 1000099.
                For i = 0 To nDots - 1
                    xIn = bReader.ReadDouble
                    yIn = bReader.ReadDouble
                    pType = bReader.ReadInt16
                    bytesRead += 18
                    ' A point is kept unless x and y are both zero and pType is -1. (0,
                    ' 0, -1) is the separator that createPolygons writes.
                    If Not ((xIn = 0) And (yIn = 0) And (pType = -1)) Then
                        segPnts.Add(New clsTopPnt(xIn, yIn, pType))
                    End If
                Next
                ' Nodes are identified by the text of their coordinates, so two ends join only
                ' when x and y print identically; the first and last kept points are the segment's
                ' end nodes.
                nIDfrom = segPnts(0).x.ToString + mod_resource.getString(5392) + segPnts(0).y.ToString
                nIDto = segPnts(segPnts.Count - 1).x.ToString + mod_resource.getString(5392) + segPnts(segPnts.Count - 1).y.ToString
                ' Dictionary.Add throws on a repeated segment id, which ends the whole load with
                ' 1000099.
                _segDict.Add(segID, segPnts)
                ' e1 runs first point to last (edgeDirection True) and e2 runs last to first
                ' (False); each names the other as twinE, which removeDangle and the ring walk
                ' rely on to reach the opposite side of a segment.
                Dim e1 As New clsTopEdge(nIDfrom, nIDto, segID)
                Dim e2 As New clsTopEdge(nIDto, nIDfrom, segID)
                e1.twinE = e2
                e2.twinE = e1
                e1.edgeDirection = True
                e2.edgeDirection = False
                Dim fList As List(Of clsTopEdge)
                ' Each edge goes into the list of the node it leaves, so a node's list length is
                ' its degree; a segment whose ends coincide puts both twins in one list.
                If _nDict.ContainsKey(nIDfrom) Then
                    fList = _nDict.Item(nIDfrom)
                    fList.Add(e1)
                Else
                    fList = New List(Of clsTopEdge)
                    fList.Add(e1)
                    _nDict.Add(nIDfrom, fList)
                End If
                If _nDict.ContainsKey(nIDto) Then
                    fList = _nDict.Item(nIDto)
                    fList.Add(e2)
                Else
                    fList = New List(Of clsTopEdge)
                    fList.Add(e2)
                    _nDict.Add(nIDto, fList)
                End If
            Loop
            ' Negated so a successful count can never collide with the positive error codes.
            nCount = -_nDict.Count
            Return nCount
        Catch ex As Exception
            ' Any failure, including a truncated record that makes ReadInt32 or ReadDouble throw
            ' at end of stream, is logged and reported as 1000099.
            ET_WriteLogEntry(ex.Message, mod_resource.getString(7846), False)
            Return 1000099
        Finally
            ' Runs on every exit, including the cancel return, so the reader, stream and progress
            ' form are always released or hidden here.
            If Not bReader Is Nothing Then
                bReader.Close()
            End If
            If Not sReader Is Nothing Then
                sReader.Close()
            End If
            If ok Then
                frmProg.Hide()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns -1 on success, 1000001 on cancel and 1000099 on error; step counts are in nodes, not
    ''' percent.
    ''' </summary>
    Public Function removeDangles(ByRef frmProg As frmRun) As Integer

        Dim keyList As New List(Of String)
        Dim ok As Boolean = False
        Try
            If Not frmProg Is Nothing Then
                ok = True
            End If
            Dim stepString As Integer
            Dim step2 As Integer
            If ok Then
                dz(_nDict.Count, stepString, step2)
                frmProg.initStep(mod_resource.getString(7875), "", 0, stepString, step2)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            Dim m As Integer
            Dim ret As Boolean
            m = 0
            ' Nodes of degree 1 start a prune; removeDangle may empty lists of nodes visited
            ' later, which are then skipped because their count is no longer 1.
            For Each kvPair As KeyValuePair(Of String, List(Of clsTopEdge)) In _nDict
                If ok Then
                    If m Mod step2 = 0 Then
                        If frmProg.cancelPressed Then
                            ET_WriteLogEntry(mod_resource.getString(3897), mod_resource.getString(7811), False)
                            Return 1000001
                        Else
                            frmProg.updateProgress("", "", m)
                        End If
                    End If
                End If
                ' A node whose list was emptied from its far end keeps a zero count and is never
                ' queued, so it stays in _nDict with an empty list.
                If kvPair.Value.Count = 1 Then
                    ret = removeDangle(kvPair.Key, keyList)
                End If
                m += 1
            Next
            ' Keys are removed only after the enumeration ends because removing entries from
            ' _nDict while For Each walks it would throw.
            For i As Integer = 0 To keyList.Count - 1
                Dim bRet As Boolean
                bRet = _nDict.Remove(keyList.Item(i))
            Next
            If ok Then
                frmProg.Hide()
            End If
            Return -1
        Catch ex As Exception
            ET_WriteLogEntry(ex.Message, mod_resource.getString(7908), False)
            Return 1000099
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single edge at inKEy together with its twin and segment, queues inKEy for
    ''' removal, and recurses into the far node when that node is left with one edge, so a whole
    ''' chain of dangling segments goes in one call. Returns False if any lookup throws.
    ''' </summary>
    Private Function removeDangle(ByRef inKEy As String, ByRef keyList As List(Of String)) As Boolean
        Try
            Dim fList As List(Of clsTopEdge) = _nDict.Item(inKEy)
            Dim fromE As clsTopEdge
            Dim toE As clsTopEdge
            Dim segID As Integer
            ' Callers only pass nodes with exactly one edge, so item 0 is the dangling edge.
            fromE = fList.Item(0)
            toE = fromE.twinE
            segID = fromE.segmentID
            Dim toKey As String
            Dim toList As List(Of clsTopEdge)
            ' The twin starts at the far end of the segment, so its n1 is the far node's key.
            toKey = toE.n1
            toList = _nDict.Item(toKey)
            Dim bRet As Boolean
            bRet = fList.Remove(fromE)
            bRet = toList.Remove(toE)
            bRet = _segDict.Remove(segID)
            keyList.Add(inKEy)
            ' Example: a chain A-B-C hanging off a junction D; starting at A removes A-B, B drops
            ' to one edge, recursion removes B-C, and C then has its remaining edges to D so the
            ' chain stops. Long chains recurse once per segment.
            If toList.Count = 1 Then
                removeDangle(toKey, keyList)
            End If
            Return True
        Catch ex As Exception
            ' A failure leaves the edges removed so far removed; the caller does not inspect the
            ' result.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs four phases over the graph: orders edges around each node and links them with nextE,
    ''' walks those links into rings, computes each ring's bounding box and orientation, and nests
    ''' clockwise-coded rings into enclosing rings. Returns -1, 1000001 on cancel or 1000099 on
    ''' error.
    ''' </summary>
    Public Function constructPolygons(ByRef frmProg As frmRun) As Integer
        Dim ok As Boolean = False
        Dim a As Double
        Try
            If Not frmProg Is Nothing Then
                ok = True
            End If
            Dim stepString As Integer
            Dim step2 As Integer
            If ok Then
                dz(_nDict.Count, stepString, step2)
                frmProg.initStep(mod_resource.getString(7935), "", 0, stepString, step2)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            Dim m As Integer
            m = 0
            For Each kvPair As KeyValuePair(Of String, List(Of clsTopEdge)) In _nDict
                If ok Then
                    If m Mod step2 = 0 Then
                        If frmProg.cancelPressed Then
                            ET_WriteLogEntry(mod_resource.getString(3897), mod_resource.getString(7811), False)
                            Return 1000001
                        Else
                            frmProg.updateProgress("", "", m)
                        End If
                    End If
                End If
                ' Nodes with one edge get no nextE link, so the ring walk below meets Nothing and
                ' throws unless removeDangles has removed them first.
                If kvPair.Value.Count > 1 Then
                    Dim eList As List(Of clsTopEdge)
                    eList = kvPair.Value
                    For Each e As clsTopEdge In eList
                        Dim segID As Integer
                        segID = e.segmentID
                        Dim pList As List(Of clsTopPnt)       '' points for this edge
                        pList = _segDict.Item(segID)
                        ' An edge with direction True leaves its node at the segment's first
                        ' point, so the angle is taken from points 0 and 1; this needs at least
                        ' two points in the segment or Item(1) throws.
                        If e.edgeDirection Then
                            ' Type 0 means a straight step, so the outgoing angle is simply the
                            ' direction from point 0 to point 1.
                            If pList.Item(1).pType = 0 Then
                                a = Math.Atan2(pList.Item(1).y - pList.Item(0).y, pList.Item(1).x - pList.Item(0).x)
                                e.segAngle = 180.0 * a / Pi
                            ElseIf pList.Item(1).pType = 1 Then
                                ' For arc types the direction from point 1 back to point 0 is
                                ' turned a quarter turn, +90° for type 1 and -90° for type 2,
                                ' giving the tangent at the node.
                                a = Math.Atan2(pList.Item(0).y - pList.Item(1).y, pList.Item(0).x - pList.Item(1).x)
                                ' Keeps the result in (-180°, 180°]: a = 120° would become 210°,
                                ' so 270° is subtracted instead, giving -150°, the same direction.
                                If (a + 0.5 * Pi) > Pi Then
                                    a -= 1.5 * Pi
                                Else
                                    a += 0.5 * Pi
                                End If
                                e.segAngle = 180.0 * a / Pi
                            ElseIf pList.Item(1).pType = 2 Then
                                ' Same wrap in the other direction: a = -120° minus 90° would be
                                ' -210°, so 270° is added, giving 150°.
                                a = Math.Atan2(pList.Item(0).y - pList.Item(1).y, pList.Item(0).x - pList.Item(1).x)
                                If (a - 0.5 * Pi) < -Pi Then
                                    a += 1.5 * Pi
                                Else
                                    a -= 0.5 * Pi
                                End If
                                e.segAngle = 180.0 * a / Pi
                            End If
                        Else
                            ' An edge with direction False leaves its node at the segment's last
                            ' point, so the last two points are used and the quarter-turn signs
                            ' swap because the arc is traversed backwards. Any other type leaves
                            ' segAngle unchanged.
                            If pList.Item(pList.Count - 2).pType = 0 Then
                                a = Math.Atan2(pList.Item(pList.Count - 2).y - pList.Item(pList.Count - 1).y, pList.Item(pList.Count - 2).x - pList.Item(pList.Count - 1).x)
                                e.segAngle = 180.0 * a / Pi
                            ElseIf pList.Item(pList.Count - 2).pType = 1 Then
                                a = Math.Atan2(pList.Item(pList.Count - 1).y - pList.Item(pList.Count - 2).y, pList.Item(pList.Count - 1).x - pList.Item(pList.Count - 2).x)
                                If (a - 0.5 * Pi) < -Pi Then
                                    a += 1.5 * Pi
                                Else
                                    a -= 0.5 * Pi
                                End If
                                e.segAngle = 180.0 * a / Pi
                            ElseIf pList.Item(pList.Count - 2).pType = 2 Then
                                a = Math.Atan2(pList.Item(pList.Count - 1).y - pList.Item(pList.Count - 2).y, pList.Item(pList.Count - 1).x - pList.Item(pList.Count - 2).x)
                                If (a + 0.5 * Pi) > Pi Then
                                    a -= 1.5 * Pi
                                Else
                                    a += 0.5 * Pi
                                End If
                                e.segAngle = 180.0 * a / Pi
                            End If
                        End If
                    Next
                    ' Sorts outgoing edges by ascending angle; List.Sort is not stable, so edges
                    ' with equal angles may come out in either order.
                    Dim compEdge As New EdgeComparer
                    eList.Sort(compEdge)
                    Dim i As Integer
                    ' The edge arriving along the twin of edge i continues with the next edge in
                    ' angle order, wrapping from the last back to the first; following nextE
                    ' therefore turns to the neighbouring edge at every node and traces a closed
                    ' face.
                    For i = 0 To eList.Count - 1
                        Dim fedge As clsTopEdge
                        fedge = eList.Item(i)
                        If i < eList.Count - 1 Then
                            fedge.twinE.nextE = eList.Item(i + 1)
                        Else
                            fedge.twinE.nextE = eList.Item(0)
                        End If
                    Next
                End If
                m += 1
            Next
            If ok Then
                frmProg.Hide()
            End If
            ''       identify rings

            Dim bGoon As Boolean = False
            Dim polyCount As Integer
            polyCount = 0
            If ok Then
                dz(_nDict.Count, stepString, step2)
                frmProg.initStep(mod_resource.getString(7996), "", 0, stepString, step2)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            m = 0
            ' Each unvisited edge starts a walk along nextE back to itself, marking every edge
            ' visited -1; the walk is then cut into rings, and only edges placed into a ring get a
            ' positive polyID.
            For Each kvPair As KeyValuePair(Of String, List(Of clsTopEdge)) In _nDict
                If ok Then
                    If m Mod step2 = 0 Then
                        If frmProg.cancelPressed Then
                            ET_WriteLogEntry(mod_resource.getString(3897), mod_resource.getString(7811), False)
                            Return 1000001
                        Else
                            frmProg.updateProgress("", "", m)
                        End If
                    End If
                End If
                Dim eList As List(Of clsTopEdge)
                eList = kvPair.Value
                For Each e As clsTopEdge In eList
                    ' Edges already walked hold -1 or a ring number, so only edges still at 0
                    ' start a new walk.
                    If Not e.polyID = 0 Then
                        Continue For
                    End If
                    Dim en As clsTopEdge
                    en = e
                    bGoon = True
                    Dim elistToMark As New List(Of clsTopEdge)
                    ' The walk relies on every nextE chain closing back on e; an edge reached with
                    ' no nextE throws and ends the method with 1000099.
                    Do While bGoon
                        en.polyID = -1
                        elistToMark.Add(en)
                        en = en.nextE
                        If en Is e Then
                            bGoon = False
                        End If
                    Loop
                    ''       polygon has to have segments with consistent starting and ending node
                    Dim sList As New List(Of clsTopEdge)
                    ' Runs of kept edges keyed by the end node of their last edge, so a later run
                    ' starting at that node can be appended to the same list.
                    Dim currentList As New Dictionary(Of String, List(Of clsTopEdge))
                    Dim bCur As Boolean
                    bCur = False
                    If elistToMark.Count > 0 Then
                        Do While elistToMark.Count > 0
                            Dim enne As clsTopEdge
                            enne = elistToMark.Item(0)
                            ' An edge whose twin was also walked this pass, or was dropped
                            ' earlier, is a two-sided edge such as a bridge; it breaks the current
                            ' run and is left out of every ring, keeping its -1.
                            If Not enne.twinE.polyID = -1 Then
                                If bCur Then
                                    sList.Add(enne)
                                Else
                                    ' twinE.n2 equals this edge's start node, so this finds a
                                    ' stored run that ends where the new run begins and continues
                                    ' that list.
                                    If currentList.ContainsKey(enne.twinE.n2) Then
                                        sList = currentList.Item(enne.twinE.n2)
                                        Dim bRet As Boolean
                                        bRet = currentList.Remove(enne.twinE.n2)
                                        sList.Add(enne)
                                        bCur = True
                                    Else
                                        sList = New List(Of clsTopEdge)
                                        sList.Add(enne)
                                        bCur = True
                                    End If
                                End If
                                elistToMark.RemoveAt(0)
                            Else
                                ' Closes the run at the first dropped edge and stores it under its
                                ' end node; Dictionary.Add throws if another stored run already
                                ' ends there.
                                If bCur Then
                                    currentList.Add(sList.Item(sList.Count - 1).n2, sList)
                                    sList = New List(Of clsTopEdge)
                                    bCur = False
                                End If
                                elistToMark.RemoveAt(0)
                            End If
                        Loop
                        ' The run still open when the walk ends is stored only if no run already
                        ' ends at the same node.
                        If sList.Count > 0 Then
                            If Not currentList.ContainsKey(sList.Item(sList.Count - 1).n2) Then
                                currentList.Add(sList.Item(sList.Count - 1).n2, sList)
                            End If
                        End If

                    End If
                    ' Each stored run becomes one ring: it gets the next number, its first edge
                    ' becomes the ring's start edge, and its nextE links are reset to cycle only
                    ' through the run, which cuts the dropped edges out of the ring.
                    For Each kv As KeyValuePair(Of String, List(Of clsTopEdge)) In currentList
                        sList = kv.Value
                        polyCount += 1
                        _pList.Add(New clsTopRing(polyCount, sList.Item(0)))
                        For k As Integer = 0 To sList.Count - 1
                            Dim pedge As clsTopEdge
                            pedge = sList.Item(k)
                            pedge.polyID = polyCount
                            If k < sList.Count - 1 Then
                                pedge.nextE = sList.Item(k + 1)
                            Else
                                pedge.nextE = sList.Item(0)
                            End If
                        Next
                    Next
                Next
                m += 1
            Next

            If ok Then
                frmProg.Hide()
            End If
            If ok Then
                dz(_pList.Count, stepString, step2)
                frmProg.initStep(mod_resource.getString(8057), "", 0, stepString, step2)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            ' Third phase: rebuild each ring's coordinates in walking order to get its bounding
            ' box and an orientation code from three neighbouring points at its top.
            Dim pntList As New List(Of clsTopPnt)
            m = 0
            Dim cwCount As Integer
            Dim ccwCount As Integer
            Dim colCount As Integer
            cwCount = 0
            ccwCount = 0
            colCount = 0
            For Each fpoly As clsTopRing In _pList
                If ok Then
                    If m Mod step2 = 0 Then
                        If frmProg.cancelPressed Then
                            ET_WriteLogEntry(mod_resource.getString(3897), mod_resource.getString(7811), False)
                            Return 1000001
                        Else
                            frmProg.updateProgress("", "", m)
                        End If
                    End If
                End If
                Dim fedge As clsTopEdge
                Dim cedge As clsTopEdge
                fedge = fpoly.startEdge
                cedge = fedge
                pntList = New List(Of clsTopPnt)
                bGoon = True
                ' Walks the ring once from its start edge, taking each segment's points forwards
                ' or backwards according to edgeDirection.
                Do While bGoon
                    Dim pntArray As List(Of clsTopPnt)
                    pntArray = _segDict.Item(cedge.segmentID)
                    If cedge.edgeDirection Then
                        For k As Integer = 0 To pntArray.Count - 1
                            If pntList.Count > 0 Then
                                ' Consecutive segments share their node point, so a point equal to
                                ' the last collected one is skipped to avoid a zero-length step.
                                If (pntArray(k).x = pntList(pntList.Count - 1).x) And (pntArray(k).y = pntList(pntList.Count - 1).y) Then
                                    Continue For
                                End If
                                If pntArray(k).pType = 0 Then
                                    pntList.Add(pntArray(k))
                                Else
                                    ' Arc-typed points are passed with their neighbours and the
                                    ' edge direction to addArcPoints, which adds to pntList; a
                                    ' type other than 0 at the first or last index would make k-1
                                    ' or k+1 out of range.
                                    addArcPoints(pntList, pntArray(k), pntArray(k - 1), pntArray(k + 1), cedge.edgeDirection)
                                End If
                            Else
                                If pntArray(k).pType = 0 Then
                                    pntList.Add(pntArray(k))
                                Else
                                    Dim ret As Integer
                                    ret = addArcPoints(pntList, pntArray(k), pntArray(k - 1), pntArray(k + 1), cedge.edgeDirection)
                                End If
                            End If
                        Next
                    Else
                        ' Reversed edges are read from the last point to the first so the
                        ' coordinates follow the ring's walking direction.
                        For k As Integer = pntArray.Count - 1 To 0 Step -1
                            If pntList.Count > 0 Then
                                If (pntArray(k).x = pntList(pntList.Count - 1).x) And (pntArray(k).y = pntList(pntList.Count - 1).y) Then
                                    Continue For
                                End If
                                If pntArray(k).pType = 0 Then
                                    pntList.Add(pntArray(k))
                                Else
                                    addArcPoints(pntList, pntArray(k), pntArray(k - 1), pntArray(k + 1), cedge.edgeDirection)
                                End If
                            Else
                                If pntArray(k).pType = 0 Then
                                    pntList.Add(pntArray(k))
                                Else
                                    Dim ret As Integer
                                    ret = addArcPoints(pntList, pntArray(k), pntArray(k - 1), pntArray(k + 1), cedge.edgeDirection)
                                End If
                            End If
                        Next
                    End If
                    cedge = cedge.nextE
                    If cedge Is fedge Then
                        bGoon = False
                    End If
                Loop
                ' The ring ends on its starting point, so the repeat is dropped before neighbours
                ' are looked up cyclically.
                If pntList(0).x = pntList(pntList.Count - 1).x And pntList(0).y = pntList(pntList.Count - 1).y Then
                    pntList.RemoveAt(pntList.Count - 1)
                End If
                Dim leftMostIndex As Integer
                Dim lowestIndex As Integer
                Dim highestIndex As Integer
                Dim xMin As Double
                Dim xMax As Double
                Dim yMin As Double
                Dim yMax As Double
                xMin = pntList(0).x
                xMax = pntList(0).x
                yMin = pntList(0).y
                yMax = pntList(0).y
                leftMostIndex = 0
                ' leftMostIndex becomes the first point whose y is strictly above every earlier y,
                ' i.e. the first topmost point; the same pass collects the bounding box.
                For k As Integer = 0 To pntList.Count - 1
                    Dim e As clsTopPnt
                    e = pntList(k)
                    If e.y > yMax Then
                        leftMostIndex = k
                    End If
                    xMin = Math.Min(xMin, e.x)
                    xMax = Math.Max(xMax, e.x)
                    yMin = Math.Min(yMin, e.y)
                    yMax = Math.Max(yMax, e.y)
                Next k
                ' The point before the top one becomes highestIndex and the point after it
                ' lowestIndex, both wrapping around the ring.
                highestIndex = leftMostIndex
                highestIndex -= 1
                If highestIndex < 0 Then
                    highestIndex = pntList.Count - 1
                End If
                lowestIndex = leftMostIndex
                ' If the preceding point is level with the top point, lowestIndex advances past
                ' all following points at that same y. Example: ring (0,3),(0,0),(2,0),(2,3) has
                ' top index 0, highestIndex 3 at the same y, so lowestIndex moves to 1.
                If pntList(highestIndex).y = pntList(leftMostIndex).y Then
                    Do
                        lowestIndex = (lowestIndex + 1) Mod pntList.Count
                    Loop While pntList(leftMostIndex).y = pntList(lowestIndex).y And Not lowestIndex = leftMostIndex
                Else
                    lowestIndex += 1
                    If lowestIndex > pntList.Count - 1 Then
                        lowestIndex = 0
                    End If
                End If
                fpoly.xMin = xMin
                fpoly.xMax = xMax
                fpoly.yMin = yMin
                fpoly.yMax = yMax

                ' Avoids handing orientation the same point twice when the search wrapped onto
                ' highestIndex.
                If lowestIndex = highestIndex Then
                    lowestIndex -= 1
                    If lowestIndex < 0 Then
                        lowestIndex = pntList.Count - 1
                    End If
                End If
                Dim iorient As Integer
                ' The code from orientation is stored on the ring: 1 and -1 are tallied separately
                ' and every other value counts as collinear; createPolygons writes only -1 rings
                ' and the next phase nests only 1 rings.
                iorient = orientation(pntList(highestIndex), pntList(leftMostIndex), pntList(lowestIndex))
                fpoly.ringOrientation = iorient
                If iorient = 1 Then
                    cwCount += 1
                ElseIf iorient = -1 Then
                    ccwCount += 1
                Else
                    colCount += 1
                End If
                m += 1
            Next

            If ok Then
                frmProg.Hide()
            End If

            ' defining outer and inner rings

            If ok Then
                dz(_pList.Count, stepString, step2)
                frmProg.initStep(mod_resource.getString(8118), "", 0, stepString, step2)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            m = 0
            Dim countRing As Integer = 0
            Dim countConsistent As Integer = 0
            Dim foundPoly As clsTopRing
            For Each fpoly As clsTopRing In _pList
                If ok Then
                    If m Mod step2 = 0 Then
                        If frmProg.cancelPressed Then
                            ET_WriteLogEntry(mod_resource.getString(3897), mod_resource.getString(7811), False)
                            Return 1000001
                        Else
                            frmProg.updateProgress("", "", m)
                        End If
                    End If
                End If
                ' Fourth phase: each ring coded 1 is offered to findFirstContaining, which records
                ' it as an inner ring of the first enclosing -1 ring it finds; rings with no
                ' enclosing ring are left unattached.
                If fpoly.ringOrientation = 1 Then

                    foundPoly = findFirstContaining(fpoly)
                    countRing += 1
                    If Not foundPoly Is Nothing Then
                        countConsistent += 1
                    End If
                End If
                m += 1
            Next
            If ok Then
                frmProg.Hide()
            End If

            Return -1
        Catch ex As Exception
            ET_WriteLogEntry(ex.Message, mod_resource.getString(7811), False)
            Return 1000099
        End Try

    End Function


    ''' <summary>
    ''' Writes an Int32 count of -1 rings, then for each such ring an Int32 point count and its
    ''' points, outer boundary first and then each attached inner ring, each boundary followed by a
    ''' (0, 0, -1) point. Returns -1, 1000001 on cancel or 1000099 on error.
    ''' </summary>
    Public Function createPolygons(ByVal outFileName As String, ByRef frmProg As frmRun) As Integer
        Dim ok As Boolean
        ' The file is created before the Try, so a failure to open it propagates to the caller
        ' instead of returning 1000099.
        Dim bWriter As New BinaryWriter(File.Open(outFileName, FileMode.Create))
        Dim stepString As Integer
        Dim step2 As Integer
        Dim aSeg As New List(Of clsTopPnt)
        Dim pList As New List(Of clsTopPnt)
        Dim notYetLeft As Boolean = False
        Dim outerRingCount As Integer
        outerRingCount = 0
        ok = Not frmProg Is Nothing
        Try
            ' The header count must equal the number of records written below, so both loops
            ' select rings by the same ringOrientation = -1 test.
            For Each ring As clsTopRing In _pList
                If ring.ringOrientation = -1 Then           ' outer ring
                    outerRingCount += 1
                End If
            Next
            ' The header count goes out first, before any record.
            bWriter.Write(outerRingCount)
            If ok Then
                dz(_pList.Count, stepString, step2)
                frmProg.initStep(mod_resource.getString(8179), "", 0, stepString, step2)
                frmProg.Show()
                System.Windows.Forms.Application.DoEvents()
            End If
            Dim i As Integer
            Dim m As Integer
            m = 0
            i = 0
            For Each ring As clsTopRing In _pList
                If ok Then
                    If m Mod step2 = 0 Then
                        If frmProg.cancelPressed Then
                            ET_WriteLogEntry(mod_resource.getString(3897), mod_resource.getString(8240), False)
                            Return 1000001
                        Else
                            frmProg.updateProgress("", "", m)
                        End If
                    End If
                End If
                pList.Clear()
                aSeg.Clear()
                ' Only -1 rings produce a record; rings coded 1 are written solely through the
                ' innerRingList of the ring they were attached to.
                If ring.ringOrientation = -1 Then           ' outer ring
                    Dim fedge As clsTopEdge
                    Dim cedge As clsTopEdge
                    fedge = ring.startEdge
                    cedge = fedge
                    notYetLeft = True
                    Dim containsArc As Boolean
                    containsArc = False
                    Do While notYetLeft
                        Dim segPoints As List(Of clsTopPnt)
                        segPoints = _segDict.Item(cedge.segmentID)
                        ' Forward edges copy their points unchanged, skipping a point that repeats
                        ' the last one collected.
                        If cedge.edgeDirection Then
                            For j As Integer = 0 To segPoints.Count - 1
                                If aSeg.Count > 0 Then
                                    If (segPoints(j).x = aSeg(aSeg.Count - 1).x) And (segPoints(j).y = aSeg(aSeg.Count - 1).y) Then
                                        Continue For
                                    Else
                                        aSeg.Add(segPoints(j))
                                        If Not segPoints(j).pType = 0 Then
                                            containsArc = True
                                        End If
                                    End If
                                Else
                                    aSeg.Add(segPoints(j))
                                    If Not segPoints(j).pType = 0 Then
                                        containsArc = True
                                    End If
                                End If
                            Next
                        Else
                            ' Reversed edges are read last to first, and arc types 1 and 2 are
                            ' swapped on fresh point objects so the arc's turning sense still
                            ' matches the reversed order; the shared points in _segDict keep their
                            ' original types.
                            For j As Integer = segPoints.Count - 1 To 0 Step -1
                                If aSeg.Count > 0 Then
                                    If (segPoints(j).x = aSeg(aSeg.Count - 1).x) And (segPoints(j).y = aSeg(aSeg.Count - 1).y) Then
                                        Continue For
                                    Else
                                        If segPoints(j).pType = 0 Then
                                            aSeg.Add(segPoints(j))
                                        Else
                                            containsArc = True
                                            If segPoints(j).pType = 1 Then
                                                Dim p1 As New clsTopPnt(segPoints(j).x, segPoints(j).y, 2)
                                                aSeg.Add(p1)
                                            ElseIf segPoints(j).pType = 2 Then
                                                Dim p2 As New clsTopPnt(segPoints(j).x, segPoints(j).y, 1)
                                                aSeg.Add(p2)
                                            End If
                                        End If
                                    End If
                                Else
                                    If segPoints(j).pType = 0 Then
                                        aSeg.Add(segPoints(j))
                                    Else
                                        containsArc = True
                                        If segPoints(j).pType = 1 Then
                                            Dim p1 As New clsTopPnt(segPoints(j).x, segPoints(j).y, 2)
                                            aSeg.Add(p1)
                                        ElseIf segPoints(j).pType = 2 Then
                                            Dim p2 As New clsTopPnt(segPoints(j).x, segPoints(j).y, 1)
                                            aSeg.Add(p2)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        cedge = cedge.nextE
                        If cedge Is fedge Then
                            notYetLeft = False
                        End If
                    Loop

                    ' now in directional order

                    For j As Integer = 0 To aSeg.Count - 1
                        pList.Add(aSeg(j))
                    Next
                    ' Separator after the outer boundary; the same point closes each inner
                    ' boundary below.
                    pList.Add(New clsTopPnt(dZero, dZero, iMinusOne))
                    ' Inner rings are walked exactly as the outer one, and each ends with its own
                    ' separator.
                    If ring.innerRingList.Count > 0 Then
                        For Each iring As clsTopRing In ring.innerRingList
                            aSeg.Clear()
                            containsArc = False
                            fedge = iring.startEdge
                            cedge = fedge
                            notYetLeft = True
                            Do While notYetLeft
                                Dim segPoints As List(Of clsTopPnt)
                                segPoints = _segDict.Item(cedge.segmentID)
                                If cedge.edgeDirection Then
                                    For j As Integer = 0 To segPoints.Count - 1
                                        If aSeg.Count > 0 Then
                                            If (segPoints(j).x = aSeg(aSeg.Count - 1).x) And (segPoints(j).y = aSeg(aSeg.Count - 1).y) Then
                                                Continue For
                                            Else
                                                aSeg.Add(segPoints(j))
                                                If Not segPoints(j).pType = 0 Then
                                                    containsArc = True
                                                End If
                                            End If
                                        Else
                                            aSeg.Add(segPoints(j))
                                            If Not segPoints(j).pType = 0 Then
                                                containsArc = True
                                            End If
                                        End If
                                    Next
                                Else
                                    For j As Integer = segPoints.Count - 1 To 0 Step -1
                                        If aSeg.Count > 0 Then
                                            If (segPoints(j).x = aSeg(aSeg.Count - 1).x) And (segPoints(j).y = aSeg(aSeg.Count - 1).y) Then
                                                Continue For
                                            Else
                                                If segPoints(j).pType = 0 Then
                                                    aSeg.Add(segPoints(j))
                                                Else
                                                    containsArc = True
                                                    If segPoints(j).pType = 1 Then
                                                        Dim p1 As New clsTopPnt(segPoints(j).x, segPoints(j).y, 2)
                                                        aSeg.Add(p1)
                                                    ElseIf segPoints(j).pType = 2 Then
                                                        Dim p2 As New clsTopPnt(segPoints(j).x, segPoints(j).y, 1)
                                                        aSeg.Add(p2)
                                                    End If
                                                End If
                                            End If
                                        Else
                                            If segPoints(j).pType = 0 Then
                                                aSeg.Add(segPoints(j))
                                            Else
                                                containsArc = True
                                                If segPoints(j).pType = 1 Then
                                                    Dim p1 As New clsTopPnt(segPoints(j).x, segPoints(j).y, 2)
                                                    aSeg.Add(p1)
                                                ElseIf segPoints(j).pType = 2 Then
                                                    Dim p2 As New clsTopPnt(segPoints(j).x, segPoints(j).y, 1)
                                                    aSeg.Add(p2)
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                                cedge = cedge.nextE
                                If cedge Is fedge Then
                                    notYetLeft = False
                                End If
                            Loop

                            For j As Integer = 0 To aSeg.Count - 1
                                pList.Add(aSeg(j))
                            Next
                            pList.Add(New clsTopPnt(dZero, dZero, iMinusOne))
                        Next
                    End If

                    ' A further separator ends the polygon, so every record finishes with two (0,
                    ' 0, -1) points in a row.
                    pList.Add(New clsTopPnt(dZero, dZero, iMinusOne))
                    ' The point count includes all separators, letting a reader fetch the record
                    ' as count × (x, y, type).
                    bWriter.Write(pList.Count)
                    For j As Integer = 0 To pList.Count - 1
                        bWriter.Write(pList(j).x)
                        bWriter.Write(pList(j).y)
                        bWriter.Write(pList(j).pType)
                    Next
                    i += 1
                End If
                m += 1
            Next

            If ok Then
                frmProg.Hide()
            End If
            Return -1
        Catch ex As Exception
            ET_WriteLogEntry(ex.Message, mod_resource.getString(8269), False)
            Return 1000099
        Finally
            ' Runs on every exit, including cancel and errors inside the loop, so the output file
            ' is always closed, possibly holding a partial record.
            bWriter.Close()
        End Try
    End Function

#End Region

#Region "private methods"

    ''' <summary>
    ''' Looks for the ring that encloses inRing: -1 rings whose extent strictly contains inRing's
    ''' extent become candidates, tried from small to large extent; the first one whose contains
    ''' test accepts inRing's start point receives inRing in its innerRingList and is returned.
    ''' Returns Nothing if no candidate matches or on any error.
    ''' </summary>
    Private Function findFirstContaining(ByRef inRing As clsTopRing) As clsTopRing
        Dim foundRing As clsTopRing = Nothing
        Dim ringList As New List(Of clsTopRing)
        Dim bInserted As Boolean = False
        Try
            For Each oRing As clsTopRing In _pList
                If oRing.ringOrientation = -1 Then
                    ' All four comparisons are strict, so a ring whose extent touches inRing's
                    ' extent on any side is not a candidate.
                    If oRing.xMin < inRing.xMin And oRing.xMax > inRing.xMax And oRing.yMin < inRing.yMin And oRing.yMax > inRing.yMax Then
                        bInserted = False
                        ' A candidate is inserted ahead of larger-extent entries so that tighter
                        ' enclosing rings are tested first; if none is larger it is appended.
                        For k As Integer = 0 To ringList.Count - 1
                            If oRing.extentArea < ringList(k).extentArea Then
                                ringList.Insert(k, oRing)
                                bInserted = True
                            End If
                        Next
                        If Not bInserted Then
                            ringList.Add(oRing)
                        End If
                    End If
                End If
            Next
            ' The first point of the start edge's segment is a node of inRing whichever way that
            ' edge runs, so it serves as the test point.
            Dim startPnt As clsTopPnt
            startPnt = _segDict.Item(inRing.startEdge.segmentID)(0)
            For Each cRing As clsTopRing In ringList
                ' Only the first ring that accepts the point gets inRing, so a ring is attached to
                ' at most one enclosing ring per call.
                If cRing.contains(startPnt, _segDict) Then
                    foundRing = cRing
                    foundRing.innerRingList.Add(inRing)
                    Exit For
                End If
            Next
            Return foundRing
        Catch ex As Exception
            ' Any lookup or containment failure is treated as no enclosing ring, which leaves
            ' inRing unattached.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Orders edges by ascending segAngle so the edges leaving a node can be linked in angular
    ''' order.
    ''' </summary>
    Friend Class EdgeComparer
        Implements IComparer(Of clsTopEdge)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns 0 for equal angles, -1 when e1's angle is smaller and 1 otherwise; angles are
        ''' degrees in (-180, 180].
        ''' </summary>
        Public Function Compare(ByVal e1 As clsTopEdge, ByVal e2 As clsTopEdge) As Integer Implements IComparer(Of clsTopEdge).Compare
            If e1.segAngle = e2.segAngle Then
                Return 0
            End If
            If e1.segAngle < e2.segAngle Then
                Return -1
            End If
            Return 1
        End Function
    End Class

#End Region


End Class
