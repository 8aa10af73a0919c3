' Holds process-wide shared values for the raster tools: fixed product constants, a start-up flag,
' a usage setting, two preallocated integer tables, a lookup dictionary and two name lists. These
' are module fields, so every caller reads and writes the same single copy.
Namespace App.Rasters
Module AppConfig
    Public IsInitialized As Boolean = False

    Friend DefaultText As String = ""
    Public UseState As ETSCommonApp.ETGuse
    Public Const ProductName As String = "ET Surface"
    Public Const Version As String = "6.3"
    Public Const ReleaseDate As String = "1 August 2017"
    ''' <summary>
    ''' Integer(20) sets the upper bound, not the count, so this holds 21 zeros, indexes 0 to 20.
    ''' </summary>
    Friend ValueTable As Integer() = New Integer(20) {}
    ''' <summary>
    ''' Upper bound 10, so 11 elements.
    ''' </summary>
    Friend SmallTable As Integer() = New Integer(10) {}
    Friend LookupMap As Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' 21 names, indexes 0 to 20, with repeats such as Barn, so a name can map to several indexes.
    ''' </summary>
    Friend NamesFirst As String() = {
    "Agricultural Structures", "Barn", "Silo", "Barn", "Maintenance Shed", "Dairy Building",
    "Well House", "Well House", "Riding Stables", "Barn", "Agricultural Structures",
    "Shed", "Agricultural Structures", "Irrigation Wells", "Barn", "Feed Storage", "Agricultural Structures",
    "Lagoons", "Shed", "Lagoons", "Feed Storage"}

    ''' <summary>
    ''' Also 21 names, matching NamesFirst and ValueTable in length.
    ''' </summary>
    Friend NamesSecond As String() = {
    "Irrigation Wells", "Well House", "Greenhouse", "Riding Stables", "Work Station", "Barn",
    "Pork Production", "Silo", "Lagoons", "Poultry House", "Other Animals",
    "Well House", "Work Station", "Pivots", "Rural Buildings", "Agricultural Structures", "Feed Yards",
    "Feed Lots", "Pasture", "Lagoons", "Other Structures"}
End Module
End Namespace
