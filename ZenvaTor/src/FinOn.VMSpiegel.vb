Imports System.Net.Mail
Imports System.Security.Cryptography
Imports Microsoft.AspNetCore.Cryptography.KeyDerivation
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content

Imports System.Linq
Imports HtmlAgilityPack
Imports Newtonsoft.Json
Imports System.Web.Security

Partial Public Class FinOn



  ''' <summary>
  ''' Logs in to FinanzOnline, opens the single-representation page and posts form0 with klStNr as
  ''' fastnr. It then reads the header fields and the authorization fields from the result, writes
  ''' one row to vollmachtstatus and returns the filled object. Every early return hands back the
  ''' object with success still False.
  ''' </summary>
  Public Function finon_Vertretungeinzel() As VollmachtResponse4
    taskCount()
    Dim finon_content = ""

    Dim result_data As New VollmachtResponse4
    result_data.success = False

    setTaskStatus(TaskID, "läuft", "Prüfe FinOn Login...", "run", "")
    If Not finon_login() Then
      setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")
      Return result_data
    End If

    ' The page path carries an @reqkey@ placeholder, which is replaced by the request key that
    ' finon_login set for this session.
    Dim finon_url As Object = finon_base_url & finon_page_vertretungeinzel.Replace("@reqkey@", finon_reqkey)

    setTaskStatus(TaskID, "läuft", "Initialisierung Abfrage...", "run", "")

    ' A 401 gets extra output through output401Error. Every failure after the login logs out
    ' before it returns.
    If Not inet.getURL(finon_url, "", "", "", "", "") Then
      If inet.httpStatusCode = Net.HttpStatusCode.Unauthorized Then
        output401Error(finon_url)
      End If
      doLogErr("Vollmachtsstatus Fehler 1", "", False, "Debug")
      updateTaskError(TaskID, TaskErrorCode.FinOnError, "")
      setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")
      finon_logout()
      Return result_data
    End If

    ' Element 1 of the returned array is used below as the post target, so the page must offer
    ' form0 with a usable action.
    Dim finon_form1 = inet.getFormFields(inet.httpResponse, "form0", "")

    If finon_form1 Is Nothing Then
      saveDoc(inet.httpResponse, getAppPath() & "\log\finon_vertreinzel_" & hideLast(klStNr, 3) & "_" & dt2ts(Now) & ".htm")
      doLogErr("Formulardaten nicht gefunden!", "", False, "Debug")
      updateTaskError(TaskID, TaskErrorCode.FinOnError, "")
      setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")
      finon_logout()
      Return result_data
    End If


    inet.setArrField(finon_form1, "fastnr", klStNr, "")

    ' Mid(..., 2) drops the first character of element 1. remdblslash then removes a double slash
    ' left where the base URL and that path meet.
    finon_url = remdblslash(finon_base_url & Mid(finon_form1(1), 2))


    ' Element 1 is cleared after it has served as the target, before the array is turned into the
    ' POST body.
    finon_form1(1) = ""
    Dim finon_submit = inet.makeURLString(finon_form1, True)


    setTaskStatus(TaskID, "läuft", "Warte auf Abfrageergebnis...", "run", "")

    If Not inet.getURL(finon_url, "", "", "", finon_submit, "") Then
      doLogErr("Vollmachtsstatus Fehler bei Firma {" & finon_firma & "}", "", False, "Debug")
      updateTaskError(TaskID, TaskErrorCode.FinOnError, "")
      setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")
      finon_logout()
      Return result_data
    End If

    result_data.FinOnNachricht = ""
    ' Text from the portal's error box does not stop the run. It is kept in FinOnNachricht and
    ' ends up in the msg column of the insert.
    If getFinOnErrorsDIV(True) Then
      result_data.FinOnNachricht = FinOnErrorMessage
    End If

    updateTaskProgressVal(TaskID, 10)
    setTaskStatus(TaskID, "läuft", "Vollmachtsstatus geladen.", "run", "")

    ' The cleaned copy is taken before the logout further down, and the parsing below works on
    ' finon_content.
    finon_content = cleanString(inet.httpResponse, False)

    If sys_debug_html Then
      saveDoc(inet.httpResponse, getAppPath() & "\log\finon_vollmachtsstatus_" & hideLast(klStNr, 3) & "_" & dt2ts(Now) & ".htm")
    End If

    finon_logout()

    setTaskStatus(TaskID, "läuft", "Scanne Abfrageergebnis...", "run", "")

    Dim htmlpa As New htmlParser

    Try
      updateTaskProgressVal(TaskID, 20)

      ' Two checks guard the parse: the page title is tested against the list "Vertretung,Einzel",
      ' and the text must contain "Finanzamt:". If either fails, the task stops without an
      ' exception. The session is already closed at this point.
      If Not InStrings(htmlpa.getTitle(finon_content), "Vertretung,Einzel", ",") Then
        setTaskStatus(TaskID, "FEHLER!", "ABBRUCH! Kein Abfrageergebnis!", "stop", "")
        updateTaskError(TaskID, TaskErrorCode.FinOnError, "")
        Return result_data
      End If

      If InStr(1, finon_content, "Finanzamt:", vbTextCompare) < 1 Then
        setTaskStatus(TaskID, "FEHLER!", "ABBRUCH! Kein Abfrageergebnis!", "stop", "")
        updateTaskError(TaskID, TaskErrorCode.FinOnError, "")
        Return result_data
      End If

      Dim htmlg As New HtmlAgilityPack.HtmlDocument
      htmlg.LoadHtml(finon_content)
      ' If the well div is not found, SelectSingleNode returns Nothing and the chained SelectNodes
      ' throws. The Catch below then records a ParseError.
      Dim fon_tabInfo = htmlg.DocumentNode.SelectSingleNode("//div[@id='content']/div[@class='well']").SelectNodes(".//div[@class='row']/div[contains(@class, 'col-sm')]")

      Dim steuernummer = ""
      ' The cells come in pairs, label at the even index and value at the next one. For example,
      ' "Steuernummer:" followed by "12 345/6789" gives "123456789". An odd cell count makes i + 1
      ' run past the end, which also lands in the Catch.
      For i = 0 To fon_tabInfo.Count - 1 Step 2
        Dim label = fon_tabInfo(i + 1).InnerText.Trim
        Dim lname = fon_tabInfo(i).InnerText.Trim
        ' Labels not listed here are ignored. Name, Anschrift and Ort pass through html2text,
        ' while the other values keep their trimmed text.
        Select Case lname
          Case "Steuernummer:"
            steuernummer = label.Replace("/", "").Replace(" ", "")
            result_data.FASteuerNummer = steuernummer
          Case "Bereich:"
            result_data.Bereich = label
          Case "Team:"
            result_data.Team = label
          Case "Name:"
            result_data.Name = html2text(label)
          Case "UID-Nummer:"
            result_data.UIDNummer = label
          Case "Anschrift:"
            result_data.Anschrift = html2text(label)
          Case "Ort:"
            result_data.Ort = html2text(label)
        End Select

      Next


    Catch ex As Exception
      doLogErr("Exception:" & ex.Message, "", False, "Debug")
      setTaskStatus(TaskID, "FEHLER!", "ABBRUCH!", "stop", "")
      updateTaskError(TaskID, TaskErrorCode.ParseError, "")
      Return result_data
    End Try

    updateTaskProgressVal(TaskID, 50)

    ' The form is read again from the result page, which carries the current authorization fields
    ' and the delivery address dropdowns.
    finon_form1 = inet.getFormFields(finon_content, "form0", "")

    If finon_form1 Is Nothing Then
      saveDoc(inet.httpResponse, getAppPath() & "\log\finon_vertreinzel_" & hideLast(klStNr, 3) & "_" & dt2ts(Now) & ".htm")
      doLogErr("Formulardaten nicht gefunden!", "", False, "Debug")
      updateTaskError(TaskID, TaskErrorCode.FinOnError, "")
      setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")
      Return result_data
    End If

    ' The getVMi results go into the insert without quotes, so they are stored as plain values.
    result_data.P90aBAO = getVMi(inet.getArrField(finon_form1, "vollmacht90A"))
    result_data.Steuern = getVMi(inet.getArrField(finon_form1, "steuer"))
    result_data.Zustellvollmacht = getVMi(inet.getArrField(finon_form1, "zustellung"))
    result_data.Geldvollmacht = getVMi(inet.getArrField(finon_form1, "geld"))
