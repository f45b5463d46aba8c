Imports System.IO
Imports System.Xml

''' <summary>
''' Client for a remote company-data service, driven by HTTP POSTs through one shared Internet
''' instance: monitoring login and logout, list, add and remove, status and change checks, company
''' and person lookups, and register-extract download. Every method reads its answer from
''' inet.httpResponse right after its own request, so calls on one instance must run one after
''' another, and each answer must be read before the next request is made.
''' </summary>
Public Class Firmencompass
    Const fc_login_url As String = "https://daten.compass.at/AuthenticationServer/CreateSession"
    Const fc_base_url As String = "https://daten.compass.at/"
    ''' <summary>
    ''' Read from GHFX when the instance is created; every monitoring, report and monitoring logout
    ''' post carries this PageID.
    ''' </summary>
    Dim fc_page_id = GHFX.sys_firmencompass_pageid
    Const fc_mainpage As String = "compassXMLmonitoring"

    ''' <summary>
    ''' Target path of the extract; Auszug_holen needs it set before the call, because it creates
    ''' its folder and writes or converts into this file.
    ''' </summary>
    Public FBFullfilename As String

    ''' <summary>
    ''' Register counterpart of fc_page_id, sent only by login_fb, logout_fb and Auszug_holen.
    ''' </summary>
    Dim fb_page_id = GHFX.sys_firmenbuch_pageid
    Const fb_mainpage As String = "compassXMLfirmenbuch"
    Const fb_auszug As String = "https://daten.compass.at/compassXMLfirmenbuch/GetFBAuszug"

    ''' <summary>
    ''' Task id passed to TaskFX by Auszug_holen for status and error reports.
    ''' </summary>
    Public TaskID As String

    ''' <summary>
    ''' One connection shared by all methods; its httpResponse is overwritten by each request.
    ''' </summary>
    Dim inet As New Internet
    '########## WebService & Methodenaufrufe ##########

    Public FBFilename
    ''' <summary>
    ''' Declared without a type, so they hold whatever the caller assigns; getStatus sends
    ''' FC_queryDate as date, and checkChanges sends FC_queryDateVon as von and FC_queryDate as bis,
    ''' each pasted into the post body as text.
    ''' </summary>
    Public FC_queryDate, FC_queryDateVon
    Public fc_username_ws As String, fc_password_ws As String
    Public fb_username As String, fb_password As String
    ''' <summary>
    ''' Set by login and login_fb to the body of the target page fetched after a successful login.
    ''' </summary>
    Public xmlData As String
    ''' <summary>
    ''' Must be assigned by the caller before checkChanges, which only adds to it; maps each firm
    ''' number to the datum values of the days it was reported, joined by commas.
    ''' </summary>
    Public FNDates As Dictionary(Of String, String)

    ''' <summary>
    ''' Cuts the first element of each listed tag out of raw XML text, so checkChanges can tell
    ''' whether a change block holds anything beyond these sections. Example: for
    ''' &lt;a&gt;&lt;gesamt x='1'&gt;t&lt;/gesamt&gt;&lt;/a&gt;, ip finds 3, the opening tag text up
    ''' to '&gt;' is cut at the space to give gesamt, the closing tag is found at 18, and the text
    ''' before position 3 is joined to the text from 27, leaving &lt;a&gt;&lt;/a&gt;.
    ''' </summary>
    Public Function XMLCleanAenderungen(xml As String) As String
        Dim ret As String = xml
        Dim tagList() As String = {"gesamt", "zusatz", "oenace", "taetigkeit", "internet", "berechtigung"}
        For Each t In tagList
            ' A match at position 0 is ignored, and only the first occurrence of each tag is
            ' removed. The name is matched as a prefix, but the real element name is read back
            ' from the opening tag, so the whole element is dropped even when its name is longer
            ' than the list entry.
            Dim ip As Integer = ret.IndexOf("<" & t)
            If ip > 0 Then
                ip = ip + 1
                Dim fe As Integer = ret.IndexOf(">", ip)
                Dim sec As String = ret.Substring(ip, fe - ip)
                fe = sec.IndexOf(" ")
                If fe > 0 Then
                    sec = sec.Substring(0, fe)
                End If
                ' Without a separate closing tag, as with a self-closing element whose name is
                ' read as gesamt/, fe is -1 and the text is left unchanged.
                fe = ret.IndexOf("</" & sec & ">")
                If fe > 0 Then
                    ' ip was advanced past '<', so ip - 1 keeps everything before the opening tag,
                    ' and fe + name length + 3 skips the '</', the name and the '>' of the closing
                    ' tag.
                    ret = ret.Substring(0, ip - 1) & ret.Substring(fe + sec.Length + 3)
                End If
            End If
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Looks up one company by its number in the report search; returns Nothing when the request
    ''' fails, when the response contains compasserror, or when any expected node is missing.
    ''' </summary>
    Public Function getFirma(onr As String) As edkHelper.EdiktPersonFirma
        Dim webserviceUrl = fc_base_url & "compassXMLfirmenreport/Search"
        Dim webservicePostData As Object = "format=xml4&PageID=" & fc_page_id & "&onr=" & onr
        If inet.getURLnetdl(webserviceUrl, "", "", "", webservicePostData, "") Then
            ' A plain substring test on the raw text, made before any parsing.
            If inet.httpResponse.Contains("compasserror") Then
                Return Nothing
            Else
                Dim ret As New edkHelper.EdiktAdresse
                Dim retP As New edkHelper.EdiktPersonFirma
                Dim retP1 As Xml.XmlNode
                Dim tdoc As New Xml.XmlDocument
                Try
                    tdoc.LoadXml(inet.httpResponse)
                    retP1 = tdoc.SelectSingleNode("/compass-export/body/firma")
                    ' A missing name, fbnum, gericht or address child makes SelectSingleNode
                    ' return Nothing and the .InnerText access throws; the catch logs it and the
                    ' method falls through to Return Nothing.
                    retP.Firmenname = retP1.SelectSingleNode("name").InnerText
                    retP.Firmenbuchnummer = retP1.SelectSingleNode("fbnum").InnerText
                    ' Firmenbuchnummer ends up as the register number and the court, joined by a
                    ' comma and a space.
                    retP.Firmenbuchnummer += ", " & retP1.SelectSingleNode("gericht").InnerText


                    With tdoc.SelectSingleNode("/compass-export/body/firma/sitzadresse")
                        ret.Strasse = .SelectSingleNode("strasse").InnerText
                        ret.PLZ = .SelectSingleNode("plz").InnerText
                        ret.Ort = .SelectSingleNode("ort").InnerText
                    End With
                    retP.Adresse = ret
                    Return retP

                Catch ex As Exception
                    GHFX.doLogErr(ex.Message, "Firmencompass", 0, "Debug")
                    ' With sys_debug_html set, the raw response is kept under log with a timestamp
                    ' in the file name.
                    If GHFX.sys_debug_html Then GHFX.saveDoc(inet.httpResponse, GHFX.getAppPath & "\log\error_fc_getFirma_" & GHFX.dt2ts(Now) & ".xml")
                End Try
            End If
        End If
        Return Nothing

    End Function
    ''' <summary>
    ''' Person counterpart of getFirma against the person report search, with the same failure
    ''' handling; name, vorname, nachname, titel and geburt are required, the address is not.
    ''' </summary>
    Public Function getPerson(onr As String) As edkHelper.EdiktPersonPrivat
        Dim webserviceUrl = fc_base_url & "compassXMLpersonenreport/Search"
        Dim webservicePostData As Object = "format=xml4&PageID=" & fc_page_id & "&onr=" & onr
        If inet.getURLnetdl(webserviceUrl, "", "", "", webservicePostData, "") Then
            If inet.httpResponse.Contains("compasserror") Then
                Return Nothing
            Else
                Dim ret As New edkHelper.EdiktAdresse
                Dim retP As New edkHelper.EdiktPersonPrivat
                Dim retP1 As XmlNode
                Dim tdoc As New Xml.XmlDocument
                Try
                    tdoc.LoadXml(inet.httpResponse)
                    retP1 = tdoc.SelectSingleNode("/compass-export/body/person")
                    retP.Name = retP1.SelectSingleNode("name").InnerText
                    retP.Vorname = retP1.SelectSingleNode("vorname").InnerText
                    retP.Nachname = retP1.SelectSingleNode("nachname").InnerText
                    retP.Titel = retP1.SelectSingleNode("titel").InnerText
                    retP.Geburtsdatum = retP1.SelectSingleNode("geburt").InnerText

                    Dim retP2 As XmlNode = tdoc.SelectSingleNode("/compass-export/body/person/adresse")
                    ' Only the adresse block is optional: when it is absent, Adresse stays unset
                    ' instead of the lookup failing.
                    If Not IsNothing(retP2) Then
                        With retP2
                            ret.Strasse = .SelectSingleNode("strasse").InnerText
                            ret.PLZ = .SelectSingleNode("plz").InnerText
                            ret.Ort = .SelectSingleNode("ort").InnerText
                        End With
                        retP.Adresse = ret
                    End If

                    Return retP

                Catch ex As Exception
                    GHFX.doLogErr(ex.Message, "Firmencompass", 0, "Debug")
                    If GHFX.sys_debug_html Then GHFX.saveDoc(inet.httpResponse, GHFX.getAppPath & "\log\error_fc_getPerson_" & GHFX.dt2ts(Now) & ".xml")
                End Try
            End If
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Maps the service's numeric error codes 501 to 507 to German messages; any other code comes
    ''' back as itself followed by a question mark, e.g. 404 gives 404?.
    ''' </summary>
    Public Function getStatusText(scode As String) As String
        Select Case scode
            'Errorcodes
            Case "501"
                Return "Werte für zwingende Parameter fehlen"
            Case "502"
                Return "Der verwendete Account ist abgelaufen"
            Case "503"
                Return "Der verwendete Account ist gesperrt"
            Case "504"
                Return "Der Kunde ist gesperrt"
            Case "505"
                Return "Die Anmeldedaten sind nicht korrekt"
            Case "506"
                Return "Eine IP Sperre ist eingerichtet und die Abfrage kam nicht aus dem berechtigten IP Bereich"
            Case "507"
                Return "bitte den Compass Support kontaktieren und die Abfrageparameter mitsenden"
            Case Else
                Return String.Format("{0}?", scode)
        End Select

    End Function
    ''' <summary>
    ''' Logs in to the monitoring area in two steps: post the credentials to the session endpoint,
    ''' then fetch the target page named in the answer. mainpage and tpage form the URL-encoded
    ''' target path, e.g. compassXMLmonitoring with an empty tpage gives %2FcompassXMLmonitoring%2F.
    ''' Returns True only when both requests succeed.
    ''' </summary>
    Public Function login(tpage As String, Optional mainpage As String = fc_mainpage) As Boolean
        Dim postdata As Object = "target=%2F" & mainpage & "%2F" & tpage & "&PageID=" & fc_page_id & "&username=" & inet.UTF8URLEncode(fc_username_ws) & "&password=" & inet.UTF8URLEncode(fc_password_ws) & "&ApplicationKey=" & GHFX.decrypt("")
        If inet.getURLnetdl(fc_login_url, "", "", "", postdata, "") Then
            ' The session endpoint answers with a three-character status code followed by more
            ' text; the first three characters are taken as the code, and the trimmed remainder is
            ' the target address on 200 or the error detail otherwise.
            Dim sC As String = Left(inet.httpResponse, 3)
            Dim rURL As String = Trim(Mid(inet.httpResponse, 4))

            If sC = "200" Then
                ' Fetching that target page completes the login, and its body is kept in xmlData.
                If (inet.getURLnetdl(rURL, "", "", "", "", "")) Then
                    xmlData = inet.httpResponse
                    Return True
                Else
                    GHFX.doLogErr("Fehler beim Loginvorgang! Targetseite (" & rURL & ") kann nicht aufgerufen werden.", "", 0, "Debug")
                End If
            Else
                Dim p As String = ""
                ' A non-numeric code means the answer is not in the expected form; a maintenance
                ' notice is recognised by the word Wartungsarbeiten in the remainder.
                If IsNumeric(sC) Then
                    p = getStatusText(sC) & "(" & sC & "=" & rURL & ")"
                ElseIf rURL.Contains("Wartungsarbeiten") Then
                    p = "Wartungsarbeiten"
                Else
                    p = "unbekannter Fehler"
                End If
                ' When the message contains Anmeldedaten, as the 505 text does, the credentials
                ' are added to the log through GHFX.hideLastn, with half the username length
                ' rounded down (9 characters give 4) and the full password length.
                If p.Contains("Anmeldedaten") Then
                    p &= "{" & GHFX.hideLastn(fc_username_ws, Math.Floor(fc_username_ws.Length / 2)) & " | " & GHFX.hideLastn(fc_password_ws, CDbl(Len(fc_password_ws))) & "}"
                End If
                GHFX.doLogErr("Fehler beim Login:" & p, "", 0, "Debug")
            End If
            If GHFX.sys_debug_html Then GHFX.saveDoc(inet.httpResponse, GHFX.getAppPath & "\log\error_fc_login_" & GHFX.dt2ts(Now) & ".htm")
        Else
            GHFX.doLogErr("Fehler beim Login! Loginseite kann nicht aufgerufen werden.", "", 0, "Debug")
        End If
        ' Reached on every failure path: debug output on inet is switched off before returning
        ' False.
        inet.isdebug = False
        Return False
    End Function
    ''' <summary>
    ''' Ends the monitoring session and returns whatever getURLnetdl reports for the logout request.
    ''' </summary>
    Public Function logout()
        Dim logoutUrl As Object = "https://daten.compass.at/compassXMLmonitoring/?AuthenticationFilter.Logout=1&PageID=" & fc_page_id
        Return inet.getURLnetdl(logoutUrl, "", "", "", "", "")
    End Function

    ''' <summary>
    ''' Register-area login with the same two-step scheme as login, using the register credentials
    ''' and page id and no ApplicationKey; any non-200 code is logged through getStatusText without
    ''' the maintenance or credential handling.
    ''' </summary>
    Public Function login_fb()
        Dim postdata As Object = "target=%2FcompassXMLfirmenbuch%2F&PageID=" & fb_page_id & "&username=" & inet.UTF8URLEncode(fb_username) & "&password=" & inet.UTF8URLEncode(fb_password)
        If inet.getURLnetdl(fc_login_url, "", "", "", postdata, "") Then
            Dim sC As String = Left(inet.httpResponse, 3)
            Dim rURL As String = Trim(Mid(inet.httpResponse, 4))

            If sC = "200" Then
                If (inet.getURLnetdl(rURL, "", "", "", "", "")) Then
                    xmlData = inet.httpResponse
                    Return True
                Else
                    GHFX.doLogErr("Fehler beim Loginvorgang! Targetseite (" & rURL & ") kann nicht aufgerufen werden.", "", 0, "Debug")
                End If
            Else
                GHFX.doLogErr("Fehler beim Login:" & getStatusText(sC) & "(" & sC & "=" & rURL & ")", "", 0, "Debug")
            End If
            If GHFX.sys_debug_html Then GHFX.saveDoc(inet.httpResponse, GHFX.getAppPath & "\log\error_fB_login_" & GHFX.dt2ts(Now) & ".htm")
        Else
            GHFX.doLogErr("Fehler beim Login! Loginseite kann nicht aufgerufen werden.", "", 0, "Debug")
        End If
        inet.isdebug = False
        Return False
    End Function
    Public Function logout_fb()
        Dim logoutUrl As Object = "https://daten.compass.at/compassXMLfirmenbuch/?AuthenticationFilter.Logout=1&PageID=" & fb_page_id
        Return inet.getURLnetdl(logoutUrl, "", "", "", "", "")
    End Function
    ''' <summary>
    ''' Asks whether data for FC_queryDate is ready. Only status OK returns True; NO returns False
    ''' quietly, while any other value is logged, and failed requests and unparsable answers also
    ''' return False.
    ''' </summary>
    Public Function getStatus() As Boolean
        Dim x As String = ""
        Dim webserviceUrl As String = "https://daten.compass.at/compassXMLmonitoring/GetStatus"
        Dim webservicePostData As String = "format=xml4&PageID=" & fc_page_id & "&date=" & FC_queryDate
        If inet.getURLnetdl(webserviceUrl, "", "", "", webservicePostData, "") Then
            ' An answer containing <html is treated as an error page and always saved to the log
            ' folder, not only when sys_debug_html is set.
            If Not inet.httpResponse.Contains("<html") Then
                Dim tdoc As New Xml.XmlDocument
                Try
                    tdoc.LoadXml(inet.httpResponse)
                    ' Expects a root compassXMLmonitoring with a status child carrying a status
                    ' attribute; a missing node throws and ends in the catch.
                    x = tdoc.SelectSingleNode("compassXMLmonitoring/status").Attributes("status").Value
                    If x = "OK" Then
                        Return True
                    ElseIf x <> "NO" Then
                        GHFX.doLogErr("Unbekannter Status ´" & x & "´!", "", 0, "Debug")
                        If GHFX.sys_debug_html Then GHFX.saveDoc(inet.httpResponse, GHFX.getAppPath & "\log\unknown_fc_getstatus_" & GHFX.dt2ts(Now) & ".xml")
                    End If
                Catch ex As Exception
                    GHFX.doLogErr("Exception:" & ex.Message, "", 0, "Debug")
                    If GHFX.sys_debug_html Then GHFX.saveDoc(inet.httpResponse, GHFX.getAppPath & "\log\error_fc_getstatus_" & GHFX.dt2ts(Now) & ".xml")
                End Try
            Else
                Dim sFile = GHFX.getAppPath & "\log\error_fc_getstatus_" & GHFX.dt2ts(Now) & ".htm"
                GHFX.doLogErr("Kein XML Dokument erhalten! Bitte Prüfung des Inhaltes von {" & sFile & "}", "", 0, "Debug")
                GHFX.saveDoc(inet.httpResponse, sFile)
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns the monitored firm numbers, each passed through GHFX.getNumeric. An empty xmls makes
    ''' it fetch ListEntries first, while non-empty text is parsed as given; on failure the list
    ''' comes back empty or partly filled.
    ''' </summary>
    Public Function liste(xmls As String) As ArrayList
        Dim l As New ArrayList
        If xmls = "" Then
            Dim webserviceUrl = "https://daten.compass.at/compassXMLmonitoring/ListEntries"
            Dim webservicePostData As Object = "format=xml4&PageID=" & fc_page_id
            If inet.getURLnetdl(webserviceUrl, "", "", "", webservicePostData, "") Then
                xmls = inet.httpResponse
            End If
        End If
        If Not inet.httpResponse.Contains("<html") Then
            Dim tdoc As New Xml.XmlDocument
            Try
                tdoc.LoadXml(xmls)
                Dim el As XmlNode = tdoc.SelectSingleNode("EntryList")
                ' Each child of the EntryList root must carry an fbnum attribute; one without it
                ' throws, and the list keeps the numbers added before that point.
                For Each n As XmlNode In el
                    l.Add(GHFX.getNumeric(n.Attributes("fbnum").Value))
                Next
            Catch ex As Exception
                GHFX.doLogErr("Exception:" & ex.Message, "", 0, "Debug")
                GHFX.saveDoc(xmls, GHFX.getAppPath & "\log\fc_error_liste_" & GHFX.dt2ts(Now) & ".xml")
            End Try
        Else
            Dim sFile As String = GHFX.getAppPath & "\log\fc_error_liste_" & GHFX.dt2ts(Now) & ".htm"
            GHFX.doLogErr("Kein XML Dokument erhalten! Bitte Prüfung des Inhaltes von {" & sFile & "}", "", 0, "Debug")
            GHFX.saveDoc(xmls, sFile)
        End If
        Return l
    End Function
    ''' <summary>
    ''' Registers a firm number for monitoring. OK and EXISTS both count as success, so adding a
    ''' number twice returns True; any other status, a failed request or an unparsable answer
    ''' returns False.
    ''' </summary>
    Public Function addFBNum(FbN)
        Dim webserviceUrl = "https://daten.compass.at/compassXMLmonitoring/AddEntry"
        Dim webservicePostData As Object = "format=xml4&PageID=" & fc_page_id & "&fbnum=" & GHFX.getNumeric(FbN)
        Dim reti As Boolean = inet.getURLnetdl(webserviceUrl, "", "", "", webservicePostData, "")
        If reti Then
            reti = False
            Dim tdoc As New Xml.XmlDocument
            Try
                tdoc.LoadXml(inet.httpResponse)
                ' The status is read from the first child of the AddEntryStatus root.
                Dim x As String = tdoc.SelectSingleNode("AddEntryStatus").FirstChild.Attributes("status").Value
                If x = "OK" Then
                    reti = True
                ElseIf x = "EXISTS" Then
                    reti = True
                    GHFX.doLogDbg("FN " & FbN & " bereits im Monitoring vorhanden.", "", "Debug", False)
                Else
                    GHFX.doLogErr("Fehler beim Anmelden der FN {" & FbN & "} zum Monitoring.", "", 0, "Debug")
                    If GHFX.sys_debug_html Then GHFX.saveDoc(inet.httpResponse, GHFX.getAppPath & "\log\unknown_fc_addstatus_" & GHFX.dt2ts(Now) & ".xml")
                End If
            Catch ex As Exception
                GHFX.doLogErr("Exception:" & ex.Message, "", 0, "Debug")
                If GHFX.sys_debug_html Then GHFX.saveDoc(inet.httpResponse, GHFX.getAppPath & "\log\error_fc_addstatus_" & GHFX.dt2ts(Now) & ".xml")
            End Try
        End If
        Return reti
    End Function
    ''' <summary>
    ''' Removes a firm number from monitoring; the result is only the outcome of the request, and
    ''' the response body is not read.
    ''' </summary>
    Public Function subFBNum(FbN) As Boolean
        GHFX.doLogDbg("Monitoring: FN " & GHFX.hideLast(FbN, 2) & " wird abgemeldet...", "Firmencompass", "Debug", False)
        Dim webserviceUrl = "https://daten.compass.at/compassXMLmonitoring/RemoveEntry"
        Dim webservicePostData As Object = "format=xml4&PageID=" & fc_page_id & "&fbnum=" & GHFX.getNumeric(FbN)
        Return inet.getURLnetdl(webserviceUrl, "", "", "", webservicePostData, "")
    End Function
    ''' <summary>
    ''' Fetches all changes between FC_queryDateVon and FC_queryDate, writes one PDF report per firm
    ''' and day, stores the firm's flag in the firmencompass table and records the day in FNDates.
    ''' Returns True when at least one report was written, and False when the request fails or
    ''' nothing was found.
    ''' </summary>
    Public Function checkChanges()
        Dim ho As Boolean = False
        Dim sDtLog As String = GHFX.dt2str(Now())
        Dim AnzAenderungen As New Dictionary(Of String, Integer)
        Dim onraenderungen As Object = 0
        Dim onr As String
        Dim ts As String = "_" & GHFX.dt2ts(Now)
        Dim dV As Object = FC_queryDateVon
        Dim dN As Object = FC_queryDate

        Dim webserviceUrl = "https://daten.compass.at/compassXMLmonitoring/GetChanges"
        Dim webservicePostData As Object = "format=xml4&PageID=" & fc_page_id & "&von=" & dV & "&bis=" & dN
        If inet.getURLnetdl(webserviceUrl, "", "", "", webservicePostData, "") = True Then

            Dim res As Object = inet.httpResponse
            ' One PDF handler serves every report of the run, while fc_Item is replaced after each
            ' firm so its collected HTML does not carry over.
            Dim pdfHandler As New PDF
            Dim fc_Item As New Compass
            fc_Item.FCClass = Me
            Dim tdoc As New Xml.XmlDocument
            ' noXml stays True when parsing fails, which skips all processing and returns False.
            Dim noXml As Object = True
            Try
                tdoc.LoadXml(res)
                noXml = False
            Catch ex As Exception
                GHFX.doLogErr("Exception:" & ex.Message, "", 0, "Debug")
                If GHFX.sys_debug_html Then GHFX.saveDoc(res, GHFX.getAppPath & "\log\fc_error_response" & ts & ".xml")
            End Try

            If Not noXml Then
                Dim icount As Object = 0
                Dim tagesaenderungenlist As XmlNodeList = tdoc.SelectNodes("/compass-export/body/tagesaenderungen")
                ' Only day nodes with children are processed; their datum attribute goes into the
                ' log line, the PDF file name and FNDates.
                For Each tagesaenderungennode As XmlNode In tagesaenderungenlist
                    If tagesaenderungennode.Name = "tagesaenderungen" And tagesaenderungennode.HasChildNodes Then
                        Dim dt As String = tagesaenderungennode.Attributes("datum").Value
                        GHFX.doLogDbg("Tagesänderungen (" & Format(GHFX.cDate2(GHFX.makerealdate(dt)), "dd.MM.yyyy") & ") werden analysiert...", "", "Debug", False)

                        For Each firmenaenderungCount As XmlNode In tagesaenderungennode.ChildNodes
                            icount = icount + 1
                            ' For each firm node, the number is normalised through GHFX.getNumeric
                            ' and GHFX.getInt, so the same text is used for the database, FNDates
                            ' and the file name.
                            If firmenaenderungCount.Name = "firma" And firmenaenderungCount.HasChildNodes Then ' Firma
                                Dim pSubject As Object = ""
                                onr = GHFX.getNumeric(firmenaenderungCount.Attributes("fbnum").Value)
                                onr = GHFX.getInt(onr, 0).ToString
                                Dim cname As Object = ""
                                ' Flag 1 marks ordinary changes; it is set to 2 below when fc_Item
                                ' reports annual accounts only.
                                onraenderungen = 1
                                Dim sOName As Object = ""
                                ' The firm name is the text of the first name child; {{newline}}
                                ' markers in it become spaces for the heading and the PDF subject.
                                For Each firmenaenderung As XmlNode In firmenaenderungCount.ChildNodes
                                    If firmenaenderung.Name = "name" Then
                                        sOName = firmenaenderung.FirstChild.Value
                                        Exit For
                                    End If
                                Next
                                pSubject = Replace(sOName, "{{newline}}", " ")

                                ' The heading is written into fc_Item before any change nodes, so
                                ' it opens the report.
                                fc_Item.xout("<b>ACHTUNG! Es wurden folgende Änderungen bei dem Kunden/Lieferanten</b><center><h3>" & pSubject & " (FB " & onr & ")</h3></center><b>gefunden:</b><br><br>", False)

                                For Each aenderungCount As XmlNode In firmenaenderungCount.ChildNodes
                                    ' Change blocks go through the tag filter first; other
                                    ' children of the firm node are rendered directly.
                                    If aenderungCount.Name = "aenderungen" And firmenaenderungCount.HasChildNodes Then 'neuerung 
                                        If GHFX.sys_debug_html Then GHFX.saveDoc(aenderungCount.OuterXml, GHFX.getAppPath & "\log\fc_node_" & dt & "_" & icount & ts & "(" & onr & ").xml")
                                        ' After the filter, text that is empty apart from the
                                        ' aenderungen wrapper means only the sections named in
                                        ' XMLCleanAenderungen changed, so nothing of this block is
                                        ' rendered.
                                        fc_Item.Aenderungen = ""

                                        'AenderungsCheck!
                                        If XMLCleanAenderungen(aenderungCount.OuterXml).Replace("<aenderungen>", "").Replace("</aenderungen>", "").Trim = "" Then
                                            GHFX.doLogDbg("Keine relevanten Änderungen nach dem Inhaltsfilter enthalten!", "", "Debug", False)
                                        Else
                                            ' Nodes are rendered up to five levels deep, and after
                                            ' each nodeout call skipelement decides whether that
                                            ' node's children are visited. capaenderungen is True
                                            ' only while this block is walked.
                                            fc_Item.nodeout(1, aenderungCount, False)
                                            fc_Item.capaenderungen = True
                                            For Each s1 As XmlNode In aenderungCount.ChildNodes
                                                fc_Item.nodeout(2, s1, False)
                                                If Not fc_Item.skipelement Then
                                                    For Each s2 As XmlNode In s1.ChildNodes
                                                        fc_Item.nodeout(3, s2, False)
                                                        If Not fc_Item.skipelement Then
                                                            For Each s3 As XmlNode In s2.ChildNodes
                                                                fc_Item.nodeout(4, s3, False)
                                                                If Not fc_Item.skipelement Then
                                                                    For Each s4 As XmlNode In s3.ChildNodes
                                                                        fc_Item.nodeout(5, s4, False)
                                                                    Next
                                                                End If

                                                            Next
                                                        End If

                                                    Next
                                                End If

                                            Next
                                            fc_Item.capaenderungen = False
                                        End If

                                    Else
                                        fc_Item.nodeout(1, aenderungCount, False)
                                        If Not fc_Item.skipelement Then
                                            For Each sA1 As XmlNode In aenderungCount.ChildNodes
                                                fc_Item.nodeout(2, sA1, False)
                                                If Not fc_Item.skipelement Then
                                                    For Each sA2 As XmlNode In sA1.ChildNodes
                                                        fc_Item.nodeout(3, sA2, False)
                                                        If Not fc_Item.skipelement Then
                                                            For Each sA3 As XmlNode In sA2.ChildNodes
                                                                fc_Item.nodeout(4, sA3, False)
                                                                If Not fc_Item.skipelement Then
                                                                    For Each sA4 As XmlNode In sA3.ChildNodes
                                                                        fc_Item.nodeout(5, sA4, False)
                                                                    Next
                                                                End If
                                                            Next
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    End If
                                Next
                                ' isJahresabschlussOnly is read after all children are rendered,
                                ' so it reflects the whole firm node.
                                If fc_Item.isJahresabschlussOnly = True Then
                                    cname = "(nur Jahresabschluss) "
                                    onraenderungen = 2
                                Else
                                    If fc_Item.Aenderungen = "" Then
                                        GHFX.doLogDbg("Keine relevanten Änderungen nach dem Parsing gefunden!", "", "Debug", False)
                                    End If
                                End If
                                ' AnzAenderungen keeps the first flag recorded for a number in
                                ' this run. If that flag was 1 and this day yields 2, the flag
                                ' stays 1; e.g. day one has real changes and day two only annual
                                ' accounts, so both updates write 1.
                                If AnzAenderungen.ContainsKey(onr) Then
                                    If AnzAenderungen(onr) = 1 And onraenderungen = 2 Then
                                        onraenderungen = 1
                                    End If
                                Else
                                    AnzAenderungen.Add(onr, onraenderungen)
                                End If


                                GHFX.doLogDbg("Änderungsdaten " & cname & "gefunden (#" & onraenderungen & "):" & GHFX.hideLast(onr, 2) & ", " & pSubject, "", "Debug", False)
                                ' Makes sure only 1 or 2 ever reaches the database.
                                If onraenderungen <> 1 And onraenderungen <> 2 Then
                                    GHFX.doLogErr("Flag ERROR! current [" & onraenderungen & "]", "", 0, "Debug")
                                    onraenderungen = 1
                                End If


                                '########################################################
                                'write DB
                                Dim sql = "update firmencompass set flag=" & onraenderungen & ",dt=" & GHFX.dt2str(Now) & " where (fn='" & onr & "');"
                                ' affectedRows shows how the update went: 1 is the normal case,
                                ' more than 1 means duplicate rows, and 0 means the number is not
                                ' stored.
                                GHFX.dbGHOST.execSQL(sql, "", False)
                                Dim c As Integer = GHFX.dbGHOST.affectedRows
                                If c <> 1 Then
                                    ' Duplicates are collapsed by deleting every row with this
                                    ' number and inserting one with the current flag and firma 0.
                                    If c > 1 Then
                                        'doppelte FN-Einträge
                                        GHFX.doLogDbg("FN mehrfach in gespeicherter Liste vorhanden! (FN:" & onr & ") -> AutoCleanup...", "", "Debug", False)
                                        GHFX.dbGHOST.execSQL("delete from firmencompass where (fn='" & onr & "');", "", False)
                                        GHFX.dbGHOST.execSQL("insert into firmencompass (flag,dt,firma,fn) values(" & onraenderungen & "," & GHFX.dt2str(Now) & ",0,'" & onr & "');", "", False)

                                    Else
                                        ' A number with a leading zero is retried in its getInt
                                        ' form; if that also misses, a row is inserted under the
                                        ' number as reported, otherwise onr takes the stored form
                                        ' for the rest of this firm.
                                        If onr.StartsWith("0") Then
                                            ' FN Verfälscht? es wird ohne mit führender 0 angemeldet und mit geliefert!
                                            sql = "update firmencompass set flag=" & onraenderungen & ",dt=" & GHFX.dt2str(Now) & " where (fn='" & GHFX.getInt(onr, 0).ToString & "');"
                                            c = GHFX.dbGHOST.execSQL(sql, "", False)
                                            If c <> 1 Then
                                                GHFX.doLogErr("FN vom Monitoring gemeldet aber nicht in gespeicherter Liste vorhanden! {FN:" & onr & "}", "", 0, "Debug")
                                                GHFX.dbGHOST.execSQL("insert into firmencompass (flag,dt,firma,fn) values(" & onraenderungen & "," & GHFX.dt2str(Now) & ",0,'" & onr & "');", "", False)
                                            Else
                                                onr = GHFX.getInt(onr, 0).ToString
                                            End If
                                            'muss durch das Anmeldeprogramm initial abgefrühstückt werden...
                                            'hier finden wir also fn´s die wir nicht angemeldet haben, allerdings soll kein Mailkonflikt riskiert werden...

                                        Else
                                            GHFX.doLogErr("FN vom Monitoring gemeldet aber nicht in gespeicherter Liste vorhanden! {FN:" & onr & "}", "", 0, "Debug")
                                            ' An unknown number still gets a row, so the change is
                                            ' kept.
                                            GHFX.dbGHOST.execSQL("insert into firmencompass (flag,dt,firma,fn) values(" & onraenderungen & "," & GHFX.dt2str(Now) & ",0,'" & onr & "');", "", False)
                                        End If
                                    End If
                                End If
                                ' A firm reported on two days ends up with both datum values
                                ' joined by a comma, e.g. d1,d2.
                                If FNDates.ContainsKey(onr) Then
                                    FNDates(onr) &= "," & dt
                                Else
                                    FNDates.Add(onr, dt)
                                End If

                                ' One file per firm and day under dok_basispfad; GHFX.checkDir is
                                ' called on the full file name before the write.
                                Dim ofilename As Object = GHFX.dok_basispfad & "\firmencompass\Firmencompass_" & onr & "_" & dt & ".pdf"
                                GHFX.checkDir(ofilename)

                                ' The report is wrapped in a Courier New page and converted, with
                                ' the firm number and name as the PDF title subject.
                                Dim hdoc = "<html><body style='font-family: Courier New'>" & fc_Item.htmldata & "</body></html>"

                                pdfHandler.setTitleSubject("Firmencompass " & onr & ", " & pSubject)
                                pdfHandler.ConvertHtmlToFile(hdoc, "", ofilename)
                                ho = True

                                ' A fresh Compass object per firm; FCClass points back to this
                                ' instance as it did for the first one.
                                fc_Item = New Compass
                                fc_Item.FCClass = Me
                            Else
                                GHFX.doLogDbg("keine Änderungen gefunden.", "", "Debug", False)
                            End If
                        Next
                    End If
                Next

            Else
                GHFX.doLogDbg("keine aktuellen Änderungen gefunden", "", "Debug", False)
            End If

        Else
            GHFX.doLogErr("Fehler beim Seitenaufruf: Checkfirma", "", 0, "Debug")
            Return False
        End If
        Return ho
    End Function

    ''' <summary>
    ''' Resolves both paths with Path.GetFullPath so .. segments are applied, then checks that the
    ''' target lies under the base. The base gets a trailing separator so a sibling such as
    ''' firmenbuch2 does not pass, and any path error returns False.
    ''' </summary>
    Private Function isInsideFolder(baseDir As String, target As String) As Boolean
        Try
            Dim b As String = Path.GetFullPath(baseDir)
            If Not b.EndsWith(Path.DirectorySeparatorChar.ToString()) Then b &= Path.DirectorySeparatorChar
            Dim t As String = Path.GetFullPath(target)
            Return t.StartsWith(b, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes a downloaded register page convertible offline. Each stylesheet and image it
    ''' references is fetched into the temp folder under its own relative path, the slash after each
    ''' double quote is dropped, the page is rewritten as Windows-1252, and then it is converted to
    ''' pdffile. Returns False when there is no link tag or on a file error.
    ''' </summary>
    Private Function HTML2PDF(htmlFile As String, pdffile As String) As Boolean
        Dim doc As String = GHFX.getFileTXT(htmlFile, False)
        Try
            Dim nextLink As Integer = 0
            Dim i As Integer = InStr(1, doc, "<link", vbTextCompare)
            Dim fname As String
            Dim hbase As String
            Dim dest As String
            Do While i > 0
                ' Each pass moves i to href=, then past the next double quote, and takes the text
                ' up to the following quote as the file name.
                i = InStr(i, doc, "href=", vbTextCompare)
                i = InStr(i, doc, Chr(34), vbBinaryCompare) + 1
                nextLink = InStr(i, doc, Chr(34), vbBinaryCompare)
                fname = Trim(Mid(doc, i, nextLink - i))
                hbase = GHFX.getDomain(fb_auszug) & "/" & fname
                ' Example: href="/css/a.css" gives a destination of the temp folder plus
                ' \css\a.css, with the doubled backslash at the join collapsed to one.
                dest = GHFX.getAppPath & "\temp\html\firmenbuch\" & Replace(fname, "/", "\").Replace("\\", "\")
                ' Paths that resolve outside the temp folder are logged and not downloaded.
                If isInsideFolder(GHFX.getAppPath & "\temp\html\firmenbuch\", dest) Then
                    Me.inet.getURL(hbase, "", "", dest, "", "")
                Else
                    GHFX.doLogErr("Ungültiger Pfad im link Tag: {" & fname & "}", "", 0, "Debug")
                End If
                i = InStr(i, doc, "<link", vbTextCompare)
            Loop
            ' nextLink is only set inside the link loop, so 0 here means the page had no link tag.
            If nextLink = 0 Then
                GHFX.doLogErr("Kein link Tag enthalten.", "", 0, "Debug")
                Return False
            End If
            ' The image scan starts at the closing quote of the last href and uses the same steps
            ' with src=.
            i = InStr(nextLink, doc, "<img", vbTextCompare)
            Do While i > 0
                i = InStr(i, doc, "src=", vbTextCompare)
                i = InStr(i, doc, Chr(34), vbBinaryCompare) + 1
                nextLink = InStr(i, doc, Chr(34), vbBinaryCompare)
                fname = Trim(Mid(doc, i, nextLink - i))
                hbase = GHFX.getDomain(fb_auszug) & "/" & fname
                dest = GHFX.getAppPath & "\temp\html\firmenbuch\" & Replace(fname, "/", "\").Replace("\\", "\")
                If isInsideFolder(GHFX.getAppPath & "\temp\html\firmenbuch\", dest) Then
                    Me.inet.getURL(hbase, "", "", dest, "", "")
                Else
                    GHFX.doLogErr("Ungültiger Pfad im img Tag: {" & fname & "}", "", 0, "Debug")
                End If
                i = InStr(i, doc, "<img", vbTextCompare)
            Loop
        Catch ex As Exception
            GHFX.doLogErr("Exception:" & ex.Message, "", 0, "Debug")
            Return False
        End Try
        ' Dropping the slash after each double quote turns root-relative references such as
        ' "/css/a.css" into paths relative to the saved file, matching where the resources were
        ' placed.
        doc = GHFX.cleanSCRIPT(Replace(doc, Chr(34) & "/", Chr(34)))

        Try
            ' FileMode.Create overwrites the downloaded HTML file with the processed text.
            Dim fStream As New FileStream(htmlFile, FileMode.Create, FileAccess.Write)
            Dim writer As New StreamWriter(fStream, System.Text.Encoding.GetEncoding("Windows-1252"))
            writer.Write(GHFX.text2html(doc))
            writer.Close()
            fStream.Close()
        Catch ex As Exception
            GHFX.doLogErr("Exception:" & ex.Message, "", 0, "Debug")
            Return False
        End Try
        Dim pdfHandler As New PDF
        pdfHandler.setTitleSubject("Firmenbuchauszug mit historischen Daten")
        pdfHandler.ConvertHtmlFileToFile(htmlFile, pdffile)
        Return True
    End Function

    ''' <summary>
    ''' Downloads the register extract for fbnum into FBFullfilename. With sys_firmenbuch_historisch
    ''' set, the historical HTML is fetched to a temp file and converted; otherwise a signed PDF for
    ''' today is fetched directly and its type is checked. After a successful login_fb, every exit
    ''' calls logout_fb, and a failed login returns False without a task error.
    ''' </summary>
    Public Function Auszug_holen(fbnum As String) As Boolean
        Dim webserviceUrl As String
        Dim dest As String
        Dim auszug As String = GHFX.getAppPath & "\temp\html\firmenbuch\Auszug.html"
        GHFX.checkDir(FBFullfilename)

        TaskFX.setTaskStatus(TaskID, "läuft", "hole PDF-Auszug...", "run", "")

        If login_fb() Then
            If GHFX.sys_firmenbuch_historisch Then
                ' The post body names the format: the historical variant has no stichtag, while
                ' the signed one uses today as yyyy-MM-dd.
                webserviceUrl = "format=htmlhist&fbnum=" & fbnum & "&PageID=" & fb_page_id
                dest = auszug
            Else
                webserviceUrl = "format=signiert&fbnum=" & fbnum & "&stichtag=" & Format(Now, "yyyy-MM-dd") & "&PageID=" & fb_page_id
                dest = FBFullfilename
            End If
            If inet.getURLnetdl(fb_auszug, "", "", dest, webserviceUrl, "") = False Then
                GHFX.doLogErr("Auszug für {" & fbnum & "} konnte nicht abgerufen werden!", "", 0, "Debug")
                ' A failed download is recorded against the task as ErrorFirmenbuchLogin, and
                ' conversion and type failures as ErrorFirmenbuch.
                TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFirmenbuchLogin, "")
                logout_fb()
                Return False
            End If
            If GHFX.sys_firmenbuch_historisch Then
                If Not HTML2PDF(auszug, FBFullfilename) Then
                    TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFirmenbuch, "")
                    logout_fb()
                    Return False
                End If
            Else
                ' The signed download is accepted only if GHFX.getFileType reports PDF, so a
                ' non-PDF answer saved under this name counts as failure.
                If GHFX.getFileType(FBFullfilename) <> "PDF" Then
                    GHFX.doLogErr("Auszug für {" & fbnum & "} konnte nicht abgerufen werden! (kein PDF)", "", 0, "Debug")
                    TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFirmenbuch, "")
                    logout_fb()
                    Return False
                End If
            End If
            logout_fb()
        Else
            Return False
        End If
        Return True
    End Function
End Class
