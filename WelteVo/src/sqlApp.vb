' Holds one OleDb connection to the bmdghost.gdb file in the application folder, and the other
' methods share it, so connectSQLL must succeed before any of them runs. execSQL picks a route for
' each statement. While a local Windows service (fixed prefix plus getASPExt()) runs and writedb
' is False, the statement is encrypted and sent over UDP to 127.0.0.1. Otherwise it runs directly
' in a transaction. getSetting and TaskExists read through parameterized LIKE queries, while
' getSetting's default insert and addTask build SQL literals with sqlText and sqlNumber.
Imports System.Data.OleDb
Public Class sqlApp

    Public sqlBMDGHOST As OleDbConnection
    Public connectionString As String
    Public db_user As String
    Public db_pass As String
    Public GHOSTDB As String

    ''' <summary>
    ''' Returns True once the connection is open; any failure is logged and returns False, leaving
    ''' the previous connection field in place.
    ''' </summary>
    Public Function connectSQLL()
        Dim ghostdb_db = getAppPath() & "\bmdghost.gdb"
        doLog("Verwendete Datenbank: " & ghostdb_db, False)

        Try

            Me.connectionString = "Data Source=" & ghostdb_db & ";Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;Mode=Share Deny None;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Database Password=" & system_crypt_key
            Me.sqlBMDGHOST = New OleDb.OleDbConnection(connectionString)
            Me.sqlBMDGHOST.Open()
            Return True
        Catch ex As Exception
            doLog("ConnectDB: " & ex.Message, False)
            Return False
        End Try
    End Function
    Public Function disconnect()
        Me.sqlBMDGHOST.Close()
        Return True
    End Function

    ''' <summary>
    ''' If the service cannot be queried, for example because it is not installed, the error is
    ''' logged and transport stays False, so the statement is written directly.
    ''' </summary>
    Public Sub execSQL(ByVal SQL As String, Optional ByVal writedb As Boolean = False)
        Dim transport = False
        Try
            ' TRANSPORT

            Dim sc As New System.ServiceProcess.ServiceController
            sc.ServiceName = "ZenvaTor" & getASPExt()
            If sc.Status = ServiceProcess.ServiceControllerStatus.Running Then
                transport = True
            End If
            sc.Close()
            sc.Dispose()

        Catch ex As Exception
            doLog(ex.Message, False)
        End Try
        If transport And writedb = False Then
            doLog("SQLEXEC msg sending (" & Net.Sockets.ProtocolType.Udp.ToString() & ")", False)

            Dim ts As New Tiny.UDP.TinyServer()
            ts.Protocol = Net.Sockets.ProtocolType.Udp
            ts.ClientAddress = Net.IPAddress.Parse("127.0.0.1")
            ts.ClientPort = sys_message_port
            ts.Encode = Tiny.UDP.EncodingType.ASCII
            ' The payload is "EXECSQL|assembly name|SQL"; nothing is read back, so the caller gets
            ' no result or error from the remote execution.
            Dim dmsg = encrypt19("EXECSQL|" & My.Application.Info.AssemblyName & "|" & SQL, True)
            ts.SendMessage(dmsg)
        Else
            Dim dbcmd = sqlBMDGHOST.CreateCommand()
            dbcmd.CommandText = SQL
            Dim dbtrans As OleDbTransaction = sqlBMDGHOST.BeginTransaction(IsolationLevel.ReadCommitted)
            Try
                doLog("SQLEXEC direct db write!", False)
                dbcmd.Transaction = dbtrans
                dbcmd.ExecuteNonQuery()
                dbtrans.Commit()
            Catch ex As Exception
                dbtrans.Rollback()
                doLog(ex.Message & vbNewLine & SQL, False)
                MsgBox(ex.Message, , "ExecSQL")
            End Try
            dbcmd.Dispose()
        End If
    End Sub

    Private Function sqlText(ByVal value) As String
        ' Prefixing "" turns Nothing into an empty string; quotes are doubled, so O'Neil becomes
        ' O''Neil.
        Return ("" & value).Replace("'", "''")
    End Function

    Private Function sqlNumber(ByVal value) As String
        ' Invariant culture keeps the decimal point, so 2.5 is written as 2.5 and not 2,5;
        ' non-numeric text throws.
        Return Convert.ToDouble(value).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function getSetting(ByVal ekey, Optional ByVal defval = " ", Optional ByVal crypted = False, Optional ByVal typ = "s", Optional ByVal tiptext = "")
        Dim dbsc As OleDbCommand = Nothing
        Dim sdr As OleDbDataReader = Nothing
        Try
            getSetting = ""
            dbsc = sqlBMDGHOST.CreateCommand
            ' LIKE treats wildcard characters in the key as patterns, so a key with % or _ can
            ' match another row.
            dbsc.CommandText = "select entry,crypt from settings WHERE(ekey like ?) ;"
            dbsc.Parameters.AddWithValue("?", "" & ekey)
            sdr = dbsc.ExecuteReader
            If sdr.Read = True Then
                ' A nonzero crypt flag means the entry is decrypted with minCrypt and returned
                ' untrimmed; plain entries are trimmed.
                If Not sdr.Item(1) = 0 Then
                    getSetting = minCrypt(sdr.Item(0), False)
                Else
                    getSetting = Trim(sdr.Item(0))
                End If
                sdr.Close()
            Else
                ' On a miss, the default is inserted and this call returns the default.
                Dim dbb
                ' The caller gets the trimmed default while the stored value is untrimmed: defval
                ' " " returns "" but stores " ".
                getSetting = Trim(defval)
                dbb = IIf(crypted, 1, 0)
                sdr.Close()
                dbsc.Dispose()
                If crypted And defval.ToString <> "" Then defval = minCrypt(defval.ToString, True)
                execSQL("insert into settings (ekey,entry,crypt,type,info) values('" & sqlText(ekey) & "','" & sqlText(defval.ToString) & "'," & dbb & ",'" & sqlText(typ) & "','" & sqlText(tiptext) & "');")

            End If
            sdr.Close()
            dbsc.Dispose()
        Catch ex As Exception
            If sdr IsNot Nothing Then sdr.Close()
            If dbsc IsNot Nothing Then dbsc.Dispose()
            doLog("getSetting: " & ex.Message, False)
        End Try
    End Function

    Public Function TaskExists(taskDesc) As Boolean
        Dim dbs = sqlBMDGHOST.CreateCommand
        dbs.CommandText = "select repeat from tasks WHERE(aufgabe like ?) ;"
        dbs.Parameters.AddWithValue("?", "" & taskDesc)
        Dim sdr = dbs.ExecuteReader
        ' Any matching row counts; the repeat value itself is not used.
        If sdr.Read = True Then
            TaskExists = True
        Else
            TaskExists = False
        End If
        sdr.Close()
        dbs.Dispose()
        Return TaskExists
    End Function

    Function addTask(ByRef items() As Object, fx As String) As Long
        Dim stamp = TaskFX.getnextTaskID

        ' Items are state, repeat, start date (stored as both start and orgstart), aufgabe,
        ' ausgabe. The insert goes through execSQL, so it may be forwarded to the service instead
        ' of written directly.
        dbGHOST.execSQL("insert into tasks (taskid,repeat,start,orgstart,aufgabe,ausgabe,fx,state,taskstate,errorcode,progress) values('" & stamp & "'," & sqlNumber(items(1)) & "," & dt2ts(items(2)) & "," & dt2ts(items(2)) & ",'" & sqlText(items(3)) & "','" & sqlText(items(4)) & "','" & sqlText(fx) & "','" & sqlText(items(0)) & "'," & TaskStates.TaskNew & "," & TaskFX.TaskErrors.ErrorNone & ",0)")
        Return stamp
    End Function

End Class