#Disable Warning BC42016 ' Implizite Konvertierung von "Long" in "Integer".
    Dim x = inet.getSelectOptions(finon_content, "zustellungLokationsID")
#Enable Warning BC42016 ' Implizite Konvertierung von "Long" in "Integer".
    ' With no options in the dropdown, the three address fields fall back to 0 or empty and only a
    ' log line is written. The function can still finish with success.
    If x.count > 0 Then
      result_data.ZustellAdrID = x.selectedID
      result_data.ZustellAdrIDFinOn = getLong(x.selectedValue, 0)
      result_data.ZustellAdresse = x.selectedText
    Else
      result_data.ZustellAdrID = 0
      result_data.ZustellAdrIDFinOn = 0
      result_data.ZustellAdresse = ""
      doLogErr("Keine Zustelladresse vorhanden! {FAStNr: " & klStNr & "}", "", False, "Debug")
    End If

    result_data.ZustellWiereg = getVMi(inet.getArrField(finon_form1, "zustellungWiereg"))
    ' The second dropdown is handled the same way, except that nothing is logged when it is empty.
    Dim x2 = inet.getSelectOptions(finon_content, "zustellungLokationsIDWiereg")
    If x2.count > 0 Then
      result_data.ZustellAdrIDFinOnWiereg = getLong(x2.selectedValue, 0)
      result_data.ZustellAdresseWiereg = x2.selectedText
    Else
      result_data.ZustellAdrIDFinOnWiereg = 0
      result_data.ZustellAdresseWiereg = ""
    End If

    ' Text fields have each single quote replaced by ´ before they are placed inside the SQL
    ' string literals. finon_firma and the four authorization values are inserted unquoted.
    dbGHOST.execSQL("insert into vollmachtstatus (taskid,fastnr,name,anschrift,ort,bereich,team,uid,p90,steuer,geld,zustell,qab,qbis,zustelladrid,zustelladridfinon,zustelladr,firma,msg,zustelladridfinonWiereg,zustelladrWiereg,zustellWiereg) " &
                    "values('" & TaskID & "','" & Replace(result_data.FASteuerNummer, "'", "´") & "','" & Replace(result_data.Name, "'", "´") &
                    "','" & Replace(result_data.Anschrift, "'", "´") & "','" & Replace(result_data.Ort, "'", "´") & "','" & Replace(result_data.Bereich, "'", "´") & "','" & Replace(result_data.Team, "'", "´") & "','" & Replace(result_data.UIDNummer, "'", "´") & "'," &
                    result_data.P90aBAO & "," & result_data.Steuern & "," & result_data.Geldvollmacht & "," & result_data.Zustellvollmacht & ",'" & result_data.Quote_Ab & "','" & result_data.Quote_Bis & "'," & result_data.ZustellAdrID & ",'" & result_data.ZustellAdrIDFinOn & "','" & Replace(result_data.ZustellAdresse, "'", "´") &
                    "'," & finon_firma & ",'" & Replace(result_data.FinOnNachricht, "'", "´") & "','" & result_data.ZustellAdrIDFinOnWiereg & "','" & Replace(result_data.ZustellAdresseWiereg, "'", "´") & "','" & result_data.ZustellWiereg & "');", "", False)

    updateTaskProgressVal(TaskID, 100)

    setTaskStatus(TaskID, "beendet", "Abfrageergebnis erfolgreich analysiert.", "success", "")

    ' success becomes True only here, after the insert call.
    result_data.success = True
    Return result_data
  End Function


  ''' <summary>
  ''' Logs in, loads the representation list page, sets alle and databox to J and posts form0. After
  ''' a pause it runs finon_VMSpiegel_Databox_check on the same portal session. The returned Object
  ''' starts as False.
  ''' </summary>
  Public Function finon_VMSpiegel_Databox() As Object
    Dim result As Object = False
    Dim finon_content = ""
    taskCount()
    setTaskStatus(TaskID, "läuft", "Prüfe FinOn Login...", "run", "")

    If Not finon_login() Then
      setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")
      Return result
    End If

    Dim finon_url = finon_base_url & finon_page_vertretungliste.Replace("@reqkey@", finon_reqkey)

    setTaskStatus(TaskID, "läuft", "Initialisierung Abfrage...", "run", "")

    If Not inet.getURL(finon_url, "", "", "", "", "") Then
      If inet.httpStatusCode = Net.HttpStatusCode.Unauthorized Then
        output401Error(finon_url)
      End If
      doLogErr("Vollmachtsspiegel Fehler 1", "", False, "Debug")
      updateTaskError(TaskID, TaskErrorCode.FinOnError, "")
      setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")
      finon_logout()
      Return result
    End If

    ' Unlike the call in finon_Vertretungeinzel, "form0" is passed in the third argument of
    ' getFormFields here.
    Dim finon_form1 = inet.getFormFields(inet.httpResponse, "", "form0")

    If finon_form1 Is Nothing Then
      saveDoc(inet.httpResponse, getAppPath() & "\log\finon_vertrliste_" & finon_firma & "_" & dt2ts(Now) & ".htm")
      doLogErr("Formulardaten nicht gefunden!", "", False, "Debug")
      updateTaskError(TaskID, TaskErrorCode.FinOnError, "")
      setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")
      finon_logout()
      Return result
    End If

    inet.setArrField(finon_form1, "alle", "J", "")
    inet.setArrField(finon_form1, "databox", "J", "")

    ' The target is built the same way as in finon_Vertretungeinzel: Mid drops the first character
    ' of element 1, and element 1 is then cleared before the POST body is made.
    finon_url = remdblslash(finon_base_url & Mid(finon_form1(1), 2))


    finon_form1(1) = ""
    Dim finon_submit = inet.makeURLString(finon_form1, True)


    setTaskStatus(TaskID, "läuft", "Warte auf Abfrageergebnis...", "run", "")

    If Not inet.getURL(finon_url, "", "", "", finon_submit, "") Then
      doLogErr("Vollmachtsspiegel Fehler bei Firma {" & finon_firma & "}", "", False, "Debug")
      setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")
      updateTaskError(TaskID, TaskErrorCode.FinOnError, "")

      finon_logout()
      Return result
    End If

    ' An error box at this point is only logged, and the run carries on to the Databox check.
    If getFinOnErrorsDIV(False) Then
      doLogDbg("FinOnError", "finon_vmspiegel_databox", "Debug", False)
    End If

    finon_content = cleanString(inet.httpResponse, False)

    If sys_debug_html Then
      saveDoc(inet.httpResponse, getAppPath() & "\log\finon_vollmachtsspiegel_databox_" & finon_firma & "_" & dt2ts(Now) & ".htm")
    End If

    ' Pauses for eight seconds between the list request and the Databox query below.
    waitsecs(8)
    ' Prüfung der Databox auf eingegangenen Vollmachtsspiegel
    setTaskStatus(TaskID, "läuft", "Prüfung der Databox auf eingegangenen Vollmachtsspiegel...", "run", "")

    ' The check is called with direkt set to True, so it skips its own login and uses the current
    ' session. On its waiting paths it never reschedules itself.
    If finon_VMSpiegel_Databox_check(True) = False Then
      result = True
      setTaskStatus(TaskID, "beendet", "Vollmachtsspiegel erfolgreich angefordert.", "success", "")
    End If

    Return result
  End Function

End Class
