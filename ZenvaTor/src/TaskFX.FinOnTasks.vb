' Starts FinOn jobs for the task runner and keeps the tasks table in step with them. Each start_
' function builds a late-bound FinOn object and loads it with the TaskID, the source (quelle) and
' the job inputs. The object either logs in itself or takes credentials fetched between ntcs_login
' and ntcs_logout, runs one FinOn method and is then dropped. Follow-up work is queued as new
' tasks scheduled a few seconds or minutes ahead. The status and list helpers write rows of the
' tasks table with single quotes doubled, and an error state also closes the task.
Imports System.Web
Imports MetaReaderEngine
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.DocumentLayoutAnalysis


Partial Module TaskFX 'TaskFunctions for FinOn

    ''' <summary>
    ''' Runs the Vollmachtsspiegel databox step for every company returned by ntcs_getOnlineValues,
    ''' reusing one FinOn object across companies. The function result is the value returned by the
    ''' last company whose call completed, so an earlier True can be overwritten by a later False.
    ''' Each success queues its own check task.
    ''' </summary>
    Public Function start_FinOn_vmspiegel_databox(ByVal TaskID As String, quelle As String)
        start_FinOn_vmspiegel_databox = False

        ' Declared As Object, so every member below is resolved late-bound at run time, and a
        ' misspelt member fails only when that line runs.
        Dim fo As Object = New FinOn
        fo.TaskID = TaskID
        fo.eMailBody = ""
        fo.quelle = quelle
        fo.islastlogin = False
        Dim logdaten(99)

        fo.inet = New Internet

        ' ntcs_logout follows the fetch directly, so no per-company FinOn work runs while that
        ' session is open.
        If ntcs_login() Then
            Dim finonvalues() As BMDNTCSSOAP.TBMDGhostOnlineValuesObj = ntcs_getOnlineValues()
            ntcs_logout()

            ' Nothing from the fetch ends the run without setting any task status; an empty array
            ' instead reaches the status check after the loop.
            If IsNothing(finonvalues) = True Then
                GoTo rf_end
            End If

            ' maxfa is the last index, not the count. Three companies give maxfa 2, indexes 0 to
            ' 2, logged as Firma (1) to Firma (3); an empty array gives -1 and the loop body is
            ' skipped.
            Dim maxfa As Integer = finonvalues.Length - 1 'Anzahl der Firmen
            For j As Integer = 0 To maxfa
                doLogDbg("Firma (" & j + 1 & "):" & finonvalues(j).FirmenNr, "", "Debug", False)
                Try
                    'load Firma
                    fo.finon_firma = finonvalues(j).FirmenNr.ToString
                    'load FinOn Logdaten
                    If j = maxfa Then
                        ' Marks the final company for the FinOn object; it is never reset, which
                        ' matters only because this is the last pass.
                        fo.islastlogin = True
                    End If
                    Dim isauto As Boolean = False
                    ' For any source other than soap the object first tries its own stored login.
                    ' Only when that returns False, or the source is soap, are the three
                    ' credentials decrypted from the fetched values with bmdecrypt.
                    If quelle <> "soap" Then
                        isauto = fo.getFinOnLoginAuto()
                    End If
                    If quelle = "soap" Or isauto = False Then 'Auto? > hier spielt die Musik! (sonst Standardwerte ziehen)
                        fo.finon_Teilnehmer = bmdecrypt(finonvalues(j).FinOnlineTeilnehmer)
                        fo.finon_Benutzer = bmdecrypt(finonvalues(j).FinOnlineBenutzer)
                        fo.finon_PIN = bmdecrypt(finonvalues(j).FinOnlinePin)
                    End If

                    start_FinOn_vmspiegel_databox = fo.finon_vmspiegel_databox

                    If start_FinOn_vmspiegel_databox Then
                        doLogDbg("Databox Überprüfungstask wird angelegt...", "", "Debug", False)
                        'Überprüfungstask anlegen
                        Dim dbcheckDate As Object = DateAdd(DateInterval.Minute, 3, Now)
                        Task_new_Vollmachtsspiegel_Databox_check(CDate(dbcheckDate), fo.finon_firma, TaskID, quelle)
                    End If

                Catch ex As Exception
                    ' An exception for one company is logged and the loop moves on; the result
                    ' kept so far is left unchanged.
                    doLogErr("Exception:" & ex.Message, "", False, "Debug") : Continue For
                End Try
            Next
            ' True only when the loop ran zero times; the FEHLER! state makes setTaskStatus close
            ' the task as an error.
            If finonvalues.Length = 0 Then
                setTaskStatus(TaskID, "FEHLER!", "ABBRUCH! Keine FinOn Zugangsdaten!", "stop")
                doLogErr("Keine Firmen mit FinOn Zugang gefunden!", "", False, "Debug")
                fo.inet = Nothing
                fo = Nothing
                Exit Function
            End If
        Else
            setTaskStatus(TaskID, "FEHLER!", "ABBRUCH! NTCS Login war nicht erfolgreich!", "stop")
            GoTo rf_end
        End If
