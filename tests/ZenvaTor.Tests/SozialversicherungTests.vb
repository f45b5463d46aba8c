Imports System.IO
Imports Xunit

' The social-insurance jobs run from their handlers (the licence gate stays) against the stand-ins of stubs/StandIns on
' test ports: the portal (data/sozialversicherung.xml) behind the HTTPS proxy, the accounting server and the SMTP server.
' The program reaches the proxy through its settings, the helpers' browser through the machine's (http_proxy).
Public Class SozialversicherungTests
    Inherits Portal
    Implements IDisposable

    Public Sub New()
        MyBase.New("zu_WEBEKU_buchungen_beitragskonto|ja", "zu_WEBEKU_dokkat|SV", "SVS_Notification_eMail|svs@example.org", "hide_sys_Ghost_LastServerConnect|" & Now.ToString())
        Environment.SetEnvironmentVariable("http_proxy", "http://" & sys_internet_proxy_ssl)
        ' the install folder is where the (shadow-copied) program runs: the browser tooling beside it
        Dim app = Path.GetDirectoryName(GetType(sqlApp).Assembly.Location)
        If Not File.Exists(Path.Combine(app, "cleanupbrowser.exe")) Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cleanupbrowser.exe"), Path.Combine(app, "cleanupbrowser.exe"))
    End Sub

    Public Shadows Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("http_proxy", Nothing)
        MyBase.Dispose()
    End Sub

    ' Queues fx as the web service does and runs it as the dispatcher in appFX.vb would; returns the task id.
    Private Function runWebeku(fx As String, ByRef ok As Boolean) As String
        Dim id = add2TaskList({"warten", 0, Now, "WeBeKu", "zur Taskliste hinzugefügt"}, fx)
        Dim a = Split(fx & ";;;;;;", ";")
        ok = If(a(0) = "start_webeku_Beitragskonto", start_webeku_Beitragskonto24(id, getLong(a(1)), a(2), a(3), a(4), a(5), a(6), Val(a(7)), a(8), a(9), a(10), a(11)),
                start_webeku_Beschaeftigtenstand24(id, getLong(a(1)), a(2), a(3), a(4), a(5), a(6), a(7), a(8) = "1"))
        Return id
    End Function

    Private Function ntcsRequests(op As String) As XElement()
        Dim d = Path.Combine(dir, "ntcs")
        Return If(Directory.Exists(d), Directory.GetFiles(d, op & "_*.xml").OrderBy(Function(f) f).Select(Function(f) XElement.Load(f)).ToArray(), {})
    End Function

    <Fact>
    Public Sub Beitragskonto_BookingsOfThePeriodAndTheStatementAsDocument()
        Dim ok As Boolean
        For Each k In {"1;12345678;123456789", "2;87654321;331122334"}
            Dim id = runWebeku($"start_webeku_Beitragskonto;{k};TN100200;KANZLEI1;Pin-0815;0;01.03.2024;30.04.2024;;", ok)
            Assert.True(ok)
            Assert.Equal("beendet", Sql(dir, $"select state from tasks where taskid='{id}';"))
            Assert.Equal(3L, Sql(dir, $"select count(*) from gkkbeitragskonto where TaskID='{id}' and Beitragskontonummer='{k.Split(";"c)(1)}';"))
        Next
        ' what getWeBeKuBeitragskontoVonBis answers: the rows of both accounts in the period, running balances as the portal shows them
        Dim rows = dbGHOST.getDS("select Beitragskontonummer,Saldo from gkkbeitragskonto where Buchungsdatum>=#2024-04-15 00:00:00# and Buchungsdatum<=#2024-04-30 23:59:59# order by id asc").Tables(0).Rows
        Assert.Equal({"12345678|4808.25", "12345678|4839.75", "87654321|8364.1"}, rows.Cast(Of DataRow).Select(Function(r) r(0) & "|" & CDbl(r(1)).ToString(Globalization.CultureInfo.InvariantCulture)))
        Dim docs = ntcsRequests("GhostCreateDocument")
        Assert.Equal({"K1001", "K2001"}, docs.Select(Function(x) x.<PersonenID>.Value))
        Assert.Equal("Buchungen WEBEKU-Konto von 01.03.2024 bis 30.04.2024 (Beitragsnummer 87654321)", docs(1).<DokumentBetreff>.Value)
        Dim pdfs = Directory.GetFiles(Path.Combine(dir, "ntcs"), "*.pdf")
        Assert.Equal(2, pdfs.Length)
        ' the statement holds every booking's amounts and the balance (the last column)
        Dim text = String.Concat(pdfs.Select(AddressOf PdfText))
        Assert.Contains("8120,00", text)
        Assert.Contains("8364,10", text)
    End Sub

    <Fact>
    Public Sub Beschaeftigtenstand_FromTheBoxOrOnceGenerated()
        Dim ok As Boolean
        runWebeku("start_webeku_Beschaeftigtenstand;1;12345678;123456789;20240331;TN100200;KANZLEI1;Pin-0815", ok)
        Assert.True(ok)
        ' not yet in the box: the code queues a box-only follow-up task, and removes it once the report is downloaded
        Dim id = runWebeku("start_webeku_Beschaeftigtenstand;2;87654321;331122334;20240630;TN100200;KANZLEI1;Pin-0815", ok)
        Assert.True(ok)
        Assert.Contains("noch nicht in der WeBeKu-Box", CStr(Sql(dir, $"select errordescription from tasks where taskid='{id}';")))
        Assert.Equal(0L, Sql(dir, "select count(*) from tasks where fx like 'start_webeku_Beschaeftigtenstand;%;1';"))
        Dim docs = ntcsRequests("GhostCreateDocument")
        Assert.Equal({"K1001", "K2001"}, docs.Select(Function(x) x.<PersonenID>.Value))
        Assert.Equal($"Beschäftigtenstand per {#6/30/2024#.ToShortDateString} (Beitragsnummer 87654321)", docs(1).<DokumentBetreff>.Value)
        ' the box no longer holds it: a box-only run finds nothing and queues the next look
        id = runWebeku("start_webeku_Beschaeftigtenstand;1;12345678;123456789;20240331;TN100200;KANZLEI1;Pin-0815;1", ok)
        Assert.Equal(1L, Sql(dir, $"select count(*) from tasks where fx like 'start_webeku_Beschaeftigtenstand;1;12345678;%;1' and taskid<>'{id}';"))
        Assert.Equal(2, ntcsRequests("GhostCreateDocument").Length)
    End Sub

    ' The mails the SMTP stand-in received, bodies decoded.
    Private Function mails() As String()
        Return Directory.GetFiles(Path.Combine(dir, "mail")).Select(Function(f)
                                                                     Dim t = File.ReadAllText(f), i = t.IndexOf(vbCrLf & vbCrLf)
                                                                     Return If(t.Substring(0, i).Contains("base64"), t.Substring(0, i) & Text.Encoding.UTF8.GetString(Convert.FromBase64String(t.Substring(i).Trim())), t)
                                                                 End Function).ToArray()
    End Function

    ' The rows SVSCockpitStart (PelnoLia) writes for a run over two clients of organisation 4711-01.
    Private Function svsStart(password As String) As String
        Dim id = add2TaskList({"warten", 0, Now, "SVS-Cockpit Initialisierung", "zur Taskliste hinzugefügt"}, "svs_cockpit_init;")
        Sql(dir, "insert into SVSTask values(?,?,?,'TN100200','KANZLEI1','4711-01',2024,1,0,0,0,1,1,0,1,'','','ghost',1,'M01','sb@example.org',1,'M01');", id, "kanzlei1@id-austria.example", password)
        Sql(dir, "insert into SVSTaskKlienten (taskid,status,SVNR,PER_FIRMENNR,PER_PERSONENID,OrganisationsID) values(?,'open','1234140375',1,'K1002',''),(?,'open','5678021160',2,'K2002','');", id, id)
        Return id
    End Function

    <Fact>
    Public Sub SvsCockpit_RunRetryAndMonthlyReport()
        ' fetched in an earlier run: not fetched again
        Sql(dir, "insert into SVSDokumente (dt,SVNR,dokdt,doktyp,dokname,filename,PDFdt,NTCS_Benutzer,archived,taskid) values(?,'1234140375','28.02.2024','Beitragsvorschreibung','1-2024','',?,'ghost',?,'');",
            Now.AddMonths(-3), Now.AddMonths(-3), Now.AddMonths(-3))
        Dim id = svsStart("IdA-2024!")
        GhostLic.IsSVSLicenced = True
        Assert.True(SVSCockpit_init(id))
        Assert.Equal("svs_cockpit_teiltask;", Sql(dir, $"select fx from tasks where taskid='{id}';"))
        servers(2).Stop() ' the accounting server can't take the documents of this run
        Assert.True(SVSCockpit_teiltask(id))
        Assert.Equal("beendet", Sql(dir, $"select state from tasks where taskid='{id}';"))
        Assert.StartsWith("Tagesaktueller Gesamtsaldo für Anna Beispiel € -1.234,56", CStr(Sql(dir, $"select info from SVSTaskKlienten where taskid='{id}' and SVNR='1234140375' and status='closed';")))
        Assert.Equal(2L, Sql(dir, "select count(*) from SVSProtokoll;"))
        Assert.Equal({"1234140375|2-2024|13.05.2024", "1234140375|Jahreskonto 2023|20.03.2024", "5678021160|2-2024|14.05.2024"},
                     dbGHOST.getDS($"select SVNR,dokname,PDFdt from SVSDokumente where taskid='{id}' and archived is null order by SVNR,dokname").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) $"{r(0)}|{r(1)}|{r(2):dd.MM.yyyy}"))
        Assert.Equal({"1234140375|Anna Beispiel|4711", "5678021160|Josef Huber|4711", "9012010190|Norbert Neu|4711"},
                     dbGHOST.getDS($"select SVNR,Name,OrganisationsID from SVSTaskKlienten where taskid='{id}' and status='erfasst' order by SVNR").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) $"{r(0)}|{r(1)}|{r(2)}"))
        Assert.Contains(mails(), Function(m) m.Contains("SVS-Cockpit: nicht zustellbare Dokumente"))
        Dim summary = mails().Single(Function(m) m.Contains("SVS-Cockpit Abfrage abgeschlossen"))
        Assert.Contains("Beitragsvorschreibung 1/2024 für Mandant", summary)
        ' the accounting server is back: the retry task hands the documents over
        servers(2) = New StandIns.NtcsServer(ntcsPort)
        servers(2).Start()
        Dim retry = CStr(Sql(dir, "select taskid from tasks where fx='svs_cockpit_docsproc';"))
        SVSCockpit_processDocuments(retry)
        Assert.Equal(0L, Sql(dir, "select count(*) from SVSDokumente where archived is null;"))
        Dim docs = ntcsRequests("GhostCreateDocument")
        Assert.Equal({"K1002", "K1002", "K2002"}, docs.Select(Function(x) x.<PersonenID>.Value).OrderBy(Function(p) p))
        Assert.All(docs, Sub(x) Assert.Equal("true", x.<IstSVS>.Value))
        Assert.Contains(docs, Function(x) x.<DokumentBetreff>.Value = "SVS-Beitragsvorschreibung 2/2024 fällig am 31.05.2024")
        Assert.Contains(docs, Function(x) x.<DokumentBetreff>.Value = "Jahreskonto 2023 2024") ' its letter carries no date
        SVSCockpit_report(add2TaskList({"warten", 0, Now, "SVS-Cockpit Report", ""}, "svs_cockpit_report"))
        Assert.Contains(mails(), Function(m) m.Contains("2 Mandanten abgefragt und 3 Dokumente"))
    End Sub

    <Fact>
    Public Sub WrongCredentials_EndTheTaskInError()
        Dim ok As Boolean
        Dim id = runWebeku("start_webeku_Beitragskonto;1;12345678;123456789;TN100200;KANZLEI1;falsch;0;01.03.2024;30.04.2024;;", ok)
        Assert.False(ok)
        Assert.Equal({"FEHLER!", "Der WeBeKu Task konnte nicht erfolgreich ausgeführt werden."}, {Sql(dir, $"select state from tasks where taskid='{id}';"), Sql(dir, $"select ausgabe from tasks where taskid='{id}';")})
        id = svsStart("falsch")
        GhostLic.IsSVSLicenced = True
        Assert.False(SVSCockpit_init(id))
        Assert.Equal(4L, Sql(dir, $"select taskstate from tasks where taskid='{id}';"))
        Assert.Contains("ID Austria Benutzername, Passwort oder USP-Benutzer ungültig", CStr(Sql(dir, $"select errordescription from tasks where taskid='{id}';")))
        Assert.Empty(ntcsRequests("GhostCreateDocument"))
    End Sub
End Class
