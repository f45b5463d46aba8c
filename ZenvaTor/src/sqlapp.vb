' Uses an access-database file as the store for tasks and key/value settings, and loads every
' setting into program-wide variables at startup. initDB must run first, because it builds the
' connectionString that every other method uses. Each method opens and disposes its own
' OleDbConnection, so the only shared state is that string and the public fields affectedRows and
' dumpdata. getSetting reads one setting and creates it with a default and description when it is
' absent, and saveSetting writes one. getMainSettings calls getSetting for every known key,
' normalises the answers and then decides whether startup may go on. execMultiSQL runs a
' multi-statement script with version guards, marker prefixes and placeholders, and hands plain
' statements to execSQL.
Imports System.ServiceProcess
Imports System.Data.OleDb
Imports System.Data
Imports System.Net.Mail
Imports System.Xml
Imports ZenvaTor.SVSCockpit
Public Class sqlApp
    ''' <summary>
    ''' connectionString is empty until initDB sets it, so every other method fails into its catch
    ''' block if it runs first. affectedRows holds the row count of the last execSQL statement. It
    ''' is reset to 0 at the start of each call, so it stays 0 when the task-ID guard returns early
    ''' or the statement fails.
    ''' </summary>
    Public connectionString, db_user, db_pass As String, affectedRows As Integer
    Public dumpdata As String = ""
    'db_user,db_pass dzt noch nicht verwendet
    Public Function initDB() As Boolean

        ' Builds the connection string that all other methods use and returns True when a test
        ' connection opens. The database file is expected in the folder returned by getAppPath,
        ' and the path is logged so startup logs show which file was used.
        Dim DBFile = getAppPath() & "\bmdghost.gdb"
        doStartLog("Verwendete Datenbank: " & DBFile, False)
        ' Jet OLE DB connection string. Mode=Share Deny None opens the file without excluding
        ' other processes, and the database password is taken from system_crypt_key, so that value
        ' must be set before initDB runs.
        connectionString = "Data Source=" & DBFile & ";Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;Mode=Share Deny None;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Database Password=" & system_crypt_key
        Try
            ' Opening one connection only tests that the file can be reached. The Using block
            ' disposes it at once, and later calls open their own.
            Using con As New OleDbConnection(connectionString)
                con.Open()
            End Using
            Return True

        Catch ex As Exception
            ' Any exception from opening is logged and reported as False instead of being thrown,
            ' so the caller decides whether to stop.
            doLogErr("Exception:" + ex.Message, "Datenbank", False, "Debug")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the minutes since the task's orgstart column, computed by the database with
    ''' DateDiff('n', ...). It returns -1 when no task has this ID or the query fails. Example: a
    ''' task whose orgstart lies 90 minutes in the past yields 90.
    ''' </summary>
    Public Function getTaskRuntimeMins(TaskID As String) As Integer
        Dim runmins As Integer = -1
        Try
            Using con As New OleDbConnection(connectionString)
                con.Open()
                ' OleDb binds ? parameters by position, not by the name given to AddWithValue.
                Using cmd As New OleDbCommand("select DateDiff('n',orgstart,now()) as runmins from tasks where taskid=?;", con)
                    cmd.Parameters.AddWithValue("?", TaskID)
                    Using myreader As OleDbDataReader = cmd.ExecuteReader()
                        ' Only the first row is read; further rows with the same ID are ignored.
                        If myreader.Read Then
                            runmins = getInt(myreader(0), 0)
                            doLogDbg($"Task Runtime: {runmins}min", "", "Debug", False)
                        End If
                    End Using
                End Using
            End Using
            Return runmins
        Catch ex As Exception
            Return runmins
        End Try
    End Function
    ''' <summary>
    ''' Runs raw SQL text and returns the filled DataSet. It returns Nothing both on error and when
    ''' the query yields no rows, so callers must test for Nothing before touching Tables.
    ''' </summary>
    Public Function getDS(sql) As DataSet
        Dim ds As New DataSet

        Try
            Using con As New OleDbConnection(connectionString)
                con.Open()
                Using da As New System.Data.OleDb.OleDbDataAdapter(sql, con)
                    ' Fill returns the number of rows added, and VB turns any non-zero count into
                    ' True. Only a result with at least one row is returned here.
                    If da.Fill(ds) Then Return ds
                End Using
            End Using

        Catch ex As Exception
            doLogErr("Exception:" + ex.Message, "Datenbank", False, "Debug")
        End Try
        ' Reached after an exception or an empty result.
        Return Nothing
    End Function
    Public Function execMultiSQL(SQLString) As Boolean
        ' r stays False unless a dump or plain statement succeeds, so a script of only control
        ' lines or skipped statements returns False. mylogquiet is reset for each statement.
        Dim r, mylogquiet As Boolean
        ' Clearing dumpdata here keeps output from an earlier script out of this run's result.
        dumpdata = ""
        ' A statement ends at a semicolon directly followed by CRLF. A semicolon inside a line, or
        ' one followed only by LF, does not split. The outer Trim works on the whole script, so
        ' the last statement keeps its trailing semicolon.
        Dim sqls = Split(Trim(SQLString), ";" + vbCrLf)
        Dim sql As String = ""
        ' loggen is declared outside the loop, so once one statement carries @log@, every later
        ' statement of the script is logged as well.
        Dim loggen As Boolean = False
        For Each sql In sqls
            ' Blank pieces, such as the empty string after a final separator, are skipped.
            If Trim(sql) <> "" Then
                ' Prefixes are matched only at the very start of a piece, so a statement preceded
                ' by spaces or an extra blank line is not recognised as a control line.
                If sql.StartsWith("version:") Then
                    ' 'version:' has eight characters, so Substring(8) is the required database
                    ' version; 'version: 2.5' gives '2.5'.
                    Dim newversion = Trim(sql.Substring(8))
                    Dim akuversion = GhostLic.DBVersion
                    ' The script goes on only when VerCompare puts the script's version above
                    ' GhostLic.DBVersion. An equal or older version ends the whole script with
                    ' False.
                    If VerCompare(newversion, akuversion) = ">" Then Continue For
                    doLogDbg("Aktualisierung ist bereits vorhanden. Aktuelle DBVersion: " + akuversion, "APP.SQL", "Debug", False)
                    Return False
                ElseIf sql.StartsWith("ntcsversion:") Then
                    ' 'ntcsversion:' has twelve characters, so the character at index 12 is the
                    ' comparison operator and the rest is the version. 'ntcsversion:>5.1' yields
                    ' operator '>' and version '5.1'.
                    Dim newversion As String = Trim(sql.Substring(13))
                    Dim opcode As String = Trim(sql.Substring(12, 1))
                    ' Passes only when VerCompare(installed, required) returns exactly that
                    ' operator character; any other result aborts the script. The operator is one
                    ' character, so a second operator character would stay at the front of the
                    ' version text.
                    If VerCompare(ntcs_NTCSVersion, newversion) = opcode Then Continue For
                    doLogDbg("Bedingung für NTCSVersion nicht erfüllt! (" + ntcs_NTCSVersion + sql.Substring(12) + ")", "APP.SQL", "Debug", False)
                    Return False
                ElseIf sql.StartsWith("dump:") Then
                    ' Assigns rather than appends. The dump: line, renamed to target:, becomes the
                    ' first line of dumpdata and discards anything collected earlier in this
                    ' script.
                    dumpdata = sql.Replace("dump:", "target:") + vbCrLf
                Else
                    mylogquiet = False
                    ' Markers are consumed in a fixed order: @quiet@, then @log@, then @ASP@ or
                    ' @NONASP@, then the action markers. A combined prefix must follow that order,
                    ' for example '@quiet@@NONASP@delete ...'. Replace removes every occurrence of
                    ' a marker, not only the leading one.
                    If sql.StartsWith("@quiet@") Then
                        sql = sql.Replace("@quiet@", "")
                        ' A quiet statement that throws sets r to False and lets the script
                        ' continue instead of aborting it.
                        mylogquiet = True
                    End If
                    If sql.StartsWith("@log@") Then
                        sql = sql.Replace("@log@", "")
                        loggen = True
                    End If
                    ' Machines whose name begins with 'ASP-' count as ASP hosts. @ASP@ statements
                    ' run only there, @NONASP@ statements only elsewhere, and unmarked statements
                    ' everywhere.
                    Dim isASP = My.Computer.Name.StartsWith("ASP-")
                    If sql.StartsWith("@ASP@") Then
                        If isASP = False Then Continue For
                        sql = sql.Replace("@ASP@", "")
                    ElseIf sql.StartsWith("@NONASP@") Then
                        If isASP = True Then Continue For
                        sql = sql.Replace("@NONASP@", "")
                    End If
                    If sql.StartsWith("@restoretasks@") Then
                    ElseIf sql.StartsWith("@undeltasks@") Then
                        ' The rest of the statement, with all semicolons removed, becomes the
                        ' WHERE condition of a query on deltasks. Each matching row is recreated
                        ' in tasks.
                        sql = sql.Replace("@undeltasks@", "").Replace(";", "")
                        Try
                            Using con As New OleDbConnection(connectionString)
                                con.Open()
                                Using cmd As New OleDbCommand("Select aufgabe, fx from deltasks WHERE(" + sql + ");", con)
                                    Using myreader As OleDbDataReader = cmd.ExecuteReader()
                                        Do While myreader.Read()
                                            Dim myaufgabe As String = myreader("aufgabe")
                                            Dim myfx As String = myreader("fx")
                                            ' Each restored task gets a fresh ID from
                                            ' getnextTaskID and starts now, with state 'warten',
                                            ' taskstate 1, zero progress and errorcode, and repeat
                                            ' 0.
                                            Dim mytid = getnextTaskID()
                                            doLogDbg("gelöschter Task '" + myaufgabe + "' wird wiederhergestellt.", "Datenbank", "Debug", False)
                                            ' aufgabe and fx are embedded with single quotes
                                            ' doubled so they stay inside their string literals.
                                            ' Dates are written as Jet #yyyy-MM-dd HH:mm:ss#
                                            ' literals. execSQL opens its own connection while
                                            ' this reader is still open.
                                            execSQL("insert into tasks (taskid,repeat,start,orgstart,aufgabe,ausgabe,fx,state,taskstate,errorcode,progress) values('" + mytid + "',0,#" + Format(Now(), "yyyy-MM-dd HH:mm:ss") + "#,#" + Format(Now(), "yyyy-MM-dd HH:mm:ss") + "#,'" & Replace(myaufgabe, "'", "''") & "','Wiederhergestellter Task','" & Replace(myfx, "'", "''") & "','warten',1,0,0);")
                                        Loop
                                    End Using
                                End Using
                            End Using
                            ' Restoring never changes r, so a script made only of @undeltasks@
                            ' lines returns False even when rows were restored.
                            Continue For
                        Catch ex As Exception
                            ' A failed restore is only logged; the script continues with the next
                            ' statement.
                            doLogDbg("Exception:" + ex.Message, "Datenbank", "Debug", False)
                            Continue For
                        End Try
                    ElseIf sql.StartsWith("@dump@") Then
                        ' The rest of the statement, with semicolons removed, runs as a query, and
                        ' its result is appended to dumpdata as text.
                        sql = sql.Replace("@dump@", "").Replace(";", "")
                        Try
                            Using con As New OleDbConnection(connectionString)
                                con.Open()
                                Using cmd As New OleDbCommand(sql, con)
                                    Using myreader = cmd.ExecuteReader()
                                        ' Layout: one 'fields:' line with the column names
                                        ' separated by commas, then one 'row:' line per record
                                        ' with each value in single quotes. Example: columns
                                        ' id,name and one record 7,Test give 'fields:id,name' and
                                        ' "row:'7','Test'".
                                        dumpdata += "fields:"
                                        For i As Integer = 0 To myreader.FieldCount - 1
                                            dumpdata += myreader.GetName(i).ToString + ","
                                        Next
                                        ' TrimEnd works on the whole accumulated string, which at
                                        ' this point ends with the comma after the last name, so
                                        ' only that comma goes.
                                        dumpdata = dumpdata.TrimEnd(",") + vbCrLf
                                        Do While myreader.Read()
                                            dumpdata += "row:"
                                            For i As Integer = 0 To myreader.FieldCount - 1
                                                ' Values go through ToString as they are; database
                                                ' nulls become empty text between the quotes.
                                                dumpdata += "'" + myreader.Item(i).ToString + "',"
                                            Next
                                            dumpdata = dumpdata.TrimEnd(",") + vbCrLf
                                        Loop
                                    End Using
                                End Using
                            End Using
                            ' A successful dump counts as success for the script's return value.
                            r = True
                            Continue For
                        Catch ex As Exception
                            doLogDbg("Exception:" + ex.Message, "Datenbank", "Debug", False)
                            Continue For
                        End Try
                    Else
                        Try
                            Dim taskID As String
                            ' Every {TaskID} in the statement is replaced by the same newly
                            ' reserved ID, so one statement can refer to it several times.
                            If sql.IndexOf("{TaskID}") > 0 Then
                                taskID = getnextTaskID()
                                sql = sql.Replace("{TaskID}", taskID)
                            End If
                            ' Each {FDTn} becomes the date n days from now, formatted ddMMyyyy.
                            ' Every pass replaces all identical occurrences, then searches again
                            ' until none is left. {FDT7} gives the date seven days ahead as eight
                            ' digits and {FDT-1} gives yesterday. A non-numeric or missing n, as
                            ' in {FDT} or {FDTx}, counts as 0, meaning today.
                            Dim p As Integer = sql.IndexOf("{FDT")
                            Do While p > 0
                                ' Without a closing brace, IndexOf returns -1 and Substring gets a
                                ' negative length and throws. The catch below then handles it like
                                ' any other failure of this statement.
                                Dim e As Integer = sql.IndexOf("}", p)
                                Dim s As String = sql.Substring(p, e - p + 1)
                                Dim s2 As String = s.Replace("{FDT", "").Replace("}", "")
                                Dim s3 As Integer = 0
                                If IsNumeric(s2) Then
                                    ' Val reads the signed number, so '-3' gives an offset of
                                    ' minus three days.
                                    s3 = Val(s2)
                                End If
                                sql = sql.Replace(s, Format(DateAdd(DateInterval.Day, s3, Now), "ddMMyyyy"))
                                p = sql.IndexOf("{FDT")
                            Loop
                            If sql.IndexOf("{DT}") > 0 Then
                                ' {DT} becomes the current date and time as a Jet date literal
                                ' enclosed in # signs.
                                sql = sql.Replace("{DT}", "#" + Format(Now, "yyyy-MM-dd HH:mm:ss") + "#")
                            End If
                            If loggen Then doLogDbg(sql, "APP.SQL", "Debug", False)
                            ' execSQL's Boolean result is not read here: r becomes True once it
                            ' returns. This catch sees only exceptions thrown by the placeholder
                            ' handling or ones that leave execSQL.
                            execSQL(sql)
                            r = True
                        Catch ex As Exception
                            ' Quiet statements fail softly: r becomes False and the loop moves on.
                            ' Any other failure logs the message and the substituted SQL, then
                            ' ends the script with False, so later statements do not run.
                            If mylogquiet Then
                                r = False
                            Else
                                doLogDbg(ex.Message, "APP.SQL", "Debug", False)
                                doLogDbg(sql, "APP.SQL", "Debug", False)
                                Return False
                            End If

                        End Try
                    End If
                End If
            End If
        Next sql
        ' The result comes from the last statement that set r. It is True after a successful plain
        ' or dump statement, and False after a quiet failure or when none ran.
        Return r
    End Function
    ''' <summary>
    ''' Executes one non-query statement on a fresh connection and stores the affected row count.
    ''' When TaskID is longer than two characters, the statement is first guarded by a lookup in
    ''' tasks. If that ID already exists, nothing runs and True is returned, so inserting the same
    ''' task twice does nothing. hideExc silences logging only for failures of the statement itself,
    ''' not for connection or lookup failures.
    ''' </summary>
    Public Function execSQL(SQL As String, Optional TaskID As String = "", Optional hideExc As Boolean = False) As Boolean
        ' Reset first so a caller never reads a stale count after an early return or an error.
        affectedRows = 0
        ' IDs of two characters or fewer, including the default empty string, skip the duplicate
        ' check.
        If TaskID.Length > 2 Then
            Try
                Using con As New OleDbConnection(connectionString)
                    Using cmd As New OleDbCommand("select taskstate from tasks where taskid=?", con)
                        cmd.Parameters.AddWithValue("?", TaskID)
                        cmd.Connection.Open()
                        Using myreader As OleDbDataReader = cmd.ExecuteReader()
                            If myreader.Read Then
                                doLogDbg("TaskID " + TaskID + " ist bereits in der Taskliste.", "Datenbank", "Debug", False)
                                ' True here means already present, not executed, and affectedRows
                                ' stays 0.
                                Return True
                            End If
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                doLogErr("Exception:" + ex.Message, "Datenbank", False, "Debug")
                doLogDbg("SQL: {" + SQL + "}", "Datenbank", "Debug", False)
                ' If the duplicate check itself fails, the statement is not executed either.
                Return False
            End Try
        End If
        Try
            Using con As New OleDbConnection(connectionString)
                Using cmd As New OleDbCommand(SQL, con)
                    cmd.Connection.Open()
                    Try
                        ' ExecuteNonQuery returns the number of rows changed by an update, insert
                        ' or delete.
                        affectedRows = cmd.ExecuteNonQuery()
                        Return True
                    Catch ex As Exception
                        If hideExc = False Then
                            doLogErr("Exception:" + ex.Message, "Datenbank", False, "Debug")
                            doLogDbg("SQL: {" + SQL + "}", "Datenbank", "Debug", False)
                        End If
                        Return False
                    End Try
                End Using
            End Using

        Catch ex As Exception
            ' Reached when the connection cannot be opened. The function then ends without a
            ' Return, and VB yields the Boolean default False.
            doLogErr("Exception:" + ex.Message, "Datenbank", False, "Debug")
            doLogDbg("SQL: {" + SQL + "}", "Datenbank", "Debug", False)
        End Try

    End Function
    ''' <summary>
    ''' Returns the value of setting ekeyo and creates the row when it is missing. For an existing
    ''' row, crypt non-zero sends the entry through minCrypt with False, while plain entries are
    ''' trimmed. The stored description is overwritten with tiptext whenever the two differ. For a
    ''' new key, an empty default is stored as the fill-in marker and empty text is returned. A
    ''' non-empty default is stored and returned trimmed, and it passes through minCrypt with True
    ''' first when crypted is set.
    ''' </summary>
    Public Function getSetting(ekeyo As String, Optional defval As String = "", Optional crypted As Boolean = False, Optional typ As String = "s", Optional tiptext As String = "") As String
        Dim myval As String = ""
        Dim ekey = Trim(ekeyo)
        ' Copies with doubled quotes for the statements built by concatenation below; the lookup
        ' itself uses a bound parameter.
        Dim ekeysql As String = Replace(ekey, "'", "''")
        Dim tipsql As String = Replace(tiptext, "'", "''")
        Try
            Using con As New OleDbConnection(connectionString)
                con.Open()
                ' The key is matched with LIKE, so characters that LIKE treats as wildcards match
                ' loosely, and only the first row read is used.
                Using cmd As New OleDbCommand("select entry,crypt,info from settings WHERE(ekey like ?);", con)
                    cmd.Parameters.AddWithValue("?", ekey)
                    Using myreader As OleDbDataReader = cmd.ExecuteReader()
                        If myreader.Read Then
                            ' A non-zero crypt column marks an entry stored through minCrypt.
                            If myreader.Item(1) <> 0 Then
                                myval = minCrypt(myreader.Item(0), False)
                            Else
                                myval = Trim(myreader.Item(0))
                            End If
                            Dim sinfo As String = ""
                            If Not IsDBNull(myreader.Item(2)) Then
                                sinfo = myreader.Item(2)
                            End If
                            ' The comparison includes empty text, so a call without tiptext clears
                            ' an existing description. The finon_unklare_Buchung_FA read in
                            ' getMainSettings is one such call.
                            If sinfo <> tiptext Then
                                doLogDbg($"Beschreibung von Setting {ekey} aktualisiert.", "", "Debug", False)
                                ' The update matches with LIKE on the same key, so it reaches
                                ' every row the pattern matches, not only the row just read.
                                execSQL($"update settings set info='{tipsql}' where(ekey like '{ekeysql}');")
                            End If
                        Else
                            'Nicht vorhanden, initialisieren...
                            Dim mysys_crypted = IIf(crypted, 1, 0)
                            ' An empty default is replaced by the fill-in marker before storing,
                            ' while myval stays empty. The warning below therefore appears only on
                            ' a later read, once the marker comes back from the table.
                            If defval.ToString = "" Then
                                defval = "[Bitte ausfüllen!]"
                            Else
                                myval = Trim(defval)
                            End If
                            ' Encryption runs after the marker substitution, so a crypted key with
                            ' no default stores the marker passed through minCrypt.
                            If crypted And defval.ToString <> "" Then defval = minCrypt(defval.ToString, True)
                            ' The new row is inserted through execSQL while this reader is still
                            ' open on the lookup connection.
                            execSQL("insert into settings (ekey,entry,crypt,type,info) values('" & ekeysql & "','" & Replace(defval.ToString, "'", "''") & "'," & mysys_crypted & ",'" & Replace(typ, "'", "''") & "','" & tipsql & "');")
                        End If
                    End Using
                End Using

            End Using
        Catch ex As Exception
            doLogErr("Exception:" + ex.Message, "Datenbank", False, "Debug")
        End Try
        ' Warns at startup about settings that still hold the fill-in marker. The area is the part
        ' of the key before the first underscore, upper-cased and mapped to a label. Unmapped
        ' prefixes such as SVS stay as they are. Example: 'sys_smtp_server' gives area 'System'
        ' and detail 'smtp server', passed through startUpper. A key without an underscore would
        ' give Mid a length of -1, which throws outside any Try.
        If myval = "[Bitte ausfüllen!]" Then
            Dim area = UCase(Mid(ekey, 1, InStr(ekey, "_") - 1))
            Select Case area
                Case "NTCS"
                    area = "NTCS"
                Case "FINON"
                    area = "FinanzOnline"
                Case "DOK"
                    area = "Dokumente"
                Case "FB"
                    area = "Firmenbuch"
                Case "SYS"
                    area = "System"
                Case "ZU"
                    area = "Zuordnungen"
            End Select
            doStartLog("Für die Einstellung '" & area & " -> " & startUpper(Replace(Mid(ekey, InStr(ekey, "_") + 1), "_", " ")) & "' muss ein gültiger Wert eingegeben werden!", False)
        End If
        Return myval
    End Function
    ''' <summary>
    ''' Writes entry under exactly the key ekey, using plain equality rather than getSetting's LIKE.
    ''' An existing row keeps its crypt flag, and that flag decides whether the value goes through
    ''' minCrypt with True. A missing key is inserted unencrypted, with type 's' and an empty
    ''' description. A Nothing key is stored as the empty string.
    ''' </summary>
    Public Sub saveSetting(ekey, entry)
        Try
            Using con As New OleDbConnection(connectionString)
                con.Open()
                Dim sql As String
                ' Values are collected in statement order because OleDb binds ? positionally:
                ' entry then key for the update, key then entry for the insert.
                Dim sqlvalues As New List(Of Object)
                Using cmd As New OleDbCommand("select crypt from settings WHERE(ekey=?);", con)
                    cmd.Parameters.AddWithValue("?", If(ekey, ""))
                    Using myreader As OleDbDataReader = cmd.ExecuteReader()
                        Dim mysaveentry As String
                        If myreader.Read Then
                            If myreader.Item(0) = True Then
                                mysaveentry = minCrypt(entry, True)
                            Else
                                mysaveentry = entry
                            End If
                            sql = "update settings set entry=? where(ekey=?);"
                            sqlvalues.Add(n2s(mysaveentry))
                            sqlvalues.Add(If(ekey, ""))
                        Else
                            sql = "insert into settings (ekey,entry,crypt,type,info) values(?,?,0,'s','');"
                            sqlvalues.Add(If(ekey, ""))
                            sqlvalues.Add(n2s(entry))
                        End If
                    End Using
                    ' The reader is disposed before the write runs on the same open connection.
                    Using cmd2 As New OleDbCommand(sql, con)
                        For Each sqlvalue In sqlvalues
                            cmd2.Parameters.AddWithValue("?", sqlvalue)
                        Next
                        Try
                            cmd2.ExecuteNonQuery()
                        Catch ex As Exception
                            ' The SQL logged here still holds ? placeholders, not the values.
                            ' Connection and lookup failures go to the outer catch instead.
                            doLogErr("Exception:" + ex.Message, "Datenbank", False, "Debug")
                            doLogErr(sql, "", True, "Debug")
                        End Try
                    End Using
                End Using
            End Using
        Catch ex As Exception
            doLogErr("Exception:" + ex.Message, "Datenbank", False, "Debug")
        End Try
    End Sub
    ''' <summary>
    ''' Loads every program setting into its global variable, creating missing rows with defaults
    ''' and descriptions through getSetting, then checks the mandatory mail and admin settings. It
    ''' returns False, after logging a startup abort, when the first failing isvalidSetting check is
    ''' found, in this order: sender address, SMTP user, SMTP server, update notification address.
    ''' All globals are assigned before that check. Otherwise it verifies the document base path,
    ''' falls back to the program folder when checkDir fails, and returns True.
    ''' </summary>
    Public Function getMainSettings() As Boolean
        doStartLog("VALNENEXGhost Settings einlesen...", False)
        ' Debug output is switched on while the settings are read, so messages from loading are
        ' logged. The sys_debug setting replaces this value a few lines below.
        sys_debug = True
        Dim myres = ""
        sys_NTCS_Benutzer = getSetting("NTCS_Benutzer", "", False, "s", "Login Benutzer für den Zugriff durch Ghost")
        sys_NTCS_Kennwort = getSetting("NTCS_Kennwort", "", True, "s", "Login Kennwort für den Zugriff durch Ghost")
        Dim sys_SoapServiceWatchdog = getSetting("NTCS_SOAPService_Watchdog", "JA", False, "s", "Watchdog für das NTCSSOAP-Service aktivieren?")
        ' Only the first two characters count here, so 'JA', 'ja bitte' or 'Jawohl' all turn the
        ' watchdog on.
        sys_NTCS_SOAPService_Watchdog = IIf(LCase(Left(sys_SoapServiceWatchdog, 2)) = "ja", True, False)
        Dim ssd = getSetting("sys_debug", "ja", False, "s", "Diverse Debugmeldungen in Logfile schreiben?")
        sys_debug_fullstring = ssd
        sys_debug = IIf(LCase(Left(ssd, 2)) = "ja", True, False)
        sys_debug_dummymode = False
        sys_vquoteanm_override = False
        ' The value is lower-cased and split on commas: the first part switches dummy mode and the
        ' second may carry the 'vmor' flag. Dummy mode is read only when a second part exists.
        ' 'ja,vmor' sets both, 'ja,x' sets dummy mode and logs an invalid flag, and plain 'ja'
        ' leaves dummy mode off and logs 'none'.
        Dim mybddm = LCase(getSetting("sys_debug_dummymode", "nein", False, "s", "(JA=Vollmacht wird NICHT an FinanzOnline übertragen)"))
        Dim szs = Split(mybddm, ",")
        If szs.length > 1 Then
            sys_debug_dummymode = IIf(szs(0) = "ja", True, False)
            If szs(1) = "vmor" Then
                sys_vquoteanm_override = True
                doLogDbg("FLAGS: VMOR", "Datenbank", "Debug", False)
            Else
                doLogDbg("FLAGS: invalid (" + szs(1) + ")", "Datenbank", "Debug", False)
            End If
        Else
            doLogDbg("FLAGS: none", "Datenbank", "Debug", False)
        End If
        ssd = LCase(getSetting("sys_Debug_HTML", "nein", False, "s", "Aufgerufene Webseiten zwecks Debug speichern?"))
        sys_debug_html = IIf(ssd = "ja", True, False)
        ' These reads only make sure the hide_ rows exist; their values are not kept.
        myres = getSetting("hide_sys_apppath", "INIT", False, "s", "")
        myres = getSetting("hide_sys_ds_edikte", "n/a", False, "s", "")
        myres = getSetting("hide_vmspiegel_last_update", "n/a", False, "s", "")
        hide_finon_mitteilungen = getSetting("hide_finon_mitteilungen", "BINFO", False, "s", "")
        ' getInt falls back to 1333 when the stored text is not a usable integer. Val for the
        ' message port turns non-numeric text into 0.
        sys_soapservice_port = getInt(getSetting("sys_soapservice_port", "1333", False, "s", "Port für das SOAP Service"), 1333)
        sys_soapservice_mode = getSetting("sys_soapservice_mode", "udp", False, "s", "Modus für das SOAP Service (udp,db)")
        sys_message_port = Val(getSetting("sys_message_port", "1334", False, "s", "Port für den internen Ghost Datenaustausch"))

        sys_NTCS_SOAP_Service = getSetting("sys_NTCS_SOAP_Service", "localhost:1222", False, "s", "Server:Port des NTCS SOAP Services")
        sys_protokolle_timoutmins = Val(getSetting("sys_protokolle_timoutmins", "10", False, "s", "Timeout in Minuten nachdem der Protokolle-Wartetask abgebrochen wird."))
        sys_matching_prozentsatz = Val(getSetting("sys_matching_prozentsatz", "70", False, "s", "Prozentsatz für erfolgreiches Matching"))
        ' A zero or negative percentage is reset to 70; there is no upper cap.
        If sys_matching_prozentsatz <= 0 Then
            doLogDbg("Matching Prozentsatz korrigiert auf 70 (" + sys_matching_prozentsatz.ToString() + ")", "", "Debug", False)
            sys_matching_prozentsatz = 70
        End If
        Dim mys = LCase(getSetting("sys_matching_plz", "ja", False, "s", "auch PLZ für Matching heranziehen"))
        sys_matching_plz = IIf(mys = "ja", True, False)
        mys = LCase(getSetting("sys_matching_autoskip", "nein", False, "s", "Überspringt weitere Matchingmethoden, sobald der Prozentsatz erreicht wurde"))
        sys_matching_autoskip = IIf(mys = "ja", True, False)
        finon_abgabenkonto_monate = Val(getSetting("finon_abgabenkonto_monate", "12", False, "s", "Abfrage des Abgabenkontos n Monate zurückreichend"))
        ' At least one month is queried; zero, negative or non-numeric text becomes 1.
        If finon_abgabenkonto_monate <= 0 Then finon_abgabenkonto_monate = 1
        finon_abgabenkonto_monate_max = getInt(getSetting("finon_abgabenkonto_monate_max", "12", False, "s", "Speicherung des Abgabenkontos in Ghost maximal für n Monate zurückreichend"), 0)
        ' The storage horizon never falls below the query horizon. With 24 months queried and 12
        ' stored, the stored value becomes 24. Negative or unparsable text first becomes 0 and is
        ' then raised the same way.
        If finon_abgabenkonto_monate_max < 0 Then
            finon_abgabenkonto_monate_max = 0
        ElseIf finon_abgabenkonto_monate_max < finon_abgabenkonto_monate Then
            finon_abgabenkonto_monate_max = finon_abgabenkonto_monate
        End If
        mys = getSetting("finon_abgabenkonto_abfrageoptimierung", "ja", False, "s", "Optimierung der Abfrage des Abgabenkontos auf einmalig pro Tag?")
        ' This value is not lower-cased, so only the exact text 'ja' enables it;
        ' finon_Autoverbuchen_SaldoUpdate below behaves the same way.
        finon_abgabenkonto_abfrageoptimierung = IIf(mys = "ja", True, False)

        sys_export_delim = getSetting("sys_export_delim", ";", False, "s", "Export Trennzeichen [,;TAB]")
        finon_retry_bundesrechenzentrum = Val(getSetting("finon_retry_bundesrechenzentrum", "30", False, "s", "Daten werden im BundesRZ verwendet." + vbCrLf + "Neuer Versuch in n Minuten"))
        sys_retry_nointernet = Val(getSetting("sys_retry_nointernet", "5", False, "s", "Internetverbindung unterbrochen." + vbCrLf + "Neuer Versuch in n Minuten"))
        ' The stored default is 8, but getInt falls back to 6 when the text cannot be read.
        ' Negative values become 0.
        finon_retry_berechtigung = getInt(getSetting("finon_retry_berechtigung", "8", False, "s", "Benutzer fehlt die Berechtigung." + vbCrLf + "Neuer Versuch in n Stunden (0 = keine Wiederholung)"), 6)
        If finon_retry_berechtigung < 0 Then finon_retry_berechtigung = 0

        sys_task_remove = getLong(getSetting("sys_task_remove", "2", False, "s", "Minuten nachdem ein beendeter Task entfernt wird"), 2)
        ' Capped at 15 minutes; there is no lower bound.
        If sys_task_remove > 15 Then sys_task_remove = 15

        sys_errorshowtop = Val(getSetting("sys_errorshowtop", "25", False, "s", "Anzahl der letzten Fehlermeldungen die angezeigt werden."))

        sys_edikte_archiv_monate = getInt(getSetting("sys_edikte_archiv_monate", "12", False, "s", "Edikte aus Archiv löschen wenn älter als n Monate"), 12)

        mys = LCase(getSetting("sys_internetcheck", "ja", False, "s", "Überprüfung auf bestehende Internetverbindung"))
        sys_internetcheck = IIf(mys = "ja", True, False)
        mys = LCase(getSetting("sys_autoupdate", "ja", False, "s", "Überprüft in regelmäßigen Abständen auf Programmaktualisierungen."))
        sys_autoupdate = IIf(mys = "ja", True, False)

        mys = LCase(getSetting("sys_Anlage_Aufgabe", "nein", False, "s", "Anlage von Aufgaben durchführen?"))
        sys_Anlage_Aufgabe = IIf(mys = "ja", True, False)
        mys = LCase(getSetting("sys_Anlage_Frist", "nein", False, "s", "Anlage von Fristen durchführen?"))
        sys_Anlage_Frist = IIf(mys = "ja", True, False)
        mys = LCase(getSetting("sys_VMSpiegel_akt_nach_VM", "ja", False, "s", "Vollmachtspiegel nach Vollmachtsänderung aktualisieren?"))
        sys_VMSpiegel_refreshaftervm = IIf(mys = "ja", True, False)
        mys = LCase(getSetting("finon_autoverbuchen_erlauben", "ja", False, "s", "Automatisches Verbuchen erlauben: Ja/Nein"))
        finon_autoverbuchen = IIf(mys = "ja", True, False)
        mys = getSetting("finon_automatische_Personifizierung", "aus", False, "s", "automatisch Personifizierungen verarbeiten: aus/später")
        finon_automatische_Personifizierung = If(LCase(mys) = "später", True, False)
        mys = LCase(getSetting("finon_Webservice", "nein", False, "s", "Webservice statt Portal benutzen?"))
        finon_Webservice = IIf(mys = "ja", True, False)
        mys = LCase(getSetting("finon_BINFO_DataboxPA", "nein", False, "s", "Bescheidinformation (ohne Zustellvollmacht) löst Databox p.a. Task aus"))
        finon_BINFO_DataboxPA = IIf(mys = "ja", True, False)
        mys = LCase(getSetting("finon_BINFO_DataboxPA_checkExisting", "nein", False, "s", "Prüfung auf bereits abgeholte Databox p.a. Bescheide vor ev. BINFO-Databox p.a. Task."))
        finon_BINFO_DataboxPA_checkExisting = IIf(mys = "ja", True, False)
        finon_trennzeichen = getSetting("finon_trennzeichen", ";", False, "s", "Trennzeichen für CSV Dateien")
        finon_unklare_Buchung_FA = getSetting("finon_unklare_Buchung_FA", "9990", False, "s")
        finon_finanzamtkonto = getSetting("finon_finanzamtkonto", "3530", False, "s")
        finon_gelder_unterwegs = getSetting("finon_gelder_unterwegs", "2895", False, "s")
        finon_zahlung = getSetting("finon_zahlung", "Zahlung FA", False, "s")
        finon_buchungskz = getSetting("finon_buchungskz", "BG", False, "s", "FinanzOnline Buchungskennzeichen für CSV Dateien")
        finon_gegenbuchkz = getSetting("finon_gegenbuchkz", "E", False, "s", "Autoverbuchen mit Einzelgegenbuchung (E) oder Sammelgegenbuchung (S)")
        mys = LCase(getSetting("finon_csv_append", "ja", False, "s", "FinOn CSV Dateien Anhängmodus"))
        finon_csv_append = If(mys = "ja", True, False)
        mys = LCase(getSetting("finon_infotext_verwenden", "ja", False, "s", "Den FinOn Infotext der Buchungen verwenden?"))
        finon_infotext_verwenden = If(mys = "ja", True, False)

        finon_veranlagungsakt_scan_wdh = Val(getSetting("finon_Veranlagungsakt_Scan_Wdh", "48", False, "s", "Wiederholungsintervall der Veranlagungsaktabfrage in Stunden"))
        If finon_veranlagungsakt_scan_wdh < 1 Then finon_veranlagungsakt_scan_wdh = 1

        finon_dateiname = getSetting("finon_dateiname", "buerf %att%amm-%btt%bmm%bjjjj.csv", False, "s")
        finon_valnenex5_verzeichnis = getSetting("finon_valnenex5_verzeichnis", "", False, "s", "Verzeichnis von VALNENEX5")
        finon_autoverbuchen_delay = Val(getSetting("finon_Autoverbuchen_Verzögerung", "45", False, "s", "Verzögerung Autoverbuchen in Tagen"))
        finon_valnenex_fibu_verzeichnis = getSetting("finon_VALNENEX_FIBU_Verzeichnis", "", False, "s", "Verzeichnis von VALNENEX FIBU")
        mys = LCase(getSetting("finon_Stapeldatei_auf_VALNENEX55Server", "ja", False, "s", "Befindet sich die erzeugte Stapeldatei für Autoverbuchen am VALNENEX 55 Server?"))
        finon_autoverbuchen_islokal = IIf(mys = "ja", True, False)
        finon_autoverbuchen_methode = getSetting("finon_Autoverbuchen_Methode", "SOAP", False, "s", "Aufrufmethode für die Autoverbuchung (SOAP oder EXE)")
        finon_autoverbuchen_druckername = getSetting("finon_Autoverbuchen_Druckername", "lp98", False, "s", "Parameter Druckername für Autoverbuchen")
        Dim defaultavpath = getAppPath() & "\NTCS_Autoverbuchen"
        finon_autoverbuchen_verzeichnis = getSetting("finon_Autoverbuchen_Verzeichnis", defaultavpath, False, "s", "Verzeichnis für Autoverbuchendateien")
        Try
            ' The configured folder is normalised with getPath and used only if it exists.
            ' Otherwise the default folder under the program path is used, whether or not that one
            ' exists. Any exception leaves the path empty.
            If Not System.IO.Directory.Exists(getPath(Trim(finon_autoverbuchen_verzeichnis))) Then
                finon_autoverbuchen_verzeichnis = defaultavpath
            Else
                finon_autoverbuchen_verzeichnis = getPath(Trim(finon_autoverbuchen_verzeichnis))
            End If
        Catch ex As Exception
            doLogDbg(ex.Message, "Datenbank", "Debug", False)
            finon_autoverbuchen_verzeichnis = ""
        End Try
        doLogDbg("Verzeichnis für Autoverbuchendateien: " & finon_autoverbuchen_verzeichnis, "Datenbank", "Debug", False)
        mys = getSetting("finon_Autoverbuchen_SaldoUpdate", "ja", False, "s", "Aktualisierung des Saldo beim Autoverbuchen")
        finon_autoverbuchen_saldoupdate = IIf(mys = "ja", True, False)
        sys_update_notifyadmin = getSetting("sys_update_notifyadmin", "", False, "s", "eMail des Admins für Warnung bei fehlgeschlagenen Updates")
        sys_ghostinfo_email = getSetting("sys_ghostinfo_email", sys_update_notifyadmin, False, "s", "eMail für die Statusinfo von Ghost")

        sys_databox_pa_task_tage = getInt(getSetting("sys_databox_pa_task_tage", "21", False, "s", "Warnung via Ghoststatus nach n Tagen eines Databox p.a. Tasks ab Auslösung"), 0)
        If sys_databox_pa_task_tage < 0 Then sys_databox_pa_task_tage = 0

        sys_steuerakt_nachkontrolle_tage = getInt(getSetting("sys_steuerakt_nachkontrolle_tage", "30", False, "s", "Steuerakt Nachkontrolle innerhalb n Tage"), 0)
        If sys_steuerakt_nachkontrolle_tage < 0 Then sys_steuerakt_nachkontrolle_tage = 0

        sys_email_absender = getSetting("sys_email_absender", "", False, "s", "Absender der erzeugten eMailbenachrichtigungen")
        mys = LCase(getSetting("sys_eMail_senden", "nein", False, "s", "eMail Warnungen/Hinweise senden?"))
        sys_eMail_senden = IIf(mys = "ja", True, False)

        sys_smtp_user = getSetting("sys_smtp_user", "", True, "s", "")
        sys_smtp_pass = getSetting("sys_smtp_pass", "", True, "s", "")
        sys_smtp_server = getSetting("sys_smtp_server", "", False, "s", "")
        mys = LCase(getSetting("sys_smtp_ssl", "nein", False, "s", "SMTP SSL/TLS verwenden (ja/nein)"))
        sys_smtp_ssl = IIf(mys = "ja", True, False)
        sys_smtp_port = getSetting("sys_smtp_port", "25", False, "s", "SMPT Server Port")

        Dim myproxy = getProxy("http")
        ' An empty proxy default becomes one space, because getSetting stores the fill-in marker
        ' for an empty default. Trim removes the space on read, so having no proxy ends up as
        ' empty text.
        If myproxy = "" Then myproxy = " "
        sys_internet_proxy = getSetting("sys_internet_proxy", myproxy, False, "s", "")
        myproxy = getProxy("https")
        If myproxy = "" Then myproxy = " "
        sys_internet_proxy_ssl = getSetting("sys_internet_proxy_ssl", myproxy, False, "s", "")

        sys_internet_ping = getSetting("sys_internet_ping", "google.com,yahoo.com", False, "s", "Domain für PING-Test (Mehrfachauswahl mit , getrennt)")
        sys_internet_urlretrycount = Val(getSetting("sys_internet_urlretrycount", "3", False, "s", "Wiederholungsversuche für Webseitenaufrufe"))

        ' The key read is sys_logday, without a trailing s. Fewer than 3 days is raised to 3.
        sys_logdays = Val(getSetting("sys_logday", "14", False, "s", "Logdateien älter als n Tage automatisch löschen."))
        If sys_logdays < 3 Then sys_logdays = 3

        pdf_ownerpass = getSetting("pdf_ownerpass", "bmdghost", True, "s", "PDF Kennwortschutz")
        ' The default is the program folder, and the result is normalised through getPath and
        ' checked at the end of this method.
        dok_basispfad = getPath(getSetting("zu_Dokumente_Basispfad", getAppPath(), False, "s", "Basispfad für Dokumente"))
        sys_steuernummer_format = getSetting("sys_steuernummer_format", "000/0000* (FA)", False, "s")
        zu_uebertragungsantrag_dokument_dokkat = getSetting("zu_uebertragungsantrag_dokument_dokkat", "", False, "s", "Übertragungsantrag Dokumenten Kategorie")

        zu_vmspiegel_zu_mitarb_bereich = getInt(getSetting("zu_vmspiegel_zu_mitarb_bereich", "", False, "s", "Zuständiger Mitarbeiterbereich für Vollmachtsspiegel"), 0)
        zu_vollmachtsspiegel_aufgabe_dokkat = getSetting("zu_vollmachtsspiegel_aufgabe_dokkat", "", False, "s", "Vollmachtsspiegel Aufgaben Dokumenten Kategorie")
        zu_vollmachtsspiegel_aufgabe_kategorienr = getSetting("zu_vollmachtsspiegel_aufgabe_katnr", "", False, "s", "Aufgaben Kategorie Nummer")

        zu_firmenbuch_aufgabe_kategorienr = getSetting("zu_firmencompass_aufgabe_katnr", "", False, "s", "Firmencompass Aufgaben Kategorie Nummer")
        zu_firmenbuch_aufgabe_dokkat = getSetting("zu_firmencompass_aufgabe_dokkat", "", False, "s", "Firmencompass Aufgaben Dokumenten Kategorie")
        zu_firmenbuch_zu_mitarb_bereich = getInt(getSetting("zu_firmencompass_zu_mitarb_bereich", "", False, "s", "Firmencompass zuständiger Mitarbeiter Bereichsnummer"), 0)

        mys = LCase(getSetting("sys_firmenbuch_holen", "nein", False, "s", "Firmenbuchauszüge holen?"))
        sys_firmenbuch_holen = IIf(mys = "ja", True, False)
        mys = LCase(getSetting("sys_firmenbuch_historisch", "nein", False, "s", "Firmenbuchauszüge inkl. historische Daten?"))
        ' Kept as the text 'true' or 'false', not as a Boolean.
        sys_firmenbuch_historisch = IIf(mys = "ja", "true", "false")
        sys_firmenbuch_benutzer = LCase(getSetting("sys_firmenbuch_benutzer", "", False, "s", "Benutzer Firmenbuch"))
        sys_firmenbuch_passwort = getSetting("sys_firmenbuch_passwort", "", True, "s", "Passwort Firmenbuch")

        zu_databox_frist_dokkat = getSetting("zu_databox_frist_dokkat", "", False, "s", "Databox Aufgaben Dokumenten Kategorie")
        zu_databox_abfrage_art = getSetting("zu_databox_abfrage_art", "U", False, "s", "Databox Abfrageart (A-lle,U-ngelesen,G-elesen)")
        zu_databox_fristart = getSetting("zu_databox_fristart", "", False, "s", "Databox Fristartnummer")
        zu_databox_zu_mitarb_bereich = getInt(getSetting("zu_databox_zu_mitarb_bereich", "", False, "s", "Databox zuständiger Mitarbeiter Bereichsnummer"), 0)
        zu_databox_zu_mitarb_bereich_p90 = getInt(getSetting("zu_databox_zu_mitarb_bereich_p90", "", False, "s", "Databox §90a BAO zuständiger Mitarbeiter Bereichsnummer"), 0)
        zu_databox_zu_mitarb_bereich_iSv = getInt(getSetting("zu_databox_zu_mitarb_bereich_iSv", "", False, "s", "Databox iSv zuständiger Mitarbeiter Bereichsnummer"), 0)
        zu_databox_rueckfall_email = getSetting("zu_databox_rueckfall_email", "", False, "s", "Rückfalls-eMail falls kein Mitarbeiter zugeordnet ist.")

        mys = LCase(getSetting("zu_databox_rueckfall_immer", "nein", False, "s", "eMail auch bei vorhandenem Mitarbeiter senden?"))
        zu_databox_rueckfall_immer = IIf(mys = "ja", True, False)

        mys = LCase(getSetting("zu_databox_pruefung_abgeholt", "nein", False, "s", "Bescheide vor der Verarbeitung prüfen, ob bereits durch Ghost abgeholt?"))
        zu_databox_pruefung_abgeholt = IIf(mys = "ja", True, False)
        doLogDbg($"Databox Prüfung auf durch Ghost abgeholt: {zu_databox_pruefung_abgeholt}", "Datenbank", "Debug", False)

        mys = LCase(getSetting("zu_databox_begleitbriefe_abholen", "nein", False, "s", "eventuelle Begleitbriefe aus der Databox abholen?"))
        zu_databox_begleitbriefe_abholen = IIf(mys = "ja", True, False)

        zu_databox_archiv_tage = Val(getSetting("zu_databox_archiv_tage", "14", False, "s", "Anzahl Tage für Aufbewahrung der Databox Downloads im Archiv. (0 = keine Archivierung)"))
        sys_frist_erinnerungtage = Val(getSetting("sys_frist_erinnerungtage", "7", False, "s", "Erinnerungstage Frist (allgemein)"))

        ' A single space as default keeps the fill-in marker away from these encrypted
        ' credentials. getSetting does not trim decrypted values, so the Trim here is what turns
        ' an unset value into empty text.
        zu_WEBEKU_Login_BEN = Trim(getSetting("zu_WEBEKU_Login_BEN", " ", True, "s", "WeBeKu Login Benutzer"))
        zu_WEBEKU_Login_PIN = Trim(getSetting("zu_WEBEKU_Login_PIN", " ", True, "s", "WeBeKu Login PIN"))
        zu_WEBEKU_Login_Methode = UCase(Trim(getSetting("zu_WEBEKU_Login_Methode", "FinOn", True, "s", "Login via ´USP´ Portal oder ´FinOn´ (FinanzOnline) ?")))

        ' When this number is not a valid integer, the general Databox area number is used. The
        ' BEN block below falls back the same way, while SOND, SONST and WiEReG fall back to the
        ' VO values.
        zu_databox_zu_mitarb_bereich_VO = getInt(getSetting("zu_databox_zu_Mitarb_Bereich_VO", "", False, "s", "Databox Vorhalt und Mitteilungen zuständiger Mitarbeiter Bereichsnummer"), getInt(zu_databox_zu_mitarb_bereich, 0))
        zu_WEBEKU_zu_mitarb_bereich = getInt(getSetting("zu_WEBEKU_zu_mitarb_bereich", "", False, "s", "WeBeKu zuständiger Mitarbeiter Bereichsnummer"), getInt(zu_databox_zu_mitarb_bereich, 0))
        zu_WEBEKU_aufgabe_kategorienr = getSetting("zu_WEBEKU_aufgabe_kategorienr", "", False, "s", "WeBeKu Aufgaben Kategorie Nummer")
        zu_WEBEKU_aufgabe_erinnerungtage = getInt(getSetting("zu_WEBEKU_aufgabe_erinnerungtage", "0", False, "s", "Tage ab Auftragserstellung bis zur Erinnerung an die Auftragserledigung"), 0)
        zu_WEBEKU_dokkat = getSetting("zu_WEBEKU_dokkat", "", False, "s", "WeBeKu Dokumenten Kategorie")
        ' Any integer is accepted; getInt falls back to 3 when the text is not one.
        zu_WEBEKU_Zeitraum = getInt(getSetting("zu_WEBEKU_Zeitraum", 3, False, "s", "WeBeKu Zeitraum in Monaten (1,3,6,12,24,36)"), 3)
        zu_WEBEKU_rueckfall_email = getSetting("zu_WEBEKU_rueckfall_email", "", False, "s", "Rückfalls-eMail falls kein Mitarbeiter zugeordnet ist.")
        ' When isvalidSetting rejects the address, the general Databox fallback address is used.
        If Not isvalidSetting(zu_WEBEKU_rueckfall_email) Then zu_WEBEKU_rueckfall_email = zu_databox_rueckfall_email

        mys = LCase(getSetting("zu_WEBEKU_buchungen_beitragskonto", "nein", False, "s", "Buchungen aus dem Beitragskonto einlesen?"))
        zu_WEBEKU_buchungen_beitragskonto = IIf(mys = "ja", True, False)
        zu_WEBEKU_beitragskonto_speicherdauer = getInt(getSetting("zu_WEBEKU_beitragskonto_speicherdauer", 30, False, "s", "WeBeKu Speicherdauer für Buchungen aus dem Beitragskonto in Jahren"), 30)
        ' The first letter decides: 'a' gives 'aufgabe', 'd' gives 'dokument', and anything else
        ' gives empty text.
        zu_WEBEKU_beitragskonto_workflow = LCase(getSetting("zu_WEBEKU_beitragskonto_workflow", "Dokument", False, "s", "Workflow für WeBeKu Beitragskonto: Aufgabe oder Dokument archvieren?"))
        If zu_WEBEKU_beitragskonto_workflow.StartsWith("a") Then
            zu_WEBEKU_beitragskonto_workflow = "aufgabe"
        ElseIf zu_WEBEKU_beitragskonto_workflow.StartsWith("d") Then
            zu_WEBEKU_beitragskonto_workflow = "dokument"
        Else
            zu_WEBEKU_beitragskonto_workflow = ""
        End If

        zu_WEBEKU_beschaeftigtenstand_workflow = LCase(getSetting("zu_WEBEKU_beschaeftigtenstand_workflow", "Dokument", False, "s", "Workflow für WeBeKu-Beschäftigtenstand: Aufgabe oder Dokument archvieren?"))
        ' Here anything not starting with 'a' becomes 'dokument', so this workflow is never empty.
        If zu_WEBEKU_beschaeftigtenstand_workflow.StartsWith("a") Then
            zu_WEBEKU_beschaeftigtenstand_workflow = "aufgabe"
        Else
            zu_WEBEKU_beschaeftigtenstand_workflow = "dokument"
        End If
        ' Records the workflow implied by the VO settings. It is used later as the SONST workflow
        ' when SONST has no document category of its own.
        Dim mytmpWorkflow = ""

        zu_databox_VO_dokkat = getSetting("zu_databox_VO_Dokkat", "", False, "s", "Databox Vorhalt und Mitteilungen Dokumenten Kategorie")
        If Not isvalidSetting(zu_databox_VO_dokkat) Then zu_databox_VO_dokkat = zu_databox_frist_dokkat

        zu_databox_VO_frist_aufgabe = LCase(getSetting("zu_databox_VO_Frist_Aufgabe", "frist", False, "s", "Databox Vorhalt und Mitteilungen Frist oder Aufgabe anlegen"))
        zu_databox_VO_fristart = getSetting("zu_databox_VO_Fristart", "", False, "s", "Databox Vorhalt und Mitteilungen Fristartnummer")
        ' Without a valid VO deadline type the general one is inherited and the workflow stays
        ' undecided. A valid type together with mode 'frist' selects the deadline workflow.
        If Not isvalidSetting(zu_databox_VO_fristart) Then
            zu_databox_VO_fristart = zu_databox_fristart
        ElseIf zu_databox_VO_frist_aufgabe = "frist" Then
            mytmpWorkflow = "frist"
        End If
        zu_databox_VO_aufgabe_kategorienr = getSetting("zu_databox_VO_Kategorienr", "", False, "s", "Databox Vorhalt und Mitteilungen Aufgaben Kategorie Nummer")
        ' A valid VO task category together with mode 'aufgabe' selects the task workflow.
        If isvalidSetting(zu_databox_VO_aufgabe_kategorienr) AndAlso zu_databox_VO_frist_aufgabe = "aufgabe" Then mytmpWorkflow = "aufgabe"

        zu_databox_VO_aufgabe_erinnerungtage = Val(getSetting("zu_databox_VO_Aufgabe_Erinnerungtage", 0, False, "s", "Tage ab Auftragserstellung bis zur Erinnerung an die Auftragserledigung"))

        ' The general reminder days act as the default stored for a new key, and again as the
        ' value when the configured one fails isvalidSetting.
        zu_databox_VO_frist_erinnerungtage = Val(getSetting("zu_databox_VO_Frist_Erinnerungtage", sys_frist_erinnerungtage, False, "s", "Erinnerungstage Frist Vorhalt und Mitteilungen"))
        If Not isvalidSetting(zu_databox_VO_frist_erinnerungtage) Then zu_databox_VO_frist_erinnerungtage = sys_frist_erinnerungtage
        zu_databox_VO_rueckfall_email = getSetting("zu_databox_VO_rueckfall_email", "", False, "s", "Rückfalls-eMail falls kein Mitarbeiter zugeordnet ist.")
        If Not isvalidSetting(zu_databox_VO_rueckfall_email) Then zu_databox_VO_rueckfall_email = zu_databox_rueckfall_email

        finon_Ergaenzungsersuchen_ErfTage = Val(getSetting("finon_Ergaenzungsersuchen_ErfTage", "5", False, "s", "Erfassung von Vorhalt und Mitteilungen innerhalb der letzten n Tage (letztes Bearbeitungsdatum)."))
        ' Zero, negative or non-numeric text, which Val reads as 0, resets to 5 days.
        If finon_Ergaenzungsersuchen_ErfTage < 1 Then finon_Ergaenzungsersuchen_ErfTage = 5

        finon_Ergaenzungsersuchen_Datum_Differenz = getInt(getSetting("finon_Ergaenzungsersuchen_Datum_Differenz", "5", False, "s", "Toleranz beim Datum in Tagen zwischen Erg.ersuchen und Steuerakt."), 5)
        ' Clamped to the range 0 to 99 days.
        If finon_Ergaenzungsersuchen_Datum_Differenz < 0 Then finon_Ergaenzungsersuchen_Datum_Differenz = 0
        If finon_Ergaenzungsersuchen_Datum_Differenz > 99 Then finon_Ergaenzungsersuchen_Datum_Differenz = 99

        zu_databox_zu_mitarb_bereich_BEN = getInt(getSetting("zu_databox_zu_Mitarb_Bereich_BEN", "", False, "s", "Databox Benachrichtigungen zuständiger Mitarbeiter Bereichsnummer"), getInt(zu_databox_zu_mitarb_bereich, 0))
        zu_databox_BEN_dokkat = getSetting("zu_databox_BEN_Dokkat", "", False, "s", "Databox Benachrichtigungen Dokumenten Kategorie")
        If Not isvalidSetting(zu_databox_BEN_dokkat) Then zu_databox_BEN_dokkat = zu_databox_frist_dokkat
        zu_databox_BEN_frist_aufgabe = LCase(getSetting("zu_databox_BEN_Frist_Aufgabe", "frist", False, "s", "Databox Benachrichtigungen Frist oder Aufgabe anlegen"))
        zu_databox_BEN_frist_erinnerungtage = Val(getSetting("zu_databox_BEN_Frist_Erinnerungtage", sys_frist_erinnerungtage, False, "s", "Erinnerungstage Frist Benachrichtigungen"))

        zu_databox_BEN_fristart = getSetting("zu_databox_BEN_Fristart", "", False, "s", "Databox Benachrichtigungen Fristartnummer")
        If Not isvalidSetting(zu_databox_BEN_fristart) Then zu_databox_BEN_fristart = zu_databox_fristart

        zu_databox_BEN_aufgabe_kategorienr = getSetting("zu_databox_BEN_Kategorienr", "", False, "s", "Databox Benachrichtigungen Aufgaben Kategorie Nummer")
        zu_databox_BEN_aufgabe_erinnerungtage = Val(getSetting("zu_databox_BEN_Aufgabe_Erinnerungtage", "0", False, "s", "Tage ab Auftragserstellung bis zur Erinnerung an die Auftragserledigung"))
        zu_databox_BEN_rueckfall_email = getSetting("zu_databox_BEN_rueckfall_email", "", False, "s", "Rückfalls-eMail falls kein Mitarbeiter zugeordnet ist.")
        If Not isvalidSetting(zu_databox_BEN_rueckfall_email) Then zu_databox_BEN_rueckfall_email = zu_databox_rueckfall_email

        sys_aufgabe_sollerledigung = Val(getSetting("sys_Aufgabe_Sollerledigung", "0", False, "s", "Tage ab Auftragserstellung bis zur Sollerledigung"))
        sys_aufgabe_erinnerungtage = Val(getSetting("sys_Aufgabe_Erinnerungtage", "0", False, "s", "Tage ab Auftragserstellung bis zur Erinnerung an die Auftragserledigung"))

        zu_edikte_aufgabe_kategorienr = getSetting("zu_edikte_aufgabe_katnr", "", False, "s", "Edikte Aufgaben Kategorie Nummer")
        zu_edikte_aufgabe_dokkat = getSetting("zu_edikte_aufgabe_dokkat", "", False, "s", "Edikte Aufgaben Dokumenten Kategorie")
        zu_edikte_zu_mitarb_bereich = getInt(getSetting("zu_edikte_zu_mitarb_bereich", "", False, "s", "Edikte zuständiger Mitarbeiter Bereichsnummer"), 0)

        zu_edikte_warnung_email = getSetting("zu_edikte_warnung_email", "", False, "s", "Ein eMail wird bei Auslösung an dieses Konto gesendet")
        mys = LCase(getSetting("zu_edikte_ohne_plz", "Nein", False, "s", "Bei vorh. Geburtsdatum im Edikt und keinem Treffer alternativ auch ohne PLZ überprüfen?"))
        zu_edikte_ohne_plz = IIf(mys = "ja", True, False)

        zu_vmspiegel_kanzlei_email = getSetting("zu_vmspiegel_kanzlei_email", "", False, "s", "Ein eMail wird bei Auslösung an dieses Konto gesendet")

        zu_firmencompass_rueckfall_email = getSetting("zu_firmencompass_rueckfall_email", "", False, "s", "Rückfalls-eMail falls kein Mitarbeiter zugeordnet ist.")

        sys_firmencompass_pageid = getSetting("sys_firmencompass_pageid", "6136C1", False, "s", "Die PageID wird gemeinsam mit den Zugangsdaten übermittelt.")

        sys_firmenbuch_pageid = getSetting("sys_firmenbuch_pageid", "TAS61M", False, "s", "Die PageID wird gemeinsam mit den Zugangsdaten übermittelt.")

        zu_protokolle_aufgabe_kategorienr = getSetting("zu_protokolle_aufgabe_katnr", "", False, "s", "Protokolle Aufgaben Kategorie Nummer")
        zu_protokolle_aufgabe_dokkat = getSetting("zu_protokolle_aufgabe_dokkat", "", False, "s", "Protokolle Aufgaben Dokumenten Kategorie")
        zu_protokolle_zu_mitarb_bereich = getInt(getSetting("zu_protokolle_zu_mitarb_bereich", "", False, "s", "Protokolle zuständiger Mitarbeiter Bereichsnummer"), 0)
        zu_protokolle_rueckfall_email = getSetting("zu_protokolle_rueckfall_email", "", False, "s", "Rückfalls-eMail falls kein Mitarbeiter zugeordnet ist.")
        mys = LCase(getSetting("zu_protokolle_rueckfall_immer", "nein", False, "s", "eMail auch bei vorhandenem Mitarbeiter senden?"))
        zu_protokolle_rueckfall_immer = IIf(mys = "ja", True, False)

        zu_uebertragungsantrag_zu_mitarb_bereich = getInt(getSetting("zu_uebertragungsantrag_zu_mitarb_bereich", "", False, "s", "Übertragungsantrag zuständiger Mitarbeiter Bereichsnummer"), 0)

        zu_zahlungsplan_zu_mitarb_bereich = getInt(getSetting("zu_zahlungsplan_zu_mitarb_bereich", "", False, "s", "Zahlungsplan zuständiger Mitarbeiter Bereichsnummer"), 0)
        zu_zahlungsplan_aufgabe_kategorienr = getSetting("zu_zahlungsplan_aufgabe_kategorienr", "", False, "s", "Zahlungsplan Aufgaben Kategorie Nummer")
        zu_zahlungsplan_aufgabe_dokkat = getSetting("zu_zahlungsplan_aufgabe_dokkat", "", False, "s", "Zahlungsplan Aufgaben Dokumenten Kategorie")
        zu_zahlungsplan_kanzlei_email = getSetting("zu_zahlungsplan_kanzlei_email", "", False, "s", "Absender-eMail für Zahlungsplan via eMail")
        mys = LCase(getSetting("zu_zahlungsplan_aufgabe_immer", "ja", False, "s", "Aufgabe immer erstellen (JA) oder nur, wenn keine eMailadresse übergeben wurde (NEIN)?"))
        zu_zahlungsplan_aufgabe_immer = IIf(mys = "ja", True, False)
        mys = LCase(getSetting("zu_zahlungsplan_abgabenkonto_abrufen", "ja", False, "s", "Abgabenkonto gemeinsam mit Zahlungsplan einlesen?"))
        zu_zahlungsplan_abgabenkonto_abrufen = IIf(mys = "ja", True, False)
        mys = LCase(getSetting("zu_zahlungsplan_immer", "ja", False, "s", "Aufgabe erstellen bzw. eMail versenden auch wenn keine Änderung erkannt wurde?"))
        zu_zahlungsplan_immer = If(mys = "ja", True, False)
        mys = LCase(getSetting("zu_zahlungsplan_leer", "nein", False, "s", "Aufgabe erstellen bzw. eMail versenden auch bei leerem Zahlungsplan?"))
        zu_zahlungsplan_leer = If(mys = "ja", True, False)

        zu_zahlungsplan_email_betreff = getSetting("zu_zahlungsplan_email_betreff", "Zahlungsplaninformation aus FinanzOnline per @@ZPDate@@", False, "s", "Betreff für Zahlungsplan via eMail")

        zu_uebertragungsantrag_dokument_versandartnummer = getInt(getSetting("zu_uebertragungsantrag_dokument_versandartnummer", "", False, "s", "Versandartnummer für Dokument des Übertragungsantrages"), 0)

        mys = LCase(getSetting("zu_lohnzettel_aufgabe_kontrolle", "nein", False, "s", "Kontrollaufgabe für Lohnzettel erstellen? (ja/nein oder dok = nur Dokument archivieren)"))
        zu_lohnzettel_aufgabe_kontrolle = LCase(mys)
        zu_lohnzettel_aufgabe_kategorienr = getSetting("zu_lohnzettel_aufgabe_kategorienr", "", False, "s", "Lohnzettel Aufgaben Kategorie Nummer")
        zu_lohnzettel_aufgabe_dokkat = getSetting("zu_lohnzettel_aufgabe_dokkat", "", False, "s", "Lohnzettel Aufgaben Dokumenten Kategorie")
        zu_lohnzettel_zu_mitarb_bereich = getInt(getSetting("zu_lohnzettel_zu_mitarb_bereich", "", False, "s", "Lohnzettel zuständiger Mitarbeiter Bereichsnummer"), 0)
        zu_lohnzettel_aufgabe_erinnerungtage = Val(getSetting("zu_lohnzettel_aufgabe_erinnerungtage", sys_aufgabe_erinnerungtage, False, "s", "Erinnerungstage Aufgabe Lohnzettel Kontrolle"))
        If Not isvalidSetting(zu_lohnzettel_aufgabe_erinnerungtage) Then zu_lohnzettel_aufgabe_erinnerungtage = sys_aufgabe_erinnerungtage
        zu_lohnzettel_rueckfall_email = getSetting("zu_lohnzettel_rueckfall_email", "", False, "s", "Rückfalls-eMail falls kein Mitarbeiter zugeordnet ist.")
        mys = LCase(getSetting("zu_lohnzettel_rueckfall_immer", "nein", False, "s", "eMail auch bei vorhandenem Mitarbeiter senden?"))
        zu_lohnzettel_rueckfall_immer = IIf(mys = "ja", True, False)


        sys_statusinfo_tasklistemax = Val(getSetting("sys_statusinfo_tasklistemax", 30, False, "s", "Maximale Anzahl Einträge der aktuellen Taskliste für Statusinfo."))
        ' Only negative counts are reset to 30; 0 is accepted.
        If sys_statusinfo_tasklistemax < 0 Then
            sys_statusinfo_tasklistemax = 30
        End If
        mys = LCase(getSetting("zu_databox_bescheid_bescheidinfonotiz", "ja", False, "s", "Bescheidinfo als Notiz zum Bescheid erstellen?"))
        zu_databox_bescheid_bescheidinfonotiz = IIf(mys = "ja", True, False)

        finon_archivpfad = getPath(getSetting("zu_FinOn_Archivpfad", getAppPath() & "\FinOnLogArchiv", False, "s", "Pfad für FinOn Logarchivierung"))
        ghost_feature_licence = getSetting("hide_sys_Ghost_Feature_Licence", "n/a", False, "s", "Lizenzcode für Zusatzfeatures")
        sys_statusmail_fehler_tage = getInt(getSetting("sys_statusmail_fehler_tage", 14, False, "s", "Anzeige der Fehlermeldungen der letzten n Tage im Statusmail."), 14)
        If sys_statusmail_fehler_tage < 0 Then
            sys_statusmail_fehler_tage = 0
        End If
        mys = LCase(getSetting("finon_Zahlungsplandaten", "ja", False, "s", "FinOn Zahlungsplandaten an NTCS übermitteln?"))
        finon_Zahlungsplandaten = IIf(mys = "ja", True, False)
        mys = LCase(getSetting("finon_Rueckstandsaufgliederung", "ja", False, "s", "FinOn Rückstandsaufgliederung gemeinsam mit Zahlungsplandaten holen?"))
        finon_Rueckstandsaufgliederung = IIf(mys = "ja", True, False)

        mys = LCase(getSetting("zu_ArchivNr_FirmenNr", "n/a", False, "s", "Zuweisung einer ArchivNr pro FirmenNr für Fristen,Aufgaben,Dokumente(FirmenNr1:ArchivNr;FirmenNr2:ArchivNr;...)"))
        ' Parsed into FirmenNr2ArchivNr as FirmenNr:ArchivNr pairs. Commas count as semicolons,
        ' empty items are skipped, and both numbers go through getLong with fallback 0. '10:3,
        ' 20:5' yields two entries, 10 to 3 and 20 to 5. A value with no colon at all, such as the
        ' default 'n/a', leaves the list Nothing.
        If mys.Contains(":") Then
            mys = mys.Replace(",", ";")
            Try
                FirmenNr2ArchivNr = New ArrayList
                Dim fff As FirmaArchiv
                Dim sss = mys.Split(";")
                For Each Item As String In sss
                    If Trim(Item) <> "" Then
                        Dim fs = Item.Split(":")
                        fff = New FirmaArchiv
                        fff.FirmenNr = getLong(fs(0), 0)
                        fff.ArchivNr = getLong(fs(1), 0)
                        FirmenNr2ArchivNr.Add(fff)
                    End If
                Next
            Catch ex As Exception
                ' An item without a colon has no fs(1), and the resulting exception discards the
                ' whole list, not only that item.
                FirmenNr2ArchivNr = Nothing
                doLogErr("Exception:" + ex.Message, "Datenbank", False, "Debug")
                doLogErr("Fehlerhafter Eintrag im Setting: zu_ArchivNr_FirmenNr", "Datenbank", False, "Debug")
            End Try
        Else
            FirmenNr2ArchivNr = Nothing
        End If

        mys = LCase(getSetting("zu_FAStNr_FirmenNr", "n/a", False, "s", "Zuweisung einer (Stb) FAStNr pro FirmenNr (FirmenNr1:FAStNr;FirmenNr2:FAStNr;...)"))
        ' Same pair format as above, but the second part stays as trimmed text. The whole value
        ' was lower-cased, so any letters in it arrive in lower case.
        If mys.Contains(":") Then
            mys = mys.Replace(",", ";")
            Try
                FirmenNr2FAStNr = New ArrayList
                Dim fff As FirmaFAStNr
                Dim sss = mys.Split(";")
                For Each Item As String In sss
                    If Trim(Item) <> "" Then
                        Dim fs = Item.Split(":")
                        fff = New FirmaFAStNr
                        fff.FirmenNr = getLong(fs(0), 0)
                        fff.FAStNr = fs(1).Trim
                        FirmenNr2FAStNr.Add(fff)
                    End If
                Next
            Catch ex As Exception
                FirmenNr2FAStNr = Nothing
                doLogErr("Exception:" + ex.Message, "Datenbank", False, "Debug")
                doLogErr("Fehlerhafter Eintrag im Setting: zu_FAStNr_FirmenNr", "Datenbank", False, "Debug")
            End Try
        Else
            FirmenNr2FAStNr = Nothing
        End If
        ' Kept as lower-cased raw text in its eMail:StNr,... form; it is not parsed here.
        zu_StNr_rueckfall_email = LCase(getSetting("zu_StNr_rueckfall_email", "n/a", False, "s", "Zuweisung von Rückfallsemailadressen zu bestimmten Steuernummern (eMail1:StNr1,StNr2,StNr3;eMail2:StNr4,StNr5)"))

        mys = LCase(getSetting("zu_databox_mitteilungen", "ja", False, "s", "Mitteilungen abholen?"))
        zu_databox_mitteilungen = IIf(mys = "ja", True, False)

        finon_databox_offsettage = getInt(getSetting("finon_databox_offsettage", "0", False, "s", "Offset in Tagen für den einzulesenden Databoxzeitraum (0-24)"), 0)
        ' Clamped to the range 0 to 24 days.
        If finon_databox_offsettage < 0 Then finon_databox_offsettage = 0
        If finon_databox_offsettage > 24 Then finon_databox_offsettage = 24

        sys_Warnungen_Aufgabe_MA = getSetting("sys_Warnungen_Aufgabe_MA", "", False, "s", "Anlage von Warnungen als Aufgabe für angeführte Mitarbeiternummern (durch ; getrennt)")
        sys_FinOnLogArchiv_Monate = getInt(getSetting("sys_FinOnLogArchiv_Monate", "", False, "s", "FinOn Logdateien älter als n Monate automatisch löschen."), 0)
        zu_Firmencompass_Archiv_Tage = getInt(getSetting("zu_Firmencompass_Archiv_Tage", "", False, "s", "Firmencompass PDF-Dateien älter als n Tage automatisch löschen."), 0)
        mys = LCase(getSetting("finon_Autoverbuchen_Verbuchungsmarkierung_immer", "ja", False, "s", "Buchungen in Ghost auch bei Fehler in NTCS als verbucht markieren?"))
        finon_Autoverbuchen_Verbuchungsmarkierung_immer = If(mys = "ja", True, False)

        finon_Autoverbuchen_Startdatum_Modus = LCase(getSetting("finon_Autoverbuchen_Startdatum_Modus", "auto", False, "s", "Verhalten von Autoverbuchen bzgl. Startdatum (auto: normal, manuell: ie manuelles Autoverbuchen)"))
        ' Only the exact text 'manuell' keeps manual mode. Everything else, including anything
        ' starting with 'auto', ends up as 'auto'.
        If finon_Autoverbuchen_Startdatum_Modus.StartsWith("auto") Then
            finon_Autoverbuchen_Startdatum_Modus = "auto"
        End If
        If Not finon_Autoverbuchen_Startdatum_Modus = "manuell" Then finon_Autoverbuchen_Startdatum_Modus = "auto"
        finon_Autoverbuchen_manuell_Start = getSetting("finon_Autoverbuchen_manuell_Start", "n/a", False, "s", "Initialisierungs-Startdatum für manuelles Autoverbuchen (tt.mm.jjjj)")

        mys = LCase(getSetting("zu_databox_bescheid_namensinfo", "PA", False, "s", "Namensinfo bei Bescheidbetreff (Nein,Name,PA)"))
        ' Accepted values are 'nein', 'pa' and 'name'; anything else falls back to 'pa'.
        zu_databox_bescheid_namensinfo = If(mys = "nein" Or mys = "pa" Or mys = "name", mys, "pa")

        mys = LCase(getSetting("sys_VMSpiegel_Aenderungsdetailinfo", "ja", False, "s", "Vollmachtspiegel: Info über die konkrete Änderung (von/auf) in Aufgabe bzw. eMail ausgeben?"))
        sys_VMSpiegel_Aenderungsdetailinfo = If(mys = "ja", True, False)

        zu_databox_SOND_workflow = LCase(getSetting("zu_databox_SOND_workflow", "Dokument", False, "s", "Workflow für SOND-Bestätigungen: Frist, Aufgabe oder nur Dokument archvieren?"))
        ' The first letter decides: 'f' gives 'frist', 'a' gives 'aufgabe', and anything else
        ' gives 'dokument'. The SONST block below uses the same rule.
        If zu_databox_SOND_workflow.StartsWith("f") Then
            zu_databox_SOND_workflow = "frist"
        ElseIf zu_databox_SOND_workflow.StartsWith("a") Then
            zu_databox_SOND_workflow = "aufgabe"
        Else
            zu_databox_SOND_workflow = "dokument"
        End If

        zu_databox_SOND_dokkat = getSetting("zu_databox_SOND_dokkat", "", False, "s", "Databox SOND-Bestätigungen Dokumenten Kategorie")
        ' Without a valid category of its own, the VO document category is inherited.
        If Not isvalidSetting(zu_databox_SOND_dokkat) Then zu_databox_SOND_dokkat = zu_databox_VO_dokkat

        zu_databox_zu_mitarb_bereich_SOND = getInt(getSetting("zu_databox_zu_Mitarb_Bereich_SOND", "", False, "s", "Databox SOND-Bestätigungen zuständiger Mitarbeiter Bereichsnummer"), getInt(zu_databox_zu_mitarb_bereich_VO, 0))
        ' The VO deadline type is stored as text, so it is converted with fallback 0 before
        ' serving as getInt's fallback.
        zu_databox_SOND_fristart = getInt(getSetting("zu_databox_SOND_fristart", "", False, "s", "Databox SOND-Bestätigungen und Mitteilungen Fristartnummer"), getInt(zu_databox_VO_fristart, 0))
        zu_databox_SOND_aufgabe_kategorienr = getInt(getSetting("zu_databox_SOND_aufgabe_kategorienr", "", False, "s", "Databox SOND-Bestätigungen Aufgaben Kategorie Nummer"), getInt(zu_databox_VO_aufgabe_kategorienr, 0))
        zu_databox_SOND_aufgabe_erinnerungtage = getInt(getSetting("zu_databox_SOND_aufgabe_erinnerungtage", "0", False, "s", "Tage ab Auftragserstellung bis zur Erinnerung an die Auftragserledigung"), getInt(zu_databox_VO_aufgabe_erinnerungtage, 0))
        zu_databox_SOND_frist_erinnerungtage = getInt(getSetting("zu_databox_SOND_frist_erinnerungtage", "", False, "s", "Erinnerungstage Frist SOND-Bestätigungen"), getInt(zu_databox_VO_frist_erinnerungtage, 0))

        zu_databox_SONST_workflow = LCase(getSetting("zu_databox_SONST_workflow", "Dokument", False, "s", "Workflow für Sonstiges Schriftstück: Frist, Aufgabe oder nur Dokument archvieren?"))
        If zu_databox_SONST_workflow.StartsWith("f") Then
            zu_databox_SONST_workflow = "frist"
        ElseIf zu_databox_SONST_workflow.StartsWith("a") Then
            zu_databox_SONST_workflow = "aufgabe"
        Else
            zu_databox_SONST_workflow = "dokument"
        End If

        zu_databox_SONST_dokkat = getSetting("zu_databox_SONST_dokkat", "", False, "s", "Databox Sonstiges Schriftstück Dokumenten Kategorie")
        ' The override applies only when the VO checks above set mytmpWorkflow; otherwise the
        ' workflow read from the SONST setting stays.
        If Not isvalidSetting(zu_databox_SONST_dokkat) Then
            If mytmpWorkflow <> "" Then zu_databox_SONST_workflow = mytmpWorkflow 'Falls kein SONSTIGES Setting, dann den Workflow von VORHALT und MITTEILUNGEN übernehmen
            zu_databox_SONST_dokkat = zu_databox_VO_dokkat
        End If

        zu_databox_zu_mitarb_bereich_SONST = getInt(getSetting("zu_databox_zu_Mitarb_Bereich_SONST", "", False, "s", "Databox Sonstiges Schriftstück zuständiger Mitarbeiter Bereichsnummer"), getInt(zu_databox_zu_mitarb_bereich_VO, 0))
        zu_databox_SONST_fristart = getInt(getSetting("zu_databox_SONST_fristart", "", False, "s", "Databox Sonstiges Schriftstück und Mitteilungen Fristartnummer"), getInt(zu_databox_VO_fristart, 0))
        zu_databox_SONST_aufgabe_kategorienr = getInt(getSetting("zu_databox_SONST_aufgabe_kategorienr", "", False, "s", "Databox Sonstiges Schriftstück Aufgaben Kategorie Nummer"), getInt(zu_databox_VO_aufgabe_kategorienr, 0))
        zu_databox_SONST_aufgabe_erinnerungtage = getInt(getSetting("zu_databox_SONST_aufgabe_erinnerungtage", "0", False, "s", "Tage ab Auftragserstellung bis zur Erinnerung an die Auftragserledigung"), getInt(zu_databox_VO_aufgabe_erinnerungtage, 0))
        zu_databox_SONST_frist_erinnerungtage = getInt(getSetting("zu_databox_SONST_frist_erinnerungtage", "", False, "s", "Erinnerungstage Frist Sonstiges Schriftstück"), getInt(zu_databox_VO_frist_erinnerungtage, 0))
        zu_databox_SONST_rueckfall_email = getSetting("zu_databox_SONST_rueckfall_email", "", False, "s", "Rückfalls-eMail falls kein Mitarbeiter zugeordnet ist.")
        If Not isvalidSetting(zu_databox_SONST_rueckfall_email) Then zu_databox_SONST_rueckfall_email = zu_databox_VO_rueckfall_email

        mys = LCase(getSetting("zu_zahlungsplan_versandhinweis", "ja", False, "s", "Zahlungsplan Versandhinweis zum Aufgabenbetreff hinzufügen?"))
        ZP_Versandhinweis = IIf(mys = "ja", True, False)

        zu_zahlungsplan_workflow = LCase(getSetting("zu_zahlungsplan_workflow", "Aufgabe", False, "s", "Workflow für Zahlungsplan: Aufgabe oder Dokument archvieren?"))
        ' 'a' gives 'aufgabe', 'd' gives 'dokument', and anything else gives empty text.
        If zu_zahlungsplan_workflow.StartsWith("a") Then
            zu_zahlungsplan_workflow = "aufgabe"
        ElseIf zu_zahlungsplan_workflow.StartsWith("d") Then
            zu_zahlungsplan_workflow = "dokument"
        Else
            zu_zahlungsplan_workflow = ""
        End If

        mys = LCase(getSetting("finon_Autoverbuchen_Nullbuchungen", "nein", False, "s", "Null-Buchungen einlesen und in NTCS verbuchen?"))
        finon_Autoverbuchen_Nullbuchungen = IIf(mys = "ja", True, False)

        zu_databox_zu_mitarb_bereich_WiEReG = getInt(getSetting("zu_databox_zu_Mitarb_Bereich_WiEReG", "", False, "s", "Databox WiEReG Mitteilungen zuständiger Mitarbeiter Bereichsnummer"), getInt(zu_databox_zu_mitarb_bereich_VO, 0))
        zu_databox_WiEReG_fristart = getInt(getSetting("zu_databox_WiEReG_fristart", "", False, "s", "Databox WiEReG Mitteilungen Fristartnummer"), getInt(zu_databox_VO_fristart, 0))
        zu_databox_WiEReG_aufgabe_erinnerungtage = getInt(getSetting("zu_databox_WiEReG_aufgabe_erinnerungtage", "0", False, "s", "Tage ab Auftragserstellung bis zur Erinnerung an die Auftragserledigung"), getInt(zu_databox_VO_aufgabe_erinnerungtage, 0))
        zu_databox_WiEReG_frist_erinnerungtage = getInt(getSetting("zu_databox_WiEReG_frist_erinnerungtage", "", False, "s", "Erinnerungstage Frist WiEReG Mitteilungen"), getInt(zu_databox_VO_frist_erinnerungtage, 0))
        zu_databox_WiEReG_aufgabe_kategorienr = getInt(getSetting("zu_databox_WiEReG_aufgabe_kategorienr", "", False, "s", "Databox WiEReG Mitteilungen Aufgaben Kategorie Nummer"), getInt(zu_databox_VO_aufgabe_kategorienr, 0))
        zu_databox_WiEReG_rueckfall_email = getSetting("zu_databox_WiEReG_rueckfall_email", "", False, "s", "Rückfalls-eMail falls kein Mitarbeiter zugeordnet ist.")
        mys = LCase(getSetting("zu_databox_WiEReG_rueckfall_immer", "nein", False, "s", "eMail auch bei vorhandenem Mitarbeiter senden?"))
        zu_databox_WiEReG_rueckfall_immer = If(mys = "ja", True, False)
        ' The general Databox category is only the default stored when the key is new. Once the
        ' row exists, later changes to the general category have no effect here.
        zu_databox_WiEReG_dokkat = getSetting("zu_databox_WiEReG_dokkat", zu_databox_frist_dokkat, False, "s", "Databox WiEReG Mitteilungen Dokumenten Kategorie")

        mys = LCase(getSetting("zu_databox_fbzustell_abholung", "nein", False, "s", "Databox Firmenbuchzustellungen abholen?"))
        zu_databox_fbzustell_abholung = IIf(mys = "ja", True, False)
        zu_databox_fbzustell_rueckfall_email = getSetting("zu_databox_fbzustell_rueckfall_email", "", False, "s", "Rückfalls-eMail falls kein Mitarbeiter zugeordnet ist.")
        mys = LCase(getSetting("zu_databox_fbzustell_rueckfall_immer", "nein", False, "s", "eMail auch bei vorhandenem Mitarbeiter senden?"))
        zu_databox_fbzustell_rueckfall_immer = IIf(mys = "ja", True, False)
        zu_databox_fbzustell_dokkat = getSetting("zu_databox_fbzustell_dokkat", zu_databox_frist_dokkat, False, "s", "Databox Firmenbuchzustellungen Dokumenten Kategorie")
        ' The general deadline reminder days serve as fallback when the stored text is not an
        ' integer.
        zu_databox_fbzustell_aufgabe_erinnerungtage = getInt(getSetting("zu_databox_fbzustell_aufgabe_erinnerungtage", "0", False, "s", "Tage ab Auftragserstellung bis zur Erinnerung an die Auftragserledigung"), getInt(sys_frist_erinnerungtage, 0))
        zu_databox_fbzustell_aufgabe_kategorienr = getInt(getSetting("zu_databox_fbzustell_aufgabe_kategorienr", "", False, "s", "Databox Firmenbuchzustellungen Aufgaben Kategorie Nummer"), getInt(zu_databox_VO_aufgabe_kategorienr, 0))
        zu_databox_fbzustell_frist_erinnerungtage = getInt(getSetting("zu_databox_fbzustell_frist_erinnerungtage", 14, False, "s", "Erinnerungstage Frist Firmenbuchzustellungen"), 14)
        zu_databox_fbzustell_fristart = getInt(getSetting("zu_databox_fbzustell_fristart", "", False, "s", "Databox Firmenbuchzustellungen Fristartnummer"), getInt(zu_databox_VO_fristart, 0))
        zu_databox_zu_mitarb_bereich_fbzustell_eintragung = getInt(getSetting("zu_databox_zu_mitarb_bereich_fbzustell_eintragung", "", False, "s", "Databox Firmenbuchzustellung Eintragung zuständiger Mitarbeiter Bereichsnummer"), getInt(zu_databox_zu_mitarb_bereich_VO, 0))
        zu_databox_zu_mitarb_bereich_fbzustell_vbauftrag = getInt(getSetting("zu_databox_zu_mitarb_bereich_fbzustell_vbauftrag", "", False, "s", "Databox Firmenbuchzustellung Verbesserungsauftrag zuständiger Mitarbeiter Bereichsnummer"), getInt(zu_databox_zu_mitarb_bereich_VO, 0))

        mys = LCase(getSetting("finon_ZustAdr_XML", "nein", False, "s", "Zustelladressen bei fehlender Berechtigung für VertretungEinzel aus VMSpiegel-XML einlesen?"))
        finon_ZustAdr_XML = If(mys = "ja", True, False)

        finon_Startschirm_Benachrichtigung_Tage = getInt(getSetting("finon_Startschirm_Benachrichtigung_Tage", 1, False, "s", "Benachrichtigung via eMail bei unbekannten Startschirmen beim Login (0 = einmalig pro Schirminhalt, 1 = 1x pro Tag, 2 = alle 2 Tage, ...)"), 1)
        ' Clamped to the range 0 to 14.
        If finon_Startschirm_Benachrichtigung_Tage < 0 Then finon_Startschirm_Benachrichtigung_Tage = 0
        If finon_Startschirm_Benachrichtigung_Tage > 14 Then finon_Startschirm_Benachrichtigung_Tage = 14

        'SVS COCKPIT START
        SVS_Notification_eMail = getSetting("SVS_Notification_eMail", zu_databox_rueckfall_email, False, "s", "eMailadresse für Benachrichtigungen über nicht archivierbare Dokumente und Fallback für Aufgaben.")
        ' The stored default is 10 and the parse fallback is 5; anything below 5 is raised to 5.
        SVS_SubTasks_Klientenanzahl = getInt(getSetting("SVS_SubTasks_Klientenanzahl", 10, False, "s", "Anzahl der Klienten, die pro Teiltask abgearbeitet werden"), 5)
        If SVS_SubTasks_Klientenanzahl < 5 Then SVS_SubTasks_Klientenanzahl = 5
        SVS_SubTasks_Gap = getInt(getSetting("SVS_SubTasks_Gap", 1, False, "s", "Zeit/Pause in Minuten zwischen den Teiltasks"), 1)
        ' At least one minute between sub-tasks.
        If SVS_SubTasks_Gap < 1 Then SVS_SubTasks_Gap = 1
        SVS_BasisTimeout = getInt(getSetting("SVS_BasisTimeout", 10, False, "s", "Basis Timeout in Sekunden beim Warten auf Seitenwechsel"), 10)
        SVS_SignaturTimeout = getInt(getSetting("SVS_SignaturTimeout", 2, False, "s", "Timeout in Minuten beim Warten auf ID-Austria Authentifizierung"), 2)
        SVS_DokKat = getSetting("SVS_DokKat", "B-SVS", False, "s", "Dokumenten Kategorie")
        ' A category number that cannot be parsed yields -1.
        SVS_Kategorie_Nr = getInt(getSetting("SVS_Kategorie_Nr", 101, False, "s", "Aufgaben Kategorie Nummer"), -1)
        SVS_Aufgabe_ab_Laufzeit = getInt(getSetting("SVS_Aufgabe_ab_Laufzeit", 5, False, "s", "Aufgabe mit Info über Taskende, falls Gesamtlaufzeit > n Minuten war."), 5)
        SVS_ZwischenAufgabe_Stunden = getInt(getSetting("SVS_ZwischenAufgabe_Stunden", 6, False, "s", "Aufgabe mit Zwischenstatus alle n Stunden. (0 = deaktiviert"), 6)
        ' The text is upper-cased before comparing, so any spelling of 'ja' enables automatic
        ' registration. The quarter mode accepts only 'AB' and maps everything else to 'NUR'.
        mys = getSetting("SVS_Autoanmeldung", "ja", False, "s", "Nicht vorhandene Klienten automatisch anmelden?").ToUpper
        SVS_Autoanmeldung = IIf(mys = "JA", True, False)
        mys = getSetting("SVS_Quartal_Variante", "NUR", False, "s", "Art der Auslegung von Quartal (AB: alle Quartale AB dem selektierten werden geholt; NUR: nur das selektierte Quartal wird geholt)").ToUpper
        SVS_Quartal_Variante = IIf(mys = "AB", "AB", "NUR")
        SVS_TaskStart_Time = getSetting("SVS_TaskStart_Time", "*", False, "s", "Startzeit des ersten Teiltasks nach der Authentifizierung (Bsp: 18:00 oder * = sofort)")
        'SVSCockpit ENDE
        mys = LCase(getSetting("sys_Browser_Visible", "nein", False, "s", "Browser sichtbar machen bei WeBeKu und SVS-Cockpit?"))
        sys_Browser_Visible = If(mys = "ja", True, False)

        SVS_OrganisationsID = getSetting("SVS_OrganisationsID", "", False, "s", "OrganisationsID für die Firmenauswahl")
        mys = getSetting("zu_databox_fristtext", "nein", False, "s", "Fristtext aus PDF auslesen und an NTCS übergeben?").ToLower
        zu_databox_fristtext = If(mys = "ja", True, False)
        doStartLog("VALNENEXGhost Settings vollständig eingelesen!", False)
        ' The checks run in this order, and the first unusable value aborts startup, so fixing one
        ' may reveal the next.
        If isvalidSetting(sys_email_absender) = False Then
            doStartLog("eMail-Absender Einstellung muss ausgefüllt sein! STARTABBRUCH!", False)
            Return False
        ElseIf isvalidSetting(sys_smtp_user) = False Then
            doStartLog("SMTP (User) Einstellung muss ausgefüllt sein! STARTABBRUCH!", False)
            Return False
        ElseIf isvalidSetting(sys_smtp_server) = False Then
            doStartLog("SMTP (Server) Einstellung muss ausgefüllt sein! STARTABBRUCH!", False)
            Return False
        ElseIf isvalidSetting(sys_update_notifyadmin) = False Then
            doStartLog("Update Notifyadmin eMail-Adresse muss in den Einstellungen ausgefüllt sein! STARTABBRUCH!", False)
            Return False
        Else
            doStartLog("Dokumenten-Basispfad (" & dok_basispfad & ") prüfen...", False)
            ' checkDir gets the path with a trailing backslash. If it fails, the program folder
            ' replaces the base path and startup still succeeds.
            If checkDir(dok_basispfad & "\") = False Then
                dok_basispfad = getAppPath()
                doStartLog("ACHTUNG: Dokumenten Basispfad/Laufwerk) ist ungültig! Wird auf Defaultwert {" & dok_basispfad & "} gesetzt!", False)
            End If
            Return True
        End If

    End Function
End Class
