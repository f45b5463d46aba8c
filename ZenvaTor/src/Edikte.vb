Imports System.IO
Imports System.Xml.XPath
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data.OleDb
Imports ICSharpCode.SharpZipLib.Zip

Public Class Edikte

    ''' <summary>
    ''' Every request URL in this class is this base plus a path or query, and getDomain of it is
    ''' the prefix for the stylesheet and image downloads in scan_Edikte.
    ''' </summary>
    Const edikte_base_url = "https://edikte.justiz.gv.at/edikte/id/idedi8.nsf/"

    ''' <summary>
    ''' Passed to every setTaskStatus, updateTaskError and taskSetNewStartzeit call, so it must be
    ''' set before start_Edikte runs.
    ''' </summary>
    Public TaskID As String
    ''' <summary>
    ''' Shared HTTP client: httpResponse holds the body of the most recent getURL, so each read of
    ''' it must come straight after the request it belongs to.
    ''' </summary>
    Public inet As New Internet

    ''' <summary>
    ''' Date text of the newest announcement, read by start_Edikte from the search form; scan_Edikte
    ''' stores it as the dt of every inserted row and as the saved setting.
    ''' </summary>
    Dim lastBekannt As String

    ''' <summary>
    ''' Both paths go through GetFullPath so ".." segments are resolved before comparing; the base
    ''' gets exactly one trailing separator, so a base of temp\html does not accept temp\html2\x.
    ''' The comparison ignores case, and any exception from a malformed path yields False, which
    ''' makes the caller skip that download.
    ''' </summary>
    Private Shared Function isInsideFolder(ByVal baseDir As String, ByVal filePath As String) As Boolean
        Try
            Dim fullBase = Path.GetFullPath(baseDir).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim fullPath = Path.GetFullPath(filePath)
            Return fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Purges the archive: table rows older than sys_edikte_archiv_monate months, then files in the
    ''' edikte document folder older than the same span.
    ''' </summary>
    Sub kill_Edikte()
        setTaskStatus(TaskID, "läuft", "Edikte Archiv bereinigen...", "run")
        dbGHOST.execSQL("delete from edikte where(dt<" & dt2str(DateAdd(DateInterval.Month, -sys_edikte_archiv_monate, Now)) & ")")
        ' cleanupOldFiles takes days, so the month span is converted by counting days from the
        ' cutoff date to now; six months back comes to roughly 181 to 184 days, depending on the
        ' months involved.
        cleanupOldFiles(DateDiff(DateInterval.Day, DateAdd(DateInterval.Month, -sys_edikte_archiv_monate, Now), Now), dok_basispfad & "\edikte\")
    End Sub

    ''' <summary>
    ''' Returns True only when scan_Edikte succeeds; any failure in the first two requests, or a
    ''' missing announcement date, returns False.
    ''' </summary>
    Function start_Edikte()
        ' Cleared so a failed run cannot reuse the date from a previous run on this instance.
        lastBekannt = ""

        Dim ReturnValue = True

        ' The purge runs on every start, before any network access, so it happens even when the
        ' fetches below fail.
        kill_Edikte()

        ' Date of the last fully processed batch; the default "0" can never equal a real date, so
        ' the first run always scans.
        sys_ds_edikte = dbGHOST.getSetting("hide_sys_ds_edikte", "0")

        setTaskStatus(TaskID, "läuft", "Starte Abfrage...", "run")

        Dim url as object = edikte_base_url & "suche!OpenForm&subf=e"

        setTaskStatus(TaskID, "läuft", "Warte auf Dokument (1)...", "run")
        ' The first request loads the search form, whose "datum" input in form "Main" carries the
        ' date of the latest announcement.
        If Not inet.getURL(url) Then
            doLogErr("Fehler bei Initialisierung!")
            setTaskStatus(TaskID, "FEHLER!", "Fehler bei Initialisierung!", "stop")
            updateTaskError(TaskID, TaskErrors.ErrorEdikte)

            ReturnValue = False
        Else
            Dim Response as object = inet.httpResponse
            If sys_debug_html Then saveDoc(Response, getAppPath() & "\log\edikte_" & dt2ts(Now) & ".htm")

            setTaskStatus(TaskID, "läuft", "Letzte Bekanntmachung auslesen...", "run")
            Dim Parser As New htmlParser
            lastBekannt = Parser.getFormControlValue(Response, "Main", "input", "datum")

            ' An empty or "Dummy" value means there is nothing to query; the task shows success
            ' but the function returns False, and no new start time is set.
            If lastBekannt = "" Or lastBekannt = "Dummy" Then
                setTaskStatus(TaskID, "beendet", "Keine Bekanntmachung gefunden", "success")
                doLogErr("Keine Bekanntmachung gefunden")
                ReturnValue = False
                GoTo failedexit
            End If

            setTaskStatus(TaskID, "läuft", "Letzte Bekanntmachung ist " & lastBekannt, "run")

            ' The query lists announcements whose DATBMA is on or after lastBekannt; SearchOrder
            ' and the other parameters are passed through unchanged.
            url = edikte_base_url & "suchedi?SearchView&subf=e&SearchOrder=4&BMAZ=0&ftquery=&query=%28%5BDATBMA%5D%3E%3D" & lastBekannt & "%29"

            setTaskStatus(TaskID, "läuft", "Warte auf Dokument (2)...", "run")
            If Not inet.getURL(url) Then
                doLogErr("Fehler beim Abrufen Der Bekanntmachungen!")
                setTaskStatus(TaskID, "FEHLER!", "Fehler beim Abrufen Der Bekanntmachungen!", "stop")
                updateTaskError(TaskID, TaskErrors.ErrorEdikte)

                ReturnValue = False
                GoTo failedexit
            Else
                ' scan_Edikte reads inet.httpResponse itself, so it must run directly after this
                ' getURL and before any other request.
                ReturnValue = scan_Edikte()

                ' Only a failed scan reschedules the task 30 minutes ahead; the earlier fetch
                ' failures above do not.
                If ReturnValue = False Then
                    doLogDbg("Neue Startzeit für Ediktetask wird gesetzt (+30min)")
                    taskSetNewStartzeit(TaskID, 30)
                End If

            End If
        End If
' Common exit for the early GoTo branches, which have already set ReturnValue.
failedexit:
        Return ReturnValue

    End Function

    ''' <summary>
    ''' Parses the result list into document ids, fetches each entry, renders it to a PDF, inserts
    ''' one table row per entry, then saves lastBekannt and runs checkEdikte. It returns True when
    ''' there is nothing new or when checkEdikte returns; every error exit returns False.
    ''' </summary>
    Function scan_Edikte()
        setTaskStatus(TaskID, "läuft", "Scanne Einträge...", "run")

        ' This is the body of the list query made in start_Edikte.
        Dim Response = inet.httpResponse

        If sys_debug_html Then saveDoc(Response, getAppPath() & "\log\edikte_liste_" & dt2ts(Now) & ".htm")

        ' ReturnValue stays False on every error path below, because only the no-new-entries
        ' branch and checkEdikte set it otherwise.
        Dim ReturnValue = False

        ' Like with lastBekannt as the pattern acts as an equality test as long as the date
        ' contains no Like wildcard characters (?, *, #, [).
        If sys_ds_edikte Like lastBekannt Then
            setTaskStatus(TaskID, "beendet", "Keine neuen Einträge gefunden. (Stand:" & lastBekannt & ")", "success")
            ReturnValue = True
            GoTo failedexit
        End If

        ' Rows of this date are deleted first, so re-running the same date after a partial run
        ' does not duplicate rows.
        dbGHOST.execSQL("delete from edikte where dt=" & dt2str(cDate2(lastBekannt)) & ";")

        ' Edikte-Liste der Datumsabfrage werden jetzt untereinander gereiht sein
        ' Hier nur jeweils den Bereich abschneiden, welcher uns relevant erscheint
        ' ((DATBMA ab lastBekannt bis dato))

        ' PDFs erstellen!
        ' history-url merken!
        Dim kAnfang = "subOpenXMLWithHistory('"

        ' Ids occupy slots 1 to i; slot 0 stays unused because i is incremented before each store.
        Dim AKTEDIKTE(999) As String
        Dim ps
        Dim pe

        Dim i ' counter für erkannte edikte insgesamt

        ' Scanning starts at the "topergebnisliste" marker if present, otherwise at the start of
        ' the page.
        ps = InStr(1, Response, "topergebnisliste", vbTextCompare)

        If ps <= 0 Then ps = 1

        ps = InStr(ps, Response, kAnfang, vbTextCompare)

        i = 0
        ' For each marker, ps is moved past it and pe finds the next single quote; the text
        ' between them is the document id, so "subOpenXMLWithHistory('ABC12'," yields ABC12.
        Do While ps > 0
            ps = ps + kAnfang.length

            pe = InStr(ps, Response, "'", vbBinaryCompare)

            i = i + 1
            AKTEDIKTE(i) = Mid(Response, ps, pe - ps)

            ' The next search starts inside the id just read, which is fine because the id cannot
            ' contain the marker.
            ps = InStr(ps, Response, kAnfang, vbTextCompare)
        Loop

        ' Every entry's HTML is written to this one file and converted from there, so entries are
        ' processed strictly one after another.
        Dim tempPath = getAppPath() & "\temp\html\edikte\edikte.html"
        Dim tempfile = checkDir(tempPath)

        Dim checkDd = checkDir(dok_basispfad & "\edikte\")

        ' One PDF converter and one parser instance are reused for all entries.
        Dim e As New PDF
        Dim e_ext As New edkHelper

        ' With no ids found (i = 0) the loop is skipped, yet the setting is still saved and
        ' checkEdikte still runs.
        For ii As Object = 1 To i
            Dim aktEntryURL = edikte_base_url & "0/" & AKTEDIKTE(ii) & "!OpenDocument"

            setTaskStatus(TaskID, "läuft", "(" & ii & "/" & i & ") Details holen...", "run")
            If Not inet.getURL(aktEntryURL) Then
                doLogErr("Scan Error")
                ReturnValue = False
                GoTo failedexit
            End If

            Response = inet.httpResponse

            If sys_debug_html Then saveDoc(Response, getAppPath() & "\log\aktEdikt.htm")

            Try
                ' Stylesheets and images are fetched only while handling the first entry and
                ' reused for the rest. They are saved under temp\html\edikte by their server path,
                ' so that after the slash stripping further down an href of "/css/a.css" resolves
                ' from edikte.html to temp\html\edikte\css\a.css.
                If ii = 1 Then
                    ' pe is a sentinel: if no <link> tag is found it stays 0 and the scan aborts
                    ' with error #2.
                    pe = 0
                    ps = InStr(1, Response, "<link", vbTextCompare)
                    Do While ps > 0
                        ' From each <link>, find href=, then take the text between the next pair
                        ' of double quotes.
                        ps = InStr(ps, Response, "href=", vbTextCompare)
                        ps = InStr(ps, Response, """", vbBinaryCompare) + 1
                        pe = InStr(ps, Response, """", vbBinaryCompare)
                        Dim ss = Trim(Mid(Response, ps, pe - ps))
                        ' A slash is inserted after the domain here, whereas image src values are
                        ' appended directly and are expected to start with "/".
                        Dim sURL = getDomain(edikte_base_url) & "/" & ss
                        Dim sPFAD = getAppPath() & "\temp\html\edikte" & Replace(ss, "/", "\")

                        ' The download happens only if the target resolves inside temp\html, so an
                        ' href containing ".." cannot place files elsewhere.
                        If isInsideFolder(getAppPath() & "\temp\html", sPFAD) Then
                            Dim dl_done = inet.getURL(sURL, "", "", sPFAD)
                        End If

                        ps = InStr(ps, Response, "<link", vbTextCompare)
                    Loop

                    If pe = 0 Then
                        doLogErr("Scan Error #2")
                        ReturnValue = False
                        GoTo failedexit
                    End If

                    ' The image search starts at pe, after the last stylesheet link found.
                    ps = InStr(pe, Response, "<img", vbTextCompare)
                    Do While ps > 0
                        ps = InStr(ps, Response, "src=", vbTextCompare)
                        ps = InStr(ps, Response, """", vbBinaryCompare) + 1
                        pe = InStr(ps, Response, """", vbBinaryCompare)
                        Dim ss = Trim(Mid(Response, ps, pe - ps))
                        Dim sURL = getDomain(edikte_base_url) & ss
                        Dim sPFAD = getAppPath() & "\temp\html\edikte" & Replace(ss, "/", "\")

                        If isInsideFolder(getAppPath() & "\temp\html", sPFAD) Then
                            Dim dl_done = inet.getURL(sURL, "", "", sPFAD)
                        End If

                        ps = InStr(ps, Response, "<img", vbTextCompare)
                    Loop

                End If
            Catch ex As Exception
                doLogErr("Exception:" & ex.Message)
                setTaskStatus(TaskID, "FEHLER!", "Scan Error #2", "stop")
                ReturnValue = False
                GoTo failedexit
            End Try

            ' Attribute values beginning with a double quote and a slash lose the slash, making
            ' root-relative links relative to the saved HTML file; scripts are then removed by
            ' cleanSCRIPT.
            Response = cleanSCRIPT(Replace(Response, """/", """"))

            Try
                ' FileMode.Create truncates the previous entry's HTML. The text is written in
                ' Windows-1252 after text2html.
                Dim fssaveDocument As New FileStream(tempPath, FileMode.Create, FileAccess.Write)
                Dim swsaveDocument As New StreamWriter(fssaveDocument, System.Text.Encoding.GetEncoding("Windows-1252"))

                swsaveDocument.Write(
                    text2html(Response)
                )

                swsaveDocument.Close()
                fssaveDocument.Close()
            Catch ex As Exception
                doLogErr("Exception:" & ex.Message)
                setTaskStatus(TaskID, "FEHLER!", "Dateizugriff!", "stop")

                ' Fehler : file permission, file lock
                GoTo failedexit
            End Try

            Dim edt As New edkHelper.EDIKT

            ' getEdikt fills edt from the page; a parse failure aborts the whole scan, not just
            ' this entry.
            If Not e_ext.getEdikt(Response, edt) Then
                e_ext = Nothing

                doLogErr("Scan Error #3")
                setTaskStatus(TaskID, "FEHLER!", "Scan Error #3", "stop")

                ReturnValue = False
                GoTo failedexit
            End If

            setTaskStatus(TaskID, "läuft", "(" & ii & "/" & i & ") erstelle PDF Datei...", "run")

            ' AKTENZEICHEN
            Dim aktenzeichen = Replace(edt.Aktenzeichen, " ", "")
            aktenzeichen = Replace(aktenzeichen, "/", "_")
            Dim kennung = "e" & edt.GerichtID & "_" & aktenzeichen
            Dim filename As String = kennung & ".pdf"
            ' Stays empty when the target file is locked, so the row is still inserted but with an
            ' empty pdf column.
            Dim pdf_atname = ""

            e.setTitleSubject(edt.Titel)

            Try
                ' A locked PDF is logged and kept while the loop continues; only an exception
                ' during conversion aborts the scan.
                If Not fileisopen(dok_basispfad & "\edikte\" & filename) Then
                    delfile(dok_basispfad & "\edikte\" & filename)
                    e.ConvertHtmlFileToFile(tempPath, dok_basispfad & "\edikte\" & filename)

                    doLogDbg("PDF Datei (" & ii & "/" & i & ") erstellt...")

                    pdf_atname = filename
                Else
                    doLogErr("Fehler bei PDF-Erstellung: Datei {" & dok_basispfad & "\edikte\" & filename & "} ist für Schreibzugriff gesperrt!")
                    setTaskStatus(TaskID, "ERROR!", "Fehler bei der PDF-Erstellung! (Dateizugriff)", "stop")
                End If
            Catch ex As Exception
                doLogErr("Exception:" & ex.Message)
                setTaskStatus(TaskID, "ERROR!", "Fehler bei der PDF-Erstellung!", "stop")
                If sys_debug_html Then saveDoc(Response, getAppPath() & "\log\edikt_fehler (" & edt.GerichtID & " " & aktenzeichen & ") " & dt2ts(Now) & ".htm")
                ReturnValue = False
                GoTo failedexit
            End Try

            ' Only company debtors get a company register number; for private persons fn stays
            ' empty and the row is ignored by the number match in checkEdikte.
            Dim fn = ""   ' FN(01019s)

            ' geb datum
            ' adresse
            Dim strNULL = "NULL"  ' fixes geb. datum
            Dim strStrasse = ""
            Dim strOrt = ""
            Dim strPLZ = ""
            Dim strName = ""

            If edt.Schuldnertyp = edkHelper.Personentyp.firma Then
                fn = edt.SchuldnerFirma.Firmenbuchnummer
                strStrasse = edt.SchuldnerFirma.Adresse.Strasse
                strOrt = edt.SchuldnerFirma.Adresse.Ort
                strPLZ = edt.SchuldnerFirma.Adresse.PLZ
                strName = edt.SchuldnerFirma.Firmenname
            Else
                ' A birth date that fails to parse is logged, and the row is stored with NULL
                ' instead.
                If Not edt.SchuldnerPrivat.Geburtsdatum = "NULL" Then
                    Try
                        strNULL = dt2str(CDate2(edt.SchuldnerPrivat.Geburtsdatum))
                    Catch ex As Exception
                        doLogErr("Exception:" & ex.Message)
                        doLogErr("Fehler bei " & edt.SchuldnerPrivat.Geburtsdatum & ": " & ex.Message, , True)
                    End Try
                End If
                strStrasse = edt.SchuldnerPrivat.Adresse.Strasse
                strOrt = edt.SchuldnerPrivat.Adresse.Ort
                strPLZ = edt.SchuldnerPrivat.Adresse.PLZ

                ' A second postcode is kept in parentheses, e.g. "1010(1020)", and checkEdikte
                ' splits it back into separate lookups.
                If edt.SchuldnerPrivat.Adresse.PLZ2 <> "" Then
                    strPLZ = strPLZ & "(" & edt.SchuldnerPrivat.Adresse.PLZ2 & ")"
                End If

                strName = edt.SchuldnerPrivat.Name
            End If

            ' Single quotes in values are replaced by an acute accent so they cannot end the SQL
            ' string literals. The dt column is lastBekannt for every row, which is what the
            ' delete above and the dt >= filters in checkEdikte rely on.
            dbGHOST.execSQL("insert into edikte (az,fn,pdf,dt,sname,plz,ort,strasse,gebdat) values ('" & Replace(edt.Aktenzeichen, "'", "´") & "','" & Replace(fn, "'", "´") & "','" & Replace(pdf_atname, "'", "´") & "'," & dt2str(cDate2(lastBekannt)) & ",'" & Replace(strName, "'", "´") & "','" & Replace(strPLZ, "'", "´") & "','" & Replace(strOrt, "'", "´") & "','" & Replace(strStrasse, "'", "´") & "'," & strNULL & ");")
        Next

        ' The converter and parser are released only on this success path.
        e = Nothing
        e_ext = Nothing

        setTaskStatus(TaskID, "läuft", "Edikte eingelesen...", "run")

        ' Saved before matching runs, so a later run with the same lastBekannt stops at the Like
        ' check even if matching produced nothing.
        dbGHOST.saveSetting("hide_sys_ds_edikte", lastBekannt)

        ' checkEdikte as written always returns True, so reaching this line means success.
        ReturnValue = checkEdikte(lastBekannt)

        setTaskStatus(TaskID, "beendet", "Einträge erfolgreich analysiert (" & i & ")", "success")
failedexit:
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Runs two passes over rows dated on or after lastBekannt: an exact company-number match, then
    ''' a fuzzy name match that skips rows the first pass already hit. Each hit creates a follow-up
    ''' task when a responsible employee is found, and collects mail text and PDF attachments for
    ''' one summary mail at the end. The parameter shadows the field of the same name.
    ''' </summary>
    Public Function checkEdikte(ByVal lastBekannt)
        Dim ReturnValue = True
        Dim firmno

        Dim EdikteDa = False
        ' An empty warning address disables all mail collection below; the tasks are created
        ' regardless.
        Dim mailAdresse = zu_edikte_warnung_email

        Dim mailBodyFN = ""

        ' -----------------------------------------------------
        ' 05.02.2008
        '
        ' -> SP-MATCH
        '

        Dim sendMailOnly = False    ' wird eine reine Mailwarnung aufgrund Namenstreffer gesendet?

        ' Attachments are stored from index 1 upward, since mailListNo is incremented before each
        ' store; index 0 stays empty.
        Dim mailList(90) As String  ' liste von attachments
        Dim mailListNo = 0          ' anzahl anhänge

        Dim mailBody = ""           ' Mailinhalt
        ' -----------------------------------------------------

        setTaskStatus(TaskID, "läuft", "Firmenbuch Matching...", "run")

        ' In the first pass only FirmenbuchNr is set on this request object.
        Dim qarg As New BMDNTCSSOAP.TBMDGhostGetFirmenbuchPersonRequest
        ' Holds the ids of rows hit by company number, so the name pass can skip them.
        Dim SearchList As New ArrayList

        ' Both passes and the mail depend on the login; if it fails the function does nothing and
        ' still returns True.
        If ntcs_login() Then

            Using conn As New OleDbConnection(dbGHOST.connectionString)
                conn.Open()
                ' Only rows that carry a company number are read here.
                Using cmd As New OleDbCommand("select * from edikte where(fn<>'' and dt>=" & dt2str(cDate2(lastBekannt)) & ")", conn)
                    Using reader As OleDbDataReader = cmd.ExecuteReader
                        Do While reader.Read
                            firmno = getNumeric(Trim(Replace(reader(2), "FN", "")))
                            doLogDbg("überprüfe FB Match für:" & firmno & "(" & reader(2) & ")")
                            If Not firmno = "" Then

                                qarg.FirmenbuchNr = firmno

                                ' Each returned person is re-checked below, and only those whose
                                ' normalised number equals firmno count as a hit.
                                Dim fp As BMDNTCSSOAP.TBMDPersonObj() = ntcs_GetFirmenbuchPersonListe(qarg)

                                If Not fp Is Nothing Then

                                    For Each FBP As BMDNTCSSOAP.TBMDPersonObj In fp
                                        ' These shared fields are overwritten for every candidate,
                                        ' so afterwards they hold the last one seen.
                                        PER_FIRMENNR = FBP.FirmenNr
                                        PER_PERSONENID = FBP.PersonenID

                                        Dim fn_str = getNumeric(Trim(Replace(FBP.FirmenbuchNr, "FN", "")))

                                        If fn_str = firmno Then
                                            doLogDbg("*match* " & PER_FIRMENNR & ";" & PER_PERSONENID)

                                            ' One id is added per matching candidate, so a row can
                                            ' appear more than once in the list.
                                            SearchList.Add(reader("id"))

                                            Dim pdfname = reader("pdf")
                                            Dim pdfpfad = dok_basispfad & "\edikte\" & pdfname

                                            ' Wiedervorlage
                                            If ntcs_getZustaendigkeit(zu_edikte_zu_mitarb_bereich) = False Then
                                                setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop")
                                            Else
                                                ntcs_createAufgabe("VALNENEXGhost Insolvenz Warnung", zu_edikte_aufgabe_kategorienr, 2, sys_aufgabe_erinnerungtage, "GR", 1, 500, pdfpfad, zu_edikte_aufgabe_dokkat)
                                            End If

                                            ' Mail lines and attachments are gathered only when a
                                            ' warning address is configured.
                                            If Not mailAdresse = "" Then
                                                EdikteDa = True

                                                Dim str_rtr = "*) " & reader("sname") & " (FN " & reader("fn") & "), " & reader("plz") & " " & reader("ort")

                                                mailBodyFN = mailBodyFN & str_rtr & vbNewLine

                                                ' With 91 slots and index 0 unused, at most 90
                                                ' attachments fit.
                                                mailListNo += 1
                                                mailList(mailListNo) = pdfpfad
                                            End If
                                        Else
                                            doLogDbg("ungültiger match " & firmno & " mit " & fn_str)
                                        End If
                                    Next
                                End If
                            End If
                        Loop
                    End Using
                End Using
            End Using

            ' The header is put in front only once, and only if at least one number hit was
            ' collected.
            If EdikteDa Then
                mailBodyFN = "Auslöser: Firmenbuchnummer" & vbNewLine & "Trefferquote: 100%" & vbNewLine & mailBodyFN
            End If

            setTaskStatus(TaskID, "läuft", "Namens Matching...", "run")

            ' Seven counters, one per value of c2v(aMatch.matchHit); they are only used for the
            ' debug log after the loop.
            Dim ematchok As Integer() = {0, 0, 0, 0, 0, 0, 0}

            Using conn2 As New OleDbConnection(dbGHOST.connectionString)
                conn2.Open()
                ' All rows since lastBekannt are read, including those without a company number
                ' and those already hit in the first pass.
                Using cmd2 As New OleDbCommand("select * from edikte where(dt>=" & dt2str(cDate2(lastBekannt)) & ")", conn2)
                    Dim reader As OleDbDataReader
                    reader = cmd2.ExecuteReader

                    ' Init Matching
                    Dim aMatch As New Matching.matching
                    aMatch.LicenseKey = "" ' hier der schlüssel
                    ' With auto-skip enabled, the matcher receives the same percentage that later
                    ' decides what counts as a hit.
                    If sys_matching_autoskip Then
                        aMatch.ParamSkipIfPercentHit = sys_matching_prozentsatz
                        ' die score-anzahl erreichen, wird überprüft= 0 = 100% oder 90 (=90%) bzw. 80 (=80%)...
                    End If

                    Do While reader.Read
                        ' The GoTo leaves the For Each right after Remove, so the enumeration does
                        ' not continue over the changed list.
                        For Each s As Object In SearchList
                            If reader("id") = s Then
                                ' Überspringen, wenn bereits zustimmungshit
                                doLogDbg("Überspringe Datensatz '" & reader("fn") & "', da bereits Treffer ausgelöst.")
                                SearchList.Remove(s)
                                GoTo nextsource
                            End If
                        Next

                        Dim svZname As String = reader("sname")
                        Dim svOrt As String = reader("ort")

                        ' In VB a string compared with Nothing is treated as empty, so blank or
                        ' whitespace-only names are skipped.
                        If Trim(svZname) = Nothing Then GoTo nextsource

                        Dim svPLZ As String = reader("plz")
                        Dim svGebDat = reader("gebdat") ' null auch möglich!

                        ' *hack** 30.06.2008
                        If Not IsDBNull(reader("gebdat")) Then svGebDat = Format(reader("gebdat"), "dd.MM.yyyy")

                        Dim pdfname = reader("pdf")
                        Dim pdfpfad = dok_basispfad & "\edikte\" & pdfname

                        ' A fresh request per row, so the birth date and postcode of the previous
                        ' row do not carry over.
                        qarg = New BMDNTCSSOAP.TBMDGhostGetFirmenbuchPersonRequest

                        If Not IsDBNull(svGebDat) Then
                            qarg.Geburtsdatum = cDate2(svGebDat)
                        Else
                            qarg.Geburtsdatum = Nothing
                        End If

                        Dim plza() As String

                        If Not svPLZ = "" Then
                            If svPLZ.Contains("(") Then
                                ' "1010 (1020)" loses its spaces, "(" becomes a comma and ")" is
                                ' dropped, giving "1010,1020" and then {"1010","1020"}.
                                plza = svPLZ.Replace(" ", "").Replace("(", ",").Replace(")", "").Trim.Split(",")
                                doLogDbg("Es sind mehrere PLZ zum Edikt vorhanden!")
                            Else
                                plza = {svPLZ}
                            End If

                            ' The array grows by one empty element, so {"1010","1020"} becomes
                            ' {"1010","1020",""}; the empty entry is a final lookup without a
                            ' postcode.
                            If zu_edikte_ohne_plz = True Then
                                ReDim Preserve plza(plza.Length)
                                plza(plza.Length - 1) = ""
                                doLogDbg("Zusätzlicher Durchlauf OHNE PLZ im Falle von keinem Treffer wurde aktiviert!")
                            End If

                        Else
                            ' dies stellt sicher, dass noch eine plz übernommen wird...
                            plza = {""}
                        End If

                        ' Set by any hit of this row; it stops the extra pass without a postcode.
                        Dim anderePLZHit As Boolean = False

                        For Each plz2 As String In plza
                            ' An empty entry sends Nothing, so that lookup is not limited by
                            ' postcode.
                            If Not plz2 = "" Then qarg.Plz = plz2 Else qarg.Plz = Nothing

                            ' check only if there are several plz available
                            If zu_edikte_ohne_plz And plz2 = "" And anderePLZHit = True Then
                                doLogDbg("Zusätzlicher Durchlauf OHNE PLZ wurde abgebrochen, da bereits ein Treffer ausgelöst wurde.")
                                Exit For
                            End If


                            If Not IsDBNull(svGebDat) Then
                                ' debug
                                doLogDbg("überprüfe Match für:" & svZname & ";" & svGebDat & ";" & plz2)
                            Else
                                doLogDbg("überprüfe Match für:" & svZname & ";" & plz2)
                            End If

                            ' Reset for each postcode pass, so the same PDF can be attached again
                            ' when another pass also hits.
                            Dim MatchGefunden As Boolean = False
                            Dim fp As BMDNTCSSOAP.TBMDPersonObj() = ntcs_GetFirmenbuchPersonListe(qarg)

                            If Not fp Is Nothing Then

                                For Each FBP As BMDNTCSSOAP.TBMDPersonObj In fp

                                    PER_FIRMENNR = FBP.FirmenNr
                                    PER_PERSONENID = FBP.PersonenID

                                    ' Name, first name and additional name are joined, with DBNull
                                    ' treated as empty and the outer spaces trimmed.
                                    Dim db_name = Trim(IIf(IsDBNull(FBP.Name), "", FBP.Name) & " " & IIf(IsDBNull(FBP.Vorname), "", FBP.Vorname) & " " & IIf(IsDBNull(FBP.Zusatzname), "", FBP.Zusatzname))

                                    ' Stays 0 when the name is empty or the birth dates differ,
                                    ' which is below any positive threshold.
                                    Dim TrefferQuote As Double = 0

                                    If Not db_name = "" Then
                                        Dim t_name = svZname
                                        Dim t_db_name = db_name

                                        ' auf basis des kürzeren strings matchen
                                        If Len(t_db_name) < Len(t_name) Then
                                            ' db_name ersetzt kürzeren name
                                            t_db_name = svZname
                                            t_name = db_name
                                        End If


                                        ' True means skip. It starts True only when the row has a
                                        ' birth date and turns False when the candidate's date is
                                        ' equal or its year is before 1900. So names are compared
                                        ' when the row has no date, the dates agree, or the
                                        ' candidate has no usable date.
                                        Dim gbd_ok As Boolean = Not IsDBNull(svGebDat)

                                        ' gleiches gebdatum überprüfen
                                        If Not IsDBNull(svGebDat) Then
                                            ' A year before 1900 is treated as no birth date on
                                            ' file, so such a candidate is not excluded.
                                            If Year(FBP.Geburtsdatum) > 1899 Then
                                                Dim mygbd = cDate2(svGebDat)
                                                If Year(FBP.Geburtsdatum) = Year(mygbd) And Month(FBP.Geburtsdatum) = Month(mygbd) And Day(FBP.Geburtsdatum) = Day(mygbd) Then
                                                    ' gebuhrtsdatum ist gleich
                                                    gbd_ok = False
                                                End If
                                            Else
                                                ' jahr zu klein
                                                gbd_ok = False
                                            End If

                                        End If

                                        If gbd_ok Then
                                            doLogDbg("überspringe Match von " & db_name & " (" & FBP.Geburtsdatum & ")" & " gegen " & svZname & " (ungleiches Geburtsdatum!)")
                                        Else
                                            doLogDbg("versuche Match von " & db_name & " gegen " & svZname & ":")

                                            Dim matchP As Double = 0

                                            Try
                                                ' If fullMatching throws, matchP stays 0 and the
                                                ' candidate cannot hit.
                                                matchP = aMatch.fullMatching(t_name, t_db_name, True)
                                            Catch ex As Exception
                                                doLogErr("Exception:" & ex.Message)
                                            End Try

                                            Try
                                                ' Rounded to one decimal, so 89.96 becomes 90.0 and
                                                ' meets a threshold of 90.
                                                TrefferQuote = Math.Round(matchP, 1)
                                            Catch ex As Exception
                                                doLogErr("Exception:" & ex.Message)
                                            End Try

                                            ' heft hit
                                            ematchok(c2v(aMatch.matchHit)) += 1
                                            doLogDbg("Match (" & TrefferQuote & "% [" & aMatch.matchHit & "]) " & db_name & ";" & FBP.PLZ & ";" & FBP.Geburtsdatum)
                                        End If
                                    End If

                                    ' Prozentsatz:
                                    ' Treffer bei "verdächtigen" Treffern (worst case = over the top)
                                    If TrefferQuote >= sys_matching_prozentsatz Then

                                        anderePLZHit = True

                                        doLogDbg("Treffer mit " & TrefferQuote & "% (>= " & sys_matching_prozentsatz & "%)")

                                        Dim warningMSG As String = ""

                                        warningMSG = "Der Edikteeintrag " & _
                                        svZname & " " & svPLZ & " " & svOrt & _
                                        " hat eine Übereinstimmung von " & TrefferQuote & _
                                        "% mit dem NTCS-Eintrag: " & _
                                        db_name & ";" & FBP.PLZ & ";" & FBP.Geburtsdatum & vbNewLine & _
                                        "Edikt im Anhang: " & pdfname

                                        ' Below 100 percent, the text asks the reader to check
                                        ' whether the client is really meant.
                                        If TrefferQuote < 100 Then
                                            warningMSG = warningMSG & vbNewLine & "Bitte überprüfen Sie, ob es sich tatsächlich um Ihren Klienten handelt."
                                        End If

                                        ' Eintragen!
                                        ' Wiedervorlage:
                                        If ntcs_getZustaendigkeit(zu_edikte_zu_mitarb_bereich) = False Then
                                            setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop")
                                        Else
                                            ntcs_createAufgabe("VALNENEXGhost Warnung mögliche Insolvenz (" & TrefferQuote & "%)", zu_edikte_aufgabe_kategorienr, 2, sys_aufgabe_erinnerungtage, "GR", 1, 500, pdfpfad, zu_edikte_aufgabe_dokkat, "", warningMSG)
                                        End If

                                        ' sendMailOnly records that at least one name hit went
                                        ' into the mail body.
                                        If Not mailAdresse = "" Then
                                            sendMailOnly = True

                                            mailBody = mailBody & _
                                            warningMSG & vbNewLine & _
                                            vbNewLine
                                            ' -----------------------------------------

                                            If MatchGefunden = False Then
                                                mailListNo += 1
                                                mailList(mailListNo) = pdfpfad

                                                MatchGefunden = True
                                            End If

                                        End If
                                    End If
                                Next
                            End If
                        Next
nextsource:
                    Loop
                End Using
            End Using

            Dim matchSM As String = ""
            ' Logs the seven method counters, e.g. "0:3 1:0 2:1 ...".
            For ii As Object = 0 To 6
                matchSM = matchSM & ii.ToString & ":" & ematchok(ii).ToString & " "
            Next
            doLogDbg("Matchingmethodentreffer: " & matchSM)

            '
            ' -----------------------------------------------------

            If sendMailOnly = True Then
                mailBodyFN = mailBodyFN & vbNewLine & "Auslöser: Namensmatching" & vbNewLine & mailBody
            End If

            ' Logout happens before mailing, and only on the branch where login succeeded.
            ntcs_logout()

            ' Mail goes out only when there is text, sending is enabled and an address is set. The
            ' attachment array is passed with its empty slot 0 and unused trailing slots.
            If mailBodyFN <> "" And sys_eMail_senden And mailAdresse <> "" Then
                Dim mailText = "VALNENEXGhost hat eine Übereinstimmung gefunden!" & vbNewLine & mailBodyFN
                sendMail(mailAdresse, "Insolvenz Warnung", mailText, mailList)
            End If
        End If

        Return ReturnValue
    End Function
End Class
