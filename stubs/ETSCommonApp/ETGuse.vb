' Stand-in for the maker's common library ETSCommonApp (not to be had): the licence/use state
' type ETGuse held by AppConfig.UseState. On this machine nothing is licensed, so the type knows
' one state only.

''' <summary>
''' The use (licence) state of the product. NotLicensed is the only state.
''' </summary>
Public Enum ETGuse As Integer
    NotLicensed = 0
End Enum
