' What the stand-ins share: Start/Stop and the accept loop on a background thread that hands each HTTP request
' (HttpStandIn) or TCP connection (TcpStandIn) to the server's own answer/serve.
Imports System.Net
Imports System.Net.Sockets

Public MustInherit Class HttpStandIn
    Private ReadOnly listener As New HttpListener

    Protected Sub New(ParamArray prefixes() As String)
        For Each p In prefixes
            listener.Prefixes.Add(p)
        Next
    End Sub

    Public Sub Start()
        listener.Start()
        Dim t As New Threading.Thread(AddressOf acceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        listener.Stop()
    End Sub

    Protected MustOverride Sub answer(ctx As HttpListenerContext)

    Private Sub acceptLoop()
        Try
            Do
                Dim ctx As HttpListenerContext = listener.GetContext()
                Try
                    answer(ctx)
                Catch ex As Exception
                    Console.WriteLine(Me.GetType().Name & ": " & ex.Message)
                    ctx.Response.StatusCode = 500
                End Try
                ctx.Response.Close()
            Loop
        Catch ex As Exception ' the listener was stopped
        End Try
    End Sub
End Class

Public MustInherit Class TcpStandIn
    Private ReadOnly listener As TcpListener

    Protected Sub New(port As Integer)
        listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    Public Sub Start()
        listener.Start()
        Dim t As New Threading.Thread(AddressOf acceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        listener.Stop()
    End Sub

    Protected MustOverride Sub serve(c As TcpClient)

    Private Sub acceptLoop()
        Try
            Do
                Dim c As TcpClient = listener.AcceptTcpClient()
                Threading.ThreadPool.QueueUserWorkItem(Sub() serve(c))
            Loop
        Catch ex As Exception ' the listener was stopped
        End Try
    End Sub
End Class
