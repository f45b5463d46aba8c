' Fetches a tax file listing from the FinOn service for the current tax number and picks out the
' assessment documents that match the requested kind (BArt), date and title. finon_SteuerAktListe
' does this in a fixed order. It maps BArt to a title search text, logs in, posts the query,
' checks the page, then builds a link dictionary. It then takes either a group-head (FGT) path for
' K/K1 kinds or a generic matching loop. Each chosen document goes to BescheidzuDataboxPA, or,
' when its link starts with "!", is reported through aufgabe2VMSpiegelMA instead. Checksums of
' fetched FGT documents accumulate in the shared marks list and are persisted, so later runs skip
' them. getERVBETyp separately classifies a PDF by keywords in its page text.
Imports System.Net
Imports HtmlAgilityPack
Imports Newtonsoft.Json.Linq

Partial Public Class FinOn

#Region "Fields"


  'PUBLIC

#End Region

  ''' <summary>
  ''' Result values: -1 for an unsupported kind, 0 for early failures or when nothing was handled, 1
  ''' when a document could only be reported, and otherwise whatever BescheidzuDataboxPA returned;
  ''' the FGT path returns 0 even after fetching.
  ''' </summary>
  Public Function finon_SteuerAktListe()
    ' Starts at 0 so every failure exit after the kind check reports no documents.
    Dim CntBesch As Object = 0
    taskCount()

    ' SteuerText is later searched case-insensitively in each document title together with
    ' BeschArt; some branches also rewrite BArt to the code used in the link list.
    Dim SteuerText As String
    '05.10.2022    changed sEinkommensteuer To eEinkommenst.
    If BArt = "U1" Or BArt = "U" Then
      SteuerText = "Umsatzsteuer"
    ElseIf BArt = "E6" Or BArt = "FGT" Or BArt = "FGM" Or BArt = "G" Or BArt = "G1" Or BArt = "F" Then
      SteuerText = "Feststellung"

      ' The suffix narrows the title match to group-head or group-member documents only.
      If BArt = "FGT" Then
        SteuerText = SteuerText & " Gruppentr"
      ElseIf BArt = "FGM" Then
        SteuerText = SteuerText & " Gruppenmitglied"
      End If

      If BArt = "E6" Then
        ' E6 is searched as plain F from here on, both in the log and in the generic matching
        ' loop.
        BArt = "F"
      End If

    ElseIf BArt = "E" Or BArt = "E1" Or BArt = "E7" Or BArt = "L1" Then
      SteuerText = "Einkommensteuer"

      If BArt = "L1" Then
        ' L1 is treated as E, so the generic loop accepts E and two-letter E codes.
        BArt = "E"
      End If

    ElseIf BArt = "K" Or BArt.StartsWith("K1") Or BArt.StartsWith("K2") Or BArt.StartsWith("K3") Or BArt = "GK" Then
      SteuerText = "rperschaftsteuer"

      If BArt = "GK" Then
        SteuerText = SteuerText & " Gruppe"
      End If
    ElseIf BArt = "KVZ" Or BArt = "EVZ" Then
      SteuerText = "Vorauszahlungen"
    ElseIf BArt.StartsWith("ZK") Or BArt.StartsWith("ZE") Or BArt.StartsWith("ZL") Then
      SteuerText = "Anspruchszinsen"
      ' Every ZK, ZE or ZL kind collapses to Z, and the generic loop then accepts any link kind
      ' starting with Z.
      BArt = "Z"
    ElseIf BArt = "ZU" Then
      SteuerText = "Umsatzsteuerzinsen"
    ElseIf BArt = "FBB" Then
      SteuerText = "Freibetrag"
    ElseIf BArt = "FSU" Then
      SteuerText = "Festsetzung"
    ElseIf BArt = "VE1" Or BArt = "VU" Then
      SteuerText = "Verspätungszuschlag"
    ElseIf BArt = "SOND" Then
      SteuerText = "Sonderausgaben"
    Else
      ' The detail part is dropped when BeschArt and BeschDat are both empty: " (,)" trims to
      ' "(,)", which is then replaced by "".
      Dim weitereInfos As String = " (" & BeschArt & "," & BeschDat & ")"
      If Trim(weitereInfos) = "(,)" Then weitereInfos = ""
      Dim msg As String = "Nicht unterstützte Art übergeben: " & BArt & weitereInfos & ", Steuerakt wird nicht auf Erstbescheid überprüft!"
      updateTaskError(Me.TaskID, TaskErrors.ErrorOther, msg)
      doLogDbg(msg, "", "Debug", False)
      setTaskStatus(Me.TaskID, "FEHLER!", "FinOn Abfrage Fehler.", "stop", "")
      ' Returns -1 before any login, so callers can tell an unsupported kind from a query failure,
      ' which returns 0.
      Return -1
    End If

    ' When getFinOnLogin is false, nothing is queried, the task status is untouched and 0 is
    ' returned.
    If getFinOnLogin() Then
      setTaskStatus(Me.TaskID, "läuft", "Prüfe FinOn Login...", "run", "")

      ' A failed login sets the error status but skips finon_logout, since no session exists.
      If Not finon_login() Then
        setTaskStatus(Me.TaskID, "FEHLER!", "FinOn Abfrage Fehler.", "stop", "")
        Return CntBesch
      End If

      Dim fastnr As Object = Me.klStNr
      Dim ZR = Me.ZRab

      ' The POST body carries klStNr and ZRab, with finon_postdataAdd appended at send time; the
      ' request key is substituted into the page template at "@reqkey@".
      Dim postdata As Object = "fastnr=" & fastnr & "&zr=" & ZR & "&submit=Weiter"
      Dim urlString As Object = finon_base_url & finon_page_steuerakt.Replace("@reqkey@", finon_reqkey)

      'letzte 3 Stellen von klStnr ausblenden
      setTaskStatus(Me.TaskID, "läuft", "Abfrage Steuerakt " & GHFX.hideLast(fastnr, 3) & "...", "run", "")

      If Not inet.getURL(urlString, "", "", "", postdata & finon_postdataAdd, "") Then
        ' A 401 gets its own output; every request failure then logs out and returns 0.
        If inet.httpStatusCode = HttpStatusCode.Unauthorized Then
          output401Error(urlString)
        End If

        updateTaskError(Me.TaskID, TaskErrors.ErrorFinOn, "")
        setTaskStatus(Me.TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")

        finon_logout()
        Return CntBesch
      Else
        Dim html As String = inet.httpResponse

        ' The debug copy hides the last three digits of the tax number in its file name and adds a
        ' timestamp, so repeated runs don't overwrite each other.
        If sys_debug_html Then
          ' Sicherung der Datei
          Dim ssfile As String = "finon_stakt_" & GHFX.hideLast(fastnr, 3) & "_" & dt2ts(Now) & ".htm"
          GHFX.doLogDbg("Sicherung von " & ssfile, "", "Debug", False)
          saveDoc(html, getAppPath() & "\log\" & ssfile)
        End If

        'darstellen der ParseError
        If Me.getFinOnErrorsDIV(False) Then
          ' An error block found on the page ends the run the same way as a failed request.
          updateTaskError(Me.TaskID, TaskErrors.ErrorFinOn, "")
          setTaskStatus(Me.TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")

          finon_logout()
          Return CntBesch
        Else

          Dim hp As New htmlParser


          Dim testtitle As String = hp.getTitle(html)
          ' Only a page whose title contains the expected heading is parsed; anything else is
          ' logged as a failure.
          If Not InStrings(testtitle, "Abfragen Veranlagungsakt", ",") Then
            doLogErr("Erwartete Inhaltsseite nicht gefunden!", "", False, "Debug")
            updateTaskError(Me.TaskID, TaskErrors.ErrorFinOn, "")
            setTaskStatus(Me.TaskID, "FEHLER!", "FinOn Fehler.", "stop", "")

            finon_logout()
            Return CntBesch
          End If

          ' The script-stripped HTML kept in saveWebpage is what getSteueraktLinks reads below.
          saveWebpage = cleanSCRIPT(html)
          setTaskStatus(Me.TaskID, "läuft", "Steuerakt einlesen...", "run", "")

          Dim vnummer As String = ""

          If Me.verfnr <> "" Then
            doLogDbg("Anforderung von einzelnem Bescheid Nr" & verfnr, "", "Debug", False)
          Else
            doLogDbg("Suche im Steuerakt nach Erstbescheid/Änderung " & BArt & " (" & ZR & " " & BeschDat & "), " & BeschArt & " (" & SteuerText & ")...", "", "Debug", False)
          End If

          Dim CRC32 As New CRC32
          Dim linkString As String = ""
          Dim BTitle As String = ""
          Dim BeschDChk As String = ""
          Dim arr_findGFrom As String = ""
          Dim dtFrom As String = ""
          ' BeschDat is read as year-month-day by position and rewritten to the link date format,
          ' e.g. "2023-04-17" becomes "17.04.2023", so it can be compared as text with each link's
          ' date field.
          If Not Me.BeschDat = "" Then
            dtFrom = Me.BeschDat.SubStr(8, 2) & "." & Me.BeschDat.SubStr(5, 2) & "." & Me.BeschDat.SubStr(0, 4)
          End If

          ' With this flag off, the date filter is cleared, so every link of the matching kind is
          ' a candidate.
          If Not GHFX.finon_BINFO_DataboxPA Then
            doLogDbg("Anlage aus Protokolltask erkannt - Bescheiddatum wird ignoriert!", "", "Debug", False)
            Me.BeschDat = ""
            dtFrom = ""
          End If

          ' Each entry's value is split at "@" and its third field is the document kind. The key
          ' gets the whole value appended, so a later split of the key yields link, title and date
          ' at indices 0, 1 and 2. Entries of kind "L" are left out.
          Dim AArray As New Dictionary(Of String, String)
          Dim result1 As Object = getSteueraktLinks(saveWebpage)
          For Each KVP As KeyValuePair(Of String, String) In result1
            Dim AKey As String = KVP.Key
            linkString = KVP.Value.ToString.Split("@")(2)

            If linkString <> "L" Then
              AKey = AKey + "@" + KVP.Value
              AArray.Add(AKey, linkString)
            End If
          Next
          doLogDbg(AArray.Count & " Erstbescheid(e), Rechtsmittelerledigungen, Änderungen bzw. Berichtigungen, Sonderausgaben im Steuerakt gefunden.", "", "Debug", False)
          ' dbparam keeps the last unfiltered match as a deferred candidate; dbparamFound only
          ' decides whether the "not found" line is logged.
          Dim dbparam As New DBXBParams
          Dim dbparamFound As Object = False

          'bei Gruppentr Suche auslösen, ansonsten erst bei Mitglied
          'wenn bei Suche der Mitglieder keine Feststellung eingetragen ist, wird Gruppentr geholt
          If BArt.StartsWith("K1") Or BArt = "K" Then
            ' For K/K1, an existing group-member document means nothing is fetched, and 1 is
            ' returned.
            If AArray.ContainsValue("FGM") Then
              doLogDbg("FGM Bescheid vorhanden -> Task wird beendet...", "", "Debug", False)
              CntBesch = 1
              dbparamFound = True
            Else
              'Kapitalertragsteuer K1 und sonst wenn nicht anderes gefunden wurd
              If Not AArray.ContainsValue("K1") And Not AArray.ContainsValue("K") And AArray.ContainsValue("FGT") Then
                ' Only when neither K1 nor K exists but an FGT document does, every FGT document
                ' not yet in marks is fetched, and the run ends here.
                CntBesch = 0
                For Each KVP As KeyValuePair(Of String, String) In AArray
                  'akt Verfnummer am PATH ermitteln (die letzte)
                  If KVP.Value = "FGT" Then
                    Dim from_array As String() = KVP.Key.Split("@")
                    Dim BLink As String = from_array(0)
                    BTitle = from_array(1)
                    arr_findGFrom = from_array(2)
                    'FinonVerfNr generieren oder updaten
                    BeschDChk = CRC32.getChkSum(KVP.Value & arr_findGFrom & BTitle)
                    If InStr("," & Me.marks & ",", "," & BeschDChk & ",") = 0 Then
                      linkString = KVP.Value
                      doLogDbg("FGT Bescheid (" & BTitle & ", " & BeschDChk & ") wird geholt...", "", "Debug", False)
                      'wenn im Protokolltask Zustellung mit Siegel ins Protokoll geschrieben wurde, wird das Info Dokument aus der Akte hierher kopiert, als privat 
                      If BLink.StartsWith("!") Then
                        ' A link starting with "!" cannot be downloaded, so the text after "!" is
                        ' put into a staff task instead, and the document counts as handled.
                        Dim msg As String = "Dokument " & BLink.SubStr(1) & " " & linkString & "-" & BTitle & " vom " & arr_findGFrom & " zu " & fastnr & " kann nicht aus dem Steuerakt geholt werden – Kontrolle erforderlich!"
                        aufgabe2VMSpiegelMA(CStr(fastnr), msg)
                        ' Once -1 is set, it is kept, so one failed fetch marks the whole run as
                        ' failed.
                        If CntBesch <> -1 Then CntBesch = 1
                      Else
                        ' A failed fetch sets -1 but the loop goes on, so the remaining FGT
                        ' documents are still fetched.
                        If BescheidzuDataboxPA(linkString, BTitle, BLink, BeschDChk, arr_findGFrom) = -1 Then CntBesch = -1
                      End If
                      ' The checksum is recorded even for reported "!" links, so they are not
                      ' reported again on the next run.
                      marks = marks & "," & BeschDChk
                    Else
                      doLogDbg("FGT Bescheid (" & BTitle & "," & BeschDChk & ") wurde bereits geholt.", "", "Debug", False)
                    End If
                  End If
                Next
                ' marks may start empty, which leaves a leading comma that is stripped before
                ' saving.
                If SubStr(marks, 0, 1) = "," Then marks = SubStr(marks, 1)

                doLogDbg("FGT Bescheide (" & marks & ") vermerken...", "", "Debug", False)
                Call updateTaskMarks(Me.TaskID, marks)

                If CntBesch = -1 Then 'bei error soll nicht bei downloads abgebrochen werden
                  setTaskStatus(Me.TaskID, "FEHLER!", "Fehler bei Bescheidanforderung!", "Stop", "")
                Else
                  setTaskStatus(Me.TaskID, "beendet", "FinOn Steueraktabfrage erfolgreich beendet.", "success", "")
                End If
                finon_logout()
                ' The outcome is carried by the task status just set; the return value here is
                ' always 0.
                Return 0
              End If

              ' Searches K1 or K documents instead, when no group member exists and the FGT path
              ' was not taken.
              CntBesch = 0
              For Each KVP As KeyValuePair(Of String, String) In AArray
                'sucht Gruppenmitglied bzw. K bzw. K1 Bescheid, wenn keine FGM gefunden und K1 geholt werden soll
                If KVP.Value = "K1" Or KVP.Value = "K" Then
                  'akt Verfnummer am PATH ermitteln (die letzte)
                  Dim from_array As String() = KVP.Key.Split("@")
                  Dim BLink As String = from_array(0)
                  arr_findGFrom = from_array(2)
                  'wenn $from gesetzt, dann nach Datum filtern
                  If (Not dtFrom = "" And dtFrom = arr_findGFrom) Or (verfnr <> "") Or dtFrom = "" Then
                    BTitle = from_array(1)
                    'FinonVerfNr generieren oder updaten
                    BeschDChk = CRC32.getChkSum(KVP.Value & arr_findGFrom & BTitle)

                    ' With verfnr set, only the document whose checksum equals verfnr passes, and
                    ' the title check is skipped. Without it, vnummer equals the checksum, so the
                    ' title must contain both SteuerText and BeschArt.
                    vnummer = verfnr 'aus FinOnParams zB bei "vortext = gg"

                    If vnummer = "" Then
                      vnummer = BeschDChk
                    End If

                    Dim vfn_found As Boolean = False
                    If verfnr <> "" Then
                      vfn_found = True
                    ElseIf InStr(BTitle, SteuerText, vbTextCompare) > 0 And InStr(BTitle, Me.BeschArt, vbTextCompare) > 0 Then
                      vfn_found = True
                    End If

                    If vnummer = BeschDChk And vfn_found Then
                      linkString = KVP.Value

                      ' Without a date or number filter, a match is only remembered, so the last
                      ' match in dictionary order wins. With a filter, the first match is handled
                      ' at once and the loop stops.
                      If dtFrom = "" And verfnr = "" Then
                        dbparam.Art = linkString
                        dbparam.logtext = BTitle
                        dbparam.elink = BLink
                        dbparam.cverfnr = BeschDChk
                        dbparam.bdat = arr_findGFrom
                      Else
                        dbparamFound = True
                        'wenn im Protokolltask Zustellung mit Siegel ins Protokoll geschrieben wurde, wird das Info Dokument aus der Akte hierher kopiert, als privat 
                        If BLink.StartsWith("!") Then
                          Dim msg As String = "Dokument " & BLink.SubStr(1) & " " & linkString & "-" & BTitle & " vom " & arr_findGFrom & " zu " & fastnr & " kann nicht aus dem Steuerakt geholt werden – Kontrolle erforderlich!"
                          aufgabe2VMSpiegelMA(CStr(fastnr), msg)
                          CntBesch = 1
                        Else
                          CntBesch = BescheidzuDataboxPA(linkString, BTitle, BLink, BeschDChk, arr_findGFrom)
                        End If
                        Exit For
                      End If
                    End If
                  End If
                End If
              Next

              ' 2. Versuch, wenn bei Gruppentr Suche, keine Feststellung eingetragen war und statt dessen K1 geholt wird
              If Not IsNothing(dbparam.Art) Then
                'wenn im Protokolltask Zustellung mit Siegel ins Protokoll geschrieben wurde, wird das Info Dokument aus der Akte hierher kopiert, als privat 
                If dbparam.elink.StartsWith("!") Then
                  ' The deferred candidate is handled after the loop, with the same "!" reporting
                  ' as immediate matches.
                  Dim msg As String = "Dokument " & dbparam.elink.SubStr(1) & " " & dbparam.Art & "-" & dbparam.logtext & " vom " & dbparam.bdat & " zu " & fastnr & " kann nicht aus dem Steuerakt geholt werden – Kontrolle erforderlich!"
                  aufgabe2VMSpiegelMA(CStr(fastnr), msg)
                  CntBesch = 1
                Else
                  doLogDbg("Bescheid (" & dbparam.Art & "," & dbparam.logtext & "," & dbparam.bdat & ") wird in die Databox p.a. gestellt...", "", "Debug", False)
                  CntBesch = BescheidzuDataboxPA(dbparam.Art, dbparam.logtext, dbparam.elink, dbparam.cverfnr, dbparam.bdat)
                End If
                dbparamFound = True
              End If
            End If
          Else
            For Each KVP As KeyValuePair(Of String, String) In AArray
              ' Matching rules: an exact kind; a one-letter BArt accepts two-letter codes with
              ' that letter (E takes E1); a longer BArt accepts the one-letter code of its first
              ' letter (E7 takes E); Z accepts any Z code; G1 also accepts P.
              If KVP.Value = BArt Or (BArt.Length = 1 And KVP.Value.Length = 2 And KVP.Value.SubStr(0, 1) = BArt) Or (BArt.Length > 1 And KVP.Value.Length = 1 And KVP.Value.SubStr(0, 1) = BArt.SubStr(0, 1)) Or (BArt = "Z" And KVP.Value.SubStr(0, 1) = "Z") Or (BArt = "G1" And KVP.Value = "P") Then
                'akt Verfnummer am PATH ermitteln (die letzte)
                Dim from_array As String() = KVP.Key.Split("@")
                Dim BLink As String = from_array(0)
                arr_findGFrom = from_array(2)
                'wenn $from gesetzt, dann nach Datum filtern
                If (Not dtFrom = "" And dtFrom = arr_findGFrom) Or (verfnr <> "") Or dtFrom = "" Then
                  linkString = KVP.Value
                  BTitle = from_array(1)
                  'FinonVerfNr generieren oder updaten
                  BeschDChk = CRC32.getChkSum(KVP.Value & arr_findGFrom & BTitle)

                  vnummer = verfnr 'aus FinOnParams zB bei "vortext = gg"

                  If vnummer = "" Then
                    vnummer = BeschDChk
                  End If

                  Dim vfn_found As Boolean = False
                  If verfnr <> "" Then
                    vfn_found = True
                  ElseIf InStr(BTitle, SteuerText, vbTextCompare) > 0 And InStr(BTitle, Me.BeschArt, vbTextCompare) > 0 Then
                    vfn_found = True
                  End If

                  ' For G kinds, the link kind must also be one of FGM, GK, G1 or P, e.g. BArt "G"
                  ' rejects a "G2" link that the length rule let through.
                  If vnummer = BeschDChk And vfn_found AndAlso (Not BArt.StartsWith("G") Or (BArt.StartsWith("G") And InStr(",FGM,GK,G1,P,", "," & linkString & ",") > 0)) Then
                    If dtFrom = "" And verfnr = "" Then
                      ' For an unfiltered income tax search, titles naming "Sonderausgaben" are
                      ' never kept as the deferred candidate.
                      If SteuerText <> "Einkommensteuer" Or (SteuerText = "Einkommensteuer" And Not BTitle.Contains("Sonderausgaben")) Then
                        dbparam.Art = linkString
                        dbparam.logtext = BTitle
                        dbparam.elink = BLink
                        dbparam.cverfnr = BeschDChk
                        dbparam.bdat = arr_findGFrom
                      End If
                    Else
                      dbparamFound = True
                      'wenn im Protokolltask Zustellung mit Siegel ins Protokoll geschrieben wurde, wird das Info Dokument aus der Akte hierher kopiert, als privat 
                      If BLink.StartsWith("!") Then
                        Dim msg As String = "Dokument " & BLink.SubStr(1) & " " & linkString & "-" & BTitle & " vom " & arr_findGFrom & " zu " & fastnr & " kann nicht aus dem Steuerakt geholt werden – Kontrolle erforderlich!"
                        aufgabe2VMSpiegelMA(CStr(fastnr), msg)
                        CntBesch = 1
                      Else
                        CntBesch = BescheidzuDataboxPA(linkString, BTitle, BLink, BeschDChk, arr_findGFrom)
                      End If
                      Exit For
                    End If
                  End If
                End If
              End If
            Next

            ' Same deferred handling as in the K path: the last unfiltered match is fetched or
            ' reported.
            If Not IsNothing(dbparam.Art) Then
              'wenn im Protokolltask Zustellung mit Siegel ins Protokoll geschrieben wurde, wird das Info Dokument aus der Akte hierher kopiert, als privat 
              If dbparam.elink.StartsWith("!") Then
                Dim msg As String = "Dokument " & dbparam.elink.SubStr(1) & " " & dbparam.Art & "-" & dbparam.logtext & " vom " & dbparam.bdat & " zu " & fastnr & " kann nicht aus dem Steuerakt geholt werden – Kontrolle erforderlich!"
                aufgabe2VMSpiegelMA(CStr(fastnr), msg)
                CntBesch = 1
              Else
                doLogDbg("Bescheid (" & dbparam.Art & "," & dbparam.logtext & "," & dbparam.bdat & ") wird in die Databox p.a. gestellt...", "", "Debug", False)
                CntBesch = BescheidzuDataboxPA(dbparam.Art, dbparam.logtext, dbparam.elink, dbparam.cverfnr, dbparam.bdat)
              End If
              dbparamFound = True
            End If
          End If

          ' Logs out before the final status, whichever branch ran.
          finon_logout()

          If dbparamFound = False Then
            doLogDbg("Angeforderter Bescheid nicht im Steuerakt vorhanden.", "", "Debug", False)
          End If

          ' Only -1 gives an error status; 0 with nothing found still ends as success.
          If CntBesch = -1 Then 'bei error soll nicht bei downloads abgebrochen werden
            setTaskStatus(Me.TaskID, "FEHLER!", "Fehler bei Bescheidanforderung!", "Stop", "")
          Else
            setTaskStatus(Me.TaskID, "beendet", "FinOn Steueraktabfrage erfolgreich beendet.", "success", "")
          End If
        End If
      End If
    End If

    Return CntBesch
  End Function

#Region "Aufgaben"
  ''' <summary>
  ''' Logs msg and signs in to SOAP_NTCS, then looks up the staff member responsible for the tax
  ''' number in the configured area and creates a task with msg. Returns True once that lookup
  ''' succeeded and the create call was made. Returns False if login or lookup fails; logout happens
  ''' only after a successful login.
  ''' </summary>
  Public Function aufgabe2VMSpiegelMA(ByVal SteuerNr As String, msg As String) As Boolean
    '16.09.2021
    doLogDbg(msg, "", "Debug", False)

    If SOAP_NTCS.ntcs_login() Then
      If SOAP_NTCS.getMitarbeiter(SteuerNr, zu_vmspiegel_zu_mitarb_bereich, False) Then
        SOAP_NTCS.ntcs_createAufgabe(msg, zu_vollmachtsspiegel_aufgabe_kategorienr, 2, sys_aufgabe_erinnerungtage, "GR", 1, 500, "", zu_vollmachtsspiegel_aufgabe_dokkat, "", "", False)
        SOAP_NTCS.ntcs_logout()
        Return True
      Else
        SOAP_NTCS.ntcs_logout()
      End If
    End If
    Return False
  End Function

#End Region

#Region "ERV BE Typ herausfinden"

  ''' <summary>
  ''' Scans the extracted text page by page and returns the first match, checking "Eintragung"
  ''' before the correction-request phrases on each page. Pages without text are skipped, and "?"
  ''' comes back when no page matches or the PDF has no pages.
  ''' </summary>
  Public Function getERVBETyp(PDFfilename As String) As String

    Dim pdfTool As New pdftools
    Dim result As pdftools.pdftext
    result = pdfTool.getTEXTfromPDF(PDFfilename)

    If result.pagecount > 0 Then
      'Zustellnachweis immer die erste Seite
      For Each pagetext As String In result.pagetext
        If pagetext IsNot Nothing Then
          If pagetext.Contains("nachstehende Eintragung") Then
            Return "Eintragung"
          ElseIf pagetext.Contains("§ 17 Abs 1 FBG") Or pagetext.Contains("Verbesserungsauftrag") Or pagetext.Contains("folgende Verbesserungen") Or pagetext.Contains("MANGEL BEHEBEN") Then
            Return "Verbesserungsauftrag"
          End If
        End If
      Next
    End If
    Return "?"
  End Function

#End Region


End Class
