Imports System.IO
Imports System.ServiceProcess

' The updater's start: mono-service (run from the Setup folder, see README) calls Main, which hands the
' service "TallaRio<ext>" to ServiceBase.Run. Its start runs the update on a thread of its own; the update
' stops this service when it is done.
Public Class TallaRioService
    Inherits ServiceBase

    ' TallaRio's encrypted system key: GHCrypt99.crypt99(<project key>, "TallaRio"), as hex.
    Public Const system_crypt_key_enc As String = "7CE0A5E29233B3D0522029795B18710862"

    Public Shared Sub Main()
        ServiceBase.Run(New TallaRioService)
    End Sub

    Public Sub New()
        ServiceName = "TallaRio" & New update().getASPExt()
    End Sub

    Private updThread As Threading.Thread

    Protected Overrides Sub OnStart(ByVal args() As String)
        ghfx.system_crypt_key = system_crypt_key_enc
        updThread = New Threading.Thread(AddressOf New update().doUpdate)
        updThread.Start()
    End Sub

    ' The update stops this service at its end; mono-service ends the process once OnStop has returned.
    Protected Overrides Sub OnStop()
        updThread.Join()
    End Sub
End Class

Partial Module updfx
    ' One line per message in <install>\log\Update_<date>.log, tab-separated like the Debug logs that
    ' sqlApp.restoreLogDelTasks reads (time, category, message; errors marked FEHLER).
    Public Sub doLogUpd(ByVal msg As String, Optional ByVal src As String = "", Optional ByVal isErr As Boolean = False)
        Try
            Directory.CreateDirectory(Ghostpfad & "\log")
            File.AppendAllText(Ghostpfad & "\log\Update_" & Format(Now, "yyyyMMdd") & ".log", Format(Now, "HH:mm:ss") & vbTab & src & vbTab & msg &
                IIf(isErr, vbTab & "FEHLER", "") & vbNewLine, Text.Encoding.GetEncoding("Windows-1252"))
        Catch ex As Exception
        End Try
    End Sub
End Module
