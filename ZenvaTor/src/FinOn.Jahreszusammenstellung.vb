' Reads the postings for one tax number and the year in Jahr from the FinOn web portal and stores
' each posting line in the jahreszusammenstellung table. finon_Jahreszusammenstellung checks the
' tax number against a blocked list and an authorisation table, logs in, posts the account search
' form, and keeps the response in saveWebpage before logging out.
' finon_Jahreszusammenstellung_scanPage then parses that stored page, so it must run only after
' saveWebpage has been filled. sqlStr and sqlNum prepare values for the SQL strings.
' processStoredAbgKontoData narrows the ZRab/ZRbis query period against abgabenkonto rows that are
' already stored.
Imports System.Globalization
Imports System.Net
Imports HtmlAgilityPack

Partial Public Class FinOn
    ''' <summary>
    ''' Every Exit Function path keeps the False assigned at the start. True is returned only after
    ''' the page has been stored and scanned, and scanPage's own result is not checked, so a page
    ''' without postings still ends as success.
    ''' </summary>
    Public Function finon_Jahreszusammenstellung()
        finon_Jahreszusammenstellung = False
        taskCount()
        If Trim(klStNr) = "" Then
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, "")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "Fehlende Steuernummer! Abfrage kann nicht durchgeführt werden!", "stop", "")
        ElseIf dbGHOST.getDS("SELECT fastnr from gesperrteabgabenkonten where fastnr like '" & Replace(CStr(klStNr), "'", "''") & "'") IsNot Nothing Then
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, "Keine Berechtigung zur Jahreszusammenstellung für dieses Steuernummer!")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Berechtigungs Fehler.", "stop", "")
            doLogErr("Keine Berechtigung zur Abfrage der Steuernummer {" & hideLast(klStNr, 3) & "}", "", False, "Debug")
            Return False
        Else
            ' Rebuilds the tax number in the stored form with a space and a slash, e.g.
            ' "123456789" becomes "12 345/6789". A 9-character number is split so that each
            ' character is used exactly once.
            Dim myStNr = Left(klStNr, 2) & " " & Mid(klStNr, 3, 3) & "/" & Right(klStNr, 4)
            ' Only rows whose p90 starts with J qualify. If several rows match, the firma of the
            ' first row is used.
            Dim ds As DataSet = dbGHOST.getDS("SELECT firma from vollmachtsspiegel where fastnr like '" & Replace(myStNr, "'", "''") & "' and p90 like 'J%';")  'checked! p90 like J
            If ds IsNot Nothing Then
                finon_firma = ds.Tables(0).Rows(0).Item("firma")
            Else
                TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, "FinOn Zugangsdaten konnten nicht ermittelt werden.")
                TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Zugangsdaten konnten nicht ermittelt werden.", "stop", "")
                doLogErr("Firma zur Steuernummer {" & hideLast(klStNr, 3) & "} nicht ermittelbar. (§90a BAO)", "", False, "Debug")
                Return False
            End If
            ' If getFinOnLogin returns False, no branch runs and the function returns False
            ' without setting a task status.
            If getFinOnLogin() Then
                TaskFX.setTaskStatus(TaskID, "läuft", "Prüfe FinOn Login...", "run", "")
                If Not finon_login() Then
                    TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Jahreszusammenstellung Fehler.", "stop", "")
                    Exit Function
                End If
                Dim myKlStNr As Object = klStNr
                ' The @reqkey@ placeholder in the account page path is replaced with the current
                ' finon_reqkey before the page is fetched.
                Dim finon_url = finon_base_url & finon_page_steuerkonto.Replace("@reqkey@", finon_reqkey)
                TaskFX.setTaskStatus(TaskID, "läuft", "Initialisierung Klient " & hideLast(myKlStNr, 3) & "...", "run", "")
                If Not inet.getURL(finon_url, "", "", "", "", "") Then
                    ' A 401 gets its own output first, then the generic FinOn error handling runs
                    ' and the session is logged out.
                    If inet.httpStatusCode = HttpStatusCode.Unauthorized Then output401Error(finon_url)
                    doLogErr("Jahreszusammenstellung Fehler #1", "", False, "Debug") : TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, FinOnErrorMessage) : TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "") : finon_logout()
                    Exit Function
                Else
                    ' A Nothing result means the kontoCommand form was not on the page. The raw
                    ' page is saved under log with the masked tax number and a timestamp so it can
                    ' be inspected.
                    Dim arrFormFields As Object = inet.getFormFields(inet.httpResponse, "kontoCommand", "")
                    If arrFormFields Is Nothing Then
                        saveDoc(inet.httpResponse, getAppPath() & "\log\finon_jahreszusammenstellung_" & hideLast(myKlStNr, 3) & "_" & dt2ts(Now()) & ".htm")
                        doLogErr("Formulardaten nicht gefunden!", "", False, "Debug")
                        TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
                        TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")
                        finon_logout()
                        Exit Function
                    Else
                        'SetFields
                        inet.setArrField(arrFormFields, "suchob", myKlStNr, "")
                        ' aa999 is sent together with its companion field _aa999. zr999 carries
                        ' the year in Jahr, and suchob carries the unformatted tax number.
                        inet.setArrField(arrFormFields, "aa999", "true", "")
                        inet.setArrField(arrFormFields, "_aa999", "on", "")
                        inet.setArrField(arrFormFields, "zr999", Jahr, "")

                        ' Element 1 of the field array holds the form target path. Its first
                        ' character is dropped before it is appended to the base URL, and
                        ' remdblslash removes doubled slashes. The element is cleared before the
                        ' array is encoded into sendData.
                        finon_url = remdblslash(finon_base_url & Mid(arrFormFields(1), 2))
                        arrFormFields(1) = ""
                        Dim sendData As Object = inet.makeURLString(arrFormFields, True)
                        TaskFX.setTaskStatus(TaskID, "läuft", "Abfrage Jahreszusammenstellung " & hideLast(myKlStNr, 3) & "...", "run", "")
                        ' Passing sendData makes this a request that carries the filled form data.
                        If Not inet.getURL(finon_url, "", "", "", sendData, "") Then
                            doLogErr("Jahreszusammenstellung Fehler", "", False, "Debug") : TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, FinOnErrorMessage) : TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "") : finon_logout()
                            Exit Function
                        Else
                            If sys_debug_html Then saveDoc(inet.httpResponse, getAppPath() & "\log\finon_Jahreszusammenstellung_" & hideLast(myKlStNr, 3) & "_" & dt2ts(Now()) & ".htm")
                            ' The portal can report errors inside the page even when the HTTP
                            ' request succeeded, so a nonzero count from getFinOnErrorsDIV stops
                            ' the task.
                            If getFinOnErrorsDIV(False) <> 0 Then
                                doLogDbg("FinOnError", "finon_Jahreszusammenstellung", "Debug", False)
                                TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, FinOnErrorMessage) : TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "") : finon_logout()
                                Exit Function
                            Else
                                ' The response is stored before logout, because scanning works
                                ' only on saveWebpage and needs no open session.
                                saveWebpage = inet.httpResponse
                                finon_logout()
                                finon_Jahreszusammenstellung_scanPage()

                                TaskFX.setTaskStatus(TaskID, "beendet", "FinOn Jahreszusammenstellung erfolgreich beendet.", "success", "")
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Turns each table row of the stored page into one or more inserted rows. It returns False
    ''' when the table is missing or reports no data, and True after all rows are processed.
    ''' </summary>
    Function finon_Jahreszusammenstellung_scanPage()
        TaskFX.setTaskStatus(TaskID, "läuft", "Buchungszeilen einlesen...", "run", "")
        Dim html As Object = saveWebpage
        ' The table is located by its heading text. When it is missing, progress is set to 100 so
        ' the task does not appear stuck.
        Dim tableReportList As HtmlAgilityPack.HtmlNode = getFinOnTable(html, "Buchungen bis")
        If IsNothing(tableReportList) Then
            doLogErr("Keine Buchungen gefunden zur Steuernummer {" & klStNr & "}", "", False, "Debug") : TaskFX.updateTaskProgressVal(TaskID, 100) : Return False
        End If
        If tableReportList.SelectSingleNode("./div[@class='panel-body']").InnerHtml.Contains("Keine entsprechenden Daten vorhanden") Then
            doLogErr("Keine entsprechenden Daten gefunden zur Steuernummer {" & klStNr & "}", "", False, "Debug") : TaskFX.updateTaskProgressVal(TaskID, 100) : Return False
        End If
        ' Only body rows of the bordered, striped table inside the panel body are read.
        Dim tableItems As HtmlAgilityPack.HtmlNodeCollection = tableReportList.SelectSingleNode("./div[@class='panel-body']/div[contains(@class, 'table-responsive')]").SelectNodes(".//table[@class='table table-bordered table-striped']/tbody/tr")
        Dim maxItems = tableItems.Count
        Dim ctr = 0
        For iCtr = 0 To maxItems - 1
            ctr = ctr + 1
            TaskFX.setTaskStatus(TaskID, "läuft", "Buchungszeilen einlesen " & ctr & "/" & maxItems, "run", "")
            ' The progress value is the share of rows done, e.g. row 3 of 12 gives 25.
            TaskFX.updateTaskProgressVal(TaskID, (ctr / maxItems) * 100)
            Dim tds As HtmlAgilityPack.HtmlNodeCollection = tableItems(iCtr).SelectNodes(".//td")
            ' Column 1 holds one or more type entries inside an abbr, separated by <br>. For each
            ' part, the text after its first ">" is kept, e.g. "x>ABC" gives "ABC", and a part
            ' without ">" is only trimmed.
            Dim fld1 = cleanString(tds(1).SelectSingleNode(".//abbr").InnerHtml.Trim, False)
            Dim a1 As String() = Split(fld1, "<br>", -1, CompareMethod.Text)
            Dim fld1Str = ""
            For iCtr2 = 0 To a1.Length - 1
                Dim a2 = a1(iCtr2)
                Dim pos = InStr(a2, ">") + 1
                If pos > 1 Then fld1 = Trim(Mid(a2, pos)) Else fld1 = Trim(a2)
                fld1Str = fld1Str & ";" & fld1
            Next
            ' Ensures the string still has a leading separator, so that Mid(…, 2) and Split below
            ' yield at least one element.
            If fld1Str = "" Then fld1Str = ";"
            a1 = Split(Mid(fld1Str, 2), ";", -1, CompareMethod.Text)
            Dim fld2 As String() = Split(cleanString(deBRTrim(tds(2).InnerHtml.Trim), False), "<br>", -1, CompareMethod.Text)
            Dim fld3 As String() = Split(cleanString(tds(3).InnerHtml.Trim, False), "<br>", -1, CompareMethod.Text)
            Dim fld4 = cleanString(tds(4).InnerHtml.Trim, False)
            Dim fld4_1 As String() = Split(fld4, "<br>", -1, CompareMethod.Text)
            Dim f4Length As Integer = fld4_1.Length - 1
            Dim fld5 = cleanString(deBRTrim(tds(5).InnerHtml.Trim), False)
            Dim fld5_1 As String() = Split(fld5, "<br>", -1, CompareMethod.Text)
            'per Abgabe (meist 1), kann es mehrere Datenzeilen geben!
            Dim d1 = fld4_1.Length - 1
            For ctr2 = 0 To d1
                fld4 = Trim(fld4_1(ctr2))
                Dim fld2_1 As String = Trim(fld2(ctr2))
                Dim fld1_1 As String = Trim(a1(ctr2))
                Dim fld5_1_1
                ' With exactly two amount lines, both inserted rows get the whole column 5 text
                ' with the <br> tags removed. With any other count, each amount gets its own
                ' column 5 line.
                If d1 = 1 Then
                    fld5_1_1 = Trim(Replace(fld5, "<br>", "", 1, -1, CompareMethod.Text))
                Else
                    fld5_1_1 = Trim(fld5_1(ctr2))
                End If
                Dim abgInfo = getAbgabeInfo(fld1_1)
                ' The decimal comma in the amount is turned into a dot so that sqlNum's invariant
                ' parse reads it. The info text is stored with one trailing space inside the
                ' quotes.
                dbGHOST.execSQL("insert into jahreszusammenstellung (taskid,abgart,betrag,info) values('" & sqlStr(TaskID) & "','" & Replace(CStr(abgInfo), "'", "''") & "'," & sqlNum(nc2z(Replace(makeVal(fld4), ",", "."))) & ",'" & Replace(CStr(fld5_1_1), "'", "''") & " ')", "", False)
            Next
        Next
        TaskFX.updateTaskProgressVal(TaskID, 100)
        Return True
    End Function
    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal.
    ''' </summary>
    Private Function sqlStr(value As Object) As String
        Return Replace(CStr(value), "'", "''")
    End Function
    ''' <summary>
    ''' Parses with the invariant culture and NumberStyles.Float, which has no thousands separators,
    ''' so "12.50" gives "12.5", while "1,234.5" and "abc" both give "0". The "R" format keeps the
    ''' full precision.
    ''' </summary>
    Private Function sqlNum(value As Object) As String
        Dim num As Double
        If Not Double.TryParse(CStr(value), NumberStyles.Float, CultureInfo.InvariantCulture, num) Then num = 0
        Return num.ToString("R", CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Compares the requested period ZRab..ZRbis with the stored belegdat range for this tax
    ''' number. It then shifts a period boundary and tags the reused rows with TaskID, or it deletes
    ''' the stored rows. skipAbgKtoAbfrage ends up True only when the request lies wholly inside the
    ''' stored range.
    ''' </summary>
    Private Sub processStoredAbgKontoData()
        skipAbgKtoAbfrage = False
        Dim sqlStNr As String = Replace(CStr(klStNr), "'", "''")
        Dim ds As DataSet = dbGHOST.getDS("SELECT min(belegdat), max(belegdat) from abgabenkonto where fastnr='" & sqlStNr & "';")
        If ds IsNot Nothing Then
            ' No stored rows give a DBNull minimum, and ZRab and ZRbis then stay unchanged.
            If Not Convert.IsDBNull(ds.Tables(0).Rows(0).ItemArray(0)) Then
                Dim minBelDat As DateTime = ds.Tables(0).Rows(0).ItemArray(0)
                Dim maxBelDat As DateTime = ds.Tables(0).Rows(0).ItemArray(1)
                Dim abDat As DateTime = myCDate(ZRab, "ddMMyyyy")
                Dim bisDat As DateTime = myCDate(ZRbis, "ddMMyyyy")
                doLogDbg("Gespeicherter Zeitraum: " & minBelDat.ToShortDateString & "-" & maxBelDat.ToShortDateString & ", Abfragezeitraum: " & abDat.ToShortDateString & "-" & bisDat.ToShortDateString, "Abgabenkonto", "Debug", False)
                ' The whole request is already stored, so the rows in it are tagged and the period
                ' becomes from the last stored day until today.
                If abDat >= minBelDat And bisDat <= maxBelDat Then
                    skipAbgKtoAbfrage = True
                    ZRab = Format(maxBelDat, "ddMMyyyy")
                    ZRbis = Format(Now, "ddMMyyyy")
                    dbGHOST.execSQL("update abgabenkonto set taskid='" & sqlStr(TaskID) & "' where belegdat>=" & dt2str(abDat) & " and belegdat<=" & dt2str(bisDat) & " and fastnr='" & sqlStNr & "';", "", False)
                    doLogDbg("Abfragezeitraum vollständig vorhanden, AB wird auf letzten Abfragetag gesetzt: " & ZRab, "Abgabenkonto", "Debug", False)
                    Exit Sub
                ElseIf abDat < minBelDat And bisDat > maxBelDat Then
                    dbGHOST.execSQL("delete from abgabenkonto where fastnr='" & sqlStNr & "';", "", False)
                    doLogDbg("Abfragezeitraum liegt komplett ausserhalb.", "Abgabenkonto", "Debug", False)
                    Exit Sub
                ElseIf abDat >= minBelDat And abDat <= maxBelDat Then
                    ZRab = Format(maxBelDat, "ddMMyyyy")
                    dbGHOST.execSQL("update abgabenkonto set taskid='" & sqlStr(TaskID) & "' where belegdat>=" & dt2str(abDat) & " and belegdat<=" & dt2str(bisDat) & " and fastnr='" & sqlStNr & "';", "", False)
                    doLogDbg("Abfragezeitraum BIS liegt ausserhalb, AB wird auf letzten Abfragetag gesetzt: " & ZRab, "Abgabenkonto", "Debug", False)
                    Exit Sub
                ElseIf abDat < minBelDat And bisDat >= minBelDat And bisDat <= maxBelDat Then
                    ZRbis = Format(minBelDat, "ddMMyyyy")
                    dbGHOST.execSQL("update abgabenkonto set taskid='" & sqlStr(TaskID) & "' where belegdat<=" & dt2str(bisDat) & " and fastnr='" & sqlStNr & "';", "", False)
                    doLogDbg("Abfragezeitraum AB liegt ausserhalb, BIS wird modifiziert: " & ZRbis, "Abgabenkonto", "Debug", False)
                    Exit Sub
                ElseIf abDat >= maxBelDat Then
                    If abDat = maxBelDat Then
                        dbGHOST.execSQL("update abgabenkonto set taskid='" & sqlStr(TaskID) & "' where belegdat=" & dt2str(abDat) & " and fastnr='" & sqlStNr & "';", "", False)
                    End If
                    ZRab = Format(maxBelDat, "ddMMyyyy")
                    doLogDbg("Abfragezeitraum liegt oberhalb, AB wird auf letzten Abfragetag gesetzt: " & ZRab, "Abgabenkonto", "Debug", False)
                    Exit Sub
                ElseIf bisDat <= minBelDat Then
                    If bisDat = minBelDat Then
                        dbGHOST.execSQL("update abgabenkonto set taskid='" & sqlStr(TaskID) & "' where belegdat=" & dt2str(bisDat) & " and fastnr='" & sqlStNr & "';", "", False)
                    End If
                    ZRbis = Format(minBelDat, "ddMMyyyy")
                    doLogDbg("Abfragezeitraum liegt unterhalb, BIS wird modifiziert: " & ZRbis, "Abgabenkonto", "Debug", False)
                    Exit Sub
                End If
                doLogDbg("Analyse Abfragezeitraum: " & abDat.ToShortDateString & " - " & bisDat.ToShortDateString & ", stored:" & minBelDat.ToShortDateString & " - " & maxBelDat.ToShortDateString, "", "Debug", False)
            End If
        End If
    End Sub

End Class
