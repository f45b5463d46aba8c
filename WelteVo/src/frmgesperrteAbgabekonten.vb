''' <summary>
''' Same load-edit-save cycle for finon_abgabekonteninfo: rows load into the DataSet at open and
''' fill the grid, and confirmed changes are written back through the load-time adapter when the
''' form closes.
''' </summary>
Public Class frmgesperrteAbgabekonten
    Dim ds As New DataSet
    Dim da As OleDb.OleDbDataAdapter

    Private Sub frmFinOnAbgabekonteninfo_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If ds.HasChanges Then
            If MsgBox("Änderungen speichern?", vbYesNo + vbQuestion, Text) = vbNo Then Exit Sub
            Dim cb As New OleDb.OleDbCommandBuilder(da)
            ' Bracket quoting makes every column name in the generated commands, such as text,
            ' read as an identifier.
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            da.Update(ds)
        End If
    End Sub

    Private Sub frmFinOnAbgabekonteninfo_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        da = New OleDb.OleDbDataAdapter("SELECT fastnr,info,konto,text,id FROM finon_abgabekonteninfo", basix.dbGHOST.sqlBMDGHOST)
        da.TableMappings.Add("Table", "finon_abgabekonteninfo")
        da.Fill(ds, "finon_abgabekonteninfo")
        DataGridView1.DataSource = ds.Tables("finon_abgabekonteninfo")
        ' RowCount less one leaves out the new-row line when adding is enabled, so 13 grid rows
        ' give "Abgabekonteninfo (12)".
        Text = "Abgabekonteninfo (" & DataGridView1.RowCount - 1 & ")"
    End Sub
End Class
