' Stand-in for the edicts file https://edikte.justiz.gv.at/edikte/id/idedi8.nsf/ (Edikte.vb), served through HttpsProxy:
' the search form (input datum = the newest announcement date), the result list of a [DATBMA]>=date query and each
' announcement's page, all made from data/edikte.xml (dates: vorTagen days before today), plus the files the pages name.
Imports System.Xml.Linq

Public Class EdikteServer
    Private Const Base As String = "/edikte/id/idedi8.nsf/"

    Public Shared Sub Serve(x As HttpsProxy.Exchange)
        Dim d As XElement = XDocument.Load(IO.Path.Combine(DataDir, "edikte.xml")).Root
        Dim path As String = "/" & Uri.UnescapeDataString(x.Url.AbsolutePath).TrimStart("/"c)
        Dim query As String = Uri.UnescapeDataString(x.Url.Query)
        Dim edikte = d.Elements("edikt").OrderByDescending(Function(e) day(e, "vorTagen")).ToList()
        Dim html As String = Nothing
        If path = Base & "suche!OpenForm&subf=e" Then
            html = "<html><head><title>Ediktsdatei - Suche</title></head><body><form name=""Main"" method=""post"" action=""" & Base & "suche?OpenForm&amp;Seq=1"">" &
                   "<input type=""hidden"" name=""datum"" value=""" & If(edikte.Any(), day(edikte(0), "vorTagen").ToString("dd.MM.yyyy"), "") & """>" &
                   "<input type=""text"" name=""name"" value=""""><input type=""submit"" value=""Suchen""></form></body></html>"
        ElseIf path = Base & "suchedi" Then
            Dim m = Text.RegularExpressions.Regex.Match(query, "\[DATBMA\]>=(\d\d\.\d\d\.\d{4})")
            Dim von As Date = If(m.Success, Date.ParseExact(m.Groups(1).Value, "dd.MM.yyyy", Nothing), Date.MaxValue)
            Dim hits = edikte.Where(Function(e) day(e, "vorTagen") >= von).ToList()
            html = "<html><body><div class=""topergebnisliste"">" & hits.Count & " Treffer</div><table>" &
                   String.Concat(hits.Select(Function(e) "<tr><td><a href=""javascript:subOpenXMLWithHistory('" & e.@id & "','0')"">" & e.@az & "</a></td><td>" &
                                                     e.@gericht & "</td><td>" & enc(debtor(e)) & "</td><td>" & day(e, "vorTagen").ToString("dd.MM.yyyy") & "</td></tr>")) & "</table></body></html>"
        ElseIf path.StartsWith(Base & "0/") AndAlso path.EndsWith("!OpenDocument") Then
            Dim e As XElement = edikte.FirstOrDefault(Function(k) path = Base & "0/" & k.@id & "!OpenDocument")
            If e IsNot Nothing Then
                Dim beschluss As String = day(e, "beschlussVorTagen").ToString("dd.MM.yyyy")
                html = "<html><head><title>" & e.@gericht & ", " & e.@az & " - " & e.@art & " - " & enc(debtor(e)) & "</title>" &
                       "<link rel=""stylesheet"" type=""text/css"" href=""/edikte/css/edikte.css""></head><body><img src=""/edikte/img/wappen.png"" alt=""Wappen"">" &
                       "<h2>" & e.@gericht & " (" & e.@gerichtId & "), " & e.@az & "</h2><p>Bekannt gemacht am " & day(e, "vorTagen").ToString("dd.MM.yyyy") & "</p>" &
                       String.Concat(e.Elements("dl").Select(Function(l) "<dl><dt>" & l.@t & ":</dt><dd>" &
                           String.Join("<br>", l.Value.Replace("{beschluss}", beschluss).Split({vbLf}, StringSplitOptions.None).Select(Function(z) enc(z.Trim()))) & "</dd></dl>")) &
                       "<p>Beschluss vom " & beschluss & "</p></body></html>"
            End If
        Else
            Dim f As XElement = d.Elements("datei").FirstOrDefault(Function(k) k.@pfad = path)
            If f IsNot Nothing Then
                x.Headers("Content-Type") = f.@typ
                x.Body = If(f.@base64 IsNot Nothing, Convert.FromBase64String(f.@base64), Text.Encoding.UTF8.GetBytes(f.Value))
                Return
            End If
        End If
        If html Is Nothing Then
            x.Status = 404
            html = "<html><body>Dokument nicht gefunden</body></html>"
        End If
        x.Headers("Content-Type") = "text/html; charset=utf-8"
        x.Body = Text.Encoding.UTF8.GetBytes(html)
    End Sub

    Private Shared Function day(e As XElement, attr As String) As Date
        Return Today.AddDays(-CInt(e.Attribute(attr)))
    End Function

    ' The debtor's first line (name).
    Private Shared Function debtor(e As XElement) As String
        Return e.Elements("dl").First(Function(l) l.@t = "Schuldner").Value.Split(vbLf(0))(0).Trim()
    End Function

    Private Shared Function enc(s As String) As String
        Return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function
End Class
