Namespace DormeRia
''' <summary>
''' One direction of a segment in the line topology: it leaves node n1 and ends at node n2 (node
''' keys are the x and y text of the end point joined by TextConstants.KEY_TEXT_DELIM). Every
''' segment has two of them, each the twinE of the other; edgeDirection True walks the segment's
''' stored points forward. segAngle orders the edges that leave one node, nextE links the edges of
''' a ring walk, and polyID marks the walk (0 unvisited, -1 walked or dropped, above 0 the ring).
''' </summary>
Public Class clsTopEdge

    ''' <summary>
    ''' create a new directed edge of segment segID from node fromNode to node toNode
    ''' </summary>
    Public Sub New(ByVal fromNode As String, ByVal toNode As String, ByVal segID As Integer)
        n1 = fromNode
        n2 = toNode
        segmentID = segID
    End Sub

    ''' <summary>
    ''' get or set the key of the start node
    ''' </summary>
    Public Property n1 As String

    ''' <summary>
    ''' get or set the key of the end node
    ''' </summary>
    Public Property n2 As String

    ''' <summary>
    ''' get or set the id of the segment the edge belongs to
    ''' </summary>
    Public Property segmentID As Integer

    ''' <summary>
    ''' get or set the edge of the same segment in the opposite direction
    ''' </summary>
    Public Property twinE As clsTopEdge

    ''' <summary>
    ''' get or set the next edge of the ring walk
    ''' </summary>
    Public Property nextE As clsTopEdge

    ''' <summary>
    ''' get or set the direction: True walks the segment's stored points forward
    ''' </summary>
    Public Property edgeDirection As Boolean

    ''' <summary>
    ''' get or set the angle of the edge where it leaves its start node, in degrees (-180 to 180)
    ''' </summary>
    Public Property segAngle As Double

    ''' <summary>
    ''' get or set the ring mark: 0 unvisited, -1 walked or dropped, above 0 the ring id
    ''' </summary>
    Public Property polyID As Integer

End Class
End Namespace
