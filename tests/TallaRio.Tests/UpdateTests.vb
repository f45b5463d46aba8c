Imports System.IO
Imports System.Linq
Imports Xunit

''' <summary>
''' Tests of TallaRio's script runner sqlApp on a database made fresh for each test, and of a whole
''' update run with ZenvaTor and TallaRio started as separate processes. xUnit makes a new instance
''' for each test, so each test gets its own temp folder from a new Guid.
''' </summary>
Public Class UpdateTests
    Implements IDisposable
    Private ReadOnly bin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Only newInstall or Layout create this folder, and Connect_FailsWithoutDatabase depends on it
    ''' staying absent.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "tallario_" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The Exists check is needed because Connect_FailsWithoutDatabase never creates the
        ' folder.
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
    End Sub

    ' The temp folder gets a database made from the shipped schema.
    Private Sub newInstall()
        Directory.CreateDirectory(dir)
        ' The stored version starts at 1, so a script headed "version:2;" counts as newer and
        ' runs; tests raise this row to make a script look already applied.
        MakeDb(dir, "insert into settings (ekey,entry,crypt) values('hide_sys_dbversion','1',0);")
    End Sub

    ' Runs a script through TallaRio's sqlApp against the database in dir.
    Private Function runScript(script As String) As Integer
        ' Ghostpfad points sqlApp at dir; Connect_FailsWithoutDatabase shows that connect fails
        ' when this folder holds no database.
        Ghostpfad = dir
        File.WriteAllText(Path.Combine(dir, "test.sql"), script)
        Dim app As New sqlApp
        Assert.True(app.connect())
        Try
            ' The tests expect -1 when the script ran through or was skipped, and 0 when a
            ' statement without @quiet@ failed.
            Return app.execSQLFile(Path.Combine(dir, "test.sql"))
        Finally
            app.disconnect()
        End Try
    End Function

    <Fact>
    Public Sub ExecSQLFile_RunsStatementsWithPlaceholders()
        newInstall()
        ' {TaskID} and {DT} are replaced before the insert runs, so the count below requires a
        ' taskid other than the literal text and a start dated today.
        Assert.Equal(-1, runScript("version:2;" & vbCrLf &
            "insert into tasks (taskid,aufgabe,start,state) values('{TaskID}','Neu',{DT},'warten');" & vbCrLf &
            "update settings set entry='2' where ekey='hide_sys_dbversion';" & vbCrLf))
        Assert.Equal(1L, Sql(dir, "select count(*) from tasks where aufgabe='Neu' and taskid<>'{TaskID}' and date(start)=date('now','localtime');"))
        Assert.Equal("2", Sql(dir, "select entry from settings where ekey='hide_sys_dbversion';"))
    End Sub

    <Fact>
    Public Sub ExecSQLFile_SkipsAScriptOfAnAppliedVersion()
        newInstall()
        ' Version 3 is already above the script's 2, so the whole script is skipped; it still
        ' returns -1 and inserts no task.
        Sql(dir, "update settings set entry='3' where ekey='hide_sys_dbversion';")
        Assert.Equal(-1, runScript("version:2;" & vbCrLf & "insert into tasks (taskid) values('a');" & vbCrLf))
        Assert.Equal(0L, Sql(dir, "select count(*) from tasks;"))
    End Sub

    <Fact>
    Public Sub ExecSQLFile_ComparesVersionsAsNumbers()
        newInstall()
        Sql(dir, "update settings set entry='9' where ekey='hide_sys_dbversion';")
        ' Compared as text, '10' sorts below '9' and the script would be skipped; compared as
        ' numbers, 10 > 9, so it runs and the stored version becomes '10'.
        runScript("version:10;" & vbCrLf & "update settings set entry='10' where ekey='hide_sys_dbversion';" & vbCrLf)
        Assert.Equal("10", Sql(dir, "select entry from settings where ekey='hide_sys_dbversion';"))
    End Sub

    <Fact>
    Public Sub ExecSQLFile_StopsAtAFailingStatementUnlessQuiet()
        newInstall()
        ' The @quiet@ failure is passed over, 'a' is inserted, and the next failing statement has
        ' no prefix, so the run stops with 0 and 'b' is never inserted.
        Assert.Equal(0, runScript("@quiet@insert into nosuchtable values(1);" & vbCrLf &
            "insert into tasks (taskid) values('a');" & vbCrLf & "insert into nosuchtable values(1);" & vbCrLf &
            "insert into tasks (taskid) values('b');" & vbCrLf))
        Assert.Equal("a", Sql(dir, "select group_concat(taskid) from tasks;"))
    End Sub

    <Fact>
    Public Sub ExecSQLFile_RestoresDeletedTasks()
        newInstall()
        ' The @undeltasks@ condition fx='start_backup' matches this row, so it is moved back into
        ' tasks.
        Sql(dir, "insert into deltasks (taskid,aufgabe,fx) values('1','Sicherung','start_backup');")
        Directory.CreateDirectory(Path.Combine(dir, "log"))
        ' The log entry falls inside the 2000–2099 range of @restoretasks@ and matches its fx and
        ' name, so the task " Abfrage" is recreated, keeping the leading space.
        File.WriteAllText(Path.Combine(dir, "log", "Debug_20240101.log"),
            "10:00:00" & vbTab & "SYSTEM" & vbTab & "delete old Task: Abfrage,7,9,start_finon" & vbCrLf)
        Assert.Equal(-1, runScript("@undeltasks@fx='start_backup';" & vbCrLf &
            "@restoretasks@01.01.2000|31.12.2099|start_finon| Abfrage;" & vbCrLf & "select 1;" & vbCrLf))
        ' Ordering by fx puts start_backup before start_finon; both restored tasks come back in
        ' state 'warten'.
        Assert.Equal("Sicherung,start_backup,warten| Abfrage,start_finon,warten",
            Sql(dir, "select group_concat(aufgabe || ',' || fx || ',' || state, '|') from (select * from tasks order by fx);"))
    End Sub

    <Fact>
    Public Sub Connect_FailsWithoutDatabase()
        Ghostpfad = dir
        ' dir was never created, so no database is found and connect returns False.
        Assert.False(New sqlApp().connect())
    End Sub

    ' ZenvaTor runs as the README starts it; TallaRio, started as ZenvaTor's startUpdateSvc starts it, stops ZenvaTor,
    ' copies the new file over the install folder, runs the scripts (a failing one is kept), reports the outcome to the
    ' support stand-in, starts ZenvaTor again and stops itself.
    <Theory, InlineData(False), InlineData(True)>
    Public Sub Update_StopsZenvaTor_AppliesFileAndScript_ReportsStatus_StartsZenvaTorAgain(failing As Boolean)
        Dim app = dir
        Dim setup = Path.Combine(app, "Setup")
        ' Layout puts TallaRio.exe and its config only under Setup/, so the running TallaRio
        ' copies Setup/update over the install folder, as in a real update.
        Layout(bin, app)
        File.WriteAllText(Path.Combine(app, "readme.txt"), "alt")
        File.WriteAllText(Path.Combine(setup, "update", "readme.txt"), "neu")
        File.WriteAllText(Path.Combine(setup, "update", "001.sql"), "version:2;" & vbCrLf & "update settings set entry='2' where ekey='hide_sys_dbversion';" & vbCrLf)
        ' With failing, 002.sql raises the version to 3 through a statement on a missing table; it
        ' must fail and stay behind.
        If failing Then File.WriteAllText(Path.Combine(setup, "update", "002.sql"), "version:3;" & vbCrLf & "insert into nosuchtable values(1);" & vbCrLf)
        File.WriteAllText(Path.Combine(setup, "setup.xml"), "<setup><settings><AppID>A1</AppID><AppVersion>2.0</AppVersion><DBVersion>2</DBVersion><License>L-1</License></settings></setup>")
        Dim port = FreePort(), cfg = Path.Combine(setup, "TallaRio.exe.config")
        ' The support endpoint in TallaRio's config is moved from port 1335 to the free port where
        ' the SupportServer below listens.
        File.WriteAllText(cfg, File.ReadAllText(cfg).Replace("127.0.0.1:1335/", "127.0.0.1:" & port & "/"))
        StandIns.Main.OutDir = Path.Combine(app, "out")
        Dim support As New StandIns.SupportServer(port)
        support.Start()
        Dim zLock = Path.Combine(app, "ZenvaTor.lock"), tLock = Path.Combine(app, "TallaRio.lock")
        ' Splitting each Start_*.log on " gestartet." yields one piece more than there are
        ' matches, so the sum is 1 after ZenvaTor's first start and 2 after TallaRio restarts it.
        Dim started = Function() Directory.GetFiles(Path.Combine(app, "log"), "Start_*.log").Sum(Function(f) File.ReadAllText(f).Split({" gestartet."}, StringSplitOptions.None).Length - 1)
        Dim zPid = 0
        Try
            StartService(zLock, Path.Combine(app, "ZenvaTor.exe"))
            Assert.True(WaitFor(Function() Directory.Exists(Path.Combine(app, "log")) AndAlso started() = 1, 60), "ZenvaTor did not start")
            ' The first process id is kept so the restart can be shown to be a new process.
            zPid = CInt(File.ReadAllText(zLock))

            StartService(tLock, Path.Combine(setup, "TallaRio.exe"))
            Assert.True(WaitFor(Function() File.Exists(tLock), 10))
            ' The lock file appears while TallaRio runs and is gone once it has stopped itself;
            ' 150 s covers stopping ZenvaTor, copying, scripts, the report and the restart.
            Assert.True(WaitFor(Function() Not File.Exists(tLock), 150), "TallaRio did not stop itself")

            Assert.Equal("neu", File.ReadAllText(Path.Combine(app, "readme.txt")))
            ' Every processed file is removed from Setup/update; only the failing 002.sql is left
            ' when failing is True.
            Assert.Equal(If(failing, {"002.sql"}, New String() {}), Directory.GetFiles(Path.Combine(setup, "update")).Select(AddressOf Path.GetFileName))
            ' The leaf elements of the single status report become a name→value map, so nesting in
            ' the XML doesn't matter.
            Dim c = XDocument.Load(Directory.GetFiles(Path.Combine(app, "out", "support"), "updateStatus_*.xml").Single()).Descendants().
                Where(Function(e) Not e.HasElements).ToDictionary(Function(e) e.Name.LocalName, Function(e) e.Value)
            Assert.Equal({"A1", "2.0", "2", "L-1", If(failing, "failed", "success")}, {c("AppID"), c("AppVersion"), c("DBVersion"), c("License"), c("Message")})
            Assert.StartsWith(Environment.MachineName & ";", c("TList"))
            ' The version is '2' in both cases: 001.sql applied, and 002.sql failed before raising
            ' it to 3.
            Assert.Equal("2", Sql(dir, "select entry from settings where ekey='hide_sys_dbversion';"))
            Assert.True(WaitFor(Function() started() = 2, 30), "ZenvaTor was not started again")
            Assert.NotEqual(zPid, CInt(File.ReadAllText(zLock)))
        Finally
            ' Cleanup runs even when an assertion fails; StopService returns at once when a lock
            ' file is missing or its process has already ended.
            support.Stop()
            StopService(tLock)
            StopService(zLock)
        End Try
    End Sub
End Class
