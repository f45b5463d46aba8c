' Handles the FinanzOnline start screen shown after login, and times a one-time code step.
' personifizierung looks for the "persForm" form in the page. If the form is absent, the page is
' saved to the log folder, and an unknown page with a form triggers an e-mail unless its MD5 check
' passes. If the form is present on the first try, an e-mail is sent and then either "später" is
' submitted automatically or the task is marked as failed. Results reach the caller through the
' ByRef flags FinOnFormFlag, mailSent and valid_session and through the Boolean return.
Imports HtmlAgilityPack
Imports System.IO
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq

Partial Public Class FinOn

#Region "FinanzOnline"

    ''' <summary>
    ''' Returns False after a change mail for an unknown form, after a successful automatic
    ''' postponement (with valid_session set True), and after a manual-mode failure. Every other
    ''' path reaches the final Return True, including a failed postback and an unrecognised
    ''' follow-up page.
    ''' </summary>
    Public Function personifizierung(pdata As String, ltry As Integer, ByRef FinOnFormFlag As Boolean, ByRef mailSent As Boolean, ByRef valid_session As Boolean) As Boolean
        Dim hp As New htmlParser
        Dim f As Object, fname As String
        ' set formFIELD

        f = inet.getFormFields(pdata, "persForm", "")
        ' Without persForm the page is not treated as the personalisation screen, and
        ' FinOnFormFlag is set on both branches below so the caller can tell an unexpected start
        ' screen was met.
        If f Is Nothing Then
            ' kein Feld gefunden... unbek. Seite
            If hasInputForm(pdata) Then
                ' unbekannt

                doLogErr("FinanzOnline - unbekannter Startschirm mit Formular (Titel:" & hp.getTitle(pdata) & getPageSubTitle(pdata) & ")", "", False, "Debug")

                ' save (temp) file
                fname = getAppPath() & "\log\finon_startschirm_unbekannt_formular_" & finon_firma & "_" & dt2ts(Now) & ".htm"
                saveDoc(removeLoginDetails(inet.httpResponse), fname)

                FinOnFormFlag = True
                ' The MD5 check runs on the page after removePageVariables, with
                ' finon_Startschirm_Benachrichtigung_Tage passed along. A True result sends no
                ' mail and falls through to Return True.
                If checkSaveMD5("FOSTARTS", removePageVariables(pdata), finon_Startschirm_Benachrichtigung_Tage) Then
                    ' check if md5 has changed
                    ' nothing to do
                Else

                    sendMail(getFirmaEMailStr(sys_ghostinfo_email, finon_firma),
                    "FinanzOnline - unbekannter Startschirm",
                        "Bitte überprüfen Sie den Startschirm von FinanzOnline für die Firma " & finon_firma & " auf ev. benötigte Eingabeaktionen (siehe Anhang).", fname, False, "", False)
                    mailSent = True
                    Return False

                End If

            Else
                ' save (temp) file
                fname = getAppPath() & "\log\finon_startschirm_unbekannt_" & finon_firma & "_" & dt2ts(Now) & ".htm"
                saveDoc(removeLoginDetails(inet.httpResponse), fname)

                doLogErr("FinanzOnline - unbekannter Startschirm (Titel:" & hp.getTitle(pdata) & getPageSubTitle(pdata) & ")", "", False, "Debug")
                FinOnFormFlag = True
            End If
        Else
            ' Feld gefunden
            If ltry <> 1 Then
            Else
                ' Personifizierung erklaeren
                doLogDbg("Personifizierung erkannt!", "", "Debug", False)

                ' save (temp) file
                fname = getAppPath() & "\log\finon_personifizierung_" & finon_firma & "_" & dt2ts(Now) & ".htm"
                saveDoc(removeLoginDetails(inet.httpResponse), fname)

                ' Only the first try (ltry = 1) gets here, since later tries go straight to Return
                ' True. The mail is sent before either branch below, so mailSent is already True
                ' in both of them.
                sendMail(getFirmaEMailStr(sys_ghostinfo_email, finon_firma),
                         "FinanzOnline - Personifizierung notwendig",
                         "Bitte überprüfen Sie den Startschirm von FinanzOnline für die Firma " & finon_firma & " auf eine notwendige benötigte Personifizierung (siehe Anhang).", fname, False, "", False)
                mailSent = True

                ' The radio field "field" is set to "S". Mid drops the first character of f(1)
                ' before it is joined to finon_base_url, and f(1) is then blanked so makeURLString
                ' builds the data without it.
                If finon_automatische_Personifizierung = True Then
                    ' später (Automatische Personifizierung)
                    '<img src="info_full_1.gif" width="10" height="1" alt="" border="0"><input type="radio" name="field" value="S">später
                    inet.setArrField(f, "field", "S", "")
                    ' URL and such have changed, aktion no longer needed in url
                    Dim ff As String = remdblslash(finon_base_url & Mid(f(1), 2))
                    ' remove action from form array
                    f(1) = ""
                    ' On failure the response is logged and saved, and the method then returns
                    ' True.
                    If Not inet.getURL(ff, "", "", "", inet.makeURLString(f, True), "") Then
                        doLogErr("Personifizierung fehlgeschlagen", "", False, "Debug")

                        ' save (temp) file
                        saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_personifizierung_fehler_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                    Else
                        doLogDbg("Personifizierung automatisch auf ´später´ verschoben.", "", "Debug", False)
                        ' save (temp) file
                        saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_personifizierung_später_" & finon_firma & "_" & dt2ts(Now) & ".htm")

                        ' check if personifizierung has worked
                        Dim doc = New HtmlAgilityPack.HtmlDocument
                        ' The reply is parsed with HtmlAgilityPack, and success means either the
                        ' title matches "Startseite" or an anchor whose href contains "logout.do"
                        ' exists.
                        doc.LoadHtml(inet.httpResponse)
                        Dim logout = doc.DocumentNode.SelectSingleNode("//a[contains(@href, 'logout.do')]")

                        If InStrings(hp.getTitle(inet.httpResponse), "Startseite", ",") Or Not IsNothing(logout) Then
                            ' alles ok
                            doLogDbg("Personifizierung bringt Startseite.", "", "Debug", False)
                            valid_session = True
                            Return False
                        Else
                            doLogDbg("Personifizierung bringt keine Hauptseite.", "", "Debug", False)
                            ' save (temp) file
                            saveDoc(removeLoginDetails(inet.httpResponse), getAppPath() & "\log\finon_personifizierung_unbekannte_folgeseite_" & finon_firma & "_" & dt2ts(Now) & ".htm")
                        End If

                    End If
                Else
                    ' keine automatische Personifizierung
                    If Not mailSent Then
                        sendMail(getFirmaEMailStr(sys_ghostinfo_email, finon_firma),
                        "FinanzOnline - Personifizierung notwendig",
                            "Bitte überprüfen Sie den Startschirm von FinanzOnline für die Firma " & finon_firma & " auf eine notwendige benötigte Personifizierung (siehe Anhang).", fname, False, "", False)
                        mailSent = True
                    End If

                    ' In manual mode the task is stopped with an error status, and
                    ' FinOnErrorMessage is set to "exit" before False is returned.
                    TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler bei Firma: " & finon_firma, "stop", "")
                    TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
                    FinOnErrorMessage = "exit"
                    Return False
                End If

            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Declared As Object: the missing-secret branch returns the Boolean False, while the other
    ''' branch ends without a Return and so yields Nothing.
    ''' </summary>
    Public Function finon_login25() As Object
        If IsNothing(finon_2FASECRET) Then
            doLogErr("Keine 2-Faktor-Secret vorhanden.", "", False, "Debug")
            Return False
        Else
            ' Codes use 6 digits, a 30-second step and SHA1. If fewer than 4 seconds remain, the
            ' 5-second wait moves into the next step; for example, TimeLeft 3 leaves about 28
            ' seconds afterwards. A random pause follows, and Random.Next(2, 6) gives 2 to 5
            ' seconds.
            If TOTP.GenerateTotp(finon_2FASECRET, 6, 30, "SHA1").TimeLeft < 4 Then
                ' we have to wait...
                waitsecs(5)
                TOTP.GenerateTotp(finon_2FASECRET, 6, 30, "SHA1")
            End If
            ' wait 2-6 secs
            waitsecs(New Random().Next(2, 6))
        End If

    End Function

#End Region

End Class
