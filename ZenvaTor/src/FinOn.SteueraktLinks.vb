' Logs out of the tax portal session, requests that tax assessments be sent to the databox, and
' reads the links to assessments from the tax-file page. The logout and the databox request both
' fetch a page through the shared inet object and then read inet.httpResponse. BescheidzuDataboxPA
' reads shared state that is set elsewhere (klStNr, ZRab, TaskID, finon_firma). getSteueraktLinks
' parses the tax-file HTML into a dictionary of link, text, date and type code, and xlateiBArt
' supplies the type code for each entry.
Imports HtmlAgilityPack
Imports System.Net

Partial Class FinOn

    ''' <summary>
    ''' Returns False only when the page fetch fails or throws; the session key is left untouched in
    ''' those cases and cleared otherwise.
    ''' </summary>
    Function finon_logout()
        Dim retval = False
        ' The logout URL carries the current request key in place of the @reqkey@ placeholder, so
        ' it must be built before finon_reqkey is cleared below.
        Dim url = finon_base_url & finon_page_logout.Replace("@reqkey@", finon_reqkey)
        Dim hp As New htmlParser

        Try
            If Not inet.getURL(url, "", "", "", "", "") Then
                doLogErr("Logout Error", "", False, "Debug")
                Return retval
            End If

            ' An unexpected page title is only logged, with the HTML saved when debug output is
            ' on; the logout still counts as done.
            If InStrings(hp.getTitle(inet.httpResponse), "FinanzOnline,Login", ",") = False Then
                If sys_debug_html Then
                    saveDoc(inet.httpResponse, getAppPath() & "\log\finon_logout_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                End If
                doLogErr("FinOn Logout wurde nicht erfolgreich durchgeführt.", "", False, "Debug")
            End If

            finon_reqkey = ""
            retval = True
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "", False, "Debug")
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Bescheid zu Databox hinzufügen anfordern
    ''' </summary>
    Function BescheidzuDataboxPA(xBart As String, logtext As String, link As String, cverfnr As String, BDAT As String) As Integer
        ' Acts as a counter: it is raised by 1 for each recognised portal message and lowered by 1
        ' on a 412 response with a non-empty type. A fetch error other than 412, an empty message
        ' list or two unrecognised replies leave it at 0.
        Dim retval As Integer = 0
        ' The tax number is copied once at entry, and this copy is used in the logs, mails and
        ' follow-up task.
        Dim uklStNr = klStNr

        setTaskStatus(TaskID, "läuft", "Erstbescheid " & xBart & " gefunden...", "run", "")
        doLogDbg("Erstbescheid: " & logtext, "", "Debug", False)
        setTaskStatus(TaskID, "läuft", "Bescheid zu Databox anfordern...", "run", "")
        Dim url As String = remdblslash(finon_base_url & link)
        If sys_debug_html Then doLogDbg("AnforderungsURL: " & url, "", "Debug", False)
        ' n counts attempts, and the loop runs while n < 3, so the request is sent at most twice
        ' and only when an unrecognised message set lptryagain.
        Dim n As Integer = 1
        Dim lptryagain As Boolean
        Do
            lptryagain = False
            If Not inet.getURL(url, "", "", "", "", "") Then
                If inet.httpStatusCode = HttpStatusCode.PreconditionFailed Then
                    updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
                    doLogErr("Fehler bei Bescheidanforderung {Erstbescheid " & xBart & ", Jahr:" & ZRab & ", StNr:" & uklStNr & ",Firma:" & finon_firma & " (" & cverfnr & ")}", "", False, "Debug")
                    ' lptryagain is still False here, so the loop ends after this attempt either
                    ' way, and a non-empty type also records -1.
                    If xBart = "" Then Exit Do
                    retval -= 1
                Else
                    doLogErr("Steuerakt Fehler bei StNr {" & uklStNr & " (" & cverfnr & ")}", "", False, "Debug")
                    Exit Do
                End If
            Else
                Dim fmlist As FinOnMeldung()
                fmlist = getMeldungen(inet.httpResponse)
                ' Messages are checked in page order; the first known message ends the scan, but
                ' an unknown message that comes before any known one already triggers a retry.
                For Each fm As FinOnMeldung In fmlist
                    doLogDbg("Meldung: " & fm.Meldung, "", "Debug", False)
                    If isInStr("Ihre Anforderung wird in Ihren Nachrichten;Ihre Anforderung steht bereits;wurde bereits entgegengenommen;Ihre Bescheidanforderung wurde in Ihre Nachrichten", fm.Meldung) Then
                        doLogDbg("Erstbescheid " & logtext & " (" & uklStNr & ") erfolgreich in Ihre Nachrichten gestellt.", "", "Debug", False)
                        retval += 1
                        Exit For
                    ElseIf isInStr("Bescheid wird derzeit erstellt", fm.Meldung) Then
                        Dim TTyp As String = getDataboxTyp(fm)
                        ' isZustVM decides the handling: values below 0 or above 1 are only
                        ' logged, 1 alerts staff about conflicting powers of attorney, and 0
                        ' reschedules.
                        Select Case isZustVM(klStNr)
                            Case Is < 0, Is > 1
                                doLogDbg(logtext & " (" & uklStNr & ") wird gerade erstellt und in die " & TTyp & "e Databox zugestellt!", "", "Debug", False)
                            Case 1
                                Dim fehler_txt As String = "VALNENEXGhost hat den Databox p.a. Task aufgrund von mehrfachen, unterschiedlichen Vollmachten nicht angelegt! Bitte um Überprüfung der FAStNr: " & klStNr & "!"
                                Dim Anr = getMitarbeiter(klStNr, zu_databox_zu_mitarb_bereich_p90, False)

                                ' Anr is first used as a flag for whether a staff member was
                                ' found; only then is a task created, and its result replaces Anr,
                                ' so a failed creation counts like no staff member.
                                If (Anr) Then Anr = ntcs_createAufgabe(fehler_txt, zu_databox_BEN_aufgabe_kategorienr, 2, zu_databox_BEN_aufgabe_erinnerungtage, "GR", 1, 500, "", zu_databox_BEN_dokkat, "", "", False)
                                ' The fallback mail goes out when the fallback address setting is
                                ' valid and either sending is forced or no task was created. The
                                ' recipient is the tax number's own address if one exists, else
                                ' the firm's fallback address.
                                If isvalidSetting(zu_databox_rueckfall_email) And (zu_databox_rueckfall_immer = True Or Anr = False) Then
                                    Dim sto_tm As String = getStNreMail(klStNr)
                                    If sto_tm = "" Then sto_tm = getFirmaEMailStr(zu_databox_rueckfall_email, finon_firma)
                                    sendMail(sto_tm, "VALNENEXGhost hat unterschiedliche Vollmachten festgestellt.", fehler_txt & vbNewLine & ntcs_errormsg, "", False, "", False)
                                End If
                            Case Else
                                If xBart <> "K1" Then
                                    doLogDbg("Bescheid Nr:" & cverfnr & " - erneuter Auslöseversuch in 24h.", "", "Debug", False)
                                    ' A new databox task is created and its start moved by 60 * 24
                                    ' = 1440, which the log text describes as 24h. K1 assessments
                                    ' are not rescheduled.
                                    taskSetNewStartzeit(Task_new_DataBoxPASteuerAkt(uklStNr, finon_firma, ZRab, xBart, cverfnr, "", BDAT, ""), 60 * 24, 0)
                                End If
                        End Select
                        retval += 1
                        Exit For
                    ElseIf isInStr("Ihre Anforderung steht behördlich zugestellt in", fm.Meldung) Then
                        ' Without a valid fallback address the case is only logged as an error,
                        ' but it still counts as handled.
                        If isvalidSetting(zu_databox_rueckfall_email) Then
                            Dim sto_tm As String = getStNreMail(uklStNr)
                            If sto_tm = "" Then sto_tm = getFirmaEMailStr(zu_databox_rueckfall_email, finon_firma)

                            sendMail(sto_tm, "DATABOX: manuelle Kontrolle erbeten!", "Der Bescheid ´" & logtext & "´ für " & uklStNr & ", Jahr:" & ZRab & " wurde in FinanzOnline von einem Benutzer auf gelesen gesetzt und kann von VALNENEXGhost nicht mehr erfasst werden.<br>Bitte umgehend für die manuelle Erfassung sorgen.", "", True, "", False)

                            doLogDbg("Bescheidanforderung: Ihre Anforderung steht behördlich zugestellt in Ihren Nachrichten", "", "Debug", False)
                        Else
                            doLogErr("Bescheidanforderung: Ihre Anforderung steht behördlich zugestellt in Ihren Nachrichten", "", False, "Debug")
                        End If
                        retval += 1
                        Exit For
                    Else
                        doLogErr("Bescheidanforderung für StNr: {" & uklStNr & " (Versuch " & n & "/2)}", "", False, "Debug")
                        ' The saved file name hides the last three digits of the tax number.
                        saveDoc(inet.httpResponse, getAppPath() & "\log\finon_err_bescheidanforderung_" & hideLast(uklStNr, 3) & "_" & retval & "_" & dt2ts(Now) & ".htm")
                        n += 1
                        lptryagain = True
                        Exit For
                    End If
                Next
            End If
        Loop While lptryagain And n < 3

        Return retval
    End Function

    ''' <summary>
    ''' Maps link text and tax type to a short type code, and returns the code it was given when
    ''' nothing matches. Branches are tested in order and the first Contains hit wins, so
    ''' "Vorauszahlungen" with TType "Umsatzsteuer" returns iBArt unchanged.
    ''' </summary>
    Function xlateiBArt(lnktxt As String, TType As String, iBArt As String) As String
        If lnktxt.Contains("Vorauszahlungen") Then
            If TType = "Körperschaftsteuer" Then
                iBArt = "KVZ"
            ElseIf TType = "Einkommensteuer" Then
                iBArt = "EVZ"
            End If
        ElseIf lnktxt.Contains("Körperschaftsteuer Gruppe") Then
            iBArt = "GK"
        ElseIf lnktxt.Contains("Feststellung Gruppenträger") Then
            iBArt = "FGT"
        ElseIf lnktxt.Contains("Feststellung Gruppenmitglied") Then
            iBArt = "FGM"
        ElseIf lnktxt.Contains("Anspruchszinsen") Then
            iBArt = "ZK"
        ElseIf lnktxt.Contains("Umsatzsteuerzinsen") Then
            iBArt = "ZU"
        ElseIf lnktxt.Contains("Festsetzung") And TType = "Umsatzsteuer" Then
            iBArt = "FSU"
        ElseIf lnktxt.Contains("Freibetrag") And TType = "Einkommensteuer" Then
            iBArt = "FBB"
        ElseIf lnktxt.Contains("Verspätungszuschlag") Then
            If TType = "Umsatzsteuer" Then
                iBArt = "VU"
            ElseIf TType = "Einkommensteuer" Then
                iBArt = "VE1"
            End If
        ElseIf lnktxt.Contains("Sonderausgaben") Then
            doLogDbg("BArt korrigiert von " & iBArt & " auf SOND", "", "Debug", False)
            iBArt = "SOND"
        ElseIf lnktxt.Contains("(" & iBArt) Then
            Dim tBart = getRXStr(lnktxt, "(", ")")
            If tBart.Length < 4 Then
                doLogDbg("BArt korrigiert von " & iBArt & " auf " & tBart, "", "Debug", False)
                iBArt = tBart
            End If

        End If
        Return iBArt
    End Function

    ''' <summary>
    ''' Keys are either link hrefs or "!" plus the card title for rows without a link. Each value is
    ''' text, date and type code joined with "@".
    ''' </summary>
    Function getSteueraktLinks(html As String) As Dictionary(Of String, String)
        Dim retval As New Dictionary(Of String, String)

        Try
            Dim doc As New HtmlAgilityPack.HtmlDocument()
            doc.LoadHtml(html)
            Dim iBArt As String = ""
            Dim ibdat As String = ""
            Dim ilink As String = ""
            ' The list mixes whole words with fragments such as "nderung" and "richtigung".
            Dim akzeptedti As String() = New String() {"Erstbescheid", "Rechtsmittelerledigung", "nderung", "richtigung", "Endgültigkeitserklärung", "Sonderausgaben"}

            ' SelectNodes returns Nothing when nothing matches, so a page without region cards
            ' throws here and the Catch logs it and returns an empty dictionary.
            For Each divnode As HtmlAgilityPack.HtmlNode In doc.DocumentNode.SelectNodes("//div[@role='region']")
                Dim hnode As HtmlAgilityPack.HtmlNode = divnode.SelectSingleNode("./h5[contains(@class,'card-title')]")
                ' The card title is the tax type that xlateiBArt later uses for its mapping;
                ' pay-slip (Lohnzettel) cards are skipped.
                Dim TTyp As String = hnode.InnerText.Trim()
                If TTyp.StartsWith("Lohnzettel") Then Continue For

                ' The card body is looked up from the title's parent, so it must be a sibling of
                ' the h5 title.
                Dim pnode As HtmlAgilityPack.HtmlNode = hnode.ParentNode.SelectSingleNode("./div[contains(@class,'card-body')]")
                If IsNothing(pnode.SelectNodes("./div[@class='row pad-both']")) Then Continue For

                For Each rownode As HtmlAgilityPack.HtmlNode In pnode.SelectNodes("./div[@class='row pad-both']")
                    If Not rownode.HasChildNodes Then Continue For
                    Dim cnodes As HtmlNodeCollection = rownode.SelectNodes("./div")
                    ' The row's divs are read by position: 0 holds the date, 1 the link or its
                    ' text, and 3 the delivery type in rows without a link.
                    Dim onode As HtmlAgilityPack.HtmlNode = cnodes(0) 'Datum
                    Dim Datum As String = onode.InnerText.Trim
                    ' The date is reset for every row, so a row without a "Datum" prefix gets an
                    ' empty date and does not take the previous row's value.
                    ibdat = ""
                    If Datum.StartsWith("Datum") Then
                        ibdat = Datum.Replace("Datum", "").Trim
                    End If
                    onode = cnodes(1).SelectSingleNode("./a[@href]") 'link, Erledigung des Bescheids
                    If Not IsNothing(onode) Then
                        Dim link As String = onode.GetAttributeValue("href", String.Empty)
                        Dim lnktxt As String = onode.InnerText.Trim
                        ' Only links to steueraktErg.do whose text holds an accepted term are
                        ' kept; the art query parameter, upper-cased, is the starting code.
                        If link.Contains("steueraktErg.do") And arrayItemInString(lnktxt, akzeptedti) Then
                            iBArt = xlateiBArt(lnktxt, TTyp, getLinkParam(link, "art").ToUpper)
                            ' Dictionary.Add throws on a repeated key, and the Catch then logs it
                            ' and returns only the entries collected before it. A second undelivered
                            ' row in the same card keeps only the first "!" & TTyp entry below.
                            retval.Add(link, lnktxt & "@" & ibdat & "@" & iBArt)

                            doLogDbg("Bescheid im Steuerakt: " & iBArt & " - " & lnktxt & " vom " & ibdat, "", "Debug", False)
                        End If
                    Else
                        If arrayItemInString(cnodes(1).InnerText, akzeptedti) Then
                            ' Rows without a link are assessments that have not been delivered
                            ' electronically, and their text is stored with the
                            ' Anbringen/Erledigung label removed.
                            ilink = cnodes(1).InnerText.Replace("Anbringen/Erledigung", "").Trim
                            Dim ZType = cnodes(3).InnerText.Replace("Zustellung mit", "").Trim
                            iBArt = xlateiBArt(ilink, TTyp, "")
                            If Not retval.ContainsKey("!" & TTyp) Then retval.Add("!" & TTyp, ilink & "@" & ibdat & "@" & iBArt)
                            ' An empty delivery type means nothing has been delivered yet; any
                            ' other value names the non-electronic delivery route.
                            If ZType = "" Then
                                doLogDbg("noch keine Zustellung erfolgt! " & TTyp & " " & iBArt & " - " & ilink & " vom " & ibdat, "", "Debug", False)
                            Else
                                doLogDbg("keine elektr. Zustellung! (" & ZType & ")" & TTyp & " " & iBArt & " - " & ilink & " vom " & ibdat, "", "Debug", False)

                            End If
                        End If
                    End If
                Next
            Next

        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "", False, "Debug")
        End Try

        ' On an exception the dictionary still holds every entry added before it.
        Return retval
    End Function

End Class
