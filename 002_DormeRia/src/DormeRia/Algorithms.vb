' Supplies an orientation test and an arc densifier for clsTopPnt points. orientation forms the
' two consecutive edge vectors and passes them to detSign. detSign finds the sign of their cross
' product through comparisons and Euclid-style reductions rather than by multiplying the
' components. addArcPoints appends points along a circular arc to the caller's list, taking the
' sweep direction from the centre's pType and the output order from a flag. The module keeps no
' state between calls.
Namespace DormeRia
Public Module Algorithms
    'This method process the orientation of three given consecutive points P1->P2->Q
    'If Orientation =  1 then Q is Clockwise relative to P1->P2
    'If Orientation = -1 then Q is Counterclockwise relative to P1->P2
    'If Orientation =  0 then Q is on the line P1->P2
    Function orientation(ByRef p1 As clsTopPnt, ByRef p2 As clsTopPnt, ByRef q As clsTopPnt) As Integer
        ' Any exception, such as one from a Nothing point, is swallowed and leaves the default
        ' result 0, the same value as for collinear points.
        Try
            Dim x1, x2, y1, y2 As Double
            x1 = p2.x - p1.x
            y1 = p2.y - p1.y
            x2 = q.x - p2.x
            y2 = q.y - p2.y

            ' detSign returns the sign of x1*y2 - y1*x2 for edge P1->P2 and edge P2->Q. Example:
            ' P1=(0,0), P2=(1,0), Q=(1,1) give (1,0) and (0,1), and the y1 = 0 branch returns 1.
            orientation = detSign(x1, y1, x2, y2)

        Catch ex As Exception

        End Try
    End Function

    'This is Shewchuk’s Implementation of the Euclidean distance based orientation detection
    'Warning: This code has been altered so that the parameters x1,y1,x2, and y2 are the ones
    'tha do NOT contain the origin.
    Function detSign(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Integer
        Dim quot As Double
        Dim count As Long

        count = 0
        Dim sign As Integer

        ' sign records whether the current pair's determinant equals the input's or is its
        ' negation; swapping the two vectors or negating exactly one of them flips it.
        sign = 1
        ' With x1 or y2 zero the determinant reduces to -y1*x2, so its sign is read from the signs
        ' of y1 and x2; the next block does the same for x1*y2.
        If (x1 = 0) Or (y2 = 0) Then
            If (y1 = 0) Or (x2 = 0) Then Return 0
            If (y1 > 0) Then
                If (x2 > 0) Then
                    Return -sign
                Else
                    Return sign
                End If
            End If
            If (x2 > 0) Then
                Return sign
            Else
                Return -sign
            End If
        End If
        If (y1 = 0) Or (x2 = 0) Then
            If (y2 > 0) Then
                If (x1 > 0) Then
                    Return sign
                Else
                    Return -sign
                End If
            End If
            If (x1 > 0) Then
                Return -sign
            Else
                Return sign
            End If
        End If
        ' Normalise so that 0 < y1 <= y2; negating both vectors leaves the determinant unchanged,
        ' which is why that branch keeps sign.
        If (0 < y1) Then
            If (0 < y2) Then
                If (y1 <= y2) Then
                Else
                    sign = -sign
                    Dim t = x1 'Swap
                    x1 = x2 'Swap
                    x2 = t 'Swap
                    t = y1 'Swap
                    y1 = y2 'Swap
                    y2 = t 'Swap
                End If
            Else
                If (y1 <= -y2) Then
                    sign = -sign
                    x2 = -x2
                    y2 = -y2
                Else
                    Dim t = x1 'Swap
                    x1 = -x2 'Swap
                    x2 = t 'Swap
                    t = y1 'Swap
                    y1 = -y2 'Swap
                    y2 = t 'Swap
                End If
            End If
        Else
            If (0 < y2) Then
                If (-y1 <= y2) Then
                    sign = -sign
                    x1 = -x1
                    y1 = -y1
                Else
                    Dim t = -x1 'Swap
                    x1 = x2 'Swap
                    x2 = t 'Swap
                    t = -y1 'Swap
                    y1 = y2 'Swap
                    y2 = t 'Swap
                End If
            Else
                If (y1 >= y2) Then
                    x1 = -x1
                    y1 = -y1
                    x2 = -x2
                    y2 = -y2
                Else
                    sign = -sign
                    Dim t = -x1 'Swap
                    x1 = -x2 'Swap
                    x2 = t 'Swap
                    t = -y1 'Swap
                    y1 = -y2 'Swap
                    y2 = t 'Swap
                End If
            End If
        End If
        ' Opposite x signs, or x1 > x2, already decide the result; otherwise the x values are
        ' mirrored so the loop starts with 0 < x1 <= x2.
        If (0 < x1) Then
            If (0 < x2) Then
                If (x1 <= x2) Then
                Else
                    Return sign
                End If
            Else
                Return sign
            End If
        Else
            If (0 < x2) Then
                Return -sign
            Else
                If (x1 >= x2) Then
                    sign = -sign
                    x1 = -x1
                    x2 = -x2
                Else
                    Return -sign
                End If
            End If
        End If

        ' Subtracting a whole multiple of one vector from the other keeps the determinant. Each
        ' step shrinks the pair until a comparison decides the sign or a component reaches zero,
        ' and the loop is left only through Return.
        While True
            'Euclidean Step
            count = count + 1
            ' In exact arithmetic this leaves 0 <= x2 < x1, so a negative y2 means a negative
            ' determinant and y2 > y1 means a positive one.
            quot = Math.Floor(x2 / x1)
            x2 = x2 - (quot * x1)
            y2 = y2 - (quot * y1)
            If (y2 < 0) Then Return -sign
            If (y2 > y1) Then Return sign
            ' If the remainder is more than half of x1, v1 - v2 is used instead; this negates the
            ' determinant, hence the flip, and keeps the remainders small.
            If (x1 > (x2 + x2)) Then
                If (y1 < (y2 + y2)) Then Return sign
            Else
                If (y1 > (y2 + y2)) Then Return -sign
                x2 = x1 - x2
                y2 = y1 - y2
                sign = -sign
            End If

            'GCD Step
            If (y2 = 0) Then
                ' A zero y2 with a nonzero x2 settles the sign; a zero second vector means the two
                ' vectors are dependent, giving 0.
                If (x2 <> 0) Then Return -sign
                Return 0
            End If
            If (x2 = 0) Then Return sign
            ' Same reduction with the roles swapped, so the returns are mirrored.
            quot = Math.Floor(x1 / x2)
            x1 = x1 - (quot * x2)
            y1 = y1 - (quot * y2)
            If (y1 < 0) Then Return sign
            If (y1 > y2) Then Return -sign

            If (x2 > (x1 + x1)) Then
                If (y2 < (y1 + y1)) Then Return -sign
            Else
                If (y2 > (y1 + y1)) Then Return sign
                x1 = x2 - x1
                y1 = y2 - y1
                sign = -sign
            End If

            'Euclidean Step
            If (y1 = 0) Then
                If (x1 <> 0) Then Return sign
                Return 0
            End If
            If (x1 = 0) Then Return -sign

        End While

    End Function

    'Creates point elements that lie on a circle arc in the correct order.
    Function addArcPoints(ByRef ringPointList As List(Of clsTopPnt), ByRef cenPnt As clsTopPnt, _
                          ByRef startPnt As clsTopPnt, ByRef endPnt As clsTopPnt, _
                          ByVal bEdgeDirection As Boolean) As Integer
        Dim i As Integer
        Dim theta As Double
        ' Angular step in radians between generated points.
        Const diff As Double = 0.02
        Dim pi As Double = 4 * Math.Atan(1)
        Dim angle1, angle2 As Double
        Dim totPoints As Integer = 0

        Try
            Dim dx As Double = cenPnt.x - startPnt.x
            Dim dy As Double = cenPnt.y - startPnt.y
            ' The radius comes from startPnt only; endPnt supplies just its angle.
            Dim rad As Double = Math.Sqrt((dx * dx) + (dy * dy))
            Dim totalNum As Integer
            ' True emits points from start toward end; False walks the same arc from end back to
            ' start.
            If bEdgeDirection Then
                ' For pType 1 the angle increases, so angle2 is lifted by 2*pi to make the span
                ' positive; equal angles give a full turn.
                If cenPnt.pType = 1 Then 'Clockwise
                    angle1 = Math.Atan2((startPnt.y - cenPnt.y), (startPnt.x - cenPnt.x))
                    angle2 = Math.Atan2((endPnt.y - cenPnt.y), (endPnt.x - cenPnt.x))
                    If angle2 <= angle1 Then angle2 += 2 * pi
                    totalNum = CInt(Math.Floor((angle2 - angle1) / diff))
                    ' Stopping at totalNum - 2 adds neither endpoint and leaves a gap of 0.04 to
                    ' 0.06 radians before the far end. Example: a quarter circle (1.5708) gives
                    ' totalNum 78 and 76 points, the last at angle1 + 1.52. Spans under 0.06 add
                    ' nothing.
                    For i = 1 To totalNum - 2
                        theta = angle1 + (i * diff)
                        Dim ptx As Double = cenPnt.x + rad * Math.Cos(theta)
                        Dim pty As Double = cenPnt.y + rad * Math.Sin(theta)
                        ringPointList.Add(New clsTopPnt(ptx, pty, 0))
                        totPoints = totPoints + 1
                    Next
                ElseIf cenPnt.pType = 2 Then  'Counterclockwise
                    angle1 = Math.Atan2((startPnt.y - cenPnt.y), (startPnt.x - cenPnt.x))
                    angle2 = Math.Atan2((endPnt.y - cenPnt.y), (endPnt.x - cenPnt.x))
                    If angle1 <= angle2 Then angle1 += 2 * pi
                    totalNum = CInt(Math.Floor((angle1 - angle2) / diff))
                    For i = 1 To totalNum - 2
                        theta = angle1 - (i * diff)
                        Dim ptx As Double = cenPnt.x + rad * Math.Cos(theta)
                        Dim pty As Double = cenPnt.y + rad * Math.Sin(theta)
                        ringPointList.Add(New clsTopPnt(ptx, pty, 0))
                        totPoints = totPoints + 1
                    Next 'i
                End If
            Else    'Reverse the direction
                ' Same arcs as above, but theta counts back from angle2, so the points come out in
                ' reverse order.
                If cenPnt.pType = 1 Then 'Clockwise
                    angle1 = Math.Atan2((startPnt.y - cenPnt.y), (startPnt.x - cenPnt.x))
                    angle2 = Math.Atan2((endPnt.y - cenPnt.y), (endPnt.x - cenPnt.x))
                    If angle2 <= angle1 Then angle2 += 2 * pi
                    totalNum = CInt(Math.Floor((angle2 - angle1) / diff))
                    For i = 1 To totalNum - 2
                        theta = angle2 - (i * diff)
                        Dim ptx As Double = cenPnt.x + rad * Math.Cos(theta)
                        Dim pty As Double = cenPnt.y + rad * Math.Sin(theta)
                        ringPointList.Add(New clsTopPnt(ptx, pty, 0))
                        totPoints = totPoints + 1
                    Next 'i
                ElseIf cenPnt.pType = 2 Then  'Counterclockwise
                    angle1 = Math.Atan2((startPnt.y - cenPnt.y), (startPnt.x - cenPnt.x))
                    angle2 = Math.Atan2((endPnt.y - cenPnt.y), (endPnt.x - cenPnt.x))
                    If angle1 <= angle2 Then angle1 += 2 * pi
                    totalNum = CInt(Math.Floor((angle1 - angle2) / diff))
                    For i = 1 To totalNum - 2
                        theta = angle2 + (i * diff)
                        Dim ptx As Double = cenPnt.x + rad * Math.Cos(theta)
                        Dim pty As Double = cenPnt.y + rad * Math.Sin(theta)
                        ringPointList.Add(New clsTopPnt(ptx, pty, 0))
                        totPoints = totPoints + 1
                    Next 'i
                End If
            End If

            ' Counts only the points added by this call; a pType other than 1 or 2 adds none and
            ' returns 0.
            addArcPoints = totPoints
        Catch ex As Exception
            ' Points appended before the exception remain in the list even though 0 is returned.
            addArcPoints = 0
        End Try
    End Function

End Module
End Namespace
