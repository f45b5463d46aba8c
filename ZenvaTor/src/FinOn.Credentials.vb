' Reads details out of notice PDF file names, appends print-batch lines, checks FinanzOnline
' passwords, loads login data, maps alert boxes in HTML responses to FinOnError codes, and opens
' and closes the web service session. getFinOnLogin fills the shared fields finon_Teilnehmer,
' finon_Benutzer, finon_PIN, finon_Benutzer_ws and finon_PIN_ws. finon_login_ws, finon_logout_ws
' and removeLoginDetails read those fields, so getFinOnLogin has to run first. finon_login_ws
' stores ws_SessionID, and finon_logout_ws sends it back, so logout only makes sense after a
' successful login. Failures are reported through updateTaskError, setTaskStatus and the doLog
' calls rather than thrown.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports ZenvaTor.FinOn_Session
Imports HtmlAgilityPack

Partial Public Class FinOn
	' Informationen

	' Online Server Zugangsdaten

	' Local Webservice Zugangsdaten

	Public Function analyseBescheidPDF(pdfo As String, Optional prefix As String = "") As BescheidInfo
		' The prefix is removed by length only: as many leading characters as prefix has are
		' dropped, without comparing them to prefix.
		Dim pdf As String = pdfo
		pdf = pdf.SubStr(prefix.Length)

		Dim result As New BescheidInfo
		' Filename keeps the full name as passed in, while OrgFilename uses the name with the
		' prefix removed.
		result.Filename = saveFilename(pdfo)
		result.OrgFilename = saveFilename(pdf)
		Try

			' Doubled underscores are collapsed before splitting, so "a__b" yields two fields
			' instead of an empty one in between.
			Dim strarr As String() = Split(pdf.Replace("__", "_"), "_")
			Dim a As Integer = strarr.Length
			Dim org_zrnrx As String = strarr(a - 1)
			' The last four characters are cut off; the a = 8 branch below compares that last
			' field with ".pdf".
			org_zrnrx = org_zrnrx.SubStr(0, org_zrnrx.Length - 4)
			' A name ending in "_.pdf" leaves an empty last field, so the year test falls back to
			' the field before it.
			If org_zrnrx = "" And a > 1 Then org_zrnrx = strarr(a - 2)
			' When the last field does not start with two digits, the fields are read counting
			' back from the end, which needs at least seven fields; fewer fields throw and end in
			' the catch block.
			Dim istJahr As Boolean = IsNumeric(org_zrnrx.SubStr(0, 2))
			If istJahr = False Then
				Dim ax As Integer = a - 1
				result.anbringen = strarr(ax - 3)
				' fastnr joins two adjacent fields, e.g. "12" and "3456789" give "123456789".
				result.fastnr = strarr(ax - 6) + strarr(ax - 5)
				result.DatumVom = cDate2(strarr(ax - 2))
				result.Zustelldatum = cDate2(Mid(strarr(ax - 1), 1, 10))
			Else
				' In every named layout, field 1 is the long document type, and the branches
				' differ only by field count.
				result.Artlang = strarr(1)
				result.Art = getDBXArt(result.Artlang)
				If a = 7 Then
					result.anbringen = strarr(2)
					result.fastnr = strarr(3) + strarr(4)
					result.DatumVom = cDate2(strarr(5))
					result.Zustelldatum = cDate2(Mid(strarr(6), 1, 10))
					' A non-numeric field 3 clears fastnr again, and field 4 is then kept as
					' Bezugsjahr only if it is numeric.
					If IsNumeric(strarr(3)) = False Then
						' altes Bescheid-Format?
						result.fastnr = ""
						If IsNumeric(strarr(4)) Then result.Bezugsjahr = strarr(4)
					End If
				ElseIf a = 4 Then
					result.DatumVom = cDate2(strarr(2))
					result.Zustelldatum = cDate2(Mid(strarr(3), 1, 10))
				ElseIf a = 8 Then
					result.anbringen = strarr(2)
					result.fastnr = strarr(3) + strarr(4)
					result.Bezugsjahr = Left(strarr(5), 4)
					result.DatumVom = cDate2(strarr(6))
                    ' When the name ends in "_.pdf", there is no delivery field, so Zustelldatum
                    ' copies DatumVom.
                    If CStr(strarr(7)) <> ".pdf" Then
                        result.Zustelldatum = cDate2(Mid(strarr(7), 1, 10))
                    Else
                        result.Zustelldatum = result.DatumVom
                    End If

                ElseIf a = 9 Then
                    ' neue finOn Bescheide
                    result.anbringen = strarr(2)
                    ' In the nine-field layout, field 3 is skipped and the tax number comes from
                    ' fields 4 and 5.
                    result.fastnr = strarr(4) + strarr(5)
                    result.Bezugsjahr = Left(strarr(6), 4)
                    result.DatumVom = cDate2(strarr(7))
                    result.Zustelldatum = cDate2(Mid(strarr(8), 1, 10))
                ElseIf a = 5 Then
                    result.anbringen = strarr(2)
                    result.DatumVom = cDate2(strarr(3))
                    result.Zustelldatum = cDate2(Mid(strarr(4), 1, 10))
                ElseIf a = 6 Then
                    result.anbringen = strarr(2)
                    result.Bezugsjahr = strarr(3)
                    result.DatumVom = cDate2(strarr(4))
                    result.Zustelldatum = cDate2(Mid(strarr(5), 1, 10))
                Else
                    result.anbringen = "error"
                End If
            End If
        Catch ex As Exception
            ' Any exception, such as an index past the field count, is logged together with the
            ' name and prefix. The partly filled result is still returned, marked by anbringen =
            ' "error".
            doLogErr("Exception:" + ex.Message, "", False, "Debug")
            doLogDbg("PDF: " & pdf, "", "Debug", False)
            doLogDbg("Prefix: " & prefix, "", "Debug", False)
            result.anbringen = "error"
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Appends one line to stapel\VALNENEXGhost.txt. FileMode.Append creates the file if it is
    ''' missing.
    ''' </summary>
    Public Sub addVALNENEXStapel(fname)
        Dim sPath = getPath(finon_valnenex5_verzeichnis)
        Dim pdfName = getPath(fname)
        Dim stapelPath = sPath & "\stapel\"
        Dim stapelFname = stapelPath & "VALNENEXGhost.txt"
        ' checkDir is called on the folder first, because FileMode.Append creates a missing file
        ' but not a missing folder.
        checkDir(stapelPath)
        Try
            Dim f As New System.IO.FileStream(stapelFname, FileMode.Append, FileAccess.Write)
            Dim stapelF As IO.StreamWriter = New StreamWriter(f, System.Text.Encoding.GetEncoding("Windows-1252"))
            ' Each line has the form "pr08a;1;<path>;<printer>;;|<name>;13" with CRLF. It is
            ' written in Windows-1252, so other readers of this file must use the same code page.
            stapelF.Write("pr08a;1;" & pdfName & ";" & finon_autoverbuchen_druckername & ";;|" & fname & ";13" & vbCrLf)
            stapelF.Close()
            f.Close()
        Catch ex As Exception
            doLogErr("Exception:" + ex.Message, "", False, "Debug")
        End Try
    End Sub

    ''' <summary>
    ''' Takes the text after the last "-" and drops four characters plus subl more from its end. For
    ''' example, "abc-12345.pdf" with subl 0 gives "-12345", and with subl 2 gives "-123". If the
    ''' text is shorter than 4 + subl, Mid receives a negative length and throws.
    ''' </summary>
    Public Function getBescheidID(pdf, subl)
        Dim o As Object = Split(pdf, "-")
        Dim s = o(o.Length - 1)
        Return "-" + Mid(s, 1, Len(s) - 4 - subl)
    End Function

    Public Function isValidFinOnPW(str As String) As String
        Dim E As String = ""

        If str.Length < 8 Or str.Length > 128 Then E += ",8-128 Zeichen"
        If Not Regex.IsMatch(str, "[A-Z]") Then E += ",Grossbuchstabe fehlt"
        If Not Regex.IsMatch(str, "[a-z]") Then E += ",Kleinbuchstabe fehlt"
        If Not Regex.IsMatch(str, "\d") Then E += ",Ziffer fehlt"
        ' Inside the character class, ",-." is a range from ',' to '.', so it accepts comma,
        ' hyphen and dot.
        If Not Regex.IsMatch(str, "[!#$%*+,-./:;=?@\\_()\[\]{}|~]") Then E += ",Sonderzeichen fehlt"

        If E.Length > 0 Then
            E = E.SubStr(1)
        End If

        Return E
    End Function

	''' <summary>
	''' All five credential fields are cleared first, so on any failure no values from the previous
	''' firm remain. When quelle is "soap", auto login is never tried and the data always comes from
	''' NTCS.
	''' </summary>
	Public Function getFinOnLogin() As Boolean
		finon_Teilnehmer = ""
		finon_Benutzer = ""
		finon_PIN = ""
		finon_Benutzer_ws = ""
		finon_PIN_ws = ""

		Dim resp As New BMDNTCSSOAP.TBMDGhostFinOnlineValuesResponse

		Dim ErrorMessage As String = ""
		Dim AutoLogin As Boolean = False

		If quelle <> "soap" Then
			' auto login
			AutoLogin = getFinOnLoginAuto()
			If AutoLogin = True Then
				Dim pwcheck = isValidFinOnPW(finon_PIN)
				If pwcheck <> "" Then
					ErrorMessage = "Ungültiges Passwort bei Firma {" & finon_firma & "} (" & pwcheck & ")"
					updateTaskError(TaskID, TaskErrors.ErrorFinOnLoginMissing, ErrorMessage)
					doLogErr(ErrorMessage, "", False, "Debug")
					setTaskStatus(TaskID, "FEHLER!", "FinOn fehlerhafte Zugangsdaten!", "stop", "")
					' A task for the responsible employee is only created when klStNr is set and
					' checkSaveMD5 for "FOPW" with Teilnehmer plus Benutzer returns False. This
					' branch opens and closes its own NTCS session.
					If klStNr <> "" And checkSaveMD5("FOPW", finon_Teilnehmer & finon_Benutzer, 1) = False Then
						If SOAP_NTCS.ntcs_login() Then
							If SOAP_NTCS.getMitarbeiter(klStNr, zu_databox_zu_mitarb_bereich_p90, False) Then
								SOAP_NTCS.ntcs_createAufgabe("FinanzOnline Passwort entspricht nicht den Richtlinien!",
														zu_databox_BEN_aufgabe_kategorienr, 2,
														zu_databox_BEN_aufgabe_erinnerungtage, "GR", 1, 500, "",
														zu_databox_BEN_dokkat, "", ErrorMessage & vbCrLf & vbCrLf & finon_PWRichtlinieAufgabentext,
														False)
							End If
							SOAP_NTCS.ntcs_logout()
						End If
					End If

					getFinOnLogin = False
					Exit Function
				End If
			End If
		End If

		' This path runs when auto login was skipped or returned False, and it reads the
		' credentials for finon_firma through NTCS.
		If AutoLogin = False Then
			If SOAP_NTCS.ntcs_login() Then
				resp = SOAP_NTCS.ntcs_getFinOn(finon_firma)
				If resp.Status.Code = 0 Then
					finon_Teilnehmer = resp.Teilnehmer
					finon_Benutzer = resp.Benutzer
					finon_PIN = resp.Pin
					finon_Benutzer_ws = resp.BenutzerWS
					finon_PIN_ws = resp.PinWS
					Dim pwcheck = isValidFinOnPW(finon_PIN)
					If pwcheck <> "" Then
						ErrorMessage = "Ungültiges Passwort bei Firma {" & finon_firma & "} (" & pwcheck & ")"
						updateTaskError(TaskID, TaskErrors.ErrorFinOnLoginMissing, ErrorMessage)
						doLogErr(ErrorMessage, "", False, "Debug")
						setTaskStatus(TaskID, "FEHLER!", "FinOn fehlerhafte Zugangsdaten!", "stop", "")
						If klStNr <> "" And checkSaveMD5("FOPW", finon_Teilnehmer & finon_Benutzer, 1) = False Then
							If SOAP_NTCS.getMitarbeiter(klStNr, zu_databox_zu_mitarb_bereich_p90, False) Then
								SOAP_NTCS.ntcs_createAufgabe("FinanzOnline Passwort entspricht nicht den Richtlinien!",
														zu_databox_BEN_aufgabe_kategorienr, 2,
														zu_databox_BEN_aufgabe_erinnerungtage, "GR", 1, 500, "",
														zu_databox_BEN_dokkat, "", ErrorMessage & vbCrLf & vbCrLf & finon_PWRichtlinieAufgabentext,
														False)
							End If
						End If
						SOAP_NTCS.ntcs_logout()
						getFinOnLogin = False
					Else
						SOAP_NTCS.ntcs_logout()
						getFinOnLogin = True
					End If
				Else
					ErrorMessage = "Keine Zugangsdaten zu Firma {" & finon_firma & "} gefunden!"
					updateTaskError(TaskID, TaskErrors.ErrorFinOnLoginMissing, ErrorMessage)
					doLogErr(ErrorMessage, "", False, "Debug")
					setTaskStatus(TaskID, "FEHLER!", "FinOn keine Zugangsdaten!", "stop", "")
					SOAP_NTCS.ntcs_logout()
					getFinOnLogin = False
					Exit Function
				End If
			Else
				' If the NTCS login fails, only the task error is set, and the function returns
				' the Boolean default False.
				updateTaskError(TaskID, TaskErrors.ErrorOther, "")
			End If
		Else
			' Reached only after a successful auto login whose password passed the check.
			getFinOnLogin = True
		End If

	End Function

	''' <summary>
	''' Parses the last HTTP response held in inet.httpResponse and scans every div whose class
	''' contains "alert", in document order, with the first matching rule deciding the result.
	''' Notices that are skipped leave rc unchanged, but FinOnErrorMessage still ends up holding the
	''' text of the last div processed.
	''' </summary>
	Public Function getFinOnErrorsDIV(Optional checkinfo = False) As Integer
		Dim rc = FinOnError.none
		FinOnErrorMessage = ""
		Dim doc As New HtmlAgilityPack.HtmlDocument()
		doc.LoadHtml(inet.httpResponse)
		Dim divNodes = doc.DocumentNode.SelectNodes("//div[contains(@class, 'alert')]") ' a3-form-error Das Passwort entspricht nicht den Passwortrichtlinien
		If IsNothing(divNodes) Then Return FinOnError.none
		For Each divNode In divNodes
			If IsNothing(divNode) Then Return FinOnError.none
			Dim divClass = divNode.Attributes("class").Value.Replace("alert", "").Replace("-", "").Trim
			' Line breaks become "|", and any run of whitespace is then folded into a single
			' space.
			FinOnErrorMessage = html2text(divNode.InnerText.Trim).Replace(vbCrLf, "|")
			FinOnErrorMessage = Regex.Replace(FinOnErrorMessage, "\s+", " ")

			If InStr(FinOnErrorMessage, "Sie haben ungelesene Inhalte in der DataBox", CompareMethod.Text) > 0 Then Continue For
			If InStr(FinOnErrorMessage, "Login-Verfahren vereinfacht", CompareMethod.Text) > 0 Then Continue For
			' - Ihr Passwort entspricht nicht den Richtlinien. Bitte vergeben Sie ein neues Passwort. - Passwort ... wiederholen
			If InStr(FinOnErrorMessage, "Passwort entspricht nicht", CompareMethod.Text) > 0 Then Return FinOnError.Login
			If InStr(FinOnErrorMessage, "Wegen Wartungsarbeiten ", CompareMethod.Text) > 0 Then
				TaskFX.setTaskValue(TaskID, "errordescription", FinOnErrorMessage)
				Continue For
			End If
			If InStr(FinOnErrorMessage, "Daten werden im Bundesrechenzentrum verwendet", CompareMethod.Text) > 0 Then
				updateTaskError(TaskID, TaskErrors.ErrorFinOnBRZ, FinOnErrorMessage)
				Return FinOnError.Bundesrechenzentrum
			End If
			If InStr(FinOnErrorMessage, "ist bereits ein Quotenvertreter", CompareMethod.Text) > 0 Or InStr(FinOnErrorMessage, "ist bereits ein Zustellungsbevollm", CompareMethod.Text) > 0 Then
				TaskFX.setTaskValue(TaskID, "errordescription", FinOnErrorMessage)
				Return FinOnError.Bevollmaechtigter
			End If
			If InStr(FinOnErrorMessage, "wurde diese Sitzung beendet", CompareMethod.Text) > 0 Then
				updateTaskError(TaskID, TaskErrors.ErrorFinOnLogin, FinOnErrorMessage)
				Return FinOnError.Login
			End If
			If InStr(FinOnErrorMessage, "Die TeilnehmerID muss eingegeben werden", CompareMethod.Text) > 0 Then
				updateTaskError(TaskID, TaskErrors.ErrorFinOnLoginMissing, FinOnErrorMessage)
				Return FinOnError.Login
			End If
			If InStr(FinOnErrorMessage, "LOGIN gesperrt", CompareMethod.Text) > 0 Then
				updateTaskError(TaskID, TaskErrors.ErrorFinOnLogin, FinOnErrorMessage)
				Return FinOnError.Login
			End If
			If InStr(FinOnErrorMessage, "Verarbeitung konnte nicht", CompareMethod.Text) > 0 Then
				TaskFX.setTaskValue(TaskID, "errordescription", FinOnErrorMessage)
				Return FinOnError.sonstiges
			End If
			If InStr(FinOnErrorMessage, "Die Vollmachtsdaten wurden", CompareMethod.Text) > 0 Then
				TaskFX.setTaskValue(TaskID, "errordescription", FinOnErrorMessage)
				Continue For
			End If
			If checkinfo = True AndAlso (InStr(FinOnErrorMessage, "ist bereits ein Quotenvertreter", CompareMethod.Text) > 0 Or InStr(FinOnErrorMessage, "ist bereits ein Zustellungsbevollmächtigter", CompareMethod.Text) > 0) Then
				doLogErr("Vollmacht nicht angelegt, weil anderer steuerlicher Vertreter in FinanzOnline hinterlegt - bitte Änderung manuell durchführen!", "", False, "Debug")
				TaskFX.setTaskValue(TaskID, "errordescription", FinOnErrorMessage)
				Return FinOnError.Bevollmaechtigter
			End If
			' Any message not handled above is stored as the error description, overwriting
			' earlier ones. Only classes other than success or info turn rc into sonstiges, and
			' the loop continues to the next div.
			TaskFX.setTaskValue(TaskID, "errordescription", FinOnErrorMessage)

			If divClass <> "success" And divClass <> "info" Then
				rc = FinOnError.sonstiges
			End If
		Next
		Return rc
	End Function

	Public Function finon_login_ws() As Boolean
		Dim ErrorMessage As Object = ""
		Dim Code As Integer = 0
		' Both settings apply process-wide through ServicePointManager and are set before the
		' client is created, so they are in effect for the login call.
		ServicePointManager.Expect100Continue = True
		ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
		Try
			Dim sessionSvc = New sessionServicePortClient
			' The session id is kept in ws_SessionID for finon_logout_ws. Code and ErrorMessage
			' are read after the call as the service's result.
			Me.ws_SessionID = sessionSvc.login(Me.finon_Teilnehmer, Me.finon_Benutzer_ws, Me.finon_PIN_ws, sys_creator_id, Code, ErrorMessage)
			If Code = 0 Then
				Return True
			Else
				' A non-zero code only records the error, while the exception paths below also
				' stop the task through setTaskStatus.
				updateTaskError(TaskID, TaskErrors.ErrorFinOnLogin, ErrorMessage)
				doLogErr(ErrorMessage, "", False, "Debug")
				Return False
			End If
		Catch exsoap As System.Web.Services.Protocols.SoapException
			ErrorMessage = exsoap.Message
			doLogErr("Exception (WS-SOAP):" & ErrorMessage, "", False, "Debug")
			setTaskStatus(TaskID, "FEHLER!", "FinOn Webservice-Fehler bei Firma: " & finon_firma, "stop", "")
			updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
			Return False
		Catch ex As Exception
			ErrorMessage = ex.Message
			doLogErr("Exception (WS):" & ErrorMessage, "", False, "Debug")
			If ex.InnerException IsNot Nothing Then
				doLogErr("iException (WS):" & ex.InnerException.Message, "", False, "Debug")
			End If
			setTaskStatus(TaskID, "FEHLER!", "FinOn Webservice-Fehler bei Firma: " & finon_firma, "stop", "")
			updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
			Return False
		End Try
	End Function

	Public Function finon_logout_ws() As Boolean
		Dim ErrorMessage = ""
		ServicePointManager.Expect100Continue = True
		ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
		Try
			Dim sessionSvc = New sessionServicePortClient
			' Uses the session id stored by finon_login_ws, and a response of 0 counts as a
			' successful logout.
			Dim resp = sessionSvc.logout(Me.finon_Teilnehmer, Me.finon_Benutzer_ws, Me.ws_SessionID, ErrorMessage)
			If resp = 0 Then
				Return True
			Else
				updateTaskError(TaskID, TaskErrors.ErrorFinOnLogin, ErrorMessage)
				doLogErr(ErrorMessage, "", False, "Debug")
				Return False
			End If
		Catch exsoap As System.Web.Services.Protocols.SoapException
			ErrorMessage = exsoap.Message
			doLogErr("Exception (WS-SOAP):" & ErrorMessage, "", False, "Debug")
			setTaskStatus(TaskID, "FEHLER!", "FinOn Webservice-Fehler bei Firma: " & finon_firma, "stop", "")
			updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
			Return False
		Catch ex As Exception
			ErrorMessage = ex.Message
			doLogErr("Exception (WS):" & ErrorMessage, "", False, "Debug")
			setTaskStatus(TaskID, "FEHLER!", "FinOn Webservice-Fehler bei Firma: " & finon_firma, "stop", "")
			updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
			Return False
		End Try
	End Function

    Public Function removeLoginDetails(html As String) As String
        ' Masks Teilnehmer, Benutzer and PIN in that order, but not the _ws credentials. Each
        ' field must be non-empty, since String.Replace throws for an empty or Nothing search
        ' string, for example right after getFinOnLogin has cleared them.
        Return html.Replace(finon_Teilnehmer, "[removed]").Replace(finon_Benutzer, "[removed]").Replace(finon_PIN, "[removed]")
    End Function

	''' <summary>
	''' True when the div with id "content" has any input or form element inside it, and False when
	''' there is no such div.
	''' </summary>
	Public Function hasInputForm(html As String) As Boolean
		Dim doc As New HtmlAgilityPack.HtmlDocument()
		doc.LoadHtml(html)
		Dim divNode = doc.DocumentNode.SelectSingleNode("//div[@id='content']")
		If IsNothing(divNode) Then Return False
		Dim inputNode = divNode.SelectSingleNode(".//input")
		If Not IsNothing(inputNode) Then Return True
		Dim formNode = divNode.SelectSingleNode(".//form")
		If Not IsNothing(formNode) Then Return True
		Return False
	End Function
End Class
