' Renders XML nodes into indented HTML held in htmldata, and collects a tag-free copy in
' Aenderungen while capaenderungen is set. nodeout handles one node per call at a given nesting
' level: elements become headings with translated attribute notes, and text nodes are appended
' after them. State carries across calls: fontopen holds the level of an open font tag,
' skipelement stays True after a suppressed element, and isJahresabschlussOnly records a matching
' element. FCClass must be set before Id elements typed Person or Firma are rendered.
Imports System.Net
Imports System.Xml

Public Class Compass
	Dim fontopen = 0
	Public Firmenname = ""
	Public FBNummer = ""
	Public htmldata = ""
	Public isJahresabschlussOnly = False
	Public skipelement = False
	Public Aenderungen As String
	Public capaenderungen As Boolean = False
	''' <summary>
	''' Returns cnt non-breaking spaces, so level 3 indents by two, and zero or less yields an empty
	''' string.
	''' </summary>
	Private Function htmlSpace(ByVal cnt)
		Dim i = 0
		Dim ret = ""
		For i = 1 To cnt
			ret &= "&nbsp;"
		Next
		Return ret
	End Function
	Public Sub xout(ByVal str As String, Optional ByVal br As Boolean = True)
		If Me.capaenderungen Then Aenderungen &= GHFX.StripTags(str).Trim
		htmldata &= str
		If br = True Then
			htmldata &= "<br>"
		End If
	End Sub
	Public Sub nodeout(ByVal level As Integer, ByVal cNode As XmlNode, Optional ByVal lb As Boolean = False)
		skipelement = False
		Try
			' ProperCase lowercases all but the first letter, so the checks below see
			' "OENACE_CODE" as "Oenace_code".
			Dim cname As String = StrConv(cNode.Name, VbStrConv.ProperCase)
			If cNode.NodeType = XmlNodeType.Comment Then
				Return
			End If
			If cNode.NodeType = XmlNodeType.Element Then
				If level = 1 And cname.StartsWith("Name") Then
					skipelement = True
					Return
				ElseIf cname.StartsWith("Gesamt") Then
					skipelement = True
					Return
				ElseIf cname.StartsWith("Zusatz") Then
					skipelement = True
					Return
				ElseIf cname.StartsWith("Oenace") Then
					skipelement = True
					Return
				ElseIf cname.StartsWith("Taetigkeit") Then
					skipelement = True
					Return
				ElseIf cname.StartsWith("Internet") Then
					skipelement = True
					Return
				ElseIf cname.StartsWith("Berechtigung") Then
					skipelement = True
					Return
				End If
				' An Eintrag opened a font tag at its own level, and the next element at that
				' level or shallower closes it, so an Eintrag at level 2 stays coloured through
				' its level-3 children.
				If level <= fontopen Then
					xout("</font>", False)
					fontopen = 0
				End If
				If cname.StartsWith("Jahresabschluss") Then
					isJahresabschlussOnly = True
				End If
				Dim anno = ""
				Dim anno2 = ""
				For Each bi In cNode.Attributes
					Dim key = bi.Name
					Dim val = bi.Value
					Select Case key
						Case "typ"
							If (cname = "Id") And (val = "Person") Then
								Dim person As edkHelper.EdiktPersonPrivat = Me.FCClass.getPerson(cNode.InnerText)
								If Not IsNothing(person) Then
									key = ""
									val = ""
									cname = "Name"
									' Rewriting the node's text means the following text-node call
									' prints the resolved name instead of the Id.
									cNode.InnerText = person.Name + " (" + person.Geburtsdatum + ")"
								End If
							ElseIf (cname = "Id") And (val = "Firma") Then
								Dim firma As edkHelper.EdiktPersonFirma = Me.FCClass.getFirma(cNode.InnerText)
								If Not IsNothing(firma) Then
									key = ""
									val = ""
									cname = "Firma"
									cNode.InnerText = firma.Firmenname + "(" + firma.Firmenbuchnummer + ")"
								End If
							End If
						Case "relation"
							If cname = "Person" Then
								key = ""
							Else
								key = ""
								val = ""
							End If
						Case "keyword"
							key = ""
						Case "aktuell"
							key = ""
							If val = 0 Then
								val = "ALT"
							Else
								val = "AKTUELL"
							End If
							If cname = "Eintrag" Then
								If val = "ALT" Then
									anno = "<font color='#A0A0A0' style='font-style: italic'>" & val & " Eintrag"
								Else
									anno = "<font color='#101010'>" & val & " Eintrag"
								End If
								fontopen = level
								val = ""
							End If
						Case "mode"
							key = ""
							If val = "add" Then
								val = "neu eingetragen"
							ElseIf val = "change" Then
								val = "geändert"
							ElseIf val = "delete" Then
								val = "gelöscht"
							End If

						Case Else
							key = ""
							val = ""
					End Select

					' Each kept note is stored as ", key value", and Mid from position 3 later
					' drops the leading separator, so mode="add" shows as "(neu eingetragen)".
					If key <> "" Or val <> "" Then
						anno2 &= ", " & key & WebUtility.HtmlEncode(CStr(val))
					End If
				Next
				If cname = "Eintrag" And anno <> "" Then
					xout(anno, False)
				End If
				If level = 1 Then
					If anno2 <> "" Then
						xout("<br><b>(" + Mid(anno2, 3) + ")</b>", False)
					Else
						xout("<br><br><b>" + cname + "</b>", False)
					End If
				Else
					xout("<br>" & htmlSpace(level - 1) & cname, False)
					If anno2 <> "" Then
						xout(" (" + Mid(anno2, 3) + ")", False)
					End If
				End If
			Else
				If (skipelement = False) Then
					' The text is HTML-encoded first, then each {{newline}} marker becomes a line
					' break indented to this level, and double spaces are halved in a single pass.
					xout(": " + Replace(Replace(WebUtility.HtmlEncode(cNode.Value), "{{newline}}", "<br>" & htmlSpace(level)), "  ", " "), False)
				End If
			End If
		Catch ex As Exception
			doLogErr("Exception:" + ex.Message, "", False, "Debug")
			If sys_debug_html Then saveDoc(cNode.OuterXml, getAppPath() & "\log\error_fc_cNode_" & dt2ts(Now) & ".xml")
		End Try
	End Sub

	Public FCClass As ZenvaTor.Firmencompass
End Class
