Imports System.IO
Imports Xunit

' Base of the portal job tests: a database from the schema in a temp folder, the HTTPS proxy (serving the portal
' stand-ins), the accounting-server and SMTP stand-ins on free ports, and the settings pointing at them as in a run.
' A job is run from its handler, as the dispatcher would call it behind the licence gate.
Public MustInherit Class Portal
    Implements IDisposable
    Protected ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "portal" & Guid.NewGuid.ToString("N"))
    Protected ReadOnly servers As New List(Of Object) ' proxy, SMTP, accounting server
    Protected ReadOnly ntcsPort As Integer = FreePort()

    ''' <summary>settings: further "name|value" pairs.</summary>
    Protected Sub New(ParamArray settings() As String)
        Directory.CreateDirectory(dir)
        Directory.CreateDirectory(Path.Combine(getAppPath(), "temp"))
        StandIns.Main.OutDir = dir
        StandIns.FinOnPortal.Reset()
        MakeDb(dir)
        system_crypt_key = "TestKey4711"
        dbGHOST = New sqlApp With {.connectionString = "Data Source=" & dir & "\bmdghost.gdb;Provider=Microsoft.Jet.OLEDB.4.0"}
        Dim proxy = FreePort(), smtp = FreePort()
        servers.AddRange({New StandIns.HttpsProxy(proxy), New StandIns.SmtpServer(smtp), New StandIns.NtcsServer(ntcsPort)})
        For Each s In servers : s.Start() : Next
        For Each s In {"sys_email_absender|Ghost <ghost@example.org>", "sys_smtp_user|ghost", "sys_smtp_pass|pw", "sys_smtp_server|127.0.0.1",
                "sys_smtp_port|" & smtp, "sys_update_notifyadmin|admin@example.org", "sys_internet_proxy_ssl|127.0.0.1:" & proxy,
                "sys_NTCS_SOAP_Service|127.0.0.1:" & ntcsPort, "NTCS_Benutzer|ghost", "NTCS_Kennwort|Ghost-2024", "zu_databox_rueckfall_email|kanzlei@example.org", "sys_Anlage_Aufgabe|ja",
                "finon_Autoverbuchen_Verzeichnis|" & Directory.CreateDirectory(Path.Combine(dir, "avb")).FullName, "finon_valnenex5_verzeichnis|" & Path.Combine(dir, "bmd5")}.Concat(settings)
            dbGHOST.saveSetting(Split(s, "|")(0), Split(s, "|")(1))
        Next
        Assert.True(dbGHOST.getMainSettings())
        NTCS = New BMDNTCSSOAP.IBMDSOAPGhostservice With {.Url = "http://127.0.0.1:" & ntcsPort & "/soap/IBMDSOAPGhost"}
        GhostLic = New GhostLicenceInfo
        Assert.True(ConnectNTCS(False)) ' as the service's start does: version and licences (all refused)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each s In servers : s.Stop() : Next
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>A waiting task with this fx, as the web service or admin program queues it; its id.</summary>
    Protected Function NewTask(fx As String) As String
        Return add2TaskList({"warten", 0, Now, "Portal", ""}, fx)
    End Function

    Protected Function TaskValue(id As String, column As String) As Object
        Return Sql(dir, "select " & column & " from tasks where taskid=?", id)
    End Function

    ''' <summary>The power of attorney the Vollmachtsspiegel job would have stored for a tax number (9 digits).</summary>
    Protected Sub Vm(stnr As String, firma As Integer, Optional geld As String = "J")
        Sql(dir, "insert into vollmachtsspiegel (dst,fastnr,vname,p90,steuer,zustell,geld,firma) values(?,?,?,'J','J','J',?,?)",
            stnr.Substring(0, 2), stnr.Substring(0, 2) & " " & stnr.Substring(2, 3) & "/" & stnr.Substring(5), "Klient " & stnr, geld, firma)
    End Sub

    ''' <summary>The text of a PDF's pages.</summary>
    Protected Shared Function PdfText(file As String) As String
        Using pdf = UglyToad.PdfPig.PdfDocument.Open(file)
            Return String.Concat(pdf.GetPages().Select(Function(p) p.Text))
        End Using
    End Function

    ''' <summary>Files the stand-ins stored under OutDir/sub matching pattern.</summary>
    Protected Function Stored(subDir As String, pattern As String) As String()
        Dim d = Path.Combine(dir, subDir)
        Return If(Directory.Exists(d), Directory.GetFiles(d, pattern), {})
    End Function
End Class
