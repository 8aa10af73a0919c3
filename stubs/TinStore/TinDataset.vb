' Stand-in for the GIS host's TIN dataset ("ESRI TIN"), which TinSurface.readTin/writeTin read and
' write; the host is not to be had. A TIN is a folder holding one text file, tin.txt (invariant
' culture, fields split by blanks):
'   TINSTORE 1
'   NODES n            then n lines: x y z
'   TRIANGLES m        then m lines: a b c tab tbc tca
' a, b, c are node numbers from 0, anticlockwise; tab, tbc, tca the type of the sides a-b, b-c, c-a
' (0 plain, 1 hard breakline, 2 soft breakline).

''' <summary>
''' The nodes and triangles of one stored TIN.
''' </summary>
Public Class TinDataset
    Public Const FileName As String = "tin.txt"
    ''' <summary>
    ''' {x, y, z} per node.
    ''' </summary>
    Public Nodes As New List(Of Double())
    ''' <summary>
    ''' {a, b, c, tab, tbc, tca} per triangle.
    ''' </summary>
    Public Triangles As New List(Of Integer())

    ''' <summary>
    ''' Reads the TIN in folder tinPath; Nothing when the folder holds none.
    ''' </summary>
    Public Shared Function Open(ByVal tinPath As String) As TinDataset
        Dim f As String = IO.Path.Combine(tinPath, FileName)
        If Not IO.File.Exists(f) Then Return Nothing
        Dim ds As New TinDataset
        Dim ci As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim lines As String() = IO.File.ReadAllLines(f)
        Dim nNodes As Integer = CInt(lines(1).Split(" "c)(1))
        For i As Integer = 2 To nNodes + 1
            ds.Nodes.Add(Array.ConvertAll(lines(i).Split(" "c), Function(s) Double.Parse(s, ci)))
        Next
        Dim nTri As Integer = CInt(lines(nNodes + 2).Split(" "c)(1))
        For i As Integer = nNodes + 3 To nNodes + 2 + nTri
            ds.Triangles.Add(Array.ConvertAll(lines(i).Split(" "c), Function(s) Integer.Parse(s, ci)))
        Next
        Return ds
    End Function

    ''' <summary>
    ''' Writes the TIN into folder tinPath (created if needed), replacing a TIN stored there.
    ''' </summary>
    Public Sub Save(ByVal tinPath As String)
        IO.Directory.CreateDirectory(tinPath)
        Dim ci As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Using w As New IO.StreamWriter(IO.Path.Combine(tinPath, FileName))
            w.WriteLine("TINSTORE 1")
            w.WriteLine("NODES " & Nodes.Count)
            For Each p As Double() In Nodes
                w.WriteLine(String.Join(" ", Array.ConvertAll(p, Function(d) d.ToString("R", ci))))
            Next
            w.WriteLine("TRIANGLES " & Triangles.Count)
            For Each t As Integer() In Triangles
                w.WriteLine(String.Join(" ", t))
            Next
        End Using
    End Sub
End Class
