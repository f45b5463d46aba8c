' Stand-in for the outside name-matching library "Matching" (class matching), which can't be had here:
' only the members the code calls. fullMatching scores how alike two names are (0-100) by six methods in
' turn; matchHit is the number of the method that gave the score (0: nothing alike).
Namespace Matching

    Public Class matching
        Public LicenseKey As String = ""
        ' Above 0, a method reaching this score ends the search.
        Public ParamSkipIfPercentHit As Double
        Public matchHit As Integer

        ' normalize: compare without case, accents, umlaut spelling and punctuation.
        Public Function fullMatching(ByVal name1 As String, ByVal name2 As String, ByVal normalize As Boolean) As Double
            Dim a = prep(name1, normalize), b = prep(name2, normalize)
            matchHit = 0
            If a = "" Or b = "" Then Return 0
            Dim wa = a.Split(" "c), wb = b.Split(" "c)
            Dim best As Double = 0
            For m = 1 To 6
                Dim p As Double
                Select Case m
                    Case 1 ' the same name
                        p = If(a = b, 100, 0)
                    Case 2 ' the same words in another order
                        p = If(wa.OrderBy(Function(w) w).SequenceEqual(wb.OrderBy(Function(w) w)), 100, 0)
                    Case 3 ' share of the first name's words found in the second
                        p = 100 * wa.Count(Function(w) wb.Contains(w)) / wa.Length
                    Case 4 ' whole names by edit distance
                        p = similarity(a, b)
                    Case 5 ' each word of the first against its likest word of the second
                        p = wa.Average(Function(w) wb.Max(Function(v) similarity(w, v)))
                    Case 6 ' words that sound alike (Cologne phonetics)
                        Dim pb = wb.Select(AddressOf phonetic).ToList()
                        p = 100 * wa.Count(Function(w) phonetic(w) <> "" AndAlso pb.Contains(phonetic(w))) / wa.Length
                End Select
                If p > best Then best = p : matchHit = m
                If ParamSkipIfPercentHit > 0 And best >= ParamSkipIfPercentHit Then Exit For
            Next
            Return best
        End Function

        Private Shared Function prep(ByVal s As String, ByVal normalize As Boolean) As String
            s = If(s, "")
            If normalize Then
                s = s.ToLowerInvariant().Replace("ä", "ae").Replace("ö", "oe").Replace("ü", "ue").Replace("ß", "ss")
                Dim sb As New System.Text.StringBuilder
                For Each c In s.Normalize(System.Text.NormalizationForm.FormD)
                    If Char.IsLetterOrDigit(c) Then
                        sb.Append(c)
                    ElseIf Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <> Globalization.UnicodeCategory.NonSpacingMark Then
                        sb.Append(" "c)
                    End If
                Next
                s = sb.ToString()
            End If
            Return String.Join(" ", s.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries))
        End Function

        ' 100 for equal texts, less by the share of single-character edits (Levenshtein) needed.
        Private Shared Function similarity(ByVal a As String, ByVal b As String) As Double
            Dim d(b.Length) As Integer
            For j = 0 To b.Length : d(j) = j : Next
            For i = 1 To a.Length
                Dim prev = d(0)
                d(0) = i
                For j = 1 To b.Length
                    Dim cur = d(j)
                    d(j) = Math.Min(Math.Min(d(j) + 1, d(j - 1) + 1), prev + If(a(i - 1) = b(j - 1), 0, 1))
                    prev = cur
                Next
            Next
            Return 100 * (1 - d(b.Length) / Math.Max(a.Length, b.Length))
        End Function

        ' Cologne phonetics: the code of a German word's sound, e.g. "Meier", "Maier" and "Mayer" give "67".
        Private Shared Function phonetic(ByVal w As String) As String
            w = w.ToUpperInvariant().Replace("AE", "A").Replace("OE", "O").Replace("UE", "U").Replace("SS", "S")
            Dim codes As New System.Text.StringBuilder
            For i = 0 To w.Length - 1
                Dim c = w(i), prv = If(i > 0, w(i - 1), " "c), nxt = If(i < w.Length - 1, w(i + 1), " "c)
                Dim k As String
                Select Case c
                    Case "A"c, "E"c, "I"c, "J"c, "O"c, "U"c, "Y"c : k = "0"
                    Case "B"c : k = "1"
                    Case "P"c : k = If(nxt = "H"c, "3", "1")
                    Case "D"c, "T"c : k = If("CSZ".Contains(nxt), "8", "2")
                    Case "F"c, "V"c, "W"c : k = "3"
                    Case "G"c, "K"c, "Q"c : k = "4"
                    Case "C"c
                        If i = 0 Then
                            k = If("AHKLOQRUX".Contains(nxt), "4", "8")
                        Else
                            k = If("AHKOQUX".Contains(nxt) And Not "SZ".Contains(prv), "4", "8")
                        End If
                    Case "X"c : k = If("CKQ".Contains(prv), "8", "48")
                    Case "L"c : k = "5"
                    Case "M"c, "N"c : k = "6"
                    Case "R"c : k = "7"
                    Case "S"c, "Z"c : k = "8"
                    Case Else : k = ""
                End Select
                codes.Append(k)
            Next
            Dim r As New System.Text.StringBuilder
            For i = 0 To codes.Length - 1
                If (i = 0 OrElse codes(i) <> codes(i - 1)) And (codes(i) <> "0"c Or i = 0) Then r.Append(codes(i))
            Next
            Return r.ToString()
        End Function
    End Class

End Namespace
