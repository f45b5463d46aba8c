' Queues and runs tasks that fetch a Databox p.a. tax file, look up automatic-booking data and
' send payment plans. Each Task_new_ routine writes a task row through add2TaskList. The command
' string names a start_ routine, followed by that routine's arguments separated by semicolons.
' Each start_ routine builds a fresh FinOn, copies its arguments into FinOn properties, calls one
' FinOn method and returns that result. start_FinOn_dbxpastakt can also re-queue itself under a
' corrected firma or reschedule itself. start_FinOn_ZahlungsplanAuto keeps its last run time in
' the setting hide_sys_ds_autozp.
Imports ZenvaTor.GHFX
Imports ZenvaTor.DBAccess
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.ServiceModel.Description
Imports ZenvaTor.BMDNTCSSOAP
Imports System.Net.Mail
Imports ZenvaTor.MailKitEx
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Reflection
Imports ZenvaTor.SysConfig
Imports Newtonsoft.Json.Linq
Imports System.ServiceProcess
Imports System.Globalization.CultureInfo
Imports ZenvaTor.TaskFX

Partial Module TaskFX
    ''' <summary>
    ''' Runs one queued tax-file task. It first checks the delivery authority through isZustVM, then
    ''' resolves a firma given as -1, and only then calls finon_SteuerAktListe. A failed run is
    ''' handled in one of three ways: it is re-queued with a newly found firma, rescheduled, or
    ''' stopped once it is too old. The return value is False whenever the current task row is not
    ''' finished successfully, including when it is replaced.
    ''' </summary>
    Public Function start_FinOn_dbxpastakt(ByVal TaskID As String, ByVal orgstart As Date, ByVal FaStNr As String, ByVal firma As String, ByVal Jahr As String, ByVal BArt As String, Optional ByVal verfnr As String = "", Optional ByVal nk As Integer = 0, Optional ByVal marks As String = "", Optional ByVal beschart As String = "", Optional ByVal beschdat As String = "", Optional ByVal quelle As String = "") As Boolean
        Dim FinOn As New FinOn
        FinOn.TaskID = TaskID
        FinOn.klStNr = FaStNr
        FinOn.ZRab = Jahr
        FinOn.finon_firma = firma

        ' Any nonzero result stops the task for good. The value 1 only adds a note that the number
        ' is entered several times with different authorities.
        Dim VMCheck As Integer = FinOn.isZustVM(FaStNr)
        Dim verm As String = ""
        If VMCheck <> 0 Then
            If VMCheck = 1 Then
                verm = "(mehrfach vermerkte FASTNR mit untersch. ZustVM) "
            End If

            doLogErr("Aufgrund der geänderten Zustellvollmacht " & verm & "wird der Task beendet! {Firma: " & firma & " (" & Jahr & "," & BArt & ") " & FaStNr & "}", "FinOn")
            setTaskStatus(TaskID, "FEHLER!", "Zustellvollmacht wurde geändert!", "stop")

            Dim mesg As String = "BMDGhost hat den Databox p.a. Task aufgrund der geänderten Vollmacht beendet. Bitte um Überprüfung der FAStNr: " & FaStNr & "!"
            ' A follow-up task is created only if the NTCS login succeeds and getMitarbeiter finds
            ' a matching employee. The logout runs after every successful login, whether or not a
            ' task was created.
            If ntcs_login() Then
                If getMitarbeiter(FaStNr, zu_databox_zu_mitarb_bereich, False) Then

                    ntcs_createAufgabe(mesg, CInt(zu_databox_BEN_aufgabe_kategorienr), 2, CInt(zu_databox_BEN_aufgabe_erinnerungtage), "GR", 1, 500, "", zu_databox_BEN_dokkat)
                End If
                ntcs_logout()
            End If

            Return False
        ElseIf firma = -1 Then
            firma = getFirmenNr(FaStNr, True)

            If firma = "-1" Then
                setTaskStatus(TaskID, "FEHLER!", "Task konnte nicht erfolgreich angelegt werden!", "stop")
                doLogErr("Databox p.a. Task konnte wegen fehlender FirmenNr nicht angelegt werden! {Firma: " & firma & " (" & Jahr & "," & BArt & ") " & FaStNr & "}", "FinOn")

                Return 0
            Else
                ' The new entry is added before the current row is deleted, so the work stays
                ' queued under a new TaskID. The fields after verfnr are passed empty up to
                ' beschart.
                add2TaskList({"warten", 0, Now(), "Databox p.a. Steuerakt {" & BArt & ", " & Jahr & ", " & FaStNr & ", " & firma & ", " & beschdat & "}", "zur Taskliste hinzugefügt"}, "start_finon_dbxpastakt" & ";" & FaStNr & ";" & firma & ";" & Jahr & ";" & BArt & ";" & verfnr & ";;;" & beschart & ";" & beschdat, False, "", False, False, quelle)
                dbGHOST.execSQL("delete from tasks where taskid='" & Replace(TaskID, "'", "''") & "';")
                doLogDbg("Databox p.a. Task wurde erfolgreich neu hinzugefügt! {Firma: " & firma & " (" & Jahr & "," & BArt & ") " & FaStNr & "}", "FinOn")
                Return False
            End If
        Else
            FinOn.finon_firma = firma
            FinOn.BArt = BArt
            FinOn.verfnr = verfnr
            FinOn.marks = marks
            FinOn.BeschArt = beschart
            FinOn.BeschDat = beschdat
            FinOn.quelle = quelle

            ' The function result is set here, but the re-queue branch below can still return
            ' False in its place.
            start_FinOn_dbxpastakt = FinOn.finon_SteuerAktListe()

            Dim taskerr As TaskErrors

            taskerr = CType(getTaskError(TaskID), TaskErrors)
            ' The firma is looked up again when the error is a missing login, or an ErrorFinOn
            ' whose text contains "keine Berechtigung". Any other ErrorFinOn sets trycorrfirm and
            ' skips the lookup.
            If taskerr = TaskErrors.ErrorFinOnLoginMissing Or taskerr = TaskErrors.ErrorFinOn Then
                Dim trycorrfirm As Boolean = False

                If taskerr = TaskErrors.ErrorFinOn Then
                    trycorrfirm = True
                    If getTaskErrorTXT(TaskID).Contains("keine Berechtigung") Then trycorrfirm = False
                End If
                If Not trycorrfirm Then
                    Dim res = getFirmenNr(FaStNr, True)
                    ' The task is replaced only when the lookup yields a different firma. If it
                    ' returns the same number, the code falls through to the normal retry
                    ' scheduling below.
                    If res <> firma Then
                        firma = res
                        doLogDbg("Databox p.a. Firma mit Zustellvollmacht wurde neu ermittelt und Task korrigiert!", "FinOn")
                        add2TaskList({"warten", 0, Now(), "Databox p.a. Steuerakt {" & BArt & ", " & Jahr & ", " & FaStNr & ", " & firma & ", " & beschdat & "}", "zur Taskliste hinzugefügt"}, "start_finon_dbxpastakt" & ";" & FaStNr & ";" & firma & ";" & Jahr & ";" & BArt & ";" & verfnr & ";;;" & beschart & ";" & beschdat, False, "", False, False, quelle)
                        dbGHOST.execSQL("delete from tasks where taskid='" & Replace(TaskID, "'", "''") & "';")
                        doLogDbg("Databox p.a. Task wurde erfolgreich neu hinzugefügt! {Firma: " & firma & " (" & Jahr & "," & BArt & ") " & FaStNr & "}", "FinOn")
                        Return False
                    End If
                End If
            End If

            If Not start_FinOn_dbxpastakt Then
                ' The age is counted in whole days since orgstart, the task's first start. It does
                ' not count from the current attempt.
                Dim orgage As Integer = CInt(DateDiff(DateInterval.Day, orgstart, Now()))
                ' K1 and FGT are always rescheduled, whatever their age. For any other BArt, the
                ' task is stopped once its age reaches sys_databox_pa_task_tage and
                ' finon_BINFO_DataboxPA is set. For example, with a limit of 7, a task first
                ' started 10 days ago is stopped.
                If BArt = "K1" Or BArt = "FGT" Then
                    'jahresbescheid kann über einen längeren zeitraum vorbereitet werden
                    taskSetNewStartzeit(TaskID, 60 * finon_veranlagungsakt_scan_wdh)
                ElseIf orgage >= sys_databox_pa_task_tage And finon_BINFO_DataboxPA Then
                    setTaskStatus(TaskID, "FEHLER!", "Task konnte seit " & orgage & " Tagen nicht erfolgreich ausgeführt werden und wird deshalb abgebrochen!", "stop")
                    doLogErr("Databox p.a. Task wird wegen Überschreitung der maximalen Laufzeit in Kürze entfernt! {Firma: " & firma & " (" & Jahr & "," & BArt & ") " & FaStNr & "}", "FinOn")
                Else
                    ' The delay passed is 60 times finon_veranlagungsakt_scan_wdh, so a setting of
                    ' 30 passes 1800.
                    taskSetNewStartzeit(TaskID, 60 * finon_veranlagungsakt_scan_wdh)
                End If
            End If

            FinOn = Nothing
        End If
    End Function

    ''' <summary>
    ''' Creates a tax-file task and returns whatever add2TaskList returns. It returns an empty
    ''' string when AbgArt is VOAF or VOR. The command fields follow start_FinOn_dbxpastakt's
    ''' parameters from FaStNr onward.
    ''' </summary>
    Public Function Task_new_DataBoxPASteuerAkt(ByVal FaStNr As String, ByVal firma As String, Jahr As String, ByVal AbgArt As String, Optional ByVal verfnr As String = "", Optional ByVal beschart As String = "", Optional ByVal beschdat As String = "", Optional ByVal quelle As String = "") As String
        Dim verm As String = ""

        Dim notsupp() As String = {"VOAF", "VOR"}

        If strInArray(AbgArt, notsupp) Then
            doLogDbg("Nicht unterstützte Art übergeben: " & AbgArt & ", Databox p.a. Steuerakt wird nicht angelegt.")
            Return ""
        End If

        If beschdat <> "" Then
            ' A date containing a dot is treated as dd.MM.yyyy and reordered to yyyy-MM-dd from
            ' fixed positions. For example, "05.03.2023" becomes "2023-03-05". Any other non-empty
            ' value is passed through unchanged.
            If beschdat.Contains(".") Then
                beschdat = StringExtensions.SubStr(beschdat, 6, 4) & "-" & StringExtensions.SubStr(beschdat, 3, 2) & "-" & StringExtensions.SubStr(beschdat, 0, 2)
            End If
        End If

        If verfnr <> "" Then
            verm = " für Bescheid Nr " & verfnr
        End If
        Task_new_DataBoxPASteuerAkt = add2TaskList({"warten", 0, Now(), "Databox p.a. Steuerakt" & verm & " {" & AbgArt & ", " & Jahr & ", " & FaStNr & ", " & firma & "}", "zur Taskliste hinzugefügt"}, "start_finon_dbxpastakt" & ";" & FaStNr & ";" & firma & ";" & Jahr & ";" & AbgArt & ";" & verfnr & ";;;" & beschart & ";" & beschdat, False, "", False, True, quelle)
    End Function

    Public Sub Task_waitForNTCS()
        ' Existing wait tasks are deleted first, so at most one start_waitforntcs row remains
        ' after this call.
        dbGHOST.execSQL("delete from tasks where (fx='start_waitforntcs');")
        ' A fixed start time long before Now() is used here, where other tasks use Now() or a
        ' given time.
        Dim sta As Date = #2000-01-01#

        add2TaskList({"warten", 0, sta, "Warten auf NTCS SOAP Dienst", "zur Taskliste hinzugefügt"}, "start_waitforntcs")
    End Sub

    ''' <summary>
    ''' The second array element takes wdh, where the one-off tasks in this module pass 0.
    ''' </summary>
    Public Sub Task_new_Update(ByVal sz As Date, ByVal wdh As Integer)
        add2TaskList({"warten", wdh, sz, "Programmaktualisierung", "zur Taskliste hinzugefügt"}, "start_update_check")
    End Sub
    Public Sub Task_new_Vollmachtsspiegel(ByVal sz As Date, ByVal wdh As Integer)
        add2TaskList({"warten", wdh, sz, "Vollmachtsspiegel abgleichen", "zur Taskliste hinzugefügt"}, "start_finon_vertretungsliste")

    End Sub
    Public Sub Task_new_Vollmachtsspiegel_Databox_check(ByVal sz As Date, ByVal firma As String, ByVal parentTaskID As String, ByVal quelle As String)
        ' The firma travels in the command string after the routine name. parentTaskID and quelle
        ' are passed to add2TaskList separately.
        add2TaskList({"warten", 0, sz, "Vollmachtsspiegel aus Databox holen {" & firma & "}", "zur Taskliste hinzugefügt"}, "start_finon_vmspiegel_databox_check;" & firma, False, parentTaskID, False, False, quelle)
    End Sub

    Public Sub Task_new_FinOn_AVBAbfrage(ByVal iZRab As String, ByVal iZRbis As String, ByVal cFaStNr As String, ByVal BuKZ As String, ByVal FirmenNr As String, ByVal Fibu5x As String, ByVal FibuNTCS As String, ByVal parentTaskID As String, ByVal quelle As String)

        ' An invalid tax number is logged and nothing is queued.
        If Not checkStNr(cFaStNr) Then
            doLogErr("Leere oder fehlende Steuernummer!", "AVBAbfrage")
            Exit Sub
        End If

        doLogDbg("BuKZ: " & BuKZ & " StNr: " & cFaStNr & " FirmenNr: " & FirmenNr & " Fibu5x: " & Fibu5x & " FibuNTCS: " & FibuNTCS & " von " & iZRab & " bis " & iZRbis)

        ' The description shows the tax number through hideLast, while the command string carries
        ' it in full for the run.
        add2TaskList({"warten", 0, Now(), "FinOn Autoverbuchen Abfrage {" & hideLast(cFaStNr) & "/" & iZRab & "-" & iZRbis & "}", "zur Taskliste hinzugefügt"}, "start_finon_avbabfrage;" & iZRab & ";" & iZRbis & ";" & cFaStNr & ";" & BuKZ & ";" & FirmenNr & ";" & Fibu5x & ";" & FibuNTCS, False, parentTaskID, False, False, quelle)
    End Sub

    Public Function start_FinOn_autoverbuchen_exe(ByVal TaskID As String, ByVal ParentTaskID As String)
        ' FinOn is declared as Object, so its members are bound at run time. A misspelled member
        ' fails only when this line executes.
        Dim FinOn As Object = New FinOn
        FinOn.TaskID = TaskID
        FinOn.ParentTaskID = ParentTaskID
        start_FinOn_autoverbuchen_exe = FinOn.finon_autoverbuchen_exe
        FinOn = Nothing
    End Function

    ''' <summary>
    ''' Copies the tax number, firma and quelle into a new FinOn and returns
    ''' finon_manuelles_autoverbuchen's result.
    ''' </summary>
    Public Function start_FinOn_ManAVB(ByVal TaskID As String, ByVal FAStNr As String, ByVal Firma As Long, ByVal quelle As String) As Boolean
        Dim FinOn As Object = New FinOn
        FinOn.TaskID = TaskID
        FinOn.klStNr = FAStNr
        FinOn.finon_firma = Firma
        FinOn.quelle = quelle
        start_FinOn_ManAVB = FinOn.finon_manuelles_autoverbuchen
        FinOn = Nothing
    End Function


    ''' <summary>
    ''' Fetches payment-plan changes since the last saved run, or since the start of the previous
    ''' day if none is saved. Each change is processed through FinOn, and a status mail lists the
    ''' clients a new plan was sent to.
    ''' </summary>
    Public Function start_FinOn_ZahlungsplanAuto(ByVal TaskID As String, ByVal quelle As String) As Boolean
        sys_ds_autozp = dbGHOST.getSetting("hide_sys_ds_autozp", "0")
        Dim von As String
        If sys_ds_autozp <> "0" Then
            von = sys_ds_autozp
            doLogDbg("prüfe auf neu eingelangte Bescheide seit: " & von, "AutoZahlungsplan")
        Else
            von = Format(DateAdd(DateInterval.Day, -1, Now()), "yyyy-MM-dd 00:00:00")
            doLogDbg("prüfe auf neu eingelangte Bescheide seit (Vortag): " & von, "AutoZahlungsplan")
        End If
        ' The next start time is taken, truncated to the minute, before the query runs. It is
        ' saved only when the query returns data, so a failed run is repeated from the same time.
        Dim bis As String = Format(Now(), "yyyy-MM-dd HH:mm:00")

        Dim zps() As TBMDGhostZahlungsplanObj = Nothing

        If ntcs_login() Then
            zps = ntcs_getZPChanges(von)
            ntcs_logout()
        End If

        ' When nothing comes back, the task ends as finished and returns 0, which converts to
        ' False. This also happens when the login fails. The saved start time is left unchanged in
        ' this case.
        If IsNothing(zps) Then
            setTaskStatus(TaskID, "beendet", "Keine neuen Informationen zum Überprüfen auf geänderte Zahlungspläne vorhanden.", "stop")
            Return 0

        End If
        dbGHOST.saveSetting("hide_sys_ds_autozp", bis)
        Dim wh As Integer = 0
        updateTaskProgressVal(TaskID, wh)
        Dim wh_c As Integer = zps.Length
        Dim wh_z As Integer = 0

        Dim gb As New TBMDGhostGetPersonBySteuerNrResponse

        Dim FinOn As Object = New FinOn
        FinOn.TaskID = TaskID
        Dim statmail As String = ""

        For Each zp In zps
            wh_z += 1
            ' The "/" operator divides as floating point and CInt rounds the result. For example,
            ' entry 2 of 3 reports 67.
            updateTaskProgressVal(TaskID, CInt(wh_z / wh_c * 100))
            FinOn.klStNr = zp.FASteuerNr
            gb = Nothing
            ' A separate NTCS login and logout wraps each lookup.
            If ntcs_login() Then
                gb = ntcs_GetSTNRPerson(zp.FASteuerNr)
                ntcs_logout()

            End If
            If Not IsNothing(gb) Then
                doLogDbg("FaStNr:" & zp.FASteuerNr & ", letzter Bescheid: " & Format(zp.LetzterBescheid, "dd.MM.yy HH:mm") & ", eMail: " & zp.EmailAdressen, "AutoZahlungsplan")
                ' The tax advisor's firm number is used first. If that is 0, the firm's own number
                ' is used instead.
                FinOn.finon_firma = gb.STBFirmenNr.ToString()
                If FinOn.finon_firma = 0 Then
                    FinOn.finon_firma = gb.FirmenNr.ToString()
                End If
                FinOn.quelle = quelle
                ' The Dictionary indexer throws KeyNotFoundException if "name" or "dst" is
                ' missing.
                With CType(FinOn.getVMSFASTNRNameDST(zp.FASteuerNr), Dictionary(Of String, String))

                    FinOn.klName = .Item("name")
                    FinOn.klDST = .Item("dst")
                End With

                FinOn.finon_Zahlungsplan(zp.EmailAdressen, True)

                ' A client is listed only when a new plan was produced and the address contains
                ' "@".
                If FinOn.ZPisNew = True Then
                    If zp.EmailAdressen.Contains("@") Then
                        statmail &= "<li>"
                        statmail &= zp.FASteuerNr & ", " & FinOn.klName & " (" & zp.EmailAdressen & ") " & FinOn.ZPversendet
                        statmail &= "</li>"
                    End If

                End If

            Else
                doLogErr("Zur FaStNr {" & zp.FASteuerNr & "} konnte keine Firma ermittelt werden!", "AutoZahlungsplan")
            End If
        Next
        If statmail <> "" Then
            ' The summary is mailed only when there is at least one listed client and a valid
            ' rueckfall address. It is sent as an HTML ordered list.
            If isvalidSetting(zu_databox_rueckfall_email) Then
                sendMail(getFirmaEMailStr(zu_databox_rueckfall_email, ""), "Automatischer Zahlungsplan Status", "An folgende Klienten wurde soeben der Zahlungsplan per eMail versendet:<br>" & "<ol>" & statmail & "</ol>", "", True, getFirmaEMailStr(CStr(zu_zahlungsplan_kanzlei_email), ""))
            End If
        Else
            doLogDbg("Kein Statusmail gesendet, da keine neuen Zahlungspläne gefunden wurden.", "AutoZahlungsplan")
        End If
        FinOn = Nothing

        updateTaskProgressVal(TaskID, 100)
        setTaskStatus(TaskID, "beendet", "AutoZahlungsplan erfolgreich ausgeführt.", "success")
        Return True
    End Function


    ''' <summary>
    ''' Processes the payment plan for one tax number and one address. It passes False to
    ''' finon_Zahlungsplan, where the automatic run passes True.
    ''' </summary>
    Public Function start_FinOn_Zahlungsplan(ByVal TaskID As String, ByVal FAStNr As String, ByVal Firma As String, ByVal eMail As String, ByVal quelle As String) As Boolean
        Dim FinOn As Object = New FinOn
        FinOn.TaskID = TaskID
        FinOn.klStNr = FAStNr
        FinOn.finon_firma = Firma
        ' Name and dst are filled in before finon_Zahlungsplan runs. A missing key throws before
        ' the plan is processed.
        With CType(FinOn.getVMSFASTNRNameDST(FAStNr), Dictionary(Of String, String))
            FinOn.klName = .Item("name")
            FinOn.klDST = .Item("dst")

        End With
        FinOn.quelle = quelle
        start_FinOn_Zahlungsplan = FinOn.finon_Zahlungsplan(eMail, False)
        FinOn = Nothing
    End Function
End Module
