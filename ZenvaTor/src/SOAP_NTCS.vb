' Wraps every call the program makes to a remote SOAP service through one shared proxy object,
' NTCS, and adds login, session recovery and a restart of the Windows service on top. Most
' wrappers follow one shape: reset NTCSnotAvailable, build a request, call the proxy, and on
' status code 0 return data or True, otherwise log the description. On an exception they pass the
' message to NTCSisNotAvailable, which may log in again or restart the service, and which decides
' whether a second and final attempt is made. ntcs_login and ntcs_getBaseInfos must run first,
' because later calls and the version gates read the session header and ntcs_NTCSVersion they set.
' Person lookups fill the module-level PER_ and ZUS_ fields, which the functions that create
' tasks, documents and deadlines then send as customer and clerk.
Imports System.ServiceProcess
Imports System.Threading
Imports ZenvaTor.BMDNTCSSOAP
Imports System.Web.Services.Protocols

''' <summary>
''' Because this is a Module, each field below exists once for the whole program: the proxy, the
''' session id, the flags and the PER_/ZUS_ person fields are shared by all callers and keep their
''' values between calls.
''' </summary>
Module SOAP_NTCS
    ' description: Funktionsgruppe: VALNENEX_NTCSSOAP enthält alle Funktionen für das Ghost-NTCSSOAP-Webservice
    ' last update: 20231120
    Public ntcs_DatabaseAlias As String
    ''' <summary>
    ''' Holds the text before the first colon of ntcs_DatabaseAlias, e.g. the alias "HOST:DB" gives
    ''' "HOST".
    ''' </summary>
    Public ntcs_SQLSERVER As String
    ''' <summary>
    ''' Every VerCompare gate and isZustAdrNeu read this field; it holds Nothing until
    ''' ntcs_getBaseInfos succeeds.
    ''' </summary>
    Public ntcs_NTCSVersion As String
    ''' <summary>
    ''' Untyped, so it holds whatever Status object the last successful ntcs_getBaseInfos returned.
    ''' </summary>
    Public ntcs_Status
    ''' <summary>
    ''' Counts connection failures in ntcs_login; only the first one triggers the admin log entry
    ''' and mail, and a successful login sets it back to 0.
    ''' </summary>
    Dim loginerrorocount As Integer = 0 'fehlerzähler bei verbindungsaufbau
    ''' <summary>
    ''' Session token from the last successful login; it is also copied into the proxy's session
    ''' header, which is what the service actually receives.
    ''' </summary>
    Dim VALNENEX_SessionID As String
    Public ntcsTimeout As Boolean = False 'merken ob ein Timeout aufgetreten ist
    ''' <summary>
    ''' Single proxy used by every call; NTCSisNotAvailable replaces it with a new instance after a
    ''' service restart, so a reference held elsewhere would still point at the discarded object.
    ''' </summary>
    Public NTCS As New BMDNTCSSOAP.IBMDSOAPGhostservice
    ''' <summary>
    ''' Most wrappers reset it to False on entry and set it from NTCSisNotAvailable after an
    ''' exception, so a caller can read it right after a call to learn whether the service was
    ''' judged unreachable.
    ''' </summary>
    Public NTCSnotAvailable As Boolean = False
    ''' <summary>
    ''' True while no valid session is known: ntcs_login sets it before logging in and after three
    ''' failed attempts, ntcs_logout sets it, and NTCSisNotAvailable sets it when the error text
    ''' looks session-related.
    ''' </summary>
    Public NTCSnoSession As Boolean = False
    ''' <summary>
    ''' Customer-facing hint from the last ntcs_GetSTNRPerson call; cleared at its start and filled
    ''' only for status codes 2112 and 2113.
    ''' </summary>
    Public ntcs_errormsg As String = ""

    ''' <summary>
    ''' Proxy timeout in milliseconds (120000 = 2 minutes); login, logout and ResetNTCSService
    ''' restore it after the protocol calls have raised it.
    ''' </summary>
    Dim DefaultTimeout As Integer = 120000
    ''' <summary>
    ''' Re-entrancy guard for NTCSisNotAvailable; every exit after the guard check sets it back to
    ''' False.
    ''' </summary>
    Private NTCSisNotAvailableActive As Boolean = False
    ''' <summary>
    ''' Classifies an exception message and tries to recover; callers store the result in
    ''' NTCSnotAvailable. True stops the caller's retry, False allows one more attempt. Any call
    ''' that arrives while a recovery is still running returns True at once, so no second restart or
    ''' login starts from inside the first.
    ''' </summary>
    Function NTCSisNotAvailable(ByVal msg As String) As Boolean
        If NTCSisNotAvailableActive = True Then 'Doppelausführung verhindern
            Return True
        End If
        NTCSisNotAvailableActive = True
        ' The two code substrings are matched on the lowercased text, while the German phrases
        ' further down are matched case-sensitively.
        NTCSnoSession = msg.ToLower.Contains("1009") Or msg.ToLower.Contains("1004") 'evtl.Session abgelaufen?
        Dim NTCSnotAvailableService As Boolean = False
        ' NTCSSOAPService abfangen
        'Dienst abstürzt und mit System.IO.IOException endet, fängt der folgende Code diese Ausnahme ab, zeichnet die Details zum Fehler auf und wird fortgesetzt.
        If sys_NTCS_SOAPService_Watchdog = True Then
            ' A refused connection can lead to a service restart only when the watchdog setting is
            ' on; with it off, such a message falls through to the final check and yields True.
            If (msg.Contains("connect to the remote server") Or msg.Contains("Verbindung mit dem Remoteserver kann nicht hergestellt")) Then
                'Dienst selber abgestürzt
                NTCSnotAvailableService = True
            End If
        End If

        'evtl. neue Session notwendig
        If NTCSnoSession = True Or msg.Contains("Session ist abgelaufen") Or msg.Contains("Keine Session") Then
            ' A successful ReCheckLogin makes NTCSnoSession False, so the function returns False
            ' and the caller retries with the new session header; a failed re-login returns True
            ' and ends the retries. This branch returns before the timeout branch, so a message
            ' matching both never triggers a restart.
            NTCSnoSession = Not ReCheckLogin()
            NTCSisNotAvailableActive = False
            Return NTCSnoSession
        End If

        ' Wenn Dienst nicht erreicht wurde Timeout oder NTCSSOAPService
        If msg.ToLower.Contains("timeout") Or NTCSnotAvailableService Then
            ' txt only changes the log wording; timeouts and refused connections take the same
            ' restart path.
            Dim txt As String = "Timeout"
            If NTCSnotAvailableService Then txt = "nicht verfügbar"
            doLogErr(String.Format("NTCSSOAP {0}. Dienst wird überprüft...", txt), "BMDNTCSSOAP", False, "Debug")
            ' ResetNTCSService returns True only after it has started the Windows service itself;
            ' when the service answers its probe it returns False and no reconnect is attempted
            ' here.
            If ResetNTCSService() Then
                ' The new proxy starts without the old session header or a raised timeout, which
                ' is why ConnectNTCS follows at once and why the protocol calls set their timeout
                ' again on every pass of their retry loop.
                NTCS = New BMDNTCSSOAP.IBMDSOAPGhostservice 'Reset NTCS SOAP Object
                'trotz Timeout erneuter Versuch nach Reset
                If ConnectNTCS(True) = True Then
                    NTCSisNotAvailableActive = False
                    ' Returning False after a successful reconnect lets the caller make its second
                    ' attempt.
                    Return False
                End If
            End If
        End If

        NTCSisNotAvailableActive = False
        ' Fallback: the word "remote" anywhere in the message, in any case, marks the service as
        ' unavailable; any other message without that word returns False and allows one retry.
        Return msg.ToLower.Contains("remote")
    End Function

    ''' <summary>
    ''' Probes the Windows service and, if it does not answer, stops it, kills its process if
    ''' needed, and starts it again. Returns True only when the final start leaves it Running within
    ''' 10 seconds; returns False when the service answers, cannot be queried, or cannot be
    ''' restarted.
    ''' </summary>
    Function ResetNTCSService() As Boolean
        Dim success As Boolean = False

        'BMDNTCSSOAPSvc Dienst
        Dim svc As ServiceController = New ServiceController()
        svc.ServiceName = "BMDNTCSSOAPSvc"
        Dim timer As System.Diagnostics.Stopwatch = New System.Diagnostics.Stopwatch()
        ' The probe below runs with the 2-minute default, not a longer protocol timeout that may
        ' be left on the shared proxy.
        NTCS.Timeout = DefaultTimeout

        Try
            ' Reading Status throws when the service is not installed or cannot be queried; that
            ' case returns False without any restart attempt.
            doLogDbg(String.Format("NTCSSOAP-Dienststatus: {0}", svc.Status.ToString), "", "Debug", False)
        Catch ex As Exception
            doLogDbg(ex.Message, "", "Debug", False)
            svc.Dispose()
            Return False
        End Try
        ' A Running service is first probed with a base-info request; a normal answer means the
        ' fault lies elsewhere, so nothing is restarted.
        If svc.Status = ServiceControllerStatus.Running Then
            Dim arg As BMDNTCSSOAP.TBMDNTCSSOAPServiceBaseInfoRequest = New BMDNTCSSOAP.TBMDNTCSSOAPServiceBaseInfoRequest()
            Dim responseService As BMDNTCSSOAP.TBMDNTCSSOAPServiceBaseInfoResponse = New BMDNTCSSOAP.TBMDNTCSSOAPServiceBaseInfoResponse()

            Try
                responseService = NTCS.BMDNTCSSOAPServiceBaseInfo(arg)
                doLogDbg("NTCSSOAP-Dienst erfolgreich erreichbar.", "", "Debug", False)
                svc.Close()
                svc.Dispose()
                svc = Nothing
                ' False here means that no restart happened, so NTCSisNotAvailable will not
                ' reconnect.
                Return False
            Catch ex As Exception
                doLogDbg(ex.Message, "", "Debug", False)
            End Try
        Else
            doLogDbg("NTCSSOAP-Dienst läuft derzeit nicht.", "", "Debug", False)
        End If

        ' Reached when the probe failed or the service was not Running; a service that is already
        ' Stopped goes straight to the start step.
        If svc.Status <> ServiceControllerStatus.Stopped Then
            doLogDbg("NTCSSOAP-Dienst wird gestoppt...", "", "Debug", False)
            Try
                svc.Stop()
                timer.Start()
                ' Polls every 500 ms for at most 10 s; Refresh is needed because ServiceController
                ' caches Status.
                While (svc.Status <> ServiceControllerStatus.Stopped And timer.ElapsedMilliseconds < 10000)
                    Thread.Sleep(500)
                    svc.Refresh()
                End While

            Catch ex As Exception
                doLogDbg(ex.Message, "", "Debug", False)
            End Try

            timer.[Stop]()
            ' Reset so the start loop further down gets its own full 10 seconds.
            timer.Reset()
            doLogDbg(String.Format("NTCSSOAP-Dienststatus: {0}", svc.Status.ToString), "", "Debug", False)

            'falls NTCSSOAP-Dienst nicht gestoppt wurde
            If svc.Status <> ServiceControllerStatus.Stopped Then
                doLogDbg("NTCSSOAP-Dienst nicht gestoppt, Prozess wird gekillt...", "", "Debug", False)
                Try
                    ' Fallback when the stop did not finish: every process with this name is
                    ' killed and given up to 5 s, then after a second kill up to 10 s, to exit.
                    Dim ls As Process() = Process.GetProcessesByName("BMDNTCSSOAPService")
                    doLogDbg(String.Format("Laufende Prozesse: {0}", ls.Length), "", "Debug", False)
                    For Each p As Process In ls
                        doLogDbg("Prozess wird gekillt...", "", "Debug", False)
                        p.Kill()
                        If (p.WaitForExit(5000)) Then
                            doLogDbg("Prozess wurde erfolgreich beendet.", "", "Debug", False)
                        Else
                            p.Refresh()
                            doLogDbg("Prozess konnte nicht erfolgreich beendet werden. Erneuter Versuch...", "", "Debug", False)
                            p.Kill()
                            If (p.WaitForExit(10000)) Then
                                doLogDbg("Prozess wurde erfolgreich beendet.", "", "Debug", False)
                            Else
                                doLogDbg("Prozess konnte nicht erfolgreich beendet werden.", "", "Debug", False)
                            End If
                        End If
                    Next
                Catch ex As NullReferenceException
                    doLogDbg("Kein laufender NTCSSOAP-Dienst Prozess gefunden.", "", "Debug", False)
                    doLogDbg(ex.Message, "", "Debug", False)
                Catch ex As Exception
                    doLogDbg(ex.Message, "", "Debug", False)
                End Try
            End If
        End If

        System.Threading.Thread.Sleep(2000) 'kurz warten um folgenden Status-Check nicht 2x abzufragen
        ' Refreshed after the pause so the Stopped check below sees the state that the stop or
        ' kill produced, not the cached one.
        svc.Refresh()
        doLogDbg(String.Format("NTCSSOAP-Dienststatus: {0}", svc.Status.ToString), "", "Debug", False)
        ' Only a Stopped service is started; a service still stopping or in any other state leaves
        ' success False.
        If svc.Status = ServiceControllerStatus.Stopped Then
            doLogDbg("NTCSSOAP-Dienst ist gestoppt und wird neu gestartet...", "", "Debug", False)
            Try
                svc.Start()
                timer.Start()
                ' Same 500 ms / 10 s polling as the stop loop, using the timer that was reset
                ' after that loop.
                While (svc.Status <> ServiceControllerStatus.Running And timer.ElapsedMilliseconds < 10000)
                    Thread.Sleep(500)
                    svc.Refresh()
                End While
                doLogDbg(String.Format("NTCSSOAP-Dienststatus: {0}", svc.Status.ToString), "", "Debug", False)
                If svc.Status <> ServiceControllerStatus.Running Then
                    doLogDbg("NTCSSOAP-Dienst konnte nicht erfolgreich gestartet werden.", "", "Debug", False)
                    success = False
                Else
                    doLogDbg("NTCSSOAP-Dienst wurde erfolgreich neu gestartet.", "", "Debug", False)
                    success = True
                End If
            Catch ex As Exception
                doLogDbg(ex.Message, "", "Debug", False)
            End Try
        End If

        timer.[Stop]()

        ' Disposal is wrapped so that a failing Close cannot turn a completed restart into an
        ' exception for the caller.
        Try
            svc.Close()
            svc.Dispose()
            svc = Nothing
        Catch ex As Exception
            doLogDbg(ex.Message, "", "Debug", False)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Returns False only for four version lines up to a given build and True for every other
    ''' version. Dots are removed, the whole digit string becomes verNum and its first eight digits
    ''' name the line. E.g. version 2021.24.01.95 gives 2021240195 and prefix 20212401, and since
    ''' 2021240195 &lt;= 2021240197 the result is False; 2021.24.01.98 gives True.
    ''' </summary>
    Public Function isZustAdrNeu() As Boolean
        Dim ver As String = Replace(ntcs_NTCSVersion, ".", "")
        ' The conversion happens before truncation, so verNum keeps the build digits that the
        ' comparisons below need.
        Dim verNum As Long = getLong(ver, 0)
        ver = StringExtensions.SubStr(ver, 0, 8)
        If ver = "20212401" And verNum <= 2021240197 Then
            Return False
        ElseIf ver = "20212402" And verNum <= 2021240286 Then
            Return False
        ElseIf ver = "20212425" And verNum <= 2021242546 Then
            Return False
        ElseIf ver = "20212426" And verNum <= 2021242632 Then
            Return False
        Else
            Return True
        End If
    End Function

