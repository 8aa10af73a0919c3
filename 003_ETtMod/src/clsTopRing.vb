Option Explicit On
Imports System.Collections.Generic
''' <summary>
''' A face ring built from a chain of topologic edges, with its extent box and the rings found
''' inside it.
''' </summary>
Public Class clsTopRing
    Protected _ringID As Integer
    Protected _startEdge As clsTopEdge
    Protected _orient As Integer
    Protected _xMin As Double
    Protected _xMax As Double
    Protected _yMin As Double
    Protected _yMax As Double
    Protected _innerRingList As List(Of clsTopRing)
    Protected _labelID As Integer
    Public Sub New(ByVal objID As Integer, ByRef startE As clsTopEdge)
        _ringID = objID
        _startEdge = startE
        ' Orientation 0 means not yet determined; labelID -1 means no label assigned.
        _orient = 0
        _innerRingList = New List(Of clsTopRing)
        _labelID = -1
    End Sub
    'ID for the topologic face ring
    Public Property ringID() As Integer
        Get
            Return _ringID
        End Get
        Set(ByVal value As Integer)
            _ringID = value
        End Set
    End Property
    'Starting edge for the ring
    Public Property startEdge() As clsTopEdge
        Get
            Return _startEdge
        End Get
        Set(ByVal value As clsTopEdge)
            _startEdge = value
        End Set
    End Property
    'Orientation of the ring - determined as clockwise (-1) or counter-clockwise (1)
    Public Property ringOrientation() As Integer
        Get
            Return _orient
        End Get
        Set(ByVal value As Integer)
            _orient = value
        End Set
    End Property
    'LL X of extent
    Public Property xMin() As Double
        Get
            Return _xMin
        End Get
        Set(ByVal value As Double)
            _xMin = value
        End Set
    End Property
    'UR X of extent
    Public Property xMax() As Double
        Get
            Return _xMax
        End Get
        Set(ByVal value As Double)
            _xMax = value
        End Set
    End Property
    'LL Y of extent
    Public Property yMin() As Double
        Get
            Return _yMin
        End Get
        Set(ByVal value As Double)
            _yMin = value
        End Set
    End Property
    'UR Y of extent
    Public Property yMax() As Double
        Get
            Return _yMax
        End Get
        Set(ByVal value As Double)
            _yMax = value
        End Set
    End Property
    'List of rings found to be interior to the ring defining this face
    Public Property innerRingList() As List(Of clsTopRing)
        Get
            Return _innerRingList
        End Get
        Set(ByVal value As List(Of clsTopRing))
            _innerRingList = value
        End Set
    End Property
    'Face ID used for creating graphical polygons (for the jobID project)
    Public Property labelID() As Integer
        Get
            Return _labelID
        End Get
        Set(ByVal value As Integer)
            _labelID = value
        End Set
    End Property
    'return the area of the extent box for the ring - used as a quick filter (B&D method) for determining which ring is interior to which ring
    Public ReadOnly Property extentArea() As Double
        Get
            ' Extent fields start at 0, so the area is 0 until the extent is set. Example: x 0..10
            ' and y 0..5 give 50.
            Return (xMax - xMin) * (yMax - yMin)
        End Get
    End Property

    'Used to determine if point is inside ring (for assigning interior rings)
    Public Function contains(ByVal testPnt As clsTopPnt, ByRef segDict As Dictionary(Of Integer, List(Of clsTopPnt))) As Boolean
        Try

            Dim i As Integer, j As Integer, y As Integer
            Dim bInside As Boolean, bMoreRing As Boolean, bVert As Boolean
            Dim edgeI As clsTopEdge, startE As clsTopEdge
            Dim ptListI As List(Of clsTopPnt)
            Dim pList As New List(Of clsTopPnt)

            'get the vertices of the current ring
            startE = _startEdge
            edgeI = startE
            bMoreRing = True
            ' The edges must link through nextE back to startE by reference, otherwise this loop
            ' does not end.
            Do While bMoreRing
                ptListI = segDict.Item(edgeI.segmentID)
                ' edgeDirection True walks the segment's points in stored order; False walks them
                ' from the end.
                If edgeI.edgeDirection = True Then
                    For i = 0 To ptListI.Count - 1
                        If pList.Count >= 1 Then
                            ' Segments share endpoints, so a point equal to the last one added is
                            ' dropped instead of added twice.
                            If ptListI.Item(i).x = pList.Item(pList.Count - 1).x And ptListI.Item(i).y = pList.Item(pList.Count - 1).y Then
                                'This is the repeated vertex - skip it unless it's the end of the edge
                            ElseIf ptListI.Item(i).pType <> 0 Then
                                'Add the vertices for the arc
                                Dim pt1 As clsTopPnt = ptListI.Item(i)
                                ' An arc point needs a neighbour on each side; one at the first or
                                ' last index of its segment throws, and the whole test returns
                                ' False.
                                Dim pt2 As clsTopPnt = ptListI.Item(i - 1)
                                Dim pt3 As clsTopPnt = ptListI.Item(i + 1)
                                Algorithms.addArcPoints(pList, pt1, pt2, pt3, edgeI.edgeDirection)
                                ' Writing the three points back puts any replacement made by
                                ' addArcPoints into segDict, where later calls reading this
                                ' segment will see it.
                                ptListI.Item(i + 1) = pt3
                                ptListI.Item(i - 1) = pt2
                                ptListI.Item(i) = pt1
                            Else
                                pList.Add(ptListI.Item(i))
                            End If
                        Else
                            'This is the first vertex
                            If ptListI.Item(i).pType <> 0 Then
                                'Add the vertices for the arc
                                Dim pt1 As clsTopPnt = ptListI.Item(i)
                                Dim pt2 As clsTopPnt = ptListI.Item(i - 1)
                                Dim pt3 As clsTopPnt = ptListI.Item(i + 1)
                                y = Algorithms.addArcPoints(pList, pt1, pt2, pt3, edgeI.edgeDirection)
                                ptListI.Item(i + 1) = pt3
                                ptListI.Item(i - 1) = pt2
                                ptListI.Item(i) = pt1
                            Else
                                'The first vertex
                                pList.Add(ptListI.Item(i))
                            End If
                        End If
                    Next
                Else
                    For i = ptListI.Count - 1 To 0 Step -1
                        If pList.Count >= 1 Then
                            If ptListI.Item(i).x = pList.Item(pList.Count - 1).x And ptListI.Item(i).y = pList.Item(pList.Count - 1).y Then
                                'This is the repeated vertex - skip it unless it's the end of the edge
                            ElseIf ptListI.Item(i).pType <> 0 Then
                                'Add the vertices for the arc
                                Dim pt1 As clsTopPnt = ptListI.Item(i)
                                Dim pt2 As clsTopPnt = ptListI.Item(i - 1)
                                Dim pt3 As clsTopPnt = ptListI.Item(i + 1)
                                Algorithms.addArcPoints(pList, pt1, pt2, pt3, edgeI.edgeDirection)
                                ptListI.Item(i + 1) = pt3
                                ptListI.Item(i - 1) = pt2
                                ptListI.Item(i) = pt1
                            Else
                                pList.Add(ptListI.Item(i))
                            End If
                        Else
                            'This is the first vertex
                            If ptListI.Item(i).pType <> 0 Then
                                'Add the vertices for the arc
                                Dim pt1 As clsTopPnt = ptListI.Item(i)
                                Dim pt2 As clsTopPnt = ptListI.Item(i - 1)
                                Dim pt3 As clsTopPnt = ptListI.Item(i + 1)
                                Algorithms.addArcPoints(pList, pt1, pt2, pt3, edgeI.edgeDirection)
                                ptListI.Item(i + 1) = pt3
                                ptListI.Item(i - 1) = pt2
                                ptListI.Item(i) = pt1
                            Else
                                'The first vertex
                                pList.Add(ptListI.Item(i))
                            End If
                        End If
                    Next
                End If
                edgeI = edgeI.nextE
                If edgeI Is startE Then bMoreRing = False
            Loop

            'Does ray approach to determine if inside
            j = pList.Count - 1
            bInside = False
            For y = 0 To pList.Count - 1
                ' The half-open test (below versus at-or-above) counts a vertex lying on the ray
                ' once and skips horizontal edges, so the divisor below is never zero.
                If ((pList(y).y < testPnt.y) And (pList(j).y >= testPnt.y)) Or _
                ((pList(j).y < testPnt.y) And (pList(y).y >= testPnt.y)) Then
                    ' Only crossings left of the test point flip the flag. Example: square
                    ' (0,0),(2,0),(2,2),(0,2) and point (1,1): only the x=0 edge counts, one flip,
                    ' inside.
                    If (pList(y).x + (testPnt.y - pList(y).y) / (pList(j).y - pList(y).y) * (pList(j).x - pList(y).x) < testPnt.x) Then
                        bInside = Not (bInside)   ' Invert (NOT) bInside
                    End If
                End If
                j = y
            Next
            ' An empty point list returns False; a point exactly on the boundary may come out
            ' either way.
            Return bInside
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
