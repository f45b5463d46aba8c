Module StringExtensions

#Region "String Sub String fix (like TSQL)"
    ' substr fix when passing a startindex greater than string length : returns ""

    <Runtime.CompilerServices.Extension()>
    Public Function SubStr(ByVal aString As String, ByVal startIndex As Integer) As String
        ' startIndex equal to Length goes on to Substring, which returns "".
        If startIndex > aString.Length Then
            Return ""
        Else
            Return aString.Substring(startIndex)
        End If
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function SubStr(ByVal aString As String, ByVal startIndex As Integer, ByVal length As Integer) As String
        ' A range running past the end gives "" rather than a shorter piece: "abcde" from 3 with
        ' length 3 gives "", not "de".
        If (startIndex > aString.Length) Or ((length + startIndex) > aString.Length) Then
            Return ""
        Else
            Return aString.Substring(startIndex, length)
        End If
    End Function
#End Region

#Region "new maxStr method"
    ' This would substring but safely, only to maxLength if it's shorter before, so no error if string shorter than maxlength
    Public Function maxStr(ByVal aString As String, ByVal maxLength As Integer) As String
        If IsNothing(aString) Then
            Return ""
        Else
            Dim myMaxLength As Integer = maxLength
            If maxLength > aString.Length Then
                myMaxLength = aString.Length
            End If
            ' "abcdef" with maxLength 4 gives "abcd"; with 10 it gives the whole text.
            Return aString.Substring(0, myMaxLength)
        End If
    End Function
#End Region
End Module
