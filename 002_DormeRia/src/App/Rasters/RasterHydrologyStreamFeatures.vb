Namespace App.Rasters
Partial Module RasterHydrology
    ''' <summary>
    ''' Collects the stream geometry of one row block for ETR_StreamRasterToFeatures. The block is
    ''' aX.Length columns by aY.Length rows of link IDs (aStream), node IDs (aNode) and D8 pointers
    ''' (aDir); aX and aY are the cell-centre coordinates. Every link cell that flows into another
    ''' stream cell of the block adds a two-point segment, from its centre to the centre of that
    ''' cell, to aStreams(link ID), which is created on first use. A node cell that flows on starts
    ''' its link (fromNode, startX, startY); a node reached downstream, or an outlet node, ends it
    ''' (toNode). The first row of a block was the last row of the block before, so its segments
    ''' are added only once.
    ''' </summary>
    Public Function ETR_WriteStreamFeatures(ByRef aStream() As Integer, ByRef aNode() As Integer, ByRef aDir() As Integer, _
                                            ByRef aX() As Double, ByRef aY() As Double, ByRef aStreams() As DormeRia.clsStream, _
                                            ByVal dLinkNoData As Double, ByVal dNodeNoData As Double, ByVal dDirNoData As Double) As Boolean
        Dim blockW As Integer = aX.Length
        Dim blockH As Integer = aY.Length
        Try
            For iRow As Integer = 0 To blockH - 1
                For iCol As Integer = 0 To blockW - 1
                    Dim iCell As Integer = iCol + iRow * blockW
                    Dim linkID As Integer = aStream(iCell)
                    If linkID = CInt(dLinkNoData) Or linkID <= 0 Or linkID > aStreams.Length - 1 Then Continue For
                    Dim oStream As DormeRia.clsStream = aStreams(linkID)
                    If oStream Is Nothing Then
                        oStream = New DormeRia.clsStream(linkID, New List(Of List(Of clsTopPnt)))
                        aStreams(linkID) = oStream
                    End If
                    Dim pntr As Integer = aDir(iCell)
                    Dim nodeID As Integer = aNode(iCell)
                    Dim bNode As Boolean = nodeID <> CInt(dNodeNoData) And nodeID > 0
                    If pntr = CInt(dDirNoData) Or pntr < 0 Then Continue For
                    If pntr = 0 Then
                        ' an outlet ends its link
                        If bNode Then oStream.toNode = nodeID
                        Continue For
                    End If
                    If bNode Then
                        oStream.fromNode = nodeID
                        oStream.startX = aX(iCol)
                        oStream.startY = aY(iRow)
                    End If
                    Dim m As Integer = CInt(Math.Log(pntr) / LN2)
                    If m < 0 Or m > 7 Then Continue For
                    Dim nCol As Integer = iCol + DX(m)
                    Dim nRow As Integer = iRow + dY(m)
                    If nCol < 0 Or nCol > blockW - 1 Or nRow < 0 Or nRow > blockH - 1 Then Continue For
                    Dim nCell As Integer = nCol + nRow * blockW
                    If aStream(nCell) = CInt(dLinkNoData) Then Continue For
                    Dim nNode As Integer = aNode(nCell)
                    If nNode <> CInt(dNodeNoData) And nNode > 0 Then oStream.toNode = nNode
                    If iRow = 0 Then
                        Dim bDone As Boolean = False
                        For Each oSeg As List(Of clsTopPnt) In oStream.segmentList
                            If oSeg(0).x = aX(iCol) And oSeg(0).y = aY(iRow) Then bDone = True
                        Next
                        If bDone Then Continue For
                    End If
                    Dim seg As New List(Of clsTopPnt)
                    seg.Add(New clsTopPnt(aX(iCol), aY(iRow), 0))
                    seg.Add(New clsTopPnt(aX(nCol), aY(nRow), 0))
                    oStream.segmentList.Add(seg)
                Next
            Next
            Return True
        Catch ex As Exception
            Utilities.ETR_WriteLogEntry(ex.Message + Utilities.getStackTrace(), "ETR_WriteStreamFeatures", False)
            Return False
        End Try
    End Function
End Module
End Namespace
