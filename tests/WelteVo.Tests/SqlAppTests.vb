Imports System.IO
Imports WelteVo
Imports Xunit
Imports ZenvaTor

' The GUI tests share basix.dbGHOST and the database of the program folder with these: the classes run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' WelteVo's sqlApp through the Jet stand-in, each test on its own database made from the shipped schema. ZenvaTor is not
' running, so every write takes the direct path.
Public Class SqlAppTests
    Implements IDisposable
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "wsqlapp" & Guid.NewGuid.ToString("N"))
    Private ReadOnly db As New sqlApp, prev As sqlApp = basix.dbGHOST

    Public Sub New()
        Directory.CreateDirectory(dir)
        MakeDb(dir)
        If system_crypt_key = "" Then system_crypt_key = "TestKey4711"
        ' The stand-in compiled into WelteVo (the type's name alone is ambiguous here).
        db.sqlBMDGHOST = Activator.CreateInstance(GetType(sqlApp).GetField("sqlBMDGHOST").FieldType, "Data Source=" & dir & "\bmdghost.gdb;Provider=Microsoft.Jet.OLEDB.4.0")
        db.sqlBMDGHOST.Open()
        basix.dbGHOST = db
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        basix.dbGHOST = prev
        db.disconnect()
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub ConnectSQLL_OpensTheDatabaseOfTheAppFolder()
        Dim gdb = Path.Combine(getAppPath(), "bmdghost.gdb"), made = Not File.Exists(gdb), app As New sqlApp
        If made Then MakeDb(getAppPath())
        Try
            Assert.True(app.connectSQLL())
            Assert.StartsWith("Data Source=" & getAppPath() & "\bmdghost.gdb;", app.connectionString)
            app.disconnect()
        Finally
            If made Then Array.ForEach(Directory.GetFiles(getAppPath(), "bmdghost.gdb*"), AddressOf File.Delete)
        End Try
    End Sub

    <Fact>
    Public Sub GetSetting_StoresAMissingKeyEncryptedAndReadsItPlain()
        Assert.Equal("geheim", db.getSetting("sys_smtp_pass", "geheim", True))
        Assert.Equal(minCrypt("geheim", True), Sql(dir, "select entry from settings where ekey='sys_smtp_pass' and crypt"))
        Assert.Equal("geheim", db.getSetting("SYS_SMTP_PASS"))
        Sql(dir, "insert into settings (ekey,entry,crypt) values('sys_export_delim',' ; ',0)")
        Assert.Equal(";", db.getSetting("sys_export_delim", ","))
    End Sub

    <Fact>
    Public Sub AddTask_InsertsANewTask()
        Dim items() As Object = {"warten", 24, New Date(2024, 3, 15, 10, 0, 0), "Task 'A'", "neu"}
        Dim id = db.addTask(items, "start_edikte")
        Assert.Equal("24|2024-03-15 10:00:00|2024-03-15 10:00:00|Task 'A'|neu|start_edikte|warten|1|0|0",
                     Sql(dir, $"select repeat||'|'||start||'|'||orgstart||'|'||aufgabe||'|'||ausgabe||'|'||fx||'|'||state||'|'||taskstate||'|'||errorcode||'|'||progress from tasks where taskid='{id}'"))
    End Sub

    <Fact>
    Public Sub ExecSQL_CommitsADirectWrite()
        db.execSQL("insert into errors (dt,source,description) values(#2024-03-15 10:15:59#,'WelteVo','it''s');")
        Assert.Equal(New Date(2024, 3, 15, 10, 15, 59), Sql(dir, "select dt from errors where source='WelteVo' and description='it''s'"))
    End Sub
End Class
