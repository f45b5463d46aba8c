' Runs one task that fetches the Lohnzettel for the tax number klStNr and year Jahr from the FinOn
' web portal, stores their fields in the lohnzettel table and, depending on settings, builds a PDF
' that is passed to the NTCS calls or mailed. Control runs top to bottom: first the guards
' (parameter switch, missing tax number, blocked-account list, vollmachtsspiegel lookup,
' credentials and login), then one request for the list page, then one request per Lohnzettel.
' Each per-slip response is cleaned, parsed, written to the database and converted to a PDF. Rows
' are staged under the task id "TMP" and moved to TaskID only after every slip was read. Shared
' state lives in class members such as TaskID, klStNr, Jahr, finon_firma and the inet client,
' whose httpResponse each parsing step reads right after the matching getURL.
Imports System.Net
Imports ZenvaTor.CUSDF
Imports ZenvaTor.GHFX
Imports ZenvaTor.TaskFX


Partial Public Class FinOn
    ''' <summary>
    ''' Returns True when the task is switched off or completes, and False on errors. It also
    ''' returns False when the portal lists no Lohnzettel, even though that path sets a success
    ''' status. With no declared return type, the Boolean results come back as Object.
    ''' </summary>
    Public Function finon_LohnzettelAbfrage()

        ' The setting is compared with "nein", "ja" and "dok" in this method; "nein" skips the
        ' portal entirely and still counts as success.
        If zu_lohnzettel_aufgabe_kontrolle = "nein" Then
            doLogDbg("Task aufgrund Parametereinstellung (nein) nicht ausgeführt.", "", "Debug", False)
            updateTaskProgressVal(TaskID, 100)
            setTaskStatus(TaskID, "beendet", "FinOn Lohnzettelabfrage wurde nicht ausgeführt.", "success", "")
            Return True
        End If

        Call taskCount()
        ' All rows of this run are staged under this fixed id, and leftovers of an earlier aborted
        ' run are deleted first. Two runs staging at the same time would share, and delete, each
        ' other's rows.
        Dim tmp_id As String = "TMP"
        dbGHOST.execSQL("delete * from lohnzettel where(taskid='" & tmp_id & "');", "", False)
        updateTaskProgressVal(TaskID, 0)
        ' Reformats the tax number into the form searched in vollmachtsspiegel; e.g. "123456789"
        ' gives "12 345/6789". It is built before the empty check, and for an empty klStNr the
        ' result is never used.
        Dim fastei As String = Left(klStNr, 2) & " " & Mid(klStNr, 3, 3) & "/" & Right(klStNr, 4)
        If Trim(klStNr) = "" Then
            updateTaskProgressVal(TaskID, 100)
            updateTaskError(TaskID, TaskErrors.ErrorOther, "")
            setTaskStatus(TaskID, "FEHLER!", "Fehlende Steuernummer! Abfrage kann nicht durchgeführt werden!", "stop", "")
            Return False
        End If

        updateTaskProgressVal(TaskID, 5)

        ' Any result that is not Nothing counts as a hit on the blocked list and aborts. This LIKE
        ' compares the raw klStNr, unlike the formatted fastei used in the next query.
        Dim dsperrliste = dbGHOST.getDS("SELECT fastnr from gesperrteabgabenkonten where fastnr Like '" & Replace(CStr(klStNr), "'", "''") & "'")
        If dsperrliste IsNot Nothing Then
            updateTaskError(TaskID, TaskErrors.ErrorOther, "Keine Berechtigung zur LohnzettelAbfrage für dieses Steuernummer!")
            setTaskStatus(TaskID, "FEHLER!", "FinOn Berechtigungs Fehler.", "stop", "")
            doLogErr("Keine Berechtigung zur Abfrage der Steuernummer {" & hideLast(klStNr, 3) & "}", "", False, "Debug")
            updateTaskProgressVal(TaskID, 100)
            Return False
        End If

        updateTaskProgressVal(TaskID, 10)
        ' Takes firma from the first matching row whose p90 starts with J. finon_firma is used
        ' again at the end to pick the fallback mail address.
        Dim dsf = dbGHOST.getDS("SELECT firma from vollmachtsspiegel where fastnr like '" & Replace(fastei, "'", "''") & "' and p90 like 'J%';")
        If dsf IsNot Nothing Then
            finon_firma = dsf.Tables(0).Rows(0).Item("firma")
        Else
            updateTaskError(TaskID, TaskErrors.ErrorOther, "FinOn Zugangsdaten konnten nicht ermittelt werden.")
            setTaskStatus(TaskID, "FEHLER!", "FinOn Zugangsdaten konnten nicht ermittelt werden.", "stop", "")
            doLogErr("Firma zur Steuernummer {" & hideLast(klStNr, 3) & "} nicht ermittelbar. (§90a BAO)", "", False, "Debug")
            updateTaskProgressVal(TaskID, 100)
            Return False
        End If
        updateTaskProgressVal(TaskID, 15)


        ' Unlike the other exits, this one leaves progress at 15 and sets no status in this
        ' method.
        If getFinOnLogin() = False Then
            Return False
        End If


        setTaskStatus(TaskID, "läuft", "Prüfe FinOn Login...", "run", "")
        If Not finon_login() Then
            setTaskStatus(TaskID, "FEHLER!", "FinOn Lohnzettelabfrage Fehler.", "stop", "")
            updateTaskProgressVal(TaskID, 100)
            Return False
        End If
        updateTaskProgressVal(TaskID, 20)

        Dim tmp_stnr = klStNr
        Dim Art As String
        Dim add_postdata As String
        Dim finon_page As String
        ' Years above 2016 use the Datenübermittlungen page with the fields stnr_ausw and
        ' zeitraum; older years use the Steuerakt page with fastnr and zr. In both cases the
        ' @reqkey@ placeholder is replaced by finon_reqkey. Art only labels status texts and debug
        ' file names.
        If getInt(Jahr, 0) > 2016 Then
            Art = "Datenübermittlungen"
            finon_page = finon_base_url & finon_page_datenuebermtlg.Replace("@reqkey@", finon_reqkey)
            add_postdata = "stnr_ausw=" & tmp_stnr & "&zeitraum=" & Jahr & "&submit=Weiter"
        Else
            Art = "Steuerakt"
            finon_page = finon_base_url & finon_page_steuerakt.Replace("@reqkey@", finon_reqkey)
            add_postdata = "fastnr=" & tmp_stnr & "&zr=" & Jahr & "&submit=Weiter"
        End If

        ' tmp_url is reused for each slip's print view, while finon_page keeps the list URL and is
        ' passed as the last argument of those later getURL calls.
        Dim tmp_url As String = finon_page

        setTaskStatus(TaskID, "läuft", "Abfrage " & Art & " " & hideLast(tmp_stnr, 3) & "...", "run", "")
        ' The list page is posted with the form fields plus finon_postdataAdd. A 401 status gets
        ' its own output before the common error path.
        If inet.getURL(tmp_url, "", "", "", add_postdata & finon_postdataAdd, "") = False Then
            If inet.httpStatusCode = HttpStatusCode.Unauthorized Then
                output401Error(tmp_url)
            End If
            updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
            setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")
            finon_logout()
            updateTaskProgressVal(TaskID, 100)
            Return False
        End If
        ' Catches errors the portal reports inside an otherwise successful HTTP response; any
        ' non-zero result aborts and logs out.
        Dim err = getFinOnErrorsDIV(False)
        If err <> 0 Then
            updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
            setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")
            finon_logout()
            updateTaskProgressVal(TaskID, 100)
            Return False
        End If
        updateTaskProgressVal(TaskID, 25)

        'Debug Only-----------------------------------------------------------------------

        Dim tmp = GHFX.cleanSCRIPT(inet.httpResponse)
        If sys_debug_html Then
            saveDoc(inet.httpResponse, getAppPath & "\log\finon_Lohnzettelabfrage_" & Art & "_" & Jahr & "_" & hideLast(tmp_stnr, 3) & "_" & GHFX.dt2ts(Now) & ".htm")
        End If
        '-----------------------------------------------------------------------------
        setTaskStatus(TaskID, "läuft", "Prüfung auf vorhandene Lohnzettel...", "run", "")
        updateTaskProgressVal(TaskID, 30)
        ' getFinOnTable looks for the section titled "Lohnzettel" in the list page. Nothing ends
        ' the run with a success status but a False result.
        Dim sec_struktur_lz = getFinOnTable(inet.httpResponse, "Lohnzettel")
        If IsNothing(sec_struktur_lz) Then
            setTaskStatus(TaskID, "beendet", "Lohnzettelabfrage beendet.", "success", "")
            doLogDbg("Keine Lohnzettel im Steuerakt (" & hideLast(klStNr, 3) & "/" & Jahr & ") gefunden.", "", "Debug", False)
            finon_logout()
            updateTaskProgressVal(TaskID, 100)
            Return False
        End If

        ' The panel body holds one "row pad-both" div per Lohnzettel; the portal's no-data text in
        ' it is treated like a missing section.
        Dim sec_struktur_lz_panel = sec_struktur_lz.SelectSingleNode("./div[@class='panel-body']")
        If sec_struktur_lz_panel.InnerHtml.Contains("Keine entsprechenden Daten vorhanden") Then
            setTaskStatus(TaskID, "beendet", "Lohnzettelabfrage beendet.", "success", "")
            doLogDbg("Keine Lohnzettel im Steuerakt (" & hideLast(klStNr, 3) & "/" & Jahr & ") gefunden.", "", "Debug", False)
            finon_logout()
            updateTaskProgressVal(TaskID, 100)
            Return False
        End If

        Dim pdf_dateien() As String
        Dim pdf_merge_file As String = ""
        ' lz_count numbers every panel, including skipped ones, while pdf_count counts only PDFs
        ' actually made. Despite its name, pdfCreated holds the number of panels.
        Dim lz_count As Integer = 0
        Dim pdfCreated As Integer = 0
        Dim pdf_count As Integer = 0

        'Liste der Lohnzettellinks aufbauen
        Dim LZ_Panels = sec_struktur_lz_panel.SelectNodes("./div[@class='row pad-both']")
        ' With no panels, pdfCreated is 0 and ReDim to -1 gives an empty array; the Else branch
        ' below then aborts with an error.
        pdfCreated = If(LZ_Panels Is Nothing, 0, LZ_Panels.Count)
        Dim tmp_dateiPfad = getAppPath() & "\temp\finon_lz_tmp.htm"
        ReDim pdf_dateien(pdfCreated - 1)

        Dim tmp_zipfile = getAppPath() & "\Vorlagen\fon.zip"
        Dim tmp_extractPath = getAppPath() & "\temp\"
        ' fon.zip is extracted into temp before the loop. The HTML saved for conversion has
        ' "/fon/" rewritten to "fon/", so its references resolve relative to the temp file;
        ' temp\fon\ is cleared at the end.
        Call unzip(tmp_zipfile, tmp_extractPath, True, "", Nothing, "")
        If Not IsNothing(LZ_Panels) Then
            For Each lz In LZ_Panels
                lz_count += 1
                doLogDbg("Lohnzettel " & lz_count & "/" & pdfCreated & " wird verarbeitet...", "", "Debug", False)

                Dim art_lz As String = ""
                Dim zeitraum As String = ""
                Dim soz_stel_lz As String = ""
                Dim beschaeft_lz As String = ""
                Dim LZ_aussteller As String = ""

                ' The code expects at least three col-sm cells per panel: index 0 holds the type,
                ' 1 the period, and 2 the print-view link, whose text is taken as the issuer.
                Dim tmp_ul = lz.SelectNodes(".//div[contains(@class, 'col-sm')]")

                zeitraum = tmp_ul(1).LastChild.InnerText.Trim
                art_lz = tmp_ul(0).LastChild.InnerText.Trim
                Dim tmp_url_pdfprint = tmp_ul(2).SelectSingleNode(".//a[@href]")
                Dim tmp_url_slug = tmp_url_pdfprint.GetAttributeValue("href", String.Empty)
                LZ_aussteller = tmp_url_pdfprint.InnerText.Trim
                ' The href slug is appended to finon_base_url and passed through remdblslash.
                tmp_url = remdblslash(finon_base_url & tmp_url_slug)

                setTaskStatus(TaskID, "läuft", "Aufruf der Lohnzetteldaten...", "run", "")
                ' A failed print-view request aborts the whole run; rows already staged under TMP
                ' stay until the next run deletes them.
                If inet.getURL(tmp_url, "", "", "", "", finon_page) = False Then
                    doLogErr("Druckansicht Abfrage Fehler", "", False, "Debug")
                    updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
                    setTaskStatus(TaskID, "FEHLER!", "FinOn Druckansicht Fehler.", "stop", "")
                    finon_logout()
                    updateTaskProgressVal(TaskID, 100)
                    Return False
                End If

                'Debug Only-----------------------------------------------------------------------

                tmp = GHFX.cleanSCRIPT(inet.httpResponse)
                ' tmp now holds the script-cleaned print view. Despite the debug marker, it is
                ' what gets parsed and converted to PDF below.
                If sys_debug_html Then
                    saveDoc(inet.httpResponse, getAppPath & "\log\finon_Lohnzettelabfrage_(" & lz_count & ")_" & Jahr & "_" & hideLast(tmp_stnr, 3) & "_" & GHFX.dt2ts(Now) & ".htm")
                End If
                '-----------------------------------------------------------------------
                updateTaskProgressVal(TaskID, 40)
                ' Progress is set to 40 for every slip, so it does not advance between slips.
                setTaskStatus(TaskID, "läuft", "Einlesen der Lohnzetteldaten...", "run", "")

                Dim doc As New HtmlAgilityPack.HtmlDocument
                doc.LoadHtml(tmp)
                Dim pdf_header As String = ""
                Dim LZ_Title = doc.DocumentNode.SelectSingleNode("//div[@class='row heading']/h1")
                If Not IsNothing(LZ_Title) Then
                    pdf_header = LZ_Title.InnerText.Trim
                    ' Only h1 headings starting with "Lohnzettel", "Mitteilung" or
                    ' "Datenübermittlung - Lohnzettel" (plain or entity-encoded) are read. Other
                    ' slips are skipped before any row is written, so they get no END row and no
                    ' PDF.
                    If pdf_header.StartsWith("Lohnzettel") = False And
                    pdf_header.StartsWith("Mitteilung") = False And
                        pdf_header.StartsWith("Daten&uuml;bermittlung - Lohnzettel") = False And
                        pdf_header.StartsWith("Datenübermittlung - Lohnzettel") = False Then
                        doLogDbg("Lohnzetteltyp `" & pdf_header & "` wird nicht eingelesen.", "", "Debug", False)
                        Continue For
                    End If
                Else
                    doLogDbg("Unbekannter Lohnzetteltyp wird nicht eingelesen.", "", "Debug", False)
                    Continue For
                End If

                ' For "Lohnzettel" and "Mitteilung", the first ten characters are exactly that
                ' word. Datenübermittlung headings would give "Datenüberm", so they are mapped to
                ' "Lohnzettel". Only this type looks up Soziale Stellung and Beschäftigung; other
                ' types pass empty strings to empty2spc.
                Dim lz_type As String = pdf_header.Substring(0, 10)
                If pdf_header.StartsWith("Daten&uuml;bermittlung - Lohnzettel") = True Or
                    pdf_header.StartsWith("Datenübermittlung - Lohnzettel") = True Then
                    lz_type = "Lohnzettel"
                End If
                If lz_type = "Lohnzettel" Then
                    soz_stel_lz = findGetNDTxt(doc, "Soziale Stellung")
                    beschaeft_lz = findGetNDTxt(doc, "Beschäftigung")
                End If

                ' Each slip starts with five field rows (Fld plus vStr): period, type, social
                ' status, employment and issuer. Its amount rows and a closing END row follow. The
                ' issuer text goes through makesafestring instead of quote doubling.
                dbGHOST.execSQL("insert into lohnzettel (taskid,Fld,vStr,dt) values('" & tmp_id & "','ZEITRAUM','" & empty2spc(Replace(zeitraum, "'", "''")) & "'," & GHFX.dt2str(Now) & ");", "", False)
                dbGHOST.execSQL("insert into lohnzettel (taskid,Fld,vStr,dt) values('" & tmp_id & "','ART','" & empty2spc(Replace(art_lz, "'", "''")) & "'," & GHFX.dt2str(Now) & ");", "", False)
                dbGHOST.execSQL("insert into lohnzettel (taskid,Fld,vStr,dt) values('" & tmp_id & "','ARBNEHMER_SOZ_STELLUNG','" & empty2spc(Replace(soz_stel_lz, "'", "''")) & "'," & GHFX.dt2str(Now) & ");", "", False)
                dbGHOST.execSQL("insert into lohnzettel (taskid,Fld,vStr,dt) values('" & tmp_id & "','ARBNEHMER_BESCHAEFT','" & empty2spc(Replace(beschaeft_lz, "'", "''")) & "'," & GHFX.dt2str(Now) & ");", "", False)
                dbGHOST.execSQL("insert into lohnzettel (taskid,Fld,vStr,dt) values('" & tmp_id & "','AUSZSTELLE_NAME','" & empty2spc(makesafestring(LZ_aussteller)) & "'," & GHFX.dt2str(Now) & ");", "", False)

                'Tabellenkopf ermitteln
                Dim typenr = 0
                Dim typehead = ""
                ' Each panel-sub-heading inside a basic panel starts a table, and its header cells
                ' decide how many columns the following rows carry.
                Dim LZ_Blocks = doc.DocumentNode.SelectNodes("//div[@class='panel panel-default panel-basic']/div[@class='panel-body']/div[contains(@class, 'panel-sub-heading')]")
                For Each lzb In LZ_Blocks

                    ' When a block has no header cells, typehead from the previous block is kept,
                    ' so that block is read with the previous block's type.
                    Dim LZ_Headers = lzb.SelectNodes(".//div[contains(@class, 'col-sm-')]")
                    If Not IsNothing(LZ_Headers) Then
                        typehead = ""
                        typenr = 0
                        For Each lzh In LZ_Headers
                            typehead += "," & lzh.InnerText.Trim
                        Next
                        ' Header texts are joined with a leading comma, which Substring(1) drops,
                        ' and " in EUR" is removed. For example "Legende", "KZ", "Betrag in EUR"
                        ' gives "Legende,KZ,Betrag", which is type 3. Empty header cells leave
                        ' only commas, such as ",,,," for the five-column form.
                        typehead = typehead.Substring(1).Replace(" in EUR", "")
                    End If
                    If typehead = "Legende,Betrag" Or typehead = "Legende," Then typenr = 2
                    If typehead = "Legende,KZ,Betrag,KZ,Betrag" Or typehead = ",,,," Then typenr = 1
                    If typehead = "Legende,KZ,Betrag" Or typehead = "Legende,," Then typenr = 3
                    ' An unrecognised header skips just this table, not the slip; the remaining
                    ' blocks are still read.
                    If typenr = 0 Then
                        doLogErr("Unbekannter Headertyp: " & typehead & ", Tabelle wird übersprungen.", "", False, "Debug")
                        Continue For
                    End If

                    doLogDbg("Headertyp=" & typenr, "", "Debug", False)
                    Dim kz1lok = ""
                    Dim kz1 = ""
                    Dim wert1lok = ""
                    Dim wert1 = ""
                    Dim legende = ""

                    ' Rows are searched under the heading's parent, the panel body, so every row
                    ' of that body is read for this table.
                    Dim LZ_Panels_r = lzb.ParentNode.SelectNodes(".//div[(@class='row pad-both')]")

                    For Each lzp In LZ_Panels_r
                        Dim lz_row_details = lzp.SelectNodes(".//div[contains(@class, 'col-sm')]")

                        ' Apostrophes and double quotes become ´, so legende can sit inside the
                        ' single-quoted SQL literal without doubling.
                        legende = lz_row_details(0).LastChild.InnerText.Trim.Replace("'", "´").Replace("""", "´")
                        If typenr = 1 Then
                            'Spalten: Legende | KZ 1 | Betrag | kZ 2 | Betrag
                            Dim kz1l = lz_row_details(1).LastChild.InnerText.Trim
                            Dim w1l = lz_row_details(2).LastChild.InnerText.Trim
                            Dim kz1n = lz_row_details(3).LastChild.InnerText.Trim
                            Dim w1n = lz_row_details(4).LastChild.InnerText.Trim
                            ' The left KZ/Betrag pair wins, and the right pair is used only when
                            ' the left cell is empty; e.g. left "" and right "245" gives kz1
                            ' "245".
                            If kz1l = "" Then kz1 = kz1n Else kz1 = kz1l
                            If w1l = "" Then wert1 = w1n Else wert1 = w1l
                        ElseIf typenr = 2 Then
                            'Spalten: Legende | Betrag
                            wert1 = lz_row_details(1).LastChild.InnerText.Trim
                        ElseIf typenr = 3 Then
                            'Spalten: Legende | KZ | Betrag
                            kz1 = lz_row_details(1).LastChild.InnerText.Trim
                            wert1 = lz_row_details(2).LastChild.InnerText.Trim
                        End If

                        ' maxStr limits the amount to 50 and the legend to 250 characters before
                        ' the insert.
                        wert1 = maxStr(wert1, 50)
                        legende = maxStr(legende, 250)
                        Dim kz1Quo = "'" & Replace(kz1, "'", "''") & "'"
                        ' An empty KZ is written as SQL NULL rather than an empty string; an empty
                        ' amount is handled the same way below.
                        If kz1.Trim = "" Then kz1Quo = "NULL"
                        ' Despite its name, numcheckok becomes True when a non-empty amount fails
                        ' isNumerisch, and such a row is not inserted. Empty amounts are still
                        ' inserted with NULL.
                        Dim numcheckok = False
                        Dim wert1Quo = "'" & wert1 & "'"
                        If wert1.Trim = "" Then
                            wert1Quo = "NULL"
                        Else
                            If isNumerisch(wert1) = False Then
                                numcheckok = True
                                doLogDbg("Zeile wird wegen ungültigem Betrag {´" & wert1 & "´} übersprungen.", "", "Debug", False)
                            End If
                        End If
                        If numcheckok = False Then
                            dbGHOST.execSQL("insert into lohnzettel (taskid,Legende,KZ,Betrag,dt) values('" & tmp_id & "','" &
                                            legende & "'," & kz1Quo & "," & wert1Quo & "," & GHFX.dt2str(Now) & ");", "", False)
                        End If
                    Next
                Next
                ' Marks where one slip's rows stop and the next slip's begin within the staged
                ' rows.
                dbGHOST.execSQL("insert into lohnzettel (taskid,Fld) values('" & tmp_id & "','END');", "", False)
                ' PDFs are made for "ja", "dok" or when zu_lohnzettel_rueckfall_immer is set; the
                ' same condition controls merging below. The file name carries lz_count, so names
                ' stay distinct when slips are skipped.
                If zu_lohnzettel_aufgabe_kontrolle = "ja" Or zu_lohnzettel_aufgabe_kontrolle = "dok" Or zu_lohnzettel_rueckfall_immer Then
                    pdf_count += 1
                    pdf_merge_file = getAppPath() & "\temp\" & "Lohnzettel " & Jahr & " (Abfragedatum " & Format(Now, "dd.MM.yyyy") & ")_" & lz_count & ".pdf"
                    doLogDbg("PDF wird erstellt: " & pdf_merge_file, "", "Debug", False)

                    Dim tmp_PDF As New PDF
                    tmp_PDF.setTitleSubject("Lohnzettel " & Jahr & " (Abfragedatum " & Format(Now, "dd.MM.yyyy") & ")")
                    ' The same temp HTML file is overwritten for every slip and deleted only after
                    ' merging.
                    saveDoc(tmp.replace("/fon/", "fon/"), tmp_dateiPfad)
                    tmp_PDF.ConvertHtmlFileToFile(tmp_dateiPfad, pdf_merge_file)
                    ' Indexing by pdf_count - 1 fills the array from slot 0 without gaps when
                    ' slips are skipped, though the array can have more slots than PDFs.
                    pdf_dateien(pdf_count - 1) = pdf_merge_file
                End If
            Next
        Else
            updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
            setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")
            doLogErr("Kein Lohnzettellink im Steuerakt {" & hideLast(klStNr, 3) & "/" & Jahr & "} gefunden.", "", False, "Debug")
            finon_logout()
            updateTaskProgressVal(TaskID, 100)
            Return False
        End If

        Dim pdf_stor = ""
        ' Whenever the NTCS or mail step below runs, this block has run too, since both need "ja",
        ' "dok" or rueckfall_immer; pdf_stor is then set.
        If zu_lohnzettel_aufgabe_kontrolle = "ja" Or zu_lohnzettel_aufgabe_kontrolle = "dok" Or zu_lohnzettel_rueckfall_immer Then
            doLogDbg(pdf_count & " PDF Dateien werden zusammengefügt...", "", "Debug", False)

            pdf_stor = getAppPath() & "\temp\Lohnzettel " & Jahr & " (Abfragedatum " & Format(Now, "dd.MM.yyyy") & ").pdf"
            ' A single PDF is just renamed to the final name. Several are merged with a note about
            ' following pages, and their part files are deleted.
            If pdf_count = 1 Then
                Rename(pdf_dateien(0), pdf_stor)
            Else
                mergePDF(pdf_dateien, pdf_stor, pdf_count & " Lohnzettel auf Folgeseiten")
                For i = 0 To pdf_count - 1
                    delfile(pdf_dateien(i))
                Next
            End If
            delfile(tmp_dateiPfad)
        End If

        ' Only a run that reached this point moves its staged rows from TMP to the real TaskID;
        ' aborted runs never do.
        dbGHOST.execSQL("update lohnzettel set taskid='" & TaskID & "' where(taskid='" & tmp_id & "');", "", False)
        ' Starts False and stays False when ntcs_login fails or getMitarbeiter reports no match,
        ' which triggers the fallback mail. For settings other than "ja" or "dok" it is set True,
        ' so mail then goes out only with rueckfall_immer.
        Dim ntcs_reuckstellung_ok As Object = False
        If zu_lohnzettel_aufgabe_kontrolle = "ja" Or zu_lohnzettel_aufgabe_kontrolle = "dok" Then
            If ntcs_login() Then
                ' The getMitarbeiter result decides the next step. "ja" then calls
                ' ntcs_createAufgabe and "dok" calls ntcs_createDokument, both passing pdf_stor
                ' and zu_lohnzettel_aufgabe_dokkat.
                ntcs_reuckstellung_ok = getMitarbeiter(CStr(klStNr), CInt(zu_lohnzettel_zu_mitarb_bereich), False)
                If ntcs_reuckstellung_ok = False Then
                    setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop", "")
                Else
                    If zu_lohnzettel_aufgabe_kontrolle = "ja" Then
                        ntcs_createAufgabe("Kontrolle Lohnzettel " & Jahr, CInt(zu_lohnzettel_zu_mitarb_bereich), 2, CInt(zu_lohnzettel_aufgabe_erinnerungtage), "GR", 1, 500, pdf_stor, CStr(zu_lohnzettel_aufgabe_dokkat), "Lohnzettel " & Jahr & " (Abfragedatum " & Format(Now, "dd.MM.yyyy") & ")", "", False)
                    ElseIf zu_lohnzettel_aufgabe_kontrolle = "dok" Then
                        ntcs_createDokument("Lohnzettel " & Jahr & " (Abfragedatum " & Format(Now, "dd.MM.yyyy") & ")", pdf_stor, CStr(zu_lohnzettel_aufgabe_dokkat), CInt(Jahr), Postkennzeichen.KeinPoststück, Nothing, False, "")
                    End If
                End If
                ntcs_logout()
            End If
        Else
            ntcs_reuckstellung_ok = True
        End If

        ' The fallback mail needs an "@" in the configured address, plus either rueckfall_immer or
        ' a failed NTCS step; ntcs_errormsg is appended to the body.
        If zu_lohnzettel_rueckfall_email.Contains("@") And (zu_lohnzettel_rueckfall_immer = True Or ntcs_reuckstellung_ok = False) Then
            Dim toEMail = getStNreMail(CStr(klStNr))
            ' An address tied to the tax number wins; otherwise getFirmaEMailStr derives one from
            ' the fallback setting and finon_firma.
            If toEMail = "" Then toEMail = getFirmaEMailStr(CStr(zu_lohnzettel_rueckfall_email), finon_firma)
            sendMail(toEMail, "Kontrolle Lohnzettel " & Jahr, "Lohnzettel " & Jahr & " im Anhang." & vbNewLine & ntcs_errormsg, pdf_stor, False, "", False)
        End If

        ' The final PDF is removed with delfile once filing and mailing are done.
        delfile(pdf_stor)

        finon_logout()
        ' Clears temp\fon\, the folder filled from fon.zip before the loop.
        Call cleanupOldFiles(0, getAppPath() & "\temp\fon\", "", True, "", True)
        updateTaskProgressVal(TaskID, 100)
        setTaskStatus(TaskID, "beendet", "FinOn Lohnzettelabfrage erfolgreich beendet.", "success", "")

        Return True

    End Function


End Class
