''' <summary>
''' Globals and helpers of the admin program. The settings globals, crypt helpers, task helpers and
''' paths it shares with the service come from ZenvaTor (GHFX, TaskFX).
''' </summary>
Module basix
    Public dbGHOST As sqlApp
    Public GHOST As PelnoLia.PelnoLiaSvc
    Public soap_enabled As Boolean
    ' Task of the pending tax-account query (frmList); frmApp shows the account when it is done.
    Public taskID As Long

    Public Sub doLog(ByVal text As String, ByVal flag As Boolean)
        Try
            CheckVBDirs(getAppPath() & "\log\WelteVo.log")
            IO.File.AppendAllText(getAppPath() & "\log\WelteVo_" & Format(Now, "yyyyMMdd") & ".log", Format(Now, "HH:mm:ss") & vbTab & text & vbNewLine, System.Text.Encoding.GetEncoding("Windows-1252"))
        Catch ex As Exception
        End Try
    End Sub

    Public Sub execSQL(ByVal sql As String, Optional ByVal writedb As Boolean = False)
        dbGHOST.execSQL(sql, writedb)
    End Sub

    ' Jet date literal, as dt2str of the service.
    Public Function dt2ts(ByVal d) As String
        Return dt2str(d)
    End Function

    Public Function encrypt19(ByVal istr As String, ByVal b64 As Boolean) As String
        Dim d = New Encryption.Symmetric(Encryption.Symmetric.Provider.DES, True).Encrypt(New Encryption.Data(istr), New Encryption.Data(system_crypt_key))
        Return If(b64, d.Base64, d.Hex)
    End Function

    ' The first n characters, the rest masked.
    Public Function show1stn(ByVal s As Object, ByVal n As Integer) As String
        s = n2s(s)
        If Len(s) <= n Then Return s
        Return Left(s, n) & New String("*"c, Len(s) - n)
    End Function

    Public Function n2z(ByVal x) As Double
        If IsNumeric(x) Then Return CDbl(x)
        Return 0
    End Function

    Public Function n2e(ByVal x) As String
        Return n2s(x)
    End Function

    Public Function fmtBetrag(ByVal x) As String
        If Not IsNumeric(x) Then Return ""
        Return Format(CDbl(x), "#,##0.00")
    End Function

    Public Function fmtDT(ByVal x As Object, ByVal fmt As String) As String
        If Not IsDate(x) Then Return ""
        Return Format(CDate(x), fmt)
    End Function

    ' Text of a hidden sort column: the number, 0 when there is none.
    Public Function fmtSortVal(ByVal x) As String
        Return n2z(x).ToString()
    End Function

    ' Closes the MDI child of that name (any case).
    Public Sub killForm(ByVal name As String)
        For Each f As Form In frmApp.MdiChildren
            If String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase) Then f.Close()
        Next
    End Sub

    Public Sub showMDI(ByVal f As Form, ByVal activate As Boolean)
        f.MdiParent = frmApp
        f.Show()
        If activate Then f.Activate()
    End Sub

    Public Sub CheckVBDirs(ByVal path As String)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
    End Sub

    Public Function GetFolder(ByVal initial As String) As String
        Using d As New FolderBrowserDialog With {.SelectedPath = initial}
            If d.ShowDialog() = DialogResult.OK Then Return d.SelectedPath
        End Using
        Return ""
    End Function

    Public Function getSaveFile(ByVal defaultName As String) As String
        Using d As New SaveFileDialog With {.FileName = defaultName, .Filter = "CSV (*.csv)|*.csv|Alle Dateien (*.*)|*.*"}
            If d.ShowDialog() = DialogResult.OK Then Return d.FileName
        End Using
        Return ""
    End Function
End Module
