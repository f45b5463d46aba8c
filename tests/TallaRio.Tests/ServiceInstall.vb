Imports System.IO

' An install folder laid out from a test's bin, and its services run as the README runs them (also linked into WelteVo.Tests).
Friend Module ServiceInstall
    ' app/ gets the programs (TallaRio only in Setup/, with an empty Setup/update/), the web root's Cassini and a database
    ' from the shipped schema with the settings ZenvaTor needs to start, on free ports.
    Friend Sub Layout(bin As String, app As String)
        Directory.CreateDirectory(Path.Combine(app, "Soap", "bin"))
        Dim setup = File.Exists(Path.Combine(bin, "TallaRio.exe"))
        If setup Then Directory.CreateDirectory(Path.Combine(app, "Setup", "update"))
        For Each f In Directory.GetFiles(bin)
            Dim n = Path.GetFileName(f)
            If n Like "bmdghost.gdb*" Then Continue For
            If Not n Like "TallaRio.exe*" Then File.Copy(f, Path.Combine(app, n))
            If setup Then File.Copy(f, Path.Combine(app, "Setup", n))
        Next
        File.Copy(Path.Combine(bin, "Cassini.dll"), Path.Combine(app, "Soap", "bin", "Cassini.dll"))
        MakeDb(app, "insert into settings (ekey,entry,crypt) values('hide_sys_dbversion','1',0);")
        For Each s In {"sys_email_absender|ghost@localhost", "sys_smtp_user|ghost", "sys_smtp_server|127.0.0.1", "sys_update_notifyadmin|admin@localhost",
                       "sys_soapservice_port|" & FreePort(), "sys_message_port|" & FreePort(), "sys_NTCS_SOAP_Service|127.0.0.1:" & FreePort(),
                       "sys_internet_ping|127.0.0.1", "sys_internetcheck|nein", "sys_autoupdate|nein"}
            Sql(app, "insert into settings (ekey,entry,crypt) values('" & s.Replace("|", "','") & "',0);")
        Next
    End Sub

    ' The README's start command.
    Friend Sub StartService(lockFile As String, exe As String)
        Dim psi As New ProcessStartInfo("mono-service", "-l:" & lockFile & " -d:" & Path.GetDirectoryName(exe) & " " & exe)
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Process.Start(psi).WaitForExit()
    End Sub

    ' The README's stop command (kill $(cat lock)); waits for the service's process to end.
    Friend Sub StopService(lockFile As String)
        Dim pid = If(File.Exists(lockFile), CInt(Val(File.ReadAllText(lockFile))), 0)
        If pid = 0 OrElse Not Directory.Exists("/proc/" & pid) Then Return
        Process.Start("kill", "-TERM " & pid).WaitForExit()
        WaitFor(Function() Not Directory.Exists("/proc/" & pid), 30)
    End Sub

    Friend Function WaitFor(cond As Func(Of Boolean), secs As Integer) As Boolean
        Dim endWait = Now.AddSeconds(secs)
        Do Until cond()
            If Now > endWait Then Return False
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function
End Module
