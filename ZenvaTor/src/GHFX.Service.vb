Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceProcess

' Start of the service: run by mono-service (or the Windows service manager) through Sub Main.
Public Class ZenvaTorService
    Inherits ServiceBase

    Public Sub New()
        ' The name gets getASPExt's suffix, so several installs side by side each register as a
        ' service of their own.
        ServiceName = "ZenvaTor" & getASPExt()
        CanStop = True
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Set before startGhost runs, so the module's code can reach the running service while
        ' starting.
        GhostService = Me
        If Not startGhost() Then
            doStartLog("Start abgebrochen, siehe Debug-Log.", True)
            ' Undoes whatever startGhost had already started before it failed; every step in
            ' stopGhost checks for Nothing first.
            stopGhost()
            ' mono-service ends on an exception from OnStart and removes its lock file (Exit would leave it behind).
            Throw New InvalidOperationException("Start abgebrochen")
        End If
    End Sub

    Protected Overrides Sub OnStop()
        stopGhost()
    End Sub

End Class

Partial Module GHFX
    Public GhostService As ZenvaTorService
    Public TimerTasks As System.Timers.Timer
    Private udpListener As UdpClient
    Private webServer As Cassini.Server
    Const ENCRYPTED_SYSTEM_KEY = "7C40E5033333D3B0A3106959631811201B"

    Public Sub Main()
        ServiceBase.Run(New ZenvaTorService)
    End Sub

    ''' <summary>
    ''' Order matters: the system key must be decrypted before any UDP message can be read, and the
    ''' mandatory settings are checked before the NTCS URL and the ports are built. Any exception is
    ''' logged and becomes False, and OnStart then aborts the start.
    ''' </summary>
    Public Function startGhost() As Boolean
        Try
            system_crypt_key = crypt.decrypt99(ENCRYPTED_SYSTEM_KEY, My.Application.Info.AssemblyName, True)
            GhostLic = New GhostLicenceInfo
            GhostLic.Version = My.Application.Info.Version.ToString
            dbGHOST = New sqlApp
            dbGHOST.initDB()
            If Not dbGHOST.getMainSettings() Then
                doLogErr("Die Pflicht-Einstellungen (Absender, SMTP, Administrator) fehlen.", "Start")
                Return False
            End If
            NTCS.Url = "http://" & sys_NTCS_SOAP_Service & "/soap/IBMDSOAPGhost"
            ' A failed first connection does not abort the start; Task_waitForNTCS is called
            ' instead.
            If Not ConnectNTCS(False) Then Task_waitForNTCS()
            ' Ticks every 5000 ms; enaTasks below switches the tasks on.
            TimerTasks = New System.Timers.Timer(5000)
            AddHandler TimerTasks.Elapsed, AddressOf TimerTasks_Elapsed
            enaTasks(True, True)
            startUDPListener()
            webServer = New Cassini.Server(CInt(sys_soapservice_port), "/", getAppPath() & "\Soap")
            webServer.Start()
            doStartLog("ZenvaTor " & GhostLic.Version & " gestartet.", True)
            Return True
        Catch ex As Exception
            doLogErr("Exception:" + ex.Message, "Start", True)
            Return False
        End Try
    End Function

    Public Sub stopGhost()
        timerActive = False
        If TimerTasks IsNot Nothing Then TimerTasks.Stop()
        ' The local copy lets the field be cleared before Close, which the receive loop depends
        ' on.
        Dim u = udpListener
        udpListener = Nothing ' first, so the receive loop ends quietly on the Close below
        If u IsNot Nothing Then u.Close()
        If webServer IsNot Nothing Then webServer.Stop()
        webServer = Nothing
    End Sub

    ' Messages from the web service and the admin program: "EXECSQL|asm|sql[|taskid]", "STARTTASKS|asm|",
    ' "STOPTASKS|asm|", DES-encrypted with the system key and Base64 (as 001 SOAP.encrypt19 sends them).
    Public Sub startUDPListener()
        ' Bound to loopback only, so only processes on this machine can reach the message port.
        udpListener = New UdpClient(New IPEndPoint(IPAddress.Loopback, CInt(sys_message_port)))
        Dim th As New Threading.Thread(
            Sub()
                Dim ep As New IPEndPoint(IPAddress.Any, 0)
                Do
                    Try
                        handleMessage(Text.Encoding.ASCII.GetString(udpListener.Receive(ep)))
                    Catch ex As Exception
                        ' A cleared field means stopGhost closed the socket, so the loop ends
                        ' without logging; any other error is logged and receiving goes on.
                        If udpListener Is Nothing Then Exit Do
                        doLogErr("Exception:" + ex.Message, "UDP")
                    End Try
                Loop
            End Sub)
        ' A background thread does not keep the process alive once the service stops.
        th.IsBackground = True
        th.Start()
    End Sub

    Public Sub handleMessage(ByVal enc As String)
        Dim d As New Encryption.Data
        d.Base64 = enc
        ' Decrypting needs system_crypt_key, which startGhost sets.
        Dim msg = New Encryption.Symmetric(Encryption.Symmetric.Provider.DES, True).Decrypt(d, New Encryption.Data(system_crypt_key)).Text
        Dim p = msg.Split("|"c)
        doLogDbg("UDP " & p(0) & " von " & p(1), "UDP")
        ' Unknown commands match no case and are ignored.
        Select Case p(0)
            Case "EXECSQL"
                If p.Length > 3 Then
                    ' "EXECSQL|asm|update t set a='x|y'|42" splits into 5 parts; Join rejoins
                    ' parts 2 and 3 to "update t set a='x|y'", and part 4, "42", is the task id.
                    dbGHOST.execSQL(String.Join("|", p, 2, p.Length - 3), p(p.Length - 1))
                Else
                    ' With exactly three parts there is no task id.
                    dbGHOST.execSQL(p(2))
                End If
            Case "STARTTASKS"
                enaTasks(True, True)
            Case "STOPTASKS"
                enaTasks(False, False)
        End Select
    End Sub
End Module
