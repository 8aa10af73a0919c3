Namespace DormeRia
''' <summary>
''' One straight piece of a contour line from (x1, y1) to (x2, y2) in map coordinates, at the
''' contour level it was traced for.
''' </summary>
Public Class clsSegment

    ''' <summary>
    ''' create a new segment from its two end points and its contour level
    ''' </summary>
    Public Sub New(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal level As Double)
        Me.x1 = x1
        Me.y1 = y1
        Me.x2 = x2
        Me.y2 = y2
        Me.level = level
    End Sub

    ''' <summary>
    ''' get or set the x coordinate of the start point
    ''' </summary>
    Public Property x1 As Double

    ''' <summary>
    ''' get or set the y coordinate of the start point
    ''' </summary>
    Public Property y1 As Double

    ''' <summary>
    ''' get or set the x coordinate of the end point
    ''' </summary>
    Public Property x2 As Double

    ''' <summary>
    ''' get or set the y coordinate of the end point
    ''' </summary>
    Public Property y2 As Double

    ''' <summary>
    ''' get or set the contour level (also the z value of the written line)
    ''' </summary>
    Public Property level As Double

End Class
End Namespace
