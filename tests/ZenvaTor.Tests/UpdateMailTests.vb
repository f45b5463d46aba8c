Imports System.IO
Imports Xunit

' The mail, download and update-check jobs against the stand-ins of stubs/StandIns, run in-process on test ports;
' the settings point at them through the database as in a run.
Public Class UpdateMailTests
    Implements IDisposable
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "updmail" & Guid.NewGuid.ToString("N"))

    Shared Sub New()
        For Each s In New Object() {New StandIns.SmtpServer(12525), New StandIns.HttpsProxy(13128), New StandIns.SupportServer(11335)}
            s.Start()
        Next
    End Sub

    Public Sub New()
        Directory.CreateDirectory(dir)
        StandIns.Main.OutDir = dir
        MakeDb(dir)
        system_crypt_key = "TestKey4711"
        dbGHOST = New sqlApp With {.connectionString = "Data Source=" & dir & "\bmdghost.gdb;Provider=Microsoft.Jet.OLEDB.4.0"}
        For Each s In {"sys_email_absender|Ghost <ghost@example.org>", "sys_smtp_user|ghost", "sys_smtp_pass|pw", "sys_smtp_server|127.0.0.1",
                "sys_smtp_port|12525", "sys_update_notifyadmin|admin@example.org", "sys_ghostinfo_email|info@example.org", "sys_internet_proxy_ssl|127.0.0.1:13128",
                "NTCS_Benutzer|ghost", "NTCS_Kennwort|Ghost-2024"}
            ' Each entry splits at "|" into setting key and value.
            dbGHOST.saveSetting(Split(s, "|")(0), Split(s, "|")(1))
        Next
        ' getMainSettings loads the saved settings into the globals the jobs read; if it fails,
        ' every test of the class stops here.
        Assert.True(dbGHOST.getMainSettings())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub StatusMailTask_MailArrivesAtTheSmtpServer()
        start_GhostStatus("1")
        Dim eml = File.ReadAllText(Directory.GetFiles(Path.Combine(dir, "mail")).Single())
        Assert.Contains("To: info@example.org", eml)
        Assert.Contains("Subject: Statusinfo", eml)
    End Sub

    <Fact>
    Public Sub Internet_DownloadsOverHttpsThroughTheProxy()
        Dim net As New Internet
        ' The request reaches the HTTPS address through the proxy from sys_internet_proxy_ssl; the
        ' last argument names the file the response body is saved to.
        Assert.True(net.getURL("https://update.update-portal.example/?appid=ZenvaTor&chk=25.6.1.1", , , Path.Combine(dir, "dl.zip")))
        ' The test expects getAttachment to report the offered package's file name.
        Assert.Equal("update_25.06.01.01.zip", net.getAttachment())
        ' Zip archives begin with "PK", so the saved file must hold the package bytes.
        Assert.Equal("PK", File.ReadAllText(Path.Combine(dir, "dl.zip")).Substring(0, 2))
    End Sub

    ' Runs the standing update-check task against the support stand-in (customer: the admin e-mail) and the NTCS stand-in
    ' (customer number); returns the task's output.
    Private Function updateCheck(adminMail As String) As String
        ' A free port per call avoids clashing with the fixed ports and with a server from an
        ' earlier call.
        Dim port = FreePort()
        Dim ntcsSrv As New StandIns.NtcsServer(port)
        ntcsSrv.Start()
        NTCS = New BMDNTCSSOAP.IBMDSOAPGhostservice With {.Url = "http://127.0.0.1:" & port & "/soap/IBMDSOAPGhost"}
        UseAppConfig() ' the job's support client reads its endpoint from App.config
        ' A fresh licence object per call keeps licence state from one test out of the next.
        GhostLic = New GhostLicenceInfo
        sys_update_notifyadmin = adminMail
        Try
            Assert.True(ConnectNTCS(False))
            Dim id = add2TaskList({"warten", 0, Now, "Programmaktualisierung", ""}, "start_update_check")
            start_Update_Check(id)
            Assert.Single(Directory.GetFiles(Path.Combine(dir, "support"), "updateCheck_*.xml"))
            Return dbGHOST.getDS($"select ausgabe from tasks where taskid='{id}';").Tables(0).Rows(0)(0)
        Finally
            ' Stopping in Finally frees the port even when an assertion fails.
            ntcsSrv.Stop()
        End Try
    End Function

    <Fact>
    Public Sub UpdateCheckTask_DownloadsAndUnpacksTheOfferedPackage()
        Dim setup = Path.Combine(getAppPath(), "Setup")
        Try
            Assert.Equal("Updatepaket heruntergeladen.", updateCheck("admin@example.org"))
            Assert.Equal("Update 25.6.1.1", File.ReadAllText(Path.Combine(setup, "update", "LIESMICH.txt")))
        Finally
            If Directory.Exists(setup) Then Directory.Delete(setup, True)
        End Try
    End Sub

    <Fact>
    Public Sub UpdateCheckTask_RunsTheEncryptedSqlOfStatus4()
        StandIns.SupportServer.CheckKey = system_crypt_key
        Assert.Equal("Datenbankupdate erhalten.", updateCheck("db@update-portal.example"))
        Assert.Equal("3", dbGHOST.getSetting("hide_sys_dbversion"))
    End Sub

    ' The update check also runs the daily clean-up: old logs go, the monthly tax-account fix marks its month.
    <Fact>
    Public Sub UpdateCheckTask_UploadsTheLogsOnStatus3AndCleansUp()
        Dim old = Path.Combine(getAppPath(), "log", "alt.log")
        Directory.CreateDirectory(Path.GetDirectoryName(old))
        File.WriteAllText(old, "")
        ' The file is dated two days past the sys_logdays limit, so the clean-up counts it as old
        ' enough to delete.
        File.SetLastWriteTime(old, Now.AddDays(-sys_logdays - 2))
        Assert.Equal("Keine Aktualisierung verfügbar.", updateCheck("logs@update-portal.example"))
        Assert.Single(Directory.GetFiles(Path.Combine(dir, "support"), "logs_47110_*.zip"))
        Assert.False(File.Exists(old))
        ' The monthly fix records the current month in yyyyMM form.
        Assert.Equal(Format(Now, "yyyyMM"), dbGHOST.getSetting("hide_sys_abgkntofix"))
    End Sub
End Class
