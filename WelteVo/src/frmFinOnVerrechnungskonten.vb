''' <summary>
''' Loads finon_verrechnungskonten into the form's DataSet on open and binds it to the grid for
''' editing; on closing, if rows changed and the user confirms, the same adapter writes them back.
''' </summary>
Public Class frmFinOnVerrechnungskonten
    Dim ds As New DataSet
    Dim da As OleDb.OleDbDataAdapter

    Private Sub frmFinOnVerrechnungskonten_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If ds.HasChanges Then
            If MsgBox("Änderungen speichern?", vbYesNo + vbQuestion, Text) = vbNo Then Exit Sub
            ' The builder generates insert, update and delete commands from the adapter's SELECT;
            ' answering No above lets the form close with the edits discarded.
            Dim cb As New OleDb.OleDbCommandBuilder(da)
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            da.Update(ds)
        End If
    End Sub

    Private Sub frmFinOnVerrechnungskonten_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        da = New OleDb.OleDbDataAdapter("SELECT fastnr,finanzamtskonto,gelderunterwegs,unklarezahlung,mavstartdate,id FROM finon_verrechnungskonten", basix.dbGHOST.sqlBMDGHOST)
        da.TableMappings.Add("Table", "finon_verrechnungskonten")
        da.Fill(ds, "finon_verrechnungskonten")
        DataGridView1.DataSource = ds.Tables("finon_verrechnungskonten")
    End Sub
End Class
