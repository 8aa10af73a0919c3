Namespace App.Rasters
Partial Module MathFunctions

    ''' <summary>
    ''' Creates the expression parser with the given decimal sign and registers the functions of
    ''' this module. Callers lower-case the expression, so the functions are registered under their
    ''' names in lower case (e.g. "ifthen(r > 1, s, 0)"). With "," as decimal sign the arguments are
    ''' separated by ";".
    ''' </summary>
    Public Function ETR_GetParserWithSettings(ByVal sDecimalSign As String) As muParser.Parser
        Dim pParser As New muParser.Parser

        pParser.SetDecSep(CChar(sDecimalSign))
        If (sDecimalSign = ",") Then
            pParser.SetArgSep(";"c)
        End If

        pParser.DefineFun("ceiling1", New muParser.Parser.Fun1Delegate(AddressOf ceiling1))
        pParser.DefineFun("round1", New muParser.Parser.Fun1Delegate(AddressOf round1))
        pParser.DefineFun("floor1", New muParser.Parser.Fun1Delegate(AddressOf floor1))
        pParser.DefineFun("not", New muParser.Parser.Fun1Delegate(AddressOf [Not]))
        pParser.DefineFun("square", New muParser.Parser.Fun1Delegate(AddressOf Square))
        pParser.DefineFun("squareroot", New muParser.Parser.Fun1Delegate(AddressOf SquareRoot))
        pParser.DefineFun("toradians", New muParser.Parser.Fun1Delegate(AddressOf ToRadians))
        pParser.DefineFun("ifthen", New muParser.Parser.Fun3Delegate(AddressOf IfThen))
        pParser.DefineFun("and", New muParser.Parser.Fun2Delegate(AddressOf [And]))
        pParser.DefineFun("or", New muParser.Parser.Fun2Delegate(AddressOf [Or]))
        pParser.DefineFun("xor", New muParser.Parser.Fun2Delegate(AddressOf [Xor]))

        Return pParser
    End Function

    ''' <summary>
    ''' Evaluates the parser's expression for the current variable values. When the parser fails, it
    ''' returns fNoData and gives the kind of error in sErrorType and the text in sMessage.
    ''' sFormat and sUnit are left as they are.
    ''' </summary>
    Public Function ETR_SolveMuparserExpression(ByRef parser As muParser.Parser, ByVal fNoData As Single, ByRef sErrorType As String, ByRef sFormat As String, ByRef sUnit As String, ByRef sMessage As String) As Double
        Dim dResult As Double

        Try
            dResult = parser.Eval()
        Catch ex As Exception
            sErrorType = ex.GetType().Name
            sMessage = ex.Message
            Return fNoData
        End Try

        Return dResult
    End Function

End Module
End Namespace
