' Stand-in for the tax-office portal host (FinOn.vb's finon_base_url), served through HttpsProxy. Pages: the login page
' (forms loginForm and loginUIDForm), the start page, logout, the tax account konto.do (form kontoCommand: bookings and
' balance for a period, the year summary, payment plan and arrears) and the transfer application ueb/ueb.do. Users,
' PINs and accounts come from data/finon.xml; a session is its reqkey, every POST must carry its _csrf. A wrong PIN
' answers the portal's alert (three in a row lock the user); a transfer books the amount from the one account to the
' other in memory, so the next query shows it. Reset reloads the data file.
' Databox, tax file and requests for completion: databox_liste.do lists the participant's databox entries of the
' query (status, kind, user, period), databoxInhaltZip.do hands out their files as a ZIP (FinOnFiles) and marks them
' read; stakt/steuerakt.do shows a tax number's tax file of a year, its steueraktErg.do links request a notice into
' the user's databox, steueraktArchiv.do hands out a request for completion as PDF; vorh/vorhalt_abf.do lists the open ones.
' Powers of attorney: the single query vertr/einzel_abfrage.do (taxpayer's data and the office's power in form0, an
' alert where another office is already delivery or quota agent), its change vertr/vollmacht.do (register, change,
' withdraw, kept in memory), the mirror list requested with vertr/vertretungListeAnfordern.do and handed out through
' the databox (databox_liste.do erltyp=KL: not ready at the first query after the request, then listed until
' databoxInhaltZip.do gave it out as a ZIP of the list's XML) and the portal log LogAbfrage.do (newest first).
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
        Public User As XElement, Csrf As String, Liste As List(Of XElement), Dbx As XElement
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

    ''' <summary>The data, shared with the web services (FinOnWebService), so a read mark shows on both.</summary>
    Friend Shared ReadOnly Property Current As XElement
        Get
            SyncLock lk
                If data Is Nothing Then Reset()
                Return data
            End SyncLock
        End Get
    End Property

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
            ElseIf path = "/fon/p/vertr/einzel_abfrage.do" Then
                html = If(x.Method = "POST", einzelAbfrage(s, key, f("fastnr")), einzelForm(s, key))
            ElseIf path = "/fon/p/vertr/vollmacht.do" AndAlso x.Method = "POST" Then
                html = vollmachtSpeichern(s, f)
            ElseIf path = "/fon/p/vertr/vertretunglisteanfordern.do" Then
                html = If(x.Method = "POST", listeAnfordern(s, f), listeForm(s, key))
            ElseIf path = "/fon/p/databox_liste.do" AndAlso f("erltyp") = "KL" Then
                html = databoxKL(s)
            ElseIf path = "/fon/p/databoxinhaltzip.do" AndAlso s.Dbx IsNot Nothing AndAlso s.Liste Is Nothing Then
                s.Dbx.SetAttributeValue("kl", Nothing) ' read now
                x.Headers("Content-Type") = "application/zip"
                x.Body = vertretungsliste(s.Dbx)
                Return
            ElseIf path = "/fon/p/logabfrage.do" AndAlso x.Method = "POST" Then
                html = logAbfrage(s, f)
            ElseIf databoxPages(x, s, key, path, f, html) Then
            Else
                x.Status = 404
                html = page("Fehler", alert("danger", "Die angeforderte Seite steht derzeit nicht zur Verfügung."))
            End If
            If html Is Nothing Then Return ' a file, set by its page
            x.Headers("Content-Type") = "text/html; charset=UTF-8"
            x.Body = Text.Encoding.UTF8.GetBytes(html)
        End SyncLock
    End Sub

    Private Shared Function page(title As String, content As String) As String
        Return "<!DOCTYPE html><html><head><meta charset=""UTF-8""><title>FinanzOnline " & title & "</title><link rel=""stylesheet"" href=""/fon/css/fon.css""></head>" &
               "<body><div id=""content"">" & content & "</div></body></html>"
    End Function

    Private Shared Function alert(cls As String, text As String) As String
        Return "<div class=""alert alert-" & cls & """>" & enc(text) & "</div>"
    End Function

    ' Escapes what HTML needs; the pages are UTF-8, so umlauts stay as they are.
    Private Shared Function enc(s As String) As String
        Return If(s, "").Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&#39;")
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
        Dim c As New Text.StringBuilder("<h1>Abgabenkonto " & fmt(k.@stnr) & " " & enc(k.@name) & "</h1>")
        Dim b = k.Elements("buchung").ToList()
        If f("aa999") = "true" Then
            Dim y As Integer
            If Not Integer.TryParse(f("zr999"), y) Then Return page("Abgabenkonto", alert("danger", "Bitte geben Sie ein gültiges Jahr ein."))
            Dim rows = From g In b.Where(Function(e) day(e.@datum).Year = y).GroupBy(Function(e) e.@code & "|" & e.@zr)
                       Select "<tr><td></td><td>" & abbr(g.First().@code) & "</td><td>" & g.First().@zr & "</td><td>Summe</td><td>" & money(g.Sum(Function(e) amount(e))) & "</td><td>" & enc(g.First().@info) & "</td></tr>"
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
                              If(e.@faellig Is Nothing, "", "fällig am " & day(e.@faellig).ToString("dd.MM.yyyy")) & "</td><td>" & money(amount(e)) & "</td><td>" & enc(e.@info) & "</td></tr>"
            c.Append(panel("Buchungen vom " & von.ToString("dd.MM.yyyy") & " bis " & bis.ToString("dd.MM.yyyy"), If(rows.Any(), saldo & bookings(rows), "")))
        End If
        If f("sabfrraufgl") = "true" Then
            c.Append(panel("Rückstandsaufgliederung", bookings(From r In k.Elements("rueckstand") Select "<tr><td>" & abbr(r.@code) & "</td><td>" & r.@zr & "</td><td>" & money(amount(r)) & "</td></tr>")))
        End If
        If f("sabfrzp5") = "true" Then
            c.Append(panel("Zahlungsplan", bookings(From r In k.Elements("zahlungsplan").Elements("rate")
                                                    Select "<tr><td>" & If(day(r.@faellig) <= Date.Today, "bereits fällig", day(r.@faellig).ToString("dd.MM.yyyy")) & "</td><td>" & money(amount(r)) & "</td><td>" & enc(r.@text) & "</td></tr>")))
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
        Return page("Übertragungsantrag", alert("success", "Der Antrag wurde eingebracht.") & "<div class=""well""><h2>Erfasster Antrag</h2><p>Übertragung von " &
            money(amt) & " Euro vom Abgabenkonto " & fmt(von.@stnr) & " auf das Abgabenkonto " & fmt(zu.@stnr) & " am " & Date.Today.ToString("dd.MM.yyyy") & "</p></div>")
    End Function

    ' --- powers of attorney: single query with the change form, the change, the mirror list into the databox ---
    Private Shared Function einzelForm(s As Session, key As String) As String
        Return page("Vertretung Einzelabfrage", "<form name=""form0"" id=""form0"" method=""post"" action=""/fon/p/vertr/einzel_abfrage.do?reqkey=" & key & """>" &
            "<input type=""hidden"" name=""_csrf"" value=""" & s.Csrf & """>Steuernummer <input name=""fastnr"" value=""""><input type=""submit"" name=""SUB"" value=""Abfragen""></form>")
    End Function

    ' The taxpayer's data (from any office's power record) and the session office's power in form0.
    Private Shared Function einzelAbfrage(s As Session, key As String, fastnr As String) As String
        Dim stnr As String = digits(fastnr)
        Dim all = data.Elements("vollmacht").Where(Function(v) v.@stnr = stnr).ToList()
        If all.Count = 0 Then Return page("Vertretung Einzelabfrage", alert("danger", "Zur Steuernummer " & fastnr & " sind keine Daten vorhanden."))
        Dim own As XElement = If(all.FirstOrDefault(Function(v) v.@tid = s.Tid), New XElement("vollmacht")), t As XElement = all(0)
        Dim other As XElement = all.FirstOrDefault(Function(v) v.@tid <> s.Tid AndAlso (v.@zustell = "J" OrElse v.@qab <> ""))
        Dim info = {"Steuernummer:", fmt(stnr), "Finanzamt:", "Dienststelle " & stnr.Substring(0, 2), "Bereich:", t.@bereich, "Team:", t.@team, "Name:", t.@name,
                    "UID-Nummer:", t.@uid, "Anschrift:", t.@anschrift, "Ort:", t.@ort}
        Dim adr = data.Elements("zustelladresse").Where(Function(a) a.@tid = s.Tid).ToList()
        Return page("Vertretung Einzelabfrage", If(other Is Nothing, "", alert("warning", "Ein anderer Parteienvertreter ist bereits ein " &
                If(other.@qab <> "", "Quotenvertreter", "Zustellungsbevollmächtigter") & " zu dieser Steuernummer.")) & "<div class=""well"">" &
            String.Concat(Enumerable.Range(0, info.Length \ 2).Select(Function(i) "<div class=""row""><div class=""col-sm-3"">" & info(2 * i) & "</div><div class=""col-sm-9"">" & enc(info(2 * i + 1)) & "</div></div>")) &
            "</div><form name=""form0"" id=""form0"" method=""post"" action=""/fon/p/vertr/vollmacht.do?reqkey=" & key & """><input type=""hidden"" name=""_csrf"" value=""" & s.Csrf & """>" &
            "<input type=""hidden"" name=""fastnr"" value=""" & stnr & """>" & jn("vollmacht90A", own.@p90) & jn("steuer", own.@steuer) & jn("zustellung", own.@zustell) & jn("geld", own.@geld) &
            adressen("zustellungLokationsID", adr, own.@zustnr) & jn("zustellungWiereg", If(own.@wiereg Is Nothing, "N", "J")) & adressen("zustellungLokationsIDWiereg", adr, own.@wiereg) &
            "Quote ab <input name=""quoteAb"" value=""" & own.@qab & """> bis <input name=""quoteBis"" value=""" & own.@qbis & """><input type=""hidden"" name=""_vollmachtBeenden"" value=""on"">" &
            "<input type=""checkbox"" name=""vollmachtBeenden"" value=""true""> Vollmacht beenden <input type=""submit"" name=""SUB"" value=""Speichern""></form>")
    End Function

    ' Registers, changes or (vollmachtBeenden) withdraws the session office's power; the address comes as its portal id.
    Private Shared Function vollmachtSpeichern(s As Session, f As Specialized.NameValueCollection) As String
        Dim stnr As String = digits(f("fastnr")), ende As Boolean = f("vollmachtBeenden") = "true"
        Dim t As XElement = data.Elements("vollmacht").FirstOrDefault(Function(v) v.@stnr = stnr)
        Dim adr = data.Elements("zustelladresse").Where(Function(a) a.@tid = s.Tid).ToList()
        Dim zust As XElement = adr.FirstOrDefault(Function(a) a.@id = f("zustellungLokationsID")), wiereg As XElement = adr.FirstOrDefault(Function(a) a.@id = f("zustellungLokationsIDWiereg"))
        Dim flags = {"vollmacht90A", "steuer", "zustellung", "geld"}.Select(Function(n) f(n)).ToArray()
        If t Is Nothing OrElse Not flags.All(Function(v) v = "J" OrElse v = "N") OrElse (flags(2) = "J" AndAlso zust Is Nothing AndAlso Not ende) Then
            Return page("Vertretung Einzelabfrage", alert("danger", "Die Verarbeitung konnte nicht durchgeführt werden. Bitte prüfen Sie Ihre Angaben."))
        End If
        Dim own As XElement = data.Elements("vollmacht").FirstOrDefault(Function(e) e.@stnr = stnr AndAlso e.@tid = s.Tid)
        If own Is Nothing Then
            own = New XElement(t) : own.SetAttributeValue("tid", s.Tid) : data.Add(own)
        End If
        If ende Then flags = {"N", "N", "N", "N"}
        For i As Integer = 0 To 3
            own.SetAttributeValue({"p90", "steuer", "zustell", "geld"}(i), flags(i))
        Next
        own.SetAttributeValue("zustnr", If(flags(2) = "J", zust?.@nr, Nothing))
        own.SetAttributeValue("wiereg", If(f("zustellungWiereg") = "J" AndAlso Not ende, wiereg?.@nr, Nothing))
        own.SetAttributeValue("qab", If(ende OrElse f("quoteZurueck") = "True", "", digits(f("quoteAb"))))
        own.SetAttributeValue("qbis", If(ende OrElse f("quoteZurueck") = "True", "", digits(f("quoteBis"))))
        Return page("Vertretung Einzelabfrage", alert("success", "Die Vollmachtsdaten wurden gespeichert.") & "<div class=""well"">" & fmt(stnr) & ": " &
            If(ende, "Vollmacht beendet", "§ 90a BAO " & flags(0) & ", Steuern " & flags(1) & ", Zustellung " & flags(2) & ", Geld " & flags(3)) & "</div>")
    End Function

    Private Shared Function listeForm(s As Session, key As String) As String
        Return page("Vertretungsliste anfordern", "<form name=""form0"" id=""form0"" method=""post"" action=""/fon/p/vertr/vertretungListeAnfordern.do?reqkey=" & key & """>" &
            "<input type=""hidden"" name=""_csrf"" value=""" & s.Csrf & """><input type=""checkbox"" name=""alle"" value=""J""> alle Vertretungen " &
            "<input type=""checkbox"" name=""databox"" value=""J""> Zustellung in die DataBox <input type=""submit"" name=""SUB"" value=""Anfordern""></form>")
    End Function

    Private Shared Function listeAnfordern(s As Session, f As Specialized.NameValueCollection) As String
        If f("databox") <> "J" Then Return page("Vertretungsliste anfordern", alert("danger", "Die Vertretungsliste wird nur in die DataBox zugestellt."))
        s.User.Parent.SetAttributeValue("kl", "angefordert")
        Return page("Vertretungsliste anfordern", alert("success", "Die Vertretungsliste wurde angefordert und wird in Ihre DataBox zugestellt."))
    End Function

    ' Unread mirror list of the session's office in the databox: made (not yet listed) at the first query after the request.
    Private Shared Function databoxKL(s As Session) As String
        Dim t As XElement = s.User.Parent
        s.Dbx = If(t.@kl = "bereit", t, Nothing) : s.Liste = Nothing
        If s.Dbx IsNot Nothing Then Return page("DataBox - Inhalt", "<table class=""table""><tbody><tr><td>" & Today.ToString("dd.MM.yyyy") & "</td><td>KL</td><td>Vertretungsliste</td><td>" & klName(t) & "</td></tr></tbody></table>")
        If t.@kl = "angefordert" Then t.SetAttributeValue("kl", "bereit")
        Return page("Suche", alert("info", "Es sind keine Inhalte vorhanden."))
    End Function

    Private Shared Function klName(t As XElement) As String
        Return "Vertretungsliste_" & t.@tid & "_" & Today.ToString("yyyyMMdd") & ".xml"
    End Function

    ' The office's delivery addresses and its powers (any of the four held) as the list's XML, zipped.
    Private Shared Function vertretungsliste(t As XElement) As Byte()
        Dim adr = data.Elements("zustelladresse").Where(Function(a) a.@tid = t.@tid).ToList()
        Dim x As New XElement("VERTRETUNGSLISTE", adr.Select(Function(a) New XElement("ZUSTELLADRESSE", New XElement("ZUSTNR17", a.@nr), New XElement("ZUSTADR17", a.@strasse),
                New XElement("ZUSTPLZ17", a.@plz), New XElement("ZUSTORT17", a.@ort))), New XElement("KGESETZ17", "BAO"),
            data.Elements("vollmacht").Where(Function(v) v.@tid = t.@tid AndAlso {v.@p90, v.@steuer, v.@zustell, v.@geld}.Contains("J")).Select(Function(v) New XElement("VERTRETUNG",
                New XElement("DST17", v.@stnr.Substring(0, 2)), New XElement("OBFRE17", fmt(v.@stnr)), New XElement("REFFRE17", v.@bereich & ""), New XElement("REFFRE17", v.@team & ""),
                New XElement("NAMFRE17", v.@name & ""), New XElement("NAMFRE17", v.@anschrift & ", " & v.@ort), New XElement("BERFRE90A17", v.@p90),
                New XElement("BERFREZUST17", If(v.@zustell = "J", "J" & v.@zustnr & " " & adresse(adr.FirstOrDefault(Function(z) z.@nr = v.@zustnr)), "N")),
                New XElement("BERFRESTEUER17", v.@steuer), New XElement("BERFREGE17", v.@geld), New XElement("BERFREQUA17", v.@qab & ""), New XElement("BERFREQUB17", v.@qbis & ""))))
        Using ms As New IO.MemoryStream
            Using z As New IO.Compression.ZipArchive(ms, IO.Compression.ZipArchiveMode.Create, True), w As New IO.StreamWriter(z.CreateEntry(klName(t)).Open(), New Text.UTF8Encoding(False))
                x.Save(w)
            End Using
            Return ms.ToArray()
        End Using
    End Function

    ' --- portal log: the office's entries of the period (days relative to today), newest first ---
    Private Shared Function logAbfrage(s As Session, f As Specialized.NameValueCollection) As String
        Dim von As Date, bis As Date
        If Not Date.TryParseExact(f("zrvon"), "ddMMyyyy", DE, DateTimeStyles.None, von) OrElse Not Date.TryParseExact(f("zrbis"), "ddMMyyyy", DE, DateTimeStyles.None, bis) OrElse von > bis Then
            Return page("Logdaten", alert("danger", "Bitte geben Sie einen gültigen Zeitraum ein."))
        End If
        Dim rows = (From l In data.Elements("log") Let d = Date.Today.AddDays(CInt(l.@tag))
                    Where l.@tid = s.Tid AndAlso (f("benid_name") = "ALLE" OrElse l.@benid = f("benid_name")) AndAlso d >= von AndAlso d <= bis
                    Order By d Descending, l.@zeit Descending
                    Select "<tr><td>" & d.ToString("dd.MM.yyyy") & "</td><td>" & l.@zeit & "</td><td>" & l.@benid & "</td><td>" & enc(l.@aktion) & "</td></tr>").ToList()
        Return page("Logdaten", "<div class=""well"">Abfrage: Logeinträge vom " & von.ToString("dd.MM.yyyy") & " bis " & bis.ToString("dd.MM.yyyy") & ", " & rows.Count & " Einträge</div>" &
            "<table class=""table""><thead><tr><th>Datum</th><th>Uhrzeit</th><th>Benutzername</th><th>Aktion</th></tr></thead><tbody>" & String.Concat(rows) & "</tbody></table>")
    End Function

    ' --- databox, tax file, requests for completion (data: the participant's databox, steuerakt and ersuchen entries) ---

    ''' <summary>The pages of this part; html Nothing when the answer is a file (set on x), False for an unknown path.</summary>
    Private Shared Function databoxPages(x As HttpsProxy.Exchange, s As Session, key As String, path As String, f As Specialized.NameValueCollection, ByRef html As String) As Boolean
        Dim q = HttpUtility.ParseQueryString(x.Url.Query)
        Select Case path
            Case "/fon/p/databox_liste.do" : html = databoxListe(s, f)
            Case "/fon/p/databoxinhaltzip.do" : html = databoxZip(x, s)
            Case "/fon/p/stakt/steuerakt.do" : html = steuerakt(s, key, f)
            Case "/fon/p/stakt/steuerakterg.do" : html = steueraktAnfordern(s, q("id"))
            Case "/fon/p/stakt/steueraktarchiv.do" : html = steueraktArchiv(x, s, q("id"))
            Case "/fon/p/vorh/vorhalt_abf.do" : html = ersuchenListe(s)
            Case "/fon/p/abfrdatenuebermittlung/auswahl.do" : html = page("Datenübermittlungen", lohnzettelPanel(s, key, f("stnr_ausw"), f("zeitraum")))
            Case "/fon/p/abfrdatenuebermittlung/druck.do" : html = lohnzettelDruck(s, q("id"))
            Case Else : Return False
        End Select
        Return True
    End Function

    ' Entries of the query: status U (unread), G (read, delivered within zrvon..zrbis) or A; kind B, or BN (requested by benid_name).
    Private Shared Function databoxListe(s As Session, f As Specialized.NameValueCollection) As String
        Dim von As Date = Date.MinValue, bis As Date = Date.MaxValue
        If f("zrvon") <> "" AndAlso Not Date.TryParseExact(f("zrvon"), "ddMMyyyy", DE, System.Globalization.DateTimeStyles.None, von) OrElse
           f("zrbis") <> "" AndAlso Not Date.TryParseExact(f("zrbis"), "ddMMyyyy", DE, System.Globalization.DateTimeStyles.None, bis) Then
            Return page("DataBox", alert("danger", "Bitte geben Sie einen gültigen Zeitraum ein."))
        End If
        Dim liste = FinOnFiles.Entries(data, s.Tid).Where(Function(e) e.@erltyp = f("erltyp") AndAlso (f("erltyp") <> "BN" OrElse e.@benid = f("benid_name")) AndAlso
            (f("status") = "A" OrElse f("status") = "U" AndAlso e.@status <> "1" OrElse f("status") = "G" AndAlso e.@status = "1") AndAlso
            FinOnFiles.Zust(e).Date >= von AndAlso FinOnFiles.Zust(e).Date <= bis).ToList()
        s.Liste = liste
        If liste.Count = 0 Then Return page("DataBox Inhalt", alert("info", "Es sind keine Inhalte vorhanden."))
        Return page("DataBox Inhalt", "<h1>DataBox - Inhalt</h1><table class=""table""><tbody>" & String.Concat(From e In liste Select "<tr><td>" &
            FinOnFiles.Zust(e).ToString("dd.MM.yyyy") & "</td><td>" & fmt(e.@stnr) & "</td><td>" & enc(e.@title) & "</td><td>" & FinOnFiles.FileName(e) & "</td></tr>") & "</tbody></table>")
    End Function

    ' The files of the last list as a ZIP; they count as read from then on.
    Private Shared Function databoxZip(x As HttpsProxy.Exchange, s As Session) As String
        If s.Liste Is Nothing OrElse s.Liste.Count = 0 Then Return page("DataBox", alert("warning", "Es wurden keine Inhalte zum Herunterladen ausgewählt."))
        Dim ms As New IO.MemoryStream
        Using z As New IO.Compression.ZipArchive(ms, IO.Compression.ZipArchiveMode.Create, True)
            For Each e In s.Liste
                Dim b As Byte() = FinOnFiles.Content(e)
                Using w = z.CreateEntry(FinOnFiles.FileName(e)).Open() : w.Write(b, 0, b.Length) : End Using
                e.@status = "1"
            Next
        End Using
        x.Headers("Content-Type") = "application/zip"
        x.Headers("Content-Disposition") = "attachment; filename=databox.zip"
        x.Body = ms.ToArray()
        Return Nothing
    End Function

    ' The tax file of a tax number and year: one card per kind of notice, a row per notice (request link), and the requests for completion.
    Private Shared Function steuerakt(s As Session, key As String, f As Specialized.NameValueCollection) As String
        Dim stnr As String = New String((f("fastnr") & "").Where(AddressOf Char.IsDigit).ToArray())
        Dim akt = s.User.Parent.Elements("steuerakt").Where(Function(e) e.@stnr = stnr AndAlso e.@zrvon = f("zr")).ToList()
        Dim ers = s.User.Parent.Elements("ersuchen").Where(Function(e) e.@stnr = stnr AndAlso e.@zrvon = f("zr")).ToList()
        Dim lz As Boolean = s.User.Parent.Elements("lohnzettel").Any(Function(e) e.@stnr = stnr AndAlso e.@zrvon = f("zr"))
        If stnr.Length <> 9 OrElse Not akt.Any() AndAlso Not ers.Any() AndAlso Not lz Then Return page("Abfragen Veranlagungsakt", alert("danger", "Zur Steuernummer " & f("fastnr") & " und dem Zeitraum " & f("zr") & " sind keine Daten vorhanden."))
        Dim row = Function(e As XElement, link As String) "<div class=""row pad-both""><div>Datum " & FinOnFiles.Day(e.@datbesch).ToString("dd.MM.yyyy") & "</div><div>" & link & "</div><div></div><div>Zustellung mit DataBox</div></div>"
        Dim c As New Text.StringBuilder("<h1>Veranlagungsakt " & fmt(stnr) & " " & f("zr") & "</h1>")
        For Each g In akt.GroupBy(Function(e) e.@typ)
            c.Append("<div role=""region"" aria-label=""" & g.Key & """><h5 class=""card-title"">" & g.Key & "</h5><div class=""card-body"">" &
                     String.Concat(g.Select(Function(e) row(e, "<a href=""/fon/p/stakt/steueraktErg.do?reqkey=" & key & "&amp;art=" & e.@anbringen & "&amp;id=" & e.@applkey & """>" & enc(e.@title) & "</a>"))) & "</div></div>")
        Next
        If ers.Any() Then
            c.Append("<div role=""region"" aria-label=""Ergänzungsersuchen""><h5 class=""card-title"">Ergänzungsersuchen</h5><div class=""card-body"">" &
                     String.Concat(ers.Select(Function(e) row(e, "<a href=""/fon/p/stakt/steueraktArchiv.do?reqkey=" & key & "&amp;id=" & e.@applkey & """>" & enc(e.@title) & "</a>"))) & "</div></div>")
        End If
        If lz Then c.Append(lohnzettelPanel(s, key, stnr, f("zr")))
        Return page("Abfragen Veranlagungsakt", c.ToString())
    End Function

    ' Wage slips of a tax number and year, each with its print link.
    Private Shared Function lohnzettelPanel(s As Session, key As String, stnr As String, jahr As String) As String
        Dim lz = s.User.Parent.Elements("lohnzettel").Where(Function(e) e.@stnr = stnr AndAlso e.@zrvon = jahr).ToList()
        If Not lz.Any() Then Return panel("Lohnzettel", "")
        Return panel("Lohnzettel", "").Replace("Keine entsprechenden Daten vorhanden", String.Concat(From e In lz Select "<div class=""row pad-both""><div class=""col-sm-3"">" & e.@art & "</div><div class=""col-sm-3"">" &
            e.@zeitraum & "</div><div class=""col-sm-6""><a href=""/fon/p/abfrDatenuebermittlung/druck.do?reqkey=" & key & "&amp;id=" & e.@applkey & """>" & enc(e.@aussteller) & "</a></div></div>"))
    End Function

    ' The print page of a wage slip: heading, social position and employment, one block of legend, code and amount rows.
    Private Shared Function lohnzettelDruck(s As Session, id As String) As String
        Dim e As XElement = s.User.Parent.Elements("lohnzettel").FirstOrDefault(Function(x) x.@applkey = id)
        If e Is Nothing Then Return page("Lohnzettel", alert("danger", "Der Lohnzettel ist nicht vorhanden."))
        Return page("Lohnzettel", "<div class=""row heading""><h1>Lohnzettel " & e.@zrvon & " " & enc(e.@name) & "</h1></div>" &
            "<div class=""row""><div>Soziale Stellung</div><div>" & e.@stellung & "</div></div><div class=""row""><div>Beschäftigung</div><div>" & e.@beschaeftigung & "</div></div>" &
            "<div class=""panel panel-default panel-basic""><div class=""panel-body""><div class=""panel-sub-heading""><div class=""col-sm-6"">Legende</div><div class=""col-sm-2"">KZ</div><div class=""col-sm-4"">Betrag in EUR</div></div>" &
            String.Concat(From b In e.Elements("betrag") Select "<div class=""row pad-both""><div class=""col-sm-6"">" & enc(b.@legende) & "</div><div class=""col-sm-2"">" & b.@kz & "</div><div class=""col-sm-4"">" & b.@wert & "</div></div>") & "</div></div>")
    End Function

    ' Requests a notice of the tax file into the user's databox (kind BN): made, already there, or still being made (erstellt="nein").
    Private Shared Function steueraktAnfordern(s As Session, id As String) As String
        Dim e As XElement = s.User.Parent.Elements("steuerakt").FirstOrDefault(Function(x) x.@applkey = id)
        If e Is Nothing Then Return page("Abfragen Veranlagungsakt", alert("danger", "Der angeforderte Bescheid ist nicht vorhanden."))
        If e.@erstellt = "nein" Then Return page("Abfragen Veranlagungsakt", alert("info", "Der Bescheid wird derzeit erstellt. Bitte versuchen Sie es später erneut."))
        If FinOnFiles.Entries(data, s.Tid).Any(Function(x) x.@applkey = id & "-" & s.User.@benid) Then
            Return page("Abfragen Veranlagungsakt", alert("info", "Ihre Anforderung steht bereits in Ihrer DataBox zur Verfügung."))
        End If
        Dim n As New XElement(e)
        n.Name = "databox"
        n.@applkey = id & "-" & s.User.@benid
        n.@erltyp = "BN" : n.@benid = s.User.@benid : n.@zust = "0" : n.@status = "0" : n.@fileart = "PDF"
        s.User.Parent.Add(n)
        Return page("Abfragen Veranlagungsakt", alert("success", "Ihre Anforderung wird in Ihren Nachrichten (DataBox) bereitgestellt."))
    End Function

    Private Shared Function steueraktArchiv(x As HttpsProxy.Exchange, s As Session, id As String) As String
        Dim e As XElement = s.User.Parent.Elements("ersuchen").FirstOrDefault(Function(a) a.@applkey = id)
        If e Is Nothing Then Return page("Abfragen Veranlagungsakt", alert("danger", "Das Dokument ist nicht vorhanden."))
        x.Headers("Content-Type") = "application/pdf"
        x.Body = FinOnFiles.Content(e)
        Return Nothing
    End Function

    ' Open requests for completion of the participant's tax numbers.
    Private Shared Function ersuchenListe(s As Session) As String
        Dim ers = s.User.Parent.Elements("ersuchen").ToList()
        If Not ers.Any() Then Return page("Ergänzungsersuchen", alert("info", "Es sind keine versendeten oder gespeicherten Ergänzungsersuchen vorhanden."))
        Return page("Ergänzungsersuchen", panel("Unbeantwortete Ergänzungsersuchen", "").Replace("Keine entsprechenden Daten vorhanden", String.Concat(From e In ers Select
            "<div class=""row pad-both""><div class=""col-sm-2"">" & FinOnFiles.Day(e.@datbesch).ToString("dd.MM.yyyy") & "</div><div class=""col-sm-4"">" & fmt(e.@stnr) & " - " &
            enc(e.@name) & "</div><div class=""col-sm-6"">" & enc(e.@title) & " " & e.@zrvon & "</div></div>")))
    End Function
    ' --- HTML pieces ---
    Private Shared Function jn(name As String, v As String) As String
        Return "<select name=""" & name & """><option value=""J""" & If(v = "J", " selected", "") & ">Ja</option><option value=""N""" & If(v <> "J", " selected", "") & ">Nein</option></select>"
    End Function

    Private Shared Function adressen(name As String, adr As List(Of XElement), nr As String) As String
        Return "<select name=""" & name & """>" & String.Concat(adr.Select(Function(a) "<option value=""" & a.@id & """" & If(a.@nr = nr, " selected", "") & ">" & enc(adresse(a)) & "</option>")) & "</select>"
    End Function

    Private Shared Function adresse(a As XElement) As String
        Return a?.@strasse & ", " & a?.@plz & " " & a?.@ort
    End Function

    Private Shared Function digits(s As String) As String
        Return New String((s & "").Where(AddressOf Char.IsDigit).ToArray())
    End Function

    Private Shared Function panel(title As String, body As String) As String
        Return "<div class=""panel panel-primary""><div class=""panel-heading""><h2><span>" & title & "</span></h2></div><div class=""panel-body"">" &
               If(body = "", "Keine entsprechenden Daten vorhanden", "<div class=""table-responsive"">" & body & "</div>") & "</div></div>"
    End Function

    Private Shared Function bookings(rows As IEnumerable(Of String)) As String
        Return If(rows.Any(), "<table class=""table table-bordered table-striped""><tbody>" & String.Concat(rows) & "</tbody></table>", "")
    End Function

    Private Shared Function abbr(code As String) As String
        Dim a As XElement = data.Elements("abgabe").FirstOrDefault(Function(e) e.@code = code)
        Return "<div><abbr title=""" & enc(If(a?.@text, "Zahlung")) & """>" & code & "</abbr></div>"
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
