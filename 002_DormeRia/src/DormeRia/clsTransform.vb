Imports OSGeo.OSR

Namespace DormeRia
''' <summary>
''' Storage class for holding projection and coordinate transformation values.
''' </summary>
Friend Class clsTransform
    Public from As String
    ''' <summary>
    ''' Bracketed because To is a Visual Basic keyword.
    ''' </summary>
    Public [to] As String
    Public X As Double
    Public Y As Double
    Public m As Double
End Class
End Namespace
