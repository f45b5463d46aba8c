' Starts the stand-ins for the outside servers on this machine (README: "Stand-ins"). Each server is a class with
' Start/Stop, so tests can start the ones they need in-process. Files the stand-ins receive go to the folder in
' the first argument (default: ./standins-out).
Public Module Main
    Public OutDir As String
    Public DataDir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")

    Sub Main(ByVal args() As String)
        OutDir = IO.Path.GetFullPath(If(args.Length > 0, args(0), "standins-out"))
        IO.Directory.CreateDirectory(OutDir)
        Call New HttpsProxy().Start()
        Call New SmtpServer().Start()
        Call New SupportServer().Start()
        Call New NtcsServer().Start()
        Call New FinOnWebService().Start()
        Console.WriteLine("stand-ins running; files go to " & OutDir)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
