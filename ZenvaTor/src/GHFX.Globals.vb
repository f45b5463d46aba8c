Imports System.Data.OleDb
Imports System.Text.RegularExpressions

' Globals and helpers of Module GHFX: the settings getMainSettings (sqlapp.vb) fills, logging, conversions,
' dates, strings and the connection to the accounting server (NTCS).
Partial Module GHFX
    Public dbGHOST As sqlApp
    Public GhostLic As New GhostLicenceInfo
    Public crypt As New GHCrypt99

    Public sys_ds_autozp, sys_ds_edikte As String
    Public sys_creator_id As String = ""
    Public finon_ZustAdr_XML As Boolean

#Region "Settings (getMainSettings)"
    Public sys_debug, sys_NTCS_SOAPService_Watchdog, sys_debug_dummymode, sys_vquoteanm_override, sys_debug_html As Boolean
    Public sys_NTCS_Benutzer, sys_NTCS_Kennwort, sys_debug_fullstring, hide_finon_mitteilungen, sys_soapservice_mode, sys_NTCS_SOAP_Service As String
    Public sys_soapservice_port As Integer
    Public sys_message_port, sys_protokolle_timoutmins, sys_matching_prozentsatz, finon_abgabenkonto_monate As Double
    Public sys_matching_plz, sys_matching_autoskip, finon_abgabenkonto_abfrageoptimierung As Boolean
    Public finon_abgabenkonto_monate_max, finon_retry_berechtigung, sys_edikte_archiv_monate As Integer
    Public sys_export_delim As String
    Public finon_retry_bundesrechenzentrum, sys_retry_nointernet, sys_errorshowtop As Double
    Public sys_task_remove As Long
    Public sys_internetcheck, sys_autoupdate, sys_Anlage_Aufgabe, sys_Anlage_Frist, sys_VMSpiegel_refreshaftervm, finon_autoverbuchen,
        finon_automatische_Personifizierung, finon_Webservice, finon_BINFO_DataboxPA, finon_BINFO_DataboxPA_checkExisting,
        finon_csv_append, finon_infotext_verwenden, finon_autoverbuchen_islokal, finon_autoverbuchen_saldoupdate As Boolean
    Public finon_trennzeichen, finon_unklare_Buchung_FA, finon_finanzamtkonto, finon_gelder_unterwegs, finon_zahlung, finon_buchungskz,
        finon_gegenbuchkz, finon_dateiname, finon_valnenex5_verzeichnis, finon_valnenex_fibu_verzeichnis, finon_autoverbuchen_methode,
        finon_autoverbuchen_druckername, finon_autoverbuchen_verzeichnis As String
    Public finon_veranlagungsakt_scan_wdh, finon_autoverbuchen_delay As Double
    Public sys_update_notifyadmin, sys_ghostinfo_email, sys_email_absender, sys_smtp_user, sys_smtp_pass, sys_smtp_server, sys_smtp_port,
        sys_internet_proxy, sys_internet_proxy_ssl, sys_internet_ping, pdf_ownerpass, dok_basispfad, sys_steuernummer_format As String
    Public sys_databox_pa_task_tage, sys_steuerakt_nachkontrolle_tage As Integer
    Public sys_eMail_senden, sys_smtp_ssl As Boolean
    Public sys_internet_urlretrycount, sys_logdays As Double
    Public zu_uebertragungsantrag_dokument_dokkat, zu_vollmachtsspiegel_aufgabe_dokkat, zu_vollmachtsspiegel_aufgabe_kategorienr,
        zu_firmenbuch_aufgabe_kategorienr, zu_firmenbuch_aufgabe_dokkat As String
    Public zu_vmspiegel_zu_mitarb_bereich, zu_firmenbuch_zu_mitarb_bereich As Integer
    Public sys_firmenbuch_holen As Boolean
    Public sys_firmenbuch_historisch, sys_firmenbuch_benutzer, sys_firmenbuch_passwort As String
    Public zu_databox_frist_dokkat, zu_databox_abfrage_art, zu_databox_fristart, zu_databox_rueckfall_email As String
    Public zu_databox_zu_mitarb_bereich, zu_databox_zu_mitarb_bereich_p90, zu_databox_zu_mitarb_bereich_iSv As Integer
    Public zu_databox_rueckfall_immer, zu_databox_pruefung_abgeholt, zu_databox_begleitbriefe_abholen As Boolean
    Public zu_databox_archiv_tage, sys_frist_erinnerungtage As Double
    Public zu_WEBEKU_Login_BEN, zu_WEBEKU_Login_PIN, zu_WEBEKU_Login_Methode, zu_WEBEKU_aufgabe_kategorienr, zu_WEBEKU_dokkat,
        zu_WEBEKU_rueckfall_email, zu_WEBEKU_beitragskonto_workflow, zu_WEBEKU_beschaeftigtenstand_workflow As String
    Public zu_databox_zu_mitarb_bereich_VO, zu_WEBEKU_zu_mitarb_bereich, zu_WEBEKU_aufgabe_erinnerungtage, zu_WEBEKU_Zeitraum,
        zu_WEBEKU_beitragskonto_speicherdauer As Integer
    Public zu_WEBEKU_buchungen_beitragskonto As Boolean
    Public zu_databox_VO_dokkat, zu_databox_VO_frist_aufgabe, zu_databox_VO_fristart, zu_databox_VO_aufgabe_kategorienr,
        zu_databox_VO_rueckfall_email As String
    Public zu_databox_VO_aufgabe_erinnerungtage, zu_databox_VO_frist_erinnerungtage, finon_Ergaenzungsersuchen_ErfTage As Double
    Public finon_Ergaenzungsersuchen_Datum_Differenz, zu_databox_zu_mitarb_bereich_BEN As Integer
    Public zu_databox_BEN_dokkat, zu_databox_BEN_frist_aufgabe, zu_databox_BEN_fristart, zu_databox_BEN_aufgabe_kategorienr,
        zu_databox_BEN_rueckfall_email As String
    Public zu_databox_BEN_frist_erinnerungtage, zu_databox_BEN_aufgabe_erinnerungtage, sys_aufgabe_sollerledigung,
        sys_aufgabe_erinnerungtage As Double
    Public zu_edikte_aufgabe_kategorienr, zu_edikte_aufgabe_dokkat, zu_edikte_warnung_email, zu_vmspiegel_kanzlei_email,
        zu_firmencompass_rueckfall_email, sys_firmencompass_pageid, sys_firmenbuch_pageid, zu_protokolle_aufgabe_kategorienr,
        zu_protokolle_aufgabe_dokkat, zu_protokolle_rueckfall_email As String
    Public zu_edikte_zu_mitarb_bereich, zu_protokolle_zu_mitarb_bereich, zu_uebertragungsantrag_zu_mitarb_bereich,
        zu_zahlungsplan_zu_mitarb_bereich, zu_uebertragungsantrag_dokument_versandartnummer, zu_lohnzettel_zu_mitarb_bereich As Integer
    Public zu_edikte_ohne_plz, zu_protokolle_rueckfall_immer, zu_zahlungsplan_aufgabe_immer, zu_zahlungsplan_abgabenkonto_abrufen,
        zu_zahlungsplan_immer, zu_zahlungsplan_leer, zu_lohnzettel_rueckfall_immer, zu_databox_bescheid_bescheidinfonotiz As Boolean
    Public zu_zahlungsplan_aufgabe_kategorienr, zu_zahlungsplan_aufgabe_dokkat, zu_zahlungsplan_kanzlei_email, zu_zahlungsplan_email_betreff,
        zu_lohnzettel_aufgabe_kontrolle, zu_lohnzettel_aufgabe_kategorienr, zu_lohnzettel_aufgabe_dokkat, zu_lohnzettel_rueckfall_email As String
    Public zu_lohnzettel_aufgabe_erinnerungtage, sys_statusinfo_tasklistemax As Double
    Public finon_archivpfad, ghost_feature_licence, zu_StNr_rueckfall_email, sys_Warnungen_Aufgabe_MA As String
    Public sys_statusmail_fehler_tage, finon_databox_offsettage, sys_FinOnLogArchiv_Monate, zu_Firmencompass_Archiv_Tage As Integer
    Public finon_Zahlungsplandaten, finon_Rueckstandsaufgliederung, zu_databox_mitteilungen, finon_Autoverbuchen_Verbuchungsmarkierung_immer,
        sys_VMSpiegel_Aenderungsdetailinfo, ZP_Versandhinweis, finon_Autoverbuchen_Nullbuchungen As Boolean
    Public FirmenNr2ArchivNr, FirmenNr2FAStNr As ArrayList
    Public finon_Autoverbuchen_Startdatum_Modus, finon_Autoverbuchen_manuell_Start, zu_databox_bescheid_namensinfo, zu_databox_SOND_workflow,
        zu_databox_SOND_dokkat, zu_databox_SONST_workflow, zu_databox_SONST_dokkat, zu_databox_SONST_rueckfall_email, zu_zahlungsplan_workflow As String
    Public zu_databox_zu_mitarb_bereich_SOND, zu_databox_SOND_fristart, zu_databox_SOND_aufgabe_kategorienr, zu_databox_SOND_aufgabe_erinnerungtage,
        zu_databox_SOND_frist_erinnerungtage, zu_databox_zu_mitarb_bereich_SONST, zu_databox_SONST_fristart, zu_databox_SONST_aufgabe_kategorienr,
        zu_databox_SONST_aufgabe_erinnerungtage, zu_databox_SONST_frist_erinnerungtage As Integer
    Public zu_databox_zu_mitarb_bereich_WiEReG, zu_databox_WiEReG_fristart, zu_databox_WiEReG_aufgabe_erinnerungtage,
        zu_databox_WiEReG_frist_erinnerungtage, zu_databox_WiEReG_aufgabe_kategorienr As Integer
    Public zu_databox_WiEReG_rueckfall_email, zu_databox_WiEReG_dokkat, zu_databox_fbzustell_rueckfall_email, zu_databox_fbzustell_dokkat As String
    Public zu_databox_WiEReG_rueckfall_immer, zu_databox_fbzustell_abholung, zu_databox_fbzustell_rueckfall_immer, sys_Browser_Visible,
        zu_databox_fristtext As Boolean
    Public zu_databox_fbzustell_aufgabe_erinnerungtage, zu_databox_fbzustell_aufgabe_kategorienr, zu_databox_fbzustell_frist_erinnerungtage,
        zu_databox_fbzustell_fristart, zu_databox_zu_mitarb_bereich_fbzustell_eintragung, zu_databox_zu_mitarb_bereich_fbzustell_vbauftrag,
        finon_Startschirm_Benachrichtigung_Tage As Integer
