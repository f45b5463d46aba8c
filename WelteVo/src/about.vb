Public NotInheritable Partial Class about

    Private Sub about_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Set the title of the form.
        Dim applicationTitle As String
        If My.Application.Info.Title <> "" Then
            applicationTitle = My.Application.Info.Title
        Else
            applicationTitle = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If
        Me.Text = String.Format("Über {0}", applicationTitle)

        ' Reads the database version under the key hide_sys_dbversion through dbGHOST.getSetting,
        ' passing "n/a" among its arguments.
        Dim dsversion = basix.dbGHOST.getSetting("hide_sys_dbversion", "n/a", False, "s", "")

        txt.Text = My.Application.Info.ProductName & vbCrLf &
                    String.Format("Version {0}", My.Application.Info.Version.ToString) & vbCrLf &
                        My.Application.Info.Copyright & vbCrLf &
                        vbCrLf &
                        "Datenbankversion: " & dsversion


    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked


        System.Diagnostics.Process.Start("https://www.vendor-site.example")

    End Sub
End Class
