Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Linq

' Stand-in for the Windows service control manager behind System.ServiceProcess.ServiceController (Mono does
' not implement it). A service here is a program run by mono-service from the install folder:
'   mono-service -l:<install>/<ServiceName>.lock -d:<folder of the exe> <folder of the exe>/<ServiceName>.exe
' ZenvaTor<ext>.exe lies in the install folder, TallaRio<ext>.exe in its Setup folder. mono-service writes its
' process id into the lock file and removes the file when it ends. While that process lives the service is
' StartPending, and Running once mono-service listens for SIGTERM (it does so when OnStart has returned).
' A service with no lock file (or no program) reports Stopped. ServiceControllerStatus is the framework's.
Namespace Global.System.ServiceProcess
    Friend Class ServiceController
        Inherits Component

        Public Property ServiceName As String

        ' The install folder: the folder of the running program, or the parent of its Setup folder.
        Private Shared Function installDir() As String
            Dim dir = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
            If Path.GetFileName(dir).ToLower() = "setup" Then dir = Path.GetDirectoryName(dir)
            Return dir
        End Function

        Private Function lockFile() As String
            Return Path.Combine(installDir(), ServiceName & ".lock")
        End Function

        ' Id of the mono-service process that runs this service, 0 if none.
        Private Function servicePid() As Integer
            Try
                Dim pid = CInt(Val(File.ReadAllText(lockFile())))
                If pid > 0 AndAlso File.ReadAllText("/proc/" & pid & "/cmdline").Contains(ServiceName & ".exe") Then Return pid
            Catch ex As IOException
            End Try
            Return 0
        End Function

        ' Read afresh on every call, so Refresh has nothing to reload.
        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Try
                    ' SigCgt: mask of the signals the process catches; bit 14 is SIGTERM.
                    Dim sigCgt = File.ReadAllLines("/proc/" & servicePid() & "/status").First(Function(l) l.StartsWith("SigCgt:"))
                    Return If((Convert.ToInt64(sigCgt.Substring(7).Trim(), 16) And &H4000L) <> 0, ServiceControllerStatus.Running, ServiceControllerStatus.StartPending)
                Catch ex As IOException
                    Return ServiceControllerStatus.Stopped
                End Try
            End Get
        End Property

        Public Sub Refresh()
        End Sub

        Public Sub Close()
        End Sub

        Public Sub Start()
            Dim exe = Path.Combine(installDir(), ServiceName & ".exe")
            If Not File.Exists(exe) Then exe = Path.Combine(installDir(), "Setup", ServiceName & ".exe")
            If ServiceName = "" OrElse Not File.Exists(exe) Then Throw New InvalidOperationException("Service " & ServiceName & " was not found.")
            ' mono-service won't start over a lock file left by a process that ended without its OnStop.
            If servicePid() = 0 AndAlso File.Exists(lockFile()) Then File.Delete(lockFile())
            Dim psi As New ProcessStartInfo("mono-service", "-l:" & lockFile() & " -d:" & Path.GetDirectoryName(exe) & " " & exe)
            psi.UseShellExecute = False
            psi.EnvironmentVariables("MONO_IOMAP") = "all"
            Process.Start(psi).WaitForExit()
        End Sub

        ' SIGTERM makes mono-service run the service's OnStop (once its OnStart is done); waits up to 60 s each,
        ' for the end of another process only.
        Public Sub [Stop]()
            Dim pid = servicePid()
            If pid = 0 Then Return
            Dim endWait = Now.AddSeconds(60)
            Do While Status = ServiceControllerStatus.StartPending AndAlso Now < endWait
                Threading.Thread.Sleep(100)
            Loop
            Process.Start("kill", "-TERM " & pid).WaitForExit()
            If pid = Process.GetCurrentProcess().Id Then Return
            endWait = Now.AddSeconds(60)
            Do While servicePid() = pid AndAlso Now < endWait
                Threading.Thread.Sleep(100)
            Loop
        End Sub
    End Class
End Namespace