#End Region

#Region "Log"
    Private logLock As New Object

    ' One line "HH:mm:ss<TAB>source<TAB>text" in <app>\log\<logname>_yyyyMMdd.log (004 reads the text from column 3).
    Private Sub writeLog(ByVal logname As String, ByVal src As String, ByVal msg As String)
        Try
            SyncLock logLock
                IO.Directory.CreateDirectory(getAppPath() & "\log")
                IO.File.AppendAllText(getAppPath() & "\log\" & logname & "_" & Format(Now, "yyyyMMdd") & ".log",
                    Format(Now, "HH:mm:ss") & vbTab & src & vbTab & msg & vbNewLine, Text.Encoding.GetEncoding("Windows-1252"))
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ' Written only while sys_debug is on, unless always is set.
    Public Sub doLogDbg(ByVal msg As String, Optional ByVal src As String = "", Optional ByVal logname As String = "Debug", Optional ByVal always As Boolean = False)
        If sys_debug Or always Then writeLog(logname, src, msg)
    End Sub

    ' Always written to the log and, unless fileonly is set (detail lines), to table errors as well.
    Public Sub doLogErr(ByVal msg As String, Optional ByVal src As String = "", Optional ByVal fileonly As Boolean = False, Optional ByVal logname As String = "Debug")
        writeLog(logname, src, msg)
        If fileonly OrElse dbGHOST Is Nothing OrElse String.IsNullOrEmpty(dbGHOST.connectionString) Then Exit Sub
        Try
            Using con As New OleDbConnection(dbGHOST.connectionString)
                con.Open()
                Using cmd As New OleDbCommand("insert into errors (dt,source,description) values(?,?,?);", con)
                    cmd.Parameters.AddWithValue("?", Now)
                    cmd.Parameters.AddWithValue("?", If(src, ""))
                    cmd.Parameters.AddWithValue("?", If(msg, ""))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            writeLog(logname, "Datenbank", "Exception:" & ex.Message)
        End Try
    End Sub

    ' Start messages go to the Start log whatever sys_debug says; toConsole also prints them.
    Public Sub doStartLog(ByVal msg As String, Optional ByVal toConsole As Boolean = False)
        writeLog("Start", "Start", msg)
        If toConsole Then Console.WriteLine(msg)
    End Sub
