Imports ZenvaTor.GHFX
Imports HtmlAgilityPack
Imports Microsoft.VisualBasic.FileIO
Imports System.Net
Imports System.Drawing

Imports mx.NET.Web
Imports UglyToad.PdfPig
Imports System.Xml
Imports System.Security.Cryptography
Imports USPSVSHelper

Partial Public Class FinOn
    'Properties Steuerakt

    Public Function getNextData(ByVal rd As Xml.XmlReader)
        ' Schleife, bis ein Node vom Typ "text" gefunden wurde (-> der Inhalt)
        getNextData = ""
        ' Advances the reader one node at a time. It stops at the first text node and returns its
        ' value, or at the first end element and returns an empty string. The reader stays on that
        ' node, so the next call continues after it.
        Do While rd.Read
            If rd.NodeType = Xml.XmlNodeType.Text Then
                getNextData = rd.Value
                Exit Do
            ElseIf rd.NodeType = Xml.XmlNodeType.EndElement Then
                Exit Do
            End If
        Loop
    End Function
    ''' <summary>
    ''' Returns True when the list was read to its end or held no open requests. Returns False on a
    ''' failed login, a failed list request, an error on the list page, a wrong list title or a
    ''' wrong tax-file page. A failed request or an error box for one tax file only skips that
    ''' entry.
    ''' </summary>
    Public Function finon_Ergaenzungsersuchen()


        ' This default stays in place on every early exit except the two empty-list exits, which
        ' set True themselves.
        finon_Ergaenzungsersuchen = False

        ' This must be called directly from here, because taskCount logs the name of its immediate
        ' caller with "finon_" removed.
        taskCount()
        Dim sd As Object = ""

        TaskFX.setTaskStatus(TaskID, "läuft", "Prüfe FinOn Login...", "run", "")
        ' Without a session no page can be requested, so the task ends here without calling
        ' logout.
        If Not finon_login() Then
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")
            Exit Function
        End If

        ' The reqkey placeholder is replaced with the session key. The same variable is later
        ' overwritten with each tax-file URL and each download URL.
        Dim url As Object = finon_base_url & finon_page_ergaenzungsersuchen.Replace("@reqkey@", finon_reqkey)
        ' The empty fastnr together with alle=J asks for the entries of all tax numbers.
        Dim postData As Object = "fastnr=&alle=J&_alle=on&Sub=Abfragen"

        TaskFX.setTaskStatus(TaskID, "läuft", "Initialisierung Abfrage...", "run", "")
        ' finon_postdataAdd is appended to every form post in this method.
        If Not inet.getURL(url, "", "", "", postData & finon_postdataAdd, "") Then
            If (inet.httpStatusCode = Net.HttpStatusCode.Unauthorized) Then
                output401Error(url)
            End If
            doLogErr("Seite konnte nicht aufgerufen werden.", "", False, "Debug")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "run", "")
            finon_logout()
            Exit Function
        End If

        ' An error shown on the list page ends the whole task with False after logout, the same as
        ' a failed request.
        If getFinOnErrorsDIV(False) Then
            doLogErr("Fehlermeldung auf Seite gefunden.", "", False, "Debug")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "run", "")
            finon_logout()
            Exit Function
        End If

        ' The comparison ignores case. Finding this notice counts as success with nothing to do.
        If InStr(FinOnErrorMessage, "Es sind keine versendeten oder gespeicherten Ergänzungsersuchen vorhanden", CompareMethod.Text) > 0 Then
            TaskFX.setTaskStatus(TaskID, "läuft", "Keine Ergänzungsersuchen für Firma " & finon_firma & " vorhanden.", "run", "")
            finon_Ergaenzungsersuchen = True

            finon_logout()
            Exit Function
        End If

        sd = inet.httpResponse
        ' The raw list is saved only in HTML debug mode, named by firm and timestamp.
        If sys_debug_html Then saveDoc(sd, getAppPath() & "\log\finon_ergaenzungsersuchen_" & finon_firma & "_" & dt2ts(Now()) & ".htm")

        TaskFX.setTaskStatus(TaskID, "läuft", "Scanne Abfrageergebnis...", "run", "")

        Dim hp As New htmlParser
        ' The title must contain one of the comma-separated fragments. Otherwise the response is
        ' not the list page and the run aborts.
        If Not InStrings(hp.getTitle(sd), "Ersuchen,Erg", ",") Then
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "ABBRUCH! Fehler bei Seitenabfrage!", "run", "")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
            finon_logout()
            Exit Function
        End If

        ' A missing table of unanswered requests is treated like an empty list: the task logs out
        ' and returns True.
        Dim panel As HtmlNode = getFinOnTable(sd, "Unbeantwortete Erg")

        If IsNothing(panel) Then
            TaskFX.setTaskStatus(TaskID, "läuft", "Keine Ergänzungsersuchen für Firma " & finon_firma & " vorhanden.", "run", "")
            finon_Ergaenzungsersuchen = True

            finon_logout()
            Exit Function
        End If

        TaskFX.setTaskStatus(TaskID, "läuft", "Scanne Liste für Firma " & finon_firma & "...", "run", "")

        ' Each matching row is one request. A null collection gives zero rows, so the loop body
        ' never runs.
        Dim rows As HtmlNodeCollection = panel.SelectNodes(".//div[@class='panel-body']/div[@class='row pad-both']")
        Dim anzBuchungszeilen As Integer = If(rows Is Nothing, 0, rows.Count())
        ' cbz counts every row started, including skipped ones, so progress reaches 100 on the
        ' last row. For example, row 3 of 4 shows 75.
        Dim cbz As Object = 0

        For z = 0 To anzBuchungszeilen - 1
            cbz = cbz + 1
            TaskFX.setTaskStatus(TaskID, "läuft", "Buchungszeilen einlesen " & cbz & "/" & anzBuchungszeilen, "run", "")
            TaskFX.updateTaskProgressVal(TaskID, (cbz / anzBuchungszeilen) * 100)

            ' Columns 0 to 2 are read as posting date, taxpayer and content, each from the last
            ' child of its cell.
            Dim cols As HtmlNodeCollection = rows(z).SelectNodes("./div[contains(@class,'col-sm-')]")

            Dim buchdat = cleanString(cols(0).LastChild.InnerText.Trim, False)
            Dim steuerpflichtiger = cleanString(cols(1).LastChild.InnerText.Trim, False)
            Dim inhalt = cleanString(cols(2).LastChild.InnerText.Trim, False)

            ' Only the text before the first hyphen is kept, trimmed. For example, "12 345/6789 -
            ' Name" gives "12 345/6789".
            Dim iBrIndex As Int32 = InStr(1, steuerpflichtiger, "-", CompareMethod.Binary)
            If iBrIndex > 0 Then
                steuerpflichtiger = Trim(Mid(steuerpflichtiger, 1, iBrIndex - 1))
            End If

            'Wenn eine Zustellvollmacht existiert -> Eintrag überspringen
            Dim fn2 As Object = Replace(steuerpflichtiger, "/", "")
            ' Slashes and spaces are removed, so "12 345/6789" becomes "123456789". This plain
            ' form is used for the check below, the form post, document IDs and lookups.
            fn2 = Replace(fn2, " ", "")
            ' Entries accepted by isZustVM are skipped before any request is made for them.
            If isZustVM(fn2) Then
                doLogDbg("Zustellvollmacht für " & steuerpflichtiger & " vorhanden -> keine Aktion.", "Ergänzungsersuchen", "Debug", False)
                TaskFX.setTaskStatus(TaskID, "läuft", "Zustellvollmacht für " & steuerpflichtiger & " vorhanden -> keine Aktion.", "run", "")
                Continue For
            End If

            Dim tDate2 As Date = cDate2(buchdat)
            ' Entries whose posting date lies more than finon_Ergaenzungsersuchen_ErfTage days
            ' before now are skipped. With 30, a date 31 days back is skipped and one 30 days back
            ' is processed.
            If DateDiff(DateInterval.Day, tDate2, DateTime.Now) > finon_Ergaenzungsersuchen_ErfTage Then
                doLogDbg("Letzte Bearbeitung vor über " & finon_Ergaenzungsersuchen_ErfTage & " Tagen -> keine Aktion. (" & buchdat & "," & steuerpflichtiger & ")", "", "Debug", False)
                TaskFX.setTaskStatus(TaskID, "läuft", "Letzte Bearbeitung vor über " & finon_Ergaenzungsersuchen_ErfTage & " Tagen -> keine Aktion.", "run", "")
                Continue For
            End If


            ' The year is the last four characters of the content text and is posted as zr. It
            ' need not be numeric, which the insert below allows for.
            Dim jahrAbfrage As Object = Right(inhalt, 4)
            doLogDbg(String.Format("keine Zustellvollmacht für {0} vorhanden -> Analyse von {1} für Jahr {2} und Datum {3}", steuerpflichtiger, inhalt, jahrAbfrage, buchdat), "", "Debug", False)

            postData = "fastnr=" & fn2 & "&zr=" & jahrAbfrage & "&submit=Weiter"

            url = finon_base_url & finon_page_steuerakt.Replace("@reqkey@", finon_reqkey)

            TaskFX.setTaskStatus(TaskID, "läuft", "Abfrage Steuerakt " & hideLast(fn2, 3) & "...", "run", "")

            ' A failure on one tax file only skips that entry. The session stays open for the next
            ' one.
            If Not inet.getURL(url, "", "", "", postData & finon_postdataAdd, "") Then
                If (inet.httpStatusCode = Net.HttpStatusCode.Unauthorized) Then
                    output401Error(url)
                End If
                doLogErr("Abfrage Fehler", "", False, "Debug")
                TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
                TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "run", "")
                Continue For
            End If

            If getFinOnErrorsDIV(False) Then
                TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
                TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "run", "")
                Continue For
            End If

            ' Unlike a failed request, a wrong page ends the entire run with False. Before that,
            ' the page is saved under the masked number.
            If Not InStrings(hp.getTitle(inet.httpResponse), "Abfragen Veranlagungsakt", ",") Then
                saveDoc(inet.httpResponse, getAppPath() & "\log\finon_stakt_" & hideLast(fn2, 3) & "_err_" & dt2ts(Now()) & ".htm")
                doLogErr("Erwartete Inhaltsseite nicht gefunden!", "", False, "Debug")
                TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
                TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")
                finon_logout()
                Exit Function
            End If

            ' This is kept as the referer for the PDF downloads, because url is overwritten with
            ' each download link.
            Dim urlReferer As String = url

            If sys_debug_html Then saveDoc(inet.httpResponse, getAppPath() & "\log\finon_stakt_" & hideLast(fn2, 3) & "_" & dt2ts(Now()) & ".htm")
            saveWebpage = cleanSCRIPT(inet.httpResponse)

            TaskFX.setTaskStatus(TaskID, "läuft", "Steuerakt einlesen...", "run", "")

            ' abfz counts the request rows with child nodes on this tax-file page. It is used to
            ' make repeated document IDs distinct.
            Dim abfz = 0

            Dim htmlDoc As New HtmlDocument()
            htmlDoc.LoadHtml(inet.httpResponse)

            ' XPath-Ausdruck, um die gewünschten HTML-Nodes auszuwählen
            Dim xp As String = "//div[@role='region'][@aria-label='Ergänzungsersuchen']" &
                   "/div[contains(@class,'card-body')]" &
                   "/div[@class='row pad-both']"

            ' The result is null when the page has no request section, and then the entry is
            ' skipped.
            Dim nodesNote As HtmlNodeCollection = htmlDoc.DocumentNode.SelectNodes(xp)

            If IsNothing(nodesNote) Then
                doLogDbg("Keine Ergänzungsersuchen im Steuerakt vorhanden!", "", "Debug", False)
                Continue For
            End If

            ' Holds the ID of the previous processed row, so that two adjacent rows with identical
            ' data get different IDs.
            Dim lastDocID2 = ""
            For Each n As HtmlNode In nodesNote
                If n.HasChildNodes Then

                    abfz = abfz + 1

                    Dim docid2 = ""

                    'Ergänzungsersuchen auslesen
                    Dim xpCols As String = "./div"

                    'region Ergänzungsersuchen

                    Dim cols2 As HtmlNodeCollection = n.SelectNodes(xpCols)

                    ' The first column holds "Datum" followed by the date. Without that prefix,
                    ' datum2 stays empty.
                    Dim n2 As HtmlNode = cols2(0)
                    Dim datum = n2.InnerText.Trim

                    Dim datum2 = ""
                    If datum.StartsWith("Datum") Then datum2 = datum.Replace("Datum", "").Trim()

                    'Datei
                    n2 = cols2(1).SelectSingleNode("./a[@href]")
                    ' Rows without a link, or whose link does not point to the archive, are
                    ' skipped before lastDocID2 is updated.
                    If Not IsNothing(n2) Then

                        Dim hRef = n2.GetAttributeValue("href", String.Empty)
                        Dim title = n2.InnerText.Trim

                        If hRef.Contains("steueraktArchiv") Then
                            Dim datum3 = datum2.Replace(".", "-")
                            Dim title2 = "Ergänzungsersuchen"
                            ' The ID joins the digits, the date with dots turned into dashes, and
                            ' an MD5 over digits, date, title and year. The same request therefore
                            ' gives the same ID on every run, which lets dokidexists find it.
                            docid2 = "ERG_" & fn2 & "_" & datum3 & "_" & getMD5(fn2 & datum3 & title2 & jahrAbfrage)
                            ' When the previous row produced the same ID, the running row count is
                            ' appended to the hashed title, so the third row hashes
                            ' "Ergänzungsersuchen3". Only adjacent duplicates are told apart this
                            ' way.
                            If lastDocID2 = docid2 Then
                                title2 = title2 & CStr(abfz)
                                docid2 = "ERG_" & fn2 & "_" & datum3 & "_" & getMD5(fn2 & datum3 & title2 & jahrAbfrage)
                            End If

                            ' Days from the posting date to the request's own date. The value is
                            ' negative when the request is older than the posting.
                            Dim datDiff As Int32 = DateDiff(DateInterval.Day, cDate2(buchdat), cDate2(datum2))

                            ' A request dated up to finon_Ergaenzungsersuchen_Datum_Differenz days
                            ' before the posting date is still taken. With 5, a difference of -5
                            ' passes and -6 is skipped.
                            If datDiff >= -finon_Ergaenzungsersuchen_Datum_Differenz Then
                                If Not dokidexists(docid2) Then
                                    If datDiff < 0 Then
                                        doLogDbg("Ergänzungsersuchen (Datumsdifferenz " & -datDiff & " Tage) wird eingelesen...", "", "Debug", False)
                                    Else
                                        doLogDbg("Ergänzungsersuchen wird eingelesen...", "", "Debug", False)
                                    End If

                                    url = remdblslash(finon_base_url & hRef)
                                    Dim file As Object = getAppPath() & "\temp\ergaenzungsersuchen\" & docid2 & ".pdf"
                                    Dim tmpResult = inet.getURL(url, "", "", file, "", urlReferer)
                                    ' A failed download is logged and counted as an error. No
                                    ' record is inserted in this case.
                                    If Not tmpResult Then
                                        doLogErr("Fehler bei Ergänzungsersuchen Inhalten!", "", False, "Debug")
                                        doLogDbg("URL:" & url, "", "Debug", False)
                                        file = ""
                                        TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
                                    Else
                                        Dim tmpTYP = getFileType(file)

                                        ' Anything other than a PDF is neither recorded nor
                                        ' forwarded. An HTML response is renamed with ".htm" so it
                                        ' can be opened, and its path is logged.
                                        If tmpTYP <> "PDF" Then
                                            If tmpTYP = "HTML" Then
                                                Rename(file, file & ".htm")
                                                file = file & ".htm"
                                            End If

                                            doLogErr("Fehler bei Ergänzungsersuchen Download (PDF)! Bitte um Überprüfung der Datei: {" & file & "}", "", False, "Debug")
                                            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
                                            doLogDbg("PDF-URL: " & url, "", "Debug", False)
                                        Else

                                            doLogDbg("Ergänzungsersuchen wird an NTCS übermittelt...", "", "Debug", False)

                                            Dim jahrZahl As Integer
                                            Dim jahrSQL As String = "NULL"
                                            ' A non-numeric year is written as SQL NULL instead of
                                            ' being put into the statement.
                                            If Integer.TryParse(CStr(jahrAbfrage), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, jahrZahl) Then
                                                jahrSQL = jahrZahl.ToString(System.Globalization.CultureInfo.InvariantCulture)
                                            End If

                                            ' The record is inserted before forwarding. A failed
                                            ' deadline or task creation therefore leaves the ID
                                            ' stored. Text values have single quotes doubled.
                                            dbGHOST.execSQL("insert into ergaenzungsersuchen (jahr,firma,fastnr,dokid,lbdat,cap) values(" & jahrSQL & "," & finon_firma & ",'" & Replace(CStr(fn2), "'", "''") & "','" & Replace(docid2, "'", "''") & "'," & dt2str(cDate2(datum2)) & ",'" & Replace(inhalt, "'", "''") & "');", "", False)

                                            ' Forwarding happens only when this returns True.
                                            ' Otherwise OK stays False, which sends the fallback
                                            ' mail below if one is configured.
                                            Dim OK = getMitarbeiter(fn2, zu_databox_zu_mitarb_bereich_VO, False)

                                            If OK = True Then
                                                ' The setting chooses between a deadline, using the
                                                ' office number from getVMSFASTNRDST and the posting
                                                ' date, and a task.
                                                If zu_databox_VO_frist_aufgabe = "frist" Then
                                                    OK = VALNENEX_add_Frist(getVMSFASTNRDST(fn2), "FA", jahrAbfrage, zu_databox_VO_fristart, inhalt & " für " & steuerpflichtiger, 1, file, zu_databox_VO_dokkat, cDate2(buchdat), zu_databox_VO_frist_erinnerungtage, "", Nothing)
                                                Else
                                                    OK = ntcs_createAufgabe(inhalt & " für " & steuerpflichtiger, zu_databox_VO_aufgabe_kategorienr, 2, zu_databox_VO_aufgabe_erinnerungtage, "GR", 1, 500, file, zu_databox_VO_dokkat, inhalt & " für " & steuerpflichtiger, "", False)
                                                End If
                                            End If

                                            'Nur wenn ein Rückfall-Mail gesetzt ist und (immer gesendet wird oder die Nachricht nicht verarbeitet wurde)
                                            If isvalidSetting(zu_databox_VO_rueckfall_email) And (zu_databox_rueckfall_immer = True Or OK = False) Then

                                                ' The address stored for the tax number is
                                                ' preferred, and the firm address from the setting
                                                ' is used only when it is empty.
                                                Dim rMail As String
                                                rMail = getStNreMail(fn2)
                                                If rMail = "" Then rMail = getFirmaEMailStr(zu_databox_VO_rueckfall_email, finon_firma)

                                                sendMail(rMail, inhalt & " für " & steuerpflichtiger, inhalt & " für " & steuerpflichtiger & " vom " & buchdat & " im Anhang." & vbCrLf & ntcs_errormsg, file, False, "", False)

                                            End If

                                        End If
                                    End If
                                Else
                                    ' An ID that already exists is neither downloaded nor
                                    ' forwarded again.
                                    doLogDbg("Ergänzungsersuchen " & docid2 & " wurde bereits aufgenommen.", "", "Debug", False)
                                End If
                            Else
                                doLogDbg("Ergänzungsersuchen vom " & datum2 & " wird übersprungen, da nicht angefordert.", "", "Debug", False)
                            End If
                        Else
                            doLogDbg("Eintrag wird übersprungen, da kein Archivlink vorhanden ist.", "", "Debug", False)
                            Continue For
                        End If
                    Else
                        doLogDbg("Eintrag wird übersprungen, da kein Link vorhanden ist.", "", "Debug", False)
                        Continue For
                    End If

                    'endregion

                    lastDocID2 = docid2
                End If
            Next

        Next

        ' This is reached after all rows. It logs out and returns True even if single entries
        ' failed.
        finon_logout()

        TaskFX.setTaskStatus(TaskID, "läuft", "Analyse der Ergänzungsersuchen für Firma " & finon_firma & " abgeschlossen.", "run", "")
        finon_Ergaenzungsersuchen = True

    End Function

    ''' <summary>
    ''' Builds a change suffix for log texts. For example, True, "a", "b" gives " (von 'a' auf
    ''' 'b')", and False gives an empty string.
    ''' </summary>
    Function addChangeFromTo(active As Boolean, alt As String, neu As String) As String
        If active Then
            Return " (von '" & alt & "' auf '" & neu & "')"
        Else
            Return ""
        End If
    End Function
End Class
