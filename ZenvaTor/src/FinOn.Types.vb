' Holds the data shapes the FinOn code reads and sends, plus helpers that pull information out of
' FinOn pages, files and web-service replies. The JSON message and balance classes are filled by
' Newtonsoft.Json, with MyDateTimeConverter turning millisecond timestamps into dates. The
' power-of-attorney request and response classes grow by inheritance, each numbered class adding
' fields to the one before it. getMeldungen turns the alert boxes of a page into FinOnMeldung
' entries, which getFileError filters. finon_Logdaten logs in, fetches the log table for a date
' range, appends the new rows to one CSV file per month, and stores the newest timestamp as a
' setting so the next run resumes there.
Imports System.IO
Imports System.Text
Imports System.Text.Encoding
Imports System.Net
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports HtmlAgilityPack

Partial Public Class FinOn

#Region "Classes"

    ''' <summary>
    ''' One message entry as it arrives in JSON; the property names must match the JSON keys, since
    ''' no renaming attributes are used.
    ''' </summary>
    Public Class Nachricht
        Public Property id As String
        Public Property name As String
        Public Property tab As Boolean
        Public Property gelesen As Boolean
        ''' <summary>
        ''' The delivery date arrives as a millisecond number, not a date string, so it goes through
        ''' MyDateTimeConverter.
        ''' </summary>
        <JsonConverter(GetType(MyDateTimeConverter))>
        Public Property datum_zustellung As Date
    End Class

    ''' <summary>
    ''' A page of messages; weitere is read as given from the JSON, and nothing shown here pages
    ''' through it.
    ''' </summary>
    Public Class Nachrichten
        Public Property weitere As Boolean
        Public Property Nachrichten As List(Of Nachricht)
    End Class

    ''' <summary>
    ''' Read-only converter that maps epoch milliseconds to a Date; writing is refused.
    ''' </summary>
    Public Class MyDateTimeConverter
        Inherits JsonConverter

        Public Overrides Function CanConvert(objectType As System.Type) As Boolean
            Return objectType Is GetType(Date)
        End Function

        ''' <summary>
        ''' reader.Value is converted to Long by the implicit VB conversion, so the JSON token must
        ''' be an integer (or a numeric string).
        ''' </summary>
        Public Overrides Function ReadJson(reader As JsonReader, objectType As System.Type, existingValue As Object, serializer As JsonSerializer) As Object
            Dim timestamp As Long = reader.Value
            ' The epoch is built as local time and the milliseconds are added without any UTC
            ' shift, so 86400000 yields 2 January 1970 00:00 in local time.
            Return New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Local).AddMilliseconds(timestamp)
        End Function

        ''' <summary>
        ''' Serializing a Date with this converter throws, so these classes can only be
        ''' deserialized.
        ''' </summary>
        Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
            Throw New NotSupportedException()
        End Sub
    End Class

    ''' <summary>
    ''' JSON shape for the account balances, one Saldo per tax number, each with its bookings.
    ''' </summary>
    Public Class Salden
        Public Property salden As List(Of Saldo)
    End Class
    Public Class Saldo
        Public Property stnr As String
        Public Property stnrUnformatted As String
        Public Property saldo As Double
        Public Property eAkt As Boolean
        Public Property buchungen As List(Of Buchungen)
    End Class
    ''' <summary>
    ''' All booking fields are kept as strings, including betrag, so any number parsing happens
    ''' wherever they are used.
    ''' </summary>
    Public Class Buchungen
        Public Property tag As String
        Public Property aa As String
        Public Property zr As String
        Public Property termine As List(Of String)
        Public Property betrag As String
    End Class

    ''' <summary>
    ''' One alert from a FinOn page: its flattened text and its mapped type, as produced by
    ''' getMeldungen.
    ''' </summary>
    Public Class FinOnMeldung
        Public Meldung As String
        Public Typ As FinOnMeldungTyp
    End Class

    ''' <summary>
    ''' Explicit values 0 to 4, so the numbers stay stable if they are stored or compared as
    ''' integers.
    ''' </summary>
    Public Enum FinOnError
        none = 0
        Bundesrechenzentrum = 1
        sonstiges = 2
        Login = 3
        Bevollmaechtigter = 4
    End Enum

    ''' <summary>
    ''' OK is the first member and therefore the default value (0) of a new FinOnMeldung's Typ.
    ''' </summary>
    Public Enum FinOnMeldungTyp
        OK
        Hinweis
        Fehler
        none
    End Enum

    Public Class Verrechnungskonten
        Public Finanzamtskonto As String
        Public Gelder_unterwegs As String
        Public unklare_Zahlung As String
        Public mavStartDate As Date
        Public Status As Boolean

    End Class
    Public Class AbgabeKontoInfo
        Public Konto As String
        Public Text As String
        Public Status As Boolean
    End Class

    ''' <summary>
    ''' Newest request version; it extends VollmachtRequest3 by the extra delivery-address ID, so it
    ''' carries every field of versions 1 to 3 as well.
    ''' </summary>
    Public Class VollmachtRequest4
        Inherits VollmachtRequest3
        'Datenfelder
        Public ZustellAdrIDFinOnWiereg As Long 'Long
    End Class

    ''' <summary>
    ''' The XmlType attribute puts this type into the given XML namespace for XmlSerializer;
    ''' VollmachtRequest4 and VollmachtResponse4 carry no such attribute.
    ''' </summary>
    <System.Xml.Serialization.XmlType(Namespace:="http://solnedex.net/bmdghost")>
    Public Class VollmachtRequest3
        Inherits VollmachtRequest2
        'Datenfelder
        Public ZustellAdrIDFinOn As Long 'Long
    End Class
    <System.Xml.Serialization.XmlType(Namespace:="http://solnedex.net/bmdghost")>
    Public Class VollmachtRequest2
        Inherits VollmachtRequest
        'Datenfelder
        Public Quote_zuruecknehmen As Boolean
    End Class
    ''' <summary>
    ''' Base request with the tax number, the company number and the requested powers, quota range
    ''' and delivery address.
    ''' </summary>
    <System.Xml.Serialization.XmlType(Namespace:="http://solnedex.net/bmdghost")>
    Public Class VollmachtRequest
        'Datenfelder
        Public FASteuerNummer As String
        Public Firma As Long
        Public P90aBAO As Boolean
        Public Steuern As Boolean
        Public Zustellvollmacht As Boolean
        Public Geldvollmacht As Boolean
        Public Quote_Ab As Integer
        Public Quote_Bis As Integer
        Public ZustellAdrID As Integer
        Public ZustellAdresse As String
        Public Vollmacht_alleiniger_Vertreter As Boolean
        Public Ruecklegung_Vollmachten As Boolean
        Public PersonenID As String
        Public PerFirmenNr As Long 'Long
        Public ZustMitarbeiterID_Bescheidzustellung As String
        Public ZustMitarbeiterFirmenNr As Long 'Long
    End Class

    ''' <summary>
    ''' Base response; the four power fields are integers rather than Booleans, so a third state can
    ''' be reported.
    ''' </summary>
    <System.Xml.Serialization.XmlType(Namespace:="http://solnedex.net/bmdghost")>
    Public Class VollmachtResponse
        'Datenfelder
        Public success As Boolean
        Public Name As String
        Public Anschrift As String
        Public Ort As String
        Public FASteuerNummer As String
        Public Bereich As String
        Public Team As String
        Public UIDNummer As String
        Public P90aBAO As Integer '0,1,2=im Aufbau
        Public Steuern As Integer '0,1,2=im Aufbau
        Public Zustellvollmacht As Integer '0,1,2=im Aufbau
        Public Geldvollmacht As Integer '0,1,2=im Aufbau
        Public Quote_Ab As Integer
        Public Quote_Bis As Integer
        Public ZustellAdrID As Integer
        Public ZustellAdresse As String
    End Class
    <System.Xml.Serialization.XmlType(Namespace:="http://solnedex.net/bmdghost")>
    Public Class VollmachtResponse2
        Inherits VollmachtResponse
        'Datenfelder
        Public FinOnNachricht As String
    End Class

    <System.Xml.Serialization.XmlType(Namespace:="http://solnedex.net/bmdghost")>
    Public Class VollmachtResponse3
        Inherits VollmachtResponse2
        'Datenfelder
        Public ZustellAdrIDFinOn As Long 'Long
    End Class

    ''' <summary>
    ''' Adds a second delivery address and its ID alongside the ones inherited from
    ''' VollmachtResponse3.
    ''' </summary>
    Public Class VollmachtResponse4
        Inherits VollmachtResponse3
        'Datenfelder
        Public ZustellWiereg As String
        Public ZustellAdrIDFinOnWiereg As Long 'Long
        Public ZustellAdresseWiereg As String
    End Class
    ''' <summary>
    ''' All string fields start as empty strings rather than Nothing, so they can be concatenated
    ''' without null checks.
    ''' </summary>
    Public Class BescheidInfo
        Public Art As String = ""
        Public Artlang As String = ""
        Public anbringen As String = ""
        Public fastnr As String = ""
        Public DST As String = ""
        Public Bezugsjahr As String = ""
        Public DatumVom As DateTime
        Public Zustelldatum As DateTime
        Public Filename As String = ""
        Public OrgFilename As String = ""
        Public FilePathname As String = ""
        Public Name As String = ""
    End Class
    ''' <summary>
    ''' Placeholder "unbekannt" marks bank data that getFAKonto could not find; FA stays empty in
    ''' that case.
    ''' </summary>
    Public Class FAKonto
        Public FA As String = ""
        Public BIC As String = "unbekannt"
        Public IBAN As String = "unbekannt"
        Public BLZ As String = "unbekannt"
        Public KONTO As String = "unbekannt"
    End Class
    Public Class DBXBParams
        Public Art As String
        Public logtext As String
        Public elink As String
        Public cverfnr As String
        Public bdat As String
    End Class
    Public Class Zustelladresse
        Public Nr As Integer
        Public Adresse As String = ""
        Public PLZ As String = ""
        Public Ort As String = ""

    End Class
    Public Class extLink
        'Neue Property
        Public Property url As String = ""
        'Neue Eigenschaft
        Public Property fkt As String = ""
    End Class
#End Region

    ''' <summary>
    ''' Looks up the bank data of a tax office in Vorlagen\FABANK.csv, whose rows are
    ''' FA;BLZ;KONTO;BIC;IBAN separated by semicolons.
    ''' </summary>
    Public Function getFAKonto(FA As Integer) As FAKonto
        Dim retval As New FAKonto
        Try
            Dim allLines As String() = File.ReadAllLines(GHFX.getAppPath() & "\Vorlagen\FABANK.csv")
            For Each line As String In allLines
                Dim SDATA() As String = line.Split(";")
                ' The first column is converted to Integer, so "012" matches FA 12; a row whose
                ' first column does not convert throws, which ends the search and returns the
                ' defaults.
                If CType(SDATA(0), Integer) = FA Then
                    retval.FA = SDATA(0)
                    retval.BLZ = SDATA(1)
                    retval.KONTO = SDATA(2)
                    retval.BIC = SDATA(3)
                    retval.IBAN = SDATA(4)
                    Return retval
                End If
            Next
            ' No matching row: the defaults of FAKonto are returned.
            Return retval
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "", False, "Debug")
            Return retval
        End Try
    End Function
    ''' <summary>
    ''' The matches ignore case, and the "rdlich" check comes first, so a text containing both
    ''' fragments is reported as behördlich.
    ''' </summary>
    Public Function getDataboxTyp(mld As FinOnMeldung) As String
        If InStr(mld.Meldung, "rdlich", CompareMethod.Text) > 0 Then
            Return "behördlich"
        ElseIf InStr(mld.Meldung, "nlich", CompareMethod.Text) > 0 Then
            Return "persönlich"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Turns every div whose class contains "alert" into a FinOnMeldung, in document order.
    ''' </summary>
    Function getMeldungen(ByVal pdata As String) As FinOnMeldung()
        Dim stmp As String = ""
        ' Working array with room for ten entries; it is trimmed to the real count before
        ' returning.
        Dim rslt As FinOnMeldung() = New FinOnMeldung(9) {}
        Dim mldCount As Integer = -1

        Dim mldDoc As New HtmlAgilityPack.HtmlDocument

        mldDoc.LoadHtml(pdata)

        ' No alert at all returns an empty array rather than Nothing, so callers can loop over the
        ' result directly.
        Dim mlds As HtmlNodeCollection = mldDoc.DocumentNode.SelectNodes("//div[contains(@class, 'alert')]")
        If IsNothing(mlds) Then
            ReDim rslt(-1)
            Return rslt
        End If

        For Each mld As HtmlNode In mlds
            mldCount += 1
            Dim mval As New FinOnMeldung
            ' The class text is reduced to its variant name: "alert alert-danger" becomes "
            ' danger" after removing "alert" and "-", then "danger" after Trim.
            stmp = mld.Attributes("class").Value.Replace("alert", "").Replace("-", "").Trim

            ' Line breaks become "|" before whitespace is collapsed, so the separator survives the
            ' \s+ replacement while all other runs shrink to one space.
            mval.Meldung = Regex.Replace(html2text(mld.InnerText.Trim).Replace(vbCrLf, "|"), "\s+", " ")

            ' Both warning and danger map to Fehler; any other class text leaves Typ at its
            ' default OK.
            Select Case stmp
                Case "info"
                    mval.Typ = FinOnMeldungTyp.Hinweis
                Case "success"
                    mval.Typ = FinOnMeldungTyp.OK
                Case "warning"
                    mval.Typ = FinOnMeldungTyp.Fehler
                Case "danger"
                    mval.Typ = FinOnMeldungTyp.Fehler
            End Select

            rslt(mldCount) = mval
        Next

        If mldCount = -1 Then
            Return Nothing
        End If

        ' mldCount is the last used index, so three alerts give mldCount 2 and a result of length
        ' 3.
        ReDim Preserve rslt(mldCount)
        Return rslt

    End Function
    ''' <summary>
    ''' Maps the numeric code in a web-service error text to a German explanation; codes 9 and up,
    ''' and any failure while parsing, return the input unchanged.
    ''' </summary>
    Public Function getDataboxWSErrorCode(str As String) As String
        Try
            Dim errnr As Integer
            Dim tmp = str.LastIndexOf(";")
            ' The code is read as two characters positioned from the last semicolon and turned
            ' into a number with Val.
            errnr = Val(SubStr(str, tmp - 2, 2))
            Dim ery As String() = New String(9) {}
            ery(1) = "Die Art darf nur 2stellig und alphanumerisch sein"
            ery(2) = "Die Zeitraumsfelder wurden nicht korrekt übergeben"
            ery(3) = "'datvon' und 'datbis' müssen angegeben werden"
            ery(4) = "'datvon' darf nicht größer als 'datbis' sein"
            ery(5) = "'datvon' darf nicht größer als das aktuelle Datum sein"
            ery(6) = "'datbis' darf nicht größer als das aktuelle Datum sein"
            ery(7) = "'datvon' darf nicht kleiner als das aktuelle Datum – 31 Tage sein"
            ery(8) = "'datbis' darf nicht größer als 'datvon' + 7 Tage sein"

            If errnr < 9 Then
                Return ery(errnr)
            Else
                Return str
            End If
        Catch ex As Exception
            Return str
        End Try
    End Function

    ''' <summary>
    ''' Call order matters: login, post the query, read the page, log out, then write the CSV files
    ''' and save the new resume point.
    ''' </summary>
    Public Function finon_Logdaten() As Boolean
        taskCount()
        setTaskStatus(TaskID, "läuft", "Prüfe FinOn Login...", "run", "")
        If Not finon_login() Then
            setTaskStatus(TaskID, "FEHLER!", "FinOn Abfrage Fehler.", "stop", "")
            Return False
        End If
        'Es wird immer vom letzten Logdatenbuchungstag abgefragt

        Dim vondatum As String = ""
        Dim bisdatum As String
        ' The resume point is stored per company under a setting key that ends with the company
        ' number; a missing setting yields the given default.
        Dim mysetting As String = dbGHOST.getSetting("hide_sys_lastFinOnLog_" + finon_firma, "01.01.2015 00:00", False, "s", "")
        ' A stored "0" switches to a fixed window of the last 70 days instead of a stored date.
        If mysetting <> "0" Then
            vondatum = Format(cDate2(mysetting), "ddMMyyyy")
        Else
            vondatum = Format(DateAdd(DateInterval.Day, -70, Date.Now), "ddMMyyyy")
        End If
        ' Both range ends use the ddMMyyyy format the query form expects; the range always ends
        ' today.
        bisdatum = Format(Date.Now, "ddMMyyyy")
        setTaskStatus(TaskID, "läuft", "Abfrage Logdaten Firma " & finon_firma & " ab " & vondatum & " ...", "run", "")
        Dim url As String = finon_base_url + (finon_page_logdaten.Replace("@reqkey@", finon_reqkey))

        ' The range is sent as form data; on failure a 401 gets its own output before the task is
        ' marked as failed.
        If Not inet.getURL(url, "", "", "", "zrvon=" & vondatum & "&zrbis=" & bisdatum & "&benid_name=ALLE&submit=Abfragen" & finon_postdataAdd, "") Then
            If inet.httpStatusCode = HttpStatusCode.Unauthorized Then
                output401Error(url)
            End If
            updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
            setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")

            finon_logout()
            Return False
        End If
        saveWebpage = inet.httpResponse

        Dim htmlp As New htmlParser
        Dim suc As String = ""
        ' The summary text of the "well" box is only logged, starting at "Logeinträge vom", and
        ' does not influence the import.
        Dim wellTag As htmlParser.htmlTag = htmlp.findTag(saveWebpage, "div", "", True, "well", Nothing)
        If Not wellTag.tagData = "" Then
            suc = cleanString(stripHTML(html2text(wellTag.tagData)), False)

            Dim idx As Integer = suc.IndexOf("Logeinträge vom")
            If idx > 0 Then
                doLogDbg(SubStr(suc, idx), "Logdaten", "Debug", False)
            End If
        End If

        ' The log table is located by its "Benutzername" header and the following tbody; without
        ' either, the run counts as a success with no entries.
        Dim p As Integer = InStr(1, saveWebpage, "Benutzername", CompareMethod.Text)
        If p = 0 Then
            setTaskStatus(TaskID, "beendet", "Logdatenabfrage beendet.", "success", "")
            doLogDbg("Keine Logdaten gefunden.", "", "Debug", False)
            finon_logout()
            Return True
        End If
        finon_logout()
        p = InStr(p, saveWebpage, "<tbody>", CompareMethod.Text)
        If p = 0 Then
            setTaskStatus(TaskID, "beendet", "Logdatenabfrage beendet.", "success", "")
            doLogDbg("Keine Logdaten gefunden.", "", "Debug", False)
            finon_logout()
            Return True
        End If
        Dim q As Integer = InStr(p, saveWebpage, "</tbody>", CompareMethod.Text)

        ' The length adds 8 for the characters of "</tbody>", so the slice covers the whole table
        ' body including its closing tag.
        Dim html As String = SubStr(saveWebpage, p - 1, (q - p) + 8)

        Dim fstream As System.IO.FileStream = Nothing
        Dim wrtr As StreamWriter = Nothing
        ' The "@" in the file name is replaced per month by yyyy-MM, giving one CSV file per
        ' company and month.
        Dim fpath As String = finon_archivpfad & "\FinOnLog Firma " + finon_firma + " @.csv"


        If Not checkDir(fpath) Then
            updateTaskError(TaskID, TaskErrors.ErrorOther, "")
            setTaskStatus(TaskID, "FEHLER!", "ungültiger Pfad {" & fpath & "}.", "stop", "")

            finon_logout()
            Return False
        End If
        Dim startrow As Integer = 1
        Dim curMonat As Integer = 0
        Dim mysettingDate As String = mysetting
        ' Fallback start for the row filter when no setting text exists, again 70 days back from
        ' midnight.
        If mysettingDate = "" Then
            mysettingDate = Format(DateAdd(DateInterval.Day, -70, Date.Now), "dd.MM.yyyy 00:00")
        End If
        Dim dsDatum As Object = cDate2(mysettingDate)
        Dim lastdat As String = ""
        Dim loglines As New ArrayList
        Dim totlogEinträge As Integer = 0
        ' Each loop reads one table row; the four getTableData calls with the same startrow return
        ' date, time, user and action in turn.
        Do
            Dim ld As String = cleanString(inet.getTableData(html, startrow, "TD", ""), False)
            ' A null character from getTableData means no further cell, which ends the loop.
            If ld = vbNullChar Then
                Exit Do
            End If
            Dim ldate As Date = cDate2(ld)
            Dim zeit As String = cleanString(inet.getTableData(html, startrow, "TD", ""), False)
            Dim bediener As String = cleanString(inet.getTableData(html, startrow, "TD", ""), False)
            Dim aktion As String = cleanString(inet.getTableData(html, startrow, "TD", ""), False)
            Dim monat As Integer = ldate.Month
            ' Only rows after the stored date and time are kept.
            If cDate2(ld & " " & zeit) > CDate(dsDatum) Then
                ' The first kept row's date and time become the new resume point. This relies on
                ' the table listing the newest rows first.
                If lastdat = "" Then lastdat = ld & " " & zeit
                Dim logEintrag As String = ld + ";" + zeit + ";" + bediener + ";" + aktion + vbCrLf
                ' A month change flushes the buffered rows of the previous month into its file and
                ' opens the file for the new month.
                If monat <> curMonat Then
                    If Not fstream Is Nothing Then
                        ' Rows are written in reverse: with February rows followed by January rows
                        ' from the 28th and then the 15th, the January file receives the 15th
                        ' first, so each file grows oldest first.
                        For i As Integer = loglines.Count - 1 To 0 Step -1
                            wrtr.Write(loglines.Item(i))
                        Next
                        totlogEinträge += loglines.Count
                        loglines.Clear()

                        wrtr.Close()
                        fstream.Close()
                    End If
                    ' Append mode keeps earlier runs' rows in the month file; the resume filter
                    ' keeps rows from being written twice.
                    fstream = New FileStream(fpath.Replace("@", Format(ldate, "yyyy-MM")), FileMode.Append, FileAccess.Write)
                    ' Lines are written in Windows-1252, so umlauts in user names and actions are
                    ' stored as single bytes.
                    wrtr = New StreamWriter(fstream, System.Text.Encoding.GetEncoding("Windows-1252"))
                End If
                loglines.Add(logEintrag)
                curMonat = monat
            End If
        Loop
        ' The last month's buffer is only written here, because no later month change triggers its
        ' flush.
        If Not fstream Is Nothing Then
            For i As Integer = loglines.Count - 1 To 0 Step -1
                wrtr.Write(loglines.Item(i))
            Next
            totlogEinträge += loglines.Count
            wrtr.Close()
            fstream.Close()
        End If
        ' If no row passed the filter, the stored date stays, so the next run resumes from it.
        If lastdat <> "" Then dbGHOST.saveSetting("hide_sys_lastFinOnLog_" + finon_firma, lastdat)
        setTaskStatus(TaskID, "beendet", "FinOn Logdaten (" + totlogEinträge.ToString + " Einträge) erfolgreich archiviert.", "success", "")
        Return True
    End Function

    ''' <summary>
    ''' Reads a saved page and joins the texts of all Fehler alerts, each followed by "; "; no
    ''' errors or any exception gives an empty string.
    ''' </summary>
    Function getFileError(fname As String) As String
        Try
            Dim pdata As String = getFileTXT(fname, False)
            Dim result As String = ""
            Dim mlds As FinOnMeldung() = getMeldungen(pdata)

            For Each mld As FinOnMeldung In mlds
                If mld.Typ = FinOnMeldungTyp.Fehler Then
                    result += mld.Meldung & "; "
                End If
            Next
            Return result
        Catch ex As Exception

        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Returns the page heading prefixed with "&gt;", or an empty string when no heading is found
    ''' or parsing fails.
    ''' </summary>
    Public Function getPageSubTitle(ByVal pdata As String) As String
        Try
            Dim pdoc As New HtmlAgilityPack.HtmlDocument
            pdoc.LoadHtml(pdata)
            ' The class must equal "title" exactly, so an h1 with further classes does not match
            ' and the second pattern is tried.
            Dim subTitle As HtmlNode = pdoc.DocumentNode.SelectSingleNode("//h1[@class='title']")

            If IsNothing(subTitle) Then
                ' Fallback for pages whose heading is an h1 directly inside a div whose class is
                ' exactly "row heading".
                subTitle = pdoc.DocumentNode.SelectSingleNode("//div[@class='row heading']/h1")
            End If

            If IsNothing(subTitle) Then
                Return ""
            Else
                Return ">" & subTitle.InnerText.Trim
            End If
        Catch ex As Exception
            Return ""
        End Try

    End Function

End Class
