Imports System.IO
Imports Xunit
Imports ZenvaTor

' ZenvaTor's startUpdateSvc starts TallaRio through the ServiceController stand-in, which looks for the service beside the
' running ZenvaTor.exe. So it runs in an application domain whose program folder is the install folder (ZenvaTor.exe
' loads from there, as in the service), not in the test's bin.
Public Class StartUpdateSvcTests
    Implements IDisposable
    Private ReadOnly app As String = Path.Combine(Path.GetTempPath(), "startupd_" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(app, True)
    End Sub

    <Fact>
    Public Sub StartUpdateSvc_StartsTallaRioFromSetup()
        Layout(AppDomain.CurrentDomain.BaseDirectory, app)
        File.WriteAllText(Path.Combine(app, "Setup", "update", "readme.txt"), "neu")
        Dim tLock = Path.Combine(app, "TallaRio.lock"), zLock = Path.Combine(app, "ZenvaTor.lock")
        Dim d = AppDomain.CreateDomain("install", Nothing, New AppDomainSetup With {.ApplicationBase = app})
        Try
            d.DoCallBack(AddressOf TaskFX.startUpdateSvc)
            ' It ends its own service (endGhost) only once TallaRio runs.
            Assert.Contains("VALNENEXGhost wird beendet.", File.ReadAllText(Directory.GetFiles(Path.Combine(app, "log"), "Debug_*.log")(0)))
            Assert.True(File.Exists(tLock))
            Assert.True(WaitFor(Function() Not File.Exists(tLock), 120), "TallaRio did not stop itself")
            Assert.Equal("neu", File.ReadAllText(Path.Combine(app, "readme.txt")))
        Finally
            AppDomain.Unload(d)
            StopService(tLock)
            WaitFor(Function() File.Exists(zLock), 20)
            StopService(zLock)
        End Try
    End Sub
End Class
