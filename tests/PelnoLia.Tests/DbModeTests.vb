Imports System.IO
Imports System.Linq
Imports Xunit
Imports ZenvaTor
Imports Client = WelteVo.PelnoLia

' The web service with sys_soapservice_mode = db, served from its own install folder in temp: no service listens on
' sys_message_port, the web service writes straight to the database.
Public Class DbModeTests
    Implements IDisposable
    ''' <summary>
    ''' Each instance gets its own install folder under temp, and xUnit builds a new instance for
    ''' every test. So every test starts from a fresh database, and Dispose deletes the folder
    ''' again.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "pelnodb_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly web As Cassini.Server, svc As Client.PelnoLiaSvc, ops As ServerOnlyOps

    Public Sub New()
        Dim bin = AppDomain.CurrentDomain.BaseDirectory, root = Path.Combine(dir, "Soap")
        Directory.CreateDirectory(Path.Combine(root, "bin"))
        For Each f In Directory.GetFiles(bin)
            Dim n = Path.GetFileName(f)
            If n.EndsWith(".asmx") OrElse n = "web.config" Then File.Copy(f, Path.Combine(root, n))
            ' Only the service's own assemblies go to Soap/bin. Files of xUnit, the test host, any
            ' name starting with "Microsoft." and the test assembly itself stay out.
            If (n.EndsWith(".dll") OrElse n = "ZenvaTor.exe") AndAlso Not {"xunit", "testhost", "Microsoft.", "PelnoLia.Tests"}.Any(Function(s) n.StartsWith(s)) Then File.Copy(f, Path.Combine(root, "bin", n))
        Next
        Dim port = FreePort()
        ' The message port is a second free port on which nothing is started. So any row the tests
        ' find can only have been written by the web service itself in db mode.
        MakeDb(dir, $"insert into settings (ekey,entry,crypt) values('sys_message_port','{FreePort()}',0),('sys_soapservice_mode','db',0);")
        web = New Cassini.Server(port, "/", root)
        web.Start()
        svc = New Client.PelnoLiaSvc With {.Url = $"http://127.0.0.1:{port}/PelnoLiaService.asmx"}
        ops = New ServerOnlyOps With {.Url = svc.Url}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        web.Stop()
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub TasksAndReadResults_AreWrittenStraightToTheDatabase()
        Dim id = svc.LohnzettelAbfrage("123456789", 2023)
        ' Besides fx, the row must be waiting, must come from soap and must have a start time no
        ' later than now.
        Assert.Equal("start_finon_LohnzettelAbfrage;123456789;2023", Sql(dir, $"select fx from tasks where taskid='{id}' and state='warten' and quelle='soap' and start<=datetime('now','localtime');"))
        ' Parameters of the statement are bound by position.
        id = ops.SVSCockpitStart(New SVSSettings With {.USPTeilnehmer = "T1", .Jahr = 2024, .JahreskontenPDF = True,
            .KlientenListe = {New SVSKlient With {.SVNR = "1234010180", .PER_FIRMENNR = 7, .PER_PERSONENID = "P7"}}})
        Assert.Equal("warten", Sql(dir, $"select state from tasks where taskid='{id}';"))
        ' The Boolean JahreskontenPDF = True is stored as 1.
        Assert.Equal("T1|2024|1", Sql(dir, $"select USPTeilnehmer||'|'||Jahr||'|'||JahreskontenPDF from SVSTask where taskid='{id}';"))
        Assert.Equal("1234010180|7|P7", Sql(dir, $"select SVNR||'|'||PER_FIRMENNR||'|'||PER_PERSONENID from SVSTaskKlienten where taskid='{id}' and status='open';"))
        Sql(dir, "insert into jahreszusammenstellung (taskid,abgart,betrag,info) values('941','ESt',50,'x');")
        Assert.Equal("ESt", svc.getJahreszusammenstellung(941).Tables(0).Rows(0)("abgart"))
        ' Reading the Jahreszusammenstellung of task 941 also deletes its rows, which leaves the
        ' table empty.
        Assert.Equal(0L, Sql(dir, "select count(*) from jahreszusammenstellung;"))
    End Sub
End Class
