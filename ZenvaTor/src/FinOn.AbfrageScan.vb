Imports System.IO
Imports HtmlAgilityPack

Partial Public Class FinOn

    ''' <summary>
    ''' Turns the account page kept in saveWebpage by finon_Abfrage into bookings. It reads the
    ''' saldo table and then every booking row. With direct False, each counted row is stored in
    ''' buchungen with flag 'neu' and added to a CSV file for the booking software. With direct
    ''' True, each row goes into abgabenkonto instead, unless skipAbgKtoAbfrage is set. It returns
    ''' True when the table is empty or all rows were handled. It returns False on path, file,
    ''' database or saldo errors, and also when no booking panel is found at all.
    ''' </summary>
    Function finon_Abfrage_scanPage(ByVal StNr As Object, Optional ByVal KlPfad As Object = "", Optional ByVal bmd5_StapelDateiPfad As Object = "", Optional ByVal direct As Object = False, Optional ByVal bmd5_klient_autobuchen As Object = False) As Boolean
        setTaskStatus(TaskID, "läuft", "Buchungszeilen einlesen...", "run", "")

        Dim retval As Boolean = False
        Dim Saldo_Write_Error As Boolean = False
        Dim DoubleLines As Boolean = False
        Dim DoubleLines_count As Integer = 0
        ' Reset here so that a failed page leaves no saldo from an earlier client; both are set
        ' again further down only when a saldo is read.
        agk_saldo = 0.0
        agk_saldo_date = Date.Now

        ' All CSV lines are built in memory and written in one go at the end, so the overlap check
        ' below can still throw away lines already built.
        Dim sbCSV As String = ""
        ' Set once the newest stored 'vrb' booking has been met in the page, so that overlap check
        ' runs at most once per call.
        Dim inj_lines As Boolean = False

        Dim lastBooking_betrag As Object = ""
        Dim lastBooking_zr As Object = ""
        Dim lastBooking_abg_ar As Object = ""
        Dim lastBooking_butag As Object = ""
        Dim lastBooking_termine As Object = ""
        Dim lastBooking_info As Object = ""

        ' Stays True unless a booking table with rows is found; it is cleared further down only in
        ' that case.
        keine_Daten_vorhanden = True

        ' The newest booking with flag 'vrb' for this firm and tax number (highest id first) marks
        ' where earlier bookings stopped. Only row 0 is read.
        Dim ds As DataSet = dbGHOST.getDS("select butag,abgart,zr,termine,betrag,info from buchungen where(firma=" & finon_firma & " and fastnr='" & klStNr & "' and flag='vrb') order by id DESC;")
        If Not ds Is Nothing Then
            ' The date is kept as ddMMyyyy because it is later compared with each page row's date
            ' formatted the same way.
            lastBooking_butag = Format(ds.Tables(0).Rows(0).ItemArray(0), "ddMMyyyy")
            lastBooking_abg_ar = ds.Tables(0).Rows(0).ItemArray(1)
            lastBooking_zr = ds.Tables(0).Rows(0).ItemArray(2)
            lastBooking_termine = ds.Tables(0).Rows(0).ItemArray(3)
            lastBooking_betrag = ds.Tables(0).Rows(0).ItemArray(4)
            lastBooking_info = n2s(ds.Tables(0).Rows(0).ItemArray(5))

            ' Semicolons become <br> and then go through br2co, so the stored info can be compared
            ' with br2co(Message_Body) from the page.
            lastBooking_info = br2co(lastBooking_info.Replace(";", "<br>"))

            doLogDbg("Letzte verbuchte Zeile (" & lastBooking_butag & ") vorhanden.", "Buchungen", "Debug", False)

            ' A stored amount holding ";" carries several values. For amount, code, period and
            ' type only the part before the first ";" is kept; the info text is not split.
            If InStr(lastBooking_betrag, ";") > 0 Then
                lastBooking_abg_ar = lastBooking_abg_ar.ToString.Split(";")(0).Trim
                lastBooking_zr = lastBooking_zr.ToString.Split(";")(0).Trim
                lastBooking_termine = lastBooking_termine.ToString.Split(";")(0).Trim
                lastBooking_betrag = lastBooking_betrag.ToString.Split(";")(0).Trim
            End If
        Else
            doLogDbg("Keine gepeicherte letzte verbuchte Zeile vorhanden.", "Buchungen", "Debug", False)
        End If

        Dim buchungsdatum_string As String

        ' Both stay Nothing when direct is True. Each later use is either guarded by a Nothing
        ' check or sits inside a direct = False branch.
        Dim fs As FileStream = Nothing
        Dim sr As StreamWriter = Nothing

        Dim ftrenner = finon_trennzeichen

        Dim webpage = saveWebpage
        ' The booking panel is found by its heading text starting with "Buchungen vom".
        Dim BuchungsListeTbl As HtmlNode = getFinOnTable(webpage, "Buchungen vom")

        ' No booking panel at all: the task is closed at 100% with no error, but retval stays
        ' False.
        If IsNothing(BuchungsListeTbl) Then
            doLogErr("Keine Buchungen gefunden zur Steuernummer {" & StNr & "}", "", False, "Debug")
            updateTaskError(TaskID, TaskErrors.ErrorNone, "Keine Buchungen gefunden.")
            updateTaskProgressVal(TaskID, 100)
        Else
            ' The portal shows this text inside an existing panel when the range has no bookings;
            ' that counts as success.
            If BuchungsListeTbl.SelectSingleNode("./div[@class='panel-body']").InnerHtml.Contains("Keine entsprechenden Daten vorhanden") Then
                doLogDbg(hideLast(StNr, 3) & " => Keine entsprechenden Daten vorhanden!", "", "Debug", False)
                updateTaskError(TaskID, TaskErrors.ErrorNone, "Keine Buchungen gefunden.")
                updateTaskProgressVal(TaskID, 100)
                retval = True
            Else
                Dim BuchungsListeTbl_body = BuchungsListeTbl.SelectSingleNode("./div[@class='panel-body']/div[contains(@class, 'table-responsive')]")

                keine_Daten_vorhanden = False

                ' ZRbis is read as ddMMyyyy through offsets 4, 2 and 0. For example, "15032024"
                ' gives 15 March 2024.
                Dim bis_Datum = New Date(SubStr(ZRbis, 4, 4), SubStr(ZRbis, 2, 2), SubStr(ZRbis, 0, 2), 0, 0, 0)
                ' The booking date is the last day of the ZRbis month: first of the month, plus
                ' one month, minus one day. For example, 15 March 2024 gives "20240331", and
                ' February 2024 gives the 29th.
                Buchungsdatum = Format(New Date(bis_Datum.Year, bis_Datum.Month, 1, 0, 0, 0).AddMonths(1).AddDays(-1), "yyyyMMdd")

                buchungsdatum_string = Format(New Date(bis_Datum.Year, bis_Datum.Month, 1, 0, 0, 0).AddMonths(1).AddDays(-1), "dd.MM.yyyy")

                ' The three accounts default to the program settings. They are replaced by the vk
                ' values when vk.Status is True and the vk value is non-empty, which happens only
                ' with direct False.
                Dim kto_Gelder_Unterwegs = finon_gelder_unterwegs
                Dim finon_unklare_Zahlung = finon_unklare_Buchung_FA
                Dim finon_Finanzamtskonto = finon_finanzamtkonto

                If (direct = False) Then
                    doLogDbg("Buchungsdatum: " & buchungsdatum_string, "", "Debug", False)

                    If (vk.Status = True) Then
                        If vk.Gelder_unterwegs <> "" Then
                            kto_Gelder_Unterwegs = vk.Gelder_unterwegs
                        End If
                        If vk.unklare_Zahlung <> "" Then
                            finon_unklare_Zahlung = vk.unklare_Zahlung
                        End If
                        If vk.Finanzamtskonto <> "" Then
                            finon_Finanzamtskonto = vk.Finanzamtskonto
                        End If
                    End If

                    Dim csv_Kl_Pfad, csv_Kl_Filen, bmd5_Pfad As Object

                    Dim errorStr As Object
                    ' The NTCS file is named after the range and today's date, and the same path
                    ' goes into autoverbuchen_fname. Here KlPfad is not replaced when empty.
                    If isNTCSVerbuchung Then
                        csv_Kl_Pfad = KlPfad & "\" & ZRab & "-" & ZRbis & "_" & Format(Now, "ddMMyyyy") & ".csv"
                        autoverbuchen_fname = csv_Kl_Pfad
                        errorStr = "NTCS"
                    Else
                        errorStr = "BMD5.x"
                        ' BMD5 has three cases: auto-booking (stapel file name, also registered in
                        ' the stapel), append mode (buerf file name), or a name built from
                        ' finon_dateiname and the range.
                        If (finon_csv_append Or (finon_autoverbuchen And bmd5_klient_autobuchen)) Then

                            If (finon_autoverbuchen And bmd5_klient_autobuchen) Then '-> Autoverbuchen
                                csv_Kl_Filen = My.Settings.stapel_filename

                                If Trim(KlPfad) = "" Then
                                    KlPfad = getAppPath()
                                    doLogErr("Klientenpfad zur Steuernummer {" & hideLast(StNr, 3) & "} fehlt! Defaultpfad wird verwendet.{" & KlPfad & "}", "", False, "Debug")
                                End If

                                If Trim(bmd5_StapelDateiPfad) = "" Then
                                    bmd5_StapelDateiPfad = getAppPath()
                                    doLogErr("StapelDateiPfad zur Steuernummer {" & hideLast(StNr, 3) & "} fehlt! Defaultpfad wird verwendet.{" & bmd5_StapelDateiPfad & "}", "", False, "Debug")
                                End If

                                csv_Kl_Pfad = KlPfad & "\" & csv_Kl_Filen
                                bmd5_Pfad = bmd5_StapelDateiPfad & "\" & csv_Kl_Filen

                                ' The stapel entry uses bmd5_StapelDateiPfad, while the CSV itself
                                ' is written under KlPfad with the same file name.
                                addVALNENEXStapel(bmd5_Pfad)

                                doLogDbg("Buchungsdatei: '" & csv_Kl_Pfad & "' zum Stapel hinzugef" & ChrW(252) & "gt!", "", "Debug", False)
                            Else
                                csv_Kl_Filen = My.Settings.buerf_filename

                                csv_Kl_Pfad = KlPfad & "\" & csv_Kl_Filen
                            End If
                        Else
                            csv_Kl_Filen = resolveFilename(finon_dateiname, ZRab, ZRbis)

                            If Trim(KlPfad) = "" Then
                                KlPfad = getAppPath()
                                doLogErr("Klientenpfad zur Steuernummer {" & hideLast(StNr, 3) & "} fehlt! Defaultpfad wird verwendet.{" & KlPfad & "}", "", False, "Debug")
                            End If

                            KlPfad = getPath(KlPfad)
                            csv_Kl_Pfad = KlPfad & "\" & csv_Kl_Filen
                        End If
                    End If

                    doLogDbg(errorStr & " CSV Datei:" & csv_Kl_Pfad & " (" & hideLast(klStNr, 3) & ")", "AVBAbfrage", "Debug", False)
                    ' The check is given the full file path, not only the folder. If it fails,
                    ' nothing has been opened yet.
                    If Not checkDir(csv_Kl_Pfad) Then
                        doLogErr("Fehler bei Pfadzugriff!", "", False, "Debug")
                        setTaskStatus(TaskID, "FEHLER!", "Fehler bei Pfadzugriff!", "stop", "")
                        updateTaskError(TaskID, TaskErrors.ErrorOther, "")
                        retval = False
                        Return retval
                    End If

                    Try
                        ' Auto-booking always creates or truncates the file and writes the older
                        ' column header. This matches the older row layout chosen below whenever
                        ' bmd5_klient_autobuchen is set.
                        If (finon_autoverbuchen And bmd5_klient_autobuchen) Then
                            doLogDbg("FinOn Autoverbuchen aktiviert, Autobuchen aktiviert", "", "Debug", False)

                            fs = New FileStream(csv_Kl_Pfad, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                            ' Windows-1252 is used for every CSV written here, so umlauts in texts
                            ' are stored as single bytes.
                            sr = New StreamWriter(fs, System.Text.Encoding.GetEncoding("Windows-1252"))
                            sr.Write("buchdat" & ftrenner & "symbol" &
                                        ftrenner & "belegdat" & ftrenner & "konto" & ftrenner & "gkto" &
                                        ftrenner & "belegnr" & ftrenner & "bucod" & ftrenner & "betrag" & ftrenner & "text" &
                                        ftrenner & "gegenbuchkz" & ftrenner & "verbuchkz" & vbCrLf)
                        Else
                            ' A new file is created with a header when appending is off or no file
                            ' exists yet. Otherwise the file is opened for append without a
                            ' header, so the existing header stays the only one.
                            If (Not finon_csv_append) Or (Not fileexists(csv_Kl_Pfad)) Then 'append disabled or file does not exist
                                doLogDbg("FinOn CSV Append:" & finon_csv_append & " File exists:" & fileexists(csv_Kl_Pfad), "", "Debug", False)

                                fs = New FileStream(csv_Kl_Pfad, FileMode.Create, FileAccess.Write)
                                sr = New StreamWriter(fs, System.Text.Encoding.GetEncoding("Windows-1252"))

                                ' Any VerCompare result other than "<" selects the twelve-column
                                ' layout. The row builder below uses the same test, so header and
                                ' rows agree.
                                If VerCompare(ntcs_NTCSVersion, "2019.22.17") <> "<" Then ' Version 3.0
                                    doLogDbg("NTCS Version " & ntcs_NTCSVersion & " -> neues Dateiformat wird verwendet!", "", "Debug", False)

                                    sr.Write("konto" & ftrenner & "buchdatum" & ftrenner & "gkonto" & ftrenner & "belegnr" & ftrenner & "belegdatum" & ftrenner & "Prozent" & ftrenner & "steuercode" & ftrenner & "buchcode" & ftrenner & "betrag" & ftrenner & "steuer" & ftrenner & "text" & ftrenner & "buchsymbol" & vbCrLf)
                                Else
                                    'Version 2

                                    sr.Write("buchdat" & ftrenner & "symbol" & ftrenner & "belegdat" & ftrenner & "konto" & ftrenner & "gkto" & ftrenner & "belegnr" & ftrenner & "bucod" & ftrenner & "betrag" & ftrenner & "text" & ftrenner & "gegenbuchkz" & ftrenner & "verbuchkz" & vbCrLf)
                                End If
                            Else
                                doLogDbg("FinOn AVB else", "", "Debug", False)

                                fs = New FileStream(csv_Kl_Pfad, System.IO.FileMode.Append, System.IO.FileAccess.Write)
                                sr = New StreamWriter(fs, System.Text.Encoding.GetEncoding("Windows-1252"))
                            End If
                        End If

                    Catch ex As Exception
                        'Fehler: BMD Schreibzugriff
                        doLogErr("Betroffene Datei:" & csv_Kl_Pfad & vbCrLf & ex.Message, "", True, "Debug")

                        doLogErr("Exception:" & ex.Message, "", False, "Debug")

                        setTaskStatus(TaskID, "FEHLER!", "Dateizugriff!", "stop", "")
                        retval = False
                        Return retval
                    End Try
                End If

                'Saldoinformationen.

                Dim t_saldo_stand As String = "0"
                Dim t_saldo_faellig_davonzeile As String = "0"
                Dim t_saldo_faellig As String = "0"
                Dim t_saldo_nicht_faellig As String = "0"
                Dim t_saldo_aussetzung As String = "0"

                ' The saldo table is found by a header cell starting with "Endsaldo". Without it
                ' the run stops, although the CSV file may already have been created or truncated
                ' above.
                Dim BuchungsListeTbl_saldo = BuchungsListeTbl_body.SelectSingleNode(".//table[@class='table table-bordered']/tr/th[starts-with(.,'Endsaldo')]")
                If IsNothing(BuchungsListeTbl_saldo) Then
                    doLogErr("Saldoinformationen nicht gefunden!", "", True, "Debug")
                    If Not sr Is Nothing Then sr.Close()
                    If Not fs Is Nothing Then fs.Close()
                    setTaskStatus(TaskID, "FEHLER!", "Saldoinformationen nicht gefunden!", "stop", "")
                    retval = False
                    Return retval
                Else
                    ' The tax number is formatted the way vollmachtsspiegel stores it. For
                    ' example, "091234567" becomes "09 123/4567".
                    Dim sf_saldo As Object = Left(StNr, 2) & " " & Mid(StNr, 3, 3) & "/" & Right(StNr, 4) ' saldo_FIRMA

                    ' Saldo values are taken from the page and stored only when the range ends
                    ' today. For other ranges the last stored saldo is loaded instead.
                    If Format(Now, "ddMMyyyy") = ZRbis Then ' today
                        ' ParentNode twice climbs from the header cell to its table, so every row
                        ' of the saldo table is scanned.
                        Dim tbl_buchungen_saldo = BuchungsListeTbl_saldo.ParentNode.ParentNode.SelectNodes("tr")

                        ' Each header cell's value is the cell right after it. "davon fällig" is
                        ' tested before "nicht fällig", and Endsaldo is tested before both.
                        For Each curr_tr As HtmlNode In tbl_buchungen_saldo
                            Dim daten = curr_tr.SelectNodes("th|td")
                            For t As Integer = 0 To daten.Count - 1
                                If daten(t).Name = "th" Then
                                    Dim th_text As String = daten(t).InnerText.Trim()

                                    If th_text.Contains("Stand") Then
                                        t_saldo_stand = daten(t + 1).InnerText.Trim() '(Date+Time)
                                    ElseIf th_text.Contains("Endsaldo") Then
                                        t_saldo_faellig = daten(t + 1).InnerText.Trim()
                                    ElseIf th_text.Contains("davon fällig") Then
                                        t_saldo_faellig_davonzeile = daten(t + 1).InnerText.Trim()
                                    ElseIf th_text.Contains("nicht fällig") Then
                                        t_saldo_nicht_faellig = daten(t + 1).InnerText.Trim()
                                    ElseIf th_text.Contains("Aussetzung") Then
                                        t_saldo_aussetzung = daten(t + 1).InnerText.Trim()
                                    End If
                                End If
                            Next
                        Next

                        ' The due saldo is parsed as German format. For example, "1.234,56" gives
                        ' 1234.56. Stand is taken as day.month.year.
                        agk_saldo = Convert.ToDouble(t_saldo_faellig, System.Globalization.CultureInfo.CreateSpecificCulture("de-DE"))
                        agk_saldo_date = cDate2(t_saldo_stand) 'asume date = D.M.Y

                        ' letzteabfrage is set to now. finon_Abfrage compares this with today to
                        ' skip a second portal login on the same day. Each amount is normalized
                        ' with makeVal, and its comma becomes a dot for the SQL literal.
                        dbGHOST.execSQL("update vollmachtsspiegel set letzteabfrage=" & dt2str(Now()) & ", saldoper=" & dt2str(cDate2(t_saldo_stand)) & ",saldo=" & Replace(makeVal(t_saldo_faellig), ",", ".") & ",faellig=" & Replace(makeVal(t_saldo_faellig_davonzeile), ",", ".") & ",nfaellig=" & Replace(makeVal(t_saldo_nicht_faellig), ",", ".") & ",aussetzung=" & Replace(makeVal(t_saldo_aussetzung), ",", ".") & " where firma=" & finon_firma & " and fastnr='" & sf_saldo & "'", "", False)
                    Else
                        Dim dsvm As DataSet = dbGHOST.getDS("select saldoper,saldo from vollmachtsspiegel where(firma=" & finon_firma & " and fastnr='" & sf_saldo & "');")
                        If Not dsvm Is Nothing Then
                            ' A NULL saldo leaves agk_saldo at 0 and agk_saldo_date at now, as
                            ' reset at the start.
                            If Not (dsvm.Tables(0).Rows(0).ItemArray(1) Is System.Convert.DBNull) Then
                                agk_saldo = Convert.ToDouble(dsvm.Tables(0).Rows(0).ItemArray(1), System.Globalization.CultureInfo.CreateSpecificCulture("de-DE"))
                                agk_saldo_date = dsvm.Tables(0).Rows(0).ItemArray(0)
                            End If
                        End If
                    End If
                End If

                Dim cnt As Integer = 0

                Dim lastBooking_buchDatum As String = ""

                'Buchungslisten-Zeilen

                Dim BuchungsListeTbl_zeilen = BuchungsListeTbl_body.SelectNodes(".//table[@class='table table-bordered table-striped']/tbody/tr")

                ' total and cnt drive the progress text and bar. Both shrink for skipped rows, so
                ' the bar still ends near 100%.
                Dim total As Object = BuchungsListeTbl_zeilen.Count
                For i As Integer = 0 To total - 1
                    cnt = cnt + 1

                    setTaskStatus(TaskID, "läuft", "Buchungszeilen einlesen " & cnt & "/" & total, "run", "")
                    updateTaskProgressVal(TaskID, (cnt / total) * 100)

                    Dim BuchungsZeilen = BuchungsListeTbl_zeilen.Item(i).SelectNodes(".//td")

                    ' An empty date cell keeps the date of the row above. Rows sharing a date
                    ' therefore all get the last non-empty date.
                    If BuchungsZeilen(0).InnerText.Trim <> "" Then
                        lastBooking_buchDatum = makeDate(BuchungsZeilen(0).InnerText.Trim)
                    End If

                    Dim a_ausstellungsdatum As String = ""

                    ' Takes the text of the first abbr in the second cell that is non-empty after
                    ' cleanString. It stays empty when every abbr is empty.
                    For Each Div_A As HtmlNode In BuchungsZeilen.Item(1).SelectNodes(".//div")
                        a_ausstellungsdatum = cleanString(Div_A.SelectSingleNode(".//abbr").InnerHtml.Trim, False)

                        If (a_ausstellungsdatum <> "") Then
                            Exit For
                        End If
                    Next

                    Dim Buchungstext As Object = cleanString(deBRTrim(BuchungsZeilen.Item(2).InnerHtml.Trim), False)
                    Buchungstext = Trim(Replace(Buchungstext, "<br>", "", 1, -1, CompareMethod.Text))
                    Dim Abgabetyp As Object = cleanString(BuchungsZeilen.Item(3).InnerHtml.Trim, False)
                    Abgabetyp = Trim(Replace(Abgabetyp, "<br>", "", 1, -1, CompareMethod.Text))
                    Dim Betrag As Object = cleanString(BuchungsZeilen.Item(4).InnerHtml.Trim, False)
                    ' The literal "-0,00 <br>" is removed before all remaining <br> tags, so only
                    ' the amount that follows it stays.
                    Betrag = Betrag.replace("-0,00 <br>", "")
                    Betrag = Trim(Replace(Betrag, "<br>", "", 1, -1, CompareMethod.Text))
                    Dim Message_Body As String = cleanString(deBRTrim(BuchungsZeilen.Item(5).InnerHtml.Trim), False)
                    Dim zeilen_betrag As String = Message_Body
                    ' zeilen_betrag is the sixth cell's text before its first <br>, or the whole
                    ' text when there is none. Only getAbgabeKontoInfo uses it.
                    Dim delimPos As Integer = InStr(1, Message_Body, "<br>", CompareMethod.Text)

                    If delimPos <> 0 Then
                        zeilen_betrag = Trim(Left(Message_Body, delimPos - 1))
                    End If

                    Message_Body = Trim(Replace(Message_Body, "<br>", "", 1, -1, CompareMethod.Text))

                    ' The German amount is made numeric by dropping thousands dots and turning the
                    ' comma into a dot. For example, "-1.234,56" gives -1234.56.
                    Dim BuchungsZeilen_betrag As Object = Val(Replace(Replace(Betrag, ".", ""), ",", "."))
                    Dim t_Buchungstext As Object

                    'Codes/Konto
                    Dim KT_Code As Object

                    ' Rows with an empty amount are skipped. Zero amounts are kept only when
                    ' finon_Autoverbuchen_Nullbuchungen allows them.
                    If (Betrag <> "") And ((BuchungsZeilen_betrag <> 0) Or finon_Autoverbuchen_Nullbuchungen) Then
                        If a_ausstellungsdatum = "" Then
                            ' "*" marks a row without a code. Further down it forces the text to
                            ' finon_zahlung.
                            KT_Code = "*"
                        Else
                            KT_Code = a_ausstellungsdatum
                        End If

                        t_Buchungstext = Trim(a_ausstellungsdatum & " " & Buchungstext)

                        ' The account is chosen in this order: a match from getAbgabeKontoInfo
                        ' (with its text, if any); otherwise the in-transit account for rows
                        ' without a code; otherwise getAbgabeKonto for the code. When that returns
                        ' "", the unclear-payment account is used with the text "Buchung v.
                        ' <date>".
                        Dim akt As AbgabeKontoInfo = getAbgabeKontoInfo(StNr, zeilen_betrag) '!! zeilenbetrag for AbgKto

                        Dim t_AbgKto As Object

                        If Not akt.Status Then
                            If a_ausstellungsdatum = "" Then
                                t_AbgKto = kto_Gelder_Unterwegs
                            Else
                                t_AbgKto = getAbgabeKonto(StNr, KT_Code)

                                If t_AbgKto = "" Then
                                    t_AbgKto = finon_unklare_Zahlung
                                    t_Buchungstext = "Buchung v. " & lastBooking_buchDatum
                                End If
                            End If
                        Else
                            t_AbgKto = akt.Konto

                            If akt.Text <> "" Then
                                t_Buchungstext = akt.Text
                            End If
                        End If

                        ' With info texts switched off, or for rows without a code, every such
                        ' line gets the fixed payment text.
                        If (finon_infotext_verwenden = False) Or (KT_Code = "*") Then
                            t_Buchungstext = finon_zahlung
                        End If

                        ' Position of "Tagessaldo" in the sixth cell, or 0. Only the abgabenkonto
                        ' branch uses it.
                        Dim Message_Body_Tagessaldo As Integer = InStr(1, Message_Body, "Tagessaldo", CompareMethod.Text)

                        If (direct = False) Then
                            ' Jede Zeile! in Datenbank bestimmen nur wenn betrag ungleich 0 ist oder finon di Nullbuchungen verbuechen darf
                            ' autobuchung (datensatz manuell entfernen) auch diese zeile muss berücksichtigt werden.

                            doLogDbg("Buchungszeile speichern (" & lastBooking_buchDatum & ")...", "Buchungen", "Debug", False)
                            ' Each counted row is stored with flag 'neu'. If one insert fails, all
                            ' 'neu' rows of this task are deleted and the file is closed without
                            ' writing any CSV line.
                            If Not dbGHOST.execSQL("insert into buchungen (taskid,fastnr,firma,butag,abgart,zr,termine,betrag,info,flag) values('" & TaskID & "','" & klStNr & "'," & finon_firma & "," & dt2str(cDate2(makerealdate(lastBooking_buchDatum))) & ",'" & empty2spc(a_ausstellungsdatum) & "','" & empty2spc(Buchungstext) & "','" & empty2spc(Abgabetyp) & "','" & Replace(Betrag, "'", "''") & "','" & empty2spc(Message_Body) & "','neu')", "", False) Then
                                dbGHOST.execSQL("delete from buchungen where(taskid='" & TaskID & "' and flag='neu');", "", False)
                                csvlinecount = 0
                                sr.Close()
                                fs.Close()

                                updateTaskProgressVal(TaskID, 100)
                                updateTaskError(TaskID, TaskErrors.ErrorOther, "")
                                setTaskStatus(TaskID, "FEHLER!", "Bitte Debuglog kontrollieren!", "stop", "")

                                retval = False
                                Return retval
                            End If

                            ' Characters five and six of the carried booking date go into the
                            ' belegnr column in both layouts.
                            Dim buchningsdatum_per As String = Mid(lastBooking_buchDatum, 5, 2)

                            ' The twelve-column layout is used only without client auto-booking
                            ' and when the version test passes, as for the header above.
                            If Not bmd5_klient_autobuchen And VerCompare(ntcs_NTCSVersion, "2019.22.17") <> "<" Then 'Version 3.0
                                sbCSV += ""

                                sbCSV += t_AbgKto & ftrenner
                                sbCSV += buchungsdatum_string & ftrenner

                                sbCSV += finon_Finanzamtskonto & ftrenner 'AR-Text-Konto

                                sbCSV += buchningsdatum_per & ftrenner

                                sbCSV += makerealdate(lastBooking_buchDatum) & ftrenner 'ausstellungsdatum
                                sbCSV += "" & ftrenner 'Code1()
                                sbCSV += "" & ftrenner 'Code2
                                ' Booking code "1" for negative amounts and "2" for everything
                                ' else, zero included.
                                sbCSV += IIf(BuchungsZeilen_betrag < 0, "1", "2") & ftrenner
                                sbCSV += makeVal(Betrag) & ftrenner 'als positivbetrag
                                sbCSV += "" & ftrenner 'UST
                                sbCSV += t_Buchungstext & ftrenner  'Text

                                sbCSV += finon_buchungskz

                                sbCSV += "" & vbCrLf
                            Else
                                sbCSV += ""

                                ' buchdat is the month-end date from above, while belegdat is the
                                ' row's own booking date.
                                sbCSV += Buchungsdatum & ftrenner
                                sbCSV += finon_buchungskz & ftrenner
                                sbCSV += lastBooking_buchDatum & ftrenner
                                sbCSV += t_AbgKto & ftrenner

                                sbCSV += finon_Finanzamtskonto & ftrenner 'AR-Text-Konto

                                sbCSV += buchningsdatum_per & ftrenner

                                sbCSV += IIf(BuchungsZeilen_betrag < 0, "1", "2") & ftrenner

                                sbCSV += makeVal(Betrag) & ftrenner 'als positivbetrag
                                sbCSV += t_Buchungstext & ftrenner  'Text

                                sbCSV += finon_gegenbuchkz & ftrenner

                                sbCSV += "A" & vbCrLf
                            End If

                            csvlinecount += 1

                            ' When a page row equals the newest 'vrb' booking on date, code, text,
                            ' type, amount and info, every CSV line built so far (this one
                            ' included) is dropped. That row's 'neu' rows are deleted too. With
                            ' page rows A, B, C and B matching, only C stays.
                            If Not inj_lines Then
                                If lastBooking_butag <> "" Then
                                    If lastBooking_butag = Format(cDate2(makerealdate(lastBooking_buchDatum)), "ddMMyyyy") Then
                                        ' ZEILE GLEICH !?
                                        If (Trim(lastBooking_abg_ar) = Trim(a_ausstellungsdatum) And Trim(lastBooking_zr) = Trim(Buchungstext) And Trim(lastBooking_termine) = Trim(Abgabetyp)) And lastBooking_betrag = Betrag And Trim(lastBooking_info) = Trim(br2co(Message_Body)) Then
                                            csvlinecount = 0
                                            sbCSV = ""
                                            inj_lines = True
                                            dbGHOST.execSQL("delete from buchungen where(taskid='" & TaskID & "' and flag='neu');", "", False)
                                        End If
                                    End If
                                End If
                            End If
                        ElseIf Not skipAbgKtoAbfrage Then
                            ' In the abgabenkonto branch, types containing "Frist" or "fällig" are
                            ' added to the text after a comma.
                            If (Abgabetyp.indexof("Frist") > -1 Or Abgabetyp.indexof("fällig") > -1) Then
                                If (t_Buchungstext <> "") Then
                                    t_Buchungstext = t_Buchungstext & ", "
                                End If

                                t_Buchungstext = t_Buchungstext & Trim(Abgabetyp)
                            End If

                            ' The message part from "Tagessaldo" on is appended in brackets. For
                            ' example, "Zahlung" becomes "Zahlung (Tagessaldo …)".
                            If Message_Body_Tagessaldo <> 0 Then
                                If t_Buchungstext <> "" Then
                                    t_Buchungstext = t_Buchungstext & " "
                                End If

                                t_Buchungstext = t_Buchungstext & "(" & Trim(Mid(Message_Body, Message_Body_Tagessaldo)) & ")"
                            End If

                            Dim sqlBuchung As String = ""

                            ' A row equal to the newest 'vrb' booking becomes the marked one.
                            ' First the "[*] " marker is removed from every abgabenkonto row of
                            ' this number by dropping their first four characters.
                            If lastBooking_butag <> "" Then
                                If lastBooking_butag = Format(cDate2(makerealdate(lastBooking_buchDatum)), "ddMMyyyy") Then
                                    ' ZEILE GLEICH !?
                                    If (Trim(lastBooking_abg_ar) = Trim(a_ausstellungsdatum) And Trim(lastBooking_zr) = Trim(Buchungstext) And Trim(lastBooking_termine) = Trim(Abgabetyp)) And lastBooking_betrag = Betrag And Trim(lastBooking_info) = Trim(br2co(Message_Body)) Then
                                        doLogDbg("Markierung der letzten verbuchten Zeile (" & lastBooking_butag & ") im Abgabenkonto.", "Buchungen", "Debug", False)

                                        sqlBuchung = "[*] " & t_Buchungstext

                                        dbGHOST.execSQL("update abgabenkonto set info=mid(info,5) where info like '%*] %' and fastnr='" & klStNr & "'", "", False)
                                    End If
                                End If
                            End If

                            Dim DB_A_Date = dt2str(cDate2(makerealdate(lastBooking_buchDatum)))
                            Dim DB_Betrag = Replace(makeVal(Betrag), ",", ".")
                            Dim DB_Text = Replace(t_Buchungstext, "'", "''")

                            ' Inserts only when no row with the same date, amount, text and tax
                            ' number exists. The single row of First(ekey) from settings serves as
                            ' the source of the insert-select.
                            dbGHOST.execSQL("insert into abgabenkonto (taskid,belegdat,betrag,info,fastnr) select '" & TaskID & "'," & DB_A_Date & "," & DB_Betrag & ",'" & DB_Text & "','" & klStNr & "' from (SELECT First(ekey) From settings) dummy WHERE Not EXISTS (SELECT 1 From abgabenkonto where belegdat=" & DB_A_Date & " and betrag=" & DB_Betrag & " and info='" & DB_Text & "' and fastnr='" & klStNr & "');", "", False)

                            ' Until the first new row is inserted, rows already present are
                            ' skipped and counted. After one new insert sets Saldo_Write_Error,
                            ' later duplicates are inserted anyway. With page rows X (present), Y
                            ' (new) and Z (present), X is skipped, Y is inserted, and Z is
                            ' inserted by the plain insert.
                            If dbGHOST.affectedRows = 0 And Not DoubleLines Then
                                If Saldo_Write_Error Then
                                    dbGHOST.execSQL("insert into abgabenkonto (taskid,belegdat,betrag,info,fastnr) values('" & TaskID & "'," & DB_A_Date & "," & DB_Betrag & ",'" & DB_Text & "','" & klStNr & "');", "", False)
                                Else
                                    doLogDbg("Buchung: " & lastBooking_buchDatum & "," & DB_Betrag & ",´" & t_Buchungstext & " für " & klStNr & "´ ist bereits in der Abgabenkontotabelle gespeichert.", "", "Debug", False)

                                    DoubleLines_count = DoubleLines_count + 1

                                    'buchung bereits gespeichert (abbruch)
                                    DoubleLines = True
                                End If
                            ElseIf dbGHOST.affectedRows = 1 And DoubleLines Then
                                Saldo_Write_Error = True

                                doLogDbg("Buchung: " & lastBooking_buchDatum & "," & DB_Betrag & ",´" & t_Buchungstext & " für " & klStNr & "´ wird wieder in der Abgabenkontotabelle gespeichert.", "", "Debug", False)

                                DoubleLines = False
                            ElseIf dbGHOST.affectedRows = 0 And DoubleLines Then
                                'nun buchung bereits gespeichert (duplicate) !
                                DoubleLines_count = DoubleLines_count + 1
                            ElseIf dbGHOST.affectedRows = 1 And Not DoubleLines Then
                                'neue buchung (abbruch)

                                Saldo_Write_Error = True
                            End If

                            If sqlBuchung <> "" Then
                                'Buchung als neuste markieren
                                doLogDbg("Korrektur der Markierung der letzten verbuchten Zeile...", "", "Debug", False)

                                Dim last_id As Long = 0
                                Dim sql_select_result As DataSet
                                ' After a fresh insert the newest id in the table is taken.
                                ' Otherwise the id of the existing identical row is looked up, and
                                ' that row receives the "[*] " prefix.
                                If dbGHOST.affectedRows = 1 Then
                                    sql_select_result = dbGHOST.getDS("select max(id) from abgabenkonto;")
                                Else
                                    sql_select_result = dbGHOST.getDS("SELECT id From abgabenkonto where (belegdat=" & DB_A_Date & " and betrag=" & DB_Betrag & " and info='" & DB_Text & "' and fastnr='" & klStNr & "');")
                                End If

                                If Not sql_select_result Is Nothing Then
                                    last_id = sql_select_result.Tables(0).Rows(0).ItemArray(0)
                                End If

                                If last_id > 0 Then
                                    dbGHOST.execSQL("update abgabenkonto set info='[*] '+info where id=" & last_id & ";", "", False)
                                End If
                            End If
                        End If
                    Else
                        ' Skipped rows lower both the total and the counter, so "cnt/total" counts
                        ' only processed rows.
                        total = total - 1
                        cnt = cnt - 1
                    End If
                Next

                If DoubleLines_count > 0 Then
                    doLogDbg(DoubleLines_count & " " & ChrW(252) & "bersprungene Buchung(en) aufgrund fr" & ChrW(252) & "herer Aufnahme.", "", "Debug", False)
                End If

                updateTaskProgressVal(TaskID, 100)

                If (direct = False) Then
                    Try
                        ' The whole buffer is written only now. Lines dropped by the overlap check
                        ' therefore never reach the file.
                        sr.Write(sbCSV)
                        sr.Close()
                        fs.Close()
                    Catch excep As Exception
                        doLogErr("Exception:  " & excep.Message, "", False, "Debug")
                        Try
                            fs.Close()
                        Catch
                        End Try
                        retval = False
                        Return retval
                    End Try
                End If

                ' Reached for both direct modes once all rows are done; the no-data case set True
                ' earlier.
                retval = True
            End If
        End If

        Return retval
    End Function

End Class
