' Computes a 16-bit checksum over an array of words: the words are summed into 32 bits, carries
' above bit 15 are folded back into the low half, and that half is complemented.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices

Module MCheckSum

    'For calculating checksums in CRF format.
    ' http://www.radiotronics.com/rt/tech/crc/crc_c.htm

    <StructLayout(LayoutKind.Explicit)> Structure UNION_INT16
        <FieldOffset(0)> Dim w16 As Short
        <FieldOffset(0)> Dim lsb As Byte
        <FieldOffset(1)> Dim msb As Byte
    End Structure

    <StructLayout(LayoutKind.Explicit)> Structure UNION_INT32
        <FieldOffset(0)> Dim w32 As Integer
        <FieldOffset(0)> Dim lsw As UNION_INT16
        <FieldOffset(2)> Dim msw As UNION_INT16
    End Structure

    Public Function Calculate(ByRef buffer() As UInt16, ByVal size As Integer) As UInt16
        Dim sum As UNION_INT32

        Dim i As Integer = 0
        While (size > 0)
            sum.w32 += buffer(i)
            i += 1
            size -= 1
        End While
        ' Example: &HFFFF and &H0002 sum to &H10001, which folds to 2, so the result is 2 Xor
        ' &HFFFF = &HFFFD.
        sum.w32 = (sum.w32 >> 16) + (sum.w32 And &HFFFF)
        sum.w32 += sum.w32 >> 16
        Calculate = Convert.ToUInt16((sum.lsw.w16 And &HFFFF) Xor &HFFFF)

    End Function
End Module
