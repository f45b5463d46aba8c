''' <summary>
''' Collects the log folder into a zip named after the customer id and a minute timestamp,
''' Base64-encodes it and sends it with the customer id to a SOAP support service. First the user's
''' problem description is written to the startup folder's log directory. On success the zip is
''' deleted and the form closes; on any failure the button is re-enabled so the user can retry. On
''' load the customer id is filled from a stored setting.
''' </summary>
Public Class LFS

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Trim makes whitespace-only input count as empty, so nothing is written or sent.
        If Trim(prob.Text) = "" Then
            MsgBox("Bitte geben Sie eine Problembeschreibung ein!", MsgBoxStyle.Critical)
            Exit Sub
        End If
        ' Re-enabled only on the failure paths, because a successful send closes the form.
        Button1.Enabled = False
        Cursor.Current = Cursors.WaitCursor
        Dim cid As Object = kuid.Text
        ' Minute resolution, e.g. 5 March 2024 14:07 gives 202403051407; the same value is sent as
        ' FileID.
        Dim ts As Object = Format(Now, "yyyyMMddHHmm")
        Dim fn As Object = "logs_" & cid & "_" & ts & ".zip"
        Dim fp As Object = getAppPath() & "\temp\" & fn

        Dim DestPath As Object
        DestPath = fp
        CheckVBDirs(DestPath)

        ''problembeschreibung auffüllen & schreiben
        Dim Path As Object = Application.StartupPath & "\log\Problembeschreibung.txt"
        ' FileMode.Create truncates any earlier description, so the file holds only the current
        ' text.
        Dim Datei As New System.IO.FileStream(Path, IO.FileMode.Create, IO.FileAccess.Write)
        Dim sw As New IO.StreamWriter(Datei, System.Text.Encoding.GetEncoding("Windows-1252"))
        sw.Write(prob.Text)
        sw.Close()

        Dim sf As Object = False
        Dim p As Boolean = False
        Dim em As String = ""
        ' Stays 99 unless Tage7 is checked, and is passed to zipdir as its third argument.
        Dim zeit As Integer = 99

        If Tage7.Checked Then
            zeit = 7
        End If
        '#---2023.10.02
        Net.ServicePointManager.Expect100Continue = True
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        Try
            zipdir(getAppPath() & "\log\", DestPath, zeit)
            Dim BMDGS As New VALNENEXGhostSupport.VALNENEXGhostSupportServicePortTypeClient

            Dim sda As New VALNENEXGhostSupport.Supportdata With {
                .zipb64 = Convert.ToBase64String(IO.File.ReadAllBytes(DestPath)),
                .CustID = cid,
                .FileID = ts
            }
            '####
            Try
                ' A thrown exception sets em for the error box; a plain False return leaves em
                ' empty.
                p = BMDGS.transferLogs(sda)
            Catch ex As Exception
                em = ex.Message
                doLog(em, False)
                p = False
            End Try
            Cursor.Current = Cursors.Default
            If Not p Then
                MsgBox("Ein Fehler ist beim Senden aufgetreten:" + vbNewLine + em, MsgBoxStyle.Critical, "Logdateien senden")
                Button1.Enabled = True
            Else
                MsgBox("Logdateien erfolgreich gesendet!" & vbNewLine & "Bitte setzen Sie sich für weitere Schritte mit dem Support in Verbindung!" & vbNewLine & "Es erfolgt KEINE automatische Kontaktaufnahme!", MsgBoxStyle.Information, "Logdateien senden")
            End If
            sf = p
        Catch ex As Exception
            doLog(ex.Message, False)
            Cursor.Current = Cursors.Default
            MsgBox("Ein Fehler ist beim Senden aufgetreten:" + vbNewLine + ex.Message, MsgBoxStyle.Critical, "Logdateien senden")
            Button1.Enabled = True
        End Try
        ' sf is true only when transferLogs returned true; a failed delete is ignored and the form
        ' still closes.
        If sf Then
            Try
                My.Computer.FileSystem.DeleteFile(DestPath)
            Catch ex As Exception
            End Try
            Me.Close()
        End If
    End Sub

    Private Sub LFS_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        kuid.Text = dbGHOST.getSetting("hide_sys_customerid", " ", False, "s", "")
    End Sub
End Class
