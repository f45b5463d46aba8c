' Runs the scheduled FinOn jobs: a month-end job and several wrappers. The month-end job checks
' today's date minus a configured delay. From that it decides whether monthly, quarterly or yearly
' periods are due, and queues one booking query per qualifying parameter record. Each wrapper
' loads a FinOn object with task data and runs one of its queries. The company-wide jobs share one
' pattern: call ntcs_login, fetch per-company records, call ntcs_logout, then walk the companies
' with one reused FinOn instance. Credentials come from getFinOnLoginAuto unless the call came
' from "soap" or that load failed. The last company is flagged through islastlogin.
Imports EncdecFX
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Net.WebUtility
Imports System.Security.Cryptography
Imports System.CodeDom
Imports ZenvaTor.WebexportFX
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports WNVHtmlToPdf
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.DocumentLayoutAnalysis.PageSegmenter
Imports UglyToad.PdfPig.Writer
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Web.Services
Imports ZenvaTor.BMDNTCSSOAP
Imports USPSVSHELPERLib.USPSVSHELPER
Imports System.ServiceModel.Channels
Imports REEvent
Imports Microsoft.VisualBasic.FileIO
Imports System.Xml.Serialization
Imports System.Security.Cryptography.Rfc2898DeriveBytes
Imports HtmlAgilityPack
Imports System.Xml.XPath
Imports System.Drawing.Text
Imports System.Reflection.Emit
Imports Microsoft.VisualBasic.Logging
Imports WNVHelper
Imports UglyToad.PdfPig.Content
Imports System.Runtime.InteropServices.ComTypes
Imports UglyToad.PdfPig.Util
Imports WEBEKUHelper.WEBEKUHELPER
Imports System.Web.Configuration
Imports System.Security.Policy
Imports System.Threading.Tasks
Imports Microsoft.AspNetCore.Cryptography.KeyDerivation
Imports System.Drawing.Drawing2D

