' Stand-in for the tax-office portal host (FinOn.vb's finon_base_url), served through HttpsProxy. Pages: the login page
' (forms loginForm and loginUIDForm), the start page, logout, the tax account konto.do (form kontoCommand: bookings and
' balance for a period, the year summary, payment plan and arrears) and the transfer application ueb/ueb.do. Users,
' PINs and accounts come from data/finon.xml; a session is its reqkey, every POST must carry its _csrf. A wrong PIN
' answers the portal's alert (three in a row lock the user); a transfer books the amount from the one account to the
' other in memory, so the next query shows it. Reset reloads the data file.
Imports System.Globalization
Imports System.Xml.Linq
Imports System.Web

Public Class FinOnPortal
    Public Const Host As String = "finanzonline.bmf.gv.at"
    Private Shared ReadOnly DE As CultureInfo = CultureInfo.GetCultureInfo("de-DE")
    Private Shared ReadOnly lk As New Object
    Private Shared data As XElement
    Private Shared ReadOnly sessions As New Dictionary(Of String, Session)
    Private Shared ReadOnly failures As New Dictionary(Of XElement, Integer)
    Private Shared ReadOnly csrfGiven As New HashSet(Of String)

    Private Class Session
        Public User As XElement, Csrf As String
        Public ReadOnly Property Tid As String
            Get
                Return User.Parent.@tid
            End Get
        End Property
    End Class

    ''' <summary>Reloads data/finon.xml and ends all sessions.</summary>
    Public Shared Sub Reset()
        SyncLock lk
            data = XDocument.Load(IO.Path.Combine(DataDir, "finon.xml")).Root
            sessions.Clear() : failures.Clear() : csrfGiven.Clear()
        End SyncLock
    End Sub

    ''' <summary>HttpsProxy handler of the host.</summary>
    Public Shared Sub Serve(x As HttpsProxy.Exchange)
        SyncLock lk
            If data Is Nothing Then Reset()
            Dim f = HttpUtility.ParseQueryString(Text.Encoding.UTF8.GetString(x.RequestBody))
            Dim key As String = HttpUtility.ParseQueryString(x.Url.Query)("reqkey") & ""
            Dim s As Session = Nothing
            Dim path As String = x.Url.AbsolutePath.ToLowerInvariant()
            Dim html As String
            If path = "/" OrElse path = "/fon/" Then
                html = loginPage("")
            ElseIf path = "/fon/login.do" AndAlso x.Method = "POST" Then
                html = login(f)
            ElseIf Not sessions.TryGetValue(key, s) OrElse (x.Method = "POST" AndAlso f("_csrf") <> s.Csrf) Then
                x.Status = 401
                html = loginPage(alert("danger", "Aus Sicherheitsgründen wurde diese Sitzung beendet. Bitte melden Sie sich neu an."))
            ElseIf path = "/fon/logout.do" Then
                sessions.Remove(key)
                html = loginPage(alert("success", "Sie haben sich erfolgreich abgemeldet."))
            ElseIf path = "/fon/p/konto.do" Then
                html = If(x.Method = "POST", kontoAbfrage(s, key, f), kontoForm(s, key))
            ElseIf path = "/fon/p/ueb/ueb.do" AndAlso x.Method = "POST" Then
                html = uebertragung(s, key, f)
            Else
                x.Status = 404
                html = page("Fehler", alert("danger", "Die angeforderte Seite steht derzeit nicht zur Verfügung."))
            End If
            x.Headers("Content-Type") = "text/html; charset=UTF-8"
            x.Body = Text.Encoding.UTF8.GetBytes(html)
        End SyncLock
    End Sub

    Private Shared Function page(title As String, content As String) As String
        Return "<!DOCTYPE html><html><head><meta charset=""UTF-8""><title>FinanzOnline " & title & "</title><link rel=""stylesheet"" href=""/fon/css/fon.css""></head>" &
               "<body><div id=""content"">" & content & "</div></body></html>"
    End Function

    Private Shared Function alert(cls As String, text As String) As String
        Return "<div class=""alert alert-" & cls & """>" & HttpUtility.HtmlEncode(text) & "</div>"
    End Function

    Private Shared Function newKey() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 24)
    End Function

    Private Shared Function loginPage(msg As String) As String
        Dim c As String = newKey()
        csrfGiven.Add(c)
        Dim hidden As String = "<input type=""hidden"" name=""_csrf"" value=""" & c & """>"
        Return "<!DOCTYPE html><html><head><meta charset=""UTF-8""><title>FinanzOnline Login</title></head><body>" & msg & "<h1>Teilnehmer-Identifikation</h1>" &
            "<form name=""loginForm"" id=""loginForm"" method=""post"" action=""/fon/login.do"">" & hidden &
            "<input name=""tid""><input name=""benid""><input name=""pin"" type=""password""><input type=""submit"" name=""submit"" value=""Login""></form>" &
            "<form name=""loginUIDForm"" id=""loginUIDForm"" method=""post"" action=""/fon/login.do"">" & hidden &
            "<input name=""userid""><input name=""pinuid"" type=""password""><input type=""submit"" name=""submit"" value=""Login""></form></body></html>"
    End Function

    ' Participant + user + PIN (loginForm), or user + PIN alone (loginUIDForm); a lock after three wrong PINs.
    Private Shared Function login(f As Specialized.NameValueCollection) As String
        If Not csrfGiven.Remove(f("_csrf") & "") Then Return loginPage(alert("danger", "Aus Sicherheitsgründen wurde diese Sitzung beendet. Bitte melden Sie sich neu an."))
        Dim uid As Boolean = f("userid") IsNot Nothing
        If Not uid AndAlso Trim(f("tid")) = "" Then Return loginPage(alert("danger", "Die TeilnehmerID muss eingegeben werden."))
        Dim benid As String = If(uid, f("userid"), f("benid")), pin As String = If(uid, f("pinuid"), f("pin"))
        Dim user As XElement = data.Elements("teilnehmer").Where(Function(t) uid OrElse String.Equals(t.@tid, Trim(f("tid")), StringComparison.OrdinalIgnoreCase)) _
            .SelectMany(Function(t) t.Elements("benutzer")).FirstOrDefault(Function(b) String.Equals(b.@benid, Trim(benid), StringComparison.OrdinalIgnoreCase))
        Dim n As Integer = 0
        If user IsNot Nothing Then failures.TryGetValue(user, n)
        If user IsNot Nothing AndAlso n >= 3 Then Return loginPage(alert("danger", "Ihr LOGIN gesperrt: zu viele Fehlversuche. Wenden Sie sich an Ihren Administrator."))
        If user Is Nothing OrElse user.@pin <> pin Then
            If user IsNot Nothing Then failures(user) = n + 1
            Return loginPage(alert("danger", "Die Angaben zu TeilnehmerID, BenutzerID oder PIN sind nicht gültig. Nach drei Fehlversuchen wird der LOGIN gesperrt."))
        End If
        If user IsNot Nothing Then failures.Remove(user)
        Dim key As String = newKey()
        sessions(key) = New Session With {.User = user, .Csrf = f("_csrf")}
        Return page("Startseite", "<h1>Willkommen</h1><ul><li><a href=""/fon/p/konto.do?reqkey=" & key & """>Abgabenkonto</a></li>" &
                    "<li><a href=""/fon/logout.do?reqkey=" & key & """>Abmelden</a></li></ul>")
    End Function

    ' --- tax account ---
    Private Shared Function kontoForm(s As Session, key As String) As String
        Return page("Abgabenkonto", "<form name=""kontoCommand"" id=""kontoCommand"" method=""post"" action=""/fon/p/konto.do?reqkey=" & key & """>" &
            "<input type=""hidden"" name=""_csrf"" value=""" & s.Csrf & """>Steuernummer <input name=""suchob"" value="""">" &
            "<input type=""checkbox"" name=""sabfrbu"" value=""true"" checked> Buchungen von <input name=""sabfrbubta""> bis <input name=""sabfrbubtb"">" &
            "<input type=""checkbox"" name=""sabfrzp5"" value=""true""> Zahlungsplan <input type=""checkbox"" name=""sabfrraufgl"" value=""true""> Rückstandsaufgliederung" &
            "<input type=""checkbox"" name=""aa999"" value=""true""> Jahreszusammenstellung <input name=""zr999"">" &
            "<input type=""submit"" name=""submit"" value=""Abfragen""></form>")
    End Function

    ' The account of a tax number the session's participant may see, else Nothing.
    Private Shared Function konto(s As Session, stnr As String) As XElement
        Dim d As String = New String((stnr & "").Where(AddressOf Char.IsDigit).ToArray())
        Return data.Elements("konto").FirstOrDefault(Function(k) k.@stnr = d AndAlso k.@tid = s.Tid)
    End Function

    Private Shared Function kontoAbfrage(s As Session, key As String, f As Specialized.NameValueCollection) As String
        Dim k As XElement = konto(s, f("suchob"))
        If k Is Nothing Then Return page("Abgabenkonto", alert("danger", "Zur Steuernummer " & f("suchob") & " besteht keine Berechtigung zur Abfrage."))
        Dim c As New Text.StringBuilder("<h1>Abgabenkonto " & fmt(k.@stnr) & " " & HttpUtility.HtmlEncode(k.@name) & "</h1>")
        Dim b = k.Elements("buchung").ToList()
        If f("aa999") = "true" Then
            Dim y As Integer
            If Not Integer.TryParse(f("zr999"), y) Then Return page("Abgabenkonto", alert("danger", "Bitte geben Sie ein gültiges Jahr ein."))
            Dim rows = From g In b.Where(Function(e) day(e.@datum).Year = y).GroupBy(Function(e) e.@code & "|" & e.@zr)
                       Select "<tr><td></td><td>" & abbr(g.First().@code) & "</td><td>" & g.First().@zr & "</td><td>Summe</td><td>" & money(g.Sum(Function(e) amount(e))) & "</td><td>" & HttpUtility.HtmlEncode(g.First().@info) & "</td></tr>"
            c.Append(panel("Buchungen bis 31.12." & y, bookings(rows)))
        ElseIf f("sabfrbu") = "true" Then
            Dim von As Date, bis As Date
            If Not Date.TryParseExact(f("sabfrbubta"), {"ddMMyyyy", "dd.MM.yyyy"}, DE, DateTimeStyles.None, von) OrElse
               Not Date.TryParseExact(f("sabfrbubtb"), {"ddMMyyyy", "dd.MM.yyyy"}, DE, DateTimeStyles.None, bis) OrElse von > bis Then
                Return page("Abgabenkonto", alert("danger", "Bitte geben Sie einen gültigen Zeitraum ein."))
            End If
            Dim upto = b.Where(Function(e) day(e.@datum) <= bis).ToList()
            Dim due As Decimal = upto.Where(Function(e) day(If(e.@faellig, e.@datum)) <= Date.Today).Sum(Function(e) amount(e))
            Dim total As Decimal = upto.Sum(Function(e) amount(e))
            Dim saldo As String = "<table class=""table table-bordered""><tr><th>Stand</th><td>" & Now.ToString("dd.MM.yyyy HH:mm") & "</td></tr>" &
                "<tr><th>Endsaldo</th><td>" & money(total) & "</td></tr><tr><th>davon fällig</th><td>" & money(due) & "</td></tr>" &
                "<tr><th>nicht fällig</th><td>" & money(total - due) & "</td></tr><tr><th>Aussetzung</th><td>" & money(Decimal.Parse(If(k.@aussetzung, "0"), CultureInfo.InvariantCulture)) & "</td></tr></table>"
            Dim rows = From e In upto Where day(e.@datum) >= von
                       Select "<tr><td>" & day(e.@datum).ToString("dd.MM.yyyy") & "</td><td>" & abbr(e.@code) & "</td><td>" & e.@zr & "</td><td>" &
                              If(e.@faellig Is Nothing, "", "fällig am " & day(e.@faellig).ToString("dd.MM.yyyy")) & "</td><td>" & money(amount(e)) & "</td><td>" & HttpUtility.HtmlEncode(e.@info) & "</td></tr>"
            c.Append(panel("Buchungen vom " & von.ToString("dd.MM.yyyy") & " bis " & bis.ToString("dd.MM.yyyy"), If(rows.Any(), saldo & bookings(rows), "")))
        End If
        If f("sabfrraufgl") = "true" Then
            c.Append(panel("Rückstandsaufgliederung", bookings(From r In k.Elements("rueckstand") Select "<tr><td>" & abbr(r.@code) & "</td><td>" & r.@zr & "</td><td>" & money(amount(r)) & "</td></tr>")))
        End If
        If f("sabfrzp5") = "true" Then
            c.Append(panel("Zahlungsplan", bookings(From r In k.Elements("zahlungsplan").Elements("rate")
                                                    Select "<tr><td>" & If(day(r.@faellig) <= Date.Today, "bereits fällig", day(r.@faellig).ToString("dd.MM.yyyy")) & "</td><td>" & money(amount(r)) & "</td><td>" & HttpUtility.HtmlEncode(r.@text) & "</td></tr>")))
        End If
        Return page("Abgabenkonto", c.ToString())
    End Function

    ' --- transfer application: step 1 (accounts) answers form "command", step 2 (amount) books it ---
    Private Shared Function uebertragung(s As Session, key As String, f As Specialized.NameValueCollection) As String
        Dim von As XElement = konto(s, f("stnrVon"))
        Dim zu As XElement = data.Elements("konto").FirstOrDefault(Function(k) k.@stnr = f("stnrZu") AndAlso data.Elements("teilnehmer").Any(Function(t) t.@stnr = k.@stnr))
        If von Is Nothing OrElse zu Is Nothing Then Return page("Übertragungsantrag", alert("danger", "Die angegebene Steuernummer ist nicht gültig oder nicht berechtigt."))
        Dim credit As Decimal = -von.Elements("buchung").Sum(Function(e) amount(e))
        If f("betragUeb") Is Nothing Then
            Return page("Übertragungsantrag", "<h1>Übertragungsantrag</h1><p>Guthaben auf " & fmt(von.@stnr) & ": " & money(credit) & "</p>" &
                "<form name=""command"" id=""command"" method=""post"" action=""/fon/p/ueb/ueb.do?reqkey=" & key & "&amp;schritt=2"">" &
                "<input type=""hidden"" name=""_csrf"" value=""" & s.Csrf & """><input type=""hidden"" name=""stnrVon"" value=""" & von.@stnr & """>" &
                "<input type=""hidden"" name=""stnrZu"" value=""" & zu.@stnr & """>Betrag <input name=""betragUeb"" value="""">" &
                "<input type=""submit"" name=""submit"" value=""Antrag einbringen""></form>")
        End If
        Dim amt As Decimal
        If Not Decimal.TryParse(f("betragUeb"), NumberStyles.Number, DE, amt) OrElse amt <= 0 OrElse amt > credit Then
            Return page("Übertragungsantrag", alert("danger", "Der Betrag muss größer als 0 sein und darf das Guthaben von " & money(credit) & " nicht übersteigen."))
        End If
        Dim d As String = Date.Today.ToString("yyyy-MM-dd"), a As String = amt.ToString(CultureInfo.InvariantCulture)
        von.Add(New XElement("buchung", New XAttribute("datum", d), New XAttribute("code", ""), New XAttribute("zr", ""), New XAttribute("betrag", a), New XAttribute("info", "Überrechnung auf " & fmt(zu.@stnr))))
        zu.Add(New XElement("buchung", New XAttribute("datum", d), New XAttribute("code", ""), New XAttribute("zr", ""), New XAttribute("betrag", "-" & a), New XAttribute("info", "Überrechnung von " & fmt(von.@stnr))))
        Return page("Übertragungsantrag", alert("success", "Der Antrag wurde eingebracht.") & "<div class=""well""><h2>Eingebrachter Antrag</h2><p>Übertragung von " &
            money(amt) & " Euro vom Abgabenkonto " & fmt(von.@stnr) & " auf das Abgabenkonto " & fmt(zu.@stnr) & " am " & Date.Today.ToString("dd.MM.yyyy") & "</p></div>")
    End Function

    ' --- HTML pieces ---
    Private Shared Function panel(title As String, body As String) As String
        Return "<div class=""panel panel-primary""><div class=""panel-heading""><h2><span>" & title & "</span></h2></div><div class=""panel-body"">" &
               If(body = "", "Keine entsprechenden Daten vorhanden", "<div class=""table-responsive"">" & body & "</div>") & "</div></div>"
    End Function

    Private Shared Function bookings(rows As IEnumerable(Of String)) As String
        Return If(rows.Any(), "<table class=""table table-bordered table-striped""><tbody>" & String.Concat(rows) & "</tbody></table>", "")
    End Function

    Private Shared Function abbr(code As String) As String
        Dim a As XElement = data.Elements("abgabe").FirstOrDefault(Function(e) e.@code = code)
        Return "<div><abbr title=""" & HttpUtility.HtmlEncode(If(a?.@text, "Zahlung")) & """>" & code & "</abbr></div>"
    End Function

    Private Shared Function day(s As String) As Date
        Return Date.ParseExact(s, "yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function amount(e As XElement) As Decimal
        Return Decimal.Parse(e.@betrag, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function money(v As Decimal) As String
        Return v.ToString("#,0.00", DE)
    End Function

    Private Shared Function fmt(stnr As String) As String
        Return stnr.Substring(0, 2) & " " & stnr.Substring(2, 3) & "/" & stnr.Substring(5)
    End Function
End Class
