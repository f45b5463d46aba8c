' Stand-in for the social-insurance portal hosts, served through HttpsProxy under the host names of ZenvaTor's WeBeKu.vb:
' the USP login (mein.usp.gv.at: participant/user/PIN or ID Austria), its hand-over to www.sozialversicherung.at
' (www.usp.gv.at applikation-flow: a form with a SAMLResponse), the contribution accounts of WEBEKU (bookings as page,
' CSV or PDF; headcount reports asked for and then fetched from the box) and the SVS cockpit (clients of an organisation,
' their balances and documents, as XML), and the logouts (www.usp.gv.at, sso.sozialversicherung.at). All answers are
' computed from data/sozialversicherung.xml and the request; PDFs are made at request time with ZenvaTor's PDF class.
Imports System.Globalization
Imports System.Xml.Linq

Public Class SvPortal
    Private Shared ReadOnly de As New CultureInfo("de-DE")
    Private Shared data As XElement
    ''' <summary>
    ''' Sessions here never time out: an entry is removed only by a logout path or, for a SAML
    ''' token, by its single use at /saml. The real portal also ends sessions after a period of
    ''' inactivity.
    ''' </summary>
    Private Shared ReadOnly sessions As New Dictionary(Of String, XElement) ' "USP=…"/"SV=…" cookie or SAML token -> usp login
    Private Shared ReadOnly ready As New Dictionary(Of XElement, Date) ' box entry -> when it shows in the box
    Private Shared nextId As Integer

    Public Shared Sub Serve(x As HttpsProxy.Exchange)
        SyncLock sessions
            If data Is Nothing Then
                data = XElement.Load(IO.Path.Combine(DataDir, "sozialversicherung.xml"))
                For Each b In data...<box>
                    nextId += 1 : b.SetAttributeValue("id", nextId) : ready(b) = Date.MinValue
                Next
            End If
            Dim q = Web.HttpUtility.ParseQueryString(x.Url.Query)
            If x.Method = "POST" Then q.Add(Web.HttpUtility.ParseQueryString(Text.Encoding.UTF8.GetString(x.RequestBody)))
            Dim login As XElement = Nothing
            For Each c In If(x.RequestHeaders("Cookie"), "").Split(";"c)
                If login Is Nothing Then sessions.TryGetValue(c.Trim(), login)
            Next
            Dim path As String = x.Url.Host.Split("."c)(0) & x.Url.AbsolutePath
            Select Case True
                Case path = "mein/login", path = "mein/idaustria"
                    login = If(path = "mein/login", data.<usp>.FirstOrDefault(Function(u) u.@Teilnehmer = q("BRZTID") AndAlso u.@Benutzer = q("BENID") AndAlso u.@PIN = q("PASSWORD")),
                        data.<usp>.FirstOrDefault(Function(u) u.@IDAustria <> "" AndAlso u.@IDAustria = q("benutzer") AndAlso u.@IDAustriaPasswort = q("passwort") AndAlso u.@Teilnehmer = q("teilnehmer") AndAlso u.@Benutzer = q("uspbenutzer")))
                    If login Is Nothing Then
                        page(x, "Anmeldung", "<div class=""alert alert-error"">Die Anmeldung ist fehlgeschlagen: " & If(path = "mein/login", "Teilnehmer-Identifikation, Benutzer oder PIN ungültig.", "ID Austria Benutzername, Passwort oder USP-Benutzer ungültig.") & "</div>")
                        Return
                    End If
                    Dim sid = newSession("USP", login)
                    x.Headers.Add("Set-Cookie", sid & "; Domain=.usp.gv.at; Path=/; Secure")
                    page(x, "Mein USP", $"<div id=""user"">{login.@Benutzer} ({login.@Teilnehmer})</div>" & If(path = "mein/idaustria", $"<div id=""vergleichswert"">{sid.Substring(4, 2).ToUpper()}</div>", ""))
                Case login Is Nothing AndAlso (path.StartsWith("mein/") OrElse path.StartsWith("www/linkaufloesung/"))
                    page(x, "Anmeldung", "<form name=""login_form"" action=""/login"" method=""post""><input name=""BRZTID""/><input name=""BENID""/><input name=""PASSWORD"" type=""password""/></form>" &
                         "<form name=""idaustria_form"" action=""/idaustria"" method=""post""><input name=""benutzer""/><input name=""passwort"" type=""password""/><input name=""teilnehmer""/><input name=""uspbenutzer""/></form>")
                Case path = "mein/"
                    page(x, "Mein USP", $"<div id=""user"">{login.@Benutzer} ({login.@Teilnehmer})</div>")
                Case path = "www/linkaufloesung/applikation-flow"
                    Dim app As String = If(q("leistung") = "AP-UP-VA-WEBxP", "webeku", "svs-cockpit")
                    page(x, "Weiterleitung", $"<form method=""post"" action=""https://www.sozialversicherung.at/{app}/saml""><input type=""hidden"" name=""SAMLResponse"" value=""{newSession("SAML", login)}""/>" &
                         $"<input type=""hidden"" name=""RelayState"" value=""https://www.sozialversicherung.at/{app}/""/></form>")
                Case path.EndsWith("/saml")
                    If Not sessions.TryGetValue(q("SAMLResponse"), login) Then x.Status = 403 : Return
                    sessions.Remove(q("SAMLResponse"))
                    Dim sid = newSession("SV", login)
                    x.Headers.Add("Set-Cookie", sid & "; Domain=.sozialversicherung.at; Path=/; Secure")
                    page(x, If(path.StartsWith("www/webeku"), "Kontoübersicht", "SVS-Cockpit"), $"<div id=""user"">{login.@Benutzer}</div>")
                Case path = "www/uspGlobalLogout/logout.jsp", path = "sso/ibsys-sso/logout"
                    For Each k In sessions.Where(Function(s) s.Value Is login).Select(Function(s) s.Key).ToList() : sessions.Remove(k) : Next
                    page(x, "Abgemeldet", "")
                Case login Is Nothing
                    x.Status = 401
                    page(x, "Anmeldung", "<div class=""alert alert-error"">Die Sitzung ist abgelaufen.</div>")
                Case path.StartsWith("www/webeku/")
                    webeku(x, path.Substring(11), q, login)
                Case path.StartsWith("www/svs-cockpit/")
                    svs(x, path.Substring(16), q, login)
                Case Else
                    x.Status = 404
            End Select
        End SyncLock
    End Sub

    Private Shared Function newSession(kind As String, login As XElement) As String
        nextId += 1
        Dim sid = kind & "=" & Guid.NewGuid.ToString("N") & nextId
        sessions(sid) = login
        Return sid
    End Function

    Private Shared Sub page(x As HttpsProxy.Exchange, title As String, body As String)
        x.Headers("Content-Type") = "text/html; charset=utf-8"
        x.Body = Text.Encoding.UTF8.GetBytes($"<!DOCTYPE html><html><head><title>{title}</title></head><body><h1 class=""titel"">{title}</h1>{body}</body></html>")
    End Sub

    Private Shared Sub pdf(x As HttpsProxy.Exchange, name As String, html As String)
        Dim f As String = IO.Path.GetTempFileName()
        Dim p As New ZenvaTor.PDF
        p.setTitleSubject(name)
        p.ConvertHtmlToFile("<html><body>" & html & "</body></html>", "", f)
        x.Headers("Content-Type") = "application/pdf"
        x.Headers("Content-Disposition") = "attachment; filename=""" & name & ".pdf"""
        x.Body = IO.File.ReadAllBytes(f)
        IO.File.Delete(f)
    End Sub

    Private Shared Function d(s As String) As Date
        Return Date.ParseExact(s, "dd.MM.yyyy", de)
    End Function

    Private Shared Function amount(s As String) As Decimal
        Return If(s = "", 0D, Decimal.Parse(s, de))
    End Function

    ''' <summary>WEBEKU: konto/buchungen (konto, von, bis, bzvon, bzbis as MM/yyyy, format page|csv|pdf), beschaeftigtenstand
    ''' (konto, stichtag), box (the ready documents of the login's accounts), box/dokument (id), box/loeschen (id).</summary>
    Private Shared Sub webeku(x As HttpsProxy.Exchange, path As String, q As Specialized.NameValueCollection, login As XElement)
        Dim konten = data.<konto>.Where(Function(k) k.@Teilnehmer = login.@Teilnehmer)
        Dim konto As XElement = konten.FirstOrDefault(Function(k) k.@Nr = q("konto"))
        Dim entry As XElement = ready.Keys.FirstOrDefault(Function(b) b.@id = q("id") AndAlso konten.Contains(b.Parent))
        If path.StartsWith("box") AndAlso path <> "box" AndAlso entry Is Nothing Then x.Status = 404 : Return
        Select Case path
            Case "konto/buchungen"
                If konto Is Nothing Then
                    x.Status = 404
                    page(x, "Kontoinformationen", "<div class=""messageInfo"">Es wurden keine Beitragskonten gefunden.</div>")
                    Return
                End If
                Dim von As Date = d(q("von")), bis As Date = d(q("bis")), saldo As Decimal
                Dim bzOk = Function(z As String) (q("bzvon") = "" OrElse Date.ParseExact(z, "MM/yyyy", de) >= Date.ParseExact(q("bzvon"), "MM/yyyy", de)) AndAlso
                                                  (q("bzbis") = "" OrElse Date.ParseExact(z, "MM/yyyy", de) <= Date.ParseExact(q("bzbis"), "MM/yyyy", de))
                Dim rows As New List(Of String())
                For Each b In konto.<buchung>.OrderBy(Function(e) d(e.@Datum))
                    saldo += amount(b.@Soll) - amount(b.@Haben)
                    If d(b.@Datum) >= von AndAlso d(b.@Datum) <= bis AndAlso bzOk(b.@Zeitraum) Then
                        rows.Add({Now.ToString("dd.MM.yyyy", de), konto.@Nr, konto.@Inhaber, konto.@Waehrung, konto.@Traeger, b.@Zeitraum, b.@Text, b.@Datum, b.@Wert, b.@Soll, b.@Haben, saldo.ToString("0.00", de), "gebucht"})
                    End If
                Next
                Dim head = "Erzeugungsdatum;Beitragskontonummer;Kontoinhaber;Währung;Sozialversicherungsträger;Beitragszeitraum;Buchungstext;Buchungsdatum;Wertstellungsdatum;Soll;Haben;Saldo;Buchungszustand"
                Dim title = $"Buchungen Beitragskonto {konto.@Nr} von {q("von")} bis {q("bis")}"
                ' a table of take columns, starting at column skip (0-based)
                Dim table = Function(skip As Integer, take As Integer) "<table><tr><th>" & String.Join("</th><th>", head.Split(";"c).Skip(skip).Take(take)) & "</th></tr>" &
                                String.Concat(rows.Select(Function(r) "<tr><td>" & String.Join("</td><td>", r.Skip(skip).Take(take)) & "</td></tr>")) & "</table>"
                If q("format") = "csv" Then
                    x.Headers("Content-Type") = "text/csv; charset=utf-8"
                    x.Body = Text.Encoding.UTF8.GetBytes(head & vbCrLf & String.Concat(rows.Select(Function(r) String.Join(";", r) & vbCrLf)))
                ElseIf q("format") = "pdf" Then
                    ' the columns that are the same on every row go into the heading, so that the others fit on an A4 row
                    pdf(x, title, $"<h2>{title}</h2><p>{konto.@Inhaber}, {konto.@Traeger}, Beitragskonto {konto.@Nr}, {konto.@Waehrung}, erzeugt am {Now.ToString("dd.MM.yyyy", de)}, alle Buchungen gebucht</p>" &
                        table(5, 7).Replace("<table>", "<table style=""font-size:8pt"">"))
                Else
                    page(x, "Buchungen", table(0, 13))
                End If
            Case "beschaeftigtenstand"
                Dim st As XElement = konto?.<stand>.FirstOrDefault(Function(s) s.@Stichtag = q("stichtag"))
                If st Is Nothing Then
                    x.Status = 404
                    page(x, "Beschäftigtenstand Beitragskonto", $"<div id=""meldungen""><div class=""messageError"">Für den Stichtag {q("stichtag")} liegt kein Beschäftigtenstand vor.</div></div>")
                    Return
                End If
                If Not konto.<box>.Any(Function(b) b.@Stichtag = st.@Stichtag) Then
                    nextId += 1
                    Dim b As New XElement("box", New XAttribute("Stichtag", st.@Stichtag), New XAttribute("id", nextId))
                    konto.Add(b)
                    ready(b) = Now.AddSeconds(CDbl(data.@erstellung))
                End If
                page(x, "Beschäftigtenstand Beitragskonto", "<div id=""meldungen""><div class=""messageInfo"">Der Beschäftigtenstand wird generiert und in der WEBEKU Box bereitgestellt.</div></div>")
            Case "box"
                page(x, "WEBEKU Box", "<table>" & String.Concat(From b In ready.Keys Where konten.Contains(b.Parent) AndAlso ready(b) <= Now
                                                                 Select $"<tr id=""{b.@id}""><td>Beschäftigtenstand</td><td>Beschäftigtenstand per {b.@Stichtag}</td><td>{b.Parent.@Nr}</td><td>{b.@Stichtag}</td></tr>") & "</table>")
            Case "box/dokument"
                Dim st As XElement = entry.Parent.<stand>.First(Function(s) s.@Stichtag = entry.@Stichtag)
                pdf(x, $"Beschäftigtenstand {entry.Parent.@Nr} per {st.@Stichtag}", $"<h2>Beschäftigtenstand per {st.@Stichtag}</h2><p>Beitragskonto {entry.Parent.@Nr}, {entry.Parent.@Inhaber}</p>" &
                    $"<p>Anzahl der Beschäftigten: {CInt(st.@vollversichert) + CInt(st.@geringfuegig) + CInt(st.@keineAngabe)}</p><table><tr><td>vollversichert</td><td>{st.@vollversichert}</td></tr>" &
                    $"<tr><td>geringfügig beschäftigt</td><td>{st.@geringfuegig}</td></tr><tr><td>Keine Angabe</td><td>{st.@keineAngabe}</td></tr></table>" &
                    $"<table><tr><td>Angestellte</td><td>{st.@Angestellte}</td></tr><tr><td>Arbeiter</td><td>{st.@Arbeiter}</td></tr></table>")
            Case "box/loeschen"
                ready.Remove(entry)
                entry.Remove()
                page(x, "WEBEKU Box", "<div class=""messageInfo"">Die Nachricht wurde gelöscht.</div>")
            Case Else
                x.Status = 404
        End Select
    End Sub

    ''' <summary>SVS cockpit (org = OrganisationsID of the login's participant): klienten (all clients of the organisation),
    ''' klient (svnr: balance and document list), dokument (svnr, id: the letter as PDF).</summary>
    Private Shared Sub svs(x As HttpsProxy.Exchange, path As String, q As Specialized.NameValueCollection, login As XElement)
        Dim org As XElement = data.<svs>.FirstOrDefault(Function(o) o.@OrganisationsID = q("org") AndAlso o.@Teilnehmer = login.@Teilnehmer)
        Dim kl As XElement = org?.<klient>.FirstOrDefault(Function(k) k.@SVNR = q("svnr"))
        Dim doc As XElement = kl?.<dokument>.FirstOrDefault(Function(k) k.@id = q("id"))
        Dim fehler As String = If(org Is Nothing, $"Keine Berechtigung für die Organisation {q("org")}.",
                               If(kl Is Nothing AndAlso path <> "klienten", $"Die SV-Nummer {q("svnr")} ist der Organisation nicht zugeordnet.",
                               If(doc Is Nothing AndAlso path = "dokument", "Das Dokument ist nicht vorhanden.", "")))
        If fehler <> "" Then
            x.Status = 404
            x.Body = Text.Encoding.UTF8.GetBytes(New XElement("fehler", fehler).ToString())
            Return
        End If
        Select Case path
            Case "klienten"
                x.Body = Text.Encoding.UTF8.GetBytes(New XElement("klienten", From k In org.<klient> Select New XElement("klient", k.Attribute("SVNR"), k.Attribute("Name"))).ToString())
            Case "klient"
                x.Body = Text.Encoding.UTF8.GetBytes(kl.ToString())
            Case "dokument"
                pdf(x, $"{kl.@SVNR}_{doc.@Typ}_{doc.@id}", $"<p>Sozialversicherungsanstalt der Selbständigen</p><table><tr><td>VSNR</td><td>{kl.@SVNR}</td><td>Datum</td><td>{doc.@Schreiben}</td></tr></table>" &
                    $"<h2>{doc.@Typ} {doc.@Name}</h2><p>{kl.@Name}</p>" & If(doc.@Typ = "Beitragsvorschreibung", $"<p>Fällig am {doc.@Datum}. Saldo € {kl.@Saldo}</p>", ""))
            Case Else
                x.Status = 404
        End Select
    End Sub
End Class
