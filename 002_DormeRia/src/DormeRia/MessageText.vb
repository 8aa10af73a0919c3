Namespace DormeRia
''' <summary>
''' Message ids of the hydrology tools (progress window titles, step texts and log texts) and
''' ETR_Message, which gives the text of an id.
''' </summary>
Module MessageText
    ''' <summary>
    ''' Ids fall into bands: 1 to 3 are general run texts, 103 to 119 are tool names, 201 to 214 are
    ''' grid step texts, 301 and 302 are general step texts, and 401 is an advanced step text. Each
    ''' value must stay unique, because ETR_Message matches them in one Select Case, and a repeated
    ''' value would always resolve to the first Case that lists it.
    ''' </summary>
    Public Const ETGM_ETR_DONE As Integer = 1
    Public Const ETGM_ETR_STEPNAME As Integer = 2
    Public Const ETGM_ETR_RUNMODULEFAIL As Integer = 3
    ''' <summary>
    ''' A tool name id is 100 plus the number in its constant's name, so ETGM_ETR_MODULENAME7 is
    ''' 107. The ids 101, 102 and 112 have no constant, and ETR_Message returns "" for them.
    ''' </summary>
    Public Const ETGM_ETR_MODULENAME3 As Integer = 103
    Public Const ETGM_ETR_MODULENAME4 As Integer = 104
    Public Const ETGM_ETR_MODULENAME5 As Integer = 105
    Public Const ETGM_ETR_MODULENAME6 As Integer = 106
    Public Const ETGM_ETR_MODULENAME7 As Integer = 107
    Public Const ETGM_ETR_MODULENAME8 As Integer = 108
    Public Const ETGM_ETR_MODULENAME9 As Integer = 109
    Public Const ETGM_ETR_MODULENAME10 As Integer = 110
    Public Const ETGM_ETR_MODULENAME11 As Integer = 111
    Public Const ETGM_ETR_MODULENAME13 As Integer = 113
    Public Const ETGM_ETR_MODULENAME14 As Integer = 114
    Public Const ETGM_ETR_MODULENAME15 As Integer = 115
    Public Const ETGM_ETR_MODULENAME16 As Integer = 116
    Public Const ETGM_ETR_MODULENAME17 As Integer = 117
    Public Const ETGM_ETR_MODULENAME18 As Integer = 118
    Public Const ETGM_ETR_MODULENAME19 As Integer = 119
    ''' <summary>
    ''' Step text ids run without gaps from 201 to 214, one per grid step.
    ''' </summary>
    Public Const ETGM_ETGRID_NOFLOWAREAS_STEPNAME As Integer = 201
    Public Const ETGM_ETGRID_FILLDEPRESSIONS_STEPNAME As Integer = 202
    Public Const ETGM_ETGRID_D8FLOWDIR_STEPNAME As Integer = 203
    Public Const ETGM_ETGRID_DINFFLOWDIR_STEPNAME As Integer = 204
    Public Const ETGM_ETGRID_FLOWACC_STEPNAME As Integer = 205
    Public Const ETGM_ETGRID_DINFFLOWACC_STEPNAME As Integer = 206
    Public Const ETGM_ETGRID_OUTLETS_STEPNAME As Integer = 207
    Public Const ETGM_ETGRID_STREAMRASTER_STEPNAME As Integer = 208
    Public Const ETGM_ETGRID_STREAMORDER_STEPNAME As Integer = 209
    Public Const ETGM_ETGRID_STREAMLINK_STEPNAME As Integer = 210
    Public Const ETGM_ETGRID_STREAMRASTER2FEATURE_STEPNAME As Integer = 211
    Public Const ETGM_ETGRID_STREAMSANDWATERSHED_STEPNAME As Integer = 212
    Public Const ETGM_ETGRID_WATERSHED_STEPNAME As Integer = 213
    Public Const ETGM_ETGRID_FLOWTRACE_STEPNAME As Integer = 214
    ''' <summary>
    ''' The 300 band holds the general step texts and the 400 band the advanced ones. A new id in
    ''' any band needs its own Case in ETR_Message, or it gets no text.
    ''' </summary>
    Public Const ETGM_GENERAL_LOADLABEL_STEPNAME As Integer = 301
    Public Const ETGM_GENERAL_POINTWATERSHED_STEPNAME As Integer = 302
    Public Const ETGM_ADVANCED_SNAPPOURPOINT_STEPNAME As Integer = 401

    ''' <summary>
    ''' Returns the text of a message id; "" for an id that has none.
    ''' </summary>
    Public Function ETR_Message(ByVal id As Integer) As String
        ' Each Case compares id with one constant, and the first match returns its text at once.
        ' So ETR_Message(108) gives "Flow Accumulation (D-Infinity)" without testing the cases
        ' after it.
        Select Case id
            ' Because every id differs, the order of the Cases below changes no result; the
            ' grouping only mirrors the bands of the constants.
            Case ETGM_ETR_DONE : Return "Done"
            Case ETGM_ETR_STEPNAME : Return "Reading the input"
            Case ETGM_ETR_RUNMODULEFAIL : Return "The tool run failed"
            Case ETGM_ETR_MODULENAME3 : Return "No-Flow Areas"
            Case ETGM_ETR_MODULENAME4 : Return "Fill Depressions"
            Case ETGM_ETR_MODULENAME5 : Return "Flow Direction (D8)"
            Case ETGM_ETR_MODULENAME6 : Return "Flow Direction (D-Infinity)"
            Case ETGM_ETR_MODULENAME7 : Return "Flow Accumulation (D8)"
            Case ETGM_ETR_MODULENAME8 : Return "Flow Accumulation (D-Infinity)"
            Case ETGM_ETR_MODULENAME9 : Return "Extract Outlets"
            Case ETGM_ETR_MODULENAME10 : Return "Snap Pour Points"
            Case ETGM_ETR_MODULENAME11 : Return "Streams and Watersheds"
            Case ETGM_ETR_MODULENAME13 : Return "Stream Raster"
            Case ETGM_ETR_MODULENAME14 : Return "Strahler Stream Order"
            Case ETGM_ETR_MODULENAME15 : Return "Stream Link"
            Case ETGM_ETR_MODULENAME16 : Return "Stream Raster to Features"
            Case ETGM_ETR_MODULENAME17 : Return "Watershed"
            Case ETGM_ETR_MODULENAME18 : Return "Point Watershed"
            Case ETGM_ETR_MODULENAME19 : Return "Flow Trace"
            Case ETGM_ETGRID_NOFLOWAREAS_STEPNAME : Return "Finding no-flow areas"
            Case ETGM_ETGRID_FILLDEPRESSIONS_STEPNAME : Return "Filling depressions"
            Case ETGM_ETGRID_D8FLOWDIR_STEPNAME : Return "Computing the D8 flow direction"
            Case ETGM_ETGRID_DINFFLOWDIR_STEPNAME : Return "Computing the D-Infinity flow direction"
            Case ETGM_ETGRID_FLOWACC_STEPNAME : Return "Computing the D8 flow accumulation"
            Case ETGM_ETGRID_DINFFLOWACC_STEPNAME : Return "Computing the D-Infinity flow accumulation"
            Case ETGM_ETGRID_OUTLETS_STEPNAME : Return "Extracting outlets"
            Case ETGM_ETGRID_STREAMRASTER_STEPNAME : Return "Creating the stream raster"
            Case ETGM_ETGRID_STREAMORDER_STEPNAME : Return "Computing the Strahler stream order"
            Case ETGM_ETGRID_STREAMLINK_STEPNAME : Return "Computing the stream links"
            Case ETGM_ETGRID_STREAMRASTER2FEATURE_STEPNAME : Return "Converting the stream raster to features"
            Case ETGM_ETGRID_STREAMSANDWATERSHED_STEPNAME : Return "Delineating streams and watersheds"
            Case ETGM_ETGRID_WATERSHED_STEPNAME : Return "Delineating watersheds"
            Case ETGM_ETGRID_FLOWTRACE_STEPNAME : Return "Tracing flow paths"
            Case ETGM_GENERAL_LOADLABEL_STEPNAME : Return "Loading the input"
            Case ETGM_GENERAL_POINTWATERSHED_STEPNAME : Return "Delineating point watersheds"
            Case ETGM_ADVANCED_SNAPPOURPOINT_STEPNAME : Return "Snapping pour points"
            ' Any id with no Case, such as 0, 112 or 215, ends here. Callers get an empty text
            ' rather than an exception, so an unknown id shows as blank wherever the text is used.
            Case Else : Return String.Empty
        End Select
    End Function
End Module
End Namespace
