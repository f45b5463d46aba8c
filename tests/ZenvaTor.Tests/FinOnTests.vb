Imports Xunit

' The tax-office portal jobs from their handlers against the portal stand-in (data/finon.xml) and the accounting server.
Public Class FinOnTests
    Inherits Portal

    ''' <summary>
    ''' A ddMMyyyy string fixed when the test object is built. Because VB ignores case, "today" in
    ''' this class means this field, not Date.Today.
    ''' </summary>
    Private ReadOnly today As String = Format(Now, "ddMMyyyy")

    Public Sub New()
        ' The Autoverbuchen delay is set to today's day number, and the manual start of 01.09.2026
        ' is the month ManAVB counts from. The tax-number mapping has the form "firm:number".
        MyBase.New("zu_zahlungsplan_aufgabe_kategorienr|3", "zu_zahlungsplan_aufgabe_dokkat|ZP", "zu_FAStNr_FirmenNr|1:071234560", "zu_databox_BEN_Kategorienr|4",
                   "finon_Autoverbuchen_Verzögerung|" & Now.Day, "finon_Autoverbuchen_manuell_Start|01.09.2026",
                   "zu_zahlungsplan_kanzlei_email|kanzlei@example.org")
    End Sub

    <Fact>
    Public Sub Abfrage_StoresBookingsAndTodaysBalance()
        Vm("123456789", 1)
        ' fx has the form handler;from;to;tax number, repeating the call's arguments.
        Dim id = NewTask("start_finon_abfrage;01012026;" & today & ";123456789")
        Assert.True(start_FinOn_abfrage(id, "01012026", today, "123456789", "", "ghost"))
        Assert.Equal("beendet", TaskValue(id, "state"))
        ' the 8 bookings of the period, and the marker of its start (before the first booking)
        Assert.Equal(8L, Sql(dir, "select count(*) from abgabenkonto where fastnr='123456789' and taskid=? and info<>'GHOSTZRFIX'", id))
        Assert.Equal(#1/1/2026#, Date.Parse(Sql(dir, "select belegdat from abgabenkonto where info='GHOSTZRFIX'")))
        ' The balance is keyed by the formatted tax number: 123456789 becomes "12 345/6789".
        Assert.Equal(4443.5, Sql(dir, "select saldo from vollmachtsspiegel where fastnr='12 345/6789'"))
    End Sub

    <Fact>
    Public Sub WrongPin_EndsAtThePortalsLoginAlert()
        Vm("331122334", 2)
        ' Firm 2's login has empty web-service fields, so only the portal login applies.
        Sql(dir, "insert into finonlogins (FirmenNr,Teilnehmer,Benutzer,Pin,BenutzerWS,PinWS) values(2,'TN300400',?,?,'','')", encrypt("KANZLEI2"), encrypt("Pin-9999"))
        Dim id = NewTask("start_finon_abfrage;01012026;" & today & ";331122334")
        Assert.False(start_FinOn_abfrage(id, "01012026", today, "331122334", "", "ghost"))
        Assert.Equal("FEHLER!", TaskValue(id, "state"))
        Assert.Equal(6L, TaskValue(id, "errorcode"))
        ' The error code is read back as a Long (6), and the portal's alert text ends in the
        ' description.
        Assert.Contains("LOGIN gesperrt", TaskValue(id, "errordescription"))
        Assert.Equal(0L, Sql(dir, "select count(*) from abgabenkonto"))
    End Sub

    <Fact>
    Public Sub LockedAccount_IsNotQueried()
        Vm("091234567", 1)
        ' Listing the tax number as locked makes the handler fail before any booking is stored.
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
        ' This row maps levy type U to the text Umsatzsteuer and account 3520, with an empty
        ' fastnr.
        Sql(dir, "insert into finon_abgabekonten (fastnr,art,text,konto) values('','U','Umsatzsteuer','3520')")
        Dim id = NewTask("start_finon_jahreszusammenstellung;331122334;2026")
        Assert.True(start_finon_jahreszusammenstellung(id, "331122334", "2026", "ghost"))
        Assert.Equal("beendet", TaskValue(id, "state"))
        Assert.Equal(4L, Sql(dir, "select count(*) from jahreszusammenstellung where taskid=?", id))
        Assert.Equal(5200.0, Sql(dir, "select betrag from jahreszusammenstellung where abgart='Umsatzsteuer'"))
        ' Payments are summed with a negative sign.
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
        ' The three instalments add up to 4443.5, the balance the Abfrage test reads for this tax
        ' number.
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
            ' Reset before each run, so both runs start from the same change window.
            dbGHOST.saveSetting("hide_sys_ds_autozp", "2023-01-01 00:00:00") ' both tax numbers of the accounting server's changes
            Dim id = NewTask("start_finon_zahlungsplanauto")
            Assert.True(start_FinOn_ZahlungsplanAuto(id, "ghost"))
            Assert.Equal("beendet", TaskValue(id, "state"))
            ' The count stays at 2 on the second run, so an unchanged plan adds no row.
            Assert.Equal(2L, Sql(dir, "select count(*) from zahlungsplan"))
            ' The files pile up, so this is a running total; equal totals for both runs mean the
            ' second run wrote nothing.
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
    Public Sub ZahlungsplanAuto_FirstRun_LooksAtYesterdaysNotices()
        Vm("123456789", 1)
        Vm("331122334", 2)
        ' the accounting server's data with the first plan's notice from yesterday
        Dim data = IO.Directory.CreateDirectory(IO.Path.Combine(dir, "data")).FullName, shipped = StandIns.Main.DataDir
        For Each f In IO.Directory.GetFiles(shipped) : IO.File.Copy(f, IO.Path.Combine(data, IO.Path.GetFileName(f))) : Next
        Dim ntcs = XDocument.Load(IO.Path.Combine(data, "ntcs.xml"))
        ' Date.Today is written out because "today" here is the string field. The first plan's
        ' last notice becomes yesterday at 10:00.
        ntcs.Root.<zahlungsplan>.First().@LetzterBescheid = Date.Today.AddDays(-1).ToString("yyyy-MM-dd") & "T10:00:00"
        ntcs.Save(IO.Path.Combine(data, "ntcs.xml"))
        ' hide_sys_ds_autozp is not set here, so the run counts as the first.
        StandIns.Main.DataDir = data
        Try
            Dim id = NewTask("start_finon_zahlungsplanauto")
            Assert.True(start_FinOn_ZahlungsplanAuto(id, "ghost"))
            ' group_concat would list both numbers if both plans had been handled.
            Assert.Equal("123456789", Sql(dir, "select group_concat(fastnr) from zahlungsplan"))
        Finally
            ' Finally restores DataDir even when an assert fails, so later tests read the shipped
            ' data.
            StandIns.Main.DataDir = shipped
        End Try
    End Sub

    <Fact>
    Public Sub Uebertragungsantrag_FilesThePortalsAnswerAsDocument()
        Vm("091234567", 1)
        ' The amount is passed as text with a decimal comma.
        Dim id = NewTask("start_finon_Uebertragungsantrag;1000,00;091234567")
        Assert.True(start_finon_Uebertragungsantrag(id, "1000,00", "091234567", "ghost"))
        Assert.Equal("beendet", TaskValue(id, "state"))
        Dim doc = XDocument.Load(Stored("ntcs", "GhostCreateDocument_*.xml").Single()).Root
        Assert.Equal("K1002", doc.<PersonenID>.Value)
        ' the portal's answer with the product's notice after the application
        Assert.Contains("Überrechnung", PdfText(Stored("ntcs", "GhostCreateDocument_*.pdf").Single()))
    End Sub

    <Fact>
    Public Sub Uebertragungsantrag_WithoutMoneyPower_MakesATaskInstead()
        Vm("091234567", 1, "N")
        Dim id = NewTask("start_finon_Uebertragungsantrag;1000,00;091234567")
        ' With "N" as the third argument, the handler returns False and files a task instead of a
        ' document.
        Assert.False(start_finon_Uebertragungsantrag(id, "1000,00", "091234567", "ghost"))
        Assert.Contains("keine Übertragung", XDocument.Load(Stored("ntcs", "GhostCreateAufgabe2_*.xml").Single()).Root.<Betreff>.Value)
        Assert.Empty(Stored("ntcs", "GhostCreateDocument_*"))
    End Sub

    <Fact>
    Public Sub Autoverbuchen_QueuesTheMonthsQueriesAndTheBatch()
        ' the delay of today's day of the month makes today the trigger date (the previous month's last day)
        Dim id = NewTask("start_finon_autoverbuchen")
        Assert.True(start_FinOn_Autoverbuchen(id, "ghost"))
        ' The first of this month minus one day is the last day of last month. The range runs from
        ' that month's first day to its last, both in ddMMyyyy form.
        Dim last = New Date(Now.Year, Now.Month, 1).AddDays(-1)
        Dim month = Format(New Date(last.Year, last.Month, 1), "ddMMyyyy") & ";" & Format(last, "ddMMyyyy")
        ' One query task per tax number is queued under the job, each with its firm and accounting
        ' paths.
        Assert.Equal(1L, Sql(dir, "select count(*) from tasks where parenttaskid=? and fx=?", id, "start_finon_avbabfrage;" & month & ";123456789;1;1;;FIBU\K1001"))
        Assert.Equal(1L, Sql(dir, "select count(*) from tasks where parenttaskid=? and fx=?", id, "start_finon_avbabfrage;" & month & ";331122334;1;2;FIBU5\K2001;FIBU5\K2001\Import"))
        ' The batch task is queued under the same parent as the queries.
        Assert.Equal(1L, Sql(dir, "select count(*) from tasks where parenttaskid=? and fx='start_finon_autoverbuchen_exe'", id))
    End Sub

    <Fact>
    Public Sub AvbAbfrage_WritesBookingsAndCsvAndBooksThemInTheAccountingServer()
        Dim id = NewTask("start_finon_avbabfrage;01012026;" & today & ";123456789;1;1;;FIBU\K1001")
        Assert.True(start_FinOn_avbabfrage(id, "01012026", today, "123456789", "1", "1", "", "FIBU\K1001", "ghost"))
        Assert.Equal("beendet", TaskValue(id, "state"))
        ' The CSV goes under avb\<firm>\<number> and is named from-to_*.csv.
        Dim csv = IO.File.ReadAllLines(IO.Directory.GetFiles(IO.Path.Combine(dir, "avb", "1", "1001"), "01012026-" & today & "_*.csv").Single())
        Assert.Equal(9, csv.Length) ' header and the 8 bookings
        ' Bookings handed to the accounting server are flagged "vrb".
        Assert.Equal("vrb", Sql(dir, "select flag from buchungen where fastnr='123456789'"))
        Assert.Equal("123456789", XDocument.Load(Stored("ntcs", "GhostNTCSAutoverbuchen_*.xml").Single()).Root.<FASteuerNr>.Value)
    End Sub

    <Fact>
    Public Sub ManAVB_BooksMonthByMonth()
        Dim id = NewTask("start_finon_manavb;331122334;2")
        ' The booking months run from the September start up to today.
        Assert.True(start_FinOn_ManAVB(id, "331122334", 2, "ghost"))
        Assert.Equal("beendet", TaskValue(id, "state"))
        ' from the start date (September) to today only October has bookings
        Assert.Single(Stored("ntcs", "GhostNTCSAutoverbuchen_*.xml"))
        Assert.Single(IO.Directory.GetFiles(IO.Path.Combine(dir, "avb", "2", "2001"), "*.csv"))
    End Sub

    <Fact>
    Public Sub ManAVB_WithoutStartDate_StopsAtOnce()
        ' "n/a" is not a date, so the job stops before sending anything.
        dbGHOST.saveSetting("finon_Autoverbuchen_manuell_Start", "n/a")
        Assert.True(dbGHOST.getMainSettings())
        Dim id = NewTask("start_finon_manavb;331122334;2")
        Assert.False(start_FinOn_ManAVB(id, "331122334", 2, "ghost"))
        Assert.Equal("FEHLER!", TaskValue(id, "state"))
        Assert.Equal("Kein gültiges Initialisierungsdatum vorhanden.", TaskValue(id, "errordescription"))
        Assert.Empty(Stored("ntcs", "GhostNTCSAutoverbuchen_*.xml"))
    End Sub

    ' The October query for FIBU5\K2001 run under a new automatic-booking task, and the booking task queued after it; gives
    ' the booking task's id and sets parent.
    Private Function BatchBookingTask(ByRef parent As String) As String
        ' The parent comes first, so the query and the batch task can be created as its children.
        parent = NewTask("start_finon_autoverbuchen")
        ' The accounting path dir\fibu5 puts stapel.csv into the test folder.
        Dim q = add2TaskList({"warten", 0, Now, "Abfrage", ""}, "start_finon_avbabfrage;01102026;31102026;331122334;1;2;FIBU5\K2001;" & dir & "\fibu5", False, parent)
        Assert.True(start_FinOn_avbabfrage(q, "01102026", "31102026", "331122334", "1", "2", "FIBU5\K2001", dir & "\fibu5", "ghost"))
        ' Returns the batch task's id; parent comes back ByRef, because
        ' start_FinOn_autoverbuchen_exe needs both ids.
        Return add2TaskList({"warten", 0, Now, "Autoverbuchen durchführen", ""}, "start_finon_autoverbuchen_exe", False, parent)
    End Function

    <Fact>
    Public Sub AutoverbuchenExe_HandsTheBatchOfTheQueriesToTheAccountingServer()
        Dim parent As String = Nothing
        Dim id = BatchBookingTask(parent)
        Assert.True(start_FinOn_autoverbuchen_exe(id, parent))
        Assert.Equal("Autoverbuchen abgeschlossen.", TaskValue(id, "ausgabe"))
        ' The accounting server's text file names the batch path.
        Assert.Contains("FIBU5\K2001\stapel.csv", IO.File.ReadAllText(Stored("ntcs", "*_VALNENEXGhost.txt").Single()))
        Assert.Equal(3, IO.File.ReadAllLines(IO.Path.Combine(dir, "fibu5", "stapel.csv")).Length) ' header, the charge and the payment of October
    End Sub

    <Fact>
    Public Sub AutoverbuchenExe_EndsWithAnErrorWhenTheAccountingServerRefusesTheLogin()
        Dim parent As String = Nothing
        Dim id = BatchBookingTask(parent)
        ' The password is changed only after the query has run, so only the batch step's login
        ' fails.
        sys_NTCS_Kennwort = "falsch"
        start_FinOn_autoverbuchen_exe(id, parent)
        Assert.Equal("FEHLER!", TaskValue(id, "state"))
    End Sub

    ' Method EXE: the batch goes to the accounting program's executable (stand-in) instead of the accounting server.
    <Fact>
    Public Sub AutoverbuchenExe_StartsTheAccountingProgramWithTheBatch()
        Dim bin = IO.Directory.CreateDirectory(IO.Path.Combine(dir, "bmd5", "bin")).FullName
        ' The program is copied into dir\bmd5\bin, where the EXE method is expected to find it.
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bmdwin.exe"), IO.Path.Combine(bin, "bmdwin.exe"))
        ' Finally sets the method back to SOAP, so later tests hand their batches to the
        ' accounting server again.
        finon_autoverbuchen_methode = "EXE"
        Try
            Dim parent As String = Nothing
            Dim id = BatchBookingTask(parent)
            Assert.True(start_FinOn_autoverbuchen_exe(id, parent))
            Assert.Equal("Autoverbuchen abgeschlossen.", TaskValue(id, "ausgabe"))
            ' Under EXE, no text file is written for the accounting server.
            Assert.Empty(Stored("ntcs", "*_VALNENEXGhost.txt"))
        Finally
            finon_autoverbuchen_methode = "SOAP"
        End Try
    End Sub
End Class
