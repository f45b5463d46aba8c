' The tax office's databox entries of data/finon.xml as both the web services (FinOnWebService) and the portal pages
' hand them out: their fields, their file name (as the service names notices) and their file, made at request time
' from the data: a notice PDF carrying title, tax number, notice date and name; a notice information (BINFO) XML.
' Dates in the data are days relative to today (zust="-2": delivered two days ago), so the entries stay current.
Imports System.Xml.Linq

Public Module FinOnFiles
    Public Function Entries(d As XElement, tid As String) As IEnumerable(Of XElement)
        Return d.Elements("teilnehmer").Where(Function(p) p.@tid = tid).Elements("databox")
    End Function

    Public Function Day(s As String) As Date
        Return Today.AddDays(CInt(s))
    End Function

    Public Function Zust(e As XElement) As Date
        Return Day(e.@zust).AddHours(9)
    End Function

    Public Function FaStNr(stnr As String) As String
        Return stnr.Substring(0, 2) & " " & stnr.Substring(2, 3) & "/" & stnr.Substring(5)
    End Function

    ''' <summary>A field of an entry as the service sends it (dates as XML dates).</summary>
    Public Function Field(e As XElement, f As String) As String
        Select Case f
            Case "ts_zust" : Return Xml.XmlConvert.ToString(Zust(e), Xml.XmlDateTimeSerializationMode.Unspecified)
            Case "datbesch" : Return Day(e.@datbesch).ToString("yyyy-MM-dd")
            Case "zrbis" : Return If(e.@zrbis, e.@zrvon)
            Case "filebez" : Return FileName(e)
            Case Else : Return If(CStr(e.Attribute(f)), "")
        End Select
    End Function

    ''' <summary>applkey_Bescheid|Mitteilung_anbringen_FA_number_year_notice date_delivery date.pdf|.xml</summary>
    Public Function FileName(e As XElement) As String
        Return e.@applkey & "_" & If(e.@erltyp = "M", "Mitteilung", "Bescheid") & "_" & e.@anbringen & "_" & e.@stnr.Substring(0, 2) & "_" & e.@stnr.Substring(2) & "_" &
               e.@zrvon & "_" & Day(e.@datbesch).ToString("yyyy-MM-dd") & "_" & Zust(e).ToString("yyyy-MM-dd") & "." & e.@fileart.ToLower()
    End Function

    Public Function Content(e As XElement) As Byte()
        If e.@fileart.ToLower() = "xml" Then
            Dim x As New XElement("Bescheidinformation", From b In e.Elements("bescheid") Select New XElement("Bescheid",
                New XElement("FASTNR", e.@stnr), New XElement("Bescheiddatum", Day(b.@datbesch).ToString("yyyy-MM-dd")), New XElement("Zeitraum", b.@zr),
                New XElement("Abgabenart", b.@art), New XElement("Abgabenarttext", b.@text), New XElement("Bescheidart", b.@bescheidart),
                New XElement("Spruchbetrag", b.@betrag), New XElement("Vorsoll", b.@vorsoll), New XElement("Name", e.@name)))
            Return Text.Encoding.UTF8.GetBytes(x.ToString())
        End If
        Return Pdf(e.@title, "<p>Steuernummer " & FaStNr(e.@stnr) & "</p><p>" & Net.WebUtility.HtmlEncode(e.@name) & "</p><p>" & e.@title & " vom " &
                   Day(e.@datbesch).ToString("dd.MM.yyyy") & "</p>" & e.Value)
    End Function

    ''' <summary>A PDF of title and HTML body, made with the program's own HTML-to-PDF class.</summary>
    Public Function Pdf(title As String, body As String) As Byte()
        Dim f As String = IO.Path.GetTempFileName()
        Try
            Dim p As New ZenvaTor.PDF
            p.setTitleSubject(title)
            p.ConvertHtmlToFile("<html><body><h1>" & title & "</h1>" & body & "</body></html>", "", f)
            Return IO.File.ReadAllBytes(f)
        Finally
            IO.File.Delete(f)
        End Try
    End Function
End Module
