Namespace DormeRia
''' <summary>
''' Fixed texts of the line topology.
''' </summary>
Module TextConstants
    ''' <summary>
    ''' Log text written when the user cancels a step.
    ''' </summary>
    Public Const ERR_FuncCancel As String = "Function cancelled by the user."

    ''' <summary>
    ''' Joins the x and y text of a point into a node key; it must not occur in a number's text.
    ''' </summary>
    Public Const KEY_TEXT_DELIM As String = "|"
End Module
End Namespace
