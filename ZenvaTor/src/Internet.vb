Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web
Imports HtmlAgilityPack

''' <summary>
''' HTTP client of the portal jobs. One instance is one session: its cookies are kept across
''' calls. A postData makes the call a form POST, otherwise GET; a localFile receives the body.
''' Requests go through sys_internet_proxy (http) or sys_internet_proxy_ssl (https), a blank
''' setting meaning none; a request without any answer is repeated sys_internet_urlretrycount times.
''' A form read by getFormFields is an array: (0) method, (1) action, then one {name, value}
''' pair per field a browser would send; a value of Nothing leaves the field out.
''' </summary>
Public Class Internet
    ''' <summary>
    ''' Body of the last response, decoded with the charset found for it; getURL resets it to ""
    ''' when an attempt ends without any answer.
    ''' </summary>
    Public httpResponse As String = ""
    Public httpStatusCode As Integer
    Public responseURL As String = ""
    Public headers As New WebHeaderCollection
    Public isdebug As Boolean

    ''' <summary>
    ''' Session cookie jar: request stores every Set-Cookie it sees, including those on redirect
    ''' hops, and sends the matching Cookie header by hand on each hop.
    ''' </summary>
    Private cookies As New CookieContainer
    ''' <summary>
    ''' Charset of the last response. request encodes postData with it and makeURLString encodes
    ''' values with it, so a form is posted back in its page's charset. It starts as UTF-8.
    ''' </summary>
    Private pageEncoding As Encoding = Encoding.UTF8

    Public Function getURL(url As String, Optional user As String = "", Optional pass As String = "", Optional localFile As String = "", Optional postData As String = "", Optional referer As String = "") As Boolean
        ' The first attempt plus the retry setting, with a negative setting counted as zero; e.g.
        ' a setting of 2 gives 3 attempts.
        Dim tries As Integer = Math.Max(0, CInt(sys_internet_urlretrycount)) + 1
        For i As Integer = 1 To tries
            Try
                ' An answered error status such as 404 comes back as False without an exception,
                ' so it ends the loop at once.
                Return request(url, user, pass, localFile, postData, referer)
            Catch ex As Exception
                ' Cleared so a caller does not read the previous request's results after a failed
                ' attempt.
                httpResponse = "" : httpStatusCode = 0 : headers = New WebHeaderCollection
                doLogDbg("Internet: " & url & " (" & i & "/" & tries & "): " & ex.Message, "Internet", "Debug", False)
                ' Only a request that got no answer at all is repeated.
                If Not TypeOf ex Is WebException Then Exit For
                ' One second between attempts, none after the last.
                If i < tries Then Threading.Thread.Sleep(1000)
            End Try
        Next
        Return False
    End Function

    Public Function getURLnetdl(url As String, Optional user As String = "", Optional pass As String = "", Optional localFile As String = "", Optional postData As String = "", Optional referer As String = "") As Boolean
        Return getURL(url, user, pass, localFile, postData, referer)
    End Function

    Private Function request(url As String, user As String, pass As String, localFile As String, postData As String, referer As String) As Boolean
        Dim ok As Boolean
        Dim resp As HttpWebResponse
        ' Encoded once, before the first hop; it becomes Nothing when a redirect turns the request
        ' into a GET.
        Dim post As Byte() = If(postData = "", Nothing, pageEncoding.GetBytes(postData))
        ' At most 21 requests: the first plus 20 redirects. At hop 20 the 3xx answer is kept as it
        ' is, and the 2xx check below makes the call return False.
        For hop As Integer = 0 To 20
            Dim req As HttpWebRequest = WebRequest.Create(url)
            ' Redirects are followed by hand so that cookies from every hop are stored and the
            ' POST rule below applies.
            req.AllowAutoRedirect = False
            req.UserAgent = "Mozilla/5.0"
            req.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            ' Chosen per hop from the target's scheme, so a redirect from http to https switches
            ' to the SSL proxy setting.
            Dim proxy As String = Trim(If(req.RequestUri.Scheme = Uri.UriSchemeHttps, sys_internet_proxy_ssl, sys_internet_proxy))
            If proxy = "" Then
                req.Proxy = Nothing
            Else
                req.Proxy = New WebProxy(If(proxy.Contains("://"), proxy, "http://" & proxy))
            End If
            Dim ck As String = cookies.GetCookieHeader(req.RequestUri)
            If ck <> "" Then req.Headers("Cookie") = ck
            ' The credentials go with every hop, including redirects to other hosts.
            If user <> "" Then req.Credentials = New NetworkCredential(user, pass)
            If referer <> "" Then req.Referer = referer
            If post IsNot Nothing Then
                req.Method = "POST"
                req.ContentType = "application/x-www-form-urlencoded"
                req.ContentLength = post.Length
                Using s As Stream = req.GetRequestStream()
                    s.Write(post, 0, post.Length)
                End Using
            End If
            ok = True
            ' An error status that came with a response is kept as the answer with ok False. An
            ' exception without a response propagates to getURL, which may retry.
            Try
                resp = req.GetResponse()
            Catch ex As WebException When ex.Response IsNot Nothing
                resp = ex.Response
                ok = False
            End Try
            If isdebug Then doLogDbg("Internet: " & req.Method & " " & url & " -> " & CInt(resp.StatusCode), "Internet", "Debug", False)
            ' Stored for the request's folder, so a cookie without a Path is sent to the whole folder as in a browser.
            Dim sc As String = resp.Headers("Set-Cookie")
            If sc <> "" Then
                Try
                    cookies.SetCookies(New Uri(resp.ResponseUri, "./"), sc)
                Catch ex As CookieException
                    cookies.SetCookies(resp.ResponseUri, sc)
                End Try
            End If
            Dim target As String = resp.Headers("Location")
            ' Redirects stop on a non-3xx status, on a 3xx without Location, or at the last hop.
            If CInt(resp.StatusCode) \ 100 <> 3 OrElse target = "" OrElse hop = 20 Then Exit For
            ' Resolved against the current response URL, so relative Location values work.
            url = New Uri(resp.ResponseUri, target).AbsoluteUri
            ' Only 307 and 308 repeat the POST body. After 301, 302 or 303 the next hop has no
            ' body and so is sent as a GET.
            If resp.StatusCode <> 307 And resp.StatusCode <> 308 Then post = Nothing
            ' Intermediate responses are closed here; the final one is disposed by the Using block
            ' below.
            resp.Close()
        Next
        Using resp
            httpStatusCode = resp.StatusCode
            responseURL = resp.ResponseUri.AbsoluteUri
            headers = resp.Headers
            Dim ms As New MemoryStream
            resp.GetResponseStream().CopyTo(ms)
            Dim body As Byte() = ms.ToArray()
            ' The charset is taken first from Content-Type; & "" keeps a missing header from
            ' failing the match.
            Dim m As Match = Regex.Match(resp.ContentType & "", "charset=[""']?([\w.:-]+)", RegexOptions.IgnoreCase)
            ' The fallback is a meta charset within the first 4096 bytes, read as ASCII.
            If Not m.Success Then m = Regex.Match(Encoding.ASCII.GetString(body, 0, Math.Min(body.Length, 4096)), "<meta[^>]+charset=[""']?([\w.:-]+)", RegexOptions.IgnoreCase)
            ' Reset on each response so one page's charset does not carry over to the next; an
            ' unknown charset name also leaves UTF-8.
            pageEncoding = Encoding.UTF8
            If m.Success Then
                Try
                    pageEncoding = Encoding.GetEncoding(m.Groups(1).Value)
                Catch ex As ArgumentException
                End Try
            End If
            httpResponse = pageEncoding.GetString(body)
            ' True only when GetResponse did not throw and the final status is 2xx.
            ok = ok And httpStatusCode \ 100 = 2
            ' The raw bytes are written only on success, so a file is never created from an error
            ' page.
            If ok And localFile <> "" Then
                Directory.CreateDirectory(Path.GetDirectoryName(localFile))
                File.WriteAllBytes(localFile, body)
            End If
        End Using
        Return ok
    End Function

    ''' <summary>File name the last response gave in its Content-Disposition header, or "".</summary>
    Public Function getAttachment() As String
        ' Takes both filename="x" and filename*=UTF-8''x forms, whichever comes first; e.g.
        ' filename*=UTF-8''a%20b.pdf gives "a%20b.pdf", unescaped to "a b.pdf".
        Dim m As Match = Regex.Match(headers("Content-Disposition") & "", "filename\*?=(?:[\w-]+'[\w-]*')?""?([^"";]+)", RegexOptions.IgnoreCase)
        Return If(m.Success, Uri.UnescapeDataString(m.Groups(1).Value.Trim()), "")
    End Function

    Public Function UTF8URLEncode(s As String) As String
        ' Always UTF-8, unlike makeURLString, which follows the page's charset.
        Return HttpUtility.UrlEncode(s, Encoding.UTF8)
    End Function

    ''' <summary>The form named formName (name, or id where it has no name) or with the id formId, the first form when both are empty; Nothing when there is none.</summary>
    Public Function getFormFields(html As String, Optional formName As String = "", Optional formId As String = "") As Object
        ' Turns Nothing into "" for the IndexOf and Substring calls below.
        html &= ""
        Dim doc As New HtmlDocument
        doc.LoadHtml(html)
        For Each f As HtmlNode In doc.DocumentNode.Descendants("form")
            Dim fname As String = f.GetAttributeValue("name", "")
            ' The name filter passes a form whose name equals formName, or an unnamed form whose
            ' id equals it. When both filters are given, both must pass.
            If formName <> "" AndAlso fname <> formName AndAlso Not (fname = "" AndAlso f.Id = formName) Then Continue For
            If formId <> "" AndAlso f.Id <> formId Then Continue For
            ' Parsed on its own: the parser does not nest the fields under the form node.
            Dim e As Integer = html.IndexOf("</form", f.StreamPosition + 1, StringComparison.OrdinalIgnoreCase)
            Dim part As New HtmlDocument
            part.LoadHtml(html.Substring(f.StreamPosition, If(e < 0, html.Length, e) - f.StreamPosition))
            ' The method defaults to "get" and is not lowercased. The action is entity-decoded,
            ' e.g. "a.php?x=1&amp;y=2" becomes "a.php?x=1&y=2".
            Dim fields As New List(Of Object) From {f.GetAttributeValue("method", "get"), HtmlEntity.DeEntitize(f.GetAttributeValue("action", ""))}
            Dim submitted As Boolean = False
            ' Document order keeps the fields in page order and decides which submit control
            ' counts as first.
            For Each n As HtmlNode In part.DocumentNode.Descendants()
                Dim name As String = HtmlEntity.DeEntitize(n.GetAttributeValue("name", ""))
                If name = "" OrElse n.Attributes("disabled") IsNot Nothing Then Continue For
                Dim value As String = HtmlEntity.DeEntitize(n.GetAttributeValue("value", ""))
                Select Case n.Name
                    Case "input"
                        ' A missing type counts as "text". Text, hidden, password and unknown
                        ' types fall through with their value attribute.
                        Select Case n.GetAttributeValue("type", "text").ToLower()
                            Case "checkbox", "radio"
                                If n.Attributes("checked") Is Nothing Then Continue For
                                ' A checked box without a value attribute sends "on", as a browser
                                ' does.
                                If n.Attributes("value") Is Nothing Then value = "on"
                            Case "submit"
                                ' Only the first submit input or submit button is kept, standing
                                ' for the clicked one.
                                If submitted Then Continue For
                                submitted = True
                            Case "button", "reset", "image", "file"
                                Continue For
                        End Select
                    Case "button"
                        ' A button without a type is a submit button.
                        If submitted OrElse n.GetAttributeValue("type", "submit").ToLower() <> "submit" Then Continue For
                        submitted = True
                    Case "textarea"
                        value = HtmlEntity.DeEntitize(n.InnerText)
                    Case "select"
                        Dim opts As OptionList = readOptions(n)
                        ' A select without options is left out; otherwise it sends the selected
                        ' option's value, or the first option's.
                        If opts.count = 0 Then Continue For
                        value = opts.selectedValue
                    Case Else
                        Continue For
                End Select
                ' The same name may appear more than once, e.g. several checked boxes sharing a
                ' name.
                fields.Add(New String() {name, value})
            Next
            Return fields.ToArray()
        Next
        Return Nothing
    End Function

    ''' <summary>Sets a field (Nothing leaves it out of the post); a new field goes after afterField, or at the end.</summary>
    Public Sub setArrField(ByRef arr As Object, name As String, value As Object, Optional afterField As String = "")
        ' Nothing stays Nothing, so makeURLString leaves the field out.
        Dim v As String = If(value Is Nothing, Nothing, CStr(value))
        Dim l As New List(Of Object)(CType(arr, Object()))
        Dim pos As Integer = l.Count
        ' The scan starts at index 2, past method and action.
        For i As Integer = 2 To l.Count - 1
            Dim p As String() = TryCast(l(i), String())
            If p Is Nothing Then Continue For
            If p(0) = name Then
                ' p is the same array that arr holds, so only the first field with this name is
                ' changed in place and arr is not rebuilt.
                p(1) = v
                Return
            End If
            ' The last field named afterField decides the position; e.g. {m, a, {x}, {y}} with
            ' afterField "x" gives pos 3, between x and y.
            If afterField <> "" AndAlso p(0) = afterField Then pos = i + 1
        Next
        l.Insert(pos, New String() {name, v})
        arr = l.ToArray()
    End Sub

    ''' <summary>
    ''' Returns the first field's value; Nothing both when the name is missing and when the field
    ''' was set to Nothing.
    ''' </summary>
    Public Function getArrField(arr As Object, name As String) As Object
        For Each e As Object In CType(arr, Object())
            Dim p As String() = TryCast(e, String())
            If p IsNot Nothing AndAlso p(0) = name Then Return p(1)
        Next
        Return Nothing
    End Function

    ''' <summary>The fields as a form body; encode URL-encodes the values in the page's charset.</summary>
    Public Function makeURLString(arr As Object, Optional encode As Boolean = True) As String
        Dim parts As New List(Of String)
        For Each e As Object In CType(arr, Object())
            Dim p As String() = TryCast(e, String())
            ' Only values are encoded, not names; e.g. {"q", "a b"} gives "q=a+b".
            If p IsNot Nothing AndAlso p(1) IsNot Nothing Then parts.Add(p(0) & "=" & If(encode, HttpUtility.UrlEncode(p(1), pageEncoding), p(1)))
        Next
        Return String.Join("&", parts)
    End Function

    Public Function getSelectOptions(html As String, name As String) As OptionList
        Dim doc As New HtmlDocument
        doc.LoadHtml(html & "")
        For Each s As HtmlNode In doc.DocumentNode.Descendants("select")
            ' The first select with that name wins; with no match, an empty list with selectedID
            ' -1 is returned.
            If s.GetAttributeValue("name", "") = name Then Return readOptions(s)
        Next
        Return New OptionList
    End Function

    Private Function readOptions(sel As HtmlNode) As OptionList
        Dim ol As New OptionList
        For Each o As HtmlNode In sel.Descendants("option")
            Dim text As String = HtmlEntity.DeEntitize(o.InnerText).Trim()
            ' An option without a value attribute uses its trimmed text as the value.
            ol.Options.Add(New OptionList.Entry With {.Text = text, .Value = If(o.Attributes("value") Is Nothing, text, HtmlEntity.DeEntitize(o.GetAttributeValue("value", "")))})
            ' Only the first option marked selected counts.
            If ol.selectedID < 0 AndAlso o.Attributes("selected") IsNot Nothing Then ol.selectedID = ol.Options.Count - 1
        Next
        If ol.selectedID < 0 AndAlso ol.count > 0 Then ol.selectedID = 0
        Return ol
    End Function

    ''' <summary>Text of the next tag cell (e.g. "TD") from pos on, pos moved past it; vbNullChar when there is none.</summary>
    Public Function getTableData(html As String, ByRef pos As Integer, tag As String, Optional tagClass As String = "") As String
        Do
            ' InStr positions are 1-based, and a pos below 1 is treated as 1. The tag is matched
            ' case-insensitively.
            Dim s As Integer = InStr(Math.Max(pos, 1), html, "<" & tag, CompareMethod.Text)
            If s = 0 Then Return vbNullChar
            Dim gt As Integer = InStr(s, html, ">")
            Dim e As Integer = If(gt = 0, 0, InStr(gt, html, "</" & tag, CompareMethod.Text))
            If e = 0 Then Return vbNullChar
            ' e.g. "</TD" found at 100 gives pos 104, the ">" of "</TD>". A skipped cell also
            ' moves pos on.
            pos = e + tag.Length + 2
            ' Only the start tag is tested, and tagClass must come first in the class attribute;
            ' \b keeps "row" from matching "rows".
            If tagClass = "" OrElse Regex.IsMatch(Mid(html, s, gt - s), "class=[""']?" & Regex.Escape(tagClass) & "\b", RegexOptions.IgnoreCase) Then
                ' Inner tags are stripped and entities decoded; the text is not trimmed.
                Return HtmlEntity.DeEntitize(Regex.Replace(Mid(html, gt + 1, e - gt - 1), "<[^>]*>", ""))
            End If
        Loop
    End Function
End Class
