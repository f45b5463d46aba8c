Imports System.IO
Imports WelteVo
Imports Xunit
Imports ZenvaTor

' WelteVo's sqlApp.execSQL asks the ServiceController stand-in whether ZenvaTor runs; the stand-in looks for the service beside
' the running WelteVo.exe. So the writes run in an application domain whose program folder is an install folder (its
' WelteVo.exe and ZenvaTor.exe load from there, as in the installed admin program), where ZenvaTor runs by the README command.
Public Class ServiceControlTests
    Implements IDisposable
    Private ReadOnly app As String = Path.Combine(Path.GetTempPath(), "svcctl_" & Guid.NewGuid().ToString("N"))

    ' The admin program's write, as after its start (system key, message port and database of its folder).
    Public Class InApp
        Inherits MarshalByRefObject
        Public Sub Exec(sql As String)
            system_crypt_key = crypt.decrypt99("7CF0E5E21373F3B0D113086172034A3A12", "WelteVo", True)
            Dim db As New sqlApp
            Assert.True(db.connectSQLL())
            sys_message_port = Val(db.getSetting("sys_message_port"))
            db.execSQL(sql)
            db.disconnect()
        End Sub
    End Class

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(app, True)
    End Sub

    Private Function rows(desc As String) As Long
        Return Sql(app, "select count(*) from errors where source='WelteVo' and description='" & desc & "';")
    End Function

    Private Function log() As String
        Return File.ReadAllText(Directory.GetFiles(Path.Combine(app, "log"), "WelteVo_*.log")(0))
    End Function

    <Fact>
    Public Sub ExecSQL_GoesOverUdpWhileZenvaTorRunsAndDirectAfterItStopped()
        Layout(AppDomain.CurrentDomain.BaseDirectory, app)
        Dim zLock = Path.Combine(app, "ZenvaTor.lock"), ins = "insert into errors (dt,source,description) values(Now(),'WelteVo','{0}');"
        Dim d = AppDomain.CreateDomain("install", Nothing, New AppDomainSetup With {.ApplicationBase = app})
        Try
            StartService(zLock, Path.Combine(app, "ZenvaTor.exe"))
            Assert.True(WaitFor(Function() Directory.Exists(Path.Combine(app, "log")) AndAlso
                                    Directory.GetFiles(Path.Combine(app, "log"), "Start_*.log").Any(Function(f) File.ReadAllText(f).Contains("gestartet.")), 60), "ZenvaTor did not start")
            Dim inApp = CType(d.CreateInstanceAndUnwrap(GetType(InApp).Assembly.FullName, GetType(InApp).FullName), InApp)

            inApp.Exec(String.Format(ins, "udp"))
            Assert.Contains("SQLEXEC msg sending", log())
            Assert.True(WaitFor(Function() rows("udp") = 1, 20), "the service did not execute the write")

            StopService(zLock)
            inApp.Exec(String.Format(ins, "direct"))
            Assert.Contains("SQLEXEC direct db write!", log())
            Assert.Equal(1L, rows("direct"))
        Finally
            AppDomain.Unload(d)
            StopService(zLock)
        End Try
    End Sub
End Class
