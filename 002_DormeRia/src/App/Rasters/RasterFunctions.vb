' Computes per-cell raster values over a block of Single values stored row by row, where cell (x,
' y) sits at index x + y * blockW. The surface functions (slope, aspect, hillshade, curvature,
' majority and smoothing) read a fixed 3x3 or 5x5 window around one cell. The focal statistic
' functions read neighbour offsets from a kernel list instead, and defStats stores the chosen one
' in the shared ActiveFocalStat delegate so a caller can apply one statistic to every cell without
' branching. The point and zonal functions collect valid values into a list and hand it to
' ETR_GetStats and, when bAddition is set, to ETR_GetMinMajVar, which together fill a clsStats.
' The per-cell functions return outNoData, or Nothing where the result is a clsStats, when the
' centre cell equals inNodata, and they turn any exception into that same result.
Imports DormeRia

Namespace App.Rasters
Partial Module RasterFunctions
    ''' <summary>
    ''' Signature matched by every ETR_CellStats* function below, which lets defStats assign any of
    ''' them to ActiveFocalStat. kernelList holds neighbour offsets relative to the centre cell (x,
    ''' y).
    ''' </summary>
    Delegate Function ETR_FocalStats(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                    ByVal dCellSize As Double, ByVal kernelList As List(Of clsXY), ByVal inNodata As Double, ByVal outNoData As Double) As Double

    ''' <summary>
    ''' Holds whichever statistic function defStats last assigned. An unrecognised name passed to
    ''' defStats leaves the previous assignment in place, so defStats must have matched a name
    ''' before this delegate is invoked.
    ''' </summary>
    Public ActiveFocalStat As ETR_FocalStats

    ' #################################################################################################################
    '               SURFACE RASTER FUNCTIONS
    ' #################################################################################################################

    ' calculate cell Slope value using 3rd order finite difference method
    ' resulting slope in degrees (0- horizontal, 90 - vertical)
    ' Burrough, P.A., and McDonnell R.A, 1998, Principles of Geographical Information Systems
    Public Function ETR_CellSlope(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                  ByVal dCellSize As Double, ByVal inNodata As Double, ByVal outNoData As Double, _
                                  Optional ByVal bDegrees As Boolean = False) As Double
        Try
            ' The block is stored row by row, so the centre cell (x, y) is found at x + y *
            ' blockW, and each neighbour is read the same way.
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value

            ' Set up Index Matrices
            Dim X_Offset() As Integer = {1, 1, 1, 0, -1, -1, -1, 0}
            ' The eight neighbours run clockwise from the upper right, with row 0 at the top: k =
            ' 0 is (x+1, y-1), 1 is right, 2 is lower right, 3 is below, 4 is lower left, 5 is
            ' left, 6 is upper left and 7 is above. The gradient formulas below depend on this
            ' order.
            Dim Y_Offset() As Integer = {-1, 0, 1, 1, 1, 0, -1, -1}
            Dim pixels(0 To 7) As Single

            ' Shift x, y for 9-cell window
            Dim dTop As Integer
            Dim dLeft As Integer
            ' The weights 1, 2, 1 on each side add up to 4, and the two sides lie two cells apart,
            ' so dividing by 8 cell widths turns the weighted difference into a rise per unit of
            ' distance.
            Dim filterSize As Double = dCellSize * 8.0# ' Size of filter times cell dimension
            Dim dzdx As Double = 0.0#
            Dim dzdy As Double = 0.0#
            Dim dOut As Double
            Dim dConv As Double = 1.0#
            ' bDegrees picks the output unit. The rise ratio is either turned into an angle with
            ' Atan and scaled to degrees, or multiplied by 100 to give percent rise, which is the
            ' default.
            If bDegrees Then
                dConv = 180.0# / Math.PI
            Else
                dConv = 100.0#
            End If
            If inV <> inNodata Then
                For k As Integer = 0 To 7
                    ' adjust coordinates
                    dLeft = x + X_Offset(k) ' row
                    dTop = y + Y_Offset(k) ' column
                    ' dLeft is the neighbour's column and dTop its row. A neighbour outside the
                    ' block or holding no-data is replaced by the centre value, so that side adds
                    ' no rise. At the right edge of the block, for example, the right column
                    ' equals the centre, and the gradient comes only from the left column against
                    ' the centre.
                    If dLeft >= 0 And dLeft <= blockW - 1 Then
                        If dTop >= 0 And dTop <= blockH - 1 Then
                            pixels(k) = inData(dLeft + dTop * blockW)
                            If pixels(k) = inNodata Then
                                pixels(k) = inV
                            End If
                        Else
                            pixels(k) = inV
                        End If
                    Else
                        pixels(k) = inV
                    End If
                Next k

                ' @ z1 z2 z3
                ' @ z4  @ z5
                ' @ z6 z7 z8
                dzdx = ((pixels(6) + 2 * pixels(5) + pixels(4)) - (pixels(0) + 2 * pixels(1) + pixels(2))) / filterSize
                ' dzdx is the weighted left column (6, 5, 4) minus the right column (0, 1, 2), and
                ' dzdy is the top row (6, 7, 0) minus the bottom row (4, 3, 2). Their signs do not
                ' matter here because only the squares are used. Example with dCellSize 1 and a
                ' plane rising 1 per cell to the right: dzdx = (-4 - 4) / 8 = -1 and dzdy = 0.
                dzdy = ((pixels(6) + 2 * pixels(7) + pixels(0)) - (pixels(4) + 2 * pixels(3) + pixels(2))) / filterSize

                ' Root sum of squares
                Dim slope As Double = dzdx * dzdx + dzdy * dzdy
                ' Continuing the example, the gradient magnitude is 1, which gives Atan(1) = 45
                ' degrees with bDegrees or 100 percent rise without it. A flat window gives 0 in
                ' both units.
                dOut = Math.Sqrt(slope)
                If bDegrees Then
                    dOut = Math.Atan(dOut) * dConv  ' degrees
                Else
                    dOut = dOut * dConv  ' % rise
                End If
            Else
                dOut = outNoData
            End If

            Return dOut
        Catch ex As Exception
            Return outNoData
        End Try
    End Function

    ' calculate cell Aspect value using 3rd order finite difference method
    Public Function ETR_CellAspect(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                   ByVal dCellSize As Double, ByVal inNodata As Double, ByVal outNoData As Double) As Double
        Try
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value
            Dim pixels(0 To 7) As Single
            ' Set up Index Matrices
            Dim X_Offset() As Integer = {1, 1, 1, 0, -1, -1, -1, 0}
            Dim Y_Offset() As Integer = {-1, 0, 1, 1, 1, 0, -1, -1}

            ' Shift x, y for 9-cell window
            Dim k As Integer
            Dim dTop As Integer
            Dim dLeft As Integer
            Dim filterSize As Double = dCellSize * 8.0# ' Size of filter times cell dimension
            Dim dzdx As Double = 0.0#
            Dim dzdy As Double = 0.0#
            Dim dConv As Double = 180.0# / Math.PI
            Dim dOut As Double
            If inV <> inNodata Then
                For k = 0 To 7
                    ' adjust coordinates
                    dLeft = x + X_Offset(k) ' row
                    dTop = y + Y_Offset(k) ' column
                    ' Missing and out-of-block neighbours take the centre value exactly as in
                    ' ETR_CellSlope, so the aspect of an edge cell comes only from the neighbours
                    ' that exist.
                    If dLeft >= 0 And dLeft <= blockW - 1 Then
                        If dTop >= 0 And dTop <= blockH - 1 Then
                            pixels(k) = inData(dLeft + dTop * blockW)
                            If pixels(k) = inNodata Then pixels(k) = inV
                        Else
                            pixels(k) = inV
                        End If
                    Else
                        pixels(k) = inV
                    End If
                Next k

                ' @ z1 z2 z3
                ' @ z4  @ z5
                ' @ z6 z7 z8
                dzdx = ((pixels(6) - pixels(4)) + 2 * (pixels(7) - pixels(3)) + pixels(0) - pixels(2)) / filterSize
                ' Unlike ETR_CellSlope, dzdx here is the weighted top row (6, 7, 0) minus the
                ' bottom row (4, 3, 2), and dzdy is the weighted right column (0, 1, 2) minus the
                ' left column (6, 5, 4). The aspect branches below are written against this
                ' pairing.
                dzdy = ((pixels(2) - pixels(4)) + 2 * (pixels(1) - pixels(5)) + pixels(0) - pixels(6)) / filterSize

                Dim aspect As Double
                ' A flat window returns -1, which lies outside the (0, 360] range that the other
                ' two branches produce, so it can be told apart from any real direction.
                If dzdx = 0.0# And dzdy = 0.0# Then
                    aspect = -1.0#  ' indicated as flat
                ElseIf dzdy = 0.0# Then
                    ' With dzdy zero the Atan ratio would divide by zero, so the angle is set
                    ' directly: a top row higher than the bottom row gives 180, and a lower top
                    ' row gives 360.
                    aspect = 270 - 90 * Math.Sign(dzdx)
                Else
                    ' The term 90 * (dzdy / Abs(dzdy)) is plus or minus 90 by the sign of dzdy.
                    ' Windows rising to the right therefore land in (180, 360) and windows rising
                    ' to the left in (0, 180). Example: with only the right column higher, dzdx =
                    ' 0 and dzdy > 0, giving 180 - 0 + 90 = 270; the mirrored window gives 90.
                    aspect = 180 - (Math.Atan(dzdx / dzdy) * dConv) + 90 * (dzdy / Math.Abs(dzdy))
                End If
                dOut = aspect
            Else
                dOut = outNoData
            End If
            Return dOut
        Catch ex As Exception
            Return outNoData
        End Try
    End Function

    ' calculate cell Hillshade (e.g, light source & surface interaction)
    ' value using 3rd order finite difference method
    Public Function ETR_CellHillshade(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                      ByVal dCellSize As Double, ByVal inNodata As Double, ByVal outNoData As Double, _
                                      ByVal dAz As Double, ByVal dAlt As Double) As Double
        Try
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value
            ' Set up Index Matrices
            Dim X_Offset() As Integer = {1, 1, 1, 0, -1, -1, -1, 0}
            Dim Y_Offset() As Integer = {-1, 0, 1, 1, 1, 0, -1, -1}
            Dim pixels(0 To 7) As Single

            ' Shift x, y for 9-cell window
            Dim k As Integer
            Dim dTop As Integer
            Dim dLeft As Integer
            Dim filterSize As Double = dCellSize * 8.0#   ' Size of filter times cell dimension
            Dim dzdx As Double = 0.0#
            Dim dzdy As Double = 0.0#
            ' dConv turns radians into degrees and dConv2 turns degrees back into radians. dAz and
            ' dAlt are therefore taken in degrees, like the slope and aspect computed below.
            Dim dConv As Double = 180.0# / Math.PI
            Dim dConv2 As Double = Math.PI / 180.0#
            Dim dOut As Double
            Dim dSlope As Double = 0.0#
            Dim dAspect As Double = 0.0#
            If inV <> inNodata Then
                For k = 0 To 7
                    ' adjust coordinates
                    dLeft = x + X_Offset(k) ' row
                    dTop = y + Y_Offset(k) ' column
                    If dLeft >= 0 And dLeft <= blockW - 1 Then
                        If dTop >= 0 And dTop <= blockH - 1 Then
                            pixels(k) = inData(dLeft + dTop * blockW)
                            If pixels(k) = inNodata Then pixels(k) = inV
                        Else
                            pixels(k) = inV
                        End If
                    Else
                        pixels(k) = inV
                    End If
                Next k

                ' @ z1 z2 z3
                ' @ z4  @ z5
                ' @ z6 z7 z8
                dzdx = ((pixels(6) + 2 * pixels(5) + pixels(4)) - (pixels(0) + 2 * pixels(1) + pixels(2))) / filterSize
                ' Uses the same neighbour mapping and weighted differences as ETR_CellSlope, so
                ' dSlope matches ETR_CellSlope called with bDegrees set.
                dzdy = ((pixels(6) + 2 * pixels(7) + pixels(0)) - (pixels(4) + 2 * pixels(3) + pixels(2))) / filterSize

                dSlope = Math.Atan(Math.Sqrt(dzdx * dzdx + dzdy * dzdy)) * dConv  ' slope in degrees

                ' The aspect comes from RasterUtilities.ETR_AngleRadDeg applied to the two
                ' gradients. Its result is treated as degrees, since it is converted with dConv2
                ' together with dAz.
                dAspect = RasterUtilities.ETR_AngleRadDeg(dzdx, dzdy)

                ' The light model is cos(alt) * sin(slope) * cos(aspect - az) + sin(alt) *
                ' cos(slope). The result is neither scaled nor clamped, so it lies in [-1, 1], and
                ' faces turned away from the light come out negative. Example: a flat cell has
                ' slope 0, so only sin(alt) remains, which is about 0.707 for dAlt 45.
                Dim dShd1 As Double = Math.Cos(dAlt * dConv2) * Math.Sin(dSlope * dConv2) * Math.Cos((dAspect - dAz) * dConv2)
                Dim dShd2 As Double = Math.Sin(dAlt * dConv2) * Math.Cos(dSlope * dConv2)
                dOut = dShd1 + dShd2
            Else
                dOut = outNoData
            End If

            Return dOut
        Catch ex As Exception
            Return outNoData
        End Try
    End Function

    ' calculate cell concavity/convexity (e.g., + value for convexity, - for concavity) 
    ' value using 3rd order finite difference method
    ' levine 1985. encyclopedia of earth systems science
    Public Function ETR_CellCurvature(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                     ByVal dCellSize As Double, ByVal inNodata As Double, ByVal outNoData As Double, _
                                     ByVal sOp As String) As Double
        Try
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value
            ' Set up Index Matrices
            Dim X_Offset() As Integer = {1, 1, 1, 0, -1, -1, -1, 0}
            Dim Y_Offset() As Integer = {-1, 0, 1, 1, 1, 0, -1, -1}
            Dim pixels(0 To 7) As Single

            ' Shift x, y for 9-cell window
            Dim k As Integer
            Dim dTop As Integer
            Dim dLeft As Integer
            Dim filterX2 As Double = dCellSize * 2.0#  ' Size of filter times cell dimension
            Dim filterX4 As Double = dCellSize * 4.0#  ' Size of filter times cell dimension
            Dim filterSize As Double = dCellSize * 8.0#   ' Size of filter times cell dimension
            Dim filterCell As Double = dCellSize * dCellSize
            Dim filterCell4 As Double = filterCell * 4.0#
            Dim dconv As Double = 180.0# / Math.PI
            Dim D As Double ' cell distance constant
            Dim E As Double ' cell distance constant
            Dim F As Double = 0.0#
            Dim G As Double = 0.0#
            Dim H As Double = 0.0#
            Dim dOut As Double
            ' Neighbours are filled as in ETR_CellSlope. A missing or out-of-block neighbour takes
            ' the centre value, which halves that side's share of the second differences below.
            If inV <> inNodata Then
                For k = 0 To 7
                    ' adjust coordinates
                    dLeft = x + X_Offset(k) ' row
                    dTop = y + Y_Offset(k) ' column
                    If dLeft >= 0 And dLeft <= blockW - 1 Then
                        If dTop >= 0 And dTop <= blockH - 1 Then
                            pixels(k) = inData(dLeft + dTop * blockW)
                            If pixels(k) = inNodata Then pixels(k) = inV
                        Else
                            pixels(k) = inV
                        End If
                    Else
                        pixels(k) = inV
                    End If
                Next k

                ' sOp is matched after LCase, so letter case does not matter. Any other text
                ' matches no branch and leaves dOut at its default 0, which is what gets returned.
                If LCase(sOp) = "gaussian" Then
                    ' @ z1 z2 z3
                    ' @ z4  @ z5
                    ' @ z6 z7 z8
                    D = ((pixels(1) - pixels(5)) / filterX2)
                    ' D is the right neighbour minus the left neighbour, and E is the top
                    ' neighbour minus the bottom neighbour, each divided by two cell widths. These
                    ' are central first differences along the row and along the column.
                    E = ((pixels(7) - pixels(3)) / filterX2)
                    ' Returns 0 on a level cell (D and E both 0). The same test guards the mean and
                    ' profile branches.
                    If D = 0 And E = 0 Then
                        dOut = 0.0#
                        Return dOut
                    Else
                        ' F and G are second differences along the row and the column: the mean of
                        ' two opposite neighbours minus the centre, divided by the squared cell
                        ' size. H is the corner cross term, upper right plus lower left minus
                        ' upper left minus lower right, divided by 4 * dCellSize squared.
                        F = ((pixels(5) + pixels(1)) / 2 - inV) / filterCell
                        G = ((pixels(7) + pixels(3)) / 2 - inV) / filterCell
                        H = (-pixels(6) + pixels(0) + pixels(4) - pixels(2)) / (4.0# * filterCell)

                        Dim Da As Double = D * D
                        Dim Ea As Double = E * E

                        ' The factor -200 flips the sign and scales the result. Da + Ea cannot be
                        ' zero here, because D and E are not both zero.
                        dOut = -200.0# * (F * Ea + G * Da - H * D * E) / (Da + Ea)
                    End If
                ElseIf LCase(sOp) = "mean" Then
                    D = ((pixels(1) - pixels(5)) / filterX2)
                    E = ((pixels(7) - pixels(3)) / filterX2)
                    If D = 0 And E = 0 Then
                        dOut = 0.0#
                        Return dOut
                    Else
                        F = ((pixels(5) + pixels(1)) / 2 - inV) / filterCell
                        G = ((pixels(7) + pixels(3)) / 2 - inV) / filterCell
                        H = (-pixels(6) + pixels(0) + pixels(4) - pixels(2)) / (4.0# * filterCell)

                        ' Uses the same D, E, F, G and H as the gaussian branch, but weights F by
                        ' D squared and G by E squared, adds the H term rather than subtracting
                        ' it, and keeps a positive factor of 200. Example with dCellSize 1, centre
                        ' 10, left 11, right 13, top and bottom 12, and equal corners: D = 1, E =
                        ' 0, F = 2, G = 2 and H = 0. Mean then gives 200 * 2 = 400, while gaussian
                        ' gives -200 * 2 = -400.
                        dOut = 200.0# * (F * Math.Pow(D, 2.0#) + G * Math.Pow(E, 2.0#) + H * D * E) / (Math.Pow(D, 2.0#) + Math.Pow(E, 2.0#))
                    End If
                ElseIf LCase(sOp) = "profile" Then
                    D = ((pixels(1) - pixels(5)) / filterX2)
                    E = ((pixels(7) - pixels(3)) / filterX2)
                    If D = 0 And E = 0 Then
                        dOut = 0.0#
                        Return dOut
                    Else
                        F = ((pixels(5) + pixels(1)) / 2 - inV) / filterCell
                        G = ((pixels(7) + pixels(3)) / 2 - inV) / filterCell
                        ' Once D or E is non-zero, profile uses only the two second differences
                        ' and not the gradient itself. The same example gives -200 * (2 + 2) =
                        ' -800.
                        dOut = -200.0# * (F + G)
                    End If
                End If
            Else
                dOut = outNoData
            End If

            Return dOut
        Catch ex As Exception
            Return outNoData
        End Try
    End Function

    ' calculate majority (most frequently occurring) value in a 3-cell window
    Public Function ETR_CellMajority(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                    ByVal dCellSize As Double, ByVal inNodata As Double, ByVal outNoData As Double) As Single
        Try
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value
            ' Set up Index Matrices
            Dim X_Offset() As Integer = {0, 1, 1, 1, 0, -1, -1, -1, 0}
            Dim Y_Offset() As Integer = {0, -1, 0, 1, 1, 1, 0, -1, -1}
            Dim pixels(0 To 8) As Single

            ' Shift x, y for 9-cell window
            Dim k As Integer
            Dim dTop As Integer
            Dim dLeft As Integer

            Dim val As Single
            Dim zVal As Single
            Dim majorityCnt As Integer
            Dim maxMajorityVal As Single
            Dim currentCnt As Integer = 0
            Dim outV As Single
            If inV <> inNodata Then
                ' current cell is first in array
                pixels(0) = inV
                ' currentCnt counts the valid cells in the window and starts at 1 for the centre,
                ' which is known to be valid here.
                currentCnt = currentCnt + 1

                For k = 1 To 8
                    ' adjust coordinates
                    dLeft = x + X_Offset(k) ' row
                    dTop = y + Y_Offset(k) ' column
                    If dLeft >= 0 And dLeft <= blockW - 1 Then
                        If dTop >= 0 And dTop <= blockH - 1 Then
                            val = inData(dLeft + dTop * blockW)
                            ' Missing and out-of-block cells receive Integer.MaxValue, which sorts
                            ' after smaller data values. After Array.Sort, the first currentCnt
                            ' entries are therefore the valid ones, and the scan below reads only
                            ' those.
                            If val = inNodata Then
                                pixels(k) = Integer.MaxValue
                            Else
                                pixels(k) = val
                                currentCnt = currentCnt + 1
                            End If
                        Else
                            pixels(k) = Integer.MaxValue
                        End If
                    Else
                        pixels(k) = Integer.MaxValue
                    End If
                Next k

                If currentCnt <= 0 Then
                    outV = outNoData
                Else
                    Dim i As Integer
                    ' sort values from smallest to largest
                    Array.Sort(pixels)

                    ' find values majority
                    maxMajorityVal = 0
                    ' The scan walks runs of equal values in the sorted valid entries. majorityCnt
                    ' is the length of the current run, maxMajorityVal the longest run so far, and
                    ' zVal that run's value. A run is scored when the next value differs, and the
                    ' final run only when it reaches the last valid index. Because the comparison
                    ' is strict and the values ascend, a tie keeps the smaller value.
                    majorityCnt = 1
                    zVal = pixels(0)
                    For i = 1 To currentCnt - 1
                        If pixels(i) = pixels(i - 1) Then
                            majorityCnt = majorityCnt + 1
                            If i = currentCnt - 1 Then
                                If majorityCnt > maxMajorityVal Then
                                    maxMajorityVal = majorityCnt
                                    zVal = pixels(i - 1)
                                End If
                            End If
                        Else
                            If majorityCnt > maxMajorityVal Then
                                maxMajorityVal = majorityCnt
                                zVal = pixels(i - 1)
                            End If
                            majorityCnt = 1
                        End If
                    Next
                    ' a value need to repeat more than none
                    If maxMajorityVal > 1 Then
                        ' The winning value must cover more than half of the valid cells, using
                        ' integer division; otherwise the centre value is kept. Example with nine
                        ' valid cells: five equal values beat 9 \ 2 = 4 and win, while four equal
                        ' values leave the centre unchanged.
                        If maxMajorityVal > currentCnt \ 2 Then
                            outV = zVal
                        Else
                            ' not neough cell with majority value, use current cell value
                            outV = inV
                        End If
                    Else
                        ' When every valid value occurs only once, including a centre with no
                        ' valid neighbours, the result is outNoData rather than the centre value.
                        outV = outNoData
                    End If
                End If
            Else
                outV = outNoData
            End If

            Return outV
        Catch ex As Exception
            Return outNoData
        End Try
    End Function

    ' calculate average value in a 3-cell window (normalized)
    Public Function ETR_CellSmooth3(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                    ByVal dCellSize As Double, ByVal inNodata As Double, ByVal outNoData As Double) As Double
        Try
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value

            Dim X_Offset() As Integer = {1, 1, 1, 0, -1, -1, -1, 0}
            Dim Y_Offset() As Integer = {-1, 0, 1, 1, 1, 0, -1, -1}
            Dim pixels(0 To 7) As Single
            Dim weights(0 To 7) As Single

            Dim k As Integer
            Dim dTop As Integer
            Dim dLeft As Integer

            Dim dOut As Double
            ' Diagonal neighbours (even k) weigh 4 / Sqrt(2), about 2.83. Edge neighbours (odd k)
            ' weigh 4 and the centre weighs 6, so a full window's weights total about 33.31.
            Dim dWeight As Double = 4.0# / Math.Sqrt(2.0#)
            Dim dValue As Double = 0.0#
            Dim dWeightSum As Double = 0.0#
            Dim filterSize As Double = dCellSize * 8.0# ' Size of filter times cell dimension
            Dim val As Single
            If inV <> inNodata Then
                ' build values and weights
                For k = 0 To 7
                    ' adjust coordinates
                    dLeft = x + X_Offset(k) ' row
                    dTop = y + Y_Offset(k) ' column
                    If dLeft >= 0 And dLeft <= blockW - 1 Then
                        If dTop >= 0 And dTop <= blockH - 1 Then
                            val = inData(dLeft + dTop * blockW)
                            ' A missing or out-of-block neighbour adds zero to both the value sum
                            ' and the weight sum, so the average is renormalised over the cells
                            ' that are present.
                            If val = inNodata Then
                                pixels(k) = 0.0#
                                weights(k) = 0.0#
                            Else
                                pixels(k) = val
                                weights(k) = 1.0#
                            End If
                        Else
                            pixels(k) = 0.0#
                            weights(k) = 0.0#
                        End If
                    Else
                        pixels(k) = 0.0#
                        weights(k) = 0.0#
                    End If
                Next k

                ' Example: a window of all 10s gives 333.1 / 33.31 = 10. A centre whose eight
                ' neighbours are all missing gives 6 * inV / 6 = inV.
                dWeightSum = (weights(0) + weights(2) + weights(4) + weights(6)) * dWeight + (weights(1) + weights(3) + weights(5) + weights(7)) * 4 + 6.0#
                dValue = (pixels(0) + pixels(2) + pixels(4) + pixels(6)) * dWeight + (pixels(1) + pixels(3) + pixels(5) + pixels(7)) * 4 + inV * 6

                If dWeightSum = 0.0# Then
                    dOut = outNoData
                Else
                    dOut = dValue / dWeightSum
                End If
            Else
                dOut = outNoData
            End If

            Return dOut
        Catch ex As Exception
            Return outNoData
        End Try
    End Function

    ' calculate average value in a 2 * 5-cell window (normalized)
    Public Function ETR_CellSmooth5(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                    ByVal dCellSize As Double, ByVal inNodata As Double, ByVal outNoData As Double) As Double
        Try
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value
            ' The 24 offsets cover the 5x5 window row by row from the upper left and skip the
            ' centre. weights holds the matching kernel weights, which are symmetric about the
            ' centre: 26 for the four orthogonal neighbours, 16 for the inner diagonals, and
            ' smaller values toward the rim.
            Dim X_Offset() As Integer = {-2, -1, 0, 1, 2, -2, -1, 0, 1, 2, -2, -1, 1, 2, -2, -1, 0, 1, 2, -2, -1, 0, 1, 2}
            Dim Y_Offset() As Integer = {-2, -2, -2, -2, -2, -1, -1, -1, -1, -1, 0, 0, 0, 0, 1, 1, 1, 1, 1, 2, 2, 2, 2, 2}
            Dim pixels(0 To 23) As Single
            Dim weights() As Integer = {1, 4, 7, 4, 1, 4, 16, 26, 16, 4, 7, 26, _
                                         26, 7, 4, 16, 26, 16, 4, 1, 4, 7, 4, 1}

            Dim k As Integer
            Dim dTop As Integer
            Dim dLeft As Integer

            Dim dOut As Double
            Dim dWeight As Double = 4.0# / Math.Sqrt(2.0#)
            Dim dValue As Double = 0.0#
            Dim dWeightSum As Double = 0.0#
            Dim filterSize As Double = dCellSize * 8.0# ' Size of filter times cell dimension
            Dim val As Single
            If inV <> inNodata Then
                ' The centre weighs 41, which brings a full window's weights to 273. Since the
                ' centre always counts, dWeightSum never falls below 41.
                dValue = dValue + inV * 41
                dWeightSum = dWeightSum + 41

                For k = 0 To 23
                    ' adjust coordinates
                    dLeft = x + X_Offset(k) ' row
                    dTop = y + Y_Offset(k) ' column
                    If dLeft >= 0 And dLeft <= blockW - 1 Then
                        If dTop >= 0 And dTop <= blockH - 1 Then
                            val = inData(dLeft + dTop * blockW)
                            ' Missing or out-of-block cells stay out of both sums, so the result
                            ' is a weighted mean over only the cells present.
                            If val = inNodata Then
                                pixels(k) = 0.0#
                                weights(k) = 0
                            Else
                                pixels(k) = val
                                dValue = dValue + val * weights(k)
                                dWeightSum = dWeightSum + weights(k)
                            End If
                        Else
                            pixels(k) = 0.0#
                            weights(k) = 0
                        End If
                    Else
                        pixels(k) = 0.0#
                        weights(k) = 0
                    End If
                Next k

                ' Example: uniform values of 10 give 2730 / 273 = 10. At the block corner (0, 0)
                ' only 8 of the 24 neighbours exist, and the weights of those cells plus the
                ' centre's 41 form the divisor.
                dOut = dValue / dWeightSum
            Else
                dOut = outNoData
            End If

            Return dOut
        Catch ex As Exception
            Return outNoData
        End Try
    End Function

    ''' <summary>
    ''' Gathers the valid kernel values around (x, y) and summarises them in a clsStats. The centre
    ''' joins the list only if kernelList contains offset (0, 0), but its value is always stored in
    ''' zVal. A missing centre yields Nothing rather than a number, since the result is an object.
    ''' </summary>
    Public Function ETR_PointStats(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                       ByVal dCellSize As Double, _
                                       ByVal kernelList As List(Of clsXY), ByVal inNodata As Double, ByVal bAddition As Boolean) As clsStats
        Dim valueList As New List(Of Single)
        Try
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value

            Dim k, _X, _Y As Integer
            Dim current As Single
            If inV <> inNodata Then  ' if the current cell value is not NULL, get all data value vor other cells
                current = inV
                For k = 0 To kernelList.Count - 1
                    _X = x + kernelList(k).x  ' adjust coordinates
                    _Y = y + kernelList(k).y

                    ' Kernel offsets that fall outside the block are skipped rather than filled,
                    ' so cells near an edge are summarised from fewer values.
                    If _X >= 0 And _X <= blockW - 1 Then
                        If _Y >= 0 And _Y <= blockH - 1 Then
                            inV = inData(_X + _Y * blockW)
                            If inV <> inNodata Then valueList.Add(inV)
                        End If
                    End If
                Next
            Else    ' return a null if it has no data
                Return Nothing
            End If
            ' If no kernel cell is valid, ETR_GetStats returns Nothing, and setting zVal then
            ' throws. The whole call therefore returns Nothing through the Catch.
            Dim stats As clsStats = ETR_GetStats(valueList)     ' compute basic stats
            stats.zVal = current

            ' compute intermediation stats
            If bAddition Then
                ' With bAddition, the most frequent value, the least frequent value and the count
                ' of distinct values are added from ETR_GetMinMajVar. If that helper returns
                ' False, the three fields keep whatever clsStats gave them.
                Dim dMajor As Double
                Dim dMinor As Double
                Dim iVar As Integer
                Dim OK As Boolean = ETR_GetMinMajVar(valueList, dMajor, dMinor, iVar)
                If OK Then
                    stats.major = dMajor  ' major valueList
                    stats.minor = dMinor    ' minor valueList
                    stats.variety = iVar    ' variety
                End If
            End If
            Return stats
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Summarises every valid cell of a polygon that has been broken into row spans. Each clsRange
    ''' gives a row y and an inclusive column span x1 to x2, all relative to the block held in
    ''' inData.
    ''' </summary>
    Public Function ETR_ZonalStats(ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                       ByVal dCellSize As Double, _
                                       ByVal polyRange As clsPolyRange, ByVal inNodata As Double, ByVal bAddition As Boolean) As clsStats
        Dim valueList As New List(Of Single)
        Try
            Dim lineRangesList As List(Of clsRange) = polyRange.lineRanges
            For Each currentLine As clsRange In lineRangesList
                Dim y As Integer = currentLine.y
                Dim x1 As Integer = currentLine.x1
                Dim x2 As Integer = currentLine.x2
                Dim idx As Integer
                Dim current As Single
                ' Spans are read directly at k + y * blockW, so they must lie inside the block. An
                ' index outside inData throws, and the function then returns Nothing.
                For k = x1 To x2
                    idx = k + y * blockW
                    current = inData(idx)  ' cell value
                    If current <> inNodata Then
                        valueList.Add(current)
                    End If
                Next
            Next
            ' A polygon with no valid cells gets Nothing from ETR_GetStats. The function then
            ' returns Nothing either directly or, with bAddition, through the Catch when the
            ' fields are set.
            Dim stats As clsStats = ETR_GetStats(valueList)     ' compute basic stats
            If bAddition Then
                Dim dMajor As Double
                Dim dMinor As Double
                Dim iVar As Integer
                Dim OK As Boolean = ETR_GetMinMajVar(valueList, dMajor, dMinor, iVar)
                If OK Then
                    stats.major = dMajor  ' major valueList
                    stats.minor = dMinor    ' minor valueList
                    stats.variety = iVar    ' variety
                End If
            End If
            GC.Collect()
            Return stats
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' This version support image larger than 2G
    ' Read by block
    Public Function ETR_ZonalStats2(ByRef inRaster As clsRaster, ByVal xOffset As Integer, ByVal yOffset As Integer, ByVal blockW As Integer, _
                                    ByVal blockH As Integer, _
                                    ByVal dCellSize As Double, _
                                    ByVal polyRange As clsPolyRange, ByVal inNodata As Double, ByVal bAddition As Boolean) As clsStats
        ' inData starts as a one-element buffer. It is handed to ETR_RedimSingle with each strip's
        ' width and row count before every read, so only one strip is held at a time.
        Dim inData(0 To 0) As Single
        Dim valueList As New List(Of Single)
        Try
            Dim OK As Boolean
            Dim x1, x2 As Integer
            Dim readLines As Integer
            Dim readLineStart As Integer
            Dim readLinesCnt As Integer
            Dim readLinePos As Integer
            Dim y As Integer
            Dim lineRangesList As List(Of clsRange) = polyRange.lineRanges
            Dim idx As Integer
            Dim current As Single

            '--- avoid single line exceeds buffer size
            readLines = BufferLimit \ (blockW * 2)
            ' readLines is the number of rows per strip, chosen so that blockW * 2 * readLines
            ' stays within BufferLimit. A row too wide for the limit still gets one-row strips.
            If readLines = 0 Then readLines = 1

            ' Compute buffer lines
            Dim currentLine As Integer
            ' Strips start at multiples of readLines. The loop runs readLinesCnt + 1 times so that
            ' the rows left after the last full strip are also read, and the last strip is
            ' shortened to end at blockH. Example: blockH 1200 with readLines 500 gives strips at
            ' rows 0, 500 and 1000, holding 500, 500 and 200 rows.
            readLinesCnt = blockH \ readLines
            For readLineStart = 0 To readLinesCnt
                currentLine = readLineStart * readLines
                readLinePos = readLines
                If currentLine + readLinePos > blockH Then readLinePos = blockH - currentLine

                ' re-dim to same size on buffer datatype
                OK = RasterUtilities.ETR_RedimSingle(inData, blockW, readLinePos)
                ' Any failure to size the buffer or to read a strip abandons the whole zonal
                ' result and returns Nothing, rather than returning partial statistics.
                If Not OK Then Return Nothing

                ' read required data from new raster manager
                OK = inRaster.readBlock(xOffset, yOffset + currentLine, blockW, readLinePos, inData)
                If Not OK Then Return Nothing
                ' Every span is checked against every strip, and a span is processed only in the
                ' strip that holds its row. Because a span covers a single row, each span is read
                ' exactly once.
                For Each x As clsRange In lineRangesList
                    y = x.y
                    If y < currentLine Then Continue For
                    If y >= currentLine + readLinePos Then Continue For
                    x1 = x.x1
                    x2 = x.x2
                    For k = x1 To x2
                        ' The row is rebased to the strip with y - currentLine, while the columns
                        ' stay relative to the block that starts at xOffset.
                        idx = k + (y - currentLine) * blockW
                        current = inData(idx)  ' cell value
                        If current <> inNodata Then
                            valueList.Add(current)  ' move item to valueList
                        End If
                    Next
                Next
            Next

            Dim stats As clsStats = ETR_GetStats(valueList)     ' compute basic stats
            If bAddition Then
                Dim dMajor As Double
                Dim dMinor As Double
                Dim iVar As Integer
                OK = ETR_GetMinMajVar(valueList, dMajor, dMinor, iVar)
                If OK Then
                    stats.major = dMajor  ' major valueList
                    stats.minor = dMinor    ' minor valueList
                    stats.variety = iVar    ' variety
                End If
            End If
            GC.Collect()
            Return stats
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps a statistic name, matched case-insensitively, to the ETR_CellStats* function stored in
    ''' ActiveFocalStat. An unrecognised name changes nothing yet still returns True; False comes
    ''' only from an exception.
    ''' </summary>
    Public Function defStats(ByVal sStatsType As String) As Boolean
        Try
            Select Case LCase(sStatsType)
                Case "sum"      ' sum
                    ActiveFocalStat = AddressOf ETR_CellStatsSum
                Case "maximum"  ' maximum
                    ActiveFocalStat = AddressOf ETR_CellStatsMax
                Case "minimum"  ' minimum
                    ActiveFocalStat = AddressOf ETR_CellStatsMin
                Case "mean"     ' mean
                    ActiveFocalStat = AddressOf ETR_CellStatsMean
                Case "median"
                    ActiveFocalStat = AddressOf ETR_CellStatsMedian
                Case "range"
                    ActiveFocalStat = AddressOf ETR_CellStatsRange
                Case "standard deviation"
                    ActiveFocalStat = AddressOf ETR_CellStatsStd
                Case "majority"
                    ActiveFocalStat = AddressOf ETR_CellStatsMajor
                Case "minority"
                    ActiveFocalStat = AddressOf ETR_CellStatsMinor
                Case "variety"
                    ActiveFocalStat = AddressOf ETR_CellStatsVariety
            End Select

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sums the valid values at the kernel offsets around (x, y). The centre joins the sum only
    ''' through an offset (0, 0) in kernelList. Out-of-block and missing cells are skipped, so a
    ''' cell with no valid kernel cells sums to 0.
    ''' </summary>
    Public Function ETR_CellStatsSum(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                       ByVal dCellSize As Double, _
                                       ByVal kernelList As List(Of clsXY), ByVal inNodata As Double, ByVal outNoData As Double) As Double
        Try
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value
            Dim dCell As Double
            Dim k As Integer
            Dim dLeft As Integer
            Dim dTop As Integer

            dCell = 0.0#
            If inV <> inNodata Then
                For k = 0 To kernelList.Count - 1
                    ' adjust coordinates
                    dLeft = x + kernelList(k).x ' row
                    dTop = y + kernelList(k).y ' column
                    If dLeft >= 0 And dLeft <= blockW - 1 Then
                        If dTop >= 0 And dTop <= blockH - 1 Then
                            inV = inData(dLeft + dTop * blockW)
                            If inV <> inNodata Then
                                dCell = dCell + inV
                            End If
                        End If
                    End If
                Next
            Else
                dCell = outNoData
            End If

            Return dCell
        Catch ex As Exception
            Return outNoData
        End Try
    End Function

    Public Function ETR_CellStatsMin(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                       ByVal dCellSize As Double, _
                                       ByVal kernelList As List(Of clsXY), ByVal inNodata As Double, ByVal outNoData As Double) As Double
        Try
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value
            Dim dCell As Double
            Dim k As Integer
            Dim dLeft As Integer
            Dim dTop As Integer

            ' Starting at Double.MaxValue means the first valid kernel value always replaces it.
            ' If no kernel cell is valid, that starting value is what gets returned.
            dCell = Double.MaxValue
            If inV <> inNodata Then
                For k = 0 To kernelList.Count - 1
                    ' adjust coordinates
                    dLeft = x + kernelList(k).x ' row
                    dTop = y + kernelList(k).y ' column
                    If dLeft >= 0 And dLeft <= blockW - 1 Then
                        If dTop >= 0 And dTop <= blockH - 1 Then
                            inV = inData(dLeft + dTop * blockW)
                            If inV <> inNodata Then
                                dCell = Math.Min(dCell, inV)
                            End If
                        End If
                    End If
                Next
            Else
                dCell = outNoData
            End If

            Return dCell
        Catch ex As Exception
            Return outNoData
        End Try
    End Function

    Public Function ETR_CellStatsMax(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                       ByVal dCellSize As Double, _
                                       ByVal kernelList As List(Of clsXY), ByVal inNodata As Double, ByVal outNoData As Double) As Double
        Try
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value
            Dim dCell As Double
            Dim k As Integer
            Dim dLeft As Integer
            Dim dTop As Integer

            ' Starting at Double.MinValue means the first valid kernel value always replaces it.
            ' If no kernel cell is valid, that starting value is what gets returned.
            dCell = Double.MinValue

            If inV <> inNodata Then
                For k = 0 To kernelList.Count - 1
                    ' adjust coordinates
                    dLeft = x + kernelList(k).x ' row
                    dTop = y + kernelList(k).y ' column
                    If dLeft >= 0 And dLeft <= blockW - 1 Then
                        If dTop >= 0 And dTop <= blockH - 1 Then
                            inV = inData(dLeft + dTop * blockW)
                            If inV <> inNodata Then
                                dCell = Math.Max(dCell, inV)
                            End If
                        End If
                    End If
                Next k
            Else
                dCell = outNoData
            End If

            Return dCell
        Catch ex As Exception
            Return outNoData
        End Try
    End Function

    ''' <summary>
    ''' Averages only the valid kernel values, dividing by the number actually found rather than the
    ''' kernel size. A missing centre returns outNoData before any division.
    ''' </summary>
    Public Function ETR_CellStatsMean(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                       ByVal dCellSize As Double, _
                                       ByVal kernelList As List(Of clsXY), ByVal inNodata As Double, ByVal outNoData As Double) As Double
        Try
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value

            Dim k As Integer
            Dim dCell As Double = 0.0#
            Dim dLeft As Integer
            Dim dTop As Integer
            Dim dCnt As Integer = 0

            If inV <> inNodata Then
                For k = 0 To kernelList.Count - 1
                    ' adjust coordinates
                    dLeft = x + kernelList(k).x ' row
                    dTop = y + kernelList(k).y ' column
                    If dLeft >= 0 And dLeft <= blockW - 1 Then
                        If dTop >= 0 And dTop <= blockH - 1 Then
                            inV = inData(dLeft + dTop * blockW)
                            If inV <> inNodata Then
                                dCell = dCell + inV
                                dCnt = dCnt + 1
                            End If
                        End If
                    End If
                Next
            Else
                Return outNoData
            End If

            dCell = dCell / dCnt

            Return dCell
        Catch ex As Exception
            Return outNoData
        End Try
    End Function

    Public Function ETR_CellStatsRange(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                      ByVal dCellSize As Double, _
                                      ByVal kernelList As List(Of clsXY), ByVal inNodata As Double, ByVal outNoData As Double) As Double
        Dim dCell As Double = 0.0#
        Dim dMin As Double = Double.MaxValue
        Dim dMax As Double = Double.MinValue
        Try
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value

            Dim k As Integer
            Dim dLeft As Integer
            Dim dTop As Integer

            If inV <> inNodata Then
                For k = 0 To kernelList.Count - 1
                    ' adjust coordinates
                    dLeft = x + kernelList(k).x ' row
                    dTop = y + kernelList(k).y ' column
                    If dLeft >= 0 And dLeft <= blockW - 1 Then
                        If dTop >= 0 And dTop <= blockH - 1 Then
                            inV = inData(dLeft + dTop * blockW)
                            If inV <> inNodata Then
                                dMin = Math.Min(dMin, inV)
                                dMax = Math.Max(dMax, inV)
                            End If
                        End If
                    End If
                Next k
            Else
                Return outNoData
            End If

            ' The spread is the largest minus the smallest valid kernel value, so a single valid
            ' value gives 0.
            dCell = dMax - dMin

            Return dCell
        Catch ex As Exception
            Return outNoData
        End Try
    End Function

    Function ETR_CellStatsMedian(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                       ByVal dCellSize As Double, _
                                       ByVal kernelList As List(Of clsXY), ByVal inNodata As Double, ByVal outNoData As Double) As Double
        Dim dCell As Double = 0.0#
        Dim valueList As New List(Of Single)
        Try
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value

            Dim k As Integer
            Dim dLeft As Integer
            Dim dTop As Integer

            If inV <> inNodata Then
                For k = 0 To kernelList.Count - 1
                    ' adjust coordinates
                    dLeft = x + kernelList(k).x ' row
                    dTop = y + kernelList(k).y ' column
                    If dLeft >= 0 And dLeft <= blockW - 1 Then
                        If dTop >= 0 And dTop <= blockH - 1 Then
                            inV = inData(dLeft + dTop * blockW)
                            If inV <> inNodata Then
                                valueList.Add(inV)
                            End If
                        End If
                    End If
                Next
            Else
                Return outNoData
            End If

            ' The valid kernel values, in kernel order, go to ETR_GetMedian for the middle value.
            dCell = ETR_GetMedian(valueList)
            Return dCell
        Catch ex As Exception
            Return outNoData
        End Try
    End Function

    Public Function ETR_CellStatsStd(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                       ByVal dCellSize As Double, _
                                       ByVal kernelList As List(Of clsXY), ByVal inNodata As Double, ByVal outNoData As Double) As Double
        Dim dCell As Double = 0.0#
        Dim valueList As New List(Of Single)
        Try
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value

            Dim k As Integer
            Dim dLeft As Integer
            Dim dTop As Integer

            If inV <> inNodata Then
                For k = 0 To kernelList.Count - 1
                    ' adjust coordinates
                    dLeft = x + kernelList(k).x ' row
                    dTop = y + kernelList(k).y ' column
                    If dLeft >= 0 And dLeft <= blockW - 1 Then
                        If dTop >= 0 And dTop <= blockH - 1 Then
                            inV = inData(dLeft + dTop * blockW)
                            If inV <> inNodata Then
                                valueList.Add(inV)
                            End If
                        End If
                    End If
                Next
            Else
                Return outNoData
            End If

            ' ETR_GetStdv divides by the number of values, so this is the population standard
            ' deviation of the valid kernel values.
            dCell = ETR_GetStdv(valueList)
            Return dCell
        Catch ex As Exception
            Return outNoData
        End Try
    End Function

    Public Function ETR_CellStatsMajor(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                       ByVal dCellSize As Double, _
                                       ByVal kernelList As List(Of clsXY), ByVal inNodata As Double, ByVal outNoData As Double) As Double
        Dim valueList As New List(Of Single)
        Try
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value
            Dim k As Integer
            Dim _X, _Y As Integer
            If inV <> inNodata Then
                For k = 0 To kernelList.Count - 1
                    _X = x + kernelList(k).x  ' adjust coordinates
                    _Y = y + kernelList(k).y

                    If _X >= 0 And _X <= blockW - 1 Then
                        If _Y >= 0 And _Y <= blockH - 1 Then
                            inV = inData(_X + _Y * blockW)
                            If inV <> inNodata Then valueList.Add(inV)
                        End If
                    End If
                Next
            Else    ' return a null if it has no data
                Return outNoData
            End If
            Dim dMajor As Double
            Dim dMinor As Double
            Dim iVar As Integer
            ' Runs the shared frequency scan and returns its most frequent value. Ties resolve to
            ' the smallest value because the scan works on sorted data with a strict comparison.
            Dim OK As Boolean = ETR_GetMinMajVar(valueList, dMajor, dMinor, iVar)
            Return dMajor
        Catch ex As Exception
            Return outNoData
        End Try
    End Function

    Public Function ETR_CellStatsMinor(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                       ByVal dCellSize As Double, _
                                       ByVal kernelList As List(Of clsXY), ByVal inNodata As Double, ByVal outNoData As Double) As Double
        Dim valueList As New List(Of Single)
        Try
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value
            Dim k As Integer
            Dim _X, _Y As Integer
            If inV <> inNodata Then
                For k = 0 To kernelList.Count - 1
                    _X = x + kernelList(k).x  ' adjust coordinates
                    _Y = y + kernelList(k).y

                    If _X >= 0 And _X <= blockW - 1 Then
                        If _Y >= 0 And _Y <= blockH - 1 Then
                            inV = inData(_X + _Y * blockW)
                            If inV <> inNodata Then valueList.Add(inV)
                        End If
                    End If
                Next
            Else    ' return a null if it has no data
                Return outNoData
            End If
            Dim dMajor As Double
            Dim dMinor As Double
            Dim iVar As Integer
            ' Returns the least frequent value from the same scan. Among equally rare values, the
            ' smallest one wins.
            Dim OK As Boolean = ETR_GetMinMajVar(valueList, dMajor, dMinor, iVar)
            Return dMinor
        Catch ex As Exception
            Return outNoData
        End Try
    End Function

    Public Function ETR_CellStatsVariety(ByVal x As Integer, ByVal y As Integer, ByRef inData() As Single, ByVal blockW As Integer, ByVal blockH As Integer, _
                                         ByVal dCellSize As Double, _
                                         ByVal kernelList As List(Of clsXY), ByVal inNodata As Double, ByVal outNoData As Double) As Double
        Dim valueList As New List(Of Single)
        Try
            Dim idx As Integer = x + y * blockW
            Dim inV As Single = inData(idx)  ' cell value
            Dim k As Integer
            Dim _X, _Y As Integer
            If inV <> inNodata Then
                For k = 0 To kernelList.Count - 1
                    _X = x + kernelList(k).x  ' adjust coordinates
                    _Y = y + kernelList(k).y

                    If _X >= 0 And _X <= blockW - 1 Then
                        If _Y >= 0 And _Y <= blockH - 1 Then
                            inV = inData(_X + _Y * blockW)
                            If inV <> inNodata Then valueList.Add(inV)
                        End If
                    End If
                Next
            Else    ' return a null if it has no data
                Return outNoData
            End If
            Dim dMajor As Double
            Dim dMinor As Double
            Dim iVar As Integer
            ' Returns the number of distinct valid values, converted to Double by the return type.
            ' iVar is 0 when no kernel cell is valid.
            Dim OK As Boolean = ETR_GetMinMajVar(valueList, dMajor, dMinor, iVar)
            Return iVar
        Catch ex As Exception
            Return outNoData
        End Try
    End Function

    ''' <summary>
    ''' Computes the population standard deviation in two passes: first the mean, then the squared
    ''' deviations summed and divided by the count, not the count minus one. Example: 2, 4, 4, 4, 5,
    ''' 5, 7, 9 have mean 5 and squared deviations summing to 32, so the result is Sqrt(32 / 8) = 2.
    ''' </summary>
    Public Function ETR_GetStdv(ByVal valueList As List(Of Single)) As Double
        Dim dMean As Double = 0.0#
        Dim dVariance As Double = 0.0#
        Dim _sum As Double = 0.0#
        Try
            Dim data() As Single = valueList.ToArray

            For i As Integer = 0 To valueList.Count - 1
                _sum = _sum + valueList.Item(i)
            Next
            dMean = _sum / valueList.Count

            For i As Integer = 0 To valueList.Count - 1
                dVariance = dVariance + (valueList.Item(i) - dMean) * (valueList.Item(i) - dMean)
            Next
            Return Math.Sqrt((dVariance / valueList.Count))
        Catch ex As Exception
            Return 0.0#
        End Try
    End Function

    ''' <summary>
    ''' In one pass over a sorted copy of the list, finds the most frequent value (dMajor), the
    ''' least frequent value (dMinor) and the number of distinct values (iVar) by measuring runs of
    ''' equal values. Within the loop, maxVal is the value of the current run, not a maximum.
    ''' </summary>
    Public Function ETR_GetMinMajVar(ByVal valueList As List(Of Single), ByRef dMajor As Double, ByRef dMinor As Double, ByRef iVar As Integer) As Boolean
        Dim maxCnt As Integer = 0
        ' minCnt starts far above any possible run length, so the first run scored always becomes
        ' the first candidate for dMinor.
        Dim minCnt As Integer = 1000000000
        Try
            Dim current As Double
            Dim maxVal As Double

            Dim dCnt As Integer

            Dim data() As Single = valueList.ToArray

            System.Array.Sort(data)

            ' An empty list skips the loop and leaves iVar at 0. Through the final checks it sets
            ' dMinor to 0, leaves dMajor as the caller passed it, and still returns True.
            iVar = 0
            For i As Integer = 0 To UBound(data)
                current = data(i)
                Select Case i
                    Case 0
                        maxVal = current
                        dCnt = 1
                        iVar = 1
                    Case Else
                        If current = maxVal Then
                            dCnt = dCnt + 1
                        Else
                            ' A run is scored only when a different value begins. The strict > and
                            ' < keep the first, and therefore smallest, value among runs of equal
                            ' length.
                            If dCnt > maxCnt Then
                                maxCnt = dCnt
                                dMajor = maxVal
                            End If
                            If dCnt < minCnt Then
                                minCnt = dCnt
                                dMinor = maxVal
                            End If
                            dCnt = 1
                            iVar = iVar + 1
                            maxVal = current
                        End If
                End Select
            Next

            ' fix last maxVal
            If dCnt > maxCnt Then dMajor = maxVal
            ' The final run is scored only here. Example: 3, 1, 3, 2, 3, 1 sort to 1, 1, 2, 3, 3,
            ' 3, whose runs of 2, 1 and 3 give dMajor 3, dMinor 2 and iVar 3.
            If dCnt < minCnt Then dMinor = maxVal

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a clsStats from a value list with count, min, max, range, sum, mean, median and
    ''' population standard deviation, passed in that order to the constructor. Min, max and sum
    ''' come from the list as given; only the median uses the sorted copy.
    ''' </summary>
    Function ETR_GetStats(ByVal valueList As List(Of Single)) As clsStats
        Dim dMin As Double = Double.MaxValue
        Dim dMax As Double = Double.MinValue
        Dim dSum As Double = 0.0#
        Dim dVariance As Double = 0.0#
        Try
            Dim dMean As Double
            Dim dStd As Double
            Dim currentVal As Single
            Dim data() As Single = valueList.ToArray
            System.Array.Sort(data)
            Dim index As Integer
            For index = 0 To valueList.Count - 1
                currentVal = valueList(index)
                dSum = dSum + currentVal
                dMin = Math.Min(dMin, currentVal)
                dMax = Math.Max(dMax, currentVal)
            Next
            dMean = dSum / valueList.Count
            For index = 0 To valueList.Count - 1
                dVariance = dVariance + (valueList.Item(index) - dMean) * (valueList.Item(index) - dMean)
            Next
            dStd = Math.Sqrt((dVariance / valueList.Count))
            ' An empty list reaches the even branch with target 0, so data(-1) throws and the
            ' function returns Nothing. The point and zonal functions above pass that Nothing on
            ' for kernels or polygons with no valid cells.
            Dim y As Double = data.Length / 2
            Dim target As Integer = CInt(Math.Floor(y))
            Dim median As Double
            ' Example: 3, 1, 4, 2 sort to 1, 2, 3, 4, target is 2, and the median is (2 + 3) / 2 =
            ' 2.5. For 5, 1, 3, target is Floor(1.5) = 1 and the median is 3.
            If data.Length Mod 2 = 0 Then 'avg the 2 middle values in the array if it's even
                median = (data(target - 1) + data(target)) / 2
            Else
                median = data(target)
            End If
            Dim stats As clsStats = New clsStats(valueList.Count, dMin, dMax, dMax - dMin, dSum, dMean, median, dStd)
            Return stats
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Module
End Namespace
