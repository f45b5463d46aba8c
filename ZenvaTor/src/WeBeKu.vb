' Drives a scripted session through the business service portal login and on into the WEBEKU
' account portal, then reads pages, downloads documents and stores booking rows in a database
' table. Every request goes through the one Internet instance, and most methods start by taking
' the page left by the previous request into htmlpage and responseURL, so the calls must follow
' each other: login_USP, goto_WEBEKU, goto_Kontoinfo, then a navigation step such as goto_BOX or
' goto_Buchungen and its worker. Forms are read with getFormFields, where slot 1 is used as the
' post target and javax.faces.ViewState is posted back with each request. On failure the code
' logs, saves the page under the log folder and records the error against TaskID through TaskFX.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports HtmlAgilityPack

Public Class WeBeKu

    Const usp_api_base_url As String = "https://api.usp.gv.at/"
    Const usp_api_auth_url As String = "https://api.usp.gv.at/dashboard/auth/user"
    Const usp_api_content_listinfobox_url As String = "https://api.usp.gv.at/content/listinfobox"

    Const usp_base_url As String = "https://www.usp.gv.at/"
    Const usp_mein_url As String = "https://mein.usp.gv.at/"
    Const usp_logout_url As String = "https://www.usp.gv.at/uspGlobalLogout/logout.jsp"

    ''' <summary>
    ''' Entry link fetched by goto_WEBEKU; its response is a page with a form carrying the
    ''' SAMLResponse that hands the portal login over to WEBEKU.
    ''' </summary>
    Const WEBEKU_url As String = "https://www.usp.gv.at/linkaufloesung/applikation-flow?leistung=AP-UP-VA-WEBxP&quelle=USP&flow=LO"

    ''' <summary>
    ''' Prefix for form actions that come back as relative paths; each worker checks
    ''' StartsWith("https") and prepends this when needed, e.g. "/webeku/x.xhtml" becomes the full
    ''' address on this host.
    ''' </summary>
    Const WEBEKU_base_url As String = "https://www.sozialversicherung.at"
    Const WEBEKU_sub_url As String = "/webeku/"
    Const WEBEKU_BOX_url As String = "https://www.sozialversicherung.at/webeku/views/box.xhtml"
    Const WEBEKU_KontoUebersicht_url As String = "https://www.sozialversicherung.at/webeku/views/konto/uebersicht.xhtml"
    Const WEBEKU_KontoInformationen_url As String = "https://www.sozialversicherung.at/webeku/views/konto/informationen.xhtml"
    Const WEBEKU_Buchungen_url As String = "https://www.sozialversicherung.at/webeku/views/konto/buchungen.xhtml"
    Const WEBEKU_identitaetsauswahl_url As String = "https://www.sozialversicherung.at/webeku/views/konto/identitaetsauswahl.xhtml"
    Const WEBEKU_beschaeftigtenstand_url As String = "https://www.sozialversicherung.at/webeku/views/konto/beschaeftigtenstand.xhtml"
    Const WEBEKU_logout_url As String = "https://sso.sozialversicherung.at/ibsys-sso/logout"

    ''' <summary>
    ''' The single HTTP client for the whole session; each method reads inet.httpResponse and
    ''' inet.responseURL after a request, so a new instance would lose the page state the next step
    ''' depends on.
    ''' </summary>
    Dim inet As Internet = New Internet

    ''' <summary>
    ''' Credentials posted by login_USP: the participant goes into BRZTID, the user into BENID, and
    ''' the PIN into INPUTPASSWORD and the combined PASSWORD field.
    ''' </summary>
    Public finon_Teilnehmer As String
    Public finon_Benutzer As String
    Public finon_PIN As String

    ''' <summary>
    ''' Account number used as the search term in goto_Kontoinfo, as the match key in getBoxItemID,
    ''' in temp file names and in the names of saved error pages.
    ''' </summary>
    Public BeitragskontoNr As String
    Public Firma As Long

    ''' <summary>
    ''' Passed to every TaskFX.updateTaskError call and written as the first column of each row
    ''' readCSV inserts.
    ''' </summary>
    Public TaskID As String

    ''' <summary>
    ''' Current page HTML and its final address; the parsing helpers (getTitle, getMessage, getUser,
    ''' getBoxItemID and others) all read htmlpage, so it must hold the page being inspected before
    ''' they are called.
    ''' </summary>
    Public htmlpage As String
    Public responseURL As String

    ''' <summary>
    ''' Filled by getUser from the overview page and compared for exact equality with the sixth
    ''' column of the box table in getBoxItemID.
    ''' </summary>
    Public User As String

    ''' <summary>
    ''' Local path of the last downloaded file, set by getBoxDocument and by the PDF step of
    ''' GKKBeitragskonto.
    ''' </summary>
    Public Downloadedfilename As String
    ''' <summary>
    ''' Subject, account and date of the box row matched by getBoxItemID; getBoxDocument builds its
    ''' download file name from box_betreff and box_beitragskonto.
    ''' </summary>
    Public box_betreff As String
    Public box_beitragskonto As String
    Public box_datum As String

    ''' <summary>
    ''' First and last booking date in dd.MM.yyyy text, set by readCSV or getBuVonBis and put into
    ''' the PDF file name in GKKBeitragskonto.
    ''' </summary>
    Public BuVonDat As String
    Public BuBisDat As String

    ''' <summary>
    ''' One banner message taken from the page; Typ is "Fehler", "Wichtig" or "Info" by the
    ''' element's CSS class, and stays Nothing when the class has none of those words.
    ''' </summary>
    Class messageDetails
        Public Message As String
        Public Typ As String
    End Class

    Public MitteilungAlsAufgabe As Boolean = False

    Private Class authUser
        Public firstName As String
        Public lastName As String
        Public enterpriseName As String
        Public participantID As String
        Public userID As String
        Public personified As Boolean
        Public loggedInWithHsBk As Boolean
    End Class

    Private Class listinfobox
        Public id As String
        Public content As String
    End Class

    ''' <summary>
    ''' Returns the trimmed text of the HTML head title, or "" when there is none; login_USP judges
    ''' a successful login by this value.
    ''' </summary>
    Public Function getTitle2(html As String) As String
        Dim doc As HtmlDocument = New HtmlDocument
        doc.LoadHtml(html)

        Dim title As HtmlNode = doc.DocumentNode.SelectSingleNode("//head/title")

        If Not title Is Nothing Then
            Return title.InnerText.Trim
        Else
            Return ""
        End If

    End Function


    ''' <summary>
    ''' Collects the banner messages under the div with id "meldungen" from htmlpage. Returns
    ''' Nothing when that container is missing, a zero-length array when every entry was filtered
    ''' out, and otherwise one entry per kept message. On an exception, for example a message div
    ''' without a class attribute, the messages gathered so far are still returned.
    ''' </summary>
    Public Function getMessage() As messageDetails()
        Dim idx As Integer = -1

        ' Grows as messages are added; idx is the last filled slot.
        Dim messages() As messageDetails = New messageDetails(5) {}

        Try

            Dim doc As HtmlDocument = New HtmlDocument
            doc.LoadHtml(htmlpage)

            ' Each direct child div is one message; its CSS class later decides the Typ.
            Dim MessageNodes As HtmlNodeCollection = doc.DocumentNode.SelectNodes("//div[@id='meldungen']/div")

            If IsNothing(MessageNodes) Then
                Return Nothing
            End If

            For Each MessageNode As HtmlNode In MessageNodes
                ' Entities are decoded and CRLF line breaks flattened to spaces so the message
                ' fits on one log line.
                Dim msg As String = HttpUtility.HtmlDecode(MessageNode.InnerText.Trim).Replace(vbCrLf, " ")

                ' Messages containing any of these three phrases are dropped and take no slot.
                If Not (msg.Contains("ID Austria") Or msg.Contains("umfrage") Or msg.Contains("Feedback")) Then
                    idx = idx + 1
                    ' Grows the array to exactly idx+1 slots before filling the new one, so the
                    ' initial six slots are never relied on.
                    ReDim Preserve messages(idx)
                    messages(idx) = New messageDetails

                    Dim msgClass As String = MessageNode.Attributes("class").Value

                    messages(idx).Message = msg

                    If msgClass.Contains("Error") Then
                        messages(idx).Typ = "Fehler"
                    ElseIf msgClass.Contains("Important") Then
                        messages(idx).Typ = "Wichtig"
                    ElseIf msgClass.Contains("Info") Then
                        messages(idx).Typ = "Info"
                    End If

                End If
            Next

        Catch ex As Exception
            GHFX.doLogErr("Exception:" & ex.Message, "", False, "Debug")
        End Try

        ' Trims to the slots actually used: with idx -1 the result has length zero, with idx 2 it
        ' has three entries.
        ReDim Preserve messages(idx)

        Return messages

    End Function

    ''' <summary>
    ''' Logs every message getMessage finds on the current page; called after most form posts so
    ''' portal messages end up in the debug log.
    ''' </summary>
    Public Sub showMessage()
        Dim messages As messageDetails() = getMessage()

        If Not IsNothing(messages) Then
            For Each message As messageDetails In messages
                GHFX.doLogDbg("Mitteilung (" & message.Typ & "): " & message.Message, "", "Debug", False)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Returns the trimmed text of the first h2 inside an element whose class contains "alert", or
    ''' Nothing when no such heading exists.
    ''' </summary>
    Public Function getMessageUSP() As String
        Dim doc As HtmlDocument = New HtmlDocument
        doc.LoadHtml(htmlpage)

        Dim message As HtmlNode = doc.DocumentNode.SelectSingleNode("//div[contains(@class, 'alert')]/h2")

        If IsNothing(message) Then
            Return Nothing
        Else
            Return message.InnerText.Trim
        End If
    End Function

    ''' <summary>
    ''' Formats a date for a hash-delimited SQL date literal, e.g. a DateTime becomes
    ''' "#yyyy-MM-dd#"; a DBNull value becomes the bare word NULL so the caller can concatenate
    ''' either form.
    ''' </summary>
    Private Function date2sql(ByVal dt As Object) As String
        If IsDBNull(dt) Then
            Return "NULL"
        Else
            Return "#" & Format(dt, "yyyy-MM-dd") & "#"
        End If

    End Function

    ''' <summary>
    ''' Gives two decimals and forces a dot separator whatever the culture: 1234.5 gives "1234.50"
    ''' or "1234,50", both written as "1234.50"; with this format 0.5 gives ".50" and 0 gives ".00".
    ''' </summary>
    Private Function sqlVal(ByVal xv As Double) As String
        Return xv.ToString("#.00").Replace(",", ".")
    End Function

    ''' <summary>
    ''' Doubles single quotes so the text can sit inside a quoted SQL string literal, e.g. a'b
    ''' becomes a''b.
    ''' </summary>
    Private Function sqlStr(ByVal xv As Object) As String
        Return Convert.ToString(xv).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Loads the semicolon-separated booking export into a typed DataTable, records the first and
    ''' last booking date, and when safeData is True inserts each row with an MD5 of its values.
    ''' Returns the number of data rows, or -1 when an exception occurs before counting; an
    ''' exception during the insert loop still returns the counted rows.
    ''' </summary>
    Public Function readCSV(filename As String, safeData As Boolean) As Integer

        GHFX.doLogDbg("CSV wird eingelesen...", "WeBeKu", "Debug", False)

        Dim rows As Integer = -1

        Dim dt As DataTable = New DataTable
        ' Cleared first so the loop below can use an empty BuVonDat to detect the first row.
        BuVonDat = ""
        BuBisDat = ""

        ' The thirteen columns mirror the CSV header in order; items are later addressed by
        ' position, so index 7 is Buchungsdatum and 9 to 11 are the amounts.
        dt.Columns.AddRange( _
        New DataColumn() {New DataColumn("Erzeugungsdatum", GetType(DateTime)),
                          New DataColumn("Beitragskontonummer", GetType(String)),
                          New DataColumn("Kontoinhaber", GetType(String)),
                          New DataColumn("Währung", GetType(String)),
                          New DataColumn("Sozialversicherungsträger", GetType(String)),
                          New DataColumn("Beitragszeitraum", GetType(String)),
                          New DataColumn("Buchungstext", GetType(String)),
                          New DataColumn("Buchungsdatum", GetType(DateTime)),
                          New DataColumn("Wertstellungsdatum", GetType(DateTime)),
                          New DataColumn("Soll", GetType(Double)),
                          New DataColumn("Haben", GetType(Double)),
                          New DataColumn("Saldo", GetType(Double)),
                          New DataColumn("Buchungszustand", GetType(String))
                        })

        Try

            ' Splitting on LF alone leaves a trailing CR on CRLF files; the per-field Trim removes
            ' it.
            Dim lines As String() = IO.File.ReadAllText(filename).Split(vbLf)

            For Each line As String In lines

                ' The header row is recognised by its first field and skipped; blank lines, such
                ' as the one after a final line break, produce no row.
                If Not String.IsNullOrEmpty(line) And Not line.StartsWith("Erzeugungsdatum") Then
                    dt.Rows.Add()

                    Dim c As Integer = 0
                    ' Fields fill columns by position; an empty field leaves the cell DBNull.
                    ' String values are converted to the DateTime and Double column types by the
                    ' DataTable, and a failed conversion throws into the catch below.
                    For Each f As String In line.Split(";")
                        If f.Trim <> "" Then
                            dt.Rows(dt.Rows.Count - 1).Item(c) = f.Trim
                        End If
                        c = c + 1
                        ' After the thirteenth field (index 12) the counter wraps to 1, so any
                        ' further fields on the line are written again from column 1.
                        If c > 12 Then
                            c = 1
                        End If
                    Next
                ElseIf line.StartsWith("Erzeugungsdatum") Then
                    ' A header with more than thirteen fields is only logged; the rows are still
                    ' read by position.
                    If line.Split(";").Length > 13 Then
                        GHFX.doLogErr("unbekannter CSV Header:" & line, "", False, "Debug")
                    End If

                End If
            Next

            rows = dt.Rows.Count

            Dim md5zu As String = ""
            Dim md5ab As String = ""
            Dim rowsql As String

            For Each datarow As DataRow In dt.Rows

                'gespeicherte Buchungen verfolgen 
                If BuVonDat = "" Then
                    BuVonDat = Format(datarow.Item(7), "dd.MM.yyyy")
                End If
                BuBisDat = Format(datarow.Item(7), "dd.MM.yyyy")

                ' Builds the value list for columns 1 to 8 in insert order: text columns quoted
                ' via sqlStr, the two dates via date2sql. The creation date in column 0 is not
                ' stored.
                rowsql = "'" & sqlStr(datarow.Item(1)) & "','" & sqlStr(datarow.Item(2)) & "','" & sqlStr(datarow.Item(3)) & "','" & sqlStr(datarow.Item(4)) & "','" & sqlStr(datarow.Item(5)) & "','" & sqlStr(datarow.Item(6)) & "'," & date2sql(datarow.Item(7)) & "," & date2sql(datarow.Item(8))

                ' Each amount column is written as NULL when the CSV field was empty, otherwise as
                ' a dot-decimal number from sqlVal.
                If IsDBNull(datarow.Item(9)) Then
                    rowsql = rowsql & ",NULL"
                Else
                    rowsql = rowsql & "," & sqlVal(datarow.Item(9))
                End If

                If IsDBNull(datarow.Item(10)) Then
                    rowsql = rowsql & ",NULL"
                Else
                    rowsql = rowsql & "," & sqlVal(datarow.Item(10))
                End If

                If IsDBNull(datarow.Item(11)) Then
                    rowsql = rowsql & ",NULL"
                Else
                    rowsql = rowsql & "," & sqlVal(datarow.Item(11))
                End If

                rowsql = rowsql & ",'" & sqlStr(datarow.Item(12)) & "'"

                ' The hash covers exactly the value list, so two rows with identical values get
                ' the same md5 value.
                md5zu = GHFX.getMD5(rowsql)

                If md5ab = "" Then
                    md5ab = md5zu
                End If

                If safeData Then
                    ' TaskID and the row hash lead the value list, matching the column order named
                    ' in the insert statement.
                    GHFX.dbGHOST.execSQL("insert into gkkbeitragskonto (TaskID,md5,Beitragskontonummer,Kontoinhaber,Waehrung,Sozialversicherungstraeger,Beitragszeitraum,Buchungstext,Buchungsdatum,Wertstellungsdatum,Soll,Haben,Saldo,Buchungszustand) values('" & sqlStr(TaskID) & "','" & md5zu & "'," & rowsql & ");", "", True)
                End If

            Next

            Return rows

        Catch ex As Exception
            GHFX.doLogErr("Exception:" & ex.Message, "", False, "Debug")
            Return rows
        End Try


    End Function

    ''' <summary>
    ''' Logs into the portal: loads the start page, fills the form named "login_form" with the
    ''' participant, user and PIN, posts it and checks that the resulting page title is "Mein USP".
    ''' Returns False after logging and recording a task error on any failed step.
    ''' </summary>
    Public Function login_USP() As Boolean

        Dim uri As String = usp_mein_url

        If inet.getURL(uri, "", "", "", "", "") = False Then
            Dim msg As String = "USP-Login-URL konnte nicht aufgerufen werden."
            GHFX.doLogErr(msg, "", False, "Debug")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, msg)
            Return False
        Else
            responseURL = inet.responseURL
            htmlpage = inet.httpResponse
        End If

        Dim frmFields = inet.getFormFields(htmlpage, "login_form", "")

        If frmFields Is Nothing Then
            Dim msg As String = "USP-Login-Formular konnte nicht gefunden werden."
            GHFX.doLogErr(msg, "", False, "Debug")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, msg)
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_USP Anmeldung (1) Fehler.htm")
            Return False
        End If

        ' Slot 1 of the field array is taken as the post target and then blanked before the fields
        ' are serialized.
        uri = CStr(frmFields(1))
        frmFields(1) = ""

        inet.setArrField(frmFields, "BRZTID", Me.finon_Teilnehmer, "")
        inet.setArrField(frmFields, "BENID", Me.finon_Benutzer, "")
        inet.setArrField(frmFields, "INPUTPASSWORD", Me.finon_PIN, "")

        ' The combined password value has the form "pwd~<PIN>^BrzTid~<participant>", e.g. PIN 1234
        ' with participant T1 gives "pwd~1234^BrzTid~T1".
        Dim nachform As String = "pwd~" & Me.finon_PIN & "^BrzTid~" + Me.finon_Teilnehmer
        inet.setArrField(frmFields, "PASSWORD", nachform, "")

        Dim urlpostdaten As String = inet.makeURLString(frmFields, True)
        ' The address of the login page is passed as the last argument together with the
        ' serialized fields.
        If inet.getURL(uri, "", "", "", urlpostdaten, responseURL) = False Then
            Dim msg As String = "USP-Login-Formular konnte nicht gefunden werden."
            GHFX.doLogErr(msg, "", False, "Debug")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, msg)
            Return False
        Else
            htmlpage = inet.httpResponse

            ' Only this exact title counts as success; any other page is saved as
            ' WeBeKu_LOGIN_ERROR.htm for inspection.
            If Me.getTitle2(htmlpage) = "Mein USP" Then
                Return True
            Else
                GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_LOGIN_ERROR.htm")
                Dim msg As String = "USP-Login fehlgeschlagen."
                GHFX.doLogErr(msg, "", False, "Debug")
                TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, msg)
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Calls the portal logout address once; the result only reports whether the request itself
    ''' succeeded.
    ''' </summary>
    Public Function logout_USP() As Boolean

        Dim uri As String = usp_logout_url

        If inet.getURL(uri, "", "", "", "", "") = False Then
            GHFX.doLogErr("USP Logout Error", "", False, "Debug")
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Calls the WEBEKU single sign-on logout address once; True only means the request went
    ''' through.
    ''' </summary>
    Public Function logout_WEBEKU() As Boolean

        Dim uri As String = WEBEKU_logout_url

        If inet.getURL(uri, "", "", "", "", "") = False Then
            GHFX.doLogErr("WEBEKU Logout Error", "", False, "Debug")
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Moves from the portal into WEBEKU: fetches the entry link, re-posts its SAMLResponse form to
    ''' the form's target, opens the start page, picks the identity containing "Bevollmächtigte"
    ''' when a selection page appears, and checks that the account overview is shown. A missing
    ''' overview is logged and saved but the method still returns True.
    ''' </summary>
    Public Function goto_WEBEKU() As Boolean

        Dim Bevollmaechtigte As String = "Bevollmächtigte"

        Dim uri As String = WEBEKU_url

        If inet.getURL(uri, "", "", "", "", "") = False Then
            Dim msg As String = "WeBeKu konnte nicht aufgerufen werden."
            GHFX.doLogErr(msg, "", False, "Debug")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, msg)
            Return False
        Else
            responseURL = inet.responseURL
            htmlpage = inet.httpResponse
        End If

        ' No form name is given, so the first form on the hand-off page is used; it is expected to
        ' carry SAMLResponse.
        Dim frmFields = inet.getFormFields(htmlpage, "", "")

        If frmFields Is Nothing Then
            Dim msg As String = "WeBeKu Auswahlformular konnte nicht gefunden werden."
            GHFX.doLogErr(msg, "", False, "Debug")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, msg)
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_NoJavaScript.htm")
            Return False
        End If

        uri = CStr(frmFields(1))
        frmFields(1) = ""

        Dim SAMLResponse As String = CStr(inet.getArrField(frmFields, "SAMLResponse"))

        ' The value is escaped by hand: '+' becomes %2B, '=' becomes %3D and CRLF becomes %0D%0A,
        ' so form decoding on the receiver does not turn '+' into spaces or split on '='.
        ' RelayState below is likewise supplied already escaped.
        SAMLResponse = SAMLResponse.Replace("+", "%2B").Replace("=", "%3D").Replace(vbCrLf, "%0D%0A")

        inet.setArrField(frmFields, "SAMLResponse", SAMLResponse, "")
        inet.setArrField(frmFields, "RelayState", "https%3A%2F%2Fwww.sozialversicherung.at%2Fwebeku%2F", "")

        Dim urlpostdaten As String = inet.makeURLString(frmFields, False)

        If inet.getURL(uri, "", "", "", urlpostdaten, responseURL) = False Then
            Dim msg As String = "WeBeKu Authentifizierung konnte nicht aufgerufen werden."
            GHFX.doLogErr(msg, "", False, "Debug")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, msg)
            Return False
        End If

        ' After the SAML post the start page is requested directly, and its result replaces
        ' htmlpage for the title checks below.
        If Not inet.getURL("https://www.sozialversicherung.at/webeku/views/start.xhtml", "", "", "", "", "") Then
            GHFX.doLogErr("Fehler bei WeBeKuInit", "", False, "Debug")
            GHFX.saveDoc(inet.httpResponse, GHFX.getAppPath & "\log\WeBeKu Start.htm")
            Return False
        End If

        responseURL = inet.responseURL
        htmlpage = inet.httpResponse

        ' WEBEKU_Identitaetsauswahl replaces htmlpage with the page after the choice, so the
        ' second getTitle call reads that page.
        If getTitle() = "Identitätsauswahl" Then
            If Not Me.WEBEKU_Identitaetsauswahl(Bevollmaechtigte) Then
                Return False
            End If
        End If
        If getTitle() = "Kontoübersicht" Then
            Dim msg As String = "WeBeKu erfolgreich aufgerufen."
            GHFX.doLogDbg(msg, "", "Debug", False)
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorNone, msg)

            ' Only reached on the overview page, which is where getUser finds the div with id
            ' "user".
            Me.getUser()

        Else
            Dim msg As String = "WeBeKu Kontoübersicht ist nicht vorhanden."
            GHFX.doLogDbg(msg, "", "Debug", False)
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorNone, msg)
            GHFX.saveDoc(inet.httpResponse, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_Kontoübersicht Fehler.htm")
        End If

        Return True

    End Function


    ''' <summary>
    ''' Chooses an identity on the selection page: finds the first tile whose first inner div
    ''' contains IdentitaetStr, takes the parameter pair from its onclick script, adds it to
    ''' webekuForm and posts. Returns False when the form, the tiles or a matching tile is missing
    ''' or the post fails.
    ''' </summary>
    Public Function WEBEKU_Identitaetsauswahl(IdentitaetStr As String) As Boolean

        Dim frmFields = inet.getFormFields(htmlpage, "webekuForm", "")

        If frmFields Is Nothing Then
            GHFX.doLogErr("Formular nicht gefunden!", "", False, "Debug")
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_Identitätsauswahl.htm")
            Return False
        End If

        Dim uri As String = CStr(frmFields(1))
        ' Relative form actions are made absolute with the WEBEKU host.
        If Not uri.StartsWith("https") Then uri = WEBEKU_base_url & uri
        Dim pstr As String = ""

        frmFields(1) = ""

        Dim doc As HtmlDocument = New HtmlDocument
        doc.LoadHtml(htmlpage)

        Dim anchors As HtmlNodeCollection = doc.DocumentNode.SelectNodes("//section[@id='identitaetenContainer']/a[@class='grid-child']")

        If IsNothing(anchors) Then
            GHFX.doLogErr("Fehler bei Identitätsauswahl:" & uri, "", False, "Debug")
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\ERR_Identitätsauswahl1.htm")
            Return False
        End If

        Dim acnt As Integer = anchors.Count

        For Each node In anchors
            Dim prefnode = node.SelectNodes("./div")
            If prefnode(0).InnerText.Trim.Contains(IdentitaetStr) Then
                ' Takes the first {...} group in the onclick text; e.g. "{'idForm:x':'3'}" is
                ' turned below into "idForm:x|3", and param(0)/param(1) become the field name and
                ' value.
                pstr = Regex.Match(node.GetAttributeValue("onclick", ""), "\{.*?\}").Value
                pstr = pstr.Replace("{'", "").Replace("'}", "").Replace("':'", "|")
                Exit For
            End If
        Next

        If pstr = "" Then
            GHFX.doLogErr("Identität in Auswahlliste nicht gefunden!", "", False, "Debug")
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_Identitätsauswahl.htm")
            Return False
        Else

            Dim param() As String = pstr.Split("|")
            inet.setArrField(frmFields, param(0), param(1), "")

            ' Every ':' in the serialized string, including those in field names, is sent as %3A.
            Dim urlpostdaten As String = inet.makeURLString(frmFields, True).Replace(":", "%3A")

            If inet.getURL(uri, "", "", "", urlpostdaten, responseURL) = False Then
                GHFX.doLogErr("Fehler bei Identitätsauswahl:" & uri, "", False, "Debug")
                GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_Identitätsauswahl.htm")
                Return False
            Else
                htmlpage = inet.httpResponse
                Return True
            End If


        End If

    End Function


    ''' <summary>
    ''' Opens the account overview and submits its search for BeitragskontoNr with account status
    ''' ALLE and up to 100 rows per page. Success needs the result page titled "Kontoinformationen"
    ''' without a "keine Beitragskonten gefunden" notice; otherwise a task error tells the user to
    ''' check the number or register a power of attorney.
    ''' </summary>
    Public Function goto_Kontoinfo() As Boolean
        'Kontoinformationen Request
        If Not inet.getURL(WEBEKU_KontoUebersicht_url, "", "", "", "", "") Then
            GHFX.doLogErr("Error Kontoinfos", "", False, "Debug")
            Return False
        End If

        responseURL = inet.responseURL
        htmlpage = inet.httpResponse

        Dim frmFields = inet.getFormFields(htmlpage, "webekuForm", "")

        If frmFields Is Nothing Then
            GHFX.doLogErr("Formular nicht gefunden!", "", False, "Debug")
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_Kontoinfos.htm")
            Return False
        End If

        ' Slot 1 is not blanked here because the post body below is written out by hand instead of
        ' serialized from frmFields.
        Dim uri As String = frmFields(1)

        ' The view state copied from the loaded form must go back with the post, otherwise the
        ' form would be posted without the page's current state.
        Dim viewState As String = "javax.faces.ViewState=" & Me.getViewState(frmFields)

        Dim postfields As String = "webekuForm=webekuForm&webekuForm:beitragskontonummer=" & Me.BeitragskontoNr & "&webekuForm:namenszusammenfassung=&webekuForm:traeger=0&webekuForm:kontostatus=ALLE&webekuForm:suchenAndLockPage=Suchen&webekuForm:rowsPerPages=100"

        postfields = postfields & "&" & viewState

        If Not uri.StartsWith("https") Then uri = WEBEKU_base_url & uri

        If inet.getURL(uri, "", "", "", postfields, "") = False Then
            GHFX.doLogErr("Fehler bei Formularübermittlung:" & uri, "", False, "Debug")
            htmlpage = inet.httpResponse
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_Fehler_" & BeitragskontoNr & "_Kontoinfos.htm")
            Return False
        End If

        Me.responseURL = inet.responseURL
        htmlpage = inet.httpResponse

        If Not Me.getTitle() = "Kontoinformationen" Then
            If GHFX.sys_debug_html Then
                GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_Fehler_" & BeitragskontoNr & "_Kontoinfos.htm")
            End If

            Dim msg As String = "Kontoinformation für die abgefragte Beitragskontonummer konnte in WEBEKU nicht aufgerufen werden."
            GHFX.doLogErr(msg, "", False, "Debug")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, msg)
            Return False
        End If

        Dim doc As HtmlDocument = New HtmlDocument
        doc.LoadHtml(htmlpage)

        'eventuelle Meldungen checken: WEBEKU zeigt dies mit messageInfo !!!
        Dim MessageNode = doc.DocumentNode.SelectSingleNode("//div[contains(@class, 'messageInfo')]")
        ' The search may succeed and still find nothing; only the "keine Beitragskonten gefunden"
        ' text in a messageInfo div is treated as failure, any other notice is ignored.
        If Not IsNothing(MessageNode) Then
            If MessageNode.InnerText.Contains("keine Beitragskonten gefunden") Then

                If GHFX.sys_debug_html Then
                    GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_Fehler_" & BeitragskontoNr & "_Kontoinfos.htm")
                End If

                Dim msg As String = "Die abgefragte Beitragskontonummer wurde in WEBEKU nicht gefunden. Nummer kontrollieren und/oder Vollmacht anmelden."
                GHFX.doLogErr(msg, "", False, "Debug")
                TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, msg)
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Reads the javax.faces.ViewState hidden field from the field array, as posted back by every
    ''' hand-built request.
    ''' </summary>
    Private Function getViewState(frmFields As Object) As String
        Return CStr(inet.getArrField(frmFields, "javax.faces.ViewState"))
    End Function

    ''' <summary>
    ''' Reads the page heading used to confirm which page was reached: a div with class "titel",
    ''' else an h1 with that class, else "".
    ''' </summary>
    Private Function getTitle() As String
        Dim doc As HtmlDocument = New HtmlDocument
        doc.LoadHtml(htmlpage)

        Dim title As HtmlNode = doc.DocumentNode.SelectSingleNode("//div[@class='titel']")
        If IsNothing(title) Then
            'Bei Kontoinfo/Buchungen kommt kein DIV mit Titel
            title = doc.DocumentNode.SelectSingleNode("//h1[@class='titel']")
            If IsNothing(title) Then
                Return ""
            End If
        End If
        Return title.InnerText.Trim
    End Function

    ''' <summary>
    ''' Extracts the quoted address after the first "location.href" in htmlpage, e.g.
    ''' location.href="/a/b" gives /a/b. A match at index 0 counts as absent and yields "", as does
    ''' no match at all.
    ''' </summary>
    Private Function getRefreshURL() As String
        Dim startpos As Integer = htmlpage.IndexOf("location.href")

        If startpos > 0 Then
            startpos = htmlpage.IndexOf(Chr(34), startpos)
            Dim endpos As Integer = htmlpage.IndexOf(Chr(34), startpos + 1)

            Return htmlpage.SubStr(startpos + 1, endpos - startpos - 1)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Sets User to the trimmed text of the div with id "user", or "" when the page has none.
    ''' </summary>
    Private Sub getUser()
        Dim Doc As HtmlDocument = New HtmlDocument
        Doc.LoadHtml(Me.htmlpage)

        Dim UserNode = Doc.DocumentNode.SelectSingleNode("//div[@id='user']")

        If IsNothing(UserNode) Then
            Me.User = ""
            Return
        End If

        User = UserNode.InnerText.Trim()
    End Sub

    ''' <summary>
    ''' Opens the document box from the navigation form of the current page, posting back the page's
    ''' own linkToDocListe value and the view state, and checks that the result is titled "WEBEKU
    ''' Box". Must follow a step that left a page with webekuNavForm in inet.
    ''' </summary>
    Public Function goto_BOX() As Boolean
        responseURL = inet.responseURL
        htmlpage = inet.httpResponse

        'BOX abholen...
        Dim frmFields = inet.getFormFields(htmlpage, "webekuNavForm", "")

        If frmFields Is Nothing Then
            GHFX.doLogErr("Formular nicht gefunden!", "", False, "Debug")
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_BOX.htm")
            Return False
        End If

        Dim linkToDocListe As String = CStr(inet.getArrField(frmFields, "webekuNavForm:linkToDocListe"))

        Dim uri As String = frmFields(1)
        frmFields(1) = ""
        Dim viewState As String = "javax.faces.ViewState=" & Me.getViewState(frmFields)

        Dim postfields As String = "webekuNavForm=webekuNavForm&webekuNavForm:linkToDocListe=" & linkToDocListe

        postfields = postfields & "&" & viewState

        If Not uri.StartsWith("https") Then uri = WEBEKU_base_url & uri

        If inet.getURL(uri, "", "", "", postfields, responseURL) = False Then
            GHFX.doLogErr("Fehler bei Formularübermittlung:" & uri, "", False, "Debug")
            htmlpage = inet.httpResponse
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_BOX.htm")
            Return False
        End If

        responseURL = inet.responseURL
        htmlpage = inet.httpResponse

        showMessage()

        If Not Me.getTitle() = "WEBEKU Box" Then
            GHFX.doLogErr("WeBeKu Box konnte nicht aufgerufen werden", "", False, "Debug")
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_BOX_Error.htm")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Searches the box table for the first row whose first column contains Type, sixth column
    ''' equals User and fourth column contains BeitragskontoNr. Returns that row's zero-based
    ''' position, which getBoxDocument puts into the row's action field names, and stores its
    ''' subject, account and date; returns -1 when nothing matches or the table is missing.
    ''' </summary>
    Public Function getBoxItemID(Type As String) As Integer

        Dim ItemID As Integer = -1
        Dim Treffer As Boolean = False

        Dim doc As HtmlDocument = New HtmlDocument
        doc.LoadHtml(htmlpage)

        Try
            Dim nodetable As HtmlNode = doc.DocumentNode.SelectSingleNode("//div[@id='webekuForm:tableDocUebersicht']")

            If IsNothing(nodetable) Then
                Return -1
            End If

            Dim obj As HtmlNode = nodetable.SelectSingleNode(".//table")

            If IsNothing(obj) Then
                Return -1
            End If

            Dim datasets As HtmlNodeCollection = obj.SelectNodes(".//tbody/tr")

            If Not IsNothing(datasets) Then
                For Each tr As HtmlNode In datasets
                    ' Counted before the td check so a row without cells still advances the
                    ' position, keeping ItemID aligned with the table's row index.
                    ItemID = ItemID + 1

                    Dim trset As HtmlNodeCollection = tr.SelectNodes(".//td")

                    If IsNothing(trset) Then
                        Continue For
                    End If

                    ' Needs at least six cells; a shorter row raises an exception, which is logged
                    ' and yields -1 unless a match was already found.
                    If trset(0).InnerText.Trim.Contains(Type) And trset(5).InnerText.Trim = Me.User And trset(3).InnerText.Trim.Contains(Me.BeitragskontoNr) Then
                        Me.box_betreff = trset(0).InnerText.Trim
                        Me.box_beitragskonto = trset(3).InnerText.Trim
                        Me.box_datum = trset(4).InnerText.Trim

                        Treffer = True

                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            GHFX.doLogErr("Fehler bei BoxItemID: " & ex.Message, "", False, "Debug")
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_BOX.htm")
        End Try

        If Treffer Then
            Return ItemID
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Works on a box page from goto_BOX and an ItemID from getBoxItemID. Performs three posts with
    ''' the same filter fields: open the row's message, download the offered document into temp,
    ''' then delete that row from the box. Downloadedfilename is set before the download, so it
    ''' holds the path even if the download post fails.
    ''' </summary>
    Public Function getBoxDocument(ItemID As Integer) As Boolean
        Dim uri As String
        Dim postfields As String

        Dim Dokumenttyp As String = "Pdf"

        ' Repeats the box filter form with empty criteria, status ALLE and five rows per page;
        ' each request below appends just the action field and the view state.
        Dim generellePostFields As String = "webekuForm=webekuForm&webekuForm:betreff=&webekuForm:erstelldatumVon=&webekuForm:erstelldatumBis=&webekuForm:svtraeger=0&webekuForm:beitragskontonummer=&webekuForm:benutzer=&webekuForm:verbleibedauerVon=&webekuForm:verbleibedauerBis=&webekuForm:nachrichtenstatus=ALLE&webekuForm:statusmeldungen_ausblenden=on&webekuForm:rowsPerPages=5&"

        Dim frmFields = inet.getFormFields(Me.htmlpage, "webekuForm", "")

        If frmFields Is Nothing Then
            GHFX.doLogErr("Formular nicht gefunden!", "", False, "Debug")
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_BOXDOC.htm")
            Return False
        End If

        uri = frmFields(1)
        frmFields(1) = ""

        Dim viewState As String = "javax.faces.ViewState=" & Me.getViewState(frmFields)

        ' Row action field, e.g. ItemID 2 gives "webekuForm:tableDocUebersicht:2:showNachricht=".
        postfields = generellePostFields & "webekuForm:tableDocUebersicht:" & CStr(ItemID) & ":showNachricht="

        postfields = postfields & "&" & viewState

        If Not uri.StartsWith("https") Then uri = WEBEKU_base_url & uri

        If inet.getURL(uri, "", "", "", postfields, Me.responseURL) = False Then
            GHFX.doLogErr("Fehler bei Formularübermittlung:" & uri, "", False, "Debug")
            htmlpage = inet.httpResponse
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_BOXDOC.htm")
            Return False
        End If

        Me.responseURL = inet.responseURL
        htmlpage = inet.httpResponse
        showMessage()


        'Dokument anfordern
        Me.responseURL = inet.responseURL
        htmlpage = inet.httpResponse

        frmFields = inet.getFormFields(htmlpage, "webekuForm", "")

        If frmFields Is Nothing Then
            GHFX.doLogErr("Formular nicht gefunden!", "", False, "Debug")
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_BOXDOC.htm")
            Return False
        End If

        uri = frmFields(1)
        frmFields(1) = ""

        ' PDF is the default; a CSV download is requested only when the detail page offers a
        ' showCsv button, e.g. "webekuForm:showCsv=Download [CSV]".
        If htmlpage.Contains("webekuForm:showCsv") Then
            Dokumenttyp = "Csv"
        End If

        viewState = "javax.faces.ViewState=" & Me.getViewState(frmFields)

        postfields = generellePostFields & "webekuForm:show" & Dokumenttyp & "=Download [" & Dokumenttyp.ToUpper & "]"

        postfields = postfields & "&" & viewState

        If Not uri.StartsWith("https") Then uri = WEBEKU_base_url & uri

        ' bei URLDownloadToFileA setzen maximalen Pfadlänge ist 260 Zeichen: ab hier gefährlich
        ' also Vom Datum Uhrzeit weggelassen, bei GKK ist das Datum eh immer gleich, bei der WKO nicht
        Dim localFilename = GHFX.getAppPath() & "\temp\" & Me.box_betreff & " " & Me.box_beitragskonto.Replace("/", " ") & "." & Dokumenttyp.ToLower

        Me.Downloadedfilename = localFilename

        If inet.getURL(uri, "", "", localFilename, postfields, Me.responseURL) = False Then
            GHFX.doLogErr("Fehler bei Formularübermittlung:" & uri, "", False, "Debug")
            htmlpage = inet.httpResponse
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_BOXDOC.htm")
            Return False
        End If

        htmlpage = inet.httpResponse

        showMessage()

        'Dokument aus Box löschen!
        postfields = generellePostFields & "webekuForm:tableDocUebersicht:" & CStr(ItemID) & ":deleteNachricht="

        postfields = postfields & "&" & viewState

        If Not uri.StartsWith("https") Then uri = WEBEKU_base_url & uri

        If inet.getURL(uri, "", "", "", postfields, Me.responseURL) = False Then
            GHFX.doLogErr("Fehler bei Formularübermittlung:" & uri, "", False, "Debug")
            htmlpage = inet.httpResponse
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_DELBOXDOC.htm")
            Return False
        End If

        htmlpage = inet.httpResponse

        showMessage()

        Return True
    End Function

    ''' <summary>
    ''' Opens the bookings page through the navigation form of the current inet page and checks that
    ''' the result is titled "Buchungen"; otherwise records a task error.
    ''' </summary>
    Public Function goto_Buchungen() As Boolean
        responseURL = inet.responseURL
        htmlpage = inet.httpResponse

        Dim frmFields = inet.getFormFields(htmlpage, "webekuNavForm", "")

        If frmFields Is Nothing Then
            GHFX.doLogErr("Formular nicht gefunden!", "", False, "Debug")
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_Buchungen.htm")
            Return False
        End If

        Dim uri As String = frmFields(1)

        Dim viewState As String = "javax.faces.ViewState=" & Me.getViewState(frmFields)

        Dim postfields As String = "webekuNavForm=webekuNavForm&webekuNavForm:linkToBucListe=Buchungen"

        postfields = postfields & "&" & viewState

        If Not uri.StartsWith("https") Then uri = WEBEKU_base_url & uri

        If inet.getURL(uri, "", "", "", postfields, responseURL) = False Then

            GHFX.doLogErr("Fehler bei Formularübermittlung:" & uri, "", False, "Debug")
            htmlpage = inet.httpResponse
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_Buchungen.htm")
            Return False
        End If

        responseURL = inet.responseURL
        htmlpage = inet.httpResponse

        showMessage()

        If Not Me.getTitle() = "Buchungen" Then
            If GHFX.sys_debug_html Then
                GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_Fehler_" & BeitragskontoNr & "_Buchungen.htm")
            End If
            Dim msg As String = "Buchungen für die abgefragte Beitragskontonummer konnten in WEBEKU nicht aufgerufen werden."
            GHFX.doLogErr(msg, "", False, "Debug")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, msg)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Takes the first and last cells with class buchungenTableColumn3 from htmlpage as the booking
    ''' date range; returns False when the table has no such cells.
    ''' </summary>
    Private Function getBuVonBis() As Boolean

        Dim Doc As HtmlDocument = New HtmlDocument
        Doc.LoadHtml(Me.htmlpage)

        Dim BuchungenAllTr As HtmlNodeCollection = Doc.DocumentNode.SelectNodes(".//td[contains(@class, 'buchungenTableColumn3')]")

        If Not IsNothing(BuchungenAllTr) Then
            BuVonDat = BuchungenAllTr(0).InnerText.Trim()
            BuBisDat = BuchungenAllTr(BuchungenAllTr.Count - 1).InnerText.Trim()

            Return True
        Else
            GHFX.doLogErr("Buchungstabelle konnte nicht gefunden werden.", "", False, "Debug")
            Return False
        End If

    End Function

    ''' <summary>
    ''' Works on the bookings page from goto_Buchungen: posts the chosen period, then optionally
    ''' downloads the CSV export and stores it via readCSV, or reads the date range from the table,
    ''' and for the "aufgabe" and "dokument" workflows downloads the PDF. The date range step must
    ''' come first because the PDF file name is built from BuVonDat and BuBisDat.
    ''' </summary>
    Public Function GKKBeitragskonto(Zeitraum As Integer) As Boolean

        responseURL = inet.responseURL
        htmlpage = inet.httpResponse

        Dim frmFields = inet.getFormFields(htmlpage, "webekuForm", "")

        If frmFields Is Nothing Then
            GHFX.doLogErr("Formular nicht gefunden!", "WeBeKu", False, "Debug")
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_GKKBeitragskonto.htm")
            Return False
        End If

        Dim uri As String = frmFields(1)
        frmFields(1) = ""

        ' Sets the period field and clears the value of the reset button before the form is
        ' serialized.
        inet.setArrField(frmFields, "webekuForm:zeitraum", Zeitraum, "")
        inet.setArrField(frmFields, "webekuForm:zuruecksetzen", Nothing, "")
        Dim postfields As String = inet.makeURLString(frmFields, False)

        If Not uri.StartsWith("https") Then uri = WEBEKU_base_url & uri
        If inet.getURL(uri, "", "", "", postfields, responseURL) = False Then
            GHFX.doLogErr("Fehler bei Formularübermittlung:" & uri, "WeBeKu", False, "Debug")
            htmlpage = inet.httpResponse
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_GKKBeitragskonto.htm")
            Return False
        End If

        responseURL = inet.responseURL
        htmlpage = inet.httpResponse

        showMessage()

        frmFields = inet.getFormFields(htmlpage, "webekuForm", "")

        If frmFields Is Nothing Then
            GHFX.doLogErr("Formular nicht gefunden!", "WeBeKu", False, "Debug")
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_GKKBeitragskonto.htm")
            Return False
        End If

        uri = frmFields(1)
        frmFields(1) = ""

        ' CSV path: the export is saved under temp, stored with safeData True, then deleted.
        If GHFX.zu_WEBEKU_buchungen_beitragskonto Then
            'Buchungen abrufen
            GHFX.doLogDbg("Buchungen werden angefordert...", "WeBeKu", "Debug", False)
            inet.setArrField(frmFields, "webekuForm:optionen_CSV", "", "")
            inet.setArrField(frmFields, "webekuForm:zuruecksetzen", Nothing, "")
            postfields = inet.makeURLString(frmFields, False)

            If Not uri.StartsWith("https") Then uri = WEBEKU_base_url & uri

            Dim csv As String = GHFX.getAppPath & "\temp\Buchungen " & BeitragskontoNr & ".csv"

            ' Download der CSV
            If inet.getURL(uri, "", "", csv, postfields, responseURL) = False Then
                GHFX.doLogErr("Fehler bei Formularübermittlung:" & uri, "", False, "Debug")
                htmlpage = inet.httpResponse
                GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_BOXDOC.htm")
                Return False
            End If

            ' The download response is not the bookings page, so the page before it is kept and
            ' restored after reading the CSV; the PDF step reads its form from that restored page.
            Dim savedHTML As String = htmlpage

            htmlpage = inet.httpResponse
            showMessage()

            ' CSV einlesen
            Dim lineCount As Integer = readCSV(csv, True)

            ' readCSV returns -1 only on an early failure; in that case the date range is taken
            ' from the HTML table instead.
            If lineCount > -1 Then
                GHFX.doLogDbg(lineCount & " Buchungen erfolgreich eingelesen.", "WeBeKu", "Debug", False)
            Else
                GHFX.doLogErr("CSV konnte nicht erfolgreich eingelesen werden.", "WeBeKu", False, "Debug")
                'Von-Bis Buchungen bei Fehler setzen
                Me.getBuVonBis()
            End If

            GHFX.delfile(csv)
            htmlpage = savedHTML

        Else 'Kein CSV angefordert, also Buchungsdaten und Zeitraum der Buchungen aus der Tabelle
            ' Without CSV the booking dates come only from the table cells.
            Me.getBuVonBis()
        End If

        'PDF nur bei Aufgabe bzw Dokumentzustellung anfordern
        If (GHFX.zu_WEBEKU_beitragskonto_workflow = "aufgabe") Or (GHFX.zu_WEBEKU_beitragskonto_workflow = "dokument") Then
            GHFX.doLogDbg("PDF wird angefordert...", "WeBeKu", "Debug", False)
            Try
                ' PDF auf "Nein" setzen und Optionen samt PDF herunterladen
                frmFields = inet.getFormFields(htmlpage, "webekuForm", "")
                uri = frmFields(1)
                frmFields(1) = ""
                inet.setArrField(frmFields, "webekuForm:optionen_PDF", "", "")
                inet.setArrField(frmFields, "webekuForm:zuruecksetzen", Nothing, "")
                postfields = inet.makeURLString(frmFields, False)
                If Not uri.StartsWith("https") Then uri = WEBEKU_base_url & uri

                ' bei URLDownloadToFileA setzen maximalen Pfadlänge ist 260 Zeichen: 
                Downloadedfilename = GHFX.getAppPath() & "\temp\" & "WEBEKU-Beitragskonto " & BeitragskontoNr & " von " & BuVonDat & " bis " & BuBisDat & ".pdf"

                If inet.getURL(uri, "", "", Downloadedfilename, postfields, responseURL) = False Then
                    GHFX.doLogErr("Fehler bei Formularübermittlung:" & uri, "WeBeKu", False, "Debug")
                    htmlpage = inet.httpResponse
                    GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_BOXDOC.htm")
                    Return False
                Else
                    GHFX.doLogDbg("PDF erfolgreich angefordert.", "WeBeKu", "Debug", False)
                    htmlpage = inet.httpResponse
                    showMessage()
                End If
            Catch ex As Exception
                GHFX.doLogErr("Exception:" & ex.Message, "", False, "Debug")
                Return False
            End Try
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns False when the div with id "tableBuchungendiv" is absent and True otherwise; the
    ''' table cells it selects are not kept.
    ''' </summary>
    Public Function extractBuchungen() As Boolean

        Dim Doc As HtmlDocument = New HtmlDocument
        Doc.LoadHtml(Me.htmlpage)

        Dim BuchungenDiv As HtmlNode = Doc.DocumentNode.SelectSingleNode("//div[@id='tableBuchungendiv']")

        If IsNothing(BuchungenDiv) Then
            Return False
        End If

        Dim BuchungenTables As HtmlNodeCollection = BuchungenDiv.SelectNodes(".//table[@class='tableWebeku']")

        For Each table In BuchungenTables
            Dim BuchungenAlleTDs As HtmlNodeCollection = table.SelectNodes(".//td")
        Next

        Return True

    End Function


    ''' <summary>
    ''' Headcounts from the statistics block; every counter starts at 0 so a row missing from the
    ''' page reads as zero.
    ''' </summary>
    Class Beschaeftigtenstand
        Public anzBeschaeftigten As Integer
        Public BAvollversichert As Integer
        Public BAgeringfuegig As Integer
        Public BAKeineAngabe As Integer
        Public BGAngestellte As Integer
        Public BGArbeiter As Integer
        Public BGKeineAngabe As Integer

        Public Sub New()
            Me.anzBeschaeftigten = 0
            Me.BAvollversichert = 0
            Me.BAgeringfuegig = 0
            Me.BAKeineAngabe = 0
            Me.BGAngestellte = 0
            Me.BGArbeiter = 0
            Me.BGKeineAngabe = 0
        End Sub
    End Class

    ''' <summary>
    ''' Parses the statistics fieldset of htmlpage: returns Nothing without a legend containing
    ''' "Statistik per", only the total when there are not exactly two statistikTable blocks, and
    ''' otherwise the three counts from each table. Each number is read from the td following its
    ''' label cell; Int32.Parse throws on text that is not a plain integer.
    ''' </summary>
    Public Function extractBSStatistik() As Beschaeftigtenstand
        Dim Doc As HtmlDocument = New HtmlDocument
        Doc.LoadHtml(Me.htmlpage)

        Dim statistik As HtmlNode
        Dim nt As HtmlNode

        Dim Bestand As Beschaeftigtenstand

        statistik = Doc.DocumentNode.SelectSingleNode("//fieldset/legend[contains(.,'Statistik per')]")

        If IsNothing(statistik) Then
            Return Nothing
        End If

        Bestand = New Beschaeftigtenstand
        ' auf das umschließende div gehen 
        statistik = statistik.ParentNode

        nt = statistik.SelectSingleNode(".//label[contains(.,'Anzahl der Besch')]/following-sibling::div[@class='infoText']")
        If Not IsNothing(nt) Then
            Bestand.anzBeschaeftigten = Int32.Parse(nt.InnerText.Trim)
        End If

        Dim tabellen As HtmlNodeCollection = statistik.SelectNodes(".//div[@class='statistikTable']")

        If (tabellen Is Nothing) OrElse (tabellen.Count <> 2) Then
            Return Bestand
        End If

        ' Angestellte
        nt = tabellen(0).SelectSingleNode(".//td[contains(.,'vollversichert')]/following-sibling::td")
        If Not IsNothing(nt) Then
            Bestand.BAvollversichert = Int32.Parse(nt.InnerText.Trim)
        End If
        nt = tabellen(0).SelectSingleNode(".//td[contains(.,'geringfügig beschäftigt')]/following-sibling::td")
        If Not IsNothing(nt) Then
            Bestand.BAgeringfuegig = Int32.Parse(nt.InnerText.Trim)
        End If
        nt = tabellen(0).SelectSingleNode(".//td[contains(.,'Keine Angabe')]/following-sibling::td")
        If Not IsNothing(nt) Then
            Bestand.BAKeineAngabe = Int32.Parse(nt.InnerText.Trim)
        End If

        ' Arbeiter
        nt = tabellen(1).SelectSingleNode(".//td[contains(.,'Angestellte')]/following-sibling::td")
        If Not IsNothing(nt) Then
            Bestand.BGAngestellte = Int32.Parse(nt.InnerText.Trim)
        End If
        nt = tabellen(1).SelectSingleNode(".//td[contains(.,'Arbeiter')]/following-sibling::td")
        If Not IsNothing(nt) Then
            Bestand.BGArbeiter = Int32.Parse(nt.InnerText.Trim)
        End If
        nt = tabellen(1).SelectSingleNode(".//td[contains(.,'Keine Angabe')]/following-sibling::td")
        If Not IsNothing(nt) Then
            Bestand.BGKeineAngabe = Int32.Parse(nt.InnerText.Trim)
        End If

        Return Bestand
    End Function


    ''' <summary>
    ''' Requests the headcount report for a reference date: follows the navigation link to the
    ''' headcount page, then posts the date in dd.MM.yyyy form with the employee list option and the
    ''' create-PDF button, so the report is generated into the box. Returns True once the request is
    ''' accepted, whether or not the message saying it is being generated is found.
    ''' </summary>
    Public Function GKKBeschaeftigtenstand(Stichtag As Date) As Boolean

        Dim Beschaeftigtenstand_StatistikPDF As Boolean = True
        Dim ziel As String = "PDF"
        Dim DatSt As String = Format(Stichtag, "dd.MM.yyyy")

        GHFX.doLogDbg("Beschäftigtenstand zu Stichtag " & DatSt & " holen...", "", "Debug", False)

        responseURL = inet.responseURL
        htmlpage = inet.httpResponse

        Dim frmFields = inet.getFormFields(htmlpage, "webekuForm", "")

        If frmFields Is Nothing Then
            GHFX.doLogErr("Formular nicht gefunden!", "WeBeKu", False, "Debug")
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_GKKBeschaeftigtenstand.htm")
            Return False
        End If

        Dim uri As String = frmFields(1)
        If Not uri.StartsWith("https") Then uri = WEBEKU_base_url & uri
        Dim viewState As String = "javax.faces.ViewState=" & Me.getViewState(frmFields)
        ' The navigation post is sent to the action and with the view state of the current
        ' webekuForm.
        Dim postfields As String = "webekuNavForm=webekuNavForm&webekuNavForm:linkToBeschaeftigtenstandBeitragskonto=Beschäftigtenstand Beitragskonto" & "&" & viewState

        If inet.getURL(uri, "", "", "", postfields, responseURL) = False Then
            GHFX.doLogErr("Fehler bei Formularübermittlung:" & uri, "WeBeKu", False, "Debug")
            htmlpage = inet.httpResponse
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_GKKBeschaeftigtenstand.htm")
            Return False
        End If

        responseURL = inet.responseURL
        htmlpage = inet.httpResponse

        frmFields = inet.getFormFields(htmlpage, "webekuForm", "")

        If frmFields Is Nothing Then
            GHFX.doLogErr("Formular nicht gefunden!", "WeBeKu", False, "Debug")
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_GKKBeschaeftigtenstand.htm")
            Return False
        End If

        Dim Bestand As Beschaeftigtenstand = New Beschaeftigtenstand

        ' The statistics are parsed from the new page; the result is not kept.
        extractBSStatistik()

        GHFX.doLogDbg("Beschäftigtenstand (" & ziel.ToUpper & ") zur BOX anfordern...", "", "Debug", False)

        uri = frmFields(1)
        If Not uri.StartsWith("https") Then uri = WEBEKU_base_url & uri

        viewState = "javax.faces.ViewState=" & Me.getViewState(frmFields)

        postfields = "webekuForm=webekuForm&webekuForm:inp_beschaeftigtenstandStichtag=" & DatSt
        If Beschaeftigtenstand_StatistikPDF Then postfields = postfields & "&webekuForm:inklBeschaeftigungsliste=On"
        ' With ziel "PDF" this adds "&webekuForm:pdfButton=PDF erstellen", naming the button that
        ' was pressed.
        postfields = postfields & "&webekuForm:" & ziel.ToLower & "Button=" & ziel.ToUpper & " erstellen"

        postfields = postfields & "&" & viewState

        If inet.getURL(uri, "", "", "", postfields, responseURL) = False Then
            GHFX.doLogErr("Fehler bei Formularübermittlung:" & uri, "WeBeKu", False, "Debug")
            htmlpage = inet.httpResponse
            GHFX.saveDoc(htmlpage, GHFX.getAppPath & "\log\WeBeKu_" & BeitragskontoNr & "_GKKBeschaeftigtenstand_Fehler.htm")
            Return False
        End If

        responseURL = inet.responseURL
        htmlpage = inet.httpResponse

        showMessage()

        ' Looks for the message that the report is being generated and logs it; finding it and not
        ' finding it both end in True.
        Dim Einzelmeldungen() As messageDetails = getMessage()
        If Not IsNothing(Einzelmeldungen) Then
            For Each Einzelmeldung As messageDetails In Einzelmeldungen
                If Einzelmeldung.Message.Contains("ftigtenstand wird generiert") Then
                    GHFX.doLogDbg(Einzelmeldung.Message, "WeBeKu", "Debug", False)
                    Return True
                End If
            Next
        End If

        Return True

    End Function

End Class
