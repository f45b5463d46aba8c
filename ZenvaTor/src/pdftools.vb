' Extracts fields from PDF letters and account statements with the PdfPig library: deadlines, tax
' numbers, titles, procedure codes, question text, dates and booking lines. Two approaches sit
' side by side. getPDFPropertiesSONST and getFristtextfromPDF walk layout-analysed text lines,
' with nearest-neighbour words grouped into Docstrum blocks, and react to fixed German marker
' phrases. getPDFProperties and the other readers search the raw page text for markers and cut
' fixed-length substrings after them, sharing getTEXTfromPDF and getFASTNRList. Most readers catch
' exceptions and return "", an empty list, DateTime.MinValue or -1, while getPDFPropertiesSONST,
' getFristtextfromPDF and GetSVSJahresBuchungen let them propagate.
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Members keep no state between calls, and each public reader opens and disposes its own PdfPig
''' document by file name, except getFristtextfromPDF, which works on a document passed in and
''' leaves it open.
''' </summary>
Public Class pdftools
    ' ausgelagert in eine eigene Class - PDF Funktionen
    Public Class PDFProperties
        Public Titel As String
        Public Betreff As String
        Public TitelInhalt As String
        Public Frist As String
        Public Fristtext As String
        Public FASTNR As String
        Public Verf As String
        Public VerfCode As Integer
    End Class
    ''' <summary>
    ''' Page texts from getTEXTfromPDF; pagecount is the page count reported by the document, not
    ''' the array length.
    ''' </summary>
    Public Class pdftext
        Public pagecount As Integer
        Public pagetext() As String
    End Class
    ''' <summary>
    ''' One tax number from getFASTNRList, stored as digits only, with geloescht set when "gelöscht"
    ''' follows it closely.
    ''' </summary>
    Public Class FASTNRSET
        Public fastnr As String
        Public geloescht As Boolean
    End Class
    ''' <summary>
    ''' Turns a German-formatted amount into a Double. Thousands dots are removed, the decimal comma
    ''' becomes a dot and the euro sign is dropped before Val parses it, so "1.234,56 €" becomes
    ''' "1234.56 " and then 1234.56. Val stops at the first character it cannot read and gives 0
    ''' when nothing numeric leads.
    ''' </summary>
    Public Function conv2val(ByVal vx As String) As Double
        Return Val(vx.Replace(".", "").Replace(",", ".").Replace("€", ""))
    End Function
    ''' <summary>
    ''' Inserts a space between a lowercase letter and a following uppercase letter to part words
    ''' that extraction ran together, e.g. "zahlenSie" becomes "zahlen Sie". No space is added when
    ''' the uppercase letter is followed by whitespace, and only ASCII a-z and A-Z count, so umlauts
    ''' never trigger it.
    ''' </summary>
    Public Function AutoSpacer(ByVal InputString As String) As String
        Dim pattern As String = "(?<=[a-z])(?=[A-Z](?!\s))"
        Dim replacement As String = " "
        Return System.Text.RegularExpressions.Regex.Replace(InputString, pattern, replacement)
    End Function

    ''' <summary>
    ''' Collapses any run of three or more line breaks (CRLF, CR or LF, each counted as one) into a
    ''' single CRLF; runs of one or two stay, so a single blank line between paragraphs survives.
    ''' </summary>
    Public Function AutoCRLF(ByVal InputString As String) As String
        Dim pattern As String = "(\r\n|\r|\n){3,}"
        Dim replacement As String = vbCrLf
        Return System.Text.RegularExpressions.Regex.Replace(InputString, pattern, replacement)
    End Function
    ''' <summary>
    ''' Reads title, deadline, question text, tax number and procedure from the text lines of every
    ''' page; the metadata is not used, so Titel and Betreff stay "". Each field comes from its
    ''' first occurrence only, guarded by its gefunden flag, and the method returns as soon as all
    ''' five flags are set, otherwise after the last page. A missing file yields the all-empty
    ''' object.
    ''' </summary>
    Public Function getPDFPropertiesSONST(ByVal pdffilename As String) As PDFProperties
        Dim pp As New PDFProperties

        pp.Titel = ""
        pp.TitelInhalt = ""
        pp.Betreff = ""
        pp.Verf = ""
        pp.Frist = ""
        pp.Fristtext = ""
        pp.FASTNR = ""

        ' Maps procedure codes to names. The array has slots 0 to 99, and only the five listed
        ' codes have text, so any other code looks up Nothing.
        Dim vrz(99) As String
        vrz(29) = "Ersuchen um Ergänzung"
        vrz(34) = "Unbedenklichkeitsbescheinigung"
        vrz(40) = "Beschwerdevorentscheidung"
        vrz(67) = "Bescheidbegründung"
        vrz(72) = "Fristverlängerung"

        Dim fragetext As String = ""
        Dim gefragt As Boolean = False
        Dim gefundenFrist As Boolean = False
        Dim gefundenFragetext As Boolean = False
        Dim gefundenTitel As Boolean = False
        Dim gefundenVerf As Boolean = False
        Dim gefundenZustellung As Boolean = False
        ' Previous text line; title and procedure code are read from the line just before their
        ' marker lines.
        Dim lastString As String = ""

        If fileexists(pdffilename) Then

            Using pdfdoc As UglyToad.PdfPig.PdfDocument = UglyToad.PdfPig.PdfDocument.Open(pdffilename)
                For ct As Integer = 1 To pdfdoc.NumberOfPages
                    Dim pdfpage As UglyToad.PdfPig.Content.Page = pdfdoc.GetPage(ct)
                    ' Letters are grouped into words by nearest-neighbour distance and the words
                    ' into blocks with the Docstrum algorithm; lines are visited block by block,
                    ' so lastString means the previous line in that block order.
                    Dim words As IEnumerable(Of UglyToad.PdfPig.Content.Word) = UglyToad.PdfPig.DocumentLayoutAnalysis.WordExtractor.NearestNeighbourWordExtractor.Instance.GetWords(pdfpage.Letters)
                    If words.Any Then
                        Dim blocks As Object = UglyToad.PdfPig.DocumentLayoutAnalysis.PageSegmenter.DocstrumBoundingBoxes.Instance.GetBlocks(words)
                        For b As Integer = 0 To blocks.count - 1
                            For l As Integer = 0 To blocks(b).TextLines.Count - 1
                                Dim textline As UglyToad.PdfPig.DocumentLayoutAnalysis.TextLine = blocks(b).TextLines(l)
                                ' Tax number: the first "dd ddd/dddd" match on a line beginning
                                ' "Ihre Steuernummer:" is kept with its space and slash, e.g. "12
                                ' 345/6789". A line without a match leaves the flag unset, so a
                                ' later line can still supply it.
                                If gefundenZustellung = False And textline.Text.StartsWith("Ihre Steuernummer:") Then
                                    Dim rz As New Regex("\d{2} \d{3}/\d{4}")
                                    Dim m As Match = rz.Match(textline.Text)
                                    If m.Success Then
                                        pp.FASTNR = m.ToString
                                        gefundenZustellung = True
                                        If gefundenFrist And gefundenFragetext And gefundenTitel And gefundenVerf And gefundenZustellung Then
                                            Return pp
                                        End If
                                    End If
                                End If
                                ' The procedure code sits on the line just before
                                ' "Bankverbindung:". If that line starts with "Verf", its first
                                ' run of digits, dots or commas is the code, e.g. "Verf 67" gives
                                ' VerfCode 67 and Verf "Bescheidbegründung". Codes without a name
                                ' are logged and leave Verf "".
                                If gefundenVerf = False And textline.Text.StartsWith("Bankverbindung:") Then
                                    If lastString.StartsWith("Verf") Then
                                        Dim revrz As Match = System.Text.RegularExpressions.Regex.Match(lastString, "[\d.,]+")
                                        If revrz.Success Then
                                            pp.VerfCode = CInt(revrz.Value)
                                            pp.Verf = vrz(CInt(revrz.Value))
                                            If IsNothing(pp.Verf) = True Then
                                                pp.Verf = ""
                                            End If
                                            If pp.Verf = "" Then
                                                doLogDbg("unbekannter VerfCode:" & lastString, "PDF Analyse", "Debug", False)
                                            End If
                                        Else
                                            doLogDbg("unbekannter VerfCode:" & lastString, "PDF Analyse", "Debug", False)
                                        End If
                                        gefundenVerf = True
                                    ElseIf lastString.StartsWith("Vorh") Then
                                        pp.Verf = "Vorhalt"
                                    End If
                                End If
                                ' The title is the line directly before the salutation "Guten
                                ' Tag,", so it is "" when the salutation is the very first line
                                ' visited.
                                If gefundenTitel = False And textline.Text.StartsWith("Guten Tag,") Then
                                    pp.TitelInhalt = lastString
                                    gefundenTitel = True
                                    If gefundenFrist And gefundenFragetext And gefundenTitel And gefundenVerf And gefundenZustellung Then
                                        Return pp
                                    End If
                                End If
                                ' Keeps as text the first match of two digits, any character, two
                                ' digits, any character and four digits found on the deadline
                                ' line.
                                If gefundenFrist = False And textline.Text.StartsWith("Frist zur Beantwortung bis zum:") Then
                                    Dim r As New Regex("\d{2}.\d{2}.\d{4}")
                                    Dim m As Match = r.Match(textline.Text)
                                    If m.Success Then
                                        pp.Frist = m.ToString
                                        gefundenFrist = True
                                        If gefundenFrist And gefundenFragetext And gefundenTitel And gefundenVerf And gefundenZustellung Then
                                            Return pp
                                        End If
                                    End If
                                End If
                                ' Question text: on page 1 collection starts after the line "Was
                                ' brauchen wir von Ihnen?". From page 2 on, while not collecting,
                                ' only a line beginning "Seite " plus the page number (e.g. "Seite
                                ' 2" on page 2) turns it on, and the start marker is no longer
                                ' checked. It stops at "Wie können Sie uns antworten?", where the
                                ' text is cleaned and stored.
                                If gefundenFragetext = False Then
                                    If ct > 1 And gefragt = False Then
                                        If textline.Text.StartsWith("Seite " & ct) Then
                                            gefragt = True
                                        End If
                                    ElseIf gefragt = False And textline.Text.StartsWith("Was brauchen wir von Ihnen?") Then
                                        gefragt = True
                                    ElseIf gefragt And textline.Text.StartsWith("Wie können Sie uns antworten?") Then
                                        gefragt = False
                                        gefundenFragetext = True
                                        pp.Fristtext = AutoCRLF(fragetext)
                                        If gefundenFrist And gefundenFragetext And gefundenTitel And gefundenVerf And gefundenZustellung Then
                                            Return pp
                                        End If
                                    ElseIf gefragt Then
                                        ' Removes the character ChrW(&HF0B7) from each collected
                                        ' line and parts run-together words before the line is
                                        ' appended with a CRLF.
                                        Dim zeilestring As String = textline.Text.Replace(ChrW(&HF0B7), "")
                                        fragetext = fragetext & AutoSpacer(zeilestring) & vbCrLf
                                    End If
                                End If
                                ' Updated only after all checks, so the checks above still see the
                                ' line before the current one.
                                lastString = textline.Text
                            Next
                        Next
                        ' Collection is switched off at each page end; lines on the next page
                        ' before its "Seite" line are not collected. Pages without words skip this
                        ' reset.
                        gefragt = False
                    End If
                Next
            End Using
        End If

        Return pp
    End Function
    ''' <summary>
    ''' Returns only the question text, using the same page switching as getPDFPropertiesSONST on a
    ''' document that is not disposed here. It returns at the end marker; without it, whatever was
    ''' collected through the last page is returned, and "" when nothing was collected.
    ''' </summary>
    Public Function getFristtextfromPDF(ByRef document As UglyToad.PdfPig.PdfDocument) As String
        Dim fragetext As String = ""
        Dim gefragt As Boolean = False
        For ct As Integer = 1 To document.NumberOfPages
            Dim pdfpage As UglyToad.PdfPig.Content.Page = document.GetPage(ct)

            Dim words As Object = UglyToad.PdfPig.DocumentLayoutAnalysis.WordExtractor.NearestNeighbourWordExtractor.Instance.GetWords(pdfpage.Letters)
            ' words is late-bound, so Count is resolved at run time; a page without words leaves
            ' gefragt as it was.
            If words.count > 0 Then
                Dim blocks As Object = UglyToad.PdfPig.DocumentLayoutAnalysis.PageSegmenter.DocstrumBoundingBoxes.Instance.GetBlocks(words)

                For b As Integer = 0 To blocks.count - 1
                    For Each textline As UglyToad.PdfPig.DocumentLayoutAnalysis.TextLine In blocks(b).TextLines
                        If ct > 1 And gefragt = False Then
                            If textline.Text.StartsWith("Seite " & ct) Then
                                gefragt = True
                            End If
                        ElseIf gefragt = False And textline.Text.StartsWith("Was brauchen wir von Ihnen?") Then
                            gefragt = True
                        ElseIf gefragt And textline.Text.StartsWith("Wie können Sie uns antworten?") Then
                            gefragt = False
                            Return AutoCRLF(fragetext)
                        ElseIf gefragt Then
                            Dim zeilestring As String = textline.Text.Replace(ChrW(&HF0B7), "")
                            fragetext = fragetext & AutoSpacer(zeilestring) & vbCrLf
                        End If
                    Next
                Next
                gefragt = False
            End If
        Next

        Return AutoCRLF(fragetext)
    End Function
    ''' <summary>
    ''' Parses the statement on page 1 only into balances and bookings. The text from the first
    ''' "Saldo per" through the amount after the second one is cut out. Line breaks and "|"
    ''' separators are then inserted with regular expressions, and each resulting line is classified
    ''' as a balance, a category heading or a booking.
    ''' </summary>
    Public Function GetSVSJahresBuchungen(ByVal filename As String) As SVSCockpit.SVSJahresBuchungen
        Dim Konten As List(Of SVSCockpit.SVSKontenSaldo) = New List(Of SVSCockpit.SVSKontenSaldo)
        Dim Buchungen As List(Of SVSCockpit.SVSKontenBuchung) = New List(Of SVSCockpit.SVSKontenBuchung)
        Dim pagebuchungen As String

        Using pdfdoc As UglyToad.PdfPig.PdfDocument = UglyToad.PdfPig.PdfDocument.Open(filename)
            Dim PDFpageText As String = pdfdoc.GetPage(1).Text
            ' Searching from StartIDX + 10 skips the first "Saldo per" (9 characters), so the
            ' second occurrence, the closing balance, is found. The end is set three characters
            ' past the next comma, just after its two decimal digits, so the closing amount is
            ' included.
            Dim StartIDX As Integer = PDFpageText.IndexOf("Saldo per")
            Dim EndIDX As Integer = PDFpageText.IndexOf("Saldo per", StartIDX + 10)
            EndIDX = PDFpageText.IndexOf(",", EndIDX) + 3
            pagebuchungen = PDFpageText.Substring(StartIDX, EndIDX - StartIDX)
        End Using

        ' Every amount ends in a comma and two digits, so a line break is appended after each:
        ' "Beitrag -123,45Zuschlag" becomes "Beitrag -123,45" and "Zuschlag" on separate lines.
        Dim pattern As String = ",\d{2}"
        Dim replacement As String = "$0" & vbCrLf
        Dim pagebuchungen2 As String = System.Text.RegularExpressions.Regex.Replace(pagebuchungen, pattern, replacement)

        ' A colon ends a category heading, so a line break follows every colon and each heading
        ' becomes its own line ending in ":".
        pattern = ":"
        replacement = ":" & vbCrLf
        Dim pagebuchungen3 As String = System.Text.RegularExpressions.Regex.Replace(pagebuchungen2, pattern, replacement)

        ' A "|" goes before each + or - that is directly followed by a digit, separating text from
        ' the signed amount: "Beitrag -123,45" becomes "Beitrag |-123,45". A line with two such
        ' signs splits into three parts and is skipped below.
        pattern = "\+\d{1}"
        replacement = "|" & "$0"
        Dim pagebuchungen4 As String = System.Text.RegularExpressions.Regex.Replace(pagebuchungen3, pattern, replacement)

        pattern = "-\d{1}"
        replacement = "|" & "$0"
        Dim pagebuchungsarr As String() = System.Text.RegularExpressions.Regex.Replace(pagebuchungen4, pattern, replacement).Split(vbCrLf)

        Dim kategorie As String = ""
        ' Starts True, so the first heading begins a new category instead of being appended.
        Dim lastwasbuchung As Boolean = True
        For Each bzl As String In pagebuchungsarr
            bzl = bzl.Trim
            ' Opening and closing balances take the amount after "|" and a date from cDate2
            ' applied to SubStr(sarr(0), 10).
            If bzl.StartsWith("Saldo per") Then
                Dim sarr As String() = bzl.Split("|")
                Dim Saldo As New SVSCockpit.SVSKontenSaldo With {.Buchungstext = "Saldo per", .Betrag = conv2val(sarr(1)), .Datum = cDate2(SubStr(sarr(0), 10))}
                Konten.Add(Saldo)
            Else
                ' Consecutive headings nest: "Beiträge:" followed directly by "Pension:" gives
                ' "Beiträge > Pension", while a heading after a booking replaces the category.
                ' Trim(":") strips colons at both ends only.
                If bzl.EndsWith(":") Then
                    If Not lastwasbuchung Then
                        kategorie = kategorie & " > " & bzl.Trim(":")
                    Else
                        kategorie = bzl.Trim(":")
                    End If
                    lastwasbuchung = False
                Else
                    Dim pbarr As String() = bzl.Split("|")
                    ' Only lines with exactly one separator are used. If the text contains "saldo"
                    ' in any case, the line becomes a balance, otherwise a booking in the current
                    ' category. Balance lines do not set lastwasbuchung, so a following heading
                    ' still nests.
                    If pbarr.Length = 2 Then
                        If pbarr(0).ToLower.Contains("saldo") Then
                            Dim Saldo As New SVSCockpit.SVSKontenSaldo With {.Buchungstext = pbarr(0).Trim, .Betrag = conv2val(pbarr(1)), .Datum = cDate2(SubStr(pbarr(0), 10))}
                            Konten.Add(Saldo)
                        Else
                            Dim buchung As SVSCockpit.SVSKontenBuchung = New SVSCockpit.SVSKontenBuchung With {.Betrag = conv2val(pbarr(1)), .Buchungstext = pbarr(0).Trim, .Kategorie = kategorie}
                            Buchungen.Add(buchung)
                            lastwasbuchung = True
                        End If
                    End If
                End If
            End If
        Next
        Return New SVSCockpit.SVSJahresBuchungen() With {.Buchungen = Buchungen, .Salden = Konten}
    End Function
    ''' <summary>
    ''' Returns the date after "bis längstens" on page 1, parsed with German culture from ten
    ''' characters in dd.MM.yyyy form. DateTime.MinValue comes back when the marker is missing or at
    ''' position 0, when the text does not parse, or after a logged exception.
    ''' </summary>
    Public Function getWieRegFristfromPDF(ByVal PDFfilename As String) As DateTime
        Try
            Using pdfdoc As UglyToad.PdfPig.PdfDocument = UglyToad.PdfPig.PdfDocument.Open(PDFfilename)
                Dim p1Text As String = pdfdoc.GetPage(1).Text
                If p1Text IsNot Nothing Then
                    Dim IDX As Integer = p1Text.IndexOf("bis längstens")
                    If IDX > 0 Then
                        ' 13 is the length of "bis längstens", and the extra 1 in the Substring
                        ' skips the space before the date.
                        IDX = IDX + 13
                        Dim frist As DateTime = DateTime.MinValue
                        If DateTime.TryParse(p1Text.Substring(IDX + 1, 10), New System.Globalization.CultureInfo("de-DE"), Globalization.DateTimeStyles.AllowWhiteSpaces, frist) Then
                            Return frist
                        Else
                            Return DateTime.MinValue
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "", False, "Debug")
        End Try
        Return DateTime.MinValue
    End Function
    ''' <summary>
    ''' Reads a filing deadline in weeks from page 1, only for documents containing "Einreichung
    ''' Jahresabschluss". Three phrasings are tried in order, and -1 means none matched or an
    ''' exception was logged.
    ''' </summary>
    Public Function getERVFristfromPDF(ByVal PDFfilename As String) As Integer
        Try
            Using pdfdoc As UglyToad.PdfPig.PdfDocument = UglyToad.PdfPig.PdfDocument.Open(PDFfilename)
                Dim p1Text As String = pdfdoc.GetPage(1).Text
                If p1Text IsNot Nothing Then

                    If p1Text.Contains("Einreichung Jahresabschluss") Then
                        Dim IDX As Integer = p1Text.IndexOf("binnen einer Frist von")
                        If IDX > 0 Then
                            ' 22 and 14 are the marker lengths. The substring starts one character
                            ' after the marker and ends two before "Woche", dropping the
                            ' surrounding spaces, so "binnen einer Frist von vier Wochen" passes
                            ' "vier" to getIntfromWord.
                            IDX = IDX + 22
                            Dim IDE As Integer = p1Text.IndexOf("Woche", IDX)
                            Return getIntfromWord(p1Text.Substring(IDX + 1, IDE - IDX - 2))
                        Else
                            IDX = p1Text.IndexOf("eine Frist von")
                            If IDX > 0 Then
                                IDX = IDX + 14
                                Dim IDE As Integer = p1Text.IndexOf("Woche", IDX)
                                Return getIntfromWord(p1Text.Substring(IDX + 1, IDE - IDX - 2))
                            Else
                                ' Upper-case variant given in days: "BINNEN 14 TAGE" extracts
                                ' "14", which is converted to a number and divided by 7, giving 2;
                                ' the quotient is converted to the Integer return type, so a day
                                ' count that is not a multiple of 7 is rounded.
                                IDX = p1Text.IndexOf("BINNEN")
                                If IDX > 0 Then
                                    IDX = IDX + 6
                                    Dim IDE As Integer = p1Text.IndexOf("TAGE", IDX)
                                    Return p1Text.Substring(IDX + 1, IDE - IDX - 2) / 7
                                End If
                            End If
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "", False, "Debug")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Layout-analyses one page into Docstrum text blocks. It returns Nothing for a page without
    ''' words or when any step throws, and has no declared return type, so callers use the result
    ''' late-bound.
    ''' </summary>
    Private Function getBlocks(ByRef PDFDoc As UglyToad.PdfPig.PdfDocument, ByVal pageNr As Integer)
        Try
            Dim page As UglyToad.PdfPig.Content.Page = PDFDoc.GetPage(pageNr)
            Dim woerter As IEnumerable(Of UglyToad.PdfPig.Content.Word) = UglyToad.PdfPig.DocumentLayoutAnalysis.WordExtractor.NearestNeighbourWordExtractor.Instance.GetWords(page.Letters)
            If woerter.Any Then
                Return UglyToad.PdfPig.DocumentLayoutAnalysis.PageSegmenter.DocstrumBoundingBoxes.Instance.GetBlocks(woerter)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Combines document metadata (Title, Subject) with text searches in the raw page text. Content
    ''' analysis runs only for documents with more than one page; single-page documents keep the
    ''' metadata and "" elsewhere, with VerfCode 0. Fields are set one after another, so after a
    ''' logged exception the object holds whatever was found before it.
    ''' </summary>
    Public Function getPDFProperties(ByVal pdffilename As String) As PDFProperties
        Dim pp As New PDFProperties

        pp.Titel = ""
        pp.TitelInhalt = ""
        pp.Betreff = ""
        pp.Verf = ""
        pp.Frist = ""
        pp.Fristtext = ""
        pp.FASTNR = ""

        Dim vrz(99) As String
        vrz(29) = "Ersuchen um Ergänzung"
        vrz(34) = "Unbedenklichkeitsbescheinigung"
        vrz(40) = "Beschwerdevorentscheidung"
        vrz(67) = "Bescheidbegründung"
        vrz(72) = "Fristverlängerung"

        Try
            Using PdfDocument As UglyToad.PdfPig.PdfDocument = UglyToad.PdfPig.PdfDocument.Open(pdffilename)

                If IsNothing(PdfDocument.Information.Title) = False Then pp.Titel = PdfDocument.Information.Title
                If IsNothing(PdfDocument.Information.Subject) = False Then pp.Betreff = PdfDocument.Information.Subject

                Dim FASTNRList As List(Of FASTNRSET) = New List(Of FASTNRSET)
                If PdfDocument.NumberOfPages > 1 Then
                    Dim PDFpageText As String = PdfDocument.GetPage(1).Text
                    If PDFpageText.Length > 0 Then
                        ' The tax number is the first match after "Steuernummer" on page 1, digits
                        ' only. "Abgabenkontonummer" is tried only when that gives nothing.
                        FASTNRList = getFASTNRList(PDFpageText, "Steuernummer")
                        If FASTNRList.Count > 0 Then
                            pp.FASTNR = FASTNRList.Item(0).fastnr
                        Else
                            FASTNRList = getFASTNRList(PDFpageText, "Abgabenkontonummer")
                            If FASTNRList.Count > 0 Then
                                pp.FASTNR = FASTNRList.Item(0).fastnr
                            End If
                        End If
                        ' The "Seite 1 von " header anchors the title search. When page 1 lacks
                        ' it, the page 2 text replaces PDFpageText for all later searches, and the
                        ' title becomes the first line of the block after the one starting with
                        ' "Seite 1 ".
                        Dim IDX As Integer = PDFpageText.IndexOf("Seite 1 von ")
                        If IDX = -1 Then
                            PDFpageText = PdfDocument.GetPage(2).Text
                            If PDFpageText.Length > 0 Then
                                IDX = PDFpageText.IndexOf("Seite 1 von ")
                                Dim blocks As Object = getBlocks(PdfDocument, 2)
                                If Not IsNothing(blocks) Then
                                    For b As Integer = 0 To blocks.count - 1
                                        If blocks(b).text.StartsWith("Seite 1 ") Then
                                            pp.TitelInhalt = blocks(b + 1).TextLines(0).text
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If

                        Dim Ersatztitel As String = ""
                        Dim IDP As Integer = -1
                        ' IDX + 13 moves past "Seite 1 von " (12 characters) and one more
                        ' character.
                        If PDFpageText.Length > 0 And IDX >= 0 Then
                            If pp.TitelInhalt = "" Then
                                ' Fallback title: the text after the first space beyond that
                                ' point, skipping one more word if the next 15 characters contain
                                ' "bmf.gv". It runs up to the next space found from IDP + 5.
                                IDP = PDFpageText.IndexOf(" ", IDX + 13)
                                If IDP >= 0 Then
                                    If SubStr(PDFpageText, IDP, 15).Contains("bmf.gv") Then
                                        IDP = PDFpageText.IndexOf(" ", IDP + 5)
                                    End If
                                    If IDP >= 0 Then Ersatztitel = SubStr(PDFpageText, IDP + 1, PDFpageText.IndexOf(" ", IDP + 5) - IDP)
                                End If
                            End If
                            If IDX >= 0 Then
                                ' The main title is the trimmed text between the header and the
                                ' salutation, "Sehr" or, failing that, "An Sie wurde". The
                                ' deadline is searched only after that salutation.
                                IDP = PDFpageText.IndexOf("Sehr", IDX)
                                If IDP < 0 Then
                                    IDP = PDFpageText.IndexOf("An Sie wurde", IDX)
                                End If
                                If IDP >= 0 Then
                                    If pp.TitelInhalt = "" Then
                                        pp.TitelInhalt = SubStr(PDFpageText, IDX + 13, IDP - IDX - 14).Trim
                                    End If
                                    Dim idfrist As Integer = PDFpageText.IndexOf("Frist zur Beantwortung bis zum:", IDP)
                                    If idfrist >= 0 Then
                                        Dim Offset As Integer = 40
                                        ' 32 skips the 31-character marker and one more character,
                                        ' and the next 50 characters are searched for the date. If
                                        ' fewer remain, Substring throws and the outer handler
                                        ' logs it, so the procedure fields stay unset.
                                        Dim fristline As String = PDFpageText.Substring(idfrist + 32, 10 + Offset)

                                        Dim r As New Regex("\d{2}.\d{2}.\d{4}")
                                        Dim m As Match = r.Match(fristline)
                                        If m.Success Then
                                            pp.Frist = m.ToString
                                        End If
                                    End If
                                End If
                            End If

                            ' Used only when neither the page 2 block nor the header-to-salutation
                            ' text gave a title.
                            If pp.TitelInhalt = "" Then
                                pp.TitelInhalt = Ersatztitel.Trim
                            End If

                            Dim VerfText As String
                            ' -1 marks that no procedure code was found. The code is read from the
                            ' nine characters after "BUNDATWW", trimmed, and must start with
                            ' "Verf"; it is then mapped through vrz as in getPDFPropertiesSONST.
                            pp.VerfCode = -1
                            IDX = PDFpageText.IndexOf("BUNDATWW")
                            If IDX >= 0 Then
                                VerfText = SubStr(PDFpageText, IDX + 8, 9).Trim
                                If VerfText.StartsWith("Verf") Then
                                    Dim revrz As Match = System.Text.RegularExpressions.Regex.Match(VerfText, "[\d.,]+")
                                    If revrz.Success Then
                                        pp.VerfCode = CInt(revrz.Value)
                                        pp.Verf = vrz(CInt(revrz.Value))
                                        If IsNothing(pp.Verf) Then
                                            pp.Verf = ""
                                        End If
                                        If pp.Verf = "" Then doLogDbg("unbekannter VerfCode:" & VerfText, "PDF Analyse", "Debug", False)
                                    Else
                                        doLogDbg("unbekannter VerfCode:" & VerfText, "PDF Analyse", "Debug", False)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "", False, "Debug")
        End Try
        Return pp
    End Function
    ''' <summary>
    ''' Finds the date printed after the number SVNR on page 1, falling back to the first ten
    ''' characters of the file name when SVNR is "". It searches "VSNR: " plus the first four
    ''' characters, a space and the rest, then the spaceless form "VSNR" + SVNR + "Datum". The ten
    ''' characters after the match are parsed as a German date. Any failure gives DateTime.MinValue,
    ''' and an SVNR or file name too short for Substring is logged as an exception.
    ''' </summary>
    Public Function getDateFromSVSBtglPDF(ByVal PDFfilename As String, ByVal SVNR As String) As DateTime
        Try
            If SVNR = "" Then SVNR = Path.GetFileName(PDFfilename).Substring(0, 10)
            Using pdfdoc As UglyToad.PdfPig.PdfDocument = UglyToad.PdfPig.PdfDocument.Open(PDFfilename)
                Dim PDFpageText As String = pdfdoc.GetPage(1).Text
                If PDFpageText IsNot Nothing Then
                    Dim sh As String = SVNR.Substring(0, 4)
                    Dim sm As String = SVNR.Substring(4)

                    Dim searchstring As String = $"VSNR: {sh} {sm}"
                    Dim IDX As Integer = PDFpageText.IndexOf(searchstring)
                    ' Position 0 counts as not found, the same as -1.
                    If IDX <= 0 Then
                        searchstring = $"VSNR{SVNR}Datum"
                        IDX = PDFpageText.IndexOf(searchstring)
                    End If
                    If IDX > 0 Then
                        IDX = IDX + searchstring.Length
                        Dim pdate As DateTime
                        If DateTime.TryParse(PDFpageText.Substring(IDX, 10), New System.Globalization.CultureInfo("de-DE"), Globalization.DateTimeStyles.AllowWhiteSpaces, pdate) Then
                            Return pdate
                        Else
                            Return DateTime.MinValue
                        End If
                    End If
                    Return DateTime.MinValue
                End If
            End Using
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "", False, "Debug")
        End Try
        Return DateTime.MinValue
    End Function
    ''' <summary>
    ''' Collects every tax number that follows searchstring in content. For each occurrence, the
    ''' next 60 characters (fewer near the end) are matched against "dd ddd/dddd" first, then
    ''' "ddddd/dddd". Only digits are stored, so "12 345/6789" becomes "123456789". A number already
    ''' listed is not added again, and a new one gets geloescht when "gelöscht" appears within 100
    ''' characters after the marker.
    ''' </summary>
    Private Function getFASTNRList(ByVal content As String, ByVal searchstring As String) As List(Of FASTNRSET)
        Dim idxstart As Integer = 0
        Dim searchlen As Integer = searchstring.Length
        Dim idx As Integer
        Dim idxlen As Integer = 60
        Dim geloeschtlen As Integer = 100
        Dim rz As New Regex("\d{2} \d{3}/\d{4}")
        Dim rz2 As New Regex("\d{5}/\d{4}")
        Dim ret As List(Of FASTNRSET) = New List(Of FASTNRSET)
        Try
            idx = content.IndexOf(searchstring, idxstart)
            While idx >= 0
                ' Moving idx past the marker before the next IndexOf means, for a non-empty
                ' searchstring, that the same occurrence is never found twice and the loop ends.
                idx = idx + searchlen
                Dim geloescht As Boolean = False
                Dim fastnr As String = ""
                If idx + idxlen > content.Length Then idxlen = content.Length - idx
                Dim m As Match = rz.Match(content.Substring(idx, idxlen))
                Dim m2 As Match = rz2.Match(content.Substring(idx, idxlen))
                idxstart = idx
                If m.Success Or m2.Success Then
                    Dim fn As New FASTNRSET
                    If m.Success Then
                        fastnr = m.ToString
                    Else
                        fastnr = m2.ToString
                    End If
                    fn.fastnr = Regex.Replace(fastnr, "[^0-9]", "")
                    ' gelöscht prüfen 15.8.2023
                    If Not ret.Exists(Function(x) fn.fastnr = x.fastnr) Then
                        If idx + geloeschtlen > content.Length Then geloeschtlen = content.Length - idx
                        geloescht = content.Substring(idx, geloeschtlen).Contains("gelöscht")
                        fn.geloescht = geloescht
                        ret.Add(fn)
                    End If
                End If
                idxstart = idx
                idx = content.IndexOf(searchstring, idxstart)
            End While
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "", False, "Debug")
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns the tax numbers from the first page whose text yields at least one, searching after
    ''' "Abgabenkontonummer" unless another marker is passed. Later pages are not searched once one
    ''' matches, and an empty list means no page matched or an error was logged.
    ''' </summary>
    Public Function getFASTNRfromPDF(ByVal PDFfilename As String, Optional ByVal searchstring As String = "Abgabenkontonummer") As List(Of FASTNRSET)
        Dim fastnrlist As List(Of FASTNRSET) = New List(Of FASTNRSET)
        Try

            Dim PDFpage As pdftext = getTEXTfromPDF(PDFfilename)
            If PDFpage.pagecount > 0 Then
                For Each pageText As String In PDFpage.pagetext
                    ' Entries can be Nothing: the page array has one slot more than the page
                    ' count, and a failed read leaves slots unset.
                    If pageText Is Nothing = False Then
                        fastnrlist = getFASTNRList(pageText, searchstring)
                        If fastnrlist.Count > 0 Then
                            Return fastnrlist
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "", False, "Debug")
        End Try
        Return fastnrlist
    End Function
    ''' <summary>
    ''' Returns the first date-shaped text within 50 characters after "Frist zur Beantwortung bis
    ''' zum:" on any page, ignoring a marker at position 0. It returns "" when nothing matches, and
    ''' also when Substring throws on a page with fewer than 50 characters after the marker, which
    ''' ends the search with a logged error.
    ''' </summary>
    Public Function getFristfromPDF(ByVal PDFfilename As String) As String
        Try
            Dim PDFpage As pdftext = getTEXTfromPDF(PDFfilename)
            If PDFpage.pagecount > 0 Then
                For Each pageText As String In PDFpage.pagetext
                    If pageText Is Nothing = False Then
                        Dim idx As Integer = pageText.IndexOf("Frist zur Beantwortung bis zum:")
                        If idx > 0 Then
                            Dim Offset As Integer = 40
                            Dim fristline As String = pageText.Substring(idx + 32, 10 + Offset)

                            Dim r As New Regex("\d{2}.\d{2}.\d{4}")
                            Dim m As Match = r.Match(fristline)
                            If m.Success Then
                                Return m.ToString
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "", False, "Debug")
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Reads the plain text of every page into pagetext, with index 0 for page 1. ReDim to pc gives
    ''' pc + 1 slots, so the last one stays Nothing. If opening fails, pagecount stays 0 and
    ''' pagetext is the initial two-slot array of Nothing.
    ''' </summary>
    Public Function getTEXTfromPDF(ByVal filename As String) As pdftext
        Dim PDFpages(1) As String
        Dim pagecounter As Integer = 0
        Dim PDFPagetext As pdftext = New pdftext
        PDFPagetext.pagecount = 0
        Try
            Using pdfdoc As UglyToad.PdfPig.PdfDocument = UglyToad.PdfPig.PdfDocument.Open(filename)
                Dim pc As Integer = pdfdoc.NumberOfPages
                PDFPagetext.pagecount = pc
                ReDim PDFpages(pc)
                For Each pgText As UglyToad.PdfPig.Content.Page In pdfdoc.GetPages
                    PDFpages(pagecounter) = pgText.Text
                    pagecounter = pagecounter + 1
                Next
            End Using
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "", False, "Debug")
        End Try
        PDFPagetext.pagetext = PDFpages
        Return PDFPagetext
    End Function
End Class
