' Stand-in for the tax office's web services at http://127.0.0.1:1336/fon/ws/session and /fon/ws/databox (the
' addresses in ZenvaTor.exe.config): SOAP 1.1 as ZenvaTor's clients FinOn_Session and FinOn_Databox send it. login checks
' the web-service user and PIN of data/finon.xml and hands out a session id; getDatabox lists the teilnehmer's
' databox entries delivered in the asked period (and of the asked kind); getDataboxEntry hands out the entry's file as
' base64, made at request time by FinOnFiles. Wrong credentials or an unknown session answer a non-zero rc.
Imports System.Net
Imports System.Xml.Linq

Public Class FinOnWebService
    Inherits HttpStandIn
    Private Shared ReadOnly SOAP As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Shared ReadOnly NS_SESSION As XNamespace = "https://finanzonline.bmf.gv.at/fon/ws/session"
    Private Shared ReadOnly NS_DATABOX As XNamespace = "https://finanzonline.bmf.gv.at/fon/ws/databox"
    Private ReadOnly sessions As New Dictionary(Of String, String) ' id -> tid|benid
    Private ReadOnly Property d As XElement ' the portal's data: read marks stay in memory until FinOnPortal.Reset
        Get
            Return FinOnPortal.Current
        End Get
    End Property

    Public Sub New(Optional port As Integer = 1336)
        MyBase.New("http://127.0.0.1:" & port & "/fon/ws/")
    End Sub

    Protected Overrides Sub answer(ctx As HttpListenerContext)
        Dim req As XElement = XDocument.Load(ctx.Request.InputStream).Root.Element(SOAP + "Body").Elements().First()
        Dim ns As XNamespace = req.Name.Namespace
        Dim v As Func(Of String, String) = Function(n) CStr(req.Element(ns + n))
        Dim rc As Integer = 0, msg As String = "", out As New List(Of XElement)
        Dim op As String = req.Name.LocalName.Replace("Request", "")
        Dim sess As String = Nothing
        If op <> "login" AndAlso Not sessions.TryGetValue(If(v("id"), ""), sess) OrElse sess IsNot Nothing AndAlso sess <> v("tid") & "|" & v("benid") Then
            rc = -1 : msg = "Die Session ID ist ungültig oder abgelaufen."
        Else
            Select Case op
                Case "login"
                    Dim u As XElement = d.Elements("teilnehmer").Where(Function(p) p.@tid = v("tid")).Elements("benutzerws").FirstOrDefault(Function(x) x.@benid = v("benid") AndAlso x.@pin = v("pin"))
                    If u Is Nothing Then
                        rc = -4 : msg = "Die Benutzeridentifikation oder der PIN ist ungültig."
                    Else
                        Dim id As String = Guid.NewGuid().ToString("N")
                        sessions(id) = v("tid") & "|" & v("benid")
                        out.Add(New XElement(ns + "id", id))
                    End If
                Case "logout"
                    sessions.Remove(v("id"))
                Case "getDatabox"
                    Dim von As Date = CDate(v("ts_zust_von")), bis As Date = CDate(v("ts_zust_bis"))
                    For Each e In FinOnFiles.Entries(d, v("tid")).Where(Function(x) (v("erltyp") = "" OrElse x.@erltyp = v("erltyp")) AndAlso FinOnFiles.Zust(x) >= von AndAlso FinOnFiles.Zust(x) <= bis)
                        out.Add(New XElement(ns + "result", From f In {"stnr", "name", "anbringen", "zrvon", "zrbis", "datbesch", "erltyp", "fileart", "ts_zust", "applkey", "filebez", "status"}
                                                            Select New XElement(ns + f, FinOnFiles.Field(e, f))))
                    Next
                Case "getDataboxEntry"
                    Dim e As XElement = FinOnFiles.Entries(d, v("tid")).FirstOrDefault(Function(x) x.@applkey = v("applkey"))
                    If e Is Nothing Then
                        rc = -2 : msg = "Der Eintrag wurde nicht gefunden."
                    Else
                        out.Add(New XElement(ns + "result", Convert.ToBase64String(FinOnFiles.Content(e))))
                        e.@status = "1"
                    End If
            End Select
        End If
        Dim resp As New XElement(ns + (op & "Response"))
        If op = "login" Then resp.Add(out, New XElement(ns + "rc", rc), New XElement(ns + "msg", msg)) Else resp.Add(New XElement(ns + "rc", rc), New XElement(ns + "msg", msg), out)
        Dim b As Byte() = Text.Encoding.UTF8.GetBytes(New XElement(SOAP + "Envelope", New XElement(SOAP + "Body", resp)).ToString(SaveOptions.DisableFormatting))
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.OutputStream.Write(b, 0, b.Length)
    End Sub
End Class
