Namespace App.Rasters
Partial Module CostDistanceAlgorithms

    ''' <summary>
    ''' Seeds the in-memory sweep: each source cell gets distance 0 and, when gridAlloc is given,
    ''' the source's z as its allocation. A source on a cost-nodata cell is left out, since no step
    ''' can be taken from it.
    ''' </summary>
    Public Function ETR_CostDistance(ByRef cells() As clsXYZ, ByRef gridDist() As Single, ByRef gridAlloc() As Integer, _
                                     ByRef gridCost() As Single, ByVal iWidth As Integer, ByVal dNoDataCost As Double) As Boolean
        Return ETR_SeedCells(cells, gridDist, gridAlloc, gridCost, iWidth, dNoDataCost, False, "<.>ETR_CostDistance")
    End Function

    ''' <summary>
    ''' Seeds the in-memory sweep from polygon cell ranges. With bZero every covered cell gets
    ''' distance 0; otherwise it starts at the polygon's value. When gridAlloc is given, each
    ''' covered cell takes the polygon's value as its allocation. Cost-nodata cells are left out.
    ''' </summary>
    Public Function ETR_CostDistance(ByRef ranges As List(Of DormeRia.clsPolyRange), ByRef gridDist() As Single, ByRef gridAlloc() As Integer, ByRef gridCost() As Single, _
                                     ByVal iWidth As Integer, ByVal dNoDataCost As Double, ByVal bZero As Boolean) As Boolean
        Try
            For Each poly As DormeRia.clsPolyRange In ranges
                Dim fStart As Single = If(bZero, 0.0F, poly.rangeValue)
                For Each rng As DormeRia.clsRange In poly.lineRanges
                    For x As Integer = rng.x1 To rng.x2
                        Dim index As Integer = x + rng.y * iWidth
                        If gridCost(index) = CSng(dNoDataCost) Then Continue For
                        gridDist(index) = fStart
                        If Not gridAlloc Is Nothing Then gridAlloc(index) = CInt(poly.rangeValue)
                    Next
                Next
            Next
            Return True
        Catch ex As Exception
            ETR_WriteLogEntry(ex.Message & ETR_GetErrorMsgLoc(), "<.>ETR_CostDistance", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Seeds the rasters for the strip sweeps, one affected row at a time: distance 0 in distRaster
    ''' and, when allocRaster is given, the source's z. Cost-nodata cells are left out.
    ''' </summary>
    Public Function ETR_CostDistance(ByRef cells() As clsXYZ, ByRef distRaster As DormeRia.clsRaster, ByRef allocRaster As DormeRia.clsRaster, _
                                     ByRef costRaster As DormeRia.clsRaster) As Boolean
        Dim seeds As New List(Of Single())
        For Each cell As clsXYZ In cells
            seeds.Add(New Single() {cell.x, cell.y, cell.z, 0})
        Next
        Return ETR_SeedRows(seeds, distRaster, allocRaster, costRaster, False, "<.>ETR_CostDistance")
    End Function

    ''' <summary>
    ''' Seeds the rasters for the strip sweeps from polygon cell ranges: distance 0 and, when
    ''' allocRaster is given, the polygon's value.
    ''' </summary>
    Public Function ETR_CostDistance(ByRef ranges As List(Of DormeRia.clsPolyRange), ByRef distRaster As DormeRia.clsRaster, ByRef allocRaster As DormeRia.clsRaster, _
                                     ByRef costRaster As DormeRia.clsRaster) As Boolean
        Dim seeds As New List(Of Single())
        For Each poly As DormeRia.clsPolyRange In ranges
            For Each rng As DormeRia.clsRange In poly.lineRanges
                For x As Integer = rng.x1 To rng.x2
                    seeds.Add(New Single() {x, rng.y, poly.rangeValue, 0})
                Next
            Next
        Next
        Return ETR_SeedRows(seeds, distRaster, allocRaster, costRaster, False, "<.>ETR_CostDistance")
    End Function

    ''' <summary>
    ''' Seeds the in-memory sweep with a carried cost: each source cell gets distance 0, its own
    ''' cost t in gridCost and, when gridAlloc is given, its z as allocation. A source whose cost
    ''' is dNoData is left out.
    ''' </summary>
    Public Function ETR_CostDistance_S(ByRef cells() As clsXYZt, ByRef gridDist() As Single, ByRef gridAlloc() As Integer, _
                                       ByRef gridCost() As Single, ByVal iWidth As Integer, ByVal dNoData As Double) As Boolean
        Return ETR_SeedCells(cells, gridDist, gridAlloc, gridCost, iWidth, dNoData, True, "<.>ETR_CostDistance_S")
    End Function

    ''' <summary>
    ''' Disk form of the carried-cost seeding: distance 0 in distRaster, the source's cost t in
    ''' costRaster and, when allocRaster is given, its z.
    ''' </summary>
    Public Function ETR_CostDistance_S(ByRef cells() As clsXYZt, ByRef distRaster As DormeRia.clsRaster, ByRef allocRaster As DormeRia.clsRaster, _
                                       ByRef costRaster As DormeRia.clsRaster) As Boolean
        Dim seeds As New List(Of Single())
        For Each cell As clsXYZt In cells
            seeds.Add(New Single() {cell.x, cell.y, cell.z, cell.t})
        Next
        Return ETR_SeedRows(seeds, distRaster, allocRaster, costRaster, True, "<.>ETR_CostDistance_S")
    End Function

    ''' <summary>
    ''' In-memory seeding of both forms above; bCarry: the cells are clsXYZt whose t is the cost.
    ''' </summary>
    Private Function ETR_SeedCells(ByVal cells() As clsXYZ, ByRef gridDist() As Single, ByRef gridAlloc() As Integer, ByRef gridCost() As Single, _
                                   ByVal iWidth As Integer, ByVal dNoData As Double, ByVal bCarry As Boolean, ByVal sFunction As String) As Boolean
        Try
            For Each cell As clsXYZ In cells
                Dim index As Integer = cell.x + cell.y * iWidth
                Dim fCost As Single = If(bCarry, CType(cell, clsXYZt).t, gridCost(index))
                If Not fCost = CSng(dNoData) Then
                    gridDist(index) = 0
                    If bCarry Then gridCost(index) = fCost
                    If Not gridAlloc Is Nothing Then gridAlloc(index) = CInt(cell.z)
                End If
            Next
            Return True
        Catch ex As Exception
            ETR_WriteLogEntry(ex.Message & ETR_GetErrorMsgLoc(), sFunction, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes seeds {x, y, z, t} into the rasters row by row. bCarry: the cost t is written into
    ''' costRaster; otherwise a seed on a costRaster nodata cell is left out.
    ''' </summary>
    Private Function ETR_SeedRows(ByRef seeds As List(Of Single()), ByRef distRaster As DormeRia.clsRaster, ByRef allocRaster As DormeRia.clsRaster, _
                                  ByRef costRaster As DormeRia.clsRaster, ByVal bCarry As Boolean, ByVal sFunction As String) As Boolean
        Try
            Dim iWidth As Integer = distRaster.sizeX
            Dim fNoDataCost As Single = CSng(costRaster.bandList(0).noDataValue)
            Dim distRow(iWidth - 1) As Single
            Dim costRow(iWidth - 1) As Single
            Dim allocRow(iWidth - 1) As Integer
            Dim bResult As Boolean = True
            seeds.Sort(Function(a, b) a(1).CompareTo(b(1)))
            Dim i As Integer = 0
            Do While i < seeds.Count
                Dim iRow As Integer = CInt(seeds(i)(1))
                bResult = bResult And distRaster.readBlock(0, iRow, iWidth, 1, distRow)
                bResult = bResult And costRaster.readBlock(0, iRow, iWidth, 1, costRow)
                If Not allocRaster Is Nothing Then bResult = bResult And allocRaster.readBlock(0, iRow, iWidth, 1, allocRow)
                Do While i < seeds.Count AndAlso CInt(seeds(i)(1)) = iRow
                    Dim x As Integer = CInt(seeds(i)(0))
                    If bCarry Or Not costRow(x) = fNoDataCost Then
                        distRow(x) = 0
                        If bCarry Then costRow(x) = seeds(i)(3)
                        If Not allocRaster Is Nothing Then allocRow(x) = CInt(seeds(i)(2))
                    End If
                    i += 1
                Loop
                bResult = bResult And distRaster.writeBlock(0, iRow, iWidth, 1, distRow)
                If bCarry Then bResult = bResult And costRaster.writeBlock(0, iRow, iWidth, 1, costRow)
                If Not allocRaster Is Nothing Then bResult = bResult And allocRaster.writeBlock(0, iRow, iWidth, 1, allocRow)
            Loop
            Return bResult
        Catch ex As Exception
            ETR_WriteLogEntry(ex.Message & ETR_GetErrorMsgLoc(), sFunction, False)
            Return False
        End Try
    End Function

End Module
End Namespace
