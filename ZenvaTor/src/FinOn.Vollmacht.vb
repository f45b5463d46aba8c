' Runs a FinanzOnline power-of-attorney registration, change or withdrawal for one client through
' a scripted web session on the shared inet client, and reports each step as task status and
' progress. finon_Vollmacht logs in, posts the tax number to the representation page, reads the
' form on the result page, rewrites its fields from the request and posts it back, at most twice.
' Each step reads the last response held in inet. Every form post blanks inputs(1), the form
' action, before encoding. Most failures log out of FinOn and, where the ntcs_ helpers find an
' employee, leave a follow-up task there.
Imports System.Net
Imports ZenvaTor.GHFX
Imports Newtonsoft.Json

Imports System.Xml.XPath
Imports System.Web.HttpUtility

Partial Public Class FinOn

    ''' <summary>
    ''' Returns False on every abort, because the result starts as False. Returns True on success,
    ''' in dummy mode, and when a busy-server reply reschedules the task. The three quota fields of
    ''' the request are overwritten right at the start.
    ''' </summary>
    Public Function finon_Vollmacht(ByVal ghostvmreq As VollmachtRequest4)

        finon_Vollmacht = False

        taskCount()

        ghostvmreq.Quote_zuruecknehmen = False
        ghostvmreq.Quote_Ab = 0
        ghostvmreq.Quote_Bis = 0

        ' klStNr is assigned here, not declared, and holds the raw tax number. Its first two
        ' characters are the tax-office part and the rest is the serial part.
        klStNr = ghostvmreq.FASteuerNummer

        Dim StrNrPure = Left(klStNr, 2)
        ' Format reads % as a percent sign that multiplies the number by 100. Any % in the
        ' configured pattern is therefore swapped for * before formatting and swapped back right
        ' after.
        Dim StrNrF = Replace(sys_steuernummer_format, "%", "*")

        ' Val drops leading zeros of the serial part unless the pattern pads them. The literal FA
        ' in the formatted text is replaced by the tax-office digits; for klStNr 12345678,
        ' Val("345678") is formatted and FA becomes 12.
        Dim StrNr As Object = Replace(Format(Val(Mid(klStNr, 3)), StrNrF), "FA", CStr(StrNrPure))

        StrNr = Replace(StrNr, "*", "%")

        ' finon_firma names the debug log files and is passed, together with the office address,
        ' to getFirmaEMailStr for the warning mail.
        finon_firma = CStr(ghostvmreq.Firma)

        setTaskStatus(TaskID, "läuft", "Prüfe FinOn Login...", "run", "")
        ' A failed login returns False without finon_logout. Every abort after this point logs
        ' out.
        If Not finon_login() Then
            setTaskStatus(TaskID, "FEHLER!", "FinOn Vollmacht Fehler.", "stop", "")
            Exit Function

        End If

        ' Progress rises through 15, 20, 30, 60 and 90, and is set to 100 on success and on most
        ' later failures.
        updateTaskProgressVal(TaskID, 15)

        Dim pagesite
        ' The entry page URL carries the session request key from login in place of the @reqkey@
        ' placeholder.
        pagesite = finon_base_url & finon_page_vertretungeinzel.Replace("@reqkey@", finon_reqkey)

        setTaskStatus(TaskID, "läuft", "Initialisierung Abfrage...", "run", "")
        If Not inet.getURL(CStr(pagesite)) Then
            ' A 401 gets extra reporting through output401Error, but the generic error handling
            ' below still runs and aborts.
            If inet.httpStatusCode = Net.HttpStatusCode.Unauthorized Then
                output401Error(pagesite)

            End If
            doLogErr("Vollmachtsstatus Fehler bei Initialisierung!")


            updateTaskError(TaskID, TaskErrors.ErrorFinOn)
            setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")

            finon_logout()
            Exit Function

        End If

        updateTaskProgressVal(TaskID, 20)

        Dim inputs = inet.getFormFields(inet.httpResponse)

        ' Nothing means no form could be parsed from the page. The page is saved under log for
        ' diagnosis before the abort.
        If inputs Is Nothing Then
            saveDoc(inet.httpResponse, getAppPath() & "\log\finon_vollmacht_" & hideLast(klStNr) & "_" & dt2ts(Now) & ".htm")
            doLogErr("Formulardaten nicht gefunden!")


            updateTaskError(TaskID, TaskErrors.ErrorFinOn)
            setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")

            finon_logout()
            Exit Function

        End If



        ' fastnr carries the raw, unformatted tax number. The formatted StrNr only appears in mail
        ' and log texts.
        inet.setArrField(inputs, "fastnr", klStNr)
        ' inputs(1) holds the form action. Mid drops its first character, and remdblslash
        ' collapses the doubled slash left by joining it to the base URL.
        pagesite = remdblslash(finon_base_url & Mid(inputs(1), 2))

        ' The action is blanked before the fields are URL-encoded. The encoded string is then sent
        ' as the fifth argument of getURL.
        inputs(1) = ""
        Dim FormData = inet.makeURLString(inputs)

        setTaskStatus(TaskID, "läuft", "Starte FinOn Vollmachtsanfrage...", "run", "")
        If Not inet.getURL(CStr(pagesite), , , , CStr(FormData)) Then
            doLogErr("Vollmacht Fehler")

            updateTaskError(TaskID, TaskErrors.ErrorFinOn)

            setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")

            finon_logout()
            Exit Function

        End If



        updateTaskProgressVal(TaskID, 30)

        ' getFinOnErrorsDIV inspects the current response for an error box. Only the
        ' already-represented case aborts here, and only while sys_vquoteanm_override is off.
        ' Every other reported error continues to the result check.
        Dim finOnErr = getFinOnErrorsDIV()

        If finOnErr <> FinOnError.none Then
            If finOnErr = FinOnError.Bevollmaechtigter Then
                If sys_vquoteanm_override = False Then

                    updateTaskError(TaskID, TaskErrors.ErrorFinOn)

                    Dim vmsp_kanzlei_email = zu_vmspiegel_kanzlei_email

                    ' The office is warned by mail only when an address is configured and sending
                    ' is enabled. % is stripped from the formatted tax number for the text.
                    If vmsp_kanzlei_email <> "" And sys_eMail_senden Then
                        StrNr = Replace(StrNr, "%", "")
                        Dim vmsp_kanzlei_mailtext = "ACHTUNG:" & vbNewLine _
                            & "Für den Klient mit Steuernummer " & StrNr & " wurde VALNENEXGhost mit dem Anmelden einer Vollmacht in FinanzOnline beauftragt." & vbNewLine _
                            & "Zu dieser Steuernummer ist lt. FinanzOnline bereits ein bevollmächtigter Steuerberater hinterlegt." & vbNewLine _
                            & "Bitte kontrollieren Sie die Steuernummer sowie den Status in FinanzOnline und führen Sie die Änderung manuell durch."

                        sendMail(getFirmaEMailStr(vmsp_kanzlei_email, finon_firma), "Vollmachtsanmeldung fehlgeschlagen", vmsp_kanzlei_mailtext)

                    End If

                    setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")

                    finon_logout()
                    Exit Function

                End If

            End If

        End If

        setTaskStatus(TaskID, "läuft", "FinOn Vollmacht geladen.", "run", "")
        ' VMHTM keeps this result page. The marker search, the second form and the address
        ' dropdown all read from it, even after later posts replace inet.httpResponse.
        Dim VMHTM As String = inet.httpResponse
        If sys_debug_html Then saveDoc(inet.httpResponse, getAppPath() & "\log\finon_vollmacht_" & finon_firma & "_" & dt2ts(Now) & ".htm")

        ' The case-insensitive Finanzamt: marker is the only check that the query produced a
        ' result table.
        Dim pos = InStr(1, VMHTM, "Finanzamt:", CompareMethod.Text)
        If pos = 0 Then
            updateTaskError(TaskID, TaskErrors.ErrorFinOn)

            setTaskStatus(TaskID, "FEHLER!", "ABBRUCH! Kein Abfrageergebnis!", "stop", "")
            finon_logout()
            Exit Function

        End If

        Dim vmdat = cleanString(inet.getTableData(VMHTM, pos, "TD"))
        Dim s_201716 As DateTime
        Dim s_jahr_201716, s_de_jahr_201716 As Object


        ' The result page carries its own form, which is edited and posted below. From here on,
        ' inputs refers to that form.
        inputs = inet.getFormFields(VMHTM)

        If inputs Is Nothing Then

            saveDoc(inet.httpResponse, getAppPath() & "\log\finon_vollmacht_" & hideLast(klStNr) & "_" & dt2ts(Now) & ".htm")
            doLogErr("Formulardaten nicht gefunden!")

            updateTaskError(TaskID, TaskErrors.ErrorFinOn)
            setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")

            finon_logout()
            Exit Function

        End If

        ' Sets the cutoff for quota start years: two years back up to and including 31 March, one
        ' year back afterwards. Example: in year Y on 10 March the cutoff is Y-2, and on 1 April
        ' it is Y-1. Today has no time part, so 31 March itself still gives Y-2.
        Dim heute = Today
        s_jahr_201716 = Year(heute)
        s_201716 = New DateTime(s_jahr_201716, 3, 31)
        s_de_jahr_201716 = s_jahr_201716 - 2
        If heute > s_201716 Then s_de_jahr_201716 = s_jahr_201716 - 1

        Dim quote_fehler = ""
        Dim aufgtxt


        ' Withdrawal path. vollmachtBeenden is always set, and the four authorization fields are
        ' touched only when the quota is also withdrawn.
        If ghostvmreq.Ruecklegung_Vollmachten Then
            aufgtxt = "Rücklegung"

            inet.setArrField(inputs, "vollmachtBeenden", "true")
            ' Withdrawing a quota requires the request to clear all four authorizations, otherwise
            ' the run is refused with quote_fehler. If the form still shows any of them as not N,
            ' an intermediate post first sets all four to N.
            If ghostvmreq.Quote_zuruecknehmen Then

                If ghostvmreq.P90aBAO = "N" And ghostvmreq.Steuern = "N" And ghostvmreq.Zustellvollmacht = "N" And ghostvmreq.Geldvollmacht = "N" Then
                    If inet.getArrField(inputs, "vollmacht90A") <> "N" Or inet.getArrField(inputs, "steuer") <> "N" Or inet.getArrField(inputs, "zustellung") <> "N" Or inet.getArrField(inputs, "geld") <> "N" Then
                        inet.setArrField(inputs, "vollmacht90A", "N")
                        inet.setArrField(inputs, "steuer", "N")
                        inet.setArrField(inputs, "zustellung", "N")
                        inet.setArrField(inputs, "geld", "N")

                        ' The action is copied before blanking so it can be put back after the
                        ' intermediate post, since the final post rebuilds its URL from inputs(1).
                        ' The response of the intermediate post is not read.
                        Dim inputs_vmhtm As String = inputs(1)

                        pagesite = remdblslash(finon_base_url & Mid(inputs(1), 2))

                        inputs(1) = ""
                        FormData = inet.makeURLString(inputs)


                        ' A failed intermediate post saves the error page and returns False, so
                        ' the final post is never attempted.
                        If Not inet.getURL(CStr(pagesite), , , , CStr(FormData)) Then
                            saveDoc(inet.httpResponse, getAppPath() & "\log\finon_vollmacht_fehler_" & finon_firma & "_" & dt2ts(Now) & ".htm")

                            doLogErr("Vollmacht Fehler")

                            updateTaskError(TaskID, TaskErrors.ErrorFinOn)
                            setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")

                            finon_logout()
                            updateTaskProgressVal(TaskID, 100)

                            updateTaskError(TaskID, TaskErrors.ErrorFinOn)

                            setTaskStatus(TaskID, "FEHLER!", "Fehler bei der Vollmachtsänderung!", "stop", "")
                            Exit Function

                        End If

                        inputs(1) = inputs_vmhtm 'original!!

                    End If
                Else
                    ' Aborts with False. quote_fehler is only logged here, because the function
                    ' returns before any task is created from it.
                    quote_fehler = "Vor Beendigung der Quote müssen sämtliche übrigen Vollmachten (Steuer, §90a, Zustellung und Geld) in FinanzOnline zurück gelegt werden – Der Vorgang wurde daher von VALNENEXGhost abgebrochen und muss erneut gestartet werden"

                    doLogErr(quote_fehler, "Vollmacht")
                    updateTaskProgressVal(TaskID, 100)
                    updateTaskError(TaskID, TaskErrors.ErrorFinOn)
                    finon_logout()

                    setTaskStatus(TaskID, "FEHLER!", "Fehler bei der Vollmachtsänderung!", "stop", "")
                    Exit Function

                End If
            Else
                ' When the page has no quoteBis field, getArrField yields Nothing. Only a debug
                ' note about missing permission is written, and the field stays unset.
                If ghostvmreq.Quote_Bis > 0 Then
                    If Not IsNothing(inet.getArrField(inputs, "quoteBis")) Then
                        inet.setArrField(inputs, "quoteBis", ghostvmreq.Quote_Bis)

                    Else
                        doLogDbg("Quote ´bis´ kann nicht gesetzt werden! Keine entsprechende Berechtigung vorhanden!", "Vollmacht")

                    End If
                End If
            End If
        Else
            ' Registration or change path. The request's booleans become J or N in the four
            ' authorization fields.
            aufgtxt = "Anmeldung/Änderung"

            inet.setArrField(inputs, "vollmacht90A", IIf(ghostvmreq.P90aBAO, "J", "N"))
            inet.setArrField(inputs, "steuer", IIf(ghostvmreq.Steuern, "J", "N"))
            inet.setArrField(inputs, "zustellung", IIf(ghostvmreq.Zustellvollmacht, "J", "N"))
            inet.setArrField(inputs, "geld", IIf(ghostvmreq.Geldvollmacht, "J", "N"))
            If ghostvmreq.Vollmacht_alleiniger_Vertreter Then inet.setArrField(inputs, "alleinvertreter", "true", "_vollmachtBeenden")

            ' Values below 0 leave the Wiereg fields untouched. 0 posts N and a positive ID posts
            ' J, and in both cases the ID itself is posted as the location.
            If ghostvmreq.ZustellAdrIDFinOnWiereg > -1 Then

                Dim zustwiereg As String = "N"

                If ghostvmreq.ZustellAdrIDFinOnWiereg > 0 Then zustwiereg = "J"
                inet.setArrField(inputs, "zustellungWiereg", zustwiereg)
                inet.setArrField(inputs, "zustellungLokationsIDWiereg", ghostvmreq.ZustellAdrIDFinOnWiereg)

            End If

            ' Delivery-address options come from the saved result page, not from the current
            ' response.
            Dim fo_zustAdr As OptionList = inet.getSelectOptions(VMHTM, "zustellungLokationsID")

            ' ZustellAdrID holds the firm number above its last two digits and a FinOn option
            ' index in them. Example: 4203 gives firm 42 and, when that firm matches the request,
            ' option 3.
            Dim kl_firma_nr As Long = CLng(Math.Floor(ghostvmreq.ZustellAdrID / 100))
            Dim zustellung As Long

            If ghostvmreq.Zustellvollmacht Then
                doLogDbg("Zustelladresse NTCS (FinOn): " & ghostvmreq.ZustellAdrIDFinOn & ", (GID): " & ghostvmreq.ZustellAdrID, "Vollmacht")

                ' Resolution order: a FinOn address ID wins first. Next comes the option indexed
                ' by the last two digits when the firm matches, then the raw ZustellAdrID, then
                ' the first dropdown option. With no options at all, the run aborts as ErrorOther.
                If ghostvmreq.ZustellAdrIDFinOn > 0 Then    'Finon-Adressen-id

                    zustellung = ghostvmreq.ZustellAdrIDFinOn

                Else

                    If ghostvmreq.Firma = kl_firma_nr Then

                        Dim foAdrID As Integer = getInt(ghostvmreq.ZustellAdrID.ToString.Substring(ghostvmreq.ZustellAdrID.ToString.Length - 2), 0)

                        zustellung = CLng(fo_zustAdr.Options(foAdrID).Value)  'Adressenreihung in FinanzOnline (Firmenadressen beginnen bei Index 1, da Index 0 Privatadresse)

                        doLogDbg("Zustelladresse VM (FinOnID): " & zustellung & ", (FinOn-Index): " & foAdrID, "Vollmacht")

                    Else
                        If ghostvmreq.ZustellAdrID > 0 Then
                            zustellung = ghostvmreq.ZustellAdrID

                        Else
                            If fo_zustAdr.count > 0 Then  '** Wenn keine Zustelladresse hinterlegt möglicher Weise Adresse auswählen

                                If ghostvmreq.ZustellAdrID <= 0 And ghostvmreq.ZustellAdrIDFinOn <= 0 Then  'fix aud Kanzleidaten...
                                    zustellung = CLng(fo_zustAdr.Options(0).Value)

                                Else
                                    finon_logout()
                                    doLogErr("Zustelladresse konnte nicht eruiert werden! {FAStNr: " & StrNr & ", " & ghostvmreq.ZustellAdrIDFinOn & ", " & ghostvmreq.ZustellAdrID & "}")
                                    setTaskStatus(TaskID, "FEHLER!", "Fehler bei ZustelladressenID.", "stop", "")

                                    updateTaskError(TaskID, TaskErrors.ErrorOther)
                                    Exit Function

                                End If

                            Else
                                finon_logout()
                                doLogErr("Keine Zustelladresse vorhanden! {FAStNr: " & StrNr & "}")
                                setTaskStatus(TaskID, "FEHLER!", "Fehler bei ZustelladressenID.", "stop", "")

                                updateTaskError(TaskID, TaskErrors.ErrorOther)
                                Exit Function

                            End If

                        End If

                    End If

                End If
                inet.setArrField(inputs, "zustellungLokationsID", zustellung)
                doLogDbg("Zustelladresse FinOn: " & zustellung, "Vollmacht")

            Else    'Zustelladresse bei Ruecklegung getting all

                ' Without a delivery authorization, the address currently selected on the page is
                ' posted back unchanged.
                inet.setArrField(inputs, "zustellungLokationsID", fo_zustAdr.selectedValue)

            End If


            ' Quota withdrawal during registration follows the same intermediate-post rule as the
            ' withdrawal path. It then sets quoteZurueck and empties both quota years, so no
            ' period is sent with it.
            If ghostvmreq.Quote_zuruecknehmen Then
                If ghostvmreq.P90aBAO = False And ghostvmreq.Steuern = False And ghostvmreq.Zustellvollmacht = False And ghostvmreq.Geldvollmacht = False Then
                    If inet.getArrField(inputs, "vollmacht90A") <> "N" Or inet.getArrField(inputs, "steuer") <> "N" Or inet.getArrField(inputs, "zustellung") <> "N" Or inet.getArrField(inputs, "geld") <> "N" Then
                        inet.setArrField(inputs, "vollmacht90A", "N")
                        inet.setArrField(inputs, "steuer", "N")
                        inet.setArrField(inputs, "zustellung", "N")
                        inet.setArrField(inputs, "geld", "N")

                        Dim inputs_vmhtm As String = inputs(1)

                        pagesite = remdblslash(finon_base_url & Mid(inputs(1), 2))

                        inputs(1) = ""
                        FormData = inet.makeURLString(inputs)


                        If Not inet.getURL(CStr(pagesite), , , , CStr(FormData)) Then
                            saveDoc(inet.httpResponse, getAppPath() & "\log\finon_vollmacht_fehler_" & finon_firma & "_" & dt2ts(Now) & ".htm")

                            doLogErr("Vollmacht Fehler")

                            updateTaskError(TaskID, TaskErrors.ErrorFinOn)
                            setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")

                            finon_logout()
                            updateTaskProgressVal(TaskID, 100)

                            updateTaskError(TaskID, TaskErrors.ErrorFinOn)

                            setTaskStatus(TaskID, "FEHLER!", "Fehler bei der Vollmachtsänderung!", "stop", "")
                            Exit Function

                        End If

                        inputs(1) = inputs_vmhtm 'original!!

                    End If

                    inet.setArrField(inputs, "quoteZurueck", "True", "quoteAb")
                    inet.setArrField(inputs, "quoteAb", "")
                    inet.setArrField(inputs, "quoteBis", "")

                Else
                    quote_fehler = "Vor Beendigung der Quote müssen sämtliche übrigen Vollmachten (Steuer, §90a, Zustellung und Geld) in FinanzOnline zurück gelegt werden – Der Vorgang wurde daher von VALNENEXGhost abgebrochen und muss erneut gestartet werden"

                    doLogErr(quote_fehler, "Vollmacht")

                    updateTaskProgressVal(TaskID, 100)
                    updateTaskError(TaskID, TaskErrors.ErrorFinOn)

                    finon_logout()
                    setTaskStatus(TaskID, "FEHLER!", "Fehler bei der Vollmachtsänderung!", "stop", "")
                    Exit Function

                End If

            Else
                ' A start year older than the cutoff is not sent as requested; Quote_Ab becomes
                ' the previous year. quote_fehler is filled only if an employee is found, and a
                ' missing employee only changes the status while processing goes on. Example: with
                ' cutoff Y-2, a Quote_Ab of Y-3 becomes Y-1.
                If ghostvmreq.Quote_Ab > 0 Then
                    If Not IsNothing(inet.getArrField(inputs, "quoteAb")) Then
                        If ghostvmreq.Quote_Ab < s_de_jahr_201716 Then      'bei Anmeldungen die laenger als 1 Jahr zurück liegen passt die Agentur Quoteab Eingabe nicht mehr (Finanzonline kommt nicht an Duzende von Aufträgen in NTCS ran )
                            If ntcs_login() Then
                                If getMitarbeiter(klStNr, CInt(zu_databox_zu_mitarb_bereich_p90), False) = False Then
                                    setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop", "")

                                Else    '** Mitarbeiter wurde gefunden!
                                    quote_fehler = "VALNENEXGhost konnte die gewünschte Anmeldung (" & klStNr & ") der Quote ab dem Jahr " & ghostvmreq.Quote_Ab & " in FinanzOnline nicht durchführen! Kontrolle erforderlich!" & vbNewLine

                                End If
                                ntcs_logout()

                            End If

                            ghostvmreq.Quote_Ab = s_jahr_201716 - 1

                        End If

                        doLogDbg("Quote ab gesetzt auf: " & ghostvmreq.Quote_Ab, "Vollmacht")
                        inet.setArrField(inputs, "quoteAb", ghostvmreq.Quote_Ab)

                    Else
                        doLogDbg("Quote ´ab´ kann nicht gesetzt werden! Keine entsprechende Berechtigung vorhanden!", "Vollmacht")

                    End If
                End If
                If ghostvmreq.Quote_Bis > 0 Then
                    If Not IsNothing(inet.getArrField(inputs, "quoteBis")) Then
                        doLogDbg("Quote bis gesetzt auf: " & ghostvmreq.Quote_Bis, "Vollmacht")
                        inet.setArrField(inputs, "quoteBis", ghostvmreq.Quote_Bis)

                    Else
                        doLogDbg("Quote ´bis´ kann nicht gesetzt werden! Keine entsprechende Berechtigung vorhanden!", "Vollmacht")

                    End If
                End If
            End If
        End If

        updateTaskProgressVal(TaskID, 60)
        setTaskStatus(TaskID, "läuft", "Starte FinOn Vollmacht-" & aufgtxt & "...", "run", "")

        ' Dummy mode skips the final post and logs the encoded fields. It then continues to the
        ' success path, which still marks the authorization as registered.
        If sys_debug_dummymode Then
            doLogDbg("DummyMode is ON - > Vollmacht wird NICHT an FinanzOnline übertragen!", "Vollmacht")
            doLogDbg(inet.makeURLString(inputs), "Vollmacht-DEBUG")

        Else

            Dim vmQuoteAb_NichtAngenommen As Boolean = False
            ' The action is kept in vmAction because each pass through do_vollmacht blanks
            ' inputs(1) again before encoding.
            Dim vmAction As String = inputs(1)

' Re-entered at most once, after a rejected quota start year. vmQuoteAb_NichtAngenommen prevents a
' second retry.
do_vollmacht:

            pagesite = remdblslash(finon_base_url & Mid(vmAction, 2))

            inputs(1) = ""
            FormData = inet.makeURLString(inputs)

            ' On a failed post, FinOn is logged out and a follow-up task is created only if an
            ' employee is found. The function then returns False.
            If Not inet.getURL(CStr(pagesite), , , , CStr(FormData)) Then
                doLogErr("Vollmacht Fehler")

                updateTaskError(TaskID, TaskErrors.ErrorFinOn)

                setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")

                finon_logout()

                If ntcs_login() Then

                    If getMitarbeiter(klStNr, CInt(zu_databox_zu_mitarb_bereich_p90), False) = False Then
                        setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop", "")
                    Else    '** Mitarbeiter wurde gefunden!
                        ntcs_createAufgabe("VALNENEXGhost konnte die gewünschte Vollmacht-" & aufgtxt & " (" & klStNr & ") in FinanzOnline nicht durchführen! Kontrolle erforderlich!", zu_vollmachtsspiegel_aufgabe_kategorienr, 2, sys_aufgabe_erinnerungtage, "GR", , , , zu_vollmachtsspiegel_aufgabe_dokkat)
                    End If
                    ntcs_logout()

                End If
                Exit Function

            End If

            updateTaskProgressVal(TaskID, 90)
            VMHTM = inet.httpResponse

            ' The confirmation text prefix is the success check. Any page without it is saved and
            ' treated as a failed change, before the error box is even read.
            If Not VMHTM.Contains("Vollmachtsdaten wurden ge") Then
                saveDoc(inet.httpResponse, getAppPath() & "\log\finon_vollmacht_nicht geändert_" & finon_firma & "_" & dt2ts(Now) & ".htm")

                updateTaskProgressVal(TaskID, 100)
                updateTaskError(TaskID, TaskErrors.ErrorFinOn)

                doLogErr("Vollmachtsdaten wurde nicht geändert.")
                finon_logout()

                setTaskStatus(TaskID, "FEHLER!", "Fehler bei der Vollmachtsänderung!", "stop", "")
                Exit Function

            End If

            If sys_debug_html Then saveDoc(inet.httpResponse, getAppPath() & "\log\finon_vollmacht_geändert_" & finon_firma & "_" & dt2ts(Now) & ".htm")

            ' Reads the error box on the confirmation page. With no error, control goes to
            ' showdata_end and the shared success steps. A busy-server reply reschedules the task
            ' by finon_retry_bundesrechenzentrum and goes to showdta_end. Any other result falls
            ' through.
            Select Case getFinOnErrorsDIV(False)
                Case FinOnError.none
                    If vmQuoteAb_NichtAngenommen Then
                        doLogDbg("Nochmaliger Versuch der Anmeldung ohne ´Quote ab´ war erfolgreich!", "Vollmacht")

                    End If
                    GoTo showdata_end

                Case FinOnError.Bundesrechenzentrum
                    setTaskStatus(TaskID, "FEHLER!", "FinOn verwendet Daten...", "stop", "")
                    taskSetNewStartzeit(TaskID, finon_retry_bundesrechenzentrum)
                    doLogDbg("Task Restart...", "Vollmacht")
                    GoTo showdta_end

            End Select

            ' A rejected quota start year triggers one resend with quoteAb emptied. The flag is
            ' set first, so if the same message returns on the second pass, it reaches the generic
            ' error below. The task text still shows the Quote_Ab that was first sent.
            If InStr(FinOnErrorMessage, "den angegebenen Zeitraum ist die Anmerkung als Quotenvertreter nicht", CompareMethod.Text) > 0 _
                And Not vmQuoteAb_NichtAngenommen Then

                doLogDbg("Nochmaliger Versuch der Anmeldung ohne Quote ab...", "Vollmacht")
                vmQuoteAb_NichtAngenommen = True

                inet.setArrField(inputs, "quoteAb", "")

                If ntcs_login() Then

                    If getMitarbeiter(klStNr, CInt(zu_databox_zu_mitarb_bereich_p90), False) = False Then
                        setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop", "")
                    Else    '** Mitarbeiter wurde gefunden!
                        ntcs_createAufgabe("VALNENEXGhost konnte die gewünschte Vollmacht-" & aufgtxt & " (" & klStNr & ") in FinanzOnline nicht vollständig anlegen, weil die Eingabe ´Quote ab´ " & ghostvmreq.Quote_Ab & " nicht angenommen wurde.", zu_vollmachtsspiegel_aufgabe_kategorienr, 2, sys_aufgabe_erinnerungtage, "GR", , , , zu_vollmachtsspiegel_aufgabe_dokkat)

                    End If
                    ntcs_logout()

                End If


                GoTo do_vollmacht

            End If

            ' All remaining errors end here with False, after FinOnErrorMessage is logged.
            updateTaskProgressVal(TaskID, 100)
            updateTaskError(TaskID, TaskErrors.ErrorFinOn)

            doLogErr(FinOnErrorMessage)

            finon_logout()
            setTaskStatus(TaskID, "FEHLER!", "Fehler bei der Vollmachtsänderung!", "stop", "")
            Exit Function

' Only the busy-server case arrives here. It returns True without calling ntcs_setVMistAngemeldet,
' and leaves a check task, prefixed by any quote_fehler, for the rescheduled run.
showdta_end:

            finon_logout()

            If ntcs_login() Then

                If getMitarbeiter(klStNr, CInt(zu_databox_zu_mitarb_bereich_p90), False) = False Then
                    setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop", "")
                Else    '** Mitarbeiter wurde gefunden!
                    ntcs_createAufgabe(quote_fehler & "VALNENEXGhost konnte die gewünschte Vollmacht-" & aufgtxt & " (" & klStNr & ") in FinanzOnline nicht (vollständig) durchführen! Kontrolle erforderlich!", zu_vollmachtsspiegel_aufgabe_kategorienr, 2, sys_aufgabe_erinnerungtage, "GR", , , , zu_vollmachtsspiegel_aufgabe_dokkat)
                End If
                ntcs_logout()

            End If

            finon_Vollmacht = True
            Exit Function

' Reached on a clean confirmation. It falls out of the Else into the shared success steps.
showdata_end:

        End If

        ' On success, the FinOn session is closed before the separate ntcs_ login that records the
        ' authorization for PerFirmenNr and PersonenID.
        updateTaskProgressVal(TaskID, 100)
        setTaskStatus(TaskID, "beendet", "Vollmacht-" & aufgtxt & " erfolgreich durchgeführt.", "success", "")

        finon_logout()

        'Finon status speichern!!

        If ntcs_login() Then

            ntcs_setVMistAngemeldet(ghostvmreq.PerFirmenNr, ghostvmreq.PersonenID)

            ntcs_logout()

        End If


        ' A start year that was moved forward leaves quote_fehler set. A successful run then still
        ' creates a check task, in its own ntcs_ session.
        If quote_fehler <> "" Then

            If ntcs_login() Then

                If getMitarbeiter(klStNr, CInt(zu_databox_zu_mitarb_bereich_p90), False) = False Then
                    setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop", "")
                Else    '** Mitarbeiter wurde gefunden!

                    ntcs_createAufgabe(quote_fehler, zu_vollmachtsspiegel_aufgabe_kategorienr, 2, sys_aufgabe_erinnerungtage, "GR", , , , zu_vollmachtsspiegel_aufgabe_dokkat)

                End If
                ntcs_logout()

            End If

        End If

        finon_Vollmacht = True

    End Function

End Class
