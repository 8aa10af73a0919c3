' Represents one closed ring of a topology as a cycle of edges that starts at startEdge and is
' linked through nextE. It also carries a bounding box, an orientation value, a label id and a
' list of rings nested inside it. contains rebuilds the ring's outline by walking that cycle and
' reading each edge's points from a dictionary keyed by segment id. It then runs an even-odd
' crossing test on the rebuilt polygon. The bounds are only stored here and feed extentArea, so
' callers must set them.
Namespace DormeRia
Public Class clsTopRing
    Protected _ringID As Integer
    Protected _startEdge As clsTopEdge
    Protected _orient As Integer
    Protected _xMin As Double
    Protected _xMax As Double
    Protected _yMin As Double
    Protected _yMax As Double
    Protected _innerRingList As List(Of clsTopRing)
    ''' <summary>
    ''' Set to -1 by the constructor until a caller assigns a label.
    ''' </summary>
    Protected _labelID As Integer

    Sub New(ByVal objID As Integer, ByRef startE As clsTopEdge)
        _ringID = objID
        _startEdge = startE
        _orient = 0
        _innerRingList = New List(Of clsTopRing)
        _labelID = -1
    End Sub

    Public Property ringID() As Integer
        Get
            Return _ringID
        End Get
        Set(ByVal value As Integer)
            _ringID = value
        End Set
    End Property

    Public Property startEdge() As clsTopEdge
        Get
            Return _startEdge
        End Get
        Set(ByVal value As clsTopEdge)
            _startEdge = value
        End Set
    End Property

    Public Property ringOrientation() As Integer
        Get
            Return _orient
        End Get
        Set(ByVal value As Integer)
            _orient = value
        End Set
    End Property

    Public Property xMin() As Double
        Get
            Return _xMin
        End Get
        Set(ByVal value As Double)
            _xMin = value
        End Set
    End Property

    Public Property xMax() As Double
        Get
            Return _xMax
        End Get
        Set(ByVal value As Double)
            _xMax = value
        End Set
    End Property

    Public Property yMin() As Double
        Get
            Return _yMin
        End Get
        Set(ByVal value As Double)
            _yMin = value
        End Set
    End Property

    Public Property yMax() As Double
        Get
            Return _yMax
        End Get
        Set(ByVal value As Double)
            _yMax = value
        End Set
    End Property

    Public Property innerRingList() As List(Of clsTopRing)
        Get
            Return _innerRingList
        End Get
        Set(ByVal value As List(Of clsTopRing))
            _innerRingList = value
        End Set
    End Property

    Public Property labelID() As Integer
        Get
            Return _labelID
        End Get
        Set(ByVal value As Integer)
            _labelID = value
        End Set
    End Property

    Public ReadOnly Property extentArea() As Double
        Get
            ' Bounding-box area, not the ring's true area; for example, x from 0 to 4 and y from 1
            ' to 3 gives 8. It is zero until the bounds are set.
            Return (_xMax - _xMin) * (_yMax - _yMin)
        End Get
    End Property

    ''' <summary>
    ''' Returns whether testPnt falls inside the ring by the even-odd rule. Any failure, such as a
    ''' segment id missing from segDict or an arc point at either end of its segment, is caught and
    ''' answered with False.
    ''' </summary>
    Public Function contains(ByVal testPnt As clsTopPnt, ByRef segDict As Dictionary(Of Integer, List(Of clsTopPnt))) As Boolean
        Try
            Dim ringPntList As New List(Of clsTopPnt)

            ' Start the list with all points of the arc
            Dim firstE As clsTopEdge = _startEdge
            Dim curE As clsTopEdge = firstE
            Dim cont As Boolean = True
            While cont
                Dim curSegList As List(Of clsTopPnt) = segDict(curE.segmentID)
                Dim jOffset As Integer
                ' A True direction reads the segment's points first to last and False reads them
                ' last to first, so the outline runs head to tail across edges.
                If curE.edgeDirection Then
                    For j As Integer = 0 To curSegList.Count - 1
                        ' Skips a point that repeats the last collected one, so an end point
                        ' shared by consecutive segments is kept once.
                        If ringPntList.Count <> 0 Then
                            If curSegList(j).x = ringPntList(ringPntList.Count - 1).x And _
                               curSegList(j).y = ringPntList(ringPntList.Count - 1).y Then Continue For
                        End If
                        Select Case curSegList(j).pType
                            Case 0
                                ringPntList.Add(curSegList(j))
                            Case Else
                                ' A non-zero pType point is handed with both neighbours to
                                ' Algorithms.addArcPoints, which writes into ringPntList. Because
                                ' it reads j-1 and j+1, such a point cannot be first or last in
                                ' its segment without raising.
                                jOffset = Algorithms.addArcPoints(ringPntList, curSegList(j) _
                                                                , curSegList(j - 1), curSegList(j + 1) _
                                                                , curE.edgeDirection)
                        End Select
                    Next j
                Else
                    For j As Integer = curSegList.Count - 1 To 0 Step -1
                        If ringPntList.Count <> 0 Then
                            If curSegList(j).x = ringPntList(ringPntList.Count - 1).x And _
                               curSegList(j).y = ringPntList(ringPntList.Count - 1).y Then Continue For
                        End If
                        Select Case curSegList(j).pType
                            Case 0
                                ringPntList.Add(curSegList(j))
                            Case Else
                                jOffset = Algorithms.addArcPoints(ringPntList, curSegList(j) _
                                                                , curSegList(j - 1), curSegList(j + 1) _
                                                                , curE.edgeDirection)
                        End Select
                    Next j
                End If
                ' Check for loop
                curE = curE.nextE
                ' The walk ends only when the chain returns to the same edge object, so the nextE
                ' links must form a closed cycle.
                If curE Is firstE Then cont = False
            End While
            ' --------------------------------------------------------
            '   Check If point is inside
            '   Method: Count Crossings
            '-------------------------------------------------------
            Dim prev As Integer = ringPntList.Count - 1
            Dim oddNodes As Boolean = False

            For i As Integer = 0 To ringPntList.Count - 1
                ' Half-open test: a side counts only if one end is below testPnt.y and the other
                ' is at or above it. A vertex exactly at that height is therefore counted once,
                ' and horizontal sides never reach the division.
                If ((ringPntList(i).y < testPnt.y And ringPntList(prev).y >= testPnt.y) _
                Or (ringPntList(prev).y < testPnt.y And ringPntList(i).y >= testPnt.y)) Then
                    ' Finds where the side meets the horizontal line through testPnt and toggles
                    ' on each crossing to its left. For the square (0,0),(2,0),(2,2),(0,2) and
                    ' point (1,1), only the sides at x=2 and x=0 qualify; 0 < 1 toggles once, so
                    ' the result is True.
                    If ringPntList(i).x + (testPnt.y - ringPntList(i).y) / (ringPntList(prev).y - ringPntList(i).y) _
                     * (ringPntList(prev).x - ringPntList(i).x) < testPnt.x Then
                        oddNodes = Not oddNodes
                    End If
                End If
                prev = i
            Next
            Return oddNodes
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
End Namespace
