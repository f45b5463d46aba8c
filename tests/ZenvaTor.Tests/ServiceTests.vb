Imports System.IO
Imports System.Threading
Imports Xunit

' The service as installed: the built program copied into a temp install folder (database from the schema) and run by
' mono-service; messages go to it as PelnoLia sends them (DES with the system key, Base64, a datagram to sys_message_port).
Public Class ServiceTests
    Implements IDisposable
    ''' <summary>
    ''' Each instance installs into its own temp folder; Dispose deletes it.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "svc" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' mono-service keeps the service's process id in this lock file. The tests read the pid from
    ''' it and take its absence as the end of the service.
    ''' </summary>
    Private ReadOnly lockFile As String = Path.Combine(dir, "ZenvaTor.lock")
    ''' <summary>
    ''' Both ports are picked once per instance. msgPort goes into the settings and is also the
    ''' target of every datagram Send sends.
    ''' </summary>
    Private ReadOnly ntcsPort As Integer = FreePort(), msgPort As Integer = FreePort()
    Private ReadOnly srv As New StandIns.NtcsServer(ntcsPort)

    Public Sub New()
        ' Soap/bin is created first so that Cassini.dll can be copied there as well.
        Directory.CreateDirectory(Path.Combine(dir, "Soap", "bin"))
        For Each f In Directory.GetFiles(getAppPath())
            Dim n = Path.GetFileName(f)
            ' Only libraries, files whose names start with ZenvaTor.exe and the schema script are
            ' copied from the test's own program folder.
            If n.EndsWith(".dll") OrElse n.StartsWith("ZenvaTor.exe") OrElse n = "bmdghost.sql" Then File.Copy(f, Path.Combine(dir, n))
        Next
        File.Copy(Path.Combine(dir, "Cassini.dll"), Path.Combine(dir, "Soap", "bin", "Cassini.dll"))
        ' The database is built in the install folder, the same folder that is passed to
        ' mono-service with -d.
        MakeDb(dir)
        StandIns.Main.OutDir = dir
        srv.Start()
    End Sub

    ''' <summary>
    ''' required adds the mail and admin settings. Without them the service refuses to start, as the
    ''' last test checks.
    ''' </summary>
    Private Sub Install(required As Boolean)
        ' A free SOAP port, the message port, the internet check turned off, and the accounting
        ' server's address and login.
        Dim s As New List(Of String) From {"sys_message_port|" & msgPort, "sys_soapservice_port|" & FreePort(), "sys_internetcheck|nein",
            "sys_NTCS_SOAP_Service|127.0.0.1:" & ntcsPort, "NTCS_Benutzer|ghost", "NTCS_Kennwort|Ghost-2024"}
        If required Then s.AddRange({"sys_email_absender|ghost@example.org", "sys_smtp_user|ghost", "sys_smtp_server|127.0.0.1", "sys_update_notifyadmin|admin@example.org"})
        For Each kv In s
            ' Settings are inserted by SQL because this class never sets up dbGHOST.
            Sql(dir, "insert into settings (ekey,entry,crypt) values(?,?,0);", kv.Split("|"c)(0), kv.Split("|"c)(1))
        Next
        ' -l names the lock file and -d the working folder. WaitForExit waits only for the
        ' launcher; the tests then poll the logs and the lock file for the service itself.
        Dim psi As New ProcessStartInfo("mono-service", $"-l:{lockFile} -d:{dir} {dir}/ZenvaTor.exe") With {.UseShellExecute = False}
        ' MONO_IOMAP=all lets Mono resolve Windows-style paths and file-name case on Linux.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Process.Start(psi).WaitForExit()
    End Sub

    Private Function Log(name As String) As String
        Dim d = Path.Combine(dir, "log")
        ' Joins every log file whose name starts with the given prefix and an underscore. It
        ' returns an empty string while the log folder does not exist, so polling can begin before
        ' the service writes anything.
        Return If(Directory.Exists(d), String.Concat(Directory.GetFiles(d, name & "_*.log").Select(Function(f) File.ReadAllText(f))), "")
    End Function

    Private Function Alive() As Boolean
        ' Looks through /proc for a process whose command line holds the installed program's path.
        Return Directory.GetDirectories("/proc").Any(Function(p)
                                                         Try
                                                             Return File.ReadAllText(p & "/cmdline").Contains(dir & "/ZenvaTor.exe")
                                                         Catch ex As Exception
                                                             ' A process that ends or cannot be read during the
                                                             ' scan counts as no match.
                                                             Return False
                                                         End Try
                                                     End Function)
    End Function

    Private Shared Function WaitFor(cond As Func(Of Boolean), secs As Integer) As Boolean
        Dim till = Now.AddSeconds(secs)
        ' The condition is tested before the deadline. So a condition that already holds returns
        ' True at once, and False comes only after secs have passed with the condition still
        ' false.
        Do Until cond()
            If Now > till Then Return False
            Thread.Sleep(200)
        Loop
        Return True
    End Function

    ' As PelnoLia's SOAP.encrypt19 and enableTaskprocessing/execSQL send it.
    Private Sub Send(msg As String)
        ' decrypt99 turns this fixed string into the DES key used below.
        Dim key = New GHCrypt99().decrypt99("7CA0E5E2B2D352D0B26069797B3809084A", "PelnoLia", True)
        Using udp As New Tiny.UDP.TinyServer With {.ClientPort = msgPort, .Encode = Tiny.UDP.EncodingType.ASCII}
            ' The message is DES-encrypted with that key and sent as Base64 text in an ASCII
            ' datagram to msgPort.
            udp.SendMessage(New Encryption.Symmetric(Encryption.Symmetric.Provider.DES, True).Encrypt(New Encryption.Data(msg), New Encryption.Data(key)).Base64)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' If the lock file is still there, its pid is killed outright so that no service process
        ' outlives the test folder.
        If File.Exists(lockFile) Then Process.Start("kill", "-KILL " & File.ReadAllText(lockFile).Trim()).WaitForExit()
        srv.Stop()
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub Service_RunsTasksPausesOnStopTasksAndEndsOnSigterm()
        Install(True)
        ' Start-up may take up to a minute. On failure, both logs are shown in the assertion
        ' message.
        Assert.True(WaitFor(Function() Log("Start").Contains("gestartet."), 60), Log("Start") & Log("Debug"))
        Dim pid = File.ReadAllText(lockFile).Trim()
        ' After the SQL comes a pipe and the task id again; {0} fills in the same id in both
        ' places.
        Dim ins = "insert into tasks (taskid,repeat,start,orgstart,aufgabe,ausgabe,fx,state,taskstate,errorcode,progress,quelle) values('{0}',0,Now(),Now(),'Einstellungen','','start_readsettings','warten',1,0,0,'soap')|{0}"
        Send("EXECSQL|PelnoLia|" & String.Format(ins, "1"))
        ' Task 1 must finish with taskstate 3 within 40 seconds. 3L matches the Long the query
        ' returns.
        Assert.True(WaitFor(Function() 3L.Equals(Sql(dir, "select taskstate from tasks where taskid='1' and state='beendet';")), 40))
        Thread.Sleep(1000)
        Send("STOPTASKS|PelnoLia|")
        Send("EXECSQL|PelnoLia|" & String.Format(ins, "2"))
        ' Seven seconds with task 2 still waiting show that STOPTASKS paused the queue, while
        ' Alive confirms the process kept running.
        Thread.Sleep(7000)
        Assert.Equal("warten", Sql(dir, "select state from tasks where taskid='2';"))
        Assert.True(Alive())
        ' SIGTERM must end the service and leave no lock file.
        Process.Start("kill", "-TERM " & pid).WaitForExit()
        Assert.True(WaitFor(Function() Not File.Exists(lockFile) AndAlso Not Alive(), 20))
    End Sub

    <Fact>
    Public Sub Service_EndsItselfWhenReReadSettingsLackARequiredOne()
        Install(True)
        Assert.True(WaitFor(Function() Log("Start").Contains("gestartet."), 60))
        ' Blanking the SMTP server leaves a required setting empty. The running service only
        ' notices when it re-reads its settings.
        Sql(dir, "update settings set entry='' where ekey='sys_smtp_server';")
        ' A start date in the past makes the re-read task due on the next pass.
        Sql(dir, "insert into tasks (taskid,repeat,start,orgstart,fx,state,taskstate) values('1',0,'2020-01-01 00:00:00','2020-01-01 00:00:00','start_readsettings','warten',1);")
        ' The service ends itself within 30 seconds, and its lock file goes with it.
        Assert.True(WaitFor(Function() Not File.Exists(lockFile) AndAlso Not Alive(), 30))
        Assert.Contains("wird beendet", Log("Debug"))
    End Sub

    <Fact>
    Public Sub Service_RefusesToStartWithoutTheRequiredSettings()
        Install(False)
        ' Start-up is aborted, no lock file remains and no process keeps running.
        Assert.True(WaitFor(Function() Log("Start").Contains("Start abgebrochen") AndAlso Not File.Exists(lockFile) AndAlso Not Alive(), 60))
        Assert.Contains("Pflicht-Einstellungen", Log("Debug"))
    End Sub
