' Runs WeBeKu fetches as database-tracked tasks and moves task start times forward in the tasks
' table of dbGHOST. Each start_webeku_ function builds a WEBEKU object with output, browser and
' log paths and login data. It runs one fetch on a background thread and polls for up to about
' four minutes. It then turns the outcome into a final setTaskStatus call. While the fetch runs,
' WEBEKU status updates go through a callback to WebEKUupdateStatus2 with the firm, task ID and
' log path. taskSetNewStartzeit and setTaskStartnValues reschedule a task by updating its start
' time, restart count and state in one UPDATE.
Imports System.Collections.Concurrent
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports ICSharpCode.SharpZipLib.Zip
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor
Imports WEBEKUHelper
Imports VALNENEXGhost

Partial Public Module TaskFX

    Public Class TaskDetails
        Public TaskID As String
        Public ParentTaskID As String
        Public Repeat As Integer
        Public Start As Date
        Public OrgStart As Date
        Public Ausgabe As String
        Public Aufgabe As String
        Public FX As String
        Public State As String
        Public TaskState As TaskFX.TaskStates
        Public Restarts As Integer
        Public Progress As Integer
        Public Closedat As Date
        Public quelle As String
    End Class

    Public Class FBEntry
        Public FBNum As String
        Public FirmenNr As String
        Public PersID As String
        Public flag As Integer
    End Class

    ''' <summary>
    ''' Both counters start at zero, so a new instance can be incremented without setup.
    ''' </summary>
    Public Class SVSCounter
        Public Monat As String
        Public AnzahlSVNR As Integer = 0
        Public AnzahlDoc As Integer = 0
    End Class

    ''' <summary>
    ''' XmlType puts this class into a fixed XML namespace, so serialized state elements are
    ''' qualified by that namespace rather than the default one.
    ''' </summary>
    <System.Xml.Serialization.XmlType(Namespace:="http://solnedex.net/bmdghost")>
    Public Class TaskState
        Public State As TaskStates
        Public Progress As Integer
        Public ErrorCode As TaskErrors
    End Class

    ''' <summary>
    ''' Inherits State, Progress and ErrorCode and adds a free-text description, serialized in the
    ''' same namespace.
    ''' </summary>
    <System.Xml.Serialization.XmlType(Namespace:="http://solnedex.net/bmdghost")>
    Public Class TaskState2
        Inherits TaskState
        Public ErrorDescription As String
    End Class

    ''' <summary>
    ''' A separate shape, not derived from TaskState: it uses TaskStates2 and carries a progress
    ''' text, and it has no XmlType attribute.
    ''' </summary>
    Public Class SVSTaskState
        Public State As TaskStates2
        Public Progress As Integer
        Public ProgressText As String
        Public ErrorDescription As String
    End Class



    ''' <summary>
    ''' Reschedules a task to now plus mins minutes and secs seconds. It clears closedat, sets state
    ''' 'warten' and TaskNone, and raises the restart counter. It returns False for an empty TaskID
    ''' or when the lookup returns no DataSet.
    ''' </summary>
    Function taskSetNewStartzeit(ByVal TaskID, ByVal mins, Optional secs = 0) As Boolean
        If TaskID <> "" Then
            ' Single quotes in the ID are doubled so the value stays inside the SQL string
            ' literal. The same is done in every statement below.
            Dim ds As DataSet = dbGHOST.getDS("select aufgabe,restarts from tasks where taskid='" & Replace(TaskID, "'", "''") & "'")
            If Not ds Is Nothing Then
                Dim aufgabe = ds.Tables(0).Rows(0).ItemArray(0)
                ' The stored restart count is passed through nc2z and increased by one. The UPDATE
                ' below writes it back, so each reschedule counts once.
                Dim restarts As Integer = nc2z(ds.Tables(0).Rows(0).ItemArray(1)) + 1
                ' Minutes and seconds are added in turn. For example, mins=5 and secs=30 at
                ' 10:00:00 give 10:05:30.
                Dim dnt = DateAdd(DateInterval.Minute, mins, Now)
                dnt = DateAdd(DateInterval.Second, secs, dnt)
                doLogDbg("Neue Startzeit setzen:" & aufgabe & " (" & TaskID & ")")
                dbGHOST.execSQL("update tasks set closedat = NULL, restarts=" & restarts & ", start=" & dt2str(dnt) & ",state='warten',taskstate=" & TaskStates.TaskNone & " where taskid='" & Replace(TaskID, "'", "''") & "'")
                Return True
            Else
                doLogErr("Neue Startzeit konnte nicht gesetzt werden! TaskID {" & TaskID & "} nicht gefunden.")
                Return False
            End If
        End If
        Return False

    End Function

    ''' <summary>
    ''' Works like taskSetNewStartzeit, but stxt1 becomes the state column and stxt2, if not empty,
    ''' becomes ausgabe. The error description is stored only when given. The seconds offset is
    ''' always zero here.
    ''' </summary>
    Function setTaskStartnValues(ByVal TaskID, ByVal mins, ByVal stxt1, ByVal stxt2, icon, Optional errordescription = "")
        If sys_debug_html Then doLogDbg(stxt2, "")
        Dim err = ""
        ' The fragment starts with a comma because it is appended directly after the state
        ' assignment in the UPDATE.
        If errordescription <> "" Then err = ",errordescription='" & remBrk(makesafestring(errordescription)) & "'"

        Dim txt = ""
        ' This fragment ends with a comma because it sits between start and state. With an empty
        ' stxt2 and no error the SET list is just closedat, restarts, start, state and taskstate.
        If stxt2 <> "" Then
            txt = "ausgabe='" & Replace(stxt2, "'", "''") & "',"
        End If

        If TaskID <> "" Then
            Dim ds As DataSet = dbGHOST.getDS("select aufgabe,restarts from tasks where taskid='" & Replace(TaskID, "'", "''") & "'")
            If Not ds Is Nothing Then
                ' Columns are read by name here, where taskSetNewStartzeit reads them by position.
                Dim aufgabe = ds.Tables(0).Rows(0).Item("aufgabe")
                Dim restarts As Integer = nc2z(ds.Tables(0).Rows(0).Item("restarts")) + 1
                Dim dnt = DateAdd(DateInterval.Minute, mins, Now)
                dnt = DateAdd(DateInterval.Second, 0, dnt)
                doLogDbg("Neue Startzeit setzen:" & aufgabe & " (" & TaskID & ")")
                dbGHOST.execSQL("update tasks set closedat = NULL, restarts=" & restarts & ", start=" & dt2str(dnt) & "," & txt & "state='" & Replace(stxt1, "'", "''") & "'" & err & ",taskstate=" & TaskStates.TaskNone & " where taskid='" & Replace(TaskID, "'", "''") & "'")
                Return True
            Else
                doLogErr("Neue Startzeit konnte nicht gesetzt werden! TaskID {" & TaskID & "} nicht gefunden.")
                Return False
            End If
        End If
        Return False

    End Function

    ''' <summary>
    ''' When sys_internetcheck is off this always reports True without any network access; otherwise
    ''' the result of checkPing decides.
    ''' </summary>
    Function checkInternet()
        If Not sys_internetcheck Then
            Return True
        End If
        Return checkPing()
    End Function


    ''' <summary>
    ''' Fetches the Beitragskonto for one firm. It returns True only if WEBEKU.GKKBeitragskonto
    ''' finishes within the wait window without throwing and returns True. Every other outcome marks
    ''' the task with a FEHLER! status and returns False.
    ''' </summary>
    Function start_webeku_Beitragskonto24(ByVal TaskID As String, ByVal Firma As Long, ByVal BeitragskontoNr As String, ByVal FAStNrMan As String, ByVal FinOnlineTeilnehmer As String, ByVal FinOnlineBenutzer As String, ByVal FinOnlinePin As String, Zeitraum As Integer,
    ByVal BuDatVon As String, ByVal BuDatBis As String, ByVal BeiZRVon As String, ByVal BeiZRBis As String)

        setTaskStatus(TaskID, "läuft", "WeBeKu Beitragskonto holen wurde gestartet...", "run")

        ' Downloads go to a WeBeKu folder beside the running assembly, created on first use.
        Dim sOutputPath2 = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "WeBeKu")
        If Not IO.Directory.Exists(sOutputPath2) Then
            IO.Directory.CreateDirectory(sOutputPath2)
        End If

        Dim firmaid2 = Firma.ToString
        Dim taskid2 = TaskID
        Dim disableSSL2 = False

        Dim BrowserPath2 = IO.Path.Combine(My.Application.Info.DirectoryPath, "WebBrowser")
        Dim LogPath2 = My.Application.Info.DirectoryPath & "\log"

        Dim wko As WEBEKU

        ' The ID, task and log path are copied into locals first, so the status callback captures
        ' those values.
        wko = New WEBEKU(Sub(ts As WEBEKU.TaskStatus) WebEKUupdateStatus2(firmaid2, taskid2, LogPath2, ts))

        wko.Settings.browser.BrowserPath = BrowserPath2
        wko.Settings.browser.CleanTempDownloadfolder = True
        wko.Settings.LogPath = LogPath2
        ' The browser runs hidden unless sys_Browser_Visible is set.
        wko.Settings.browser.headless = Not sys_Browser_Visible
        wko.Settings.browser.doNotClose = False
        wko.Settings.OutputPath = sOutputPath2


        wko.Settings.userauth.finon_Teilnehmer = FinOnlineTeilnehmer
        wko.Settings.userauth.finon_Benutzer = FinOnlineBenutzer
        wko.Settings.userauth.finon_PIN = FinOnlinePin

        wko.Settings.BeitragskontoNr = BeitragskontoNr

        wko.Settings.BuDatVon = BuDatVon
        wko.Settings.BuDatBis = BuDatBis

        wko.Settings.BeiZRVon = BeiZRVon
        wko.Settings.BeiZRBis = BeiZRBis

        wko.Settings.Buchungen_Beitragskonto = zu_WEBEKU_buchungen_beitragskonto
        ' The PDF of the account is requested only when the configured workflow is "aufgabe" or
        ' "dokument".
        wko.Settings.BeitragskontoPDF = IIf((zu_WEBEKU_beitragskonto_workflow = "aufgabe" Or zu_WEBEKU_beitragskonto_workflow = "dokument"), True, False)

        wko.Settings.Zeitraum = Zeitraum
        wko.Settings.Zeitraum_Default = zu_WEBEKU_Zeitraum

        ' Login values from the settings replace the ones passed in, each one separately. These
        ' are passed through valnenexEncrypt, while the passed-in values are used as they are. The
        ' log shows only the first four characters of the user name.
        If (zu_WEBEKU_Login_BEN <> "" Or zu_WEBEKU_Login_PIN <> "") Then
            If zu_WEBEKU_Login_BEN <> "" Then wko.Settings.userauth.finon_Benutzer = valnenexEncrypt(zu_WEBEKU_Login_BEN)
            If zu_WEBEKU_Login_PIN <> "" Then wko.Settings.userauth.finon_PIN = valnenexEncrypt(zu_WEBEKU_Login_PIN)
            doLogDbg("WeBeKu FinOn Login Benutzer und PIN aus Einstellungen werden verwendet. (" & Left(zu_WEBEKU_Login_BEN, 4) & "...)", "WeBeKu[Beitragskonto]")
        End If

        ' The async call's result or exception is moved into this completion source, so the
        ' synchronous polling loop below can inspect it.
        Dim tcs = New TaskCompletionSource(Of Boolean)()

        Dim t1 As Task = Task.Run(Async Function()
                                      Try
                                          Dim res = Await wko.GKKBeitragskonto()
                                          tcs.SetResult(res)
                                      Catch ex As Exception
                                          tcs.SetException(ex)
                                      End Try
                                  End Function)

        Dim sw As New Stopwatch
        sw.Start()
        ' Polls once per second. Elapsed.Minutes reaches 4 after four full minutes, so the wait
        ' lasts at most about four minutes plus one sleep.
        Do Until tcs.Task.IsCompleted Or sw.Elapsed.Minutes >= 4
            System.Threading.Thread.Sleep(1000)
        Loop
        sw.Stop()

        If Not tcs.Task.IsCompleted Then
            doLogErr("Der WeBeKu Task wurde nicht in der vorhergesehenden Zeit abgeschlossen.", "WeBeKu[Beitragskonto]")
            setTaskStatus(TaskID, "FEHLER!", "Der WeBeKu Task wurde nicht in der vorhergesehenden Zeit abgeschlossen.", "stop")
            Return False
        End If

        ' The fault check must come before reading Result, because Result on a faulted task throws
        ' instead of returning a value.
        If tcs.Task.Exception IsNot Nothing Then
            setTaskStatus(TaskID, "FEHLER!", "ABBRUCH! Der WeBeKu Task ist unerwartet abgebrochen!", "stop")
            Return False
        End If

        If Not tcs.Task.Result Then
            setTaskStatus(TaskID, "FEHLER!", "Der WeBeKu Task konnte nicht erfolgreich ausgeführt werden.", "stop")
            Return False
        End If

        setTaskStatus(TaskID, "beendet", "abgeschlossen.", "success")
        Return True

    End Function

    ''' <summary>
    ''' Fetches the employee count for one firm through WEBEKU.Beschaeftigtenstand, using the same
    ''' polling and outcome handling as start_webeku_Beitragskonto24. With getBoxItemOnly set,
    ''' Stichtag is not parsed and only the status text changes.
    ''' </summary>
    Function start_webeku_Beschaeftigtenstand24(ByVal TaskID As String, ByVal Firma As Long,
            ByVal BeitragskontoNr As String, ByVal FAStNrMan As String, ByVal Stichtag As String,
            ByVal FinOnlineTeilnehmer As String, ByVal FinOnlineBenutzer As String, ByVal FinOnlinePin As String,
            Optional ByVal getBoxItemOnly As Boolean = False)

        ' An account number that is empty or only spaces stops the task before any folder, browser
        ' or login setup.
        If Trim(BeitragskontoNr) = "" Then
            setTaskStatus(TaskID, "FEHLER!", "ABBRUCH! Beitragskontonummer feht!", "stop")
            doLogErr(String.Format("Beitragskontonummer feht! {0}", BeitragskontoNr), "WeBeKu")
            Return False
        End If


        Dim sOutputPath = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "WeBeKu")
        If Not IO.Directory.Exists(sOutputPath) Then
            IO.Directory.CreateDirectory(sOutputPath)
        End If


        Dim BrowserPath = IO.Path.Combine(My.Application.Info.DirectoryPath, "WebBrowser")
        Dim LogPath = My.Application.Info.DirectoryPath & "\log"

        Dim firmaid = Firma.ToString
        Dim taskid2 = TaskID
        Dim disableSSL = False
        Dim documentID As String = ""

        Dim wko As WEBEKU

        wko = New WEBEKU(Sub(ts As WEBEKU.TaskStatus) WebEKUupdateStatus2(firmaid, taskid2, LogPath, ts))

        wko.Settings.browser.BrowserPath = BrowserPath
        wko.Settings.browser.CleanTempDownloadfolder = True
        wko.Settings.LogPath = LogPath
        wko.Settings.browser.headless = Not sys_Browser_Visible
        wko.Settings.browser.doNotClose = False
        wko.Settings.OutputPath = sOutputPath

        wko.Settings.userauth.finon_Teilnehmer = FinOnlineTeilnehmer
        wko.Settings.userauth.finon_Benutzer = FinOnlineBenutzer
        wko.Settings.userauth.finon_PIN = FinOnlinePin

        If (zu_WEBEKU_Login_BEN <> "" Or zu_WEBEKU_Login_PIN <> "") Then
            If zu_WEBEKU_Login_BEN <> "" Then wko.Settings.userauth.finon_Benutzer = valnenexEncrypt(zu_WEBEKU_Login_BEN)
            If zu_WEBEKU_Login_PIN <> "" Then wko.Settings.userauth.finon_PIN = valnenexEncrypt(zu_WEBEKU_Login_PIN)
            doLogDbg("WeBeKu FinOn Login Benutzer und PIN aus Einstellungen werden verwendet. (" & Left(zu_WEBEKU_Login_BEN, 4) & "...)", "WeBeKu[Beschaeftigtenstand]")
        End If

        ' Debug overrides such as "WEBEKU-BEN:abc def" set the user to "abc": the value runs from
        ' the colon to the next space, or to the end of the string if there is none. They are
        ' applied after the settings logins, so they take precedence.
        Dim idx = sys_debug_fullstring.IndexOf("WEBEKU-BEN:", StringComparison.CurrentCultureIgnoreCase)
        ' IndexOf(":", idx) finds the colon of the key itself. If the text after it starts with a
        ' space, idx2 is 0 and the whole rest is taken, so "WEBEKU-BEN: abc" yields " abc".
        If idx >= 0 Then
            idx = sys_debug_fullstring.IndexOf(":", idx)
            Dim txt = sys_debug_fullstring.SubStr(idx + 1)
            Dim idx2 = txt.IndexOf(" ")
            If idx2 <= 0 Then idx2 = txt.Length
            wko.Settings.userauth.finon_Benutzer = txt.SubStr(0, idx2)
            doLogDbg("WeBeKu FinOn Benutzer override!", "WeBeKu[Beschaeftigtenstand]")
        End If
        idx = sys_debug_fullstring.IndexOf("WEBEKU-PIN:", StringComparison.CurrentCultureIgnoreCase)
        ' Same parsing as the user override; "WEBEKU-PIN:1234 x" sets the PIN to "1234". This
        ' value is used as written, without valnenexEncrypt.
        If idx >= 0 Then
            idx = sys_debug_fullstring.IndexOf(":", idx)
            Dim txt = sys_debug_fullstring.SubStr(idx + 1)
            Dim idx2 = txt.IndexOf(" ")
            If idx2 <= 0 Then idx2 = txt.Length
            wko.Settings.userauth.finon_PIN = txt.SubStr(0, idx2)
            doLogDbg("WeBeKu FinOn PIN override!", "WeBeKu[Beschaeftigtenstand]")
        End If

        wko.Settings.BeitragskontoNr = BeitragskontoNr


        If Not getBoxItemOnly Then
            Try
                ' Stichtag is read as yyyyMMdd from four, two and two characters, so "20240131"
                ' becomes 31 January 2024. "2024-01-31" gives month "-0", which Date rejects, so
                ' the catch below ends the task.
                wko.Settings.Stichtag = New Date(Stichtag.SubStr(0, 4), Stichtag.SubStr(4, 2), Stichtag.SubStr(6, 2))
            Catch e As Exception
                setTaskStatus(TaskID, "FEHLER!", "ABBRUCH! Stichtag in unbekanntem Format!", "stop")
                doLogErr(String.Format("Stichtag in unbekanntem Format! ({0})", Stichtag), "WeBeKu[Beschaeftigtenstand]")
                Return False
            End Try
            setTaskStatus(TaskID, "läuft", "WeBeKu Beschäftigtenstand holen wurde gestartet...", "run")
        Else
            ' Settings.Stichtag stays unset on this path, and the same Beschaeftigtenstand call is
            ' made.
            setTaskStatus(TaskID, "läuft", "WeBeKu Beschäftigtenstand aus der WeBeKu Box holen wurde gestartet...", "run")
        End If

        Dim tcs = New TaskCompletionSource(Of Boolean)()

        Dim t1 As Task = Task.Run(Async Function()
                                      Try
                                          Dim res = Await wko.Beschaeftigtenstand()
                                          tcs.SetResult(res)
                                      Catch ex As Exception
                                          tcs.SetException(ex)
                                      End Try
                                  End Function)

        Dim sw As New Stopwatch
        sw.Start()
        ' Same four-minute polling window as in start_webeku_Beitragskonto24.
        Do Until tcs.Task.IsCompleted Or sw.Elapsed.Minutes >= 4
            System.Threading.Thread.Sleep(1000)
        Loop
        sw.Stop()

        If Not tcs.Task.IsCompleted Then
            doLogErr("Der WeBeKu Task wurde nicht in der vorhergesehenden Zeit abgeschlossen.", "WeBeKu[Beschaeftigtenstand]")
            setTaskStatus(TaskID, "FEHLER!", "Der WeBeKu Task wurde nicht in der vorhergesehenden Zeit abgeschlossen.", "stop")
            Return False
        End If

        ' Checked before Result for the same reason as above: a faulted task would throw on
        ' Result.
        If tcs.Task.Exception IsNot Nothing Then
            setTaskStatus(TaskID, "FEHLER!", "ABBRUCH! Der WeBeKu Task ist unerwartet abgebrochen!", "stop")
            Return False
        End If

        If Not tcs.Task.Result Then
            setTaskStatus(TaskID, "FEHLER!", "Der WeBeKu Task konnte nicht erfolgreich ausgeführt werden.", "stop")
            Return False
        End If


        setTaskStatus(TaskID, "beendet", "abgeschlossen.", "success")
        Return True

    End Function


End Module
