' Sends one mail over SMTP. The constructor sets process-wide TLS options, builds an SmtpClient
' and credentials from the sys_smtp_* globals, and creates an empty MailMessage. The caller then
' fills the public address, subject and body fields and may call addAttachment. send parses the
' addresses into Message, transmits it, logs the outcome and disposes Message on every path, so an
' instance can send at most once.
Imports System.Net.Mail

Public Class eMail

    Public Client As SmtpClient
    Public Message As MailMessage
    Public mail_from As String
    Public mail_to As String
    Public mail_subject As String
    Public mail_body As String
    Dim data As Attachment
    ''' <summary>
    ''' Returns True only after Client.Send succeeds; every False path has already logged its reason
    ''' and disposed Message.
    ''' </summary>
    Public Function send() As Boolean

        ' This check fails before any address is parsed, and only Message is disposed here, not
        ' Client.
        If isvalidSetting(sys_smtp_user) = False Then
            doLogErr("SMTP User und/oder Passwort nicht ausgefüllt!", "", False, "Debug")
            Message.Dispose()
            Return False
        End If

        Try
            If InStr(mail_from, "<") > 0 Then
                Dim lp = Split(Replace(mail_from, ">", ""), "<")
                Message.From = New MailAddress(lp(1), lp(0))
            Else
                Message.From = New MailAddress(mail_from)
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "", False, "Debug")
            doLogErr("Fehlerhaftes Format der Absenderadresse: {" & mail_from & "}", "", False, "Debug")
            Message.Dispose()
            Return False
        End Try

        ' tr is declared outside the Try so the catch can log the exact recipient entry that
        ' MailAddress rejected.
        Dim tr = ""
        ' Commas, pipes and semicolons all count as separators, and every space is removed, so
        ' display names lose their spaces. A trailing separator yields an empty entry, which
        ' MailAddress rejects, and that fails the whole send.
        Dim xa = mail_to.Replace(",", ";").Replace("|", ";").Replace(" ", "")

        Try
            For Each tr In Split(xa, ";")
                If InStr(tr, "<") > 0 Then
                    Dim lp = Split(Replace(tr, ">", ""), "<")
                    Message.To.Add(New MailAddress(lp(1), lp(0)))
                Else
                    Message.To.Add(New MailAddress(tr))
                End If

            Next


        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "", False, "Debug")
            doLogErr("Fehlerhaftes Format der Empfängeradresse: {" & tr & "}", "", False, "Debug")
            Message.Dispose()
            Return False
        End Try

        Try
            Message.Subject = mail_subject
            Message.Body = mail_body
            ' Both Message and Client are disposed on success and in both catches, which ends the
            ' instance's use after this call.
            Client.Send(Message)
            Message.Dispose()
            Client.Dispose()
            doLogDbg("Mail erfolgreich versendet an " & xa & ".", "", "Debug", False)
            Return True
        Catch ex As SmtpException
            doLogErr("Exception:" & ex.Message, "", False, "Debug")
            ' The SmtpException message alone is often generic, so a non-empty inner message is
            ' logged on a separate line.
            If ex.InnerException IsNot Nothing AndAlso ex.InnerException.Message <> "" Then doLogErr("iException:" & ex.InnerException.Message, "", False, "Debug")
            Message.Dispose()
            Client.Dispose()
            Return False
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "", False, "Debug")
            If ex.InnerException IsNot Nothing AndAlso ex.InnerException.Message <> "" Then doLogErr("iException:" & ex.InnerException.Message, "", False, "Debug")
            Message.Dispose()
            Client.Dispose()
            Return False

        End Try


    End Function
    Public Sub addAttachment(ByVal file As String)
        ' Every file is attached as application/octet-stream. The Attachment is added to Message,
        ' so it is released when send disposes Message.
        data = New Attachment(file, System.Net.Mime.MediaTypeNames.Application.Octet.ToString())
        Message.Attachments.Add(data)
    End Sub
    Sub New()
        ' These ServicePointManager settings are process-wide and restrict later connections to
        ' TLS 1.2, not just this client.
        Net.ServicePointManager.Expect100Continue = True
        'Security Protocol type
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        Client = New SmtpClient(sys_smtp_server, sys_smtp_port)
        Client.EnableSsl = CBool(sys_smtp_ssl)

        If isvalidSetting(sys_smtp_user) = True Then
            Client.UseDefaultCredentials = False
            Dim un As New System.Net.NetworkCredential


            ' A value of the form "user;domain" is split into UserName and Domain. The same
            ' sys_smtp_pass is used in both branches.
            If InStr(sys_smtp_user, ";") > 0 Then
                Dim lp = Split(sys_smtp_user, ";")
                un.Password = sys_smtp_pass
                un.UserName = lp(0)
                un.Domain = lp(1)
            Else
                un.Password = sys_smtp_pass
                un.UserName = sys_smtp_user
            End If
            Client.Credentials = un
        End If
        Message = New MailMessage

    End Sub
End Class
