' Updates an installed application in place. It stops a service, ends a running admin process,
' copies staged files from an update folder over the install directory and runs staged SQL scripts
' against the database. It then restarts the service and reports success or failure to a SOAP
' support service. Control moves through two labels: erreichbar is reached once the service is
' stopped, and notreichbar is reached after every path. The flag doErreichbar records whether any
' step failed. The shared field Ghostpfad, set at the start, is the target of every copy and
' cleanup step, and the xml* fields are filled by getXML just before each status report.
Imports System.IO, System.Net

Public Class update

    ''' <summary>
    ''' Returns the executable's file name from its first underscore onward, underscore included.
    ''' For example, "TallaRio_abc" gives "_abc", and a name with no underscore gives "". Every
    ''' service and process name built here carries this same suffix.
    ''' </summary>
    Public Function getASPExt()
        Dim filename = Path.GetFileNameWithoutExtension(System.Reflection.Assembly.GetExecutingAssembly.Location)
        Dim pos = InStr(filename, "_")
        If pos > 0 Then
            Return Mid(filename, pos)
        Else
            Return ""
        End If
    End Function

    Public Sub doUpdate()
        Dim doErreichbar = False
        Dim doUpdates = False
        Dim dnf As String
        dnf = ghfx.GetDotNetVersions
        Dim tList As String
        ' Builds a semicolon-joined machine summary: name, OS name, OS version, free and total
        ' memory, and .NET versions. It is used only as the TList of the status reports.
        tList = My.Computer.Name & ";" & My.Computer.Info.OSFullName & ";" & My.Computer.Info.OSVersion & ";" & ghfx.makeGB(My.Computer.Info.AvailablePhysicalMemory) & "/" & ghfx.makeGB(My.Computer.Info.TotalPhysicalMemory)
        tList &= ";" & dnf
        Try
            ' Removes only the first occurrence of separator plus "Setup" from the app path, so
            ' running from "C:\App\Setup" makes "C:\App" the install target.
            Ghostpfad = Replace(ghfx.getAppPath(), IO.Path.DirectorySeparatorChar & "Setup", "", , , 1)

            ' Overwrites the shared key field with its transformed value, so a second call within
            ' the same process would start from the already transformed key.
            ghfx.system_crypt_key = ghfx.crypt.decrypt99(ghfx.system_crypt_key, My.Application.Info.AssemblyName, True)
            add2list(New String() {"Update", "Update wird gestartet..."}, "info")
            add2list(New String() {"Update", "VALNENEXGhost Dienst wird gesucht..."}, "info")
            Dim updfile
            Dim servicectrl_updsvc As New System.ServiceProcess.ServiceController
            servicectrl_updsvc.ServiceName = "ZenvaTor" & getASPExt()

            ' The deadline is kept in seconds as a Double derived from ticks. The service first
            ' gets up to 5 s, polled every 50 ms, to be stopped already.
            Dim endWait As Double = DateTime.Now.Ticks / TimeSpan.TicksPerSecond + 5
            While servicectrl_updsvc.Status <> System.ServiceProcess.ServiceControllerStatus.Stopped And (DateTime.Now.Ticks / TimeSpan.TicksPerSecond < endWait)
                ' should sleep 50 msec as needed
                ' but watch so loop not endless
                Threading.Thread.Sleep(50)
                servicectrl_updsvc.Refresh() ' update the status
            End While

            ' If the service is already stopped, the 60 s stop wait is skipped by jumping straight
            ' to erreichbar.
            If servicectrl_updsvc.Status <> System.ServiceProcess.ServiceControllerStatus.Stopped Then
                doLogUpd("VALNENEXGhost Dienst wird beendet...", "Update", False)
                servicectrl_updsvc.Stop()
            Else
                doLogUpd("VALNENEXGhost Dienst ist bereits beendet.", "Update", False)
                GoTo erreichbar
            End If

            endWait = DateTime.Now.Ticks / TimeSpan.TicksPerSecond + 60
            While servicectrl_updsvc.Status <> System.ServiceProcess.ServiceControllerStatus.Stopped And (DateTime.Now.Ticks / TimeSpan.TicksPerSecond < endWait)
                ' should sleep 50 msec as needed
                ' but watch so loop not endless
                Threading.Thread.Sleep(50)
                servicectrl_updsvc.Refresh() ' update the status
            End While

            ' If the service could not be stopped, both file and DB updates are skipped. Control
            ' goes to notreichbar with doErreichbar set, so a later report says "failed".
            If servicectrl_updsvc.Status <> System.ServiceProcess.ServiceControllerStatus.Stopped Then
                doLogUpd("VALNENEXGhost Dienst konnte nicht beendet werden!", "Update", True)
                servicectrl_updsvc.Close()
                servicectrl_updsvc.Dispose()
                doErreichbar = True
                GoTo notreichbar
            Else
                doLogUpd("VALNENEXGhost Dienst wurde erfolgreich beendet.", "Update", False)
            End If
' The controller is released here, then a fixed 5 s pause follows before any process or file is
' touched.
erreichbar:
            servicectrl_updsvc.Close()
            servicectrl_updsvc.Dispose()
            servicectrl_updsvc = Nothing
            endWait = DateTime.Now.Ticks / TimeSpan.TicksPerSecond + 5
            While DateTime.Now.Ticks / TimeSpan.TicksPerSecond < endWait
                Threading.Thread.Sleep(50)
            End While
            Try
                ' Failures while ending the admin tool are only logged, and the update carries on.
                ' Under Mono the admin program's process is "mono"; its command line names WelteVo<ext>.exe.
                Dim processes() As Process = System.Diagnostics.Process.GetProcesses().Where(Function(p) File.Exists("/proc/" & p.Id & "/cmdline") AndAlso File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains("WelteVo" & getASPExt() & ".exe")).ToArray()
                If processes.Length > 0 Then
                    doLogUpd("VALNENEXGhost Admin wird beendet...", "Update", False)
                    For Each proc As System.Diagnostics.Process In processes
                        ' Matched processes are killed without waiting on each one; the fixed 5 s
                        ' pause afterward gives them time to exit.
                        proc.Kill()
                    Next
                    endWait = DateTime.Now.Ticks / TimeSpan.TicksPerSecond + 5
                    While DateTime.Now.Ticks / TimeSpan.TicksPerSecond < endWait
                        Threading.Thread.Sleep(50)
                    End While
                End If
            Catch ex As Exception
                doLogUpd(ex.Message, "EXITAdmin", False)
            End Try

            add2list(New String() {"Datei Update", "Prüfe auf Datei Updates..."}, "info")
            Dim upd_array As ArrayList
            ' The update folder is scanned twice. This pass copies every entry that is not a .sql
            ' file, and the later pass runs the .sql entries as scripts.
            upd_array = ghfx.getFileArray(ghfx.getAppPath() & "\update\", "")
            If upd_array.Count > 0 Then
                For Each updfile In upd_array
                    If Not Right(updfile, 4) Like ".sql" And updfile <> "" Then
                        doUpdates = True
                        Dim updsrc = ghfx.getAppPath() & "\update\" & updfile
                        add2list(New String() {"Datei Update", "Datei wird aktualisiert: " & updfile}, "default")
                        ' For a locked target, the code waits 1 s and then polls once a second for
                        ' up to 30 s more. After that timeout the copy is still attempted, and any
                        ' error it raises lands in the Catch below.
                        If ghfx.FileIsLocked(Ghostpfad & "\" & updfile) Then
                            doLogUpd("Datei: " & updfile & " ist gelocked. warte auf Freigabe...", "INFO", False)
                            Threading.Thread.Sleep(1000)
                            Dim waitd As Double = DateTime.Now.Ticks / TimeSpan.TicksPerSecond + 30
                            While ghfx.FileIsLocked(Ghostpfad & "\" & updfile) And (DateTime.Now.Ticks / TimeSpan.TicksPerSecond < waitd)
                                Threading.Thread.Sleep(1000)
                            End While
                        End If
                        Try
                            ghfx.copyFile(updsrc, Ghostpfad & "\" & updfile)
                            ' The staged file is deleted only after its copy succeeded, so a file
                            ' that failed to copy stays in the update folder for the next run.
                            Kill(updsrc)
                            ' .ocx files are registered silently with regsvr32, and the call waits
                            ' up to 10000 ms for it to finish.
                            If LCase(Right(Trim(updfile), 3)) = "ocx" Then
                                doLogUpd("Datei: " & updfile & " wird registriert...", "Update", False)
                                Shell("regsvr32 /s """ & Ghostpfad & "\" & updfile & """", AppWinStyle.Hide, True, 10000)
                            End If
                        Catch ex As Exception
                            doErreichbar = True
                            doLogUpd("Dateiupdate: " & updfile & " fehlgeschlagen!", "Update", True)
                            doLogUpd(ex.Message, "Update", True)
                            ' The first failing file ends the copy loop, and the remaining files
                            ' stay staged. The DB scripts below still run, because control
                            ' continues after the loop.
                            Exit For
                        End Try
                    End If
                Next
            End If
            Dim VALNENEXSql As New sqlApp
            add2list(New String() {"DB Update", "Prüfe auf neue DB Updates..."}, "info")
            ' If no .sql files are staged, no database connection is attempted.
            upd_array = ghfx.getFileArray(ghfx.getAppPath() & "\update\", ".sql")
            If upd_array.Count > 0 Then
                doUpdates = True
                add2list(New String() {"Update", "verbinde mit Datenbank..."}, "info")
                ' A failed connection leaves every script staged and jumps to notreichbar.
                If Not (VALNENEXSql.connect()) Then
                    add2list(New String() {"DB Update", "Fehler aufgetreten! Keine Verbindung zur Datenbank!"}, "error")
                    doErreichbar = True
                    GoTo notreichbar
                Else
                    For Each updfile In upd_array
                        If Trim(updfile) <> "" Then
                            add2list(New String() {"DB Update", "Datei " & updfile & " wird ausgeführt..."}, "default")
                            Dim updsrc = ghfx.getAppPath() & "\update\" & updfile
                            ' Scripts run in the order the list returns them. On the first failure
                            ' the connection is closed and the failing script and all later ones
                            ' stay staged. Scripts that succeeded were already deleted, so they
                            ' are not run again.
                            If Not VALNENEXSql.execSQLFile(updsrc) Then
                                add2list(New String() {"DB Update", "Fehler aufgetreten! Bitte überprüfen Sie das Logfile!"}, "error")
                                VALNENEXSql.disconnect()
                                doErreichbar = True
                                GoTo notreichbar
                            Else
                                Kill(updsrc)
                            End If
                        End If
                    Next
                    VALNENEXSql.disconnect()
                    add2list(New String() {"DB Update", "DB Updates abgeschlossen."}, "info")
                End If
            End If
' Every path reaches this point. It deletes archives in Ghostpfad whose names fit the wildcard
' pattern, where each ? matches at most one character.
notreichbar:
            For Each foundFile As String In IO.Directory.GetFiles(Ghostpfad, "??????_???????????.zip")
                doLogUpd("entferne altes Archiv (" & foundFile & ")...", "Update", False)
                Kill(foundFile)
            Next
            ghfx.fixTempASP(Ghostpfad)
            ' TLS 1.2 is set process-wide before any SOAP call is made.
            ServicePointManager.Expect100Continue = True
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' A report is sent only when something was staged. For example, if the files copied
            ' but a script failed, doErreichbar is true and the Message is "failed".
            If doUpdates Then
                If doErreichbar = True Then
                    add2list(New String() {"Update", "Update fehlerhaft ausgeführt!"}, "info")
                Else
                    add2list(New String() {"Update", "Update vollständig ausgeführt."}, "info")
                End If
                ' getXML fills the xml* fields from setup.xml; if that file is missing, no report
                ' is sent.
                If getXML() Then
                    Dim updsrv As New VALNENEXGhostSupport.VALNENEXGhostSupportServicePortTypeClient
                    Dim customer As New VALNENEXGhostSupport.Customer
                    customer.AppID = xmlAppID
                    customer.AppVersion = xmlAppVersion
                    customer.DBVersion = xmlDBVersion
                    customer.Message = IIf(doErreichbar = False, "success", "failed")
                    customer.License = xmlLicense
                    customer.TList = tList
                    Try
                        updsrv.updateStatus(customer)
                    Catch ex As Exception
                        doLogUpd("Aufruf(1) des Updatedienstes fehlgeschlagen!", "FEHLER", False)
                        doLogUpd(ex.Message, "FEHLER", False)
                    End Try
                End If
            Else
                doLogUpd("Update beendet - keine Aktualisierungen vorhanden.", "Update", False)

            End If
            doErreichbar = False
            If doErreichbar = False Then
                ' The restart is attempted whatever happened earlier. Start is requested only if
                ' the service is not already running, and its state is then polled for up to 60 s.
                servicectrl_updsvc = New System.ServiceProcess.ServiceController
                servicectrl_updsvc.ServiceName = "ZenvaTor" & getASPExt
                If servicectrl_updsvc.Status <> System.ServiceProcess.ServiceControllerStatus.Running Then
                    doLogUpd("VALNENEXGhost Dienst wird gestartet...", "Update", False)
                    servicectrl_updsvc.Start()
                Else
                    doLogUpd("VALNENEXGhost Dienst ist bereits gestartet.", "Update", False)
                End If
                endWait = DateTime.Now.Ticks / TimeSpan.TicksPerSecond + 60
                While servicectrl_updsvc.Status <> System.ServiceProcess.ServiceControllerStatus.Running And (DateTime.Now.Ticks / TimeSpan.TicksPerSecond < endWait)
                    ' should sleep 50 msec as needed
                    ' but watch so loop not endless
                    Threading.Thread.Sleep(50)
                    servicectrl_updsvc.Refresh() ' update the status
                End While
                ' If the service is still not running after 60 s, a second report with "failed" is
                ' sent, even when the first report said "success".
                If servicectrl_updsvc.Status <> System.ServiceProcess.ServiceControllerStatus.Running Then
                    doLogUpd("VALNENEXGhost Dienst konnte nicht gestartet werden!", "Update", False)
                    If getXML() Then
                        Dim updsrv As New VALNENEXGhostSupport.VALNENEXGhostSupportServicePortTypeClient
                        Dim customer As New VALNENEXGhostSupport.Customer
                        customer.AppID = xmlAppID
                        customer.AppVersion = xmlAppVersion
                        customer.DBVersion = xmlDBVersion
                        customer.Message = "failed"
                        customer.License = xmlLicense
                        customer.TList = tList
                        Try
                            updsrv.updateStatus(customer)
                        Catch ex As Exception
                            doLogUpd("Aufruf(2) des Updatedienstes fehlgeschlagen!", "FEHLER", False)
                            doLogUpd(ex.Message, "FEHLER", False)
                        End Try
                    End If
                End If
                servicectrl_updsvc.Close()
                servicectrl_updsvc.Dispose()
                servicectrl_updsvc = Nothing
            End If
            ' Runs after the restart attempt: a 1.5 s pause, then the service named "TallaRio" plus
            ' the same suffix is stopped.
            System.Threading.Thread.Sleep(1500)
            servicectrl_updsvc = New System.ServiceProcess.ServiceController
            servicectrl_updsvc.ServiceName = "TallaRio" & getASPExt
            servicectrl_updsvc.Stop()
            servicectrl_updsvc.Close()
            servicectrl_updsvc.Dispose()
            servicectrl_updsvc = Nothing
        Catch ex As Exception
            ' Any exception not caught inside is logged here, and End then terminates the whole
            ' process. If the exception came earlier in the run, the service restart is never
            ' attempted.
            doLogUpd("Aufruf(3) des Updatedienstes fehlgeschlagen!", "FEHLER", False)
            doLogUpd(ex.Message, "FEHLER", False)
            End
        End Try
    End Sub

End Class
