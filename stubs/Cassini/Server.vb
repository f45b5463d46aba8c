' Stand-in for the Cassini web server library, which can't be had here: it hosts an ASP.NET web root
' (PelnoLiaService.asmx) on 127.0.0.1:<port> with the framework's own System.Web.Hosting (under Mono: Mono's ASP.NET).
' Cassini.dll must lie in the web root's bin folder, where the ASP.NET application domain loads Host from.
Imports System.Net
Imports System.Web
Imports System.Web.Hosting

Namespace Cassini
    Public Class Server
        Private ReadOnly port As Integer, virtualPath As String, physicalPath As String
        Private listener As HttpListener
        Private host As Host

        Public Sub New(ByVal port As Integer, ByVal virtualPath As String, ByVal physicalPath As String)
            Me.port = port
            Me.virtualPath = virtualPath
            Me.physicalPath = IO.Path.GetFullPath(physicalPath.Replace("\", "/")).TrimEnd("/"c) & "/"
        End Sub

        Public Sub Start()
            host = CType(ApplicationHost.CreateApplicationHost(GetType(Host), virtualPath, physicalPath), Host)
            listener = New HttpListener
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            Dim th As New Threading.Thread(
                Sub()
                    Do While listener IsNot Nothing AndAlso listener.IsListening
                        Try
                            Dim ctx = listener.GetContext()
                            Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(ctx))
                        Catch ex As Exception
                        End Try
                    Loop
                End Sub)
            th.IsBackground = True
            th.Start()
        End Sub

        Public Sub [Stop]()
            If listener IsNot Nothing Then listener.Close()
            listener = Nothing
        End Sub

        Private Sub Serve(ByVal ctx As HttpListenerContext)
            Try
                Dim body As New IO.MemoryStream
                ctx.Request.InputStream.CopyTo(body)
                Dim headers As New List(Of String)
                For Each k In ctx.Request.Headers.AllKeys
                    headers.Add(k) : headers.Add(ctx.Request.Headers(k))
                Next
                Dim r = host.Process(ctx.Request.HttpMethod, ctx.Request.Url.AbsolutePath, ctx.Request.Url.Query.TrimStart("?"c), headers.ToArray(), body.ToArray(), port)
                ctx.Response.StatusCode = r.Status
                For i = 0 To r.Headers.Length - 2 Step 2
                    Select Case r.Headers(i).ToLower
                        Case "content-length", "transfer-encoding", "connection", "keep-alive", "server", "date"
                        Case "content-type" : ctx.Response.ContentType = r.Headers(i + 1)
                        Case Else : ctx.Response.AddHeader(r.Headers(i), r.Headers(i + 1))
                    End Select
                Next
                ctx.Response.ContentLength64 = r.Body.Length
                ctx.Response.OutputStream.Write(r.Body, 0, r.Body.Length)
            Catch ex As Exception
                ctx.Response.StatusCode = 500
            End Try
            ctx.Response.Close()
        End Sub
    End Class

    <Serializable>
    Public Class Response
        Public Status As Integer = 200
        Public Headers As String()
        Public Body As Byte()
    End Class

    ' Lives in the ASP.NET application domain and runs one request through HttpRuntime.
    Public Class Host
        Inherits MarshalByRefObject

        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        Public Function Process(ByVal verb As String, ByVal path As String, ByVal query As String, ByVal headers As String(), ByVal body As Byte(), ByVal port As Integer) As Response
            Dim wr As New Request(verb, path, query, headers, body, port)
            HttpRuntime.ProcessRequest(wr)
            wr.done.WaitOne()
            wr.result.Headers = wr.outHeaders.ToArray()
            wr.result.Body = wr.output.ToArray()
            Return wr.result
        End Function
    End Class

    Friend Class Request
        Inherits SimpleWorkerRequest
        Private ReadOnly verb, path As String, inHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase), body As Byte(), port As Integer
        Friend ReadOnly done As New Threading.ManualResetEvent(False), result As New Response, outHeaders As New List(Of String), output As New IO.MemoryStream

        Public Sub New(ByVal verb As String, ByVal path As String, ByVal query As String, ByVal headers As String(), ByVal body As Byte(), ByVal port As Integer)
            MyBase.New(path.TrimStart("/"c), query, Nothing)
            Me.verb = verb : Me.path = path : Me.body = body : Me.port = port
            For i = 0 To headers.Length - 2 Step 2
                inHeaders(headers(i)) = headers(i + 1)
            Next
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return verb
        End Function
        Public Overrides Function GetUriPath() As String
            Return path
        End Function
        Public Overrides Function GetRemoteAddress() As String
            ' The remote address is fixed here, while the real Cassini reports the client address
            ' of the actual connection.
            Return "127.0.0.1"
        End Function
        Public Overrides Function GetLocalPort() As Integer
            Return port
        End Function
        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            Dim v As String = Nothing
            inHeaders.TryGetValue(GetKnownRequestHeaderName(index), v)
            Return v
        End Function
        Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
            Dim v As String = Nothing
            inHeaders.TryGetValue(name, v)
            Return v
        End Function
        Public Overrides Function GetUnknownRequestHeaders() As String()()
            Return inHeaders.Where(Function(h) GetKnownRequestHeaderIndex(h.Key) < 0).Select(Function(h) New String() {h.Key, h.Value}).ToArray()
        End Function
        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return body
        End Function
        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function
        Public Overrides Function GetTotalEntityBodyLength() As Integer
            Return body.Length
        End Function
        Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
            result.Status = statusCode
        End Sub
        Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
            outHeaders.Add(GetKnownResponseHeaderName(index)) : outHeaders.Add(value)
        End Sub
        Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
            outHeaders.Add(name) : outHeaders.Add(value)
        End Sub
        Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
            output.Write(data, 0, length)
        End Sub
        ''' <summary>
        ''' The stub sends nothing on a flush. The whole response is kept in memory and sent in one
        ''' piece once the request ends, whereas the real Cassini writes buffered headers and body
        ''' to the connection on each flush.
        ''' </summary>
        Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
        End Sub
        Public Overrides Sub EndOfRequest()
            done.Set()
        End Sub
    End Class
End Namespace
