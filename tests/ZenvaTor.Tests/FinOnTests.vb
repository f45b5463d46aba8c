Imports Xunit

' The tax-office portal jobs from their handlers against the portal stand-in (data/finon.xml) and the accounting server.
Public Class FinOnTests
    Inherits Portal

    Private ReadOnly today As String = Format(Now, "ddMMyyyy")

    Public Sub New()
        MyBase.New("zu_zahlungsplan_aufgabe_kategorienr|3", "zu_zahlungsplan_aufgabe_dokkat|ZP", "zu_FAStNr_FirmenNr|1:071234560", "zu_databox_BEN_Kategorienr|4")
    End Sub

    <Fact>
    Public Sub Abfrage_StoresBookingsAndTodaysBalance()
        Vm("123456789", 1)
        Dim id = NewTask("start_finon_abfrage;01012026;" & today & ";123456789")
        Assert.True(start_FinOn_abfrage(id, "01012026", today, "123456789", "", "ghost"))
        Assert.Equal("beendet", TaskValue(id, "state"))
        ' the 8 bookings of the period, and the marker of its start (before the first booking)
        Assert.Equal(8L, Sql(dir, "select count(*) from abgabenkonto where fastnr='123456789' and taskid=? and info<>'GHOSTZRFIX'", id))
        Assert.Equal(#1/1/2026#, Date.Parse(Sql(dir, "select belegdat from abgabenkonto where info='GHOSTZRFIX'")))
        Assert.Equal(4443.5, Sql(dir, "select saldo from vollmachtsspiegel where fastnr='12 345/6789'"))
    End Sub

    <Fact>
    Public Sub WrongPin_EndsAtThePortalsLoginAlert()
        Vm("331122334", 2)
        Sql(dir, "insert into finonlogins (FirmenNr,Teilnehmer,Benutzer,Pin,BenutzerWS,PinWS) values(2,'TN300400',?,?,'','')", encrypt("KANZLEI2"), encrypt("Pin-9999"))
        Dim id = NewTask("start_finon_abfrage;01012026;" & today & ";331122334")
        Assert.False(start_FinOn_abfrage(id, "01012026", today, "331122334", "", "ghost"))
        Assert.Equal("FEHLER!", TaskValue(id, "state"))
        Assert.Equal(6L, TaskValue(id, "errorcode"))
        Assert.Contains("LOGIN gesperrt", TaskValue(id, "errordescription"))
        Assert.Equal(0L, Sql(dir, "select count(*) from abgabenkonto"))
    End Sub

    <Fact>
    Public Sub LockedAccount_IsNotQueried()
        Vm("091234567", 1)
        Sql(dir, "insert into gesperrteabgabenkonten (fastnr) values('091234567')")
        Dim id = NewTask("start_finon_abfrage;01012026;" & today & ";091234567")
        Assert.False(start_FinOn_abfrage(id, "01012026", today, "091234567", "", "ghost"))
        Assert.Equal("FEHLER!", TaskValue(id, "state"))
        Assert.Contains("Keine Berechtigung", TaskValue(id, "errordescription"))
        Assert.Equal(0L, Sql(dir, "select count(*) from abgabenkonto"))
    End Sub

    <Fact>
    Public Sub Jahreszusammenstellung_StoresTheYearsSumsPerLevy()
        Vm("331122334", 2)
        Sql(dir, "insert into finon_abgabekonten (fastnr,art,text,konto) values('','U','Umsatzsteuer','3520')")
        Dim id = NewTask("start_finon_jahreszusammenstellung;331122334;2026")
        Assert.True(start_finon_jahreszusammenstellung(id, "331122334", "2026", "ghost"))
        Assert.Equal("beendet", TaskValue(id, "state"))
        Assert.Equal(4L, Sql(dir, "select count(*) from jahreszusammenstellung where taskid=?", id))
        Assert.Equal(5200.0, Sql(dir, "select betrag from jahreszusammenstellung where abgart='Umsatzsteuer'"))
        Assert.Equal(-4000.0, Sql(dir, "select betrag from jahreszusammenstellung where info like 'Zahlung%'"))
    End Sub

    <Fact>
    Public Sub Zahlungsplan_MailsThePlanAndFilesPlanAndArrears()
        Vm("123456789", 1)
        Dim id = NewTask("start_finon_zahlungsplan;123456789;1;klient@muster.example")
        Assert.True(start_FinOn_Zahlungsplan(id, "123456789", "1", "klient@muster.example", "ghost"))
        Assert.Equal("beendet", TaskValue(id, "state"))
        Assert.Equal(1L, Sql(dir, "select count(*) from zahlungsplan where fastnr='123456789'"))
        Assert.Single(Stored("mail", "*.eml"), Function(f) IO.File.ReadAllText(f).Contains("To: klient@muster.example"))
        Dim zahlungen = XDocument.Load(Stored("ntcs", "GhostSetZahlungen_*.xml").Single()).Root.Descendants("Betrag").Select(Function(b) CDbl(b.Value))
        Assert.Equal({1500.0, 1500.0, 1443.5}, zahlungen)
        ' tasks with the PDFs of the plan and of the arrears
        Assert.Equal(2, Stored("ntcs", "GhostCreateAufgabe2_*.pdf").Length)
    End Sub

    <Fact>
    Public Sub ZahlungsplanAuto_SendsChangedPlansOnlyOnce()
        Vm("123456789", 1)
        Vm("331122334", 2)
        Dim sent As New List(Of Integer)
        For Each run In {1, 2}
            dbGHOST.saveSetting("hide_sys_ds_autozp", "2023-01-01 00:00:00") ' both tax numbers of the accounting server's changes
            Dim id = NewTask("start_finon_zahlungsplanauto")
            Assert.True(start_FinOn_ZahlungsplanAuto(id, "ghost"))
            Assert.Equal("beendet", TaskValue(id, "state"))
            Assert.Equal(2L, Sql(dir, "select count(*) from zahlungsplan"))
            sent.Add(Stored("mail", "*.eml").Length + Stored("ntcs", "*.xml").Length)
        Next
        ' the first run mails the plan with an address, files tasks for both and sends both plans' payments;
        ' the second finds both unchanged
        Assert.Single(Stored("mail", "*.eml"), Function(f) IO.File.ReadAllText(f).Contains("To: buchhaltung@muster.example"))
        Assert.Equal(2, Stored("ntcs", "GhostSetZahlungen_*.xml").Length)
        Assert.Equal(2, Stored("ntcs", "GhostCreateAufgabe2_*.xml").Count(Function(f) XDocument.Load(f).Root.<Kunde_ID>.Value = "K2001")) ' plan, arrears
        Assert.Equal(sent(0), sent(1))
    End Sub

    <Fact>
    Public Sub Uebertragungsantrag_FilesThePortalsAnswerAsDocument()
        Vm("091234567", 1)
        Dim id = NewTask("start_finon_Uebertragungsantrag;1000,00;091234567")
        Assert.True(start_finon_Uebertragungsantrag(id, "1000,00", "091234567", "ghost"))
        Assert.Equal("beendet", TaskValue(id, "state"))
        Dim doc = XDocument.Load(Stored("ntcs", "GhostCreateDocument_*.xml").Single()).Root
        Assert.Equal("K1002", doc.<PersonenID>.Value)
        Assert.StartsWith("%PDF", IO.File.ReadAllText(Stored("ntcs", "GhostCreateDocument_*.pdf").Single()))
    End Sub

    <Fact>
    Public Sub Uebertragungsantrag_WithoutMoneyPower_MakesATaskInstead()
        Vm("091234567", 1, "N")
        Dim id = NewTask("start_finon_Uebertragungsantrag;1000,00;091234567")
        Assert.False(start_finon_Uebertragungsantrag(id, "1000,00", "091234567", "ghost"))
        Assert.Contains("keine Übertragung", XDocument.Load(Stored("ntcs", "GhostCreateAufgabe2_*.xml").Single()).Root.<Betreff>.Value)
        Assert.Empty(Stored("ntcs", "GhostCreateDocument_*"))
    End Sub
End Class
