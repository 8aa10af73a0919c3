' Holds a mesh triangle through one of its half-edges. The three corners are the end vertex of
' that half-edge and of the next two along nextHE, read from a vertex list by 1-based index. From
' those corners it derives the circumscribed circle's center and radius and the longest side.
Namespace DormeRia
''' <summary>
''' Defines the face of a mesh
''' </summary>
Public Class clsTriangle
    Protected _he As clsHEdge
    Protected _inDA As Integer

    Sub New()
        _he = Nothing
        _inDA = 0
    End Sub

    Public Property HalfEdge() As clsHEdge
        Get
            Return _he
        End Get
        Set(ByVal value As clsHEdge)
            _he = value
        End Set
    End Property

    Public Property inDA() As Integer
        Get
            Return _inDA
        End Get
        Set(ByVal value As Integer)
            _inDA = value
        End Set
    End Property

    ''' <summary>
    ''' Solves the two equal-distance equations, corner A to B and corner B to C, by Cramer's rule;
    ''' div is their determinant. For A(0,0), B(2,0), C(0,2), div is 8 and the center is (1,1).
    ''' Collinear corners give a div of 0, and the ByRef outputs keep the values passed in.
    ''' </summary>
    Public Sub getCenter(ByRef vList As List(Of clsVertex), ByRef centerX As Double, ByRef centerY As Double)
        Try

            Dim Ax As Double
            Dim Ay As Double
            Dim Bx As Double
            Dim By As Double
            Dim Cx As Double
            Dim Cy As Double

            ' EndVertex is treated as 1-based, hence the -1.
            Ax = vList(_he.EndVertex - 1).x
            Ay = vList(_he.EndVertex - 1).y
            Bx = vList(_he.nextHE.EndVertex - 1).x
            By = vList(_he.nextHE.EndVertex - 1).y
            Cx = vList(_he.nextHE.nextHE.EndVertex - 1).x
            Cy = vList(_he.nextHE.nextHE.EndVertex - 1).y

            Dim A As Double = Ax - Bx
            Dim d As Double = Ay - By
            Dim B As Double = Bx - Cx
            Dim E As Double = By - Cy

            Dim f1 As Double = Ax * Ax - Bx * Bx
            Dim f2 As Double = Ay * Ay - By * By
            Dim f3 As Double = Bx * Bx - Cx * Cx
            Dim f4 As Double = By * By - Cy * Cy

            Dim div As Double = 2 * (A * E - d * B)

            Select Case div
                Case Is <> 0@
                    centerX = (E * (f1 + f2) - d * (f3 + f4)) / div
                    centerY = (A * (f3 + f4) - B * (f1 + f2)) / div
                Case Else
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Distance from the center to corner A; for the example triangle that is the square root of 2.
    ''' Any exception is swallowed and the function then returns 0.
    ''' </summary>
    Public Function getRadius(ByRef vList As List(Of clsVertex)) As Double
        Try
            Dim Ax As Double
            Dim Ay As Double
            Ax = vList(_he.EndVertex - 1).x
            Ay = vList(_he.EndVertex - 1).y
            ' Preset to infinity so that collinear corners, where getCenter leaves it unchanged,
            ' give an infinite radius.
            Dim cX As Double = Double.PositiveInfinity
            Dim cY As Double
            getCenter(vList, cX, cY)
            Dim dX As Double = cX - Ax
            Dim dY As Double = cY - Ay
            Dim r As Double
            Dim rs As Double = dX * dX + dY * dY
            r = Math.Sqrt(rs)
            Return r
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Has no handler, so a bad vertex index or a missing half-edge raises to the caller. The
    ''' example triangle returns 2√2, about 2.83.
    ''' </summary>
    Public Function getMaxSideLength(ByRef vList As List(Of clsVertex)) As Double
        Dim Ax As Double
        Dim Ay As Double
        Dim Bx As Double
        Dim By As Double
        Dim Cx As Double
        Dim Cy As Double

        Ax = vList(_he.EndVertex - 1).x
        Ay = vList(_he.EndVertex - 1).y
        Bx = vList(_he.nextHE.EndVertex - 1).x
        By = vList(_he.nextHE.EndVertex - 1).y
        Cx = vList(_he.nextHE.nextHE.EndVertex - 1).x
        Cy = vList(_he.nextHE.nextHE.EndVertex - 1).y
        Dim a1 As Double = Math.Sqrt(((Ax - Bx) * (Ax - Bx)) + ((Ay - By) * (Ay - By)))
        Dim a2 As Double = Math.Sqrt(((Bx - Cx) * (Bx - Cx)) + ((By - Cy) * (By - Cy)))
        Dim a3 As Double = Math.Sqrt(((Ax - Cx) * (Ax - Cx)) + ((Ay - Cy) * (Ay - Cy)))
        Dim amax1 As Double = Math.Max(a1, a2)
        Dim amax2 As Double = Math.Max(amax1, a3)
        Return amax2
    End Function
End Class
End Namespace
