''' <summary>Time-based one-time password (RFC 6238) from a Base32 secret, computed by Otp.NET.</summary>
Public Class TOTP
    Public Code As String
    ''' <summary>Seconds until the code changes.</summary>
    Public TimeLeft As Integer

    Public Shared Function GenerateTotp(secret As String, digits As Integer, period As Integer, algorithm As String) As TOTP
        Dim mode As OtpNet.OtpHashMode = If(UCase(algorithm) = "SHA256", OtpNet.OtpHashMode.Sha256, If(UCase(algorithm) = "SHA512", OtpNet.OtpHashMode.Sha512, OtpNet.OtpHashMode.Sha1))
        Dim t As New OtpNet.Totp(OtpNet.Base32Encoding.ToBytes(UCase(secret).Replace(" ", "")), period, mode, digits)
        Return New TOTP With {.Code = t.ComputeTotp(), .TimeLeft = t.RemainingSeconds()}
    End Function
End Class
