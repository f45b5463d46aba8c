' Stand-in for the company-register service https://daten.compass.at (Firmencompass.vb, Compass.vb), served through
' HttpsProxy: AuthenticationServer/CreateSession (3-character status + URL of the target; 501 missing values, 505 wrong
' login, an account's own status such as 502), a session cookie, the monitoring list per account (ListEntries, AddEntry,
' RemoveEntry, FlushEntries; kept in memory), GetStatus, GetChanges for a period, the person and firm reports and the
' extract GetFBAuszug (signiert: a PDF, htmlhist: HTML), all made from data/compass.xml and the request.
Imports System.Xml.Linq

Public Class CompassServer
    Private Shared ReadOnly sessions As New Dictionary(Of String, String) ' session -> user name
    Private Shared ReadOnly lists As New Dictionary(Of String, List(Of String)) ' user name -> monitored register numbers
    Private Shared ReadOnly lk As New Object

    ''' <summary>Forgets sessions and monitoring lists; the next request starts from the data file again.</summary>
    Public Shared Sub Reset()
        SyncLock lk
            sessions.Clear()
            lists.Clear()
        End SyncLock
    End Sub

    Public Shared Sub Serve(x As HttpsProxy.Exchange)
        SyncLock lk
            answer(x)
        End SyncLock
    End Sub

    Private Shared Sub answer(x As HttpsProxy.Exchange)
        Dim d As XElement = XDocument.Load(IO.Path.Combine(DataDir, "compass.xml")).Root
        Dim q = Web.HttpUtility.ParseQueryString(x.Url.Query)
        q.Add(Web.HttpUtility.ParseQueryString(Text.Encoding.UTF8.GetString(x.RequestBody)))
        Dim path As String = x.Url.AbsolutePath.TrimEnd("/"c)
        Dim op As String = path.Substring(path.LastIndexOf("/"c) + 1)
        Dim f As XElement = d.Elements("datei").FirstOrDefault(Function(e) e.@pfad = "/" & path.TrimStart("/"c))
        If f IsNot Nothing Then
            reply(x, f.Value, f.@typ)
            Return
        End If
        If op = "CreateSession" Then
            Dim a As XElement = d.Elements("account").FirstOrDefault(Function(e) e.@username = q("username"))
            Dim code As String = If(q("username") = "" OrElse q("password") = "" OrElse q("PageID") = "", "501", If(a Is Nothing OrElse a.@password <> q("password"), "505", If(a.@status, "200")))
            If code = "200" Then
                Dim sid As String = Guid.NewGuid().ToString("N")
                sessions(sid) = a.@username
                x.Headers("Set-Cookie") = "CompassSession=" & sid & "; Path=/"
                reply(x, "200https://daten.compass.at" & q("target"), "text/plain")
            Else
                reply(x, code & "https://daten.compass.at/AuthenticationServer/Error?code=" & code, "text/plain")
            End If
            Return
        End If
        Dim m = Text.RegularExpressions.Regex.Match(x.RequestHeaders("Cookie") & "", "CompassSession=(\w+)")
        Dim user As String = Nothing
        If Not m.Success OrElse Not sessions.TryGetValue(m.Groups(1).Value, user) Then
            x.Status = 403
            reply(x, "<html><body>Keine gültige Sitzung</body></html>", "text/html")
            Return
        End If
        If q("AuthenticationFilter.Logout") = "1" Then
            sessions.Remove(m.Groups(1).Value)
            reply(x, "<html><body>Abgemeldet</body></html>", "text/html")
            Return
        End If
        If Not lists.ContainsKey(user) Then lists(user) = d.Elements("account").First(Function(e) e.@username = user).Elements("entry").Select(Function(e) e.@fbnum).ToList()
        Dim list As List(Of String) = lists(user)
        Dim firm As XElement = d.Elements("firma").FirstOrDefault(Function(e) num(e.@fbnum) = num(q("fbnum")) OrElse e.@onr = q("onr"))
        Dim res As XElement
        Select Case op
            Case "compassXMLmonitoring", "compassXMLfirmenbuch"
                res = New XElement(op, New XAttribute("status", "OK"), New XAttribute("user", user))
            Case "ListEntries", "FlushEntries"
                If op = "FlushEntries" Then list.Clear()
                res = New XElement("EntryList", list.Select(Function(n) New XElement("Entry", New XAttribute("fbnum", n))))
            Case "AddEntry", "RemoveEntry"
                Dim n As String = If(firm?.@fbnum, q("fbnum"))
                Dim st As String = If(firm Is Nothing, "UNKNOWN", If(op = "AddEntry", If(list.Contains(n), "EXISTS", "OK"), If(list.Remove(n), "OK", "NOTFOUND")))
                If op = "AddEntry" AndAlso st = "OK" Then list.Add(n)
                res = New XElement(op & "Status", New XElement("Entry", New XAttribute("fbnum", n), New XAttribute("status", st)))
            Case "GetStatus"
                Dim dt As String = If(q("date"), Today.ToString("yyyyMMdd"))
                res = New XElement("compassXMLmonitoring", New XElement("status", New XAttribute("date", dt), New XAttribute("status", If(dt <= Today.ToString("yyyyMMdd"), "OK", "NO"))))
            Case "GetChanges"
                Dim days = From a In d.Elements("firma").Where(Function(e) list.Contains(e.@fbnum)).Elements("aenderungen")
                           Let dt = day(a) Where dt >= q("von") AndAlso dt <= q("bis") Group a By dt Into g = Group Order By dt
                res = export(days.Select(Function(t) New XElement("tagesaenderungen", New XAttribute("datum", t.dt), t.g.Select(Function(a) New XElement("firma",
                          New XAttribute("fbnum", a.Parent.@fbnum), New XElement("name", a.Parent.@name), New XElement("aenderungen", a.Elements()))))))
            Case "Search"
                Dim p As XElement = d.Elements("person").FirstOrDefault(Function(e) e.@onr = q("onr"))
                If path.Contains("personenreport") And p IsNot Nothing Then
                    res = export(New XElement("person", fields(p, "name,vorname,nachname,titel,geburt"), New XElement("adresse", fields(p, "strasse,plz,ort"))))
                ElseIf path.Contains("firmenreport") And firm IsNot Nothing Then
                    res = export(New XElement("firma", fields(firm, "name,fbnum,gericht"), New XElement("sitzadresse", fields(firm, "strasse,plz,ort"))))
                Else
                    res = New XElement("compass-export", New XElement("compasserror", New XAttribute("code", "404"), "Kein Eintrag zu " & q("onr")))
                End If
            Case "GetFBAuszug"
                If firm Is Nothing Then
                    res = New XElement("compass-export", New XElement("compasserror", New XAttribute("code", "404"), "FN " & q("fbnum") & " nicht gefunden"))
                ElseIf q("format") = "signiert" Then
                    Dim stichtag As Date = Date.ParseExact(q("stichtag"), "yyyy-MM-dd", Nothing)
                    Dim tmp As String = IO.Path.GetTempFileName()
                    Call New ZenvaTor.PDF().ConvertHtmlToFile(auszug(firm, stichtag, "<html><body>"), "", tmp)
                    x.Headers("Content-Type") = "application/pdf"
                    x.Body = IO.File.ReadAllBytes(tmp)
                    IO.File.Delete(tmp)
                    Return
                Else
                    reply(x, auszug(firm, Today, "<html><head><link rel=""stylesheet"" type=""text/css"" href=""/css/auszug.css""></head><body>"), "text/html")
                    Return
                End If
            Case Else
                x.Status = 404
                reply(x, "<html><body>Unbekannte Abfrage</body></html>", "text/html")
                Return
        End Select
        reply(x, res.ToString(SaveOptions.DisableFormatting), "text/xml")
    End Sub

    ' The extract as HTML: the firm's entry on the key date and its entries (changes) up to it.
    Private Shared Function auszug(firm As XElement, stichtag As Date, head As String) As String
        Return head & "<h1>Firmenbuchauszug FN " & firm.@fbnum & " zum " & stichtag.ToString("dd.MM.yyyy") & "</h1><p>" & firm.@name & "<br>" & firm.@strasse & ", " &
               firm.@plz & " " & firm.@ort & "<br>" & firm.@gericht & "</p>" & String.Concat(From a In firm.Elements("aenderungen") Where day(a) <= stichtag.ToString("yyyyMMdd")
                   Order By day(a) Select "<p><b>" & Date.ParseExact(day(a), "yyyyMMdd", Nothing).ToString("dd.MM.yyyy") & "</b><br>" &
                                          String.Join("<br>", a.Elements().Select(Function(e) e.Name.LocalName & ": " & e.Value)) & "</p>") & "</body></html>"
    End Function

    ' The attributes named as elements.
    Private Shared Function fields(src As XElement, names As String) As IEnumerable(Of XElement)
        Return names.Split(","c).Select(Function(n) New XElement(n, src.Attribute(n).Value)).ToList()
    End Function

    Private Shared Function export(body As Object) As XElement
        Return New XElement("compass-export", New XElement("body", body))
    End Function

    Private Shared Function day(a As XElement) As String
        Return Today.AddDays(-CInt(a.@vorTagen)).ToString("yyyyMMdd")
    End Function

    Private Shared Function num(s As String) As String
        Return Val(New String(If(s, "").Where(AddressOf Char.IsDigit).ToArray())).ToString()
    End Function

    Private Shared Sub reply(x As HttpsProxy.Exchange, body As String, type As String)
        x.Headers("Content-Type") = type & "; charset=utf-8"
        x.Body = Text.Encoding.UTF8.GetBytes(body)
    End Sub
End Class
