' Handles a repeat launch of the already running app by reading its command line. If the launch
' carries a /show:vmspiegel argument, the running instance opens that view.
Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_StartupNextInstance(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
            Dim showPrefix As String = "/show:"
            Dim showTarget As String = ""
            For Each arg As String In e.CommandLine
                If arg.ToLower().StartsWith(showPrefix) Then
                    ' If several /show: arguments are given, the last one is used. The target is
                    ' lowercased, so /SHOW:VMSpiegel matches as well.
                    showTarget = LCase(arg.Remove(0, showPrefix.Length))
                End If
            Next
            If showTarget <> "" AndAlso showTarget = "vmspiegel" Then
                showForm.showVMSpiegelSoap(basix.GHOST.getVMSpiegel(0L))
            End If
        End Sub

    End Class
End Namespace
