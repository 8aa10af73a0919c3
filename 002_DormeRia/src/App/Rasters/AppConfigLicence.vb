Namespace App.Rasters
''' <summary>
''' The licence and trial checks the tools run through. The use state (UseState, of the common
''' library's type ETGuse) knows only NotLicensed, whose table is all 0. Each check lays that
''' table into SmallTable again, so nothing set beforehand carries over: the run gate
''' (2 * SmallTable(5) + SmallTable(2) + SmallTable(9) = 10) fails and every output check answers
''' False, so an output that gets that far is stamped by RasterAlgorithms.ETR_Test.
''' </summary>
Partial Module AppConfig

    ''' <summary>
    ''' Lays the table of the use state (NotLicensed: every entry 0) into SmallTable for the run
    ''' gate of the gCommon tools.
    ''' </summary>
    Public Sub CheckMemory()
        Array.Clear(SmallTable, 0, SmallTable.Length)
        IsInitialized = True
    End Sub

    ''' <summary>
    ''' The same set-up for the gCommon_H tools ("set Env env" at their gate).
    ''' </summary>
    Public Sub ETR_Globals()
        CheckMemory()
    End Sub

    ''' <summary>
    ''' Returns a copy of SmallTable laid again from the use state, for IsRasterDefined.
    ''' </summary>
    Public Function GetRasterState() As Integer()
        CheckMemory()
        Return CType(SmallTable.Clone(), Integer())
    End Function

    ''' <summary>
    ''' True when the table passes the same test as the run gate; False leads the caller to stamp
    ''' its output with ETR_Test.
    ''' </summary>
    Public Function IsRasterDefined(ByVal state As Integer()) As Boolean
        Return 2 * state(5) + state(2) + state(9) = 10
    End Function

    ''' <summary>
    ''' The state for ETR_RemoveLayers, read like GetRasterState (gCommon_H tools).
    ''' </summary>
    Public Function ETR_bDelGrids() As Integer()
        Return GetRasterState()
    End Function

    ''' <summary>
    ''' The output check of the gCommon_H tools; False stamps the output.
    ''' </summary>
    Public Function ETR_RemoveLayers(ByVal state As Integer()) As Boolean
        Return IsRasterDefined(state)
    End Function

    ''' <summary>
    ''' The state for ETR_ReadFlag, read like GetRasterState (RasterTools.ETR_CalcRasters).
    ''' </summary>
    Public Function ETR_Permutation() As Integer()
        Return GetRasterState()
    End Function

    ''' <summary>
    ''' The output check inside RasterTools.ETR_CalcRasters; False stamps the output.
    ''' </summary>
    Public Function ETR_ReadFlag(ByVal state As Integer()) As Boolean
        Return IsRasterDefined(state)
    End Function

End Module
End Namespace
