' Fetches an account's payment plan from FinanzOnline for the current tax number and hands the
' result on to mail recipients and to the SOAP_NTCS service. finon_Zahlungsplan first refuses
' blocked tax numbers, then logs in, loads the account page, and posts its form with the query
' options set. Shared fields pass data between the steps: klStNr, ZRab/ZRbis and saveWebpage go
' in, and ZPisNew and ZPversendet come out. The plan rows are hashed against the zahlungsplan
' table so that an unchanged plan causes no further action on automatic runs. Changed or forced
' plans become PDFs, payment objects, mails, and tasks or documents in SOAP_NTCS.
Imports System.Text.RegularExpressions
Imports HtmlAgilityPack
Imports System.Net
Imports System.Globalization
Partial Public Class FinOn
    ''' <summary>
    ''' Returns False only when the blocked-number check, the login or a page load fails. A failed
    ''' mail, a missing Mitarbeiter or an SOAP_NTCS error still ends in True, with the outcome
    ''' recorded in ZPversendet and the task status. eMail counts as an address only if it contains
    ''' "@", and isAuto marks unattended runs.
    ''' </summary>
    Public Function finon_Zahlungsplan(ByVal eMail As String, ByVal isAuto As Boolean) As Boolean
        taskCount()
        Dim tmp_klStNr As String = klStNr
        ' Escapes the tax number for the SQL strings below: backslashes are doubled and single
        ' quotes doubled, so a'b becomes a''b.
        Dim sqlStNr As String = Replace(Replace(tmp_klStNr, "\", "\\"), "'", "''")
        ' Reset on every call so that no result from a previous client leaks into this one.
        ' ZPisNew stays False on every path that never computes a hash.
        ZPisNew = False
        ZPversendet = "(nicht versendet)"
        ' getDS returning an object means the tax number appears in gesperrteabgabenkonten. The
        ' run then stops before any login.
        If GHFX.dbGHOST.getDS("SELECT fastnr from gesperrteabgabenkonten where fastnr like '" & sqlStNr & "'") IsNot Nothing Then
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, "Keine Berechtigung zur Zahlungsplan für dieses Steuernummer!")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Berechtigungs Fehler.", "stop")
            ' hideLast masks the last three characters of the tax number in the log.
            GHFX.doLogErr("Keine Berechtigung zur Abfrage der Steuernummer {" & GHFX.hideLast(klStNr, 3) & "}", , , "Debug")
            Return False
        End If
        ' getFinOnLogin has to succeed before finon_login can check the session.
        If Not getFinOnLogin() Then
            Return False
        End If
        TaskFX.setTaskStatus(TaskID, "läuft", "Prüfe FinOn Login...", "run")
        If Not finon_login() Then
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Zahlungsplan Fehler.", "stop")
            Return False
        End If

        ' The account page URL is built by putting the current request key in place of the
        ' @reqkey@ placeholder.
        Dim page As Object = finon_base_url & finon_page_steuerkonto.Replace("@reqkey@", finon_reqkey)

        TaskFX.setTaskStatus(TaskID, "läuft", "Initialisierung Klient " & GHFX.hideLast(tmp_klStNr, 3) & "...", "run")
        If Not (inet.getURL(page)) Then
            ' Only an HTTP 401 gets the extra output401Error handling; every failure logs out and
            ' returns False.
            If (inet.httpStatusCode = HttpStatusCode.Unauthorized) Then Call output401Error(page)
            GHFX.doLogErr("Zahlungsplan Fehler bei Initialisierung",,, "Debug")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, FinOnErrorMessage)
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop")
            finon_logout()
            Return False
        End If

        ' Reads the fields of the kontoCommand form from the page. Without them nothing can be
        ' posted, so the raw page is saved under log with a masked number and a timestamp for
        ' diagnosis.
        Dim arrForm As Object = inet.getFormFields(inet.httpResponse, "kontoCommand")
        If arrForm Is Nothing Then
            GHFX.saveDoc(inet.httpResponse, GHFX.getAppPath & "\log\finon_zahlungsplan_" & GHFX.hideLast(tmp_klStNr, 3) & "_" & GHFX.dt2ts(Now) & ".htm")
            GHFX.doLogErr("Formulardaten nicht gefunden!",,, "Debug")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop")
            finon_logout()
            Return False
        End If

        ' Sets the tax number to query and switches on two query options in the form before
        ' posting.
        inet.setArrField(arrForm, "suchob", tmp_klStNr)
        inet.setArrField(arrForm, "sabfrzp5", "true")
        inet.setArrField(arrForm, "sabfrraufgl", "true")

        Dim tmpZRab As String = ""
        Dim tmpZRbis As String = ""
        If zu_zahlungsplan_abgabenkonto_abrufen Then
            ' Starts the window finon_abgabenkonto_monate months before now and ends it now, both
            ' as eight-digit day-month-year strings. With 6, for example, it runs from the same
            ' day six months back up to today.
            Dim NZRab As Object = DateAdd(DateInterval.Month, -finon_abgabenkonto_monate, Now)
            ZRab = Format(NZRab, "ddMMyyyy")
            ZRbis = Format(Now, "ddMMyyyy")
            ' Local copies keep this window for abgabenkontoZRFix after the scan further down.
            tmpZRab = ZRab
            tmpZRbis = ZRbis
            processStoredAbgKontoData()
            'if kredit or debit on abgabenkonto include from-to
            inet.setArrField(arrForm, "sabfrbubta", ZRab)
            inet.setArrField(arrForm, "sabfrbubtb", ZRbis)
            doLogDbg("Abgabenkonto wird gemeinsam mit Zahlungsplan für den Zeitraum " & ZRab & " bis " & ZRbis & " eingelesen.",, "Debug", False)
        Else
            ' Without the account query, this form field is set to Nothing instead of a date
            ' range.
            inet.setArrField(arrForm, "sabfrbu", Nothing)
        End If

        ' The form's target comes from arrForm(1), minus its first character and with double
        ' slashes collapsed. The element is then blanked before makeURLString builds the posted
        ' body from the array.
        page = GHFX.remdblslash(finon_base_url & Mid(arrForm(1), 2))
        arrForm(1) = ""
        Dim fdata As String = inet.makeURLString(arrForm, True)
        TaskFX.setTaskStatus(TaskID, "läuft", "Abfrage Zahlungsplan " & GHFX.hideLast(tmp_klStNr, 3) & "...", "run")
        If Not (inet.getURL(page,,,, fdata)) Then
            GHFX.doLogErr("Zahlungsplan Fehler",, , "Debug")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, FinOnErrorMessage)
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop")
            finon_logout()
            Return False
        End If
        Dim strResp As String = inet.httpResponse
        ' The full response is written to the log folder only when HTML debugging is switched on.
        If GHFX.sys_debug_html Then GHFX.saveDoc(strResp, GHFX.getAppPath & "\log\finon_zahlungsplan_" & GHFX.hideLast(tmp_klStNr, 3) & "_" & GHFX.dt2ts(Now) & ".htm")

        ' The session is closed here. Everything after this works only on the HTML already held in
        ' strResp.
        finon_logout()
        'gleich nützen um Abgabenkonto abzufragen
        If zu_zahlungsplan_abgabenkonto_abrufen Then
            ' The account scan reads its page from the shared saveWebpage field. strResp is read
            ' back from it afterwards, so whatever the scan leaves there is what the parsing below
            ' sees.
            saveWebpage = strResp
            finon_Abfrage_scanPage(tmp_klStNr, "", "", True, False)
            abgabenkontoZRFix(tmpZRab, tmpZRbis)
            strResp = saveWebpage
        End If

        Dim RAdoc As String = ""
        ' The arrears table is extracted only when this option is on. RAdoc stays empty if the
        ' panel is missing or reports no data, and an empty RAdoc later skips the second PDF.
        If GHFX.finon_Rueckstandsaufgliederung Then
            Dim rackonto As HtmlNode = getFinOnTable(strResp, "Rückstandsaufgliederung")
            If IsNothing(rackonto) Then
                RAdoc = ""
            Else
                If rackonto.SelectSingleNode("./div[@class='panel-body']").InnerHtml.Contains("Keine entsprechenden Daten vorhanden") Then
                    doLogDbg("Keine Rückstandsaufgliederung vorhanden.",, "Debug", False)
                    RAdoc = ""
                Else
                    ' Keeps only the inner HTML of the responsive table wrapper. It is wrapped in
                    ' its own page later.
                    RAdoc = rackonto.SelectSingleNode("./div[@class='panel-body']/div[contains(@class, 'table-responsive')]").InnerHtml
                End If
            End If
        End If

        Dim ZPXML As String = ""
        Dim ZPTABLE As String = ""
        Dim NODATA As Boolean = False
        Dim NODATATEXT As String = ""
        Dim doEMail As Boolean = True
        ' There are three outcomes. With no plan panel at all, NODATA is set and the hash step is
        ' skipped (doEMail False). A panel reporting no data sets NODATA but still hashes the
        ' no-data text. Otherwise the rows are parsed.
        Dim zopln As HtmlNode = getFinOnTable(strResp, "Zahlungsplan")
        If IsNothing(zopln) Then
            NODATA = True
            doLogDbg("Kein Zahlungsplan vorhanden.",, "Debug", False)
            NODATATEXT = "Keine entsprechenden Zahlungsplandaten vorhanden."
            ZPXML = NODATATEXT
            doEMail = False
        ElseIf zopln.SelectSingleNode("./div[@class='panel-body']").InnerHtml.Contains("Keine entsprechenden Daten vorhanden") Then
            NODATA = True
            doLogDbg("Keine Zahlungsplandaten vorhanden.",, "Debug", False)
            NODATATEXT = "Keine entsprechenden Zahlungsplandaten vorhanden."
            ZPXML = NODATATEXT
        Else
            ' ZPTABLE is the HTML table placed into the mail template, with columns for due date,
            ' amount and remarks.
            ZPTABLE = "<table cellpadding='3pt' width='650' border='1' style='border-collapse:collapse;border:1px solid #C0C0C0'><tr><td nowrap width='90'>Zahlbar bis</td><td width='90' align='right'>Betrag</td><td>Anmerkungen</td></tr>"
            Dim zodoc As HtmlNode = zopln.SelectSingleNode("./div[@class='panel-body']/div[contains(@class, 'table-responsive')]")
            ' Each body row supplies three cells in a fixed order: date, amount and text. A row
            ' with fewer than three td cells would fail at Item(2).
            For Each row As HtmlNode In zodoc.SelectNodes(".//table[@class='table table-bordered table-striped']/tbody/tr")
                Dim arrD As HtmlNodeCollection = row.SelectNodes(".//td")
                Dim Zp_Datum As Object = GHFX.cleanString(arrD.Item(0).InnerText.Trim)
                Dim Zp_Betrag As Object = GHFX.cleanString(arrD.Item(1).InnerText.Trim)
                Dim Zp_Text As String = GHFX.cleanString(arrD.Item(2).InnerText.Trim)
                ' ZPXML collects one Datum;Betrag;Text line per row, each ending in vbNewLine.
                ' This string is what gets hashed, and it is split again for the payment objects.
                ZPXML = ZPXML & Zp_Datum & ";" & Zp_Betrag & ";" & Zp_Text & vbNewLine
                ZPTABLE = ZPTABLE & "<tr><td>" & Zp_Datum & "</td><td align='right'>" & Zp_Betrag & "</td><td>" & Zp_Text & "</td></tr>"
            Next
            ZPTABLE &= "</table>"
        End If
        If doEMail Then
            Dim ZPAlert As String = ""
            ' The MD5 of the row text is compared with the chk stored for this tax number. The
            ' code treats Nothing from getDS as "no stored row", which leads to an insert and
            ' marks the plan as new.
            Dim Hash As String = GHFX.getMD5(ZPXML)
            Dim dbc As DataSet = GHFX.dbGHOST.getDS("SELECT id,chk,dt from zahlungsplan where fastnr='" & sqlStNr & "';")
            If dbc IsNot Nothing Then
                Dim dbid As Long = dbc.Tables(0).Rows(0)("id")
                ' A matching hash means the plan is identical to the last stored one, so ZPisNew
                ' stays False and the stored time is shown. A different hash updates chk and dt on
                ' the existing row.
                If CStr(dbc.Tables(0).Rows(0)("chk")) = Hash Then
                    ZPisNew = False
                    ZPAlert = Format(dbc.Tables(0).Rows(0)("dt"), "dd.MM.yyyy HH:mm")
                    GHFX.doLogDbg("Zahlungsplan unverändert seit letztem Abruf " & ZPAlert & " - keine weitere Aktion.",, "Debug", False)
                    TaskFX.setTaskStatus(TaskID, "läuft", "Zahlungsplan unverändert seit letztem Abruf " & ZPAlert & ".", "run")
                Else
                    ZPisNew = True
                    GHFX.dbGHOST.execSQL("update zahlungsplan set chk='" & Hash & "',dt=now() where id=" & dbid)
                End If
            Else
                ZPisNew = True
                GHFX.dbGHOST.execSQL("insert into zahlungsplan (fastnr,chk,dt) values('" & sqlStNr & "','" & Hash & "',now())")
            End If
        End If
        ' Manual runs with no data take this branch and only log, or create a notice task. Every
        ' other case, including automatic runs with no data, goes to the Else branch.
        If NODATA And Not isAuto Then 'auf NODATA prüfen
            GHFX.doLogDbg("Keine Zahlungsplandaten enthalten.",, "Debug", False)
            ' The task is created only when empty plans are configured to be reported and the
            ' workflow is "aufgabe". A missing Mitarbeiter stops the task but not the run.
            If zu_zahlungsplan_leer AndAlso zu_zahlungsplan_workflow = "aufgabe" Then
                'erzeuge aufgabe
                If SOAP_NTCS.ntcs_login Then
                    If SOAP_NTCS.getMitarbeiter(tmp_klStNr, zu_zahlungsplan_zu_mitarb_bereich) = False Then
                        TaskFX.setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop")
                    Else
                        SOAP_NTCS.ntcs_createAufgabe("Die Übermittlung eines Zahlungsplans an Klient " & klName & "(" & tmp_klStNr & ") wurde ausgelöst - es gibt jedoch keine aktuell fälligen Beträge, daher wurde keine Mitteilung an den Mandanten gesendet.", zu_zahlungsplan_aufgabe_kategorienr, 2, sys_aufgabe_erinnerungtage, , , , , zu_zahlungsplan_aufgabe_dokkat)
                    End If
                    SOAP_NTCS.ntcs_logout()
                End If
            End If
        Else 'daten vorhanden
            ' VB's And binds tighter than Or, so the first part reads ZPisNew Or (manual And
            ' always-send). The second part lets no-data results through only if
            ' zu_zahlungsplan_leer is set. An automatic run with an unchanged plan therefore ends
            ' up at the "unverändert" log.
            If (ZPisNew Or Not isAuto And zu_zahlungsplan_immer) And (Not NODATA Or (NODATA And zu_zahlungsplan_leer)) Then
                ' Reset before any lookup. The " " value is what the check further down treats as
                ' "no Mitarbeiter looked up yet in this run".
                SOAP_NTCS.PER_PERSONENID = " "
                SOAP_NTCS.PER_FIRMENNR = 0
                Dim finAmt As New FAKonto
                ' If no office number is known, it is taken from the numeric part of the first two
                ' characters of the tax number.
                If klDST = "" Then klDST = getNumeric(Mid(tmp_klStNr, 1, 2))
                finAmt = getFAKonto(klDST)
                Dim ntcsDST As Integer = getVMSFASTNRDST(tmp_klStNr)
                ' Reformats the tax number, so 123456789 becomes 12-345/6789. The payment objects
                ' replace the dash, giving 12 345/6789, and the PDF names replace the slash,
                ' giving 12-345 6789.
                Dim stnr As String = Left(tmp_klStNr, 2) & "-" & Mid(tmp_klStNr, 3, 3) & "/" & Right(tmp_klStNr, 4)
                ' Payment objects are sent only for a changed plan that has rows. The version
                ' check then skips sending unless VerCompare against 2015.18.46 returns something
                ' other than "<".
                If finon_Zahlungsplandaten And ZPisNew And Not NODATA Then
                    If VerCompare(SOAP_NTCS.ntcs_NTCSVersion, "2015.18.46") <> "<" Then
                        doLogDbg("Zahlungsplandaten werden gespeichert...",, "Debug", False)
                        Dim MitID As Object = False
                        If SOAP_NTCS.ntcs_login() Then
                            ' The Mitarbeiter lookup runs in its own login session. The payments
                            ' are sent in a second session only if it returned True.
                            MitID = SOAP_NTCS.getMitarbeiter(tmp_klStNr, zu_zahlungsplan_zu_mitarb_bereich)
                            If MitID = False Then
                                TaskFX.setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop")
                            End If
                            SOAP_NTCS.ntcs_logout()
                        End If
                        If MitID = True Then
                            Dim stmp As String() = ZPXML.Split(New String() {vbNewLine}, StringSplitOptions.None)
                            doLogDbg("Anzahl Zahlungsplandaten: " & stmp.Length.ToString,, "Debug", False)
                            ' One slot is reserved per split line. Slots for skipped lines stay
                            ' Nothing while objCnt counts only the filled ones.
                            Dim objZahlungen(stmp.Length) As BMDNTCSSOAP.TBMDGhostZahlungObj
                            Dim objCnt As Integer = 0
                            doLogDbg("Zahlungsplandaten werden zwischengespeichert...",, "Debug", False)
                            For Each stmp_item As String In stmp
                                ' Skips short entries, among them the empty string Split yields
                                ' after the final vbNewLine.
                                If stmp_item.Length > 10 Then
                                    Dim stmp2 As String() = stmp_item.Split(";")
                                    Dim ZPT As New DateTime
                                    Dim ZPB As Boolean = False
                                    ' The text "bereits fällig" in the date column has no date, so
                                    ' it gets DateTime.MinValue and is flagged due. A parsed date
                                    ' is flagged due when it is not later than now.
                                    If stmp2(0) = "bereits fällig" Then
                                        ZPT = DateTime.MinValue
                                        ZPB = True
                                    Else
                                        ZPT = cDate2(stmp2(0))
                                        If ZPT <= Now Then
                                            ZPB = True
                                        End If
                                    End If
                                    ' The amount text goes through makeVal and then getDouble with
                                    ' 0 as the fallback. The remark text goes through n2s.
                                    Dim ZPBR As String = makeVal(stmp2(1))
                                    Dim ZPBT As String = n2s(stmp2(2))
                                    objZahlungen(objCnt) = New BMDNTCSSOAP.TBMDGhostZahlungObj
                                    objZahlungen(objCnt).BereitsFaellig = ZPB
                                    objZahlungen(objCnt).Betrag = getDouble(ZPBR, 0)
                                    objZahlungen(objCnt).Datum = ZPT
                                    objZahlungen(objCnt).Text = ZPBT
                                    ' The office, the reformatted tax number and the finAmt bank
                                    ' data are the same for every payment. The person fields carry
                                    ' whatever SOAP_NTCS holds at this point.
                                    objZahlungen(objCnt).FinanzamtNr = ntcsDST
                                    objZahlungen(objCnt).Steuernummer = stnr.Replace("-", " ")
                                    objZahlungen(objCnt).IBAN = finAmt.IBAN
                                    objZahlungen(objCnt).SWIFT = finAmt.BIC
                                    objZahlungen(objCnt).PerFirmenNr = SOAP_NTCS.PER_FIRMENNR
                                    objZahlungen(objCnt).PersonenID = SOAP_NTCS.PER_PERSONENID
                                    objCnt += 1
                                End If
                            Next
                            doLogDbg("sende Zahlungsplandaten an NTCS...",, "Debug", False)
                            If SOAP_NTCS.ntcs_login() Then
                                If Not SOAP_NTCS.ntcs_setZahlungen(objZahlungen) Then
                                    doLogErr("Bei der Übermittlung der Zahlungsplandaten an NTCS ist ein Fehler aufgetreten!",, , "Debug")
                                End If
                                SOAP_NTCS.ntcs_logout()
                            End If
                        Else
                            doLogErr("Die Zahlungsplandaten konnten nicht erfolgreich an NTCS übermittelt werden!",, , "Debug")
                        End If
                    Else
                        doLogErr("Übermittlung der Zahlungsplandaten an NTCS nicht verfügbar für NTCS-Versionen < 2015.18.46",, , "Debug")
                    End If
                End If
                ' Output is produced when there is an address or tasks are always wanted. A manual
                ' run without an address and without that option produces neither PDF, mail nor
                ' task.
                If eMail.Contains("@") Or zu_zahlungsplan_aufgabe_immer Then
                    'versende email oder aufgabe
                    doLogDbg("Zahlungsplan wird versendet bzw. eine Aufgabe erstellt...",, "Debug", False)
                    ' The Zahlungsplan.htm template is filled by replacing the @@...@@
                    ' placeholders. The same msg becomes both the mail body and the PDF.
                    Dim msg As String = GHFX.getFileTXT(GHFX.getAppPath() & "\Vorlagen\Zahlungsplan.htm", False)
                    msg = GHFX.repli(msg, "@@ZPTABLE@@", ZPTABLE)
                    msg = GHFX.repli(msg, "@@ZPDate@@", Format(Date.Today, "dd.MM.yyyy"))
                    msg = GHFX.repli(msg, "@@FAStNr@@", tmp_klStNr)
                    msg = GHFX.repli(msg, "@@KLName@@", klName)
                    msg = GHFX.repli(msg, "@@FAFA@@", finAmt.FA)
                    msg = GHFX.repli(msg, "@@FABIC@@", finAmt.BIC)
                    msg = GHFX.repli(msg, "@@FAIBAN@@", finAmt.IBAN)
                    msg = GHFX.repli(msg, "@@FABLZ@@", finAmt.BLZ)
                    msg = GHFX.repli(msg, "@@FAKONTO@@", finAmt.KONTO)
                    Dim fssaldo As String = ""
                    If zu_zahlungsplan_abgabenkonto_abrufen Then
                        ' A positive agk_saldo is reported as arrears, a negative one as credit
                        ' shown without its sign, and zero as balance, all in German number
                        ' format. For example, -1234.5 gives "Guthaben von € 1.234,50".
                        Dim fss As String = agk_saldo.ToString("#,0.00", CultureInfo.CreateSpecificCulture("de-DE"))
                        Dim fssaldoText As String = ""
                        If agk_saldo < 0 Then
                            fss = (agk_saldo * -1).ToString("#,0.00", CultureInfo.CreateSpecificCulture("de-DE"))
                            fssaldoText = "Guthaben von € " & fss
                            fssaldo = "das Guthaben € " & fss
                        ElseIf agk_saldo > 0 Then
                            fssaldoText = "Rückstand von € " & fss
                            fssaldo = "der Rückstand  € " & fss
                        Else
                            fssaldoText = "Saldo von € " & fss
                            fssaldo = "der Saldo € " & fss
                        End If
                        msg = GHFX.repli(msg, "@@SALDO@@", fssaldoText)
                        msg = GHFX.repli(msg, "@@SALDOPER@@", Format(agk_saldo_date, "dd.MM.yyyy"))
                    Else
                        ' Without the account query, the balance placeholders are cleared so they
                        ' do not appear literally in the mail.
                        msg = GHFX.repli(msg, "@@SALDO@@", "")
                        msg = GHFX.repli(msg, "@@SALDOPER@@", "")
                    End If
                    Dim subj As String = zu_zahlungsplan_email_betreff
                    subj = GHFX.repli(subj, "@@ZPDate@@", Format(Date.Today, "dd.MM.yyyy"))
                    subj = GHFX.repli(subj, "@@FAStNr@@", stnr)
                    subj = GHFX.repli(subj, "@@KLName@@", klName)
                    Dim flZPName As String = "Zahlungsplan aus FinanzOnline per " & Format(Date.Today, "dd.MM.yyyy") & " (Steuernummer " & stnr.Replace("/", " ") & ").pdf"
                    Dim flRaName As String = "Rückstandsaufgliederung aus FinanzOnline per " & Format(Date.Today, "dd.MM.yyyy") & " (Steuernummer " & stnr.Replace("/", " ") & ").pdf"
                    ' PDFs are written to temp under the application path and deleted at the end
                    ' of this branch.
                    Dim PFad As Object = GHFX.getAppPath & "\temp\"
                    Dim wn As New PDF
                    Dim MSet As String = ""
                    Dim SubYear As String = ""
                    Dim ZPSetT As String = "Zahlungsplan aus FinanzOnline per " & Format(Date.Today, "dd.MM.yyyy") & " (Steuernummer " & stnr & ")"
                    MSet = "Zahlungsplan aus FinanzOnline per " & Format(Date.Today, "dd.MM.yyyy")
                    ' fssaldo exists only when the balance was fetched. It extends the task text
                    ' MSet.
                    If fssaldo <> "" Then
                        MSet &= " - aktuell beträgt " & fssaldo
                    End If
                    SubYear = "(Steuernummer " & stnr & ")"
                    wn.setTitleSubject(ZPSetT)
                    wn.ConvertHtmlToFile(msg, "", PFad & flZPName)
                    'Rückstandsaufgliederung
                    Dim raHtml As String = ""
                    Dim RSetT As String = ""
                    Dim RMSet As String = ""
                    Dim RSubYear As String = ""
                    If RAdoc <> "" Then
                        Dim wn2 As New PDF
                        RSetT = "Rückstandsaufgliederung aus FinanzOnline per " & Format(Date.Today, "dd.MM.yyyy") & " (Steuernummer " & stnr & ")"
                        RMSet = "Rückstandsaufgliederung aus FinanzOnline per " & Format(Date.Today, "dd.MM.yyyy")
                        RSubYear = "(Steuernummer " & stnr & ")"
                        wn2.setTitleSubject(RSetT)
                        raHtml = "<html><head><title>R&uuml;ckstandsaufgliederung</title><style>"
                        raHtml &= "TD.input{padding:5px;margin-left:10px;font-family:Verdana,Geneva,Arial,Helvetica,sans-serif;color:#000;background-color:#d6e6f9;vertical-align:middle;text-align:right;font-size:13px}"
                        raHtml &= "TD.input_links{padding:5px;margin-left:10px;font-family:Verdana,Geneva,Arial,Helvetica,sans-serif;color:#000;background-color:#d6e6f9;vertical-align:bottom;text-align:left;font-size:13px}"
                        raHtml &= "TD.input_center{padding:5px;margin-left:10px;font-family:Verdana,Geneva,Arial,Helvetica,sans-serif;color:#000;background-color:#d6e6f9;vertical-align:bottom;text-align:center;font-size:13px}"
                        raHtml &= ".tabcap{margin-left:10px;font-family:Verdana,Geneva,Arial,Helvetica,sans-serif;font-weight:bold;color:#d6e6f9;background-color:#69c;font-size:13px;font-weight:bold;padding:5px;padding-top:1px;padding-bottom:1px}"
                        raHtml &= "</style></head><body><b>Am " & Format(Date.Today, "dd.MM.yyyy") & " liefert Finanz<i>Online</i> die hier dargestellte Rückstandsaufgliederung:</b><br><br>"
                        ' Removes opening and closing anchor tags but keeps their text, so <a
                        ' href="x">Beleg</a> becomes Beleg before conversion.
                        raHtml &= Regex.Replace(RAdoc, "</?a(|\s+[^>]+)>", String.Empty)
                        raHtml &= "</table><br><br><b>Ein Service von BMDGhost</b></body></html>"
                        wn2.ConvertHtmlToFile(raHtml, "", PFad & flRaName)
                    End If
                    If eMail.Contains("@") Then
                        TaskFX.setTaskStatus(TaskID, "läuft", "Zahlungsplan wird per eMail an " & eMail & " versendet...", "run")
                        ' On success, a status notice listing the client also goes to the fallback
                        ' address, and ZPversendet records the outcome.
                        If sendMail(eMail, subj, msg, , True, getFirmaEMailStr(zu_zahlungsplan_kanzlei_email, finon_firma), True) Then
                            Dim tmp_info As String = stnr & ", " & klName & " (" & eMail & ")"
                            GHFX.sendMail(getFirmaEMailStr(zu_databox_rueckfall_email, finon_firma), "Manueller Zahlungsplan Status", "An folgenden Klienten wurde soeben der Zahlungsplan per eMail versendet:<br><ol>" & tmp_info & "</ol>",, True, getFirmaEMailStr(zu_zahlungsplan_kanzlei_email), False)
                            ZPversendet = "(erfolgreich versendet)"

                            ' With ZP_Versandhinweis, the send result is added to SubYear, which
                            ' is passed to the task created below.
                            If ZP_Versandhinweis Then
                                ZPSetT = ZPSetT & " - (versandt)"
                                SubYear = SubYear & " - (versandt)"
                            End If
                        Else
                            ZPversendet = "(Fehler beim Versand!)"
                            If ZP_Versandhinweis Then
                                ZPSetT = ZPSetT & " - (nicht automatisch versandt)"
                                SubYear = SubYear & " - (nicht automatisch versandt)"
                            End If
                        End If
                    Else
                        doLogDbg("Keine eMailadresse übergeben! Zahlungsplan wird nicht via eMail versendet!",, "Debug", False)
                        If ZP_Versandhinweis Then
                            ZPSetT = ZPSetT & " - (nicht automatisch versandt)"
                            SubYear = SubYear & " - (nicht automatisch versandt)"
                        End If
                    End If
                    ' With an address, a task or document is created only if aufgabe_immer is set.
                    ' Without an address, one is always created.
                    If (zu_zahlungsplan_aufgabe_immer Or Not eMail.Contains("@")) Then
                        If SOAP_NTCS.ntcs_login() Then
                            Dim MitID As Object
                            ' If the payment step already looked up a Mitarbeiter, PER_PERSONENID
                            ' is no longer " " and the lookup is not repeated.
                            If SOAP_NTCS.PER_PERSONENID = " " Then
                                MitID = SOAP_NTCS.getMitarbeiter(tmp_klStNr, zu_zahlungsplan_zu_mitarb_bereich)
                                If MitID = False Then
                                    TaskFX.setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop")
                                End If
                            Else
                                MitID = True
                            End If
                            If MitID = True Then
                                ' The "aufgabe" workflow creates a task with the PDF attached. Any
                                ' other value files the PDF as a document for the current year.
                                If zu_zahlungsplan_workflow = "aufgabe" Then
                                    SOAP_NTCS.ntcs_createAufgabe(MSet, zu_zahlungsplan_aufgabe_kategorienr, 2, sys_aufgabe_erinnerungtage, , , , PFad & flZPName, zu_zahlungsplan_aufgabe_dokkat, , SubYear)
                                Else
                                    MitID = SOAP_NTCS.ntcs_createDokument(MSet,
                                                      PFad & flZPName,
                                                      zu_zahlungsplan_aufgabe_dokkat, Now.Year)
                                End If
                                ' The arrears PDF follows the same workflow choice, but only when
                                ' its HTML was built.
                                If raHtml <> "" Then
                                    doLogDbg("Aufgabe für Rückstandsaufgliederung wird erstellt.",, "Debug", False)
                                    If zu_zahlungsplan_workflow = "aufgabe" Then
                                        SOAP_NTCS.ntcs_createAufgabe(RMSet, zu_zahlungsplan_aufgabe_kategorienr, 2, sys_aufgabe_erinnerungtage, , , , PFad & flRaName, zu_zahlungsplan_aufgabe_dokkat, , RSubYear)
                                    Else
                                        MitID = SOAP_NTCS.ntcs_createDokument(RMSet,
                                                          PFad & flRaName,
                                                          zu_zahlungsplan_aufgabe_dokkat, Now.Year)
                                    End If
                                End If
                            End If
                            SOAP_NTCS.ntcs_logout()
                        End If
                    End If
                    ' The temporary PDFs are removed whether or not sending or filing succeeded.
                    GHFX.delfile(PFad & flZPName)
                    If raHtml <> "" Then GHFX.delfile(PFad & flRaName)
                End If
            Else
                ' Reached when the plan is unchanged on an automatic run, or when a manual run has
                ' data but always-send is off and the hash is unchanged.
                doLogDbg("Zahlungsplan ist unverändert seit letzter Abfrage.",, "Debug", False)
            End If
        End If

        ' Both endings report success. They differ only in whether a new plan was detected.
        If ZPisNew Then
            TaskFX.setTaskStatus(TaskID, "beendet", "FinOn Zahlungsplan erfolgreich beendet.", "success")
        Else
            TaskFX.setTaskStatus(TaskID, "beendet", "FinOn Zahlungsplan erfolgreich beendet. (unverändert)", "success")
        End If
        Return True
    End Function

End Class
