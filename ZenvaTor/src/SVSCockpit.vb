' Runs a batch job that drives a USPSVS session to query clients and fetch their documents,
' archives the files through SOAP_NTCS and records progress in database tables. SVSCockpit_init
' checks preconditions, builds the one module-level SVS session, runs its initialization and turns
' its own task row into the first subtask; each SVSCockpit_teiltask run then handles one slice of
' open clients and either reschedules that same row or writes the final report and discards the
' session. Module fields carry counters between these runs, so init must come first in the same
' process. SVSCockpit_processDocuments later retries files whose archiving failed.
Imports System.IO
Imports System.Threading
Imports VALNENEXGhost

Public Module SVSCockpit

    ''' <summary>
    ''' The one session object shared by every entry point. It is Nothing when no run is active:
    ''' SVSCockpit_init creates it, and a successful SVSCockpit_BrowserClose, SVSCockpit_exit or the
    ''' final subtask set it back to Nothing. SVSCockpit_teiltask refuses to run while it is
    ''' Nothing, so subtasks only work in the process that ran init.
    ''' </summary>
    Dim SVS As USPSVS = Nothing
    Public BereitsGeholteDokumente As String = ""
    ''' <summary>
    ''' "*" starts the first subtask at once; otherwise an "HH:mm" or "HHhmm" time today is used,
    ''' and any other text falls back to the current time (see SVSCockpit_init).
    ''' </summary>
    Public SVS_TaskStart_Time As String = String.Empty
    Public SVS_DokKat As String
    Public SVS_Notification_eMail As String
    Public SVS_Quartal_Variante As String
    Public SVS_OrganisationsID As String
    ''' <summary>
    ''' Number of clients per subtask. It is the divisor for TeilTaskTotal and for the
    ''' remaining-subtask estimate, and it sets the leftover absorption limit in
    ''' SVSCockpit_teiltask, so it has to be a positive number.
    ''' </summary>
    Public SVS_SubTasks_Klientenanzahl As Integer
    ''' <summary>
    ''' Minutes between the end of one subtask and the scheduled start of the next one.
    ''' </summary>
    Public SVS_SubTasks_Gap As Integer
    ''' <summary>
    ''' Given in minutes; SVSCockpit_init multiplies by 60 * 1000 to get the browser's millisecond
    ''' value.
    ''' </summary>
    Public SVS_SignaturTimeout As Integer
    ''' <summary>
    ''' Given in seconds; SVSCockpit_init multiplies by 1000 to get the browser's millisecond value.
    ''' </summary>
    Public SVS_BasisTimeout As Integer
    Public SVS_Kategorie_Nr As Integer
    ''' <summary>
    ''' Runtime threshold in minutes; a final run longer than this always produces a report task or
    ''' mail, even for a single clean client.
    ''' </summary>
    Public SVS_Aufgabe_ab_Laufzeit As Integer
    Public SVS_Autoanmeldung As Boolean
    ''' <summary>
    ''' Interval in hours between interim reports while subtasks remain; 0 turns interim reports
    ''' off.
    ''' </summary>
    Public SVS_ZwischenAufgabe_Stunden As Integer = 0

    ''' <summary>
    ''' Set when init finishes and each time an interim report is made; the hour difference to now
    ''' is compared with SVS_ZwischenAufgabe_Stunden.
    ''' </summary>
    Private LastZwischenAufgabe As Date


    ''' <summary>
    ''' Planned number of subtasks, computed in init as ceiling(open clients / clients per subtask).
    ''' A subtask that absorbs a few leftover clients lowers it by one, and that changes which
    ''' subtask counts as final.
    ''' </summary>
    Private TeilTaskTotal As Integer = 0
    ''' <summary>
    ''' One-based index of the running subtask; init sets it to 1, and each rescheduling raises it
    ''' by one. Several steps run only when it is 1.
    ''' </summary>
    Private TeilTaskCurrent As Integer = 0
    ''' <summary>
    ''' Open client count at init after duplicate removal; used as the total in interim reports.
    ''' </summary>
    Private GesamtAbfrageKlienten As Integer = 0
    ''' <summary>
    ''' Sum of the clients loaded by all subtasks; the final report is forced when it exceeds 1.
    ''' </summary>
    Private AbgefragteKlienten As Integer = 0
    ''' <summary>
    ''' Open client count, set at init and refreshed from the database at the end of each subtask;
    ''' the next subtask uses it to decide on leftover absorption.
    ''' </summary>
    Private VerbleibendeKlienten As Integer = 0
    ''' <summary>
    ''' Documents successfully archived during this run, reported in the interim and final texts.
    ''' </summary>
    Private TotalDocs As Integer = 0
    ''' <summary>
    ''' Set when init finishes; the interim runtime estimate measures from it, and the final subtask
    ''' resets it.
    ''' </summary>
    Private StartZeitpunkt As Date = Nothing

    Public Class SVSJahresBuchungen
        Public Buchungen As List(Of SVSKontenBuchung)
        Public Salden As List(Of SVSKontenSaldo)
    End Class

    Public Class SVSKontenBuchung
        Public Kategorie As String
        Public Buchungstext As String
        Public Betrag As Double
    End Class

    Public Class SVSKontenSaldo
        Public Buchungstext As String
        Public Betrag As Double
        Public Datum As Date
    End Class

    ''' <summary>
    ''' One row of SVSTaskKlienten as read by loadKlienten. SVNR matches results back to clients,
    ''' and the PER_ values are set on SOAP_NTCS before that client's documents are archived.
    ''' </summary>
    Public Class SVSKlient
        Public SVNR As String
        Public PER_FIRMENNR As Long
        Public PER_PERSONENID As String
        Public OrganisationsID As String
    End Class

    ''' <summary>
    ''' Filled from one SVSTask row by loadSettings. AnmeldeSVNRListe and KlientenAusschlussListe
    ''' are semicolon-separated SVNR strings that SVSCockpit_teiltask splits; KlientenListe is not
    ''' filled by the shown code.
    ''' </summary>
    Public Class SVSSettings
        Public IDAutBenutzernameCrypt As String
        Public IDAutPasswortCrypt As String
        Public USPTeilnehmer As String
        Public USPBenutzer As String
        Public OrganisationsID As String
        Public Jahr As Integer = 0
        Public AnzVorjahre As Integer = 0
        Public Quartal As Integer = 0
        Public BeitragsvorschreibungPDFaktuell As Boolean = False
        Public AntraegePDF As Boolean = False
        Public BeitragsvorschreibungenPDF As Boolean = False
        Public JahreskontenPDF As Boolean = False
        Public BescheinigungenPDF As Boolean = False
        Public ErfassteKlientenHolen As Boolean = False
        Public AnmeldeSVNRListe As String
        Public KlientenListe() As SVSKlient
        Public KlientenAusschlussListe As String
        Public NTCS_Benutzer As String
        Public FirmennummerMA As Long
        Public PersonenIDMA As String
        Public BenutzerEMail As String
        Public ZUS_MIT_FIRMENNR As Long
        Public ZUS_MITARBEITERID As String
    End Class

    ''' <summary>
    ''' Masks the part before the first comma by replacing every second character with "*" and keeps
    ''' the comma and what follows unchanged; for example, "1234,56" becomes "1*3*,56" and "12"
    ''' becomes "1*". Null or empty input comes back as it is.
    ''' </summary>
    Public Function MaskEuro(myvalin As String) As String
        If String.IsNullOrEmpty(myvalin) Then Return myvalin

        Dim centStr As String
        Dim maskedValue As String = ""

        ' Prüfen und trennen von Euro- und Cent-Betrag
        If myvalin.IndexOf(",") > 0 Then
            ' A comma at index 0 is not treated as a separator (the test is > 0), so ",5" is
            ' masked as a whole.
            centStr = myvalin.Substring(0, myvalin.IndexOf(","))
            maskedValue = myvalin.Substring(myvalin.IndexOf(","))
        Else
            centStr = myvalin
        End If

        Dim sb As New Text.StringBuilder()

        ' Jede zweite Ziffer durch "*" ersetzen
        For i As Integer = 0 To centStr.Length - 1
            ' Positions are counted from one, so zero-based indexes 1, 3, 5 … are masked and the
            ' first character always stays visible.
            If (i + 1) Mod 2 = 0 Then
                sb.Append("*")
            Else
                sb.Append(centStr(i))
            End If
        Next
        ' Original Wert mit gemasktem Wert zusammenfügen
        Return sb.ToString() & maskedValue
    End Function
    ''' <summary>
    ''' Runs one slice of the job: it configures the shared session from the task settings, sends up
    ''' to one slice of open clients to MainTasksGO, archives each returned document, and closes the
    ''' clients' rows. It then either rewrites the task row for the next subtask (and maybe sends an
    ''' interim report) or, when no open clients remain, writes the final report and tears the
    ''' session down. It returns False on any failure before evaluation, without rescheduling.
    ''' </summary>
    Public Function SVSCockpit_teiltask(TaskID As String) As Boolean
        doLogDbg($"SVS-TeilTask {TeilTaskCurrent}/{TeilTaskTotal} gestartet.")

        setTaskStatus(TaskID, "läuft", $"SVS-Cockpit Teiltask Abfrage ({TeilTaskCurrent}/{TeilTaskTotal})", "run")

        ' The session lives only in this process's memory; if init did not run here, nothing can
        ' be resumed.
        If SVS Is Nothing Then
            doLogErr("SVS-Cockpit wurde nicht initialisiert.")
            setTaskStatus(TaskID, "ERROR!", "Task wurde mit einem Fehler beendet.", "stop")
            Return False
        End If

        ' Settings are read again on every subtask, so changes to the SVSTask row between subtasks
        ' take effect in the next slice.
        Dim TSet = New SVSSettings
        If loadSettings(TaskID, TSet) = False Then
            doLogErr("Settings konnten nicht erfolgreich geladen werden.")
            setTaskStatus(TaskID, "ERROR!", "Task wurde mit einem Fehler beendet.", "stop")
            Return False
        End If

        ' Keeps the browser and portal login alive between subtasks; only the final subtask clears
        ' these flags below, so MainTasksGO can close and log out.
        SVS.Settings.browser.doNotClose = True
        SVS.Settings.doNotLogout = True

        ' Registration SVNRs are handed over only on the first subtask. Spaces are removed and
        ' only 10-character results are kept, so "1234 567890" is added as "1234567890" and
        ' shorter entries are dropped.
        If TeilTaskCurrent = 1 Then
            For Each mySVNR In TSet.AnmeldeSVNRListe.Split(";"c)
                If mySVNR.Replace(" ", "").Length = 10 Then SVS.AnmeldeSVNRListe.Add(mySVNR.Replace(" ", ""))
            Next
        End If
        ' Exclusion entries are added on every subtask, and the list is not cleared here, so they
        ' build up over the run.
        For Each SVNR In TSet.KlientenAusschlussListe.Split(";"c)
            If SVNR.Replace(" ", "").Length = 10 Then Dim neu As New USPSVS.KlientenDaten With {.SVNR = SVNR} : SVS.KlientenDatenAusschlussListe.Add(neu)
        Next

        SVS.Settings.ErfassteKlientenHolen = TSet.ErfassteKlientenHolen
        ' Collecting registered clients is done only on the first subtask, even if the setting is
        ' on.
        If TeilTaskCurrent > 1 Then SVS.Settings.ErfassteKlientenHolen = False

        SVS.Settings.BeitragsvorschreibungPDFaktuell = TSet.BeitragsvorschreibungPDFaktuell
        SVS.Settings.AntraegePDF = TSet.AntraegePDF
        SVS.Settings.BescheinigungenPDF = TSet.BescheinigungenPDF

        SVS.Settings.Jahr = TSet.Jahr

        ' Euro values and full names are always masked for this job, whatever the task settings
        ' say.
        SVS.Settings.MaskEuroValues = True
        SVS.Settings.MaskFullNames = True

        ' Adds the previous years before Jahr; for example, Jahr J with AnzVorjahre 3 gives
        ' VorJahre {J-1, J-2, J-3}. No VorJahre are set when Jahr is 1900 or less or AnzVorjahre
        ' is 0.
        If TSet.Jahr > 1900 And TSet.AnzVorjahre > 0 Then
            Dim vj(TSet.AnzVorjahre - 1) As Integer
            For i = 1 To TSet.AnzVorjahre
                vj(i - 1) = (TSet.Jahr - i)
            Next
            SVS.Settings.VorJahre = vj
            doLogDbg($"{TSet.AnzVorjahre} Vorjahre ({String.Join(",", vj)}) werden zusätzlich abgefragt.")
        End If

        SVS.Settings.Quartal = TSet.Quartal
        SVS.Settings.QuartalVariante = SVS_Quartal_Variante
        SVS.Settings.BeitragsvorschreibungenPDF = TSet.BeitragsvorschreibungenPDF
        SVS.Settings.JahreskontenPDF = TSet.JahreskontenPDF

        SVS.Settings.KlientenAutoanmelden = SVS_Autoanmeldung


        ' Stored documents from two calendar years ago onward are used for the comparison list
        ' built below.
        Dim Von As Integer = Year(System.DateTime.Now) - 2
        Dim Klienten As List(Of SVSKlient) = New List(Of SVSKlient)

        Dim KL_Limit As Integer = SVS_SubTasks_Klientenanzahl
        doLogDbg($"Verbleibende Klienten zur Verarbeitung: {VerbleibendeKlienten}")
        ' Avoids a tiny last subtask: if the clients left after this slice number between 1 and
        ' maxKorrektur (1, or 3 when slices hold 5 or more), this slice takes them too. Example:
        ' 10 per slice and 12 remaining gives VK 2, so the limit becomes 12 and TeilTaskTotal
        ' drops by one; with 3 per slice and 5 remaining, VK is 2 > 1 and nothing changes.
        Dim VK As Integer = (VerbleibendeKlienten - SVS_SubTasks_Klientenanzahl)
        Dim maxKorrektur As Integer = 1
        If SVS_SubTasks_Klientenanzahl >= 5 Then maxKorrektur = 3
        If VK > 0 And VK <= maxKorrektur Then
            KL_Limit += VK
            TeilTaskTotal -= 1
            doLogDbg($"{VK} Klienten zusätzlich für diesen Teiltask aufgenommen,  1 Teiltask eingespart.")
        End If

        ' Loads up to KL_Limit open rows, ordered by OrganisationsID and id; the Boolean result is
        ' ignored, so a failed query just leaves Klienten empty.
        loadKlienten(TaskID, Klienten, , KL_Limit)
        doLogDbg($"{Klienten.Count} Klient(en) (max {KL_Limit}) zur Abfrage übergeben.")
        AbgefragteKlienten += Klienten.Count

        ' Allows two minutes per client. With no clients the limit is 0, the wait loop below does
        ' not run, and the subtask ends as timed out unless MainTasksGO has already completed.
        Dim timeoutminutes As Integer = Klienten.Count * 2
        SVS.KlientenDatenListe.Clear()

        ' Only on the final subtask may MainTasksGO close the browser and log out; a lowered
        ' TeilTaskTotal from the absorption above can make this subtask the final one.
        If TeilTaskCurrent = TeilTaskTotal Then
            doLogDbg($"Finaler Teiltask - Vorbereitung zur anschließenden Abmeldung im Portal.")
            SVS.Settings.browser.doNotClose = False
            SVS.Settings.doNotLogout = False
        End If

        ' Each client is sent as "SVNR" or "SVNR;OrganisationsID" when an organisation is stored.
        SVS.KlientenListe.Clear()
        For Each KL As SVSKlient In Klienten
            ' Contains searches the raw exclusion text, so a client is skipped when its SVNR
            ' appears anywhere in it. A skipped client is not sent, but its open row is still
            ' closed at the end of this subtask.
            If TSet.KlientenAusschlussListe.Contains(KL.SVNR) Then Continue For
            Dim klstr = KL.SVNR : If Not KL.OrganisationsID.Trim = "" Then klstr &= $";{KL.OrganisationsID.Trim}"
            SVS.KlientenListe.Add(klstr)

            Dim neu As New USPSVS.KlientenDaten With {.SVNR = KL.SVNR}

            ' Already stored documents for this client are listed for comparison. Bescheinigungen
            ' and names with "Beitragsgrundlage" are left out here; the latter are checked for
            ' duplicates one by one during archiving instead.
            Dim ds As DataSet = dbGHOST.getDS($"select id,dt,dokdt,doktyp,dokname,filename,PDFdt from SVSDokumente where SVNR='{sqlEsc(KL.SVNR)}' and year(dt)>={Von} and doktyp not in('Bescheinigungen') and dokname not like '%Beitragsgrundlage%';")
            If Not ds Is Nothing Then
                For Each Row As DataRow In ds.Tables(0).Rows
                    Dim DD As New USPSVS.KlientenDaten.DateiDetails With {.DocID = CLng(Row("id")), .Name = CStr(Row("dokname")), .Datum = CStr(Row("dokdt")), .Typ = CStr(Row("doktyp"))}
                    neu.DateiDetailsListe.Add(DD)
                Next
                ' The document comparison list rides on KlientenDatenAusschlussListe: each queried
                ' client gets an entry that carries its stored document details.
                SVS.KlientenDatenAusschlussListe.Add(neu)
            Else
                doLogDbg($"Keine Dokumentendetails für {KL.SVNR} (>={Von}) gespeichert.")
            End If

            doLogDbg($"{neu.DateiDetailsListe.Count} Dokumentendetails für {KL.SVNR} zum Dokumentenabgleich hinzugefügt.")
        Next
        ' Recomputed from the fixed text and the current month, year and day in "MMyyyydd" order,
        ' so it follows the day this subtask runs rather than the day init ran.
        SVS.LimitedUsageEncrypt = valnenexEncrypt("VALNENEX" & DateTime.Now.ToString("MMyyyydd") & "Ghost")

        Dim TaskCompletionSource = New TaskCompletionSource(Of Boolean)
        TaskCompletionSource = New TaskCompletionSource(Of Boolean)
        ' MainTasksGO runs on the thread pool; its Boolean result or exception is passed through
        ' the TaskCompletionSource, which this thread polls.
        Task.Run(Async Function()
                     Try
                         Dim result = Await SVS.MainTasksGO()
                         TaskCompletionSource.SetResult(result)
                     Catch ex As Exception
                         TaskCompletionSource.SetException(ex)
                     End Try
                 End Function)
        ' Warten auf das Abschließen des asynchronen Tasks
        Dim stopwatch As Stopwatch = New Stopwatch()
        stopwatch.Start()
        ' Blocks this thread, checking once per second until MainTasksGO finishes or the
        ' client-based minute limit passes; TotalMinutes is fractional, so the limit is exact to
        ' the second.
        While Not TaskCompletionSource.Task.IsCompleted = True And stopwatch.Elapsed.TotalMinutes < timeoutminutes
            Thread.Sleep(1000) ' Kurze Pause, um die CPU-Last zu verringern
        End While
        stopwatch.Stop()

        Dim ts As String = stopwatch.Elapsed.ToString("hh\:mm\:ss")
        doLogDbg($"Teiltask Dauer: {ts}")
        stopwatch.Reset()

        ' Check if the task took too long
        If TaskCompletionSource.Task.IsCompleted = False Then
            ' No cancellation is passed, so a timed-out MainTasksGO is not stopped; only the
            ' browser close is attempted. The task row stays stopped and no next subtask is
            ' scheduled.
            doLogErr($"Der SVS-TeilTask wurde nicht in der vorhergesehenden Zeit abgeschlossen.{TaskID}")
            setTaskStatus(TaskID, "FEHLER!", "Der SVS-TeilTask wurde nicht in der vorhergesehenden Zeit abgeschlossen.", "stop")
            SVSCockpit_BrowserClose()
            Return False
        End If
        ' The exception is checked before Result, because reading Result of a faulted task would
        ' throw.
        If Not TaskCompletionSource.Task.Exception Is Nothing Then
            setTaskStatus(TaskID, "FEHLER!", "ABBRUCH! Der SVS-TeilTask ist unerwartet abgebrochen!", "stop")
            SVSCockpit_BrowserClose()
            Return False
        End If
        If TaskCompletionSource.Task.Result = False Then
            setTaskStatus(TaskID, "FEHLER!", "Der SVS-TeilTask konnte nicht erfolgreich ausgeführt werden.", "stop")
            SVSCockpit_BrowserClose()
            Return False
        End If
        ' The same stopwatch now times the evaluation phase that follows.
        stopwatch.Start()

        ' Cleared after the first subtask has used it, so later subtasks never resend
        ' registrations. As a result, the final report's AnmeldeSVNRListe.Count = 0 test is met
        ' whenever autologin is on.
        SVS.AnmeldeSVNRListe.Clear()
        Dim docsTransferFehler As ArrayList = New ArrayList
        Dim ErrImage As String = ""

        For Each KD As USPSVS.KlientenDaten In SVS.KlientenDatenListe
            ' A failed query writes a protocol row and closes the client's task row with info
            ' "Fehler: …". That prefix is what getKlientenResultCount and getKlientenResultFailed
            ' match with LIKE 'Fehler:%'.
            If Not KD.Fehler = "" Then
                Dim ErrStr As String = "Fehler: " & KD.Fehler
                doLogDbg($"Abfrage bei {KD.SVNR} nicht erfolgreich: " & KD.Fehler)
                For Each KL As SVSKlient In Klienten
                    If KL.SVNR = KD.SVNR Then
                        SOAP_NTCS.PER_FIRMENNR = KL.PER_FIRMENNR
                        SOAP_NTCS.PER_PERSONENID = KL.PER_PERSONENID
                        doLogDbg($"NTCS-Klientendetails: PER_FIRMENNR:{KL.PER_FIRMENNR} PER_PERSONENID:{KL.PER_PERSONENID}")
                        dbGHOST.execSQL($"insert into SVSProtokoll (dt,SVNR,NTCS_Benutzer,info) values(" & dt2str(KD.Zeitpunkt) & ",'" & sqlEsc(KD.SVNR) & "','" & sqlEsc(TSet.NTCS_Benutzer) & $"','{sqlEsc(ErrStr)}');")
                        dbGHOST.execSQL($"update SVSTaskKlienten set status='closed',info='{sqlEsc(ErrStr)}' where(taskid='{sqlEsc(TaskID)}' and SVNR='" & sqlEsc(KD.SVNR) & "');")
                        Exit For
                    End If
                Next
                Continue For
            End If

            ' The balance summary goes into the closed row's info (cut to 255 characters) and,
            ' when BeitragsvorschreibungPDFaktuell is set, becomes the description of
            ' Beitragsvorschreibung documents. SVSCockpit_processDocuments reads that info back
            ' for retries.
            Dim GesamtsaldoStr As String = $"Tagesaktueller Gesamtsaldo für {KD.Name} € {KD.Beitragsdetails.Saldo}" & vbCrLf
            If Not KD.Beitragsdetails.Zahlungsvereinbarung = "" Then GesamtsaldoStr &= $"{KD.Beitragsdetails.Zahlungsvereinbarung}" & vbCrLf
            If Not KD.Beitragsdetails.ZahlungsvereinbarungProgress = "" Then GesamtsaldoStr &= $"{KD.Beitragsdetails.ZahlungsvereinbarungProgress}" & vbCrLf
            GesamtsaldoStr &= $"Aktuell festgesetzte {KD.Beitragsdetails.BeitragshoeheTitel} € {KD.Beitragsdetails.Beitragshoehe}" & vbCrLf
            If Not KD.Beitragsdetails.Vorschreibung = String.Empty Then
                GesamtsaldoStr &= $"{KD.Beitragsdetails.VorschreibungTitel} € {KD.Beitragsdetails.Vorschreibung}" & vbCrLf
            End If

            ' -1 marks "no loaded client matched this result". Such a result is skipped below; its
            ' files stay on disk, and no SVSDokumente rows are written for it.
            SOAP_NTCS.PER_FIRMENNR = -1

            doLogDbg($"Dokumente für {KD.Name} / {KD.SVNR} werden erstellt...")
            For Each KL As SVSKlient In Klienten
                If KL.SVNR = KD.SVNR Then
                    SOAP_NTCS.PER_FIRMENNR = KL.PER_FIRMENNR
                    SOAP_NTCS.PER_PERSONENID = KL.PER_PERSONENID
                    doLogDbg($"NTCS-Klientendetails: PER_FIRMENNR:{KL.PER_FIRMENNR} PER_PERSONENID:{KL.PER_PERSONENID}")
                    dbGHOST.execSQL($"insert into SVSProtokoll (dt,SVNR,NTCS_Benutzer,info) values(" & dt2str(KD.Zeitpunkt) & ",'" & sqlEsc(KD.SVNR) & "','" & sqlEsc(TSet.NTCS_Benutzer) & "','');")
                    Dim closedRecordLogInfo As String = maxStr(GesamtsaldoStr, 255)
                    dbGHOST.execSQL($"update SVSTaskKlienten set status='closed',info='{sqlEsc(closedRecordLogInfo)}' where(taskid='{sqlEsc(TaskID)}' and SVNR='" & sqlEsc(KD.SVNR) & "');")
                    Exit For
                End If
            Next
            If SOAP_NTCS.PER_FIRMENNR = -1 Then
                doLogErr($"Klient {KD.Name} / {KD.SVNR} nicht in der übergebenen Liste enthalten!")
                Continue For
            End If

            ' A failed login does not stop the loop: NTCSnoSession is checked for each document,
            ' and those files are recorded with archived = NULL for a later retry.
            If Not SOAP_NTCS.ntcs_login() Then
                doLogDbg("Dokumente werden vorübergehend nicht in NTCS archiviert, bis ein Login wieder möglich ist.")
            End If

            For Each DD As USPSVS.KlientenDaten.DateiDetails In KD.DateiDetailsListe
                Dim Jahr As Integer
                ' Names shorter than 5 characters take date and year from the file name. For a
                ' name ending in "12345678.pdf", the 6 characters before the last 4 are "345678";
                ' with no "_" in them, DTstr becomes "12345678.p", Datum "78.56.1234" and Jahr
                ' 1234. With "_" present, Datum defaults to today.
                If DD.Name.Length < 5 Then
                    doLogDbg($"Name nicht vorhanden: Dat:{DD.Datum} Name:{DD.Name} File:{DD.Filename}")
                    Dim DTstr As String = DD.Filename.Substring(DD.Filename.Length - 10, 6)
                    If Not DTstr.Contains("_") Then
                        DTstr = DD.Filename.Substring(DD.Filename.Length - 12, 10)
                        If DD.Datum = "" Then DD.Datum = SubStr(DTstr, 6, 2) & "." & SubStr(DTstr, 4, 2) & "." & SubStr(DTstr, 0, 4)
                    Else
                        If DD.Datum = "" Then DD.Datum = Now.ToShortDateString
                    End If
                    Jahr = getInt(SubStr(DTstr, 0, 4), Year(Now))
                    doLogDbg($"Dokument für {DD.Filename} ({Jahr}) wird erstellt...")
                Else
                    ' Otherwise the year is read from the last four characters of the document
                    ' name, with the current year passed as getInt's second argument.
                    Jahr = getInt(SubStr(DD.Name, DD.Name.Length - 4, 4), Year(Now))
                    doLogDbg($"Dokument für {DD.Name} ({Jahr}) wird erstellt...")
                End If
                Dim DokName As String
                Dim Beschreibung As String = ""
                Dim Beschreibungstext As String = ""
                Dim doctitelDT As String = DD.Datum
                Dim pdftools = New pdftools
                ' Date.MinValue means no date was read from the PDF; the title date then stays
                ' DD.Datum and no " - Schreiben vom" suffix is added.
                Dim PDFdt As Date = pdftools.getDateFromSVSBtglPDF(DD.Filename, KD.SVNR)
                If PDFdt <> Date.MinValue Then
                    doctitelDT = Format(PDFdt, "dd.MM.yyyy")
                    Beschreibungstext = $" - Schreiben vom {doctitelDT}"
                End If
                ' Reorders a dd.MM.yyyy title date to yyyy-MM-dd for the date literal below;
                ' "AB.CD.EFGH" becomes "EFGH-CD-AB".
                Dim PDFdtStr As String = SubStr(doctitelDT, 6, 4) & "-" & SubStr(doctitelDT, 3, 2) & "-" & SubStr(doctitelDT, 0, 2)

                Dim duplCheck As Boolean = False
                ' Only Jahreskonten named with "Beitragsgrundlage" are checked here, by type, name
                ' and PDF date, against earlier rows of any task. A match deletes the new file and
                ' writes no row.
                If DD.Typ = "Jahreskonten" And DD.Name.Contains("Beitragsgrundlage") Then
                    doLogDbg($"{DD.Name} vom {doctitelDT} wird mit bereits geholten abgeglichen...")
                    Dim ds As DataSet = dbGHOST.getDS($"select id,dt,NTCS_Benutzer from SVSDokumente where doktyp='{sqlEsc(DD.Typ)}' and dokname='{sqlEsc(DD.Name)}' and PDFdt=#{PDFdtStr}#;")
                    If Not ds Is Nothing Then
                        Dim wann As String = Format(ds.Tables(0).Rows(0).Item(1), "dd.MM.yyyy HH:ii")
                        Dim wer As String = CStr(ds.Tables(0).Rows(0).Item(2))
                        doLogDbg($"{DD.Name} vom {doctitelDT} wurde bereits am {wann} von {wer} geholt.")
                        duplCheck = True
                    End If
                End If

                If duplCheck Then
                    doLogDbg("Datei " & DD.Filename & " wird nicht erneut archiviert.")
                    delfile(DD.Filename)
                    Continue For
                End If

                ' Builds the archive title. For Beitragsvorschreibung, dashes become slashes and
                ' the due date is appended; Saldenbestätigung gets today's date;
                ' Versicherungsbestätigung gets only the letter-date suffix; others get characters
                ' 6–9 of Datum. SVSCockpit_processDocuments repeats these rules, so both places
                ' must change together.
                If DD.Typ = "Beitragsvorschreibung" Then
                    If SVS.Settings.BeitragsvorschreibungPDFaktuell Then Beschreibung = GesamtsaldoStr
                    Dim s As String = DD.Name.Replace("-", "/")
                    DokName = $"SVS-Beitragsvorschreibung {s} fällig am {DD.Datum}"
                ElseIf DD.Name = "Saldenbestätigung" Then
                    DokName = DD.Name & " per " & Format(Now, "dd.MM.yyyy") & Beschreibungstext
                ElseIf DD.Name = "Versicherungsbestätigung" Then
                    DokName = DD.Name & Beschreibungstext
                Else
                    DokName = DD.Name & " " & SubStr(DD.Datum, 6, 4) & Beschreibungstext
                End If

                SOAP_NTCS.ZUS_MIT_FIRMENNR = TSet.FirmennummerMA
                SOAP_NTCS.ZUS_MITARBEITERID = TSet.PersonenIDMA
                ' This text is put into the SQL unquoted: NULL marks the row for
                ' SVSCockpit_processDocuments, while now() records a successful archive.
                Dim archivePDFdt As String = "NULL"
                If SOAP_NTCS.NTCSnoSession Then
                    docsTransferFehler.Add(DD.Filename)
                ElseIf Not SOAP_NTCS.ntcs_createDokument(DokName, DD.Filename, SVS_DokKat, Jahr,  , , True, Beschreibung) Then
                    docsTransferFehler.Add(DD.Filename)
                    If File.Exists(DD.Filename) Then
                        Dim fn As String = Path.GetFileName(DD.Filename)
                        ' The "warten" folder next to the file is made when missing.
                        Dim wartenFile As String = Path.Combine(Path.GetDirectoryName(DD.Filename), "warten", fn)
                        Directory.CreateDirectory(Path.GetDirectoryName(wartenFile))
                        If File.Exists(wartenFile) Then File.Delete(wartenFile)
                        File.Move(DD.Filename, wartenFile)
                        doLogDbg($"Datei {fn} nach {wartenFile} verschoben.")
                        DD.Filename = wartenFile
                    Else
                        doLogErr($"Datei {DD.Filename} ist nicht vorhanden!")
                    End If
                Else
                    archivePDFdt = "now()"
                    TotalDocs += 1
                    doLogDbg("Archivierte Datei " & DD.Filename & " wird entfernt...")
                    delfile(DD.Filename)
                End If
                ' Every processed document gets a row whatever the outcome. PDFdt receives the
                ' dd.MM.yyyy title date that the duplicate check above compares against.
                dbGHOST.execSQL("insert into SVSDokumente (dt,SVNR,dokdt,doktyp,dokname,filename,PDFdt,NTCS_Benutzer,archived,taskid) values(" & dt2str(DD.Zeitpunkt) & $",'{sqlEsc(KD.SVNR)}','{sqlEsc(DD.Datum)}','{sqlEsc(DD.Typ)}','{sqlEsc(DD.Name)}','{sqlEsc(DD.Filename)}','{sqlEsc(doctitelDT)}','" & sqlEsc(TSet.NTCS_Benutzer) & $"',{archivePDFdt},'{sqlEsc(TaskID)}');")
            Next
            ' Logs out after each client's documents, so the next client starts with a fresh
            ' login.
            If Not SOAP_NTCS.NTCSnoSession Then SOAP_NTCS.ntcs_logout()
        Next
        ' After failures, a notice is mailed, and one svs_cockpit_docsproc task is added unless an
        ' unclosed one already exists, so retries are not queued twice.
        If docsTransferFehler.Count > 0 Then
            doLogDbg(docsTransferFehler.Count & " Dokumente konnten nicht archiviert werden.")
            sendMail(SVS_Notification_eMail, "SVS-Cockpit: nicht zustellbare Dokumente", $"ACHTUNG!<br><br>{docsTransferFehler.Count} Dokumente konnten nicht in NTCS archviert werden.<br>Die Archivierung wird zu einem späteren Zeitpunkt erneut versucht.<br>Bitte kontrollieren Sie die Erreichbarkeit von NTCS." & ErrImage)
            Using dbOLEcon As New OleDb.OleDbConnection(dbGHOST.connectionString)
                dbOLEcon.Open()
                Using dbOLEcom As New OleDb.OleDbCommand("select start from tasks where (fx='svs_cockpit_docsproc' and closedat Is Null);", dbOLEcon)
                    Using dbOLEReader As OleDb.OleDbDataReader = dbOLEcom.ExecuteReader()
                        If Not dbOLEReader.Read Then
                            add2TaskList({"warten", 0, Now, "SVS-Cockpit Dokumentenverarbeitung", "zur Taskliste hinzugefügt"}, "svs_cockpit_docsproc", False, "", False, False, "ghost")
                            doLogDbg("Dokumentenverarbeitungstask wurde angelegt.")
                        End If
                    End Using
                End Using
            End Using
        End If

        ' Closes every loaded client still open, including excluded or unmatched ones, so no later
        ' subtask loads them again. Their empty info counts as a success in
        ' getKlientenResultCount.
        For Each KL As SVSKlient In Klienten
            dbGHOST.execSQL($"update SVSTaskKlienten set status='closed',info='' where(taskid='{sqlEsc(TaskID)}' and status='open' and SVNR='{sqlEsc(KL.SVNR)}');")
        Next
        ' Only the first subtask collected registered clients and registrations, so their rows are
        ' written once. Collected clients get status 'erfasst', not 'open', so this task does not
        ' query them.
        If TeilTaskCurrent = 1 Then
            If SVS.ErfassteKlientenListe.Count > 0 Then
                Dim busNr As String = SVS.Settings.OrganisationsID
                ' Only the part before the first "-" is stored; for example, "123-45" becomes
                ' "123".
                If busNr.Contains("-") Then busNr = busNr.Split("-"c)(0)

                doLogDbg("Erfasste Klienten: " & SVS.ErfassteKlientenListe.Count)
                Dim statement As String = "insert into SVSTaskKlienten(taskid,status,SVNR,Name,OrganisationsID) values('" & sqlEsc(TaskID) & "','erfasst',"
                Dim sqlstr As String = ""
                For Each KL As KeyValuePair(Of String, String) In SVS.ErfassteKlientenListe
                    sqlstr = statement
                    sqlstr &= $"'{sqlEsc(KL.Key)}','{sqlEsc(KL.Value)}','{sqlEsc(busNr)}');"
                    dbGHOST.execSQL(sqlstr)
                Next
            End If
            If SVS.AnmeldeSVNRListeSuccess.Count > 0 Then
                doLogDbg("Erfolgreich angemeldete Klienten: " & SVS.AnmeldeSVNRListeSuccess.Count)
                For Each KL As String In SVS.AnmeldeSVNRListeSuccess
                    ' Registration rows carry the info 'angemeldet', which SVSCockpit_report
                    ' counts for the monthly figure.
                    dbGHOST.execSQL($"insert into SVSProtokoll (dt,SVNR,NTCS_Benutzer,info) values(" & dt2str(SVS.AnmeldeListeZeitpunkt) & $",'{sqlEsc(KL)}','" & sqlEsc(TSet.NTCS_Benutzer) & "','angemeldet');")
                Next
            End If
            If SVS.AnmeldeSVNRListeFailed.Count > 0 Then
                doLogDbg("Nicht erfolgreich angemeldete Klienten: " & SVS.AnmeldeSVNRListeFailed.Count)
                For Each KL As String In SVS.AnmeldeSVNRListeFailed
                    dbGHOST.execSQL($"insert into SVSProtokoll (dt,SVNR,NTCS_Benutzer,info) values(" & dt2str(SVS.AnmeldeListeZeitpunkt) & $",'{sqlEsc(KL)}','" & sqlEsc(TSet.NTCS_Benutzer) & "','Fehler: nicht angemeldet');")
                Next
            End If
        End If


        stopwatch.Stop()
        ts = stopwatch.Elapsed.ToString("hh\:mm\:ss")
        doLogDbg($"Teiltask Auswertung Dauer: {ts}")
        stopwatch.Reset()

        'abfrage ob tasks klienten noch vorhanden..
        ' wenn ja weitere teiltasks anlegen
        ' wenn klienten nicht mehr da kann zusammenfassung erstellt werden
        Dim cntstr As Integer = 0
        ' The remaining open count decides between scheduling another subtask and writing the
        ' final report; a failed query counts as 0 and leads to the final branch.
        Dim dsOpen As DataSet = dbGHOST.getDS($"select count(*) from SVSTaskKlienten where(taskid='{sqlEsc(TaskID)}' and status='open');")
        If Not dsOpen Is Nothing Then cntstr = CInt(nc2z(dsOpen.Tables(0).Rows(0).Item(0)))
        VerbleibendeKlienten = cntstr
        If cntstr > 0 Then
            setTaskStatus(TaskID, "beendet", "Der SVS-TeilTask wurde erfolgreich ausgeführt.", "success")
            TeilTaskCurrent += 1
            ' Only logged; TeilTaskTotal is not recomputed. For example, 7 open clients at 5 per
            ' subtask give 2.
            Dim num_remainingtasks As Integer = CInt(Math.Ceiling(cntstr / SVS_SubTasks_Klientenanzahl))
            doLogDbg($"{cntstr} Klient(en) verbleiben - noch {num_remainingtasks} Teiltask(s) benötigt.")
            doLogDbg($"Nächster Teiltask wird in {SVS_SubTasks_Gap} Minuten gestartet...")
            Dim datstr As String = dt2str(DateAdd(DateInterval.Minute, SVS_SubTasks_Gap, Now))
            ' Reuses the same task row and TaskID for the next subtask, so SVSTaskKlienten rows
            ' stay linked. The function is set to svs_cockpit_teiltask, the start to now plus the
            ' gap, and the state to waiting.
            dbGHOST.execSQL($"update tasks set closedat=NULL,fx='svs_cockpit_teiltask;',start={datstr},aufgabe='SVS-Cockpit Teiltask Abfrage ({TeilTaskCurrent}/{TeilTaskTotal})',ausgabe='Teiltask ({TeilTaskCurrent}/{TeilTaskTotal}) angelegt',state='warten',taskstate=" & TaskStates.TaskRunning & $",progress=0,errorcode=0 where taskid='{sqlEsc(TaskID)}';")
            If SVS_ZwischenAufgabe_Stunden > 0 Then
                ' An interim report is due once the configured number of hours has passed since
                ' init or since the last interim report.
                If DateDiff("h", LastZwischenAufgabe, Now) >= SVS_ZwischenAufgabe_Stunden Then
                    Dim tasktext As String = $"Zwischenbericht zum aktuell laufenden SVS-Cockpit-Task:" & vbCrLf
                    Dim KlientenResult As Integer() = getKlientenResultCount(TaskID)
                    Dim GesamtAnzahlKlienten As Integer = KlientenResult(0)
                    Dim FehlerI As Integer = KlientenResult(1)
                    Dim SuccessI As Integer = GesamtAnzahlKlienten - FehlerI
                    ' KlientenI is the total minus the closed clients. The estimate scales elapsed
                    ' minutes per closed client: 120 minutes for 40 closed with 60 left gives 120
                    ' / 40 * 60 = 180, shown as 3 hours and 0 minutes.
                    Dim KlientenI As Integer = GesamtAbfrageKlienten - GesamtAnzahlKlienten

                    ' Testing for closed clients first keeps the runtime estimate from dividing by
                    ' zero.
                    If KlientenResult(0) > 0 Then
                        tasktext &= $"Von insgesamt {GesamtAbfrageKlienten} Mandanten wurden bisher {SuccessI} erfolgreich und {FehlerI} nicht erfolgreich verarbeitet." & vbCrLf
                        If TotalDocs > 0 Then
                            If TotalDocs > 1 Then
                                tasktext &= $"{TotalDocs} neue Dokument(e) stehen"
                            Else
                                tasktext &= $"{TotalDocs} neues Dokument steht"
                            End If
                            tasktext &= " bereits im DMS zur Verfügung." & vbCrLf
                        End If
                        Dim RuntimeMins As Long = DateDiff("n", StartZeitpunkt, Now) / GesamtAnzahlKlienten * KlientenI
                        Dim hours As Integer = Math.Floor(RuntimeMins / 60)
                        Dim minutes As Integer = RuntimeMins - hours * 60
                        tasktext &= $"{KlientenI} Mandanten verbleiben noch zur Verarbeitung." & vbCrLf
                        tasktext &= $"Vorraussichtlich verbleibende Laufzeit {hours} Stunden und {minutes} Minuten." & vbCrLf
                    Else
                        tasktext &= "Es wurden noch keine Mandanten verarbeitet!" & vbCrLf
                    End If

                    doLogDbg("Zwischenaufgabe wird erstellt...")
                    LastZwischenAufgabe = Now()
                    Dim NTCSsuccess As Boolean = False
                    ' The report task is not tied to a client (PER_FIRMENNR -1) and is assigned to
                    ' the task's employee; mail is used only when creating it fails.
                    If SOAP_NTCS.ntcs_login Then
                        SOAP_NTCS.PER_FIRMENNR = -1
                        SOAP_NTCS.PER_PERSONENID = ""
                        SOAP_NTCS.ZUS_MIT_FIRMENNR = TSet.FirmennummerMA
                        SOAP_NTCS.ZUS_MITARBEITERID = TSet.PersonenIDMA
                        If SOAP_NTCS.ntcs_createAufgabe($"SVS-Cockpit Abfrage Status", SVS_Kategorie_Nr, 1, , , , , , 0,  , tasktext, True) Then
                            NTCSsuccess = True
                        End If
                        SOAP_NTCS.ntcs_logout()
                    End If

                    If NTCSsuccess = False Then sendMail(SVS_Notification_eMail, $"SVS-Cockpit Abfrage Status", tasktext)
                End If
            End If
        Else
            ' No open clients remain. This branch builds the summary, sends it when needed, cleans
            ' up files and the browser, and ends the run.
            doLogDbg("Finaler Teiltasks - Bericht wird erstellt...")
            Dim AbfragerText As String = ""
            Dim KlientenResult As Integer() = getKlientenResultCount(TaskID)
            Dim GesamtAnzahlKlienten As Integer = KlientenResult(0)
            Dim FehlerI As Integer = KlientenResult(1)
            Dim SuccessI As Integer = GesamtAnzahlKlienten - FehlerI
            Dim RuntimeMins As Integer

            If KlientenResult(0) > 0 Then
                Dim AnzahlKlientenStr As String = ""
                Dim KlientenFehlerDetails As String = ""
                ' "x (von y)" is shown only when some clients failed.
                If SuccessI <> GesamtAnzahlKlienten Then
                    AnzahlKlientenStr = $"{SuccessI} (von {GesamtAnzahlKlienten}) Mandant(en)"
                Else
                    AnzahlKlientenStr = $"{SuccessI} Mandant(en)"
                End If
                doLogDbg($"Die Abfrage von {AnzahlKlientenStr} wurde abgeschlossen.")
                If FehlerI > 0 Then
                    doLogDbg($"{FehlerI} SV-Nummern konnten dabei nicht erfolgreich abgefragt werden.")
                    'fehlerquellen ausgeben
                    KlientenFehlerDetails = "Folgende SV-Nummern konnten dabei nicht erfolgreich abgefragt werden: " & vbCrLf & getKlientenResultFailed(TaskID) & vbCrLf
                End If
                AbfragerText = "Die Abfrage von " & AnzahlKlientenStr & " wurde abgeschlossen."
                If TotalDocs > 0 Then
                    If TotalDocs > 1 Then
                        AbfragerText &= $"{TotalDocs} neue Dokument(e) stehen"
                    Else
                        AbfragerText &= $"{TotalDocs} neues Dokument steht"
                    End If
                    AbfragerText &= " nun im DMS zur Verfügung."
                End If
                AbfragerText &= vbCrLf & vbCrLf & KlientenFehlerDetails & vbCrLf
            End If
            If SVS.ErfassteKlientenListe.Count > 0 Then
                AbfragerText &= "Erfasste Klienten: " & SVS.ErfassteKlientenListe.Count & vbCrLf
            End If
            If SVS.AnmeldeSVNRListeSuccess.Count > 0 Then
                AbfragerText &= "Erfolgreich angemeldete Klienten: " & SVS.AnmeldeSVNRListeSuccess.Count & vbCrLf
                ' Names the autologin SVNRs only when autologin is on; no explicit registration
                ' list remains at this point.
                If SVS.AnmeldeSVNRListe.Count = 0 And SVS.Settings.KlientenAutoanmelden Then AbfragerText &= "Autoanmeldung erfolgreich bei: " & String.Join(", ", SVS.AnmeldeSVNRListeSuccess) & vbCrLf
            End If
            If SVS.AnmeldeSVNRListeFailed.Count > 0 Then
                AbfragerText &= "Nicht erfolgreich angemeldete Klienten: " & SVS.AnmeldeSVNRListeFailed.Count & vbCrLf
                If SVS.AnmeldeSVNRListe.Count = 0 And SVS.Settings.KlientenAutoanmelden Then AbfragerText &= "Autoanmeldung fehlgeschlagen bei: " & String.Join(", ", SVS.AnmeldeSVNRListeFailed) & vbCrLf
            End If
            doLogDbg($"Erfasste Klienten: {SVS.ErfassteKlientenListe.Count}, Erfolgreich angemeldete Klienten: {SVS.AnmeldeSVNRListeSuccess.Count}, nicht erfolgreich angemeldete Klienten: {SVS.AnmeldeSVNRListeFailed.Count}")

            doLogDbg($"Bereits früher geholte Dokumente: {SVS.BereitsGeholteDokumente.Count}")
            If SVS.BereitsGeholteDokumente.Count > 0 Then
                AbfragerText &= $"{SVS.BereitsGeholteDokumente.Count} Dokumente wurden bereits zu einem früheren Zeitpunkt geholt und im DMS archviert:" & vbCrLf
            End If

            ' Already fetched documents are looked up together with this task's client row.
            ' Characters from position 6 of PER_PERSONENID are shown as the Mandant, and ids of 0
            ' or less are skipped.
            For Each DocID As Long In SVS.BereitsGeholteDokumente
                If DocID > 0 Then
                    Dim ds2 As DataSet = dbGHOST.getDS($"select kl.PER_PERSONENID,dt,doc.SVNR,dokdt,dokname,doktyp,NTCS_Benutzer from SVSDokumente as doc,SVSTaskKlienten as kl where doc.SVNR=kl.SVNR and doc.id={DocID} And kl.TaskID='{sqlEsc(TaskID)}';")
                    If Not ds2 Is Nothing Then
                        For Each Row As DataRow In ds2.Tables(0).Rows
                            Dim SVNR As String = n2s(Row("SVNR"))
                            Dim DokName As String = n2s(Row("dokname")).Replace("-", "/")
                            Dim Zeitpunkt As String = Format(Row("dt"), "dd.MM.yyyy u\m HH:mm U\hr")
                            Dim Typ As String = n2s(Row("doktyp"))
                            Dim Benutzer As String = n2s(Row("NTCS_Benutzer"))
                            Dim Sachbearbeiter As String = SubStr(n2s(Row("PER_PERSONENID")), 6)
                            AbfragerText &= $"{Typ} {DokName} für Mandant {Sachbearbeiter} am {Zeitpunkt}" & vbCrLf
                        Next
                    End If
                End If
            Next

            RuntimeMins = dbGHOST.getTaskRuntimeMins(TaskID)
            ' A report is made when more than one client was queried, the runtime exceeds the
            ' threshold, any client failed, or autologin was attempted; a single quick clean query
            ' without autologin gives no report.
            If AbgefragteKlienten > 1 Or RuntimeMins > SVS_Aufgabe_ab_Laufzeit Or FehlerI > 0 Or (SVS.Settings.KlientenAutoanmelden And SVS.AnmeldeSVNRListeFailed.Count + SVS.AnmeldeSVNRListeSuccess.Count > 0) Then
                doLogDbg($"Abg.Klienten:{AbgefragteKlienten} failed:{FehlerI} Laufzeit:{RuntimeMins}")
                Dim ahinzu As String = ""
                If FehlerI > 0 Then ahinzu = " mit Fehlern"

                Dim NTCSsuccess As Boolean = False
                If SOAP_NTCS.ntcs_login Then
                    SOAP_NTCS.PER_FIRMENNR = -1
                    SOAP_NTCS.PER_PERSONENID = ""
                    SOAP_NTCS.ZUS_MIT_FIRMENNR = TSet.FirmennummerMA
                    SOAP_NTCS.ZUS_MITARBEITERID = TSet.PersonenIDMA
                    If SOAP_NTCS.ntcs_createAufgabe($"SVS-Cockpit Abfrage{ahinzu} abgeschlossen", SVS_Kategorie_Nr, 1, , , , , , 0,  , AbfragerText, True) Then
                        NTCSsuccess = True
                    End If
                    SOAP_NTCS.ntcs_logout()
                End If
                ' Mail goes out when creating the task fails, and also whenever there were
                ' failures, so errors reach both channels.
                If NTCSsuccess = False Or FehlerI > 0 Then
                    sendMail(SVS_Notification_eMail, $"SVS-Cockpit Abfrage{ahinzu} abgeschlossen", AbfragerText)
                End If
            End If

            ' Löschung alter Files
            If docsTransferFehler.Count = 0 Then cleanupOldFiles(0, SVS.Settings.OutputPath, ".pdf")

            ' Überprüfen und Schließen des Browsers
            If SVS.IsBrowserOpen() Then SVSCockpit_BrowserClose()

            ' SVS-Cockpit Cleanup 
            SVS = Nothing
            ' Before this, old PDFs in the output path are deleted only when no transfer failed,
            ' because failed files must stay for the retry task. The browser is closed and the
            ' session discarded, so another subtask would now need a new init.
            CleanUpBrowsers()

            doLogDbg("Keine weiteren Teiltasks benötigt. SVS-Cockpit wurde beendet!")
            setTaskStatus(TaskID, "beendet", "Der SVS-TeilTask wurde erfolgreich ausgeführt.", "success")
            ' Reset so the next init starts timing afresh.
            StartZeitpunkt = Nothing
        End If


        Return True
    End Function

    ''' <summary>
    ''' Retries every SVSDokumente row with archived NULL. The employee and client are restored from
    ''' the SVSTask and SVSTaskKlienten rows of the document's own task, so those rows must still
    ''' exist. A success sets archived, clears taskid and deletes the file; any failure moves this
    ''' task's start ten minutes later.
    ''' </summary>
    Public Function SVSCockpit_processDocuments(TaskID As String) As Boolean

        Dim success As Boolean = True

        Dim ds As DataSet = dbGHOST.getDS($"select id,dt,SVNR,dokdt,doktyp,dokname,filename,taskid from SVSDokumente where archived is null;")
        If Not ds Is Nothing Then
            For Each Row As DataRow In ds.Tables(0).Rows
                Dim docid As Long = CLng(Row("id"))
                Dim dt As String = Format(Row("dt"), "dd.MM.yyyy u\m HH:mm U\hr")
                Dim docdt As String = CStr(Row("dokdt"))
                Dim SVNR As String = n2s(Row("SVNR"))
                Dim DokName As String = CStr(Row("dokname"))
                Dim doktyp As String = CStr(Row("doktyp"))
                Dim filename As String = CStr(Row("filename"))
                Dim dokTaskID As String = CStr(Row("taskid"))
                Dim ds2 As DataSet = dbGHOST.getDS($"select FirmennummerMA,PersonenIDMA,BeitragsvorschreibungPDFaktuell from SVSTask where taskid='{sqlEsc(dokTaskID)}';")
                SOAP_NTCS.ZUS_MIT_FIRMENNR = CLng(ds2.Tables(0).Rows(0).Item("FirmennummerMA"))
                SOAP_NTCS.ZUS_MITARBEITERID = CStr(ds2.Tables(0).Rows(0).Item("PersonenIDMA"))
                ' info holds the balance summary written by SVSCockpit_teiltask; it becomes the
                ' description for Beitragsvorschreibung documents when that task had
                ' BeitragsvorschreibungPDFaktuell set.
                Dim kl As DataRow = dbGHOST.getDS($"select info,PER_FIRMENNR,PER_PERSONENID from SVSTaskKlienten where(taskid='{sqlEsc(dokTaskID)}' and SVNR='{sqlEsc(SVNR)}');").Tables(0).Rows(0)
                Dim bmdkonto As String = CStr(kl.Item("info"))
                SOAP_NTCS.PER_FIRMENNR = CLng(kl.Item("PER_FIRMENNR")) : SOAP_NTCS.PER_PERSONENID = CStr(kl.Item("PER_PERSONENID"))

                Dim Jahr As Integer

                Dim Beschreibungstext As String = ""
                Dim doctitelDT As String = ""
                Dim pdftools = New pdftools
                Dim PDFdt As Date = pdftools.getDateFromSVSBtglPDF(filename, SVNR)
                If PDFdt <> Date.MinValue Then
                    doctitelDT = Format(PDFdt, "dd.MM.yyyy")
                    Beschreibungstext = $" - Schreiben vom {doctitelDT}"
                End If

                ' Unlike the first attempt, the year comes only from the last four characters of
                ' the stored name, with no file-name fallback.
                Jahr = getInt(SubStr(DokName, DokName.Length - 4, 4), Year(Now))
                doLogDbg($"Dokument für {DokName} ({Jahr}) wird erstellt...")
                Dim DokNameN As String

                Dim Beschreibungfin As String = ""
                If doktyp = "Beitragsvorschreibung" Then
                    If CBool(ds2.Tables(0).Rows(0).Item("BeitragsvorschreibungPDFaktuell")) Then Beschreibungfin = bmdkonto
                    Dim s As String = DokName.Replace("-", "/")
                    DokNameN = $"SVS-Beitragsvorschreibung {s} fällig am {docdt}"
                ElseIf DokName = "Saldenbestätigung" Then
                    DokNameN = DokName & " per " & Format(Now, "dd.MM.yyyy") & Beschreibungstext
                ElseIf DokName = "Versicherungsbestätigung" Then
                    DokNameN = DokName & Beschreibungstext
                Else
                    DokNameN = DokName & " " & SubStr(docdt, 6, 4) & Beschreibungstext
                End If

                If SOAP_NTCS.ntcs_createDokument(DokNameN, filename, SVS_DokKat, Jahr,  , , True, Beschreibungfin) Then
                    doLogDbg("Archivierte Datei " & filename & " wird entfernt...")
                    ' Clearing taskid together with setting archived ends this row's link to its
                    ' original task.
                    dbGHOST.execSQL($"update SVSDokumente set archived=now(),taskid='' where id={docid}")
                    delfile(filename)
                Else
                    success = False
                End If
            Next
            If Not success Then taskSetNewStartzeit(TaskID, 10)
        Else
            success = True
        End If

    End Function

    ''' <summary>
    ''' Reports figures for the previous month as a task, with mail as the fallback. The comparisons
    ''' use yyyymm text at or after last month's value, so the current month's entries are counted
    ''' too.
    ''' </summary>
    Public Function SVSCockpit_report(TaskID As String) As Boolean


        Dim AbfragedKlienten As Integer = 0
        Dim heruntergeladeneDocs As Integer = 0
        Dim AngemeldeteKlienten As Integer = 0
        Dim davor As Date = Now
        davor = davor.AddMonths(-1)
        ' Label such as "MM yyyy" for the month before today, used in status, text and subject.
        Dim letzter_monat As String = davor.ToString("MM yyyy")
        setTaskStatus(TaskID, "läuft", $"Monatlicher Bericht für {letzter_monat} wird erstellt...", "run")
        ' Counts distinct SVNRs in the protocol, excluding rows whose info marks an exclusion or a
        ' registration, so only query entries remain.
        Dim ds As DataSet = dbGHOST.getDS($"select count(SVNR) as ucnt from (SELECT DISTINCT SVNR FROM SVSProtokoll where (format(dt,'yyyymm')>=format(DATEADD('m',-1,Now()),'yyyymm') and info not like 'Fehler: ausgenommen' and info not like 'angemeldet' and info not like 'Fehler: angemeldet'));")
        If Not ds Is Nothing Then AbfragedKlienten = CInt(ds.Tables(0).Rows(0).Item("ucnt"))
        ds = dbGHOST.getDS($"Select count(id) as anzahl from SVSProtokoll where (format(dt,'yyyymm')>=format(DATEADD('m',-1,Now()),'yyyymm') and info like 'angemeldet');")
        If Not ds Is Nothing Then AngemeldeteKlienten = CInt(ds.Tables(0).Rows(0).Item("anzahl"))
        ' Counts are grouped per month, but only the first returned group's archived count is used
        ' for the text.
        ds = dbGHOST.getDS($"select format(dt,'yyyymm') as monat, sum(IIF(archived is null,0,1)) as anzahl,sum(IIF(archived is null,1,0)) as dokwait,sum(IIF(archived Is not null And Format(dt,'yyyymm')<>format(archived,'yyyymm'),1,0)) as notsamemonth from SVSDokumente where format(dt,'yyyymm')>=format(DATEADD('m',-1,Now()),'yyyymm') group by format(dt,'yyyymm');")
        If Not ds Is Nothing Then heruntergeladeneDocs = CInt(ds.Tables(0).Rows(0).Item("anzahl"))

        setTaskStatus(TaskID, "läuft", $"{AbfragedKlienten} Mandanten und {heruntergeladeneDocs} Dokumente", "run")

        Dim tasktext As String = $"Im vergangenen Monat ({letzter_monat}) wurden {AngemeldeteKlienten} Mandanten angemeldet, {AbfragedKlienten} Mandanten abgefragt und {heruntergeladeneDocs} Dokumente vom Dienst SVS-Cockpit heruntergeladen und im VALNENEX Archiv Ihrer Kanzlei abgelegt."

        Dim NTCSsuccess As Boolean = False
        If SOAP_NTCS.ntcs_login Then
            ' The monthly report task is tied to no client and no employee.
            SOAP_NTCS.PER_FIRMENNR = 0
            SOAP_NTCS.PER_PERSONENID = 0
            SOAP_NTCS.ZUS_MIT_FIRMENNR = 0
            SOAP_NTCS.ZUS_MITARBEITERID = ""
            If SOAP_NTCS.ntcs_createAufgabe($"SVS-Cockpit Benachrichtigung für {letzter_monat}", SVS_Kategorie_Nr, 1, , , , , , 0,  , tasktext, True) Then
                NTCSsuccess = True
            End If
            SOAP_NTCS.ntcs_logout()
        End If
        If NTCSsuccess = False Then sendMail(SVS_Notification_eMail, $"SVS-Cockpit Benachrichtigung für {letzter_monat}", tasktext, "", False)

        setTaskStatus(TaskID, "beendet", "Task wurde beendet.", "stop")
        Return True


    End Function

    ''' <summary>
    ''' Returns {closed clients, closed clients whose info starts with "Fehler:"} for the task, or
    ''' {0, 0} when the query gives Nothing. Callers derive successes as the first minus the second.
    ''' </summary>
    Public Function getKlientenResultCount(TaskID As String) As Integer()
        Dim FailedAggregate() As Integer = {0, 0}
        Dim ds As DataSet = dbGHOST.getDS($"Select sum(1) As gesamt, sum(IIF(info like 'Fehler:%',1,0)) as failed, count(id) as anzahl from SVSTaskKlienten where (taskid='{sqlEsc(TaskID)}' and status='closed');")
        If ds Is Nothing Then Return FailedAggregate
        FailedAggregate = {CInt(ds.Tables(0).Rows(0).Item("gesamt")), CInt(ds.Tables(0).Rows(0).Item("failed"))}
        Return FailedAggregate
    End Function
    ''' <summary>
    ''' Builds one line per failed client as "formatted SVNR: info", using formatSVNR for the "1234
    ''' 567890" form.
    ''' </summary>
    Public Function getKlientenResultFailed(TaskID As String) As String
        Dim FailedDetails As String = ""
        Dim ds As DataSet = dbGHOST.getDS($"Select SVNR,info from SVSTaskKlienten where (taskid='{sqlEsc(TaskID)}' and status='closed' and info like 'Fehler:%');")
        If ds Is Nothing Then Return ""
        For Each Row As DataRow In ds.Tables(0).Rows
            Dim SVNR As String = formatSVNR(CStr(Row("SVNR")))
            FailedDetails &= SVNR & ": " & n2s(Row("info")) & vbCrLf
        Next
        Return FailedDetails
    End Function

    ''' <summary>
    ''' Copies the single SVSTask row of the task into TSet and returns False only when the query
    ''' gives Nothing. A valid SVS_OrganisationsID overrides the row's OrganisationsID.
    ''' ZUS_MITARBEITERID goes through n2s, while every other column is converted directly with
    ''' CStr, CInt, CLng or CBool.
    ''' </summary>
    Public Function loadSettings(TaskID As String, ByRef TSet As SVSSettings) As Boolean

        Dim ds As DataSet = dbGHOST.getDS("select * from SVSTask where taskid='" & sqlEsc(TaskID) & "';")
        If ds Is Nothing Then
            Return False
        End If
        TSet.IDAutBenutzernameCrypt = bmdecryptifnot(CStr(ds.Tables(0).Rows(0).Item("IDAutBenutzernameCrypt")), "IDAutBenutzernameCrypt")
        TSet.IDAutPasswortCrypt = bmdecryptifnot(CStr(ds.Tables(0).Rows(0).Item("IDAutPasswortCrypt")), "IDAutPasswortCrypt")
        TSet.USPTeilnehmer = CStr(ds.Tables(0).Rows(0).Item("USPTeilnehmer"))
        TSet.USPBenutzer = CStr(ds.Tables(0).Rows(0).Item("USPBenutzer"))
        TSet.OrganisationsID = CStr(ds.Tables(0).Rows(0).Item("OrganisationsID"))
        If isvalidSetting(SVS_OrganisationsID) Then
            doLogDbg($"OrganisationsID {SVS_OrganisationsID} wird aus Parameter angewendet.")
            TSet.OrganisationsID = SVS_OrganisationsID
        End If
        TSet.Jahr = CInt(ds.Tables(0).Rows(0).Item("Jahr"))
        TSet.AnzVorjahre = CInt(ds.Tables(0).Rows(0).Item("AnzVorjahre"))
        TSet.Quartal = CInt(ds.Tables(0).Rows(0).Item("Quartal"))
        TSet.BeitragsvorschreibungPDFaktuell = CBool(ds.Tables(0).Rows(0).Item("BeitragsvorschreibungPDFaktuell"))
        TSet.AntraegePDF = CBool(ds.Tables(0).Rows(0).Item("AntraegePDF"))
        TSet.BeitragsvorschreibungenPDF = CBool(ds.Tables(0).Rows(0).Item("BeitragsvorschreibungenPDF"))
        TSet.JahreskontenPDF = CBool(ds.Tables(0).Rows(0).Item("JahreskontenPDF"))
        TSet.BescheinigungenPDF = CBool(ds.Tables(0).Rows(0).Item("BescheinigungenPDF"))
        TSet.ErfassteKlientenHolen = CBool(ds.Tables(0).Rows(0).Item("ErfassteKlientenHolen"))
        TSet.AnmeldeSVNRListe = CStr(ds.Tables(0).Rows(0).Item("AnmeldeSVNRListe"))
        TSet.KlientenAusschlussListe = CStr(ds.Tables(0).Rows(0).Item("KlientenAusschlussListe"))
        TSet.NTCS_Benutzer = CStr(ds.Tables(0).Rows(0).Item("NTCSBenutzer"))
        TSet.FirmennummerMA = CLng(ds.Tables(0).Rows(0).Item("FirmennummerMA"))
        TSet.PersonenIDMA = CStr(ds.Tables(0).Rows(0).Item("PersonenIDMA"))
        TSet.BenutzerEMail = CStr(ds.Tables(0).Rows(0).Item("BenutzerEMail"))
        TSet.ZUS_MIT_FIRMENNR = CLng(ds.Tables(0).Rows(0).Item("ZUS_MIT_FIRMENNR"))
        TSet.ZUS_MITARBEITERID = n2s(ds.Tables(0).Rows(0).Item("ZUS_MITARBEITERID"))

        Return True

    End Function
    ''' <summary>
    ''' Appends to the caller's list without clearing it. The state is matched with LIKE, so
    ''' wildcards are honoured. TOP and the counter both cap the rows at maxcnt, and ordering by
    ''' OrganisationsID then id keeps clients of one organisation together across slices.
    ''' </summary>
    Public Function loadKlienten(TaskID As String, ByRef Klienten As List(Of SVSKlient), Optional qstate As String = "open", Optional maxcnt As Integer = 9999) As Boolean
        Dim anz As Integer = 0
        Dim ds As DataSet = dbGHOST.getDS($"select TOP {maxcnt} * from SVSTaskKlienten where (taskid='{sqlEsc(TaskID)}' and status like '{sqlEsc(qstate)}') order by OrganisationsID,id;")
        If ds Is Nothing Then Return False
        For Each Row As DataRow In ds.Tables(0).Rows
            Dim KL As New SVSKlient
            KL.SVNR = CStr(Row("SVNR"))
            KL.PER_FIRMENNR = CLng(Row("PER_FIRMENNR"))
            KL.PER_PERSONENID = CStr(Row("PER_PERSONENID"))
            KL.OrganisationsID = CStr(Row("OrganisationsID"))
            Klienten.Add(KL)
            anz += 1
            If anz >= maxcnt Then Exit For
        Next
        Return True
    End Function

    ''' <summary>
    ''' For every SVNR listed more than once in the task, it keeps the row with first(id) and
    ''' deletes the others. It returns True only when the duplicate query gives Nothing; otherwise
    ''' it returns False, and SVSCockpit_init then recounts the open clients.
    ''' </summary>
    Public Function checkKlienten(TaskID As String) As Boolean
        doLogDbg("Übergebene SV-Nummern werden auf Duplikate überprüft...")
        Dim ds As DataSet = dbGHOST.getDS($"select SVNR,first(id) as iid from SVSTaskKlienten where taskid='{sqlEsc(TaskID)}' group by SVNR having count(id)>1;")
        If ds Is Nothing Then Return True
        For Each Row As DataRow In ds.Tables(0).Rows
            Dim SVNR As String = CStr(Row("SVNR"))
            Dim firstid As Long = CLng(Row("iid"))
            dbGHOST.execSQL($"delete * from SVSTaskKlienten where SVNR='{sqlEsc(SVNR)}' and taskid='{sqlEsc(TaskID)}' and id<>{firstid};")
            doLogDbg($"{SVNR} wurde mehrfach übergeben -> {dbGHOST.affectedRows} Duplikate wurden entfernt...")
        Next
        Return False
    End Function

    ''' <summary>
    ''' Clears the keep-open flags so the close is allowed, waits about two minutes, and discards
    ''' the session only when BrowserClose reports success. On timeout or failure the session stays,
    ''' and it returns False. It returns False at once when there is no session.
    ''' </summary>
    Public Function SVSCockpit_BrowserClose() As Boolean
        If IsNothing(SVS) Then Return False
        doLogDbg("Aktiver Browser wird geschlossen.", "SVS")
        SVS.Settings.browser.doNotClose = False
        SVS.Settings.doNotLogout = False
        Dim TaskCompletionSource = New TaskCompletionSource(Of Boolean)
        Task.Run(Async Function()
                     Dim result = Await SVS.BrowserClose(True)
                     TaskCompletionSource.SetResult(result)
                 End Function)
        ' Warten auf das Abschließen des asynchronen Tasks
        Dim stopwatch As Stopwatch = New Stopwatch()
        stopwatch.Start()
        While Not TaskCompletionSource.Task.IsCompleted = True And stopwatch.Elapsed.Minutes < 2
            Thread.Sleep(1000) ' Kurze Pause, um die CPU-Last zu verringern
        End While
        stopwatch.Stop()
        stopwatch.Reset()

        ' Check if the task took too long
        If TaskCompletionSource.Task.IsCompleted = False Then
            doLogErr("Timeout beim Schließen des aktiven Browsers.", "SVS")
            Return False
        End If
        If Not TaskCompletionSource.Task.Exception Is Nothing Then
            doLogErr("Fehler beim Schließen des aktiven Browsers.", "SVS")
            Return False
        End If
        If TaskCompletionSource.Task.Result = True Then
            doLogDbg("Aktiver Browser wurde erfolgreich geschlossen.", "SVS")
            SVS = Nothing
            Return True
        Else
            doLogErr("Fehler beim Schließen des aktiven Browsers.", "SVS")
            Return False
        End If
    End Function


    ''' <summary>
    ''' With a TaskID, every other svs_cockpit_teiltask or svs_cockpit_init task is first marked
    ''' ended with an error, and the function returns True when no session exists. With an empty
    ''' TaskID this step is skipped, so a session must exist. It then lets FinishMain close and log
    ''' out, closes a still-open browser, and discards the session.
    ''' </summary>
    Public Function SVSCockpit_exit(TaskID As String) As Boolean

        'cleanup
        If Not TaskID = "" Then
            dbGHOST.execSQL("update tasks set state='beendet',taskstate=" & TaskStates.TaskError & ",closedat=" & dt2str(Now) & $" where taskid <> '{sqlEsc(TaskID)}' and fx like 'svs_cockpit_teiltask%'")
            dbGHOST.execSQL("update tasks set state='beendet',taskstate=" & TaskStates.TaskError & ",closedat=" & dt2str(Now) & $" where taskid <> '{sqlEsc(TaskID)}' and fx like 'svs_cockpit_init%'")
            If IsNothing(SVS) Then Return True
            doLogDbg("Vorherige SVS-Sitzung noch aktiv > beenden...")
        End If

        setTaskStatus(TaskID, "läuft", "SVS-Cockpit cleanup", "run")

        SVS.Settings.browser.doNotClose = False
        SVS.Settings.doNotLogout = False
        Dim TaskCompletionSource = New TaskCompletionSource(Of Boolean)
        Task.Run(Async Function()
                     ' The close and logout flags were cleared just above, so FinishMain may end
                     ' the portal session.
                     Dim result = Await SVS.FinishMain
                     TaskCompletionSource.SetResult(result)
                 End Function)
        ' Warten auf das Abschließen des asynchronen Tasks
        Dim stopwatch As Stopwatch = New Stopwatch()
        stopwatch.Start()


        setTaskStatus(TaskID, "läuft", "Warte 2 min auf Fertigstellung...", "run")

        While Not TaskCompletionSource.Task.IsCompleted = True And stopwatch.Elapsed.Minutes < 2
            Thread.Sleep(1000) ' Kurze Pause, um die CPU-Last zu verringern
        End While
        stopwatch.Stop()
        stopwatch.Reset()

        ' Check if the task took too long
        If TaskCompletionSource.Task.IsCompleted = False Then
            doLogErr("Timeout beim Beenden der Sitzung.", "SVS")
            Return False
        End If
        If Not TaskCompletionSource.Task.Exception Is Nothing Then
            doLogDbg("Vorherige SVS Sitzung wurde eventuell nicht erfolgreich beendet.")
        End If
        ' Reading Result is done even after an exception was logged; the outcome is only logged
        ' either way, and cleanup continues.
        If TaskCompletionSource.Task.Result = True Then
            doLogDbg("Vorherige SVS Sitzung wurde erfolgreich beendet.")
        Else
            doLogDbg("Vorherige SVS Sitzung wurde ev. nicht vollständig beendet.")
        End If

        setTaskStatus(TaskID, "läuft", "SVS-Cockpit cleanup abgeschlossen.", "run")

        doLogDbg("Vorherige SVS-Sitzung wurde beendet.")

        If SVS.IsBrowserOpen() Then SVSCockpit_BrowserClose()

        SVS = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Validates the request, prepares the session and schedules the first subtask on the same task
    ''' row. Each early failure deletes this task's SVSTaskKlienten and SVSTask rows so the request
    ''' is discarded. Once enaTasks(False, False) has run, every exit calls enaTasks(True, True)
    ''' again.
    ''' </summary>
    Public Function SVSCockpit_init(TaskID As String)

        If getTaskState(TaskID) = "läuft" Then
            doLogDbg("Task läuft bereits.")
            Return False
        End If

        If Not GhostLic.IsSVSLicenced Then
            doLogErr("Keine Lizenz für SVS-Cockpit!")
            setTaskStatus(TaskID, "ERROR!", "Keine Lizenz für SVS-Cockpit", "stop")
            dbGHOST.execSQL($"delete * from SVSTaskKlienten where taskid='{sqlEsc(TaskID)}';")
            dbGHOST.execSQL($"delete * from SVSTask where taskid='{sqlEsc(TaskID)}';")
            Return False
        End If

        ' Only one SVS job may run at a time: any other running teiltask or init task aborts this
        ' one.
        Dim ds As DataSet = dbGHOST.getDS("select taskid from tasks where taskid<>'" & sqlEsc(TaskID) & "' and (fx like 'svs_cockpit_teiltask%' or fx like 'svs_cockpit_init%') and taskstate=" & TaskStates.TaskRunning & ";")
        If Not ds Is Nothing Then
            Dim foundTask As String = ds.Tables(0).Rows(0).Item(0)
            doLogErr($"Ein anderer Task ({foundTask}) läuft bereits! Abbruch!")
            setTaskStatus(TaskID, "ERROR!", "Ein anderer Task läuft bereits! Abbruch!", "stop")
            dbGHOST.execSQL($"delete * from SVSTaskKlienten where taskid='{sqlEsc(TaskID)}';")
            dbGHOST.execSQL($"delete * from SVSTask where taskid='{sqlEsc(TaskID)}';")
            Return False
        End If
        Dim lastServerConnect As String = dbGHOST.getSetting("hide_sys_Ghost_LastServerConnect")
        ' A leading "!" is stripped before the value is parsed as a date. More than 6 hours since
        ' the last connection aborts the task.
        If lastServerConnect.StartsWith("!") Then lastServerConnect = lastServerConnect.Substring(1)
        Dim LastServerConnectHours As Long = DateDiff(DateInterval.Hour, CDate(lastServerConnect), Date.Now)
        If LastServerConnectHours > 6 Then
            doLogErr($"Letzte Verbindung zum Updateserver vor {LastServerConnectHours} Stunden ({lastServerConnect})")
            doLogErr("Verbindung zum Updateserver muss gewährleistet sein! Abbruch!")
            setTaskStatus(TaskID, "ERROR!", "Verbindung zum Updateserver muss gewährleistet sein! Abbruch!", "stop")
            dbGHOST.execSQL($"delete * from SVSTaskKlienten where taskid='{sqlEsc(TaskID)}';")
            dbGHOST.execSQL($"delete * from SVSTask where taskid='{sqlEsc(TaskID)}';")
            Return False
        End If

        ' Counters from an earlier run are reset; TeilTaskCurrent is set only after a successful
        ' init.
        TotalDocs = 0
        TeilTaskTotal = 0
        AbgefragteKlienten = 0
        VerbleibendeKlienten = 0

        dbGHOST.execSQL("update tasks set orgstart=now(),state='läuft',taskstate=" & TaskStates.TaskRunning & " where taskid='" & sqlEsc(TaskID) & "'")

        If Not isvalidSetting(SVS_DokKat) Then
            doLogErr($"SVS DokKat Einstellung muss ausgefüllt sein! Aktuell: {SVS_DokKat}")
            setTaskStatus(TaskID, "ERROR!", "SVS DokKat Einstellung muss ausgefüllt sein!", "stop")
            dbGHOST.execSQL($"delete * from SVSTaskKlienten where taskid='{sqlEsc(TaskID)}';")
            dbGHOST.execSQL($"delete * from SVSTask where taskid='{sqlEsc(TaskID)}';")
            Return False
        End If

        If Not SVS_Notification_eMail.Contains("@") Then
            doLogErr($"SVS Notification EMail Einstellung muss ausgefüllt sein! Aktuell: {SVS_Notification_eMail}")
            setTaskStatus(TaskID, "ERROR!", "SVS Notification EMail Einstellung muss ausgefüllt sein!", "stop")
            dbGHOST.execSQL($"delete * from SVSTaskKlienten where taskid='{sqlEsc(TaskID)}';")
            dbGHOST.execSQL($"delete * from SVSTask where taskid='{sqlEsc(TaskID)}';")
            Return False
        End If

        ' Task processing is switched off while an older session is torn down and the new one is
        ' built.
        enaTasks(False, False)

        ' A session left from an earlier run is ended through SVSCockpit_exit, which also marks
        ' other SVS task rows as ended.
        If Not IsNothing(SVS) Then
            doLogDbg("Hintergrund Task ist noch vorhanden -> wird beendet...")
            SVSCockpit_exit(TaskID)
            doLogDbg("Hintergrund Task wurde beendet.")
        End If

        CleanUpBrowsers()

        ds = dbGHOST.getDS($"select count(*) from SVSTaskKlienten where(taskid='{sqlEsc(TaskID)}' and status='open');")
        If Not ds Is Nothing Then GesamtAbfrageKlienten = CInt(nc2z(ds.Tables(0).Rows(0).Item(0)))
        If GesamtAbfrageKlienten = 0 Then
            doLogErr("Keine Klienten zur Abfrage übergeben. ABBRUCH")
            setTaskStatus(TaskID, "ERROR!", "Keine Klienten zur Abfrage übergeben.", "stop")
            enaTasks(True, True)
            dbGHOST.execSQL($"delete * from SVSTaskKlienten where taskid='{sqlEsc(TaskID)}';")
            dbGHOST.execSQL($"delete * from SVSTask where taskid='{sqlEsc(TaskID)}';")
            Return False
        End If

        doLogDbg("SVS-Cockpit wurde gestartet.")
        Dim TSet = New SVSSettings
        If loadSettings(TaskID, TSet) = False Then
            doLogErr("Settings konnten nicht erfolgreich geladen werden.")
            setTaskStatus(TaskID, "ERROR!", "Task wurde mit einem Fehler beendet.", "stop")
            enaTasks(True, True)
            dbGHOST.execSQL($"delete * from SVSTaskKlienten where taskid='{sqlEsc(TaskID)}';")
            dbGHOST.execSQL($"delete * from SVSTask where taskid='{sqlEsc(TaskID)}';")
            Return False
        End If

        doLogDbg($"Jahr: {TSet.Jahr}, Quartal:{TSet.Quartal} ({SVS_Quartal_Variante})")

        ' After duplicates are removed, the open count is read again, so TeilTaskTotal is based on
        ' unique clients.
        If Not checkKlienten(TaskID) = True Then
            Dim uvor As Integer = GesamtAbfrageKlienten
            Dim ds2 As DataSet = dbGHOST.getDS($"select count(*) from SVSTaskKlienten where(taskid='{sqlEsc(TaskID)}' and status='open');")
            If Not ds2 Is Nothing Then GesamtAbfrageKlienten = CInt(nc2z(ds2.Tables(0).Rows(0).Item(0)))
            doLogDbg($"{uvor} Klient(en) zur Abfrage übergeben -> Korrigiert durch Dublikatsprüfung auf {GesamtAbfrageKlienten} Klient(en).")
        End If

        ' Output goes to a folder beside the running assembly, named after the TaskID without its
        ' extension; it is created when missing.
        Dim outputpath As String = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), System.IO.Path.GetFileNameWithoutExtension(TaskID))
        If Not IO.Directory.Exists(outputpath) Then IO.Directory.CreateDirectory(outputpath)

        doLogDbg($"Ausgabepfad: {outputpath}")
        'SVS Task Output
        Dim logpath As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "log")

        ' Every progress message is appended to a daily file "SVS_yyyyMMdd.log" under logpath, and
        ' write errors are ignored. Debug messages go to the debug log unless they are session or
        ' click noise; status messages update the task status; errors update both status tables
        ' and the error log.
        SVS = New USPSVS(Sub(progress As USPSVS.TaskStatus)
                             Dim zeitStr As String = DateTime.Now.ToString("HH:mm:ss.fff")
                             Dim logFile As String = String.Empty
                             Try
                                 logFile = Path.Combine(logpath, $"SVS_{DateTime.Now.ToString("yyyyMMdd")}.log")
                                 Using sw As New StreamWriter(logFile, True)
                                     sw.WriteLine($"{zeitStr}{vbTab}{progress.Type.ToString()}{vbTab}{progress.Topic.ToUpper()}{vbTab}{progress.Message}{vbTab}{progress.Data}")
                                 End Using
                             Catch ex As Exception
                             End Try
                             If progress.Type = USPSVS.MessageTypes.Debug Then
                                 If Not progress.Message.StartsWith("SessionService") And Not progress.Message.Contains("click") Then
                                     ' JSON responses are logged as "Timeout Status:"; if no start
                                     ' time is set, an open browser is closed.
                                     If progress.Message.StartsWith("JSON Response:") Then
                                         Dim timeoutStatus As String = progress.Message.Replace("JSON Response:", "Timeout Status:")
                                         doLogDbg($"{timeoutStatus} {progress.Data}", "SVS")
                                         If IsNothing(StartZeitpunkt) Then
                                             doLogDbg("Aktiver Browser ohne Task wurd erkannt.", "SVS")
                                             If SVS.IsBrowserOpen() Then SVSCockpit_BrowserClose()
                                         End If
                                     Else
                                         doLogDbg($"{progress.Message} {progress.Data}", "SVS")
                                     End If
                                 End If
                             ElseIf progress.Type = USPSVS.MessageTypes.Status Then
                                 ' The IDAustria comparison value is shown through
                                 ' setSVSTaskStatus rather than the generic task status.
                                 If progress.Topic = "IDAustria" And progress.Message = "Vergleichswert" Then
                                     setSVSTaskStatus(TaskID, "läuft", $"IDAustria Vergleichswert:  {progress.Data}", $"IDAustria Vergleichswert:  {progress.Data}")
                                 Else
                                     Dim statusText As String = progress.Data
                                     If statusText = "" Then statusText = progress.Message
                                     setTaskStatus(TaskID, "läuft", statusText, "run")
                                 End If
                             ElseIf progress.Type = USPSVS.MessageTypes.[Error] Then
                                 setTaskStatus(TaskID, "FEHLER!", progress.Message, "run")
                                 setSVSTaskStatus(TaskID, "FEHLER!", progress.Message, "", progress.Message)
                                 doLogErr(progress.Message, "SVS")
                             End If
                         End Sub)
        doLogDbg($"BasisTO:{SVS_BasisTimeout}, SignaturTO: {SVS_SignaturTimeout}, Klienten pro Teiltask:{SVS_SubTasks_Klientenanzahl}, Teiltask Abstand:{SVS_SubTasks_Gap}, Aufgabe ab:{SVS_Aufgabe_ab_Laufzeit}, Autoanmeldung: {SVS_Autoanmeldung}, BrowserV: {sys_Browser_Visible}")
        SVS.LimitedUsageEncrypt = valnenexEncrypt("VALNENEX" & DateTime.Now.ToString("MMyyyydd") & "Ghost")
        ' Unit conversion: for example, SVS_SignaturTimeout 5 gives 300000 ms and SVS_BasisTimeout
        ' 30 gives 30000 ms; the signature page timeout is fixed at 15 seconds.
        SVS.Settings.browser.signaturTimeout = SVS_SignaturTimeout * 60 * 1000
        SVS.Settings.browser.baseTimeout = SVS_BasisTimeout * 1000
        SVS.Settings.browser.SignaturPageTimeout = 15000
        SVS.Settings.browser.BrowserPath = Path.Combine(My.Application.Info.DirectoryPath, "WebBrowser")
        SVS.Settings.browser.CleanTempDownloadfolder = True

        SVS.Settings.LogPath = logpath
        ' The browser runs headless unless sys_Browser_Visible is set.
        SVS.Settings.browser.headless = Not sys_Browser_Visible

        SVS.Settings.OutputPath = outputpath

        SVS.Settings.userauth.IDAutBenutzername = TSet.IDAutBenutzernameCrypt
        SVS.Settings.userauth.IDAutPasswort = TSet.IDAutPasswortCrypt

        ' Both USP values are required; without them the just-built session is discarded and the
        ' task rows are deleted.
        If TSet.USPTeilnehmer = String.Empty Or TSet.USPBenutzer = String.Empty Then
            setTaskStatus(TaskID, "ERROR!", "Task wurde mit einem Fehler vorzeitig beendet.", "stop")
            doLogErr("Kein USP-Teilnehmer und/oder USP-Benutzer übergeben!")
            SVS = Nothing
            enaTasks(True, True)
            dbGHOST.execSQL($"delete * from SVSTaskKlienten where taskid='{sqlEsc(TaskID)}';")
            dbGHOST.execSQL($"delete * from SVSTask where taskid='{sqlEsc(TaskID)}';")
            Return False
        End If
        SVS.Settings.userauth.USPTeilnehmer = TSet.USPTeilnehmer
        SVS.Settings.userauth.USPBenutzer = TSet.USPBenutzer
        SVS.Settings.OrganisationsID = TSet.OrganisationsID

        ' The session is kept open after MainTasksInit so the first subtask can continue with it.
        SVS.Settings.browser.doNotClose = True
        SVS.Settings.doNotLogout = True

        If GesamtAbfrageKlienten = 0 Then
            doLogDbg("Keine Klienten zur Abfrage übergeben.")
            SVS.Settings.browser.doNotClose = False
            SVS.Settings.doNotLogout = False
        Else
            ' For example, 23 clients at 10 per subtask give ceiling(2.3) = 3 subtasks.
            TeilTaskTotal = CInt(Math.Ceiling(GesamtAbfrageKlienten / SVS_SubTasks_Klientenanzahl))
            doLogDbg($"{GesamtAbfrageKlienten} Klient(en) zur Abfrage übergeben. {TeilTaskTotal} Teiltask(s) benötigt.")
        End If

        Dim TaskCompletionSource = New TaskCompletionSource(Of Boolean)
        Task.Run(Async Function()
                     Dim result = Await SVS.MainTasksInit
                     TaskCompletionSource.SetResult(result)
                 End Function)
        ' Warten auf das Abschließen des asynchronen Tasks
        Dim stopwatch As Stopwatch = New Stopwatch()
        stopwatch.Start()
        ' Initialization may take up to about five minutes before it counts as timed out.
        While Not TaskCompletionSource.Task.IsCompleted = True And stopwatch.Elapsed.Minutes < 5
            Thread.Sleep(1000) ' Kurze Pause, um die CPU-Last zu verringern
        End While
        stopwatch.Stop()
        stopwatch.Reset()

        ' Check if the task took too long
        If TaskCompletionSource.Task.IsCompleted = False Then
            doLogErr($"Der SVS-Initialisierungstask wurde nicht in der vorhergesehenden Zeit abgeschlossen.{TaskID}")
            setTaskStatus(TaskID, "FEHLER!", "Der SVS-Task wurde nicht in der vorhergesehenden Zeit abgeschlossen.", "stop")
            If SVS.IsBrowserOpen() Then SVSCockpit_BrowserClose()
            SVS = Nothing
            enaTasks(True, True)
            Return False
        End If
        If Not TaskCompletionSource.Task.Exception Is Nothing Then
            setTaskStatus(TaskID, "FEHLER!", "ABBRUCH! Der SVS-Task ist unerwartet abgebrochen!", "stop")
            If SVS.IsBrowserOpen() Then SVSCockpit_BrowserClose()
            SVS = Nothing
            enaTasks(True, True)
            Return False
        End If
        If TaskCompletionSource.Task.Result = False Then
            setTaskStatus(TaskID, "FEHLER!", "Der SVS-Initialisierungstask konnte nicht erfolgreich ausgeführt werden.", "stop")
            If SVS.IsBrowserOpen() Then SVSCockpit_BrowserClose()
            SVS = Nothing
            enaTasks(True, True)
            Return False
        End If

        ' INITOK marks in the SVS task status that initialization succeeded.
        setSVSTaskStatus(TaskID, "beendet", "Der SVS-Initialisierungstask wurde erfolgreich beendet.", "INITOK")

        ' Both timers start only after a successful init, so interim reports and runtime estimates
        ' measure from here.
        LastZwischenAufgabe = Now
        StartZeitpunkt = Now

        If GesamtAbfrageKlienten > 0 Then
            VerbleibendeKlienten = GesamtAbfrageKlienten

            TeilTaskCurrent = 1

            'Start Teiltasks
            Dim StartTimeStr As String = String.Empty

            If SVS_TaskStart_Time = "*" Then
                doLogDbg("1. Teiltask wird umgehend gestartet...")
                StartTimeStr = dt2str(Now)
            Else
                ' "h" is turned into ":" before splitting, so "7h30" and "7:30" both give {7, 30}
                ' and today at 07:30. A value without exactly two numeric parts, such as "8",
                ' leaves StartTimeStr empty and falls back to now.
                Dim parts As String() = SVS_TaskStart_Time.ToLower.Replace("h", ":").Split(":"c)
                If parts.Length = 2 AndAlso (getInt(parts(0), -1) >= 0 And getInt(parts(1), -1) >= 0) Then
                    doLogDbg($"1. Teiltask wird um {SVS_TaskStart_Time} gestartet...")
                    StartTimeStr = dt2str(New DateTime(Now.Year, Now.Month, Now.Day, CInt(parts(0)), CInt(parts(1)), 0))
                End If
                If StartTimeStr = String.Empty Then
                    doLogDbg($"1. Teiltask wird umgehend gestartet (fehlerhafter Startzeitparameter)...")
                    StartTimeStr = dt2str(DateAdd(DateInterval.Minute, 0, Now))
                End If
            End If

            ' Turns the init task row into the first subtask by changing its function and start
            ' time while keeping the TaskID, so SVSCockpit_teiltask finds the same SVSTask and
            ' SVSTaskKlienten rows.
            dbGHOST.execSQL($"update tasks set closedat=NULL,fx='svs_cockpit_teiltask;',start={StartTimeStr},aufgabe='SVS-Cockpit Teiltask Abfrage ({TeilTaskCurrent}/{TeilTaskTotal})',ausgabe='Teiltask ({TeilTaskCurrent}/{TeilTaskTotal}) angelegt',state='warten',taskstate=" & TaskStates.TaskRunning & $",progress=0,errorcode=0 where taskid='{sqlEsc(TaskID)}';")
            enaTasks(True, True)
            Return True
        End If

        SVSCockpit_exit(TaskID)
        StartZeitpunkt = Nothing
        SVS = Nothing
        CleanUpBrowsers()
        enaTasks(True, True)
        Return False

    End Function

    ''' <summary>
    ''' Puts a space after the first four characters: "1234567890" becomes "1234 567890".
    ''' </summary>
    Public Function formatSVNR(SVNR As String) As String
        Return SubStr(SVNR, 0, 4) & " " & SubStr(SVNR, 4)
    End Function

    ''' <summary>
    ''' Runs cleanupbrowser.exe from the application folder with the WebBrowser folder as its
    ''' argument. Exit code 0 is logged as no open browser windows; otherwise the output is logged.
    ''' It returns False when the tool writes anything to stderr or an exception occurs.
    ''' </summary>
    Public Function CleanUpBrowsers() As Boolean
        doLogDbg("Browser cleanup...")
        Try
            Dim processStartInfo As New ProcessStartInfo With {
               .FileName = My.Application.Info.DirectoryPath & "\cleanupbrowser.exe",
               .Arguments = Path.Combine(My.Application.Info.DirectoryPath, "WebBrowser"),
               .RedirectStandardOutput = True,
               .RedirectStandardError = True,
               .UseShellExecute = False,
               .CreateNoWindow = True
                }

            ' Start the process
            Using process As New Process()
                process.StartInfo = processStartInfo

                ' Execute the program and pass arguments
                process.Start()

                ' Read output and error streams
                Dim output As String = process.StandardOutput.ReadToEnd()
                ' Both streams are read to the end before WaitForExit, so this call blocks until
                ' the tool closes them.
                Dim errorOutput As String = process.StandardError.ReadToEnd()


                ' Wait for the process to complete
                process.WaitForExit()

                ' Process output and error streams
                If process.ExitCode = 0 Then
                    doLogDbg("Keine aktiven Browserfenster geöffnet.")
                Else
                    doLogDbg(output)
                End If
                If Not String.IsNullOrEmpty(errorOutput) Then
                    doLogErr(errorOutput, "CleanUpBrowsers")
                    Return False
                End If

            End Using
            Return True

        Catch ex As Exception
            ' Log the exception
            doLogErr("Exception:" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Doubles single quotes so values can be embedded in the quoted SQL strings of this module
    ''' ("a'b" becomes "a''b"); Nothing becomes an empty string.
    ''' </summary>
    Private Function sqlEsc(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

End Module
