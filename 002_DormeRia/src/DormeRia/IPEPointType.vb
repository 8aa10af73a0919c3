Namespace DormeRia
''' <summary>
''' Point type of a clsTopPnt (its Int16 pType): a plain vertex, the point of an arc, or an end
''' point. -1, which is no member, separates the rings in the polygon files.
''' </summary>
Public Enum IPEPointType As Short
    kIPEStartPoint = 0
    kIPEArcPoint = 1
    kIPEEndPoint = 2
End Enum
End Namespace