Partial Module TaskFX

    ''' <summary>
    ''' Acts only when calcdate is the last day of its month; the month of calcdate then picks the
    ''' scope. Returns True when no trigger date is hit or every parameter fetch succeeds, and False
    ''' after a fetch returns Nothing.
    ''' </summary>
    Function start_FinOn_Autoverbuchen(TaskID As String, quelle As String)

        Dim tval As Object = True

        setTaskStatus(TaskID, "läuft", "Prüfe Auslösedatum...", "run")

        Dim ZRab As Object
        Dim myDate As Date = Date.Today
        ' calcdate is today moved back by finon_autoverbuchen_delay days, so the job fires that
        ' many days after a month end.
        Dim calcdate As Date = DateAdd(DateInterval.Day, -finon_autoverbuchen_delay, myDate)

        ' Last day of calcdate's month: DateSerial rolls month 13 into January of the next year,
        ' and one day is subtracted. For month 12, DateSerial(year, 13, 1) is the next year's
        ' January 1st, minus one day gives the 31st.
        Dim shouldDate As Date = DateAdd(DateInterval.Day, -1, DateSerial(calcdate.Year, calcdate.Month + 1, 1))

        doLogDbg("prüfe Auslösedatum -  verz.Tage:" & finon_autoverbuchen_delay & ", berechnetes Datum:" & calcdate & ", Solldatum:" & shouldDate)

        Dim Fibu5x As Object = False


        ' Example: calcdate on the 28th of a 30-day month gives shouldDate the 30th, so no match
        ' and only "Kein Auslösedatum." is reported.
        If shouldDate = calcdate Then

            setTaskStatus(TaskID, "läuft", "Treffer Auslösedatum!", "run")

            ' ZRab, as ddMMyyyy text, is the end of every period queued below.
            ZRab = Format(shouldDate, "ddMMyyyy")

            Dim buchloop As Integer
            Dim bparr() As TBMDBuchungsParamObj
            Dim bp As New TBMDBuchungsParamObj

            If ntcs_login() Then

                ' Month/12 is whole only for month 12, and Month/3 only for months 3, 6, 9 and 12.
                ' For month 6, qrtal is 0.5 and CInt(0.5) rounds to 0, so the year test fails
                ' while 6/3 = 2 passes the quarter test.
                Dim qrtal As Object = calcdate.Month / 12
                Dim qrtal2 As Object = calcdate.Month / 3

                ' The stack file is deleted up front so this run does not start with one left from
                ' an earlier run.
                Dim stapelfibudat As Object = getPath(finon_valnenex5_verzeichnis) & "\stapel\VALNENEXGhost.txt"
                If fileexists(stapelfibudat) Then
                    System.IO.File.Delete(stapelfibudat)
                    doLogDbg("Stapeldatei '" & stapelfibudat & "' ist bereits vorhanden und wird entfernt.")
                End If

                ' Year end queues three scopes in order: year (parameter 3), quarter (2), month
                ' (1). For month 12 the periods start on the 1st of month 1, month 10 and month 12
                ' of calcdate's year.
                If qrtal = CInt(qrtal) Then
                    doLogDbg("--- Autoverbuchen Jahr ---")
                    bparr = ntcs_getBuchungsParam(3, calcdate)
                    ' A Nothing result jumps to fehlerabbruch while the session is still open;
                    ' that block logs out.
                    If IsNothing(bparr) Then GoTo fehlerabbruch
                    Dim cnt As Integer = bparr.Length
                    doLogDbg("Autoverbuchen Treffer Jahr - Anzahl:" & cnt)
                    For buchloop = 0 To cnt - 1
                        bp = bparr(buchloop)
                        ' Only records with BuchungsKz above zero get a query. A non-empty
                        ' FibuVerzeichnis5x on any of them sets Fibu5x, which queues the follow-up
                        ' task after logout.
                        If bp.BuchungsKz > 0 Then
                            If Not bp.FibuVerzeichnis5x = "" Then
                                Fibu5x = True
                            End If
                            ' Year start is DateSerial(year, month - 11, 1), the 1st of month 1
                            ' when month is 12.
                            Task_new_FinOn_AVBAbfrage(Format(DateSerial(calcdate.Year, calcdate.Month - 11, 1), "ddMMyyyy"), CStr(ZRab), bp.FASteuerNr, bp.BuchungsKz, bp.FirmenNr, bp.FibuVerzeichnis5x, bp.FibuVerzeichnisNTCS, TaskID, quelle)
                        End If
                    Next
                    bparr = ntcs_getBuchungsParam(2, calcdate)
                    If IsNothing(bparr) Then GoTo fehlerabbruch
                    cnt = bparr.Length
                    doLogDbg("Autoverbuchen Treffer Quartal - Anzahl:" & cnt)
                    For buchloop = 0 To cnt - 1
                        bp = bparr(buchloop)
                        If bp.BuchungsKz > 0 Then
                            If Not bp.FibuVerzeichnis5x = "" Then
                                Fibu5x = True
                            End If
                            ' Quarter start is two months back: month 12 gives the 1st of month
                            ' 10.
                            Task_new_FinOn_AVBAbfrage(Format(DateSerial(calcdate.Year, calcdate.Month - 2, 1), "ddMMyyyy"), CStr(ZRab), bp.FASteuerNr, bp.BuchungsKz, bp.FirmenNr, bp.FibuVerzeichnis5x, bp.FibuVerzeichnisNTCS, TaskID, quelle)
                        End If
                    Next

                    bparr = ntcs_getBuchungsParam(1, calcdate)
                    If IsNothing(bparr) Then GoTo fehlerabbruch
                    cnt = bparr.Length
                    doLogDbg("Autoverbuchen Treffer Monat - Anzahl:" & cnt)
                    For buchloop = 0 To cnt - 1
                        bp = bparr(buchloop)
                        If bp.BuchungsKz > 0 Then
                            If Not bp.FibuVerzeichnis5x = "" Then
                                Fibu5x = True
                            End If
                            ' Month start is the 1st of calcdate's own month, so the period runs
                            ' from the 1st to its last day.
                            Task_new_FinOn_AVBAbfrage(Format(DateSerial(calcdate.Year, calcdate.Month, 1), "ddMMyyyy"), CStr(ZRab), bp.FASteuerNr, bp.BuchungsKz, bp.FirmenNr, bp.FibuVerzeichnis5x, bp.FibuVerzeichnisNTCS, TaskID, quelle)
                        End If
                    Next

                ElseIf qrtal2 = CInt(qrtal2) Then
                    ' Months 3, 6 and 9 queue quarter and month queries; month 6 gives a quarter
                    ' from the 1st of month 4 to ZRab.
                    doLogDbg("--- Autoverbuchen Quartal ---")
                    bparr = ntcs_getBuchungsParam(2, calcdate)
                    If IsNothing(bparr) Then GoTo fehlerabbruch
                    Dim cnt As Integer = bparr.Length
                    doLogDbg("Autoverbuchen Treffer Quartal - Anzahl:" & cnt)
                    For buchloop = 0 To cnt - 1
                        bp = bparr(buchloop)
                        If bp.BuchungsKz > 0 Then
                            If Not bp.FibuVerzeichnis5x = "" Then
                                Fibu5x = True
                            End If
                            Task_new_FinOn_AVBAbfrage(Format(DateSerial(calcdate.Year, calcdate.Month - 2, 1), "ddMMyyyy"), CStr(ZRab), bp.FASteuerNr, bp.BuchungsKz, bp.FirmenNr, bp.FibuVerzeichnis5x, bp.FibuVerzeichnisNTCS, TaskID, quelle)
                        End If
                    Next

                    bparr = ntcs_getBuchungsParam(1, calcdate)
                    If IsNothing(bparr) Then GoTo fehlerabbruch
                    cnt = bparr.Length
                    doLogDbg("Autoverbuchen Treffer Monat - Anzahl:" & cnt)
                    For buchloop = 0 To cnt - 1
                        bp = bparr(buchloop)
                        If bp.BuchungsKz > 0 Then
                            If Not bp.FibuVerzeichnis5x = "" Then
                                Fibu5x = True
                            End If
                            Task_new_FinOn_AVBAbfrage(Format(DateSerial(calcdate.Year, calcdate.Month, 1), "ddMMyyyy"), CStr(ZRab), bp.FASteuerNr, bp.BuchungsKz, bp.FirmenNr, bp.FibuVerzeichnis5x, bp.FibuVerzeichnisNTCS, TaskID, quelle)
                        End If
                    Next

                Else
                    ' Months not divisible by 3 queue only the monthly query.
                    doLogDbg("--- Autoverbuchen Monat ---")
                    bparr = ntcs_getBuchungsParam(1, calcdate)
                    If IsNothing(bparr) Then GoTo fehlerabbruch
                    Dim cnt As Integer = bparr.Length
                    doLogDbg("Autoverbuchen Treffer Monat - Anzahl:" & cnt)
                    For buchloop = 0 To cnt - 1
                        bp = bparr(buchloop)
                        If bp.BuchungsKz > 0 Then
                            If Not bp.FibuVerzeichnis5x = "" Then
                                Fibu5x = True
                            End If
                            Task_new_FinOn_AVBAbfrage(Format(DateSerial(calcdate.Year, calcdate.Month, 1), "ddMMyyyy"), CStr(ZRab), bp.FASteuerNr, bp.BuchungsKz, bp.FirmenNr, bp.FibuVerzeichnis5x, bp.FibuVerzeichnisNTCS, TaskID, quelle)
                        End If
                    Next
                End If

                ' The session closes once all parameter lists are read, before any follow-up task
                ' is added.
                ntcs_logout()

                ' Fibu5x is checked once per run, so at most one follow-up task is added however
                ' many records set it.
                If Fibu5x Then
                    ' FibuNTCS bereitstellen

                    Dim fibustarttime As Object = DateAdd(DateInterval.Minute, 1, Now)
                    ' The follow-up task start_finon_autoverbuchen_exe is added in state "warten",
                    ' due one minute from now, under this TaskID.
                    add2TaskList({"warten", 0, fibustarttime, "Autoverbuchen durchführen", "zur Taskliste hinzugefügt"}, "start_finon_autoverbuchen_exe", False, TaskID)


                End If

            End If
            ' Reached whether or not ntcs_login succeeded.
            setTaskStatus(TaskID, "beendet", "Abfrage beendet.", "success")
        Else
            setTaskStatus(TaskID, "beendet", "Kein Auslösedatum.", "success")

        End If

        ' Returning here keeps the success path out of the error block below.
        Return tval

fehlerabbruch:
        ' Reached only from a Nothing parameter list; calls killTasksParent for this TaskID before
        ' marking the task failed.
        killTasksParent(TaskID)
        tval = False

        setTaskStatus(TaskID, "FEHLER!", "Abbruch!", "stop")
        ntcs_logout()

        Return tval

    End Function

    ''' <summary>
    ''' Runs finon_Ergaenzungsersuchen for each company. The result is set after the loop from the
    ''' task's error state: on error the task is moved 1440 minutes (24 hours) ahead and
    ''' taskSetNewStartzeit's result is returned, otherwise True. An empty company list returns
    ''' False and skips that check.
    ''' </summary>
    Public Function start_FinOn_Ergaenzungsersuchen(TaskID As String, quelle As String)

        start_FinOn_Ergaenzungsersuchen = False

        Dim j

        If ntcs_login() Then
            Dim OnlineValues() As TBMDGhostOnlineValuesObj = ntcs_getOnlineValues()

            If Not IsNothing(OnlineValues) Then
                ' An empty list logs out itself because the jump to fehlerabbruch passes the later
                ' ntcs_logout.
                If OnlineValues.Length = 0 Then
                    setTaskStatus(TaskID, "FEHLER!", "ABBRUCH! Keine FinOn Zugangsdaten!", "stop")
                    doLogErr("Keine Firmen mit FinOn Zugang gefunden!")
                    ntcs_logout()
                    GoTo fehlerabbruch
                End If

                ' One FinOn object and one Internet instance serve every company in turn.
                Dim finon As New FinOn
                finon.TaskID = TaskID
                finon.islastlogin = False

                finon.inet = New Internet

                For j = 0 To OnlineValues.Length - 1

                    doLogDbg("Firma (" & j + 1 & "):" & OnlineValues(j).FirmenNr)
                    finon.finon_firma = OnlineValues(j).FirmenNr.ToString

                    ' islastlogin turns True only for the final company.
                    If j = OnlineValues.Length - 1 Then
                        finon.islastlogin = True
                    End If

                    ' falls die Aufruf per Auto-Intervall kommen, dann keine anderen Zugangsdaten laden.
                    ' ist login.ini vorhanden? Dann benutzen und mit den anderen Credentials überschreiben
                    Dim success As Boolean = False
                    ' Calls from sources other than "soap" first try getFinOnLoginAuto. Soap
                    ' calls, and failed loads, fall back to the record's credentials decoded with
                    ' bmdecrypt.
                    If Not quelle = "soap" Then success = finon.getFinOnLoginAuto()

                    If quelle = "soap" Or success = False Then
                        finon.finon_Teilnehmer = bmdecrypt(OnlineValues(j).FinOnlineTeilnehmer)
                        finon.finon_Benutzer = bmdecrypt(OnlineValues(j).FinOnlineBenutzer)
                        finon.finon_PIN = bmdecrypt(OnlineValues(j).FinOnlinePin)
                    End If

                    ' Overwritten by each company, and replaced again after the loop by the
                    ' error-state check.
                    start_FinOn_Ergaenzungsersuchen = finon.finon_Ergaenzungsersuchen

                Next

                finon.inet = Nothing
                finon = Nothing

            End If

            ntcs_logout()

        End If

        ' Also reached when the login fails or no list comes back; the outcome then depends only
        ' on the task's recorded error state.
        If getTaskError(CLng(TaskID)) <> TaskErrors.ErrorNone Then
            setTaskStatus(TaskID, "FEHLER!", "Abfrage auf Ergänzungsersuchen mit Fehlern abgeschlossen.", "stop")
            doLogDbg("Der Task wird aufgrund von Fehlern in 24h wiederholt!")
            start_FinOn_Ergaenzungsersuchen = taskSetNewStartzeit(TaskID, 1440)
        Else
            setTaskStatus(TaskID, "beendet", "Abfrage auf Ergänzungsersuchen abgeschlossen.", "success")
            start_FinOn_Ergaenzungsersuchen = True
        End If

fehlerabbruch:


    End Function

    ''' <summary>
    ''' Thin wrapper that copies the task parameters onto a FinOn and returns finon_avbabfrage's
    ''' result. The object is held As Object, so its members are bound at run time.
    ''' </summary>
    Public Function start_FinOn_avbabfrage(TaskID As String, ZRab As String, ZRbis As String, cStNr As String, BuKZ As String, FirmenNr As String, Fibu5x As String, FibuNTCS As String, quelle As String)

        Dim finon As Object = New FinOn
        finon.TaskID = TaskID

        finon.ZRab = ZRab
        finon.ZRbis = ZRbis
        finon.klStNr = cStNr

        finon.BuKZ = BuKZ
        finon.Fibu5xPfad = Fibu5x
        finon.FibuNTCSPfad = FibuNTCS
        finon.finon_firma = FirmenNr

        finon.quelle = quelle
        ' quelle is passed on as well, so the query can tell where the call came from.
        start_FinOn_avbabfrage = finon.finon_avbabfrage

        finon = Nothing

    End Function

    ''' <summary>
    ''' Same pattern for the general query. Omitted tax number, name or source stay empty strings.
    ''' </summary>
    Public Function start_FinOn_abfrage(TaskID As String, ZRab As String, ZRbis As String, Optional cStNr As String = "", Optional klName As String = "", Optional quelle As String = "")

        Dim finon As Object = New FinOn
        finon.TaskID = TaskID

        finon.ZRab = ZRab
        finon.ZRbis = ZRbis
        finon.klStNr = cStNr
        finon.klName = klName
        finon.quelle = quelle

        start_FinOn_abfrage = finon.finon_abfrage
        finon = Nothing

    End Function

    ''' <summary>
    ''' Always returns True. Per-company Databox counts or errors go into the task's "ausgabe" value
    ''' instead.
    ''' </summary>
    Public Function start_FinOn_databox_binfo(TaskID As String, Optional ZRab As String = "", Optional ZRbis As String = "", Optional ByVal quelle As String = "")

        Dim finon As New FinOn
        finon.TaskID = TaskID
        finon.islastlogin = False
        finon.ZRab = ZRab
        finon.ZRbis = ZRbis

        finon.inet = New Internet

        Dim res As Object
        Dim i As Integer
        Dim tmp() As TBMDGhostOnlineValuesObj
        Dim sret As String = ""

        If ntcs_login() Then

            tmp = ntcs_getOnlineValues()
            ' The session only serves to read the company list and is closed before any FinOn
            ' call.
            ntcs_logout()

            If Not IsNothing(tmp) Then

                For i = 0 To tmp.Length - 1

                    doLogDbg("Firma (" & i + 1 & "):" & tmp(i).FirmenNr)
                    finon.finon_firma = tmp(i).FirmenNr.ToString
                    Dim success As Boolean = False

                    ' falls die Aufruf per Auto-Intervall kommen, dann keine anderen Zugangsdaten laden.
                    ' ist login.ini vorhanden? Dann benutzen und mit den anderen Credentials überschreiben
                    If Not quelle = "soap" Then success = finon.getFinOnLoginAuto()

                    If quelle = "soap" Or success = False Then
                        finon.finon_Teilnehmer = bmdecrypt(tmp(i).FinOnlineTeilnehmer)
                        ' This job uses the web-service user and PIN fields rather than the plain
                        ' ones.
                        finon.finon_Benutzer_ws = bmdecrypt(tmp(i).FinOnlineBenutzerWS)
                        finon.finon_PIN_ws = bmdecrypt(tmp(i).FinOnlinePinWS)
                    End If

                    ' A blank web-service user, even after getFinOnLoginAuto, marks the company as
                    ' failed without calling the service. islastlogin is then left as it was for
                    ' that company.
                    If Trim(finon.finon_Benutzer_ws) = "" Then
                        doLogErr("Fehlende Zugangsdaten für FinOn Webservice!")
                        res = False
                    Else
                        If i = tmp.Length - 1 Then
                            finon.islastlogin = True
                        End If

                        res = finon.finon_Databox_WS(True)
                    End If

                    ' Each company adds ",firma:count" or ",firma:Fehler". Companies 10 and 20
                    ' with 3 items and a failure build ",10:3,20:Fehler".
                    If res Then
                        sret = sret & "," & finon.finon_firma.ToString & ":" & finon.DataboxCnt.ToString
                    Else
                        sret = sret & "," & finon.finon_firma.ToString & ":" & "Fehler"
                    End If

                Next

                ' Every iteration appends, so sret stays empty only when the company list has no
                ' entries.
                If Not sret = "" Then
                    ' SubStr(1) is taken from the collected text, which is then passed through
                    ' Fehler2Err into "ausgabe".
                    setTaskValue(TaskID, "ausgabe", "Ergebnis für " & Fehler2Err(sret.SubStr(1)))
                Else
                    setTaskValue(TaskID, "ausgabe", "Keine Zugangsdaten erhalten!")
                End If

            End If

        End If
        finon = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Same flow as the Databox job above, but with finon_Databox_PA and the plain user and PIN.
    ''' The function value is overwritten per company, so it returns the last company's result. It
    ''' stays False when login fails or the list is Nothing or empty.
    ''' </summary>
    Public Function Start_FinOn_databox_pa(TaskID As String, Optional ZRab As String = "", Optional ZRbis As String = "", Optional ByVal quelle As String = "")

        Start_FinOn_databox_pa = False

        Dim finon As New FinOn
        Dim tmp() As TBMDGhostOnlineValuesObj
        Dim sret As String = "", i

        finon.TaskID = TaskID
        finon.islastlogin = False
        finon.ZRab = ZRab
        finon.ZRbis = ZRbis

        finon.inet = New Internet

        If ntcs_login() Then

            tmp = ntcs_getOnlineValues()
            ' As above, the session is closed before the per-company calls.
            ntcs_logout()

            If Not IsNothing(tmp) Then

                For i = 0 To tmp.Length - 1

                    doLogDbg("Firma (" & i + 1 & "):" & tmp(i).FirmenNr)
                    finon.finon_firma = tmp(i).FirmenNr.ToString
                    Dim success As Boolean = False

                    ' falls die Aufruf per Auto-Intervall kommen, dann keine anderen Zugangsdaten laden.
                    ' ist login.ini vorhanden? Dann benutzen und mit den anderen Credentials überschreiben
                    If Not quelle = "soap" Then success = finon.getFinOnLoginAuto()

                    If quelle = "soap" Or success = False Then
                        finon.finon_Teilnehmer = bmdecrypt(tmp(i).FinOnlineTeilnehmer)
                        finon.finon_Benutzer = bmdecrypt(tmp(i).FinOnlineBenutzer)
                        finon.finon_PIN = bmdecrypt(tmp(i).FinOnlinePin)
                    End If

                    ' Unlike the web-service variant, islastlogin is set before every call,
                    ' whatever the credentials.
                    If i = tmp.Length - 1 Then
                        finon.islastlogin = True
                    End If

                    Start_FinOn_databox_pa = finon.finon_Databox_PA()

                    ' The same variable that is returned also picks the entry text, so a failed
                    ' company shows "Fehler" in the output.
                    If Start_FinOn_databox_pa Then
                        sret = sret & "," & finon.finon_firma.ToString & ":" & finon.DataboxCnt.ToString
                    Else
                        sret = sret & "," & finon.finon_firma.ToString & ":" & "Fehler"
                    End If

                Next

                ' Output follows the same ",firma:count" format and empty-list rule as the Databox
                ' job above.
                If Not sret = "" Then
                    setTaskValue(TaskID, "ausgabe", "Ergebnis für " & Fehler2Err(sret.SubStr(1)))
                Else
                    setTaskValue(TaskID, "ausgabe", "Keine Zugangsdaten erhalten!")
                End If

            End If

        End If

        finon = Nothing

    End Function

End Module
