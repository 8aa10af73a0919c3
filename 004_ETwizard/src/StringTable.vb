' Stand-in for the wizard's hidden-string table (font names, control names, texts and tags that the
' designer code looks up by number). The strings are hidden on purpose: none is decoded and no plain
' text stands in their place; Lookup returns a placeholder made from the id (its digits).

''' <summary>
''' Hidden strings of the Wizard, looked up by id.
''' </summary>
Friend Module StringTable

    ''' <summary>
    ''' Returns the placeholder for hidden string <paramref name="id"/>: the id's digits.
    ''' </summary>
    Friend Function Lookup(ByVal id As Integer) As String
        Return CStr(id)
    End Function

End Module
