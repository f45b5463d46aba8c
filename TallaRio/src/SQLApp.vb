' Holds one OLE DB connection to a Jet database file and runs SQL against it: single statements,
' script files, and two ways of re-adding deleted tasks to the tasks table. connect must run
' first, because every member that executes SQL creates its commands from the shared sqlBMDGHOST
' field. execSQLFile splits a script into statements, checks version guard lines against the
' settings table, handles @-prefixed directives, expands date and task-ID placeholders, and
' executes what remains. Its @restoretasks@ directive hands off to restoreLogDelTasks, which
' rebuilds tasks from debug log lines. VerCompare, getInt and isNumerisch supply the numeric
' version comparison used by the guards, and most errors go to doLogUpd instead of being thrown.
Imports System.IO

Public Class sqlApp

    ''' <summary>
    ''' Shared connection that connect assigns and opens; it is Nothing until connect has run, and
    ''' every other member that executes SQL relies on it.
    ''' </summary>
    Public sqlBMDGHOST As System.Data.OleDb.OleDbConnection


    ''' <summary>
    ''' Creates a new connection on each call to bmdghost.gdb under Ghostpfad, using the Jet 4.0
    ''' provider with system_crypt_key as the database password. The untyped result is True once
    ''' Open succeeds, or False after the exception message has been passed to doLogUpd.
    ''' </summary>
    Public Function connect()

        Dim gdb = Ghostpfad & "\bmdghost.gdb"
        Try
            sqlBMDGHOST = New System.Data.OleDb.OleDbConnection
            sqlBMDGHOST.ConnectionString = "Data Source=" & gdb & _
                ";Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;Jet OLEDB:Database Password=" & system_crypt_key
            sqlBMDGHOST.Open()
            Return True
        Catch ex As Exception
            doLogUpd(ex.Message, "GDB Connection")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closes the connection without disposing it and returns True in every case; it expects
    ''' connect to have assigned the field.
    ''' </summary>
    Public Function disconnect()
        sqlBMDGHOST.Close()
        Return True
    End Function

    ''' <summary>
    ''' Scans Ghostpfad\log for Debug_*.log files and inserts one new waiting task for each "delete
    ''' old Task:" line that contains both trigger and findInDetails. The task text and fx value are
    ''' cut out of that line, and a per-file count is passed to doLogUpd.
    ''' </summary>
    Public Sub restoreLogDelTasks(datFrom As Date, datTo As Date, trigger As String, findInDetails As String)
        Dim logdir = Ghostpfad & "\log"
        Dim logPrefix = "Debug_"
        Dim logEndung = ".log"
        Dim dirInfo As New DirectoryInfo(logdir)
        Dim aktLine As String
        Dim cntLines As Integer
        Dim ln As String, parms As String
        Dim pos1 As Integer, tpos1 As Integer
        Dim skipFile As Boolean, slen As String

        If Not dirInfo.Exists Then
            doLogUpd("Ghost-Logverzeichnis nicht vorhanden!", "APP.SQL")
            Return
        End If

        Dim cmd As OleDb.OleDbCommand = sqlBMDGHOST.CreateCommand

        For Each fso In dirInfo.GetFiles
            ' Only the date part of LastWriteTime is compared, so a file written at any time on
            ' datTo still matches. The extension test ignores case; the Debug_ prefix test does
            ' not.
            If (fso.LastWriteTime.Date >= datFrom) And (fso.LastWriteTime.Date <= datTo) _
            And (fso.Extension.ToLower = logEndung.ToLower) And (fso.Name.StartsWith(logPrefix)) Then
                Using logStream = New StreamReader(fso.FullName)
                    cntLines = 0
                    aktLine = logStream.ReadLine
                    Do Until aktLine Is Nothing
                        Dim cols = aktLine.Split(vbTab)
                        Dim lncode = ""
                        ' Lines with fewer than three tab-separated columns get an empty code,
                        ' fail the StartsWith test and are skipped.
                        If cols.Length > 2 Then
                            lncode = cols(2)
                        End If
                        ' An empty trigger or findInDetails matches every line, because
                        ' Contains("") is True.
                        If (lncode.StartsWith("delete old Task:")) And (lncode.Contains(trigger)) And (lncode.Contains(findInDetails)) Then
                            cntLines += 1
                            ln = "insert into tasks (taskid,parenttaskid,repeat,start,orgstart,aufgabe,ausgabe,fx,state,taskstate,progress,errorcode) " _
                            & "values(?,'0',0,{DT},{DT},?,'zur Taskliste hinzugefügt',?,'warten',1,0,0);"
                            parms = "" : tpos1 = 0 : slen = ""

                            skipFile = False

                            Try
                                ' The last comma gives fx, and the text before the third-to-last
                                ' comma becomes aufgabe, so the task name may itself contain
                                ' commas. Example: ss " Job1,ab,cd,fx9" gives slen "fx9", then
                                ' parms " Job1,ab,c", then " Job1,a", then " Job1", keeping the
                                ' leading space. With fewer than three commas a Substring length
                                ' goes negative and throws. Only that line is skipped; reading
                                ' continues.
                                pos1 = lncode.IndexOf(":")
                                Dim ss = lncode.Substring(pos1 + 1)
                                tpos1 = ss.LastIndexOf(",")
                                slen = ss.Substring(tpos1 + 1)
                                parms = ss.Substring(0, tpos1 - 1)
                                tpos1 = parms.LastIndexOf(",")
                                parms = parms.Substring(0, tpos1 - 1)
                                tpos1 = parms.LastIndexOf(",")
                                parms = parms.Substring(0, tpos1)
                            Catch ex As Exception
                                doLogUpd("Datei: " & fso.FullName)
                                doLogUpd(ex.Message)
                                doLogUpd(lncode)
                                skipFile = True
                            End Try

                            If Not skipFile Then
                                Try
                                    Dim pos3 As Integer
                                    ' A new ID is requested for every parsed line, even when the
                                    ' insert that follows fails.
                                    Dim newTaskID = getnextTaskID()
                                    pos3 = ln.IndexOf("{FDT")
                                    If pos3 > 0 Then
                                        Dim pos4 As Integer = ln.IndexOf("}", pos3)
                                        Dim s As String = ln.Substring(pos3, pos4 - pos3 + 1)
                                        Dim sVal As String = s.Replace("{FDT", "").Replace("}", "")
                                        Dim iVal As Integer = 0
                                        If IsNumeric(sVal) Then
                                            iVal = Val(sVal)
                                        End If
                                        ln = ln.Replace(s, Format(DateAdd(DateInterval.Day, iVal, Now), "ddMMyyyy"))
                                    End If
                                    ' Both {DT} markers, start and orgstart, receive the same
                                    ' current time as a Jet #yyyy-MM-dd HH:mm:ss# literal.
                                    If ln.IndexOf("{DT}") <> 0 Then
                                        ln = ln.Replace("{DT}", "#" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "#")
                                    End If
                                    cmd.CommandText = ln
                                    cmd.Parameters.Clear()
                                    ' OleDb binds ? markers by position and ignores the names, so
                                    ' the order taskid, aufgabe, fx must match the values list.
                                    cmd.Parameters.AddWithValue("@taskid", newTaskID)
                                    cmd.Parameters.AddWithValue("@aufgabe", parms)
                                    cmd.Parameters.AddWithValue("@fx", slen)
                                    cmd.ExecuteNonQuery()
                                Catch ex As Exception
                                    doLogUpd("Datei: " & fso.FullName)
                                    doLogUpd(ex.Message)
                                    doLogUpd(ln)
                                    doLogUpd(parms & " | " & slen)
                                End Try

                            End If
                        End If

                        aktLine = logStream.ReadLine
                    Loop
                End Using
                ' The count includes lines whose parsing or insert failed, because cntLines is
                ' incremented before either step.
                doLogUpd(cntLines.ToString & " gelöschte Tasks aus " & fso.FullName & " wiederhergestellt.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Parses with de-DE culture and NumberStyles.Number, so "1.234,5" counts as numeric; null,
    ''' empty or blank input returns False.
    ''' </summary>
    Public Function isNumerisch(str As String) As Boolean

        If String.IsNullOrWhiteSpace(str) Then Return False
        Dim result As Double
        Dim cd = Globalization.CultureInfo.CreateSpecificCulture("de-DE")
        Return Double.TryParse(str, Globalization.NumberStyles.Number, cd, result)

    End Function

    ''' <summary>
    ''' Convert.ToInt32 with a culture parses with integer style only. So "12" gives 12, while "1,5"
    ''' or "1.234" pass isNumerisch but throw here, and like "x" they yield def.
    ''' </summary>
    Public Function getInt(ByVal var As String, Optional ByVal def As Integer = 0) As Integer
        Dim ival As Integer = 0
        Try
            If isNumerisch(var) Then
                ival = Convert.ToInt32(var, Globalization.CultureInfo.CreateSpecificCulture("de-DE"))
            Else
                ival = def
            End If
        Catch ex As Exception
            ival = def
        End Try
        Return ival
    End Function

    ''' <summary>
    ''' Compares dot-separated parts numerically from the left and returns "&gt;", "&lt;" or "=".
    ''' Parts missing in cmpVer count as 0, and extra parts in cmpVer are never read. Example:
    ''' "2.10" vs "2.9" gives "&gt;", and "1.0" vs "1.0.5" gives "=".
    ''' </summary>
    Public Function VerCompare(ByVal myVer As String, ByVal cmpVer As String) As String
        Dim varA() As String = Split(myVer, ".")
        Dim varB() As String = Split(cmpVer, ".")
        Dim lresult As String = "="
        Dim iA, iB As Integer
        For i As Integer = 0 To varA.Length - 1
            iA = getInt(varA(i))
            iB = 0
            If varB.Length - 1 >= i Then
                iB = getInt(varB(i))
            End If
            If iA > iB Then
                Return ">"
            End If
            If iA < iB Then
                Return "<"
            End If
        Next
        Return lresult
    End Function

    ''' <summary>
    ''' Returns 0 when the file is missing or a non-quiet statement fails. It returns -1 when a
    ''' guard line rejects the file, and also -1 once any statement has run. A file holding only
    ''' directives leaves the default 0.
    ''' </summary>
    Public Function execSQLFile(ByVal filename) As Integer
        Dim dbversion As Object, ntcsversion As String
        If Not File.Exists(filename) Then
            doLogUpd("Datei: " & filename & " ist nicht vorhanden!", "APP.SQL.FILE")
            Return 0
        End If
        Dim fileReader As String
        ' The text is read as Windows-1252 and split on ";" plus CRLF, which removes that
        ' separator. A file with LF-only line ends stays one statement, and the final statement
        ' keeps its trailing ";".
        fileReader = File.ReadAllText(filename, System.Text.Encoding.GetEncoding("Windows-1252"))
        Dim ln As String
        Dim cmd As OleDb.OleDbCommand = sqlBMDGHOST.CreateCommand
        Dim ss = Split(Trim(fileReader), ";" & vbCrLf)
        Dim myRs As Object
        Dim log As Boolean = False
        Dim aktversion As Object
        Dim compver As String
        For Each ln In ss
            If Trim(ln) <> "" Then
                ' The script applies only when its version is strictly greater than
                ' hide_sys_dbversion; otherwise the whole file is skipped. Without a settings row,
                ' aktversion stays 0. Example: file "5.2" against db "5.10" gives "<", so the file
                ' is skipped.
                If ln.StartsWith("version:") Then
                    'pruefen ob die sql-version groesser als aktuelle db-version => aktualisieren
                    dbversion = Trim(ln.Substring(8))
                    aktversion = 0
                    cmd.CommandText = "select entry from settings WHERE(ekey like 'hide_sys_dbversion');"
                    myRs = cmd.ExecuteReader
                    If myRs.Read Then
                        aktversion = Trim(myRs(0))
                    End If
                    myRs.Close()
                    If VerCompare(CStr(dbversion), CStr(aktversion)) <> ">" Then
                        doLogUpd("Datei: " & filename & " -> Aktualisierung ist bereits vorhanden. Aktuelle DBVersion: " & aktversion, "APP.SQL")
                        Return -1
                    Else
                        Continue For
                    End If
                End If
                If ln.StartsWith("ntcsversion:") Then
                    'pruefen ob die ntcs-version groesser als aktuelle ntcsversion => aktualisieren
                    ntcsversion = ""
                    cmd.CommandText = "select entry from settings WHERE(ekey like 'hide_sys_ntcsversion');"
                    myRs = cmd.ExecuteReader
                    If myRs.Read Then
                        ntcsversion = Trim(myRs(0))
                    End If
                    myRs.Close()
                    ' Line format is "ntcsversion:" followed by one operator character at index
                    ' 12, then the version. Example "ntcsversion:>3.1" requires the stored
                    ' ntcsversion to compare ">" against 3.1. Only ">", "<" and "=" can ever
                    ' match.
                    compver = Trim(ln.Substring(13))
                    Dim parm = Trim(ln.Substring(12, 1))
                    If VerCompare(ntcsversion, compver) <> parm Then
                        doLogUpd("Datei: " & filename & " -> Bedingung für NTCSVersion nicht erfüllt")
                        Return -1
                    Else
                        Continue For
                    End If
                End If
                ' quiet is reset for each statement, but log, once set, stays on for every later
                ' statement. The prefixes are tested once each in this order, so they must appear
                ' as @quiet@, @log@, then @ASP@ or @NONASP@. Replace removes every occurrence of a
                ' marker, not just the leading one.
                Dim quiet As Boolean = False
                If ln.StartsWith("@quiet@") Then
                    ln = ln.Replace("@quiet@", "")
                    quiet = True
                End If
                If ln.StartsWith("@log@") Then
                    ln = ln.Replace("@log@", "")
                    log = True
                End If
                ' A machine counts as ASP when its computer name starts with "ASP-"; @ASP@
                ' statements run only there and @NONASP@ statements only elsewhere.
                Dim isASP As Boolean = My.Computer.Name.StartsWith("ASP-")
                If ln.StartsWith("@ASP@") Then
                    If Not isASP Then
                        Continue For
                    Else
                        ln = ln.Replace("@ASP@", "")
                    End If
                End If
                If ln.StartsWith("@NONASP@") Then
                    If isASP Then
                        Continue For
                    Else
                        ln = ln.Replace("@NONASP@", "")
                    End If
                End If

                If ln.StartsWith("@restoretasks@") Then
                    ' Expects four pipe-separated fields, from|to|trigger|details, with semicolons
                    ' stripped; the first two go through cDate2.
                    Dim pars = ln.Replace("@restoretasks@", "").Replace(";", "").Split("|")
                    restoreLogDelTasks(cDate2(pars(0)), cDate2(pars(1)), pars(2), pars(3))
                    Continue For
                End If

                ' The rest of the line becomes the WHERE condition on deltasks. Rows are read
                ' through a second connection built from the same connection string, while inserts
                ' go through sqlBMDGHOST. A failed insert is logged and the loop continues; any
                ' other failure is logged and processing moves on to the next statement.
                If ln.StartsWith("@undeltasks@") Then
                    ln = ln.Replace("@undeltasks@", "").Replace(";", "")
                    Try
                        Using conn = New OleDb.OleDbConnection(sqlBMDGHOST.ConnectionString)
                            conn.Open()
                            Using cm = New OleDb.OleDbCommand("select aufgabe,fx from deltasks WHERE(" & ln & ");", conn)
                                Using rd = cm.ExecuteReader
                                    Do While rd.Read
                                        Dim tname As String = rd("aufgabe"), cmdname As String = rd("fx")
                                        Dim newTaskID = getnextTaskID()
                                        doLogUpd("gelöschter Task '" & tname & "' wird wiederhergestellt.", "Datenbank")
                                        Using ins = sqlBMDGHOST.CreateCommand
                                            ins.CommandText = "insert into tasks (taskid,repeat,start,orgstart,aufgabe,ausgabe,fx,state,taskstate,errorcode,progress) values(?,0,#" _
                                                    & Format(Now, "yyyy-MM-dd HH:mm:ss") & "#,#" & Format(Now, "yyyy-MM-dd HH:mm:ss") _
                                                    & "#,?,'Wiederhergestellter Task',?,'warten',1,0,0);"
                                            ins.Parameters.AddWithValue("@taskid", newTaskID)
                                            ins.Parameters.AddWithValue("@aufgabe", tname)
                                            ins.Parameters.AddWithValue("@fx", cmdname)
                                            Try
                                                ins.ExecuteNonQuery()
                                            Catch exIns As Exception
                                                doLogUpd(ins.CommandText, "APP.SQL")
                                                doLogUpd(exIns.Message)
                                            End Try
                                        End Using
                                    Loop
                                End Using
                            End Using
                        End Using
                        Continue For
                    Catch ex As Exception
                        doLogUpd("Exception:" & ex.Message, "Datenbank")
                        Continue For
                    End Try
                End If
                Try
                    Dim pos3 As Integer
                    If ln.IndexOf("{TaskID}") > 0 Then
                        Dim newTaskID = getnextTaskID()
                        ' Every {TaskID} in the statement receives the same single new ID.
                        ln = ln.Replace("{TaskID}", newTaskID)
                    End If
                    ' {FDTn} becomes the current date plus n days as ddMMyyyy, and a non-numeric
                    ' or missing n counts as 0. So {FDT7} gives the date a week ahead and {FDT}
                    ' gives today. The loop repeats until no marker remains.
                    pos3 = ln.IndexOf("{FDT")
                    Do While pos3 > 0
                        Dim pos4 As Integer = ln.IndexOf("}", pos3)
                        Dim s As String = ln.Substring(pos3, pos4 - pos3 + 1)
                        Dim sVal As String = s.Replace("{FDT", "").Replace("}", "")
                        Dim iVal As Integer = 0
                        If IsNumeric(sVal) Then
                            iVal = Val(sVal)
                        End If
                        ln = ln.Replace(s, Format(DateAdd(DateInterval.Day, iVal, Now), "ddMMyyyy"))
                        pos3 = ln.IndexOf("{FDT")
                    Loop

                    If ln.IndexOf("{DT}") > 0 Then
                        ln = ln.Replace("{DT}", "#" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "#")
                    End If

                    If log Then
                        doLogUpd(ln)
                    End If
                    cmd.CommandText = ln
                    cmd.ExecuteNonQuery()
                    ' Success only records -1 as the result; the loop goes on with the next
                    ' statement.
                    execSQLFile = -1
                Catch ex As Exception
                    ' A quiet failure is swallowed and treated like success. A non-quiet failure
                    ' stops the file and returns 0, and statements already executed stay applied.
                    If quiet Then
                        execSQLFile = -1
                    Else
                        doLogUpd("Datei: " & filename, "APP.SQL")
                        doLogUpd(ex.Message)
                        doLogUpd(ln)
                        Return 0
                    End If
                End Try
            End If
        Next
    End Function

    ''' <summary>
    ''' Executes one statement on the shared connection. On failure the SQL text and error message
    ''' go to doLogUpd, and the caller receives no signal.
    ''' </summary>
    Public Sub execSQL(ByVal SQL)
        Dim cmd = sqlBMDGHOST.CreateCommand
        cmd.CommandText = SQL
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            doLogUpd(SQL, "APP.SQL")
            doLogUpd(ex.Message)
        End Try
    End Sub
End Class
