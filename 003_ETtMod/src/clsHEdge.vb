Option Explicit On
''' <summary>
''' The half edge a clsVertex points at. Only stored by clsVertex.he; DormeRia's TIN engine uses
''' its own DormeRia.clsHEdge.
''' </summary>
Public Class clsHEdge
End Class
