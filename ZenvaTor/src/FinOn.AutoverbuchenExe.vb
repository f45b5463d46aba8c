' Posts a batch file automatically once its query tasks are complete, and reports each step
' through setTaskStatus. It first reads the progress of the query tasks under the same parent. If
' any is below 100, it reschedules itself five minutes later. If none are found, it stops.
' Otherwise it looks for the batch file in the stapel folder of the configured directory and, if
' that file exists and has lines, either runs bmdwin.exe directly or sends the file through an
' NTCS login, start, poll and logout sequence.
Imports System
Imports System.Data
Imports mx
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports HtmlAgilityPack

Partial Public Class FinOn

    ''' <summary>
    ''' Both the early exit and the normal end set the result to True, so a return always yields
    ''' True. Callers learn the outcome from the task status only.
    ''' </summary>
    Public Function finon_Autoverbuchen_exe()

        ' V1.0.124 Stapel bmd finon autoverbuchen
        'benötigte finon-steuerdaten in ghost.einstellungen
        '   finon_autoverbuchen
        '   finon_valnenex5_verzeichnis

        Finon_Autoverbuchen_exe = False

        Call setTaskStatus(TaskID, "läuft", "Autoverbuchen des Stapels wird durchgeführt...", "run", "")

        ' When the setting is off, the whole body is skipped and the task is simply marked
        ' finished at the bottom.
        If CBool(finon_autoverbuchen) Then
            ' Codes used below: 1 means go ahead, 2 means rescheduled because query tasks are
            ' still running, 3 means no query dataset came back.
            Dim taskstatus = 0
            ' Sorting ascending puts the lowest progress first, so row 0 being 100 means every
            ' matching query task is done. Single quotes in ParentTaskID are doubled so the id
            ' stays inside the SQL string literal.
            Dim ds As DataSet = dbGHOST.getDS("select progress from tasks where(fx like 'start_finon_avbabfrage%' and parenttaskid='" & Replace(ParentTaskID, "'", "''") & "') order by progress asc;")
            If Not ds Is Nothing Then
                If ds.Tables(0).Rows(0).ItemArray(0) = 100 Then ' alle Task abgeschlossen
                    taskstatus = 1
                Else
                    ' The run is closed as success and its start time is pushed back five minutes,
                    ' so the whole check repeats later.
                    Call doLogDbg("Autoverbuchen: Abfragetasks noch nicht abgeschlossen. Autoverbuchen wird um 5min verschoben...", "AVBAbfrage", "Debug", False)
                    Call setTaskStatus(TaskID, "beendet", "Autoverbuchen ohne Durchführung (fehlender Stapel) abgeschlossen.", "success", "")                                ' Taskstatus setzen
                    Call taskSetNewStartzeit(TaskID, 5, 0)
                    taskstatus = 2
                End If
            Else
                taskstatus = 3
                Call doLogErr("Keine Abfragen für Autoverbuchen vorhanden. Autoverbuchen wird abgebrochen.", "", False, "Debug")
                Call setTaskStatus(TaskID, "beendet", "Autoverbuchen ohne Durchführung (fehlende Abfragen) abgeschlossen.", "success", "")                                ' Taskstatus setzen
            End If

            ' Codes 2 and 3 leave here, because their status was already set above.
            If taskstatus <> 1 Then
                Finon_Autoverbuchen_exe = True
                Exit Function
            End If

            ' For example, if getPath gives C:\X, the program is C:\X\bin\bmdwin.exe and the batch
            ' is C:\X\stapel\VALNENEXGhost.txt.
            Dim bmd5Path = getPath(CStr(finon_valnenex5_verzeichnis))
            Dim bmdPath = bmd5Path & "\bin\"
            Dim stapelPath = bmd5Path & "\stapel\"
            Dim avbExe = bmdPath & "bmdwin.exe"

            Call doLogDbg("Autoverbuchen durchführen mit Parameter Druckername für Autoverbuchen = " & finon_autoverbuchen_druckername, "AVBAbfrage", "Debug", False)


            Call setTaskStatus(TaskID, "läuft", "Autoverbuchen wird gestartet...", "run", "")

            ' A missing or empty batch file is reported as success without posting, not as an
            ' error.
            If fileexists(stapelPath & "VALNENEXGhost.txt") = False Then
                Call doLogDbg("Autoverbuchen: fehlende Stapeldatei, Autoverbuchen wird nicht ausgeführt...", "AVBAbfrage", "Debug", False)
                Call setTaskStatus(TaskID, "beendet", "Autoverbuchen ohne Durchführung (fehlender Stapel) abgeschlossen.", "success", "")                                ' Taskstatus setzen
            Else
                Dim zeilen = fileLineCount(stapelPath & "VALNENEXGhost.txt")
                If zeilen < 1 Then
                    Call doLogDbg("Autoverbuchen: leere Stapeldatei, Autoverbuchen wird nicht ausgeführt...", "AVBAbfrage", "Debug", False)
                    Call setTaskStatus(TaskID, "beendet", "Autoverbuchen ohne Durchführung (leerer Stapel) abgeschlossen.", "success", "")                                ' Taskstatus setzen
                Else
                    ' Like with no wildcard compares the whole string, so only the exact value
                    ' "EXE" selects the direct program call. Any other value goes through NTCS.
                    If finon_autoverbuchen_methode Like "EXE" Then ' 1.0.124.8

                        Call doLogDbg("Stapel verbuchen: " & avbExe & " /P#UTIL#/stapxtn,00000000," & stapelPath & "VALNENEXGhost.txt", "AVBAbfrage", "Debug", False)
                        If exeProcess(avbExe, "/P#UTIL#/stapxtn,00000000," & stapelPath & "VALNENEXGhost.txt") Then
                            Call setTaskStatus(TaskID, "beendet", "Autoverbuchen abgeschlossen.", "success", "")                                ' Taskstatus setzen
                        Else
                            Call setTaskStatus(TaskID, "FEHLER!", "Fehler beim Aufruf der Stapelverarbeitung!", "stop", "")                                ' Taskstatus setzen
                        End If
                    Else
                        Call doLogDbg("Stapel (" & zeilen.ToString & " Zeilen) verbuchen: " & stapelPath & "VALNENEXGhost.txt", "AVBAbfrage", "Debug", False)
                        ' NTCS path. A failed login skips straight to the error status at the end
                        ' of this branch.
                        If ntcs_login() Then
                            Dim ntcsTaskId = ntcs_StartVALNENEXStapel(CStr(stapelPath & "VALNENEXGhost.txt"))
                            ' A missing task id means the batch never started, which is reported
                            ' like a failed call.
                            If Not ntcsTaskId Is Nothing Then
                                Dim sekunden = 0
                                ' The timeout grows with the batch size. For 4 lines it is 45 + 4
                                ' × 15 = 105 seconds.
                                Dim maxSekunden = 45 + zeilen * 15
                                Call setTaskStatus(TaskID, "läuft", "warte bis Verbuchen durchgeführt...", "run", "")

                                ' The loop keeps polling while the status value sorts below
                                ' stsFinished. With a 105-second limit, checks happen at 0, 2, …,
                                ' 104 seconds, and an unfinished task leaves the loop at 106.
                                While (ntcs_getTaskStatus(ntcsTaskId) < BMDNTCSSOAP.TBMDSOAPTaskStatus.stsFinished) And sekunden <= maxSekunden
                                    Call waitsecs(2)
                                    sekunden += 2
                                End While
                                ' The status is read once more after the loop, so the Select below
                                ' sees the latest state even after a timeout.
                                Dim stk As BMDNTCSSOAP.TBMDSOAPTaskStatus = ntcs_getTaskStatus(ntcsTaskId)
                                ' A timeout is only logged. The final status still comes from the
                                ' Select.
                                If sekunden > maxSekunden Then
                                    Call doLogErr("Timeout beim Aufruf der Stapelverarbeitung! Status: " & stk.ToString, "", False, "Debug")
                                End If

                                Select Case stk

                                    Case BMDNTCSSOAP.TBMDSOAPTaskStatus.stsError
                                        Call doLogErr("Fehler beim Aufruf der Stapelverarbeitung!", "", False, "Debug")
                                        Call setTaskStatus(TaskID, "FEHLER!", "Fehler beim Aufruf der Stapelverarbeitung!", "stop", "")                                ' Taskstatus setzen


                                    Case BMDNTCSSOAP.TBMDSOAPTaskStatus.stsFinished
                                        Call setTaskStatus(TaskID, "beendet", "Autoverbuchen abgeschlossen.", "success", "")                                ' Taskstatus setzen

                                    Case BMDNTCSSOAP.TBMDSOAPTaskStatus.stsTerminated
                                        Call doLogErr("Fehler/Abbruch beim Aufruf der Stapelverarbeitung!", "", False, "Debug")
                                        Call setTaskStatus(TaskID, "FEHLER!", "Fehler/Abbruch beim Aufruf der Stapelverarbeitung!", "stop", "")                                ' Taskstatus setzen

                                    ' Catches every other status, including a task still running
                                    ' when the wait ran out.
                                    Case Else
                                        Call doLogErr("Fehler #2 beim Aufruf der Stapelverarbeitung!", "", False, "Debug")
                                        Call setTaskStatus(TaskID, "FEHLER!", "Fehler #2 beim Aufruf der Stapelverarbeitung!", "stop", "")                                ' Taskstatus setzen

                                End Select
                            Else
                                'ERR

                                Call doLogErr("Fehler beim Aufruf der Stapelverarbeitung!", "", False, "Debug")
                                Call setTaskStatus(TaskID, "FEHLER!", "Fehler beim Aufruf der Stapelverarbeitung!", "stop", "")                                ' Taskstatus setzen

                            End If
                            ' Logout follows every successful login, whether or not the batch
                            ' started.
                            Call ntcs_logout()

                        Else
                            Call doLogErr("Fehler bei der Anmeldung an der Stapelverarbeitung!", "", False, "Debug")
                            Call setTaskStatus(TaskID, "FEHLER!", "Fehler bei der Anmeldung an der Stapelverarbeitung!", "stop", "")                                ' Taskstatus setzen
                        End If
                    End If
                End If
            End If
        Else
            ' Reached only when automatic posting is disabled.
            Call setTaskStatus(TaskID, "beendet", "Autoverbuchen ohne Durchführung abgeschlossen.", "success", "")                                ' Taskstatus setzen
        End If

        Finon_Autoverbuchen_exe = True
    End Function

End Class
