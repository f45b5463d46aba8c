Imports System.Text.RegularExpressions
Imports PdfSharp.Fonts
Imports TheArtOfDev.HtmlRenderer.Core.Entities
Imports TheArtOfDev.HtmlRenderer.PdfSharp

''' <summary>
''' HTML to PDF (A4) with HtmlRenderer.PdfSharp. Style sheets and images are read from files
''' relative to the HTML file's folder (or baseUrl); the title set by setTitleSubject goes into
''' the document's title and subject.
''' </summary>
Public Class PDF
    ''' <summary>
    ''' Shared because the font resolver is a process-wide PdfSharp setting; the lock keeps two
    ''' conversions from installing it at once.
    ''' </summary>
    Private Shared fontLock As New Object
    Private title As String = ""

    Public Sub setTitleSubject(s As String)
        title = s
    End Sub

    Public Sub ConvertHtmlFileToFile(htmlFile As String, pdfFile As String)
        Dim b As Byte() = File.ReadAllBytes(htmlFile)
        Dim html As String
        Try
            ' Strict UTF-8 throws on invalid bytes, and the file is then read as Windows-1252; a
            ' leading BOM character is removed.
            html = New UTF8Encoding(False, True).GetString(b).TrimStart(ChrW(&HFEFF))
        Catch ex As DecoderFallbackException
            html = Encoding.GetEncoding(1252).GetString(b)
        End Try
        ConvertHtmlToFile(html, Path.GetDirectoryName(Path.GetFullPath(htmlFile)), pdfFile)
    End Sub

    Public Sub ConvertHtmlToFile(html As String, baseUrl As String, pdfFile As String)
        SyncLock fontLock
            ' Only the first conversion installs the resolver and the Courier New mapping.
            If GlobalFontSettings.FontResolver Is Nothing Then
                GlobalFontSettings.FontResolver = New DejaVuFonts
                PdfGenerator.AddFontFamilyMapping("Courier New", "DejaVu Sans Mono")
            End If
        End SyncLock
        Dim cfg As New PdfGenerateConfig With {.PageSize = PdfSharp.PageSize.A4}
        cfg.SetMargins(28)
        Dim doc As PdfSharp.Pdf.PdfDocument = PdfGenerator.GeneratePdf(html, cfg, Nothing,
            Sub(s As Object, e As HtmlStylesheetLoadEventArgs)
                Dim f As String = localFile(e.Src, baseUrl)
                ' Remote or missing style sheets become empty, so nothing is fetched.
                e.SetStyleSheet = If(f Is Nothing, "", File.ReadAllText(f))
            End Sub,
            Sub(s As Object, e As HtmlImageLoadEventArgs)
                Dim f As String = localFile(e.Src, baseUrl)
                e.Handled = True
                ' Handled with an empty callback, so an image not found locally is left out
                ' instead of being loaded by the renderer.
                If f Is Nothing Then e.Callback() Else e.Callback(f)
            End Sub)
        ' "" when setTitleSubject was never called.
        doc.Info.Title = title
        doc.Info.Subject = title
        doc.Save(pdfFile)
    End Sub

    ''' <summary>The file a src names, relative to baseDir; Nothing for other hosts and missing files.</summary>
    Private Shared Function localFile(src As String, baseDir As String) As String
        ' Web, protocol-relative and data sources are never resolved.
        If src Is Nothing OrElse Regex.IsMatch(src, "^(https?:|//|data:)", RegexOptions.IgnoreCase) Then Return Nothing
        If src.StartsWith("file:", StringComparison.OrdinalIgnoreCase) Then src = New Uri(src).LocalPath
        ' Drops the query and fragment and decodes escapes; e.g. "img/a%20b.png?v=2" gives "img/a
        ' b.png".
        src = Uri.UnescapeDataString(src.Split("?"c, "#"c)(0))
        ' With no baseDir, a relative path is resolved against the current directory.
        Dim f As String = If(Path.IsPathRooted(src) OrElse baseDir = "", src, Path.Combine(baseDir, src))
        Return If(File.Exists(f), f, Nothing)
    End Function

    ''' <summary>Fonts for PdfSharp from the DejaVu files (the GDI lookup does not work under Mono).</summary>
    Private Class DejaVuFonts
        Implements IFontResolver

        Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Dim f As String = LCase(familyName), n As String = "DejaVuSans", it As String = "Oblique"
            If f.Contains("mono") OrElse f.Contains("courier") Then
                n = "DejaVuSansMono"
            ElseIf f.Contains("times") OrElse (f.Contains("serif") AndAlso Not f.Contains("sans")) Then
                n = "DejaVuSerif" : it = "Italic"
            End If
            ' e.g. bold italic "Times" gives "DejaVuSerif-BoldItalic", and bold "Courier New"
            ' gives "DejaVuSansMono-Bold".
            If isBold Or isItalic Then n &= "-" & If(isBold, "Bold", "") & If(isItalic, it, "")
            Return New FontResolverInfo(n)
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            ' Uses the first file with this face name anywhere under /usr/share/fonts.
            Return File.ReadAllBytes(Directory.GetFiles("/usr/share/fonts", faceName & ".ttf", SearchOption.AllDirectories)(0))
        End Function
    End Class
End Class
