' Stand-in for the support/update server: the SOAP operations updateCheck, updateStatus and transferLogs at
' http://127.0.0.1:1335/index.php (the endpoint the programs' .exe.config files name) and, through HttpsProxy, the
' update download https://update.update-portal.example/?appid=... It answers from the request and data/support.xml;
' status reports are stored as OutDir/support/<operation>_<time>.xml, uploaded logs as OutDir/support/logs_<CustID>_<FileID>.zip.
Imports System.Net
Imports System.Xml.Linq

Public Class SupportServer
    Inherits HttpStandIn
    Private Const NS As String = "http://support.example/soap/VALNENEXGhostSupportService"
    ''' <summary>Key text the Check SQL is AES-encrypted with (the file name then ends .enc); base64 only when empty.</summary>
    Public Shared CheckKey As String = ""

    Public Sub New(Optional port As Integer = 1335)
        MyBase.New("http://127.0.0.1:" & port & "/")
    End Sub

    Protected Overrides Sub answer(ctx As HttpListenerContext)
        Dim req As XElement = XDocument.Load(ctx.Request.InputStream).Descendants().First(Function(e) e.Name.LocalName = "Body").Elements().First()
        Dim op As String = req.Name.LocalName
        Dim arg As XElement = req.Elements().First()
        Dim v As Func(Of String, String) = Function(n) CStr(arg.Elements().FirstOrDefault(Function(e) e.Name.LocalName = n))
        Dim dir As String = IO.Path.Combine(OutDir, "support")
        IO.Directory.CreateDirectory(dir)
        Dim ret As Object = True
        If op = "transferLogs" Then
            IO.File.WriteAllBytes(IO.Path.Combine(dir, "logs_" & v("CustID") & "_" & v("FileID") & ".zip"), Convert.FromBase64String(v("zipb64")))
        Else
            req.Save(IO.Path.Combine(dir, op & "_" & Now.ToString("yyyyMMddHHmmssfff") & ".xml"))
            If op = "updateCheck" Then ret = status(v)
        End If
        Dim soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Dim env As New XElement(soap + "Envelope", New XAttribute(XNamespace.Xmlns + "s", soap.NamespaceName),
            New XElement(soap + "Body", New XElement(XName.Get(op & "Response", NS), New XElement(XName.Get("return", NS), ret))))
        Dim b As Byte() = Text.Encoding.UTF8.GetBytes(env.ToString(SaveOptions.DisableFormatting))
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.OutputStream.Write(b, 0, b.Length)
    End Sub

    ''' <summary>The status for a customer: its entry in the data file, else 1 (update) while its AppVersion is below the
    ''' package's, 4 (SQL in Check) while its DBVersion is below the sql's, else 0.</summary>
    Private Function status(v As Func(Of String, String)) As XElement()
        Dim d As XElement = XDocument.Load(IO.Path.Combine(DataDir, "support.xml")).Root
        Dim pkg As XElement = d.Element("package"), sql As XElement = d.Element("sql")
        Dim c As XElement = d.Elements("customer").FirstOrDefault(Function(e) e.@email = v("eMailAdmin"))
        Dim cur As Version = Nothing
        If Not Version.TryParse(v("AppVersion"), cur) Then cur = New Version(0, 0)
        Dim code As String = If(c IsNot Nothing, c.@status, If(cur < New Version(pkg.@version), "1", If(Val(v("DBVersion")) < Val(sql.@version), "4", "0")))
        Dim file As String = pkg.@name, check As String = pkg.@version
        If code = "4" OrElse code = "5" Then
            file = sql.@file
            Dim b As Byte() = Text.Encoding.UTF8.GetBytes(crlf(sql.Value))
            If CheckKey <> "" Then
                file &= ".enc"
                Using a = System.Security.Cryptography.Aes.Create(), sha = System.Security.Cryptography.SHA256.Create()
                    a.Key = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(CheckKey))
                    b = a.IV.Concat(a.CreateEncryptor().TransformFinalBlock(b, 0, b.Length)).ToArray()
                End Using
            End If
            check = Convert.ToBase64String(b)
        End If
        Return {New XElement(XName.Get("Filename", NS), file), New XElement(XName.Get("AppVersion", NS), pkg.@version),
            New XElement(XName.Get("DBVersion", NS), sql.@version), New XElement(XName.Get("Check", NS), check), New XElement(XName.Get("Statuscode", NS), code)}
    End Function

    ''' <summary>HttpsProxy handler of the update download: the package zip when chk names its version, its name in Content-Disposition.</summary>
    Public Shared Sub Download(x As HttpsProxy.Exchange)
        Dim q = Web.HttpUtility.ParseQueryString(x.Url.Query)
        Dim pkg As XElement = XDocument.Load(IO.Path.Combine(DataDir, "support.xml")).Root.Element("package")
        If q("chk") <> pkg.@version Then
            x.Status = 404
            Return
        End If
        Dim ms As New IO.MemoryStream
        Using z As New IO.Compression.ZipArchive(ms, IO.Compression.ZipArchiveMode.Create, True)
            For Each f As XElement In pkg.Elements("file")
                Dim t As String = crlf(f.Value)
                For Each k As String In q.AllKeys
                    t = t.Replace("{" & k & "}", q(k))
                Next
                Using w As New IO.StreamWriter(z.CreateEntry(f.@name).Open())
                    w.Write(t)
                End Using
            Next
        End Using
        x.Headers("Content-Type") = "application/zip"
        x.Headers("Content-Disposition") = "attachment; filename=""" & pkg.@name & """"
        x.Body = ms.ToArray()
    End Sub

    ' The scripts are split at ";" + CRLF; the XML parser reads line ends as LF.
    Private Shared Function crlf(s As String) As String
        Return s.Replace(vbLf, vbCrLf)
    End Function
End Class
