' Stand-in for the outside library "Encryption" (Symmetric, Data), which can't be had here: only what the
' code calls. DES (CBC, PKCS7) for real; the key is the key text's bytes cut or zero-padded to DES's 8 bytes.
Imports System.Security.Cryptography

Namespace Encryption

    Public Class Data
        Public Bytes As Byte() = {}

        Public Sub New()
        End Sub

        Public Sub New(ByVal text As String)
            Bytes = System.Text.Encoding.UTF8.GetBytes(text)
        End Sub

        Public ReadOnly Property Text As String
            Get
                Return System.Text.Encoding.UTF8.GetString(Bytes)
            End Get
        End Property

        Public Property Base64 As String
            Get
                Return Convert.ToBase64String(Bytes)
            End Get
            Set(ByVal value As String)
                Bytes = Convert.FromBase64String(value)
            End Set
        End Property

        Public Property Hex As String
            Get
                Return BitConverter.ToString(Bytes).Replace("-", "")
            End Get
            Set(ByVal value As String)
                Bytes = New Byte(value.Length \ 2 - 1) {}
                For i = 0 To Bytes.Length - 1
                    Bytes(i) = Convert.ToByte(value.Substring(2 * i, 2), 16)
                Next
            End Set
        End Property
    End Class

    Public Class Symmetric
        Public Enum Provider
            DES
        End Enum

        Private ReadOnly iv As Byte() = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

        ' Without the default vector each instance makes its own, so only it can decrypt what it encrypted.
        Public Sub New(ByVal p As Provider, ByVal useDefaultInitializationVector As Boolean)
            If Not useDefaultInitializationVector Then iv = DES.Create().IV
        End Sub

        Public Function Encrypt(ByVal d As Data, ByVal key As Data) As Data
            Using alg = DES.Create(), t = alg.CreateEncryptor(desKey(key), iv)
                Return New Data With {.Bytes = t.TransformFinalBlock(d.Bytes, 0, d.Bytes.Length)}
            End Using
        End Function

        Public Function Decrypt(ByVal d As Data, ByVal key As Data) As Data
            Using alg = DES.Create(), t = alg.CreateDecryptor(desKey(key), iv)
                Return New Data With {.Bytes = t.TransformFinalBlock(d.Bytes, 0, d.Bytes.Length)}
            End Using
        End Function

        Private Shared Function desKey(ByVal key As Data) As Byte()
            Dim k(7) As Byte
            Array.Copy(key.Bytes, k, Math.Min(8, key.Bytes.Length))
            Return k
        End Function
    End Class

End Namespace