#End Region

#Region "Service"
    ' The folder of ZenvaTor.exe, without a trailing separator.
    Public Function getAppPath() As String
        Return IO.Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath)
    End Function

    ' active: TimerTasks_Elapsed starts a pass; timerOn: the timer of the service start (TimerTasks) runs.
    Public Sub enaTasks(ByVal active As Boolean, ByVal timerOn As Boolean)
        timerActive = active
        If TimerTasks IsNot Nothing Then TimerTasks.Enabled = timerOn
    End Sub

    Public Sub endGhost()
        doLogErr("VALNENEXGhost wird beendet.", "System", True)
        enaTasks(False, False)
        stopGhost()
        ' mono-service ends the service on SIGTERM: it runs OnStop and removes its lock file.
        If GhostService IsNot Nothing Then Process.Start("kill", CStr(Process.GetCurrentProcess().Id))
    End Sub

    Public Sub GhostStop()
        endGhost()
    End Sub

    ' Logs in (session header and Timeout are set by ntcs_login), reads the version and, unless it only restores
    ' the session after a reset of the proxy, the licences and the customer number.
    Public Function ConnectNTCS(ByVal reconnect As Boolean) As Boolean
        If Not ntcs_login() OrElse ntcs_getBaseInfos() <> 1 Then Return False
        If Not reconnect Then
            ntcs_getGhostLicDetails()
            ntcs_GetLicences()
            ntcs_getCustomerInfo(False)
        End If
        doLogDbg("NTCS verbunden (" & ntcs_NTCSVersion & ")", "BMDNTCSSOAP", "Debug", False)
        Return True
    End Function

    ' Start of the hourly update check: a random minute within the next hour, so installations do not all ask at once.
    Public Function calcUpdStartOffset() As Date
        Return Now.AddMinutes(New Random().Next(1, 60))
    End Function
