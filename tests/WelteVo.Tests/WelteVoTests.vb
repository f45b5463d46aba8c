Imports System.Linq
Imports System.Windows.Forms
Imports WelteVo
Imports Xunit

''' <summary>
''' Tests of the admin program through its windows. As IClassFixture, the Gui instance is disposed
''' after the class's last test, while every test calls Gui.Start, which starts the program only
''' once. All tests share the seeded database, so tests that change shared rows put them back or
''' check only rows they made themselves.
''' </summary>
Public Class WelteVoTests
    Implements IClassFixture(Of Gui)
    Private ReadOnly app As frmApp

    Public Sub New()
        Gui.Start()
        app = Gui.App
    End Sub

    Private Function count(sql As String) As Long
        ' Sql returns Object (a Long for counts), hence CLng.
        Return CLng(TestDb.Sql(Gui.Dir, sql))
    End Function

    <Fact>
    Public Sub MainWindowStartsOnTheDatabase()
        Assert.True(Gui.Ui(Function() app.Visible AndAlso app.IsMdiContainer))
        Assert.NotNull(basix.dbGHOST.sqlBMDGHOST)
        Assert.True(basix.soap_enabled)
    End Sub

    <Fact>
    Public Sub EveryMenuEntryOpensItsView()
        ' Each tuple pairs a menu entry with the Name of the MDI child it opens; every list must
        ' show at least one seeded row.
        Dim views = {(app.mnuVMSpiegelSoap, "Vollmachtsspiegel"), (app.mnuVMSpiegel, "Vollmachtsspiegel"), (app.mnuFC, "Firmencompass"), (app.mnuEdikte, "edikte"),
            (app.mnuSVSMonat, "SVSQuartalsview"), (app.mnuSVSDok, "SVSDokumente"), (app.mnuSVSProt, "SVSProtokoll"), (app.mnuError, "error")}
        For Each v In views
            Dim f = CType(Gui.Open(v.Item1, v.Item2), frmList)
            Assert.True(Gui.Ui(Function() f.lv.Items.Count) > 0, v.Item2)
        Next
        ' These forms only have to open.
        Dim forms = {(app.mnuTasklist, "frmTasklist"), (app.mnuTaskDel, "frmTaskDel"), (app.mnuNewTask, "frmNewTask"), (app.mnuSettings, "frmSettings"),
            (app.mnuMitteilungen, "Mitteilungen"), (app.mnuFOAT, "frmFOAT"), (app.mnuVerrechnungskonten, "frmFinOnVerrechnungskonten"),
            (app.mnuAbgabekonteninfo, "frmgesperrteAbgabekonten"), (app.mnuAVBReset, "AVBReset"), (app.mnuLFS, "LFS"), (app.mnuAbout, "about")}
        For Each v In forms
            Assert.NotNull(Gui.Open(v.Item1, v.Item2))
        Next
    End Sub

    <Fact>
    Public Sub ErrorIconShowsNewErrorsAndOpensTheList()
        ' The error list is opened first; the inserted "Fehler 2" must then show the icon within
        ' Gui.WaitFor's time, and clicking it hides the icon and shows that error in the first
        ' row's description column.
        Gui.Ui(Sub() app.mnuError.PerformClick())
        Sql(Gui.Dir, "insert into errors (dt,source,description) values(datetime('now','localtime'),'Test','Fehler 2');")
        Assert.True(Gui.WaitFor(Function() Gui.Ui(Function() app.errorIcon.Visible)))
        Gui.Ui(Sub() app.errorIcon.PerformClick())
        Assert.False(Gui.Ui(Function() app.errorIcon.Visible))
        Dim f = CType(Gui.Child("error"), frmList)
        Assert.Equal("Fehler 2", Gui.Ui(Function() f.lv.Items(0).SubItems(2).Text))
    End Sub

    <Fact>
    Public Sub TasklistDeletesAndStartsNow()
        Dim f = CType(Gui.Open(app.mnuTasklist, "frmTasklist"), frmTasklist)
        ' List items are keyed by taskid, and column 3 holds the task name.
        Assert.Equal({"Task A", "Task B"}, Gui.Ui(Function() {f.lv.Items("1001").SubItems(3).Text, f.lv.Items("1002").SubItems(3).Text}))
        Gui.Ui(Sub()
                   f.lv.Items("1002").Selected = True
                   f.cm_delTask.PerformClick()
               End Sub)
        Assert.Equal(0L, count("select count(*) from tasks where taskid='1002';"))
        Gui.Ui(Sub()
                   ' The selection is cleared so that only 1001 is started.
                   f.lv.SelectedItems.Clear()
                   f.lv.Items("1001").Selected = True
                   f.TaskStartenToolStripMenuItem.PerformClick()
               End Sub)
        ' The seeded start was 2030; starting now moves it to the current time or earlier.
        Assert.Equal(1L, count("select count(*) from tasks where taskid='1001' and start<=datetime('now','localtime');"))
    End Sub

    <Fact>
    Public Sub DeletedTaskIsRestored()
        Dim f = CType(Gui.Open(app.mnuTaskDel, "frmTaskDel"), frmTaskDel)
        Assert.Equal({"Task alt", "Task älter"}, Gui.Ui(Function() {f.lv.Items("2001").SubItems(3).Text, f.lv.Items("2002").SubItems(3).Text}))
        Gui.Ui(Sub()
                   f.lv.Items("2001").Selected = True
                   f.TaskStartenToolStripMenuItem.PerformClick()
               End Sub)
        ' The restored copy of 2001 keeps its name and fx 'start_fc_reset;1' and gets ausgabe
        ' 'Wiederhergestellter Task'.
        Assert.Equal(1L, count("select count(*) from tasks where aufgabe='Task alt' and ausgabe='Wiederhergestellter Task' and fx='start_fc_reset;1';"))
    End Sub

    <Fact>
    Public Sub NewTaskSchedulesEveryKind()
        Dim f = CType(Gui.Open(app.mnuNewTask, "frmNewTask"), frmNewTask)
        Gui.Ui(Sub()
                   ' Every entry of the task combo box is scheduled through doIt.
                   For i = 0 To f.task.Items.Count - 1
                       f.task.SelectedIndex = i
                       f.doIt()
                   Next
               End Sub)
        ' Patterns ending in ";%" match through LIKE fx values that carry a parameter after the
        ' semicolon.
        For Each fx In {"start_finon_vertretungsliste", "start_edikte", "start_firmencompass", "start_finon_databox", "start_finon_autoverbuchen",
                "start_protokolle", "start_finon_databox_pa", "start_ghoststatus", "start_finon_ergaenzungsersuchen", "start_finon_databox;%",
                "start_finon_databox_pa;%", "start_finon_databox_binfo;%", "start_finon_zahlungsplanauto", "start_finon_logdaten"}
            Assert.True(count("select count(*) from tasks where fx like '" & fx & "';") > 0, fx)
        Next
    End Sub

    <Fact>
    Public Sub SettingsAreEditedEncryptedTooAndReloadIsQueued()
        Dim f = CType(Gui.Open(app.mnuSettings, "frmSettings"), frmSettings)
        For Each kv In {("sys_smtp_port", "2525"), ("sys_smtp_pass", "geheim")}
            Gui.Input = kv.Item2
            Gui.Ui(Sub()
                       ' Tab 0 holds search results, so the key's own page is searched from tab 1
                       ' on; Input supplies the new value to the edit dialog.
                       Dim page = f.tc.TabPages.Cast(Of TabPage)().Skip(1).First(Function(p) CType(p.Controls(0), ListView).Items.ContainsKey(kv.Item1))
                       f.tc.SelectedTab = page
                       CType(page.Controls(0), ListView).Items(kv.Item1).Selected = True
                       f.EintragÄndernToolStripMenuItem.PerformClick()
                   End Sub)
        Next
        Assert.Equal("2525", Sql(Gui.Dir, "select entry from settings where ekey='sys_smtp_port';"))
        ' sys_smtp_pass is seeded with crypt=1, so the stored entry differs from the plain text
        ' while getSetting returns it decrypted.
        Assert.NotEqual("geheim", Sql(Gui.Dir, "select entry from settings where ekey='sys_smtp_pass';"))
        Assert.Equal("geheim", Gui.Ui(Function() basix.dbGHOST.getSetting("sys_smtp_pass")))
        Gui.Ui(Sub() f.Close())
        ' Closing the settings form after edits queues exactly one start_readsettings task.
        Assert.Equal(1L, count("select count(*) from tasks where fx='start_readsettings';"))
    End Sub

    <Fact>
    Public Sub SettingFoundInATabShowsItsValueAndIsEdited()
        Dim f = CType(Gui.Open(app.mnuSettings, "frmSettings"), frmSettings)
        ' The first tab holds search results; ToolStripMenuItem1 searches for Input ("logdays").
        Dim search = CType(f.tc.TabPages(0).Controls(0), ListView)
        Gui.Input = "logdays"
        Gui.Ui(Sub()
                   f.tc.SelectedTab = f.tc.TabPages.Cast(Of TabPage)().Skip(1).First(Function(p) CType(p.Controls(0), ListView).Items.ContainsKey("sys_logdays"))
                   f.ToolStripMenuItem1.PerformClick()
               End Sub)
        ' The hit shows the seeded value 30 both as its text and as the Tag of that cell.
        Assert.Equal({"30", "30"}, Gui.Ui(Function() {search.Items("sys_logdays").SubItems(1).Text, CStr(search.Items("sys_logdays").SubItems(1).Tag)}))
        Gui.Input = "31"
        Gui.Ui(Sub()
                   search.Items("sys_logdays").Selected = True
                   f.EintragÄndernToolStripMenuItem.PerformClick()
               End Sub)
        ' An edit made from the search tab is stored and also shown in the key's own tab.
        Assert.Equal("31", Sql(Gui.Dir, "select entry from settings where ekey='sys_logdays';"))
        Assert.Equal("31", Gui.Ui(Function() f.tc.TabPages.Cast(Of TabPage)().Skip(1).Select(Function(p) CType(p.Controls(0), ListView)).First(Function(l) l.Items.ContainsKey("sys_logdays")).Items("sys_logdays").SubItems(1).Text))
    End Sub

    <Fact>
    Public Sub EdictsOpenEmptyBeforeTheFirstRun()
        ' An edict date of '0' means there has been no run yet, so the list opens empty.
        Sql(Gui.Dir, "update settings set entry='0' where ekey='hide_sys_ds_edikte';")
        Try
            Dim f = CType(Gui.Open(app.mnuEdikte, "edikte"), frmList)
            Assert.Equal(0, Gui.Ui(Function() f.lv.Items.Count))
        Finally
            ' The seeded date is put back so that the edict list still shows its row in other
            ' tests.
            Sql(Gui.Dir, "update settings set entry='02.05.2024' where ekey='hide_sys_ds_edikte';")
        End Try
    End Sub

    <Fact>
    Public Sub FinOnLoginsAreAddedEncryptedAndRemoved()
        Dim f = CType(Gui.Open(app.mnuFOAT, "frmFOAT"), frmFOAT)
        Gui.Ui(Sub()
                   f.FirmenNr.Text = "100" : f.Teilnehmer.Text = "T1" : f.Benutzer.Text = "benutzer1"
                   f.Pin.Text = "pin1" : f.BenutzerWS.Text = "ws1" : f.PinWS.Text = "wspin1"
                   f.addLogin.PerformClick()
               End Sub)
        ' Benutzer is stored encrypted, so the raw column differs from the typed text.
        Assert.Equal(1L, count("select count(*) from finonlogins where FirmenNr=100 and Teilnehmer='T1' and Benutzer<>'benutzer1';"))
        ' The list keeps the first three characters and stars out the rest: "benutzer1" (9
        ' characters) becomes "ben" and 6 stars.
        Assert.Equal("ben******", Gui.Ui(Function() f.lv.Items(0).SubItems(2).Text))
        ' Yes confirms the removal; Answer goes back to OK afterwards so later tests see the
        ' default.
        Gui.Answer = DialogResult.Yes
        Gui.Ui(Sub()
                   f.lv.Items(0).Selected = True
                   f.lv.Items(0).Focused = True
                   f.EintragEntfernenToolStripMenuItem.PerformClick()
               End Sub)
        Gui.Answer = DialogResult.OK
        Assert.Equal(0L, count("select count(*) from finonlogins;"))
    End Sub

    <Fact>
    Public Sub GridEditorsSaveOnClose()
        ' Yes answers the save prompt each grid shows on closing; the change is made in the first
        ' row of the bound DataTable.
        Gui.Answer = DialogResult.Yes
        For Each v In {(app.mnuVerrechnungskonten, "frmFinOnVerrechnungskonten", "finanzamtskonto", "4000"), (app.mnuAbgabekonteninfo, "frmgesperrteAbgabekonten", "info", "frei")}
            Dim f = Gui.Open(v.Item1, v.Item2)
            Gui.Ui(Sub()
                       Dim grid = f.Controls.OfType(Of DataGridView)().First()
                       CType(grid.DataSource, DataTable).Rows(0)(v.Item3) = v.Item4
                       f.Close()
                   End Sub)
        Next
        Gui.Answer = DialogResult.OK
        Assert.Equal("4000", Sql(Gui.Dir, "select finanzamtskonto from finon_verrechnungskonten;"))
        Assert.Equal("frei", Sql(Gui.Dir, "select info from finon_abgabekonteninfo;"))
    End Sub

    <Fact>
    Public Sub AutoBookingStartDateIsReset()
        Dim f = CType(Gui.Open(app.mnuAVBReset, "AVBReset"), AVBReset)
        ' Yes confirms the reset; a global reset to 2024-03-01 moves the seeded booking row of
        ' 2024-01-01 to that date.
        Gui.Answer = DialogResult.Yes
        Gui.Ui(Sub()
                   f.StartDT.Value = New Date(2024, 3, 1)
                   f.rGlobal.Checked = True
                   f.Button1.PerformClick()
               End Sub)
        Gui.Answer = DialogResult.OK
        Assert.Equal(1L, count("select count(*) from buchungen where date(butag)='2024-03-01';"))
    End Sub

    <Fact>
    Public Sub ListIsExportedAsCsvAndCopied()
        Dim f = CType(Gui.Open(app.mnuFC, "Firmencompass"), frmList)
        Dim csv = IO.Path.Combine(IO.Path.GetTempPath(), "welte_" & Guid.NewGuid().ToString("N") & ".csv")
        ' Input provides the file name for the save dialog; the export uses ';' and a header with
        ' the columns in FN, Firma, Flag order.
        Gui.Input = csv
        Gui.Ui(Sub() f.ExportCSVToolStripMenuItem.PerformClick())
        Assert.Equal("FN;Firma;Flag" & vbCrLf & "123456a;100;1" & vbCrLf, IO.File.ReadAllText(csv))
        Gui.Ui(Sub() f.TabelleKopierenToolStripMenuItem.PerformClick())
        ' The clipboard is read on the UI thread, which is STA.
        Assert.Equal("FN;Firma;Flag" & vbCrLf & "123456a;100;1" & vbCrLf, Gui.Ui(Function() Clipboard.GetText()))
    End Sub

    <Fact>
    Public Sub TaxAccountQueryFromTheAttorneyListShowsTheAccount()
        Dim f = CType(Gui.Open(app.mnuVMSpiegelSoap, "Vollmachtsspiegel"), frmList)
        Gui.Ui(Sub()
                   f.lv.Items(0).Selected = True
                   f.mnuAbgabenkonto.PerformClick()
               End Sub)
        ' basix.taskID holds the query task queued from the menu; its fx ends with the seeded tax
        ' number 123456789.
        Dim id = basix.taskID
        Assert.EndsWith(";123456789", CStr(Sql(Gui.Dir, $"select fx from tasks where taskid='{id}' and fx like 'start_finon_abfrage;%';")))
        ' What the service's query task leaves behind.
        Sql(Gui.Dir, $"insert into abgabenkonto (taskid,belegdat,betrag,info,fastnr) values('{id}','2024-05-02 00:00:00',-100.5,'Umsatzsteuer','123456789');
            update tasks set taskstate=3,state='beendet',progress=100 where taskid='{id}';")
        ' Once the task is marked done and its account rows exist, the program opens a child named
        ' after the tax number.
        Assert.True(Gui.WaitFor(Function() Gui.Child("Abgabenkonto_123456789") IsNot Nothing))
        Dim a = CType(Gui.Child("Abgabenkonto_123456789"), frmList)
        Assert.Equal("Umsatzsteuer", Gui.Ui(Function() a.lv.Items(0).SubItems(2).Text))
        ' The caption is built from the seeded row's vname and its tax number with spaces.
        Assert.StartsWith("Abgabenkonto (Muster, 12 345/6789) - Aktueller Saldo:", Gui.Ui(Function() a.Text))
        ' The program resets taskID to 0 after showing the result.
        Assert.Equal(0L, basix.taskID)
    End Sub

    <Fact>
    Public Sub LogsAreSentToSupport()
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "welte_" & Guid.NewGuid().ToString("N"))
        ' The support server writes the zip it receives under dir/support.
        StandIns.Main.OutDir = dir
        Dim support As New StandIns.SupportServer(21335)
        support.Start()
        ' LFS writes the problem description to the log folder beside the running exe (here the test host).
        Dim hostLog = IO.Path.Combine(Application.StartupPath, "log"), made = Not IO.Directory.Exists(hostLog)
        IO.Directory.CreateDirectory(hostLog)
        ' The client's endpoint has to be restored before LFS sends the logs.
        UseAppConfig() ' the support client reads its endpoint from App.config
        Try
            Dim f = CType(Gui.Open(app.mnuLFS, "LFS"), LFS)
            Gui.Ui(Sub()
                       f.prob.Text = "Fehler beim Start"
                       f.Button1.PerformClick()
                   End Sub)
            Dim zip = IO.Directory.GetFiles(IO.Path.Combine(dir, "support"), "logs_*.zip").Single()
            Using z = IO.Compression.ZipFile.OpenRead(zip)
                Assert.Contains(z.Entries, Function(e) e.Name.StartsWith("WelteVo_"))
            End Using
        Finally
            support.Stop()
            ' The log folder is removed only if this test made it.
            If made Then IO.Directory.Delete(hostLog, True)
        End Try
    End Sub

    <Fact>
    Public Sub AboutShowsTheVersions()
        Dim f = CType(Gui.Open(app.mnuAbout, "about"), about)
        Dim t = Gui.Ui(Function() f.txt.Text)
        Assert.Contains("Version " & GetType(frmApp).Assembly.GetName().Version.ToString(), t)
        ' Version 7 comes from the seeded hide_sys_dbversion row.
        Assert.Contains("Datenbankversion: 7", t)
    End Sub
End Class