rf_end:
        fo = Nothing
    End Function

    ''' <summary>
    ''' Runs as the scheduled check task: a fresh FinOn object logs in for the single company passed
    ''' in. The check runs only after getFinonlogin succeeds, otherwise the result stays False.
    ''' </summary>
    Public Function start_FinOn_vmspiegel_databox_check(ByVal TaskID As String, Firma As String, quelle As String)
        start_FinOn_vmspiegel_databox_check = False

        Dim fo As Object = New FinOn
        fo.TaskID = TaskID
        fo.finon_firma = Firma
        fo.quelle = quelle

        If fo.getFinonlogin Then
            start_FinOn_vmspiegel_databox_check = fo.finon_vmspiegel_databox_check()
        End If

        fo = Nothing
    End Function

    ''' <summary>
    ''' Reloads the main settings from the database. A failed read calls enaTasks(False, True) and
    ''' endGhost and returns False. Otherwise a customer number still at -1 is looked up through
    ''' ntcs_getCustomerInfo and saved once known, and the SOAP endpoint is rebuilt from
    ''' sys_NTCS_SOAP_Service.
    ''' </summary>
    Public Function readMainSettings(TaskID As Object) As Boolean
        setTaskStatus(TaskID, "läuft", "Einstellungen werden neu eingelesen...", "run")
        If Not dbGHOST.getMainSettings() Then
            enaTasks(False, True)
            endGhost()
            readMainSettings = False
        Else
            If GhostLic.CustomerNumber = -1 Then
                'Kundennummer bei Bedarf über NTCS ermitteln
                ntcs_getCustomerInfo(False)
            End If
            ' The finished status is written before the URL is built, so the task can show success
            ' while the catch below still returns False.
            setTaskStatus(TaskID, "beendet", "Einstellungen neu eingelesen.", "success")
            If GhostLic.CustomerNumber > -1 Then
                dbGHOST.saveSetting("hide_sys_customerid", GhostLic.CustomerNumber)
            End If
            Try
                NTCS.Url = "http://" & sys_NTCS_SOAP_Service & "/soap/IBMDSOAPGhost"
            Catch ex As Exception
                doLogErr("Fehler bei Initialisierung des NTCS SOAP Services: " & ex.Message, "NTCS SOAP Service", False, "Debug")
                doLogDbg("gesetzter NTCS SOAP Host Parameter: [" & sys_NTCS_SOAP_Service & "]", "NTCS SOAP Service", "Debug", False)
                readMainSettings = False : Exit Function
            End Try
            readMainSettings = True
        End If
    End Function

    ''' <summary>
    ''' Uses the same per-company credential loop as the databox start, but calls finon_Logdaten and
    ''' has no Try block, so an exception for one company leaves the function. It returns True once
    ''' past the loop, also when ntcs_login fails or the fetch gives Nothing. Only an empty array
    ''' exits without assigning, which returns False.
    ''' </summary>
    Public Function start_FinOn_Logdaten(ByVal TaskID As String, quelle As String) As Boolean
        Dim fo As New FinOn
        fo.TaskID = TaskID
        If ntcs_login() Then
            Dim finonvalues() As BMDNTCSSOAP.TBMDGhostOnlineValuesObj = ntcs_getOnlineValues()
            ntcs_logout()
            If IsNothing(finonvalues) = False Then
                Dim maxfa As Integer = finonvalues.Length - 1 'Anzahl der Firmen
                For j As Integer = 0 To maxfa
                    doLogDbg("Firma (" & j + 1 & "):" & finonvalues(j).FirmenNr, "FinOn Logdaten", "Debug", False)
                    'load Firma
                    fo.finon_firma = finonvalues(j).FirmenNr.ToString

                    'load FinOn Logdaten
                    Dim isauto As Boolean = False
                    If quelle <> "soap" Then
                        isauto = fo.getFinOnLoginAuto()
                    End If
                    If quelle = "soap" Or isauto = False Then 'Auto? > hier spielt die Musik! (sonst Standardwerte ziehen)
                        fo.finon_Teilnehmer = bmdecrypt(finonvalues(j).FinOnlineTeilnehmer)
                        fo.finon_Benutzer = bmdecrypt(finonvalues(j).FinOnlineBenutzer)
                        fo.finon_PIN = bmdecrypt(finonvalues(j).FinOnlinePin)
                    End If

                    fo.finon_Logdaten()
                Next
                If finonvalues.Length = 0 Then
                    setTaskStatus(TaskID, "FEHLER!", "ABBRUCH! Keine FinOn Zugangsdaten!", "stop")
                    doLogErr("Keine Firmen mit FinOn Zugang gefunden!", "FinOn Logdaten", False, "Debug")
                    fo.inet = Nothing
                    fo = Nothing
                    Exit Function
                End If
            End If
        End If
        start_FinOn_Logdaten = True
    End Function

    ''' <summary>
    ''' Passes the amount string and the manual tax office number straight to Uebertragungsantrag.
    ''' Unlike the Vollmacht starters, no getFinonlogin call is made here.
    ''' </summary>
    Public Function start_finon_Uebertragungsantrag(ByVal TaskID As String, ubetrag As String, FAStNrMan As String, quelle As String)
        start_finon_Uebertragungsantrag = False

        Dim fo As Object = New FinOn
        fo.TaskID = TaskID
        fo.quelle = quelle

        start_finon_Uebertragungsantrag = fo.Uebertragungsantrag(ubetrag, FAStNrMan)
        fo = Nothing
    End Function

    Public Function start_finon_LohnzettelAbfrage(ByVal TaskID As String, cStNr As String, Jahr As String, quelle As String)
        start_finon_LohnzettelAbfrage = False

        ' finon_LohnzettelAbfrage takes no arguments, so the tax number and year must be set on
        ' the object before the call.
        Dim fo As Object = New FinOn
        fo.TaskID = TaskID
        fo.klStNr = cStNr
        fo.Jahr = Jahr
        fo.quelle = quelle
        'Client-/SteuerNummer und Jahr in den Context schieben
        start_finon_LohnzettelAbfrage = fo.finon_LohnzettelAbfrage()
        fo = Nothing
    End Function
    Public Function start_finon_jahreszusammenstellung(ByVal TaskID As String, cStNr As String, Jahr As String, quelle As String)
        start_finon_jahreszusammenstellung = False

        ' As with the Lohnzettel query, klStNr and Jahr are read from the object by the
        ' argumentless FinOn method.
        Dim fo As Object = New FinOn
        fo.TaskID = TaskID
        fo.klStNr = cStNr
        fo.Jahr = Jahr
        fo.quelle = quelle
        'Client-/SteuerNummer und Jahr in den Context schieben
        start_finon_jahreszusammenstellung = fo.finon_Jahreszusammenstellung()
        fo = Nothing
    End Function

    ''' <summary>
    ''' Logs in for the given company and returns only the success flag of the single-authorization
    ''' response. The other fields of the VollmachtResponse4 are not passed on.
    ''' </summary>
    Public Function start_finon_vollmachtsstatus(ByVal TaskID As String, cStNr As String, firma As String, quelle As String)
        start_finon_vollmachtsstatus = False

        Dim fo As Object = New FinOn
        fo.TaskID = TaskID
        fo.klStNr = cStNr
        fo.finon_firma = firma
        fo.quelle = quelle
        'login
        If fo.getFinonlogin Then
            Dim vmres As New ZenvaTor.FinOn.VollmachtResponse4
            vmres = fo.finon_vertretungeinzel
            start_finon_vollmachtsstatus = vmres.success
        End If
        fo = Nothing
    End Function

    ''' <summary>
    ''' The mirror task is queued eight seconds ahead only when getTaskError reports ErrorNone for
    ''' this task and sys_VMSpiegel_refreshaftervm is set. The return value of finon_vollmacht does
    ''' not gate this. TaskID must convert with CLng.
    ''' </summary>
    Public Function start_FinOn_Vollmacht(ByVal TaskID As String, vmreq As FinOn.VollmachtRequest4, quelle As String)
        start_FinOn_Vollmacht = False

        Dim fo As Object = New FinOn
        fo.TaskID = TaskID
        fo.finon_firma = vmreq.Firma
        fo.quelle = quelle
        'login
        If fo.getFinonlogin Then
            start_FinOn_Vollmacht = fo.finon_vollmacht(vmreq)
            If getTaskError(CLng(TaskID)) = TaskErrors.ErrorNone Then
                Dim vmspiegeldate As Object = DateAdd(DateInterval.Second, 8, Now)
                'nach start Vollmachtsspiegel-Task ausführen, wenns passt
                If sys_VMSpiegel_refreshaftervm Then
                    Task_new_Vollmachtsspiegel(CDate(vmspiegeldate), 0)
                Else
                    doLogDbg("Vollmachtspiegel wird nicht aktualisiert! (laut Einstellung)", "", "Debug", False)
                End If
            End If
        End If

        fo = Nothing
    End Function
    ''' <summary>
    ''' Returns the state text of one task, or an empty string when getDS returns Nothing.
    ''' add2TaskList likewise treats Nothing from getDS as no matching row.
    ''' </summary>
    Public Function getTaskState(TaskID As String) As String
        Dim t_ds As DataSet = dbGHOST.getDS(String.Format("select state from tasks where(taskid='{0}');", Replace(TaskID, "'", "''")))
        If t_ds IsNot Nothing Then
            getTaskState = t_ds.Tables(0).Rows(0).ItemArray(0).ToString
        Else
            getTaskState = ""
        End If
    End Function


    ''' <summary>
    ''' Returns the id of a task in TaskRunning, or Nothing. With several running rows, only the
    ''' first row returned is used.
    ''' </summary>
    Public Function getBusyTaskID() As String
        getBusyTaskID = Nothing
        Dim t_ds As DataSet = dbGHOST.getDS("select taskid from tasks where(taskstate=" & TaskFX.TaskStates.TaskRunning & ");")
        If t_ds IsNot Nothing Then
            getBusyTaskID = t_ds.Tables(0).Rows(0).ItemArray(0).ToString
        End If
    End Function

    ''' <summary>
    ''' Builds a single UPDATE for the task. ausgabe is written only when stxt2 is not empty, so an
    ''' empty text keeps the previous output. errordescription passes through makesafestring and
    ''' remBrk. FEHLER! or ERROR! also sets taskstate to TaskError and closedat to now; e.g. (7,
    ''' "FEHLER!", "") gives Set state='FEHLER!',taskstate=…,closedat=… where taskid='7'.
    ''' </summary>
    Public Sub setTaskStatus(ByVal ikey, stxt1, stxt2, icon, Optional errordescription = "")
        If sys_debug_html Then
            doLogDbg(stxt2, "", "Debug", False)
        End If
        Dim errtxt = ""
        If errordescription <> "" Then
            errtxt = ",errordescription='" & remBrk(makesafestring(errordescription)) & "'"
        End If
        Dim tausgabe = ""
        If stxt2 <> "" Then
            ' The trailing comma lets the state assignment follow directly; with no output, the
            ' SET clause starts with state.
            tausgabe = "ausgabe='" & Replace(CStr(stxt2), "'", "''") & "',"
        End If
        If stxt1 = "FEHLER!" Or stxt1 = "ERROR!" Then 'Aktuellen Task stoppen zum Sortieren der TaskList!
            errtxt = errtxt & ",taskstate=" & CStr(TaskFX.TaskStates.TaskError) & ",closedat=" & dt2str(Now)
        End If
        dbGHOST.execSQL("update tasks " & "Set " & tausgabe & "state='" & Replace(CStr(stxt1), "'", "''") & "'" & errtxt & " where taskid='" & Replace(CStr(ikey), "'", "''") & "'", "", False)
    End Sub

    ''' <summary>
    ''' Works like setTaskStatus but always writes progresstext, so leaving it out clears it to an
    ''' empty string. It also does not echo the text to the debug log.
    ''' </summary>
    Public Sub setSVSTaskStatus(ByVal taskid As String, state As String, ausgabe As String, Optional progresstext As String = "", Optional errordescription As String = "")
        Dim errtxt = ""
        If errordescription <> "" Then
            errtxt = ",errordescription='" & remBrk(makesafestring(errordescription)) & "'"
        End If
        Dim tausgabe = ""
        If ausgabe <> "" Then
            tausgabe = "ausgabe='" & Replace(ausgabe, "'", "''") & "',"
        End If
        If state = "FEHLER!" Or state = "ERROR!" Then 'Aktuellen Task stoppen zum Sortieren der TaskList!
            errtxt = errtxt & ",taskstate=" & CStr(TaskFX.TaskStates.TaskError) & ",closedat=" & dt2str(Now)
        End If
        dbGHOST.execSQL("update tasks set progresstext='" & Replace(progresstext, "'", "''") & "'," & tausgabe & "state='" & Replace(state, "'", "''") & "'" & errtxt & " where taskid='" & Replace(taskid, "'", "''") & "'", "", False)

    End Sub

    ''' <summary>
    ''' Writes one column with text cut to 255 characters by maxStr, after makesafestring and
    ''' remBrk. fld is placed into the SQL as given, so callers pass a column name.
    ''' </summary>
    Public Sub setTaskValue(ByVal ikey, fld, txt)
        Dim maxlen = 255
        Dim itxt = remBrk(makesafestring(CStr(txt)))
        dbGHOST.execSQL("update tasks set " & fld & "='" & maxStr(itxt, maxlen) & "' where taskid='" & Replace(CStr(ikey), "'", "''") & "'", "", False)
    End Sub

    ''' <summary>
    ''' Draws ids from getnextTaskID until one is not yet in the table. On the eighth taken id it
    ''' logs a conflict and returns an empty string. With ifnotexists, an existing row with the same
    ''' fx wins and its id is returned instead of the drawn one. With nosave the new id is returned
    ''' and logged without an insert.
    ''' </summary>
    Public Function add2TaskList(items() As Object, Optional fxrun As String = "", Optional isloaded As Boolean = False, Optional parentTaskID As String = "", Optional nosave As Boolean = False, Optional ifnotexists As Boolean = False, Optional quelle As String = "ghost") As String
        add2TaskList = ""
        Try
            Dim taskid As String = ""
            Dim i = 0
            Do
                i = i + 1
                taskid = getnextTaskID()
                ' The result is set before the insert, so an exception after this line still
                ' returns the last drawn id.
                add2TaskList = taskid
                If dbGHOST.getDS("SELECT taskid From tasks where(taskid='" & taskid & "')") Is Nothing Then
                    Exit Do
                Else
                    If i >= 8 Then
                        add2TaskList = ""
                        doLogErr("neuer Task wurde nicht angelegt. ID Konflikt!", "SYSTEM", False, "Debug")
                        Exit Function
                    End If
                    doLogDbg("neuer Task/ID (" & isloaded & ") " & taskid & " (already in table)", "SYSTEM", "Debug", False)
                End If
            Loop
            If ifnotexists Then
                Dim t_ds As DataSet = dbGHOST.getDS("SELECT taskid From tasks Where (fx='" & Replace(fxrun, "'", "''") & "')")
                If Not t_ds Is Nothing Then
                    add2TaskList = t_ds.Tables(0).Rows(0).ItemArray(0)
                    doLogDbg("neuer Task (" & fxrun & ") ist bereits in der Taskliste vorhanden.", "SYSTEM", "Debug", False)
                    Exit Function
                End If
            End If
            If Not nosave Then
                ' items holds state (0), repeat (1), start (2, also stored as orgstart), aufgabe
                ' (3) and ausgabe (4). restarts, progress and errorcode start at 0, and taskstate
                ' starts as TaskNew.
                dbGHOST.execSQL("insert into tasks (taskid,restarts,parenttaskid,repeat,start,orgstart,aufgabe,ausgabe,fx,state,taskstate,progress,errorcode,quelle) values('" & Replace(taskid, "'", "''") & "',0,'" & Replace(parentTaskID, "'", "''") & "'," & items(1) & "," & dt2str(items(2)) & "," & dt2str(items(2)) & ",'" & Replace(CStr(items(3)), "'", "''") & "','" & Replace(CStr(items(4)), "'", "''") & "','" & Replace(fxrun, "'", "''") & "','" & Replace(CStr(items(0)), "'", "''") & "'," & TaskFX.TaskStates.TaskNew & ",0,0,'" & Replace(quelle, "'", "''") & "')", "", False)
            End If
            doLogDbg("neuer Task/ID " & taskid & ":" & items(3) & " zur Verarbeitungsliste hinzugefügt!", "SYSTEM", "Debug", False)
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "", False, "Debug") : Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Deletes only rows whose parenttaskid equals pTaskID. Tasks whose parent is one of those
    ''' children are not matched.
    ''' </summary>
    Public Sub killTasksParent(pTaskID As String)
        doLogDbg("Tasks werden gelöscht mit ParentTaskID='" & pTaskID & "'", "SYSTEM", "Debug", False)
        dbGHOST.execSQL("delete from tasks where parenttaskid='" & Replace(pTaskID, "'", "''") & "'", "", False)
    End Sub


End Module
