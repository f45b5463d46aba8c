' Queries the FinanzOnline DataBox for notices on behalf of the firm, downloads the result as a
' ZIP, unpacks its PDFs and routes each one to NTCS as a deadline for the responsible staff member
' and/or by e-mail. Control runs from two logins (ntcs_login, then finon_login), through the query
' page and its checks, then the ZIP download with one retry, finon_logout, per-PDF routing over
' SOAP_NTCS, and finally SOAP_NTCS logout. FileTabX is the shared work list: a routed PDF has its
' entry set to "", so the entries still filled afterwards are the notices that were not routed.
' The leftovers are mailed together to the fallback address.
Imports HtmlAgilityPack
Imports System.Web
Imports ZenvaTor.TaskFX
Imports System.Net

Partial Public Class FinOn
    ''' <summary>
    ''' Returns True when the query succeeded or FinOn reported no content, and False on any login,
    ''' page, path or ZIP failure; DataboxCnt gets the number of unpacked PDFs.
    ''' </summary>
    Function finon_Databox_PA() As Object
        Dim finon_html_source As String
        Dim post_data As String
        Dim INFO_url As String
        Dim LSTYPStr As String
        Dim HTML_cleaned As String
        Dim Pagetitle As String
        Dim ZIPPageURL As String
        Dim databoxPath As String
        Dim databoxZipFN As String
        Dim dbDir As String
        Dim unzipStatus As Object
        Dim FileTabX As ArrayList
        Dim FileCnt As Object
        Dim CurrFile As String = ""
        Dim tempZIPZieldat As Object
        Dim ZIPOnlinePDF As Object
        Dim benResult As Object
        Dim myAbrufZeitraum As String
        Dim myBescheidInfo As FinOn.BescheidInfo
        Dim myTmpStr As String
        Dim vms_fa_uid As Object
        Dim vms_fa_dienststelle As Object
        Dim hinweistext As String
        Dim ZIPDateiname As String = ""
        Dim sendMailOk As Object
        Dim ZIPErrMessage As String = ""
        Dim StBeraterEMail As String
        Dim item As FinOnMeldung
        Dim ALLMailPDFs As ArrayList
        Dim i As Integer

        ' Reset first so that every early exit reports zero PDFs.
        DataboxCnt = 0
        finon_Databox_PA = False
        taskCount()

        setTaskStatus(TaskID, "läuft", "Prüfe FinOn Login...", "run")
        hinweistext = "neuen Bescheide"

        ' NTCS is logged in before FinOn, so a FinOn login failure has to log out of NTCS again.
        If Not ntcs_login() Then
            setTaskStatus(TaskID, "FEHLER!", "FinOn Databox p.a. Fehler.", "stop")
            finon_Databox_PA = False
            Exit Function
        End If

        If Not finon_login() Then
            setTaskStatus(TaskID, "FEHLER!", "FinOn Databox p.a. Fehler.", "stop")
            SOAP_NTCS.ntcs_logout()
            finon_Databox_PA = False
            Exit Function
        End If

        ' The configured query type becomes the status field of the form post; empty zrvon/zrbis
        ' send the query without a date range.
        LSTYPStr = UCase(zu_databox_abfrage_art)

        Dim hp As New htmlParser
        post_data = "status=" & LSTYPStr & "&erltyp=BN&benid_name=" & HttpUtility.UrlEncode(finon_Benutzer) & "&zrvon=&zrbis=&fastnr=&dateiname=&SUB=Abfragen"

        ' A set ZRab turns the query into status "G" over ZRab–ZRbis and changes hinweistext,
        ' which then appears in the "nothing found" message.
        If Not ZRab = "" Then
            hinweistext = "gelesene Bescheide für Zeitraum " & ZRab & "-" & ZRbis
            doLogDbg("Databox p.a. Abfrage " & hinweistext & " erkannt!", "", "Debug")
            LSTYPStr = "G"
            post_data = "status=" & LSTYPStr & "&erltyp=BN&benid_name=" & HttpUtility.UrlEncode(finon_Benutzer) & "&zrvon=" & ZRab & "&zrbis=" & ZRbis & "&fastnr=&dateiname=&SUB=Abfragen"
            setTaskStatus(TaskID, "läuft", "Lade Databox p.a. Abfrage (gelesen," & ZRab & "-" & ZRbis & ", Firma " & finon_firma & " )...", "run")
        Else
            setTaskStatus(TaskID, "läuft", "Lade Databox p.a. Abfrage (Firma " & finon_firma & " )...", "run")
        End If

        ' The DataBox page URL carries the session request key in place of @reqkey@, and
        ' finon_postdataAdd is appended to the form data.
        INFO_url = finon_base_url & finon_page_databox.Replace("@reqkey@", finon_reqkey)
        If Not inet.getURL(INFO_url, "", "", "", post_data & finon_postdataAdd, "") Then
            doLogErr("Databox p.a. Fehler")
            ' A 401 answer gets its own report before the general FinOn error handling.
            If inet.httpStatusCode = HttpStatusCode.Unauthorized Then
                output401Error(INFO_url)
            End If
            updateTaskError(TaskID, TaskErrors.ErrorFinOn)
            setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "Stop")
            finon_logout()
            finon_Databox_PA = False
            Exit Function
        End If

        ' An error block on the returned page counts as failure even though the HTTP request
        ' itself succeeded.
        If getFinOnErrorsDIV(False) Then
            setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "Stop")
            updateTaskError(TaskID, TaskErrors.ErrorFinOn)
            finon_logout()
            finon_Databox_PA = False
            Exit Function
        End If

        setTaskStatus(TaskID, "läuft", "Scanne Databox p.a. Abfrageergebnis (Firma " & finon_firma & " )...", "run")
        finon_html_source = inet.httpResponse
        HTML_cleaned = cleanString(finon_html_source, False)

        If sys_debug_html Then
            saveDoc(inet.httpResponse, getAppPath() & "\log\finon_databox_pa_" & finon_firma & "_" & dt2ts(Now) & ".htm")
        End If

        ' A hint message containing "keine Inhalte" means the query found nothing; this ends the
        ' run as a success with DataboxCnt still 0.
        For Each item In getMeldungen(HTML_cleaned)
            If item.Typ = FinOnMeldungTyp.Hinweis And item.Meldung.Contains("keine Inhalte") Then
                setTaskStatus(TaskID, "beendet", "Keine " & hinweistext & " gefunden (Firma " & finon_firma & ")!", "success")
                finon_Databox_PA = True
                finon_logout()
                finon_Databox_PA = True
                Exit Function
            End If
        Next

        Pagetitle = hp.getTitle(HTML_cleaned)
        ' Only a page whose title matches "DataBox" or "Inhalt" from the comma list is accepted;
        ' any other page is saved with an _err_ name for inspection.
        If Not InStrings(Pagetitle, "DataBox,Inhalt", ",") Then
            saveDoc(inet.httpResponse, getAppPath() & "\log\finon_databox_pa_" & finon_firma & "_err_" & dt2ts(Now) & ".htm")

            doLogErr("Erwartete Inhaltsseite nicht gefunden!")
            updateTaskError(TaskID, TaskErrors.ErrorOther)
            setTaskStatus(TaskID, "FEHLER!", "Databox  p.a. Fehler.", "Stop")
            finon_logout()
            finon_Databox_PA = False
            Exit Function
        End If

        databoxPath = dok_basispfad & "\databox\"

        If Not checkDir(databoxPath) Then
            doLogErr("Fehler bei Pfadzugriff! {" & databoxPath & "}")
            setTaskStatus(TaskID, "FEHLER!", "Fehler bei Pfadzugriff!", "Stop")
            updateTaskError(TaskID, TaskErrors.ErrorOther)
            finon_logout()
            finon_Databox_PA = False
            Exit Function
        End If
        ' The target folder is emptied, so it holds only the notices copied in this run.
        emptyDir(databoxPath)

        ' The ZIP page is requested without form data, right after the query above in the same
        ' FinOn session.
        ZIPPageURL = finon_base_url & finon_page_databoxZIP.Replace("@reqkey@", finon_reqkey)

        databoxZipFN = getAppPath() & "\temp\databox_pa_" & finon_firma & ".zip"

        If Not inet.getURL(ZIPPageURL, "", "", databoxZipFN, "", "") Then
            doLogErr("Fehler bei Databox p.a. Inhalten!")
            setTaskStatus(TaskID, "FEHLER!", "Fehler bei Databox p.a. Inhalten!", "Stop")
            updateTaskError(TaskID, TaskErrors.ErrorFinOn)
            finon_logout()
            finon_Databox_PA = False
            Exit Function
        End If


        setTaskStatus(TaskID, "läuft", "Databox p.a. heruntergeladen (Firma " & finon_firma & " )...", "run")
        ' With archive days above zero, a timestamped copy of the raw ZIP is kept under
        ' archiv\databox before it is unpacked and deleted.
        If zu_databox_archiv_tage > 0 Then
            Dim BackupDBZIP = dok_basispfad & "\archiv\databox\databox_pa_" & finon_firma & " (" & Format(Now, "yyyy-MM-dd_HHmmss") & ").zip"
            doLogDbg("Kopie des Databox-Downloads als " & BackupDBZIP & " angelegt.")
            copyFile(databoxZipFN, BackupDBZIP)
        End If

        ZIPErrMessage = ""
        dbDir = getAppPath() & "\temp\databox\"
        ' Unpacked files get the prefix "dbpa_". A status of 0 means the file was not a usable
        ' ZIP, which leads to exactly one new download and a second unzip.
        unzipStatus = unzip(databoxZipFN, dbDir, False, "dbpa_")
        If unzipStatus = 0 Then
            doLogErr("Ghost konnte keine gültige ZIP Datei empfangen!")
            doLogDbg("Erneuter Downloadversuch des ZIP-Archives...")
            If Not inet.getURL(ZIPPageURL, "", "", databoxZipFN, "", "") Then
                doLogErr("Fehler bei Databox p.a. Inhalten!")
                setTaskStatus(TaskID, "FEHLER!", "Fehler bei Databox p.a. Inhalten!", "Stop")
                updateTaskError(TaskID, TaskErrors.ErrorFinOn)
                finon_logout()
                finon_Databox_PA = False
                Exit Function
            End If
            ' On the retry path FinOn is logged out here, before the second unzip is checked.
            finon_logout()
            setTaskStatus(TaskID, "läuft", "Databox p.a. heruntergeladen (Firma " & finon_firma & " )...", "run")
            If zu_databox_archiv_tage > 0 Then
                Dim BackupDBZIP = dok_basispfad & "\archiv\databox\databox_pa_" & finon_firma & " (" & Format(Now, "yyyy-MM-dd_HHmmss") & ").zip"
                doLogDbg("Kopie des Databox-Downloads als " & BackupDBZIP & " angelegt.")
                copyFile(databoxZipFN, BackupDBZIP)
            End If
            unzipStatus = unzip(databoxZipFN, dbDir, False, "dbpa_")
            If unzipStatus = 0 Then

                doLogErr("Ghost konnte keine gültige ZIP Datei empfangen!")
                setTaskStatus(TaskID, "FEHLER!", "Fehler beim Databox P.A. Download!", "Stop")
                updateTaskError(TaskID, TaskErrors.ErrorFinOn)
                ' When the server sent an HTML page instead of a ZIP, it is renamed to .htm and
                ' its error text is extracted, so the fallback mail can quote it and attach a
                ' readable file.
                If getFileType(databoxZipFN) = "HTML" Then
                    Rename(databoxZipFN, databoxZipFN & ".htm")
                    databoxZipFN = databoxZipFN & ".htm"
                    ZIPErrMessage = getFileError(databoxZipFN)
                    doLogErr("Fehler bei ZIP-Archiv: " & ZIPErrMessage, "FinOn")
                End If
                If isvalidSetting(zu_databox_rueckfall_email) Then
                    If ZIPErrMessage <> "" Then
                        ZIPErrMessage = vbNewLine & "Gefundene Fehlermeldung: " & ZIPErrMessage
                    End If
                    sendMail(getFirmaEMailStr(zu_databox_rueckfall_email, finon_firma), "Fehlerhaftes ZIP-Archiv in FinanzOnline!", "Bei der Erstellung eines ZIP-Archives in FinanzOnline (Databox P.A.) wurde ein Fehler festgestellt. Bitte um Kontrolle der Datei im Anhang!" & ZIPErrMessage, databoxZipFN, False)
                End If
                ' The bad download is deleted whether or not a mail went out.
                delfile(databoxZipFN)
                finon_Databox_PA = False
                Exit Function
            End If
        End If

        finon_logout()


        ' After a successful unzip only the extracted PDFs in dbDir are needed.
        delfile(databoxZipFN)

        ' The work list holds the names of the dbpa_ PDFs in dbDir; its count fixes the bounds of
        ' both loops below.
        FileTabX = getFileArray(dbDir, ".pdf", "dbpa_")

        FileCnt = FileTabX.Count
        DataboxCnt = FileCnt

        setTaskStatus(TaskID, "läuft", "Analysiere Databox p.a. Abfrageergebnis (Firma " & finon_firma & " )...", "run")

        CurrFile = ""

        Try
            ' An exception inside this loop ends it. Entries not yet reached stay filled and are
            ' treated as unassigned further down.
            For i = 0 To FileCnt - 1
                If FileTabX(i) <> "" Then
                    CurrFile = FileTabX(i)

                    ' The copy in the DataBox folder is named from the temp file name passed
                    ' through SubStr with 5, the length of the "dbpa_" prefix.
                    tempZIPZieldat = databoxPath & StringExtensions.SubStr(CurrFile, 5)
                    myBescheidInfo = New FinOn.BescheidInfo

                    myBescheidInfo = analyseBescheidPDF(CurrFile, "dbpa_")
                    ' analyseBescheidPDF signals an unidentifiable notice with anbringen "error".
                    ' Such a file is logged, stays in the list and ends up in the fallback mail.
                    If Not myBescheidInfo.anbringen = "error" Then
                        ' The key passed to checkBeschMD5 is built from anbringen, the formatted
                        ' tax number, the reference year and the notice date. For example, fastnr
                        ' 123456789 is formatted with "00_0000000" as "12_3456789".
                        ZIPOnlinePDF = myBescheidInfo.anbringen & "_" & Format(getInt(myBescheidInfo.fastnr, 0), "00_0000000") & "_" & myBescheidInfo.Bezugsjahr & "_" & Format(myBescheidInfo.DatumVom, "yyyy-MM-dd")
                        If sys_debug_html Then doLogDbg("BID:" & ZIPOnlinePDF, "DEBUG")
                        ' The notice date serves as delivery date, which is passed to the deadline
                        ' below.
                        myBescheidInfo.Zustelldatum = myBescheidInfo.DatumVom


                        copyFile(dbDir & CurrFile, tempZIPZieldat)

                        getVMSFASTNRName(myBescheidInfo.fastnr)
                        hinweistext = "Bescheid " & myBescheidInfo.anbringen & " " & myBescheidInfo.Bezugsjahr & getBescheidName(myBescheidInfo)
                        If zu_databox_bescheid_namensinfo = "pa" Then
                            hinweistext = hinweistext & " (P.A.)"
                        End If

                        ' Cover letters (BEGLEIT) are routed only when fetching them is switched
                        ' on; otherwise they stay in the list.
                        If myBescheidInfo.anbringen <> "BEGLEIT" Or (zu_databox_begleitbriefe_abholen = True) Then
                            myTmpStr = myBescheidInfo.fastnr
                            ' The first two characters of the tax number are the office part, and
                            ' the rest is formatted with sys_steuernummer_format.
                            vms_fa_dienststelle = Left(myTmpStr, 2)
                            ' The % signs of the format are swapped for * before Format and back
                            ' afterwards, because Format would treat % as a percent scaling of the
                            ' number. "FA" in the format is replaced by the two office characters.
                            vms_fa_uid = Replace(sys_steuernummer_format, "%", "*")
                            vms_fa_uid = Replace(Replace(Format(Val(Mid(myTmpStr, 3)), vms_fa_uid), "FA", vms_fa_dienststelle), "*", "%")
                            ' The office value above is replaced by the one looked up from the
                            ' full tax number, and this lookup is what the deadline uses.
                            vms_fa_dienststelle = getVMSFASTNRDST(myTmpStr)
                            ' The staff area used for the lookup depends on the notice type:
                            ' anbringen starting "90a", UIDNG/UIDB, or the default area for all
                            ' others.
                            If Left(myBescheidInfo.anbringen, 3) = "90a" Then
                                benResult = SOAP_NTCS.getMitarbeiter(myTmpStr, zu_databox_zu_mitarb_bereich_p90, False)
                            ElseIf myBescheidInfo.anbringen = "UIDNG" Or myBescheidInfo.anbringen = "UIDB" Then
                                benResult = SOAP_NTCS.getMitarbeiter(myTmpStr, zu_databox_zu_mitarb_bereich_iSv, False)
                            Else
                                benResult = SOAP_NTCS.getMitarbeiter(myTmpStr, zu_databox_zu_mitarb_bereich, False)
                            End If
                            If myBescheidInfo.anbringen = "ENDG" Then
                                hinweistext = "Endgültigerklärung gem. § 200 (2) BAO Bescheid " & myBescheidInfo.anbringen & " " & myBescheidInfo.Bezugsjahr & getBescheidName(myBescheidInfo)
                            End If

                            ' Nothing is done for this PDF unless a staff member was found or a
                            ' fallback address is configured.
                            If isvalidSetting(zu_databox_rueckfall_email) Or benResult = True Then
                                If benResult = True Then
                                    myAbrufZeitraum = ""
                                    If zu_databox_bescheid_bescheidinfonotiz = True Then
                                        myAbrufZeitraum = loadXMLBescheidInfoNotiz(myBescheidInfo)
                                    End If
                                    ' benResult now holds whether the deadline with the attached
                                    ' PDF was created, so the mail check below can react to a
                                    ' failed deadline.
                                    benResult = SOAP_NTCS.VALNENEX_add_Frist(vms_fa_dienststelle, "FA", myBescheidInfo.Bezugsjahr, zu_databox_fristart, hinweistext, 1, tempZIPZieldat, zu_databox_frist_dokkat, myBescheidInfo.Zustelldatum, sys_frist_erinnerungtage, myAbrufZeitraum, Nothing)
                                    If benResult Then
                                        ' The notice key is marked through checkBeschMD5 as soon
                                        ' as one delivery succeeds, whether deadline or mail.
                                        checkBeschMD5("BESCH", ZIPOnlinePDF, True)
                                    End If
                                End If

                                ' A mail goes out when the deadline failed, no staff member was
                                ' found, or mailing is set to always. The recipient is the
                                ' tax-number-specific address, or else the firm's fallback
                                ' address.
                                If isvalidSetting(zu_databox_rueckfall_email) And (zu_databox_rueckfall_immer = True Or benResult = False) Then
                                    StBeraterEMail = getStNreMail(myBescheidInfo.fastnr)
                                    If StBeraterEMail = "" Then
                                        StBeraterEMail = getFirmaEMailStr(zu_databox_rueckfall_email, finon_firma)
                                    End If
                                    ' ntcs_errormsg is added to the body, so a deadline failure is
                                    ' visible to the recipient.
                                    benResult = sendMail(StBeraterEMail, hinweistext, hinweistext & " im Anhang." & vbNewLine & ntcs_errormsg, tempZIPZieldat, False)
                                    If benResult Then
                                        checkBeschMD5("BESCH", ZIPOnlinePDF, True)
                                    End If
                                End If

                            End If

                            ' The last delivery result decides the outcome: with "always mail" on,
                            ' a created deadline followed by a failed mail leaves the PDF in the
                            ' list.
                            If benResult Then
                                delfile(dbDir & CurrFile)
                                FileTabX(i) = ""
                            End If
                        Else
                            doLogDbg("Begleitbrief - Abholen deaktiviert! (" & FileTabX(i) & ")")
                        End If
                    Else
                        doLogErr("Bescheid kann nicht zugeordnet werden: {" & FileTabX(i) & "}")
                    End If
                End If

            Next

        Catch ex As Exception
            ' The loop index and file count are logged, which identifies the PDF that raised the
            ' exception.
            doLogErr("Exception:" & ex.Message)
            doLogErr("Array i:" & (i) & " mf:" & (FileCnt) & "; " & ex.Message, "", True)
        End Try


        ' NTCS stays logged in through the loop because the staff lookups and deadlines call
        ' SOAP_NTCS.
        SOAP_NTCS.ntcs_logout()

        ' The flag is set for any leftover PDF that is collected for the mail, not only for cover
        ' letters.
        Dim hatBegleitbriefe As Boolean = False
        ALLMailPDFs = New ArrayList
        For i = 0 To FileCnt - 1
            If Not FileTabX(i) = "" Then
                ' Leftovers whose name contains "Begleit" (case-insensitive) are left out of the
                ' mail unless cover letters are fetched.
                If zu_databox_begleitbriefe_abholen = True Or InStr(FileTabX(i), "Begleit", vbTextCompare) = 0 Then

                    ZIPDateiname = getAppPath() & "\temp\databox\" & FileTabX(i)
                    ALLMailPDFs.Add(ZIPDateiname)
                    hatBegleitbriefe = True
                End If
            End If
        Next
        If hatBegleitbriefe = True Then
            If isvalidSetting(zu_databox_rueckfall_email) Then
                If zu_databox_begleitbriefe_abholen = True Then
                    doLogDbg("Begleitbriefe abholen = EIN.")
                End If
                ' All leftovers go out in one mail with every PDF attached.
                sendMailOk = sendMail(getFirmaEMailStr(zu_databox_rueckfall_email, finon_firma), "DATABOX p.a.: Bescheid(e) konnte(n) nicht zugeordnet werden!", "Achtung! Bitte überprüfen Sie die/den angehängen Bescheid(e), diese(r) konnte(n) keiner Steuernummer zugeordnet werden!.", ALLMailPDFs, False)
                If sendMailOk = True Then
                    ' The temp PDFs are cleaned up only after the mail was accepted, so unsent
                    ' notices stay in dbDir.
                    cleanupOldFiles(0, dbDir, ".pdf", False, "dbpa_", True)
                    myBescheidInfo = New FinOn.BescheidInfo
                    ' Each leftover is analysed again to rebuild its key and mark it through
                    ' checkBeschMD5. This includes entries that were excluded from the mail.
                    For i = 0 To FileCnt - 1
                        If Not FileTabX(i) = "" Then
                            myBescheidInfo = analyseBescheidPDF(FileTabX(i), "dbpa_")
                            ZIPOnlinePDF = myBescheidInfo.anbringen & "_" & Format(getInt(myBescheidInfo.fastnr, 0), "00_0000000") & "_" & myBescheidInfo.Bezugsjahr & "_" & Format(myBescheidInfo.DatumVom, "yyyy-MM-dd")
                            checkBeschMD5("BESCH", ZIPOnlinePDF, True)
                        End If
                    Next
                End If

            End If

        Else
            ' With no leftovers collected, the dbpa_ PDFs in the temp folder are cleaned up
            ' directly.
            cleanupOldFiles(0, dbDir, ".pdf", False, "dbpa_", True)
        End If


        ' The run is reported as a success even when the loop stopped on an exception or the
        ' leftover mail failed.
        setTaskStatus(TaskID, "beendet", "Databox p.a. Abfrage erfolgreich analysiert.", "success")

        finon_Databox_PA = True
    End Function
End Class
