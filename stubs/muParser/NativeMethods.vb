' Stand-in for the muParser .NET wrapper: the entry points of Debian's libmuparser.so.2
' (libmuparser2v5, C API of muParserDLL.h, muChar_t = char) that Parser and ParserVariable use.

Friend Module NativeMethods
    Private Const LIB_MUPARSER As String = "libmuparser.so.2"

    <DllImport(LIB_MUPARSER, CallingConvention:=CallingConvention.Cdecl)> Friend Function mupCreate(ByVal nBaseType As Integer) As IntPtr
    End Function
    <DllImport(LIB_MUPARSER, CallingConvention:=CallingConvention.Cdecl)> Friend Sub mupRelease(ByVal hParser As IntPtr)
    End Sub
    <DllImport(LIB_MUPARSER, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi)> Friend Sub mupSetExpr(ByVal hParser As IntPtr, ByVal szExpr As String)
    End Sub
    <DllImport(LIB_MUPARSER, CallingConvention:=CallingConvention.Cdecl)> Friend Function mupEval(ByVal hParser As IntPtr) As Double
    End Function
    <DllImport(LIB_MUPARSER, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi)> Friend Sub mupDefineVar(ByVal hParser As IntPtr, ByVal szName As String, ByVal pVar As IntPtr)
    End Sub
    <DllImport(LIB_MUPARSER, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi)> Friend Sub mupDefineFun1(ByVal hParser As IntPtr, ByVal szName As String, ByVal pFun As Parser.Fun1Delegate, ByVal bOptimize As Integer)
    End Sub
    <DllImport(LIB_MUPARSER, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi)> Friend Sub mupDefineFun2(ByVal hParser As IntPtr, ByVal szName As String, ByVal pFun As Parser.Fun2Delegate, ByVal bOptimize As Integer)
    End Sub
    <DllImport(LIB_MUPARSER, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi)> Friend Sub mupDefineFun3(ByVal hParser As IntPtr, ByVal szName As String, ByVal pFun As Parser.Fun3Delegate, ByVal bOptimize As Integer)
    End Sub
    <DllImport(LIB_MUPARSER, CallingConvention:=CallingConvention.Cdecl)> Friend Sub mupSetDecSep(ByVal hParser As IntPtr, ByVal cSep As Byte)
    End Sub
    <DllImport(LIB_MUPARSER, CallingConvention:=CallingConvention.Cdecl)> Friend Sub mupSetArgSep(ByVal hParser As IntPtr, ByVal cSep As Byte)
    End Sub
    <DllImport(LIB_MUPARSER, CallingConvention:=CallingConvention.Cdecl)> Friend Function mupError(ByVal hParser As IntPtr) As Integer
    End Function
    <DllImport(LIB_MUPARSER, CallingConvention:=CallingConvention.Cdecl)> Friend Function mupGetErrorMsg(ByVal hParser As IntPtr) As IntPtr
    End Function
    <DllImport(LIB_MUPARSER, CallingConvention:=CallingConvention.Cdecl)> Friend Function mupCreateVar() As IntPtr
    End Function
    <DllImport(LIB_MUPARSER, CallingConvention:=CallingConvention.Cdecl)> Friend Sub mupReleaseVar(ByVal pVar As IntPtr)
    End Sub
End Module
