Imports System.IO
Imports System.Linq
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Xunit
Imports ZenvaTor
Imports Client = WelteVo.PelnoLia

' An install folder in temp (database from the shipped schema, web root Soap/) served as the service serves it:
' the web host Cassini.Server on a loopback port and the service's UDP listener, which runs the web service's writes.
Public Class ServiceHost
    Implements IDisposable
    ''' <summary>
    ''' ServiceHost is an xUnit class fixture: one instance, one folder and one database serve every
    ''' test of PelnoLiaTests. Rows one test inserts stay visible to the others, so each test picks
    ''' its own task ids (901, 921, 941 and so on).
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "pelnolia_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Url As String
    Private ReadOnly web As Cassini.Server

    Public Sub New()
        Dim bin = AppDomain.CurrentDomain.BaseDirectory, root = Path.Combine(Dir, "Soap")
        Directory.CreateDirectory(Path.Combine(root, "bin"))
        For Each f In Directory.GetFiles(bin)
            Dim n = Path.GetFileName(f)
            If n.EndsWith(".asmx") OrElse n = "web.config" Then File.Copy(f, Path.Combine(root, n))
            ' Copies the .asmx pages and web.config to the web root and the service's assemblies
            ' to Soap/bin, leaving out the files of the test framework and of the test assembly.
            If (n.EndsWith(".dll") OrElse n = "ZenvaTor.exe") AndAlso Not {"xunit", "testhost", "Microsoft.TestPlatform", "Microsoft.VisualStudio", "PelnoLia.Tests"}.Any(Function(s) n.StartsWith(s)) Then File.Copy(f, Path.Combine(root, "bin", n))
        Next
        ' Two free ports are taken, one for the HTTP host and one for the UDP listener. The UDP
        ' port is also written to sys_message_port with mode udp, so the web service sends its
        ' writes there.
        Dim port = FreePort(), udpPort = FreePort()
        MakeDb(Dir, $"insert into settings (ekey,entry,crypt) values('sys_message_port','{udpPort}',0),('sys_soapservice_mode','udp',0);")
        ' These values are not declared in this class and are set in this test process before
        ' startUDPListener runs. dbGHOST points at bmdghost.gdb in the install folder.
        system_crypt_key = New GHCrypt99().decrypt99("7CA0E5E2B2D352D0B26069797B3809084A", "PelnoLia", True)
        dbGHOST = New sqlApp With {.connectionString = "Data Source=" & Path.Combine(Dir, "bmdghost.gdb")}
        sys_message_port = udpPort
        startUDPListener()
        web = New Cassini.Server(port, "/", root)
        web.Start()
        Url = $"http://127.0.0.1:{port}/PelnoLiaService.asmx"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The listener and the web host are stopped first, so nothing still uses the files in Dir
        ' when the folder is deleted.
        stopGhost()
        web.Stop()
        Directory.Delete(Dir, True)
    End Sub
End Class