End Class

' The queue's own jobs, run by appFX.processTasks as the service's timer runs it, on a database made from the schema.
Public Class QueueJobTests
    Implements IDisposable
    ''' <summary>
    ''' Each instance gets its own folder and a free port for NtcsServer.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "queue" & Guid.NewGuid.ToString("N"))
    Private ReadOnly port As Integer = FreePort()
    Private ReadOnly srv As New StandIns.NtcsServer(port)

    Public Sub New()
        Directory.CreateDirectory(dir)
        StandIns.Main.OutDir = dir
        MakeDb(dir)
        system_crypt_key = "TestKey4711"
        dbGHOST = New sqlApp With {.connectionString = "Data Source=" & dir & "\bmdghost.gdb;Provider=Microsoft.Jet.OLEDB.4.0"}
        ' With these settings getMainSettings returns True. The internet check is off, and the
        ' accounting server's address and login are set.
        For Each s In {"sys_email_absender|ghost@example.org", "sys_smtp_user|ghost", "sys_smtp_server|127.0.0.1", "sys_update_notifyadmin|admin@example.org",
                "sys_internetcheck|nein", "sys_NTCS_SOAP_Service|127.0.0.1:" & port, "NTCS_Benutzer|ghost", "NTCS_Kennwort|Ghost-2024"}
            dbGHOST.saveSetting(Split(s, "|")(0), Split(s, "|")(1))
        Next
        Assert.True(dbGHOST.getMainSettings())
        GhostLic = New GhostLicenceInfo
        srv.Start()
        NTCS = New BMDNTCSSOAP.IBMDSOAPGhostservice With {.Url = "http://127.0.0.1:" & port & "/soap/IBMDSOAPGhost"}
    End Sub

    Private Shared Function Ago(days As Integer) As String
        ' A timestamp the given number of days back, in a sortable format that does not depend on
        ' the machine's culture, for the date columns below.
        Return Now.AddDays(-days).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        srv.Stop()
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub ReadSettingsTask_RereadsSettingsAndStoresTheCustomerNumber()
        Assert.True(ntcs_login())
        ' -1 makes it visible whether the re-read stores the customer number again.
        GhostLic.CustomerNumber = -1
        dbGHOST.saveSetting("sys_smtp_port", "2626")
        ' The host is switched to localhost, so the test can see the client URL rebuilt from the
        ' setting.
        dbGHOST.saveSetting("sys_NTCS_SOAP_Service", "localhost:" & port)
        Dim id = add2TaskList({"warten", 0, Now, "Einstellungen", ""}, "start_readsettings")
        ' One pass of the queue, as the service's timer starts it.
        Call New appFX().processTasks()
        Assert.Equal("beendet", Sql(dir, $"select state from tasks where taskid='{id}';"))
        Assert.Equal("2626", sys_smtp_port)
        Assert.Equal("47110", dbGHOST.getSetting("hide_sys_customerid"))
        Assert.Equal("http://localhost:" & port & "/soap/IBMDSOAPGhost", NTCS.Url)
    End Sub

    <Fact>
    Public Sub ProcessTasks_PassesOverATaskWhoseDetailsCannotBeRead()
        ' This row leaves aufgabe, ausgabe and taskstate unset, so its details cannot be read and
        ' the pass must leave it waiting.
        Sql(dir, "insert into tasks (taskid,repeat,start,orgstart,fx,state) values('1',0,'2020-01-01 00:00:00','2020-01-01 00:00:00','start_readsettings','warten');")
        ' The pass runs on a background thread, so a hang fails the 30-second Join instead of
        ' blocking the test run.
        Dim run As New Threading.Thread(Sub() Call New appFX().processTasks()) With {.IsBackground = True}
        run.Start()
        Assert.True(run.Join(30000))
        Assert.Equal("warten", Sql(dir, "select state from tasks where taskid='1';"))
    End Sub

    <Fact>
    Public Sub WaitForNtcsTask_EndsOnceTheServerAnswers()
        ' Queues the wait task. NtcsServer is already answering, so a single pass finishes it.
        Task_waitForNTCS()
        Call New appFX().processTasks()
        Assert.Equal("Verbindung zum NTCS SOAP Dienst erfolgreich wiederhergestellt!", Sql(dir, "select ausgabe from tasks where fx='start_waitforntcs' and state='beendet';"))
    End Sub

    <Fact>
    Public Sub UpdateCheckTask_IsAddedOnceWhenMissing()
        Call New appFX().processTasks()
        Call New appFX().processTasks()
        ' Two passes leave one update-check task, so the second pass sees the task the first one
        ' added.
        Assert.Equal(1L, Sql(dir, "select count(*) from tasks where fx='start_update_check';"))
        ' It is a repeating, waiting task that starts within the next hour.
        Dim start As Date = Sql(dir, "select start from tasks where fx='start_update_check' and repeat=1 and state='warten';")
        Assert.InRange(start, Now, Now.AddHours(1))
    End Sub

    <Fact>
    Public Sub UpdateCheckCleanup_RemovesOldRowsOncePerDay()
        ' Errors and saved hashes are 8 versus 1 day old, and deleted tasks 50 versus 40 days, so
        ' the cut-offs lie between these ages.
        Sql(dir, $"insert into errors (dt,source,description) values('{Ago(8)}','t','alt'),('{Ago(1)}','t','neu');" &
            $"insert into savedmd5 (typ,md5,dt) values('FOPW','alt','{Ago(8)}'),('FOPW','neu','{Ago(1)}');" &
            $"insert into deltasks (taskid,closedat) values('alt','{Ago(50)}'),('neu','{Ago(40)}');")
        GhostCleanup()
        Assert.Equal("neu", Sql(dir, "select group_concat(description) from errors where source='t';"))
        Assert.Equal("neu", Sql(dir, "select group_concat(md5) from savedmd5;"))
        Assert.Equal("neu", Sql(dir, "select group_concat(taskid) from deltasks;"))
        ' The cleanup records today's date as yyyyMMdd.
        Assert.Equal(Format(Now, "yyyyMMdd"), dbGHOST.getSetting("hide_sys_filecleanup"))
        Sql(dir, $"insert into errors (dt,source,description) values('{Ago(9)}','t','alt');")
        ' A second call on the same day finds today's date stored and removes nothing, so the
        ' 9-day-old row stays and two rows remain.
        GhostCleanup()
        Assert.Equal(2L, Sql(dir, "select count(*) from errors where source='t';"))
    End Sub

    <Fact>
    Public Sub SvsReport_IsNotScheduledWhileTheLicenceIsRefused()
        ' Connecting reads the licences, all of which NtcsServer refuses.
        Assert.True(ConnectNTCS(False))
        ' An idle init task dated a day back, with taskstate 5.
        Sql(dir, $"insert into tasks (taskid,start,fx,state,taskstate) values('9','{Ago(1)}','svs_cockpit_init;','idle',5);")
        Call New appFX().processTasks()
        Assert.False(GhostLic.IsSVSLicenced)
        ' No report task is created, and the init task stays idle.
        Assert.Equal(0L, Sql(dir, "select count(*) from tasks where fx='svs_cockpit_report';"))
        Assert.Equal("idle", Sql(dir, "select state from tasks where taskid='9';"))
    End Sub
End Class