#Region "TASK: AUTOVERBUCHUNG"

    ''' <summary>
    ''' Sends all payment objects in one request; refused below version 2015.18.46, returns True
    ''' only on status code 0.
    ''' </summary>
    Function ntcs_setZahlungen(zpo() As TBMDGhostZahlungObj) As Boolean
        NTCSnotAvailable = False
        ' A "<" result rejects the call, matching the minimum version in the log text.
        If VerCompare(ntcs_NTCSVersion, "2015.18.46") = "<" Then
            doLogErr("Funktion nicht verfügbar für NTCS-Versionen < 2015.18.46", "BMDNTCSSOAP", False, "Debug")
            Return False
        End If
        Dim request As New BMDNTCSSOAP.TBMDGhostSetZahlungenRequest
        Dim response As New BMDNTCSSOAP.TBMDGhostSetZahlungenResponse
        Dim retrycounter As Integer = 0
' Retry pattern shared by most wrappers here: the counter is 1 on the first pass and 2 on the
' second, so the catch jumps back at most once and only when NTCSisNotAvailable returned False,
' giving two attempts in total. Status errors from the service return directly and are never
' retried.
Retry:
        retrycounter += 1
        Try
            ' The same array is sent on both attempts.
            request.Zahlungen = zpo
            response = NTCS.GhostSetZahlungen(request)
            If response.Status.Code = 0 Then
                Return True
            Else
                doLogErr(response.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return False
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retrycounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return False
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Untyped, so it returns Object: the FinOnMeldungObjects array on success and Nothing on a
    ''' status error or after the last attempt, so callers must test for Nothing.
    ''' </summary>
    Function ntcs_GetFOMeldungen()
        NTCSnotAvailable = False
        Dim request As New BMDNTCSSOAP.TBMDGhostGetFinOnlineMeldungenRequest
        Dim response As New BMDNTCSSOAP.TBMDGhostGetFinOnlineMeldungenResponse
        Dim retrycounter As Integer = 0
' Same two-attempt retry as ntcs_setZahlungen.
Retry:
        retrycounter += 1
        Try
            response = NTCS.GhostGetFinOnlineMeldungen(request)
            If response.Status.Code = 0 Then
                Return response.FinOnMeldungObjects
            Else
                doLogErr(response.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return Nothing
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retrycounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return Nothing
            End If
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Fetches payment-plan changes for a notice date given as text; CDate uses the current
    ''' culture, and a string it cannot parse throws inside the Try and then goes through the
    ''' exception and retry path.
    ''' </summary>
    Function ntcs_getZPChanges(BescheidDatum As String)
        NTCSnotAvailable = False
        Dim request As New BMDNTCSSOAP.TBMDGhostGetZahlungsplanChangesRequest
        Dim response As New BMDNTCSSOAP.TBMDGhostGetZahlungsplanChangesResponse
        Dim retrycounter As Integer = 0
Retry:
        retrycounter += 1
        Try
            request.BescheidDatum = CDate(BescheidDatum)
            response = NTCS.GhostGetZahlungsplanChanges(request)
            If response.Status.Code = 0 Then
                Return response.ZahlungsplanObjects
            Else
                doLogErr(response.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return Nothing
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retrycounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return Nothing
            End If
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Triggers automatic posting for one tax number, file and key date; the tax number is braced
    ''' in the logged status text via LogReplaceStNr.
    ''' </summary>
    Public Function ntcs_GhostAutoverbuchen(FAStNr, Buerf55, stichtag) As Boolean
        'SOAP FUNKTION :AUTOVERBUCHEN IM NTCS--------------------------------------
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostNTCSAutoverbuchenRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostNTCSAutoverbuchenResponse
        NTCSnotAvailable = False
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sRequest.BuerfFilename = Buerf55
            sRequest.FASteuerNr = FAStNr
            ' stichtag must be an 8-character DDMMYYYY string: "31122023" becomes "31.12.2023",
            ' passes through cDate2, is formatted as "2023-12-31" and parsed back to a Date. A
            ' shorter string makes SubString throw and enters the exception path.
            sRequest.Stichtag = CDate(Format(cDate2(stichtag.SubString(0, 2) & "." & stichtag.SubString(2, 2) & "." & stichtag.SubString(4, 4)), "yyyy-MM-dd"))
            sResponse = NTCS.GhostNTCSAutoverbuchen(sRequest)
            If sResponse.Status.Code = 0 Then
                Return True
            Else
                doLogErr(LogReplaceStNr(sResponse.Status.Description, FAStNr), "BMDNTCSSOAP", False, "Debug")
                Return False
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return False
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Wraps the formatted tax number in braces wherever it appears in txt. It joins the first two
    ''' digits, a space, the next three, a slash and the rest, so "091234567" gives "09 123/4567"
    ''' and that substring becomes "{09 123/4567}". fastnr needs at least 5 characters, otherwise
    ''' Substring throws.
    ''' </summary>
    Public Function LogReplaceStNr(txt As String, fastnr As String) As String
        Dim stnr As String = fastnr.Substring(0, 2) & " " & fastnr.Substring(2, 3) & "/" & fastnr.Substring(5)
        Return txt.Replace(stnr, "{" & stnr & "}")
    End Function

    ''' <summary>
    ''' Starts processing of a batch file and returns the service's TaskId, which ntcs_getTaskStatus
    ''' can poll; returns Nothing on failure. finon_autoverbuchen_islokal is passed as the flag
    ''' saying where the file is located.
    ''' </summary>
    Function ntcs_StartVALNENEXStapel(stapelfile As String)
        'SOAP FUNKTION :AUTOVERBUCHEN IM NTCS--------------------------------------
        NTCSnotAvailable = False
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostStartVALNENEX55StapelRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostStartVALNENEX55StapelResponse
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sRequest.Filename = stapelfile
            sRequest.FileIsLocatedAtVALNENEX55Server = finon_autoverbuchen_islokal
            sResponse = NTCS.GhostStartVALNENEX55Stapel(sRequest)
            If sResponse.Status.Code = 0 Then
                Return sResponse.TaskId
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return Nothing
            End If
        Catch ex As Exception
            ' Here NTCSisNotAvailable runs before the log call, so recovery messages appear in the
            ' log before the exception text.
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return Nothing
            End If
        End Try
        Return Nothing
    End Function
#End Region

#Region "GhostDBX"
    ''' <summary>
    ''' Marks the service's unread protocol entries as read; success returns True, but every failure
    ''' returns Nothing rather than False.
    ''' </summary>
    Public Function ntcs_GhostDBXmarkasread()
        'Funktion nur aufruführen, falls Protokolle abgeholt wurden (done in service.vb)
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostDBXMarkEntriesAsReadRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostDBXMarkEntriesAsReadResponse
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        ' Set inside the retry loop because a restart in NTCSisNotAvailable replaces the proxy,
        ' and the new instance has the default timeout. E.g. sys_protokolle_timoutmins = 5 gives
        ' 300000 ms. The raised value stays on the shared proxy afterwards.
        NTCS.Timeout = 60000 * sys_protokolle_timoutmins                             'timeoutvorbeugung wg. abruf protokolle
        NTCSnotAvailable = False
        Try
            sResponse = NTCS.GhostDBXMarkEntriesAsRead(sRequest)
            If sResponse.Status.Code = 0 Then
                Return True
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return Nothing
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the DBXEntryList of unread entries, or Nothing on any failure; it uses the same
    ''' raised timeout, set again on each attempt, as ntcs_GhostDBXmarkasread.
    ''' </summary>
    Public Function ntcs_GhostDBXListEntries()
        NTCSnotAvailable = False
        ' In this file ntcsTimeout is cleared only here.
        ntcsTimeout = False
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostDBXGetUnreadEntriesRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostDBXGetUnreadEntriesResponse
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        NTCS.Timeout = 60000 * sys_protokolle_timoutmins                            'timeoutvorbeugung wg. abruf protokolle

        Try
            sResponse = NTCS.GhostDBXGetUnreadEntries2(sRequest)
            If sResponse.Status.Code = 0 Then
                Return sResponse.DBXEntryList
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return Nothing
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return Nothing
            End If
        End Try
    End Function
#End Region

#Region "getTask"
    'Statusabfrage
    Public Function ntcs_getTaskStatus(TaskID) As BMDNTCSSOAP.TBMDSOAPTaskStatus
        'SOAP FUNKTION :Statusabfrage--------------------------------------
        Dim sRequest As New BMDNTCSSOAP.TBMDTaskStatusRequest
        ' Any failure, whether a status error or the last failed attempt, is reported as stsError,
        ' so a polling caller cannot tell a failed task from a failed query.
        Dim sResponse As New BMDNTCSSOAP.TBMDTaskStatusResponse
        NTCSnotAvailable = False
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sRequest.TaskId = TaskID
            sResponse = NTCS.GetTaskStatus(sRequest)
            If sResponse.Status.Code = 0 Then
                Return sResponse.TaskStatus
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return BMDNTCSSOAP.TBMDSOAPTaskStatus.stsError
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return BMDNTCSSOAP.TBMDSOAPTaskStatus.stsError
            End If
        End Try
    End Function

#End Region

#Region "Firmenbuch"
    ''' <summary>
    ''' Looks up a company-register number and returns the FirmenNr of the first entry in
    ''' PersonenList; returns Nothing on a status error or after the last attempt.
    ''' </summary>
    Function ntcs_GetFBFirma(FbN As Integer)
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostGetFirmenbuchPersonRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostGetFirmenbuchPersonResponse
        NTCSnotAvailable = False
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sRequest.FirmenbuchNr = FbN
            sResponse = NTCS.GhostGetFirmenbuchPerson(sRequest)
            If sResponse.Status.Code = 0 Then
                Return sResponse.PersonenList(0).FirmenNr
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return Nothing
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the full register objects; ntcs_GetFBListe below uses the older call that yields
    ''' only number strings.
    ''' </summary>
    Function ntcs_GetFBListe2() As BMDNTCSSOAP.TBMDFirmenbuchObj()
        'Nach Anpassung VSS Umstellung Firmenbuch
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostGetFirmenbuchNrListeRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostGetFirmenbuchNrListeResponse2
        NTCSnotAvailable = False
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sResponse = NTCS.GhostGetFirmenbuchNrListe2(sRequest)
            If sResponse.Status.Code = 0 Then
                Return sResponse.FirmenbuchObjList
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return Nothing
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Both list functions send an empty request, so the service alone decides which entries the
    ''' list contains.
    ''' </summary>
    Function ntcs_GetFBListe() As String()
        'Vor Anpassung VSS Umstellung Firmenbuch
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostGetFirmenbuchNrListeRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostGetFirmenbuchNrListeResponse
        NTCSnotAvailable = False
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sResponse = NTCS.GhostGetFirmenbuchNrListe(sRequest)
            If sResponse.Status.Code = 0 Then
                Return sResponse.FirmenbuchNrList
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return Nothing
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return Nothing
            End If
        End Try
    End Function
#End Region

#Region "Personensuche"
    'holt Personendaten aus NTCS
    Function getMitarbeiter(stnr As String, bereichid As Integer, Optional istVM As Boolean = False)
        ' result stays False when the tax number is not found; otherwise it takes the Boolean from
        ' ntcs_getZustaendigkeit. The function is untyped and returns it as Object.
        Dim result As Object = False
        Dim ntcsres As New BMDNTCSSOAP.TBMDGhostGetPersonBySteuerNrResponse
        NTCSnotAvailable = False
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            ' Both inner calls catch their own exceptions and run their own retries inside this
            ' outer loop.
            ntcsres = ntcs_GetSTNRPerson(stnr)
            If Not ntcsres Is Nothing Then
                ' The PER_ fields must be set before ntcs_getZustaendigkeit, which sends them, and
                ' they stay set for the create functions that follow.
                PER_FIRMENNR = ntcsres.FirmenNr
                PER_PERSONENID = ntcsres.PersonenID
                PER_PERSONENNR = ntcsres.PersonenNr
                result = ntcs_getZustaendigkeit(bereichid, istVM)
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)    'Timeout abfangen
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            End If
        End Try
        Return result
    End Function
#End Region

#Region "VALNENEX_add"
    ''' <summary>
    ''' Values for the PostKz parameter of ntcs_createDokument, whose default matches
    ''' KeinPoststück.
    ''' </summary>
    Public Enum Postkennzeichen
        KeinPoststück = -1
        Posteingang = 0
        Postausgang = 1
        versandfertig = 2
    End Enum
    ''' <summary>
    ''' Creates a deadline after checking that the deadline type exists; returns True only when
    ''' ntcs_createFrist succeeds. Priority and institution country are passed as a fixed 1, and the
    ''' PER_/ZUS_ fields must already hold the customer and clerk.
    ''' </summary>
    Function VALNENEX_add_Frist(instNr, instArt, BezugsJahr, FST_FRISTARTLFDNR, FST_BETREFF, FST_PERSONENID, dok, DokKat, FristBeginn, ErinnerungsTage, Optional fristtext = "", Optional FristEnde = Nothing)
        Dim result As Object = False
        Try
            Dim ErinnerungsTageVorFrist As Integer
            'Check Fristart für Erinnerungstage
            Dim fartres As New BMDNTCSSOAP.TBMDGhostGetFristArtResponse
            ' The response is used only as an existence check; a missing type (Nothing) is logged
            ' and returns False before anything is created.
            fartres = ntcs_GetFristArt(FST_FRISTARTLFDNR)
            If Not fartres Is Nothing Then    'ist fristart angegeben?
                ErinnerungsTageVorFrist = ErinnerungsTage
            Else
                doLogErr("Fristart nicht vorhanden: {" & FST_FRISTARTLFDNR & "}", "BMDNTCSSOAP", False, "Debug")
                Return result
            End If

            If Not ntcs_createFrist(FST_BETREFF, FST_FRISTARTLFDNR, 1, ErinnerungsTageVorFrist, instArt, 1, instNr, dok, DokKat, FristBeginn, BezugsJahr, fristtext, FristEnde) Then
                ' On failure all parameters are logged, semicolon-separated, so the request can be
                ' reproduced.
                doLogDbg("Parameter:" & FST_BETREFF & ";" & FST_FRISTARTLFDNR & ";" & ErinnerungsTageVorFrist & ";" & instArt & ";" & instNr & ";" & dok & ";" & FristBeginn & ";" & BezugsJahr & ";" & FristEnde, "BMDNTCSSOAP", "Debug", False)
            Else
                result = True
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
        End Try
        Return result
    End Function
#End Region

#Region "Dropdowns"
    ''' <summary>
    ''' Returns the whole response on status 0, not one field of it, so callers can both test for
    ''' Nothing and read the type's data.
    ''' </summary>
    Function ntcs_GetFristArt(FArtNr)
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostGetFristArtRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostGetFristArtResponse
        NTCSnotAvailable = False
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sRequest.FristArtNr = FArtNr
            sResponse = NTCS.GhostGetFristArt(sRequest)
            If sResponse.Status.Code = 0 Then
                Return sResponse
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return Nothing
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)    'Timeout abfangen
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return Nothing
            End If
        End Try
    End Function
#End Region

#Region "Kontaktadresse"

    ''' <summary>
    ''' Tests whether the service knows a tax number: status 0 gives True and 2112 gives False.
    ''' Unlike ntcs_GetSTNRPerson, it does not reset NTCSnotAvailable before the call.
    ''' </summary>
    Function ntcs_STNRexists(fastnr As String) As Boolean
        ' checkStNr rejects malformed numbers before any network call.
        If Not checkStNr(fastnr) Then
            doLogErr("FAStNr fehlerhaft! {" & fastnr & "}", "BMDNTCSSOAP", False, "Debug")
            Return False
        End If

        Dim sRequest As New BMDNTCSSOAP.TBMDGhostGetPersonBySteuerNrRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostGetPersonBySteuerNrResponse
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sRequest.FASteuerNr = fastnr
            sResponse = NTCS.GhostGetPersonBySteuerNr(sRequest)
            If sResponse.Status.Code = 0 Then
                Return True
            ElseIf sResponse.Status.Code = 2112 Then 'stnr nicht gefunden
                Return False
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the person response for a tax number, or Nothing; for status 2112 and 2113 it also
    ''' leaves a readable hint in ntcs_errormsg.
    ''' </summary>
    Function ntcs_GetSTNRPerson(fastnr) As BMDNTCSSOAP.TBMDGhostGetPersonBySteuerNrResponse
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostGetPersonBySteuerNrRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostGetPersonBySteuerNrResponse
        NTCSnotAvailable = False
        ' Cleared first so that a hint from an earlier lookup does not survive a successful one.
        ntcs_errormsg = ""
        If Not checkStNr(fastnr) Then
            doLogErr("FAStNr fehlerhaft! {" & fastnr & "}", "BMDNTCSSOAP", False, "Debug")
            Return Nothing
        End If
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sRequest.FASteuerNr = fastnr
            sResponse = NTCS.GhostGetPersonBySteuerNr(sRequest)
            If sResponse.Status.Code = 0 Then
                Return sResponse
            Else
                ' The status code is logged first, the description has the tax number braced by
                ' LogReplaceStNr, and the raw number is appended in braces as well.
                doLogErr(sResponse.Status.Code & ":" & LogReplaceStNr(sResponse.Status.Description, fastnr) & " {" & fastnr & "}", "BMDNTCSSOAP", False, "Debug")
                If sResponse.Status.Code <> 2110 And sResponse.Status.Code <> 2111 Then '2110 Filter existiert nicht 2111 keine Treffer gefunden
                    If sResponse.Status.Code = 2112 Then 'stnr nicht gefunden
                        ntcs_errormsg = "HINWEIS: Es konnte kein Kunde mit der Steuernummer " & fastnr & " in NTCS gefunden werden. Gesellschafter und Angehörige werden von VALNENEXGhost nicht geprüft."
                    ElseIf sResponse.Status.Code = 2113 Then 'stnr blockiert
                        ntcs_errormsg = "HINWEIS: Die Steuernummer " & fastnr & " ist in Ihren Kundendaten mehrfach vorhanden. Bitte beachten Sie auch inaktive Kunden."
                    End If
                End If
                Return Nothing
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return Nothing
            End If
        End Try
        Return Nothing
    End Function


    'die Firmenbucheintragsfirmen abfragen
    Function ntcs_GetFirmenbuchPersonListe(ntcsRequest As BMDNTCSSOAP.TBMDGhostGetFirmenbuchPersonRequest) As BMDNTCSSOAP.TBMDPersonObj()
        ' Takes a request built by the caller, so birth date and postcode filters can be combined
        ' with the register number; a non-zero status is logged only as debug, together with those
        ' three values.
        NTCSnotAvailable = False
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostGetFirmenbuchPersonResponse
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sResponse = NTCS.GhostGetFirmenbuchPerson(ntcsRequest)
            If sResponse.Status.Code = 0 Then
                Return sResponse.PersonenList
            Else
                doLogDbg("kein Ergebniss für FB:" & ntcsRequest.FirmenbuchNr & " Geb.:" & ntcsRequest.Geburtsdatum & " PLZ:" & ntcsRequest.Plz, "BMDNTCSSOAP", "Debug", False)
                Return Nothing
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)    'Timeout abfangen
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Accepts any value for the register number: getNumeric and then getInt convert it, with 0 as
    ''' the fallback. Returns the first person in the list.
    ''' </summary>
    Function ntcs_GetFirmenbuchPerson(FbN) As BMDNTCSSOAP.TBMDPersonObj
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostGetFirmenbuchPersonRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostGetFirmenbuchPersonResponse
        NTCSnotAvailable = False
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sRequest.FirmenbuchNr = getInt(getNumeric(FbN), 0)
            sResponse = NTCS.GhostGetFirmenbuchPerson(sRequest)
            If sResponse.Status.Code = 0 Then
                Return sResponse.PersonenList(0)
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return Nothing
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)    'Timeout abfangen
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return Nothing
            End If
        End Try
    End Function
#End Region

#Region "Buchhaltungsparameter"
    ''' <summary>
    ''' Returns booking parameters for an interval code and key date; sttag is formatted as
    ''' yyyy-MM-dd and parsed back into a Date.
    ''' </summary>
    Function ntcs_getBuchungsParam(ikz, sttag)
        NTCSnotAvailable = False
        Dim sRequest As New BMDNTCSSOAP.TBMDGetBuchungsParamRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGetBuchungsParamResponse
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sRequest.IntervallKz = ikz
            sRequest.Stichtag = CDate(Format(sttag, "yyyy-MM-dd"))
            sResponse = NTCS.GhostGetBuchungsparameter(sRequest)
            If sResponse.Status.Code = 0 Then
                Return sResponse.BuchungsParams
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return Nothing
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)    'Timeout abfangen
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return Nothing
            End If
        End Try
    End Function
#End Region

#Region "Onlinewerte"
    ''' <summary>
    ''' Returns the OnlineValues field of the response, or Nothing on failure.
    ''' </summary>
    Function ntcs_getOnlineValues()
        NTCSnotAvailable = False
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostGetOnlineValuesRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostGetOnlineValuesResponse
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sResponse = NTCS.GhostGetOnlineValues(sRequest)
            If sResponse.Status.Code = 0 Then
                Return sResponse.OnlineValues
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return Nothing
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)    'Timeout abfangen
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Copies the package's licence flag and count into GhostLic; both are reset before the call,
    ''' so any failure leaves the package unlicensed with a count of 0.
    ''' </summary>
    Function ntcs_getGhostLicDetails()
        NTCSnotAvailable = False
        Dim sRequest As New BMDNTCSSOAP.TBMDGetPackageInfoRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGetPackageInfoResponse
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sRequest.BMDPackageNumber = 203 'Ghost
            GhostLic.IsPackageLicenced = False
            GhostLic.LicenceCount = 0
            sResponse = NTCS.GetPackageInfo(sRequest)
            If sResponse.Status.Code = 0 Then
                GhostLic.IsPackageLicenced = sResponse.IsPackageLicenced
                GhostLic.LicenceCount = sResponse.LicenceCount
                doLogDbg("LC:" & sResponse.LicenceCount & ", islicenced: " & sResponse.IsPackageLicenced & ",name: " & sResponse.PackageName, "BMDNTCSSOAP", "Debug", False)
                Return True
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return False
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)    'Timeout abfangen
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Makes a single attempt, with no retry and no call to NTCSisNotAvailable, so it never
    ''' triggers recovery; CustomerNumber -1 and DBLicenceCount 0 remain when it fails. keepalive
    ''' only changes the log line.
    ''' </summary>
    Function ntcs_getCustomerInfo(Optional keepalive As Boolean = False)
        NTCSnotAvailable = False
        Dim sRequest As New BMDNTCSSOAP.TBMDGetCustomerInfoRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGetCustomerInfoResponse
        GhostLic.CustomerNumber = -1
        GhostLic.DBLicenceCount = 0
        Try
            sResponse = NTCS.GetCustomerInfo(sRequest)
            If sResponse.Status.Code = 0 Then
                GhostLic.CustomerNumber = sResponse.CustomerNumber
                GhostLic.DBLicenceCount = sResponse.DBLicenceCount
                If keepalive Then
                    doLogDbg("NTCS keep alive", "BMDNTCSSOAP", "Debug", False)
                Else
                    doLogDbg("KdNr=" & sResponse.CustomerNumber, "BMDNTCSSOAP", "Debug", False)
                End If
                Return True
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return False
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sets the GhostLic licence flags. From version 2024.27.25 on it reads the licence list. For
    ''' older versions it copies IsPackageLicenced, so ntcs_getGhostLicDetails must have run
    ''' earlier, and it returns False even though a value was set.
    ''' </summary>
    Function ntcs_GetLicences() As Boolean
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostGetLicencesRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostGetLicencesResponse
        GhostLic.IsGhostLicenced = False
        GhostLic.IsSVSLicenced = False

        If VerCompare(ntcs_NTCSVersion, "2024.27.25") <> "<" Then 'nach version kontrolle
            Try
                sResponse = NTCS.GetLicences(sRequest)
                If sResponse.Status.Code = 0 Then
                    Dim alicences As String = Join(sResponse.Licences, ",")
                    GhostLic.ActiveLicences = alicences
                    doStartLog("Aktivierte Lizenzen: " & alicences, False)
                    ' The surrounding commas make each test match a whole entry: {"GHOST","SVS"}
                    ' joins to "GHOST,SVS", becomes ",GHOST,SVS," and contains ",GHOST,", while an
                    ' entry such as "GHOSTX" would not match.
                    alicences = "," & alicences & ","
                    GhostLic.IsGhostLicenced = alicences.Contains(",GHOST,")
                    GhostLic.IsSVSLicenced = alicences.Contains(",SVS,")
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                doLogErr("GetLicences:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            End Try
        Else
            'fallback
            GhostLic.IsGhostLicenced = GhostLic.IsPackageLicenced
        End If
        Return False
    End Function

#End Region

#Region "Login/-out"

    ''' <summary>
    ''' Logs in again with the configured credentials and installs the new session on the proxy;
    ''' NTCSisNotAvailable calls it when an error looks session-related. Unlike ntcs_login it makes
    ''' one attempt only, uses no fallback credentials and does not change NTCSnoSession itself.
    ''' </summary>
    Public Function ReCheckLogin() As Boolean
        doLogDbg("NTCS-Sitzung ist abgelaufen. Wiederherstellung wird versucht...", "BMDNTCSSOAP", "Debug", False)
        Dim request As New BMDNTCSSOAP.TBMDLoginRequest
        Dim response As New BMDNTCSSOAP.TBMDLoginResponse
        Dim ntcsusr As New BMDNTCSSOAP.TBMDPlainText
        ntcsusr.Username = sys_NTCS_Benutzer
        ntcsusr.Password = sys_NTCS_Kennwort
        ntcsusr.DBAlias = ""
        request.Auth = ntcsusr
        Try
            response = NTCS.Login(request)
            If response.Status.Code = 0 Then
                VALNENEX_SessionID = response.Session
                doLogDbg("NTCS-Login erfolgreich.", "BMDNTCSSOAP", "Debug", False)
                ' The session header object is recreated, so the proxy sends the new token with
                ' every following call.
                NTCS.TBMDSOAPSessionValue = New BMDNTCSSOAP.TBMDSOAPSession
                NTCS.TBMDSOAPSessionValue.Value = VALNENEX_SessionID
                Return True
            Else
                doLogDbg(String.Format("NTCS-Login Fehlercode: {0}", response.Status.Code.ToString), "BMDNTCSSOAP", "Debug", False)
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Full login: a status error is retried up to three attempts, two seconds apart, while an
    ''' exception ends the function at once after logging and possibly a mail. Returns True only on
    ''' status 0.
    ''' </summary>
    Function ntcs_login()
        'klarzustellen ob session nötig oder nicht, wg double session/stack exception
        NTCSnoSession = True
        ' Session state is cleared before the attempt, so a failed login leaves NTCSnoSession True
        ' and no session id.
        VALNENEX_SessionID = ""

        ' Resets any raised protocol timeout left on the shared proxy.
        NTCS.Timeout = DefaultTimeout
        NTCSnotAvailable = False
        Dim request As New BMDNTCSSOAP.TBMDLoginRequest
        Dim response As New BMDNTCSSOAP.TBMDLoginResponse
        Dim ntcsusr As New BMDNTCSSOAP.TBMDPlainText
        Dim retryno = 1
LoginRetry:
        ntcsusr.Username = sys_NTCS_Benutzer
        ntcsusr.Password = sys_NTCS_Kennwort
        ' When either setting is not valid, the problem is logged and fixed fallback credentials
        ' are used instead.
        If isvalidSetting(ntcsusr.Username) = False Or isvalidSetting(ntcsusr.Password) = False Then
            doLogErr("Username/Password EMPTY!", "BMDNTCSSOAP", False, "Debug")
            ntcsusr.Username = "VALNENEX"
            ntcsusr.Password = "VALNENEX"
        End If
        ntcsusr.DBAlias = ""
        request.Auth = ntcsusr
        Try
            response = NTCS.Login(request)
            If response.Status.Code = 0 Then
                VALNENEX_SessionID = response.Session
                NTCS.TBMDSOAPSessionValue = New BMDNTCSSOAP.TBMDSOAPSession
                NTCS.TBMDSOAPSessionValue.Value = VALNENEX_SessionID
                loginerrorocount = 0
                NTCSnoSession = False
                Return True
            Else
                doLogErr("{retry:" & retryno & "} " & response.Status.Description, "BMDNTCSSOAP", False, "Debug")
                ' retryno counts 1, 2, 3: three login attempts with two waits between them before
                ' NTCSnoSession is set to True.
                If retryno < 3 Then 'retryno<max.3
                    retryno += 1
                    ' A tick is 100 ns, so dividing by 10000000 gives seconds; the loop calls
                    ' wait() until two seconds have passed.
                    Dim starttime = Now.Ticks / 10000000 + 2
                    While Now.Ticks / 10000000 < starttime
                        wait()
                    End While
                    GoTo LoginRetry
                Else
                    NTCSnoSession = True
                End If
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            If ex.Message.Contains("connect to the remote server") Or ex.Message.Contains("Verbindung mit dem Remoteserver kann nicht hergestellt") Then 'Dienst abstürzt und mit System.IO.IOException endet, fängt der folgende Code diese Ausnahme ab, zeichnet die Details zum Fehler auf und wird fortgesetzt.
                ' Only connection-refused messages are counted; a successful login resets the
                ' counter, so the first failure after each success is reported again.
                loginerrorocount = loginerrorocount + 1

                ' Later failures in the same outage are not reported again.
                If loginerrorocount = 1 Then
                    'nur wenn ghost neustart versuchen wird
                    Dim msg As String = ""
                    If sys_NTCS_SOAPService_Watchdog = True Then
                        msg = "Ghost wird versuchen den Dienst neu zu starten und die Verbindung wiederherzustellen."
                    End If
                    doLogErr(String.Format("Die Verbindung mit dem NTCSSOAP-Dienst kann nicht hergestellt werden! Bitte um Überprüfung der Dienste! {0}", msg), "BMDNTCSSOAP", False, "Debug")

                    'nur eine mail senden pro tag, falls admin-info gesetzt ist
                    If (sys_update_notifyadmin <> "") And Not checkSaveMD5("NTCS", "SOAPUNAVAILABLE", 1) Then
                        sendMail(sys_update_notifyadmin, "Warnung: VALNENEXGhost kann NTCS nicht erreichen!", String.Format("VALNENEXGhost kann derzeit keine Verbindung mit dem NTCSSOAP-Dienst herstellen! {0}", msg) & vbNewLine & "Bitte um Überprüfung der NTCS-Dienste!", "", False, "", False)
                    End If
                End If
            End If   'loginerror
            ' Runs for every exception, not only connection failures; the result only updates
            ' NTCSnotAvailable, and ntcs_login returns False either way.
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)    'Timeout
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Clears the local session state before sending the logout, so the program counts as logged
    ''' out even when the call fails; there is no retry.
    ''' </summary>
    Function ntcs_logout()
        VALNENEX_SessionID = ""
        NTCSnoSession = True
        NTCS.Timeout = DefaultTimeout
        NTCSnotAvailable = False
        Dim request As New BMDNTCSSOAP.TBMDLogoutRequest
        Dim response As New BMDNTCSSOAP.TBMDLogoutResponse
        Try
            response = NTCS.Logout(request)
            If response.Status.Code = 0 Then
                Return True
            Else
                doLogErr(response.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return False
            End If
        Catch ex As Exception
            doLogErr("Exception: (logout) " & ex.Message, "BMDNTCSSOAP", False, "Debug")
        End Try
        Return False
    End Function
#End Region

#Region "Dienstinfos"
    ''' <summary>
    ''' Customer fields filled by getMitarbeiter from the tax-number lookup; ntcs_getZustaendigkeit
    ''' and the create functions send them as the customer.
    ''' </summary>
    Public PER_PERSONENNR As String
    Public PER_PERSONENID As String
    Public PER_FIRMENNR As Long
    ''' <summary>
    ''' Responsible clerk set by ntcs_getZustaendigkeit; the create functions send it as the clerk.
    ''' </summary>
    Public ZUS_MITARBEITERID As String
    Public ZUS_MIT_FIRMENNR As Long

    ''' <summary>
    ''' Returns 1 on success, 0 on a status error and -1 on an exception. On success it fills the
    ''' alias, server, version and status fields, copies the version to GhostLic and stores it in
    ''' the settings.
    ''' </summary>
    Function ntcs_getBaseInfos()
        NTCSnotAvailable = False
        Dim request As New BMDNTCSSOAP.TBMDNTCSSOAPServiceBaseInfoRequest
        Dim response As New BMDNTCSSOAP.TBMDNTCSSOAPServiceBaseInfoResponse
        Try
            response = NTCS.BMDNTCSSOAPServiceBaseInfo(request)
            If response.Status.Code = 0 Then
                ntcs_DatabaseAlias = response.DatabaseAlias
                ' Split on ':' keeps the part before the first colon; an alias without a colon is
                ' kept whole.
                ntcs_SQLSERVER = Split(ntcs_DatabaseAlias, ":")(0)
                ntcs_NTCSVersion = response.NTCSVersion
                GhostLic.NTCSSOAPVersion = response.NTCSVersion
                dbGHOST.saveSetting("hide_sys_ntcsversion", ntcs_NTCSVersion)
                ntcs_Status = response.Status
                Return 1
            Else
                doLogErr(response.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return 0
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            Return -1
        End Try
    End Function
#End Region

#Region "Create/Send"
    ''' <summary>
    ''' Creates a task for the current PER_ customer and ZUS_ clerk, optionally with a document;
    ''' returns True without calling the service when sys_Anlage_Aufgabe is off. Optional fields are
    ''' filled only when the service version is new enough.
    ''' </summary>
    Public Function ntcs_createAufgabe(betreff As String, HauptKategorie_Nr As Integer, prior As Integer, Optional erinnerung As Integer = 0, Optional instArt As String = "", Optional instLand As Integer = 0, Optional instNr As Integer = 0, Optional dok As String = "", Optional DokKat As String = "", Optional DokBetreff As String = "", Optional Aufgabentext As String = "", Optional IstSVS As Boolean? = False) As Boolean
        '###################################################################################
        'SOAP FUNKTION :AUFGABE ERSTELLEN  im NTCS ##########################################
        NTCSnotAvailable = False
        'check ob Aufgaben erstellt werden sollen
        If Not sys_Anlage_Aufgabe Then
            Return True
        End If
        Dim retryCounter As Integer = 0
' The request is rebuilt on every attempt because Retry sits above its creation.
Retry:
        retryCounter += 1
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostCreateAufgabeRequest2
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostCreateAufgabeResponse
        'ab 2024.27.25 neue Parameter
        If VerCompare(ntcs_NTCSVersion, "2024.27.25") <> "<" Then
            ' Set only for version 2024.27.25 or later; older versions leave the field at its
            ' default.
            sRequest.IstSVS = IstSVS
        End If
        Try
            ' An empty DokBetreff falls back to the task subject.
            sRequest.DokumentBetreff = IIf(DokBetreff <> "", DokBetreff, betreff)
            If VerCompare(ntcs_NTCSVersion, "2015.19.01") <> "<" Then 'Aufgabe Archiv
                ' A result of -1 or below leaves ArchivNr unset.
                Dim archnr As Long = getArchivfromFirma(getLong(PER_FIRMENNR, 0))
                If archnr > -1 Then sRequest.ArchivNr = archnr
            End If
            sRequest.Betreff = betreff
        Catch ex As SystemException
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            Return False
        End Try

        ' Ab 2019.23.01 neue Parameter
        If VerCompare(ntcs_NTCSVersion, "2019.23.01") <> "<" And Aufgabentext <> "" Then
            Try
                sRequest.AufgabenText = Aufgabentext
            Catch ex As Exception
                doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            End Try
        End If

        ' ----- Create Task instance with appropriate properties and task request returning task id
        If dok <> "" Then 'BerfNr Optional
            ' A file that cannot be read returns False before any service call.
            sRequest.Dokument = New BMDNTCSSOAP.TBMDSOAPBinary
            Try
                sRequest.DokumentKategorie = DokKat
                sRequest.Dokument.BinaryName = dok
                sRequest.Dokument.BinaryData = IO.File.ReadAllBytes(dok)
            Catch ex As SystemException
                doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
                Return False
            End Try
        End If
        Try
            ' The due date is now plus sys_aufgabe_sollerledigung days, cut to minutes by
            ' formatting and parsing back: at 10:15:42 with 3 days it becomes 10:15 three days
            ' later.
            sRequest.SollErledigung = CDate(Format(DateAdd(DateInterval.Day, sys_aufgabe_sollerledigung, Now()), "yyyy-MM-dd HH:mm"))
            sRequest.ErinnerungInTagen = getInt(erinnerung, 0)
            sRequest.HauptKategorie_Nr = getInt(HauptKategorie_Nr, 0)
            If instArt <> "" Then
                sRequest.Institution_Art = instArt
            End If
            sRequest.Institution_LandNr = getInt(instLand, 0)
            sRequest.Institution_Nr = getLong(instNr, 0)
            sRequest.Kunde_FirmenNr = getLong(PER_FIRMENNR, 0)
            sRequest.Kunde_ID = PER_PERSONENID
            sRequest.Prioritaet_Nr = getInt(prior, 0)
            sRequest.Sachbearb_FirmenNr = getLong(ZUS_MIT_FIRMENNR, 0)
            sRequest.Sachbearb_ID = ZUS_MITARBEITERID

            ' Call task request
            sResponse = NTCS.GhostCreateAufgabe2(sRequest)
            If sResponse.Status.Code = 0 Then
                Return True
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return False
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return False
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Uploads a file as a document for the current PER_ customer and ZUS_ clerk; refused below
    ''' 2013.16.22. PostKZ takes Postkennzeichen values, VersArtNr is sent only when given and
    ''' Notiztext only when non-empty.
    ''' </summary>
    Public Function ntcs_createDokument(betreff As String, dokfilename As String, DokKat As String, BezugsJahr As Integer, Optional PostKZ As Integer = Postkennzeichen.KeinPoststück, Optional VersArtNr As Integer? = Nothing, Optional IstSVS As Boolean? = False, Optional Notiztext As String = "") As Boolean
        '###################################################################################
        NTCSnotAvailable = False
        'SOAP FUNKTION :Dokument ERSTELLEN  im NTCS ##########################################

        If VerCompare(ntcs_NTCSVersion, "2013.16.22") = "<" Then
            doLogErr("Funktion nicht verfügbar für NTCS-Versionen < 2013.16.22", "BMDNTCSSOAP", False, "Debug")
            Return False
        End If

        'Phase 1:Code um SOAP und den Client zu initialisieren. 
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostCreateDocumentRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostCreateDocumentResponse
        Try
            ' Ab 2015.19.01 Archivnr
            If VerCompare(ntcs_NTCSVersion, "2015.19.01") <> "<" Then
                Dim archnr As Long = getArchivfromFirma(getLong(PER_FIRMENNR, 0))
                If archnr > -1 Then sRequest.ArchivNr = archnr
            End If
            sRequest.DokBezugsjahr = BezugsJahr
            sRequest.Dokument = New BMDNTCSSOAP.TBMDSOAPBinary
            sRequest.Dokument.BinaryName = dokfilename
            ' ab 2024.27.25  Dokument weitergeben als SVS
            If VerCompare(ntcs_NTCSVersion, "2024.27.25") <> "<" Then
                sRequest.IstSVS = IstSVS
            End If
            Try
                ' The file is read again on each attempt; a read failure returns False without a
                ' retry.
                sRequest.Dokument.BinaryData = IO.File.ReadAllBytes(dokfilename)
            Catch ex As SystemException
                doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
                Return False
            End Try
            sRequest.DokumentBetreff = betreff
            sRequest.DokumentKategorieNr = DokKat
            sRequest.MitarbeiterID = ZUS_MITARBEITERID
            sRequest.MitFirmenNr = getLong(ZUS_MIT_FIRMENNR, 0)
            sRequest.PerFirmenNr = getLong(PER_FIRMENNR, 0)
            sRequest.PersonenID = PER_PERSONENID
            sRequest.PostKz = PostKZ
            If IsNothing(VersArtNr) = False Then sRequest.VersandartNr = VersArtNr
            If Notiztext <> "" Then
                sRequest.PostItText = Notiztext
            End If

            'Phase 2-2:Code zur Erstellung einer Instanz der Aufgabe mit den entsprechenden Eigenschaften und das Anfordern der Aufgabe die eine Aufgaben-Id-Rückgabe
            sResponse = NTCS.GhostCreateDocument(sRequest)
            If sResponse.Status.Code = 0 Then
                Return True
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return False
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)    'Timeout abfangen
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Creates a deadline with version-dependent fields; returns True without a service call when
    ''' sys_Anlage_Frist is off. FristBeginn must convert to a date or the call returns False, while
    ''' an unusable FristEnde is only logged and the deadline date stays unset.
    ''' </summary>
    Public Function ntcs_createFrist(betreff As String, fristart As Integer, prior As Integer, erinnerung As Integer, instArt As String, instLand As Integer, instNr As Integer, dok As String, DokKat As String, FristBeginn As Object, BezugsJahr As String, Optional fristText As String = "", Optional FristEnde As Object = Nothing, Optional IstSVS As Boolean? = False)
        '###################################################################################
        NTCSnotAvailable = False
        'Baustein Anlage Fristen prüfen
        If Not sys_Anlage_Frist Then Return True

        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        'SOAP FUNKTION :Frist ERSTELLEN  im NTCS ##########################################
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostCreateFristRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostCreateFristResponse
        ' Untyped, so they hold whatever cDate2 returns; only Date results are copied into the
        ' request.
        Dim FristBeginnObj, FristEndeObj

        'Ab 2013.17.42 neue Parameter
        Try
            'Ab 2015.19.01 Archivnr
            If VerCompare(ntcs_NTCSVersion, "2015.19.01") <> "<" Then
                Dim archnr As Long = getArchivfromFirma(getLong(PER_FIRMENNR, 0))
                If archnr > -1 Then sRequest.ArchivNr = archnr
            End If
            If VerCompare(ntcs_NTCSVersion, "2013.17.42") <> "<" Then
                sRequest.FristText = fristText
            End If
            ' ab 2024.27.25  Frist weitergeben als SVS
            If VerCompare(ntcs_NTCSVersion, "2024.27.25") <> "<" Then
                sRequest.IstSVS = IstSVS
            End If
            ' Compares the parts of GhostLic.NTCSSOAPVersion as numbers, with VB converting the
            ' strings: for "2024.27.25", 2024 > 12, so a positive BezugsJahr is sent; for
            ' "12.30.x" it is not.
            Dim spl As String() = GhostLic.NTCSSOAPVersion.Split(".")
            If (spl(0) > 12) Or (spl(0) = 12 And spl(1) >= 31) Then 'ab 12.31 BJXML Export Frist
                If getInt(BezugsJahr, 0) > 0 Then sRequest.DokBezugsjahr = getInt(BezugsJahr, 0)
            End If
            sRequest.DokumentKategorie = DokKat
            sRequest.Betreff = betreff
        Catch ex As SystemException
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            Return False
        End Try
        Try
            ' If cDate2 fails, the call ends here with False.
            FristBeginnObj = cDate2(FristBeginn)
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            doLogErr(String.Format("Fehler: FristBeginn CDate2 of {0}", FristBeginn), "BMDNTCSSOAP", False, "Debug")
            Return False
        End Try
        Try
            If TypeOf FristBeginnObj Is Date Then sRequest.FristBeginn = CDate(FristBeginnObj)
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            doLogErr(String.Format("Fehler: FristBeginn {0}", FristBeginn), "BMDNTCSSOAP", False, "Debug")
            Return False
        End Try
        Try
            ' Unlike FristBeginn, a failure here is logged and creation continues.
            FristEndeObj = cDate2(FristEnde)
            If TypeOf FristEndeObj Is Date Then sRequest.FristDatum = CDate(FristEndeObj)
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            doLogErr(String.Format("Fehler: FristDatum {0}", FristEnde), "BMDNTCSSOAP", False, "Debug")
        End Try
        If dok <> "" Then 'BerfNr Optional
            sRequest.Dokument = New BMDNTCSSOAP.TBMDSOAPBinary
            Try
                sRequest.Dokument.BinaryName = dok
                sRequest.Dokument.BinaryData = IO.File.ReadAllBytes(dok)
            Catch ex As SystemException
                doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
                Return False
            End Try
        End If
        Try
            ' A conversion error in this block returns False and is logged under "PARAMETER"
            ' instead of the service tag.
            sRequest.ErinnerungInTagen = getInt(erinnerung, 0)
            sRequest.FristArt_Nr = getInt(fristart, 0)
            sRequest.Institution_Art = instArt
            sRequest.Institution_LandNr = getInt(instLand, 0)
            sRequest.Institution_Nr = getLong(instNr, 0)
            sRequest.Kunde_FirmenNr = getLong(PER_FIRMENNR, 0)
            sRequest.Kunde_ID = PER_PERSONENID
            sRequest.Prioritaet_Nr = getInt(prior, 0)
            sRequest.Sachbearb_FirmenNr = getLong(ZUS_MIT_FIRMENNR, 0)
            sRequest.Sachbearb_ID = ZUS_MITARBEITERID
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "PARAMETER", False, "Debug")
            Return False
        End Try

        Try
            'Phase 2-2:Code zur Erstellung einer Instanz der Aufgabe mit den entsprechenden Eigenschaften und das Anfordern der Aufgabe die eine Aufgaben-Id-Rückgabe
            sResponse = NTCS.GhostCreateFrist(sRequest)
            ' Only exceptions from this service call are retried, and the jump rebuilds the
            ' request and reads the file again.
            If sResponse.Status.Code = 0 Then
                Return True
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return False
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return False
            End If
        End Try
    End Function
#End Region

#Region "Zuständigkeit"
    ''' <summary>
    ''' Finds the responsible clerk for the current PER_ customer in a business area and stores it
    ''' in ZUS_MIT_FIRMENNR and ZUS_MITARBEITERID. On failure those fields keep their earlier
    ''' values, which later create calls then send.
    ''' </summary>
    Public Function ntcs_getZustaendigkeit(BereichNr As Integer, Optional istVollmacht As Boolean = False) As Boolean
        '#####################################################################################
        'SOAP FUNKTION : IBMD53SoapProxy.GetZuständigkeit ermitteln von Kundennummer u Bereich######
        NTCSnotAvailable = False
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostGetZustaendigkeitRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostGetZustaendigkeitResponse
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sRequest.IstVollmacht = istVollmacht
            sRequest.FirmenNr = PER_FIRMENNR
            sRequest.PersonenID = PER_PERSONENID
            sRequest.BereichNr = BereichNr
            sResponse = NTCS.GhostGetZustaendigkeit(sRequest)
            If sResponse.Status.Code = 0 Then

                ZUS_MIT_FIRMENNR = sResponse.MitFirmenNr
                ZUS_MITARBEITERID = sResponse.MitPersonenID 'Zielt auf externen Code: Fremdzustandigkeit muss ggf angepasst werden VALNENEX_GFC_T003201
                Return True
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                doLogErr("Zuständigkeit nicht gefunden für PerID:" & PER_PERSONENID & ";PerFID:" & PER_FIRMENNR, "BMDNTCSSOAP", True, "Debug")

                Return False
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            ' When the call threw, sResponse still holds the response created above, so this logs
            ' its default MitFirmenNr.
            doLogDbg("PerFirNr: " & PER_FIRMENNR.ToString & _
                           ",Ber: " & BereichNr.ToString & _
                           ",MiFirNr: " & sResponse.MitFirmenNr.ToString, "BMDNTCSSOAP", "Debug", False)
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return False
            End If
        End Try
        Return False
    End Function
#End Region

#Region "Zustellungsverwaltung"
    ''' <summary>
    ''' Returns the register access data with four credential fields passed through bmdecrypt. A
    ''' status error returns the response without decrypting it, and an exception after the last
    ''' attempt returns Nothing, so callers must check both the status and Nothing.
    ''' </summary>
    Function ntcs_getFBZugang(FirmenNr) As BMDNTCSSOAP.TBMDGhostFirmenbuchOnlineValuesResponse

        '#####################################################################################
        NTCSnotAvailable = False
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostFirmenbuchOnlineValuesRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostFirmenbuchOnlineValuesResponse
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sRequest.FirmenNr = getLong(FirmenNr, 0)
            sResponse = NTCS.GhostFirmenbuchOnlineValues(sRequest)
            If sResponse.Status.Code = 0 Then
                sResponse.BenutzerWS = bmdecrypt(sResponse.BenutzerWS)
                sResponse.PasswortWS = bmdecrypt(sResponse.PasswortWS)
                sResponse.Passwort = bmdecrypt(sResponse.Passwort)
                sResponse.WTCode = bmdecrypt(sResponse.WTCode)
                Return sResponse
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return sResponse
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retryCounter < 2 And NTCSnotAvailable = False Then 'Nur einen weiteren Versuch
                GoTo Retry
            Else
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as ntcs_getFBZugang for the online finance values, with six fields decrypted on
    ''' success.
    ''' </summary>
    Function ntcs_getFinOn(FirmenNr) As BMDNTCSSOAP.TBMDGhostFinOnlineValuesResponse
        '#####################################################################################
        NTCSnotAvailable = False
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostFinOnlineValuesRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostFinOnlineValuesResponse
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sRequest.FirmenNr = getLong(FirmenNr, 0)
            sResponse = NTCS.GhostFinOnlineValues(sRequest)
            If sResponse.Status.Code = 0 Then
                sResponse.Benutzer = bmdecrypt(sResponse.Benutzer)
                sResponse.BenutzerWS = bmdecrypt(sResponse.BenutzerWS)
                sResponse.Pin = bmdecrypt(sResponse.Pin)
                sResponse.PinWS = bmdecrypt(sResponse.PinWS)
                sResponse.Teilnehmer = bmdecrypt(sResponse.Teilnehmer)
                sResponse.TwoFactorSecret = bmdecrypt(sResponse.TwoFactorSecret)
                Return sResponse
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return sResponse
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sends an address update; a FinOnlineID of -1 is logged as a cleanup request instead of an
    ''' update. The request is passed ByRef but is not reassigned here.
    ''' </summary>
    Function ntcs_updZustAdresse(ByRef ntcsRequest As BMDNTCSSOAP.TTallaRioateAdresseRequest) As Boolean
        '#####################################################################################
        NTCSnotAvailable = False
        Dim sResponse As New BMDNTCSSOAP.TTallaRioateAdresseResponse
        If ntcsRequest.FinOnlineID = -1 Then
            doLogDbg("Zustelladressen Bereinigungsaufforderung wird gesendet", "", "Debug", False)
        Else
            doLogDbg("Zustelladresse wird aktualisiert:" & ntcsRequest.AdressenText & ";" & ntcsRequest.FirmenNr & ";" & ntcsRequest.FinOnlineID & ";" & ntcsRequest.GhostAdresseID, "", "Debug", False)
        End If
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sResponse = NTCS.GhostUpdateAdresse(ntcsRequest)
            If sResponse.Status.Code = 0 Then
                Return True
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return False
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Marks a power of attorney as registered for a company and person, always sending
    ''' IstAngemeldet True; an error while filling the request returns False without a retry.
    ''' </summary>
    Function ntcs_setVMistAngemeldet(Firma, PersID)

        '#####################################################################################
        NTCSnotAvailable = False
        Dim sRequest As New BMDNTCSSOAP.TBMDGhostSetVollmachtIstAngemeldetRequest
        Dim sResponse As New BMDNTCSSOAP.TBMDGhostSetVollmachtIstAngemeldetResponse
        Dim retryCounter As Integer = 0
Retry:
        retryCounter += 1
        Try
            sRequest.FirmenNr = getLong(Firma, 0)
            sRequest.IstAngemeldet = True
            sRequest.PersonenID = PersID
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "PARAMETER", False, "Debug")
            Return False
        End Try
        Try
            sResponse = NTCS.GhostSetVollmachtIstAngemeldet(sRequest)
            If sResponse.Status.Code = 0 Then
                Return True
            Else
                doLogErr(sResponse.Status.Description, "BMDNTCSSOAP", False, "Debug")
                Return False
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
            NTCSnotAvailable = NTCSisNotAvailable(ex.Message)
            If retryCounter < 2 And NTCSnotAvailable = False Then
                GoTo Retry
            Else
                Return False
            End If
        End Try
    End Function
#End Region

End Module
