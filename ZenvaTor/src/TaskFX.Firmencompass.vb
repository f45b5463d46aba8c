' Runs the daily Firmencompass monitoring task: it collects the FN numbers known to NTCS, syncs
' them into the firmencompass table and the Firmencompass monitoring list, then asks Firmencompass
' for changes and turns each changed number into PDF bundles that go out as an NTCS task or a
' fallback email. The setting hide_sys_ds_firmencompass holds the last finished day as yyyyMMdd
' and gates the whole run. Sessions follow a fixed order: an NTCS login to collect numbers, three
' separate Firmencompass logins (list, add/remove, change query), then a second NTCS login to
' resolve persons and responsibility. The flag column of firmencompass carries state between these
' phases.
Imports HtmlAgilityPack
Imports ZenvaTor.BMDNTCSSOAP
Imports System.Web.UI

Partial Module TaskFX

    ''' <summary>
    ''' Returns True only after a completed run or when the Sunday/Monday skip applies. It returns
    ''' False on every error path, when the day was already done, and when the day's data is not yet
    ''' available. TaskID is untyped and is passed through to the status calls.
    ''' </summary>
    Function start_Firmencompass(ByVal TaskID)
        Dim rc As Object = False
        ' The default "0" is tested below as the marker for a task that has never finished a run.
        Dim geprueft As Object = dbGHOST.getSetting("hide_sys_ds_firmencompass", "0", False, "s", "")
        ' The pattern holds only digits, so Like acts as an exact match: a stored value equal to
        ' today means this day was already processed.
        If geprueft Like Format(Now, "yyyyMMdd") Then
            setTaskStatus(TaskID, "beendet", "Monitoringdaten bereits abgeglichen.", "success", "")
            Return rc
        Else
            If geprueft = "0" Then
                ' On a first run the last day is set to yesterday, so the query range starts today
                ' and tage_gesamt comes out as 0.
                geprueft = Format(DateAdd(DateInterval.Day, -1, Now), "yyyyMMdd")
                doLogDbg("Erstabfrage - Abfragedatum wird initialisiert", "Firmencompass", "Debug", False)
            End If
            Dim dat_fc_zuletzt As Date = cDate2(makerealdate(geprueft))
            doLogDbg("letzte Abfrage: " & Format(dat_fc_zuletzt, "dd.MM.yyyy"), "Firmencompass", "Debug", False)
            ' Worked example: if the stored day is three days ago, dat_fc_von is two days ago and
            ' DateDiff gives 2. DateDiff counts day boundaries, so the time of day does not change
            ' the result.
            Dim dat_fc_von As Date = DateAdd(DateInterval.Day, 1, dat_fc_zuletzt)
            Dim tage_gesamt As Long = (DateDiff(DateInterval.Day, dat_fc_von, Now))

            Dim Weekday As Object = Now.DayOfWeek
            If Weekday = DayOfWeek.Monday Or Weekday = DayOfWeek.Sunday Then
                ' And binds tighter than Or, so this reads as (Sunday with tage_gesamt 0) or
                ' (Monday with tage_gesamt up to 1). A Monday run after a Saturday run gives
                ' from=Sunday and a difference of 1, so it is skipped. A Monday run after a Friday
                ' run gives 2 and falls through to catch up the missed days.
                If Weekday = DayOfWeek.Sunday And tage_gesamt = 0 Or Weekday = DayOfWeek.Monday And tage_gesamt <= 1 Then
                    rc = True
                    ' Saving today here makes later runs on the same day exit at the date check
                    ' above.
                    dbGHOST.saveSetting("hide_sys_ds_firmencompass", Format(Now, "yyyyMMdd"))
                    setTaskStatus(TaskID, "beendet", "Keine Monitoringdaten für So und Mo.", "success", "")
                    Return rc
                Else
                    doLogDbg("Abfrage versäumter Tage...", "Firmencompass", "Debug", False)
                End If
            End If

            doLogDbg("Abfragezeitraum: " & Format(dat_fc_von, "dd.MM.yyyy") & " bis " & Format(Now, "dd.MM.yyyy"), "Firmencompass", "Debug", False)

            Dim fc As New Firmencompass
            fc.TaskID = CStr(TaskID)
            ' FC_queryDate is fixed at the start of the run and is the value saved at the end,
            ' even if the run goes past midnight.
            fc.FC_queryDate = Format(Now, "yyyyMMdd")
            fc.FC_queryDateVon = Format(dat_fc_von, "yyyyMMdd")

            Dim rc_login As Object = False
            Dim ntcs_zug As New TBMDGhostFirmenbuchOnlineValuesResponse
            Dim ntcs_fbNr As New TBMDGhostGetFirmenbuchPersonRequest
            Dim ntcs_fbData As New TBMDGhostGetFirmenbuchPersonResponse
            Dim ntcs_PersZu As TBMDPersonObj()
            Dim anzFirmen As Object = 0
            ' Holds the last valid FN seen while the NTCS list is walked. It is used to skip an
            ' entry that repeats the number directly before it.
            Dim lfd_FBNum As Integer = 0
            Dim FBNum As FBEntry
            Dim FBNum_FirmenNr As Integer = 0

            setTaskStatus(TaskID, "läuft", "Starte Firmencompass...", "run", "")
            ' This NTCS session covers only the collection of numbers and access data. It is
            ' closed before any Firmencompass call and opened again later for the person lookups.
            rc_login = ntcs_login()

            If rc_login Then
                Dim FBListe As New ArrayList
                '---------------------------------------------------------------        
                Dim myTestResult As TBMDFirmenbuchObj() = ntcs_GetFBListe2()
                '---------------------------------------------------------------
                If Not (IsNothing(myTestResult)) Then
                    ' This path uses the object list, which already carries FirmenNr and
                    ' PersonenID for each entry, so no per-number NTCS lookup is needed.
                    For Each test As TBMDFirmenbuchObj In myTestResult
                        ' Example: "FN 12345a" becomes " 12345a" after the Replace and "12345a"
                        ' after the Trim.
                        Dim fbNumText As String = Trim(Replace(test.FirmenbuchNr, "FN", ""))

                        If Not (fbNumText = "") Then
                            Dim fbnum_numeric As String = getNumeric(fbNumText)
                            doLogDbg("FN (NTCS):" & test.FirmenbuchNr & ", FB (ohne FN):" & fbNumText & ", FN (numerisch):" & fbnum_numeric, "Firmencompass", "Debug", False)

                            ' Only numbers that pass isValidFN go into the monitoring list. Every
                            ' rejected entry is only logged.
                            If isValidFN(fbnum_numeric) Then
                                'valide FN
                                FBNum_FirmenNr = getInt(fbnum_numeric, 0)
                                ' Only adjacent repeats are caught. For valid numbers 100, 100,
                                ' 200, 100, the second 100 is skipped, but the last one is taken
                                ' again because the number just before it is 200.
                                If lfd_FBNum = FBNum_FirmenNr Then
                                    doLogDbg("FN {" & test.FirmenbuchNr & "} wurde nicht ins Monitoring aufgenommen! (bereits früher aufgenommen)", "Firmencompass", "Debug", False)
                                Else

                                    FBNum = New FBEntry
                                    FBNum.FBNum = fbNumText
                                    FBNum.FirmenNr = test.FirmenNr
                                    FBNum.PersID = test.PersonenID
                                    ' Entries without a FirmenNr are left out, because FirmenNr is
                                    ' written into the table's firma column and is used later for
                                    ' mail lookups.
                                    If Not FBNum.FirmenNr Is Nothing Then
                                        FBListe.Add(FBNum)
                                        doLogDbg("FN:" & FBNum.FBNum & " mit FNr:" & FBNum.FirmenNr & " zur Monitoringliste hinzugefügt.", "Firmencompass", "Debug", False)
                                        ' The web service credentials come from the first accepted
                                        ' entry whose access lookup succeeds with a non-empty
                                        ' user. Once a user is set, later entries skip the lookup.
                                        If fc.fc_username_ws = "" Then
                                            ntcs_zug = ntcs_getFBZugang(FBNum.FirmenNr)
                                            If ntcs_zug.Status.Code = 0 AndAlso Not ntcs_zug.BenutzerWS = "" Then
                                                'Zugangsdaten 
                                                fc.fc_username_ws = ntcs_zug.BenutzerWS
                                                fc.fc_password_ws = ntcs_zug.PasswortWS
                                                doLogDbg("Firmenbuch-Zugangsdaten erfolgreich geholt (FNr:" & FBNum.FirmenNr & ").", "Firmencompass", "Debug", False)
                                            End If
                                        End If

                                    Else
                                        doLogErr("Keine Firmennummer zur FN {" & test.FirmenbuchNr & "} in NTCS vorhanden! FN wurde nicht ins Monitoring aufgenommen!", "Firmencompass", False, "Debug")
                                    End If
                                End If
                                ' The number is recorded even when the entry was dropped for a
                                ' missing FirmenNr, so a direct repeat of it is also skipped.
                                lfd_FBNum = FBNum_FirmenNr
                            Else
                                ' In this branch isValidFN has already failed, so the reason
                                ' becomes "ungültig/leer" for an empty numeric string and
                                ' "ungültig" otherwise.
                                Dim urs As Object = "n/a"
                                If fbnum_numeric = "" Then
                                    urs = "ungültig/leer"
                                ElseIf Not isValidFN(fbnum_numeric) Then
                                    urs = "ungültig"
                                End If
                                doLogDbg("FN {" & test.FirmenbuchNr & "} wurde nicht ins Monitoring aufgenommen! (" & urs & ")", "Firmencompass", "Debug", False)
                            End If
                        Else
                            doLogDbg("FN {" & test.FirmenbuchNr & "} wurde nicht ins Monitoring aufgenommen! (leere FN)", "Firmencompass", "Debug", False)
                        End If
                    Next
                Else

                    ' Fallback when the object list is Nothing: the plain string list has no
                    ' company data, so each FirmenNr is looked up per number. PersID stays
                    ' unassigned in this path.
                    Dim FBArr As String() = ntcs_GetFBListe()
                    If Not FBArr Is Nothing Then
                        For Each Fbdata As String In FBArr
                            Dim fbNumText As String = Trim(Replace(Fbdata, "FN", ""))

                            'FirmenNr bekommen 
                            If Not (fbNumText = "") Then

                                Dim fbnum_numeric As String = getNumeric(fbNumText)
                                doLogDbg("FN (NTCS):" & Fbdata & ", FB (ohne FN):" & fbNumText & ", FN (numerisch):" & fbnum_numeric, "Firmencompass", "Debug", False)
                                If isValidFN(fbnum_numeric) Then
                                    'valide FN
                                    FBNum_FirmenNr = getInt(fbnum_numeric, 0)
                                    If lfd_FBNum = FBNum_FirmenNr Then
                                        doLogDbg("FN {" & Fbdata & "} wurde nicht ins Monitoring aufgenommen! (bereits früher aufgenommen)", "Firmencompass", "Debug", False)
                                    Else

                                        FBNum = New FBEntry
                                        FBNum.FBNum = fbNumText
                                        FBNum.FirmenNr = Nothing
                                        Try
                                            ' The request object is shared across iterations and
                                            ' is only given a new FirmenbuchNr each time.
                                            ntcs_fbNr.FirmenbuchNr = FBNum_FirmenNr
                                            ntcs_fbData = NTCS.GhostGetFirmenbuchPerson(ntcs_fbNr)
                                            If ntcs_fbData.Status.Code = 0 Then
                                                'Funktion OK
                                                ntcs_PersZu = ntcs_fbData.PersonenList
                                                ' Only the first person in PersonenList supplies the
                                                ' FirmenNr. Any exception in the lookup is logged
                                                ' and leaves FirmenNr as Nothing, so the entry is
                                                ' dropped just below.
                                                FBNum.FirmenNr = ntcs_PersZu(0).FirmenNr
                                            Else
                                                'ERR
                                                doLogErr(ntcs_fbData.Status.Description, "BMDNTCSSOAP", False, "Debug")
                                            End If
                                        Catch ex As Exception
                                            doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
                                        End Try

                                        If Not FBNum.FirmenNr Is Nothing Then
                                            FBListe.Add(FBNum)
                                            doLogDbg("FN:" & FBNum.FBNum & " mit FNr:" & FBNum.FirmenNr & " zur Monitoringliste hinzugefügt.", "Firmencompass", "Debug", False)
                                            If fc.fc_username_ws = "" Then
                                                ntcs_zug = ntcs_getFBZugang(FBNum.FirmenNr)
                                                If ntcs_zug.Status.Code = 0 AndAlso Not ntcs_zug.BenutzerWS = "" Then
                                                    'Zugangsdaten 
                                                    fc.fc_username_ws = ntcs_zug.BenutzerWS
                                                    fc.fc_password_ws = ntcs_zug.PasswortWS
                                                    doLogDbg("Firmenbuch-Zugangsdaten erfolgreich geholt (FNr:" & FBNum.FirmenNr & ").", "Firmencompass", "Debug", False)
                                                End If
                                            End If

                                        Else
                                            doLogErr("Keine Firmennummer zur FN {" & Fbdata & "} in NTCS vorhanden! FN wurde nicht ins Monitoring aufgenommen!", "Firmencompass", False, "Debug")
                                        End If
                                    End If
                                    lfd_FBNum = FBNum_FirmenNr
                                Else
                                    Dim urs As Object = "n/a"
                                    If fbnum_numeric = "" Then
                                        urs = "ungültig/leer"
                                    ElseIf Not isValidFN(fbnum_numeric) Then
                                        urs = "ungültig"
                                    End If
                                    doLogDbg("FN {" & Fbdata & "} wurde nicht ins Monitoring aufgenommen! (" & urs & ")", "Firmencompass", "Debug", False)
                                End If
                            Else
                                doLogDbg("FN {" & Fbdata & "} wurde nicht ins Monitoring aufgenommen! (leere FN)", "Firmencompass", "Debug", False)
                            End If
                        Next
                    End If
                End If
                ' FBListe now holds the accepted entries in the order NTCS returned them. A number
                ' that repeats without directly following itself appears more than once.
                anzFirmen = FBListe.Count
                doLogDbg(anzFirmen & " Firmen zur Überprüfung vorhanden...", "Firmencompass", "Debug", False)
                ntcs_logout()

                ' An empty list ends the run as an error without saving the day, so the next start
                ' tries again.
                If anzFirmen = 0 Then
                    setTaskStatus(TaskID, "FEHLER!", "Keine Firmenbuchnummern vorhanden!", "stop", "")
                    Return False
                End If

                ' Without credentials from the loops above, none of the following Firmencompass
                ' calls can be made.
                If fc.fc_username_ws = "" Then
                    setTaskStatus(TaskID, "FEHLER!", "Firmencompass-Zugangsdaten nicht vorhanden!", "stop", "")
                    doLogErr("Firmencompass Zugangsdaten nicht vorhanden!", "Firmencompass", False, "Debug")
                    Return False
                End If

                Dim liste As ArrayList
                If fc.login("ListEntries", "compassXMLmonitoring") Then
                    ' The list of numbers currently monitored is kept in liste. The sync loop
                    ' below uses it to tell which known rows need to be added again.
                    liste = fc.liste(fc.xmlData)
                    doLogDbg(liste.Count & " Firmenbuchnummern aktuell im Monitoring angemeldet.", "Firmencompass", "Debug", False)

                    ' On Sunday and Monday the availability check is skipped and processing goes
                    ' on directly.
                    If Weekday = DayOfWeek.Monday Or Weekday = DayOfWeek.Sunday Then
                        'abfrage des aktuellen Auszugs am Sonntag und Mo unnötig, da für den Zeitraum der aktuelle Zeitstempel (So) geliefert wird
                        doLogDbg("Status der Monitoringdaten So, Mo wird nicht überprüft.", "Firmencompass", "Debug", False)
                    Else
                        ' When the day's data is not ready, the task is rescheduled and returns
                        ' False without saving the day, so a later start repeats the whole run.
                        Dim datenVerfuegbar As Boolean = fc.getStatus()

                        If Not datenVerfuegbar Then
                            setTaskValue(TaskID, "ausgabe", "Monitoringdaten noch nicht verfügbar.")
                            doLogDbg("Monitoringdaten für aktuellen Tag sind noch nicht vorhanden!", "Firmencompass", "Debug", False)
                            fc.logout()
                            taskSetNewStartzeit(TaskID, 60, 0)
                            Return False
                        Else

                            doLogDbg("Monitoringdaten für aktuellen Tag bereits vorhanden.", "Firmencompass", "Debug", False)
                        End If
                    End If
                    fc.logout()
                Else
                    setTaskStatus(TaskID, "FEHLER!", "Firmencompass Loginfehler!", "stop", "")
                    doLogErr("Loginfehler!", "Firmencompass", False, "Debug")
                    Return False
                End If

                Dim offset As Object = 0
                Dim writeOK As Object

                setTaskValue(TaskID, "ausgabe", "Aktuelle Firmenbuchnummern (" & anzFirmen & ") abgleichen...")
                ' Resetting every flag to 0 first means that any row not matched by the current
                ' NTCS list keeps 0 and is treated below as a number to remove.
                dbGHOST.execSQL("update firmencompass set flag=0;", "", False)

                writeOK = False
                For Each FBNum In FBListe
                    If Not (FBNum.FBNum = "") Then
                        writeOK = False
                        ' The table key is the numeric form as a string, so "FN 100" and "100"
                        ' from NTCS map to the same row.
                        Dim fn_numeric As Integer = getInt(getNumeric(FBNum.FBNum), 0)
                        Dim fnStr As String = fn_numeric.ToString

                        ' A non-Nothing result from the flag query is taken to mean that the row
                        ' already exists.
                        If Not dbGHOST.getDS("select flag from firmencompass where (fn='" & fnStr & "')") Is Nothing Then writeOK = True

                        If sys_debug_html Then doLogDbg("FNB check 1: " & FBNum.FBNum, "", "Debug", False)
                        If writeOK = False Then
                            ' New numbers are stored with flag 1, which marks them to be added to
                            ' Firmencompass in the next step. Quotes in PersID are doubled for the
                            ' SQL literal.
                            dbGHOST.execSQL("insert into firmencompass (fn,flag,firma,persid) values('" & fnStr & "',1," & FBNum.FirmenNr & ",'" & Replace(FBNum.PersID, "'", "''") & "');", "", False)
                        Else
                            Dim flagval As Object = 2
                            ' A known number that is missing from the Firmencompass list keeps
                            ' flag 1 so it is added again. Otherwise it gets flag 2 and needs no
                            ' call.
                            If Not liste.Contains(fnStr) Then
                                doLogDbg("FN:" & fnStr & " wurde beim letzten Versuch nicht erfolgreich ins Monitoring aufgenommen und wird deshalb erneut angemeldet.", "", "Debug", False)
                                flagval = 1
                            End If
                            dbGHOST.execSQL("update firmencompass set flag=" & flagval & " where (fn='" & fnStr & "');", "", False)
                        End If

                    End If

                Next

                'Abgleich
                setTaskValue(TaskID, "ausgabe", "Abgleich mit Firmencompass...")
                Dim AktFBListeCompass As New ArrayList
                ' Only rows with flag 0 or 1 need a Firmencompass call, and rows at 2 are left as
                ' they are.
                If fc.login("GetStatus", "compassXMLmonitoring") Then

                    'FBs in Compass abgleichen
                    Dim ds As DataSet = dbGHOST.getDS("select fn,firma,flag from firmencompass where flag<2 order by firma,flag;")
                    If Not ds Is Nothing Then
                        For Each row As DataRow In ds.Tables(0).Rows
                            FBNum = New FBEntry
                            FBNum.FBNum = CStr(row.ItemArray(0))
                            FBNum.FirmenNr = CStr(row.ItemArray(1))
                            FBNum.flag = CInt(row.ItemArray(2))
                            If sys_debug_html Then doLogDbg("FN check 2: " & FBNum.FBNum, "", "Debug", False)
                            ' Flag 0 rows are removed from monitoring, and their table row is
                            ' deleted only when the remove call succeeds. Flag 1 rows are added,
                            ' and a successful add sets the flag to 2 and rewrites fn in its
                            ' numeric form.
                            If FBNum.flag = 0 Then
                                'nicht mehr vorhandene FBs in Compass löschen

                                If fc.subFBNum(FBNum.FBNum) Then dbGHOST.execSQL("delete from firmencompass where (fn='" & getNumeric(FBNum.FBNum) & "');", "", False)

                            Else
                                'übrige FBs in Compass hinzufügen
                                If fc.addFBNum(FBNum.FBNum) = True Then dbGHOST.execSQL("update firmencompass set flag=2,fn='" & getNumeric(FBNum.FBNum) & "' where (fn='" & getNumeric(FBNum.FBNum) & "');", "", False)
                            End If
                        Next
                    End If

                    fc.logout()
                Else
                    setTaskStatus(TaskID, "FEHLER!", "Firmencompass Loginfehler!", "stop", "")
                    doLogErr("Loginfehler!", "Firmencompass", False, "Debug")
                    Return False
                End If

                ' Rows still at 1 are those whose add call failed. A number still in the NTCS list
                ' is inserted again as new on the next run. Rows still at 0 stay, so their removal
                ' is retried.
                dbGHOST.execSQL("delete from firmencompass where flag=1;", "", False)
                ' After this reset every row is at 0 again. Only rows raised above zero later in
                ' the run are handled as changed numbers in the NTCS phase.
                dbGHOST.execSQL("update firmencompass set flag=0;", "", False)

                Dim anyChanges As Object = False

                setTaskStatus(TaskID, "läuft", "Firmencompass-Änderungsabfrage...", "run", "")
                If fc.login("GetStatus", "compassXMLmonitoring") Then
                    ' FNDates is created empty right before checkChanges. The loop below reads it
                    ' by the row's fn, taking each entry as a comma-separated list of yyyyMMdd
                    ' days.
                    fc.FNDates = New Generic.Dictionary(Of String, String)
                    'Änderungen Abfragen
                    If fc.checkChanges Then
                        ' gibt Änderungen
                        doLogDbg("Änderungen gefunden.", "", "Debug", False)
                        ' anyChanges is only used for the consistency check after the NTCS loop.
                        anyChanges = True
                    End If

                    fc.logout()

                Else
                    setTaskStatus(TaskID, "FEHLER!", "Firmencompass Loginfehler!", "stop", "")
                    doLogErr("Loginfehler!", "Firmencompass", False, "Debug")
                    Return False
                End If

                setTaskStatus(TaskID, "läuft", "Prüfe auf Änderungen...", "run", "")
                ' A second NTCS session is needed because the first was closed before the
                ' Firmencompass calls.
                rc_login = ntcs_login()
                Dim zustaendigkeit As Boolean

                If rc_login Then
                    Dim person As TBMDPersonObj = Nothing
                    Dim fburl As Object = ""
                    Dim verarb_ok As Boolean = False
                    Dim aktdatum As String = Format(Now, "yyyyMMdd")
                    ' Flag 1 rows get a fresh extract when sys_firmenbuch_holen is set. Other rows
                    ' above zero get only the change documents.
                    Dim ds As DataSet = dbGHOST.getDS("select fn,firma,flag,persid from firmencompass where flag>0 order by firma;")
                    If Not ds Is Nothing Then
                        For Each row As DataRow In ds.Tables(0).Rows
                            Dim fbNr As String = row.ItemArray(0).ToString()
                            ' verarb_ok records that at least one flagged row was found, which the
                            ' check after the loop compares with anyChanges.
                            If Not verarb_ok Then verarb_ok = True
                            doLogDbg("Änderungen gefunden bei FN: " & fbNr, "", "Debug", False)
                            person = Nothing
                            ' A stored persid is used directly with the firma column as FirmenNr.
                            ' Only rows with an empty persid fall back to the NTCS person lookup,
                            ' which takes the first person in the list.
                            If row.ItemArray(3).ToString() <> "" Then
                                person = New TBMDPersonObj()
                                person.FirmenNr = getLong(CStr(row.ItemArray(1)), 0)
                                person.PersonenID = row.ItemArray(3).ToString()
                            Else
                                Try
                                    ntcs_fbNr.FirmenbuchNr = getInt(getNumeric(fbNr), 0)
                                    ntcs_fbData = NTCS.GhostGetFirmenbuchPerson(ntcs_fbNr)
                                    If ntcs_fbData.Status.Code = 0 Then
                                        'Funktion OK
                                        ntcs_PersZu = ntcs_fbData.PersonenList
                                        person = ntcs_PersZu(0)
                                    Else
                                        'ERR
                                        doLogErr(ntcs_fbData.Status.Description, "BMDNTCSSOAP", False, "Debug")
                                    End If
                                Catch ex As Exception
                                    doLogErr("Exception:" & ex.Message, "BMDNTCSSOAP", False, "Debug")
                                End Try
                            End If

                            If Not person Is Nothing Then

                                Try
                                    ' These module-level values are set right before the
                                    ' responsibility lookup, which takes no person argument. An
                                    ' exception there is logged and treated as not responsible.
                                    PER_FIRMENNR = person.FirmenNr
                                    PER_PERSONENID = person.PersonenID
                                    zustaendigkeit = ntcs_getZustaendigkeit(zu_firmenbuch_zu_mitarb_bereich, False)
                                Catch ex As Exception
                                    doLogErr("Exception:" & ex.Message, "", False, "Debug")
                                    doLogDbg("Firmenbuch-FirmenNr " & person.FirmenNr.ToString, "DEBUG", "Debug", False)
                                    zustaendigkeit = False
                                End Try


                                ' With no responsible employee and no fallback address, only an
                                ' error status is set. The loop goes on with the next row and the
                                ' run can still end as finished.
                                If Not zustaendigkeit And zu_firmencompass_rueckfall_email = "" Then
                                    setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop", "")
                                Else
                                    Dim anyFNoutput As String = ""
                                    Dim firmenbuchEmailText As String
                                    Dim myCounter As Integer = 0
                                    ' One slot is reserved per change date, plus one for the
                                    ' extract when it will be fetched. Example: dates "d1,d2" with
                                    ' flag 1 and fetching enabled give a count of 3, the change
                                    ' PDFs in slots 0 and 1, and the extract in slot 2.
                                    Dim myDates As String() = Split(fc.FNDates(fbNr), ",")
                                    Dim myFNDatesCount As Integer = myDates.Length
                                    If sys_firmenbuch_holen = True And row.ItemArray(2) = 1 Then myFNDatesCount += 1

                                    ' The array is sized to the count, so its upper bound is count
                                    ' minus one, and myCounter ends up pointing at the reserved
                                    ' extract slot.
                                    Dim myLastAllFN(myFNDatesCount - 1) As String
                                    Dim myanyFN_fb As String = ""


                                    ' The single-file text is used only when there is one date and
                                    ' no reserved extract slot. One date with a reserved slot
                                    ' gives a count of 2 and takes the loop branch, whose text
                                    ' reads "2 Dokumente", "1-1." and "2.".
                                    If myFNDatesCount = 1 Then
                                        aktdatum = myDates(0)
                                        anyFNoutput = dok_basispfad & "\firmencompass\Firmencompass_" & fbNr & "_" & aktdatum & ".pdf"
                                        myLastAllFN(myCounter) = anyFNoutput
                                        myCounter += 1
                                        firmenbuchEmailText = "2 Dokumente auf den Folgeseiten:<br>" & _
                                                                    "1. Änderungen des Firmencompass vom " & Format(cDate2(makerealdate(aktdatum)), "dd.MM.yyyy") & "<br>" & _
                                                                    "2. aktueller Firmenbuchauszug"
                                    Else
                                        ' After this loop aktdatum holds the last listed date,
                                        ' which also names the merged output file below.
                                        For Each dat As String In myDates
                                            aktdatum = dat
                                            myLastAllFN(myCounter) = dok_basispfad & "\firmencompass\Firmencompass_" & fbNr & "_" & aktdatum & ".pdf"
                                            myCounter += 1
                                            myanyFN_fb = myanyFN_fb & "<br>" & myCounter & ". Änderungen des Firmencompass vom " & Format(cDate2(makerealdate(aktdatum)), "dd.MM.yyyy")
                                        Next
                                        firmenbuchEmailText = (myCounter + 1) & " Dokumente auf den Folgeseiten:<br>" & _
                                                                    "1-" & myCounter & ". Änderungen des Firmencompass<br>" & _
                                                                    "" & (myCounter + 1) & ". aktueller Firmenbuchauszug"
                                    End If

                                    fburl = ""

                                    ' This merged file name is used only when an extract is
                                    ' fetched.
                                    Dim output As String = dok_basispfad & "\firmencompass\Firmencompass_und_Auszug_" & fbNr & "_" & aktdatum & ".pdf"

                                    If sys_firmenbuch_holen = True And row.ItemArray(2) = 1 Then
                                        fc.fb_username = sys_firmenbuch_benutzer
                                        fc.fb_password = sys_firmenbuch_passwort
                                        fburl = dok_basispfad & "\firmenbuch\Auszug_" & fbNr & "_" & Format(Now, "yyyyMMdd") & ".pdf"
                                        fc.FBFullfilename = fburl
                                        ' If merging fails, fburl still points at the extract
                                        ' alone, so the task or mail then carries only the
                                        ' extract.
                                        If fc.Auszug_holen(fbNr) Then
                                            myLastAllFN(myCounter) = fburl
                                            If mergePDF(myLastAllFN, output, firmenbuchEmailText) Then
                                                fburl = output
                                            End If
                                            ' A responsible employee gets an NTCS task with the
                                            ' file. Otherwise the fallback address, resolved for
                                            ' the person's FirmenNr, receives the file by mail.
                                            If zustaendigkeit Then
                                                ntcs_createAufgabe("VALNENEXGhost hat einen neuen Firmenbuchauszug (" & fbNr & ") geholt.", zu_firmenbuch_aufgabe_kategorienr, 2, _
                                                                    sys_aufgabe_erinnerungtage, "GR", 1, 500, fburl, zu_firmenbuch_aufgabe_dokkat, "", "", False)
                                            Else
                                                sendMail(getFirmaEMailStr(zu_firmencompass_rueckfall_email, person.FirmenNr), "Firmencompass: neuer Firmenbuchauszug (" & fbNr & ")", "VALNENEXGhost hat einen neuen Firmenbuchauszug (" & fbNr & ") geholt.", fburl, False, "", False)
                                            End If
                                        Else
                                            'FB-Auszug konnte nicht geholt werden
                                            ReDim Preserve myLastAllFN(myFNDatesCount - 2)
                                            ' The array was shrunk by one above to drop the unused
                                            ' extract slot. This test still uses the count that
                                            ' included that slot. With one date the single-file
                                            ' path from above is sent, and with more dates the
                                            ' change PDFs are merged into a "(mehrfach)" file.
                                            If myFNDatesCount > 1 Then
                                                anyFNoutput = dok_basispfad & "\firmencompass\Firmencompass_(mehrfach)_" & fbNr & "_" & Format(Now, "yyyyMMdd") & ".pdf"
                                                mergePDF(myLastAllFN, anyFNoutput, "" & myCounter & " Dokumente auf den Folgeseiten:" & myanyFN_fb)
                                            End If
                                            If zustaendigkeit Then
                                                ntcs_createAufgabe("VALNENEXGhost hat Änderungen bei der FBNummer " & fbNr & " festgestellt, Firmenbuchauszug wurde nicht geholt.", zu_firmenbuch_aufgabe_kategorienr, 2, sys_aufgabe_erinnerungtage, "GR", 1, 500, anyFNoutput, zu_firmenbuch_aufgabe_dokkat, "", "", False)
                                            Else
                                                sendMail(getFirmaEMailStr(zu_firmencompass_rueckfall_email, person.FirmenNr), "Firmencompass: Änderungen bei der FBNummer " & fbNr, "VALNENEXGhost hat Änderungen bei der FBNummer " & fbNr & " festgestellt, Firmenbuchauszug wurde nicht geholt.", anyFNoutput, False, "", False)
                                            End If
                                        End If
                                    Else
                                        ' Without an extract, one date sends its single change PDF
                                        ' and several dates are merged into one "(mehrfach)" file
                                        ' first.
                                        If myFNDatesCount > 1 Then
                                            anyFNoutput = dok_basispfad & "\firmencompass\Firmencompass_(mehrfach)_" & fbNr & "_" & Format(Now, "yyyyMMdd") & ".pdf"
                                            mergePDF(myLastAllFN, anyFNoutput, "" & myCounter & " Dokumente auf den Folgeseiten:" & myanyFN_fb)
                                        End If
                                        If zustaendigkeit Then
                                            ntcs_createAufgabe("VALNENEXGhost hat Änderungen bei der FBNummer " & fbNr & " festgestellt, Firmenbuchauszug wurde nicht geholt.", zu_firmenbuch_aufgabe_kategorienr, 2, sys_aufgabe_erinnerungtage, "GR", 1, 500, anyFNoutput, zu_firmenbuch_aufgabe_dokkat, "", "", False)
                                        Else
                                            sendMail(getFirmaEMailStr(zu_firmencompass_rueckfall_email, person.FirmenNr), "Firmencompass: Änderungen bei der FBNummer " & fbNr, "VALNENEXGhost hat Änderungen bei der FBNummer " & fbNr & " festgestellt, Firmenbuchauszug wurde nicht geholt.", anyFNoutput, False, "", False)
                                        End If
                                    End If

                                End If

                            Else
                                ' A row without person data produces no task or mail, and its flag
                                ' is reset at the start of the next sync.
                                doLogErr("ACHTUNG! Keine Personendaten gefunden zur FN {" & fbNr & "}. Verarbeitung abgebrochen!", "Firmencompass", False, "Debug")
                            End If
                        Next

                    End If
                    ' The NTCS session is closed before the consistency check, which only writes a
                    ' log entry.
                    ntcs_logout()

                    ' Changes reported by Firmencompass with no flagged row in the table are
                    ' logged as an error, but the run still ends as finished.
                    If anyChanges = True And Not verarb_ok Then
                        doLogErr("ACHTUNG! Verarbeitung fehlerhaft! Änderungen gefunden aber in Datenbank nicht markiert!", "Firmencompass", False, "Debug")
                    End If

                Else
                    ' A failed second NTCS login returns before the day is saved, so the whole run
                    ' repeats on the next start.
                    setTaskStatus(TaskID, "FEHLER!", "NTCS Loginfehler!", "stop", "")
                    doLogErr("NTCS Loginfehler!", "Firmencompass", False, "Debug")
                    Return False
                End If
            Else
                ' A failed first NTCS login ends the task before any table or Firmencompass
                ' change.
                setTaskStatus(TaskID, "FEHLER!", "NTCS Loginfehler!", "stop", "")
                doLogErr("NTCS Loginfehler!", "Firmencompass", False, "Debug")
                Return False
            End If

            ' This point is reached only after the run has gone through, so that day is saved as
            ' done.
            rc = True
            ' The saved value is the start day captured in FC_queryDate, so the date check at the
            ' top skips further runs that day.
            dbGHOST.saveSetting("hide_sys_ds_firmencompass", fc.FC_queryDate)
            fc = Nothing
            setTaskStatus(TaskID, "beendet", "Abfrage beendet.", "success", "")

        End If

        ' rc is True here for a completed run. The early "already done" path returns False.
        Return rc
    End Function

End Module
