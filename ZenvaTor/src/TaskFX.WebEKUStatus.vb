Imports BMDGhost

Partial Module TaskFX
    ' Status callback of the WEBEKU helper for the start_webeku_* tasks. BeitragskontoHandler and
    ' BeschaeftigtenstandHandler hold its handling; the task's fx gives what they captured, and the handler
    ' of the running task keeps its state (boxTaskId, the box task) from one status to the next.
    Private WebEKUBeitragskonto As BeitragskontoHandler, WebEKUBeschaeftigtenstand As BeschaeftigtenstandHandler
    ''' <summary>
    ''' Called once per status message. The fx of the task is read only when neither handler already
    ''' belongs to taskid, so the first status of a task builds its handler and later statuses reuse
    ''' it.
    ''' </summary>
    Sub WebEKUupdateStatus2(ByVal firma As String, ByVal taskid As String, ByVal logPath As String, ByVal ts As WEBEKU.TaskStatus)
        ' The handlers are rebuilt from the task's fx when neither cached handler carries this
        ' taskid.
        If Not ((WebEKUBeitragskonto IsNot Nothing AndAlso WebEKUBeitragskonto.taskId = taskid) Or (WebEKUBeschaeftigtenstand IsNot Nothing AndAlso WebEKUBeschaeftigtenstand.taskId = taskid)) Then
            ' The nine extra semicolons make Split return at least ten elements, so indices 0 to 9
            ' never run out of range. For example, "start_webeku_Beitragskonto;7;123" gives twelve
            ' elements, and every field past index 2 is "".
            Dim a() As String = Split(getTaskDetails(taskid).FX & ";;;;;;;;;", ";")
            WebEKUBeitragskonto = Nothing : WebEKUBeschaeftigtenstand = Nothing
            If a(0) = "start_webeku_Beschaeftigtenstand" Then
                WebEKUBeschaeftigtenstand = New BeschaeftigtenstandHandler(Nothing) With {.logPath = logPath, .firma = firma, .sqlTaskId = taskid, .faStNrMan = a(3), .taskId = taskid, .beitragskontoNr = a(2), .firmenNr = CLng(firma), .stichtag = a(4), .finOnTeilnehmer = a(5), .finOnBenutzer = a(6), .finOnPin = a(7)}
            Else
                ' Any fx whose first field is not start_webeku_Beschaeftigtenstand lands here. The
                ' helper that is created only carries Settings, which are read later for the title
                ' and the document year.
                WebEKUBeitragskonto = New BeitragskontoHandler With {.logPath = logPath, .firma = firma, .sqlTaskId = taskid, .faStNrMan = a(3), .helper = New WEBEKU(Nothing), .beitragskontoNr = a(2), .taskId = taskid, .firmenNr = CLng(firma)}
                WebEKUBeitragskonto.helper.Settings.BuDatVon = a(8) : WebEKUBeitragskonto.helper.Settings.BuDatBis = a(9)
            End If
        End If
        ' After a rebuild exactly one handler is non-null. The Beschaeftigtenstand handler takes
        ' precedence if both are somehow set.
        If WebEKUBeschaeftigtenstand IsNot Nothing Then WebEKUBeschaeftigtenstand.onStatus(ts) Else WebEKUBeitragskonto.onStatus(ts)
    End Sub
    Partial Friend NotInheritable Class BeitragskontoHandler
        Public logPath As String
        Public firma As String
        Public sqlTaskId As String
        ''' <summary>
        ''' WebEKUupdateStatus2 does not set this, so handlers built there start with False and skip
        ''' the MITTEILUNG branch.
        ''' </summary>
        Public mitteilungAlsAufgabe As Boolean
        Public faStNrMan As String
        Public helper As WEBEKU
        Public beitragskontoNr As String
        Public taskId As String
        Public firmenNr As Long
        Public result As Object
        ''' <summary>
        ''' This must be assigned before runBeitragskonto runs, because SetResult is called on it.
        ''' </summary>
        Public completion As TaskCompletionSource(Of Boolean)
        ''' <summary>
        ''' Each status is first written to the daily log file and then handled according to its
        ''' type. Types outside the five that are checked are only written to the file.
        ''' </summary>
        Friend Sub onStatus(ByVal progress As WEBEKU.TaskStatus)
            Dim timeStamp As String = DateTime.Now.ToString("HH:mm:ss.fff")
            ' Update messages carry SQL text in Data. They are left out of the file log here,
            ' while the Beschaeftigtenstand handler logs them too.
            If progress.Type <> WEBEKU.MessageTypes.Update Then
                Dim logFile As String = String.Empty
                ' Any failure while writing the log, such as a missing folder or a locked file, is
                ' swallowed so that status handling goes on.
                Try
                    logFile = IO.Path.Combine(logPath, $"WEBEKU_{DateTime.Now.ToString("yyyyMMdd")}.log")
                    Using F As New IO.StreamWriter(logFile, True)
                        ' Each line has five tab-separated columns: time, type, upper-cased topic,
                        ' message and data.
                        F.WriteLine($"{timeStamp}{vbTab}{progress.Type.ToString}{vbTab}{progress.Topic.ToUpper()}{vbTab}{progress.Message}{vbTab}{progress.Data}")
                    End Using
                Catch ex As Exception
                End Try
            End If
            If progress.Type = WEBEKU.MessageTypes.Debug Then
                doLogDbg($"{progress.Message} {progress.Data}", "WeBeKu[Beitragskonto]", "Debug", False)
            ElseIf progress.Type = WEBEKU.MessageTypes.Update Then
                Dim sql As String = progress.Data
                ' The placeholders are replaced as plain text. For example, "update tasks set
                ' progress=50 where taskid='@TASKID@'" gets sqlTaskId in place of @TASKID@.
                sql = sql.Replace("@FIRMA@", firma).Replace("@TASKID@", sqlTaskId)
                dbGHOST.execSQL(sql, "", False)
            ElseIf progress.Type = WEBEKU.MessageTypes.Info Then
                If progress.Topic = "MITTEILUNG" Then
                    'Wichtige Mitteilungen, aber das kann ja noch mehr sein...
                    If mitteilungAlsAufgabe Then
                        ' A successful login is always followed by ntcs_logout, even when the
                        ' staff lookup fails and no task is created.
                        If ntcs_login() Then
                            If getMitarbeiter(faStNrMan, zu_WEBEKU_zu_mitarb_bereich, False) Then
                                ntcs_createAufgabe("WeBeKu wichtige Mitteilung(en).", zu_WEBEKU_aufgabe_kategorienr, 2, zu_WEBEKU_aufgabe_erinnerungtage, "GR", 1, 500, "", zu_WEBEKU_dokkat, "Wichtige Mitteilung(en) aus WeBeKu", progress.Data, False)
                            End If
                            ntcs_logout()
                        End If
                    End If
                Else
                    doLogDbg($"{progress.Message} {progress.Data}", "WeBeKu[Beitragskonto]", "Debug", False)
                End If
            ElseIf progress.Type = WEBEKU.MessageTypes.Result Then
                Dim fn As String = progress.Data
                If progress.Message = "success" And fn.EndsWith(".pdf") Then
                    If progress.Topic.ToUpper = "DOWNLOAD" Then
                        ' With any other workflow value, nothing is created and the file is not
                        ' deleted, because delfile sits inside this block.
                        If zu_WEBEKU_beitragskonto_workflow = "aufgabe" Or zu_WEBEKU_beitragskonto_workflow = "dokument" Then
                            doLogDbg(startUpper(zu_WEBEKU_beitragskonto_workflow) & " wird erstellt...", "WeBeKu[Beitragskonto]", "Debug", False)
                            If ntcs_login() Then
                                Dim title As String = $"Buchungen WEBEKU-Konto von {helper.Settings.BuDatVon} bis {helper.Settings.BuDatBis} (Beitragsnummer {beitragskontoNr})"
                                doLogDbg(title, "WeBeKu[Beitragskonto]", "Debug", False)
                                Dim ok As Boolean = getMitarbeiter(faStNrMan, zu_WEBEKU_zu_mitarb_bereich, False)
                                ' A missing staff member marks the task as an error and stops it.
                                ' The session is closed before the fallback mail, which carries
                                ' the PDF instead.
                                If ok = False Then
                                    updateTaskError(taskId, TaskErrors.ErrorOther, "NTCS Mitarbeiter nicht gefunden!")
                                    setTaskStatus(taskId, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop", "")
                                    doLogErr("NTCS Mitarbeiter nicht gefunden!", "WeBeKu", False, "Debug")
                                    ntcs_logout()
                                    If zu_WEBEKU_rueckfall_email <> "" Then
                                        If sendMail(getFirmaEMailStr(zu_WEBEKU_rueckfall_email, firmenNr.ToString), $"BMDGHOST {title}", $"{title} im Anhang.", fn, False, "", False) Then
                                            doLogDbg("eMail mit Beitragskonto erfolgreich versendet.", "WeBeKu[Beitragskonto]", "Debug", False)
                                        End If
                                    End If
                                Else
                                    If zu_WEBEKU_beitragskonto_workflow = "aufgabe" Then
                                        ok = ntcs_createAufgabe($"{title} im Anhang.", zu_WEBEKU_aufgabe_kategorienr, 2, zu_WEBEKU_aufgabe_erinnerungtage, "GR", 1, 500, fn, zu_WEBEKU_dokkat, "", "", False)
                                    Else
                                        Dim year As Integer = Now.Year
                                        ' A ten-character end date supplies the year from its last
                                        ' four characters. Otherwise the current year is used.
                                        If helper.Settings.BuDatBis.Length = 10 Then year = getInt(helper.Settings.BuDatBis.SubStr(helper.Settings.BuDatBis.Length - 4), 0)
                                        ok = ntcs_createDokument(title, fn, zu_WEBEKU_dokkat, year, Postkennzeichen.KeinPoststück, Nothing, False, "")
                                    End If
                                    ' This one check covers both the task and the document path.
                                    ' On failure the fallback mail is sent, and logout still
                                    ' follows.
                                    If ok = False Then
                                        doLogErr("Aufgabe/Dokument konnte nicht erstellt werden!", "WeBeKu[Beitragskonto]", False, "Debug")
                                        If zu_WEBEKU_rueckfall_email <> "" Then
                                            sendMail(getFirmaEMailStr(zu_WEBEKU_rueckfall_email, firmenNr.ToString), $"BMDGhost - {title}", $"{title} im Anhang.", fn, False, "", False)
                                        End If
                                    End If
                                    ntcs_logout()
                                End If
                            End If
                            ' The PDF is removed after handling, whether the task or document was
                            ' created, a mail was sent, or the login failed.
                            delfile(fn)
                        End If
                    End If
                Else
                    doLogDbg($"{progress.Message} {progress.Data}", "WeBeKu[Beitragskonto]", "Debug", False)
                End If
            ElseIf progress.Type = WEBEKU.MessageTypes.Error Then
                ' State "run" leaves the task running, unlike the "stop" used when the staff
                ' member is missing.
                setTaskStatus(taskId, "FEHLER!", progress.Message, "run", "")
                doLogErr(progress.Message, "WeBeKu", False, "Debug")
            End If
        End Sub
        ''' <summary>
        ''' Requires helper and completion to be set. CBool throws if the helper result cannot be
        ''' converted to Boolean.
        ''' </summary>
        Friend Async Function runBeitragskonto() As Task
            result = Await helper.GKKBeitragskonto()
            completion.SetResult(CBool(result))
        End Function
    End Class
    Friend NotInheritable Class BeschaeftigtenstandHandler
        Public logPath As String
        Public firma As String
        Public sqlTaskId As String
        Public mitteilungAlsAufgabe As Boolean
        Public faStNrMan As String
        Public taskId As String
        Public beitragskontoNr As String
        Public boxTaskId As String
        Public firmenNr As Long
        Public stichtag As String
        Public finOnTeilnehmer As String
        Public finOnBenutzer As String
        Public finOnPin As String
        Public boxItemOnly As Boolean
        Public result As Object
        Public helper As WEBEKU
        Public completion As TaskCompletionSource(Of Boolean)
        ''' <summary>
        ''' Every field is copied by reference, so the copy shares helper, completion and result
        ''' with the original. A Nothing argument leaves all fields at their defaults.
        ''' </summary>
        Public Sub New(ByVal other As BeschaeftigtenstandHandler)
            If other IsNot Nothing Then
                logPath = other.logPath
                firma = other.firma
                sqlTaskId = other.sqlTaskId
                mitteilungAlsAufgabe = other.mitteilungAlsAufgabe
                faStNrMan = other.faStNrMan
                taskId = other.taskId
                beitragskontoNr = other.beitragskontoNr
                boxTaskId = other.boxTaskId
                firmenNr = other.firmenNr
                stichtag = other.stichtag
                finOnTeilnehmer = other.finOnTeilnehmer
                finOnBenutzer = other.finOnBenutzer
                finOnPin = other.finOnPin
                boxItemOnly = other.boxItemOnly
                result = other.result
                helper = other.helper
                completion = other.completion
            End If
        End Sub
        ''' <summary>
        ''' Unlike the Beitragskonto handler, this one writes every type to the file log, including
        ''' Update.
        ''' </summary>
        Friend Sub onStatus(ByVal progress As WEBEKU.TaskStatus)
            Dim timeStamp As String = DateTime.Now.ToString("HH:mm:ss.fff")
            Dim logFile As String = String.Empty
            Try
                logFile = IO.Path.Combine(logPath, $"WEBEKU_{DateTime.Now.ToString("yyyyMMdd")}.log")
                Using F As New IO.StreamWriter(logFile, True)
                    F.WriteLine($"{timeStamp}{vbTab}{progress.Type.ToString}{vbTab}{progress.Topic.ToUpper()}{vbTab}{progress.Message}{vbTab}{progress.Data}")
                End Using
            Catch ex As Exception
            End Try
            If progress.Type = WEBEKU.MessageTypes.Debug Then
                doLogDbg($"{progress.Message} {progress.Data}", "WeBeKu[Beschaeftigtenstand]", "Debug", True)
            ElseIf progress.Type = WEBEKU.MessageTypes.Update Then
                Dim sql As String = progress.Data
                sql = sql.Replace("@FIRMA@", firma).Replace("@TASKID@", sqlTaskId)
                dbGHOST.execSQL(sql, "", False)
            ElseIf progress.Type = WEBEKU.MessageTypes.Info Then
                If progress.Topic = "MITTEILUNG" Then
                    'Wichtige Mitteilungen, aber das kann ja noch mehr sein...
                    If mitteilungAlsAufgabe Then
                        If ntcs_login() Then
                            If getMitarbeiter(faStNrMan, zu_WEBEKU_zu_mitarb_bereich, False) Then
                                ntcs_createAufgabe("WeBeKu wichtige Mitteilung(en).", zu_WEBEKU_aufgabe_kategorienr, 2, zu_WEBEKU_aufgabe_erinnerungtage, "GR", 1, 500, "", zu_WEBEKU_dokkat, "Wichtige Mitteilung(en) aus WeBeKu", progress.Data, False)
                            End If
                            ntcs_logout()
                        End If
                    End If
                ElseIf progress.Topic = "BOX" Then
                    ' "empty" means the document is not in the box yet. "OK" is only logged, and
                    ' any other Data value is ignored.
                    If progress.Data = "empty" Then
                        ' ErrorNone leaves taskstate unchanged and stores only the explanatory
                        ' text.
                        updateTaskError(taskId, TaskErrors.ErrorNone, "Das Dokument befindet sich derzeit noch nicht in der WeBeKu-Box. Zur Abholung wurde ein gesonderter Task angelegt, welcher in Kürze das Dokument abgeholt und in Ihrem Archiv ablegt.")
                        doLogDbg("Neuer Task zur Abholung des Dokumentes aus der WeBeKu-Box wird angelegt...", "WeBeKu[Beschaeftigtenstand]", "Debug", True)
                        ' The pickup task is due five minutes from now.
                        Dim taskData() As Object = {"warten", 0, DateAdd(DateInterval.Minute, 5, Now), $"GKK Beschäftigtenstand aus WeBeKu-Box holen ({beitragskontoNr})", "zur Taskliste hinzugefügt"}
                        ' The fx repeats this task's parameters and appends "1" as field 8. The
                        ' returned id is kept so that a later download can delete this pickup
                        ' task.
                        boxTaskId = add2TaskList(taskData, $"start_webeku_Beschaeftigtenstand;{firmenNr.ToString};{beitragskontoNr};{faStNrMan};{stichtag};{finOnTeilnehmer};{finOnBenutzer};{finOnPin};1", False, "", False, False, "ghost")
                    ElseIf progress.Data = "OK" Then
                        doLogDbg($"{progress.Message} {progress.Data}", "WeBeKu[Beschaeftigtenstand]", "Debug", True)
                    End If
                Else
                    doLogDbg($"{progress.Message} {progress.Data}", "WeBeKu[Beschaeftigtenstand]", "Debug", True)
                End If
            ElseIf progress.Type = WEBEKU.MessageTypes.Result Then
                Dim fn As String = progress.Data
                If progress.Message = "success" And fn.EndsWith(".pdf") Then
                    If progress.Topic.ToUpper = "DOWNLOAD" Then
                        ' boxTaskId survives between statuses because the same handler is reused
                        ' for this taskId. A download after an "empty" box therefore deletes the
                        ' pending pickup task.
                        If boxTaskId <> "" Then
                            dbGHOST.execSQL($"delete * from tasks where taskid='{boxTaskId.Replace("'", "''")}';", "", False)
                        End If
                        If ntcs_login() Then
                            Dim ok As Boolean = getMitarbeiter(faStNrMan, zu_WEBEKU_zu_mitarb_bereich, False)
                            If ok = False Then
                                updateTaskError(taskId, TaskErrors.ErrorOther, "NTCS Mitarbeiter nicht gefunden!")
                                setTaskStatus(taskId, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop", "")
                                doLogErr("NTCS Mitarbeiter nicht gefunden!", "WeBeKu", False, "Debug")
                                ntcs_logout()
                                If zu_WEBEKU_rueckfall_email <> "" Then
                                    ' stichtag is read as year, month and day from its first eight
                                    ' characters. A value too short or invalid for these positions
                                    ' makes CInt or New Date throw. ToShortDateString formats the
                                    ' date in the current culture.
                                    If sendMail(getFirmaEMailStr(zu_WEBEKU_rueckfall_email, firmenNr.ToString), $"BMDGhost Beschäftigtenstand für Konto {beitragskontoNr}", $"Beschäftigtenstand für {beitragskontoNr} zum {New Date(CInt(stichtag.SubStr(0, 4)), CInt(stichtag.SubStr(4, 2)), CInt(stichtag.SubStr(6, 2))).ToShortDateString()} im Anhang.", fn, False, "", False) Then
                                        doLogDbg("eMail mit Beschäftigtenstand erfolgreich versendet.", "WeBeKu[Beschaeftigtenstand]", "Debug", True)
                                    End If
                                End If
                            Else
                                If zu_WEBEKU_beschaeftigtenstand_workflow = "aufgabe" Then
                                    ok = ntcs_createAufgabe($"Beschäftigtenstand per {New Date(CInt(stichtag.SubStr(0, 4)), CInt(stichtag.SubStr(4, 2)), CInt(stichtag.SubStr(6, 2))).ToShortDateString} (Beitragsnummer {beitragskontoNr}) im Anhang.", zu_WEBEKU_aufgabe_kategorienr, 2, zu_WEBEKU_aufgabe_erinnerungtage, "GR", 1, 500, fn, zu_WEBEKU_dokkat, "", "", False)
                                Else
                                    ' The document year comes from stichtag, not from the current
                                    ' date.
                                    ok = ntcs_createDokument($"Beschäftigtenstand per {New Date(CInt(stichtag.SubStr(0, 4)), CInt(stichtag.SubStr(4, 2)), CInt(stichtag.SubStr(6, 2))).ToShortDateString} (Beitragsnummer {beitragskontoNr})", fn, zu_WEBEKU_dokkat, New Date(CInt(stichtag.SubStr(0, 4)), CInt(stichtag.SubStr(4, 2)), CInt(stichtag.SubStr(6, 2))).Year, Postkennzeichen.KeinPoststück, Nothing, False, "")
                                End If
                                If ok = False Then
                                    doLogErr("Aufgabe/Dokument konnte nicht erstellt werden!", "WeBeKu[Beschaeftigtenstand]", False, "Debug")
                                    If zu_WEBEKU_rueckfall_email <> "" Then
                                        If sendMail(getFirmaEMailStr(zu_WEBEKU_rueckfall_email, firmenNr.ToString), $"BMDGhost Beschäftigtenstand für Konto {beitragskontoNr}", $"Beschäftigtenstand für {beitragskontoNr} zum {New Date(CInt(stichtag.SubStr(0, 4)), CInt(stichtag.SubStr(4, 2)), CInt(stichtag.SubStr(6, 2))).ToShortDateString} im Anhang.", fn, False, "", False) Then
                                            doLogDbg("eMail mit Beschäftigtenstand erfolgreich versendet.", "WeBeKu[Beschaeftigtenstand]", "Debug", True)
                                        End If
                                    End If
                                Else
                                    doLogDbg("Aufgabe/Dokument mit Beschäftigtenstand erfolgreich erstellt.", "WeBeKu[Beschaeftigtenstand]", "Debug", True)
                                End If
                                ntcs_logout()
                            End If
                        End If
                        ' The PDF is deleted on every download path, including a failed login.
                        delfile(fn)
                    End If
                Else
                    doLogDbg($"{progress.Message} {progress.Data}", "WeBeKu[Beschaeftigtenstand]", "Debug", True)
                End If
            ElseIf progress.Type = WEBEKU.MessageTypes.Error Then
                setTaskStatus(taskId, "FEHLER!", progress.Message, "run", "")
                doLogErr(progress.Message, "WeBeKu[Beschaeftigtenstand]", False, "Debug")
            End If
        End Sub
        Friend Async Function runBeschaeftigtenstand() As Task
            ' boxItemOnly selects a fetch of the box document only, instead of a full request.
            If boxItemOnly Then
                result = Await helper.GKKGetBoxDocument("Beschäftigtenstand")
            Else
                result = Await helper.GKKBeschaeftigtenstand()
            End If
            ' As with runBeitragskonto, completion must be set, and result must convert to
            ' Boolean.
            completion.SetResult(CBool(result))
        End Function
    End Class
    ''' <summary>
    ''' updateTaskError writes TaskError (4) to the taskstate column when an error code is nonzero.
    ''' </summary>
    Public Enum TaskStates
        TaskNone = 0
        TaskNew = 1
        TaskRunning = 2
        TaskFinished = 3
        TaskError = 4
    End Enum
    ''' <summary>
    ''' Values 0 to 4 match TaskStates, so casting between the two enums keeps the meaning, and
    ''' TaskIdle adds 5.
    ''' </summary>
    Public Enum TaskStates2
        TaskNone = 0
        TaskNew = 1
        TaskRunning = 2
        TaskFinished = 3
        TaskError = 4
        TaskIdle = 5
    End Enum
    ''' <summary>
    ''' These codes are stored in the errorcode column. ErrorNone is the only value that leaves
    ''' taskstate untouched in updateTaskError.
    ''' </summary>
    Public Enum TaskErrors
        ErrorNone = 0
        ErrorOther = 1
        ErrorScriptParse = 2
        ErrorInternetConnection = 3
        ErrorFinOn = 4
        ErrorFinOnLoginMissing = 5
        ErrorFinOnLogin = 6
        ErrorFinOnBRZ = 7
        ErrorEdikte = 8
        ErrorFirmenbuch = 9
        ErrorFirmenbuchLogin = 10
    End Enum
    ''' <summary>
    ''' The members are defined by TaskErrors, so ParseError equals 2 and FinOnError equals 4, and
    ''' comparisons against a stored errorcode agree.
    ''' </summary>
    Public Enum TaskErrorCode
        ParseError = TaskErrors.ErrorScriptParse
        FinOnError = TaskErrors.ErrorFinOn
    End Enum
    ''' <summary>
    ''' Ignored_Error equals ErrorOther (1) and Extractor_Function_Error equals ErrorScriptParse
    ''' (2).
    ''' </summary>
    Public Enum TaskError
        Ignored_Error = TaskErrors.ErrorOther
        Extractor_Function_Error = TaskErrors.ErrorScriptParse
    End Enum

End Module
