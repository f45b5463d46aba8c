Imports System.IO
Imports Xunit

' The power-of-attorney jobs (status, change, mirror) and the portal log from their handlers against the portal stand-in.
Public Class FinOnVollmachtTests
    Inherits Portal

    ''' <summary>
    ''' Portal's constructor splits each extra argument at the pipe into key and value and saves it
    ''' with its default settings, before getMainSettings runs and the accounting server is
    ''' connected.
    ''' </summary>
    Public Sub New()
        MyBase.New("zu_vollmachtsspiegel_aufgabe_katnr|5") ' the mirror's task category, to be filled before its tasks are made
    End Sub

    ' The request appFX builds from fx start_finon_vollmacht for firm 1 (address: firm 1, index adr).
    Private Shared Function Antrag(stnr As String, person As String, geld As Boolean, adr As Integer, Optional beenden As Boolean = False) As FinOn.VollmachtRequest4
        ' Zustellvollmacht is on exactly when adr is positive, and ZustellAdrID is always 100 plus
        ' adr. For example, adr 2 asks for delivery power with address id 102, while adr 0 turns
        ' delivery power off and the id still reads 100.
        Return New FinOn.VollmachtRequest4 With {.FASteuerNummer = stnr, .Firma = 1, .PerFirmenNr = 1, .PersonenID = person, .P90aBAO = True, .Steuern = True,
            .Geldvollmacht = geld, .Zustellvollmacht = adr > 0, .ZustellAdrID = 100 + adr, .Ruecklegung_Vollmachten = beenden, .ZustellAdrIDFinOnWiereg = -1}
    End Function

    <Fact>
    Public Sub Vollmachtsstatus_StoresTheOfficesPowerAndAddress()
        ' The fx text carries the job, the tax number and the firm, separated by semicolons. These
        ' are the same values the handler is then given as arguments.
        Dim id = NewTask("start_finon_vollmachtsstatus;123456789;1")
        Assert.True(start_finon_vollmachtsstatus(id, "123456789", "1", "ghost"))
        Assert.Equal("beendet", TaskValue(id, "state"))
        ' Columns are joined with pipes so that one string compares the office's name and place,
        ' the power flags and both delivery-address fields of the row stored for this task and tax
        ' number.
        Assert.Equal("Muster Handels GmbH|1010 Wien|1|1|1|0|710002|Ringstraße 10, 1010 Wien",
                     Sql(dir, "select name||'|'||ort||'|'||p90||'|'||steuer||'|'||zustell||'|'||geld||'|'||zustelladridfinon||'|'||zustelladr from vollmachtstatus where taskid=? and fastnr='123456789'", id))
    End Sub

    <Fact>
    Public Sub Vollmacht_ChangeShowsInTheNextStatusAndQueuesTheMirror()
        Dim id = NewTask("start_finon_vollmacht;091234567;1")
        ' Money power on and address index 2, so the request carries ZustellAdrID 102.
        Assert.True(start_FinOn_Vollmacht(id, Antrag("091234567", "K1002", True, 2), "ghost"))
        Assert.Equal("beendet", TaskValue(id, "state"))
        ' NtcsServer writes what it receives as XML files under the ntcs folder. Exactly one
        ' registration call must have arrived, carrying the request's person id.
        Assert.Equal("K1002", XDocument.Load(Stored("ntcs", "GhostSetVollmachtIstAngemeldet_*.xml").Single()).Root.<PersonenID>.Value)
        ' A successful change queues exactly one mirror-list task.
        Assert.Equal(1L, Sql(dir, "select count(*) from tasks where fx='start_finon_vertretungsliste'"))
        Dim st = NewTask("start_finon_vollmachtsstatus;091234567;1")
        ' The status is read after the change, so StandIns.FinOnPortal must keep the change within
        ' the test; the base constructor resets it for each test.
        Assert.True(start_finon_vollmachtsstatus(st, "091234567", "1", "ghost"))
        ' Money and delivery power are now both on, with the office's delivery-address id.
        Assert.Equal("1|1|710003", Sql(dir, "select geld||'|'||zustell||'|'||zustelladridfinon from vollmachtstatus where taskid=?", st))
    End Sub

    <Fact>
    Public Sub Vollmacht_WhereAnotherOfficeIsQuotaAgent_StopsWithError4()
        Dim id = NewTask("start_finon_vollmacht;331122334;1")
        ' For this tax number the portal reports another office as quota agent, so the handler
        ' returns False.
        Assert.False(start_FinOn_Vollmacht(id, Antrag("331122334", "K2001", True, 1), "ghost"))
        Assert.Equal("FEHLER!", TaskValue(id, "state"))
        ' Error code 4 marks this refusal; the description carries the portal's message.
        Assert.Equal(4L, TaskValue(id, "errorcode"))
        Assert.Contains("ist bereits ein Quotenvertreter", TaskValue(id, "errordescription"))
        ' When the portal refuses, no registration call may reach the accounting server.
        Assert.Empty(Stored("ntcs", "GhostSetVollmachtIstAngemeldet_*.xml"))
    End Sub

    <Fact>
    Public Sub VMSpiegel_RequestThenCheck_StoresTheListAndDropsAWithdrawnPower()
        ' A mirror row for 09 123/4567 in firm 1, so that the run finds it missing from the new
        ' list and reports its removal.
        Vm("091234567", 1)
        ' beenden True withdraws the power for the same tax number, so the next mirror list lacks
        ' it.
        Assert.True(start_FinOn_Vollmacht(NewTask("start_finon_vollmacht;091234567;1"), Antrag("091234567", "K1002", False, 0, True), "ghost"))
        Dim id = NewTask("start_finon_vertretungsliste")
        Assert.True(start_FinOn_vmspiegel_databox(id, "ghost")) ' both offices: requested, not ready at once, so a check is queued
        ' The check task's fx carries the firm number after a semicolon and is linked to the
        ' request task through parenttaskid.
        Dim check = CStr(Sql(dir, "select taskid from tasks where fx='start_finon_vmspiegel_databox_check;1' and parenttaskid=?", id))
        Assert.True(start_FinOn_vmspiegel_databox_check(check, "1", "ghost"))
        Assert.Equal("beendet", TaskValue(check, "state"))
        ' Firm 1's mirror rows are folded into one string. Only the remaining office's entry is
        ' left, and the withdrawn 09 number is gone.
        Assert.Equal("12 345/6789|J|J1 Ringstraße 10, 1010 Wien|N", Sql(dir, "select group_concat(fastnr||'|'||p90||'|'||zustell||'|'||geld) from vollmachtsspiegel where firma=1"))
        Assert.Single(Stored("ntcs", "GhostUpdateVollmacht_*.xml"))
        Assert.Equal(3, Stored("ntcs", "GhostUpdateAdresse_*.xml").Length) ' two office addresses and the clean-up
        Assert.Contains(Stored("ntcs", "GhostCreateAufgabe2_*.xml"), Function(f) File.ReadAllText(f).Contains("(09 123/4567) wurde aus FinanzOnline entfernt"))
        ' A non-empty value shows that the run stored when the mirror was last updated.
        Assert.NotEqual("", dbGHOST.getSetting("hide_vmspiegel_last_update"))
    End Sub

    <Fact>
    Public Sub VMSpiegelCheck_BeforeTheListIsReady_Reschedules()
        ' Firm 2's list is not yet ready, so the check must wait rather than fail.
        Dim id = NewTask("start_finon_vmspiegel_databox_check;2")
        Assert.True(start_FinOn_vmspiegel_databox_check(id, "2", "ghost"))
        Assert.Equal("warten", TaskValue(id, "state"))
        ' Each reschedule counts one restart.
        Assert.Equal(1L, TaskValue(id, "restarts"))
        ' The retry is placed about three minutes ahead, with one minute of tolerance either side.
        Assert.InRange(Date.Parse(TaskValue(id, "start")), Now.AddMinutes(2), Now.AddMinutes(4))
    End Sub

    <Fact>
    Public Sub Logdaten_ArchivesOnlyEntriesNewerThanTheLastRun()
        ' Archive files go under the test folder, so Dispose removes them with it.
        finon_archivpfad = Path.Combine(dir, "archiv")
        ' the last run ended at the 07:45 entry; the 07:46 entry of that day came later
        dbGHOST.saveSetting("hide_sys_lastFinOnLog_1", Format(Today.AddDays(-5), "dd.MM.yyyy") & " 07:45")
        ' Reads every archived CSV of one firm in file-name order as Windows-1252 lines, so
        ' entries spread over several files come out as one sequence.
        Dim lines = Function(f As String) Directory.GetFiles(finon_archivpfad, "FinOnLog Firma " & f & " *.csv").OrderBy(Function(x) x).SelectMany(Function(x) File.ReadAllLines(x, Text.Encoding.GetEncoding(1252))).ToArray()
        ' The second run must add nothing: the marker already points at the newest entry, so the
        ' archive keeps the same two lines and the marker stays the same.
        For run As Integer = 1 To 2
            Assert.True(start_FinOn_Logdaten(NewTask("start_finon_logdaten"), "ghost"))
            ' Fields three and four of each line hold the user and the action. Exactly two entries
            ' are newer than the stored 07:45 marker.
            Assert.Equal({"KANZLEI1;DataBox Abfrage", "KANZLEI1;Übertragungsantrag 12 345/6789"}, lines("1").Select(Function(l) l.Split(";"c)(2) & ";" & l.Split(";"c)(3)))
            ' The marker moves to the newest archived entry, yesterday at 16:20.
            Assert.Equal(Format(Today.AddDays(-1), "dd.MM.yyyy") & " 16:20", dbGHOST.getSetting("hide_sys_lastFinOnLog_1"))
        Next
        ' Firm 2 is archived into its own file, and its line is kept whole with date, time, user
        ' and action.
        Assert.Equal({Format(Today.AddDays(-3), "dd.MM.yyyy") & ";10:10;KANZLEI2;Anmeldung"}, lines("2"))
    End Sub
End Class
