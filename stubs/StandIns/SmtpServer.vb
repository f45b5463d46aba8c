' Stand-in for the SMTP server the programs send mail through (settings sys_smtp_server/sys_smtp_port): SMTP on
' 127.0.0.1 (port 2525 by default) that takes mail only after AUTH LOGIN or PLAIN and stores each one as
' OutDir/mail/<time>_<n>.eml.
Imports System.Net
Imports System.Net.Sockets

Public Class SmtpServer
    Inherits TcpStandIn
    Private Shared count As Integer

    Public Sub New(Optional port As Integer = 2525)
        MyBase.New(port)
    End Sub

    Protected Overrides Sub serve(c As TcpClient)
        Using c
            Try
                Dim r As New IO.StreamReader(c.GetStream(), Text.Encoding.UTF8)
                Dim w As New IO.StreamWriter(c.GetStream(), New Text.UTF8Encoding(False)) With {.AutoFlush = True, .NewLine = vbCrLf}
                Dim authed As Boolean = False, from As String = Nothing, rcpt As Integer = 0
                w.WriteLine("220 localhost SMTP stand-in")
                Do
                    Dim line As String = r.ReadLine()
                    If line Is Nothing Then Return
                    Dim cmd As String = line.Split(" "c)(0).ToUpperInvariant()
                    Select Case cmd
                        Case "EHLO"
                            w.WriteLine("250-localhost" & vbCrLf & "250-AUTH LOGIN PLAIN" & vbCrLf & "250 8BITMIME")
                        Case "HELO", "NOOP"
                            w.WriteLine("250 OK")
                        Case "AUTH"
                            Dim p As String() = line.Split(" "c)
                            Dim user As String
                            If p(1).ToUpperInvariant() = "PLAIN" Then
                                If p.Length < 3 Then w.WriteLine("334 ")
                                user = Text.Encoding.UTF8.GetString(Convert.FromBase64String(If(p.Length < 3, r.ReadLine(), p(2)))).Split(ChrW(0))(1)
                            Else
                                w.WriteLine("334 VXNlcm5hbWU6")
                                user = Text.Encoding.UTF8.GetString(Convert.FromBase64String(r.ReadLine()))
                                w.WriteLine("334 UGFzc3dvcmQ6")
                                r.ReadLine()
                            End If
                            ' Any non-empty user name authenticates. The password is ignored:
                            ' LOGIN reads it and throws it away, and PLAIN keeps only the user
                            ' name. A real SMTP server checks the credentials before it answers
                            ' 235.
                            authed = user <> ""
                            w.WriteLine(If(authed, "235 Authentication successful", "535 Authentication failed"))
                        Case "MAIL"
                            If Not authed Then
                                w.WriteLine("530 Authentication required")
                            Else
                                from = line
                                rcpt = 0
                                w.WriteLine("250 OK")
                            End If
                        Case "RCPT"
                            rcpt += If(from Is Nothing, 0, 1)
                            w.WriteLine(If(from Is Nothing, "503 MAIL first", "250 OK"))
                        Case "DATA"
                            If rcpt = 0 Then
                                w.WriteLine("503 RCPT first")
                                Continue Do
                            End If
                            w.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                            Dim mail As New Text.StringBuilder
                            Do
                                line = r.ReadLine()
                                If line Is Nothing OrElse line = "." Then Exit Do
                                mail.Append(If(line.StartsWith("."), line.Substring(1), line)).Append(vbCrLf)
                            Loop
                            Dim dir As String = IO.Path.Combine(OutDir, "mail")
                            IO.Directory.CreateDirectory(dir)
                            IO.File.WriteAllText(IO.Path.Combine(dir, Now.ToString("yyyyMMddHHmmssfff") & "_" & Threading.Interlocked.Increment(count) & ".eml"), mail.ToString())
                            from = Nothing
                            w.WriteLine("250 OK queued")
                        Case "RSET"
                            from = Nothing
                            w.WriteLine("250 OK")
                        Case "QUIT"
                            w.WriteLine("221 Bye")
                            Return
                        Case Else
                            w.WriteLine("502 Command not implemented")
                    End Select
                Loop
            Catch ex As Exception
                Console.WriteLine("SmtpServer: " & ex.Message)
            End Try
        End Using
    End Sub
End Class
