' Runs one account query for the tax number in klStNr, refusing numbers listed as blocked, then
' picks the directory for booking files and works out the query period ZRab to ZRbis. It logs in
' to FinOn, loads the account form, posts the number and period, logs out and hands the stored
' response to finon_Abfrage_scanPage. The buchungen table is then cut down to one marker row for
' the run. In NTCS mode the booking file is passed to ntcs_GhostAutoverbuchen, and a failure
' raises a task or mail. The neu, lst and vrb flags in buchungen carry the last booked date into
' the next run.
Imports HtmlAgilityPack
Imports mx.tom
Partial Public Class FinOn

    ''' <summary>
    ''' The result comes from the function-name variable. It starts as False, so every bare Exit
    ''' Function returns False. It becomes True once the page scan succeeds, and a failed NTCS
    ''' booking sets it back to False.
    ''' </summary>
    Public Function finon_AVBAbfrage()
        finon_AVBAbfrage = False

        taskCount()
        ' A non-Nothing result from getDS counts as a match, so a tax number listed in
        ' gesperrteabgabenkonten stops the task before any login. Quotes are doubled so the number
        ' fits inside the SQL string literal.
        If GHFX.dbGHOST.getDS("SELECT fastnr from gesperrteabgabenkonten where fastnr like '" & Replace(CStr(klStNr), "'", "''") & "'") IsNot Nothing Then
            'einträge wurden gefunden! Kein zugriff!
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, "Keine Berechtigung zur Abgabenkontenabfrage für dieses Steuernummer!")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Berechtigungs Fehler.", "stop", "")
            GHFX.doLogErr("Keine Berechtigung zur Abfrage der Steuernummer {" & GHFX.hideLast(klStNr, 3) & "}")
            Return False
        End If

        ' kst is klStNr held as Object. It is the value sent as suchob and passed to the scan, the
        ' booking call and the mails.
        Dim kst As Object = klStNr
        Dim autoverbuchen_verzeichnis As Object = ""

#Region "Autoverbuchen Ziel-Verzeichnis bestimmen"
        Dim fibu5x_valnenex_verzeichnis As Object = ""
        Dim isAutoverbuchenEin As Object = False

        'Initialisieren der Festlegung ob NTCS-verbucht wird, oder nicht
        isNTCSVerbuchung = False
        ' This default folder name is the tax number in parentheses. It stays in use in NTCS mode
        ' when the person lookup returns Nothing, or when ntcs_login fails while NTCS is still
        ' reported as available.
        Dim fa As String = "(" & klStNr & ")"

        ' An empty Fibu5xPfad selects NTCS mode. isNTCSVerbuchung is a shared field, reset on
        ' every call, and later decides whether the booking file is sent to NTCS.
        If Fibu5xPfad = "" Then
            'NTCS-Verbuchung - hier muss die Steuernummer durch die MandantenNR ersetzt werden!
            isNTCSVerbuchung = True
            GHFX.doLogDbg("NTCS-Verbuchung erkannt: " & GHFX.hideLast(klStNr, 3))

            ' The NTCS session here serves only the person lookup and is closed right after. A
            ' second login opens later for the booking itself.
            If ntcs_login() Then
                'Lookup FA(Steuernummer) -> FA(MandantenNr)
                Dim tbp As BMDNTCSSOAP.TBMDGhostGetPersonBySteuerNrResponse = New BMDNTCSSOAP.TBMDGhostGetPersonBySteuerNrResponse
                tbp = SOAP_NTCS.ntcs_GetSTNRPerson(klStNr)
                If tbp IsNot Nothing Then

                    ' nur für NTCS-Verbuchungen ... der NTCS-Verzeichnispfad
                    fa = tbp.PersonenNr.ToString
                End If
                ntcs_logout()
            Else
                ' When NTCS cannot be reached, the task waits in Task_waitForNTCS and is
                ' rescheduled with a value of 1 instead of going on without a valid target folder.
                If NTCSnotAvailable Then
                    TaskFX.setTaskStatus(TaskID, "FEHLER!", "NTCS ist nicht erreichbar.", "stop")
                    Task_waitForNTCS()
                    taskSetNewStartzeit(TaskID, 1)
                    Return False
                End If
            End If
            'hardcoded path
            autoverbuchen_verzeichnis = GHFX.finon_autoverbuchen_verzeichnis & "\" & finon_firma & "\" & fa
        Else
            ' With BuKZ = 1 two paths are kept: the booking directory from FibuNTCSPfad and a
            ' second directory from Fibu5xPfad. Both are handed to the scan along with
            ' isAutoverbuchenEin = True.
            If BuKZ = 1 Then
                'Fibu Version 5.x und Autoverbuchen = "ein"
                isAutoverbuchenEin = True
                autoverbuchen_verzeichnis = GHFX.getPath(FibuNTCSPfad)
                fibu5x_valnenex_verzeichnis = GHFX.getPath(Fibu5xPfad)
                GHFX.doLogDbg("VALNENEX5.x Autoverbuchen: ein, Pfad:" & autoverbuchen_verzeichnis & ", StapelDateiPfad:" & fibu5x_valnenex_verzeichnis, "AVBAbfrage:" & GHFX.hideLast(klStNr, 3))
            Else
                'kein Autoverbuchen oder Fibu Version 6.x
                fibu5x_valnenex_verzeichnis = ""
                isAutoverbuchenEin = False
                ' UNC and drive paths are used as they are. Any other value is treated as relative
                ' to finon_valnenex_fibu_verzeichnis.
                If GHFX.isUNC(Fibu5xPfad) Or GHFX.isDrive(Fibu5xPfad) Then
                    autoverbuchen_verzeichnis = GHFX.getPath(Fibu5xPfad)
                Else
                    ' Example: a Fibu5xPfad that is neither a UNC nor a drive path is joined onto
                    ' finon_valnenex_fibu_verzeichnis.
                    autoverbuchen_verzeichnis = GHFX.pathCombine(finon_valnenex_fibu_verzeichnis, Fibu5xPfad)
                End If
                GHFX.doLogDbg("VALNENEX 5.x Autoverbuchen: aus, Pfad:" & autoverbuchen_verzeichnis, "AVBAbfrage:" & GHFX.hideLast(klStNr, 3))
            End If
        End If
#End Region

#Region "Verrechnungskonten holen"
        ' In auto mode this whole block and the start-date block below are skipped, so ZRab keeps
        ' whatever value it held on entry.
        If finon_Autoverbuchen_Startdatum_Modus <> "auto" Then
            GHFX.doLogDbg("Verrechnungskonten für " & GHFX.hideLast(kst, 3) & " werden gesucht")
            vk = getVerrechnungskonten(kst)

            'Verrechnungsdaten aus den Verrechnungskonten (falls vorhanden)
            If vk.Status Then
                GHFX.doLogDbg("Verrechnungskonten für " & GHFX.hideLast(kst, 3) & "]:")
                GHFX.doLogDbg("Gelder unterwegs: " & vk.Gelder_unterwegs)
                GHFX.doLogDbg("unklare Zahlung: " & vk.unklare_Zahlung)
                GHFX.doLogDbg("Finanzamtskonto: " & vk.Finanzamtskonto)
                GHFX.doLogDbg("mAV Startdatum: " & vk.mavStartDate)
            Else
                GHFX.doLogDbg("keine Verrechnungskonten für " & GHFX.hideLast(kst, 3) & " gefunden.")
            End If
        End If
#End Region
#Region "Festlegen des Abfragezeitraums"

        'find last (booked) line date
        Dim lastBooking As Date = Date.MinValue
        ' ORDER BY id DESC puts the newest vrb row first. The code reads Rows(0) directly, so it
        ' relies on getDS giving Nothing when no row matches.
        Dim bookedDs As DataSet = GHFX.dbGHOST.getDS("select butag from buchungen where(firma=" & finon_firma & " and fastnr='" & Replace(CStr(kst), "'", "''") & "' and flag='vrb') order by id DESC;")
        If bookedDs IsNot Nothing Then
            'vorhanden
            lastBooking = bookedDs.Tables(0).Rows(0)("butag")
            GHFX.doLogDbg("Letzte verbuchte Zeile (" & Format(lastBooking, "dd.MM.yyyy") & ") vorhanden.", "Buchungen")
        End If

        Dim startDate As Date

        'AV Startdatum aus dem Verrechnungskonto holen (falls vorhanden, sonst aus den Einstellungen)
        If finon_Autoverbuchen_Startdatum_Modus <> "auto" Then
            If vk.Status Then
                startDate = vk.mavStartDate
                ' A Date compared with Nothing tests for Date.MinValue, so this branch means the
                ' Verrechnungskonto carries no start date and the setting is used in its place.
                If startDate = Nothing Then
                    startDate = cDate2(finon_Autoverbuchen_manuell_Start)
                    GHFX.doLogDbg("Initialisierungsdatum (Autoverbuchen manuell Start): " & Format(startDate, "dd.MM.yyyy"))
                Else
                    GHFX.doLogDbg("Initialisierungsdatum (mAV Startdatum): " & Format(startDate, "dd.MM.yyyy"))
                End If
            Else
                startDate = cDate2(finon_Autoverbuchen_manuell_Start)
                GHFX.doLogDbg("Initialisierungsdatum (Autoverbuchen manuell Start): " & Format(startDate, "dd.MM.yyyy"))
            End If

            ' This is reached when cDate2 of the setting also gives the default Date. Without a
            ' usable start the task is stopped, because ZRab would stay unset.
            If startDate = Nothing Then
                ' kein gültiges Startdatum für die Verbuchung vorhanden.
                TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, "Kein gültiges Initialisierungsdatum vorhanden.")
                TaskFX.setTaskStatus(TaskID, "FEHLER!", "Kein gültiges Initialisierungsdatum vorhanden.", "stop")
                GHFX.doLogErr("Kein gültiges Initialisierungsdatum vorhanden!")

                Return False
            Else
                ' ZRab uses the same ddMMyyyy form as ZRbis. The comparisons below and the posted
                ' form fields rely on that form.
                ZRab = Format(startDate, "ddMMyyyy")
                GHFX.doLogDbg("Initialisierungsdatum: " & Format(startDate, "dd.MM.yyyy"))
            End If
        End If

        If IsNothing(lastBooking) Then
            'keine Buchungszeilen vorhanden. Keine Änderung des Startdatums
        Else
            ' Each date passes through revdat and is compared as an integer. Only a last booked
            ' date strictly between ZRab and ZRbis replaces the start. Example: a period from the
            ' 1st, a last booked line on the 15th and an end after that give a new ZRab of that
            ' 15th.
            If Convert.ToInt32(revdat(Format(lastBooking, "ddMMyyyy"))) > Convert.ToInt32(revdat(ZRab)) And Convert.ToInt32(revdat(Format(lastBooking, "ddMMyyyy"))) < Convert.ToInt32(revdat(ZRbis)) Then
                'wenn lastbooking quasi in der zukunft liegt, dann nehmen wir das als neues startdatum.
                GHFX.doLogDbg("Initialisierungsdatum auf letzte verbuchte Zeile abgeändert: " & Format(lastBooking, "dd.MM.yyyy"))
                ZRab = Format(lastBooking, "ddMMyyyy")
            End If
        End If
#End Region
        ' This can happen when the configured start lies after ZRbis. The task then ends as a
        ' success without contacting FinOn and returns True.
        If Convert.ToInt32(revdat(ZRab)) > Convert.ToInt32(revdat(ZRbis)) Then
            'Start > Ende => skip!
            GHFX.doLogDbg("Zeitraum ab > Zeitraum bis! Abfrage wird nicht durchgeführt!")
            TaskFX.setTaskStatus(TaskID, "beendet", "FinOn AVBAbfrage ohne Ausführung beendet.", "success", "")
            Return True
        End If

        'Login
        If getFinOnLogin() Then
            TaskFX.setTaskStatus(TaskID, "läuft", "Prüfe FinOn Login...", "run")
            ' A failed login reschedules after finon_retry_bundesrechenzentrum and returns the
            ' initial False.
            If Not finon_login() Then
                ' Login fehlgeschlagen
                TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Login/Abfrage Fehler.", "stop")
                taskSetNewStartzeit(TaskID, finon_retry_bundesrechenzentrum)
                GHFX.doLogDbg("Task Restart...")
                Exit Function
            End If
        Else
            ' When getFinOnLogin fails, the function returns False without setting a task status
            ' here.
            Exit Function
        End If

        'Steuerkontenabfrage aufrufen
        Dim kontoUrl As String = finon_base_url & finon_page_steuerkonto.Replace("@reqkey@", finon_reqkey)
        Dim kontoPostData As String

        TaskFX.setTaskStatus(TaskID, "läuft", "Initialisierung Klient " & GHFX.hideLast(kst, 3) & "...", "run")

        '=================
        If Not inet.getURL(kontoUrl, "", "", "", "", "") Then
            'Fehler beim Aufruf.
            If inet.httpStatusCode = Net.HttpStatusCode.Unauthorized Then output401Error(kontoUrl)

            GHFX.doLogErr("Abfrage Fehler 1")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn)
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop")
            finon_logout()
            If GHFX.finon_retry_berechtigung > 0 Then
                ' The setting is multiplied by 60 before it is passed, while the log shows the
                ' plain value as hours. A setting of 2 gives 120.
                taskSetNewStartzeit(TaskID, (GHFX.finon_retry_berechtigung * 60))
                GHFX.doLogDbg("Task Restart in " & GHFX.finon_retry_berechtigung & " Stunden...")
            End If
            Exit Function
        End If
        '=================
        'Formulardaten holen
        Dim kontoDaten As Object = inet.getFormFields(inet.httpResponse, "kontoCommand")

        If IsNothing(kontoDaten) Then
            ' The unexpected page is saved under log with the masked number and a timestamp, so
            ' the response can be checked after the task stops.
            GHFX.saveDoc(inet.httpResponse, GHFX.getAppPath() & "\log\finon_avabfrage_" & GHFX.hideLast(kst, 3) & "_" & GHFX.dt2ts(Now()) & ".htm")
            GHFX.doLogErr("Formulardaten nicht gefunden!")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn)
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop")
            finon_logout()
            taskSetNewStartzeit(TaskID, finon_retry_bundesrechenzentrum)
            GHFX.doLogDbg("Task Restart...")
            Exit Function
        End If

        'jetzt setzten wir die namen/wert paare die wir schicken wollen
        inet.setArrField(kontoDaten, "suchob", kst)
        inet.setArrField(kontoDaten, "sabfrbubta", ZRab)
        inet.setArrField(kontoDaten, "sabfrbubtb", ZRbis)

        'url zusammenbauen
        kontoUrl = GHFX.remdblslash(finon_base_url & Mid(kontoDaten(1), 2))
        kontoDaten(1) = ""
        kontoPostData = inet.makeURLString(kontoDaten)

        '=================
        'Abrechnungen abfragen und scannen
        TaskFX.setTaskStatus(TaskID, "läuft", "Abfrage Klient " & GHFX.hideLast(kst, 3) & "...", "run")


        If Not inet.getURL(kontoUrl, "", "", "", kontoPostData, "") Then
            ' Fehler beim aufruf.
            GHFX.doLogErr("Abfrage Fehler")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn)
            finon_logout()
            taskSetNewStartzeit(TaskID, finon_retry_bundesrechenzentrum)
            GHFX.doLogDbg("Task Restart...")
            Exit Function
        Else
            ' Errors in the page's error block are only logged here. The response is still kept
            ' and scanned.
            If getFinOnErrorsDIV(False) <> 0 Then
                GHFX.doLogDbg("FinOnError 2", "finon_abfrage")
            End If
            ' The response is kept in saveWebpage because the session is closed right after,
            ' before the scan runs.
            saveWebpage = inet.httpResponse
        End If
        finon_logout()


        '=================
        'Verrechnungskonten aus dem Abgabenkontenauflisting holen
        GHFX.doLogDbg("Verrechnungskonten für " & GHFX.hideLast(kst, 3) & " werden gesucht")
        ' The accounts are read again after the query, in every mode, and this replaces any vk
        ' loaded earlier for the start date.
        vk = getVerrechnungskonten(kst)

        'Verrechnungsdaten aus den Verrechnungskonten (falls vorhanden)
        If vk.Status Then
            GHFX.doLogDbg("Verrechnungskonten für " & GHFX.hideLast(kst, 3) & "]:")
            GHFX.doLogDbg("Gelder unterwegs: " & vk.Gelder_unterwegs)
            GHFX.doLogDbg("unklare Zahlung: " & vk.unklare_Zahlung)
            GHFX.doLogDbg("Finanzamtskonto: " & vk.Finanzamtskonto)
        Else
            GHFX.doLogDbg("keine Verrechnungskonten für " & GHFX.hideLast(kst, 3) & " gefunden.")
        End If
        '=================
        If Not finon_Abfrage_scanPage(kst, autoverbuchen_verzeichnis, fibu5x_valnenex_verzeichnis, False, isAutoverbuchenEin) Then
            'Nur bei einem fehler von finon_Abfrage_ScanPage wird abgebrochen.
            'Keine neuen Buchungszeilen bei dem Aufruf führt nicht zu einem Abbruch!
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, "")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn AVBAbfrage abgebrochen.", "stop")
            Exit Function
        End If

        finon_AVBAbfrage = True

        'für statuszeilen buchungen als vrb markieren und alle neuen Zeilen löschen
        Dim lastid As Int64 = 0

        ' The update runs before the delete below, so the newest neu row of this task survives as
        ' lst and all other neu rows of the task are removed.
        Dim idds As DataSet = GHFX.dbGHOST.getDS("select id from buchungen where(taskid='" & TaskID & "' and flag='neu') order by id DESC;")
        If idds IsNot Nothing Then
            lastid = CLng(idds.Tables(0).Rows(0)("id"))
            GHFX.dbGHOST.execSQL("update buchungen set flag='lst' where(id=" & lastid & ");")
            GHFX.doLogDbg("Festsetzen der letzten Buchungszeile (lst)", "Buchungen")
        Else
            GHFX.doLogDbg("Keine Zeile zum Festsetzen vorhanden!", "Buchungen")
        End If

        GHFX.dbGHOST.execSQL("delete from buchungen where(taskid='" & TaskID & "' and flag='neu');")

        ' Booking runs only when the scan left data and at least one CSV line. Otherwise the task
        ' simply ends as a success.
        If Not keine_Daten_vorhanden And csvlinecount > 0 Then

            ' Ende der Abfragen, es waren neue Buchungszeilen dabei.
            If isNTCSVerbuchung Then
                GHFX.doLogDbg("NTCS Autoverbuchen wird gestartet...", "AVBAbfrage")
                If ntcs_login() Then
                    TaskFX.setTaskStatus(TaskID, "läuft", "Aufruf Autoverbuchen (NTCS)...", "run")
                    If ntcs_GhostAutoverbuchen(kst, autoverbuchen_fname, ZRbis) Then
                        'Verbuchung erfolgreich.
                        TaskFX.setTaskStatus(TaskID, "läuft", "Autoverbuchen (NTCS) erfolgreich durchgeführt!", "run")
                        TaskFX.setTaskStatus(TaskID, "beendet", "FinOn AVBAbfrage erfolgreich beendet.", "success")
                        ' Removing the old vrb rows first leaves one vrb row per firma and fastnr.
                        ' Its butag is what moves the start date on the next run. The logged count
                        ' is affectedRows of the update.
                        If lastid > 0 Then

                            'zuerst alte vrb-markierung löschen
                            GHFX.dbGHOST.execSQL("delete from buchungen where(firma=" & finon_firma & " and fastnr='" & Replace(CStr(klStNr), "'", "''") & "' and flag='vrb');")
                            GHFX.dbGHOST.execSQL("update buchungen set flag='vrb' where(id=" & lastid & ");")
                            Dim deleted = GHFX.dbGHOST.affectedRows
                            GHFX.doLogDbg("Merken der letzten verbuchten Zeile (" & deleted.ToString() & ").", "Buchungen")
                        Else
                            GHFX.doLogDbg("Keine Zeile zum Merken vorhanden.", "Buchungen")
                        End If

                    Else
                        ' With the setting on, the lines are marked as booked even though NTCS
                        ' refused them, so the next run starts after them. With it off, the lst
                        ' row is deleted and the next start date is not moved by these lines.
                        If GHFX.finon_Autoverbuchen_Verbuchungsmarkierung_immer = True Then
                            If lastid > 0 Then

                                'zuerst alte vrb-markierung löschen
                                GHFX.dbGHOST.execSQL("delete from buchungen where(firma=" & finon_firma & " and fastnr='" & Replace(CStr(klStNr), "'", "''") & "' and flag='vrb');")

                                GHFX.dbGHOST.execSQL("update buchungen set flag='vrb' where(id=" & lastid & ");")
                                Dim deleted = GHFX.dbGHOST.affectedRows
                                GHFX.doLogDbg("Merken der letzten verbuchten Zeile (" & deleted.ToString() & ").", "Buchungen")
                            Else
                                GHFX.doLogDbg("Keine Zeile zum Merken vorhanden.", "Buchungen")
                            End If
                        Else
                            If lastid > 0 Then
                                GHFX.dbGHOST.execSQL("delete from buchungen where(id=" & lastid & ");")
                            End If
                        End If

                        TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther)
                        finon_AVBAbfrage = False

                        TaskFX.setTaskStatus(TaskID, "FEHLER!", "Fehler bei Autoverbuchen (NTCS) aufgetreten.", "stop")
                        'Verbuchung nicht erfolgreich. Kategorie AUFGABE, ZU Protokolle anlegen
                        Dim mitarb As Object = getMitarbeiter(kst, zu_protokolle_zu_mitarb_bereich)

                        ' getMitarbeiter returns an Object that is compared with True and False.
                        ' With no employee and no valid fallback address, only an error status is
                        ' set.
                        If mitarb = False And Not isvalidSetting(zu_protokolle_rueckfall_email) Then
                            TaskFX.setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop")
                        ElseIf isvalidSetting(zu_protokolle_rueckfall_email) Or mitarb = True Then
                            If mitarb = True Then
                                Dim emailtxt As String

                                ' The two instructions match the marker choice above. When lines
                                ' were marked booked they must be imported by hand. Otherwise the
                                ' manual booking must be started from the Abgabenkonto, because
                                ' importing the file as well would book the lines twice.
                                If finon_Autoverbuchen_Verbuchungsmarkierung_immer Then
                                    emailtxt = "Bei der Steuernummer " & kst & " (FirmenNr:" & finon_firma & ") konnte die angehängte Datei nicht in NTCS verbucht werden!" & vbNewLine &
                                               "•" & vbTab & "Kopieren Sie das der Aufgabe zugeordnete Dokument auf Ihren Desktop" & vbNewLine &
                                               "•" & vbTab & "Öffnen Sie das " & Chr(34) & "Buchen-Programm" & Chr(34) & " der betreffenden FIBU" & vbNewLine &
                                               "•" & vbTab & "Prüfen Sie die Datei über " & Chr(34) & "Buchen" & Chr(34) & " => " & Chr(34) & "Import Buchungen" & Chr(34) & vbNewLine _
                                                & "und die Funktion " & Chr(34) & "Anzeigen" & Chr(34) & vbNewLine &
                                               "•" & vbTab & "Beheben Sie die angezeigte Ursache" & vbNewLine &
                                               "•" & vbTab & "Importieren Sie das File nun manuell über die Funktion " & Chr(34) & "Import Buchungen" & Chr(34) & "."
                                Else
                                    emailtxt = "Bei der Steuernummer " & kst & " (FirmenNr:" & finon_firma & ") konnte die angehängte Datei nicht in NTCS verbucht werden!" & vbNewLine &
                                               "•" & vbTab & "Kopieren Sie das der Aufgabe zugeordnete Dokument auf Ihren Desktop" & vbNewLine &
                                               "•" & vbTab & "Öffnen Sie das " & Chr(34) & "Buchen-Programm" & Chr(34) & " der betreffenden FIBU" & vbNewLine &
                                               "•" & vbTab & "Prüfen Sie die Datei über " & Chr(34) & "Buchen" & Chr(34) & " =>" & Chr(34) & "Import Buchungen" & Chr(34) & vbNewLine _
                                                & "und die Funktion " & Chr(34) & "Anzeigen" & Chr(34) & vbNewLine &
                                               "•" & vbTab & "Beheben Sie die angezeigte Ursache" & vbNewLine &
                                               "•" & vbTab & "Starten Sie das Abgabenkonto und lösen Sie dort die manuelle Autoverbuchung aus." & vbNewLine &
                                               "•" & vbTab & "ACHTUNG: Importieren Sie die Datei auf keinen Fall über " & Chr(34) & "Import Buchungen" & Chr(34) & " und buchen Sie die Zeilen auch nicht händisch ein."
                                End If
                                SOAP_NTCS.ntcs_createAufgabe("Achtung: Bei der Autoverbuchung (FirmenNr:" & finon_firma & " StNr:" & GHFX.hideLast(kst, 3) & ") ist ein Fehler aufgetreten! " &
                                                             "Die angehängte Datei konnte von NTCS nicht verbucht werden.",
                                                             zu_protokolle_aufgabe_kategorienr, 2, sys_aufgabe_erinnerungtage, "FA", 1, 500,
                                                             autoverbuchen_fname, zu_protokolle_aufgabe_dokkat, "", emailtxt, False)
                            End If

                            ' Mail goes out when a fallback address is set and either the setting
                            ' asks for it every time or no employee received a task.
                            If isvalidSetting(zu_protokolle_rueckfall_email) And (zu_protokolle_rueckfall_immer = True Or mitarb = False) Then
                                'E-Mail senden
                                Dim sbj As String
                                ' A mail address stored for the tax number wins. Only when it is
                                ' empty is the company fallback address from the setting used.
                                Dim emailempf As String = getStNreMail(kst)
                                If emailempf = "" Then
                                    emailempf = GHFX.getFirmaEMailStr(zu_protokolle_rueckfall_email, finon_firma)
                                End If
                                sbj = "Achtung: Bei der Autoverbuchung (FirmenNr:" & finon_firma & " StNr:" & GHFX.hideLast(kst, 3) & ") ist ein Fehler aufgetreten!"
                                GHFX.sendMail(emailempf, sbj,
                                          "Achtung: Bei der Autoverbuchung ist ein Fehler aufgetreten! Die angehängte Datei konnte von NTCS nicht verbucht werden." & vbNewLine &
                                          ntcs_errormsg,
                                         autoverbuchen_fname)
                            End If
                        End If
                        Try
                            ' Example: a file named name becomes name_ followed by the current
                            ' dd.MM.yyyy HH.mm and then .err. A failed rename is only logged and
                            ' does not change the result.
                            Rename(autoverbuchen_fname, autoverbuchen_fname & "_" & Format(Now(), "dd.MM.yyyy HH.mm") & ".err")
                        Catch fx As Exception
                            GHFX.doLogErr(fx.Message)
                            GHFX.doLogDbg("Autoverbuchen-Datei: " & autoverbuchen_fname)
                        End Try
                    End If
                    ntcs_logout()
                Else
                    ' Like the earlier check, an unreachable NTCS reschedules the task with a
                    ' value of 1 and returns False, even though the scan has already succeeded.
                    If NTCSnotAvailable Then
                        TaskFX.setTaskStatus(TaskID, "FEHLER!", "NTCS ist nicht erreichbar.", "stop")
                        Task_waitForNTCS()
                        taskSetNewStartzeit(TaskID, 1)
                        Return False
                    End If
                End If

            Else

                ' Without NTCS every remembered row for this firma and tax number is removed, lst
                ' and vrb included. The next run then finds no last booked line and keeps the
                ' configured start date.
                GHFX.dbGHOST.execSQL("delete from buchungen where(firma=" & finon_firma & " and fastnr='" & Replace(CStr(klStNr), "'", "''") & "');")
                Dim deleted As Int32 = GHFX.dbGHOST.affectedRows
                GHFX.doLogDbg("Keine NTCS-Verbuchung -> " & deleted.ToString & " gemerkte Buchungen werden entfernt.", "Buchungen")
                TaskFX.setTaskStatus(TaskID, "beendet", "FinOn AVBAbfrage erfolgreich beendet.", "success")
            End If
        Else
            ' keine neuen Buchungszeilen! No NTCS-Verbuchung.
            TaskFX.setTaskStatus(TaskID, "beendet", "FinOn AVBAbfrage erfolgreich beendet.", "success")
        End If

    End Function

End Class
