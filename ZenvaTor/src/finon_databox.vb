' Runs the FinOn DataBox retrieval for one company as a status-reporting task. It opens the ntcs
' session and then the FinOn session, posts the DataBox query and checks the result page. It
' downloads the content as a ZIP archive, retrying once, and unpacks the "db_" PDFs into the temp
' folder. Each PDF is analysed and handed to processDataboxItem. PDFs that stay unprocessed are
' mailed to the fallback address and then cleared. TaskID, finon_firma, finon_reqkey, the inet
' response and DataboxCnt are shared state across these steps.
Imports ZenvaTor.BMDGHFX
Imports ZenvaTor.VALNENEXNetFX
Imports ZenvaTor.VALNENEXJobTools
Imports ZenvaTor.VALNENEXDocFX
Imports ZenvaTor.VALNENEXEstFX
Imports ZenvaTor.USPSFX
Imports ZenvaTor.VALNENEXWebEKUFX
Imports Newtonsoft.Json


Partial Public Class FinOn

    ''' <summary>
    ''' Returns True when the query reports no content or when analysis finishes. Every early exit
    ''' returns False, because the result is preset to False before any work starts.
    ''' </summary>
    Public Function finon_Databox()
        ' Reset first so a run that stops early does not leave the previous company's count
        ' visible.
        DataboxCnt = 0
        finon_Databox = False
        taskCount()
        setTaskStatus(TaskID, "läuft", "Prüfe FinOn Login...", "run", "")
        'Earlier attempts if ntcs is already loggedin
        If Not ntcs_login() Then
            setTaskStatus(TaskID, "FEHLER!", "FinOn Databox Fehler.", "stop", "")
            If NTCSnotAvailable Then
                Task_waitForNTCS()
            End If
            Exit Function
        End If

        'Check if logged in
        If Not finon_login() Then
            setTaskStatus(TaskID, "FEHLER!", "FinOn Databox Fehler.", "stop", "")
            ntcs_logout()
            finon_Databox = False
            Exit Function
        End If

        setTaskStatus(TaskID, "läuft", "Lade Databox Abfrage (Firma " & finon_firma & " )...", "run", "")
        ' The "@reqkey@" placeholder in the page path is replaced by the session request key, so
        ' the URL is only valid after finon_login.
        Dim url As Object = finon_base_url & finon_page_databox.Replace("@reqkey@", finon_reqkey)
        Dim status As Object = UCase(zu_databox_abfrage_art)
        Dim datum As String = "neuen Bescheide"
        ' The default query uses the configured status in upper case and leaves the date range
        ' empty.
        Dim realdata As Object = "status=" & status & "&erltyp=B&benid_name=&zrvon=&zrbis=&fastnr=&dateiname=&SUB=Abfragen"
        ' A non-empty start of the period switches to status "G" with zrvon/zrbis filled. This
        ' matches the "gelesene Bescheide" wording used in later status texts; ZRbis is used as it
        ' stands, even if empty.
        If ZRab <> "" Then
            datum = "gelesene Bescheide für Zeitraum " & ZRab & "-" & ZRbis
            doLogDbg("Databox-Abfrage " & datum & " erkannt!", "", "Debug", False)
            status = "G"
            realdata = "status=" & status & "&erltyp=B&benid_name=&zrvon=" & ZRab & "&zrbis=" & ZRbis & "&fastnr=&dateiname=&SUB=Abfragen"

        End If
        ' The query is sent as POST data with finon_postdataAdd appended. A failed request and an
        ' error DIV on a successful response both end the task, but they record different task
        ' error types.
        If Not inet.getURL(url, "", "", "", realdata & finon_postdataAdd, "") Then
            doLogErr("Databox Fehler", "", False, "Debug")
            If inet.httpStatusCode = 401 Then
                output401Error(url)
            End If
            updateTaskError(TaskID, TaskError.Ignored_Error, "")
            setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "Stop", "")
            finon_logout()
            finon_Databox = False
            Exit Function
        Else
            If getFinOnErrorsDIV(False) Then
                setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "Stop", "")
                updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
                finon_logout()
                finon_Databox = False
                Exit Function
            End If
        End If
        setTaskStatus(TaskID, "läuft", "Scanne Databox Abfrageergebnis (Firma " & finon_firma & " )...", "run", "")
        ' The cleaned response is used for message and title checks. The raw response is what gets
        ' saved for debugging.
        Dim data As Object = cleanString(inet.httpResponse, False)
        If sys_debug_html Then
            saveDoc(inet.httpResponse, getAppPath() & "\log\finon_databox_" & finon_firma & "_" & dt2ts(Now) & ".htm")
        End If
        Dim meldungen() As FinOnMeldung = Me.getMeldungen(data)
        For Each meldung As FinOnMeldung In meldungen
            ' An informational message containing "keine Inhalte" means the query is empty. That
            ' counts as success, so the run ends before any download.
            If meldung.Typ = FinOnMeldungTyp.Hinweis And meldung.Meldung.Contains("keine Inhalte") Then
                setTaskStatus(TaskID, "beendet", "Keine " & datum & " gefunden (Firma " & finon_firma & ")!", "success", "")
                finon_Databox = True
                finon_logout()
                finon_Databox = True
                Exit Function
            End If
        Next

        Dim p As New htmlParser
        ' Only a page whose title matches the comma-separated list "DataBox,Inhalt" is accepted.
        ' Any other page is saved with an "_err_" name for inspection.
        If Not InStrings(p.getTitle(data), "DataBox,Inhalt", ",") Then
            saveDoc(inet.httpResponse, getAppPath() & "\log\finon_databox_" & finon_firma & "_err_" & dt2ts(Now) & ".htm")
            doLogErr("Erwartete Inhaltsseite nicht gefunden!", "", False, "Debug")
            updateTaskError(TaskID, TaskError.Extractor_Function_Error, "")
            setTaskStatus(TaskID, "FEHLER!", "Databox Fehler.", "Stop", "")
            finon_logout()
            finon_Databox = False
            Exit Function
        End If

        ' The databox folder below the document base path must be available before anything is
        ' downloaded.
        If Not checkDir(dok_basispfad & "\databox\") Then
            doLogErr("Fehler bei Pfadzugriff!", "", False, "Debug")
            setTaskStatus(TaskID, "FEHLER!", "Fehler bei Pfadzugriff!", "Stop", "")
            updateTaskError(TaskID, TaskError.Extractor_Function_Error, "")
            finon_logout()
            finon_Databox = False
            Exit Function
        End If

        Dim pdfpath As String = getAppPath() & "\temp\databox\"

        ' The ZIP URL is built from the same base URL and request key as the query, so it relies
        ' on the query just made in this session.
        url = finon_base_url & finon_page_databoxZIP.Replace("@reqkey@", finon_reqkey)
        ' One fixed file per company, so each run overwrites the previous download.
        Dim localfile As String = getAppPath() & "\temp\databox_" & finon_firma & ".zip"
        If Not inet.getURL(url, "", "", localfile, "", "") Then
            doLogErr("Fehler bei Databox Inhalten!", "", False, "Debug")
            setTaskStatus(TaskID, "FEHLER!", "Fehler bei Databox Inhalten!", "Stop", "")
            updateTaskError(TaskID, TaskError.Ignored_Error, "")
            'Versuche noch nebenbei abzumelden
            finon_logout()
            Exit Function
        End If
        setTaskStatus(TaskID, "läuft", "Databox heruntergeladen (Firma " & finon_firma & " )...", "run", "")

        ' An archive copy is kept only when a positive retention in days is configured. The
        ' timestamp in the name keeps successive copies apart.
        If zu_databox_archiv_tage > 0 Then
            Dim arch_target As Object = dok_basispfad & "\archiv\databox\" & "databox_" & finon_firma & "_(" & Format(Now, "yyyy-MM-dd_HHmmss") & ").zip"
            doLogDbg("Kopie des Databox-Downloads als " & arch_target & " angelegt.", "", "Debug", False)
            copyFile(localfile, arch_target)
        End If

        Dim ErrorLog As String = ""
        ' A return of zero from unzip counts as an invalid archive. The archive is then downloaded
        ' and unpacked once more, with the same "db_" prefix that later selects the PDFs.
        If unzip(localfile, pdfpath, False, "db_", Nothing, "") = 0 Then
            doLogErr("Ghost konnte keine gültige ZIP Datei empfangen!", "", False, "Debug")
            doLogDbg("Erneuter Downloadversuch des ZIP-Archives...", "", "Debug", False)
            'Noch einmal probieren...
            If Not inet.getURL(url, "", "", localfile, "", "") Then
                doLogErr("Fehler bei Databox Inhalten!", "", False, "Debug")
                setTaskStatus(TaskID, "FEHLER!", "Fehler bei Databox Inhalten!", "Stop", "")
                updateTaskError(TaskID, TaskError.Ignored_Error, "")
                'Versuche noch nebenbei abzumelden
                finon_logout()
                Exit Function
            End If
            setTaskStatus(TaskID, "läuft", "Databox heruntergeladen (Firma " & finon_firma & " )...", "run", "")
            'Versuche noch schnell abzumelden
            finon_logout()

            If zu_databox_archiv_tage > 0 Then
                Dim arch_target As Object = dok_basispfad & "\archiv\databox\" & "databox_" & finon_firma & "_(" & Format(Now, "yyyy-MM-dd_HHmmss") & ").zip"
                doLogDbg("Kopie des Databox-Downloads als " & arch_target & " angelegt.", "", "Debug", False)
                copyFile(localfile, arch_target)
            End If

            If unzip(localfile, pdfpath, False, "db_", Nothing, "") = 0 Then
                doLogErr("Ghost konnte keine gültige ZIP Datei empfangen!", "", False, "Debug")
                setTaskStatus(TaskID, "FEHLER!", "Fehler beim Databox Download!", "Stop", "")
                updateTaskError(TaskID, TaskError.Ignored_Error, "")

                ' When the second download is an HTML page instead of a ZIP, it is renamed to
                ' .htm. Its error text is then extracted for the log and the mail.
                If getFileType(localfile) = "HTML" Then
                    Rename(localfile, localfile & ".htm")
                    localfile &= ".htm"
                    ErrorLog = getFileError(localfile)
                    doLogErr("Fehler bei ZIP-Archiv: " & ErrorLog, "FinOn", False, "Debug")

                End If

                ' The broken download is mailed only when a fallback address is configured. The
                ' file is deleted either way.
                If isvalidSetting(zu_databox_rueckfall_email) Then
                    If (ErrorLog <> "") Then
                        ErrorLog = vbNewLine & "Gefundene Fehlermeldung: " & ErrorLog
                    End If
                    sendMail(getFirmaEMailStr(zu_databox_rueckfall_email, finon_firma), "Fehlerhaftes ZIP-Archiv in FinanzOnline!", "Bei der Erstellung eines ZIP-Archives in FinanzOnline (Databox) wurde ein Fehler festgestellt. Bitte um Kontrolle der Datei im Anhang!" & ErrorLog, localfile, False, "", False)
                End If

                delfile(localfile)
                finon_Databox = False
                Exit Function
            End If
        End If
        finon_logout()

        delfile(localfile)

        ' Only PDFs with the "db_" prefix from the unpack step are analysed. Their count is
        ' published through DataboxCnt.
        Dim files As ArrayList = getFileArray(pdfpath, ".pdf", "db_")
        Dim filecount As Object = files.Count
        Me.DataboxCnt = filecount
        setTaskStatus(TaskID, "läuft", "Analysiere Databox Abfrageergebnis (Firma " & finon_firma & " )...", "run", "")

        Dim fname As String = ""
        Dim i As Object = 0
        Dim dokart As String = "Bescheid"
        For i = 0 To filecount - 1
            Try
                ' An entry becomes empty only after processDataboxItem has handled it. Empty
                ' entries are skipped here and in both later loops.
                If files.Item(i) <> "" Then
                    fname = files.Item(i)
                    Dim bI As New BescheidInfo
                    bI = analyseBescheidPDF(fname, "db_")

                    ' Builds the assignment key from the analysed fields. The tax number is
                    ' formatted with "00_0000000", so for example 123456789 becomes "12_3456789",
                    ' followed by the year and the date as yyyy-MM-dd.
                    Dim zuordnungsname As String = bI.anbringen & "_" & Format(getInt(bI.fastnr, 0), "00_0000000") & "_" & bI.Bezugsjahr & "_" & Format(bI.DatumVom, "yyyy-MM-dd")
                    If sys_debug_html Then
                        doLogDbg("BID:" & zuordnungsname, "DEBUG", "Debug", False)
                    End If

                    'Versuche aus dem PDF die StNr herauszulesen
                    If Not checkStNr(bI.fastnr) Or bI.fastnr = "" Then
                        doLogDbg("Keine FAStNr erkannt - PDF wird dazu analysiert...", "", "Debug", False)
                        Try
                            Dim pdf As New pdftools
                            Dim x As pdftools.PDFProperties = pdf.getPDFProperties(pdfpath & "\" & fname)
                            doLogDbg("Aus der PDF-Datei " & fname & " ausgelesene Details: " & bI.fastnr & ";" _
                                                                                           & x.Betreff & ";" _
                                                                                           & x.Titel & ";" _
                                                                                           & x.TitelInhalt & ";" _
                                                                                           & x.Frist & ";" _
                                                                                           & x.Verf & ";" _
                                                                                           & x.VerfCode.ToString, "", "Debug", False)
                            If Not checkStNr(x.FASTNR) Then
                                doLogDbg("Keine FASTNR erkennt, versuche 2. Detailsanalyse...", "", "Debug", False)
                                x = pdf.getPDFPropertiesSONST(pdfpath & "\" & fname)
                                doLogDbg("Aus der PDF-Datei " & fname & " ausgelesene Details: " & bI.fastnr & ";" _
                                                                                               & x.Betreff & ";" _
                                                                                               & x.Titel & ";" _
                                                                                               & x.TitelInhalt & ";" _
                                                                                               & x.Frist & ";" _
                                                                                               & x.Verf & ";" _
                                                                                               & x.VerfCode.ToString, "", "Debug", False)
                            End If
                            ' A number taken from the PDF replaces the old one only if it is valid
                            ' and found by ntcs_STNRexists. Otherwise the old value stays.
                            If checkStNr(x.FASTNR) And ntcs_STNRexists(x.FASTNR) Then
                                bI.fastnr = x.FASTNR
                            End If
                        Catch ex As Exception
                            doLogErr("Exception:" & ex.Message, "", False, "Debug")
                        End Try
                    End If

                    bI.FilePathname = pdfpath & bI.Filename
                    'Check if valid BID
                    If bI.anbringen = "BINFO" Then
                        doLogDbg("BINFO wird nicht über den Databoxtask verarbeitet.", "", "Debug", False)
                        Continue For
                    End If
                    If bI.anbringen <> "error" Then 'Bescheid ist gelesen und vorhanden!
                        bI.Name = getVMSFASTNRName(bI.fastnr)

                        ' A successfully processed PDF is deleted and its entry blanked. That
                        ' keeps it out of the unassigned list built below.
                        If processDataboxItem(bI) Then
                            delfile(pdfpath & files.Item(i))
                            files.Item(i) = ""
                        End If
                    Else
                        doLogErr(dokart & " kann nicht zugeordnet werden: {" & fname & "}", "", False, "Debug")
                    End If
                End If
            Catch ex As Exception
                doLogErr("Array i:" & i & " mf:" & filecount & "; " & ex.Message, "", True, "Debug")
                doLogErr("Exception:" & ex.Message, "", False, "Debug")
            End Try
        Next
        ' The ntcs session stays open through the loop above and is closed only once every file
        ' has been analysed.
        ntcs_logout()

        Dim fcnt = False
        Dim sendfiles As New ArrayList
        For j As Integer = 0 To filecount - 1
            If files.Item(j) <> "" Then
                ' Cover letters, recognised by "Begleit" in the file name regardless of case, are
                ' included only when collecting them is switched on.
                If (zu_databox_begleitbriefe_abholen = True) Or InStr(files.Item(j), "Begleit", CompareMethod.Text) = 0 Then
                    Dim tmp As Object = pdfpath & files.Item(j)
                    sendfiles.Add(tmp)
                    fcnt = True
                End If
            End If
        Next
        ' The unassigned PDFs are cleared only after a successful mail. Without a valid fallback
        ' address, or if sending fails, they stay in the temp folder.
        If fcnt Then
            If isvalidSetting(zu_databox_rueckfall_email) Then
                If zu_databox_begleitbriefe_abholen = True Then
                    doLogDbg("Begleitbriefe abholen = EIN.", "", "Debug", False)
                End If

                If sendMail(getFirmaEMailStr(zu_databox_rueckfall_email, finon_firma), "DATABOX: Bescheid(e) konnte(n) nicht zugeordnet werden!", "Achtung! Bitte überprüfen Sie die/den angehängen Bescheid(e), diese(r) konnte(n) keiner Steuernummer zugeordnet werden!.", sendfiles, False, "", False) Then
                    'Dokumente löschen
                    cleanupOldFiles(0, pdfpath, ".pdf", False, "db_", True)

                    Dim bI As New BescheidInfo 'Reset von bI
                    For j As Integer = 0 To filecount - 1
                        If files.Item(j) <> "" Then
                            bI = analyseBescheidPDF(files.Item(j), "db_")
                            Dim zuordnungsname As String = bI.anbringen & "_" & Format(getInt(bI.fastnr, 0), "00_0000000") & "_" & bI.Bezugsjahr & "_" & Format(bI.DatumVom, "yyyy-MM-dd")

                            ' The remaining entries are recorded under their assignment key
                            ' through checkBeschMD5 with True.
                            checkBeschMD5("BESCH", zuordnungsname, True)
                        End If
                    Next
                End If

            End If
        Else
            ' With nothing left to mail, every "db_" PDF in the temp folder is removed.
            cleanupOldFiles(0, pdfpath, ".pdf", False, "db_", True)
        End If

        setTaskStatus(TaskID, "beendet", "Databox Abfrage erfolgreich analysiert.", "success", "")
        finon_Databox = True

    End Function
End Class
