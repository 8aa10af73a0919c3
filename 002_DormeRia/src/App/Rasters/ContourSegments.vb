Namespace App.Rasters
Partial Module ContourGenerator
    ''' <summary>
    ''' Fills levels with every dBase + k * dInterval that lies inside [dMin, dMax], lowest first.
    ''' Returns False when the interval is not positive or the range is empty or not a number.
    ''' </summary>
    Public Function getContourLevels(ByRef levels() As Double, ByVal dInterval As Double, ByVal dBase As Double, _
                                     ByVal dMin As Double, ByVal dMax As Double) As Boolean
        Try
            levels = New Double() {}
            If Not (dInterval > 0) Then Return False
            If Not (dMin <= dMax) Then Return False
            Dim kFirst As Long = CLng(Math.Ceiling((dMin - dBase) / dInterval))
            Dim kLast As Long = CLng(Math.Floor((dMax - dBase) / dInterval))
            If kLast < kFirst Then Return True
            ReDim levels(CInt(kLast - kFirst))
            For k As Long = kFirst To kLast
                levels(CInt(k - kFirst)) = dBase + k * dInterval
            Next
            Return True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message & Utilities.GetErrorDetails(), "getContourLevels", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Traces the level crossings of one block with marching squares. data holds xs.Length columns
    ''' by ys.Length rows of cell values, xs and ys their cell-centre coordinates. Each square of
    ''' four neighbouring centres gives at most two segments per level; a corner counts as above a
    ''' level when its value is equal or higher. The two saddle cases are settled by the mean of the
    ''' four corners. Never returns Nothing.
    ''' </summary>
    Public Function buildSegments(ByVal data() As Single, ByVal xs() As Double, ByVal ys() As Double, _
                                  ByVal levels() As Double) As List(Of DormeRia.clsSegment)
        Dim segs As New List(Of DormeRia.clsSegment)
        Dim cols As Integer = xs.Length
        Dim nRows As Integer = ys.Length
        If cols < 2 Or nRows < 2 Or levels Is Nothing Then Return segs
        For r As Integer = 0 To nRows - 2
            For c As Integer = 0 To cols - 2
                Dim tl As Double = data(c + r * cols)
                Dim tr As Double = data(c + 1 + r * cols)
                Dim bl As Double = data(c + (r + 1) * cols)
                Dim br As Double = data(c + 1 + (r + 1) * cols)
                Dim vMin As Double = Math.Min(Math.Min(tl, tr), Math.Min(bl, br))
                Dim vMax As Double = Math.Max(Math.Max(tl, tr), Math.Max(bl, br))
                For Each lev As Double In levels
                    If lev <= vMin Or lev > vMax Then Continue For
                    Dim iCase As Integer = 0
                    If tl >= lev Then iCase += 8
                    If tr >= lev Then iCase += 4
                    If br >= lev Then iCase += 2
                    If bl >= lev Then iCase += 1
                    ' crossing points on the four edges, always interpolated left to right and top
                    ' to bottom so that neighbouring squares share exact end points
                    Dim xT As Double = xs(c) + (lev - tl) / (tr - tl) * (xs(c + 1) - xs(c))
                    Dim xB As Double = xs(c) + (lev - bl) / (br - bl) * (xs(c + 1) - xs(c))
                    Dim yL As Double = ys(r) + (lev - tl) / (bl - tl) * (ys(r + 1) - ys(r))
                    Dim yR As Double = ys(r) + (lev - tr) / (br - tr) * (ys(r + 1) - ys(r))
                    Dim bCentreAbove As Boolean = (tl + tr + bl + br) / 4 >= lev
                    Select Case iCase
                        Case 1, 14
                            addSegment(segs, xs(c), yL, xB, ys(r + 1), lev)
                        Case 2, 13
                            addSegment(segs, xB, ys(r + 1), xs(c + 1), yR, lev)
                        Case 3, 12
                            addSegment(segs, xs(c), yL, xs(c + 1), yR, lev)
                        Case 4, 11
                            addSegment(segs, xT, ys(r), xs(c + 1), yR, lev)
                        Case 6, 9
                            addSegment(segs, xT, ys(r), xB, ys(r + 1), lev)
                        Case 7, 8
                            addSegment(segs, xs(c), yL, xT, ys(r), lev)
                        Case 5, 10
                            ' saddle: the centre joins the two corners on its own side
                            If (iCase = 5) = bCentreAbove Then
                                addSegment(segs, xs(c), yL, xT, ys(r), lev)
                                addSegment(segs, xB, ys(r + 1), xs(c + 1), yR, lev)
                            Else
                                addSegment(segs, xT, ys(r), xs(c + 1), yR, lev)
                                addSegment(segs, xs(c), yL, xB, ys(r + 1), lev)
                            End If
                    End Select
                Next
            Next
        Next
        Return segs
    End Function

    Private Sub addSegment(ByVal segs As List(Of DormeRia.clsSegment), ByVal x1 As Double, ByVal y1 As Double, _
                           ByVal x2 As Double, ByVal y2 As Double, ByVal level As Double)
        segs.Add(New DormeRia.clsSegment(x1, y1, x2, y2, level))
    End Sub

    ''' <summary>
    ''' Writes the segments of one block to the layer, one feature per level
    ''' (ETR_WriteContourSegments). With iSmooth above 0 the segments of each level are first
    ''' joined into lines whose inner vertices are moved to the mean of the iSmooth vertices on
    ''' either side (at most 4, a 9-vertex window); the ends of each line stay where they are.
    ''' </summary>
    Public Function writeSegments(ByVal outLayer As DormeRia.clsLayer, ByVal segs As List(Of DormeRia.clsSegment), ByVal iSmooth As Integer, _
                                  ByVal bZ As Boolean, ByVal dCellSize As Double) As Boolean
        If iSmooth > 0 Then segs = smoothSegments(segs, Math.Min(iSmooth, 4))
        Return ETR_WriteContourSegments(outLayer, segs, bZ)
    End Function

    Private Function smoothSegments(ByVal segs As List(Of DormeRia.clsSegment), ByVal k As Integer) As List(Of DormeRia.clsSegment)
        Dim result As New List(Of DormeRia.clsSegment)
        ' segments of one level meet at exactly equal end points (buildSegments)
        Dim atPoint As New Dictionary(Of Tuple(Of Double, Double, Double), List(Of Integer))
        For i As Integer = 0 To segs.Count - 1
            For Each key In {Tuple.Create(segs(i).level, segs(i).x1, segs(i).y1), Tuple.Create(segs(i).level, segs(i).x2, segs(i).y2)}
                If Not atPoint.ContainsKey(key) Then atPoint.Add(key, New List(Of Integer))
                atPoint(key).Add(i)
            Next
        Next
        Dim used(segs.Count - 1) As Boolean
        For i As Integer = 0 To segs.Count - 1
            If used(i) Then Continue For
            used(i) = True
            Dim lev As Double = segs(i).level
            Dim pts As New List(Of Double()) From {New Double() {segs(i).x1, segs(i).y1}, New Double() {segs(i).x2, segs(i).y2}}
            For pass As Integer = 1 To 2
                ' extend from the last point, then turn the line round and extend the other end
                Dim bMore As Boolean = True
                Do While bMore
                    bMore = False
                    Dim last As Double() = pts(pts.Count - 1)
                    For Each j As Integer In atPoint(Tuple.Create(lev, last(0), last(1)))
                        If used(j) Then Continue For
                        used(j) = True
                        If segs(j).x1 = last(0) And segs(j).y1 = last(1) Then
                            pts.Add(New Double() {segs(j).x2, segs(j).y2})
                        Else
                            pts.Add(New Double() {segs(j).x1, segs(j).y1})
                        End If
                        bMore = True
                        Exit For
                    Next
                Loop
                pts.Reverse()
            Next
            Dim n As Integer = pts.Count
            Dim sm(n - 1)() As Double
            For v As Integer = 0 To n - 1
                If v = 0 Or v = n - 1 Then
                    sm(v) = pts(v)
                Else
                    Dim lo As Integer = Math.Max(0, v - k), hi As Integer = Math.Min(n - 1, v + k)
                    Dim sx As Double = 0, sy As Double = 0
                    For w As Integer = lo To hi
                        sx += pts(w)(0)
                        sy += pts(w)(1)
                    Next
                    sm(v) = New Double() {sx / (hi - lo + 1), sy / (hi - lo + 1)}
                End If
            Next
            For v As Integer = 0 To n - 2
                result.Add(New DormeRia.clsSegment(sm(v)(0), sm(v)(1), sm(v + 1)(0), sm(v + 1)(1), lev))
            Next
        Next
        Return result
    End Function
End Module
End Namespace
