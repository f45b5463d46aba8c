Imports System.IO
Imports Xunit

' The edicts and company-register jobs from their handlers (the licence gate stays shut) against the stand-ins of
' stubs/StandIns: accounting server, HTTPS proxy (edicts file, company register), SMTP, each on a free loopback port.
Public Class EdikteFirmencompassTests
    Inherits Portal
    Implements IDisposable
    ''' <summary>
    ''' The monitoring-list file for list number 1, the number the getliste and reset tests pass. It
    ''' is deleted in the constructor and in Dispose, so every test starts and ends without it; two
    ''' tests assert that it is absent.
    ''' </summary>
    Private ReadOnly listFile As String = Path.Combine(getAppPath(), "log", "firmencompass_monitoringliste_1.txt")

    Public Sub New()
        ' Each base argument is a "name|value" setting: mail sending on, plus task category and
        ' document category numbers for the edicts and company-register jobs.
        MyBase.New("sys_eMail_senden|ja", "zu_edikte_aufgabe_katnr|3", "zu_edikte_aufgabe_dokkat|INS", "zu_firmencompass_aufgabe_katnr|4", "zu_firmencompass_aufgabe_dokkat|FB")
        ' Points the documents base path at the test folder, so the edikte, firmencompass and
        ' firmenbuch PDFs land under dir.
        dbGHOST.saveSetting("zu_Dokumente_Basispfad", dir)
        ' Reloads the settings after the save so the handlers see the new base path; the assert
        ' stops the test if the reload fails.
        Assert.True(dbGHOST.getMainSettings())
        ' CompassServer is reached through StandIns without an instance, so its state outlives a
        ' test object; it is reset before each test.
        StandIns.CompassServer.Reset()
        File.Delete(listFile)
    End Sub

    Public Shadows Sub Dispose() Implements IDisposable.Dispose
        ' The wrong-login test points DataDir at a changed copy, so it is set back to the data
        ' folder under the base directory here. Otherwise later tests would read the changed
        ' password.
        StandIns.Main.DataDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
        File.Delete(listFile)
        MyBase.Dispose()
    End Sub

    Private Function task(fx As String) As String
        ' Queues a task in state "warten" and returns its id. fx is both the description and the
        ' handler line; it carries ;-separated arguments, as in "start_fc_getliste;1".
        Return add2TaskList({"warten", 0, Now, fx, ""}, fx)
    End Function

    Private Overloads Function stored(op As String) As String()
        Dim d = Path.Combine(dir, "ntcs")
        ' Takes the Kunde_ID of the root of every op_*.xml under dir\ntcs, sorted so the
        ' comparison ignores file order. It returns an empty array when the folder was never
        ' created.
        Return If(Directory.Exists(d), Directory.GetFiles(d, op & "_*.xml").Select(Function(f) XDocument.Load(f).Root.<Kunde_ID>.Value).OrderBy(Function(v) v).ToArray(), {})
    End Function

    Private Function mails() As String()
        Dim d = Path.Combine(dir, "mail")
        ' The raw text of every file in dir\mail, or an empty array when no mail was written.
        Return If(Directory.Exists(d), Directory.GetFiles(d).Select(Function(f) File.ReadAllText(f)).ToArray(), {})
    End Function

    <Fact>
    Public Sub Edikte_StoresAnnouncementsMatchesByRegisterNumberAndNameAndWarns()
        ' Saved before getMainSettings so the edicts handler sees the warning address.
        dbGHOST.saveSetting("zu_edikte_warnung_email", "insolvenz@example.org")
        dbGHOST.getMainSettings()
        Dim id = task("start_edikte")
        Assert.True(start_edikte(id))
        Assert.Equal({"Alpen Bau KG", "Beispiel Anna", "Berger Franz"}, dbGHOST.getDS("select sname from edikte order by sname;").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        ' The register number is stored with its trailing letter, "98765z".
        Assert.Equal("98765z", Sql(dir, "select fn from edikte where sname='Alpen Bau KG';"))
        Assert.Equal("Landstraße 12", Sql(dir, "select strasse from edikte where sname='Beispiel Anna';"))
        ' The last-run date is stored in dd.MM.yyyy form, unlike the yyyyMMdd form the
        ' Firmencompass job uses.
        Assert.Equal(Today.ToString("dd.MM.yyyy"), dbGHOST.getSetting("hide_sys_ds_edikte"))
        For Each f In {"e819_36S12_26k.pdf", "e451_5S88_26p.pdf", "e811_12S40_26w.pdf"}
            ' Each file is read as text and must start with the PDF signature.
            Assert.StartsWith("%PDF", File.ReadAllText(Path.Combine(dir, "edikte", f)))
        Next
        ' The firm by its register number, Anna Beispiel by name, birth date and PLZ; Franz Berger (same birth date and PLZ as the Hubers) not.
        Assert.Equal({"K1002", "K2001"}, stored("GhostCreateAufgabe2"))
        Dim eml = mails().Single()
        Assert.Contains("To: insolvenz@example.org", eml)
        Assert.Contains("e819_36S12_26k.pdf", eml)
        Assert.Contains("e451_5S88_26p.pdf", eml)
        ' Berger's PDF is left out of the mail because Berger was not matched.
        Assert.DoesNotContain("e811_12S40_26w.pdf", eml)
        ' Nothing new on an immediate second run.
        Dim id2 = task("start_edikte")
        Assert.True(start_edikte(id2))
        ' The second run writes "Keine neuen Einträge". The unchanged task and mail counts show
        ' that rows already in edikte are not handed on again.
        Assert.Contains("Keine neuen Einträge", CStr(Sql(dir, "select ausgabe from tasks where taskid=?;", id2)))
        Assert.Equal(2, stored("GhostCreateAufgabe2").Length)
        Assert.Single(mails())
    End Sub

    <Fact>
    Public Sub Firmencompass_SyncsTheListReadsChangesFetchesTheExtractAndReports()
        For Each s In {"hide_sys_ds_firmencompass|" & Today.AddDays(-3).ToString("yyyyMMdd"), "sys_firmenbuch_holen|ja", "sys_firmenbuch_benutzer|FBAuszug",
                "sys_firmenbuch_passwort|auszug+2026", "zu_firmencompass_zu_mitarb_bereich|2", "zu_firmencompass_rueckfall_email|fallback@example.org"}
            ' Each entry is split at "|" into name and value. The last run is set three days back
            ' in yyyyMMdd form, extract fetching is on with its login, and tasks go to area 2 with
            ' a fallback mail address.
            dbGHOST.saveSetting(Split(s, "|")(0), Split(s, "|")(1))
        Next
        dbGHOST.getMainSettings()
        Sql(dir, "insert into firmencompass (fn,flag,firma,persid) values('555555',2,1,'');") ' from an earlier run, no longer in the accounting server
        Dim id = task("start_firmencompass")
        Assert.True(start_Firmencompass(id))
        ' The sync drops 555555 and keeps the two numbers the accounting server lists.
        Assert.Equal({"123456", "98765"}, dbGHOST.getDS("select fn from firmencompass order by fn;").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        Dim yesterday = Today.AddDays(-1).ToString("yyyyMMdd"), heute = Today.ToString("yyyyMMdd")
        ' The pages are joined into one string. The extracted text has no spaces, so the expected
        ' strings below are written without them.
        Dim report = String.Concat(New pdftools().getTEXTfromPDF(Path.Combine(dir, "firmencompass", "Firmencompass_123456_" & yesterday & ".pdf")).pagetext)
        Assert.Contains("Ing.MaxMuster(17.05.1980)", report) ' the person report for the Id of type Person (text without spaces)
        Assert.Contains("AlpenBauKG(98765z,LandesgerichtInnsbruck)", report) ' the firm report
        Assert.True(File.Exists(Path.Combine(dir, "firmencompass", "Firmencompass_98765_" & heute & ".pdf")))
        Assert.True(File.Exists(Path.Combine(dir, "firmenbuch", "Auszug_123456_" & heute & ".pdf")))
        Dim merged = New pdftools().getTEXTfromPDF(Path.Combine(dir, "firmencompass", "Firmencompass_und_Auszug_123456_" & yesterday & ".pdf"))
        ' Three pages: the report pages, then the extract, whose text is on the page at index 2.
        Assert.Equal(3, merged.pagecount)
        Assert.Contains("FirmenbuchauszugFN123456a", merged.pagetext(2))
        ' The firm with a responsible employee (area 2) gets the task, the other (annual accounts only) the fallback mail.
        Assert.Equal({"K1001"}, stored("GhostCreateAufgabe2"))
        Dim eml = mails().Single()
        Assert.Contains("To: fallback@example.org", eml)
        Assert.Contains("Firmencompass_98765_" & heute & ".pdf", eml)
        ' The last-run setting moves to today in yyyyMMdd form.
        Assert.Equal(heute, dbGHOST.getSetting("hide_sys_ds_firmencompass"))
    End Sub

    <Fact>
    Public Sub FcGetliste_WritesTheMonitoringList()
        ' The ";1" in fx and the argument 1 both select list 1, which matches listFile's "_1"
        ' suffix.
        start_fc_getliste(task("start_fc_getliste;1"), 1)
        Assert.Equal({"123456", "555555"}, File.ReadAllLines(listFile))
    End Sub

    <Fact>
    Public Sub FcReset_EmptiesTheMonitoringList()
        ' The reset runs first, so getliste finds an empty list.
        start_fc_reset(task("start_fc_reset;1"), 1)
        start_fc_getliste(task("start_fc_getliste;1"), 1)
        Assert.False(File.Exists(listFile)) ' no file for an empty list
    End Sub

    <Fact>
    Public Sub FcGetliste_WrongRegisterLogin_EndsWithCode505()
        ' The register password was changed, the accounting server still hands out the old one.
        Dim data = Path.Combine(dir, "data")
        Directory.CreateDirectory(data)
        For Each f In Directory.GetFiles(StandIns.Main.DataDir)
            Dim t = File.ReadAllText(f)
            ' Every data file is copied; the password is swapped only in files ending in
            ' compass.xml. The quotes in the search string limit the replacement to the quoted
            ' value.
            File.WriteAllText(Path.Combine(data, Path.GetFileName(f)), If(f.EndsWith("compass.xml"), t.Replace("""Fb-Pass-1""", """Fb-Pass-neu"""), t))
        Next
        ' Dispose sets DataDir back.
        StandIns.Main.DataDir = data
        Dim id = task("start_fc_getliste;1")
        Assert.False(CBool(start_fc_getliste(id, 1)))
        Assert.Equal("FEHLER!", Sql(dir, "select state from tasks where taskid=?;", id))
        Assert.False(File.Exists(listFile))
        ' group_concat joins all error rows, so the check passes whichever row carries the 505
        ' text.
        Assert.Contains("Die Anmeldedaten sind nicht korrekt(505", CStr(Sql(dir, "select group_concat(description) from errors;")))
    End Sub
End Class
