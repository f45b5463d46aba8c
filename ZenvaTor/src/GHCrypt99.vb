''' <summary>
''' Encrypts a Windows-1252 string with a repeating password into one check byte plus one byte per
''' character, either as hex text or as raw characters, and decrypt99 reverses this. crypt99 first
''' writes the characters at odd positions: each is XORed with the next password byte, incremented
''' and nibble-swapped. It then writes the characters at even positions: each is XORed, incremented
''' and has bits 0x60 and 0x06 exchanged. The password position carries on across both passes, so
''' decrypt99 must use the same order and the same password. The leading check byte is the XOR of
''' all plaintext bytes plus one, and decrypt99 returns Nothing when its recomputed XOR differs.
''' </summary>
Public Class GHCrypt99
    Public maxStrLength As Integer = 500

    Public Function hex2bytes(ByVal hx, Optional ByVal ofs = 0) As Byte()
        Dim ln, v As Integer
        ' The upper bound Len/2 gives one byte more than there are pairs, e.g. "043534" yields
        ' 04,35,34,00. decrypt99 relies on that trailing byte, which matches the Chr(0) it appends
        ' to raw input.
        Dim res As Byte() = New Byte((Len(hx) / 2)) {}
        For ln = 1 To Len(hx) Step 2
            v = CInt("&H" & Mid(hx, ln, 2))
            res(ofs) = v
            ofs += 1
        Next
        hex2bytes = res
    End Function

    Function int2hex(xin)
        int2hex = Hex(xin)
        ' Pads to two digits so each byte takes exactly two hex characters, e.g. 10 gives "0A".
        If xin < 16 Then int2hex = "0" & int2hex
    End Function

    Function decrypt99(ByVal xDCS, ByVal PW, ByVal fromHex) As Object
        Dim crc As Integer = 0
        Dim ln As Integer = 0
        Dim pln As Integer = 0
        Dim rln As Integer = 0
        Dim pArr As Byte()
        Dim pArrLn
        Dim sArr As Byte()
        Dim sArrLn
        Dim b1, b2, b3 As Byte
        Dim dcArr As Byte()
        Dim dcAsc As Integer
        Dim pAsc As Integer
        Dim crcRet As Integer
        Dim cln As Integer
        Dim rt As String = ""
        dcArr = Text.Encoding.GetEncoding("Windows-1252").GetBytes(Space(Math.Max(maxStrLength, Len(xDCS))))
        If fromHex Then
            pArr = hex2bytes(xDCS)
            pArrLn = pArr.Length
        Else
            pArr = Text.Encoding.GetEncoding("Windows-1252").GetBytes(xDCS & Chr(0))
            pArrLn = pArr.Length
        End If
        sArr = Text.Encoding.GetEncoding("Windows-1252").GetBytes(PW)
        sArrLn = sArr.Length
        b3 = pArr(0)
        ' Undoes the +1 that crypt99 adds to the check byte; And &HFF turns a stored 0 back into
        ' 255.
        crcRet = (b3 - 1) And &HFF
        For rln = 1 To pArrLn - 1
            pArr(rln - 1) = pArr(rln)
        Next
        ' With n cipher bytes pArrLn is n+2, so cln-1 = floor(n/2), which is the count of odd
        ' positions that crypt99 wrote first.
        cln = Math.Floor((pArrLn - 2) / 2 + 1)
        rln = 1
        For ln = 0 To cln - 2
            If pln = sArrLn Then pln = 0
            pAsc = sArr(pln)
            pln += 1
            b1 = pArr(ln) >> 4
            b2 = pArr(ln) << 4
            b3 = b1 Or b2
            dcArr(rln) = (b3 - 1) Xor pAsc
            rln += 2
        Next
        rln = 0
        For ln = cln - 1 To pArrLn - 3
            If pln = sArrLn Then pln = 0
            pAsc = sArr(pln)
            pln += 1
            b3 = pArr(ln) And &H66
            b1 = b3 >> 4
            b2 = b3 << 4
            b3 = pArr(ln) And &H99
            dcArr(rln) = ((b3 Or b1 Or b2) - 1) Xor pAsc
            rln += 2
        Next
        For rln = 0 To pArrLn - 3
            dcAsc = dcArr(rln)
            crc = crc Xor dcAsc
            rt += Chr(dcAsc)
        Next
        If crc <> crcRet Then rt = Nothing
        decrypt99 = rt
    End Function

    Function crypt99(ByVal DCS, ByVal PW, ByRef Ret, ByVal makeHex) As Object
        Dim crc As Integer = 0
        Dim ln As Integer = 0
        Dim pln As Integer = 0
        Dim pArr As Byte()
        Dim pArrLn
        Dim sArr As Byte()
        Dim sArrLn
        Dim bAsc As Integer
        Dim pAsc As Integer
        Dim bAscT As Byte
        Dim b1, b2 As Byte
        Dim drArr As Byte()
        Dim drArrLn As Integer = 0
        drArr = Text.Encoding.GetEncoding("Windows-1252").GetBytes(Space(Math.Max(maxStrLength, Len(DCS))))
        pArr = Text.Encoding.GetEncoding("Windows-1252").GetBytes(DCS)
        sArr = Text.Encoding.GetEncoding("Windows-1252").GetBytes(PW)
        pArrLn = pArr.Length
        sArrLn = sArr.Length
        For ln = 0 To pArrLn - 1
            bAsc = pArr(ln)
            crc = crc Xor bAsc
        Next
        ' Wrapping 256 to 0 keeps the check byte within one byte.
        crc += 1
        If crc = 256 Then crc = 0
        ' Example with "AB" and password byte 0x10: crc is 0x41 Xor 0x42 = 0x03, stored as 0x04.
        ' 'B' becomes 0x52+1=0x53, swapped to 0x35. 'A' becomes 0x51+1=0x52, and exchanging its
        ' bits gives 0x34. The hex result is "043534" and the return value is 3.
        For ln = 1 To pArrLn - 1 Step 2
            If pln = sArrLn Then pln = 0
            pln += 1
            bAsc = sArr(pln - 1)
            pAsc = pArr(ln)
            bAscT = (bAsc Xor pAsc) + 1
            b1 = (bAscT And &HF0) >> 4
            b2 = (bAscT And &HF) << 4
            bAscT = b1 Or b2
            drArr(drArrLn) = bAscT
            drArrLn += 1
        Next
        For ln = 0 To pArrLn - 1 Step 2
            If pln = sArrLn Then pln = 0
            pln += 1
            bAsc = sArr(pln - 1)
            pAsc = pArr(ln)
            bAscT = (bAsc Xor pAsc) + 1
            b1 = (bAscT And &H66)
            b1 = (b1 And &HF0) >> 4
            b2 = (bAscT And &H66) And &HF
            b2 = b2 << 4
            bAscT = (bAscT And &H99) Or b1 Or b2
            drArr(drArrLn) = bAscT
            drArrLn += 1
        Next
        crypt99 = drArrLn
        If makeHex Then
            Ret = int2hex(crc)
            For ln = 1 To drArrLn
                Ret = Ret & int2hex(drArr(ln - 1))
            Next
        Else
            Ret = Chr(crc) & Left(Text.Encoding.GetEncoding("Windows-1252").GetString(drArr), CInt(crypt99))
        End If
        ' The return value counts the cipher bytes plus the check byte.
        crypt99 += 1
    End Function
End Class
