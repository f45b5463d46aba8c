Imports System.IO
Imports Xunit

' Tax-office jobs run from their handlers (the licence gate stays) against the stand-ins: accounting server, SMTP, the
' tax office's web services (port 11336, as this project's App.config names them) and the portal through the proxy.
Public Class FinOnDataboxTests
    Inherits Portal
    ' One web-service stand-in for the class: its fixed port can't be bound again at once (TIME_WAIT); its data is the
    ' portal's, renewed per test by the base.
    Private Shared ReadOnly ws As New StandIns.FinOnWebService(11336)

    Shared Sub New()
        ' Runs once before the first instance of the class, so every test finds the service
        ' listening.
        ws.Start()
    End Sub

    Public Sub New()
        ' Deadlines and tasks are on, databox deadline type 1 is used and the web-service path is
        ' enabled; PortalOnly switches that path off.
        MyBase.New("sys_Anlage_Frist|ja", "sys_Anlage_Aufgabe|ja", "zu_databox_fristart|1", "finon_Webservice|ja")
        dbGHOST.saveSetting("zu_Dokumente_Basispfad", dir) ' documents of the jobs into the test folder
        Assert.True(dbGHOST.getMainSettings())
        UseAppConfig() ' the web-service clients read their endpoints from App.config
    End Sub

    Private Function NtcsFiles(op As String) As String()
        ' The tests search the file texts with Contains, so file order does not matter.
        Return Stored("ntcs", op & "_*.xml").Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    Private Function Mails() As String()
        Return Stored("mail", "*").Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    Private Function TaskField(id As String, col As String) As String
        ' CStr turns the task column's value into text; a numeric error code 6 becomes "6".
        Return CStr(TaskValue(id, col))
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
        ' The result lists "firm:count" per firm, comma-separated: here firm 1 with 2 notices.
        Assert.StartsWith("Ergebnis für 1:2", TaskField(id, "ausgabe"))
        start_FinOn_Databox(NewTask("start_finon_databox"))
        ' A second run adds no deadline, so each notice is handed on only once.
        Assert.Equal(2, NtcsFiles("GhostCreateFrist").Length)
    End Sub

    <Fact>
    Public Sub DataboxOverWebService_WrongPinEndsInTheServicesError()
        ' The login row for firm 1 goes in with every credential passed through encrypt.
        Sql(dir, "insert into finonlogins (FirmenNr,Teilnehmer,Benutzer,Pin,BenutzerWS,PinWS) values(1,'TN100200',?,?,?,?);", encrypt("KANZLEI1"), encrypt("Pin-0815"), encrypt("WSKANZ1"), encrypt("WsPin-0000"))
        Dim id = NewTask("start_finon_databox")
        start_FinOn_Databox(id)
        ' "Err" stands where the count would be, and no deadline is filed.
        Assert.StartsWith("Ergebnis für 1:Err", TaskField(id, "ausgabe"))
        Assert.Equal("6", TaskField(id, "errorcode"))
        Assert.Empty(NtcsFiles("GhostCreateFrist"))
    End Sub

    <Fact>
    Public Sub DataboxOverWebService_RefusesAPeriodLongerThanAWeek()
        Dim id = NewTask("start_finon_databox")
        ' The period runs from twelve days back to yesterday (eleven days, in ddMMyyyy form),
        ' which is more than a week.
        start_FinOn_Databox(id, Format(Today.AddDays(-12), "ddMMyyyy"), Format(Today.AddDays(-1), "ddMMyyyy"))
        Assert.StartsWith("Ergebnis für 1:Err", TaskField(id, "ausgabe"))
        ' This passes when the databox folder is missing or empty.
        Assert.False(Directory.Exists(Path.Combine(dir, "databox")) AndAlso Directory.GetFiles(Path.Combine(dir, "databox")).Any())
    End Sub

    <Fact>
    Public Sub DataboxBinfo_StoresNoticeInfoAndQueuesTaxFileRequests()
        ' With this setting on, the databox info job also queues tax-file requests.
        dbGHOST.saveSetting("finon_BINFO_DataboxPA", "ja")
        Assert.True(dbGHOST.getMainSettings())
        Dim id = NewTask("start_finon_databox_binfo")
        start_FinOn_databox_binfo(id)
        Assert.Equal(2L, Sql(dir, "select count(*) from binfos;"))
        ' The LIKE with % matches the queued request by tax number, firm, year and type, whatever
        ' follows.
        Assert.Equal(1L, Sql(dir, "select count(*) from tasks where fx like 'start_finon_dbxpastakt;123456789;1;2023;FSU;%';"))
        Assert.Equal(1L, Sql(dir, "select count(*) from tasks where fx like 'start_finon_dbxpastakt;091234567;1;2023;E;%';"))
        Assert.StartsWith("Ergebnis für 1:2", TaskField(id, "ausgabe"))
    End Sub

    <Fact>
    Public Sub ProtocolAnalysis_QueuesTaxFileRequestAndReportsErrors()
        ' Fallback mail is always sent; tasks use category 5, document category PROT and area 0.
        ' All are read in by the getMainSettings below.
        dbGHOST.saveSetting("zu_protokolle_rueckfall_email", "fehler@kanzlei.example")
        dbGHOST.saveSetting("zu_protokolle_rueckfall_immer", "ja")
        dbGHOST.saveSetting("zu_protokolle_aufgabe_katnr", "5")
        dbGHOST.saveSetting("zu_protokolle_aufgabe_dokkat", "PROT")
        dbGHOST.saveSetting("zu_protokolle_zu_mitarb_bereich", "0")
        Assert.True(dbGHOST.getMainSettings())
        Dim id = NewTask("start_protokolle")
        start_Protokollanalyse(id, "")
        ' The protocol queues a tax-file request for type U1, year 2024.
        Assert.Equal(1L, Sql(dir, "select count(*) from tasks where fx like 'start_finon_dbxpastakt;123456789;1;2024;U1;%';"))
        Assert.True(File.Exists(Path.Combine(dir, "temp", "protokolle", "p331122334.pdf")))
        Assert.Contains(NtcsFiles("GhostCreateAufgabe2"), Function(f) f.Contains("K2001") AndAlso f.Contains("p331122334.pdf"))
        Assert.Contains(Mails(), Function(m) m.Contains("To: fehler@kanzlei.example") AndAlso m.Contains("FinanzOnline"))
        Assert.Equal("Protokolle erfolgreich analysiert.", TaskField(id, "ausgabe"))
        ' After logging in, the accounting server's DBX list is expected to be empty.
        Assert.True(ntcs_login())
        Assert.Empty(ntcs_GhostDBXListEntries())
    End Sub

    Private Sub PortalOnly()
        ' Turns the web service off so the jobs take the portal path. The reload makes the switch
        ' apply before the handler runs.
        dbGHOST.saveSetting("finon_Webservice", "nein")
        Assert.True(dbGHOST.getMainSettings())
    End Sub

    <Fact>
    Public Sub DataboxOverPortal_SavesNoticesAndEndsOnAnEmptyDatabox()
        PortalOnly()
        Dim id = NewTask("start_finon_databox")
        start_FinOn_Databox(id)
        Assert.Equal(2, Directory.GetFiles(Path.Combine(dir, "databox"), "DB100*_Bescheid_*.pdf").Length)
        Assert.Contains(NtcsFiles("GhostCreateFrist"), Function(f) f.Contains("K1001") AndAlso f.Contains("Bescheid U 2023"))
        Assert.Contains(NtcsFiles("GhostCreateFrist"), Function(f) f.Contains("K1002") AndAlso f.Contains("Bescheid E1 2023"))
        Assert.Equal("Ergebnis für 1:2,2:0", TaskField(id, "ausgabe")) ' firm 2: the databox answers "keine Inhalte"
    End Sub

    <Fact>
    Public Sub DataboxPa_FetchesTheRequestedNotices()
        PortalOnly()
        Dim id = NewTask("start_finon_databox_pa")
        Start_FinOn_databox_pa(id)
        ' Requested notices are saved with an SA prefix, not the DB100 prefix of the plain
        ' databox.
        Assert.Equal(2, Directory.GetFiles(Path.Combine(dir, "databox"), "SA*_Bescheid_*.pdf").Length)
        Assert.Contains(NtcsFiles("GhostCreateFrist"), Function(f) f.Contains("K1001") AndAlso f.Contains("K1 2022"))
        Assert.Contains(NtcsFiles("GhostCreateFrist"), Function(f) f.Contains("K1002") AndAlso f.Contains("E1 2022"))
        Assert.Equal("Ergebnis für 1:2,2:0", TaskField(id, "ausgabe"))
    End Sub

    <Fact>
    Public Sub TaxFileRequest_RequestsTheNoticeOnceAndRetriesOneBeingMade()
        PortalOnly()
        dbGHOST.saveSetting("finon_BINFO_DataboxPA", "ja")
        Assert.True(dbGHOST.getMainSettings())
        ' The notice date, four days back in yyyy-MM-dd form, is the last field of fx and the last
        ' argument.
        Dim bdat = Format(Today.AddDays(-4), "yyyy-MM-dd")
        Dim id = NewTask("start_finon_dbxpastakt;123456789;1;2023;FSU;;;;Umsatzsteuer;" & bdat)
        ' Both calls reuse one task id and both return True.
        Assert.True(start_FinOn_dbxpastakt(id, Now, "123456789", "1", "2023", "FSU", "", 0, "", "Umsatzsteuer", bdat))  ' requested
        Assert.True(start_FinOn_dbxpastakt(id, Now, "123456789", "1", "2023", "FSU", "", 0, "", "Umsatzsteuer", bdat))  ' already there
        ' For a notice still being made, a retry task of type E1 must exist whose start lies more
        ' than 23 hours ahead, so it is put off by about a day.
        Assert.True(start_FinOn_dbxpastakt(id, Now, "091234567", "1", "2023", "E", "", 0, "", "Einkommensteuer", Format(Today.AddDays(-3), "yyyy-MM-dd")))
        Assert.Equal(1L, Sql(dir, "select count(*) from tasks where fx like 'start_finon_dbxpastakt;091234567;1;2023;E1;%' and start>?;", Now.AddHours(23)))
        ' Only the requested U 2023 notice is then fetched; its file name carries the tax number
        ' split as 12_3456789.
        Start_FinOn_databox_pa(NewTask("start_finon_databox_pa"))
        Assert.Single(Directory.GetFiles(Path.Combine(dir, "databox"), "SA1202-KANZLEI1_Bescheid_U_12_3456789_2023_*.pdf"))
    End Sub

    <Fact>
    Public Sub RequestsForCompletion_AreFetchedFromTheTaxFile()
        PortalOnly()
        Dim id = NewTask("start_finon_ergaenzungsersuchen")
        start_FinOn_Ergaenzungsersuchen(id, "")
        ' The request's PDF, dated two days back in dd-MM-yyyy form, goes under the app path's
        ' temp\ergaenzungsersuchen folder, not the test folder.
        Assert.Single(Directory.GetFiles(Path.Combine(getAppPath(), "temp", "ergaenzungsersuchen"), "ERG_091234567_" & Format(Today.AddDays(-2), "dd-MM-yyyy") & "_*.pdf"))
        Assert.Equal("091234567", Sql(dir, "select fastnr from ergaenzungsersuchen where jahr=2023 and firma=1;"))
        Assert.Contains(NtcsFiles("GhostCreateFrist"), Function(f) f.Contains("K1002") AndAlso f.Contains("Ergänzungsersuchen Einkommensteuer 2023"))
    End Sub

    <Fact>
    Public Sub WageSlips_AreStoredAndFiledForAYearAfterAndBefore2016()
        PortalOnly()
        Vm("091234567", 1)
        ' With "dok" the slips are expected as GhostCreateDocument files, which the last assert
        ' counts.
        dbGHOST.saveSetting("zu_lohnzettel_aufgabe_kontrolle", "dok")
        Assert.True(dbGHOST.getMainSettings())
        ' One year after 2016 and one before. The amounts are stored as German-formatted text, and
        ' legend and status are the same for both years.
        For Each jahr In {"2023", "2015"}
            Dim id = NewTask("start_finon_LohnzettelAbfrage;091234567;" & jahr)
            Assert.True(start_finon_LohnzettelAbfrage(id, "091234567", jahr, ""))
            Assert.Equal(If(jahr = "2023", "48.000,00", "30.500,00"), Sql(dir, "select Betrag from lohnzettel where taskid=? and KZ='210';", id))
            Assert.Equal("Bruttobezüge", Sql(dir, "select Legende from lohnzettel where taskid=? and KZ='210';", id))
            Assert.Equal("Angestellte", Sql(dir, "select vStr from lohnzettel where taskid=? and Fld='ARBNEHMER_SOZ_STELLUNG';", id))
        Next
        ' "Lohnzettel 20" matches the 2023 and 2015 documents alike, so the count of 2 means one
        ' per year.
        Assert.Equal(2, NtcsFiles("GhostCreateDocument").Count(Function(f) f.Contains("K1002") AndAlso f.Contains("Lohnzettel 20")))
    End Sub
End Class
