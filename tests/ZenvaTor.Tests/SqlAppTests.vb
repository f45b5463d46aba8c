Imports System.IO
Imports Xunit

' ZenvaTor's sqlApp through the Jet stand-in, each test on its own database made from the shipped schema.
Public Class SqlAppTests
    Implements IDisposable
    ''' <summary>
    ''' Each test instance gets its own unique temporary folder, so tests never share a database
    ''' file and can run side by side.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "sqlapp" & Guid.NewGuid.ToString("N"))
    Private ReadOnly db As New sqlApp

    Public Sub New()
        Directory.CreateDirectory(dir)
        MakeDb(dir)
        ' The same key also serves as the Jet database password in the connection string, so it
        ' must be set before db is used.
        system_crypt_key = "TestKey4711"
        db.connectionString = "Data Source=" & dir & "\bmdghost.gdb;Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password=" & system_crypt_key
        ' Setting the global dbGHOST makes code that reads through the module-level connection use
        ' this test's database.
        dbGHOST = db
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub InitDB_OpensTheDatabaseOfTheAppFolder()
        Dim gdb = Path.Combine(getAppPath(), "bmdghost.gdb")
        ' Only a database created here is deleted afterwards, so a database already in the app
        ' folder survives the test.
        Dim made = Not File.Exists(gdb)
        If made Then MakeDb(getAppPath())
        Try
            ' initDB is expected to move connectionString from the temporary database to the app
            ' folder's file.
            Assert.True(db.initDB())
            Assert.StartsWith("Data Source=" & getAppPath() & "\bmdghost.gdb;", db.connectionString)
        Finally
            If made Then File.Delete(gdb)
        End Try
    End Sub

    <Fact>
    Public Sub EncryptedSetting_IsStoredEncryptedAndReadPlain()
        ' The key is absent at first, so the default is returned and, with the last argument True,
        ' stored encrypted, as the minCrypt comparison on the next line checks.
        Assert.Equal("geheim", db.getSetting("sys_smtp_pass", "geheim", True))
        Assert.Equal(minCrypt("geheim", True), Sql(dir, "select entry from settings where ekey='sys_smtp_pass'"))
        ' An upper-case key still finds the row, and the value comes back decrypted without
        ' passing the flag again.
        Assert.Equal("geheim", db.getSetting("SYS_SMTP_PASS"))
        db.saveSetting("sys_smtp_pass", "neu")
        ' A later saveSetting without the flag still stores this key's value encrypted.
        Assert.Equal(minCrypt("neu", True), Sql(dir, "select entry from settings where ekey='sys_smtp_pass'"))
        Assert.Equal("neu", db.getSetting("sys_smtp_pass"))
    End Sub

    <Fact>
    Public Sub ExecSQL_TakesJetDateLiterals()
        Assert.True(db.execSQL("insert into tasks (taskid,repeat,start,orgstart,aufgabe,fx,state,taskstate) values('4711',0,#2024-03-15 10:15:59#,#2024-03-15#,'A','x;','warten',1);"))
        Assert.Equal(1, db.affectedRows)
        ' Both the full timestamp and the date-only literal must come back as Date values.
        Assert.Equal(New Date(2024, 3, 15, 10, 15, 59), Sql(dir, "select start from tasks where taskid='4711'"))
        Assert.Equal(New Date(2024, 3, 15), Sql(dir, "select orgstart from tasks where taskid='4711'"))
        ' A statement carrying the id of an existing task is skipped.
        Assert.True(db.execSQL("delete from tasks;", "4711"))
        Assert.Equal(0, db.affectedRows)
    End Sub

    <Fact>
    Public Sub GetDS_ReadsDatesAsDate_AndNothingForNoRows()
        Sql(dir, "insert into errors (dt,source,description) values('2024-03-15 10:15:59','t','e')")
        ' The row was inserted with source 't' but is queried with 'T', so the match relies on Jet
        ' comparing text case-insensitively.
        Dim ds = db.getDS("select dt,source from errors where source='T'")
        Assert.Equal(New Date(2024, 3, 15, 10, 15, 59), ds.Tables(0).Rows(0)("dt"))
        ' An empty result yields Nothing, not a DataSet with an empty table.
        Assert.Null(db.getDS("select dt from errors where source='none'"))
    End Sub

    <Fact>
    Public Sub GetTaskRuntimeMins_CountsMinuteBoundaries()
        ' Waiting past the minute's end keeps the minute from rolling over between reading Now and
        ' the call, which would add a second boundary.
        If Now.Second > 57 Then Threading.Thread.Sleep(3000)
        Dim t = Now
        ' orgstart lies one second before the current minute began; at 10:15:30 it is 10:14:59, so
        ' exactly one minute boundary (10:15:00) lies between it and now.
        Dim org = New Date(t.Year, t.Month, t.Day, t.Hour, t.Minute, 0).AddSeconds(-1)
        Sql(dir, "insert into tasks (taskid,orgstart) values('4712','" & org.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "')")
        Assert.Equal(1, db.getTaskRuntimeMins("4712"))
        ' A task id with no row yields -1.
        Assert.Equal(-1, db.getTaskRuntimeMins("4713"))
    End Sub
End Class
