' Stand-in for the muParser .NET wrapper: Parser, a double-valued muParser instance of Debian's
' libmuparser.so.2 (mupCreate(muBASETYPE_FLOAT)).

''' <summary>
''' An expression parser. Variables and callbacks given to it are kept here, so they live as long
''' as the parser that holds their pointers.
''' </summary>
Public Class Parser
    ''' <summary>Callbacks for DefineFun (muFun1_t, muFun2_t, muFun3_t).</summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> Public Delegate Function Fun1Delegate(ByVal val1 As Double) As Double
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> Public Delegate Function Fun2Delegate(ByVal val1 As Double, ByVal val2 As Double) As Double
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> Public Delegate Function Fun3Delegate(ByVal val1 As Double, ByVal val2 As Double, ByVal val3 As Double) As Double

    Private ReadOnly m_hParser As IntPtr = NativeMethods.mupCreate(0)
    Private ReadOnly m_kept As New List(Of Object)

    Public Sub DefineVar(ByVal sName As String, ByVal var As ParserVariable)
        m_kept.Add(var)
        NativeMethods.mupDefineVar(m_hParser, sName, var.Pointer)
    End Sub

    Public Sub DefineFun(ByVal sName As String, ByVal fun As Fun1Delegate)
        m_kept.Add(fun)
        NativeMethods.mupDefineFun1(m_hParser, sName, fun, 1)
    End Sub

    Public Sub DefineFun(ByVal sName As String, ByVal fun As Fun2Delegate)
        m_kept.Add(fun)
        NativeMethods.mupDefineFun2(m_hParser, sName, fun, 1)
    End Sub

    Public Sub DefineFun(ByVal sName As String, ByVal fun As Fun3Delegate)
        m_kept.Add(fun)
        NativeMethods.mupDefineFun3(m_hParser, sName, fun, 1)
    End Sub

    Public Sub SetDecSep(ByVal cSep As Char)
        NativeMethods.mupSetDecSep(m_hParser, CByte(AscW(cSep)))
    End Sub

    Public Sub SetArgSep(ByVal cSep As Char)
        NativeMethods.mupSetArgSep(m_hParser, CByte(AscW(cSep)))
    End Sub

    Public Sub SetExpr(ByVal sExpr As String)
        NativeMethods.mupSetExpr(m_hParser, sExpr)
    End Sub

    ''' <summary>
    ''' Evaluates the expression. A syntax error, an unknown name or another error that the library
    ''' reports throws ApplicationException with the library's message.
    ''' </summary>
    Public Function Eval() As Double
        Dim dResult As Double = NativeMethods.mupEval(m_hParser)
        ' mupError returns the error flag and clears it, so the next Eval starts clean.
        If NativeMethods.mupError(m_hParser) <> 0 Then
            Throw New ApplicationException(Marshal.PtrToStringAnsi(NativeMethods.mupGetErrorMsg(m_hParser)))
        End If
        Return dResult
    End Function

    Protected Overrides Sub Finalize()
        NativeMethods.mupRelease(m_hParser)
        MyBase.Finalize()
    End Sub
End Class
