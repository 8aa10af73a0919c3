' STAND-IN for the project's hidden string table (the strings the code looks up by number through
' GetString, fa and LRS). The hidden strings are not decoded and no text stands in their place:
' every lookup returns the id's digits as text, e.g. GetString(4208) returns "4208".
Namespace App.Rasters
''' <summary>
''' Lookup of the hidden strings by id. Stand-in: the result is the id's digits.
''' </summary>
Module ResourceStrings
    ''' <summary>
    ''' Returns the hidden string with the given id (stand-in: the id's digits as text).
    ''' </summary>
    Public Function GetString(ByVal id As Integer) As String
        Return id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The same lookup as GetString under the name the raster classes use.
    ''' </summary>
    Public Function fa(ByVal id As Integer) As String
        Return GetString(id)
    End Function

    ''' <summary>
    ''' The same lookup as GetString under the name the TIN functions use.
    ''' </summary>
    Public Function LRS(ByVal id As Integer) As String
        Return GetString(id)
    End Function
End Module
End Namespace
