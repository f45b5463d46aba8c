Imports System.Text

Public Class GHCrypt99

    Public maxStrLength As Integer = 500

    '****************************************************
    '* Umwandlung eines Strings in Bytes ('A' -> 65)   *
    '* Für Hex-Strings (2E, CA, ff, 034, ...)          *
    '* ohne Steuer/Leer-Stellen!                       *
    '****************************************************
    Public Function hex2bytes(ByVal hx, Optional ByVal ofs = 0) As Byte()
        Dim n, t As Integer
        Dim i As Object = ofs
        Dim Ret(Len(hx) / 2) As Byte

        For n = 1 To Len(hx) Step 2
            t = "&H" + Mid(hx, n, 2)
            Ret(i) = t
            i += 1
        Next

        hex2bytes = Ret
    End Function

    '***************************************************
    '* Erzeugt ein HEX-Wert (z.B. 27 -> 1B)           *
    '***************************************************
    Public Function int2hex(ByVal xin)
        Dim tmp As Object

        tmp = Hex(xin)

        If xin < 16 Then
            tmp = "0" & tmp
        End If

        int2hex = tmp
    End Function

    '****************************************************
    '* Dekodiert einen XDCS String                    *
    '****************************************************
    Public Function decrypt99(xDCS, PW, fromHex)
        Dim pwLen As Object
        Dim x As Integer = Nothing
        Dim j As Integer = 0
        Dim encByte As Integer = 0
        Dim i As Integer = 0
        Dim pwB() As Byte
        Dim t, t1, nT As Byte, seBin() As Byte
        Dim val As Integer
        Dim h As Integer
        Dim lenxSE As Object, p As Integer
        Dim rv As Integer
        Dim Ret As String
        Dim b() As Byte

        Ret = ""

        'Quellstring vorbereiten
        seBin = Encoding.GetEncoding("Windows-1252").GetBytes(Space(maxStrLength))

        If fromHex Then
            'hex to bytes
            b = hex2bytes(xDCS)
            lenxSE = b.Length
        Else
            b = Encoding.GetEncoding("Windows-1252").GetBytes(xDCS)
            lenxSE = b.Length
        End If

        pwB = Encoding.GetEncoding("Windows-1252").GetBytes(PW)
        pwLen = pwB.Length

        '1. Byte -> Potenzprüfsumme gesamt
        t = b(0)
        x = t - 1

        'Potenzprüfsumme entfernen
        For i = 1 To lenxSE - 1
            b(i - 1) = b(i)
        Next

        p = Math.Floor((lenxSE - 2) / 2 + 1)
        '.alle 1. Hochpunkte billen (simples Byte-Swapping)
        rv = 1
        For h = 0 To p - 2
            If encByte = pwLen Then encByte = 0
            val = pwB(encByte)
            encByte += 1

            t = CByte(b(h) >> 4)
            nT = CByte(b(h) << 4)
            t1 = t Or nT

            '1 kleinziehen und XOR
            seBin(rv) = (t1 - 1) Xor val

            rv += 2
        Next

        '.alle verbleibenden 2. Hochpunkte billen (simples Byte-Swapping)
        rv = 0
        For h = p - 1 To lenxSE - 3
            If encByte = pwLen Then encByte = 0
            val = pwB(encByte)
            encByte += 1
            t1 = b(h) And &H66
            t = t1 >> 4
            nT = t1 << 4
            '1 kleinziehen und XOR
            t1 = b(h) And &H99
            seBin(rv) = ((t1 Or t Or nT) - 1) Xor val

            rv += 2
        Next

        'Prüfsummenkontrolle durchführen
        For i = 0 To lenxSE - 3
            h = seBin(i)
            j = j Xor h
            Ret = Ret & Chr(h)
        Next

        If j <> x Then Ret = Nothing

        decrypt99 = Ret

    End Function

    '****************************************************
    '* Encodiert eine Zeichenkette und gibt diese als     *
    '* Hexstring -> cibSE zurück (CustID-basierend)       *
    '****************************************************
    Public Function crypt99(DCS, PW, ByRef Ret, makeHex)
        Dim x As Integer = Nothing
        Dim i As Integer = 0
        Dim seB() As Byte
        Dim encByte As Integer = 0
        Dim bin(), pwB() As Byte
        Dim dstB, t, t1, nT As Byte
        Dim lenDest, lenSE As Object
        Dim h, val As Integer
        Dim rv As Integer = 0

        'Puffer (max. 500 Zeichen) vorformatieren
        seB = Encoding.GetEncoding("Windows-1252").GetBytes(Space(maxStrLength))

        'Byte-Arrays vorbereiten
        bin = Encoding.GetEncoding("Windows-1252").GetBytes(DCS)
        pwB = Encoding.GetEncoding("Windows-1252").GetBytes(PW)

        lenDest = bin.Length
        lenSE = pwB.Length

        '$ Schritt 1: Prüfsumme generieren
        For h = 0 To lenDest - 1
            val = bin(h)
            x = x Xor val
        Next
        'Prüfsumme mit 1 beginnen
        '28.03.2023 geändert, da sonst die Prüfsumme 0 ist, falls der SerialString eine nummerische Folge ist (A -> B -> C ...)
        x = x + 1
        If (x = 0) Then
            x = x + 1
        End If
        '1. Schritt 1: Potenz aller Hochpunkte bilden (XOR und +1)
        For i = 1 To lenDest - 1 Step 2
            If encByte = lenSE Then encByte = 0
            encByte += 1
            val = pwB(encByte - 1)
            h = bin(i)
            dstB = (val Xor h) + 1   'Byte in eine Temp-Variable verschieben

            t = (dstB And &HF0) >> 4   'Überhang "oben"
            nT = (dstB And &HF) << 4  'Überhang "unten"
            dstB = t Or nT                    'Bytes zusammenfügen
            'neues Byte basteln 
            seB(rv) = dstB
            rv += 1
        Next

        'Bugfixing - 25.02.2011
        '.alle verbleibenden Hochpunkte billen (vbMagic und +1)
        For i = 0 To lenDest - 1 Step 2
            If encByte = lenSE Then encByte = 0
            encByte += 1
            val = pwB(encByte - 1)
            h = bin(i)
            dstB = (val Xor h) + 1   'Byte in eine Temp-Variable verschieben

            t1 = dstB And &H66
            t = (t1 And &HF0) >> 4   'Überhang "oben"
            nT = (t1 And &HF) << 4  'Überhang "unten"
            dstB = (dstB And &H99) Or t Or nT                    'Bytes zusammenfügen
            'neues Byte basteln 
            seB(rv) = dstB
            rv += 1
        Next

        lenSE = rv

        '$ Schritt 2: temporären String als Hex oder als annäherndes SerialNr Format
        If makeHex Then
            Ret = int2hex(x)

            For i = 1 To rv
                Ret = Ret & int2hex(seB(i - 1))
            Next
        Else
            Ret = Chr(x) + Left(Encoding.GetEncoding("Windows-1252").GetString(seB), lenSE)
        End If

        Return lenSE + 1
    End Function
End Class
