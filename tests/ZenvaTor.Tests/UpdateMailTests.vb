Imports System.IO
Imports Mono.Data.Sqlite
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
        Using cn As New SqliteConnection("Data Source=" & Path.Combine(dir, "bmdghost.gdb")), cmd = cn.CreateCommand()
            cn.Open()
            cmd.CommandText = File.ReadAllText(Path.Combine(getAppPath(), "bmdghost.sql"))
            cmd.ExecuteNonQuery()
        End Using
        system_crypt_key = "TestKey4711"
        dbGHOST = New sqlApp With {.connectionString = "Data Source=" & dir & "\bmdghost.gdb;Provider=Microsoft.Jet.OLEDB.4.0"}
        For Each s In {"sys_email_absender|Ghost <ghost@example.org>", "sys_smtp_user|ghost", "sys_smtp_pass|pw", "sys_smtp_server|127.0.0.1",
                "sys_smtp_port|12525", "sys_update_notifyadmin|admin@example.org", "sys_ghostinfo_email|info@example.org", "sys_internet_proxy_ssl|127.0.0.1:13128"}
            dbGHOST.saveSetting(Split(s, "|")(0), Split(s, "|")(1))
        Next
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
        Assert.True(net.getURL("https://update.update-portal.example/?appid=ZenvaTor&chk=25.6.1.1", , , Path.Combine(dir, "dl.zip")))
        Assert.Equal("update_25.06.01.01.zip", net.getAttachment())
        Assert.Equal("PK", File.ReadAllText(Path.Combine(dir, "dl.zip")).Substring(0, 2))
    End Sub

    <Fact>
    Public Sub UpdateCheck_DownloadsAndUnpacksTheOfferedPackage()
        GhostLic.CustomerNumber = 4711 ' TEMP
        Try
            Dim nn As New Internet
            Dim c0 As Object = New VALNENEXGhostSupport.VALNENEXGhostSupportServicePortTypeClient
            File.AppendAllText("/tmp/proxy/fce.txt", " c0 ok")
            setTaskStatus("1", "läuft", "Prüfe", "run", "")
            Dim c1 As Object = New VALNENEXGhostSupport.VALNENEXGhostSupportServicePortTypeClient
            GhostCleanup()
            Dim c2 As Object = New VALNENEXGhostSupport.VALNENEXGhostSupportServicePortTypeClient
            Dim l As Object = encrypt(GhostLic.CustomerNumber)
            Net.ServicePointManager.Expect100Continue = True
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            Dim c3 As Object = New VALNENEXGhostSupport.VALNENEXGhostSupportServicePortTypeClient
            Dim st = c3.updateCheck(New VALNENEXGhostSupport.Customer With {.AppID = "x"})
            File.AppendAllText("/tmp/proxy/fce.txt", st.Statuscode)
            Dim c4 As Object = New VALNENEXGhostSupport.VALNENEXGhostSupportServicePortTypeClient
            File.AppendAllText("/tmp/proxy/fce.txt", " c4 ok")
            sys_debug_fullstring = "ja,noNTCS"
            Dim c5 As Object = New VALNENEXGhostSupport.VALNENEXGhostSupportServicePortTypeClient
            File.AppendAllText("/tmp/proxy/fce.txt", " c5 ok")
            dbGHOST.saveSetting("hide_sys_filecleanup", Format(Now, "yyyyMMdd"))
            Dim c6 As Object = New VALNENEXGhostSupport.VALNENEXGhostSupportServicePortTypeClient
            File.AppendAllText("/tmp/proxy/fce.txt", " c6 ok " & GetType(System.Configuration.ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing).GetType().FullName)
        Catch ex As Exception
            File.AppendAllText("/tmp/proxy/fce.txt", ex.ToString())
        End Try
        sys_debug_fullstring = "ja,noNTCS"
        dbGHOST.saveSetting("hide_sys_filecleanup", Format(Now, "yyyyMMdd"))
        Dim setup = Path.Combine(getAppPath(), "Setup")
        Try
            start_Update_Check("1")
            Try
                Dim c9 As Object = New VALNENEXGhostSupport.VALNENEXGhostSupportServicePortTypeClient
                File.AppendAllText("/tmp/proxy/fce.txt", " after ok")
            Catch ex As Exception
                Dim w As Object = System.Configuration.ConfigurationManager.GetSection("system.serviceModel/client")
                File.AppendAllText("/tmp/proxy/fce.txt", " after " & ex.Message & " |" & w.ElementInformation.Source & "| " & w.Endpoints.Count & " | " & AppDomain.CurrentDomain.GetData(".appPath") & "|" & AppDomain.CurrentDomain.GetData(".appVPath") & "|" & System.Web.HttpRuntime.AppDomainAppPath & "|" & System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration(Nothing).FilePath & "|" & System.Web.Hosting.HostingEnvironment.IsHosted)
            End Try
            Assert.Equal("Update 25.6.1.1", File.ReadAllText(Path.Combine(setup, "update", "LIESMICH.txt")))
            Assert.NotEmpty(Directory.GetFiles(Path.Combine(dir, "support"), "updateCheck_*.xml"))
        Finally
            If Directory.Exists(setup) Then Directory.Delete(setup, True)
        End Try
    End Sub
End Class
