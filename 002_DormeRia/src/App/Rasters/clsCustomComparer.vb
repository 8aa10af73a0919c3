' Two comparers order clsDist and clsDistW objects ascending by their distance field, so a sort
' puts the nearest entry first. Equal distances return 0.
Imports DormeRia
Namespace App.Rasters
Class DistanceComparer
    Implements IComparer(Of clsDist)
    'comparer for clsDist

    Public Function Compare(ByVal d1 As clsDist, ByVal d2 As clsDist) As Integer Implements IComparer(Of clsDist).Compare
        'e.g. compare variable 1 < variable 2

        If d1.distance = d2.distance Then
            Return 0
        End If

        If d1.distance < d2.distance Then
            Return -1
        End If

        ' Reached when d1 has the larger distance, so d1 sorts after d2.
        Return 1
    End Function

End Class
'for clsDistW object
Class WeightedDistanceComparer
    Implements IComparer(Of clsDistW)

    Public Function Compare(ByVal d1 As clsDistW, ByVal d2 As clsDistW) As Integer Implements IComparer(Of clsDistW).Compare
        'e.g. compare variable 1 < variable 2

        If d1.distance = d2.distance Then
            Return 0
        End If

        If d1.distance < d2.distance Then
            Return -1
        End If


        Return 1
    End Function

End Class
End Namespace
