' Part of the stand-ins for the browser helpers WEBEKU and USPSVS (compiled into both): what their browser does for
' them, over plain HTTP. One instance is one browser session (its cookies); it goes through the machine's proxy as a
' browser does (Mono: http_proxy), which is where the program's own proxy settings take their default from.
Imports System.Net
Imports System.Text.RegularExpressions

Namespace VALNENEXGhost

    Friend Class PortalBrowser
        Private ReadOnly cookies As New CookieContainer
        Public Status As Integer

        ''' <summary>GET (form Nothing) or form POST; returns the body (also of an error page), Nothing without an answer.</summary>
        Public Function Load(url As String, Optional form As String = Nothing) As Byte()
            Dim req As HttpWebRequest = WebRequest.Create(url)
            req.Proxy = WebRequest.GetSystemWebProxy()
            req.CookieContainer = cookies
            req.UserAgent = "Mozilla/5.0"
            If form IsNot Nothing Then
                Dim b As Byte() = Text.Encoding.UTF8.GetBytes(form)
                req.Method = "POST"
                req.ContentType = "application/x-www-form-urlencoded"
                Using s = req.GetRequestStream() : s.Write(b, 0, b.Length) : End Using
            End If
            Dim resp As HttpWebResponse
            Try
                resp = req.GetResponse()
            Catch ex As WebException When ex.Response IsNot Nothing
                resp = ex.Response
            End Try
            Using ms As New IO.MemoryStream
                Status = resp.StatusCode
                resp.GetResponseStream().CopyTo(ms)
                resp.Close()
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>The page as text.</summary>
        Public Function Page(url As String, Optional form As String = Nothing) As String
            Return Text.Encoding.UTF8.GetString(Load(url, form))
        End Function

        ''' <summary>Form fields as a browser posts them.</summary>
        Public Shared Function Form(ParamArray nameValue() As String) As String
            Return String.Join("&", Enumerable.Range(0, nameValue.Length \ 2).Select(Function(i) Uri.EscapeDataString(nameValue(2 * i)) & "=" & Uri.EscapeDataString(nameValue(2 * i + 1))))
        End Function

        ''' <summary>The text of the first element whose opening tag matches tagPattern (e.g. "title", "div class=""alert[^""]*""").</summary>
        Public Shared Function Find(html As String, tagPattern As String) As String
            Dim m = Regex.Match(html, "<" & tagPattern & "[^>]*>(.*?)</", RegexOptions.Singleline)
            Return If(m.Success, Net.WebUtility.HtmlDecode(m.Groups(1).Value).Trim(), "")
        End Function

        ''' <summary>Logs in at the USP with the form fields given, then follows the hand-over to application leistung
        ''' (the SAMLResponse form). Returns "" or the portal's message why not.</summary>
        Public Function LoginUSP(loginPath As String, fields As String, leistung As String) As String
            Dim html As String = Page("https://mein.usp.gv.at" & loginPath, fields)
            If Find(html, "title") <> "Mein USP" Then Return "USP: " & Find(html, "div class=""alert[^""]*""")
            Vergleichswert = Find(html, "div id=""vergleichswert""")
            html = Page("https://www.usp.gv.at/linkaufloesung/applikation-flow?leistung=" & leistung & "&quelle=USP&flow=LO")
            Dim action = Regex.Match(html, "<form[^>]*action=""([^""]+)""").Groups(1).Value
            Dim saml = Regex.Match(html, "name=""SAMLResponse"" value=""([^""]*)""").Groups(1).Value
            If action = "" Then Return "Weiterleitung vom USP fehlgeschlagen"
            html = Page(action, Form("SAMLResponse", saml, "RelayState", Regex.Match(html, "name=""RelayState"" value=""([^""]*)""").Groups(1).Value))
            Return If(Status = 200, "", "Anmeldung an der Anwendung fehlgeschlagen")
        End Function
        Public Vergleichswert As String = ""

        Public Sub Logout()
            Page("https://sso.sozialversicherung.at/ibsys-sso/logout")
            Page("https://www.usp.gv.at/uspGlobalLogout/logout.jsp")
        End Sub
    End Class

End Namespace
