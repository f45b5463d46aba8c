''' <summary>
''' Computes a table-driven, bit-reflected 32-bit CRC. The shared constructor builds the 256-entry
''' table once, by shifting each byte value eight times and XOR-ing in the polynomial whenever the
''' low bit is set. ComputeChecksum starts from all ones, folds each byte through the table and
''' inverts the result. getChkSum applies it to a string's UTF-8 bytes and returns the unsigned
''' value as decimal text.
''' </summary>
Public Class CRC32

    Private Shared table() As UInteger

    Shared Sub New()
        Dim poly As UInteger = &HEDB88320UI
        Dim temp As UInteger = 0
        ReDim table(256 - 1)
        For i As UInteger = 0 To CUInt(table.Length - 1)
            temp = i
            For j As Integer = 8 To 1 Step -1
                If (temp And 1) = 1 Then
                    temp = CUInt((temp >> 1) Xor poly)
                Else
                    temp >>= 1
                End If
            Next
            table(CInt(i)) = temp
        Next
    End Sub

    Public Function ComputeChecksum(ByVal bytes() As Byte) As UInteger
        Dim crc As UInteger = &HFFFFFFFFUI
        For i As Integer = 0 To bytes.Length - 1
            Dim index As Byte = CByte(((crc) And &HFF) Xor bytes(i))
            crc = CUInt(((crc >> 8) Xor table(index)))
        Next
        Return Not crc
    End Function

    Public Function getChkSum(ByVal valx As String) As String
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(valx)
        Return ComputeChecksum(byteArray).ToString()
    End Function
End Class
