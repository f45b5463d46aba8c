' Runs a manual auto-posting for one tax number. After a check against blocked accounts, it picks
' a start date from the clearing-account data or the configured start, and moves it forward to the
' last posted row in the local buchungen table when that row is later. It then queries the
' FinanzOnline tax account month by month up to today and hands each result page to
' finon_Abfrage_scanPage along with an output folder built from the NTCS person number. When a
' month yields lines, NTCS posts autoverbuchen_fname, and the remaining marker row becomes the
' 'vrb' row that later runs start from. The method shares class state such as klStNr, TaskID,
' finon_firma, ZRab, ZRbis, saveWebpage and the task status.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports HtmlAgilityPack
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions.Regex

Partial Public Class FinOn


    ''' <summary>
    ''' Returns True only if at least one month was queried and scanned and the loop was not stopped
    ''' by an NTCS login failure or, without the always-mark setting, by a posting failure. Every
    ''' early exit returns False, and all of them except a failed getFinOnLogin also set an error
    ''' task status.
    ''' </summary>
    Public Function finon_manuelles_Autoverbuchen() As Boolean
        finon_manuelles_Autoverbuchen = False
        taskCount()
        isNTCSVerbuchung = True
        Dim strBelegUrl As Object
        Dim FinOnRes As Object

        Dim strPath As String = ""
        Dim buretresult As Boolean
        Dim abfresult As Boolean
        Dim strtmp As String = "(unbekannt)"
        Dim cntstart As Integer
        Dim lastneu_id As Long
        Dim myDS2 As DataSet
        Dim errtxt As String

        ' A non-Nothing result from getDS counts as a hit, so any matching row in
        ' gesperrteabgabenkonten stops the run before any login happens. Doubling single quotes
        ' keeps the tax number inside the SQL literal.
        If Not (GHFX.dbGHOST.getDS("SELECT fastnr from gesperrteabgabenkonten where fastnr Like '" & (klStNr & "").Replace("'", "''") & "'") Is Nothing) Then
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, "Keine Berechtigung zur Abgabenkontenabfrage für dieses Steuernummer!")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Berechtigungs Fehler.", "stop")
            GHFX.doLogErr("Keine Berechtigung zur Abfrage der Steuernummer {" & GHFX.hideLast(klStNr, 3) & "}", "")
            finon_manuelles_Autoverbuchen = False
            Exit Function
        End If


        Dim verktr As Object = klStNr
        GHFX.doLogDbg("Verrechnungskonten für " & GHFX.hideLast(verktr, 3) & " werden gesucht", "")
        ' vk is a class field, and its Status decides below whether the mAV start date is
        ' considered at all.
        vk = getVerrechnungskonten(verktr)
        If vk.Status = True Then
            GHFX.doLogDbg("Verrechnungskonten für " & GHFX.hideLast(verktr, 3) & ":")
            GHFX.doLogDbg("Gelder unterwegs: " & vk.Gelder_unterwegs)
            GHFX.doLogDbg("unklare Zahlung: " & vk.unklare_Zahlung)
            GHFX.doLogDbg("Finanzamtskonto: " & vk.Finanzamtskonto)
            GHFX.doLogDbg("mAV Startdatum: " & vk.mavStartDate)
        Else
            GHFX.doLogDbg("keine Verrechnungskonten für " & GHFX.hideLast(verktr, 3) & " gefunden.")
        End If

        Dim [cdate] As Date
        Dim lastbudat As DateTime = Nothing

        ' Rows are ordered by id descending, so Rows(0) is the newest 'vrb' row for this company
        ' and tax number. A successful posting deletes the old 'vrb' row before flagging a new
        ' one, so normally only one exists.
        Dim lbd As DataSet = GHFX.dbGHOST.getDS("select butag from buchungen where(firma=" & finon_firma & " and fastnr='" & (verktr & "").Replace("'", "''") & "' and flag='vrb') order by id DESC;")
        If Not (lbd Is Nothing) Then
            lastbudat = lbd.Tables(0).Rows(0).Item("butag")
            GHFX.doLogDbg("Letzte verbuchte Zeile (" & Format(lastbudat, "dd.MM.yyyy") & ") vorhanden.", "Buchungen")
        Else
            GHFX.doLogDbg("Keine letzte verbuchte Zeile vorhanden.")
        End If

        If vk.Status = True Then
            [cdate] = vk.mavStartDate
            ' A year of 2000 or earlier, which includes an unset date, counts as no usable mAV
            ' start and falls back to the configured start.
            If Year([cdate]) > 2000 Then
                GHFX.doLogDbg("Initialisierungsdatum (mAV Startdatum): " & Format([cdate], "dd.MM.yyyy"))
            Else
                [cdate] = GHFX.cDate2(GHFX.finon_Autoverbuchen_manuell_Start)
                GHFX.doLogDbg("Initialisierungsdatum (Autoverbuchen manuell Start): " & Format([cdate], "dd.MM.yyyy"))
            End If
        Else
            [cdate] = CDate(GHFX.cDate2(GHFX.finon_Autoverbuchen_manuell_Start))
            GHFX.doLogDbg("Initialisierungsdatum (Autoverbuchen manuell Start): " & Format([cdate], "dd.MM.yyyy"))
        End If

        ' A Date compared with Nothing tests for the Date default value, so a start date that
        ' never got a real value ends the run here.
        If [cdate] = Nothing Then
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, "Kein gültiges Initialisierungsdatum vorhanden.")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "Kein gültiges Initialisierungsdatum vorhanden.", "stop")
            GHFX.doLogErr("Kein gültiges Initialisierungsdatum vorhanden!")
            finon_manuelles_Autoverbuchen = False
            Exit Function
        End If

        ZRab = Format(([cdate]), "ddMMyyyy")
        GHFX.doLogDbg("Initialisierungsdatum: " & Format([cdate], "dd.MM.yyyy"))

        'falls die letzte Buchung in GhostOffice länger her ist als das mAV Startdatum im FinanzOnline,
        'dort ansetzen. Grund: mAV Startdatum kann mit der Zeit mehrfach geändert worden sein.
        If Not IsNothing(lastbudat) Then
            ' When no 'vrb' row was found, lastbudat keeps the DateTime default, which is never
            ' later than cdate, so only a real last posting date moves the start. Example: mAV
            ' start on the 1st and last posted row on the 20th of the same month makes the query
            ' start on the 20th, so that day is fetched again.
            If DateTime.Compare(lastbudat, [cdate]) > 0 Then
                GHFX.doLogDbg("Initialisierungsdatum auf letzte verbuchte Zeile abgeändert: " & Format(lastbudat, "dd.MM.yyyy"))
                [cdate] = lastbudat
            End If
        End If

        ' NTCS is used here only to map the tax number to a person number for the output folder.
        ' If no person is found, or login fails while NTCS is still reachable, the folder name
        ' stays '(unbekannt)'.
        If SOAP_NTCS.ntcs_login() Then
            Dim mandant As BMDNTCSSOAP.TBMDGhostGetPersonBySteuerNrResponse = New BMDNTCSSOAP.TBMDGhostGetPersonBySteuerNrResponse
            mandant = SOAP_NTCS.ntcs_GetSTNRPerson(verktr)
            If Not mandant Is Nothing Then
                strtmp = mandant.PersonenNr.ToString
            End If
            SOAP_NTCS.ntcs_logout()
        Else
            If SOAP_NTCS.NTCSnotAvailable Then
                TaskFX.setTaskStatus(TaskID, "FEHLER!", "NTCS ist nicht erreichbar.", "stop")
                TaskFX.updateTaskError(TaskID)
                finon_manuelles_Autoverbuchen = False
                Exit Function
            End If
        End If

        ' Example: directory D, company 5 and person number 1234 give D\5\1234.
        strPath = GHFX.finon_autoverbuchen_verzeichnis & "\" & finon_firma & "\" & strtmp
        GHFX.doLogDbg("Autoverbuchen-Pfad: " & strPath)

        ' getFinOnLogin has to succeed before finon_login. When it fails, this method returns
        ' without setting a task status itself.
        If getFinOnLogin() = False Then
            finon_manuelles_Autoverbuchen = False
            Exit Function
        End If

        TaskFX.setTaskStatus(TaskID, "läuft", "Prüfe FinOn Login...", "run")
        If Not (finon_login()) Then
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Login/Abfrage Fehler.", "stop")
            finon_manuelles_Autoverbuchen = False
            Exit Function
        End If


        ZRab = Format(([cdate]), "ddMMyyyy")
        ZRbis = Format(Date.Today, "ddMMyyyy")
        GHFX.doLogDbg("Zeitraum: " & Format([cdate], "dd.MM.yyyy") & " bis " & Format(Date.Today, "dd.MM.yyyy"))

        'kritischer Teil: Eingabefelder ausfüllen
        Dim dt1 As DateTime = [cdate]
        Dim dt2 As DateTime = Date.Today
        ' DateDiff by month counts calendar month boundaries, not whole months, so the loop runs
        ' mondiff + 1 times from the start month through the current month. Example: start on the
        ' 15th of March and today the 10th of May give mondiff 2 and the ranges 15–31 March, 1–30
        ' April and 1–10 May.
        Dim mondiff As Integer = DateDiff(DateInterval.Month, dt1, dt2)
        Dim verbuchungsFehler As Boolean = False

        For mCnter As Integer = 0 To mondiff
            Dim initd As Integer = 1
            If mCnter = 0 Then
                initd = dt1.Day
            End If
            ' Only the first slice starts on the original day. Later slices start on the 1st,
            ' built from the start month, so adding months never overflows a day number.
            Dim curVDate As Date = (New Date(dt1.Year, dt1.Month, initd)).AddMonths(mCnter)
            ZRab = Format(curVDate, "ddMMyyyy")

            Dim nDate As Date

            If mCnter = mondiff Then
                nDate = dt2
            Else
                ' The first day of the following month minus one day gives the last day of this
                ' month, which covers months of 28 to 31 days and leap years.
                nDate = (New Date(dt1.Year, dt1.Month, 1)).AddMonths(mCnter + 1).AddDays(-1)
            End If
            ZRbis = Format(nDate, "ddMMyyyy")
            GHFX.doLogDbg("Verarbeitung Teilzeitraum (" & mCnter + 1 & "/" & mondiff + 1 & "): " & Format(curVDate, "dd.MM.yyyy") & " bis " & Format(nDate, "dd.MM.yyyy"))

            ' The tax account page is loaded again for each slice because its form supplies the
            ' action URL and the fields the query post needs.
            strBelegUrl = finon_base_url & finon_page_steuerkonto.Replace("@reqkey@", finon_reqkey)

            'Basisseite laden
            TaskFX.setTaskStatus(TaskID, "läuft", "Initialisierung Klient " & GHFX.hideLast(verktr, 3) & "...", "run")
            abfresult = inet.getURL(strBelegUrl)
            If Not abfresult Then
                ' A 401 response gets extra output before the common abort path, which also logs
                ' out of FinanzOnline.
                If inet.httpStatusCode = Net.HttpStatusCode.Unauthorized Then
                    output401Error(strBelegUrl)
                End If
                GHFX.doLogErr("Abfrage Fehler 1", "")
                TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn)
                TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop")
                finon_logout()
                finon_manuelles_Autoverbuchen = False
                Exit Function
            End If

            'Formulardaten auslesen
            Dim kontoArr As Object = inet.getFormFields(inet.httpResponse, "kontoCommand")
            ' If the kontoCommand form is missing, the received page is saved in the log folder
            ' under a timestamped name so the unexpected HTML can be inspected.
            If kontoArr Is Nothing Then
                GHFX.saveDoc(inet.httpResponse, GHFX.getAppPath() & "\log\finon_manavabfrage_" & GHFX.hideLast(verktr, 3) & "_" & GHFX.dt2ts(Now) & ".htm")
                GHFX.doLogErr("Formulardaten nicht gefunden!", "")
                TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn)
                TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop")
                finon_logout()
                finon_manuelles_Autoverbuchen = False
                Exit Function
            End If


            ' Fills in the searched tax number and this slice's range, both dates in ddMMyyyy
            ' form.
            inet.setArrField(kontoArr, "suchob", verktr)
            inet.setArrField(kontoArr, "sabfrbubta", ZRab)
            inet.setArrField(kontoArr, "sabfrbubtb", ZRbis)
            'kritischer Teil: Abfrageseite aufrufen
            strBelegUrl = GHFX.remdblslash(finon_base_url & Mid(kontoArr(1), 2))
            ' Element 1 holds the form action. Its first character is dropped before it is joined
            ' to the base URL, and then the element is blanked before the array becomes the post
            ' body.
            kontoArr(1) = ""
            FinOnRes = inet.makeURLString(kontoArr, True)
            TaskFX.setTaskStatus(TaskID, "läuft", "Abfrage Klient " & GHFX.hideLast(verktr, 3) & "...", "run")
            abfresult = inet.getURL(strBelegUrl, "", , , FinOnRes)
            If Not abfresult Then
                GHFX.doLogErr("Abfrage Fehler", "")
                TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop")
                TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn)
                finon_logout()
                finon_manuelles_Autoverbuchen = False
                Exit Function
            End If

            ' A nonzero value is treated as a FinanzOnline error and aborts the whole run, not
            ' just this slice.
            Dim retVal As Integer = getFinOnErrorsDIV()
            If Not (retVal = 0) Then
                GHFX.doLogDbg("FinOnError 2", "finon_abfrage")
                TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop")
                TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn)
                finon_logout()
                finon_manuelles_Autoverbuchen = False
                Exit Function
            End If

            saveWebpage = inet.httpResponse
            ' The scan gets the page through saveWebpage, plus the tax number and output folder. A
            ' False result aborts the run before any NTCS posting for this slice.
            buretresult = finon_Abfrage_scanPage(verktr, strPath)

            If Not buretresult Then
                TaskFX.updateTaskError(TaskID)
                TaskFX.setTaskStatus(TaskID, "FEHLER!", "Manuelles Autoverbuchen abgebrochen.", "stop")
                finon_logout()
                finon_manuelles_Autoverbuchen = False
                Exit Function
            End If


            ' Set again on every slice that was scanned; failures later in the same iteration may
            ' reset it to False.
            finon_manuelles_Autoverbuchen = True

            'alle neuen Buchungen auf "lst" setzen, den Rest löschen
            ' Letzte Buchung auf "lst" setzen
            lastneu_id = 0
            ' Of this task's rows flagged 'neu', only the highest id survives, reflagged as 'lst',
            ' and the next statement deletes the rest. Example: 'neu' rows with ids 101, 102 and
            ' 103 leave only 103, now flagged 'lst'.
            myDS2 = GHFX.dbGHOST.getDS("select id from buchungen where(taskid='" & (TaskID & "").Replace("'", "''") & "' and flag='neu') order by id DESC;")
            If Not (myDS2 Is Nothing) Then
                lastneu_id = myDS2.Tables(0).Rows(0).Item("id")
                GHFX.dbGHOST.execSQL("update buchungen set flag='lst' where(id=" & lastneu_id & ");")
                GHFX.doLogDbg("Festsetzen der letzten Buchungszeile (lst)", "Buchungen")
            Else
                GHFX.doLogDbg("Keine Zeile zum Festsetzen vorhanden!", "Buchungen")
            End If

            GHFX.dbGHOST.execSQL("delete from buchungen where(taskid='" & (TaskID & "").Replace("'", "''") & "' and flag='neu');")

            ' Posting is attempted only when the scan reported data and at least one line.
            ' Otherwise the slice is only reported as empty, and its 'lst' row is left as it is.
            If keine_Daten_vorhanden = False And csvlinecount > 0 Then
                GHFX.doLogDbg("NTCS Autoverbuchen wird gestartet...")
                If SOAP_NTCS.ntcs_login() Then
                    TaskFX.setTaskStatus(TaskID, "läuft", "Aufruf Autoverbuchen (NTCS)...", "run")
                    ' The slice end ZRbis is passed along with the file name, and only a result
                    ' that converts to True counts as success.
                    If CBool(SOAP_NTCS.ntcs_GhostAutoverbuchen(verktr, autoverbuchen_fname, ZRbis)) = True Then
                        TaskFX.setTaskStatus(TaskID, "läuft", "Autoverbuchen (NTCS) erfolgreich durchgeführt!", "run")
                        ' Swapping the old 'vrb' row for this slice's 'lst' row moves the start of
                        ' later runs to that row's butag. The delete comes first so that one 'vrb'
                        ' row remains per company and tax number.
                        If lastneu_id > 0 Then
                            'lastneu_id nun vrb setzen
                            GHFX.dbGHOST.execSQL("delete from buchungen where(firma=" & finon_firma & " and fastnr='" & (klStNr & "").Replace("'", "''") & "' and flag='vrb');")
                            GHFX.dbGHOST.execSQL("update buchungen set flag='vrb' where(id=" & lastneu_id & ");")
                            cntstart = GHFX.dbGHOST.affectedRows
                            GHFX.doLogDbg("Merken der letzten verbuchten Zeile (" & cntstart.ToString & ").", "Buchungen")

                        Else
                            GHFX.doLogDbg("Keine Zeile zum Merken vorhanden.", "Buchungen")
                        End If

                        SOAP_NTCS.ntcs_logout()
                    Else

                        ' This flag keeps the final status at error even if later slices succeed.
                        verbuchungsFehler = True

                        ' With the always-mark setting, a failed slice still advances the 'vrb'
                        ' marker, so its range is not queried again and the file has to be
                        ' imported by hand. Without that setting, the 'lst' row is deleted and the
                        ' method returns False, so the next run fetches the range again.
                        If GHFX.finon_Autoverbuchen_Verbuchungsmarkierung_immer = True Then
                            If lastneu_id > 0 Then
                                'lastneu_id auf vrb setzen
                                GHFX.dbGHOST.execSQL("delete from buchungen where(firma=" & finon_firma & " and fastnr='" & (klStNr & "").Replace("'", "''") & "' and flag='vrb');")
                                GHFX.dbGHOST.execSQL("update buchungen set flag='vrb' where(id=" & lastneu_id & ");")
                                cntstart = GHFX.dbGHOST.affectedRows
                                GHFX.doLogDbg("Merken der letzten verbuchten Zeile (" & cntstart.ToString & ").", "Buchungen")
                            Else
                                GHFX.doLogDbg("Keine Zeile zum Merken vorhanden.", "Buchungen")
                            End If
                        Else
                            If lastneu_id > 0 Then
                                'lastneu_id löschen
                                GHFX.dbGHOST.execSQL("delete from buchungen where(id=" & lastneu_id & ");")
                            End If
                            finon_manuelles_Autoverbuchen = False
                            TaskFX.updateTaskError(TaskID)
                        End If

                        errtxt = ""
                        ''aufgabe erstellen
                        Dim vpReturn = SOAP_NTCS.getMitarbeiter(verktr, CInt(GHFX.zu_protokolle_zu_mitarb_bereich))
                        'vpReturn = False  mitarbeiter nicht gefunden
                        'vpReturn = True   Rückfall Mitarbeiter

                        If vpReturn = False And Not (GHFX.isvalidSetting(GHFX.zu_protokolle_rueckfall_email)) Then
                            ' With no employee found and no valid fallback mail address, nobody is
                            ' notified and only the task status is set.
                            TaskFX.setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop")
                            'nicht gefunden und keine Rückallmail falls Mitarbeiter nicht gefunden
                        Else
                            If (GHFX.isvalidSetting(GHFX.zu_protokolle_rueckfall_email) Or vpReturn = True) Then
                                ' The instruction text follows the marking mode: with the marker
                                ' advanced, the user is told to import the file manually;
                                ' otherwise the user is told to rerun the manual auto-posting and
                                ' not to import it.
                                If GHFX.finon_Autoverbuchen_Verbuchungsmarkierung_immer = True Then
                                    'Rückfall Mitarbeiter 
                                    errtxt = "Bei der Steuernummer " & verktr & " (FirmenNr:" & finon_firma & ") konnte die angehängte Datei nicht in NTCS verbucht werden!" & vbNewLine _
                            & "•" & vbTab & "Kopieren Sie das der Aufgabe zugeordnete Dokument auf Ihren Desktop" & vbNewLine _
                            & "•" & vbTab & "Öffnen Sie das " & Chr(34) & "Buchen-Programm" & Chr(34) & " der betreffenden FIBU" & vbNewLine _
                            & "•" & vbTab & "Prüfen Sie die Datei über " & Chr(34) & "Buchen" & Chr(34) & " => " & Chr(34) & "Import Buchungen" & Chr(34) & vbNewLine _
                            & "und die Funktion " & Chr(34) & "Anzeigen" & Chr(34) & vbNewLine _
                            & "•" & vbTab & "Beheben Sie die angezeigte Ursache" & vbNewLine _
                            & "•" & vbTab & "Importieren Sie das File nun manuell über die Funktion " & Chr(34) & "Import Buchungen" & Chr(34) & "."
                                Else
                                    'Rückfall Mitarbeiter 
                                    errtxt = "Bei der Steuernummer " & verktr & " (FirmenNr:" & finon_firma & ") konnte die angehängte Datei nicht in NTCS verbucht werden!" & vbNewLine _
                            & "•" & vbTab & "Kopieren Sie das der Aufgabe zugeordnete Dokument auf Ihren Desktop" & vbNewLine _
                            & "•" & vbTab & "Öffnen Sie das " & Chr(34) & "Buchen-Programm" & Chr(34) & " der betreffenden FIBU" & vbNewLine _
                            & "•" & vbTab & "Prüfen Sie die Datei über " & Chr(34) & "Buchen" & Chr(34) & " =>" & Chr(34) & "Import Buchungen" & Chr(34) & vbNewLine _
                            & "und die Funktion " & Chr(34) & "Anzeigen" & Chr(34) & vbNewLine _
                            & "•" & vbTab & "Beheben Sie die angezeigte Ursache" & vbNewLine _
                            & "•" & vbTab & "Starten Sie das Abgabenkonto und lösen Sie dort die manuelle Autoverbuchung aus." & vbNewLine _
                            & "•" & vbTab & "ACHTUNG: Importieren Sie die Datei auf keinen Fall über " & Chr(34) & "Import Buchungen" & Chr(34) & " und buchen Sie die Zeilen auch nicht händisch ein."

                                End If
                                ' An NTCS task with the failed file attached is created only when
                                ' an employee was found.
                                If vpReturn = True Then
                                    SOAP_NTCS.ntcs_createAufgabe("Achtung: Bei der manuellen Autoverbuchung ist ein Fehler aufgetreten!",
                              GHFX.zu_protokolle_aufgabe_kategorienr, 2,
                              GHFX.sys_aufgabe_erinnerungtage, "FA", 1, 500, autoverbuchen_fname, GHFX.zu_protokolle_aufgabe_dokkat, "", errtxt, False)
                                End If
                                ' A mail is sent when a fallback address is configured and either
                                ' mails are always wanted or no employee was found. It goes to the
                                ' tax number's own address, or to the company's fallback address
                                ' when that is empty.
                                If GHFX.isvalidSetting(GHFX.zu_protokolle_rueckfall_email) Then
                                    If GHFX.zu_protokolle_rueckfall_immer = True Or vpReturn = False Then
                                        Dim strReceiverMail As String
                                        strReceiverMail = GHFX.getStNreMail(verktr)
                                        If strReceiverMail = "" Then
                                            strReceiverMail = GHFX.getFirmaEMailStr(GHFX.zu_protokolle_rueckfall_email, finon_firma)
                                        End If
                                        GHFX.sendMail(strReceiverMail, "Achtung: Bei der manuellen Autoverbuchung (FirmenNr:" & finon_firma & " StNr:" & GHFX.hideLast(verktr, 3) & ") ist ein Fehler aufgetreten!", "Achtung: Bei der manuellen Autoverbuchung ist ein Fehler aufgetreten! Die angehängte Datei konnte von NTCS nicht verbucht werden." & vbNewLine & SOAP_NTCS.ntcs_errormsg & vbNewLine & vbNewLine & errtxt, autoverbuchen_fname)
                                    End If
                                End If
                            End If
                        End If
                        ' The failed file is renamed with a timestamp and an .err suffix, so it is
                        ' kept under a distinct name.
                        FileSystem.Rename(autoverbuchen_fname, autoverbuchen_fname & "_" & Format(Now(), "dd.MM.yyyy HH.mm") & ".err")
                        SOAP_NTCS.ntcs_logout()
                        ' Only with the always-mark setting do the remaining months continue after
                        ' a posting failure; otherwise the loop stops at this month.
                        If GHFX.finon_Autoverbuchen_Verbuchungsmarkierung_immer = True Then

                            Continue For
                        Else
                            TaskFX.setTaskStatus(TaskID, "FEHLER!", "Fehler beim Autoverbuchen (NTCS) aufgetreten.", "stop")
                            Exit For
                        End If

                    End If
                Else
                    ' A failed NTCS login stops the loop and returns False, and leaves this
                    ' slice's 'lst' row unchanged.
                    finon_manuelles_Autoverbuchen = False
                    TaskFX.updateTaskError(TaskID)
                    TaskFX.setTaskStatus(TaskID, "FEHLER!", "Fehler aufgetreten (NTCS login).", "stop")
                    Exit For
                End If
            Else
                TaskFX.setTaskStatus(TaskID, "läuft", "Keine Daten für diesen Zeitbereich vorhanden.", "run")
            End If

        Next

        ' The FinanzOnline session is closed once after the loop, whether the loop ended normally
        ' or by Exit For.
        finon_logout()

        ' A posting failure wins over success even when the method returns True. A False result
        ' keeps the error status that was set inside the loop.
        If verbuchungsFehler Then
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "Fehler beim Autoverbuchen (NTCS) aufgetreten.", "stop")
        ElseIf finon_manuelles_Autoverbuchen Then
            TaskFX.setTaskStatus(TaskID, "beendet", "Manuelles Autoverbuchen erfolgreich beendet.", "success")
        End If

    End Function

End Class
