' Holds two plain data records with no logic of their own: summary statistics for a set of values,
' and a stream built from point segments. Neither class computes anything. Every figure, including
' range and mean, comes from the caller through a constructor or a property setter, and the
' getters return it unchanged. The two classes share no state and need no particular order of
' calls.
Imports DormeRia
Imports System.Math
Namespace DormeRia
''' <summary>
''' Each statistic is 0 until it is assigned. Nothing checks that the values agree with one another,
''' so dRange is not tied to dMax minus dMin and dMean is not tied to dSum divided by count.
''' </summary>
Public Class clsStats
    Protected _Zval As Double
    Protected _cnt As Integer
    Protected _dMin As Double
    Protected _dMax As Double
    Protected _dRange As Double
    Protected _dSum As Double
    Protected _dMean As Double
    Protected _dMedian As Double
    Protected _standardDeviation As Double
    Protected _major As Integer
    Protected _minor As Integer
    Protected _variety As Integer


    ''' <summary>
    ''' Sets only zVal. The count and every other statistic stay at 0 until they are assigned
    ''' through their properties.
    ''' </summary>
    Public Sub New(ByVal zVal As Double)
        _Zval = zVal
    End Sub
    ''' <summary>
    ''' Stores the eight arguments in the order given and does not recompute any of them. For
    ''' example, dMin 2, dMax 10 and dRange 5 are all kept as passed, even though 10 minus 2 is 8.
    ''' This constructor leaves zVal, major, minor and variety at 0.
    ''' </summary>
    Public Sub New(ByVal count As Integer, ByVal dMin As Double, ByVal dMax As Double, ByVal dRange As Double, ByVal dSum As Double, ByVal dMean As Double, ByVal dMedian As Double, ByVal dStd As Double)
        _cnt = count
        _dMin = dMin
        _dMax = dMax
        _dRange = dRange
        _dSum = dSum
        _dMean = dMean
        _dMedian = dMedian
        _standardDeviation = dStd
    End Sub

    Public Property zVal() As Double
        Get
            Return _Zval
        End Get
        Set(ByVal value As Double)
            _Zval = value
        End Set
    End Property

    Public Property count() As Integer
        Get
            Return _cnt
        End Get
        Set(ByVal value As Integer)
            _cnt = value
        End Set
    End Property

    Public Property dMin() As Double
        Get
            Return _dMin
        End Get
        Set(ByVal value As Double)
            _dMin = value
        End Set
    End Property

    Public Property dMax() As Double
        Get
            Return _dMax
        End Get
        Set(ByVal value As Double)
            _dMax = value
        End Set
    End Property

    Public Property dRange() As Double
        Get
            Return _dRange
        End Get
        Set(ByVal value As Double)
            _dRange = value
        End Set
    End Property

    Public Property dSum() As Double
        Get
            Return _dSum
        End Get
        Set(ByVal value As Double)
            _dSum = value
        End Set
    End Property

    Public Property dMean() As Double
        Get
            Return _dMean
        End Get
        Set(ByVal value As Double)
            _dMean = value
        End Set
    End Property

    Public Property dMedian() As Double
        Get
            Return _dMedian
        End Get
        Set(ByVal value As Double)
            _dMedian = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the value passed as dStd to the full constructor.
    ''' </summary>
    Public Property StandardDeviation() As Double
        Get
            Return _standardDeviation
        End Get
        Set(ByVal value As Double)
            _standardDeviation = value
        End Set
    End Property

    Public Property major() As Integer
        Get
            Return _major
        End Get
        Set(ByVal value As Integer)
            _major = value
        End Set
    End Property

    Public Property minor() As Integer
        Get
            Return _minor
        End Get
        Set(ByVal value As Integer)
            _minor = value
        End Set
    End Property

    Public Property variety() As Integer
        Get
            Return _variety
        End Get
        Set(ByVal value As Integer)
            _variety = value
        End Set
    End Property

End Class

''' <summary>
''' A stream identified by an id, whose geometry is a list of segments, each segment being a list of
''' clsTopPnt.
''' </summary>
Public Class clsStream
    Protected _streamId As Integer
    Protected _fromNode As Integer
    Protected _toNode As Integer
    Protected _gridValue As Integer
    Protected _order As Integer
    Protected _startX As Double
    Protected _startY As Double
    Protected _segmentList As System.Collections.Generic.List(Of List(Of clsTopPnt))

    ''' <summary>
    ''' List is a reference type, so the caller's list is stored rather than copied. Later changes
    ''' made through either reference show in both places. The nodes, gridValue, order, startX and
    ''' startY stay at 0 until they are set.
    ''' </summary>
    Public Sub New(ByVal id As Integer, ByVal segmentList As System.Collections.Generic.List(Of List(Of clsTopPnt)))
        _streamId = id
        _segmentList = segmentList
    End Sub
 

    Public Property StreamId() As Integer
        Get
            Return _streamId
        End Get
        Set(ByVal value As Integer)
            _streamId = value
        End Set
    End Property

    Public Property fromNode() As Integer
        Get
            Return _fromNode
        End Get
        Set(ByVal value As Integer)
            _fromNode = value
        End Set
    End Property

    Public Property toNode() As Integer
        Get
            Return _toNode
        End Get
        Set(ByVal value As Integer)
            _toNode = value
        End Set
    End Property

    Public Property gridValue() As Integer
        Get
            Return _gridValue
        End Get
        Set(ByVal value As Integer)
            _gridValue = value
        End Set
    End Property

    Public Property order() As Integer
        Get
            Return _order
        End Get
        Set(ByVal value As Integer)
            _order = value
        End Set
    End Property

    Public Property startX() As Double
        Get
            Return _startX
        End Get
        Set(ByVal value As Double)
            _startX = value
        End Set
    End Property

    Public Property startY() As Double
        Get
            Return _startY
        End Get
        Set(ByVal value As Double)
            _startY = value
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the whole outer list reference. Neither the setter nor the constructor
    ''' checks for Nothing, so callers reading segmentList should be ready for it.
    ''' </summary>
    Public Property segmentList() As System.Collections.Generic.List(Of List(Of clsTopPnt))
        Get
            Return _segmentList
        End Get
        Set(ByVal value As System.Collections.Generic.List(Of List(Of clsTopPnt)))
            _segmentList = value
        End Set
    End Property

End Class
End Namespace
