' Runs the FinanzOnline protocol analysis task and builds the status report for the task system.
' start_Protokollanalyse fetches protocol entries through a short NTCS login. It turns accepted
' filings into DataBox tasks and error protocols into NTCS tasks or mails. It marks the entries as
' read only when every inner login succeeded. getTaskList renders the tasks and errors tables of
' dbGHOST as HTML, start_GhostStatus mails that HTML, and getTaskCount returns recent
' FinOnTaskCount error rows as a semicolon string; task state and progress are reported through
' setTaskStatus and updateTaskProgressVal keyed by TaskID.
Imports System.Data.OleDb
Imports mshtml
Imports System.Web
Imports System.Web.Mail

Partial Module TaskFX

    ''' <summary>
    ''' Handles all fetched entries in one pass, opening an NTCS session only around each remote
    ''' call (fetch, task creation, mark-as-read) and closing it right after; quelle is passed
    ''' unchanged to every queued DataBox task.
    ''' </summary>
    Public Sub start_Protokollanalyse(TaskID As String, quelle As String)

        Dim Protokolle() As BMDNTCSSOAP.TBMDGhostFinOnDBXEntry
        Dim AnzProt
        Dim i

        setTaskStatus(TaskID, "läuft", "Protokolle werden analysiert...", "run")

        If ntcs_login() Then
            ' The list is fetched in its own session; a Nothing result is split by ntcsTimeout
            ' into a timeout or an empty mailbox, and both end the task as stopped without marking
            ' anything read.
            Protokolle = ntcs_GhostDBXListEntries()
            ntcs_logout()

            'Protokolle auswerten
            If IsNothing(Protokolle) Then
                If ntcsTimeout Then
                    setTaskStatus(TaskID, "beendet", "Timeout beim Abrufen der Protokolle.", "stop")
                Else
                    setTaskStatus(TaskID, "beendet", "Keine neuen Protokolle vorhanden.", "stop")
                End If
                Return
            End If

            updateTaskProgressVal(TaskID, 0)
            AnzProt = Protokolle.Length
            i = 0
            ' Becomes True for any entry of type 0/1 with status 1 or type 2 with status 0, even
            ' when that entry is skipped later; it stays False only if none matched, which
            ' triggers the debug note after the loop.
            Dim prot_satz_nr As Object = False
            Dim f As New FinOn
            ' Set when the login for an error protocol fails; the remaining entries are still
            ' handled, but the final mark-as-read call is then suppressed.
            Dim loginFehler As Boolean = False

            For Each pEntry As BMDNTCSSOAP.TBMDGhostFinOnDBXEntry In Protokolle

                '#1 Progress
                i += 1
                ' Percentage of entries handled so far, e.g. entry 3 of 12 gives 25.
                updateTaskProgressVal(TaskID, (i / AnzProt) * 100)
                setTaskStatus(TaskID, "läuft", "Protokolle werden analysiert (" & i & "/" & AnzProt & ")...", "run")
                ' With sys_debug_html each raw entry XML is written to a file named by task,
                ' position in the list and package number.
                If sys_debug_html Then saveDoc(pEntry.XMLString, getAppPath() & "\log\p_" & TaskID & "_" & i & "_" & pEntry.PaketLfdNr & ".xml")

                'Protokoll Basis-Debug Info
                doLogDbg("Protokolle #" & i & " (LfdNr:" & pEntry.PaketLfdNr & "),Status: " & pEntry.Einreichstatus & ",PArt: " & pEntry.PaketProtokollart)

                'Protokollart 0 und 1 (UVA, Jahreserklärung, L1)
                If (pEntry.PaketProtokollart = 0 Or pEntry.PaketProtokollart = 1) And pEntry.Einreichstatus = 1 Then
                    prot_satz_nr = True

                    If finon_BINFO_DataboxPA Then
                        doLogDbg("Protokollart " & pEntry.PaketProtokollart & " (ErklNr " & pEntry.ErklNr & ") gefunden. BINFO Databox PA gesetzt -> wird deshalb übersprungen...")
                    Else
                        doLogDbg("Protokollart " & pEntry.PaketProtokollart & " (ErklNr " & pEntry.ErklNr & ") gefunden und Analyse ausgelöst...")

                        Dim uvaFaStNr As String = getFASTNRfromParams(pEntry.Finanzamt, pEntry.Steuernummer)
                        Dim uvaJahr As Object = pEntry.ErklJahr 'Anmeldungszeitraum Jahr
                        ' f is shared by the whole loop, so its firm is reset from each entry
                        ' before isZustVM is asked.
                        f.finon_firma = pEntry.FirmenNr.ToString

                        'Erklärungsnummer checken
                        Dim uvaSt As Object = xlateErklNr(pEntry.ErklNr) 'Erklärungsnummer

                        ' Translated codes starting with A, G, '-' or NI are never queued; every
                        ' other code goes on to the responsibility check.
                        If Left(uvaSt, 1) <> "A" And Left(uvaSt, 1) <> "G" And Left(uvaSt, 1) <> "-" And Left(uvaSt, 2) <> "NI" Then
                            'prüfen, ob für Steuernummer / Firma die Zugriff auf bestimmte Vtana möglich ist
                            If (Not f.isZustVM(uvaFaStNr)) <> 0 Then
                                doLogDbg("Treffer zu " & uvaFaStNr & "," & uvaJahr.ToString & "," & uvaSt & "," & pEntry.FirmenNr)
                                Task_new_DataBoxPASteuerAkt(uvaFaStNr, pEntry.FirmenNr, uvaJahr, uvaSt, "", "", "", quelle)
                            Else
                                doLogDbg("kein Treffer (ZustVm vorhanden) zu " & uvaFaStNr & "," & uvaJahr.ToString & "," & uvaSt & "," & pEntry.FirmenNr)
                            End If
                        End If

                    End If

                    '####################################################################
                    'Protokollart 2 - Fehlermeldung zu allen Protokollart und Status 0 !
                    '####################################################################
                ElseIf pEntry.PaketProtokollart = 2 And pEntry.Einreichstatus = 0 Then
                    prot_satz_nr = True
                    doLogDbg("Protokollart 2 gefunden und Analyse ausgelöst...")
                    Dim uvaFaStNr As String = getFASTNRfromParams(pEntry.Finanzamt, pEntry.Steuernummer)
                    Dim uvaJahr As Object = pEntry.ErklJahr
                    f.finon_firma = pEntry.FirmenNr.ToString

                    Dim FehlerText As Object
                    Dim FehlerTextPlain As Object

                    ' The error text is picked from the entry XML by its SatzNr; the plain version
                    ' feeds the mail, and the same text goes into the HTML for the PDF.
                    FehlerText = getXMLFehltext(pEntry.XMLString, pEntry.SatzNr)
                    FehlerTextPlain = "FaStNr: " & uvaFaStNr & vbCrLf & "Fehlertext: " & FehlerText


                    ' Entries whose FaStNr fails checkStNr get no PDF, task or mail; only their
                    ' XML is logged, and they still count as relevant.
                    If checkStNr(uvaFaStNr) Then

                        Dim MyPDF As New PDF
                        Dim tf As Object
                        Dim fc As Object
                        ' The path depends only on the tax number, so two error protocols for the
                        ' same FaStNr in one run write to the same file.
                        tf = dok_basispfad & "\temp\protokolle\p" & uvaFaStNr & ".pdf"
                        checkDir(tf)
                        ' The pre block keeps the line breaks of the error text in the rendered
                        ' PDF.
                        fc = "<html><body style='margin:30pt'><pre><u>FaStNr</u>: " & uvaFaStNr & "<br><br><u>Fehlertext</u>:<br>" & FehlerText & "</pre></body></html>"
                        FehlerTextPlain = "FaStNr: " & uvaFaStNr & vbCrLf & "Fehlertext: " & FehlerText

                        MyPDF.setTitleSubject("Protokolldetails " & uvaFaStNr)
                        MyPDF.ConvertHtmlToFile(fc, "", tf)

                        ' A fresh session is needed per error entry because the fetch session was
                        ' already closed.
                        If ntcs_login() Then

                            Dim xSuchMA As Object = getMitarbeiter(uvaFaStNr, zu_protokolle_zu_mitarb_bereich, False)
                            ' Without an employee and without a fallback address the task status
                            ' is set to error, but the loop continues with the next entry.
                            If xSuchMA = False And zu_protokolle_rueckfall_email = "" Then
                                setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop")
                            ElseIf zu_protokolle_rueckfall_email <> "" Or xSuchMA = True Then
                                If xSuchMA = True Then
                                    ntcs_createAufgabe("Achtung: Bei der Eingabe in FinanzOnline sind Fehler aufgetreten. Details siehe angefügtes Dokument.", zu_protokolle_aufgabe_kategorienr, 2, sys_aufgabe_erinnerungtage, "FA", 1, 500, tf, zu_protokolle_aufgabe_dokkat, "", "", False)
                                End If

                                ' Mail goes out when a fallback address is configured and either
                                ' zu_protokolle_rueckfall_immer is set or no employee was found;
                                ' e.g. employee found and immer False gives only the NTCS task,
                                ' employee missing gives only the mail.
                                If zu_protokolle_rueckfall_email <> "" And (zu_protokolle_rueckfall_immer = True Or xSuchMA = False) Then
                                    Dim mailadresse As String = getStNreMail(uvaFaStNr)
                                    ' A tax-number-specific address wins; the configured fallback
                                    ' is used only when getStNreMail returns empty.
                                    If (mailadresse = "") Then
                                        mailadresse = zu_protokolle_rueckfall_email
                                    End If
                                    sendMail(mailadresse, "Achtung: Bei der Eingabe in FinanzOnline sind Fehler aufgetreten. Details siehe angefügtes Dokument.", FehlerTextPlain)
                                End If
                            End If
                            ntcs_logout()
                        Else
                            loginFehler = True
                        End If
                    Else
                        doLogErr("Protokoll (LfdNr:" & pEntry.PaketLfdNr & ") wird nicht verarbeitet, da die Steuernummer {" & uvaFaStNr & "} ungültig ist oder fehlt!", "Protokolle")
                        doLogDbg(pEntry.XMLString)
                    End If

                    ' debug: test on eigener adresse sys_debug_fullstring=test
                ElseIf sys_debug_fullstring.IndexOf("TEST", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    ' Reached only for entries that matched neither branch above and only when
                    ' sys_debug_fullstring contains TEST in any case; such entries mentioning
                    ' FIRMENBUCH, BESCHLUSS or GERICHT are mailed in full to the DataBox fallback
                    ' address when that setting is valid.
                    If pEntry.XMLString.ToUpper.Contains("FIRMENBUCH") Or pEntry.XMLString.ToUpper.Contains("BESCHLUSS") Or pEntry.XMLString.ToUpper.Contains("GERICHT") Then
                        If isvalidSetting(zu_databox_rueckfall_email) Then
                            sendMail(getFirmaEMailStr(zu_databox_rueckfall_email), "VALNENEXGhost hat ein Protokoll mit Firmenbuchbeschluss gefunden.", "Protokoll XML: " & vbCrLf & pEntry.XMLString)
                        End If
                    End If

                End If

            Next

            If prot_satz_nr = False Then doLogDbg("Kein Protokoll bezgl. UVA, JAHRESERKL oder L1 vorhanden.", "Protokolle")

            ' Runs only after every entry has been handled, and only if every login succeeded.
            If loginFehler Then
                doLogErr("NTCS Login fehlgeschlagen, Protokolle werden nicht als gelesen markiert.", "Protokolle")
            ElseIf ntcs_login() Then
                ' All entries are marked read in one call in a new session; if that login fails
                ' they stay unread.
                ntcs_GhostDBXmarkasread()
                ntcs_logout()
            End If

        Else
            ' Only a failure of the first login ends the task as an error; later login failures
            ' are handled per entry.
            setTaskStatus(TaskID, "ERROR!", "NTCS Login fehlgeschlagen!", "stop")
            Return
        End If

        ' Every path that reaches this point ends as success, overwriting any per-entry error
        ' status set inside the loop.
        updateTaskProgressVal(TaskID, 100)
        setTaskStatus(TaskID, "beendet", "Protokolle erfolgreich analysiert.", "success")
    End Sub

    ''' <summary>
    ''' Returns one 'yyyyMMddHHmmss;first;second;@' group per FinOnTaskCount error row, highest id
    ''' first; an empty string means no rows or an exception.
    ''' </summary>
    Public Function getTaskCount() As String

        Dim r As String = ""

        Try
            Using SQLcon As New OleDbConnection(dbGHOST.connectionString)
                SQLcon.Open()

                ' Now.Date minus 2 hours is 22:00 of the previous day, so at 09:15 the window
                ' starts 22:00 the evening before and covers about 11 hours.
                Using sqlCmd As OleDb.OleDbCommand = New OleDb.OleDbCommand("select dt,description from errors where(source='FinOnTaskCount' and dt>=" & dt2str(DateAdd(DateInterval.Hour, -2, Now.Date)) & ") order by id DESC;", SQLcon)
                    Using SqlReader As OleDbDataReader = sqlCmd.ExecuteReader()
                        While SqlReader.Read()

                            Dim x As String()
                            ' Only the first two colon parts are used, so 'a:b:c' yields a;b; a
                            ' description without a colon has no x(1), and the exception ends
                            ' reading with the rows built so far returned.
                            x = SqlReader.Item("description").ToString.Split(":")

                            r &= Format(SqlReader.Item("dt"), "yyyyMMddHHmmss") & ";"
                            r &= x(0) & ";"
                            r &= x(1) & ";"
                            r &= "@" 'EOL

                        End While
                    End Using
                End Using

            End Using

        Catch ex As Exception
            doLogErr("Exception:" & ex.Message)
        End Try

        Return r

    End Function

    ''' <summary>
    ''' Builds the HTML status page: task table, old open DataBox tasks, last errors and, for mail,
    ''' missing FinOn permissions; with no declared type it returns Object, and on an exception the
    ''' HTML built so far is returned.
    ''' </summary>
    Public Function getTaskList(Optional priosort As Boolean = False, Optional foreMail As Boolean = False)

        Dim r As String = ""

        Try

            r &= "<table width='100%'>"

            r &= "<tr>"
            r &= "<td><b>Status</b></td>"
            r &= "<td><b>Startzeit</b></td>"
            r &= "<td><b>Wiederholung</b></td>"
            r &= "<td><b>Aufgabe</b></td>"
            r &= "<td><b>Info</b></td>"
            r &= "</tr>"

            ' The row limit is sys_statusinfo_tasklistemax, or 20 with priosort; rows past it are
            ' counted but not rendered.
            Dim i As Integer = sys_statusinfo_tasklistemax
            Dim tc As Integer = 0
            Dim sql As String
            If priosort = False Then
                sql = "select * from tasks order by closedat asc,start asc;"
            Else
                i = 20
                ' Left(fx,23) matches exactly 'start_finon_dbxpastakt;', so those tasks sort after
                ' all others, then by closedat and start.
                sql = "select * from tasks order by IIF(Left(fx,23)='start_finon_dbxpastakt;',1,0) asc,closedat asc,start asc;"
            End If

            Dim ds As DataSet = dbGHOST.getDS(sql)
            If Not ds Is Nothing Then

                For Each rws As DataRow In ds.Tables(0).Rows

                    tc = tc + 1

                    If tc <= i Then

                        Dim irv As Object = ""
                        ' Repeat is in hours: 0, 1, 24 and 168 get labels; any other value leaves
                        ' the column empty.
                        Select Case rws.Item("repeat")
                            Case 0
                                irv = "einmalig"
                            Case 1
                                irv = "stündlich"
                            Case 24
                                irv = "täglich"
                            Case 24 * 7
                                irv = "wöchentlich"
                        End Select

                        r &= "<tr>"
                        r &= "<td>" & rws.Item("state") & "</td>"
                        r &= "<td>" & Format(rws.Item("start"), "dd.MM.yyyy HH:mm") & "</td>"
                        r &= "<td>" & irv & "</td>"
                        r &= "<td>" & rws.Item("aufgabe") & "</td>"
                        r &= "<td>" & rws.Item("ausgabe") & "</td>"
                        r &= "</tr>"

                    End If

                Next
            End If

            Dim imm As Object = ""
            ' The heading is prepended only now because the total is known after the loop, e.g. 35
            ' tasks with limit 20 shows '20 von 35'.
            If tc > i Then
                imm = i & " von " & tc
            Else
                imm = tc
            End If

            r = "<u>Die aktuelle Taskliste (" & imm & ")</u>:<br>" & r

            r &= "</table><br><br>"

            ' Lists open DataBox p.a. tasks whose first start lies at least
            ' sys_databox_pa_task_tage days back; a value of 0 or less disables the section.
            If sys_databox_pa_task_tage > 0 Then

                Dim paTaskCount As Object = 0
                Dim ds1 As DataSet = dbGHOST.getDS("select orgstart,start,aufgabe from tasks where (fx like 'start_finon_dbxpastakt%' and orgstart<=" & dt2str(DateAdd(DateInterval.Day, -sys_databox_pa_task_tage, Now)) & " and closedat Is Null) order by orgstart asc;")
                If Not ds1 Is Nothing Then
                    For Each rws As DataRow In ds1.Tables(0).Rows

                        paTaskCount = paTaskCount + 1
                        ' Heading and table start are written only with the first row and closed
                        ' below only if a row existed, so no empty table is emitted.
                        If paTaskCount = 1 Then
                            r &= "<u>nicht erfolgreiche Databox p.a. Tasks (gestartet vor mind. " & sys_databox_pa_task_tage & " Tagen)</u>:<br>"
                            r &= "<table width='100%'>"
                            r &= "<tr>"
                            r &= "<td><b>Erst.Start</b></td>"
                            r &= "<td><b>Startzeit</b></td>"
                            r &= "<td><b>Aufgabe</b></td>"
                            r &= "</tr>"
                        End If

                        r &= "<tr>"
                        r &= "<td>" & Format(rws.Item("orgstart"), "dd.MM.yyyy HH:mm") & "</td>"
                        r &= "<td>" & Format(rws.Item("start"), "dd.MM.yyyy HH:mm") & "</td>"
                        r &= "<td>" & rws.Item("aufgabe") & "</td>"
                        r &= "</tr>"

                    Next

                End If

                If paTaskCount > 0 Then
                    r &= "</table><br><br>"
                End If

            End If

            r &= "<u>Die letzten 20 Fehler in den vergangenen " & sys_statusmail_fehler_tage.ToString & " Tage</u>:<br>"
            r &= "<table width='100%'>"
            r &= "<tr>"
            r &= "<td><b>Zeitpunkt</b></td>"
            r &= "<td><b>Quelle</b></td>"
            r &= "<td><b>Beschreibung</b></td>"
            r &= "</tr>"

            Dim fb As String = ""
            ' The day window applies only for mail; without foreMail the last 20 errors of any age
            ' are listed, and FinOnTaskCount rows are always excluded.
            If foreMail Then
                fb = " and dt>=" & dt2str(DateAdd(DateInterval.Day, -sys_statusmail_fehler_tage, Now.Date))
            End If
            Dim ds2 As DataSet = dbGHOST.getDS("select TOP 20 dt,source,description from errors where(source<>'FinOnTaskCount' " & fb & ") order by id DESC;")
            If Not ds2 Is Nothing Then
                For Each rws2 As DataRow In ds2.Tables(0).Rows
                    r &= "<tr>"
                    r &= "<td>" & Format(rws2.Item("dt"), "dd.MM.yyyy HH:mm:ss") & "</td>"
                    r &= "<td>" & rws2.Item("source") & "</td>"
                    r &= "<td>" & rws2.Item("description") & "</td>"
                    r &= "</tr>"
                Next
            End If

            If foreMail = True Then

                Dim berechtigungZeilen As String = ""

                ' The window starts at midnight of the previous day, so it covers 24 hours plus
                ' today so far.
                Dim ds3 As DataSet = dbGHOST.getDS("select dt,description from errors where(dt>=" & dt2str(DateAdd(DateInterval.Hour, -24, Now.Date)) & " and source='FinOn[output401Error]') order by dt DESC;")
                If Not ds3 Is Nothing Then
                    For Each rws9 As DataRow In ds3.Tables(0).Rows
                        Dim rwsd As String = rws9.Item("description")
                        berechtigungZeilen &= "<tr>"
                        berechtigungZeilen &= "<td>" & Format(rws9.Item("dt"), "dd.MM.yyyy HH:mm:ss") & "</td>"
                        ' The user name is taken between braces, the page between ´ marks of the
                        ' description.
                        berechtigungZeilen &= "<td>" & getRXStr(rwsd, "{", "}") & "</td>"
                        berechtigungZeilen &= "<td>" & getRXStr(rwsd, "´", "´") & "</td>"
                        berechtigungZeilen &= "</tr>"
                    Next
                End If

                If berechtigungZeilen <> "" Then
                    ' The errors table is closed here before the permissions table opens; the
                    ' final </table> then closes whichever table came last.
                    r &= "</table><br><br>"
                    r &= "<u>Fehlende FinOn-Benutzerberechtigungen in den vergangenen 24 Stunden</u>:<br>"
                    r &= "<table width='100%'>"
                    r &= "<tr>"
                    r &= "<td><b>Zeitpunkt</b></td>"
                    r &= "<td><b>Benutzer</b></td>"
                    r &= "<td><b>Seite</b></td>"
                    r &= "</tr>"
                    r &= berechtigungZeilen
                End If

            End If

            r &= "</table>"

        Catch ex As Exception
            doLogErr("Exception:" & ex.Message)
        End Try

        Return r

    End Function

    ''' <summary>
    ''' Mails the getTaskList report with foreMail set, so errors are limited to
    ''' sys_statusmail_fehler_tage days and the permissions section is included.
    ''' </summary>
    Public Sub start_GhostStatus(TaskID)

        Dim toEmail As String = getFirmaEMailStr(sys_ghostinfo_email, "")
        ' A recipient without '@' counts as missing and ends the task as stopped without sending.
        If toEmail.Contains("@") = False Then
            doLogErr("Keine Info eMail eingetragen!")
            setTaskStatus(TaskID, "beendet", "Info eMail fehlt!", "stop")
            Return
        End If

        setTaskStatus(TaskID, "läuft", "Sende Statusinfo an " & toEmail, "run")

        Dim msg As Object = getTaskList(, True)
        msg &= "<br>"

        sendMail(toEmail, "Statusinfo", msg, , True)
        setTaskStatus(TaskID, "beendet", "Statusinfo gesendet.", "success")

    End Sub


End Module
