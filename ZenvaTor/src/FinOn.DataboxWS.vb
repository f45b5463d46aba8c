' Downloads documents from the FinOn Databox web service for one company and hands each one on,
' either to processDataboxItem or, for "SONSTST" PDFs, to NTCS deadline, task or document calls
' with a fallback e-mail. The function first logs into NTCS and the FinOn web service and computes
' a query window of at most seven days that reaches no further back than 31 days. It then lists
' the entries and filters them by type, status and message kind. Each accepted entry is saved as a
' "dbws_" file in the temp folder and deleted once it has been handled, so whatever "dbws_" PDFs
' remain at the end are mailed as unprocessed and their IDs recorded. BescheidID keys passed to
' checkBeschMD5 keep handled documents from being processed twice.
Imports System.Net
Imports System.Web.Services.Protocols

Partial Public Class FinOn

#Region "Databox Functions"

    ''' <summary>
    ''' Returns True when the list call returns 0 and the loop finishes without an exception;
    ''' failures of single entries do not change the result. binfonly switches to the BINFO mode:
    ''' only message entries with anbringen "BINFO" are fetched, regardless of status, and the
    ''' window continues from the last saved BINFO query.
    ''' </summary>
    Public Function finon_Databox_WS(binfonly As Boolean) As Boolean

        Dim bolret As Boolean = False
        ' DataboxCnt counts the entries accepted for download in this run; it is reset here and
        ' incremented once per accepted entry before its download.
        DataboxCnt = 0
        taskCount()

        TaskFX.setTaskStatus(TaskID, "läuft", "Prüfe FinOn Webservice-Login...", "run", "")

        ' Exit Function returns the default False; no web service call is made on this path.
        If checkDir(dok_basispfad & "\databox\") = False Then
            doLogErr("Fehler bei Pfadzugriff!", "", False, "Debug")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "Fehler bei Pfadzugriff!", "stop", "")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, "")
            finon_logout()
            Exit Function
        End If

        ' NTCS must be reachable before anything else; on failure the task waits for NTCS and is
        ' given a new start time through taskSetNewStartzeit.
        If Not SOAP_NTCS.ntcs_login() Then
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "NTCS ist nicht erreichbar.", "stop", "")
            TaskFX.Task_waitForNTCS()
            TaskFX.taskSetNewStartzeit(TaskID, 1, 0)
            Return False
        End If

        ' The FinOn login must succeed because getDatabox and getDataboxEntry below pass
        ' ws_SessionID; on failure the NTCS session opened above is closed again.
        If Not finon_login_ws() Then
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Databox Fehler.", "stop", "")
            SOAP_NTCS.ntcs_logout()
            Exit Function
        End If

        ' The default window ends finon_databox_offsettage days before now and starts seven days
        ' before that. For example, offset 2 gives now-9 days to now-2 days.
        Dim dtToDate As DateTime = DateAdd(DateInterval.Day, -finon_databox_offsettage, Now)
        Dim dtFromDate As DateTime = DateAdd(DateInterval.Day, -(finon_databox_offsettage + 7), Now)

        ' Kept as Object because it is compared with the Object from IIf in the loop. "A" accepts
        ' every entry; otherwise it must equal the letter derived from Post.status ("G" for status
        ' "1", else "U").
        Dim strAbfrageArt As Object = UCase(zu_databox_abfrage_art)
        Dim strInfoText As String = "neuen Bescheide"

        ' A manual period in ZRab/ZRbis replaces the default window and forces "G", unless BINFO
        ' mode later sets "A". Both strings are read as ddMMyyyy: characters 1-2 are the day, 3-4
        ' the month and 5-8 the year; other shapes cannot be converted into a DateTime.
        If ZRab <> "" Then
            strInfoText = "gelesene Inhalte für Zeitraum " & ZRab & "-" & ZRbis
            doLogDbg("Databox-Abfrage " & strInfoText & " erkannt!", "", "Debug", False)
            strAbfrageArt = "G"
            dtFromDate = New DateTime(Mid(ZRab, 5, 4), Mid(ZRab, 3, 2), Mid(ZRab, 1, 2))
            dtToDate = New DateTime(Mid(ZRbis, 5, 4), Mid(ZRbis, 3, 2), Mid(ZRbis, 1, 2))
        End If

        ' The window has two limits: the start may lie at most 31 days back, and the span may be
        ' at most 7 days. A manual period of ten days fails the second check. Both failure paths
        ' close both sessions and return False.
        If DateDiff(DateInterval.Day, dtFromDate, Now) > 31 Then
            doLogErr("Zustelldatum von >Heute-31 Tage!", "", False, "Debug")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Databox Fehler.", "stop", "")
            finon_logout_ws()
            SOAP_NTCS.ntcs_logout()
            Exit Function
        ElseIf DateDiff(DateInterval.Day, dtFromDate, dtToDate) > 7 Then
            doLogErr("Zustelldatum bis > von+7 Tage!", "", False, "Debug")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Databox Fehler.", "stop", "")
            finon_logout_ws()
            SOAP_NTCS.ntcs_logout()
            Exit Function
        End If

        Dim strBINFO As String = ""
        If binfonly Then strBINFO = "BINFO "

        TaskFX.setTaskStatus(TaskID, "läuft", "Lade Databox " & strBINFO & "(Firma " & finon_firma & " )...", "run", "")

        Dim strAnbringen As Object = "Bescheid"
        Dim strFilter As Object = ""
        ' These are the entry types accepted by erltyp. "M" is added only when messages are
        ' configured or in BINFO mode, and even then an "M" entry passes only if its anbringen is
        ' listed in strHideMitteilungen.
        Dim strDatTypen As String = "B,EU,I,SS"

        If zu_databox_mitteilungen Or binfonly Then
            strDatTypen &= ",M"
        End If

        Dim strDatArray As String() = Split(strDatTypen, ",")
        Dim strHideMitteilungen As String = hide_finon_mitteilungen
        Dim blnManualZR As Boolean = False

        ' In BINFO mode without a manual period, the window continues from the last saved query
        ' time, but only when that time lies outside the default window. The start becomes that
        ' time, clamped to now-31 days, and the end is start+7 days, capped at now. With offset 0,
        ' a last query 20 days ago gives now-20 to now-13; one 40 days ago gives now-31 to now-24.
        If binfonly Then
            If ZRab = "" Then
                Dim strLastQuery As String = dbGHOST.getSetting("hide_sys_lastBINFOQuery_" & finon_firma, "0", False, "s", "")
                If strLastQuery <> "0" Then
                    Dim dtLastQuery As DateTime = cDate2(strLastQuery)
                    If dtLastQuery < dtFromDate Or dtLastQuery > dtToDate Then
                        dtFromDate = dtLastQuery
                        Dim dtMinDate As DateTime = DateAdd(DateInterval.Day, -31, Now)
                        If dtFromDate < dtMinDate Then
                            doLogDbg("Zeitraumkorrektur (letzte Abfrage) von " & dtFromDate.ToString & " zu " & dtMinDate.ToString, "", "Debug", False)
                            dtFromDate = dtMinDate
                        End If
                        dtToDate = DateAdd(DateInterval.Day, 7, dtFromDate)
                        If dtToDate > Now Then dtToDate = Now
                    End If
                End If
            Else
                ' blnManualZR later makes BINFO entries be processed even when their content has
                ' been seen before.
                blnManualZR = True
            End If
            ' "A" ignores the status, the service is queried with filter "M", and only "BINFO"
            ' messages pass the message check.
            strAbfrageArt = "A"
            strFilter = "M"
            strHideMitteilungen = "BINFO"
        End If

        Dim strHideArray As String() = Split(strHideMitteilungen, ",")

        doLogDbg("Databox-Abfrage Art: " & strAbfrageArt & ", von:" & dtFromDate.ToString & ", bis:" & dtToDate.ToString, "", "Debug", False)

        ' Downloads land in the application's temp\databox folder. The "dbws_" prefix given to
        ' every file there is what the leftover scan at the end relies on.
        Dim localPath As String = getAppPath() & "\temp\databox\"
        checkDir(localPath)

        Try
            Dim finError As String = ""
            Dim IDFX As Integer = 0

            ' This sets TLS 1.2 for the whole process, not just for this client, before the first
            ' service call.
            System.Net.ServicePointManager.Expect100Continue = True
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim allPosts As FinOn_Databox.databoxListEntry()
            Dim Post As FinOn_Databox.databoxListEntry

            Dim client As New FinOn_Databox.databoxServicePortClient()
            ' Gives the client binding a two-minute send timeout for the list and entry downloads.
            client.Endpoint.Binding.SendTimeout = New TimeSpan(0, 2, 0)
            Dim blnIgnore As Boolean

            ' A return value of 0 is treated as success; otherwise finError holds the service
            ' message. allPosts is checked for Nothing before the loop.
            IDFX = client.getDatabox(
            finon_Teilnehmer,
            finon_Benutzer_ws,
            ws_SessionID,
            strFilter,
            dtFromDate,
            dtToDate,
            finError,
            allPosts)


            If IDFX = 0 Then

                'loop thru all entries
                If Not allPosts Is Nothing Then

                    TaskFX.setTaskStatus(TaskID, "läuft", "Analysiere Databox (Firma " & finon_firma & " )...", "run", "")

                    For Each Post In allPosts
                        blnIgnore = False
                        Dim strSatzAbgeholt As Object = IIf(Post.status = "1", "G", "U")

                        ' BINFO entries belong only to the BINFO run; in the general run they are
                        ' marked as ignored and never downloaded.
                        If Post.anbringen = "BINFO" And Not binfonly Then
                            doLogDbg("BINFO wird nicht über den generellen Databoxtask verarbeitet.", "", "Debug", False)
                            blnIgnore = True
                        End If

                        ' An entry is downloaded only when all of these hold: it is not ignored,
                        ' its erltyp is in strDatArray, the query type is "A" or equals
                        ' strSatzAbgeholt, and, for "M" entries, its anbringen is in strHideArray.
                        ' With the setting "U" and Post.status "1", strSatzAbgeholt is "G", so the
                        ' entry is only logged as not fetched.
                        If Not blnIgnore And Array.IndexOf(strDatArray, Post.erltyp) > -1 And (strAbfrageArt = "A" Or strAbfrageArt = strSatzAbgeholt) And (Post.erltyp <> "M" Or (Post.erltyp = "M" And Array.IndexOf(strHideArray, Post.anbringen) > -1)) Then

                            Dim strEntryID = Post.applkey
                            Dim strEntryFileart = Post.fileart

                            ' The file stays in the temp folder until a successful hand-off
                            ' deletes it; anything left over is reported after the loop.
                            Dim localFilename As String = localPath & "dbws_" & saveFilename(Post.filebez)
                            doLogDbg("Eintrag wird abgeholt...(" & strEntryID & ", " & strEntryFileart & ")", "", "Debug", False)
                            doLogDbg("WSInfo: " & Post.anbringen & ";" & Post.applkey & ";" & Post.datbesch & ";" & Post.erltyp & ";" & Post.fileart & ";" & Post.filebez & ";" & Post.name & ";" & Post.status & ";" & Post.stnr & ";" & Post.ts_zust & ";" & Post.zrbis & ";" & Post.zrvon, "WSInfo", "Debug", False)

                            DataboxCnt += 1
                            Dim strB64Document As String = ""
                            Dim strBackupFilename As String = ""


                            ' Any exception from the entry download becomes IDFX = -1, so it takes
                            ' the same failure branch as a non-zero service result.
                            Try

                                IDFX = client.getDataboxEntry(
                                finon_Teilnehmer,
                                finon_Benutzer_ws,
                                ws_SessionID,
                                strEntryID,
                                finError,
                                strB64Document)

                            Catch ex As Exception
                                IDFX = -1
                            End Try

                            If IDFX = 0 Then

                                doLogDbg("Databox-Download wird gespeichert als " & localFilename & "...", "", "Debug", False)
                                ' The document arrives Base64-encoded and is decoded into
                                ' localFilename.
                                saveB64file(strB64Document, localFilename)

                                ' With archiving enabled, a timestamped copy goes to the archive
                                ' folder under dok_basispfad. That copy is deleted again only when
                                ' the entry turns out to be an already recorded ID.
                                If zu_databox_archiv_tage > 0 Then
                                    strBackupFilename = dok_basispfad & "\archiv\databox\" & finon_firma & "_(" & Format(Now, "yyyy-MM-dd_HHmmss") & ")-" & saveFilename(Post.filebez)
                                    doLogDbg("Kopie des Databox-Downloads als " & strBackupFilename & " angelegt.", "", "Debug", False)
                                    copyFile(localFilename, strBackupFilename)
                                End If


                                ' CDate on ts_zust and datbesch follows the current culture. A
                                ' value it cannot convert ends the whole loop in the outer Catch.
                                Dim objAuftrag As New BescheidInfo

                                objAuftrag.Art = Post.erltyp
                                objAuftrag.anbringen = Post.anbringen
                                objAuftrag.Zustelldatum = CDate(Post.ts_zust)
                                objAuftrag.DatumVom = CDate(Post.datbesch)
                                objAuftrag.Bezugsjahr = n2s(Post.zrvon)
                                objAuftrag.Filename = "dbws_" & saveFilename(Post.filebez)
                                objAuftrag.OrgFilename = saveFilename(Post.filebez)
                                objAuftrag.FilePathname = localFilename
                                objAuftrag.fastnr = fmtFAStNr(Post.stnr)

                                ' BescheidID is the key for checkBeschMD5. It joins anbringen, the
                                ' numeric tax number formatted as "00_0000000" (123456789 becomes
                                ' 12_3456789), Bezugsjahr and DatumVom. It is rebuilt after each
                                ' step that may change fastnr or Bezugsjahr.
                                Dim BescheidID As String = objAuftrag.anbringen & "_" & Format(getInt(objAuftrag.fastnr, 0), "00_0000000") & "_" & objAuftrag.Bezugsjahr & "_" & Format(objAuftrag.DatumVom, "yyyy-MM-dd")

                                Dim myFristText As String = ""

                                ' SONSTST PDFs are routed here rather than through
                                ' processDataboxItem. The PDF text supplies the deadline, title
                                ' and procedure and, where needed, the tax number and year.
                                If objAuftrag.anbringen = "SONSTST" And strEntryFileart = "PDF" Then

                                    Dim myPP As New pdftools
                                    Dim myPDFProps As pdftools.PDFProperties

                                    myPDFProps = myPP.getPDFPropertiesSONST(localFilename)

                                    ' The deadline text is passed on only when this is enabled and
                                    ' the text is longer than 10 characters; it is cut to 4255
                                    ' characters.
                                    If zu_databox_fristtext And myPDFProps.Fristtext.Length > 10 Then
                                        myFristText = Left(myPDFProps.Fristtext, 4255)
                                    End If

                                    ' Without a reference year, the current year is used, or four
                                    ' characters of the deadline string from position 6 when a
                                    ' deadline was found. In this case, if no deadline was found,
                                    ' the delivery date becomes the deadline, so the "frist"
                                    ' checks below see a non-empty Frist.
                                    If objAuftrag.Bezugsjahr = "" Then

                                        objAuftrag.Bezugsjahr = Year(Now())
                                        'Bezugsjahr ist nicht im Betreff vorhanden 

                                        If myPDFProps.Frist <> "" Then

                                            doLogDbg("PDF-Inhalt: Frist bis zum " & myPDFProps.Frist & ", Bezugsjahr abgeändert!", "", "Debug", False)
                                            objAuftrag.Bezugsjahr = SubStr(myPDFProps.Frist, 6, 4)

                                        End If
                                        If myPDFProps.Frist = "" Then myPDFProps.Frist = objAuftrag.Zustelldatum.ToString
                                    End If

                                    ' An invalid or empty tax number from the service is replaced
                                    ' by the one read from the PDF, which then feeds the rebuilt
                                    ' BescheidID.
                                    If Not checkStNr(objAuftrag.fastnr) Or objAuftrag.fastnr = "" Then
                                        objAuftrag.fastnr = myPDFProps.FASTNR
                                    End If

                                    BescheidID = objAuftrag.anbringen & "_" & Format(getInt(objAuftrag.fastnr, 0), "00_0000000") & "_" & objAuftrag.Bezugsjahr & "_" & Format(objAuftrag.DatumVom, "yyyy-MM-dd")

                                    doLogDbg("PDF-Analyse: FAStNr:" & myPDFProps.FASTNR & ", Betreff: " & myPDFProps.Betreff & ", Titel: " & myPDFProps.Titel & "Titel-Inhalt:" & myPDFProps.TitelInhalt & ", Frist:" & myPDFProps.Frist & ", Verf:" & myPDFProps.Verf & ", VerfCode:" & myPDFProps.VerfCode.ToString, "", "Debug", False)

                                    ' With the check enabled, an already recorded ID removes the
                                    ' download and its archive copy and skips the entry.
                                    If zu_databox_pruefung_abgeholt And checkBeschMD5("BESCH", BescheidID, False) Then

                                        'Bescheid (inkl. Vorschrft,Rkti) von uns bereits abgeholt und bearbeitet -> überspringen

                                        delfile(localFilename)
                                        If strBackupFilename = "" = False Then delfile(strBackupFilename)

                                        Continue For
                                    End If

                                    ' Requests for completion are recognised by VerfCode 29 or by
                                    ' "Ersuchen um Erg" in the procedure or title fields. This
                                    ' branch has no Continue For, so the entry goes on to the
                                    ' shared path below. There, a recorded ID makes the duplicate
                                    ' check delete the file; otherwise the entry also reaches
                                    ' processDataboxItem.
                                    If myPDFProps.VerfCode = 29 Or myPDFProps.Verf.Contains("Ersuchen um Erg") Or myPDFProps.Titel.Contains("Ersuchen um Erg") Or myPDFProps.TitelInhalt.Contains("Ersuchen um Erg") Then

                                        ' Only when getMitarbeiter's result equals True is a
                                        ' deadline created (workflow "frist" with a deadline) or
                                        ' else a task; a truthy result then records the ID.
                                        Dim moVOBer As Object = getMitarbeiter(objAuftrag.fastnr, zu_databox_zu_mitarb_bereich_VO, False)

                                        If moVOBer = True Then

                                            If zu_databox_SONST_workflow = "frist" And myPDFProps.Frist <> "" Then
                                                moVOBer = VALNENEX_add_Frist(getVMSFASTNRDST(objAuftrag.FAStNr), "FA", objAuftrag.Bezugsjahr, zu_databox_VO_fristart, "Ersuchen um Ergänzung für " & objAuftrag.fastnr, 1, localFilename, zu_databox_VO_dokkat, objAuftrag.Zustelldatum, zu_databox_VO_frist_erinnerungtage, myFristText, myPDFProps.Frist)
                                            Else
                                                moVOBer = ntcs_createAufgabe("Ersuchen um Ergänzung für " & objAuftrag.fastnr, zu_databox_VO_aufgabe_kategorienr, 2, zu_databox_VO_aufgabe_erinnerungtage, "GR", 1, 500, localFilename, zu_databox_VO_dokkat, "Ersuchen um Ergänzung für " & objAuftrag.fastnr, "", False)
                                            End If
                                            If CBool(moVOBer) Then checkBeschMD5("BESCH", BescheidID, True)

                                        End If

                                        ' The fallback mail is sent when the VO address setting is
                                        ' valid and either mails are always wanted or the result
                                        ' so far equals False. The recipient is the tax number's
                                        ' address, or else the company address, and a sent mail
                                        ' also records the ID.
                                        If isvalidSetting(zu_databox_VO_rueckfall_email) And (zu_databox_rueckfall_immer = True Or moVOBer = False) Then

                                            Dim strVOMailTo As String = getStNreMail(objAuftrag.fastnr)

                                            If strVOMailTo = "" Then strVOMailTo = getFirmaEMailStr(zu_databox_VO_rueckfall_email, finon_firma)

                                            moVOBer = sendMail(strVOMailTo, "Ersuchen um Ergänzung für " & objAuftrag.fastnr, "Ersuchen um Ergänzung für " & objAuftrag.fastnr & " vom " & objAuftrag.DatumVom & " im Anhang." & vbNewLine & ntcs_errormsg, localFilename, False, "", False)
                                            If CBool(moVOBer) Then checkBeschMD5("BESCH", BescheidID, True)
                                        End If

                                    ElseIf myPDFProps.TitelInhalt.Contains("Bescheid") Then

                                    Else

                                        ' Covers every other SONSTST document; titles containing
                                        ' "Bescheid" fall through to the shared path instead. The
                                        ' subject comes from the procedure name when VerfCode is
                                        ' positive, otherwise from the title content, otherwise a
                                        ' generic text.
                                        Dim SONSTST_ComputerDoks_Betreff As String = "Sonstiges Schriftstück für " & objAuftrag.fastnr
                                        If CInt(myPDFProps.VerfCode) > 0 And myPDFProps.Verf <> "" Then
                                            SONSTST_ComputerDoks_Betreff = myPDFProps.Verf & " für " & objAuftrag.fastnr
                                        Else
                                            If Not myPDFProps.TitelInhalt = "" Then SONSTST_ComputerDoks_Betreff = myPDFProps.TitelInhalt & " für " & objAuftrag.fastnr
                                        End If

                                        Dim SONSTST_ComputerDoks_Response As Object = getMitarbeiter(objAuftrag.fastnr, zu_databox_zu_mitarb_bereich_SONST, False)

                                        If SONSTST_ComputerDoks_Response = True Then
                                            ' Workflow "frist" with a deadline creates a deadline;
                                            ' "aufgabe", or "frist" without a deadline, creates a
                                            ' task; any other setting files a plain document.
                                            If zu_databox_SONST_workflow = "frist" And myPDFProps.Frist <> "" Then

                                                SONSTST_ComputerDoks_Response = VALNENEX_add_Frist(getVMSFASTNRDST(objAuftrag.FAStNr), "FA", objAuftrag.Bezugsjahr, zu_databox_SONST_fristart, SONSTST_ComputerDoks_Betreff, 1, localFilename, zu_databox_SONST_dokkat, objAuftrag.Zustelldatum, zu_databox_SONST_frist_erinnerungtage, myFristText, myPDFProps.Frist)

                                            ElseIf zu_databox_SONST_workflow = "aufgabe" Or (zu_databox_SONST_workflow = "frist" And myPDFProps.Frist = "") Then
                                                SONSTST_ComputerDoks_Response = ntcs_createAufgabe(SONSTST_ComputerDoks_Betreff, zu_databox_SONST_aufgabe_kategorienr, 2, zu_databox_SONST_aufgabe_erinnerungtage, "GR", 1, 500, localFilename, zu_databox_SONST_dokkat, SONSTST_ComputerDoks_Betreff, "", False)
                                            Else
                                                SONSTST_ComputerDoks_Response = ntcs_createDokument(SONSTST_ComputerDoks_Betreff, localFilename, zu_databox_SONST_dokkat, objAuftrag.Bezugsjahr, Postkennzeichen.KeinPoststück, Nothing, False, "")
                                            End If
                                            If CBool(SONSTST_ComputerDoks_Response) Then checkBeschMD5("BESCH", BescheidID, True)

                                        End If

                                        ' Uses the same fallback-mail rule as for completion
                                        ' requests, but with the SONST address setting.
                                        If isvalidSetting(zu_databox_SONST_rueckfall_email) And (zu_databox_rueckfall_immer = True Or SONSTST_ComputerDoks_Response = False) Then

                                            Dim strMailTo As String = getStNreMail(objAuftrag.fastnr)

                                            If strMailTo = "" Then strMailTo = getFirmaEMailStr(zu_databox_SONST_rueckfall_email, finon_firma)

                                            SONSTST_ComputerDoks_Response = sendMail(strMailTo, SONSTST_ComputerDoks_Betreff, SONSTST_ComputerDoks_Betreff & " im Anhang." & vbNewLine & ntcs_errormsg, localFilename, False, "", False)
                                            If CBool(SONSTST_ComputerDoks_Response) Then checkBeschMD5("BESCH", BescheidID, True)
                                        End If

                                        ' The local file is deleted whatever the outcome and the
                                        ' entry is skipped, so these documents never appear in the
                                        ' leftover mail; the archive copy stays.
                                        delfile(localFilename)

                                        Continue For

                                    End If

                                Else

                                    ' For all other types, a missing or invalid tax number is
                                    ' taken from the file content.
                                    If Not checkStNr(objAuftrag.fastnr) Or objAuftrag.fastnr = "" Then

                                        If strEntryFileart = "PDF" Then
                                            doLogDbg("Keine FAStNr vorhanden - PDF wird dazu analysiert...", "", "Debug", False)

                                            Try
                                                Dim myPDFTools As New pdftools
                                                Dim myFASTNRSETS As New List(Of pdftools.FASTNRSET)

                                                ' "Abgabenkontonummer" is searched first, and
                                                ' "Steuernummer" only if that search returned no
                                                ' candidate. The first candidate known to NTCS wins;
                                                ' if none is known, fastnr keeps the last candidate
                                                ' tried. Exceptions are logged, and the entry
                                                ' continues with whatever fastnr holds.
                                                myFASTNRSETS = myPDFTools.getFASTNRfromPDF(localFilename, "Abgabenkontonummer")
                                                If myFASTNRSETS.Count > 0 Then
                                                    For Each myFastNrSet In myFASTNRSETS
                                                        objAuftrag.fastnr = myFastNrSet.fastnr
                                                        If ntcs_STNRexists(objAuftrag.fastnr) Then
                                                            doLogDbg("Aus der PDF-Datei " & localFilename & " ausgelesene (Abgabenkontonummer) FAStNr: " & objAuftrag.fastnr, "", "Debug", False)
                                                            Exit For
                                                        End If

                                                    Next
                                                Else
                                                    myFASTNRSETS = myPDFTools.getFASTNRfromPDF(localFilename, "Steuernummer")
                                                    If myFASTNRSETS.Count > 0 Then
                                                        For Each myFastNrSet In myFASTNRSETS
                                                            objAuftrag.fastnr = myFastNrSet.fastnr
                                                            If ntcs_STNRexists(objAuftrag.fastnr) Then
                                                                doLogDbg("Aus der PDF-Datei " & localFilename & " ausgelesene (Steuernummer) FAStNr: " & objAuftrag.fastnr, "", "Debug", False)
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                                End If

                                            Catch ex As Exception
                                                doLogErr("Exception:" & ex.Message, "", False, "Debug")
                                            End Try

                                        ElseIf strEntryFileart = "xml" Then
                                            doLogDbg("Keine FAStNr vorhanden - XML wird dazu analysiert...", "", "Debug", False)
                                            ' The number found in the XML text is kept even when
                                            ' NTCS does not know it; only the log line depends on
                                            ' ntcs_STNRexists. fileart is compared
                                            ' case-sensitively with "PDF" and "xml".
                                            objAuftrag.fastnr = getXMLFaStNr(getFileTXT(localFilename, False))
                                            If ntcs_STNRexists(objAuftrag.fastnr) Then doLogDbg("Aus der XML-Datei " & localFilename & " ausgelesene FAStNr: " & objAuftrag.fastnr, "", "Debug", False)
                                        End If

                                    End If

                                End If


                                ' Rebuilt here because fastnr may have changed in the steps above.
                                BescheidID = objAuftrag.anbringen & "_" & Format(getInt(objAuftrag.fastnr, 0), "00_0000000") & "_" & objAuftrag.Bezugsjahr & "_" & Format(objAuftrag.DatumVom, "yyyy-MM-dd")
                                doLogDbg("Bescheidinfo: " & objAuftrag.Bezugsjahr & ";" & objAuftrag.DatumVom & ";" & objAuftrag.fastnr & ";" & objAuftrag.anbringen & ";" & objAuftrag.Zustelldatum, "", "Debug", False)

                                ' BINFO is excluded from this check because it is matched by
                                ' document content further down.
                                If zu_databox_pruefung_abgeholt And objAuftrag.anbringen <> "BINFO" And checkBeschMD5("BESCH", BescheidID, False) Then

                                    'Bescheid (inkl. Vorschrft,Rkti) von uns bereits abgeholt und bearbeitet -> überspringen

                                    delfile(localFilename)
                                    If Not strBackupFilename = "" Then delfile(strBackupFilename)

                                    Continue For
                                End If


                                If objAuftrag.anbringen = "BINFO" Then

                                    If binfonly Then
                                        ' BINFO entries are matched by hashing the Base64 document
                                        ' itself through checkSaveMD5, not by BescheidID.
                                        Dim _BINFO_BESCH_exists As Boolean = checkSaveMD5("BINFO", strB64Document, 365)

                                        ' With a manual period, every BINFO is processed even if
                                        ' seen before. finon_BINFO_DataboxPA_checkExisting is
                                        ' forced to True for the call and restored to its saved
                                        ' value right after it.
                                        If blnManualZR Then

                                            Dim blnSavedChk As Boolean = finon_BINFO_DataboxPA_checkExisting

                                            If blnSavedChk = False Then
                                                ' temporary disable is needed....
                                                finon_BINFO_DataboxPA_checkExisting = True

                                                doLogDbg("BINFO Databox p.a. check existing - temporary override...", "", "Debug", False)


                                            End If

                                            Dim BINFO_BESCH_Mode As String = "neu"
                                            If _BINFO_BESCH_exists Then BINFO_BESCH_Mode = "erneut"

                                            doLogDbg("BINFO " & objAuftrag.Filename & " wird " & BINFO_BESCH_Mode & " verarbeitet...", "", "Debug", False)

                                            objAuftrag.Name = Post.name

                                            ' The file is deleted only when processDataboxItem
                                            ' reports success; otherwise it stays and, as a PDF,
                                            ' is included in the leftover mail.
                                            If processDataboxItem(objAuftrag) Then delfile(localFilename)

                                            finon_BINFO_DataboxPA_checkExisting = blnSavedChk
                                        Else

                                            If _BINFO_BESCH_exists = False Then
                                                doLogDbg("BINFO " & objAuftrag.Filename & " wird verarbeitet...", "", "Debug", False)

                                                objAuftrag.Name = Post.name


                                                If processDataboxItem(objAuftrag) Then delfile(localFilename)
                                            Else
                                                doLogDbg("BINFO " & objAuftrag.Filename & " wurde bereits verarbeitet.", "", "Debug", False)
                                                ' A BINFO whose content was already seen is simply
                                                ' removed.
                                                delfile(localFilename)

                                            End If

                                        End If

                                    Else

                                        ' Outside BINFO mode, the download is discarded without
                                        ' processing.
                                        doLogDbg("BINFO wird nicht über den generellen Databoxtask verarbeitet.", "", "Debug", False)
                                        delfile(localFilename)
                                    End If


                                Else

                                    ' Entries with an anbringen go to processDataboxItem, and the
                                    ' file is deleted only on success.
                                    If Not objAuftrag.anbringen = "" Then

                                        objAuftrag.Name = Post.name
                                        If processDataboxItem(objAuftrag) Then delfile(localFilename)

                                    Else

                                        ' An entry without anbringen cannot be assigned. It is
                                        ' mailed when a fallback address is set, and only a sent
                                        ' mail records the ID and deletes the file.
                                        doLogErr(strAnbringen & " kann nicht zugeordnet werden: {" & objAuftrag.Filename & "}", "", False, "Debug")

                                        If isvalidSetting(zu_databox_rueckfall_email) Then

                                            If zu_databox_begleitbriefe_abholen = True Then
                                                doLogDbg("Begleitbriefe abholen = EIN.", "", "Debug", False)
                                            End If


                                            Dim strMailTo As String = getStNreMail(objAuftrag.fastnr)

                                            If strMailTo = "" Then strMailTo = getFirmaEMailStr(zu_databox_rueckfall_email, finon_firma)

                                            If sendMail(strMailTo, "DATABOX: Bescheid konnte nicht zugeordnet werden!", "Achtung! Bitte überprüfen Sie den angehängen Bescheid, dieser konnte nicht erfolgreich zugeordnet werden.", localFilename, False, "", False) Then
                                                checkBeschMD5("BESCH", BescheidID, True)
                                                delfile(localFilename)
                                            End If

                                        End If

                                    End If

                                End If

                            Else

                                ' When the download fails, a notice goes out without an
                                ' attachment, and no ID is recorded for this entry.
                                doLogErr("Fehler beim Abholen des Eintrages: " & finError, "", False, "Debug")

                                If isvalidSetting(zu_databox_rueckfall_email) Then

                                    Dim strMailTo As String = getStNreMail(Post.stnr)

                                    If strMailTo = "" Then strMailTo = getFirmaEMailStr(zu_databox_rueckfall_email, finon_firma)

                                    sendMail(strMailTo, "DATABOX: Bescheid konnte nicht erfolgreich abgeholt werden!", "Achtung! Bitte überprüfen Sie den Bescheid (" & Post.anbringen & "," & Post.datbesch & "," & Post.name & ") in der Databox, da dieser Aufgrund eines Problems nicht erfolgreich abgeholt werden konnte.", "", False, "", False)


                                End If

                            End If

                        Else
                            doLogDbg("Eintrag nicht abgeholt: Databox-Gelesen-Status=" & Post.status & ", GS=" & strSatzAbgeholt & ", Abfrageart=" & strAbfrageArt & ", Setting=" & zu_databox_abfrage_art, "", "Debug", False)
                            doLogDbg("WSInfo: " & Post.anbringen _
                                             & ";" & Post.applkey _
                                             & ";" & Post.datbesch _
                                             & ";" & Post.erltyp _
                                             & ";" & Post.fileart _
                                             & ";" & Post.filebez _
                                             & ";" & Post.name _
                                             & ";" & Post.status _
                                             & ";" & Post.stnr _
                                             & ";" & Post.ts_zust _
                                             & ";" & Post.zrbis _
                                             & ";" & Post.zrvon, "WSInfo", "Debug", False)


                        End If

                    Next

                Else

                    TaskFX.setTaskStatus(TaskID, "beendet", "Keine " & strInfoText & " gefunden (Firma " & finon_firma & ")!", "success", "")

                End If

                ' Success means the list was retrieved and looped through; the outcomes of single
                ' entries do not affect it.
                bolret = True

                ' The end of the window is stored as "dd.MM.yyyy HH:mm" and read back with cDate2
                ' at the start of the next BINFO run, so both sides must keep matching formats;
                ' seconds are dropped.
                If binfonly Then dbGHOST.saveSetting("hide_sys_lastBINFOQuery_" & finon_firma, Format(dtToDate, "dd.MM.yyyy HH:mm"))

            Else

                ' A non-zero list result logs finError and returns False.
                doLogErr(finError, "", False, "Debug")
                bolret = False
                TaskFX.setTaskStatus(TaskID, "beendet", "Databox Abfrage erfolgreich analysiert.", "success", "")

            End If

        Catch ex As SoapException

            ' SOAP faults are translated from the fault detail through getDataboxWSErrorCode;
            ' bolret stays False.
            doLogDbg("SOAPException: " & ex.Message, "", "Debug", False)
            doLogErr(getDataboxWSErrorCode(ex.Detail.InnerText), "", False, "Debug")

        Catch ex As Exception

            Dim exMSG As String = ex.Message

            ' A "text/html" message means an HTML page came back instead of SOAP. Maintenance
            ' pages are recognised by "Wartungsarbeiten"; any other page is saved as an .htm file
            ' under log.
            If exMSG.Contains("text/html") Then
                If exMSG.Contains("Wartungsarbeiten") Then
                    doLogErr("FinOn ist derzeit wegen Wartungsarbeiten nicht erreichbar.", "", False, "Debug")
                Else
                    doLogErr("Unbekannter Fehler beim Aufruf der Databox.", "", False, "Debug")
                    saveDoc(exMSG, getAppPath() & "\log\finon_databoxWS_" & finon_firma & "_Fehler_" & dt2ts(Now) & ".htm")
                End If
            Else
                doLogErr("Exception:" & ex.Message, "", False, "Debug")
            End If

        End Try

        ' The web service session is closed on every path that reached the Try.
        finon_logout_ws()

        Dim myDoks As System.Collections.ArrayList
        Dim myDokCnt As Integer
        Dim blnFilesFound As Boolean = False

        Dim strfileBackup As New System.Collections.ArrayList()

        ' Any dbws_ PDF still in the temp folder was not handled successfully, in this run or an
        ' earlier one whose files were not cleared. Names containing "Begleit" (case-insensitive)
        ' are left out of the mail unless fetching cover letters is enabled.
        myDoks = getFileArray(localPath, ".pdf", "dbws_")
        myDokCnt = myDoks.Count

        Dim myCC As Integer = 0

        For myCC = 0 To myDokCnt - 1
            If Not myDoks(myCC) = "" Then
                If zu_databox_begleitbriefe_abholen = True Or InStr(myDoks(myCC), "Begleit", CompareMethod.Text) = 0 Then
                    Dim localFN = localPath & myDoks(myCC)
                    strfileBackup.Add(localFN)
                    blnFilesFound = True

                End If
            End If
        Next

        ' Only a sent mail clears the folder and records each leftover's ID through
        ' analyseBescheidPDF, so those documents are not processed again. Without a valid fallback
        ' address, or when the mail fails, the files stay and are collected again by the next run.
        If blnFilesFound Then

            If isvalidSetting(zu_databox_rueckfall_email) Then

                If zu_databox_begleitbriefe_abholen = True Then
                    doLogDbg("Begleitbriefe abholen = EIN.", "", "Debug", False)
                End If


                If sendMail(getFirmaEMailStr(zu_databox_rueckfall_email, finon_firma), "DATABOX: Bescheid(e) konnte(n) nicht verarbeitet werden!", "Achtung! Bitte überprüfen Sie die/den angehängen Bescheid(e), diese(r) konnte(n) nicht erfolgreich verarbeitet werden!", strfileBackup, False, "", False) Then

                    ' Called with the same folder, extension and prefix as the scan above.
                    cleanupOldFiles(0, localPath, ".pdf", False, "dbws_", True)


                    Dim objAuftrag As New BescheidInfo

                    For myCC = 0 To myDokCnt - 1
                        If Not myDoks(myCC) = "" Then
                            objAuftrag = analyseBescheidPDF(myDoks(myCC), "dbws_")

                            Dim BescheidID As String = objAuftrag.anbringen & "_" & Format(getInt(objAuftrag.fastnr, 0), "00_0000000") & "_" & objAuftrag.Bezugsjahr & "_" & Format(objAuftrag.DatumVom, "yyyy-MM-dd")

                            checkBeschMD5("BESCH", BescheidID, True)

                        End If
                    Next
                End If

            End If
        Else
            ' With nothing to report, any remaining dbws_ PDFs, such as excluded cover letters,
            ' are cleared.
            cleanupOldFiles(0, localPath, ".pdf", False, "dbws_", True)
        End If


        ' Closes the NTCS session opened at the start, after all NTCS calls of this run.
        ntcs_logout()

        ' The final status reads as success on every path that gets here; bolret carries the
        ' actual outcome to the caller.
        TaskFX.setTaskStatus(TaskID, "beendet", "Databox Abfrage erfolgreich analysiert.", "success", "")

        Return bolret
    End Function
#End Region

End Class
