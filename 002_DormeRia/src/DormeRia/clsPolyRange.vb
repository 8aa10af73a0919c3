Imports System.Collections.Generic

Namespace DormeRia
'/// <summary>
'/// Class that stores rasterized polygons, which were initially created by OGR and stores the resulting polygon ranges.
'/// This class is an adapted version of the clsPolyReadRange class from SurRas
'/// </summary>
Public Class clsPolyRange

    Protected _rangeValue As Single
    ''' <summary>
    ''' Each clsRange in the list is one row span of the area, and all spans share the single
    ''' _rangeValue.
    ''' </summary>
    Protected _lineRanges As List(Of clsRange)

    '''/// create a new polygon ranges class instance
    '''/// <param name="val">the value of the area</param>
    '''/// <param name="lineRanges">the list of y coordinate/x min/x max coordinates for the area</param>
    Public Sub New(ByVal val As Single, ByRef lineRanges As List(Of clsRange))
        _rangeValue = val
        ' Only the reference is stored, so later changes the caller makes to the list also show
        ' here.
        _lineRanges = lineRanges
    End Sub

    ''' <summary>
    ''' get or set the value 
    ''' </summary>
    Public Property rangeValue() As Single
        Get
            Return Me._rangeValue
        End Get
        Set(ByVal value As Single)
            Me._rangeValue = value
        End Set
    End Property

    ''' <summary>
    ''' get or set the list of area coordinates
    ''' </summary>
    Public Property lineRanges() As List(Of clsRange)
        Get
            Return Me._lineRanges
        End Get
        Set(ByVal value As List(Of clsRange))
            Me._lineRanges = value
        End Set
    End Property

End Class
End Namespace
