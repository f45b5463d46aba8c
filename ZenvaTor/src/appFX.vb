' Runs one pass of a task scheduler whose state lives in the tasks table: it purges old finished
' tasks, makes sure recurring housekeeping tasks exist, then picks the single earliest eligible
' task and acts on its state. A due 'warten' task is marked running and handed to a handler chosen
' by the first ';'-separated field of its fx column, with the later fields passed as arguments.
' Finished, failed, standby and unrecognised states are moved on by SQL updates instead of being
' run. Each call advances at most one task, so repeated calls walk the queue. GHFX.enaTasks is
' called with False before the work and with True after it.
Imports System.Threading
Imports System.Data.OleDb
Imports ZenvaTor.TaskFX

Public Class appFX


    ''' <summary>
    ''' Exceptions raised inside the Try are logged in the Catch block and written back to the
    ''' current task's row, and the pass still ends with the enaTasks(True, True) call.
    ''' </summary>
    Public Sub processTasks()

        ' Paired with the enaTasks(True, True) call at the end of the method, so the two bracket
        ' the whole pass.
        GHFX.enaTasks(False, False)

        Dim Aufgabe, TaskID, State, FX As String : Dim Repeat As Integer
        Dim Start, Closedat, orgstart As Date : Dim arrFX() As String
        Dim task As New TaskFX.TaskDetails
        ' tp holds the type field of the task being handled and is read in the Catch block to
        ' choose the recovery path; it starts empty, so a failure before any split takes the
        ' generic error path.
        Dim tp As String = ""

        Try

            ' Cutoff for cleanup: at 14:30, only non-repeating rows closed before 13:30 qualify.
            Dim compdate As Date = DateAdd(DateInterval.Hour, -1, Now)
            Using li_con As New OleDbConnection(dbGHOST.connectionString)

                li_con.Open()

                ' Rows are read before the delete below so each can be logged and, for one task
                ' type, passed to saveTask while it still exists.
                Using dbCmd As New OleDbCommand("select aufgabe,ausgabe,orgstart,fx,taskid,repeat,start from tasks where (closedat<" & dt2str(compdate) & " and repeat=0);", li_con)
                    Using dbReader As OleDbDataReader = dbCmd.ExecuteReader

                        While dbReader.Read
                            doLogDbg("delete old Task:" & dbReader("aufgabe") & ", " & dbReader("ausgabe") & ", " & dbReader("orgstart") & ",{" & dbReader("fx") & "}", "TASKS")

                            ' fx is a ';'-separated list whose field 0 is the task type, e.g.
                            ' "start_finon_dbxpastakt;a;b" gives tp "start_finon_dbxpastakt".
                            arrFX = Split(dbReader("fx"), ";", )
                            tp = arrFX(0)

                            ' saveTask is called only for dbxpastakt tasks whose output text lacks
                            ' the phrase "nicht erfolgreich angelegt".
                            If Not CStr(dbReader("ausgabe")).Contains("nicht erfolgreich angelegt") And tp = "start_finon_dbxpastakt" Then
                                saveTask(dbReader("taskid"), True)  'MOD 02.07.2020
                            End If

                        End While
                    End Using
                End Using

            End Using
            ' Uses the same fixed cutoff as the query above, so it removes the rows that were just
            ' logged and saved.
            dbGHOST.execSQL("delete from tasks where(closedat<" & dt2str(compdate) & " and repeat=0);")

            If GhostLic.IsSVSLicenced Then
                Using cn_0 As New OleDbConnection(dbGHOST.connectionString)
                    cn_0.Open()
                    Using cmd0 As New OleDbCommand("select start from tasks where (fx='svs_cockpit_report' and closedat Is Null);", cn_0)
                        Using dr0 As OleDbDataReader = cmd0.ExecuteReader
                            ' No open report task exists, so one is queued.
                            If Not dr0.Read Then
                                ' The next month is formatted with its day forced to 01 and the
                                ' time to 01:00, e.g. a run on the 20th schedules the report for
                                ' the 1st of the following month at 01:00.
                                Dim nsp As Date = "#" & Format(DateAdd(DateInterval.Month, 1, Now), "yyyy-MM-01 01:00:00") & "#"
                                Dim tid As String = TaskFX.add2TaskList({"warten", 0, nsp, "SVS-Cockpit Report", "zur Taskliste hinzugefügt"}, "svs_cockpit_report", False, "", False, False, "ghost")

                            End If
                        End Using
                    End Using
                    ' Matches the exact fx text 'svs_cockpit_init;' including the trailing
                    ' semicolon. An init task left idle for more than 10 seconds after its start
                    ' is set to 'warten', because the selection below never picks idle rows.
                    dbGHOST.execSQL("update tasks set state='warten' where (fx='svs_cockpit_init;' and state='idle' and DateDiff('s',start,now())>10);")
                    ' affectedRows is read directly after execSQL, so it reflects this update.
                    If dbGHOST.affectedRows > 0 Then doLogDbg("SVS-Cockpit Initialisierungstask aufgrund internem Timeout auf warten gesetzt.", "TASKS")
                End Using
            End If

            Using cn_1 As New OleDbConnection(dbGHOST.connectionString)
                cn_1.Open()
                ' Any row with this fx, open or closed, prevents a new update-check task from
                ' being created.
                Using cmd1 As New OleDbCommand("select start from tasks where (fx='start_update_check');", cn_1)
                    Using dr1 As OleDbDataReader = cmd1.ExecuteReader
                        If Not dr1.Read Then
                            Task_new_Update(calcUpdStartOffset, 1)
                        End If
                    End Using
                End Using
            End Using

            ' Grows by one taskid exclusion for each row whose details cannot be read.
            Dim skipSql As String = ""
            Do While True

                ' Only the first row is used: the open or repeating, non-idle task with the
                ' earliest start. Each call handles at most one task. skipSql collects tasks whose
                ' details could not be read, so a retry skips them.
                Dim nextTaskDs As DataSet = dbGHOST.getDS($"select * from tasks where ((closedat Is Null or repeat>0) and state<>'idle' {skipSql}) order by start asc;")
                ' A Nothing result means there is no candidate row, so the loop ends.
                If nextTaskDs Is Nothing Then Exit Do

                ' Read from the raw row before fillTaskDetails so the failure branch can still
                ' name the task.
                TaskID = nextTaskDs.Tables(0).Rows(0).Item("taskid")
                task = fillTaskDetails(nextTaskDs)

                If task IsNot Nothing Then
                    Exit Do
                Else
                    doLogErr("Details zu TaskID {" & TaskID & "} konnten nicht gelesen werden.", , , )
                    ' E.g. after a failure on id abc the filter gains " and taskid<>'abc'", and
                    ' the next query returns the next-earliest task.
                    skipSql &= " and taskid<>'" & TaskID & "'"
                    ' Short pause before the retry query.
                    Thread.Sleep(1)
                End If
            Loop

            If task IsNot Nothing Then

                TaskID = task.TaskID
                Aufgabe = task.Aufgabe
                orgstart = task.OrgStart
                Dim Restarts As Integer = task.Restarts
                State = task.State
                Start = task.Start
                Repeat = task.Repeat
                Closedat = task.Closedat
                FX = task.FX
                Dim quelle As String = task.quelle

                ' With no wildcard characters in the pattern, Like acts as a whole-string
                ' comparison here and in the branches below.
                If State Like "beendet" Then  'MOD 25.07.2020
                    If Repeat > 0 Then
                        ' Computes the next run after now. Example: orgstart Mon 08:00, Repeat 24,
                        ' now Wed 09:00 gives Mon 07:00, then Tue 08:00, Wed 08:00 and Thu 08:00,
                        ' where the loop stops. If orgstart lies more than an hour ahead, the loop
                        ' body does not run and Start stays orgstart minus one hour.
                        Start = DateAdd(DateInterval.Hour, -1, orgstart)
                        Dim orgstart2 As Date = orgstart
                        Do While Start < Now
                            ' A Repeat of 5000 means one calendar month per step; any other
                            ' positive value is a number of hours.
                            If Repeat = 5000 Then
                                Start = DateAdd(DateInterval.Month, 1, orgstart2)
                            Else
                                Start = DateAdd(DateInterval.Hour, Repeat, orgstart2)
                            End If
                            orgstart2 = Start
                        Loop
                        ' Both orgstart and start are written, so the next recurrence is derived
                        ' from this new run time rather than the old one.
                        dbGHOST.execSQL("update tasks set orgstart=" & dt2str(Start) & ",start=" & dt2str(Start) & ",state='warten',taskstate=" & TaskStates.TaskNone & " where taskid='" & TaskID & "'")

                    ElseIf Closedat <> #12:00:00 AM# Then

                        ' The task already has a close time. Once at least sys_task_remove minutes
                        ' have passed it is deleted; until then it is only flagged finished. E.g.
                        ' closed 90 minutes ago with sys_task_remove at 60 gives a delete.
                        Dim mtc As Long = DateDiff(DateInterval.Minute, Closedat, Date.Now)
                        If mtc >= sys_task_remove Then
                            dbGHOST.execSQL("delete from tasks where taskid='" & TaskID & "'")
                        Else
                            dbGHOST.execSQL("update tasks set taskstate=" & TaskStates.TaskFinished & " where taskid='" & TaskID & "'")
                        End If

                    Else
                        ' A finished, non-repeating task without a close time gets one now, so a
                        ' later pass takes the age check above.
                        dbGHOST.execSQL("update tasks set taskstate=" & TaskStates.TaskFinished & ",closedat=" & dt2str(Now) & " where taskid='" & TaskID & "'")
                    End If


                ElseIf State Like "FEHLER!" Or State Like "ERROR!" Then  'CHANGED 17.01.2020
                    ' The failed task is closed as 'beendet' with TaskError; a later pass then
                    ' handles it through the 'beendet' branch.
                    doLogErr("TaskError: " & Aufgabe & " {ID:" & TaskID & "}", , , )
                    dbGHOST.execSQL("update tasks set state='beendet',taskstate=" & TaskStates.TaskError & ",closedat=" & dt2str(Now) & " where taskid='" & TaskID & "'")

                ElseIf State Like "standby" Then
                    doLogDbg("Task im Standby: " & Aufgabe & ", " & State & ", " & TaskID & ", " & FX, "TASKS")
                    ' Standby tasks go back to 'warten' and become due again by their start time.
                    dbGHOST.execSQL("update tasks set state='warten',taskstate=" & TaskStates.TaskNone & " where taskid='" & TaskID & "'")

                ElseIf State Like "warten" Then

                    ' Both times are fixed-width strings ordered from year down to second, so
                    ' string comparison equals time comparison at one-second precision.
                    Dim cmpx As String = Format(Now, "yyyyMMddHHmmss")
                    Dim cmpb As String = Format(Start, "yyyyMMddHHmmss")

                    If cmpx >= cmpb Then

                        arrFX = Split(FX, ";", )
                        tp = arrFX(0)

                        ' When the internet check is enabled and fails, the task is only moved
                        ' later by sys_retry_nointernet and not run.
                        If sys_internetcheck And Not checkInternet() Then
                            taskSetNewStartzeit(TaskID, sys_retry_nointernet, 0)

                        Else

                            ' Marked running with a cleared error code before the handler is
                            ' called, so the handler starts from a clean row.
                            dbGHOST.execSQL("update tasks set taskstate=" & TaskStates.TaskRunning & ",errorcode=" & TaskErrors.ErrorNone & " where taskid='" & TaskID & "'")

                            ' Branches above the GhostLic check run whatever the Ghost licence is.
                            If tp = "start_readsettings" Then
                                Dim x = readMainSettings(TaskID)

                            ElseIf tp = "start_waitforntcs" Then
                                start_waitforntcs(TaskID)
                            ElseIf tp = "start_update_check" Then
                                start_Update_Check(TaskID)
                            ElseIf tp = "svs_cockpit_report" Then
                                Dim x = SVSCockpit_report(TaskID)

                            ElseIf tp = "svs_cockpit_docsproc" Then
                                Dim x = SVSCockpit_processDocuments(TaskID)
                            ElseIf tp = "svs_cockpit_init" Then
                                Dim x = SVSCockpit_init(TaskID)
                            ElseIf tp = "svs_cockpit_teiltask" Then
                                Dim x = SVSCockpit_teiltask(TaskID)
                            ElseIf tp = "start_ghoststatus" Then
                                start_GhostStatus(TaskID)
                            ElseIf Not GhostLic.IsGhostLicenced Then
                                taskSetNewStartzeit(TaskID, 60, 0)

                            ElseIf tp = "start_finon_vertretungsliste" Then
                                Dim x = start_FinOn_vmspiegel_databox(TaskID, quelle)

                            ElseIf tp = "start_webeku_Beitragskonto" Then
                                ' With at least 8 fields, FX is split again with four empty fields
                                ' appended so that indexes up to 11 exist even if some trailing
                                ' fields were absent.
                                If arrFX.Length > 7 Then
                                    arrFX = Split(FX & ";;;;", ";")
                                    Dim x = start_webeku_Beitragskonto24(TaskID, getLong(arrFX(1)), arrFX(2), arrFX(3), arrFX(4), arrFX(5), arrFX(6), arrFX(7), arrFX(8), arrFX(9), arrFX(10), arrFX(11))
                                Else
                                    ' With fewer fields, indexes 1 to 6 must still exist, and the
                                    ' extended arguments default to 0 and empty strings.
                                    Dim x = start_webeku_Beitragskonto24(TaskID, getLong(arrFX(1)), arrFX(2), arrFX(3), arrFX(4), arrFX(5), arrFX(6), 0, "", "", "", "")

                                End If

                            ElseIf tp = "start_webeku_Beschaeftigtenstand" Then
                                Dim alls As Boolean = False
                                ' alls is True only when fx has at least 9 fields; field 7 is
                                ' required in both cases.
                                If arrFX.Length - 1 > 7 Then
                                    alls = True
                                End If
                                Dim x = start_webeku_Beschaeftigtenstand24(TaskID, getLong(arrFX(1)), arrFX(2), arrFX(3), arrFX(4), arrFX(5), arrFX(6), arrFX(7), alls)

                            ElseIf tp = "start_finon_logdaten" Then
                                Dim x = start_FinOn_Logdaten(TaskID, quelle)

                            ElseIf tp = "start_finon_ergaenzungsersuchen" Then
                                Dim x = start_FinOn_Ergaenzungsersuchen(TaskID, quelle)  'MOD 13.04.2022

                            ElseIf tp = "start_finon_vmspiegel_databox_check" Then
                                Dim x = start_FinOn_vmspiegel_databox_check(TaskID, arrFX(1), quelle)

                            ElseIf tp = "start_finon_databox" Then
                                ' freq and dbxjahr are optional fields 1 and 2 and default to
                                ' empty strings.
                                Dim freq, dbxjahr As Object : freq = "" : dbxjahr = ""
                                If arrFX.Length > 1 Then freq = arrFX(1)
                                If arrFX.Length > 2 Then dbxjahr = arrFX(2)
                                Dim x = start_FinOn_Databox(TaskID, freq, dbxjahr, quelle)


                            ElseIf tp = "start_finon_databox_binfo" Then
                                ' With the BINFO option off, the task is closed without running
                                ' its handler.
                                If Not finon_BINFO_DataboxPA Then
                                    doLogDbg("BINFO zu Databox p.a. nicht aktiviert!", "TASKS")
                                    dbGHOST.execSQL("update tasks set state='beendet',taskstate=" & TaskStates.TaskNone & " where taskid='" & TaskID & "'")

                                Else
                                    Dim freq, dbxjahr As Object : freq = "" : dbxjahr = ""
                                    If arrFX.Length > 1 Then freq = arrFX(1)
                                    If arrFX.Length > 2 Then dbxjahr = arrFX(2)
                                    Dim x = start_FinOn_databox_binfo(TaskID, freq, dbxjahr, quelle)

                                End If

                            ElseIf tp = "start_finon_databox_pa" Then
                                Dim freq, dbxjahr As Object : freq = "" : dbxjahr = ""
                                If arrFX.Length > 1 Then freq = arrFX(1)
                                If arrFX.Length > 2 Then dbxjahr = arrFX(2)
                                ' When the BINFO option is on, the BINFO handler runs first; the
                                ' p.a. handler runs in either case.
                                If finon_BINFO_DataboxPA Then
                                    Dim x = start_FinOn_databox_binfo(TaskID, freq, dbxjahr, quelle)

                                End If
                                Dim y = Start_FinOn_databox_pa(TaskID, freq, dbxjahr, quelle)

                            ElseIf tp = "start_finon_dbxpastakt" Then
                                Dim myFreq As String = ""
                                ' Fields 1 to 3 are required and fields 4 to 9 are optional. E.g.
                                ' "start_finon_dbxpastakt;A;B;C;M" has 5 fields, so myFreq is "M",
                                ' dbxmon is 0 and the other optional values stay empty.
                                If arrFX.Length - 1 > 3 Then myFreq = arrFX(4)
                                Dim dbxjahr As String = ""
                                If arrFX.Length - 1 > 4 Then dbxjahr = arrFX(5)
                                Dim dbxmon As Integer = 0
                                If arrFX.Length - 1 > 5 Then dbxmon = getInt(arrFX(6))
                                Dim mydat As String = ""
                                If arrFX.Length - 1 > 6 Then mydat = arrFX(7)
                                Dim folder As String = ""
                                If arrFX.Length - 1 > 7 Then folder = arrFX(8)
                                Dim fileName As String = ""
                                If arrFX.Length - 1 > 8 Then fileName = arrFX(9)
                                Dim x = start_FinOn_dbxpastakt(TaskID, orgstart, fmtFAStNr(arrFX(1)), arrFX(2), arrFX(3), myFreq, dbxjahr, dbxmon, mydat, folder, fileName, quelle)

                            ElseIf tp = "start_edikte" Then
                                Dim x = start_edikte(TaskID)

                            ElseIf tp = "start_firmenbuch" Or tp = "start_firmencompass" Then
                                Dim x = start_Firmencompass(TaskID)

                            ElseIf tp = "start_finon_vollmacht" Then

                                ' Fields 1 to 16 are required. CLng, CBool and CInt throw on text
                                ' they cannot convert, which sends the task to the Catch block and
                                ' marks it 'FEHLER!'.
                                Dim tmpVMAntrag As New FinOn.VollmachtRequest4

                                tmpVMAntrag.FASteuerNummer = fmtFAStNr(arrFX(1))
                                tmpVMAntrag.Firma = CLng(arrFX(2))
                                tmpVMAntrag.Geldvollmacht = CBool(arrFX(3))
                                tmpVMAntrag.P90aBAO = CBool(arrFX(4))
                                tmpVMAntrag.PerFirmenNr = CLng(arrFX(5))
                                tmpVMAntrag.PersonenID = arrFX(6)
                                tmpVMAntrag.Quote_Ab = CInt(arrFX(7))
                                tmpVMAntrag.Quote_Bis = CInt(arrFX(8))
                                tmpVMAntrag.Ruecklegung_Vollmachten = CBool(arrFX(9))
                                tmpVMAntrag.Steuern = CBool(arrFX(10))
                                tmpVMAntrag.Vollmacht_alleiniger_Vertreter = CBool(arrFX(11))
                                tmpVMAntrag.ZustellAdresse = arrFX(12)
                                tmpVMAntrag.ZustellAdrID = CInt(arrFX(13))
                                tmpVMAntrag.Zustellvollmacht = CBool(arrFX(14))
                                tmpVMAntrag.ZustMitarbeiterFirmenNr = CLng(arrFX(15))
                                tmpVMAntrag.ZustMitarbeiterID_Bescheidzustellung = arrFX(16)
                                tmpVMAntrag.Quote_zuruecknehmen = False
                                ' Fields 17 to 19 are optional, with defaults False, 0 and -1.
                                If arrFX.Length - 1 > 16 Then tmpVMAntrag.Quote_zuruecknehmen = CBool(arrFX(17))
                                tmpVMAntrag.ZustellAdrIDFinOn = 0
                                If arrFX.Length - 1 > 17 Then tmpVMAntrag.ZustellAdrIDFinOn = CLng(arrFX(18))
                                tmpVMAntrag.ZustellAdrIDFinOnWiereg = -1
                                If arrFX.Length - 1 > 18 Then tmpVMAntrag.ZustellAdrIDFinOnWiereg = CLng(arrFX(19))

                                Dim x = start_FinOn_Vollmacht(TaskID, tmpVMAntrag, quelle)

                            ElseIf tp = "start_finon_LohnzettelAbfrage" Then
                                Dim x = start_finon_LohnzettelAbfrage(TaskID, fmtFAStNr(arrFX(1)), arrFX(2), quelle)

                            ElseIf tp = "start_finon_jahreszusammenstellung" Then
                                Dim x = start_finon_jahreszusammenstellung(TaskID, fmtFAStNr(arrFX(1)), arrFX(2), quelle)

                            ElseIf tp = "start_finon_vollmachtsstatus" Then
                                Dim x = start_finon_vollmachtsstatus(TaskID, fmtFAStNr(arrFX(1)), arrFX(2), quelle)

                            ElseIf tp = "start_finon_abfrage" Then
                                Dim var As Object = ""
                                ' Field 4 is optional and defaults to an empty string.
                                If arrFX.Length - 1 > 3 Then var = arrFX(4)
                                Dim x = start_FinOn_abfrage(TaskID, arrFX(1), arrFX(2), fmtFAStNr(arrFX(3)), CStr(var), quelle)


                            ElseIf tp = "start_finon_autoverbuchen" Then
                                Dim x = start_FinOn_Autoverbuchen(TaskID, quelle)

                            ElseIf tp = "start_finon_autoverbuchen_exe" Then
                                ' This handler receives the parent task id in place of quelle.
                                Dim x = start_FinOn_autoverbuchen_exe(TaskID, task.ParentTaskID)

                            ElseIf tp = "start_finon_avbabfrage" Then
                                Dim x = start_FinOn_avbabfrage(TaskID, arrFX(1), arrFX(2), fmtFAStNr(arrFX(3)), arrFX(4), arrFX(5), arrFX(6), arrFX(7), quelle)

                            ElseIf tp = "start_fc_reset" Then
                                Dim x = start_fc_reset(TaskID, CInt(arrFX(1)))

                            ElseIf tp = "start_fc_getliste" Then
                                Dim x = start_fc_getliste(TaskID, CInt(arrFX(1)))

                            ElseIf tp = "start_finon_zahlungsplan" Then
                                Dim x = start_FinOn_Zahlungsplan(TaskID, arrFX(1), arrFX(2), arrFX(3), quelle)

                            ElseIf tp = "start_finon_zahlungsplanauto" Then
                                Dim x = start_FinOn_ZahlungsplanAuto(TaskID, quelle)

                            ElseIf tp = "start_finon_manavb" Then
                                Dim x = start_FinOn_ManAVB(TaskID, arrFX(1), CLng(arrFX(2)), quelle)
                            ElseIf tp = "start_finon_Uebertragungsantrag" Then
                                Dim x = start_finon_Uebertragungsantrag(TaskID, arrFX(1), arrFX(2), quelle)
                            ElseIf tp = "start_protokolle" Or tp = "start_protokollanalyse" Then 'MOD 12.01.2021
                                start_Protokollanalyse(TaskID, quelle)

                            Else 'sonstiger Task
                                ' Only logged: the row keeps state 'warten' with the running
                                ' taskstate set above, so it stays eligible for later passes.
                                doLogErr("unknown Task: {" & Aufgabe & ", " & State & ", " & TaskID & ", " & FX & "}")
                            End If

                        End If
                    End If

                ElseIf State Like "läuft" Then

                ElseIf State Like "idle" Then

                Else
                    ' States not matched above are closed as 'beendet'; 'läuft' and 'idle' rows
                    ' are left untouched.
                    doLogDbg("Task ELSE: " & Aufgabe & ", " & State & ", " & TaskID & ", " & FX, "TASKS")
                    dbGHOST.execSQL("update tasks set state='beendet',taskstate=" & TaskStates.TaskNone & " where taskid='" & TaskID & "'")

                End If
            End If

        Catch ex As Exception
            doLogDbg("Exception at TaskFX: " & tp & ":" & ex.Message, "TASKS")
            doLogErr("Exception (Task):" & ex.Message, "TASKS")

            ' A failed dbxpastakt task is kept and rescheduled by 60 *
            ' finon_veranlagungsakt_scan_wdh. Any other failure sets 'FEHLER!' with a close time,
            ' which a later pass turns into 'beendet' with TaskError.
            If tp = "start_finon_dbxpastakt" Then
                setTaskValue(task.TaskID, "ausgabe", "Bitte Fehlerlog kontrollieren!")
                taskSetNewStartzeit(task.TaskID, 60 * finon_veranlagungsakt_scan_wdh, 0)
            Else
                dbGHOST.execSQL("update tasks set taskstate=" & TaskStates.TaskError & ",closedat=" & dt2str(Now) & ",ausgabe='Bitte Fehlerlog kontrollieren!',state='FEHLER!' where taskid='" & task.TaskID & "'")

            End If

        End Try
        ' The task object is released before the closing enaTasks call.
        task = Nothing

        GHFX.enaTasks(True, True)

    End Sub
End Class
