''' <summary>
''' Lets the user reset the booking date (butag) of every 'vrb'-flagged row in buchungen to the date
''' chosen in StartDT, either for all such rows or, when rStNr is checked, only for one FAStNr. The
''' change runs only after a Yes/No prompt whose default button is No, and it is then logged and
''' confirmed.
''' </summary>
Public Class AVBReset

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim where As String = ""
        Dim sArg As String = ""
        Dim title As String = "global"
        If rStNr.Checked Then
            sArg = FAStNr.Text
            ' The FAStNr must be exactly 9 characters and numeric, so "12345678" is rejected by
            ' its length.
            If Not (sArg.Length = 9) Or Not (IsNumeric(sArg)) Then
                MessageBox.Show("Die FAStNr muss 9stellig numerisch eingegeben werden!", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' This condition is appended inside the parentheses of the WHERE clause, so an empty
            ' value leaves the update applying to all 'vrb' rows.
            where = " and fastnr='" & sArg & "'"
            title = " für die FAStNr " & sArg
        End If
        Dim msg As String = "Achtung! Wollen Sie wirklich das letzte Buchungsdatum {0} auf das Datum " & StartDT.Value & " zurücksetzen?"
        ' Fills {0} with either "global" or the FAStNr phrase built above.
        msg = String.Format(msg, title)
        Dim res = MessageBox.Show(msg, "Startdatum zurücksetzen", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)
        If res = DialogResult.Yes Then
            Dim sql As String = "update buchungen set butag=" & basix.dt2ts(StartDT.Value) & " where(flag='vrb'" & where & ");"
            basix.dbGHOST.execSQL(sql, False)
            basix.doLog("Autoverbuchen Startdatum setzen: " & StartDT.Value & " " & sArg, False)
            MessageBox.Show("Neues Startdatum gesetzt!")
        End If
    End Sub
End Class
