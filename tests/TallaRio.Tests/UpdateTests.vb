Imports System.IO
Imports System.Linq
Imports Mono.Data.Sqlite
Imports Xunit

Public Class UpdateTests
    Implements IDisposable
    Private ReadOnly bin As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "tallario_" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
    End Sub

    ' The temp folder gets a database made from the shipped schema.
    Private Sub newInstall()
        Directory.CreateDirectory(dir)
        sql(File.ReadAllText(Path.Combine(bin, "bmdghost.sql")) & "insert into settings (ekey,entry,crypt) values('hide_sys_dbversion','1',0);")
    End Sub

    Private Function sql(cmdText As String) As Object
        Using con As New SqliteConnection("Data Source=" & Path.Combine(dir, "bmdghost.gdb") & ";Journal Mode=WAL")
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = cmdText
                Return If(cmdText.StartsWith("select"), cmd.ExecuteScalar(), cmd.ExecuteNonQuery())
            End Using
        End Using
    End Function

    ' Runs a script through 004's sqlApp against the database in dir.
    Private Function runScript(script As String) As Integer
        Ghostpfad = dir
        File.WriteAllText(Path.Combine(dir, "test.sql"), script)
        Dim app As New sqlApp
        Assert.True(app.connect())
        Try
            Return app.execSQLFile(Path.Combine(dir, "test.sql"))
        Finally
            app.disconnect()
        End Try
    End Function

    <Fact>
    Public Sub ExecSQLFile_RunsStatementsWithPlaceholders()
        newInstall()
        Assert.Equal(-1, runScript("version:2;" & vbCrLf &
            "insert into tasks (taskid,aufgabe,start,state) values('{TaskID}','Neu',{DT},'warten');" & vbCrLf &
            "update settings set entry='2' where ekey='hide_sys_dbversion';" & vbCrLf))
        Assert.Equal(1L, sql("select count(*) from tasks where aufgabe='Neu' and taskid<>'{TaskID}' and date(start)=date('now','localtime');"))
        Assert.Equal("2", sql("select entry from settings where ekey='hide_sys_dbversion';"))
    End Sub

    <Fact>
    Public Sub ExecSQLFile_SkipsAScriptOfAnAppliedVersion()
        newInstall()
        sql("update settings set entry='3' where ekey='hide_sys_dbversion';")
        Assert.Equal(-1, runScript("version:2;" & vbCrLf & "insert into tasks (taskid) values('a');" & vbCrLf))
        Assert.Equal(0L, sql("select count(*) from tasks;"))
    End Sub

    <Fact>
    Public Sub ExecSQLFile_StopsAtAFailingStatementUnlessQuiet()
        newInstall()
        Assert.Equal(0, runScript("@quiet@insert into nosuchtable values(1);" & vbCrLf &
            "insert into tasks (taskid) values('a');" & vbCrLf & "insert into nosuchtable values(1);" & vbCrLf &
            "insert into tasks (taskid) values('b');" & vbCrLf))
        Assert.Equal("a", sql("select group_concat(taskid) from tasks;"))
    End Sub

    <Fact>
    Public Sub ExecSQLFile_RestoresDeletedTasks()
        newInstall()
        sql("insert into deltasks (taskid,aufgabe,fx) values('1','Sicherung','start_backup');")
        Directory.CreateDirectory(Path.Combine(dir, "log"))
        File.WriteAllText(Path.Combine(dir, "log", "Debug_20240101.log"),
            "10:00:00" & vbTab & "SYSTEM" & vbTab & "delete old Task: Abfrage,7,9,start_finon" & vbCrLf)
        Assert.Equal(-1, runScript("@undeltasks@fx='start_backup';" & vbCrLf &
            "@restoretasks@01.01.2000|31.12.2099|start_finon| Abfrage;" & vbCrLf & "select 1;" & vbCrLf))
        Assert.Equal("Sicherung,start_backup,warten| Abfrage,start_finon,warten",
            sql("select group_concat(aufgabe || ',' || fx || ',' || state, '|') from (select * from tasks order by fx);"))
    End Sub

    <Fact>
    Public Sub Connect_FailsWithoutDatabase()
        Ghostpfad = dir
        Assert.False(New sqlApp().connect())
    End Sub

    ' The README's start command.
    Private Sub startService(lockFile As String, exe As String)
        Dim psi As New ProcessStartInfo("mono-service", "-l:" & lockFile & " -d:" & Path.GetDirectoryName(exe) & " " & exe)
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Process.Start(psi).WaitForExit()
    End Sub

    Private Function waitFor(cond As Func(Of Boolean), secs As Integer) As Boolean
        Dim endWait = Now.AddSeconds(secs)
        Do Until cond()
            If Now > endWait Then Return False
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function

    Private Function freePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        freePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    ' ZenvaTor runs as the README starts it; TallaRio, started as ZenvaTor's startUpdateSvc starts it, stops ZenvaTor,
    ' copies the new file over the install folder, runs the script, starts ZenvaTor again and stops itself.
    <Fact>
    Public Sub Update_StopsZenvaTor_AppliesFileAndScript_StartsZenvaTorAgain()
        newInstall()
        Dim app = dir
        Dim setup = Path.Combine(app, "Setup")
        Directory.CreateDirectory(Path.Combine(setup, "update"))
        Directory.CreateDirectory(Path.Combine(app, "Soap", "bin"))
        For Each f In Directory.GetFiles(bin)
            File.Copy(f, Path.Combine(app, Path.GetFileName(f)))
            File.Copy(f, Path.Combine(setup, Path.GetFileName(f)))
        Next
        File.Copy(Path.Combine(bin, "Cassini.dll"), Path.Combine(app, "Soap", "bin", "Cassini.dll"))
        For Each s In {"sys_email_absender|ghost@localhost", "sys_smtp_user|ghost", "sys_smtp_server|127.0.0.1", "sys_update_notifyadmin|admin@localhost",
                       "sys_soapservice_port|" & freePort(), "sys_message_port|" & freePort(), "sys_NTCS_SOAP_Service|127.0.0.1:" & freePort(),
                       "sys_internet_ping|127.0.0.1", "sys_internetcheck|nein", "sys_autoupdate|nein"}
            sql("insert into settings (ekey,entry,crypt) values('" & s.Replace("|", "','") & "',0);")
        Next
        File.WriteAllText(Path.Combine(app, "readme.txt"), "alt")
        File.WriteAllText(Path.Combine(setup, "update", "readme.txt"), "neu")
        File.WriteAllText(Path.Combine(setup, "update", "001.sql"), "version:2;" & vbCrLf & "update settings set entry='2' where ekey='hide_sys_dbversion';" & vbCrLf)
        Dim zLock = Path.Combine(app, "ZenvaTor.lock"), tLock = Path.Combine(app, "TallaRio.lock")
        Dim started = Function() Directory.GetFiles(Path.Combine(app, "log"), "Start_*.log").Sum(Function(f) File.ReadAllText(f).Split({" gestartet."}, StringSplitOptions.None).Length - 1)
        Dim zPid = 0
        Try
            startService(zLock, Path.Combine(app, "ZenvaTor.exe"))
            Assert.True(waitFor(Function() Directory.Exists(Path.Combine(app, "log")) AndAlso started() = 1, 60), "ZenvaTor did not start")
            zPid = CInt(File.ReadAllText(zLock))

            startService(tLock, Path.Combine(setup, "TallaRio.exe"))
            Assert.True(waitFor(Function() File.Exists(tLock), 10))
            Assert.True(waitFor(Function() Not File.Exists(tLock), 150), "TallaRio did not stop itself")

            Assert.Equal("neu", File.ReadAllText(Path.Combine(app, "readme.txt")))
            Assert.Empty(Directory.GetFiles(Path.Combine(setup, "update")))
            Assert.Equal("2", sql("select entry from settings where ekey='hide_sys_dbversion';"))
            Assert.True(waitFor(Function() started() = 2, 30), "ZenvaTor was not started again")
            Assert.NotEqual(zPid, CInt(File.ReadAllText(zLock)))
        Finally
            If File.Exists(zLock) Then zPid = CInt(File.ReadAllText(zLock))
            If zPid > 0 AndAlso Directory.Exists("/proc/" & zPid) Then Process.Start("kill", "-TERM " & zPid).WaitForExit()
            waitFor(Function() Not File.Exists(zLock), 30)
        End Try
    End Sub
End Class
