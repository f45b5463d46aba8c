' Parses the HTML of an edict page into the nested EDIKT classes. getEdikt reads court, file
' reference and type from the title, then walks each publication block's <dl> lists. It turns
' dt/dd pairs into EdiktEintrag entries and collects debtor, first-name, administrator and
' register-number text. splitAddress turns the semicolon-joined debtor text into a cleaned name, a
' birth date and up to two addresses, and assignDetails reuses it for the administrator. A
' non-empty register number makes the debtor a company, otherwise a private person. BR2TZ produces
' the ";"-separated form that the other string helpers expect.
Imports System
Imports System.Collections.Generic

Imports System.Text.RegularExpressions
Imports mx
Imports mx.mx
Imports System.Web

Public Class edkHelper

    ''' <summary>
    ''' Tells which of SchuldnerPrivat or SchuldnerFirma getEdikt filled; the other one stays
    ''' Nothing.
    ''' </summary>
    Enum Personentyp
        privat
        firma
    End Enum
    Public Class Aktenzeichen
        Public Jahr As String
        Public GZ As String
        Public GA As String
        Public AZ As String
        Public Ger As String
    End Class
    ''' <summary>
    ''' PLZ/Ort/Strasse hold the first postal-code address splitAddress finds, and the "2" fields
    ''' hold a later one with a different code. A set stays Nothing when no such address was found.
    ''' </summary>
    Public Class EdiktAdresse
        Public PLZ As String
        Public Ort As String
        Public Strasse As String
        Public PLZ2 As String
        Public Ort2 As String
        Public Strasse2 As String

    End Class
    Public Class EdiktPersonPrivat

        Public Name As String
        Public Titel As String
        Public Vorname As String
        Public Nachname As String
        ''' <summary>
        ''' getEdikt stores what splitAddress returns here: the parseDate2String result, or "NULL"
        ''' when no usable Gebdat segment existed.
        ''' </summary>
        Public Geburtsdatum As String = ""
        Public Adresse As EdiktAdresse
    End Class
    Public Class EdiktPersonFirma
        Public Firmenname As String
        Public Firmenbuchnummer As String
        Public Adresse As EdiktAdresse
    End Class
    Public Class EdiktEintrag
        ''' <summary>
        ''' Both dates come from parseDate2String of the surrounding "Beschluss vom" and "Bekannt
        ''' gemacht am" headings. Text has its line breaks replaced by "|".
        ''' </summary>
        Public Beschlussdatum As String = ""
        Public Datum As String
        Public Titel As String
        Public Text As String
    End Class
    Public Class EDIKT
        Public Titel As String
        Public Aktenzeichen As String
        Public Art As String
        ''' <summary>
        ''' Holds up to 12 characters after the first colon of the "Eröffnung" text, unparsed.
        ''' </summary>
        Public Eroffnungsdatum As String = ""
        Public Datum As String = ""
        Public Schuldnertyp As Personentyp
        Public SchuldnerPrivat As EdiktPersonPrivat
        Public SchuldnerFirma As EdiktPersonFirma
        Public Masseverwalter As EdiktPersonPrivat
        Public Gericht As String
        ''' <summary>
        ''' getInt of the three characters just before the comma that follows "&lt;Gericht&gt; (",
        ''' with 0 as fallback.
        ''' </summary>
        Public GerichtID As Integer
        Public Bekanntmachung As String = ""
        Public Eintraege As List(Of EdiktEintrag)

    End Class
    Private Function getFBPBS(ByVal txt As String) As String
        ' Returns the last character of txt; getFBNum returns all characters before it.
        Return txt.SubStr(txt.Length - 1)
    End Function

    Private Function getFBNum(ByVal txt As String) As String
        Return txt.SubStr(0, txt.Length - 1)
    End Function
    ''' <summary>
    ''' Looks for find case-insensitively. Past position 5 it keeps the text before find, otherwise
    ''' the text after it. For example, "Huber früher Maier" with "früher" has i = 6, which keeps
    ''' the first 5 characters, "Huber". A leading ":" left after the cut is dropped.
    ''' </summary>
    Public Function get1stPart(ByVal str As String, ByVal find As String) As String
        Dim adrvw As String = str
        Dim i = str.IndexOf(find, 0, str.Length, StringComparison.CurrentCultureIgnoreCase)
        If i > -1 Then
            If i > 5 Then
                adrvw = str.SubStr(0, i - 1).Trim
            Else
                adrvw = str.SubStr(i + find.Length).Trim
            End If
            If adrvw.StartsWith(":") Then adrvw = adrvw.SubStr(1).Trim
        End If
        Return adrvw
    End Function
    ''' <summary>
    ''' Trace for "350 S 24/16i": Ger = "16i" (last three characters), Jahr = "2016", GA = "350", GZ
    ''' = "S", and AZ = "00024". Convert.ToInt16 throws if either numeric part is not a number
    ''' within Int16 range.
    ''' </summary>
    Private Sub splitAktenzeichen(ByRef akz As Aktenzeichen, ByVal txt As String)
        akz.Ger = txt.SubStr(txt.Length - 3, 3)

        Dim xi = txt.IndexOf("/")
        akz.Jahr = "20" & txt.SubStr(xi + 1, 2)

        Dim yi = txt.IndexOf(" ")
        Dim zi = txt.IndexOf(" ", yi + 1)
        akz.GA = String.Format("{0:000}", Convert.ToInt16(txt.SubStr(0, yi)))
        akz.GZ = txt.SubStr(yi + 1, zi - (yi + 1))
        akz.AZ = String.Format("{0:00000}", Convert.ToInt16(txt.SubStr(zi + 1, xi - zi - 1)))
        'Muster: 350 S 24/16i, Fk. f. Gewerbe-u. Handelssachen
    End Sub
    ''' <summary>
    ''' Everything up to and including the first "." becomes Titel. Without a dot, the whole text is
    ''' Nachname and Titel is left untouched.
    ''' </summary>
    Private Sub splitTitel(ByRef pers As EdiktPersonPrivat, ByVal txt As String)
        Dim i = txt.IndexOf(".")
        If i > -1 Then
            pers.Titel = txt.SubStr(0, i + 1)
            pers.Nachname = txt.SubStr(i + 1).Trim
        Else
            pers.Nachname = txt
        End If
    End Sub
    ''' <summary>
    ''' Cuts the name before the earliest of the marker words. 9999999 is only a sentinel meaning no
    ''' marker was found, in which case the text is returned unchanged.
    ''' </summary>
    Private Function cleanFirma(ByVal txt As String) As String
        Dim re As String

        Dim i = -1
        Dim io = 9999999
        Dim words = New String() {",", "Inh ", "Inh.", "Inhaber", "geb.", "vertr."}
        For Each w In words
            i = txt.IndexOf(w)

            If i > -1 AndAlso i < io Then
                io = i
            End If
        Next
        If io > -1 AndAlso io < 9999999 Then
            re = txt.SubStr(0, io - 1).Trim
        Else
            re = txt
        End If

        Return re

    End Function
    ''' <summary>
    ''' Trace for "Dr. Max Muster": Titel "Dr.", Vorname "Max", Nachname "Muster". Name keeps the
    ''' full cleaned name from splitAddress before the " durch:" and "Rechtsanw" cuts.
    ''' </summary>
    Private Sub assignDetails(ByRef masseVW As EdiktPersonPrivat, ByVal txt As String)
        Dim ad As New EdiktAdresse
        Dim adr() = splitAddress(ad, txt)
        masseVW.Adresse = ad
        Dim tmp = adr(1)
        masseVW.Name = tmp
        Dim j = 0
        j = tmp.IndexOf(" durch:")
        If j > 0 Then tmp = tmp.SubStr(j + 7).Trim
        j = tmp.IndexOf("Rechtsanw")
        If j > -1 Then
            tmp = tmp.SubStr(0, j).Trim
        End If
        j = tmp.IndexOf(".")
        If j > 0 Then
            masseVW.Titel = tmp.SubStr(0, j + 1)
            tmp = tmp.SubStr(j + 1).Trim
        End If
        ' suchen vorname nachname
        j = tmp.LastIndexOf(" ")
        If j > 0 Then
            masseVW.Vorname = tmp.SubStr(0, j).Trim
            masseVW.Nachname = tmp.SubStr(j + 1).Trim
        Else
            masseVW.Vorname = ""
            masseVW.Nachname = tmp
        End If
    End Sub
    ''' <summary>
    ''' Returns the trimmed text before the first comma, or the input unchanged when there is none.
    ''' </summary>
    Public Function komma1(ByVal xin As String) As String
        Dim re As String
        Dim j = xin.IndexOf(",")
        If j > -1 Then
            re = xin.SubStr(0, j).Trim
        Else
            re = xin
        End If
        Return re
    End Function
    Public Function BR2TZ(ByVal xstr As String) As String
        Return BR2TZ(xstr, ";")
    End Function
    ''' <summary>
    ''' Example: "Max&lt;br&gt; Muster&lt;br&gt;" becomes "Max;Muster". Spaces next to the separator
    ''' are removed, then one leading and up to two trailing separators are stripped. The trims cut
    ''' one character each, which fits a one-character tz.
    ''' </summary>
    Public Function BR2TZ(ByVal xstr As String, ByVal tz As String) As String
        Dim re = xstr.Replace("<BR>", tz)
        re = re.Replace("<br>", tz)
        re = re.Replace(" " & tz, tz)
        re = re.Replace(tz & " ", tz)
        If re.StartsWith(tz) Then re = re.SubStr(1)
        If re.EndsWith(tz) Then re = re.SubStr(0, re.Length - 1)
        If re.EndsWith(tz) Then re = re.SubStr(0, re.Length - 1)
        Return re
    End Function
    ''' <summary>
    ''' Returns a two-element array: (0) is the birth date string or "NULL", and (1) is the debtor
    ''' name without parentheses, former names, anything after a comma, and with apostrophes
    ''' replaced. Addresses are written into adr as a side effect.
    ''' </summary>
    Private Function splitAddress(ByRef adr As EdiktAdresse, ByVal txt As String) As String()

        Dim BDatum(1) As String
        Dim AdressVollstaendig() = txt.Split(";")

        Dim AdrName As String = AdressVollstaendig(0)
        Dim xi As Integer = AdressVollstaendig.Length - 1
        Dim L0 As String
        Dim plzv As String = ""
        Dim ortv As String = ""
        Dim plzb As String = ""
        Dim ortb As String = ""
        Dim streetb As String = ""
        Dim streetw As String = ""
        Dim j As Integer
        Dim Gebdat2 As String = Nothing
        Dim akt As Boolean = False
        Dim akt2 As Boolean = False
        ' The For bound is evaluated once, so reusing xi below for comma positions does not change
        ' the number of iterations.
        For j = 0 To xi

            If AdressVollstaendig(j).length >= 4 Then
                L0 = AdressVollstaendig(j).SubStr(0, 4)
                ' A "Gebdat" segment yields the 10 characters from index 8. A segment naming a
                ' representative or "Rechtsanw" ends the scan, so the representative's details are
                ' never read as debtor addresses.
                If AdressVollstaendig(j).StartsWith("Gebdat") Then
                    ' Geburtsdatum auslesen
                    ' " Gebdat:17.11.1982,            Wohnadresse"
                    '            1234567890123456789

                    Gebdat2 = AdressVollstaendig(j).SubStr(8, 10).Trim
                    ' The date is kept only if its first two characters are numeric, otherwise it
                    ' counts as absent.
                    If IsNumerisch(Gebdat2.SubStr(0, 2)) = False Then Gebdat2 = Nothing
                ElseIf AdressVollstaendig(j).Contains("eten durch") = True _
                    Or AdressVollstaendig(j).Contains("vertr.") = True _
                    Or AdressVollstaendig(j).Contains("Rechtsanw") = True Then
                    ' z.B. >..., vertr.d.Rechtsanw. ..., Rechtsanwalt in ...<
                    ' die ganzen Detailangaben des Masseverwalters entfernen!
                    Exit For
                End If
                ' The first segment after the name that begins with four digits is the first
                ' address. Those digits are PLZ, the text from index 5 is the place, and the
                ' previous segment, cleaned and cut at a comma, is the street.
                If akt = False AndAlso isDigits(L0) AndAlso L0.Length = 4 AndAlso j > 0 Then

                    plzv = L0
                    ortv = AdressVollstaendig(j).SubStr(5).Trim
                    streetw = cleanStreet(AdressVollstaendig(j - 1))
                    xi = streetw.IndexOf(",")
                    If xi > -1 Then streetw = streetw.SubStr(0, xi).Trim
                    akt = True

                ElseIf akt = True AndAlso akt2 = False AndAlso _
                    isDigits(L0) AndAlso L0.Length = 4 AndAlso j > 0 Then

                    ' stimmt nicht die PLZ mit dem Wohnsitz überein wieder Adresse auslesen
                    If AdressVollstaendig(j - 1).Contains("anschrift") _
                        And plzv <> L0 Then
                        ' After an "…anschrift" label, the second address counts only when its
                        ' place part carries ", street". Otherwise akt2 stays False and a later
                        ' segment can still fill it.
                        plzb = L0
                        ortb = AdressVollstaendig(j).SubStr(5).Trim
                        xi = ortb.IndexOf(",")
                        If xi > -1 Then
                            streetb = cleanStreet(ortb.SubStr(xi + 1))
                            ortb = ortb.SubStr(0, xi).Trim
                            akt2 = True
                        End If

                    ElseIf plzv <> L0 Then
                        ' Any other different postal code fills the second address. The street
                        ' comes from after the comma, or else from the previous segment.
                        plzb = L0
                        ortb = AdressVollstaendig(j).SubStr(5).Trim
                        xi = ortb.IndexOf(",")
                        If xi > -1 Then
                            streetb = cleanStreet(ortb.SubStr(xi + 1))
                            ortb = ortb.SubStr(0, xi).Trim
                            akt2 = True
                        Else
                            streetb = cleanStreet(AdressVollstaendig(j - 1))
                            xi = streetb.IndexOf(",")
                            If xi > -1 Then streetb = streetb.SubStr(0, xi).Trim
                            akt2 = True
                        End If
                    End If


                ElseIf AdressVollstaendig(j).StartsWith("wh.:") Then

                    ' Layout "wh.: 1234 Place, Street": the code is at index 5, the place starts
                    ' at index 10 and the street follows the first comma.
                    L0 = AdressVollstaendig(j).SubStr(5, 4)
                    If IsNumerisch(L0) AndAlso L0.Length = 4 Then
                        akt = True
                        plzv = L0
                        ortv = AdressVollstaendig(j).SubStr(10).Trim
                        xi = ortv.IndexOf(",")
                        If xi > -1 Then
                            streetw = ortv.SubStr(xi + 1).Trim
                            ortv = ortv.SubStr(0, xi).Trim
                        End If
                    End If
                End If

            End If
        Next
        ' Drops anything after a comma left in the place from the first branch, which took the
        ' whole rest of the segment.
        ortv = komma1(ortv)

        'Bereinigung der Adresse
        ' Alte Adresse aus Schuldnername entfernen >Johann (ehem. MMag. Willi Mustermann), Mustergasse 26b, 1210 Wien<

        j = AdrName.IndexOf("(")
        ' Removes the first "(...)" group from the name. For example, "Johann (ehem. X), Gasse 1"
        ' becomes "Johann, Gasse 1" before the comma cut below.
        If j > -1 Then
            Dim j2 = AdrName.IndexOf(")", j, AdrName.Length - j)
            If j > 1 Then
                AdrName = AdrName.SubStr(0, j).TrimEnd & AdrName.SubStr(j2 + 1)
            Else
                AdrName = AdrName.SubStr(j2 + 1)
            End If
        End If

        ' Each call keeps only the current name when a former name is introduced by "früher" or
        ' "vormals".
        AdrName = get1stPart(AdrName, "früher")
        AdrName = get1stPart(AdrName, "vormals")


        j = AdrName.IndexOf(",")
        If j > -1 Then
            AdrName = AdrName.SubStr(0, j).Trim
        End If


        ' A parenthetical inside the street is cut out, and the text on both sides is joined with
        ' one space.
        j = streetw.IndexOf("(")
        If j > 0 Then
            Dim j2 = streetw.IndexOf(")", j, streetw.Length - j)
            If j = 1 Then
                streetw = streetw.SubStr(j2 + 1).Trim
            Else
                streetw = (streetw.SubStr(0, j).Trim & " " & streetw.SubStr(j2 + 1).Trim).Trim
            End If
        End If


        AdrName = get1stPart(AdrName, "nunmehr")

        ' "Gebdat2 = 17.11.1982"
        Dim gebd = "NULL"
        ' gebd keeps the literal "NULL" unless a Gebdat segment passed the numeric check above.
        If Gebdat2 IsNot Nothing Then gebd = parseDate2String(Gebdat2, "dd.MM.yyyy", "NULL")

        If akt Then
            ' Apostrophes become "´" in every stored address part and in the returned name.
            adr.Strasse = streetw.Replace("'", "´")
            adr.PLZ = plzv
            adr.Ort = ortv.Replace("'", "´")
        End If
        If akt2 Then
            adr.Strasse2 = streetb.Replace("'", "´")
            adr.PLZ2 = plzb
            adr.Ort2 = ortb.Replace("'", "´")
        End If

        BDatum(0) = gebd
        BDatum(1) = AdrName.Replace("'", "´")
        Return BDatum
    End Function
    ''' <summary>
    ''' Fills edk from the page HTML in source. The only return is True, so a page that does not
    ''' match the expected layout surfaces as an exception or as empty fields, not as False.
    ''' </summary>
    Public Function getEdikt(ByVal source As String, ByRef edk As EDIKT) As Boolean
        Dim j As Integer
        Dim txt1 As String


        Dim i As Integer
        txt1 = source
        i = 0

        txt1 = txt1.Replace("""/", """")

        Dim Akt1 = ""
        Dim EI = ""
        Dim sHandle As String = ""
        Dim addr1 As String = ""
        Dim addr2 As String = ""
        Dim MasseV As String = ""
        Dim Ser1 As String = ""

        ' The +7 skips the "<title>" tag itself, so j points at the title text.
        j = txt1.IndexOf("<title>", 0, txt1.Length, StringComparison.CurrentCultureIgnoreCase) + 7
        i = txt1.IndexOf("</title>", j, txt1.Length - j, StringComparison.CurrentCultureIgnoreCase)
        Dim txtTitel = txt1.SubStr(j, i - j).Trim
        edk.Titel = txtTitel
        ' Trace for a title "Court, 12 S 3/21 - Type - …": Gericht = "Court", Akt1 = "12 S 3/21",
        ' and Art = "Type", the text between the first and second "-" after the comma.
        j = txtTitel.IndexOf(",") + 1
        i = txtTitel.IndexOf("-", j)
        Akt1 = txtTitel.SubStr(j, i - j).Trim
        edk.Art = txtTitel.SubStr(i + 1, txtTitel.IndexOf("-", i + 1) - (i + 1)).Trim
        Dim gericht = txtTitel.SubStr(0, j - 1).Trim
        edk.Gericht = gericht
        ' The court name followed by " (" is searched after the title. The three characters ending
        ' one before the next comma are read as GerichtID.
        j = txt1.IndexOf(gericht & " (", i, txt1.Length - i, StringComparison.CurrentCultureIgnoreCase)
        i = txt1.IndexOf(",", j)
        edk.GerichtID = getInt(txt1.SubStr(i - 4, 3).Trim, 0)

        Akt1.Replace(" ", "").Replace("/", "_")

        edk.GerichtID.ToString("000")


        Dim bekannt_pos As Integer = 0
        Dim eroehnt_pos As Integer = 0
        Dim Bekanntdatum = ""
        Dim EntscheidDatum = ""
        Dim lis As New List(Of EdiktEintrag)
        Dim ntrg As EdiktEintrag
        Dim bekennt_first As Integer = 0
        Dim eroehnt_first As Integer = 0
        Dim bekennt_done = True
        Dim bekennt As Integer

        ' Each pass handles one publication: it reads the date after "Bekannt gemacht am", then
        ' the next "Beschluss vom" date, then every <dl> list between the two.
        j = txt1.IndexOf(">Bekannt gemacht am", i, txt1.Length - i, StringComparison.CurrentCultureIgnoreCase)
        Do
            If j > -1 Then
                j = txt1.IndexOf(" am ", j, txt1.Length - j, StringComparison.CurrentCultureIgnoreCase)
                j += 4
                i = txt1.IndexOf("<", j, txt1.Length - j, StringComparison.CurrentCultureIgnoreCase)
                Bekanntdatum = txt1.SubStr(j, i - j).Trim
                Bekanntdatum = parseDate2String(Bekanntdatum, "dd.MM.yyyy", "")
                ' Only the first publication date found becomes edk.Bekanntmachung and edk.Datum.
                If bekennt_done = True Then
                    edk.Bekanntmachung = Bekanntdatum
                    edk.Datum = Bekanntdatum
                    bekennt_done = False
                End If
                bekennt_first = i

            End If
            ' eroehnt_first marks where the decision date starts, and that is where the window of
            ' <dl> lists for this pass ends.
            j = txt1.IndexOf(">Beschluss vom", i, txt1.Length - i, StringComparison.CurrentCultureIgnoreCase)
            If j > -1 Then
                j = txt1.IndexOf(" vom ", j, txt1.Length - j, StringComparison.CurrentCultureIgnoreCase)
                j += 4
                i = txt1.IndexOf("<", j, txt1.Length - j, StringComparison.CurrentCultureIgnoreCase)
                EntscheidDatum = txt1.SubStr(j, i - j).Trim
                EntscheidDatum = parseDate2String(EntscheidDatum, "dd.MM.yyyy", "")
                eroehnt_first = j
            End If

            ' txt2 runs from the end of the publication date up to the decision date. bekennt is
            ' the search offset, moved past each closing </dl>.
            Dim txt2 As String = txt1.SubStr(bekennt_first, eroehnt_first - bekennt_first)
            bekennt = 0
            ' InlineAssignHelper stores the next "<dl>" position in bekannt_pos and returns it, so
            ' the loop can assign and test in one condition.
            While InlineAssignHelper(bekannt_pos, txt2.IndexOf("<dl>", bekennt)) > -1
                eroehnt_pos = txt2.IndexOf("</dl>", bekannt_pos)


                bekennt = eroehnt_pos

                Dim txt3 As String = txt2.SubStr(bekannt_pos, eroehnt_pos - bekannt_pos)

                Dim tpos As Integer = -1
                ' "t>" first matches the "<dt>" opener and "d>" the "<dd>" opener, since "</dt>"
                ' contains neither of them in that order. Searching again from the "</dd>" start
                ' lands on the next "<dt>".
                tpos = txt3.IndexOf("t>")
                Dim w As Integer
                Dim Titel, Text As String

                While tpos > -1
                    w = txt3.IndexOf("<", tpos)
                    ' The length leaves out the last character before "<", so "Schuldner:"
                    ' compares as "Schuldner".
                    Titel = txt3.SubStr(tpos + 2, w - tpos - 3)
                    tpos = txt3.IndexOf("d>", w)
                    w = txt3.IndexOf("</d", tpos)
                    Text = txt3.SubStr(tpos + 2, w - tpos - 2).Trim
                    ' A value that still exceeds 15 characters after removing "FN" and spaces is
                    ' discarded, and the debtor is then treated as private.
                    If Titel = "Firmenbuchnummer" Then
                        Ser1 = Text.Replace("FN", "")
                        Ser1 = Ser1.Replace(" ", "")
                        If Ser1.Length > 15 Then Ser1 = ""
                    ElseIf Titel = "Eröffnung" Then

                        ntrg = New EdiktEintrag
                        ntrg.Titel = Titel
                        ntrg.Text = BR2TZ(Text, "|")
                        ntrg.Beschlussdatum = EntscheidDatum
                        ntrg.Datum = Bekanntdatum
                        lis.Add(ntrg)
                        EI = Text
                        ' EI keeps up to 12 characters after the first colon. The Eröffnung text
                        ' is also stored as a normal entry.
                        EI = EI.SubStr(EI.IndexOf(":") + 1, 12).Trim
                    ElseIf Titel = "Schuldner" Then
                        sHandle = BR2TZ(Text)
                        addr1 = sHandle
                    ElseIf Titel = "Vorname" Then
                        addr2 = Text
                        ' sHandle gets the first names appended for splitAddress. addr2 keeps only
                        ' the first ";"-segment as Vorname.
                        sHandle = sHandle & " " & BR2TZ(addr2)
                        Dim vn = BR2TZ(addr2)
                        addr2 = vn
                        If vn.IndexOf(";") > -1 Then addr2 = vn.SubStr(0, vn.IndexOf(";"))

                    ElseIf Titel = "Masseverwalter" Then
                        MasseV = BR2TZ(Text)
                    Else
                        ntrg = New EdiktEintrag
                        ntrg.Titel = Titel
                        ntrg.Text = BR2TZ(Text, "|")
                        ntrg.Beschlussdatum = EntscheidDatum
                        ntrg.Datum = Bekanntdatum
                        lis.Add(ntrg)
                    End If
                    tpos = txt3.IndexOf("t>", w)
                End While

            End While


            ' The next pass searches from i, the end of the last date read, and the loop ends when
            ' no further publication heading exists.
            j = txt1.IndexOf("Bekannt gemacht am", i, txt1.Length - i, StringComparison.CurrentCultureIgnoreCase)
        Loop Until j = -1
        edk.Eintraege = lis
        edk.Aktenzeichen = Akt1

        edk.Eroffnungsdatum = EI

        Dim addr = New EdiktAdresse

        Dim vv = splitAddress(addr, sHandle)
        Dim Geburtsdatum = vv(0)
        Dim Nachname = vv(1)
        ' An administrator is only parsed when MasseV is longer than 25 characters, otherwise
        ' edk.Masseverwalter stays Nothing.
        If MasseV.Length > 25 Then
            Dim masseVW = New EdiktPersonPrivat
            assignDetails(masseVW, MasseV)
            edk.Masseverwalter = masseVW
        End If
        ' A non-empty register number decides a company debtor, whose name is cut by cleanFirma.
        ' Otherwise a private debtor gets the birth date, the cleaned name and the first names.
        If Ser1 <> "" Then
            edk.Schuldnertyp = Personentyp.firma
            Dim sc = New EdiktPersonFirma
            sc.Adresse = addr
            sc.Firmenname = cleanFirma(Nachname)
            sc.Firmenbuchnummer = Ser1
            edk.SchuldnerFirma = sc
        Else
            edk.Schuldnertyp = Personentyp.privat
            Dim sc = New EdiktPersonPrivat
            sc.Geburtsdatum = Geburtsdatum
            sc.Name = Nachname
            ' splitTitel works on the raw Schuldner text, so Titel and Nachname come from it
            ' rather than from the cleaned name in Name.
            splitTitel(sc, addr1)
            sc.Vorname = addr2
            sc.Adresse = addr
            edk.SchuldnerPrivat = sc
        End If

        Return True
    End Function
    ''' <summary>
    ''' Assigns value to target and returns it, so an assignment can be used inside an expression
    ''' such as a While condition.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function
    Private Function cleanStreet(ByVal str As String) As String
        ' The dashed variants are replaced before the bare words, so the dash is removed along
        ' with the label.
        Return str.Replace("- Wohnadresse", "").Replace("-Wohnadresse", "").Replace("Wohnadresse", "") _
          .Replace("- Wohnanschrift", "").Replace("-Wohnanschrift", "").Replace("Wohnanschrift", "") _
          .Replace("- Gewerbestandort", "").Replace("-Gewerbestandort", "").Replace("Gewerbestandort", "") _
          .Trim
    End Function
    Private Function isDigits(ByVal str As String) As Boolean
        ' Matches only a non-empty string made entirely of digits.
        Dim re = New Regex("^\d+$")
        Return re.Match(str).Success
    End Function


End Class
