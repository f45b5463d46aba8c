' Pulls the mandate list from the FinOn databox, checks it against the local vollmachtsspiegel
' table and pushes changes through the ntcs_* calls. The flow is: optional FinOn login, then a
' databox query; if the databox is still empty, the task is rescheduled. Otherwise the ZIP is
' downloaded, optionally archived, and unzipped, with one retry. Its first XML file is streamed,
' and each BERFREQUB17 element closes one mandate record. Table rows left unmarked are reported,
' then deleted. State is shared through class fields such as TaskID, finon_reqkey, eMailBody and
' the inet client's last response, so every step reads the response of the HTTP call just before
' it.
Imports System.Xml
Imports ZenvaTor.BMDNTCSSOAP

Partial Public Class FinOn

    ''' <summary>
    ''' Returns True when the run finished or the task was rescheduled to try again, and False on
    ''' every error path. With direkt True the FinOn login and the rescheduling are both skipped, so
    ''' the caller must supply a valid finon_reqkey.
    ''' </summary>
    Function finon_VMSpiegel_Databox_check(Optional ByVal direkt As Boolean = False)
        Dim quietMode As Boolean = False
        If quelle = "sys" Then 'Vom Modul Taskplaner aufgerufen -> quietMode!
            quietMode = True
            doLogDbg("quiet Mode aktiviert", "", "Debug", False)
        End If
        ' eMailBody is a class field that collects one line per removed mandate; it is reset here
        ' so text from an earlier run is not sent again.
        eMailBody = ""
        ' Delivery addresses from the XML are stored at the index given by their ZUSTNR17 value (0
        ' to 99). Slot 0 is a placeholder with Nr -1, so the loop at 340 neither resets its key
        ' nor sends it.
        Dim ZustellAdressen(99) As Zustelladresse
        ZustellAdressen(0) = New Zustelladresse
        ZustellAdressen(0).Nr = -1

        Dim ZustellNr As Integer = 0

        ' Default result, kept for every Exit Function below that does not set it again.
        finon_VMSpiegel_Databox_check = False
        If direkt = False Then
            setTaskStatus(TaskID, "läuft", "Prüfe FinOn Login...", "run", "")
            If Not finon_login() Then
                setTaskStatus(TaskID, "FEHLER!", "FinOn VMSpiegel Databox Fehler.", "stop", "")
                Exit Function
            End If
        End If

        setTaskStatus(TaskID, "läuft", "Lade Databox Abfrage (Firma " & finon_firma & " )...", "run", "")
        'Aktuellen Status abrufen:
        Dim target As Object = finon_base_url & finon_page_databox.Replace("@reqkey@", finon_reqkey)

        ' POST body for the databox query: fixed filter fields, an empty date range and file name,
        ' and the URL-encoded user name. finon_postdataAdd is appended when the request is sent.
        Dim reqdata As Object = "status=U" & _
         "&erltyp=KL" & _
        "&benid_name=" & System.Web.HttpUtility.UrlEncode(finon_Benutzer) & _
         "&zrvon=" & _
         "&zrbis=" & _
         "&fastnr=" & _
         "&dateiname=" & _
         "&SUB=Abfragen"


        ' On failure, a 401 response is reported first by output401Error; the task is then marked
        ' as a FinOn error and the session is closed.
        If inet.getURL(target, "", "", "", reqdata & finon_postdataAdd, "") = False Then
            If inet.httpStatusCode = System.Net.HttpStatusCode.Unauthorized Then output401Error(target)
            doLogErr("Databox Fehler", "", False, "Debug")
            updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
            setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")
            finon_logout()
            Exit Function
        End If

        If getFinOnErrorsDIV(False) <> 0 Then doLogDbg("FinOnError 2", "finon_databox", "Debug", False)
        setTaskStatus(TaskID, "läuft", "Scanne Databox Abfrageergebnis (Firma " & finon_firma & " )...", "run", "")

        ' The response is cleaned before its title is parsed. Later saveDoc calls still write the
        ' raw inet.httpResponse.
        Dim doc As Object = cleanString(inet.httpResponse, False)
        Dim hps As htmlParser = New htmlParser
        ' The page title is tested against the comma-separated list "DataBox,Inhalt"; a title that
        ' fails the test counts as no content yet.
        If InStrings(hps.getTitle(doc), "DataBox,Inhalt", ",") = False Then
            If sys_debug_html Then
                saveDoc(inet.httpResponse, getAppPath() & "\log\finon_databox_check_" & finon_firma & "_(leer)_" & dt2ts(Now()) & ".htm")
            End If

            setTaskStatus(TaskID, "läuft", "Noch keine Inhalte in der Databox (Firma " & finon_firma & " )", "wait", "")

            ' Rescheduling uses 3-minute steps and is allowed while Restarts < 15 / 3 = 5, so
            ' retries stop at the fifth restart, roughly 15 minutes after the first attempt. If no
            ' task details are found, the result stays False and nothing is rescheduled.
            If direkt = False Then
                Dim waitmin As Integer = 3 '3 Minuten warten
                Dim waittask As TaskFX.TaskDetails = getTaskDetails(TaskID)
                If Not waittask Is Nothing Then
                    If waittask.Restarts < 15 / waitmin Then
                        finon_VMSpiegel_Databox_check = True
                        'Neustart um waitmin Minuten verschieben
                        taskSetNewStartzeit(TaskID, waitmin, 0)
                    Else
                        finon_VMSpiegel_Databox_check = False
                        'Timeout:
                        doLogErr("Timeout (15min) beim Warten auf Databox Inhalte!", "", False, "Debug")
                        setTaskStatus(TaskID, "FEHLER!", "Timeout beim Warten auf Databox Inhalte!", "stop", "")
                        updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
                    End If
                End If

            End If
            finon_logout()
        Else
            If sys_debug_html Then
                saveDoc(inet.httpResponse, getAppPath() & "\log\finon_databox_check_" & finon_firma & "_(2)_" & dt2ts(Now()) & ".htm")
            End If
            Dim finon_infos(200) As String
            Dim finon_datums(200) As String
            Dim finon_info_count As Object = 0

            ' The databox folder under dok_basispfad must exist or be creatable by checkDir before
            ' anything is downloaded.
            If checkDir(dok_basispfad & "\databox\") = False Then
                doLogErr("Fehler bei Pfadzugriff!", "", False, "Debug")
                setTaskStatus(TaskID, "FEHLER!", "Fehler bei Pfadzugriff!", "stop", "")
                updateTaskError(TaskID, TaskErrors.ErrorOther, "")
                finon_logout()
                Exit Function
            End If

            'Databox Download:
            target = finon_base_url & finon_page_databoxZIP.Replace("@reqkey@", finon_reqkey)
            ' One temp ZIP per firm, so firms processed in turn do not overwrite each other's
            ' downloads.
            Dim databoxPath As Object = getAppPath() & "\temp\databox_" & finon_firma & ".zip"
            If inet.getURL(target, "", "", databoxPath, "", "") = False Then
                doLogErr("Fehler bei Databox Inhalten!", "", False, "Debug")
                setTaskStatus(TaskID, "FEHLER!", "Fehler bei Databox Inhalten!", "stop", "")
                updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
                finon_logout()
                Exit Function
            End If
            setTaskStatus(TaskID, "läuft", "Databox heruntergeladen (Firma " & finon_firma & " )...", "run", "")
            'Archivkopie hinzufügen:
            If zu_databox_archiv_tage > 0 Then
                ' The timestamp goes down to the second, so two downloads in the same run (see
                ' 164) only collide if they happen within the same second.
                Dim archivFilePath = dok_basispfad & "\archiv\databox\vmspiegel_databox_" & finon_firma & " (" & Format(Now, "yyyy-MM-dd_HHmmss") & ").zip"
                doLogDbg("Kopie des Databox-Downloads als " & archivFilePath & " angelegt.", "", "Debug", False)
                'Sicher stellen, dass alle Dateien archiviert werden:
                copyFile(databoxPath, archivFilePath)
            End If

            ' The copy above is taken before this check, so a non-ZIP response is archived too.
            ' The header is compared exactly, so any other value, even one with parameters added,
            ' takes the wait path.
            Dim cntHeader As Object = inet.headers.Get("Content-Type")
            If cntHeader <> "application/zip" Then
                'Fehler!
                doLogDbg("wrong Header found:" & cntHeader, "", "Debug", False)
                doLogDbg("Ghost konnte noch keine ZIP Datei empfangen (Firma " & finon_firma & ")! ggf. Databox-Rechte überprüfen!", "", "Debug", False)
                setTaskStatus(TaskID, "läuft", "Noch keine ZIP Inhalte in der Databox (Firma " & finon_firma & " )", "wait", "")

                Dim waittask As TaskFX.TaskDetails = getTaskDetails(TaskID)
                If Not waittask Is Nothing Then
                    ' The second waiting stage uses 2-minute steps and allows up to 10 restarts.
                    ' The counter is the same task Restarts value checked at 68, so restarts from
                    ' that stage count here as well.
                    If waittask.Restarts < 10 Then
                        finon_VMSpiegel_Databox_check = True
                        'Neustart um 2 Minuten (120000 Millisekunden) verschieben
                        taskSetNewStartzeit(TaskID, 2, 0)
                    Else
                        finon_VMSpiegel_Databox_check = False
                        'Timeout:
                        doLogErr("Timeout beim Warten auf Databox Inhalte!", "", False, "Debug")
                        setTaskStatus(TaskID, "FEHLER!", "Timeout beim Warten auf Databox Inhalte!", "stop", "")
                        updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
                    End If
                End If
                finon_logout()
                Exit Function
            End If

            ' Old dbvms_ files are removed before unzipping, so unzippedFiles and the extract
            ' folder only reflect this download.
            cleanupOldFiles(0, getAppPath() & "\temp\databox\", "", False, "dbvms_", True)

            setTaskStatus(TaskID, "läuft", "entpacke ZIP Datei (Firma " & finon_firma & " )...", "run", "")
            Dim archFilename As String = ""
            Dim unzippedFiles As ArrayList = New ArrayList

            ' unzip extracts with the dbvms_ prefix and fills unzippedFiles. A result of 0
            ' triggers exactly one new download and archive copy before the run gives up.
            If unzip(databoxPath, getAppPath() & "\temp\databox\", False, "dbvms_", unzippedFiles, "") = 0 Then
                doLogErr("Ghost konnte keine gültige ZIP Datei empfangen!", "", False, "Debug")
                'Nochmaliger Versuch: Databox downloaden
                doLogDbg("Erneuter Downloadversuch des ZIP-Archives...", "", "Debug", False)

                If inet.getURL(target, "", "", databoxPath, "", "") = False Then
                    doLogErr("Fehler bei Databox Inhalten!", "", False, "Debug")
                    setTaskStatus(TaskID, "FEHLER!", "Fehler bei Databox Inhalten!", "stop", "")
                    updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
                    finon_logout()
                    Exit Function
                End If
                setTaskStatus(TaskID, "läuft", "Databox heruntergeladen (Firma " & finon_firma & " )...", "run", "")
                'Archivkopie hinzufügen:
                If zu_databox_archiv_tage > 0 Then
                    Dim archivFilePath = dok_basispfad & "\archiv\databox\vmspiegel_databox_" & finon_firma & " (" & Format(Now, "yyyy-MM-dd_HHmmss") & ").zip"
                    doLogDbg("Kopie des Databox-Downloads als " & archivFilePath & " angelegt.", "", "Debug", False)
                    'Sicher stellen, dass alle Dateien archiviert werden:
                    copyFile(databoxPath, archivFilePath)
                End If

                If unzip(databoxPath, getAppPath() & "\temp\databox\", False, "dbvms_", unzippedFiles, "") = 0 Then
                    'nochmalige Fehlermeldung; Task beenden
                    doLogErr("Ghost konnte keine gültige ZIP Datei empfangen!", "", False, "Debug")
                    setTaskStatus(TaskID, "FEHLER!", "Fehler beim Databox Download!", "stop", "")
                    finon_VMSpiegel_Databox_check = False
                    updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
                    finon_logout()
                    ' When the bad download is really an HTML page, it is renamed to .htm and
                    ' getFileError pulls the error text from it. That text is then added to the
                    ' fallback mail together with the file as attachment.
                    If getFileType(databoxPath) = "HTML" Then
                        Rename(databoxPath, databoxPath & ".htm")
                        databoxPath = databoxPath & ".htm"
                        archFilename = getFileError(databoxPath)
                        doLogErr("Fehler bei ZIP-Archiv: " & archFilename, "FinOn", False, "Debug")
                    End If
                    If isvalidSetting(zu_databox_rueckfall_email) Then
                        If archFilename <> "" Then archFilename = vbCrLf & "Gefundene Fehlermeldung: " & archFilename
                        sendMail(getFirmaEMailStr(zu_databox_rueckfall_email, finon_firma), "Fehlerhaftes ZIP-Archiv in FinanzOnline!", _
                                                                          "Bei der Erstellung eines ZIP-Archives in FinanzOnline (Databox VMSpiegel) wurde ein Fehler festgestellt. Bitte um Kontrolle der Datei im Anhang!" & archFilename, databoxPath, False, "", False)
                    End If
                    ' Deleted after the optional mail, since the mail attaches this file.
                    delfile(databoxPath)
                    Exit Function
                End If

            End If

            'Archiv wird Ghost-Temp entfernt (wurde in /temp/databox/ schon entpackt)
            delfile(databoxPath)

            ' Only the first extracted file is parsed, although the count of all extracted files
            ' is logged and shown in the status.
            Dim databoxinhalt As String = getAppPath() & "\temp\databox\" & "dbvms_" & unzippedFiles(0)
            Dim databoxChecklist_count As Integer = unzippedFiles.Count
            doLogDbg(databoxChecklist_count & " XML Dateien enthalten (Firma " & finon_firma & ")", "", "Debug", False)
            setTaskStatus(TaskID, "läuft", databoxChecklist_count & " XML Dateien enthalten (Firma " & finon_firma & " )...", "run", "")
            setTaskStatus(TaskID, "läuft", "Analysiere Databox XML Datei (Firma " & finon_firma & " )...", "run", "")
            doLogDbg("XML Datei (Firma " & finon_firma & "): " & databoxinhalt, "", "Debug", False)

            Dim untVAStNr As Object = ""
            Dim VK_ZustLokID As Object = ""
            Dim VK_ZustNameT As Object = ""
            Dim VK_VName As Object = ""
            Dim VK_AnschriftKurz As Object = ""
            Dim VK_ZustNach As Object = ""
            Dim VK_ZustStrafrecht As Object = ""
            Dim VK_ZustRSB As Object = ""
            Dim VK_ZustOrd As Object = ""
            Dim VK_ZustEbd As Object = ""
            Dim VK_ZustGeb As Object = ""
            Dim VK_log As Object = Format(Now, "dd.MM.yyyy HH:mm")
            ' Clears notify for all of this firm's rows before the scan. Rows whose notify is
            ' still NULL afterwards are reported at 544 and deleted at 570, so this must run
            ' before the XML loop.
            dbGHOST.execSQL("update vollmachtsspiegel set notify=NULL where firma=" & getLong(finon_firma, 0), "", False)

            ' VK_CNTFa and VK_CNTFV count repeated NAMFRE17 and REFFRE17 elements within one
            ' record; both are set back to 0 when the record closes at BERFREQUB17. VK_CNTVM
            ' counts DST17 elements over the whole file.
            Dim VK_CNTFa As Object = 0
            Dim VK_CNTFV As Object = 0
            Dim VK_Forstnr As Object = ""
            Dim VK_ZustAdrID As String = ""
            Dim VK_CNTVM As Object = 0

            Dim VK_AdressSammelM17 As TTallaRioateAdresseRequest = New TTallaRioateAdresseRequest
            Dim VK_VMSpiegelM17 As TTallaRioateVollmachtRequest = New TTallaRioateVollmachtRequest
            Dim VK_VMSpiegelResult As TTallaRioateVollmachtResponse = New TTallaRioateVollmachtResponse
            ' Set by the first OBFRE17 and cleared once delivery addresses have been sent. While
            ' it is True, the next closing BERFREQUB17 first refreshes the addresses.
            Dim doZustAdrM17 As Object = False
            Dim xmlReaderSettings As New XmlReaderSettings
            ' XmlReaderSettings with validation off. The file is read forward only, element by
            ' element, so values belong to the record that is currently open.
            xmlReaderSettings.ValidationType = ValidationType.None

            Dim xmlreader As XmlReader = Nothing
            Dim NTCLogin As Boolean = False

            Dim finon_ZustAdrID As Long
            Dim zustadr_key(99) As Long
            zustadr_key(0) = 0
            'bei Fehlern Zustellleitung abschalten:
            Dim finon_ZustAdr_XML As Boolean = False

            Try
                xmlreader = XmlReader.Create(databoxinhalt, xmlReaderSettings)

                ' The XML is only walked after a successful ntcs_login. If the login fails,
                ' NTCLogin stays False and the run ends through the error branch at 533.
                If ntcs_login() Then 'NTCS Login!
                    ' startt is reset after each NTCS call and drives the idle check at 506.
                    Dim startt As Date = Date.Now
                    Do While xmlreader.Read()
                        If xmlreader.NodeType = XmlNodeType.Element Then
                            Select Case xmlreader.Name

                                Case "ZUSTNR17" 'elementnr aller Zustelladressen
                                    'nächste Adresse
                                    ZustellNr = getInt(getNextData(xmlreader), 0)
                                    ZustellAdressen(ZustellNr) = New Zustelladresse
                                    ZustellAdressen(ZustellNr).Nr = ZustellNr
                                    zustadr_key(ZustellNr) = 0
                                Case "ZUSTADR17"
                                    ' Single quotes in address text are replaced by an acute
                                    ' accent, the same as for names at 286.
                                    ZustellAdressen(ZustellNr).Adresse = Replace(getNextData(xmlreader), "'", "´")

                                Case "ZUSTPLZ17"
                                    ZustellAdressen(ZustellNr).PLZ = getNextData(xmlreader)

                                Case "ZUSTORT17"
                                    ZustellAdressen(ZustellNr).Ort = Replace(getNextData(xmlreader), "'", "´")
                                Case "KGESETZ17"
                                    ' Shrinks ZustellAdressen to indices 0 to ZustellNr while
                                    ' keeping their contents. This limits the For Each at 340 to
                                    ' the addresses read so far.
                                    ReDim Preserve ZustellAdressen(ZustellNr)
                                Case "DST17"
                                    VK_CNTVM += 1
                                    ' The last DST17 value before a record closes is passed as the
                                    ' final checkVMS field.
                                    VK_ZustAdrID = getNextData(xmlreader)
                                Case "OBFRE17"
                                    untVAStNr = getNextData(xmlreader)
                                    ' Slashes and spaces are stripped, so "12 345/6789" becomes
                                    ' "123456789". Only the first such value is kept in
                                    ' VK_Forstnr, which is the fastnr used in the address query at
                                    ' 306.
                                    Dim untVAStNr_format As Object = Replace(Replace(untVAStNr, "/", ""), " ", "")
                                    Dim untVAStNr_format_bn As Object = Left(untVAStNr_format, 2)
                                    Dim untVAStNr_format_winr As Object = Replace(sys_steuernummer_format, "%", "*")
                                    Dim untVAStNr_2 As String = Replace(Replace(Format(Val(Mid(untVAStNr_format, 3)), untVAStNr_format_winr), "FA", untVAStNr_format_bn), "*", "%")
                                    If VK_Forstnr = "" Then
                                        VK_Forstnr = untVAStNr_format
                                        doZustAdrM17 = True

                                    End If
                                Case "REFFRE17"
                                    VK_CNTFV += 1
                                    ' The first REFFRE17 in a record fills VK_ZustLokID and the
                                    ' second fills VK_ZustNameT; any further ones are counted but
                                    ' ignored.
                                    If VK_CNTFV = 1 Then VK_ZustLokID = getNextData(xmlreader)
                                    If VK_CNTFV = 2 Then VK_ZustNameT = getNextData(xmlreader)
                                Case "NAMFRE17" 'Name Verfügungsberechtigter

                                    VK_CNTFa += 1
                                    ' As with REFFRE17, the first NAMFRE17 is the name and the
                                    ' second is the short address.
                                    If VK_CNTFa = 1 Then VK_VName = Replace(getNextData(xmlreader), "'", "´")
                                    If VK_CNTFa = 2 Then VK_AnschriftKurz = Replace(getNextData(xmlreader), "'", "´")
                                Case "BERFRE90A17"
                                    VK_ZustNach = getNextData(xmlreader)
                                Case "BERFREZUST17"
                                    VK_ZustRSB = getNextData(xmlreader)
                                Case "BERFRESTEUER17"
                                    VK_ZustStrafrecht = getNextData(xmlreader)
                                Case "BERFREGE17"
                                    VK_ZustOrd = getNextData(xmlreader)
                                Case "BERFREQUA17"
                                    VK_ZustEbd = getNextData(xmlreader)
                                Case "BERFREQUB17"
                                    'Zuerst Zustelladressen auslesen damit der Ghost weiß, welche Adresse gemeldet wird!
                                    If doZustAdrM17 Then
                                        'FinOnline aufrufen um Zustelladressen zu updaten, 
                                        'ermöglicht uns sofort danach die Adressen durchzugehen:
                                        doLogDbg("Zustelladressen werden abgefragt...", "", "Debug", False)
                                        ' target and reqdata are reused here for a per-number
                                        ' query. After this, inet.httpResponse holds the address
                                        ' page rather than the databox result.
                                        target = finon_base_url & finon_page_vertretungeinzel.Replace("@reqkey@", finon_reqkey)

                                        reqdata = "fastnr=" & VK_Forstnr & "&SUB=Abfragen"
                                        setTaskStatus(TaskID, "läuft", "Update Zustelladressen (Firma " & finon_firma & ")...", "run", "")


                                        ' If the address query fails and GHFX.finon_ZustAdr_XML is
                                        ' False, the whole run stops with the XML reader, NTCS and
                                        ' FinOn all closed. Otherwise the local finon_ZustAdr_XML
                                        ' switches to reading addresses from the databox XML.
                                        If inet.getURL(target, "", "", "", reqdata & finon_postdataAdd, "") = False Then
                                            If inet.httpStatusCode = System.Net.HttpStatusCode.Unauthorized Then output401Error(target)
                                            If GHFX.finon_ZustAdr_XML = False Then
                                                updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
                                                doLogErr("Update Zustelladressen Fehler bei Firma {" & finon_firma & "}", "", False, "Debug")
                                                setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")
                                                If sys_debug_html Then
                                                    saveDoc(inet.httpResponse, getAppPath() & "\log\finon_databox_check_" & finon_firma & "_(ZustAdr_Fehler)_" & dt2ts(Now()) & ".htm")
                                                End If
                                                xmlreader.Close()
                                                ntcs_logout()
                                                finon_logout()
                                                Exit Function
                                            End If
                                            finon_ZustAdr_XML = True
                                        End If
                                        If getFinOnErrorsDIV(False) <> 0 Then

                                            doLogDbg("FinOnError:" & FinOnErrorMessage, "", "Debug", False)

                                            If sys_debug_html Then
                                                saveDoc(inet.httpResponse, getAppPath() & "\log\finon_databox_check_" & finon_firma & "_(ZustAdr_Fehler)_" & dt2ts(Now()) & ".htm")
                                            End If

                                        End If

                                        ' XML mode: the FinOn session is closed first, since only
                                        ' NTCS calls follow. Keys are reset to 0 here, so records
                                        ' at 421 and 424 send FinanzOnlineID 0 in this mode.
                                        If finon_ZustAdr_XML Then
                                            'alternative Einlesensmethode:
                                            doLogDbg("Zustelladressen werden aus XML bezogen.", "", "Debug", False)
                                            finon_logout()
                                            For Each zustelle As Zustelladresse In ZustellAdressen
                                                If zustelle.Nr >= 0 Then zustadr_key(zustelle.Nr) = 0
                                                VK_AdressSammelM17.FinOnlineID = 0
                                                VK_AdressSammelM17.AdressenText = zustelle.Adresse & ", " & zustelle.PLZ & " " & zustelle.Ort
                                                VK_AdressSammelM17.FirmenNr = getLong(finon_firma, 0)
                                                ' GhostAdresseID joins the firm number with the
                                                ' two-digit address number; firm "12" and Nr 3 give
                                                ' "1203", that is 1203. Only entries with Nr > 0 are
                                                ' sent.
                                                VK_AdressSammelM17.GhostAdresseID = getLong(finon_firma & Format(zustelle.Nr, "00"), 0)
                                                If sys_debug_html Then doLogDbg("Zustelladresse ID:" & VK_AdressSammelM17.FinOnlineID & ", Text:" & VK_AdressSammelM17.AdressenText & ",FirmenNr:" & VK_AdressSammelM17.FirmenNr & ",GhostAdrID:" & VK_AdressSammelM17.GhostAdresseID, "", "Debug", False)
                                                If zustelle.Nr > 0 Then
                                                    startt = Date.Now
                                                    If ntcs_updZustAdresse(VK_AdressSammelM17) = False Then
                                                        doLogErr("NTCS Zustelladressen Update fehlgeschlagen!", "", False, "Debug")
                                                    End If
                                                End If
                                            Next
                                            setTaskStatus(TaskID, "läuft", "Zustelladressen aktualisiert!", "run", "")
                                            doLogDbg("Zustelladressen erfolgreich aktualisiert.", "", "Debug", False)
                                            doZustAdrM17 = False
                                        Else
                                            'nun die Verfügbaren Zustelladressen suchen und den Optionen des dropdowns zuordnen:
                                            doc = inet.httpResponse
                                            doLogDbg("Zustelladressen werden eingelesen...", "", "Debug", False)
                                            ' Page mode: each option of the zustellungLokationsID
                                            ' select gives a FinOn ID, stored in zustadr_key by
                                            ' position. Option 0 is recorded but not sent, because
                                            ' of the check at 373.
                                            Dim zustellsel As OptionList = inet.getSelectOptions(doc, "zustellungLokationsID")
                                            Dim zustadr_anzahl As Integer = zustellsel.count - 1
                                            ' With no options, doZustAdrM17 stays True, so the
                                            ' next closing record tries the address query again.
                                            If zustellsel.count > 0 Then
                                                finon_logout()
                                                For z As Integer = 0 To zustadr_anzahl
                                                    finon_ZustAdrID = getLong(zustellsel.Options(z).Value, 0)
                                                    zustadr_key(z) = finon_ZustAdrID
                                                    VK_AdressSammelM17.FinOnlineID = finon_ZustAdrID
                                                    VK_AdressSammelM17.AdressenText = zustellsel.Options(z).Text
                                                    VK_AdressSammelM17.FirmenNr = getLong(finon_firma, 0)
                                                    VK_AdressSammelM17.GhostAdresseID = getLong(finon_firma & Format(z, "00"), 0)
                                                    If sys_debug_html Then doLogDbg("Zustelladresse ID:" & VK_AdressSammelM17.FinOnlineID & ", Text:" & VK_AdressSammelM17.AdressenText & ",FirmenNr:" & VK_AdressSammelM17.FirmenNr & ",GhostAdrID:" & VK_AdressSammelM17.GhostAdresseID, "", "Debug", False)
                                                    If z > 0 Then
                                                        startt = Date.Now
                                                        If ntcs_updZustAdresse(VK_AdressSammelM17) = False Then
                                                            doLogErr("NTCS Zustelladressen Update fehlgeschlagen!", "", False, "Debug")
                                                        End If
                                                        startt = Date.Now
                                                    End If
                                                Next
                                                setTaskStatus(TaskID, "läuft", "Zustelladressen aktualisiert!", "run", "")
                                                doLogDbg("Zustelladressen erfolgreich aktualisiert.", "", "Debug", False)
                                                doZustAdrM17 = False
                                            Else
                                                doLogDbg("Keine Zustelladresse vorhanden! {FAStNr: " & VK_Forstnr & "}", "", "Debug", False)
                                            End If
                                        End If
                                    End If

                                    ' BERFREQUB17 closes a mandate record: its value is read, and
                                    ' the collected fields are checked. checkVMS receives 13
                                    ' values, with an empty string in the second position. Fields
                                    ' other than the two counters keep their values until the next
                                    ' record overwrites them.
                                    VK_ZustGeb = getNextData(xmlreader)
                                    If checkStNr(untVAStNr) Then
                                        Dim VK_newEntryPTR As Boolean = checkVMS({untVAStNr, "", VK_ZustLokID, VK_ZustNameT, VK_VName, VK_AnschriftKurz, VK_ZustNach, VK_ZustStrafrecht, VK_ZustRSB, VK_ZustOrd, VK_ZustEbd, VK_ZustGeb, VK_ZustAdrID}, quietMode)
                                        ' The NTCS session flags are checked after each checkVMS
                                        ' call. Either flag aborts the run with the same cleanup
                                        ' used at 433, 474 and 487.
                                        If NTCSnoSession Or NTCSnotAvailable Then
                                            NTCLogin = False
                                            xmlreader.Close()
                                            cleanupOldFiles(0, getAppPath() & "\temp\databox\", "", False, "dbvms_", True)
                                            setTaskStatus(TaskID, "FEHLER!", "Vollmachtsspiegel wurde aufgrund eines Fehlers beendet.", "stop", "")
                                            If finon_reqkey <> "" Then finon_logout()
                                            ntcs_logout()
                                            finon_VMSpiegel_Databox_check = False
                                            Exit Function
                                        Else
                                            ' NTCLogin only becomes True here, so a file without
                                            ' at least one record passing checkStNr ends in the
                                            ' error branch at 533.
                                            NTCLogin = True
                                            VK_CNTFa = 0
                                            VK_CNTFV = 0

                                            ' Only records for which checkVMS returned True are
                                            ' sent to NTCS; unchanged records only reset the
                                            ' counters.
                                            If VK_newEntryPTR Then 'neuen Spiegelatz vorbereiten:
                                                VK_VMSpiegelM17.HatAktenEinsicht = getVMJN(VK_ZustNach)
                                                VK_VMSpiegelM17.HatGeldvollmacht = getVMJN(VK_ZustOrd)
                                                VK_VMSpiegelM17.HatZustellvollmacht = getVMJN(VK_ZustRSB)
                                                VK_VMSpiegelM17.HatSteuern = getVMJN(VK_ZustStrafrecht)
                                                ' The mandate counts as registered when any of the
                                                ' four flags converted by getVMJN is set.
                                                VK_VMSpiegelM17.IstAngemeldet = IIf(getVMJN(VK_ZustNach) Or getVMJN(VK_ZustOrd) Or getVMJN(VK_ZustRSB) Or getVMJN(VK_ZustStrafrecht), True, False)
                                                startt = Date.Now
                                                ' Delivery address choice: index 0 means none (Ghost
                                                ' ID -1, FinOn ID 0). A new address sends only the
                                                ' FinOn key. Otherwise both keys are sent, for
                                                ' example firm "12" with ZAdrI 2 gives Ghost ID
                                                ' 1202.
                                                Dim ZAdrI As Integer = getZustellAdrID(VK_ZustRSB)
                                                If ZAdrI = 0 Then
                                                    VK_VMSpiegelM17.ZustellGhostAdresseID = -1
                                                    VK_VMSpiegelM17.FinanzOnlineID = 0
                                                Else
                                                    If isZustAdrNeu() = True Then
                                                        VK_VMSpiegelM17.ZustellGhostAdresseID = -1
                                                        VK_VMSpiegelM17.FinanzOnlineID = zustadr_key(ZAdrI)
                                                    Else
                                                        VK_VMSpiegelM17.ZustellGhostAdresseID = getLong(finon_firma & Format(ZAdrI, "00"), 0)
                                                        VK_VMSpiegelM17.FinanzOnlineID = zustadr_key(ZAdrI)
                                                    End If
                                                End If
                                                Dim steuernummer_vmsp As Object = Replace(untVAStNr, " ", "")
                                                steuernummer_vmsp = Replace(steuernummer_vmsp, "/", "")
                                                doLogDbg("Vollmachtsdaten wurden geändert bei " & untVAStNr, "", "Debug", False)
                                                Try
                                                    ' The tax number is looked up with spaces and
                                                    ' slashes removed, the same form used for
                                                    ' VK_Forstnr.
                                                    Dim ntcsPerson As TBMDGhostGetPersonBySteuerNrResponse = ntcs_GetSTNRPerson(steuernummer_vmsp)
                                                    startt = Date.Now
                                                    If NTCSnoSession Or NTCSnotAvailable Then
                                                        NTCLogin = False
                                                        xmlreader.Close()
                                                        cleanupOldFiles(0, getAppPath() & "\temp\databox\", "", False, "dbvms_", True)
                                                        setTaskStatus(TaskID, "FEHLER!", "Vollmachtsspiegel wurde aufgrund eines Fehlers beendet.", "stop", "")
                                                        If finon_reqkey <> "" Then finon_logout()
                                                        ntcs_logout()
                                                        finon_VMSpiegel_Databox_check = False
                                                        Exit Function
                                                    End If
                                                    ' If no matching person is found, the mandate is
                                                    ' still sent, with PerFirmenNr and PersonenID set to
                                                    ' 0.
                                                    If ntcsPerson Is Nothing Then
                                                        doLogErr("Vollmachtsdaten werden KEINER Person zugeordnet!", "BMDNTCSSOAP", False, "Debug")
                                                        VK_VMSpiegelM17.PerFirmenNr = 0
                                                        VK_VMSpiegelM17.PersonenID = 0
                                                    Else
                                                        Try
                                                            VK_VMSpiegelM17.PerFirmenNr = ntcsPerson.FirmenNr
                                                            VK_VMSpiegelM17.PersonenID = ntcsPerson.PersonenID
                                                            doLogDbg("Zuordnung an PerFirmenNr " & VK_VMSpiegelM17.PerFirmenNr & ", PersonenID " & VK_VMSpiegelM17.PersonenID, "DEBUG", "Debug", False)
                                                        Catch exstnrpers As Exception
                                                            doLogErr("DEBUG-Databox-FirmenNr (" & ntcsPerson.FirmenNr.ToString & "): " & exstnrpers.Message, "DEBUG", True, "Debug")
                                                            doLogErr("Vollmachtsdaten werden KEINER Person zugeordnet!", "BMDNTCSSOAP", False, "Debug")
                                                            VK_VMSpiegelM17.PerFirmenNr = 0
                                                            VK_VMSpiegelM17.PersonenID = 0
                                                        End Try
                                                    End If
                                                    Dim ntcscnt As Integer = 0
                                                    ' At most two attempts. If the first throws and
                                                    ' NTCSisNotAvailable does not match the message, the
                                                    ' loop tries once more; a second exception, or a
                                                    ' match, aborts the run. A non-zero status code is
                                                    ' only logged and ends the loop without a retry.
                                                    Do
                                                        ntcscnt += 1
                                                        Try
                                                            VK_VMSpiegelResult = NTCS.GhostUpdateVollmacht(VK_VMSpiegelM17)
                                                            startt = Date.Now
                                                            If VK_VMSpiegelResult.Status.Code <> 0 Then
                                                                doLogErr(VK_VMSpiegelResult.Status.Description, "BMDNTCSSOAP", False, "Debug")
                                                            End If
                                                            Exit Do
                                                        Catch exVM_NEU As Exception
                                                            doLogErr("Exception: (A) " & exVM_NEU.Message, "", False, "Debug")
                                                            If ntcscnt < 2 And Not NTCSisNotAvailable(exVM_NEU.Message) Then
                                                                'nichts wie weiter machen!
                                                            Else
                                                                NTCLogin = False
                                                                xmlreader.Close()
                                                                cleanupOldFiles(0, getAppPath() & "\temp\databox\", "", False, "dbvms_", True)
                                                                setTaskStatus(TaskID, "FEHLER!", "Vollmachtsspiegel wurde aufgrund eines Fehlers beendet.", "stop", "")
                                                                If finon_reqkey <> "" Then finon_logout()
                                                                ntcs_logout()
                                                                finon_VMSpiegel_Databox_check = False
                                                                Exit Function
                                                            End If
                                                        End Try
                                                    Loop
                                                Catch exvm As Exception
                                                    doLogErr("Exception: (B) " & exvm.Message, "", False, "Debug")
                                                    NTCLogin = False
                                                    xmlreader.Close()
                                                    cleanupOldFiles(0, getAppPath() & "\temp\databox\", "", False, "dbvms_", True)
                                                    setTaskStatus(TaskID, "FEHLER!", "Vollmachtsspiegel wurde aufgrund eines Fehlers beendet.", "stop", "")
                                                    If finon_reqkey <> "" Then finon_logout()
                                                    ntcs_logout()
                                                    finon_VMSpiegel_Databox_check = False
                                                    Exit Function
                                                End Try
                                            End If

                                        End If
                                    Else
                                        doLogErr("Fehlerhafter Eintrag wird NICHT in den VMSpiegel aufgenommen: " & "{" & untVAStNr & ";" & VK_ZustLokID & ";" & VK_ZustNameT & ";" & VK_VName & ";" & VK_AnschriftKurz & "}", "", False, "Debug")
                                        VK_CNTFa = 0
                                        VK_CNTFV = 0
                                    End If
                            End Select
                        End If
                        ' Only the minutes part of the idle time is compared; for example, 6
                        ' minutes without an NTCS call triggers ntcs_getCustomerInfo(True) and
                        ' restarts the timer.
                        If (Date.Now - startt).Minutes > 5 Then
                            startt = Date.Now
                            ntcs_getCustomerInfo(True)
                        End If
                    Loop
                End If
            Catch ex As Exception
                ' Any exception while reading or processing ends the loop and forces the failure
                ' branch at 533.
                NTCLogin = False
                doLogErr("Exception: (C) " & ex.Message, "", False, "Debug")
                If xmlreader IsNot Nothing Then xmlreader.Close()
            End Try
            ' A second Close, whose exception is discarded, covers a reader that was already
            ' closed or never created.
            Try
                xmlreader.Close()
            Catch ex As Exception

            End Try

            ' Runs after every scan, whatever the outcome. Exceptions are logged and do not change
            ' the result.
            Try
                VK_AdressSammelM17.AdressenText = ""
                VK_AdressSammelM17.FirmenNr = finon_firma
                VK_AdressSammelM17.GhostAdresseID = 0 'für SOAP automatisch FinOn&&-Nummer
                VK_AdressSammelM17.FinOnlineID = -1
                ntcs_updZustAdresse(VK_AdressSammelM17)
            Catch ex As Exception
                doLogErr("Exception:" & ex.Message, "", False, "Debug")
            End Try

            ' The error branch resets the result to False, even though True may have been set
            ' during the scan.
            If NTCLogin = False Then
                cleanupOldFiles(0, getAppPath() & "\temp\databox\", "", False, "dbvms_", True)
                setTaskStatus(TaskID, "FEHLER!", "Vollmachtsspiegel wurde aufgrund eines Fehlers beendet.", "stop", "")
                If finon_reqkey <> "" Then finon_logout()
                ntcs_logout()
                finon_VMSpiegel_Databox_check = False
            Else
                Try

                    'benachrichtigung des nicht mehr gemeinsam bearbeiteten VALNENEX:NTCS Klienten
                    If quietMode = False Then
                        Dim dsconX As DataSet = dbGHOST.getDS("select * from vollmachtsspiegel where(notify is NULL and firma=" & getLong(finon_firma, 0) & ");")
                        If Not dsconX Is Nothing Then
                            For Each sqlRow As DataRow In dsconX.Tables(0).Rows
                                VK_VName = n2s(sqlRow.Item("vname"))
                                VK_AnschriftKurz = n2s(sqlRow.Item("anschriftkurz"))
                                Dim VK_errFaststnr As Object = n2s(sqlRow.Item("fastnr"))
                                'bei allen die nicht gefunden werden ist nun das notify Feld leer und sie werden demnächst angezeigt.
                                If CInt(getMitarbeiter(Replace(Replace(VK_errFaststnr, " ", ""), "/", ""), zu_vmspiegel_zu_mitarb_bereich, True)) = 0 Then
                                    'nicht gefunden:
                                    setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop", "")
                                Else
                                    'Aufgabe hinzufügen:
                                    ntcs_createAufgabe("Die Vollmacht für " & VK_VName & ", " & VK_AnschriftKurz & " (" & VK_errFaststnr & ") wurde aus FinanzOnline entfernt!", _
                                                       zu_vollmachtsspiegel_aufgabe_kategorienr, 2, sys_aufgabe_erinnerungtage, "GR", 1, 500, "", zu_vollmachtsspiegel_aufgabe_dokkat, "", "", False)
                                End If
                                eMailBody &= "*) " & VK_errFaststnr & " " & VK_VName & ", " & VK_AnschriftKurz & " (Vollmacht wurde aus FinanzOnline entfernt)" & vbCrLf
                            Next
                        End If
                    End If
                    ntcs_logout()

                    'Benachrichtigung der Klienten:
                    If eMailBody = "" Then
                        doLogDbg("Keine Änderungen zur Firma " & finon_firma & " vorhanden.", "", "Debug", False)
                    End If

                    ' The delete must come after the select at 544, otherwise removed mandates
                    ' would never be reported.
                    dbGHOST.execSQL("delete from vollmachtsspiegel where(notify is NULL and firma=" & getLong(finon_firma, 0) & ")", "", False)
                    dbGHOST.saveSetting("hide_vmspiegel_last_update", VK_log)
                    doLogDbg(VK_CNTVM & " Vollmachten für Firma " & finon_firma & " eingelesen.", "", "Debug", False)

                    Dim zu_vmspiegel_kanzlei_emailX As Object = zu_vmspiegel_kanzlei_email
                    ' The mail is sent only when at least one row was reported, an address is set,
                    ' and sys_eMail_senden is on.
                    If eMailBody <> "" And zu_vmspiegel_kanzlei_emailX <> "" And sys_eMail_senden Then
                        Dim sendvam As Object = "Der Vollmachtsspiegel hat sich bei folgenden Klienten der Firma " & finon_firma & " verändert:" & vbCrLf & vbCrLf & eMailBody
                        sendMail(getFirmaEMailStr(zu_vmspiegel_kanzlei_emailX, finon_firma), "Vollmachtsspiegel", sendvam, "", False, "", False)
                    End If
                Catch ex As Exception
                    doLogErr("Exception: (D)" & ex.Message, "", False, "Debug")
                End Try
                ' Extracted dbvms_ files are removed on success too, as on every error exit after
                ' unzipping.
                cleanupOldFiles(0, getAppPath() & "\temp\databox\", "", False, "dbvms_", True)
                setTaskStatus(TaskID, "beendet", "Vollmachtsspiegel erfolgreich eingelesen.", "success", "")
                If finon_reqkey <> "" Then finon_logout()
                finon_VMSpiegel_Databox_check = True
            End If
        End If
    End Function

End Class
