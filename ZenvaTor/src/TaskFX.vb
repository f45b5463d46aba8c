' Helpers for the tasks table in dbGHOST and the per-task work that runs against it. Rows move
' from tasks into the archive table deltasks through saveTask. taskExists searches both tables for
' an earlier request of the same kind. Other helpers read a row into TaskDetails, or rewrite its
' error, progress or marks fields. getnextTaskID hands out tick-based IDs under a lock, and the
' remaining routines check the headless browser, start the update service, list or flush
' Firmencompass entries, and read error text from reply XML.
Imports VALNENEXGhost.WEBEKU
Imports System.Xml

Partial Module TaskFX


    ''' <summary>
    ''' Holds the ID most recently returned by getnextTaskID, which compares against it to avoid
    ''' handing out the same tick twice.
    ''' </summary>
    Public lastTaskID As String
    Private ReadOnly taskIDLock As New Object

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal, e.g. O'Hara becomes
    ''' O''Hara.
    ''' </summary>
    Private Function sqlEsc(ByVal s As String) As String
        Return Replace(s, "'", "''")
    End Function

    Function isValidFN(ByVal cfn As String) As Boolean
        ' True only for strings shorter than seven characters; a Nothing argument raises on
        ' Length.
        Return cfn.Length < 7
    End Function

    ''' <summary>
    ''' Blocks the calling thread while WaitForBrowser runs on the thread pool. It returns False
    ''' after about four minutes without an answer, otherwise the browser check's own result.
    ''' </summary>
    Function CheckBrowser()
        Dim OutputPath As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "WeBeKu")
        If Not System.IO.Directory.Exists(OutputPath) Then
            System.IO.Directory.CreateDirectory(OutputPath)
        End If

        ' Only Debug and Error progress messages reach the log; every other message type is
        ' dropped.
        Dim cfx As New WeBeKu(
            Sub(progress)
                If progress.Type = MessageTypes.Debug Then
                    doLogDbg(String.Format("{0} {1}", progress.Message, progress.Data), "SYSTEM[CheckBrowser]")
                ElseIf progress.Type = MessageTypes.Error Then
                    doLogErr(String.Format("{0} {1}", progress.Message, progress.Data), "SYSTEM[CheckBrowser]")
                End If
            End Sub)

        cfx.Settings.browser.BrowserPath = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "WebBrowser")
        cfx.Settings.browser.headless = True
        cfx.Settings.browser.doNotClose = False
        cfx.Settings.OutputPath = OutputPath

        ' The TaskCompletionSource lets the synchronous polling loop below observe the async
        ' result without awaiting it.
        Dim tcs As New TaskCompletionSource(Of Boolean)()
        Dim bres As Boolean
        Dim fn As Func(Of Task) = Async Function()
                                      bres = Await cfx.WaitForBrowser()
                                      ' If WaitForBrowser throws, SetResult is never reached, so
                                      ' the loop simply runs into the four-minute limit.
                                      tcs.SetResult(bres)
                                  End Function
        Task.Run(fn)
        Dim stpWatch As Stopwatch = New Stopwatch
        stpWatch.Start()
        ' Elapsed.Minutes is the minutes component, so the loop stops once four whole minutes have
        ' passed, checked every 500 ms.
        Do While Not tcs.Task.IsCompleted And stpWatch.Elapsed.Minutes < 4
            Threading.Thread.Sleep(500)
        Loop
        stpWatch.Stop()
        ' On timeout the background task is left running; only the caller gets False.
        If Not tcs.Task.IsCompleted Then
            doLogErr("Der Browsercheck wurde nicht in der vorhergesehenden Zeit abgeschlossen.")
            Return False
        End If
        doLogDbg("Browsertest beendet.", "SYSTEM[CheckBrowser]")
        Return tcs.Task.Result
    End Function

    ''' <summary>
    ''' A match needs fx to start with the dbxpastakt prefix plus bstr, and its tenth semicolon
    ''' field (index 9) to equal biDAT as text. biDAT is also placed between # delimiters, so it
    ''' must be a date literal the database accepts.
    ''' </summary>
    Function taskExists(ByVal bstr As String, ByVal biDAT As String) As Boolean
        Dim rs As DataSet
        ' Open tasks count when started after biDAT and not in the future, and either still open
        ' or closed after biDAT.
        rs = dbGHOST.getDS("select closedat,orgstart,fx from tasks where" &
                           "(fx like 'start_finon_dbxpastakt;" & sqlEsc(bstr) & "%' and orgstart>#" & biDAT & "# and orgstart<=now()) and " &
                           "(closedat is null or closedat>#" & biDAT & "#) order by closedat DESC;")
        Dim fx As String
        If Not rs Is Nothing Then
            For Each dr As DataRow In rs.Tables(0).Rows
                fx = CType(dr("fx"), String)
                If fx.StartsWith("start_finon_dbxpastakt;") Then
                    Dim res() As String = fx.Split(";")
                    ' An fx with fewer than ten fields raises here, and nothing in this function
                    ' catches it.
                    If biDAT = res(9) Then
                        ' An open task is logged as requested at its orgstart; a closed one as
                        ' fetched at its closedat.
                        If IsDBNull(dr("closedat")) Then
                            doLogDbg("Bescheid wurde bereits am " & Format(dr("orgstart"), "dd.MM.yyyy HH:mm") & " angefordert. (" & fx & ")")
                        Else
                            doLogDbg("Bescheid wurde bereits am " & Format(dr("closedat"), "dd.MM.yyyy HH:mm") & " geholt. (" & fx & ")")
                        End If
                        Return True
                    End If
                End If
            Next
        End If
        ' Archived tasks are checked second, and only by closedat after biDAT.
        rs = dbGHOST.getDS("select closedat,fx from deltasks where" &
                           "(fx like 'start_finon_dbxpastakt;" & sqlEsc(bstr) & "%' and closedat>#" & biDAT & "#) order by closedat DESC;")
        If Not rs Is Nothing Then
            For Each dr As DataRow In rs.Tables(0).Rows
                fx = CType(dr("fx"), String)
                If fx.StartsWith("start_finon_dbxpastakt;") Then
                    Dim res() As String = fx.Split(";")
                    If biDAT = res(9) Then
                        doLogDbg("Bescheid wurde bereits am " & Format(dr("closedat"), "dd.MM.yyyy HH:mm") & " abgeholt. (" & fx & ")")
                        Return True
                    End If
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Copies the row with select *, so tasks must have the same 17 columns in the order listed.
    ''' The row in tasks is not removed here.
    ''' </summary>
    Sub saveTask(ByVal TaskID As String, Optional good1 As Boolean = False)
        dbGHOST.execSQL("insert into deltasks (taskid,repeat,start,aufgabe,ausgabe,fx,state,taskstate,closedat,progress,errorcode,restarts,orgstart,parenttaskid,errordescription,quelle,progresstext) select * from tasks where(taskid='" & sqlEsc(TaskID) & "');")
        Dim serrdesc As String = ""
        If good1 Then serrdesc = ",errordescription='good'"
        ' This update hits every deltasks row with this taskid, including copies archived earlier.
        ' good1 additionally marks errordescription as 'good'.
        dbGHOST.execSQL("update deltasks set closedat=" & dt2str(Now) & serrdesc & " where taskid='" & sqlEsc(TaskID) & "';")
    End Sub

    Sub startUpdateSvc()
        Try
            Dim sc As New ServiceProcess.ServiceController
            ' The service name is TallaRio followed by whatever getASPExt returns.
            sc.ServiceName = "TallaRio" & getASPExt()
            If Not sc.Status = ServiceProcess.ServiceControllerStatus.Running Then
                doLogDbg("VALNENEXGhost Update Dienst wird gestartet...", "UPDATE")
                sc.Start()
            Else
                doLogDbg("VALNENEXGhost Update Dienst ist bereits gestartet.", "UPDATE")
            End If
            ' Ticks divided by ten million gives seconds, so maxWait lies 60 seconds ahead.
            Dim maxWait = Now.Ticks / 10_000_000 + 60
            Do While Not sc.Status = ServiceProcess.ServiceControllerStatus.Running And Now.Ticks / 10_000_000 < maxWait
                Threading.Thread.Sleep(50)
                ' ServiceController caches Status, so without Refresh the loop would never see the
                ' service come up.
                sc.Refresh()
            Loop
            If Not sc.Status = ServiceProcess.ServiceControllerStatus.Running Then
                doLogErr("VALNENEXGhost Update Dienst konnte nicht gestartet werden!", "UPDATE")
                sc.Close()
                sc.Dispose()
                sc = Nothing
            Else
                sc.Close()
                sc.Dispose()
                sc = Nothing
                ' endGhost runs only after the update service has reached Running.
                endGhost()
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "System")
        End Try
    End Sub

    ''' <summary>
    ''' Login order is NTCS first, then the company's Firmencompass web-service credentials, then
    ''' the Firmencompass session. Entries are joined with CRLF into
    ''' log\firmencompass_monitoringliste_&lt;FirmenNr&gt;.txt. An empty list still counts as
    ''' success but writes no file.
    ''' </summary>
    Function start_fc_getliste(TaskID As String, ByVal FirmenNr As Integer)
        setTaskStatus(TaskID, "läuft", "Einträge werden geholt...", "run")
        Dim fc As New Firmencompass
        fc.TaskID = TaskID
        Dim resp As BMDNTCSSOAP.TBMDGhostFirmenbuchOnlineValuesResponse
        Dim ok As Boolean = False
        If CBool(SOAP_NTCS.ntcs_login()) Then
            ' The fresh response object is replaced by the next call's result straight away.
            resp = New BMDNTCSSOAP.TBMDGhostFirmenbuchOnlineValuesResponse
            resp = SOAP_NTCS.ntcs_getFBZugang(FirmenNr)
            If resp.Status.Code = 0 Then
                fc.fc_username_ws = resp.BenutzerWS
                fc.fc_password_ws = resp.PasswortWS
                If fc.login("ListEntries", "compassXMLmonitoring") Then
                    Dim rtn = ""
                    Dim l As ArrayList = fc.liste(fc.xmlData)
                    For Each li As String In l
                        rtn &= li & vbCrLf
                    Next
                    fc.logout()
                    ok = True
                    Dim fn = getAppPath() & "\log\firmencompass_monitoringliste_" & FirmenNr & ".txt"
                    If rtn <> "" Then saveDoc(rtn, fn)
                End If
            End If
            ' The NTCS session is closed whenever its login succeeded, whatever the status code.
            SOAP_NTCS.ntcs_logout()
        End If
        If Not ok Then
            setTaskStatus(TaskID, "FEHLER!", "Einträge konnten nicht geholt werden.", "stop")
            Return False
        End If
        setTaskStatus(TaskID, "beendet", "abgeschlossen.", "success")
        Return True
    End Function

    ''' <summary>
    ''' Same flow as start_fc_getliste, but success means only that the FlushEntries login worked.
    ''' </summary>
    Function start_fc_reset(TaskID As String, ByVal FirmenNr As Integer)
        setTaskStatus(TaskID, "läuft", "Einträge werden gelöscht...", "run")
        Dim fc As New Firmencompass
        fc.TaskID = TaskID
        Dim ok As Boolean = False
        If CBool(SOAP_NTCS.ntcs_login()) Then
            Dim resp As BMDNTCSSOAP.TBMDGhostFirmenbuchOnlineValuesResponse = New BMDNTCSSOAP.TBMDGhostFirmenbuchOnlineValuesResponse
            resp = SOAP_NTCS.ntcs_getFBZugang(FirmenNr)
            If resp.Status.Code = 0 Then
                fc.fc_username_ws = resp.BenutzerWS
                fc.fc_password_ws = resp.PasswortWS
                ' Both logout and ok = True belong to the single-line If and run only when login
                ' returns True.
                If fc.login("FlushEntries", "compassXMLmonitoring") Then fc.logout() : ok = True
            End If
            SOAP_NTCS.ntcs_logout()
        End If
        If Not ok Then
            setTaskStatus(TaskID, "FEHLER!", "Einträge konnten nicht gelöscht werden.", "stop")
            Return False
        End If
        setTaskStatus(TaskID, "beendet", "abgeschlossen.", "success")
        Return True
    End Function


    ''' <summary>
    ''' Reads only the first row. An empty table or any failing conversion is logged and yields
    ''' Nothing instead of a partly filled object.
    ''' </summary>
    Function fillTaskDetails(ByVal rs As DataSet) As TaskDetails
        Dim td As New TaskDetails
        Try
            td.TaskID = n2s(rs.Tables(0).Rows(0)("taskid"))
            td.Repeat = CInt(nc2z(rs.Tables(0).Rows(0)("repeat")))
            td.Start = CType(rs.Tables(0).Rows(0)("start"), Date)
            td.ParentTaskID = ""
            If Not IsDBNull(rs.Tables(0).Rows(0)("parenttaskid")) Then td.ParentTaskID = CType(rs.Tables(0).Rows(0)("parenttaskid"), String)
            td.State = n2s(rs.Tables(0).Rows(0)("state"))
            td.OrgStart = CDate(rs.Tables(0).Rows(0)("orgstart"))
            td.Aufgabe = n2s(rs.Tables(0).Rows(0)("aufgabe"))
            td.Ausgabe = n2s(rs.Tables(0).Rows(0)("ausgabe"))
            td.Restarts = CInt(nc2z(rs.Tables(0).Rows(0)("restarts")))
            ' The default Date value stands for "not closed" when closedat is null.
            td.Closedat = New Date
            If Not IsDBNull(rs.Tables(0).Rows(0)("closedat")) Then td.Closedat = CDate(rs.Tables(0).Rows(0)("closedat"))
            td.FX = n2s(rs.Tables(0).Rows(0)("fx"))
            td.Progress = CInt(nc2z(rs.Tables(0).Rows(0)("progress")))
            ' Unlike the fields above, taskstate has no null handling, so a null here makes the
            ' whole result Nothing.
            td.TaskState = CInt(rs.Tables(0).Rows(0)("taskstate"))
            td.quelle = n2s(rs.Tables(0).Rows(0)("quelle"))
            Return td
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the cleaned marks into the eighth fx field (index 7). For example, "a;b;c;d;e;f"
    ''' first gets ";0" and then the marks appended, giving eight fields. An fx with eight or more
    ''' fields has index 7 replaced. A query without rows raises at Rows(0).
    ''' </summary>
    Function updateTaskMarks(ByVal TaskID As String, ByVal markso As String) As Boolean
        Dim fx As String = ""
        Dim marks As String = cleanUpCSS(markso, ",")
        Dim rs As DataSet = dbGHOST.getDS("select fx from tasks where taskid='" & sqlEsc(TaskID) & "';")
        If Not rs Is Nothing Then
            fx = CType(rs.Tables(0).Rows(0)("fx"), String)
        Else
            doLogErr("TaskID nicht gefunden: {" & TaskID & "}")
            Return False
        End If
        Dim res() As String = Split(fx, ";")
        ' Six fields (upper bound 5) are padded with a "0" seventh field so the marks land at
        ' index 7.
        If res.Length - 1 = 5 Then
            fx = fx & ";0"
            res = Split(fx, ";")
        End If
        If res.Length - 1 > 6 Then
            res(7) = marks
        Else
            ' With fewer than six fields the marks are just appended, so they do not end up at
            ' index 7.
            res = Split(fx & ";" & marks, ";")
        End If
        fx = String.Join(";", res)
        dbGHOST.execSQL("update tasks set fx='" & sqlEsc(fx) & "' where taskid='" & sqlEsc(TaskID) & "';")
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing when the query fails, and also when fillTaskDetails cannot read the row.
    ''' </summary>
    Function getTaskDetails(ByVal TaskID As String) As TaskDetails
        Dim td As New TaskDetails
        Dim rs As DataSet = dbGHOST.getDS("select * from tasks where taskid='" & sqlEsc(TaskID) & "';")
        If Not rs Is Nothing Then
            td = fillTaskDetails(rs)
        Else
            doLogErr("TaskID nicht gefunden: {" & TaskID & "}")
            Return Nothing
        End If
        Return td
    End Function

    ''' <summary>
    ''' Returns the raw errorcode value as Object, or ErrorNone when getDS yields Nothing; zero rows
    ''' raise.
    ''' </summary>
    Function getTaskError(ByVal TaskID As Long)
        Dim rtn As Object = TaskErrors.ErrorNone
        Dim rs As DataSet = dbGHOST.getDS("select errorcode from tasks where taskid='" & TaskID & "';")
        If Not rs Is Nothing Then rtn = rs.Tables(0).Rows(0).ItemArray(0)
        Return rtn
    End Function

    ''' <summary>
    ''' The description passes through n2s, so a null column becomes a string.
    ''' </summary>
    Function getTaskErrorTXT(ByVal TaskID As Long) As String
        Dim rtn As Object = ""
        Dim rs As DataSet = dbGHOST.getDS("select errordescription from tasks where taskid='" & TaskID & "';")
        If Not rs Is Nothing Then rtn = rs.Tables(0).Rows(0).ItemArray(0)
        Return n2s(rtn)
    End Function

    Function getnextTaskID() As String
        ' IDs are tick counts. A second call within the same tick waits until the clock moves, so
        ' consecutive IDs from this process differ, also between threads (the web service's requests).
        SyncLock taskIDLock
            Dim id As String = Now.Ticks.ToString
            ' Reading the clock again before looping covers a tick that advanced between the two
            ' reads.
            If lastTaskID = id Then
                id = Now.Ticks.ToString
                Do While lastTaskID = id
                    wait()
                    id = Now.Ticks.ToString
                Loop
            End If
            ' Stored inside the lock so a thread waiting on it compares against the newest ID.
            lastTaskID = id
            Return id
        End SyncLock
    End Function

    Sub updateTaskError(ByVal TaskID As String, Optional ByVal ErrorCode As Integer = TaskErrors.ErrorOther, Optional ByVal errordescription As String = "")
        Dim sqlzus = ""
        ' The description is passed through makesafestring and remBrk before being quoted.
        If Not errordescription = "" Then sqlzus = ",errordescription='" & remBrk(makesafestring(errordescription)) & "'"
        ' Any code other than ErrorNone also switches taskstate to TaskError; ErrorNone leaves
        ' taskstate unchanged.
        If Not ErrorCode = TaskErrors.ErrorNone Then sqlzus &= ",taskstate=" & CInt(TaskStates.TaskError)
        dbGHOST.execSQL("update tasks set errorcode=" & ErrorCode & sqlzus & " where taskid='" & sqlEsc(TaskID) & "'")
    End Sub

    Sub updateTaskProgressVal(ByVal TaskID As String, ByVal proz As Integer)
        ' The percentage is stored as given, with no range check.
        dbGHOST.execSQL("update tasks set progress=" & proz & " where taskid='" & sqlEsc(TaskID) & "'")
    End Sub

    ''' <summary>
    ''' Unknown numbers fall through to "?" plus the number, e.g. 5 gives "?5".
    ''' </summary>
    Function xlateErklNr(ByVal erklnr As Integer) As String
        If erklnr = 2 Then Return "E1"
        If erklnr = 3 Then Return "K2"
        If erklnr = 4 Then Return "K1"
        If erklnr = 6 Then Return "U1"
        If erklnr = 7 Then Return "E6"
        If erklnr = 12 Then Return "L1"
        If erklnr = 13 Then Return "E7"
        If erklnr = 27 Then Return "K1-B"
        If erklnr = 28 Then Return "K1-V"
        Return "?" & erklnr
    End Function

    ''' <summary>
    ''' Walks the children of the root XML element in order. Given SATZNR 1, FEHLTEXT x, SATZNR 2,
    ''' asking for 1 returns "x". Asking for 2 with no later FEHLTEXT returns "".
    ''' </summary>
    Function getXMLFehltext(ByVal xml As String, ByVal satznr As Integer) As String
        Dim lastsatznr As Boolean = False
        Try
            Dim ofilexml As New XmlDocument
            ofilexml.LoadXml(xml)
            Dim xmlRoot As XmlNode = ofilexml.SelectSingleNode("XML")
            For Each kNode As XmlNode In xmlRoot.ChildNodes
                ' A child with no content of its own raises here; the exception is logged with the
                ' XML and "" is returned.
                Dim v As String = kNode.ChildNodes.Item(0).Value
                If kNode.Name = "SATZNR" Then
                    ' Reaching the next SATZNR before any FEHLTEXT means the requested record has
                    ' no error text.
                    If lastsatznr = True Then Return ""
                    If getInt(v, 0) = satznr Then lastsatznr = True
                ElseIf kNode.Name = "FEHLTEXT" And lastsatznr = True Then
                    Return v
                End If
            Next
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message)
            doLogDbg("XML:" & xml)
        End Try
        Return ""
    End Function

End Module
