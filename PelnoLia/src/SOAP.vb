Imports System.Data.OleDb
Public Class SOAP


    ''' <summary>
    ''' Built once in the constructor. Every getDS call and every direct-mode execSQL opens a new
    ''' connection with it.
    ''' </summary>
    Public connectionString As String
    Public sys_message_port
    ''' <summary>
    ''' With "udp", execSQL sends writes as messages; with "db", it runs them directly. Reads
    ''' through getDS always go to the database.
    ''' </summary>
    Public dbconnectionmode
    Public Ghostpfad As String
    Public SOAPVersion As String
    ''' <summary>
    ''' Replaced in the constructor by the result of crypt.decrypt99. Only that replaced value
    ''' serves as the database password and as the key for encrypt19, decrypt19 and minCrypt.
    ''' </summary>
    Public system_crypt_key As String = "7CA0E5E2B2D352D0B26069797B3809084A"
    Dim crypt As New GHCrypt99

    ''' <summary>
    ''' The order of steps matters: path and key must be set before connectionString is built, and
    ''' connectionString must exist before the first getGhostSetting call, because settings are read
    ''' from the database.
    ''' </summary>
    Public Sub New()
        Dim s As String
        Dim i As Integer
        Try

            s = AppDomain.CurrentDomain.BaseDirectory()
            ' Ghostpfad becomes the parent of the application folder. For BaseDirectory
            ' "C:\app\bin\", the trailing separator is cut off, the last "\" in "C:\app\bin" is at
            ' index 6, and Substring(0, 6) gives "C:\app".
            i = s.Substring(0, s.Length - 1).LastIndexOf(IO.Path.DirectorySeparatorChar)
            Ghostpfad = s.Substring(0, i)

        Catch ex As Exception
            ' On failure Ghostpfad stays Nothing, so the database path and the log path are built
            ' from an empty prefix.
            doLogDbg(ex.Message)

        End Try

        ' Runs before connectionString is built and before any getSetting call, since the database
        ' password and minCrypt both read the replaced key.
        system_crypt_key = crypt.decrypt99(system_crypt_key, My.Application.Info.AssemblyName, True)

        connectionString = "Data Source=" & Ghostpfad & "\bmdghost.gdb;Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;Mode=Share Deny None;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Database Password=" & system_crypt_key
        SOAPVersion = My.Application.Info.Version.ToString
        ' getSetting returns "" for a missing key with no default, so an absent setting selects
        ' "udp".
        dbconnectionmode = getGhostSetting("sys_soapservice_mode")
        If dbconnectionmode = "" Then dbconnectionmode = "udp"
        sys_message_port = getGhostSetting("sys_message_port")

        ' Without a port, UDP messages cannot be addressed, so writes fall back to direct database
        ' execution.
        If sys_message_port = "" Then
            doLogDbg("FEHLER beim Initialisieren!")
            dbconnectionmode = "db"
        End If

    End Sub

    ''' <summary>
    ''' Maps DBNull to 0 and passes any other value through unchanged, still typed as Object.
    ''' </summary>
    Public Function nc2z(dbv)
        If Convert.IsDBNull(dbv) Then
            Return 0
        Else
            Return dbv
        End If
    End Function

    ''' <summary>
    ''' Maps DBNull and Nothing to "". Other values are converted to String by the return type.
    ''' </summary>
    Public Function n2s(dbv) As String
        If Convert.IsDBNull(dbv) Or IsNothing(dbv) Then
            Return ""
        Else
            Return dbv
        End If
    End Function

    ''' <summary>
    ''' Uses German number format with NumberStyles.Number, so "." is a group separator and "," the
    ''' decimal mark. "1.234,5" and "12" pass; blank text and "abc" fail.
    ''' </summary>
    Function isNumerisch(ByVal str As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(str) Then
                Return False
            End If

            Dim iavar As Double
            Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.CreateSpecificCulture("de-DE")
            Return Double.TryParse(str, Globalization.NumberStyles.Number, culture, iavar)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns def when the text fails isNumerisch or when Convert.ToInt64 throws. Convert.ToInt64
    ''' accepts only plain integer digits, so "12" gives 12, while "1,5" or "1.234" pass isNumerisch
    ''' but still fall back to def.
    ''' </summary>
    Public Function getLong(ByVal var As String, Optional def As Long = 0) As Long
        Dim iavar As Long = 0
        Try
            If isNumerisch(var) Then
                iavar = Convert.ToInt64(var, Globalization.CultureInfo.CreateSpecificCulture("de-DE"))
            Else
                iavar = def
            End If
        Catch ex As Exception
            iavar = def
        End Try
        Return iavar
    End Function

    ''' <summary>
    ''' Same rules as getLong with the Int32 range; text beyond that range overflows and returns
    ''' def.
    ''' </summary>
    Public Function getInt(ByVal var As String, Optional def As Integer = 0) As Integer
        Dim iavar As Integer = 0
        Try
            If isNumerisch(var) Then
                iavar = Convert.ToInt32(var, Globalization.CultureInfo.CreateSpecificCulture("de-DE"))
            Else
                iavar = def
            End If
        Catch ex As Exception
            iavar = def
        End Try
        Return iavar
    End Function

    ''' <summary>
    ''' Each ? in sql is bound by position to the next element of args. da.Fill returns the row
    ''' count, and a nonzero count counts as True, so the DataSet is returned only when at least one
    ''' row was read. Zero rows or any exception gives Nothing, which is why callers here index
    ''' Rows(0) right after a Nothing check.
    ''' </summary>
    Public Function getDS(ByVal sql As String, ByVal dsid As String, ByVal ParamArray args() As Object) As DataSet
        Dim ds As New DataSet()

        Try
            Using cn As New OleDbConnection(connectionString)
                cn.Open()
                Using da As New OleDbDataAdapter(sql, cn)
                    For Each a In args : da.SelectCommand.Parameters.AddWithValue("?", a) : Next
                    If da.Fill(ds, dsid) Then
                        Return ds
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' Errors are only logged under the "Datenbank" source, together with the statement and
            ' table name; the caller just sees Nothing.
            doLogDbg("Exception:" & ex.Message, "Datenbank")
            doLogDbg("sql:" & sql, "Datenbank")
            doLogDbg("dsid:" & dsid, "Datenbank")
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Removes ASCII control characters 0x00-0x1F and DEL, which also strips tabs, carriage returns
    ''' and line feeds.
    ''' </summary>
    Public Function makeValid(ByVal txt As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(txt, "[\x00-\x1F\x7F]", String.Empty)
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' SQL literal, for example a'b
    ''' becomes a''b.
    ''' </summary>
    Private Function sqlEsc(ByVal v) As String
        Return Convert.ToString(v).Replace("'", "''")
    End Function

    Public Function enableTaskprocessing(ByVal tf As Boolean) As Boolean
        Try
            Dim udp As New Tiny.UDP.TinyServer
            udp.Protocol = Net.Sockets.ProtocolType.Udp
            udp.ClientAddress = System.Net.IPAddress.Parse("127.0.0.1")
            udp.ClientPort = sys_message_port
            udp.Encode = Tiny.UDP.EncodingType.ASCII
            Dim msg As String
            If tf = True Then
                doLogDbg("sending STARTTASKS To localhost:" & sys_message_port & "...")
                msg = encrypt19("STARTTASKS|" & My.Application.Info.AssemblyName & "|", True)
            Else
                doLogDbg("sending STOPTASKS To localhost:" & sys_message_port & "...")
                msg = encrypt19("STOPTASKS|" & My.Application.Info.AssemblyName & "|", True)
            End If

            udp.SendMessage(msg)
            wait()
            udp.Dispose()
            Return True
        Catch ex As Exception
            doLogDbg(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The write path depends on dbconnectionmode. In both branches errors are logged and
    ''' swallowed, so callers cannot tell whether the statement ran, and in UDP mode no completion
    ''' is reported back.
    ''' </summary>
    Public Sub execSQL(ByVal SQL As String, ByVal TaskID As String, ByVal ParamArray args() As Object)
        If dbconnectionmode = "udp" Then
            Try
                ' The message carries plain SQL text, so the args are inlined first. A bindSQL
                ' exception, such as more args than ? marks, is caught below, and then nothing is
                ' sent.
                SQL = bindSQL(SQL, args)
                Dim udp As Object = New Tiny.UDP.TinyServer
                udp.Protocol = Net.Sockets.ProtocolType.Udp
                udp.ClientAddress = System.Net.IPAddress.Parse("127.0.0.1")
                udp.ClientPort = CInt(sys_message_port)
                udp.Encode = Tiny.UDP.EncodingType.ASCII
                Dim msg, enc As String
                ' The message layout is "EXECSQL|assembly|statement|TaskID", with the fields
                ' joined by "|" and no escaping.
                msg = "EXECSQL|" & My.Application.Info.AssemblyName & "|" & SQL & "|" & TaskID
                enc = encrypt19(msg, True)
                ' Round-trip check: if decrypting the ciphertext does not reproduce the message,
                ' or either call returned Nothing, the statement is logged and dropped instead of
                ' sent.
                If decrypt19(enc, True) <> msg Then
                    doLogDbg("encryption error: [" & SQL & "](" & My.Application.Info.AssemblyName & ")")
                    udp.Dispose()
                    Exit Sub
                End If
                doLogDbg("sending msg (" & TaskID & ") To localhost:" & sys_message_port & "...")
                udp.SendMessage(enc)
                ' Every UDP write costs 500 ms through wait(), so a burst of n writes takes at
                ' least n half-seconds.
                wait()
                udp.Dispose()
            Catch ex As Exception
                doLogDbg(ex.Message)
            End Try
        Else
            doLogDbg("executing sql cmd(" & TaskID & ")...")
            Try
                Using cn As New OleDbConnection(connectionString)
                    cn.Open()
                    Using cmd As New OleDbCommand(SQL, cn)
                        ' Nothing arguments become DBNull, because an OleDb parameter needs DBNull
                        ' to send SQL NULL.
                        For Each a In args : cmd.Parameters.AddWithValue("?", If(a, DBNull.Value)) : Next
                        ' This inner Catch logs statement failures; the outer Catch covers
                        ' connection failures.
                        Try
                            cmd.ExecuteNonQuery()
                        Catch ex As Exception
                            doLogDbg(ex.Message & vbNewLine & SQL)
                            doLogDbg(SQL)
                        End Try
                    End Using
                End Using
            Catch ex As Exception
                doLogDbg(ex.Message & vbNewLine & SQL)
            End Try
        End If
    End Sub

    ' A message carries the statement as text: the values go in as SQL literals in place of the ? marks.
    Private Function bindSQL(ByVal SQL As String, ByVal args() As Object) As String
        ' p marks where the previous value ends, so each search starts after it, and a ? inside an
        ' inserted string is not replaced again. Example: "update t set a=? where id=?" with args
        ' {"x'y", 5} becomes "update t set a='x''y' where id=5".
        Dim p = -1
        For Each a In args
            ' Nothing becomes NULL and strings are quoted with their quotes doubled. Dates use
            ' dt2str's #...# form, and anything else uses invariant culture, so 1.5 is written
            ' with a dot, not a comma.
            Dim v As String = If(a Is Nothing, "NULL", If(TypeOf a Is String, "'" & sqlEsc(a) & "'", If(TypeOf a Is Date, dt2str(a), Convert.ToString(a, Globalization.CultureInfo.InvariantCulture))))
            ' With more args than ? marks, IndexOf returns -1 and Remove(-1, 1) throws. Unused ?
            ' marks stay in the text.
            p = SQL.IndexOf("?", p + 1)
            SQL = SQL.Remove(p, 1).Insert(p, v)
            ' Moves p to the last character of the inserted value. For a 6-character value at
            ' position 15, p becomes 20 and the next search starts at 21.
            p += v.Length - 1
        Next
        Return SQL
    End Function

    ''' <summary>
    ''' Fixed 500 ms pause, used after each UDP send before the socket is disposed.
    ''' </summary>
    Public Sub wait()
        System.Threading.Thread.Sleep(500)
    End Sub

    ''' <summary>
    ''' Reports the first row of tasks whose taskstate is TaskRunning. When none is found or the
    ''' query fails, TaskType and ErrorDescription are "", while State stays TaskNone and ErrorCode
    ''' stays ErrorOther.
    ''' </summary>
    Public Function IsBusyTaskState() As BusyTask
        Dim res As New BusyTask()
        res.TaskType = ""

        Dim tsr As New TaskState2()
        tsr.ErrorCode = TaskErrors.ErrorOther
        tsr.State = TaskStates.TaskNone
        tsr.Progress = 0
        tsr.ErrorDescription = "no database connection"

        Dim ds As DataSet = getDS("select fx,taskstate,progress,errorcode,errordescription from tasks where(taskstate=" & TaskStates.TaskRunning & ");", "tasks")
        If ds IsNot Nothing Then
            ' TaskType is the first ';' field of fx without "start_": "start_finon_abfrage;x;y"
            ' gives "finon_abfrage". Replace removes "start_" wherever it occurs in that field.
            res.TaskType = ds.Tables(0).Rows(0).ItemArray(0).ToString.Split(";")(0).Replace("start_", "")
            tsr.State = ds.Tables(0).Rows(0).ItemArray(1).ToString
            tsr.Progress = ds.Tables(0).Rows(0).ItemArray(2).ToString
            tsr.ErrorCode = ds.Tables(0).Rows(0).ItemArray(3).ToString
            tsr.ErrorDescription = ds.Tables(0).Rows(0).ItemArray(4).ToString
        Else
            tsr.ErrorDescription = ""
        End If

        res.State = tsr
        Return res
    End Function

    ''' <summary>
    ''' Formats any value CDate accepts as a Jet date literal, "#yyyy-MM-dd HH:mm:ss#". A value
    ''' CDate cannot convert throws.
    ''' </summary>
    Public Function dt2str(ByVal dt)
        Return "#" & Format(CDate(dt), "yyyy-MM-dd HH:mm:ss") & "#"
    End Function

    ''' <summary>
    ''' Appends one line to &lt;Ghostpfad&gt;\log\SOAP_&lt;yyyyMMdd&gt;.log, so each day gets its
    ''' own file. Any failure, such as a missing log folder, is ignored, so logging never throws to
    ''' the caller.
    ''' </summary>
    Public Sub doLogDbg(ByVal lxt, Optional ByVal src = "SOAP")
        Dim sFile As String = Ghostpfad & "\log" & "\SOAP_" & Format(Now, "yyyyMMdd") & ".log"
        Try
            Dim logFileStream As IO.FileStream = New IO.FileStream(sFile, IO.FileMode.Append, IO.FileAccess.Write)
            Dim logWriter As IO.StreamWriter = New IO.StreamWriter(logFileStream, System.Text.Encoding.GetEncoding("Windows-1252"))
            ' Line layout: time, tab, SOAPVersion followed directly by src, tab, text.
            logWriter.Write(Format(Now, "HH:mm:ss") & vbTab & SOAPVersion & src & vbTab & lxt & vbNewLine)
            logWriter.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the task is missing, cannot be read, or is already TaskFinished or
    ''' TaskError. Otherwise it requests deletion of the row and returns True. The delete goes
    ''' through execSQL, so True does not confirm the row was removed.
    ''' </summary>
    Public Function quitTask(ByVal TaskID As String) As Boolean
        Dim stateDs As DataSet = getDS("select taskstate from tasks where taskid='" & sqlEsc(TaskID) & "'", "tasks")

        If stateDs IsNot Nothing Then
            Dim tt = stateDs.Tables(0).Rows(0).ItemArray(0).ToString

            If tt = TaskStates.TaskFinished Or tt = TaskStates.TaskError Then
                Return False
            End If

            execSQL("delete from tasks where taskid='" & sqlEsc(TaskID) & "'", "0")
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Starts from TaskError, ErrorOther and progress 0. getDS returns Nothing both on failure and
    ''' when no row matches, so an unknown TaskID also returns these defaults.
    ''' </summary>
    Public Function getTaskState(ByVal TaskID As String) As TaskState
        Dim res As New TaskState
        res.ErrorCode = TaskErrors.ErrorOther
        res.State = TaskStates.TaskError
        res.Progress = 0

        Dim task As DataSet = getDS("select taskstate,progress,errorcode from tasks where taskid='" & sqlEsc(TaskID) & "'", "tasks")
        If task IsNot Nothing Then
            If task.Tables(0).Rows.Count > 0 Then
                res.State = task.Tables(0).Rows(0).ItemArray(0).ToString
                res.Progress = task.Tables(0).Rows(0).ItemArray(1).ToString
                res.ErrorCode = task.Tables(0).Rows(0).ItemArray(2).ToString
            Else
                res.State = TaskStates.TaskNew
                res.Progress = 0
                res.ErrorCode = TaskErrors.ErrorNone
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' Adds the error description to what getTaskState returns. The "no database connection"
    ''' default is returned for a failed query and equally for a TaskID without a row.
    ''' </summary>
    Public Function getTaskState2(ByVal TaskID As String) As TaskState2
        Dim res As New TaskState2
        res.ErrorCode = TaskErrors.ErrorOther
        res.State = TaskStates.TaskError
        res.Progress = 0
        res.ErrorDescription = "no database connection"

        Dim task As DataSet = getDS("select taskstate,progress,errorcode,errordescription from tasks where taskid='" & sqlEsc(TaskID) & "'", "tasks")
        If task IsNot Nothing Then
            If task.Tables(0).Rows.Count > 0 Then
                res.State = task.Tables(0).Rows(0).ItemArray(0).ToString
                res.Progress = task.Tables(0).Rows(0).ItemArray(1).ToString
                res.ErrorCode = task.Tables(0).Rows(0).ItemArray(2).ToString
                res.ErrorDescription = task.Tables(0).Rows(0).ItemArray(3).ToString
            Else
                res.State = TaskStates.TaskNew
                res.Progress = 0
                res.ErrorCode = TaskErrors.ErrorNone
                res.ErrorDescription = ""
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' Binds TaskID as a parameter instead of inlining it. A task whose state column reads "idle",
    ''' as SVSCockpitStart sets it before its detail rows exist, reports TaskIdle; otherwise the
    ''' taskstate column is used.
    ''' </summary>
    Public Function getSVSTaskState(ByVal TaskID As String) As SVSTaskState
        Dim res As New SVSTaskState
        res.State = TaskStates2.TaskError
        res.Progress = 0
        res.ProgressText = ""
        res.ErrorDescription = "no database connection"

        Dim task As DataSet = getDS("select state,taskstate,progress,progresstext,errordescription from tasks where taskid=?", "tasks", TaskID)
        If task IsNot Nothing Then
            If task.Tables(0).Rows(0).ItemArray(0).ToString = "idle" Then
                res.State = TaskStates2.TaskIdle
            Else
                res.State = task.Tables(0).Rows(0).ItemArray(1).ToString
            End If
            res.Progress = task.Tables(0).Rows(0).ItemArray(2).ToString
            res.ProgressText = task.Tables(0).Rows(0).ItemArray(3).ToString
            res.ErrorDescription = task.Tables(0).Rows(0).ItemArray(4).ToString
        End If
        Return res
    End Function

    ''' <summary>
    ''' Queues a task instead of doing the work. The array holds state "warten", repeat 0, start
    ''' time now, a task text and an output text. The fx string carries the arguments separated by
    ''' ';', and the ID from addTask is converted to the Long return type.
    ''' </summary>
    Public Function WeBeKu_Beschaeftigtenstand(ByVal Firma As Long, ByVal Beitragskontonummer As String, ByVal FAStNr As String, ByVal Stichtag As String, ByVal FinOnlineTeilnehmer As String, ByVal FinOnlineBenutzer As String, ByVal FinOnlinePin As String) As Long
        Dim beschEK() = {"warten", 0, Now(), "GKK Beschäftigtenstand holen (" & Beitragskontonummer & ")", "zur Taskliste hinzugefügt"}
        Return addTask(beschEK, "start_webeku_Beschaeftigtenstand;" & Firma & ";" & Beitragskontonummer & ";" & FAStNr & ";" & Stichtag & ";" & FinOnlineTeilnehmer & ";" & FinOnlineBenutzer & ";" & FinOnlinePin)
    End Function

    ''' <summary>
    ''' Same pattern as WeBeKu_Beschaeftigtenstand without Stichtag; fields are joined unchanged, so
    ''' a ';' inside a value would shift the later positions.
    ''' </summary>
    Public Function WeBeKu_Beitragskonto(ByVal Firma As Long, ByVal Beitragskontonummer As String, ByVal FAStNr As String, ByVal FinOnlineTeilnehmer As String, ByVal FinOnlineBenutzer As String, ByVal FinOnlinePin As String) As Long
        Dim beschEK() = {"warten", 0, Now(), "GKK Beitragskonto holen (" & Beitragskontonummer & ")", "zur Taskliste hinzugefügt"}
        Return addTask(beschEK, "start_webeku_Beitragskonto;" & Firma & ";" & Beitragskontonummer & ";" & FAStNr & ";" & FinOnlineTeilnehmer & ";" & FinOnlineBenutzer & ";" & FinOnlinePin)
    End Function

    ''' <summary>
    ''' Uses the same fx command name as WeBeKu_Beitragskonto and appends five more fields, so only
    ''' the field count tells the two requests apart.
    ''' </summary>
    Public Function WeBeKu_Beitragskonto2(ByVal Firma As Long, ByVal Beitragskontonummer As String, ByVal FAStNr As String, ByVal FinOnlineTeilnehmer As String, ByVal FinOnlineBenutzer As String, ByVal FinOnlinePin As String, ByVal Zeitraum As Integer, ByVal BuDatVon As String, ByVal BuDatBis As String, ByVal BeiZRVon As String, ByVal BeiZRBis As String) As Long
        Dim beschEK() = {"warten", 0, Now(), "GKK Beitragskonto holen (" & Beitragskontonummer & ")", "zur Taskliste hinzugefügt"}
        Return addTask(beschEK, "start_webeku_Beitragskonto;" & Firma & ";" & Beitragskontonummer & ";" & FAStNr & ";" & FinOnlineTeilnehmer & ";" & FinOnlineBenutzer & ";" & FinOnlinePin & ";" & Zeitraum & ";" & BuDatVon & ";" & BuDatBis & ";" & BeiZRVon & ";" & BeiZRBis)
    End Function

    ''' <summary>
    ''' Queues fx "start_finon_LohnzettelAbfrage;&lt;tax number&gt;;&lt;year&gt;".
    ''' </summary>
    Public Function LohnzettelAbfrage(ByVal FASteuerNummer As String, ByVal Jahr As Integer) As Long
        Dim beschEK() = {"warten", 0, Now(), "Lohnzettel anfordern (" & FASteuerNummer & "," & Jahr & ")", "zur Taskliste hinzugefügt"}
        Return addTask(beschEK, "start_finon_LohnzettelAbfrage;" & FASteuerNummer & ";" & Jahr)
    End Function

    ''' <summary>
    ''' Rebuilds slips from one task's lohnzettel rows in id order. A non-empty Fld is a header
    ''' field of the current slip, Fld "END" closes the slip, and an empty Fld marks a data line
    ''' with Legende, KZ and Betrag. Example: rows ZEITRAUM, ART, "", "", END yield one Lohnzettel
    ''' with two Data entries. All of the task's rows are then deleted.
    ''' </summary>
    Public Function getLohnzettel(ByVal TaskID) As Lohnzettel()
        ' When no ZEITRAUM row is found, this initial two-slot array is returned: slot 0 is an
        ' empty Lohnzettel whose Data is a two-slot array, and slot 1 is Nothing.
        Dim lzt(1) As Lohnzettel
        Dim ld(1) As LohnzettelData

        lzt(0) = New Lohnzettel

        lzt(0).Data = ld
        ' Buffer for one slip's data lines. It has 101 slots, indices 0 to 100, and is trimmed to
        ' the used count at END.
        ld = New LohnzettelData(100) {}

        Dim L, M, i, idx As Integer

        Dim inArbeit As Boolean

        Dim ds As DataSet = getDS("select Fld from lohnzettel where Fld='ZEITRAUM' and taskid='" & sqlEsc(TaskID) & "' order by id asc;", "lohnzettel")
        If ds IsNot Nothing Then
            ' Gives lzt one slot per ZEITRAUM row.
            ReDim lzt(ds.Tables(0).Rows.Count - 1)
            Dim ds2 As DataSet = getDS("select Fld,vStr,Legende,KZ,Betrag from lohnzettel where taskid='" & sqlEsc(TaskID) & "' order by id asc;", "lohnzettel")

            If ds2 IsNot Nothing Then
                L = ds2.Tables(0).Rows.Count
                For i = 0 To L - 1
                    Dim vvar = ds2.Tables(0).Rows(i).ItemArray(0).ToString

                    If vvar <> "" Then

                        If vvar = "END" Then
                            ' With M = 0, ReDim Preserve ld(-1) leaves an empty array, so a slip
                            ' without data lines gets zero Data entries. A fresh 101-slot buffer
                            ' then starts the next slip.
                            ReDim Preserve ld(M - 1)
                            lzt(idx).Data = ld
                            idx += 1
                            M = 0
                            ld = New LohnzettelData(100) {}
                            inArbeit = False
                        Else
                            ' The first header field at the start or after an END creates the next
                            ' Lohnzettel. Header names other than the five below still open a slip
                            ' but are otherwise ignored.
                            If inArbeit = False Then
                                inArbeit = True
                                lzt(idx) = New Lohnzettel
                            End If

                            Dim vInhA = ds2.Tables(0).Rows(i).ItemArray(1).ToString

                            If vvar = "ZEITRAUM" Then
                                lzt(idx).ZEITRAUM = vInhA
                            End If
                            If vvar = "ART" Then
                                lzt(idx).ART = vInhA
                            End If

                            If vvar = "AUSZSTELLE_NAME" Then
                                lzt(idx).AUSZSTELLE_NAME = vInhA
                            End If

                            If vvar = "ARBNEHMER_BESCHAEFT" Then
                                lzt(idx).ARBNEHMER_BESCHAEFT = vInhA
                            End If

                            If vvar = "ARBNEHMER_SOZ_STELLUNG" Then
                                lzt(idx).ARBNEHMER_SOZ_STELLUNG = vInhA
                            End If

                        End If
                    Else
                        ld(M) = New LohnzettelData
                        ' Only the legend text goes through makeValid; KZ and Betrag are copied as
                        ' read.
                        ld(M).Legende = makeValid(ds2.Tables(0).Rows(i).ItemArray(2).ToString)
                        ld(M).KZ = ds2.Tables(0).Rows(i).ItemArray(3).ToString
                        ld(M).Betrag = ds2.Tables(0).Rows(i).ItemArray(4).ToString
                        M += 1
                    End If
                Next

                ' Reading consumes the data: once the delete has run, a second call for the same
                ' task finds nothing.
                execSQL("delete from lohnzettel where taskid='" & sqlEsc(TaskID) & "'", "0")
            End If

        End If

        Return lzt
    End Function

    Public Function Jahreszusammenstellung(ByVal FASteuerNummer As String, ByVal Jahr As Integer) As Long
        Dim beschEK() = {"warten", 0, Now(), "Jahreszusammenstellung anfordern (" & FASteuerNummer & "," & Jahr & ")", "zur Taskliste hinzugefügt"}
        Return addTask(beschEK, "start_finon_jahreszusammenstellung;" & FASteuerNummer & ";" & Jahr)
    End Function

    ''' <summary>
    ''' Decimal points in ubetrag become commas ("1234.50" becomes "1234,50"), and the tax number is
    ''' trimmed before joining.
    ''' </summary>
    Public Function Uebertragungsantrag(ByVal ubetrag As String, ByVal FAStNrMan As String) As Long
        Dim beschEK() = {"warten", 0, Now(), "Übertragungsantrag einbringen (" & FAStNrMan & ")", "zur Taskliste hinzugefügt"}
        Return addTask(beschEK, "start_finon_Uebertragungsantrag;" & ubetrag.Replace(".", ",") & ";" & FAStNrMan.Trim)
    End Function

    ''' <summary>
    ''' Builds the statement from raw parts without escaping; by default it selects all rows ("where
    ''' true"), newest id first. When rows were found and a TaskID is given without dontDelete, that
    ''' task's rows in the same table are deleted afterwards, whatever the where filter was.
    ''' </summary>
    Public Function getDataset(ByVal table As String, ByVal fields As String, ByVal dsid As String, Optional ByVal orderby As String = "id desc", Optional ByVal where As String = "true", Optional ByVal TaskID As String = "", Optional ByVal dontDelete As Boolean = False) As DataSet

        Dim sql = "select " & fields & " from " & table & " where " & where & " order by " & orderby & ";"

        Dim ds As DataSet = getDS(sql, dsid)

        If ds IsNot Nothing AndAlso TaskID <> "" And dontDelete = False Then
            execSQL("delete from " & table & " where taskid='" & sqlEsc(TaskID) & "'", "0")
        End If

        Return ds
    End Function

    ''' <summary>
    ''' A Firma of 0 is replaced by PerFirmenNr before queuing. The positions in fx are fixed by
    ''' this join order. VollmachtAendern2 to 4 use the same command name, and each appends one or
    ''' two more fields.
    ''' </summary>
    Public Function VollmachtAendern(ByVal vmreq As VollmachtRequest) As Long
        If vmreq.Firma = 0 Then vmreq.Firma = vmreq.PerFirmenNr

        Dim beschEK() = {"warten", 0, Now(), "Vollmacht anfordern (" & vmreq.FASteuerNummer & ")", "zur Taskliste hinzugefügt"}
        Return addTask(beschEK, "start_finon_vollmacht;" & vmreq.FASteuerNummer & ";" & vmreq.Firma & ";" & vmreq.Geldvollmacht & ";" & vmreq.P90aBAO & ";" & vmreq.PerFirmenNr & ";" & vmreq.PersonenID & ";" & vmreq.Quote_Ab & ";" & vmreq.Quote_Bis & ";" & vmreq.Ruecklegung_Vollmachten & ";" & vmreq.Steuern & ";" & vmreq.Vollmacht_alleiniger_Vertreter & ";" & vmreq.ZustellAdresse & ";" & vmreq.ZustellAdrID & ";" & vmreq.Zustellvollmacht & ";" & vmreq.ZustMitarbeiterFirmenNr & ";" & vmreq.ZustMitarbeiterID_Bescheidzustellung)
    End Function

    ''' <summary>
    ''' Like VollmachtAendern, with Quote_zuruecknehmen appended as field 17 after the command name.
    ''' </summary>
    Public Function VollmachtAendern2(ByVal vmreq As VollmachtRequest2) As Long
        If vmreq.Firma = 0 Then vmreq.Firma = vmreq.PerFirmenNr

        Dim beschEK() = {"warten", 0, Now(), "Vollmacht anfordern (" & vmreq.FASteuerNummer & ")", "zur Taskliste hinzugefügt"}
        Return addTask(beschEK, "start_finon_vollmacht;" & vmreq.FASteuerNummer & ";" & vmreq.Firma & ";" & vmreq.Geldvollmacht & ";" & vmreq.P90aBAO & ";" & vmreq.PerFirmenNr & ";" & vmreq.PersonenID & ";" & vmreq.Quote_Ab & ";" & vmreq.Quote_Bis & ";" & vmreq.Ruecklegung_Vollmachten & ";" & vmreq.Steuern & ";" & vmreq.Vollmacht_alleiniger_Vertreter & ";" & vmreq.ZustellAdresse & ";" & vmreq.ZustellAdrID & ";" & vmreq.Zustellvollmacht & ";" & vmreq.ZustMitarbeiterFirmenNr & ";" & vmreq.ZustMitarbeiterID_Bescheidzustellung & ";" & vmreq.Quote_zuruecknehmen)
    End Function

    ''' <summary>
    ''' Adds ZustellAdrIDFinOn as field 18.
    ''' </summary>
    Public Function VollmachtAendern3(ByVal vmreq As VollmachtRequest3) As Long
        If vmreq.Firma = 0 Then vmreq.Firma = vmreq.PerFirmenNr

        Dim beschEK() = {"warten", 0, Now(), "Vollmacht anfordern (" & vmreq.FASteuerNummer & ")", "zur Taskliste hinzugefügt"}
        Return addTask(beschEK, "start_finon_vollmacht;" & vmreq.FASteuerNummer & ";" & vmreq.Firma & ";" & vmreq.Geldvollmacht & ";" & vmreq.P90aBAO & ";" & vmreq.PerFirmenNr & ";" & vmreq.PersonenID & ";" & vmreq.Quote_Ab & ";" & vmreq.Quote_Bis & ";" & vmreq.Ruecklegung_Vollmachten & ";" & vmreq.Steuern & ";" & vmreq.Vollmacht_alleiniger_Vertreter & ";" & vmreq.ZustellAdresse & ";" & vmreq.ZustellAdrID & ";" & vmreq.Zustellvollmacht & ";" & vmreq.ZustMitarbeiterFirmenNr & ";" & vmreq.ZustMitarbeiterID_Bescheidzustellung & ";" & vmreq.Quote_zuruecknehmen & ";" & vmreq.ZustellAdrIDFinOn)
    End Function

    ''' <summary>
    ''' Adds ZustellAdrIDFinOnWiereg as field 19.
    ''' </summary>
    Public Function VollmachtAendern4(ByVal vmreq As VollmachtRequest4) As Long
        If vmreq.Firma = 0 Then vmreq.Firma = vmreq.PerFirmenNr

        Dim beschEK() = {"warten", 0, Now(), "Vollmacht anfordern (" & vmreq.FASteuerNummer & ")", "zur Taskliste hinzugefügt"}
        Return addTask(beschEK, "start_finon_vollmacht;" & vmreq.FASteuerNummer & ";" & vmreq.Firma & ";" & vmreq.Geldvollmacht & ";" & vmreq.P90aBAO & ";" & vmreq.PerFirmenNr & ";" & vmreq.PersonenID & ";" & vmreq.Quote_Ab & ";" & vmreq.Quote_Bis & ";" & vmreq.Ruecklegung_Vollmachten & ";" & vmreq.Steuern & ";" & vmreq.Vollmacht_alleiniger_Vertreter & ";" & vmreq.ZustellAdresse & ";" & vmreq.ZustellAdrID & ";" & vmreq.Zustellvollmacht & ";" & vmreq.ZustMitarbeiterFirmenNr & ";" & vmreq.ZustMitarbeiterID_Bescheidzustellung & ";" & vmreq.Quote_zuruecknehmen & ";" & vmreq.ZustellAdrIDFinOn & ";" & vmreq.ZustellAdrIDFinOnWiereg)
    End Function

    ''' <summary>
    ''' Queues fx "start_finon_vollmachtsstatus;&lt;tax number&gt;;&lt;Firma&gt;".
    ''' </summary>
    Public Function VollmachtStatus(ByVal FASteuerNummer As String, ByVal Firma As Long) As Long
        Dim beschEK() = {"warten", 0, Now(), "Vollmachtstatus holen {" & FASteuerNummer & "}", "zur Taskliste hinzugefügt"}
        Return addTask(beschEK, "start_finon_vollmachtsstatus;" & FASteuerNummer & ";" & Firma)
    End Function

    ''' <summary>
    ''' In eMail, ';' becomes ',' and single quotes are dropped, so several addresses cannot break
    ''' the ';' layout of fx. The other fields are joined unchanged.
    ''' </summary>
    Public Function Zahlungsplan(ByVal FASteuerNummer As String, ByVal Firma As Long, ByVal eMail As String) As Long
        Dim beschEK() = {"warten", 0, Now(), "FinOn Zahlungsplan {" & FASteuerNummer & "/" & Firma.ToString & "}", "zur Taskliste hinzugefügt"}
        Return addTask(beschEK, "start_finon_zahlungsplan;" & FASteuerNummer & ";" & Firma.ToString & ";" & eMail.Replace(";", ",").Replace("'", ""))
    End Function

    Public Function manuellesAutoverbuchen(ByVal FASteuerNummer As String, ByVal Firma As Long) As Long
        Dim beschEK() = {"warten", 0, Now(), "Manuelles Autoverbuchen (" & FASteuerNummer & "/" & Firma.ToString & ")", "zur Taskliste hinzugefügt"}
        Return addTask(beschEK, "start_finon_manavb;" & FASteuerNummer & ";" & Firma.ToString)
    End Function

    ''' <summary>
    ''' Reads the first vollmachtstatus row of the task. success is True only when a row was read,
    ''' and that row is then deleted, so each status can be fetched once.
    ''' </summary>
    Public Function getVollmachtStatus(ByVal TaskID) As VollmachtResponse
        Dim res As New VollmachtResponse
        res.success = False

        Dim ds As New DataSet
        ds = getDS("select anschrift,bereich,fastnr,geld,name,ort,p90,qab,qbis,steuer,team,uid,zustelladr,zustelladrid,zustell from vollmachtstatus where taskid='" & sqlEsc(TaskID) & "'", "vollmachtstatus")
        If ds IsNot Nothing Then
            res.Anschrift = ds.Tables(0).Rows(0).ItemArray(0).ToString
            res.Bereich = ds.Tables(0).Rows(0).ItemArray(1).ToString
            res.FASteuerNummer = ds.Tables(0).Rows(0).ItemArray(2).ToString
            res.Geldvollmacht = ds.Tables(0).Rows(0).ItemArray(3).ToString
            res.Name = ds.Tables(0).Rows(0).ItemArray(4).ToString
            res.Ort = ds.Tables(0).Rows(0).ItemArray(5).ToString
            res.P90aBAO = ds.Tables(0).Rows(0).ItemArray(6).ToString
            res.Quote_Ab = ds.Tables(0).Rows(0).ItemArray(7).ToString
            res.Quote_Bis = ds.Tables(0).Rows(0).ItemArray(8).ToString
            res.Steuern = ds.Tables(0).Rows(0).ItemArray(9).ToString
            res.Team = ds.Tables(0).Rows(0).ItemArray(10).ToString
            res.UIDNummer = ds.Tables(0).Rows(0).ItemArray(11).ToString
            res.ZustellAdresse = ds.Tables(0).Rows(0).ItemArray(12).ToString
            res.ZustellAdrID = ds.Tables(0).Rows(0).ItemArray(13).ToString
            res.Zustellvollmacht = ds.Tables(0).Rows(0).ItemArray(14).ToString

            res.success = True

            execSQL("delete from vollmachtstatus where taskid='" & sqlEsc(TaskID) & "'", "0")
        End If
        Return res
    End Function

    ''' <summary>
    ''' Same as getVollmachtStatus, plus the msg column as FinOnNachricht.
    ''' </summary>
    Public Function getVollmachtStatus2(ByVal TaskID) As VollmachtResponse2
        Dim res As New VollmachtResponse2
        res.success = False

        Dim ds As New DataSet
        ds = getDS("select anschrift,bereich,fastnr,geld,name,ort,p90,qab,qbis,steuer,team,uid,zustelladr,zustelladrid,zustell,msg from vollmachtstatus where taskid='" & sqlEsc(TaskID) & "'", "vollmachtstatus")
        If ds IsNot Nothing Then
            res.Anschrift = ds.Tables(0).Rows(0).ItemArray(0).ToString
            res.Bereich = ds.Tables(0).Rows(0).ItemArray(1).ToString
            res.FASteuerNummer = ds.Tables(0).Rows(0).ItemArray(2).ToString
            res.Geldvollmacht = ds.Tables(0).Rows(0).ItemArray(3).ToString
            res.Name = ds.Tables(0).Rows(0).ItemArray(4).ToString
            res.Ort = ds.Tables(0).Rows(0).ItemArray(5).ToString
            res.P90aBAO = ds.Tables(0).Rows(0).ItemArray(6).ToString
            res.Quote_Ab = ds.Tables(0).Rows(0).ItemArray(7).ToString
            res.Quote_Bis = ds.Tables(0).Rows(0).ItemArray(8).ToString
            res.Steuern = ds.Tables(0).Rows(0).ItemArray(9).ToString
            res.Team = ds.Tables(0).Rows(0).ItemArray(10).ToString
            res.UIDNummer = ds.Tables(0).Rows(0).ItemArray(11).ToString
            res.ZustellAdresse = ds.Tables(0).Rows(0).ItemArray(12).ToString
            res.ZustellAdrID = ds.Tables(0).Rows(0).ItemArray(13).ToString
            res.Zustellvollmacht = ds.Tables(0).Rows(0).ItemArray(14).ToString

            res.FinOnNachricht = ""
            Dim FONNDB As String = n2s(ds.Tables(0).Rows(0).ItemArray(15))

            If FONNDB <> "" Then
                ' "<BR>" in any letter case becomes a CRLF line break, and "´" becomes an
                ' apostrophe.
                res.FinOnNachricht = Replace(FONNDB, "<BR>", vbCrLf, 1, -1, vbTextCompare).Replace("´", "'")
            End If

            res.success = True

            execSQL("delete from vollmachtstatus where taskid='" & sqlEsc(TaskID) & "'", "0")
        End If
        Return res
    End Function

    Public Function getVollmachtStatus3(ByVal TaskID) As VollmachtResponse3
        Dim res As New VollmachtResponse3
        res.success = False

        Dim ds As New DataSet
        ds = getDS("select anschrift,bereich,fastnr,geld,name,ort,p90,qab,qbis,steuer,team,uid,zustelladr,zustelladrid,zustelladridfinon,zustell,msg from vollmachtstatus where taskid='" & sqlEsc(TaskID) & "'", "vollmachtstatus")
        If ds IsNot Nothing Then
            res.Anschrift = ds.Tables(0).Rows(0).ItemArray(0).ToString
            res.Bereich = ds.Tables(0).Rows(0).ItemArray(1).ToString
            res.FASteuerNummer = ds.Tables(0).Rows(0).ItemArray(2).ToString
            res.Geldvollmacht = ds.Tables(0).Rows(0).ItemArray(3).ToString
            res.Name = ds.Tables(0).Rows(0).ItemArray(4).ToString
            res.Ort = ds.Tables(0).Rows(0).ItemArray(5).ToString
            res.P90aBAO = ds.Tables(0).Rows(0).ItemArray(6).ToString
            ' getInt yields 0 for empty or non-numeric quota text. The address IDs below use nc2z,
            ' so a DBNull ID becomes 0.
            res.Quote_Ab = getInt(ds.Tables(0).Rows(0).ItemArray(7).ToString)
            res.Quote_Bis = getInt(ds.Tables(0).Rows(0).ItemArray(8).ToString)
            res.Steuern = ds.Tables(0).Rows(0).ItemArray(9).ToString
            res.Team = ds.Tables(0).Rows(0).ItemArray(10).ToString
            res.UIDNummer = ds.Tables(0).Rows(0).ItemArray(11).ToString
            res.ZustellAdresse = ds.Tables(0).Rows(0).ItemArray(12).ToString
            res.ZustellAdrID = nc2z(ds.Tables(0).Rows(0).ItemArray(13))
            res.ZustellAdrIDFinOn = nc2z(ds.Tables(0).Rows(0).ItemArray(14))
            res.Zustellvollmacht = ds.Tables(0).Rows(0).ItemArray(15).ToString

            res.FinOnNachricht = ""
            Dim FONNDB As String = n2s(ds.Tables(0).Rows(0).ItemArray(16))

            If FONNDB <> "" Then
                res.FinOnNachricht = Replace(FONNDB, "<BR>", vbCrLf, 1, -1, vbTextCompare).Replace("´", "'")
            End If

            res.success = True

            execSQL("delete from vollmachtstatus where taskid='" & sqlEsc(TaskID) & "'", "0")
        End If
        Return res
    End Function

    ''' <summary>
    ''' The Wiereg columns are read before getVollmachtStatus3 is called, because that call deletes
    ''' the task's vollmachtstatus rows; the other order would leave ds empty in direct mode.
    ''' </summary>
    Public Function getVollmachtStatus4(ByVal TaskID) As VollmachtResponse4
        Dim res As New VollmachtResponse4
        Dim ds As DataSet = getDS("select zustelladridfinonWiereg,zustelladrWiereg,zustellWiereg from vollmachtstatus where taskid=?", "vollmachtstatus", CStr(TaskID))
        Dim res3 As VollmachtResponse3 = getVollmachtStatus3(TaskID)
        ' Copies every public field of VollmachtResponse3 from res3 into res by reflection.
        ' FieldInfo.SetValue needs res to be a VollmachtResponse3, so this relies on
        ' VollmachtResponse4 deriving from it.
        For Each f In GetType(VollmachtResponse3).GetFields
            f.SetValue(res, f.GetValue(res3))
        Next
        If ds IsNot Nothing Then
            res.ZustellAdrIDFinOnWiereg = nc2z(ds.Tables(0).Rows(0).ItemArray(0))
            res.ZustellAdresseWiereg = ds.Tables(0).Rows(0).ItemArray(1).ToString
            res.ZustellWiereg = ds.Tables(0).Rows(0).ItemArray(2).ToString
        End If
        Return res
    End Function

    ''' <summary>
    ''' Queues an account query covering the last N months, where N comes from setting
    ''' finon_abgabenkonto_monate (default 12; Val gives 0 for non-numeric text). With 12, the range
    ''' runs from the same day a year ago to today, both written as ddMMyyyy.
    ''' </summary>
    Public Function FinOnAbfrage(ByVal FASteuerNummer) As Long
        Dim anz As Double = Val(getSetting("finon_abgabenkonto_monate", "12"))
        Dim von As Date = DateAdd(DateInterval.Month, -anz, Now())
        Dim vonS As String = Format(von, "ddMMyyyy")
        Dim bisS As String = Format(Now(), "ddMMyyyy")

        ' When optimisation is on and the last query for this tax number was today, no new work is
        ' queued. Instead, existing account rows in the range are moved to a new task ID, and an
        ' already finished task row is inserted. The default "ja" also applies when the setting is
        ' missing.
        If IIf(CStr(getSetting("finon_abgabenkonto_abfrageoptimierung", "ja")) = "ja", True, False) Then
            Dim lastDay As Date = Date.Today.AddYears(-1)
            ' Adds a space after two characters and a slash before the last four: "123456789"
            ' becomes "12 345/6789".
            Dim tst As String = Left(FASteuerNummer, 2) & " " & Mid(FASteuerNummer, 3, 3) & "/" & Right(FASteuerNummer, 4)
            ' Only rows whose p90 starts with "J" count. If none match, ds is Nothing and the
            ' normal task is queued.
            Dim ds As DataSet = getDS("SELECT letzteabfrage from vollmachtsspiegel where fastnr like '" & sqlEsc(tst) & "' and p90 like 'J%';", "foabgkto")

            If ds IsNot Nothing Then
                If Not Convert.IsDBNull(ds.Tables(0).Rows(0)("letzteabfrage")) Then
                    ' Without a stored date, lastDay stays one year back, which is never today, so
                    ' the shortcut is skipped.
                    lastDay = ds.Tables(0).Rows(0)("letzteabfrage")
                End If

                If Date.Compare(Date.Today, lastDay.Date) = 0 Then
                    ' The shortcut switches to "yyyy-MM-dd HH:mm:ss" so the dates fit Jet #...#
                    ' literals. Its fx therefore carries dates in this form rather than ddMMyyyy.
                    vonS = Format(von, "yyyy-MM-dd HH:mm:ss")
                    bisS = Format(Now(), "yyyy-MM-dd HH:mm:ss")

                    doLogDbg("Taskoptimierung (FinOnAbfrage) aktiv!")

                    Dim newID As String = getnextTaskID()

                    execSQL("update abgabenkonto set taskid='" & newID & "' where belegdat>=#" & vonS & "# and belegdat<=#" & bisS & "# and fastnr='" & sqlEsc(FASteuerNummer) & "';", newID)

                    ' Inserted as TaskFinished with progress 100 and ErrorNone, so a later
                    ' getTaskState for newID reads a completed task.
                    execSQL("insert into tasks (taskid,repeat,start,orgstart,aufgabe,ausgabe,fx,state,taskstate,errorcode,progress,quelle) values('" & newID & "',0,#" & bisS & "#,#" & bisS & "#,'FinOn Abfrage','FinOn Abfrage erfolgreich beendet.','start_finon_abfrage;" & vonS & ";" & bisS & ";" & sqlEsc(FASteuerNummer) & "','beendet'," & TaskStates.TaskFinished & "," & TaskErrors.ErrorNone & ",100,'soap')", newID)

                    Return newID
                End If
            End If

        End If

        ' Normal path: queues "start_finon_abfrage;<from>;<to>;<tax number>" with ddMMyyyy dates.
        Dim beschEK() = {"warten", 0, Now(), "FinOn Abfrage", "zur Taskliste hinzugefügt"}
        Return addTask(beschEK, "start_finon_abfrage;" & vonS & ";" & bisS & ";" & FASteuerNummer)
    End Function

    Public Function readSettings() As Long
        Dim beschEK() = {"warten", 0, Now(), "Einstellungen neu einlesen", "zur Taskliste hinzugefügt"}
        Return addTask(beschEK, "start_readsettings")
    End Function

    ''' <summary>
    ''' Creates the task as "idle" first, so getSVSTaskState reports TaskIdle while the detail rows
    ''' are written. It then inserts one SVSTask row and one 'open' SVSTaskKlienten row per client,
    ''' and finally sets state 'warten'. In UDP mode each write waits 500 ms: 10 clients mean 13
    ''' writes, at least 6.5 seconds.
    ''' </summary>
    Public Function SVSCockpitStart(ByVal settings As SVSSettings) As Long
        Dim beschEK() = {"idle", 0, Now(), "SVS-Cockpit Initialisierung", "zur Taskliste hinzugefügt"}
        Dim newID As String = addTask(beschEK, "svs_cockpit_init;")
        With settings
            ' The 23 ? marks are bound by position, so the argument order must match the column
            ' list exactly; the NTCSBenutzer column takes .NTCS_Benutzer.
            execSQL("insert into SVSTask (taskid,IDAutBenutzernameCrypt,IDAutPasswortCrypt,USPTeilnehmer,USPBenutzer,OrganisationsID,Jahr,AnzVorjahre,Quartal,BeitragsvorschreibungPDFaktuell,AntraegePDF,BeitragsvorschreibungenPDF,JahreskontenPDF,BescheinigungenPDF,ErfassteKlientenHolen,AnmeldeSVNRListe,KlientenAusschlussListe,NTCSBenutzer,FirmennummerMA,PersonenIDMA,BenutzerEMail,ZUS_MIT_FIRMENNR,ZUS_MITARBEITERID) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)", "0",
                    newID, .IDAutBenutzernameCrypt, .IDAutPasswortCrypt, .USPTeilnehmer, .USPBenutzer, .OrganisationsID, .Jahr, .AnzVorjahre, .Quartal, .BeitragsvorschreibungPDFaktuell, .AntraegePDF, .BeitragsvorschreibungenPDF, .JahreskontenPDF, .BescheinigungenPDF, .ErfassteKlientenHolen, .AnmeldeSVNRListe, .KlientenAusschlussListe, .NTCS_Benutzer, .FirmennummerMA, .PersonenIDMA, .BenutzerEMail, .ZUS_MIT_FIRMENNR, .ZUS_MITARBEITERID)
            If .KlientenListe IsNot Nothing Then
                For Each k In .KlientenListe
                    execSQL("insert into SVSTaskKlienten (taskid,status,SVNR,PER_FIRMENNR,PER_PERSONENID,OrganisationsID) values(?,'open',?,?,?,?)", "0", newID, k.SVNR, k.PER_FIRMENNR, k.PER_PERSONENID, k.OrganisationsID)
                Next
            End If
        End With
        ' Issued last, so the task leaves idle only after all its detail rows were sent.
        execSQL("update tasks set state='warten' where taskid=?", "0", newID)
        Return newID
    End Function

    Public Function VMSpiegelAktualisieren() As Long
        Dim beschEK() = {"warten", 0, Now(), "Vollmachtsspiegel abgleichen", "zur Taskliste hinzugefügt"}
        Return addTask(beschEK, "start_finon_vertretungsliste")
    End Function


    ''' <summary>
    ''' Encrypts with the DES provider of Encryption.Symmetric, using the replaced system_crypt_key.
    ''' Returns Base64 when b64 is True, hex otherwise. Any exception returns Nothing, which
    ''' execSQL's round-trip check then rejects.
    ''' </summary>
    Public Function encrypt19(ByVal istr As String, ByVal b64 As Boolean) As String
        If Convert.IsDBNull(istr) Then Return Nothing
        Try
            Dim aes As New Encryption.Symmetric(Encryption.Symmetric.Provider.DES, True)

            Dim encryptedData As Encryption.Data = aes.Encrypt(New _
                 Encryption.Data(istr), New Encryption.Data(system_crypt_key))

            If b64 Then Return encryptedData.Base64

            Return encryptedData.Hex
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inverse of encrypt19; the b64 flag must match the one used when encrypting. Any exception
    ''' returns Nothing.
    ''' </summary>
    Public Function decrypt19(ByVal encStr As String, ByVal b64 As Boolean) As String
        Try
            If Convert.IsDBNull(encStr) Then Return Nothing
            Dim aes As New Encryption.Symmetric(Encryption.Symmetric.Provider.DES, True)
            Dim d As New Encryption.Data

            If b64 Then
                d.Base64 = encStr
            Else
                d.Hex = encStr
            End If

            Return aes.Decrypt(d, New Encryption.Data(system_crypt_key)).Text
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gives two uppercase hex digits for values below 256: 10 gives "0A", 200 gives "C8".
    ''' </summary>
    Private Function toHex(ByVal xin)
        Dim t = Hex(xin)
        If xin < 16 Then t = "0" & t
        Return t
    End Function

    ''' <summary>
    ''' XOR cipher over system_crypt_key that cycles through the key characters. Encryption emits
    ''' two hex digits per character after a two-digit check value, so n characters give 2 + 2n
    ''' digits. Decryption reverses the XOR and returns "" when the recomputed check value differs
    ''' from the prefix.
    ''' </summary>
    Public Function minCrypt(ByVal xin, ByVal encrypt)
        Dim keyString, keyPosition, keyChar, xPosition, yChar, zChar, result, yHex, lastKey
        keyString = system_crypt_key
        keyPosition = 0
        lastKey = 0
        result = ""
        If encrypt = True Then
            For xPosition = 1 To Len(xin)
                yChar = Mid(xin, xPosition, 1)
                ' Asc(lastKey) takes the first character of the number's decimal text, so the
                ' chain depends on that digit. For "AB": 48 ("0") Xor 65 = 113, then 49 ("1" of
                ' 113) Xor 66 = 115, so the prefix is "73".
                lastKey = Asc(lastKey) Xor Asc(yChar)
                keyPosition = keyPosition + 1
                ' Wraps to 1 after the last key character, so input longer than the key reuses it
                ' from the start.
                If keyPosition > Len(keyString) Then keyPosition = 1
                keyChar = Mid(keyString, keyPosition, 1)
                yHex = toHex(Asc(yChar) Xor Asc(keyChar))
                result = result & yHex
            Next
            result = toHex(lastKey) & result
        Else
            ' Skips the two check digits and reads the rest in pairs; Val("&H..") turns each pair
            ' into its byte value.
            For xPosition = 3 To Len(xin) Step 2
                yChar = Val("&H" & Mid(xin, xPosition, 2))
                keyPosition = keyPosition + 1
                If keyPosition > Len(keyString) Then keyPosition = 1
                keyChar = Mid(keyString, keyPosition, 1)
                zChar = Chr(yChar Xor Asc(keyChar))
                result = result & zChar
                ' Rebuilds the same check chain from the decrypted characters so it can be
                ' compared with the prefix.
                lastKey = Asc(lastKey) Xor Asc(zChar)
            Next
            If Val("&H" & Mid(xin, 1, 2)) <> lastKey Then result = ""
        End If

        Return result
    End Function

    ''' <summary>
    ''' items holds state, repeat, start time, task text and output text in positions 0 to 4. Quotes
    ''' in the text fields and fx become "´" so each value fits its quoted SQL literal, and start
    ''' and orgstart both get items(2). The row starts as TaskNew with ErrorNone, progress 0 and
    ''' quelle 'soap', and its ID is also execSQL's TaskID.
    ''' </summary>
    Private Function addTask(ByRef items, ByVal fx) As String
        Dim newID As String = getnextTaskID()


        execSQL("insert into tasks (taskid,repeat,start,orgstart,aufgabe,ausgabe,fx,state,taskstate,errorcode,progress,quelle) values('" & newID & "'," & items(1) & "," & dt2str(items(2)) & "," & dt2str(items(2)) & ",'" & items(3).replace("'", "´") & "','" & items(4).replace("'", "´") & "','" & fx.replace("'", "´") & "','" & items(0).replace("'", "´") & "'," & TaskStates.TaskNew & "," & TaskErrors.ErrorNone & ",0,'soap')", newID)
        Return newID
    End Function

    ''' <summary>
    ''' Reads a setting with an empty default, so a missing key returns "".
    ''' </summary>
    Public Function getGhostSetting(ByVal sKey As String) As String
        Return getSetting(sKey)
    End Function

    ''' <summary>
    ''' Reads the settings row whose ekey matches by LIKE. When its crypt flag is True, the entry is
    ''' decoded with minCrypt; otherwise it is trimmed. A missing row returns defval if it is
    ''' non-empty, else "".
    ''' </summary>
    Public Function getSetting(ByVal ekey, Optional ByVal defval = "", Optional ByVal crypted = False, Optional ByVal typ = "s", Optional ByVal tiptext = "")

        Dim res As String = ""
        Dim ds As New DataSet

        ds = getDS("select entry,crypt from settings WHERE(ekey like '" & sqlEsc(ekey) & "');", "settings")

        If ds IsNot Nothing Then
            ' Encrypted entries go to minCrypt untrimmed, since the hex text is read in fixed
            ' two-digit pairs.
            If ds.Tables(0).Rows(0).ItemArray(1) = True Then
                res = minCrypt(ds.Tables(0).Rows(0).ItemArray(0).ToString, False)
            Else
                res = Trim((ds.Tables(0).Rows(0).ItemArray(0).ToString))
            End If
        Else
            Dim doCrypted = IIf(crypted, 1, 0)

            If defval = "" Then
                defval = "[Bitte ausfüllen!]"
            Else
                res = defval
            End If

            If crypted And defval <> "" Then defval = minCrypt(defval, True)

        End If

        Return res
    End Function

End Class
