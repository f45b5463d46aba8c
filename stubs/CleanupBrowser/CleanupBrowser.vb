' Stand-in for cleanupbrowser.exe of the browser helpers' tooling (SVSCockpit.CleanUpBrowsers runs it from the install
' folder with the browser folder as argument): ends the processes still running a program from that folder, names
' them on stdout and exits 1; exits 0 when nothing is to clean. The helper stand-ins start no browser, so that is the
' usual case.
Module CleanupBrowser
    Function Main(args As String()) As Integer
        Dim folder As String = IO.Path.GetFullPath(If(args.Length > 0, args(0), "WebBrowser")).TrimEnd("/"c) & "/"
        Dim ended As Integer
        For Each p In Process.GetProcesses()
            Try
                Dim exe As String = IO.File.ReadAllText($"/proc/{p.Id}/cmdline").Split(ChrW(0)).FirstOrDefault(Function(a) a.StartsWith(folder))
                If exe IsNot Nothing Then
                    p.Kill()
                    Console.WriteLine($"{p.Id} {exe} beendet")
                    ended += 1
                End If
            Catch ex As Exception ' gone meanwhile or not readable
            End Try
        Next
        Return If(ended = 0, 0, 1)
    End Function
End Module
