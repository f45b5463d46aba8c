Imports System.IO
Imports Xunit

' Tax-office jobs run from their handlers (the licence gate stays) against the stand-ins: accounting server, SMTP, the
' tax office's web services (port 11336, as this project's App.config names them) and the portal through the proxy.
Public Class FinOnDataboxTests
    Implements IDisposable
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "finon" & Guid.NewGuid.ToString("N"))
    Private ReadOnly servers As New List(Of Object)

    Public Sub New()
        Directory.CreateDirectory(dir)
        StandIns.Main.OutDir = dir
        MakeDb(dir)
        system_crypt_key = "TestKey4711"
        dbGHOST = New sqlApp With {.connectionString = "Data Source=" & dir & "\bmdghost.gdb;Provider=Microsoft.Jet.OLEDB.4.0"}
        Dim ntcsPort = FreePort(), smtpPort = FreePort(), proxyPort = FreePort()
        servers.AddRange({New StandIns.NtcsServer(ntcsPort), New StandIns.SmtpServer(smtpPort), New StandIns.HttpsProxy(proxyPort), New StandIns.FinOnWebService(11336)})
        For Each s In {"sys_email_absender|Ghost <ghost@example.org>", "sys_smtp_user|ghost", "sys_smtp_server|127.0.0.1", "sys_smtp_port|" & smtpPort,
                "sys_update_notifyadmin|admin@example.org", "sys_internet_proxy_ssl|127.0.0.1:" & proxyPort, "sys_internet_proxy|127.0.0.1:" & proxyPort,
                "NTCS_Benutzer|ghost", "NTCS_Kennwort|Ghost-2024", "zu_Dokumente_Basispfad|" & dir, "sys_Anlage_Frist|ja", "sys_Anlage_Aufgabe|ja",
                "zu_databox_fristart|1", "finon_Webservice|ja"}
            dbGHOST.saveSetting(Split(s, "|")(0), Split(s, "|")(1))
        Next
        Assert.True(dbGHOST.getMainSettings())
        For Each s In servers : CallByName(s, "Start", CallType.Method) : Next
        NTCS = New BMDNTCSSOAP.IBMDSOAPGhostservice With {.Url = "http://127.0.0.1:" & ntcsPort & "/soap/IBMDSOAPGhost"}
        ' Mono: System.Web (the accounting-server client) swaps in a configuration system that in a test domain reads
        ' machine.config alone; the web-service clients read their endpoints from App.config.
        GetType(Configuration.ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing,
            Activator.CreateInstance(GetType(Configuration.ConfigurationManager).Assembly.GetType("System.Configuration.ClientConfigurationSystem"), True))
        GhostLic = New GhostLicenceInfo
        Assert.True(ConnectNTCS(False)) ' as the service start does: version and customer, no licence
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each s In servers : CallByName(s, "Stop", CallType.Method) : Next
        Directory.Delete(dir, True)
    End Sub

    Private Function NtcsFiles(op As String) As String()
        Dim d = Path.Combine(dir, "ntcs")
        Return If(Directory.Exists(d), Directory.GetFiles(d, op & "_*.xml").Select(Function(f) File.ReadAllText(f)).ToArray(), {})
    End Function

    Private Function Mails() As String()
        Dim d = Path.Combine(dir, "mail")
        Return If(Directory.Exists(d), Directory.GetFiles(d).Select(Function(f) File.ReadAllText(f)).ToArray(), {})
    End Function

    Private Function NewTask(fx As String) As String
        Return add2TaskList({"warten", 0, Now, fx, ""}, fx)
    End Function

    Private Function TaskField(id As String, col As String) As String
        Return CStr(Sql(dir, "select " & col & " from tasks where taskid=?;", id))
    End Function

    <Fact>
    Public Sub DataboxOverWebService_SavesNoticesAndHandsThemOnOnce()
        Dim id = NewTask("start_finon_databox")
        start_FinOn_Databox(id)
        Assert.Equal(2, Directory.GetFiles(Path.Combine(dir, "databox"), "DB100*_Bescheid_*.pdf").Length)
        Dim fristen = NtcsFiles("GhostCreateFrist")
        Assert.Equal(2, fristen.Length)
        Assert.Contains(fristen, Function(f) f.Contains("K1001") AndAlso f.Contains("Bescheid U 2023"))
        Assert.Contains(fristen, Function(f) f.Contains("K1002") AndAlso f.Contains("Bescheid E1 2023"))
        Assert.StartsWith("Ergebnis für 1:2", TaskField(id, "ausgabe"))
        start_FinOn_Databox(NewTask("start_finon_databox"))
        Assert.Equal(2, NtcsFiles("GhostCreateFrist").Length)
    End Sub

    <Fact>
    Public Sub DataboxOverWebService_WrongPinEndsInTheServicesError()
        Sql(dir, "insert into finonlogins (FirmenNr,Teilnehmer,Benutzer,Pin,BenutzerWS,PinWS) values(1,'TN100200',?,?,?,?);", encrypt("KANZLEI1"), encrypt("Pin-0815"), encrypt("WSKANZ1"), encrypt("WsPin-0000"))
        Dim id = NewTask("start_finon_databox")
        start_FinOn_Databox(id)
        Assert.StartsWith("Ergebnis für 1:Err", TaskField(id, "ausgabe"))
        Assert.Contains("PIN ist ungültig", TaskField(id, "errordescription"))
        Assert.Empty(NtcsFiles("GhostCreateFrist"))
    End Sub

    <Fact>
    Public Sub DataboxOverWebService_RefusesAPeriodLongerThanAWeek()
        Dim id = NewTask("start_finon_databox")
        start_FinOn_Databox(id, Format(Today.AddDays(-12), "ddMMyyyy"), Format(Today.AddDays(-1), "ddMMyyyy"))
        Assert.StartsWith("Ergebnis für 1:Err", TaskField(id, "ausgabe"))
        Assert.False(Directory.Exists(Path.Combine(dir, "databox")) AndAlso Directory.GetFiles(Path.Combine(dir, "databox")).Any())
    End Sub

    <Fact>
    Public Sub DataboxBinfo_StoresNoticeInfoAndQueuesTaxFileRequests()
        dbGHOST.saveSetting("finon_BINFO_DataboxPA", "ja")
        Assert.True(dbGHOST.getMainSettings())
        Dim id = NewTask("start_finon_databox_binfo")
        start_FinOn_databox_binfo(id)
        Assert.Equal(2L, Sql(dir, "select count(*) from binfos;"))
        Assert.Equal(1L, Sql(dir, "select count(*) from tasks where fx like 'start_finon_dbxpastakt;123456789;1;2023;FSU;%';"))
        Assert.Equal(1L, Sql(dir, "select count(*) from tasks where fx like 'start_finon_dbxpastakt;091234567;1;2023;E;%';"))
        Assert.StartsWith("Ergebnis für 1:2", TaskField(id, "ausgabe"))
    End Sub

    <Fact>
    Public Sub ProtocolAnalysis_QueuesTaxFileRequestAndReportsErrors()
        dbGHOST.saveSetting("zu_protokolle_rueckfall_email", "fehler@kanzlei.example")
        dbGHOST.saveSetting("zu_protokolle_rueckfall_immer", "ja")
        dbGHOST.saveSetting("zu_protokolle_aufgabe_katnr", "5")
        dbGHOST.saveSetting("zu_protokolle_aufgabe_dokkat", "PROT")
        dbGHOST.saveSetting("zu_protokolle_zu_mitarb_bereich", "0")
        Assert.True(dbGHOST.getMainSettings())
        Dim id = NewTask("start_protokolle")
        start_Protokollanalyse(id, "")
        Assert.Equal(1L, Sql(dir, "select count(*) from tasks where fx like 'start_finon_dbxpastakt;123456789;1;2024;U1;%';"))
        Assert.True(File.Exists(Path.Combine(dir, "temp", "protokolle", "p331122334.pdf")))
        Assert.Contains(NtcsFiles("GhostCreateAufgabe2"), Function(f) f.Contains("K2001") AndAlso f.Contains("p331122334.pdf"))
        Assert.Contains(Mails(), Function(m) m.Contains("To: fehler@kanzlei.example") AndAlso m.Contains("FinanzOnline"))
        Assert.Equal("Protokolle erfolgreich analysiert.", TaskField(id, "ausgabe"))
        Assert.True(ntcs_login())
        Assert.Empty(ntcs_GhostDBXListEntries())
    End Sub
End Class
