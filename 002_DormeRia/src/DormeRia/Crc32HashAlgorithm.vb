' Computes a CRC-32 checksum as a .NET HashAlgorithm. The constructor builds a 256-entry table for
' the chosen reflected polynomial. HashCore folds each input byte into a running register through
' that table, and HashFinal emits the inverted register. Initialize resets the register to all
' ones and rebuilds the table, so it must run before the first block.
Namespace DormeRia
Public Class Crc32HashAlgorithm

    Inherits System.Security.Cryptography.HashAlgorithm

    '//Implements 32 bit CRC for Ethernet, as used in
    '//IEEE Std 802.3, 1998, section 3.2.8
    Private Const DefaultPolynomial As Int32 = &HEDB88320
    Private LookupTable As Int32()
    ''' <summary>
    ''' Running CRC register; -1 sets all 32 bits, the usual preset.
    ''' </summary>
    Private CurrentValue As Int32 = -1
    Private Polynomial As Int32

    Public Sub New()
        HashSizeValue = 32
        Polynomial = DefaultPolynomial
        Initialize()
    End Sub

    Public Sub New(ByVal Polynomial As Int32)
        HashSizeValue = 32
        Me.Polynomial = Polynomial
        Initialize()
    End Sub


    Protected Overrides Sub HashCore(ByVal array As Byte(), ByVal ibStart As Integer, ByVal cbSize As Integer)
        '//Table-driven algorithm
        For counter As Integer = 0 To cbSize - 1
            ' And binds tighter than Xor, so the index is the low register byte xor the input
            ' byte, always 0 to 255.
            Dim index As Integer = CurrentValue And &HFF Xor array(ibStart + counter)
            ' Emulates an unsigned right shift by 8 on a signed Int32: clearing the low byte makes
            ' the division exact, and the mask drops the copied sign bits.
            CurrentValue = (CurrentValue And &HFFFFFF00) \ &H100 And &HFFFFFF
            CurrentValue = CurrentValue Xor LookupTable(index)
        Next
    End Sub


    Protected Overrides Function HashFinal() As Byte()
        'Algorithm returns 1's complement of CRC
        Return BitConverter.GetBytes(Not CurrentValue)
    End Function


    Public Overrides Sub Initialize()
        CurrentValue = -1
        LookupTable = MakeLookupTable(Polynomial)
    End Sub


    '//Returns CRC lookup table
    Private Shared Function MakeLookupTable(ByVal Polynomial As Int32) As Int32()
        Dim crcTable(255) As Int32
        For counter As Integer = 0 To 256 - 1
            Dim value As Int32 = counter
            For bt As Integer = 0 To 8 - 1
                If (value And 1) = 1 Then
                    ' Unsigned shift right by one, done the same way as in HashCore: the cleared
                    ' low bit keeps the division exact and the mask zeroes the sign bit.
                    value = (value And &HFFFFFFFE) \ 2 And &H7FFFFFFF
                    value = value Xor Polynomial
                Else
                    value = (value And &HFFFFFFFE) \ 2 And &H7FFFFFFF
                End If
            Next
            crcTable(counter) = value
        Next
        Return crcTable
    End Function

End Class
End Namespace
