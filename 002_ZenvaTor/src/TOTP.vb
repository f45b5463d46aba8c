Imports System.Security.Cryptography

''' <summary>Time-based one-time password (RFC 6238) from a Base32 secret.</summary>
Public Class TOTP
    Public Code As String
    ''' <summary>Seconds until the code changes.</summary>
    Public TimeLeft As Integer

    Public Shared Function GenerateTotp(secret As String, digits As Integer, period As Integer, algorithm As String) As TOTP
        Dim unix As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
        Dim counter As Byte() = BitConverter.GetBytes(unix \ period)
        If BitConverter.IsLittleEndian Then Array.Reverse(counter)
        Dim h As HMAC
        Select Case UCase(algorithm)
            Case "SHA256" : h = New HMACSHA256(base32(secret))
            Case "SHA512" : h = New HMACSHA512(base32(secret))
            Case Else : h = New HMACSHA1(base32(secret))
        End Select
        Dim hash As Byte() = h.ComputeHash(counter)
        h.Dispose()
        Dim o As Integer = hash(hash.Length - 1) And &HF
        Dim bin As Long = (CLng(hash(o) And &H7F) << 24) Or (CLng(hash(o + 1)) << 16) Or (CLng(hash(o + 2)) << 8) Or hash(o + 3)
        Return New TOTP With {.Code = (bin Mod CLng(10 ^ digits)).ToString().PadLeft(digits, "0"c), .TimeLeft = CInt(period - unix Mod period)}
    End Function

    Private Shared Function base32(s As String) As Byte()
        Const abc As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"
        Dim out As New List(Of Byte)
        Dim buf As Integer = 0, bits As Integer = 0
        For Each c As Char In UCase(s).Replace(" ", "").TrimEnd("="c)
            buf = (buf << 5) Or abc.IndexOf(c)
            bits += 5
            If bits >= 8 Then
                bits -= 8
                out.Add(CByte((buf >> bits) And &HFF))
            End If
        Next
        Return out.ToArray()
    End Function
End Class
