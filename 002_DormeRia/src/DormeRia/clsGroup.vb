Option Strict Off
Option Explicit On
Namespace DormeRia
''' <summary>
''' Plain field holder with no checks: minVal need not be below maxVal, and priority has no set
''' range.
''' </summary>
Friend Class clsGroup
    '--------------------------------------------------------------------------------
    ' Module    : clsGroup
    'Description: stores a grouping of data and symbols
    '--------------------------------------------------------------------------------

    'common class fields
    Public name As String

    'clsDataSet fields
    Public layerName As String
    Public isID As Boolean
    Public idField As String
    Public valueField As String

    'clsClass fields
    Public geometryType As String
    Public classVal As String
    Public description As String
    Public priority As Integer

    'clsRange fields
    Public minVal As Double
    Public maxVal As Double
End Class
End Namespace
