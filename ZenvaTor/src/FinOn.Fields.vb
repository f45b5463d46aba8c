' Holds the FinanzOnline page and API paths, the per-run state of the class, and helper methods
' that fetch pages, parse their HTML or JSON, and read or write the GHOST database. Each request
' builds its URL by appending a path template to finon_base_url after replacing @reqkey@ with
' finon_reqkey. A session reqkey must therefore be set before any of these methods is called. All
' requests go through the shared inet instance and read its httpResponse afterwards. checkExtLinks
' can change finon_usp_login, which finon_goto_USP reads later, so the order of those two calls
' changes which page opens.
Imports ZenvaTor.GHFX
Imports System.Globalization
Imports System.Data
Imports HtmlAgilityPack
Imports UglyToad.PdfPig
Imports System.Diagnostics
Imports Newtonsoft.Json
Imports System.ServiceModel.Channels

Partial Public Class FinOn

    'allg. für die Seiten
    Private Const finon_page_logout As String = "fon/logout.do?reqkey=@reqkey@"
    Private Const finon_extlinks As String = "fon/p/api/extlinks.do?reqkey=@reqkey@"
    ''' <summary>
    ''' Not a constant because checkExtLinks replaces it with the link returned by the extlinks API.
    ''' finon_goto_USP uses whichever value is current.
    ''' </summary>
    Private finon_usp_login As String = "fon/p/usp/usp.do?reqkey=@reqkey@"

    Private Const finon_api_nachrichten_beh As String = "fon/p/api/nachrichtenBehoerd.do?reqkey=@reqkey@"
    Private Const finon_api_nachrichten_pers As String = "fon/p/api/nachrichtenPers.do?reqkey=@reqkey@"

    'URL: Seite Steuerkonto
    Private Const finon_api_steuerkonto As String = "fon/p/api/steuerkonto.do?reqkey=@reqkey@"

    'URL: Seite DataboxInhalt
    Private Const finon_page_databox_download As String = "fon/p/databoxInhalt.Do?id=@id@&reqkey=@reqkey@"

    Private Const finon_page_steuerkonto As String = "fon/p/konto.do?reqkey=@reqkey@"
    Private Const finon_page_steuerakt As String = "fon/p/stakt/steuerakt.do?reqkey=@reqkey@"
    Private Const finon_page_datenuebermtlg As String = "fon/p/abfrDatenuebermittlung/auswahl.do?reqkey=@reqkey@"
    Private Const finon_page_ergaenzungsersuchen As String = "fon/p/vorh/vorhalt_abf.do?reqkey=@reqkey@"
    Private Const finon_page_databox As String = "fon/p/databox_liste.do?reqkey=@reqkey@"
    Private Const finon_page_databoxZIP As String = "fon/p/databoxInhaltZip.do?reqkey=@reqkey@"
    Private Const finon_page_logdaten As String = "fon/p/LogAbfrage.do?reqkey=@reqkey@"
    Private Const finon_page_quoten As String = "/fon/p/quote/quotenVerwaltung.do?reqkey=@reqkey@"

    Private Const finon_page_vertretungliste As String = "fon/p/vertr/vertretungListeAnfordern.do?reqkey=@reqkey@"
    Private Const finon_page_vertretungeinzel As String = "fon/p/vertr/einzel_abfrage.do?reqkey=@reqkey@"

    Public csvlinecount As Int32 = 0
    Public verfnr As String = ""
    Public Buchungsdatum As String = ""
    Public marks As String
    Public ParentTaskID As String

    Public autoverbuchen_fname As String

    'fürBatchZustellung

    Public BArt As String
    Public ZRab As String
    Public ZRbis As String

    ''' <summary>
    ''' These client values are declared as Object, so they may hold DBNull or other types. The
    ''' methods here pass klStNr through n2s before using it in queries.
    ''' </summary>
    Public klStNr As Object
    Public klName As Object
    Public steuer As Object
    Public q_ab As Object
    Public q_bis As Object
    Public zustid As Object
    Public BuKZ As Object
    Public Fibu5xPfad As Object
    Public FibuNTCSPfad As Object
    Public Jahr As Object
    Public BeschDat As String
    Public BeschArt As String

    Public finon_Teilnehmer As String
    Public finon_Benutzer As String
    Public finon_PIN As String
    Public finon_Benutzer_ws As String
    Public finon_PIN_ws As String
    Public finon_2FASECRET As String
    Public islastlogin As Int32

    Public DataboxCnt As Int32

    Public klDST As String
    Public saveWebpage As String
    Public isNTCSVerbuchung As Boolean

    Private keine_Daten_vorhanden As Boolean
    Private ws_SessionID As String = ""

    ''' <summary>
    ''' The single HTTP helper used by every request in this class. Each getURL call replaces
    ''' httpResponse, so a method must read or save the response before issuing its next request.
    ''' </summary>
    Public inet As New Internet
    Public finon_ws_neu As Boolean = True

    Public eMailBody As String

    'ZP
    Public ZPisNew As Boolean
    Public agk_saldo As Double
    Public agk_saldo_date As Date
    Public ZPversendet As String

    Public quelle As String

    ''' <summary>Flag zum Überspringen der Abgabenkonto-Abfrage im AbgabenDVR-Task.</summary>
    Private skipAbgKtoAbfrage As Boolean
    Private gotSOND As Boolean = False

    Public useUIDLogin As Boolean = False
    Public finon_PWRichtlinieAufgabentext As String = "ACHTUNG! Seit 01.06.2022 müssen die für FinanzOnline verwendeten Passwörter den neu geltenden Passwortrichtlinien entsprechen! Folgende Kriterien muss Ihr Passwort erfüllen:" & vbCrLf &
                "• 8-128 Zeichen" & vbCrLf &
                "• Mindestens ein Großbuchstabe" & vbCrLf &
                "• Mindestens ein Kleinbuchstabe" & vbCrLf &
                "• Mindestens eine Ziffer" & vbCrLf &
                "• Mindestens ein Sonderzeichen aus: !#$%*+,-./:;=?@\_()[]{}|~" & vbCrLf & vbCrLf &
                "Bitte informieren Sie ihren VALNENEXGhost-Administrator. So lange das Passwort nicht den hier angeführten Regeln entspricht, kann und wird VALNENEXGhost keine Informationen an bzw. in Ihre Kanzlei bringen können."
    Private vk As Verrechnungskonten

    ''' <summary>
    ''' Loads the quota administration page and submits its client list form for one year. It then
    ''' sets qbis to that year in vollmachtsspiegel for every client number listed in the result. It
    ''' returns False if either request fails or the form is not found.
    ''' </summary>
    Public Function getQuoten(Optional Jahr As Int32 = 0) As Boolean

        Dim valnenexJahr As Integer = Jahr
        Dim liste As New List(Of String)
        Dim url As Object
        Dim postdata As Object
        Dim postdataStr As String
        Dim doc As String
        Dim html As New HtmlDocument

        ' On failure, the error page is written to the log folder before returning.
        url = finon_base_url & finon_page_quoten.Replace("@reqkey@", finon_reqkey)
        If Not inet.getURL(url, "", "", "", "", "") Then
            Call doLogErr("Fehler bei Seitenaufruf!", "", False, "Debug")
            Call saveDoc(inet.httpResponse, getAppPath() & "\log\finon_quotentask1_err.htm")
            Return False
        End If

        ' Reads the fields of the form named quotenFaelleListe. Element 1 is used as the form
        ' target: its first character is dropped and the rest is joined to the base URL. The
        ' element is then blanked so it is not posted as a field.
        postdata = inet.getFormFields(inet.httpResponse, "", "quotenFaelleListe")
        If postdata Is Nothing Then
            Call doLogErr("Fehler bei Formular!", "", False, "Debug")
            Return False
        End If
        url = remdblslash(finon_base_url & Mid(postdata(1), 2))
        postdata(1) = ""

        ' A year above zero overrides the selected entry of zrListe. Otherwise the preselected
        ' value is read back, so the log line, the file name and the update all use the year
        ' actually posted. A non-numeric value is read with getInt and a default of 0.
        If valnenexJahr > 0 Then
            inet.setArrField(postdata, "zrListe", Jahr.ToString, "")
        Else
            valnenexJahr = getInt(inet.getArrField(postdata, "zrListe"), 0)
        End If

        postdataStr = inet.makeURLString(postdata, True)
        If Not inet.getURL(url, "", "", "", postdataStr, "") Then
            Call doLogErr("Fehler bei Seitenaufruf!", "", False, "Debug")
            Return False
        End If
        doc = inet.httpResponse
        saveDoc(doc, getAppPath() & $"\log\finon_quotenliste_{valnenexJahr}.htm")


        html.LoadHtml(doc)

        ' Each row of the klientenListe table contributes the trimmed text of its first cell. A
        ' missing table leaves the list empty, so nothing is updated but True is still returned.
        Dim div_klientenListe As HtmlNodeCollection = html.DocumentNode.SelectNodes("//table[@id='klientenListe']/tbody/tr")
        If Not IsNothing(div_klientenListe) Then
            For Each row As HtmlNode In div_klientenListe
                Dim div_zeile As HtmlNodeCollection = row.SelectNodes("./td")
                liste.Add(div_zeile(0).InnerText.Trim)
            Next
        End If
        Dim cnt As Int32 = liste.Count

        Call doLogDbg($"Die Quote bei {cnt} Klienten wird auf {valnenexJahr} aktualisiert.", "", "Debug", False)

        For Each fastnr As String In liste
            ' The year is written as a quoted string and limited to the current finon_firma.
            ' Single quotes in the number are doubled to keep the SQL literal intact.
            Call dbGHOST.execSQL($"update vollmachtsspiegel set qbis='{valnenexJahr}' where(fastnr='{fastnr.Replace("'", "''")}' and firma={finon_firma});", "", False)
        Next

        Return True

    End Function
    ''' <summary>
    ''' Returns the trimmed text between the first occurrence of FASTNR (any case) and the first
    ''' closing FASTNR tag. If either is missing, it returns an empty string.
    ''' </summary>
    Public Function getXMLFaStNr(XML As String) As String
        'Diese Funktion ist dazu da, um das FaStNR-Tag zu finden und den WERT sauber auszulesen.
        'Wenn das Tag nicht vorhanden ist, wird ein leerer String zurückgegeben (statt Exception)
        Dim ret As String

        Dim tagX As String = "FASTNR"
        Dim taguX As String = "<" & tagX & ">"
        Dim tagoX As String = "</" & tagX & ">"

        Dim tagupos As Int32 = XML.IndexOf(tagX, StringComparison.OrdinalIgnoreCase)
        Dim tagopos As Int32 = XML.IndexOf(tagoX, StringComparison.OrdinalIgnoreCase)

        If tagupos < 0 Or tagopos < 0 Then
            Return ""
        End If

        ' The start is found by searching for the bare tag name, so the offset is one less than
        ' the length of the opening tag. Example: for "<FASTNR>123</FASTNR>", tagupos is 1, u is
        ' 1+8-1=8, tagopos is 11, and Substring(8,3) gives "123".
        Dim u As Int32 = tagupos + taguX.Length - 1
        ret = Trim(XML.Substring(u, tagopos - u))

        Return ret

    End Function
    ''' <summary>
    ''' Fetches either the personal or the authority message list as JSON. It returns False only
    ''' when the request itself fails.
    ''' </summary>
    Public Function getNachrichten(getPers As Boolean) As Boolean

        Dim doc As String
        Dim url As String

        If getPers Then
            url = finon_base_url & finon_api_nachrichten_pers.Replace("@reqkey@", finon_reqkey)
        Else
            url = finon_base_url & finon_api_nachrichten_beh.Replace("@reqkey@", finon_reqkey)
        End If

        If Not inet.getURL(url, "", "", "", "", "") Then
            Call doLogErr("Fehler bei Seitenaufruf!", "", False, "Debug")
            Call saveDoc(inet.httpResponse, getAppPath() & "\log\finon_nachrichten_error.htm")
            Return False
        End If


        Dim nl As Nachrichten
        doc = inet.httpResponse
        ' Malformed JSON raises an exception from the deserializer, which is not caught here.
        nl = JsonConvert.DeserializeObject(Of Nachrichten)(doc)

        Return True

    End Function
    ''' <summary>
    ''' Looks up the external link whose fkt equals linkID and stores its path as the USP login
    ''' link. It returns True only when such an entry exists.
    ''' </summary>
    Public Function checkExtLinks(linkID As String) As Boolean

        Dim doc As String
        Dim url As String

        url = finon_base_url & finon_extlinks.Replace("@reqkey@", finon_reqkey)
        If Not inet.getURL(url, "", "", "", "", "") Then
            If sys_debug_html Then saveDoc(inet.httpResponse, getAppPath() & "\log\finon_extlinks_error_" & finon_firma & ".htm")
            Return False
        End If

        Dim l As extLink()

        doc = inet.httpResponse
        ' The response must be a JSON array of extLink objects.
        l = JsonConvert.DeserializeObject(Of extLink())(doc)

        For Each lx As extLink In l
            If lx.fkt = linkID Then
                ' The first matching entry wins. Leading slashes are removed because the path is
                ' appended to finon_base_url, and finon_goto_USP still applies the @reqkey@
                ' replacement to it.
                finon_usp_login = lx.url.TrimStart("/"c)
                Return True
            End If
        Next

        ' With no match, finon_usp_login keeps its previous value.
        Return False

    End Function

    ''' <summary>Rufe die Hauptseite auf (USP)</summary>
    ''' <returns>Bool</returns>
    ''' <remarks>U.a. braucht man diese Seite für die Passwortänderung, da hier wichtige Nachrichten zu finden sind. Die Seite wird normalerweise im Hauptmenü als erstes aufgerufen.</remarks>
    Public Function finon_goto_USP() As Boolean

        Dim url As String
        Dim doc As String
        ' Uses whatever finon_usp_login holds at this point: either the default template or the
        ' link set by checkExtLinks. The page content remains in inet.httpResponse for the caller.
        url = finon_base_url & finon_usp_login.Replace("@reqkey@", finon_reqkey)
        If Not inet.getURL(url, "", "", "", "", "") Then
            If sys_debug_html Then saveDoc(inet.httpResponse, getAppPath() & "\log\finon_usp_link_error_" & finon_firma & ".htm")
            Return False
        End If
        doc = inet.httpResponse
        Return True

    End Function

    ''' <summary>
    ''' Returns the page text with session- and time-dependent values replaced by fixed markers: the
    ''' reqkey, the _csrf token, today's date and the "erfolgte am: … Uhr" timestamp.
    ''' </summary>
    Public Function removePageVariables(pdata As String) As String

        Dim ret As String = pdata

        Dim html As New HtmlDocument
        html.LoadHtml(ret)

        Dim nodes As HtmlNodeCollection = html.DocumentNode.SelectNodes("//a[contains(@href, 'reqkey')]")
        If Not IsNothing(nodes) Then
            ' Only the first link containing reqkey is examined. Every occurrence of its reqkey
            ' value anywhere in the page is then replaced.
            Dim url As String = nodes(0).GetAttributeValue("href", String.Empty)
            If url <> "" Then
                Dim reqkey As String = getLinkParam(url, "reqkey")
                ret = ret.Replace(reqkey, "{reqkey_removed}")
            End If
        End If

        Dim input As HtmlNode = html.DocumentNode.SelectSingleNode("//input[@name='_csrf']")
        If Not IsNothing(input) Then
            Dim csrf As String = input.GetAttributeValue("value", String.Empty)
            If csrf <> "" Then ret = ret.Replace(csrf, "{csrf_removed}")
        End If

        ' Today's date in dd.MM.yyyy form is replaced everywhere, so the result depends on the day
        ' the method runs.
        ret = ret.Replace(Format(Now, "dd.MM.yyyy"), "{date_removed}")

        ' Text from the first "erfolgte am:" through the following "Uhr" is replaced. A match at
        ' position 0 is not treated as found.
        Dim idx As Int32 = ret.IndexOf("erfolgte am:")
        If idx > 0 Then
            Dim uhr As Int32 = ret.IndexOf("Uhr", idx)
            ret = ret.Replace(ret.Substring(idx, uhr - idx) & "Uhr", "{datetime_removed}")
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Ensures the stored tax account entries for klStNr reach back to the start of the requested
    ''' period. ZRaborg and ZRbisorg are parsed as ddMMyyyy strings. When needed, one marker row is
    ''' inserted through insertAbgabenkontoZRFix.
    ''' </summary>
    Public Sub abgabenkontoZRFix(ZRaborg As String, ZRbisorg As String)
        'fix für die buchhalter:

        If finon_abgabenkonto_monate_max = 0 Then Exit Sub

        Dim ZRab As Date = myCDate(ZRaborg, "ddMMyyyy")
        Dim ZRbis As Date = myCDate(ZRbisorg, "ddMMyyyy")

        Dim ds As New DataSet
        Using conn As New System.Data.OleDb.OleDbConnection(dbGHOST.connectionString)
            ' Fill opens and closes the connection itself. The aggregate query always yields one
            ' row, with nulls when no entries exist for the tax number.
            Using cmd As New System.Data.OleDb.OleDbCommand("SELECT min(belegdat), max(belegdat) from abgabenkonto where fastnr=?;", conn)
                cmd.Parameters.AddWithValue("?", n2s(klStNr))
                Using da As New System.Data.OleDb.OleDbDataAdapter(cmd)
                    da.Fill(ds)
                End Using
            End Using
        End Using

        ' DBNull in the minimum means nothing is stored for klStNr yet, so a marker dated ZRab is
        ' added.
        If Not Convert.IsDBNull(ds.Tables(0).Rows(0).ItemArray(0)) Then
            Dim DBab As Date = ds.Tables(0).Rows(0).ItemArray(0)
            Dim DBbis As Date = ds.Tables(0).Rows(0).ItemArray(1)

            ' If the earliest stored entry is on or before ZRab, nothing is done. The stored
            ' maximum and ZRbis only appear in log text. Example: if entries start on the 10th and
            ' ZRab is the 1st of that month, one marker row dated the 1st is added.
            If DBab <= ZRab Then
            ElseIf DBab > ZRab Then
                'Wenn die Datenbank ein späteres Datum hat
                Call doLogDbg("DB wird um AB-Datum vervollständigt: " & ZRab.ToShortDateString & ", DB: " & DBab.ToShortDateString, "Abgabenkonto ZRfix", "Debug", False)
                insertAbgabenkontoZRFix(ZRab)
                Exit Sub
            End If
        Else
            'Auch wenn gar kein Abgabenkonto eingetragen ist
            Call doLogDbg("DB wird um AB-Datum vervollständigt: " & ZRab.ToShortDateString & "-" & ZRbis.ToShortDateString & " (keine Daten gespeichert)", "Abgabenkonto ZRfix", "Debug", False)
            insertAbgabenkontoZRFix(ZRab)
        End If

    End Sub

    ''' <summary>
    ''' Inserts a zero-amount row tagged GHOSTZRFIX with belegdat as its date. The date goes into
    ''' the SQL text via dt2str, while task ID and tax number are positional parameters bound in
    ''' placeholder order. Errors are logged and not rethrown, so the caller cannot tell whether the
    ''' row was written.
    ''' </summary>
    Private Sub insertAbgabenkontoZRFix(belegdat As Date)
        Try
            Using conn As New System.Data.OleDb.OleDbConnection(dbGHOST.connectionString)
                conn.Open()
                Using cmd As New System.Data.OleDb.OleDbCommand("insert into abgabenkonto (taskid,belegdat,betrag,info,fastnr) values(?," & dt2str(belegdat) & ",0,'GHOSTZRFIX',?)", conn)
                    cmd.Parameters.AddWithValue("?", If(TaskID, ""))
                    cmd.Parameters.AddWithValue("?", n2s(klStNr))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            Call doLogErr("Exception:" & ex.Message, "", False, "Debug")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the dst value stored in vollmachtsspiegel for a nine-character tax number. If none
    ''' is found, it falls back to the number's first two characters. The result is converted with
    ''' getInt and a default of 0.
    ''' </summary>
    Public Function getVMSFASTNRDST(fastnr As String) As Int32

        Dim ret As String = ""
        Try

            ' Example: "091234567" becomes "09 123/4567", the form used for the lookups below.
            Dim fastnr2 As Object = Mid(fastnr, 1, 2) & " " & Mid(fastnr, 3, 3) & "/" & Mid(fastnr, 6, 4)
            'In der DB kann die FASTNR_DST nur 2-stellig hinterlegt sein, dann wird sie nicht direkt gefunden ("01110000000" gesucht, "01 111/0000" gespeichert)
            'get fastnr_dst from db
            Dim sql As String = "select dst from vollmachtsspiegel where(fastnr=?);"

            Using conn As New System.Data.OleDb.OleDbConnection(dbGHOST.connectionString)
                conn.Open()
                Using cmd As New System.Data.OleDb.OleDbCommand(sql, conn)
                    cmd.Parameters.AddWithValue("?", fastnr2)
                    Using dr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader
                        If dr.Read Then
                            ret = n2s(dr("dst"))
                        Else
                            ' ev. 2 ziffer finanzamt suchen nur als fall back.
                            Using cmd1 As New System.Data.OleDb.OleDbCommand("select dst from vollmachtsspiegel where(fastnr like ?);", conn)
                                cmd1.Parameters.AddWithValue("?", fastnr2 & "%")
                                Using dr1 As System.Data.OleDb.OleDbDataReader = cmd1.ExecuteReader
                                    If dr1.Read Then
                                        ret = n2s(dr1("dst"))
                                    End If
                                End Using
                            End Using
                        End If
                    End Using
                End Using
            End Using

        Catch ex As Exception

            Call doLogErr("Exception:" & ex.Message, "", False, "Debug")

        End Try

        ' Also reached after an exception, since ret stays empty. In that case "091234567" passes
        ' "09" to getInt.
        If ret = "" Then ret = Mid(fastnr, 1, 2)

        Return getInt(ret, 0)


    End Function

    ''' <summary>
    ''' Returns " für " plus a name for a notice, or an empty string. Names are used only when
    ''' zu_databox_bescheid_namensinfo is "pa" or "name".
    ''' </summary>
    Public Function getBescheidName(bi As BescheidInfo) As String

        'Setting 
        If zu_databox_bescheid_namensinfo <> "pa" And zu_databox_bescheid_namensinfo <> "name" Then Return ""

        ' The given name is used only if it is not blank and its untrimmed length is 4 to 19
        ' characters. Otherwise the name is looked up by tax number within the current firma.
        If bi.Name.Trim <> "" AndAlso (bi.Name.Length > 3 And bi.Name.Length < 20) Then
            Return " für " & bi.Name
        Else

            'Platzhalter:
            Dim fastnr As String = Left(bi.fastnr, 2) & " " & Mid(bi.fastnr, 3, 3) & "/" & Right(bi.fastnr, 4)

            'in der Vollmacht nachsehen:
            Dim myds As DataSet = dbGHOST.getDS("select vname from vollmachtsspiegel where(fastnr='" & fastnr.Replace("'", "''") & "' and firma=" & finon_firma & ");")
            If Not myds Is Nothing Then
                ' The found name is assigned to bi.Name before being returned. An empty vname
                ' leads to the empty result.
                bi.Name = n2s(myds.Tables(0).Rows(0).Item("vname")).Trim
                If bi.Name <> "" Then Return " für " & bi.Name
            End If

        End If

        Return ""

    End Function

    ''' <summary>
    ''' Loads the FinanzOnline credentials for finon_firma from finonlogins. It returns True only
    ''' when a row was read.
    ''' </summary>
    Public Function getFinOnLoginAuto() As Boolean

        ' All credential fields are cleared first, so after a missing row or an exception they are
        ' empty rather than left over from an earlier firma.
        finon_Teilnehmer = ""
        finon_Benutzer = ""
        finon_PIN = ""
        finon_Benutzer_ws = ""
        finon_PIN_ws = ""

        Dim ret As Boolean = False

        Try

            Dim sql As String
            sql = "SELECT * from finonlogins where(FirmenNr=" & finon_firma & ");"

            Using conn As New System.Data.OleDb.OleDbConnection(dbGHOST.connectionString)
                conn.Open()
                Using cmd As New System.Data.OleDb.OleDbCommand(sql, conn)
                    Using dr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader
                        ' Only the first matching row is read. Teilnehmer is stored as is, while
                        ' the other four columns go through decrypt.
                        If dr.Read Then
                            finon_Teilnehmer = n2s(dr.Item("Teilnehmer"))
                            finon_Benutzer = n2s(decrypt(dr.Item("Benutzer")))
                            finon_PIN = n2s(decrypt(dr.Item("Pin")))
                            finon_Benutzer_ws = n2s(decrypt(dr.Item("BenutzerWS")))
                            finon_PIN_ws = n2s(decrypt(dr.Item("PinWS")))
                            ret = True
                        End If
                    End Using
                End Using
            End Using

        Catch ex As Exception

            Call doLogErr("Exception:" & ex.Message, "", False, "Debug")

        End Try

        If ret = True Then Call doLogDbg("FinOn Zugangsdaten für AutoTask erolgreich geladen.", "", "Debug", False)

        Return ret

    End Function

    ''' <summary>
    ''' Finds the first text node containing findStr, climbs to its nearest enclosing div, and
    ''' returns the trimmed text of the first following sibling div. If either node is missing, it
    ''' returns an empty string.
    ''' </summary>
    Public Function findGetNDTxt(ByRef doc As HtmlDocument, findStr As String) As String

        Dim res As String
        ' findStr is embedded in a single-quoted XPath literal, so it must not itself contain a
        ' single quote.
        Dim node As HtmlNode = doc.DocumentNode.SelectSingleNode("//text()[contains(., '" & findStr & "')]/ancestor::div[1]")

        If Not IsNothing(node) Then
            Dim sibling As HtmlNode = node.SelectSingleNode(".//following-sibling::div")
            res = If(IsNothing(sibling), "", sibling.InnerText.Trim)
        Else
            res = ""
        End If

        Return res

    End Function

    ''' <summary>
    ''' Logs the calling method's name, with "finon_" removed, together with the firma under the
    ''' category FinOnTaskCount.
    ''' </summary>
    Public Sub taskCount()
        Try
            Dim st As New StackTrace(0)
            ' Frame 1 is the method that called taskCount. Example: a caller named finon_abc with
            ' firma 12 logs "abc:12".
            Dim sf As StackFrame = st.GetFrame(1)

            Dim taskname As String = sf.GetMethod().Name.Replace("finon_", "")

            Dim fa As String = n2s(finon_firma)
            Call doLogErr(taskname & ":" & fa, "FinOnTaskCount", False, "Debug")
        Catch ex As Exception
            Call doLogErr(ex.Message, "FinOn", False, "Debug")
        End Try
    End Sub

    ''' <summary>
    ''' Always two decimals with a point and no digit grouping, independent of the machine's
    ''' culture. Example: 1234.5 becomes "1234.50".
    ''' </summary>
    Public Function v2finonS(vx As Double) As String
        Return vx.ToString("0.00", CultureInfo.CreateSpecificCulture("en-EN"))
    End Function

    ''' <summary>
    ''' Logs that the current FinanzOnline user may not open the page addressed by URL. It names the
    ''' page with a readable label and includes the calling method.
    ''' </summary>
    Public Sub output401Error(URL As String)
        'execute after getUrl in case of pageAccessInhibited
        Dim seite As String = ""
        Dim caller As StackFrame
        caller = New StackTrace(0).GetFrame(1)
        Dim klasse As String = caller.GetMethod().DeclaringType.Name

        Dim task As String = caller.GetMethod().Name
        Dim p As Integer
        ' The last "TARGET=" (any case) wins, and the page name starts 7 characters later, just
        ' past the marker.
        p = URL.LastIndexOf("TARGET=", StringComparison.CurrentCultureIgnoreCase)
        If p > 0 Then
            seite = StringExtensions.SubStr(URL, p + 7)
        Else
            ' Otherwise the last path segment is taken up to "?" and cut at its first dot.
            ' Example: "fon/p/konto.do?reqkey=x" gives "konto", which maps to "Steuerkonto".
            p = URL.LastIndexOf("/")
            If p > 0 Then
                Dim q As Integer = URL.IndexOf("?", p)
                If q > 0 Then
                    seite = StringExtensions.SubStr(URL, p + 1, q - p - 1)
                Else
                    seite = StringExtensions.SubStr(URL, p + 1)
                End If
                q = seite.IndexOf(".")
                If q > 0 Then seite = StringExtensions.SubStr(seite, 0, q)
            End If
        End If

        ' Page names without a mapping are logged unchanged. Both spellings of the list page map
        ' to one label.
        Select Case seite
            Case "konto"
                seite = "Steuerkonto"
            Case "steuerakt"
                seite = "Steuerakt"
            Case "einzel_abfrage"
                seite = "Vertretung Einzel"
            Case "Vertretung_Liste_anfordern", "vertretungListeAnfordern"
                seite = "Vertretung Liste"
            Case "LogAbfrage"
                seite = "Logdaten"
            Case "vorhalt_abf"
                seite = "Ergänzungsersuchen"
        End Select

        Call doLogErr("Der FinOn Benutzer {" & finon_Benutzer & "} hat keine Rechte zum Aufruf der Seite ´" & seite & "´ (Task: " & task & ")", "FinOn[output401Error]", False, "Debug")
    End Sub

    ''' <summary>
    ''' Returns 1 only when the trimmed value begins with an upper-case J, so "ja", "N" and empty
    ''' input all give 0. The parameter and result are untyped.
    ''' </summary>
    Public Function getVMi(vmx)
        'Vormerkung: Gibt v immer als 1 oder 0(menü item) zurück, egal welchen Sting man gibt.
        Dim vx
        vx = Trim(vmx)
        If vx = "" Then
            Return 0
        ElseIf vx.StartsWith("J") Then
            Return 1
        Else
            Return 0
        End If

    End Function

End Class