#End Region

#Region "Conversions"
    Public Function dt2str(ByVal dt) As String
        Return "#" & Format(dt, "yyyy-MM-dd HH:mm:ss") & "#"
    End Function

    ' Time stamp for file names.
    Public Function dt2ts(ByVal dt) As String
        Return Format(dt, "yyyyMMdd_HHmmss")
    End Function

    Public Function isNumerisch(ByVal str As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(str) Then Return False
            Dim iavar As Double
            Return Double.TryParse(str, Globalization.NumberStyles.Number, Globalization.CultureInfo.CreateSpecificCulture("de-DE"), iavar)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function getInt(ByVal var As String, Optional def As Integer = 0) As Integer
        Try
            If isNumerisch(var) Then Return Convert.ToInt32(var, Globalization.CultureInfo.CreateSpecificCulture("de-DE"))
        Catch ex As Exception
        End Try
        Return def
    End Function

    Public Function getLong(ByVal var As String, Optional def As Long = 0) As Long
        Try
            If isNumerisch(var) Then Return Convert.ToInt64(var, Globalization.CultureInfo.CreateSpecificCulture("de-DE"))
        Catch ex As Exception
        End Try
        Return def
    End Function

    Public Function getDouble(ByVal var As String, Optional def As Double = 0) As Double
        Dim d As Double
        If Not String.IsNullOrWhiteSpace(var) AndAlso Double.TryParse(var, Globalization.NumberStyles.Number, Globalization.CultureInfo.CreateSpecificCulture("de-DE"), d) Then Return d
        Return def
    End Function

    Public Function n2s(ByVal dbv) As String
        If Convert.IsDBNull(dbv) Or IsNothing(dbv) Then Return ""
        Return dbv
    End Function

    Public Function nc2z(ByVal dbv)
        If Convert.IsDBNull(dbv) Then Return 0
        Return dbv
    End Function

    Public Function n2no(ByVal dbv)
        If Convert.IsDBNull(dbv) Then Return Nothing
        Return dbv
    End Function

    Public Function c2v(ByVal v) As Integer
        Return CInt(Val(n2s(v)))
    End Function

    Public Function toHex(ByVal xin) As String
        Return crypt.int2hex(xin)
    End Function

    Public Sub wait()
        System.Threading.Thread.Sleep(500)
    End Sub

    Public Sub waitsecs(ByVal secs)
        System.Threading.Thread.Sleep(CInt(secs) * 1000)
    End Sub

    ' False for an empty setting and for the marker getSetting stores for a missing one.
    Public Function isvalidSetting(ByVal v) As Boolean
        Return Trim(n2s(v)) <> "" And n2s(v) <> "[Bitte ausfüllen!]"
    End Function

    ' Amount text as shown by the portals ("-1.234,56 €") to "-1234,56"; "0" when it holds no digit.
    Public Function makeVal(ByVal s) As String
        Dim r = Regex.Replace(n2s(s), "[^0-9,\-]", "")
        Return If(Regex.IsMatch(r, "[0-9]"), r, "0")
    End Function

    Public Function getNumeric(ByVal s) As String
        Return Regex.Replace(n2s(s), "[^0-9]", "")
    End Function

    ' German number word (or digits) to a number, -1 when unknown.
    Public Function getIntfromWord(ByVal w) As Integer
        Dim s = LCase(Trim(n2s(w)))
        If isNumerisch(s) Then Return getInt(s, -1)
        Dim i = Array.IndexOf({"null", "eins", "zwei", "drei", "vier", "fünf", "sechs", "sieben", "acht", "neun", "zehn", "elf", "zwölf"}, s)
        If i < 0 AndAlso (s = "ein" Or s = "eine" Or s = "einer") Then i = 1
        Return i
    End Function
#End Region

#Region "Dates"
    ' German date text (dd.MM.yyyy[ HH:mm[:ss]], also yyyy-MM-dd); text that is no date ("", "0") gives the empty date.
    Public Function cDate2(ByVal s) As Date
        If TypeOf s Is Date Then Return s
        Date.TryParse(Trim(CStr(s)), Globalization.CultureInfo.CreateSpecificCulture("de-DE"), Globalization.DateTimeStyles.None, cDate2)
    End Function

    Public Function myCDate(ByVal s As String, ByVal fmt As String) As Date
        Return Date.ParseExact(Trim(s), fmt, Globalization.CultureInfo.InvariantCulture)
    End Function

    ' yyyyMMdd -> dd.MM.yyyy
    Public Function makerealdate(ByVal s) As String
        s = Trim(CStr(s))
        Return Mid(s, 7, 2) & "." & Mid(s, 5, 2) & "." & Left(s, 4)
    End Function

    ' dd.MM.yyyy -> yyyyMMdd
    Public Function makeDate(ByVal s) As String
        Return Format(cDate2(s), "yyyyMMdd")
    End Function

    ' ddMMyyyy -> yyyyMMdd
    Public Function revdat(ByVal s) As String
        s = Trim(CStr(s))
        Return Mid(s, 5, 4) & Mid(s, 3, 2) & Left(s, 2)
    End Function

    Public Function parseDate2String(ByVal s As String, ByVal fmt As String, ByVal def As String) As String
        Dim d As Date
        If Date.TryParse(Trim(n2s(s)), Globalization.CultureInfo.CreateSpecificCulture("de-DE"), Globalization.DateTimeStyles.AllowWhiteSpaces, d) Then Return Format(d, fmt)
        Return def
    End Function
#End Region

#Region "Tax numbers and firms"
    ' Tax office number and tax number as the 9 digits the code keeps (e.g. "12 345/6789" -> "123456789").
    Public Function fmtFAStNr(ByVal s) As String
        Dim r = getNumeric(s)
        If r <> "" And r.Length < 9 Then r = r.PadLeft(9, "0"c)
        Return r
    End Function

    Public Function checkStNr(ByVal s) As Boolean
        Return getNumeric(s).Length = 9
    End Function

    Public Function getFASTNRfromParams(ByVal Finanzamt, ByVal Steuernummer) As String
        Return getNumeric(Finanzamt).PadLeft(2, "0"c) & getNumeric(Steuernummer).PadLeft(7, "0"c)
    End Function

    ' Archive number set for the firm in zu_ArchivNr_FirmenNr, -1 when none.
    Public Function getArchivfromFirma(ByVal firma) As Long
        If FirmenNr2ArchivNr IsNot Nothing Then
            For Each fa As FirmaArchiv In FirmenNr2ArchivNr
                If fa.FirmenNr = getLong(firma, -1) Then Return fa.ArchivNr
            Next
        End If
        Return -1
    End Function

    ' Tax number set for the firm in zu_FAStNr_FirmenNr, Nothing when none.
    Public Function getFAStNrfromFirma(ByVal firma) As String
        If FirmenNr2FAStNr IsNot Nothing Then
            For Each ff As FirmaFAStNr In FirmenNr2FAStNr
                If ff.FirmenNr = getLong(firma, -1) Then Return ff.FAStNr
            Next
        End If
        Return Nothing
    End Function
#End Region

#Region "Strings"
    ' Shows only the last n characters, e.g. of a tax number in logs and file names ("xxxxxx789").
    Public Function hideLast(ByVal s As String, Optional ByVal n As Integer = 3) As String
        s = n2s(s)
        If Len(s) <= n Then Return s
        Return New String("x"c, Len(s) - n) & Right(s, n)
    End Function

    ' Masks the last n characters, e.g. of a login in the log.
    Public Function hideLastn(ByVal s As String, ByVal n As Integer) As String
        s = n2s(s)
        If Len(s) <= n Then Return New String("*"c, Len(s))
        Return Left(s, Len(s) - n) & New String("*"c, n)
    End Function

    ' Text for a quoted SQL literal: ' becomes ´ as in every fx and description the code stores.
    Public Function makesafestring(ByVal s) As String
        Return n2s(s).Replace("'", "´")
    End Function

    Public Function remBrk(ByVal s) As String
        Return n2s(s).Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
    End Function

    ' Task result lists "firma:count,firma:Fehler" kept short for the 255 characters of tasks.ausgabe.
    Public Function Fehler2Err(ByVal s) As String
        Return n2s(s).Replace("Fehler", "Err")
    End Function

    Public Function strInArray(ByVal s, ByVal arr) As Boolean
        Return Array.IndexOf(arr, s) >= 0
    End Function

    Public Function arrayItemInString(ByVal s, ByVal arr) As Boolean
        For Each a In arr
            If n2s(s).Contains(a) Then Return True
        Next
        Return False
    End Function

    ' True when s contains one of the items of the list (case does not matter).
    Public Function InStrings(ByVal s, ByVal list, Optional ByVal delim = ",") As Boolean
        For Each a As String In Split(list, delim)
            If a <> "" AndAlso InStr(n2s(s), a, CompareMethod.Text) > 0 Then Return True
        Next
        Return False
    End Function

    Public Function isInStr(ByVal list, ByVal s) As Boolean
        Return InStrings(s, list, ";")
    End Function

    ' Comma separated string without blanks, empty and repeated entries.
    Public Function cleanUpCSS(ByVal s, Optional ByVal delim = ",") As String
        Dim l As New List(Of String)
        For Each a As String In Split(n2s(s), delim)
            If Trim(a) <> "" And Not l.Contains(Trim(a)) Then l.Add(Trim(a))
        Next
        Return String.Join(CStr(delim), l)
    End Function

    ' Text between the first von and the next bis after it, "" when there is none.
    Public Function getRXStr(ByVal s As String, ByVal von As String, ByVal bis As String) As String
        s = n2s(s)
        Dim i = InStr(s, von)
        If i = 0 Then Return ""
        Dim j = InStr(i + Len(von), s, bis)
        If j = 0 Then Return ""
        Return Mid(s, i + Len(von), j - i - Len(von))
    End Function

    Public Function startUpper(ByVal s) As String
        s = n2s(s)
        If s = "" Then Return s
        Return UCase(Left(s, 1)) & Mid(s, 2)
    End Function

    ' Text of a table cell: entities decoded, tabs, line breaks and repeated blanks to one blank, trimmed.
    Public Function cleanString(ByVal s As String, Optional ByVal keepLines As Boolean = False) As String
        Dim r = Net.WebUtility.HtmlDecode(n2s(s)).Replace(ChrW(160), " ").Replace(vbTab, " ")
        If Not keepLines Then r = r.Replace(vbCr, " ").Replace(vbLf, " ")
        Return Regex.Replace(r, " {2,}", " ").Trim(" "c)
    End Function

    ' Joins base URL and page path without the doubled slash, leaving the one of "https://".
    Public Function remdblslash(ByVal s) As String
        Return Regex.Replace(n2s(s), "(?<!:)/{2,}", "/")
    End Function

    Public Function NE2NULL(ByVal s) As String
        If Trim(n2s(s)) = "" Then Return "NULL"
        Return "'" & Replace(n2s(s), "'", "''") & "'"
    End Function

    ' Replaces a placeholder like @@ZPDate@@ (case does not matter).
    Public Function repli(ByVal s, ByVal find, ByVal repl) As String
        If n2s(s) = "" Then Return ""
        Return Replace(n2s(s), find, n2s(repl), 1, -1, CompareMethod.Text)
    End Function

    ' Jet text columns take no empty string: "" becomes " ".
    Public Function empty2spc(ByVal s) As String
        If n2s(s) = "" Then Return " "
        Return s
    End Function

    Public Function cleanSCRIPT(ByVal html) As String
        Return Regex.Replace(n2s(html), "<script\b.*?</script\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function

    ' <br> to a line break and entities decoded; other tags stay.
    Public Function html2text(ByVal s) As String
        Return Net.WebUtility.HtmlDecode(Regex.Replace(n2s(s), "<br\s*/?>", vbCrLf, RegexOptions.IgnoreCase))
    End Function

    Public Function stripHTML(ByVal s) As String
        Return Regex.Replace(n2s(s), "<[^>]*>", "")
    End Function

    Public Function StripTags(ByVal s) As String
        Return stripHTML(s)
    End Function

    ' Characters beyond ASCII as numeric entities, so the page reads the same in any encoding.
    Public Function text2html(ByVal s) As String
        Dim sb As New Text.StringBuilder
        For Each c As Char In n2s(s)
            If AscW(c) > 127 Then sb.Append("&#" & AscW(c) & ";") Else sb.Append(c)
        Next
        Return sb.ToString
    End Function

    ' Cell content without leading and trailing <br>.
    Public Function deBRTrim(ByVal s) As String
        Return Regex.Replace(n2s(s), "^(\s*<br\s*/?>)+|(<br\s*/?>\s*)+$", "", RegexOptions.IgnoreCase).Trim
    End Function

    Public Function br2co(ByVal s) As String
        Return Regex.Replace(n2s(s), "<br\s*/?>", ",", RegexOptions.IgnoreCase)
    End Function

    ' "https://host/path" -> "https://host"
    Public Function getDomain(ByVal url) As String
        Return New Uri(n2s(url)).GetLeftPart(UriPartial.Authority)
    End Function

    ' Value of a query parameter of a link, "" when it has none.
    Public Function getLinkParam(ByVal url As String, ByVal name As String) As String
        Dim q = n2s(url).Replace("&amp;", "&")
        If q.Contains("?") Then q = q.Substring(q.IndexOf("?") + 1)
        For Each p As String In q.Split("&"c)
            Dim kv = p.Split("="c)
            If kv.Length > 1 AndAlso LCase(kv(0)) = LCase(name) Then Return Uri.UnescapeDataString(kv(1))
        Next
        Return ""
    End Function
#End Region
End Module
