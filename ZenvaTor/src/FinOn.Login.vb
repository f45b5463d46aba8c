' Logs in to FinanzOnline for one company and, on success, leaves a session request key in
' finon_reqkey for later calls. finon_login makes up to three attempts. Each attempt loads the
' login page, fills and posts the login form, and then classifies the response: start page, error
' page, self-declaration interstitial, or anything else handed to personifizierung. Once the loop
' ends, the last response held by inet decides whether finon_login returns True or whether an
' error is recorded or an unknown-start-screen mail is sent. The function relies on shared fields
' such as inet, useUIDLogin, finon_reqkey, finon_postdataAdd and FinOnErrorMessage.
Imports HtmlAgilityPack


Partial Public Class FinOn

#Region "public functions"
    ''' <summary>
    ''' Returns False on every path except the final success branch. Every GoTo exit1 and the early
    ''' Exit Function therefore report failure without further processing.
    ''' </summary>
    Public Function finon_login() As Object

        Dim i As Object
        taskCount()
        Dim htmlresult As Object = ""
        ' A fresh Internet instance is created per login, so cookies or state from an earlier
        ' session in this object are not reused.
        inet = New Internet
        Dim wait_ts As Object
        Dim login_success As Boolean = False
        finon_login = False


        If sys_debug_fullstring.IndexOf("finondebug", StringComparison.CurrentCultureIgnoreCase) > -1 Then inet.isdebug = True
        If sys_debug_fullstring.IndexOf("finonLogin", StringComparison.CurrentCultureIgnoreCase) > -1 Then doLogDbg("Login-Teilnehmer: " & hideLastn(finon_Teilnehmer, 4) & ", Benutzer: " & hideLastn(finon_Benutzer, 4) & ", PIN: ***")

        ' Both fields are checked because Or is not short-circuiting. An empty Teilnehmer alone is
        ' allowed and switches to the user-ID form below.
        If Trim(finon_Benutzer) = "" Or Trim(finon_PIN) = "" Then
            Dim errmsg = "Fehlende Zugangsdaten zu Firma {" & finon_firma & "}"
            updateTaskError(TaskID, TaskErrors.ErrorFinOnLoginMissing, errmsg)
            doLogErr(errmsg)
            setTaskStatus(TaskID, "FEHLER!", "FinOn Zugangsdaten Fehler.", "stop")
            Exit Function
        End If

        ' This only ever sets useUIDLogin to True. Nothing in this function sets it back to False,
        ' so a value left from an earlier call also selects the UID form.
        If Trim(finon_Teilnehmer) = "" Then
            useUIDLogin = True
            doLogDbg("Anmeldung mit Benutzername wird angewendet.")
        End If

        Dim htp As New htmlParser()
        Dim referer_url As String = "https://finanzonline.bmf.gv.at/fon/"
        Dim firstPersFound As Boolean = False
        Dim showedNoPersError As Boolean = False

        ' i runs 1 to 3. A failing attempt that does not leave the loop waits five seconds at its
        ' end and then starts over by reloading the login page.
        For i = 1 To 3
            ' Sende Login
            wait_ts = finon_base_url

            If Not inet.getURL(wait_ts) Then
                doLogErr("Login Error1 bei Firma {" & finon_firma & "}")
                updateTaskError(TaskID, TaskErrors.ErrorFinOnLogin)
                GoTo exit1
            End If
            htmlresult = inet.httpResponse

            ' The text "Teilnehmer-Identifikation" marks a usable login page. Without it the
            ' function gives up at once instead of retrying. Any message found by
            ' getFinOnErrorsDIV in FinOnErrorMessage takes precedence over the maintenance and
            ' generic texts.
            If InStr(1, htmlresult, "Teilnehmer-Identifikation", CompareMethod.Text) = 0 Then
                getFinOnErrorsDIV(False)
                Dim errmsg = "FinanzOnline stellt derzeit kein Login zur Verfügung!"
                Dim ip = InStr(1, htmlresult, "Wartungsarbeiten", CompareMethod.Text)
                If ip > 0 Then errmsg = "FinanzOnline stellt derzeit aufgrund von Wartungsarbeiten kein Login zur Verfügung!"
                If FinOnErrorMessage <> "" Then errmsg = FinOnErrorMessage
                updateTaskError(TaskID, TaskErrors.ErrorFinOnLogin, errmsg)
                doLogErr(errmsg)
                If sys_debug_html Then
                    saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_login_err2_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                End If
                GoTo exit1
            End If
            setTaskStatus(TaskID, "läuft", "warte auf FinOn Login (" & i & "/3)...", "run")

            ' Formularfelder fuer login holen
            Dim loginFormID As String = "loginForm"
            ' The UID form uses different field names (userid, pinuid) from the participant form
            ' (tid, benid, pin). The form ID and the fields set below must stay in step.
            If useUIDLogin Then loginFormID = "loginUIDForm"
            ' A Nothing result means no form with that ID was found, which ends the login without
            ' retrying.
            Dim formtmp As Object = inet.getFormFields(htmlresult, loginFormID)
            If formtmp Is Nothing Then
                updateTaskError(TaskID, TaskErrors.ErrorFinOnLogin, "Kein Loginformular gefunden.")
                doLogErr("Kein Loginformular gefunden.")
                If sys_debug_html Then
                    saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_login_err_form_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                End If
                GoTo exit1
            End If

            ' The CSRF token is kept in the shared finon_postdataAdd field. This function does not
            ' read it again.
            finon_postdataAdd = "&_csrf=" & inet.getArrField(formtmp, "_csrf")

            ' formtmp(1) holds the form action. Its first character is dropped before it is
            ' appended to finon_base_url, and remdblslash is applied to the joined string. The
            ' element is then cleared so the action is not sent as post data.
            wait_ts = remdblslash(finon_base_url & Mid(formtmp(1), 2))

            'Loginformular-Felder anpassen 
            formtmp(1) = ""

            If useUIDLogin Then
                inet.setArrField(formtmp, "userid", finon_Benutzer)
                inet.setArrField(formtmp, "pinuid", finon_PIN)
            Else
                inet.setArrField(formtmp, "tid", finon_Teilnehmer)
                inet.setArrField(formtmp, "benid", finon_Benutzer)
                inet.setArrField(formtmp, "pin", finon_PIN)
            End If

            Dim postdata As String = inet.makeURLString(formtmp, True)
            setTaskStatus(TaskID, "läuft", "Sende FinOn Logindaten (Firma " & finon_firma & ")...", "run")
            ' The login is posted with the FinanzOnline portal address as referer. A transport
            ' failure here ends the whole login, not just this attempt.
            If Not inet.getURL(wait_ts,,,, postdata, referer_url) Then
                doLogErr("Login Retry Error {" & i & "}")
                updateTaskError(TaskID, TaskErrors.ErrorFinOnLogin)
                If sys_debug_html Then saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_login_err0(l)_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                GoTo exit1
            End If

            htmlresult = inet.httpResponse
            ' A non-zero result from the error-box check means the server rejected the login. Each
            ' error-type message is logged. Credential-related texts additionally log the masked
            ' participant and user, and a locked account overrides the task status.
            If getFinOnErrorsDIV(False) <> 0 Then
                setTaskStatus(TaskID, "FEHLER!", "FinOn Login Fehler bei Firma: " & finon_firma, "stop")
                updateTaskError(TaskID, TaskErrors.ErrorFinOnLogin)
                Dim msgList() As FinOn.FinOnMeldung = getMeldungen(htmlresult)
                For Each m As FinOn.FinOnMeldung In msgList
                    If m.Typ = FinOnMeldungTyp.Fehler Then
                        If m.Meldung.Contains("BenutzerID") Or m.Meldung.Contains("sind nicht g") Then
                            doLogDbg("Login-Teilnehmer: " & hideLastn(finon_Teilnehmer, 4) & ", Benutzer: " & hideLastn(finon_Benutzer, 4) & ", PIN: ***")
                        ElseIf m.Meldung.Contains("LOGIN gesperrt") Then
                            setTaskStatus(TaskID, "FEHLER!", "FinOn Login GESPERRT bei Firma: " & finon_firma, "stop")
                        End If
                        doLogErr(m.Meldung)
                    End If
                Next

                If sys_debug_html Then saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_login_err1(l)_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                GoTo exit1
            End If

            Dim doc As New HtmlAgilityPack.HtmlDocument
            doc.LoadHtml(htmlresult)
            ' A logout link is the alternative proof of a logged-in page when the title does not
            ' contain "Startseite".
            Dim logoutLink As HtmlNode = doc.DocumentNode.SelectSingleNode("//a[contains(@href, 'logout.do')]")

            If InStrings(htp.getTitle(htmlresult), "Startseite", ",") = True Or Not IsNothing(logoutLink) Then

                Dim reqKeyLinks As HtmlAgilityPack.HtmlNodeCollection = doc.DocumentNode.SelectNodes("//a[contains(@href, 'reqkey')]")
                If Not IsNothing(reqKeyLinks) Then
                    ' Only the first link carrying reqkey is used. getLinkParam extracts the
                    ' parameter value from its href.
                    Dim strLink As String = reqKeyLinks(0).GetAttributeValue("href", String.Empty)
                    If strLink <> "" Then finon_reqkey = getLinkParam(strLink, "reqkey")
                Else
                    ' suche reqkey über strings wenn kein reqKeyLinks-Node gefunden wurde.
                    Dim posr As Integer = InStr(htmlresult, "reqkey=", CompareMethod.Text)
                    If posr > 0 Then
                        Dim posd As Integer = InStr(posr, htmlresult, """")
                        posr = posr + 6
                        finon_reqkey = htmlresult.substring(posr, posd - posr - 1)
                    End If
                End If

                Dim KeyLen As Integer = finon_reqkey.Length
                ' A key of 16 to 35 characters counts as valid and ends the loop with success.
                If KeyLen >= 16 And KeyLen <= 35 Then
                    login_success = True
                    Exit For
                Else
                    ' Second extraction pass. The value ends at the next "&", or at the next quote
                    ' when there is no "&" or it lies more than 35 characters after "reqkey=".
                    ' With s = 10 and "&" at 27, Mid(17, 10) yields ten characters.
                    Dim s As Object = 1
                    Dim e As Object = 0
                    s = InStr(CInt(s), htmlresult, "reqkey=", CompareMethod.Text)
                    e = InStr(CInt(s), htmlresult, "&", CompareMethod.Text)
                    Dim x As Object = e - s
                    If e <= 0 Or x > 35 Then e = InStr(CInt(s), htmlresult, """", CompareMethod.Text)

                    finon_reqkey = Mid(htmlresult, CInt(s + 7), CInt(e - (s + 7)))
                    KeyLen = finon_reqkey.Length
                    If KeyLen >= 16 And KeyLen <= 35 Then
                        login_success = True
                        Exit For
                    Else
                        ' Both outcomes of this pass leave the loop. A start page is therefore
                        ' never retried, even when the key length is rejected and login_success
                        ' stays False.
                        doLogErr("FinOnKey unbekannter Länge gefunden: {" & finon_reqkey & "}")
                        saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_login_err(l)_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                        Exit For
                    End If
                End If
            End If

            ' Error-titled pages end the loop. The "currently unavailable" case sets
            ' showedNoPersError, which suppresses the unknown-start-screen handling after the
            ' loop.
            If InStrings(htp.getTitle(htmlresult), "error", ",") = True Then
                If InStr(1, htmlresult, "Die angeforderte Seite steht derzeit nicht zur Verf", CompareMethod.Text) <> 0 Then
                    doLogDbg("FinOn Loginseite ist derzeit nicht verfügbar!")
                    showedNoPersError = True
                Else
                    saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_startschirm_fehler_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                End If
                Exit For
            End If


            ' Self-declaration interstitial. Three variants are handled: an e-card page that is
            ' postponed, a yes/no form that is answered with its "Ja, ich bin" button, and
            ' anything else, which is logged as a failure.
            If InStrings(htp.getTitle(htmlresult), "Selbstdeklaration", ",") = True Then     ' Selbstdeklaration (01.07.2010)
                doLogDbg("Selbstdeklaration erkannt!")
                saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_Selbstdeklaration_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                formtmp = inet.getFormFields(htmlresult, "command")
                If formtmp Is Nothing Then
                    saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_Selbstdeklaration_unbekannt_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                Else
                    If InStrings(htmlresult, "e-card bereit", ",") Then
                        Dim SLFs As Object = 1
                        ' The reqkey is searched for only after the first "uspAdminSpaeter.do"
                        ' occurrence, so the key comes from the postpone link rather than from an
                        ' earlier link on the page.
                        SLFs = InStr(CInt(SLFs), htmlresult, "uspAdminSpaeter.do", CompareMethod.Text)
                        SLFs = InStr(CInt(SLFs), htmlresult, "reqkey=", CompareMethod.Text)
                        Dim SLFe As Object = InStr(CInt(SLFs), htmlresult, """", CompareMethod.Text)
                        Dim SLFc As Object = SLFe - SLFs

                        finon_reqkey = Mid(htmlresult, CInt(SLFs + 7), CInt(SLFe - (SLFs + 7)))

                        ' Requests the postpone action with the freshly extracted key. Success is
                        ' accepted only if the following page is the start page. Every branch here
                        ' leaves the loop.
                        If Not inet.getURL("https://finanzonline.bmf.gv.at//fon/p/usp/uspAdminSpaeter.do?reqkey=" & finon_reqkey) Then
                            doLogErr("Selbstdeklaration fehlgeschlagen")
                            saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_Selbstdeklaration_fehler_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                            Exit For
                        Else
                            doLogDbg("Selbstdeklaration automatisch auf ´später´ verschoben.")
                            saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_Selbstdeklaration_später_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                            htmlresult = inet.httpResponse
                            If InStrings(htp.getTitle(htmlresult), "Startseite", ",") Then
                                doLogDbg("Selbstdeklaration bringt Startseite.")
                                login_success = True
                                Exit For
                            Else
                                doLogDbg("Selbstdeklaration bringt keine Hauptseite.")
                                saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_Selbstdeklaration_unbekannte_folgeseite_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                                Exit For
                            End If
                        End If

                    ElseIf Left(inet.getArrField(formtmp, "submit"), 11) = "Ja, ich bin" Then
                        ' Ja - Wenn Sie i.e.S.den Personenkreis des Unternehmensgesetzbuches betreffen
                        ' Nein - Wenn Sie nicht i.e.S.den Personenkreis des Unternehmensgesetzbuches betreffen
                        wait_ts = remdblslash(finon_base_url & Mid(formtmp(1), 2))

                        'Loginformular-Felder anpassen 
                        formtmp(1) = ""

                        ' This branch and the branches below contain no Exit For. After they
                        ' finish, the attempt falls through to the five-second wait and the next
                        ' iteration reloads the login page.
                        postdata = inet.makeURLString(formtmp, True)
                        If Not inet.getURL(wait_ts,,,, postdata) Then
                            doLogErr("Selbstdeklaration fehlgeschlagen")
                            saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_Selbstdeklaration_fehler_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                        Else
                            doLogDbg("Selbstdeklaration automatisch durchgeführt.")
                            htmlresult = inet.httpResponse
                            saveDoc(removeLoginDetails(htmlresult), getAppPath() & "\log\finon_Selbstdeklaration_durchgeführt_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                            If InStrings(htp.getTitle(htmlresult), "Selbstdeklaration", ",") Then
                                doLogDbg("Selbstdeklaration weitere Seite erkannt!")
                                saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_Selbstdeklaration2_" & finon_firma & "_" & dt2ts(Now) & ".htm")

                                ' The page is followed only if the anchor returned by findTag has
                                ' exactly the expected link text. Any other text is treated as a
                                ' failed self-declaration.
                                Dim tag As htmlParser.htmlTag = htp.findTag(htmlresult, "a", "")

                                If tag.tagData = "Keine Kennnummer vorhanden?" Then
                                    wait_ts = htp.getTagParam(tag.tagRaw, "href")

                                    If inet.getURL(wait_ts) Then
                                        htmlresult = inet.httpResponse
                                        If InStrings(htp.getTitle(htmlresult), "Selbstdeklaration", ",") Then
                                            doLogDbg("Selbstdeklaration weitere Seite erkannt!")
                                            saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_Selbstdeklaration3_" & finon_firma & "_" & dt2ts(Now) & ".htm")

                                            tag = htp.findTag(htmlresult, "a", "")

                                            ' Second follow-up page. Only an anchor reading
                                            ' "Weiter zu FinanzOnline" is followed, and a failed
                                            ' request on it is not logged.
                                            If tag.tagData = "Weiter zu FinanzOnline" Then
                                                wait_ts = htp.getTagParam(tag.tagRaw, "href")
                                                If inet.getURL(wait_ts) Then
                                                    htmlresult = inet.httpResponse
                                                    doLogDbg("Selbstdeklaration erfolgreich beendet!")
                                                End If
                                            Else
                                                doLogErr("Selbstdeklaration fehlgeschlagen")
                                                saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_Selbstdeklaration3_fehler_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                                            End If
                                        Else
                                            doLogErr("Selbstdeklaration fehlgeschlagen")
                                            saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_Selbstdeklaration2_fehler_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                                        End If
                                    Else
                                        doLogErr("Selbstdeklaration fehlgeschlagen")
                                        saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_Selbstdeklaration2_fehler_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                                    End If
                                Else
                                    doLogErr("Selbstdeklaration fehlgeschlagen")
                                    saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_Selbstdeklaration2_fehler_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                                End If

                            Else
                                saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_Selbstdeklaration_unbekannt_" & finon_firma & "_" & dt2ts(Now) & ".htm")

                            End If


                        End If
                    Else
                        doLogErr("Selbstdeklaration fehlgeschlagen")
                        saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_Selbstdeklaration_fehler_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                    End If
                End If
            Else
                'Verarbeitung des Startschirmes
                If Not personifizierung(htmlresult, i, firstPersFound, showedNoPersError, login_success) Then
                    ' Eine Personifizierung ist gegeben, daher ist eine weitere Form oder dergleichen zu überprüfen
                    If FinOnErrorMessage = "exit" Then Exit Function
                    Exit For
                End If
            End If

            ' Ticks divided by 10,000,000 gives seconds, so this waits about five seconds, calling
            ' wait() on each pass, before the next attempt.
            wait_ts = (Date.Now.Ticks / 10000000) + 5
            While (Date.Now.Ticks / 10000000) < wait_ts
                wait()
            End While

        Next

        ' After the loop the decision is based on inet.httpResponse, the last response received.
        ' That can be a page fetched inside the self-declaration steps rather than the login
        ' response.
        htmlresult = inet.httpResponse

        ' removePageVariables produces the version of the page whose checksum checkSaveMD5
        ' compares, so repeated visits to the same unknown screen can be recognised.
        Dim cleanedDoc As String = removePageVariables(htmlresult)
        Dim finOnErr As Integer = getFinOnErrorsDIV(False)


        ' A FinanzOnline error box or an error title on the last page marks the task as failed.
        ' finon_login stays False.
        If finOnErr <> 0 Or InStrings(htp.getTitle(htmlresult), "error", ",") = True Then
            setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler bei Firma: " & finon_firma, "stop")
            updateTaskError(TaskID, TaskErrors.ErrorFinOn)
            If sys_debug_html Then saveDoc(removeLoginDetails(htmlresult), getAppPath() & "\log\finon_login_err1(e)_" & finon_firma & "_" & dt2ts(Now) & ".htm")
        Else
            ' A start page that still contains an input form is passed to personifizierung once
            ' more, with attempt number 1, unless an earlier step already reported it.
            If hasInputForm(htmlresult) And showedNoPersError = False Then
                personifizierung(htmlresult, 1, firstPersFound, showedNoPersError, login_success)

                If showedNoPersError = False Then
                    If firstPersFound = False Then
                        doLogErr("FinanzOnline - unbekannter Startschirm mit Formular (Titel:" & htp.getTitle(htmlresult) & getPageSubTitle(htmlresult) & ")")
                    End If
                    firstPersFound = True
                    ' checkSaveMD5 keyed "FOSTARTS" is given the cleaned page and the configured
                    ' notification days. The page is saved and mailed only when that call returns
                    ' False. showedNoPersError is set either way.
                    If Not checkSaveMD5("FOSTARTS", cleanedDoc, finon_Startschirm_Benachrichtigung_Tage) Then
                        Dim tmpStr As String = getAppPath() & "\log\finon_startschirm_unbekannt_formular_" & finon_firma & "_" & dt2ts(Now) & ".htm"
                        saveDoc(htmlresult, tmpStr)
                        sendMail(getFirmaEMailStr(sys_ghostinfo_email, finon_firma), "FinanzOnline - unbekannter Startschirm", "Bitte überprüfen Sie den Startschirm von FinanzOnline für die Firma " & finon_firma & " auf ev. benötigte Eingabeaktionen (siehe Anhang).", tmpStr)
                    End If
                    showedNoPersError = True
                End If
            End If
            ' The else branch runs when login_success is True or when showedNoPersError was set by
            ' an earlier step. Only in that branch is True returned.
            If Not login_success And Not showedNoPersError Then
                If firstPersFound = False Then
                    doLogErr("FinanzOnline - unbekannter Startschirm (Titel:" & htp.getTitle(htmlresult) & getPageSubTitle(htmlresult) & ")")
                End If
                ' Unknown start screen without a form. The same checksum gate limits how often the
                ' page is saved and mailed.
                If Not checkSaveMD5("FOSTARTS", cleanedDoc, finon_Startschirm_Benachrichtigung_Tage) Then
                    Dim tmpStr As String = getAppPath() & "\log\finon_startschirm_unbekannt_" & finon_firma & "_" & dt2ts(Now) & ".htm"
                    saveDoc(htmlresult, tmpStr)
                    sendMail(getFirmaEMailStr(sys_ghostinfo_email, finon_firma), "FinanzOnline - unbekannter Startschirm", "Bitte überprüfen Sie den Startschirm von FinanzOnline für die Firma " & finon_firma & " auf ev. benötigte Eingabeaktionen (siehe Anhang).", tmpStr)
                    showedNoPersError = True
                End If
            Else
                setTaskStatus(TaskID, "läuft", "FinOn Login erfolgreich.", "run")
                finon_login = True
                doLogDbg("FinOn Login erfolgreich. Firma " & finon_firma)
            End If
        End If

' Target of every hard failure inside the loop. finon_login still holds the False set at entry.
exit1:
    End Function
#End Region

End Class
