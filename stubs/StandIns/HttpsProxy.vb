' Stand-in for the outside https hosts the programs fetch pages from (update download, tax-office portal): an
' HTTP proxy on 127.0.0.1 that sys_internet_proxy/sys_internet_proxy_ssl point at. It answers CONNECT host:443 by
' ending TLS with that host's certificate from certs/ (made by certs.sh, issued by a local CA that Mono trusts) and
' serves each host's pages through its handler in Handlers; plain absolute-URL http requests are served the same way.
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates

Public Class HttpsProxy
    Inherits TcpStandIn
    ''' <summary>One request to a served host; its handler sets Status, Headers and Body of the reply.</summary>
    Public Class Exchange
        Public Method As String, Url As Uri, RequestHeaders As New WebHeaderCollection, RequestBody As Byte() = {}
        Public Status As Integer = 200, Headers As New WebHeaderCollection, Body As Byte() = {}
    End Class

    Public Shared Handlers As New Dictionary(Of String, Action(Of Exchange))(StringComparer.OrdinalIgnoreCase) From {
        {"update.update-portal.example", AddressOf SupportServer.Download}, {FinOnPortal.Host, AddressOf FinOnPortal.Serve}}
    Public Shared CertDir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "certs")

    Public Sub New(Optional port As Integer = 3128)
        MyBase.New(port)
    End Sub

    Protected Overrides Sub serve(c As TcpClient)
        Using c
            Try
                Dim s As IO.Stream = c.GetStream()
                Dim host As String = Nothing
                Do
                    Dim x As Exchange = readRequest(s, host)
                    If x Is Nothing Then Return
                    Dim handler As Action(Of Exchange) = Nothing
                    If Not Handlers.TryGetValue(x.Url.Host, handler) Then
                        x.Status = 502
                    ElseIf x.Method = "CONNECT" Then
                        write(s, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                        Dim ssl As New SslStream(s)
                        ssl.AuthenticateAsServer(New X509Certificate2(IO.Path.Combine(CertDir, x.Url.Host & ".pfx"), ""), False, System.Security.Authentication.SslProtocols.Tls12, False)
                        s = ssl
                        host = x.Url.Host
                        Continue Do
                    Else
                        handler(x)
                    End If
                    x.Headers("Content-Length") = x.Body.Length
                    x.Headers("Connection") = "close"
                    write(s, "HTTP/1.1 " & x.Status & " " & CType(x.Status, HttpStatusCode).ToString() & vbCrLf & x.Headers.ToString())
                    s.Write(x.Body, 0, x.Body.Length)
                    s.Flush()
                    Return
                Loop
            Catch ex As Exception
                Console.WriteLine("HttpsProxy: " & ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>Reads one request; inside a tunnel (host set) the target is a path on that host.</summary>
    Private Function readRequest(s As IO.Stream, host As String) As Exchange
        Dim line As String = readLine(s)
        If line = "" Then Return Nothing
        Dim p As String() = line.Split(" "c)
        Dim x As New Exchange With {.Method = p(0)}
        x.Url = New Uri(If(x.Method = "CONNECT", "https://" & p(1), If(host Is Nothing, p(1), "https://" & host & p(1))))
        Do
            line = readLine(s)
            If line = "" Then Exit Do
            Dim i As Integer = line.IndexOf(":"c)
            x.RequestHeaders.Add(line.Substring(0, i), line.Substring(i + 1).Trim())
        Loop
        If x.RequestHeaders("Expect") = "100-continue" Then write(s, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
        Dim body As New IO.MemoryStream
        If x.RequestHeaders("Transfer-Encoding") = "chunked" Then
            Do
                Dim n As Integer = Convert.ToInt32(readLine(s).Split(";"c)(0), 16)
                readBytes(s, n, body)
                readLine(s)
                If n = 0 Then Exit Do
            Loop
        Else
            readBytes(s, Val(x.RequestHeaders("Content-Length")), body)
        End If
        x.RequestBody = body.ToArray()
        Return x
    End Function

    Private Shared Function readLine(s As IO.Stream) As String
        Dim b As New List(Of Byte)
        Do
            Dim c As Integer = s.ReadByte()
            If c < 0 OrElse c = 10 Then Exit Do
            If c <> 13 Then b.Add(c)
        Loop
        Return Text.Encoding.UTF8.GetString(b.ToArray())
    End Function

    Private Shared Sub readBytes(s As IO.Stream, n As Integer, into As IO.Stream)
        Dim buf(8191) As Byte
        Do While n > 0
            Dim r As Integer = s.Read(buf, 0, Math.Min(n, buf.Length))
            If r <= 0 Then Exit Do
            into.Write(buf, 0, r)
            n -= r
        Loop
    End Sub

    Private Shared Sub write(s As IO.Stream, t As String)
        Dim b As Byte() = Text.Encoding.UTF8.GetBytes(t)
        s.Write(b, 0, b.Length)
    End Sub
End Class
