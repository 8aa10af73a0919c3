' Builds a planar polygon topology from a binary file of line segments and writes the resulting
' polygons to another binary file. createTopology reads each segment into _segDict and adds a pair
' of opposite directed edges under its two end nodes in _nDict. removeDangles strips segments that
' end at a node with no other segment. constructPolygons links the edges around each node, walks
' closed rings into _pList, sets their extents and orientation, and attaches holes to outer rings.
' All later methods work on the dictionaries that createTopology fills, so it runs first, and
' createPolygons writes only rings that constructPolygons has classified.
Option Strict Off
Option Explicit On

Imports System.IO
Imports ETSCommonApp
Imports App.Rasters

Namespace DormeRia

  Public Class clsTopology
    ''' <summary>
    ''' Maps a node key (the node's x and y text joined by TextConstants.KEY_TEXT_DELIM) to the
    ''' directed edges that leave that node; each edge's n1 equals the key.
    ''' </summary>
    Protected _nDict As Dictionary(Of String, List(Of clsTopEdge))
    ''' <summary>
    ''' Maps a segment ID to its ordered point list as read from the input file; both directed edges
    ''' of a segment read their geometry from here through segmentID.
    ''' </summary>
    Protected _segDict As Dictionary(Of Integer, List(Of clsTopPnt))
    ''' <summary>
    ''' Rings found by constructPolygons, numbered from 1 in discovery order; createPolygons writes
    ''' the ones with orientation -1 and hangs their holes after them.
    ''' </summary>
    Protected _pList As List(Of clsTopRing)
    Protected _notANumber As Single

    ''' <summary>
    ''' 4 * Atan(1) is π, because Atan(1) is π/4; it is used to turn Atan2 radians into degrees and
    ''' for the quarter-turn offsets of arc tangents.
    ''' </summary>
    Protected Pi As Double = 4 * Math.Atan(1)
    ''' <summary>
    ''' These two values build the (0, 0, -1) separator point that createPolygons writes after each
    ''' ring.
    ''' </summary>
    Protected dZero As Double = 0
    Protected iMinusOne As Short = -1


    Public Sub New()
      _nDict = New Dictionary(Of String, List(Of clsTopEdge))
      _segDict = New Dictionary(Of Integer, List(Of clsTopPnt))
      _pList = New List(Of clsTopRing)
    End Sub

    ''' <summary>
    ''' Creates the topology based on the exported binary file
    ''' </summary>
    Public Function createTopology(ByVal binFileName As String, ByRef frmProg As frmRun) As Integer

      ' Reads the file as a sequence of records, one per segment, and builds both dictionaries. It
      ' returns the negative node count on success, so 250 distinct nodes give -250. The
      ' non-negative codes mark cancel, a missing file and a parse failure.
      Dim binStream As FileStream = Nothing
      Dim binReader As BinaryReader = Nothing

      Dim lenFile, lenArray As Long
      Dim pc As Integer
      Dim ct As Integer = 0

      Dim pStep As Integer = 1
      Dim lastUpdate As Integer
      Dim showProg As Boolean = False
      Dim recordValue, segmentID, recordLength, i As Integer
      Dim x, y As Double
      Dim pType As Short
      Dim n0, n1 As String
      Dim s01, s10 As clsTopEdge
      Dim eList As List(Of clsTopEdge)
      Dim spList As List(Of clsTopPnt)

      Try
        recordValue = 0

        ' A missing file skips all reading and returns its own code straight away, with no
        ' exception and no log entry.
        If System.IO.File.Exists(binFileName) Then

          Dim binFile As FileInfo = My.Computer.FileSystem.GetFileInfo(binFileName)
          lenFile = binFile.Length

          binStream = New FileStream(binFileName, FileMode.Open, FileAccess.Read)
          binReader = New BinaryReader(binStream)
          lenArray = 0

          If Not frmProg Is Nothing Then
            showProg = True
          End If

          If showProg Then
            ' The step comes from the file length in bytes, because progress below is measured by
            ' the bytes consumed so far.
            Call Utilities.getStep(CInt(lenFile), pc, pStep)
            frmProg.initStep(My.Resources.strETGFLW, "", 0, pc, pStep)
            frmProg.Show()
            Windows.Forms.Application.DoEvents()
          End If

          ' lenArray counts the bytes consumed in the same sizes that are read, so the loop stops
          ' exactly at the end of a well-formed file. A truncated last record makes a read throw
          ' and lands in the Catch.
          While lenArray < lenFile

            If showProg Then
              ' ct is the percentage of bytes read. lastUpdate is rounded down to a multiple of
              ' pStep, so with pStep 5 and ct 13 the bar shows 10 and moves again only at 15.
              ct = lenArray * 100 \ lenFile
              If ct - lastUpdate >= pStep Then
                If frmProg.cancelPressed Then
                  Utilities.ETR_WriteLogEntry(TextConstants.ERR_FuncCancel, My.Resources.strETGFLWTopology, False)
                  Return 1000001  'function was canceled by the user
                Else
                  lastUpdate = (ct \ pStep) * pStep
                  frmProg.progressMessage = lastUpdate.ToString & My.Resources.strPctComplete
                  frmProg.updateProgress("", "", lastUpdate)
                End If
              End If
            End If

            ' Record header: Int32 segment ID, then Int32 point count, 8 bytes in all.
            segmentID = binReader.ReadInt32()
            recordLength = binReader.ReadInt32()

            lenArray += 8

            spList = New List(Of clsTopPnt)
            For i = 0 To recordLength - 1
              x = binReader.ReadDouble
              y = binReader.ReadDouble
              pType = binReader.ReadInt16

              ' Each point takes 18 bytes: Double x (8), Double y (8) and Int16 type (2).
              lenArray += 18

              ' A point is kept only if its type is not -1. This drops the (0, 0, -1) separators
              ' that createPolygons writes.
              If pType <> -1 Then
                spList.Add(New clsTopPnt(x, y, pType))
              End If
            Next

            ' The nodes are the first and last kept points, keyed by their text form. Two ends
            ' join only when their ToString output matches exactly. A record whose points are all
            ' separators leaves spList empty, and spList(0) then throws into the Catch.
            n0 = spList(0).x.ToString & TextConstants.KEY_TEXT_DELIM & spList(0).y.ToString
            n1 = spList(spList.Count - 1).x.ToString & TextConstants.KEY_TEXT_DELIM & spList(spList.Count - 1).y.ToString
            ' A repeated segment ID makes Add throw, which aborts the whole read through the
            ' Catch.
            _segDict.Add(segmentID, spList)

            ' Each segment yields two twin edges: s01 runs first point to last point with
            ' edgeDirection True, and s10 runs back with False. Later code uses edgeDirection to
            ' decide whether to read the segment's points forward or backward.
            s01 = New clsTopEdge(n0, n1, segmentID)
            s10 = New clsTopEdge(n1, n0, segmentID)
            s01.twinE = s10
            s10.twinE = s01
            s01.edgeDirection = True
            s10.edgeDirection = False

            ' Each edge is filed under its own start node, so a node's list holds exactly the
            ' edges leaving it. A closed segment whose ends coincide puts both twins under the
            ' same key.
            If _nDict.ContainsKey(n0) Then
              eList = _nDict.Item(n0)
              eList.Add(s01)
            Else
              eList = New List(Of clsTopEdge)
              eList.Add(s01)
              _nDict.Add(n0, eList)
            End If


            If _nDict.ContainsKey(n1) Then
              eList = _nDict.Item(n1)
              eList.Add(s10)
            Else
              eList = New List(Of clsTopEdge)
              eList.Add(s10)
              _nDict.Add(n1, eList)
            End If
          End While

          ' Negating the count keeps success results at zero or below, apart from the positive
          ' status codes.
          recordValue = -_nDict.Count

        Else
          recordValue = 1000098   'Non-existent ETG binary file
        End If

        Return recordValue

      Catch exc As Exception
        Utilities.ETR_WriteLogEntry(exc.Message, My.Resources.strETGFLWReading, False)
        Return 1000099 'Error parsing ETG Binary File
      Finally
        If Not binReader Is Nothing Then
          binReader.Close()
        End If
        If Not binStream Is Nothing Then
          binStream.Close()
        End If
        If showProg Then
          frmProg.Hide()
        End If
      End Try

    End Function

    ''' <summary>
    ''' Function to iterate through the nodal network and remove dangling line segments. 
    ''' </summary>
    Public Function removeDangles(ByRef frmProg As frmRun) As Integer
      ' Drives the recursive pruning in iterRemoveDangleSeg from every node that has exactly one
      ' leaving edge, then deletes the pruned node keys from _nDict. It returns -1 on success.
      Dim pc, i As Integer
      Dim pStep As Integer = 1
      Dim ct As Long
      Dim removeList As New List(Of String)
      Dim showProgress As Boolean = False
      Dim removed As Boolean

      Try

        If Not frmProg Is Nothing Then
          showProgress = True
        End If
        If showProgress Then
          Call Utilities.getStep(_nDict.Count, pc, pStep)

          frmProg.initStep(My.Resources.strETGFLWRemovingDangles, "", 0, pc, pStep)
          frmProg.Show()
          Windows.Forms.Application.DoEvents()
        End If

        ct = 0
        ' Only the edge lists are changed inside this loop. The node keys go into removeList,
        ' because removing a key from _nDict while it is being enumerated would throw.
        For Each nodeKV As KeyValuePair(Of String, List(Of clsTopEdge)) In _nDict
          If showProgress Then
            If (ct Mod pStep = 0) Then
              If frmProg.cancelPressed Then
                Utilities.ETR_WriteLogEntry(TextConstants.ERR_FuncCancel, My.Resources.strETGFLWTopology, False)
                Return 1000001  'function was canceled by the user
              End If
              frmProg.updateProgress("", "", CInt(ct))
            End If
          End If

          ' Nodes already emptied by an earlier recursive chain now have Count 0 and are not
          ' visited again. A node left with zero edges stays in _nDict with an empty list, because
          ' only nodes that entered the recursion with one edge are recorded.
          If nodeKV.Value.Count = 1 Then
            removed = iterRemoveDangleSeg(nodeKV.Key, removeList)
          End If
          ct += 1
        Next

        'remove the dangling nodes from the nodal network
        For i = 0 To removeList.Count - 1
          ' The Boolean result is overwritten and ignored; a key listed twice simply returns False
          ' the second time.
          removed = _nDict.Remove(removeList(i))
        Next

        If showProgress Then
          frmProg.Hide()
        End If

        Return -1
      Catch exc As Exception
        Utilities.ETR_WriteLogEntry(exc.Message, My.Resources.strETGFLWDangles, False)
        Return 1000099 'error removing dangling edges
      End Try

    End Function

    ''' <summary>
    ''' Function that constructs the polygon structure based on the network of line objects in four steps: <br/>
    ''' 1st: iterates through the node network and at each node sorts the line segments by their angle, then assigns nextEdges. <br/>
    ''' 2nd: follows the nextEdges starting at each unassigned edge, splits the cycles into rings and assigns a unique poly id to the edges of each ring. <br/>
    ''' 3rd: determines the extent and the orientation of each ring. <br/>
    ''' 4th: assigns the inner rings (donut holes) to the smallest outer ring containing them.
    ''' </summary>
    Public Function constructPolygons(ByRef frmProg As frmRun) As Integer

      Dim angle As Double

      Dim showProgress As Boolean = False
      Dim pStep As Integer = 1
      Dim pc, i As Integer
      Dim ct As Long
      Dim tempPnt As clsTopPnt


      Dim pCtr, rCtr, mCtr, mOuter, ringOrient As Integer
      Dim rMin, rMax, simplePoly, xMaxIndex, ml As Integer
      Dim ringMinX, ringMaxX, ringMinY, ringMaxY As Double
      Dim pList As List(Of clsTopPnt)
      Dim sList As List(Of clsTopEdge)
      Dim vCheck As Boolean
      Dim innerPoly As clsTopRing

      Try
        If Not frmProg Is Nothing Then
          showProgress = True
        End If

        'In the first step we assign the nextEdge values to each and every edge in the digraph (our topological structure)
        If showProgress Then
          Call Utilities.getStep(_nDict.Count, pc, pStep)
          frmProg.initStep(My.Resources.strETGFLWConstTop1, "", 0, pc, pStep)
          frmProg.Show()
          Windows.Forms.Application.DoEvents()
        End If

        ct = 0
        For Each nodeKV As KeyValuePair(Of String, List(Of clsTopEdge)) In _nDict
          If showProgress Then
            If (ct Mod pStep = 0) Then
              If frmProg.cancelPressed Then
                Utilities.ETR_WriteLogEntry(TextConstants.ERR_FuncCancel, My.Resources.strETGFLWTopology, False)
                Return 1000001  'function was canceled by the user
              End If
              frmProg.updateProgress("", "", CInt(ct))
            End If
          End If

          ' Nodes with a single leaving edge get no ordering, so the edge arriving there receives
          ' no nextE from this step.
          If nodeKV.Value.Count > 1 Then

            ''determine the angle each line edge makes at the node
            sList = nodeKV.Value

            For Each sEdge As clsTopEdge In sList
              Dim sSegment As Integer = sEdge.segmentID
              Dim spList As List(Of clsTopPnt) = _segDict.Item(sSegment)

              ' segAngle is the direction, in degrees within (-180, 180], in which the edge leaves
              ' the node. A forward edge leaves from point 0, so its tangent depends on the type
              ' of point 1.
              If sEdge.edgeDirection Then
                Select Case spList(1).pType
                  Case IPEPointType.kIPEStartPoint
                    angle = Math.Atan2((spList(1).y - spList(0).y), (spList(1).x - spList(0).x))
                    sEdge.segAngle = (180 * angle) / Pi
                  ' For an arc, the leaving direction is the vector from point 1 to point 0 turned
                  ' by +90°, then wrapped back into range. For example, a raw angle of 135° plus
                  ' 90° gives 225°, which is over 180°, so the code subtracts 270° and gets -135°.
                  Case IPEPointType.kIPEArcPoint
                    angle = Math.Atan2((spList(0).y - spList(1).y), (spList(0).x - spList(1).x))
                    If (angle + 0.5 * Pi) > Pi Then
                      angle -= 1.5 * Pi
                    Else
                      angle += 0.5 * Pi
                    End If
                    sEdge.segAngle = (180 * angle) / Pi
                  ' For an end point, the vector is turned by -90° instead; if that falls below
                  ' -180°, the code adds 270°, which equals subtracting 90° and adding 360°.
                  Case IPEPointType.kIPEEndPoint
                    angle = Math.Atan2((spList(0).y - spList(1).y), (spList(0).x - spList(1).x))
                    If (angle - 0.5 * Pi) < -Pi Then
                      angle += 1.5 * Pi
                    Else
                      angle -= 0.5 * Pi
                    End If
                    sEdge.segAngle = (180 * angle) / Pi
                End Select
              Else
                ' A reverse edge leaves from the last point, so its tangent depends on the type of
                ' the second-to-last point. The quarter-turn signs are swapped relative to the
                ' forward case because the segment is traversed the other way.
                If spList(spList.Count - 2).pType = IPEPointType.kIPEStartPoint Then
                  angle = Math.Atan2((spList(spList.Count - 2).y - spList(spList.Count - 1).y), (spList(spList.Count - 2).x - spList(spList.Count - 1).x))
                  sEdge.segAngle = (180 * angle) / Pi
                Else
                  Select Case spList(spList.Count - 2).pType
                    Case IPEPointType.kIPEArcPoint
                      angle = Math.Atan2((spList(spList.Count - 1).y - spList(spList.Count - 2).y), (spList(spList.Count - 1).x - spList(spList.Count - 2).x))
                      If (angle - 0.5 * Pi) < -Pi Then
                        angle += 1.5 * Pi
                      Else
                        angle -= 0.5 * Pi
                      End If
                      sEdge.segAngle = (180 * angle) / Pi
                    Case IPEPointType.kIPEEndPoint
                      angle = Math.Atan2((spList(spList.Count - 1).y - spList(spList.Count - 2).y), (spList(spList.Count - 1).x - spList(spList.Count - 2).x))
                      If (angle + 0.5 * Pi) > Pi Then
                        angle -= 1.5 * Pi
                      Else
                        angle += 0.5 * Pi
                      End If
                      sEdge.segAngle = (180 * angle) / Pi
                  End Select
                End If
              End If
            Next

            ''sort the line edges on the basis of the angle each segment makes with the positive x-axis
            Dim edgeComparer As New EdgeAngleComparer
            ' After the sort, the leaving edges run counterclockwise from -180°. EdgeAngleComparer
            ' treats equal angles as equal, and List.Sort is not stable, so the order of edges
            ' with the same angle is not defined.
            sList.Sort(edgeComparer)

            ' The edge arriving at the node (the twin of leaving edge i) continues with leaving
            ' edge i + 1, wrapping from the last edge to the first. With three leaving edges at
            ' -90°, 0° and 90°, a walk that arrives along the twin of the 0° edge leaves along the
            ' 90° edge.
            For i = 0 To sList.Count - 1
              Dim eEdge As clsTopEdge = sList(i)
              If i < sList.Count - 1 Then
                eEdge.twinE.nextE = sList(i + 1)
              Else
                eEdge.twinE.nextE = sList(0)
              End If
            Next
          End If

          ct += 1
        Next

        If showProgress Then
          frmProg.Hide()
        End If

        'starting at every edge(direction being respected), we now follow the path of edges 
        'enforcing the left-hand rule we discussed previously in the documentation.
        'As soon as we go back to our starting position we encounter the minimum simple polygon 
        'or basic counterclockwise polygon figure, which we needed

        vCheck = False
        simplePoly = 0

        If showProgress Then
          Call Utilities.getStep(_nDict.Count, pc, pStep)
          frmProg.initStep(My.Resources.strETGFLWConstTop2, "", 0, pc, pStep)
          frmProg.Show()
          Windows.Forms.Application.DoEvents()
        End If

        ct = 0

        For Each nodeKV As KeyValuePair(Of String, List(Of clsTopEdge)) In _nDict
          If showProgress Then
            If (ct Mod pStep = 0) Then
              If frmProg.cancelPressed Then
                Utilities.ETR_WriteLogEntry(TextConstants.ERR_FuncCancel, My.Resources.strETGFLWTopology, False)
                Return 1000001  'function was canceled by the user
              End If
              frmProg.updateProgress("", "", CInt(ct))
            End If
          End If

          sList = nodeKV.Value

          For Each sEdge As clsTopEdge In sList
            ' polyID 0 marks an edge that no walk has touched yet; walked edges become -1 or a
            ' ring number, so each edge starts at most one walk.
            If sEdge.polyID = 0 Then

              Dim cEdge As clsTopEdge = sEdge
              vCheck = True

              Dim cycleEdgeList As New List(Of clsTopEdge)
              ' The walk follows nextE until it comes back to sEdge, marking every edge -1 so that
              ' a twin walked in the same cycle can be recognised below.
              Do While vCheck

                cEdge.polyID = -1
                cycleEdgeList.Add(cEdge)
                cEdge = cEdge.nextE

                If cEdge Is sEdge Then
                  vCheck = False
                End If
              Loop

              Dim extCycleList As New List(Of clsTopEdge)
              Dim extDict As New Dictionary(Of String, List(Of clsTopEdge))
              Dim extFound As Boolean = False

              If cycleEdgeList.Count > 0 Then

                ' The cycle is split into runs of edges whose twin is not marked -1. Edges
                ' traversed in both directions, such as a bridge between two faces, break the runs
                ' and keep polyID -1. They are never walked or written later.
                Do While cycleEdgeList.Count > 0

                  cEdge = cycleEdgeList(0)

                  If Not cEdge.twinE.polyID = -1 Then
                    If extFound Then
                      extCycleList.Add(cEdge)
                    Else
                      ' twinE.n2 is the start node of cEdge. If an earlier run ended at that node,
                      ' the new edges are appended to it, so two runs separated by a
                      ' back-and-forth excursion are joined into one ring.
                      If extDict.ContainsKey(cEdge.twinE.n2) Then
                        extCycleList = extDict(cEdge.twinE.n2)
                        extDict.Remove(cEdge.twinE.n2)
                        extCycleList.Add(cEdge)
                        extFound = True
                      Else
                        extCycleList = New List(Of clsTopEdge)
                        extCycleList.Add(cEdge)
                        extFound = True
                      End If
                    End If
                    cycleEdgeList.RemoveAt(0)
                  Else
                    If extFound Then
                      ' A closed run is stored under the end node of its last edge, so a later run
                      ' that starts there can continue it.
                      extDict.Add(extCycleList(extCycleList.Count - 1).n2, extCycleList)
                      extCycleList = New List(Of clsTopEdge)
                      extFound = False
                    End If
                    cycleEdgeList.RemoveAt(0)
                  End If
                Loop

                ' The trailing run is stored only when no run already ends at the same node;
                ' otherwise it is not added to extDict.
                If extCycleList.Count > 0 Then
                  If Not extDict.ContainsKey(extCycleList(extCycleList.Count - 1).n2) Then
                    extDict.Add(extCycleList(extCycleList.Count - 1).n2, extCycleList)
                  End If
                End If
              End If

              ' Each stored run becomes a ring: it takes the next number, its first edge becomes
              ' the ring's startEdge, and nextE is rewired into a closed loop over exactly the
              ' run's edges, bypassing the removed edges.
              For Each extKV As KeyValuePair(Of String, List(Of clsTopEdge)) In extDict
                extCycleList = extKV.Value
                simplePoly += 1
                _pList.Add(New clsTopRing(simplePoly, extCycleList(0)))
                For cCtr As Integer = 0 To extCycleList.Count - 1
                  Dim cycleEdge As clsTopEdge = extCycleList(cCtr)
                  cycleEdge.polyID = simplePoly
                  If cCtr < extCycleList.Count - 1 Then
                    cycleEdge.nextE = extCycleList(cCtr + 1)
                  Else
                    cycleEdge.nextE = extCycleList(0)
                  End If
                Next
              Next
            End If
          Next
          ct += 1
        Next

        If showProgress Then
          frmProg.Hide()
        End If

        ''' Every valid ring is encoded with the unique ID of the polygon element.
        ''' For every ring we now collect its points, determine its extent
        ''' and its orientation, which separates the outer rings from the inner rings.

        If showProgress Then
          Call Utilities.getStep(_pList.Count, pc, pStep)
          frmProg.initStep(My.Resources.strETGFLWConstTop3, "", 0, pc, pStep)
          frmProg.Show()
          Windows.Forms.Application.DoEvents()
        End If

        Dim ringList As New List(Of clsTopPnt)
        ct = 0
        pCtr = 0
        rCtr = 0
        mCtr = 0

        ' Step 3: each ring's points are collected by following nextE from startEdge. They are
        ' used only for its extent and orientation, not stored on the ring.
        For Each rP As clsTopRing In _pList

          If showProgress Then
            If (ct Mod pStep = 0) Then
              If frmProg.cancelPressed Then
                Utilities.ETR_WriteLogEntry(TextConstants.ERR_FuncCancel, My.Resources.strETGFLWTopology, False)
                Return 1000001  'function was canceled by the user
              End If
              frmProg.updateProgress("", "", CInt(ct))
            End If
          End If

          Dim cEdge As clsTopEdge = rP.startEdge
          Dim sEdge As clsTopEdge = cEdge

          ringList = New List(Of clsTopPnt)
          vCheck = True

          Do While vCheck

            pList = _segDict.Item(cEdge.segmentID)

            ' Forward edges read the segment points from first to last, and reverse edges from
            ' last to first. A point equal to the last one collected is skipped, so the node that
            ' two edges share appears once.
            If cEdge.edgeDirection Then
              For i = 0 To pList.Count - 1
                'validate if point is correctly assigned
                If ringList.Count > 0 Then
                  If pList(i).x = ringList(ringList.Count - 1).x And pList(i).y = ringList(ringList.Count - 1).y Then
                    Continue For
                  Else
                    If pList(i).pType = IPEPointType.kIPEStartPoint Then
                      ringList.Add(pList(i))
                    Else
                      ' Non-start points go to Algorithms.addArcPoints together with their
                      ' neighbours in the segment, point i - 1 and point i + 1, and the edge
                      ' direction.
                      Algorithms.addArcPoints(ringList, pList(i), pList(i - 1), pList(i + 1), cEdge.edgeDirection)
                    End If
                  End If
                Else
                  If pList(i).pType = IPEPointType.kIPEStartPoint Then
                    ringList.Add(pList(i))
                  Else
                    Algorithms.addArcPoints(ringList, pList(i), pList(i - 1), pList(i + 1), cEdge.edgeDirection)
                  End If
                End If
              Next
            Else
              For i = pList.Count - 1 To 0 Step -1
                'validate if point is correctly assigned
                If ringList.Count > 0 Then
                  If pList(i).x = ringList(ringList.Count - 1).x And pList(i).y = ringList(ringList.Count - 1).y Then
                    Continue For
                  Else
                    If pList(i).pType = IPEPointType.kIPEStartPoint Then
                      ringList.Add(pList(i))
                    Else
                      Algorithms.addArcPoints(ringList, pList(i), pList(i - 1), pList(i + 1), cEdge.edgeDirection)
                    End If
                  End If
                Else
                  If pList(i).pType = IPEPointType.kIPEStartPoint Then
                    ringList.Add(pList(i))
                  Else
                    Algorithms.addArcPoints(ringList, pList(i), pList(i - 1), pList(i + 1), cEdge.edgeDirection)
                  End If
                End If
              Next
            End If

            cEdge = cEdge.nextE

            If cEdge Is sEdge Then
              vCheck = False
            End If
          Loop

          'remove the closing point if it repeats the first one
          If ringList(0).x = ringList(ringList.Count - 1).x And ringList(0).y = ringList(ringList.Count - 1).y Then
            ringList.RemoveAt(ringList.Count - 1)
          End If

          ringMinX = ringList(0).x
          ringMaxX = ringList(0).x
          ringMinY = ringList(0).y
          ringMaxY = ringList(0).y

          ' Finds the index of the first point with the highest y; the test runs before ringMaxY
          ' is updated, so later points with the same y do not replace it.
          xMaxIndex = 0
          For i = 0 To ringList.Count - 1
            tempPnt = ringList(i)
            If tempPnt.y > ringMaxY Then
              xMaxIndex = i
            End If
            ringMinX = Math.Min(ringMinX, tempPnt.x)
            ringMaxX = Math.Max(ringMaxX, tempPnt.x)
            ringMinY = Math.Min(ringMinY, tempPnt.y)
            ringMaxY = Math.Max(ringMaxY, tempPnt.y)
          Next

          'find the neighbouring points of the extreme point, skipping collinear points
          ml = xMaxIndex
          ' ml steps backward, wrapping around, to the nearest point whose y differs from the top
          ' point. Given (0,0), (4,0), (4,3), (0,3), the top is index 2 and ml becomes 1. If every
          ' point has the same y, the loop stops back at the top index.
          Do
            ml -= 1
            If ml < 0 Then
              ml = ringList.Count - 1
            End If
          Loop While ringList(xMaxIndex).y = ringList(ml).y And Not ml = xMaxIndex

          ' mOuter steps forward the same way. In the example, index 3 shares y = 3, so mOuter
          ' moves on to index 0.
          mOuter = xMaxIndex
          Do
            mOuter = (mOuter + 1) Mod (ringList.Count)
          Loop While ringList(xMaxIndex).y = ringList(mOuter).y And Not mOuter = xMaxIndex

          rP.xMin = ringMinX
          rP.xMax = ringMaxX
          rP.yMin = ringMinY
          rP.yMax = ringMaxY

          ' When both searches meet at the same point, mOuter is moved one place back so that the
          ' orientation test gets a different third point.
          If ml = mOuter Then
            mOuter -= 1
            If mOuter < 0 Then
              mOuter = ringList.Count - 1
            End If
          End If

          ' The orientation of the turn at the topmost point gives the orientation of the ring. -1
          ' rings are later written as outer polygons, and 1 rings are looked up as holes; any
          ' other value is only counted.
          ringOrient = Algorithms.orientation(ringList(ml), ringList(xMaxIndex), ringList(mOuter))
          rP.ringOrientation = ringOrient

          Select Case ringOrient
            Case 1
              pCtr += 1
            Case -1
              mCtr += 1
            Case Else
              rCtr += 1
          End Select

          ct += 1
        Next

        If showProgress Then
          frmProg.Hide()
        End If

        'With the minimum bounding rectangles we can find for each inner ring (donut hole)
        'the smallest outer ring that contains it

        If showProgress Then
          Call Utilities.getStep(_pList.Count, pc, pStep)

          frmProg.initStep(My.Resources.strETGFLWConstTop4, "", 0, pc, pStep)
          frmProg.Show()
          Windows.Forms.Application.DoEvents()
        End If

        ct = 0
        rMin = 0
        rMax = 0

        For Each rP As clsTopRing In _pList
          If showProgress AndAlso ct Mod pStep = 0 Then
            If frmProg.cancelPressed Then
              Utilities.ETR_WriteLogEntry(TextConstants.ERR_FuncCancel, My.Resources.strETGFLWTopology, False)
              Return 1000001  'function was canceled by the user
            Else
              frmProg.updateProgress("", "", CInt(ct))
            End If
          End If

          ' Step 4: each ring with orientation 1 is offered to getInnerSimplePolygon, which
          ' attaches it as a hole of at most one outer ring.
          If rP.ringOrientation = 1 Then
            innerPoly = getInnerSimplePolygon(rP)
            rMin += 1

            If Not innerPoly Is Nothing Then
              rMax += 1
            End If
          End If

          ct += 1
        Next

        If showProgress Then
          frmProg.Hide()
        End If

        Return -1

      Catch exc As Exception
        Utilities.ETR_WriteLogEntry(exc.Message, My.Resources.strETGFLWTopology, False)
        Return 1000099
      End Try
    End Function

    ''' <summary>
    ''' Writes the polygons of the polygon list object into a binary file. 
    ''' </summary>
    Public Function createPolygons(ByVal outFileName As String, ByRef frmProg As frmRun) As Integer

      ' Output layout: Int32 count of outer rings; then, for each outer ring, Int32 point count
      ' followed by x, y and pType per point, in the same field order that createTopology reads a
      ' point.
      Dim outPoly As New BinaryWriter(File.Open(outFileName, FileMode.Create))

      Dim tmpList, ringList As New List(Of clsTopPnt)
      Dim pList As List(Of clsTopPnt)
      Dim polyCount As Integer = 0

      Dim simplePoly As Boolean = False
      Dim pCount As Integer = 0
      Dim showProgress As Boolean = False
      Dim pStep As Integer = 1
      Dim pc, i As Integer
      Dim ct As Long

      Try
        If Not frmProg Is Nothing Then
          showProgress = True
        End If

        ' The header count is taken first, so it matches the number of polygons written below
        ' whenever the loop finishes.
        For Each rP As clsTopRing In _pList
          If rP.ringOrientation = -1 Then
            pCount += 1
          End If
        Next

        outPoly.Write(pCount)

        If showProgress Then
          Call Utilities.getStep(_pList.Count, pc, pStep)

          frmProg.initStep(My.Resources.strETGFLWCreatingPolys, "", 0, pc, pStep)
          frmProg.Show()
          Windows.Forms.Application.DoEvents()
        End If

        ct = 0
        polyCount = 0

        For Each rP As clsTopRing In _pList
          If showProgress Then
            If (ct Mod pStep = 0) Then
              If frmProg.cancelPressed Then
                Utilities.ETR_WriteLogEntry(TextConstants.ERR_FuncCancel, My.Resources.strETGFLWPolys, False)
                Return 1000001  'function was canceled by the user
              Else
                frmProg.updateProgress("", "", CInt(ct))
              End If
            End If
          End If

          ' Both lists are reused across rings and must be emptied, or the points of the previous
          ' polygon would be written again.
          ringList.Clear()
          tmpList.Clear()

          If rP.ringOrientation = -1 Then

            Dim cEdge As clsTopEdge = rP.startEdge
            Dim sEdge As clsTopEdge = cEdge

            simplePoly = True

            Dim vCheck As Boolean = False

            Do While simplePoly

              pList = _segDict.Item(cEdge.segmentID)

              ' Forward edges copy their points unchanged, skipping a point equal to the last one
              ' kept.
              If cEdge.edgeDirection Then
                For i = 0 To pList.Count - 1
                  If tmpList.Count > 0 Then
                    If pList(i).x = tmpList(tmpList.Count - 1).x And pList(i).y = tmpList(tmpList.Count - 1).y Then
                      Continue For
                    Else
                      tmpList.Add(pList(i))
                      If Not pList(i).pType = IPEPointType.kIPEStartPoint Then
                        vCheck = True
                      End If
                    End If
                  Else
                    tmpList.Add(pList(i))
                    If Not pList(i).pType = IPEPointType.kIPEStartPoint Then
                      vCheck = True
                    End If
                  End If
                Next
              Else
                For i = pList.Count - 1 To 0 Step -1
                  If tmpList.Count > 0 Then
                    If pList(i).x = tmpList(tmpList.Count - 1).x And pList(i).y = tmpList(tmpList.Count - 1).y Then
                      Continue For
                    Else
                      ' When a segment is read backward, its arc points and end points swap types,
                      ' so that each written point keeps its role for the new traversal direction.
                      If Not pList(i).pType = IPEPointType.kIPEStartPoint Then
                        vCheck = True
                        Select Case pList(i).pType
                          Case IPEPointType.kIPEArcPoint
                            Dim tPnt1 As New clsTopPnt(pList(i).x, pList(i).y, IPEPointType.kIPEEndPoint)
                            tmpList.Add(tPnt1)
                          Case IPEPointType.kIPEEndPoint
                            Dim tPnt1 As New clsTopPnt(pList(i).x, pList(i).y, IPEPointType.kIPEArcPoint)
                            tmpList.Add(tPnt1)
                        End Select
                      Else
                        tmpList.Add(pList(i))
                      End If
                    End If
                  Else
                    If Not pList(i).pType = IPEPointType.kIPEStartPoint Then
                      vCheck = True
                      Select Case pList(i).pType
                        Case IPEPointType.kIPEArcPoint
                          Dim tPnt1 As New clsTopPnt(pList(i).x, pList(i).y, IPEPointType.kIPEEndPoint)
                          tmpList.Add(tPnt1)
                        Case IPEPointType.kIPEEndPoint
                          Dim tPnt1 As New clsTopPnt(pList(i).x, pList(i).y, IPEPointType.kIPEArcPoint)
                          tmpList.Add(tPnt1)
                      End Select
                    Else
                      tmpList.Add(pList(i))
                    End If
                  End If
                Next
              End If
              cEdge = cEdge.nextE


              If cEdge Is sEdge Then
                simplePoly = False
              End If
            Loop

            For ctr As Integer = 0 To tmpList.Count - 1
              ringList.Add(tmpList(ctr))
            Next

            ' The (0, 0, -1) separator closes the outer ring; createTopology drops such points
            ' when the file is read back.
            ringList.Add(New clsTopPnt(dZero, dZero, iMinusOne))

            'add inner polygons (donut holes)
            If rP.innerRingList.Count > 0 Then
              ' Each hole attached in step 4 follows the outer ring with its own separator, using
              ' the same forward and backward copying rules.
              For Each innerRP As clsTopRing In rP.innerRingList
                tmpList.Clear()
                vCheck = False
                cEdge = innerRP.startEdge
                sEdge = cEdge
                simplePoly = True

                Do While simplePoly

                  pList = _segDict.Item(cEdge.segmentID)

                  If cEdge.edgeDirection Then
                    For i = 0 To pList.Count - 1
                      If tmpList.Count > 0 Then
                        If pList(i).x = tmpList(tmpList.Count - 1).x And pList(i).y = tmpList(tmpList.Count - 1).y Then
                          Continue For
                        Else
                          tmpList.Add(pList(i))
                          If Not pList(i).pType = IPEPointType.kIPEStartPoint Then
                            vCheck = True
                          End If
                        End If
                      Else
                        tmpList.Add(pList(i))
                        If Not pList(i).pType = IPEPointType.kIPEStartPoint Then
                          vCheck = True
                        End If
                      End If
                    Next
                  Else
                    For i = pList.Count - 1 To 0 Step -1
                      If tmpList.Count > 0 Then
                        ' The same duplicate test as above, written in negated form: the point is
                        ' added only if x or y differs from the last point kept.
                        If Not pList(i).x = tmpList(tmpList.Count - 1).x Or Not pList(i).y = tmpList(tmpList.Count - 1).y Then
                          If Not pList(i).pType = IPEPointType.kIPEStartPoint Then
                            vCheck = True
                            Select Case pList(i).pType
                              Case IPEPointType.kIPEArcPoint
                                tmpList.Add(New clsTopPnt(pList(i).x, pList(i).y, IPEPointType.kIPEEndPoint))
                              Case IPEPointType.kIPEEndPoint
                                tmpList.Add(New clsTopPnt(pList(i).x, pList(i).y, IPEPointType.kIPEArcPoint))
                            End Select
                          Else
                            tmpList.Add(pList(i))
                          End If
                        Else
                          Continue For
                        End If
                      Else
                        If Not pList(i).pType = IPEPointType.kIPEStartPoint Then
                          vCheck = True
                          Select Case pList(i).pType
                            Case IPEPointType.kIPEArcPoint
                              tmpList.Add(New clsTopPnt(pList(i).x, pList(i).y, IPEPointType.kIPEEndPoint))
                            Case IPEPointType.kIPEEndPoint
                              tmpList.Add(New clsTopPnt(pList(i).x, pList(i).y, IPEPointType.kIPEArcPoint))
                          End Select
                        Else
                          tmpList.Add(pList(i))
                        End If
                      End If
                    Next
                  End If
                  cEdge = cEdge.nextE

                  If cEdge Is sEdge Then
                    simplePoly = False
                  End If
                Loop

                For ctr As Integer = 0 To tmpList.Count - 1
                  ringList.Add(tmpList(ctr))
                Next

                ringList.Add(New clsTopPnt(dZero, dZero, iMinusOne))

              Next
            End If

            ' A second separator closes the polygon. For example, an outer ring of 4 points with
            ' one 3-point hole writes a count of 4 + 1 + 3 + 1 + 1 = 10.
            ringList.Add(New clsTopPnt(dZero, dZero, iMinusOne))
            outPoly.Write(ringList.Count)
            For ctr As Integer = 0 To ringList.Count - 1
              outPoly.Write(ringList(ctr).x)
              outPoly.Write(ringList(ctr).y)
              outPoly.Write(ringList(ctr).pType)
            Next

            polyCount += 1
          End If
          ct += 1
        Next

        If showProgress Then
          frmProg.Hide()
        End If

        Return -1
      Catch exc As Exception
        Utilities.ETR_WriteLogEntry(exc.Message, My.Resources.strETGFLWWriting, False)
        Return 1000099
      Finally
        outPoly.Close()
      End Try

    End Function

    ''' <summary>
    ''' Removing recursively the dangling segments of the hierarchical feature class
    ''' </summary>
    Private Function iterRemoveDangleSeg(ByRef nK As String, ByRef rList As List(Of String)) As Boolean
      ' Removes the single edge at node nK, its twin at the far node and the segment geometry, and
      ' records nK. If the far node is left with one edge, it is now a dangle too, so the pruning
      ' continues along the chain. Any exception returns False without undoing the steps already
      ' done.
      Try
        Dim nL As List(Of clsTopEdge) = _nDict.Item(nK)

        Dim eI As clsTopEdge = nL(0)
        Dim twinI As clsTopEdge = eI.twinE
        Dim segI As Integer = eI.segmentID

        Dim nLT As List(Of clsTopEdge)
        ' Edges are filed under their start node, so the twin's n1 is the far end of the dangling
        ' segment.
        Dim ntK As String = twinI.n1
        nLT = _nDict.Item(ntK)

        Dim edRemoved As Boolean = nL.Remove(eI)
        edRemoved = nLT.Remove(twinI)
        edRemoved = _segDict.Remove(segI)

        rList.Add(nK)
        ' A far node left with zero edges stops the chain and is not recorded; a node with two or
        ' more edges is a junction and is kept.
        If nLT.Count = 1 Then
          iterRemoveDangleSeg(ntK, rList)
        End If
        Return True
      Catch exc As Exception
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Searches the outer rings for the smallest one containing the given inner ring.
    ''' If such a ring is found, the given ring is added to its list of inner rings (donut holes).
    ''' </summary>
    Private Function getInnerSimplePolygon(ByRef ringP As clsTopRing) As clsTopRing
      Dim tPnt As clsTopPnt              ' first point of the examined ring (ringP)
      Dim tempP As clsTopRing = Nothing  ' the containing ring
      Dim rC As Integer                  ' the ordered index of the candidate ring
      Dim olist As New List(Of clsTopRing)


      Dim orderFound As Boolean = False

      Try
        ' Candidates are outer rings (orientation -1) whose bounding box strictly encloses ringP's
        ' box on all four sides; rings that only touch a side are rejected.
        For Each rP As clsTopRing In _pList
          If rP.ringOrientation = -1 Then
            If rP.xMin < ringP.xMin And rP.xMax > ringP.xMax And rP.yMin < ringP.yMin And rP.yMax > ringP.yMax Then
              orderFound = False
              ' Insertion sort by extentArea: with areas 50, 20 and 80 arriving in that order,
              ' olist becomes 20, 50, 80. A tie is placed after the ring already in the list.
              For rC = 0 To olist.Count - 1
                If rP.extentArea < olist(rC).extentArea Then
                  olist.Insert(rC, rP)
                  orderFound = True
                  Exit For
                End If
              Next
              If Not orderFound Then
                olist.Add(rP)
              End If
            End If
          End If
        Next

        ' The candidate rings are sorted by their extent areas in ascending order, so going from the smallest ring first
        ' we take the first point of the examined ring and check whether it lies within the candidate ring.
        ' The first ring containing the point is the smallest parent simple polygon, if any.

        tPnt = _segDict(ringP.startEdge.segmentID).Item(0)

        'select the smallest containing ring

        For Each rT As clsTopRing In olist
          ' The test point is point 0 of ringP's start segment, whatever the edge direction. The
          ' first containing ring in ascending area order is the smallest, and only that ring
          ' records ringP as a hole.
          If rT.contains(tPnt, _segDict) Then
            tempP = rT

            tempP.innerRingList.Add(ringP)

            Exit For
          End If
        Next

        getInnerSimplePolygon = tempP
      Catch exc As Exception
        getInnerSimplePolygon = Nothing
      End Try

    End Function

    ''' <summary>
    ''' A simple sorting class to order a number of (clsTopEdge) edges 
    ''' based on the angle they make to the positive x-axis. Reorders 
    ''' a collection of clsTopEdges based on their degree with the positive
    ''' x-axis. 
    ''' </summary>
    Friend Class EdgeAngleComparer : Implements IComparer(Of clsTopEdge)

      ''' <summary>
      ''' Sorts in ascending segAngle order, which gives the counterclockwise ordering that
      ''' constructPolygons uses to assign nextE.
      ''' </summary>
      Public Function Compare(ByVal e1 As clsTopEdge, ByVal e2 As clsTopEdge) As Integer Implements System.Collections.Generic.IComparer(Of clsTopEdge).Compare

        ' Exactly equal angles compare as 0, so neither edge is placed before the other; that case
        ' needs two edges leaving a node in the same direction.
        If e1.segAngle = e2.segAngle Then Return 0

        If e1.segAngle < e2.segAngle Then
          Return -1
        Else
          Return 1
        End If
      End Function
    End Class
  End Class
End Namespace
