' Stand-in for the muParser .NET wrapper: ParserVariable, a double that libmuparser.so.2 owns
' (mupCreateVar) so that the parser can read it through the pointer given to mupDefineVar.

''' <summary>
''' A parser variable. The parser reads the current Value each time it evaluates.
''' </summary>
Public Class ParserVariable
    Friend ReadOnly Pointer As IntPtr = NativeMethods.mupCreateVar()

    Public WriteOnly Property Value() As Double
        Set(ByVal value As Double)
            Marshal.Copy(New Double() {value}, 0, Pointer, 1)
        End Set
    End Property

    Protected Overrides Sub Finalize()
        NativeMethods.mupReleaseVar(Pointer)
        MyBase.Finalize()
    End Sub
End Class
