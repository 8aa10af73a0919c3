' Scalar helper functions each map one to three Doubles to a Double: rounding, squaring, square
' root, degree-to-radian conversion, a conditional, and logical operators. The logical functions
' treat exactly zero as false and any other value as true, and they return 1.0 or 0.0 so that
' results can feed back in as numbers.
Imports OSGeo.GDAL
Imports OSGeo.OGR

Namespace App.Rasters
Module MathFunctions
    'Klasse dient als Interface zwischen den übergebenen Variablenarten und der C++ DLL

    Private powVarA As New muParser.ParserVariable 'Variable 
    Private powVarB As New muParser.ParserVariable 'Variable 
    Private powVarC As New muParser.ParserVariable 'Variable 
    Private powVarD As New muParser.ParserVariable 'Variable 
    Private dLayerNDa As New muParser.ParserVariable 'Variable 
    Private dLayerNDb As New muParser.ParserVariable 'Variable 

    'functions returning one value
    Public Function ceiling1(ByVal val1 As Double) As Double
        Return Math.Ceiling(val1)
    End Function

    Public Function round1(ByVal val1 As Double) As Double
        ' With zero digits and no rounding mode given, Math.Round rounds halves to the even
        ' neighbour: 2.5 gives 2 and 3.5 gives 4.
        Return Math.Round(val1, 0)
    End Function
    Public Function floor1(ByVal val1 As Double) As Double
        Return Math.Floor(val1)
    End Function

    Public Function [Not](ByVal val1 As Double) As Double
        ' Only an exact zero (including -0.0) gives 1.0; a tiny value such as 1E-12 counts as true
        ' and gives 0.0.
        If val1 = 0.0 Then
            Return 1.0
        End If

        Return 0.0
    End Function

    Public Function Square(ByVal val1 As Double) As Double
        Const ex As Double = 2
        Square = val1 ^ ex
    End Function

    Public Function SquareRoot(ByVal val1 As Double) As Double
        Const exR As Double = 0.5
        ' Raising a negative value to 0.5 yields NaN, as Math.Sqrt would.
        SquareRoot = val1 ^ exR
    End Function
    'rad mit 1 Wert
    'Eingabe als Grad
    Public Function ToRadians(ByVal val1 As Double) As Double
        Dim pi As Double
        ' 4 * atan(1) equals pi, so an input of 180 gives pi and 90 gives pi/2.
        pi = 4 * Math.Atan(1)
        ToRadians = val1 * (pi / 180)
    End Function

    'if-function
    Public Function IfThen(ByVal val1 As Double, ByVal val2 As Double, ByVal val3 As Double) As Double
        ' Example: IfThen(0, 5, 7) returns 7 and IfThen(-2, 5, 7) returns 5; NaN is unequal to
        ' zero, so it selects val2.
        If val1 <> 0 Then
            Return val2
        Else
            Return val3
        End If
    End Function

    'and
    Public Function [And](ByVal val1 As Double, ByVal val2 As Double) As Double
        If (val1 <> 0) And (val2 <> 0) Then
            Return 1.0
        Else
            Return 0.0
        End If
    End Function

    Public Function [Or](ByVal val1 As Double, ByVal val2 As Double) As Double
        If (val1 <> 0) OrElse (val2 <> 0) Then
            Return 1.0
        Else
            Return 0.0
        End If
    End Function
    'Entweder oder Verknüpfung
    Public Function [Xor](ByVal val1 As Double, ByVal val2 As Double) As Double
        ' Example: (3, 0) gives 1.0, while (3, 4) and (0, 0) give 0.0.
        If (val1 <> 0 AndAlso val2 = 0) OrElse (val2 <> 0 AndAlso val1 = 0) Then
            Return 1.0
        Else
            Return 0.0
        End If
    End Function

End Module

End Namespace