' The service's operations the WelteVo client has no method for, declared as that client declares its own.
<WebServiceBinding(Name:="PelnoLiaSvcSoap", Namespace:="http://service.example/bmdghost")>
Public Class ServerOnlyOps
    Inherits SoapHttpClientProtocol
    ''' <summary>
    ''' Each SOAPAction and namespace has to match the service's so the request reaches its method.
    ''' Invoke returns the results as an object array whose first item is the return value, and Url
    ''' must be set before any call.
    ''' </summary>
    <SoapDocumentMethod("http://service.example/bmdghost/SVSCockpitStart", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost")>
    Public Function SVSCockpitStart(settings As SVSSettings) As Long
        Return Invoke("SVSCockpitStart", {settings})(0)
    End Function
    <SoapDocumentMethod("http://service.example/bmdghost/getSVSTaskState", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost")>
    Public Function getSVSTaskState(TaskID As Long) As SVSTaskState
        Return Invoke("getSVSTaskState", {TaskID})(0)
    End Function
    <SoapDocumentMethod("http://service.example/bmdghost/WeBeKu_Beitragskonto2", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost")>
    Public Function WeBeKu_Beitragskonto2(Firma As Long, BeitragskontoNr As String, FAStNr As String, FinOnlineTeilnehmer As String, FinOnlineBenutzer As String, FinOnlinePin As String, Zeitraum As Integer, BuDatVon As String, BuDatBis As String, BeiZRVon As String, BeiZRBis As String) As Long
        Return Invoke("WeBeKu_Beitragskonto2", {Firma, BeitragskontoNr, FAStNr, FinOnlineTeilnehmer, FinOnlineBenutzer, FinOnlinePin, Zeitraum, BuDatVon, BuDatBis, BeiZRVon, BeiZRBis})(0)
    End Function
    <SoapDocumentMethod("http://service.example/bmdghost/getVollmachtStatus4", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost")>
    Public Function getVollmachtStatus4(TaskID As Long) As FinOn.VollmachtResponse4
        Return Invoke("getVollmachtStatus4", {TaskID})(0)
    End Function
    <SoapDocumentMethod("http://service.example/bmdghost/VollmachtAendern4", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost")>
    Public Function VollmachtAendern4(vmreq As FinOn.VollmachtRequest4) As Long
        Return Invoke("VollmachtAendern4", {vmreq})(0)
    End Function
End Class

Public Class PelnoLiaTests
    Implements IClassFixture(Of ServiceHost)
    Private ReadOnly h As ServiceHost, svc As Client.PelnoLiaSvc, ops As ServerOnlyOps

    Public Sub New(h As ServiceHost)
        Me.h = h
        svc = New Client.PelnoLiaSvc With {.Url = h.Url}
        ops = New ServerOnlyOps With {.Url = h.Url}
    End Sub

    ''' <summary>
    ''' Returns fx only for a task row that is still waiting (state 'warten', taskstate 1) and came
    ''' from soap, so each fx assertion also checks those columns.
    ''' </summary>
    Private Function fx(id As Long) As Object
        Return Sql(h.Dir, $"select fx from tasks where taskid='{id}' and state='warten' and taskstate=1 and quelle='soap';")
    End Function

    <Fact>
    Public Sub Info_GivesVersionInstallFolderAndDecryptedSettings()
        ' t_plain is stored with surrounding spaces, and t_crypt is stored encrypted with crypt =
        ' 1. getGhostSetting gives the first trimmed and the second decrypted.
        Sql(h.Dir, $"insert into settings (ekey,entry,crypt) values('t_plain',' abc ',0),('t_crypt','{minCrypt("geheim", True)}',1);")
        Assert.Equal(GetType(PelnoLia.SOAP).Assembly.GetName().Version.ToString(), svc.getVersion())
        ' getInfo gives the install folder followed by a semicolon.
        Assert.Equal(h.Dir & ";", svc.getInfo())
        Assert.Equal("abc", svc.getGhostSetting("t_plain"))
        Assert.Equal("geheim", svc.getGhostSetting("t_crypt"))
    End Sub

    <Fact>
    Public Sub TaskMethods_InsertTheirTaskOverUdp()
        Dim vm As New Client.VollmachtRequest3 With {.FASteuerNummer = "123456789", .PerFirmenNr = 7, .Geldvollmacht = True, .PersonenID = "P1", .Quote_Ab = 2020, .Quote_Bis = 2021,
            .Steuern = True, .ZustellAdresse = "Wien", .ZustellAdrID = 3, .ZustMitarbeiterFirmenNr = 9, .ZustMitarbeiterID_Bescheidzustellung = "M1", .ZustellAdrIDFinOn = 44}
        ' Worked example of the fx layout: the tax number, then 7 twice, then Geldvollmacht True,
        ' the quotas 2020;2021, Steuern True, the address Wien;3, then 9 and M1. For
        ' VollmachtRequest4 below, the second field carries Firma 8 instead. VollmachtAendern2
        ' appends False, and VollmachtAendern3 appends False and ZustellAdrIDFinOn 44.
        Dim vmfx = "start_finon_vollmacht;123456789;7;True;False;7;P1;2020;2021;False;True;False;Wien;3;False;9;M1"
        ' Uebertragungsantrag formats 12.5 as 12,50 and trims the tax number. Zahlungsplan turns
        ' the semicolons between addresses into commas, since fx separates its own fields with
        ' semicolons, and it drops the apostrophe. FinOnAbfrage fills in the last twelve months up
        ' to today.
        Dim tasks As New Dictionary(Of Long, String) From {
            {svc.WeBeKu_Beschaeftigtenstand(5, "BK1", "123456789", "20240131", "T", "B", "P"), "start_webeku_Beschaeftigtenstand;5;BK1;123456789;20240131;T;B;P"},
            {svc.WeBeKu_Beitragskonto(5, "BK1", "123456789", "T", "B", "P"), "start_webeku_Beitragskonto;5;BK1;123456789;T;B;P"},
            {svc.LohnzettelAbfrage("123456789", 2023), "start_finon_LohnzettelAbfrage;123456789;2023"},
            {svc.Jahreszusammenstellung("123456789", 2023), "start_finon_jahreszusammenstellung;123456789;2023"},
            {svc.Uebertragungsantrag(12.5, "123456789 "), "start_finon_Uebertragungsantrag;12,50;123456789"},
            {svc.Zahlungsplan("123456789", 5, "a@b.at;c'@d.at"), "start_finon_zahlungsplan;123456789;5;a@b.at,c@d.at"},
            {svc.manuellesAutoverbuchen("123456789", 5), "start_finon_manavb;123456789;5"},
            {svc.VollmachtStatus("123456789", 5), "start_finon_vollmachtsstatus;123456789;5"},
            {svc.VollmachtAendern(vm), vmfx},
            {svc.VollmachtAendern2(vm), vmfx & ";False"},
            {svc.VollmachtAendern3(vm), vmfx & ";False;44"},
            {svc.FinOnAbfrage("123456789"), $"start_finon_abfrage;{Now.AddMonths(-12):ddMMyyyy};{Now:ddMMyyyy};123456789"},
            {svc.VMSpiegelAktualisieren(), "start_finon_vertretungsliste"},
            {svc.readSettings(), "start_readsettings"}}
        ' The From initializer adds each pair with Add, which throws on a repeated key. So a task
        ' id handed out twice fails the test before any fx is compared.
        For Each t In tasks
            Assert.Equal(t.Value, fx(t.Key))
        Next
    End Sub

    <Fact>
    Public Sub ServerOnlyTaskMethods_InsertTheLongerFx()
        ' The longer variant appends Zeitraum and the four period strings exactly as passed.
        Assert.Equal("start_webeku_Beitragskonto;5;BK1;123456789;T;B;P;1;01.01.2024;31.01.2024;01.2024;02.2024",
                     fx(ops.WeBeKu_Beitragskonto2(5, "BK1", "123456789", "T", "B", "P", 1, "01.01.2024", "31.01.2024", "01.2024", "02.2024")))
        Dim vm As New FinOn.VollmachtRequest4 With {.FASteuerNummer = "123456789", .Firma = 8, .PerFirmenNr = 7, .PersonenID = "P1", .ZustMitarbeiterID_Bescheidzustellung = "M1",
            .ZustellAdresse = "Wien", .Quote_zuruecknehmen = True, .ZustellAdrIDFinOn = 44, .ZustellAdrIDFinOnWiereg = 55}
        ' Fields the request leaves unset come out as 0 or False: the quotas, the address id, the
        ' staff firm number, Geldvollmacht and Steuern. Firma 8 takes the second place, and
        ' Quote_zuruecknehmen True, 44 and 55 are appended.
        Assert.Equal("start_finon_vollmacht;123456789;8;False;False;7;P1;0;0;False;False;False;Wien;0;False;0;M1;True;44;55", fx(ops.VollmachtAendern4(vm)))
    End Sub

    <Fact>
    Public Sub SVSCockpitStart_WritesTheRunItsInitTaskReads()
        Dim s As New SVSSettings With {.IDAutBenutzernameCrypt = "u", .IDAutPasswortCrypt = "p", .USPTeilnehmer = "T1", .USPBenutzer = "B1", .OrganisationsID = "O1", .Jahr = 2024,
            .AnzVorjahre = 1, .Quartal = 2, .JahreskontenPDF = True, .AnmeldeSVNRListe = "", .KlientenAusschlussListe = "x'y", .NTCS_Benutzer = "N1", .FirmennummerMA = 5,
            .PersonenIDMA = "P5", .BenutzerEMail = "a@b.at", .ZUS_MIT_FIRMENNR = 6, .ZUS_MITARBEITERID = "Z6",
            .KlientenListe = {New SVSKlient With {.SVNR = "1234010180", .PER_FIRMENNR = 7, .PER_PERSONENID = "P7", .OrganisationsID = "O1"},
                              New SVSKlient With {.SVNR = "5678010190", .PER_FIRMENNR = 8, .PER_PERSONENID = "P8", .OrganisationsID = "O1"}}}
        Dim id = ops.SVSCockpitStart(s)
        ' SVSCockpitStart queues only the fixed fx svs_cockpit_init;. The settings and the clients
        ' are stored apart and read back with loadSettings and loadKlienten under the same task
        ' id.
        Assert.Equal("svs_cockpit_init;", Sql(h.Dir, $"select fx from tasks where taskid='{id}' and state='warten';"))
        Dim t As New SVSSettings, k As New List(Of SVSKlient)
        Assert.True(loadSettings(id, t))
        ' The apostrophe in x'y and the empty AnmeldeSVNRListe come back unchanged.
        Assert.Equal({"T1", "B1", "O1", "", "x'y", "N1", "P5", "a@b.at", "Z6"}, {t.USPTeilnehmer, t.USPBenutzer, t.OrganisationsID, t.AnmeldeSVNRListe, t.KlientenAusschlussListe, t.NTCS_Benutzer, t.PersonenIDMA, t.BenutzerEMail, t.ZUS_MITARBEITERID})
        Assert.Equal({2024L, 1, 2, 5, 6}, {t.Jahr, t.AnzVorjahre, t.Quartal, t.FirmennummerMA, t.ZUS_MIT_FIRMENNR})
        ' AntraegePDF was never set and reads back False.
        Assert.Equal({True, False}, {t.JahreskontenPDF, t.AntraegePDF})
        Assert.True(loadKlienten(id, k))
        Assert.Equal({"1234010180;7;P7", "5678010190;8;P8"}, k.Select(Function(x) $"{x.SVNR};{x.PER_FIRMENNR};{x.PER_PERSONENID}"))
        ' State 'warten' maps to TaskNew. After the row is switched to 'idle', getSVSTaskState
        ' gives TaskIdle and passes progresstext through as ProgressText.
        Assert.Equal(TaskStates2.TaskNew, ops.getSVSTaskState(id).State)
        Sql(h.Dir, $"update tasks set state='idle',progresstext='INITOK' where taskid='{id}';")
        Dim st = ops.getSVSTaskState(id)
        Assert.Equal(TaskStates2.TaskIdle, st.State)
        Assert.Equal("INITOK", st.ProgressText)
    End Sub

    <Fact>
    Public Sub TaskState_FollowsTheTaskRow()
        Assert.Equal(Client.TaskStates.TaskNone, svc.IsBusyTaskState().State.State)
        ' Task 901 is running (läuft, taskstate 2, progress 40). Task 902 has finished with
        ' taskstate 4, errorcode 4 and the description kaputt.
        Sql(h.Dir, "insert into tasks (taskid,fx,state,taskstate,progress,errorcode,errordescription) values('901','start_finon_abfrage;x','läuft',2,40,0,''),('902','start_readsettings','beendet',4,100,4,'kaputt');")
        Dim s2 = svc.getTaskState2(902)
        ' taskstate 4 maps to TaskError, and errorcode 4 maps to ErrorFinOn.
        Assert.Equal({Client.TaskStates.TaskError, Client.TaskErrors.ErrorFinOn, "kaputt"}, New Object() {s2.State, s2.ErrorCode, s2.ErrorDescription})
        Assert.Equal(40, svc.getTaskState(901).Progress)
        Dim b = svc.IsBusyTaskState()
        Assert.Equal({"finon_abfrage", Client.TaskStates.TaskRunning}, New Object() {b.TaskType, b.State.State})
        ' quitTask refuses the finished 902 and accepts the running 901, whose row is then
        ' deleted. Asking for the state of that deleted id afterwards gives TaskError.
        Assert.False(svc.quitTask(902))
        Assert.True(svc.quitTask(901))
        Assert.Null(Sql(h.Dir, "select taskid from tasks where taskid='901';"))
        Assert.Equal(Client.TaskStates.TaskError, svc.getTaskState(901).State)
    End Sub

    <Fact>
    Public Sub EnableTaskprocessing_SwitchesTheServiceOverUdp()
        ' The switch travels over UDP to the listener in this test process, so its effect can be
        ' read straight from timerActive; the call returns True in both directions.
        Assert.True(svc.enableTaskprocessing(False))
        Assert.False(timerActive)
        Assert.True(svc.enableTaskprocessing(True))
        Assert.True(timerActive)
    End Sub

    <Fact>
    Public Sub VMSpiegelAndSaldo_ReadTheMirror()
        ' FA 1 is stored with the formatted tax number 12 345/6789 for firm 5, with saldo -10.5;
        ' FA 2 belongs to firm 6.
        Sql(h.Dir, "insert into vollmachtsspiegel (dst,fastnr,vname,p90,firma,saldo,saldoper,letzteabfrage,faellig,nfaellig,aussetzung) values" &
              "('FA 1','12 345/6789','Muster','J',5,-10.5,'2024-01-31 00:00:00','2024-02-01 00:00:00',1,2,3),('FA 2','11 111/1111','Anders','N',6,0,null,null,0,0,0);")
        Assert.Equal({"Muster"}, svc.getVMSpiegel(5).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("vname")))
        ' Firm 0 returns every mirror row. The count is only a lower bound because other tests of
        ' the shared fixture add mirror rows too.
        Assert.True(svc.getVMSpiegel(0).Tables(0).Rows.Count >= 2)
        ' The plain digits 123456789 find the row stored as 12 345/6789. A number with no mirror
        ' row gives Nothing rather than an empty DataSet.
        Assert.Equal(-10.5, svc.getSaldo("123456789").Tables(0).Rows(0)("saldo"))
        Assert.Equal(1.0, svc.getSaldo2("123456789").Tables(0).Rows(0)("faellig"))
        Assert.Equal("FA 1", svc.getSaldo3("123456789").Tables(0).Rows(0)("dst"))
        Assert.Null(svc.getSaldo("111111111"))
    End Sub

    <Fact>
    Public Sub TaskResults_AreReadAndDroppedOrKept()
        ' Task 951 has a USt row and a GHOSTZRFIX row. The four lohnzettel rows of 931 (ZEITRAUM,
        ' ART, one data row, END) make up one Lohnzettel.
        Sql(h.Dir, "insert into abgabenkonto (taskid,belegdat,betrag,info,fastnr) values('951','2024-01-15 00:00:00',100,'USt','1'),('951','2024-01-15 00:00:00',0,'GHOSTZRFIX','1');" &
              "insert into jahreszusammenstellung (taskid,abgart,betrag,info) values('941','ESt',50,'x');" &
              "insert into lohnzettel (taskid,Fld,vStr,Legende,KZ,Betrag) values('931','ZEITRAUM','2023',null,null,null),('931','ART','L16',null,null,null),('931','','','Brutto','210','1.000,00'),('931','END','',null,null,null);")
        ' The GHOSTZRFIX row is left out of the result.
        Assert.Equal({"USt"}, svc.getAbgabenkonto(951).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("info")))
        Assert.Equal("ESt", svc.getJahreszusammenstellung(941).Tables(0).Rows(0)("abgart"))
        Dim lz = svc.getLohnzettel(931)
        Assert.Equal({"2023", "L16", "210"}, {lz(0).ZEITRAUM, lz(0).ART, lz(0).Data(0).KZ})
        ' Reading keeps the abgabenkonto rows but deletes those of jahreszusammenstellung and
        ' lohnzettel.
        Assert.Equal(2L, Sql(h.Dir, "select count(*) from abgabenkonto where taskid='951';"))
        Assert.Equal(0L, Sql(h.Dir, "select count(*) from jahreszusammenstellung where taskid='941';"))
        Assert.Equal(0L, Sql(h.Dir, "select count(*) from lohnzettel where taskid='931';"))
    End Sub

    <Fact>
    Public Sub FinOnAbfrage_ReusesTheAccountFetchedToday()
        ' The mirror row says the account was fetched today at 08:00. An abgabenkonto row from
        ' three days ago sits under task 'old' with the digits-only tax number.
        Sql(h.Dir, $"insert into vollmachtsspiegel (fastnr,p90,letzteabfrage) values('98 765/4321','J','{Now:yyyy-MM-dd} 08:00:00');" &
              $"insert into abgabenkonto (taskid,belegdat,betrag,info,fastnr) values('old','{Now.AddDays(-3):yyyy-MM-dd} 00:00:00',12,'USt','987654321');")
        Dim id = svc.FinOnAbfrage("987654321")
        ' No fetch is queued: the new task is already beendet with taskstate 3, and its account
        ' result is the 12 from the earlier row.
        Assert.Equal(3L, Sql(h.Dir, $"select taskstate from tasks where taskid='{id}' and state='beendet';"))
        Assert.Equal(12.0, svc.getAbgabenkonto(id).Tables(0).Rows(0)("betrag"))
    End Sub

    <Fact>
    Public Sub Vollmachtstatus_IsReadOnceInEachVersion()
        For Each id In {921, 922, 923, 924}
            ' The same row is stored under four task ids, one for each version of
            ' getVollmachtStatus.
            Sql(h.Dir, "insert into vollmachtstatus (taskid,fastnr,name,p90,steuer,geld,zustell,qab,qbis,zustelladrid,zustelladridfinon,zustelladr,msg,zustelladridfinonWiereg,zustelladrWiereg,zustellWiereg) values" &
                  $"('{id}','12 345/6789','Muster',1,0,1,0,'2020','2021',3,44,'Wien 1','Zeile1<br>Zeile´2',55,'Wiereg 1','1');")
        Next
        Dim r1 = svc.getVollmachtStatus(921), r2 = svc.getVollmachtStatus2(922), r3 = svc.getVollmachtStatus3(923), r4 = ops.getVollmachtStatus4(924)
        ' geld 1 becomes True and steuer 0 becomes False; the text qab '2020' becomes the number
        ' 2020.
        Assert.Equal(New Object() {True, "Muster", True, False, 2020, 3}, {r1.success, r1.Name, r1.Geldvollmacht, r1.Steuern, r1.Quote_Ab, r1.ZustellAdrID})
        ' The <br> becomes a line feed, and the acute accent becomes an apostrophe.
        Assert.Equal("Zeile1" & vbLf & "Zeile'2", r2.FinOnNachricht)
        Assert.Equal(44L, r3.ZustellAdrIDFinOn)
        Assert.Equal(New Object() {"Muster", 44L, 55L, "Wiereg 1", "1"}, {r4.Name, r4.ZustellAdrIDFinOn, r4.ZustellAdrIDFinOnWiereg, r4.ZustellAdresseWiereg, r4.ZustellWiereg})
        ' Each read deletes its row, so asking for 921 a second time gives success False.
        Assert.Equal(0L, Sql(h.Dir, "select count(*) from vollmachtstatus;"))
        Assert.False(svc.getVollmachtStatus(921).success)
    End Sub

    <Fact>
    Public Sub Beitragskonto_ByTaskOrBookingDates()
        ' BK1 belongs to task 961 and was booked in March. BK2 has task 0 and was booked on 1
        ' April.
        Sql(h.Dir, "insert into gkkbeitragskonto (TaskID,md5,Beitragskontonummer,Buchungsdatum,Soll) values('961','a','BK1','2024-03-05 00:00:00',7),('0','b','BK2','2024-04-01 00:00:00',8);")
        Assert.Equal("BK1", svc.getWeBeKuBeitragskonto(961).Tables(0).Rows(0)("Beitragskontonummer"))
        ' Dates are passed as yyyyMMdd, and only BK2 falls between 1 and 30 April.
        Assert.Equal({"BK2"}, svc.getWeBeKuBeitragskontoVonBis("20240401", "20240430").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("Beitragskontonummer")))
        ' A date in any other format fails on the server and reaches the client as a
        ' SoapException.
        Assert.Throws(Of SoapException)(Function() svc.getWeBeKuBeitragskontoVonBis("2024-04-01", "20240430"))
    End Sub
End Class
