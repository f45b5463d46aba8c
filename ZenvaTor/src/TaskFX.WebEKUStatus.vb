Imports BMDGhost

Partial Module TaskFX
    ' Status callback of the WEBEKU helper for the start_webeku_* tasks. The closures m (Beitragskonto) and
    ' n (Beschaeftigtenstand) hold its handling; the task's fx gives what they captured, and the handler
    ' of the running task keeps its state (n.cc, the box task) from one status to the next.
    Private WebEKUm As m, WebEKUn As n
    Sub WebEKUupdateStatus2(ByVal firma As String, ByVal taskid As String, ByVal logPath As String, ByVal ts As WEBEKU.TaskStatus)
        If Not ((WebEKUm IsNot Nothing AndAlso WebEKUm.bn = taskid) Or (WebEKUn IsNot Nothing AndAlso WebEKUn.ca = taskid)) Then
            Dim a() As String = Split(getTaskDetails(taskid).FX & ";;;;;;;;;", ";")
            WebEKUm = Nothing : WebEKUn = Nothing
            If a(0) = "start_webeku_Beschaeftigtenstand" Then
                WebEKUn = New n(Nothing) With {.bu = logPath, .bv = firma, .bw = taskid, .bz = a(3), .ca = taskid, .cb = a(2), .cd = CLng(firma), .ce = a(4), .cf = a(5), .cg = a(6), .ch = a(7)}
            Else
                WebEKUm = New m With {.bf = logPath, .bg = firma, .bh = taskid, .bk = a(3), .bl = New WEBEKU(Nothing), .bm = a(2), .bn = taskid, .bo = CLng(firma)}
                WebEKUm.bl.Settings.BuDatVon = a(8) : WebEKUm.bl.Settings.BuDatBis = a(9)
            End If
        End If
        If WebEKUn IsNot Nothing Then WebEKUn.cm(ts) Else WebEKUm.bs(ts)
    End Sub
    Partial Friend NotInheritable Class m
        Public bf As String
        Public bg As String
        Public bh As String
        Public bj As Boolean
        Public bk As String
        Public bl As WEBEKU
        Public bm As String
        Public bn As String
        Public bo As Long
        Public bp As Object
        Public bq As TaskCompletionSource(Of Boolean)
        Friend Sub bs(ByVal progress As WEBEKU.TaskStatus)
            Dim timeStamp As String = DateTime.Now.ToString("HH:mm:ss.fff")
            If progress.Type <> WEBEKU.MessageTypes.Update Then
                Dim logFile As String = String.Empty
                Try
                    logFile = IO.Path.Combine(bf, $"WEBEKU_{DateTime.Now.ToString("yyyyMMdd")}.log")
                    Using F As New IO.StreamWriter(logFile, True)
                        F.WriteLine($"{timeStamp}{vbTab}{progress.Type.ToString}{vbTab}{progress.Topic.ToUpper()}{vbTab}{progress.Message}{vbTab}{progress.Data}")
                    End Using
                Catch ex As Exception
                End Try
            End If
            If progress.Type = WEBEKU.MessageTypes.Debug Then
                doLogDbg($"{progress.Message} {progress.Data}", "WeBeKu[Beitragskonto]", "Debug", False)
            ElseIf progress.Type = WEBEKU.MessageTypes.Update Then
                Dim sql As String = progress.Data
                sql = sql.Replace("@FIRMA@", bg).Replace("@TASKID@", bh)
                dbGHOST.execSQL(sql, "", False)
            ElseIf progress.Type = WEBEKU.MessageTypes.Info Then
                If progress.Topic = "MITTEILUNG" Then
                    'Wichtige Mitteilungen, aber das kann ja noch mehr sein...
                    If bj Then
                        If ntcs_login() Then
                            If getMitarbeiter(bk, zu_WEBEKU_zu_mitarb_bereich, False) Then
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
                        If zu_WEBEKU_beitragskonto_workflow = "aufgabe" Or zu_WEBEKU_beitragskonto_workflow = "dokument" Then
                            doLogDbg(startUpper(zu_WEBEKU_beitragskonto_workflow) & " wird erstellt...", "WeBeKu[Beitragskonto]", "Debug", False)
                            If ntcs_login() Then
                                Dim title As String = $"Buchungen WEBEKU-Konto von {bl.Settings.BuDatVon} bis {bl.Settings.BuDatBis} (Beitragsnummer {bm})"
                                doLogDbg(title, "WeBeKu[Beitragskonto]", "Debug", False)
                                Dim ok As Boolean = getMitarbeiter(bk, zu_WEBEKU_zu_mitarb_bereich, False)
                                If ok = False Then
                                    updateTaskError(bn, 1, "NTCS Mitarbeiter nicht gefunden!")
                                    setTaskStatus(bn, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop", "")
                                    doLogErr("NTCS Mitarbeiter nicht gefunden!", "WeBeKu", False, "Debug")
                                    ntcs_logout()
                                    If zu_WEBEKU_rueckfall_email <> "" Then
                                        If sendMail(getFirmaEMailStr(zu_WEBEKU_rueckfall_email, bo.ToString), $"BMDGHOST {title}", $"{title} im Anhang.", fn, False, "", False) Then
                                            doLogDbg("eMail mit Beitragskonto erfolgreich versendet.", "WeBeKu[Beitragskonto]", "Debug", False)
                                        End If
                                    End If
                                Else
                                    If zu_WEBEKU_beitragskonto_workflow = "aufgabe" Then
                                        ok = ntcs_createAufgabe($"{title} im Anhang.", zu_WEBEKU_aufgabe_kategorienr, 2, zu_WEBEKU_aufgabe_erinnerungtage, "GR", 1, 500, fn, zu_WEBEKU_dokkat, "", "", False)
                                    Else
                                        Dim year As Integer = Now.Year
                                        If bl.Settings.BuDatBis.Length = 10 Then year = getInt(bl.Settings.BuDatBis.SubStr(bl.Settings.BuDatBis.Length - 4), 0)
                                        ok = ntcs_createDokument(title, fn, zu_WEBEKU_dokkat, year, -1, Nothing, False, "")
                                    End If
                                    If ok = False Then
                                        doLogErr("Aufgabe/Dokument konnte nicht erstellt werden!", "WeBeKu[Beitragskonto]", False, "Debug")
                                        If zu_WEBEKU_rueckfall_email <> "" Then
                                            sendMail(getFirmaEMailStr(zu_WEBEKU_rueckfall_email, bo.ToString), $"BMDGhost - {title}", $"{title} im Anhang.", fn, False, "", False)
                                        End If
                                    End If
                                    ntcs_logout()
                                End If
                            End If
                            delfile(fn)
                        End If
                    End If
                Else
                    doLogDbg($"{progress.Message} {progress.Data}", "WeBeKu[Beitragskonto]", "Debug", False)
                End If
            ElseIf progress.Type = WEBEKU.MessageTypes.Error Then
                setTaskStatus(bn, "FEHLER!", progress.Message, "run", "")
                doLogErr(progress.Message, "WeBeKu", False, "Debug")
            End If
        End Sub
        Friend Async Function bt() As Task
            bp = Await bl.GKKBeitragskonto()
            bq.SetResult(CBool(bp))
        End Function
    End Class
    Friend NotInheritable Class n
        Public bu As String
        Public bv As String
        Public bw As String
        Public bx As Boolean
        Public bz As String
        Public ca As String
        Public cb As String
        Public cc As String
        Public cd As Long
        Public ce As String
        Public cf As String
        Public cg As String
        Public ch As String
        Public ci As Boolean
        Public cj As Object
        Public ck As WEBEKU
        Public cl As TaskCompletionSource(Of Boolean)
        Public Sub New(ByVal other As n)
            If other IsNot Nothing Then
                bu = other.bu
                bv = other.bv
                bw = other.bw
                bx = other.bx
                bz = other.bz
                ca = other.ca
                cb = other.cb
                cc = other.cc
                cd = other.cd
                ce = other.ce
                cf = other.cf
                cg = other.cg
                ch = other.ch
                ci = other.ci
                cj = other.cj
                ck = other.ck
                cl = other.cl
            End If
        End Sub
        Friend Sub cm(ByVal progress As WEBEKU.TaskStatus)
            Dim timeStamp As String = DateTime.Now.ToString("HH:mm:ss.fff")
            Dim logFile As String = String.Empty
            Try
                logFile = IO.Path.Combine(bu, $"WEBEKU_{DateTime.Now.ToString("yyyyMMdd")}.log")
                Using F As New IO.StreamWriter(logFile, True)
                    F.WriteLine($"{timeStamp}{vbTab}{progress.Type.ToString}{vbTab}{progress.Topic.ToUpper()}{vbTab}{progress.Message}{vbTab}{progress.Data}")
                End Using
            Catch ex As Exception
            End Try
            If progress.Type = WEBEKU.MessageTypes.Debug Then
                doLogDbg($"{progress.Message} {progress.Data}", "WeBeKu[Beschaeftigtenstand]", "Debug", True)
            ElseIf progress.Type = WEBEKU.MessageTypes.Update Then
                Dim sql As String = progress.Data
                sql = sql.Replace("@FIRMA@", bv).Replace("@TASKID@", bw)
                dbGHOST.execSQL(sql, "", False)
            ElseIf progress.Type = WEBEKU.MessageTypes.Info Then
                If progress.Topic = "MITTEILUNG" Then
                    'Wichtige Mitteilungen, aber das kann ja noch mehr sein...
                    If bx Then
                        If ntcs_login() Then
                            If getMitarbeiter(bz, zu_WEBEKU_zu_mitarb_bereich, False) Then
                                ntcs_createAufgabe("WeBeKu wichtige Mitteilung(en).", zu_WEBEKU_aufgabe_kategorienr, 2, zu_WEBEKU_aufgabe_erinnerungtage, "GR", 1, 500, "", zu_WEBEKU_dokkat, "Wichtige Mitteilung(en) aus WeBeKu", progress.Data, False)
                            End If
                            ntcs_logout()
                        End If
                    End If
                ElseIf progress.Topic = "BOX" Then
                    If progress.Data = "empty" Then
                        updateTaskError(ca, 0, "Das Dokument befindet sich derzeit noch nicht in der WeBeKu-Box. Zur Abholung wurde ein gesonderter Task angelegt, welcher in Kürze das Dokument abgeholt und in Ihrem Archiv ablegt.")
                        doLogDbg("Neuer Task zur Abholung des Dokumentes aus der WeBeKu-Box wird angelegt...", "WeBeKu[Beschaeftigtenstand]", "Debug", True)
                        Dim taskData() As Object = {"warten", 0, DateAdd(DateInterval.Minute, 5, Now), $"GKK Beschäftigtenstand aus WeBeKu-Box holen ({cb})", "zur Taskliste hinzugefügt"}
                        cc = add2TaskList(taskData, $"start_webeku_Beschaeftigtenstand;{cd.ToString};{cb};{bz};{ce};{cf};{cg};{ch};1", False, "", False, False, "ghost")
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
                        If cc <> "" Then
                            dbGHOST.execSQL($"delete * from tasks where taskid='{cc.Replace("'", "''")}';", "", False)
                        End If
                        If ntcs_login() Then
                            Dim ok As Boolean = getMitarbeiter(bz, zu_WEBEKU_zu_mitarb_bereich, False)
                            If ok = False Then
                                updateTaskError(ca, 1, "NTCS Mitarbeiter nicht gefunden!")
                                setTaskStatus(ca, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop", "")
                                doLogErr("NTCS Mitarbeiter nicht gefunden!", "WeBeKu", False, "Debug")
                                ntcs_logout()
                                If zu_WEBEKU_rueckfall_email <> "" Then
                                    If sendMail(getFirmaEMailStr(zu_WEBEKU_rueckfall_email, cd.ToString), $"BMDGhost Beschäftigtenstand für Konto {cb}", $"Beschäftigtenstand für {cb} zum {New Date(CInt(ce.SubStr(0, 4)), CInt(ce.SubStr(4, 2)), CInt(ce.SubStr(6, 2))).ToShortDateString()} im Anhang.", fn, False, "", False) Then
                                        doLogDbg("eMail mit Beschäftigtenstand erfolgreich versendet.", "WeBeKu[Beschaeftigtenstand]", "Debug", True)
                                    End If
                                End If
                            Else
                                If zu_WEBEKU_beschaeftigtenstand_workflow = "aufgabe" Then
                                    ok = ntcs_createAufgabe($"Beschäftigtenstand per {New Date(CInt(ce.SubStr(0, 4)), CInt(ce.SubStr(4, 2)), CInt(ce.SubStr(6, 2))).ToShortDateString} (Beitragsnummer {cb}) im Anhang.", zu_WEBEKU_aufgabe_kategorienr, 2, zu_WEBEKU_aufgabe_erinnerungtage, "GR", 1, 500, fn, zu_WEBEKU_dokkat, "", "", False)
                                Else
                                    ok = ntcs_createDokument($"Beschäftigtenstand per {New Date(CInt(ce.SubStr(0, 4)), CInt(ce.SubStr(4, 2)), CInt(ce.SubStr(6, 2))).ToShortDateString} (Beitragsnummer {cb})", fn, zu_WEBEKU_dokkat, New Date(CInt(ce.SubStr(0, 4)), CInt(ce.SubStr(4, 2)), CInt(ce.SubStr(6, 2))).Year, -1, Nothing, False, "")
                                End If
                                If ok = False Then
                                    doLogErr("Aufgabe/Dokument konnte nicht erstellt werden!", "WeBeKu[Beschaeftigtenstand]", False, "Debug")
                                    If zu_WEBEKU_rueckfall_email <> "" Then
                                        If sendMail(getFirmaEMailStr(zu_WEBEKU_rueckfall_email, cd.ToString), $"BMDGhost Beschäftigtenstand für Konto {cb}", $"Beschäftigtenstand für {cb} zum {New Date(CInt(ce.SubStr(0, 4)), CInt(ce.SubStr(4, 2)), CInt(ce.SubStr(6, 2))).ToShortDateString} im Anhang.", fn, False, "", False) Then
                                            doLogDbg("eMail mit Beschäftigtenstand erfolgreich versendet.", "WeBeKu[Beschaeftigtenstand]", "Debug", True)
                                        End If
                                    End If
                                Else
                                    doLogDbg("Aufgabe/Dokument mit Beschäftigtenstand erfolgreich erstellt.", "WeBeKu[Beschaeftigtenstand]", "Debug", True)
                                End If
                                ntcs_logout()
                            End If
                        End If
                        delfile(fn)
                    End If
                Else
                    doLogDbg($"{progress.Message} {progress.Data}", "WeBeKu[Beschaeftigtenstand]", "Debug", True)
                End If
            ElseIf progress.Type = WEBEKU.MessageTypes.Error Then
                setTaskStatus(ca, "FEHLER!", progress.Message, "run", "")
                doLogErr(progress.Message, "WeBeKu[Beschaeftigtenstand]", False, "Debug")
            End If
        End Sub
        Friend Async Function cn() As Task
            If ci Then
                cj = Await ck.GKKGetBoxDocument("Beschäftigtenstand")
            Else
                cj = Await ck.GKKBeschaeftigtenstand()
            End If
            cl.SetResult(CBool(cj))
        End Function
    End Class
    Public Enum TaskStates
        TaskNone = 0
        TaskNew = 1
        TaskRunning = 2
        TaskFinished = 3
        TaskError = 4
    End Enum
    Public Enum TaskStates2
        TaskNone = 0
        TaskNew = 1
        TaskRunning = 2
        TaskFinished = 3
        TaskError = 4
        TaskIdle = 5
    End Enum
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
    Public Enum TaskErrorCode
        ParseError = TaskErrors.ErrorScriptParse
        FinOnError = TaskErrors.ErrorFinOn
    End Enum
    Public Enum TaskError
        Ignored_Error = TaskErrors.ErrorOther
        Extractor_Function_Error = TaskErrors.ErrorScriptParse
    End Enum

End Module
