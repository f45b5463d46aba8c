' Handles one document delivered to the databox. It copies the file into the document folder and
' builds a readable process text from the submission code in bi.anbringen and the kind in bi.Art.
' It then asks getMitarbeiter whether a responsible staff member exists for that category. If one
' does, it records a deadline, task or document through SOAP_NTCS / ntcs_createAufgabe.
' Bescheidinformation items instead create one tax-account task per contained notice. A
' configurable fallback mail can follow. The shared flag gotSOND links calls: a SOND item sets it,
' and a later E1/E7/L1 notice consumes it, so the donation hint only appears when SOND is
' processed first.
Imports System.Xml
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports HtmlAgilityPack

Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.DocumentLayoutAnalysis
Imports UglyToad.PdfPig.DocumentLayoutAnalysis.WordExtractor
Imports UglyToad.PdfPig.Fonts.Standard14Fonts

Imports UglyToad.PdfPig.Geometry
Imports System.Text.Encoding

Imports Newtonsoft.Json
Imports ZenvaTor.CMisc
Imports ZenvaTor.CallWS

Imports USPSVSHelper

Imports WEBEKUHelper
Imports ZenvaTor.OnlinePayment
Imports ZenvaTor.GHFunctionsFX

Partial Public Class FinOn


    ''' <summary>
    ''' Returns True unless a deadline/task/document creation failed and no fallback mail was sent
    ''' successfully afterwards; the result combines zustKanzlei and the mail outcome.
    ''' </summary>
    Public Function processDataboxItem(bi As BescheidInfo) As Boolean

        ' Starts True, so items that reach no workflow and send no mail, including skipped BEGLEIT
        ' letters and BINFO items, report success.
        Dim processOK As Boolean = True
        Dim processOK2 As Boolean
        Dim isZustVollm As Integer
        Dim dateiname As String = ""

        ' Kontrolle, ob Mitarbeiter-Abholung gewünscht ist
        '
        Dim dok_filepath As String = dok_basispfad & "\databox\" & bi.OrgFilename
        ' The copy happens before any type check, so even BEGLEIT letters that are skipped later
        ' land in the databox folder; every workflow below attaches this copy, not
        ' bi.FilePathname.
        copyFile(bi.FilePathname, dok_filepath)


        Dim fastnrdst As String
        Dim aktennr As String
        Dim aufgabe As String = ""
        ' Attachment path handed to every deadline, task and mail call; the default branch may
        ' switch it to a .pdf copy of an XML file.
        Dim aufgabedatei As String = dok_filepath

        Dim bescheidtyp As String = "Bescheid"
        Dim forcexlate As String = ""
        Dim prozesstext As String = ""
        Dim Bescheidinfostr As String = ""
        Dim Bescheidinfotext As String = ""
        Dim mailstr As String = ""

        Dim erv_be_typ As String = ""
        bescheidtyp = "Bescheid"
        ' Left is used instead of StartsWith so codes shorter than two characters simply fail the
        ' test; the same VO/GBV test reappears for staff lookup, workflow and fallback mail and
        ' must stay in step.
        If Left(bi.anbringen, 2) = "VO" Or bi.anbringen = "GBV" Then
            bescheidtyp = "Vorhalt und Mitteilungen"

            prozesstext = bescheidtyp & " " & bi.Bezugsjahr & getBescheidName(bi)

        ElseIf bi.Art = "M" Or bi.anbringen = "U70" Or bi.anbringen = "FBBEST" Or bi.anbringen = "VERF34" Then
            ' IIf picks the default text passed to the translation: "Mitteilung" for Art "M",
            ' otherwise "Benachrichtigung".
            bescheidtyp = xlateBescheidTyp2txt(bi.anbringen, IIf(bi.Art = "M", "Mitteilung", "Benachrichtigung"))
            If bi.anbringen = "BINFO" Then
                bescheidtyp = "Bescheidinformation"
                prozesstext = bescheidtyp & " vom " & Format(bi.DatumVom, "dd.MM.yyyy") & getBescheidName(bi)
                ' Bescheidinfotext is only filled for BINFO; the fallback mail later uses it,
                ' split at "|", as the mail body.
                Bescheidinfotext = getXMLBescheidStr(bi.FilePathname)
                saveXMLBescheidInfo(bi.FilePathname)
            ElseIf bi.anbringen = "BUMI" Then
                bescheidtyp = "Kontoinformation/Buchungsmitteilung"
                prozesstext = bescheidtyp & " vom " & Format(bi.DatumVom, "dd.MM.yyyy") & getBescheidName(bi)
            Else
                prozesstext = bescheidtyp & " vom " & Format(bi.DatumVom, "dd.MM.yyyy") & getBescheidName(bi)
            End If
        ElseIf bi.anbringen = "UIDNG" Then
            prozesstext = "Bescheid über die neuerliche Gültigkeit der UID-Nummer"
        ElseIf bi.anbringen = "UIDB" Then
            prozesstext = "Bescheid über die Begrenzung der Gültigkeit der UID-Nummer"
        ElseIf bi.anbringen.StartsWith("QUO") Or bi.anbringen.StartsWith("FUW") Or bi.anbringen.StartsWith("SPE") Then
            ' Maps QUO/FUW/SPE codes to fixed titles.
            Dim dict As New Dictionary(Of String, String) From {
                    {"QUO-ABAN", "Abweisung der Anmeldung zur Quotenregelung"},
                    {"QUO-AUSV", "Bescheid über das Ausscheiden aus der Quotenregelung"},
                    {"QUO-MAAB", "Bescheid über die anlassbezogene Abberufung"},
                    {"QUO-STAB", "Stattgabe der Quoten-Abmeldung"},
                    {"QUO-STAN", "Stattgabe der Anmeldung zur Quotenregelung"},
                    {"QUO-ZWAN", "Zurückweisung der Anmeldung zur Quotenregelung"},
                    {"FUW-ABW", "Abweisung des Fristverlängerungsansuchens"},
                    {"FUW-ANDR", "Androhung einer Zwangsstrafe"},
                    {"FUW-FEST", "Festsetzung einer Zwangsstrafe"},
                    {"FUW-ST", "Stattgabe des Fristverlängerungsansuchens"},
                    {"FUW-TWST", "Teilweise Stattgabe des Fristverlängerungsansuchens"},
                    {"FUW-ZW", "Zurückweisung des Fristverlängerungsansuchens"},
                    {"SPE-ABW", "Abweisungsbescheid - Spendenbegünstigung gemäß § 4a EStG 1988"}
                }

            ' Exact-match scan. A code that only shares the prefix, e.g. "QUO-XYZ", finds nothing
            ' and leaves prozesstext as "".
            For Each kvp As KeyValuePair(Of String, String) In dict
                If kvp.Key = bi.anbringen Then
                    prozesstext = kvp.Value
                    Exit For
                End If
            Next

        Else
            ' Default title; for anbringen "E1" and Bezugsjahr 2023 it reads "Bescheid E1 2023"
            ' followed by getBescheidName.
            prozesstext = bescheidtyp & " " & bi.anbringen & " " & bi.Bezugsjahr & getBescheidName(bi)
        End If

        Dim erv_be_mitarbeiter As String = ""
        Dim zustKanzlei As Boolean

        ' Cover letters (BEGLEIT) are processed only when zu_databox_begleitbriefe_abholen is set;
        ' all other codes always enter.
        If bi.anbringen <> "BEGLEIT" Or zu_databox_begleitbriefe_abholen = True Then

            ' 2022.01.27
            ' ggf. Zustelladresse umbiegen (Kanzlei)
            '
            fastnrdst = getVMSFASTNRDST(bi.fastnr)

            ' 2022.01.27
            '
            If Left(bi.anbringen, 3) = "90a" Then
                ' Kauftransaktion - Mitarbeiter aus Klienten-Tabelle
                '
                zustKanzlei = getMitarbeiter(bi.fastnr, zu_databox_zu_mitarb_bereich_p90, False)
            ElseIf bi.anbringen = "UIDNG" Or bi.anbringen = "UIDB" Then
                ' UID-Workflow - Mitarbeiter aus Klientenstamm
                ' 
                zustKanzlei = getMitarbeiter(bi.fastnr, zu_databox_zu_mitarb_bereich_iSv, False)
            ElseIf Left(bi.anbringen, 2) = "VO" Or bi.anbringen = "SOND" Or bi.anbringen = "GBV" Then
                ' 2023-02-07 SOND Workflow KC-02/2023-04
                ' Vorhaltsbescheide - Mitarbeiter aus Klientenstamm
                '
                zustKanzlei = getMitarbeiter(bi.fastnr, zu_databox_zu_mitarb_bereich_VO, False)
            ElseIf bi.anbringen.StartsWith("SONST") Then
                ' Each category passes its own staff-area setting, so a client may have a
                ' responsible person for one category and none for another.
                zustKanzlei = getMitarbeiter(bi.fastnr, zu_databox_zu_mitarb_bereich_SONST, False)
            ElseIf bi.anbringen = "WIEREGER" Then
                zustKanzlei = getMitarbeiter(bi.fastnr, zu_databox_zu_mitarb_bereich_WiEReG, False)
            ElseIf bi.anbringen = "ERV-BE" And zu_databox_fbzustell_abholung Then
                ' ervbe_typ: 2024-02 Verbesserungsauftrag oder Beschluss
                erv_be_typ = getERVBETyp(bi.FilePathname)

                ' 2024.02
                '
                If erv_be_typ = "Verbesserungsauftrag" Then
                    ' erv_be_typ is read from the document itself and decides later between a
                    ' deadline (Verbesserungsauftrag) and a task.
                    zustKanzlei = getMitarbeiter(bi.fastnr, zu_databox_zu_mitarb_bereich_fbzustell_vbauftrag, False)
                Else
                    zustKanzlei = getMitarbeiter(bi.fastnr, zu_databox_zu_mitarb_bereich_fbzustell_eintragung, False)
                End If
            ElseIf bi.Art = "M" Or bi.anbringen = "U70" Or bi.anbringen = "FBBEST" Or bi.anbringen = "VERF34" Then
                ' Same test as the text branch at 63, so BINFO, BUMI and other notifications use
                ' the BEN area; VERF213B is not in this list and falls to the default area.
                zustKanzlei = getMitarbeiter(bi.fastnr, zu_databox_zu_mitarb_bereich_BEN, False)
            Else
                zustKanzlei = getMitarbeiter(bi.fastnr, zu_databox_zu_mitarb_bereich, False)
            End If

            ' BINFO proceeds even without a responsible staff member, because its task creation
            ' below does not depend on one.
            If zustKanzlei Or bi.anbringen = "BINFO" Then

                If Left(bi.anbringen, 2) = "VO" Or bi.anbringen = "GBV" Then
                    '
                    ' Vorhaltsbescheide
                    ' hier Fristverwaltung oder Notizeneintrag?
                    If zu_databox_VO_frist_aufgabe = "frist" Then
                        ' ggf. Bescheid*info* als Text in die Notiz aufnehmen:
                        ' 2023-01-04
                        '
                        If zu_databox_bescheid_bescheidinfonotiz Then
                            ' The Bescheidinfo note is loaded only for the deadline variant; the
                            ' task variant passes no note.
                            Bescheidinfostr = loadXMLBescheidInfoNotiz(bi)
                        End If
                        ' From here on zustKanzlei means "creation succeeded", which the fallback
                        ' mail below relies on.
                        zustKanzlei = SOAP_NTCS.VALNENEX_add_Frist(fastnrdst, "FA", bi.Bezugsjahr, zu_databox_VO_fristart, prozesstext, 1, aufgabedatei, zu_databox_VO_dokkat, bi.Zustelldatum, zu_databox_VO_frist_erinnerungtage, Bescheidinfostr, Nothing)
                        processOK = zustKanzlei
                    Else
                        ' VALNENEX Aufgabe anlegen
                        zustKanzlei = ntcs_createAufgabe(prozesstext, zu_databox_VO_aufgabe_kategorienr, 2, zu_databox_VO_aufgabe_erinnerungtage, "GR", 1, 500, aufgabedatei, zu_databox_VO_dokkat, "", "", False)
                        processOK = zustKanzlei
                    End If
                ElseIf bi.anbringen = "SOND" Then
                    ' 2022.10
                    gotSOND = True
                    ' The SOND title is rebuilt here because SOND reached the generic default text
                    ' at 105.
                    prozesstext = "Im Einkommensteuerbescheid " & bi.Bezugsjahr & " vom " & bi.DatumVom.ToShortDateString & " berücksichtigte Sonderausgaben"
                    ' Re-resolves staff with the SOND area, replacing the VO-area result from 130;
                    ' if none is found, the Else branch still files a plain document.
                    zustKanzlei = getMitarbeiter(bi.fastnr, zu_databox_zu_mitarb_bereich_SOND, False)
                    ' Spende
                    '
                    ' Eingabe von SOND Workflow KC-02/2023-04
                    '
                    If zustKanzlei And zu_databox_SOND_workflow = "frist" Then
                        ' 2023.05
                        zustKanzlei = SOAP_NTCS.VALNENEX_add_Frist(fastnrdst, "FA", bi.Bezugsjahr, zu_databox_SOND_fristart, prozesstext, 1, aufgabedatei, zu_databox_SOND_dokkat, bi.Zustelldatum, zu_databox_SOND_frist_erinnerungtage, "", Nothing)
                        processOK = zustKanzlei
                    ElseIf zustKanzlei And zu_databox_SOND_workflow = "aufgabe" Then
                        zustKanzlei = ntcs_createAufgabe(prozesstext, zu_databox_SOND_aufgabe_kategorienr, 2, zu_databox_SOND_aufgabe_erinnerungtage, "GR", 1, 500, aufgabedatei, zu_databox_SOND_dokkat, "", "", False)
                        processOK = zustKanzlei
                    Else
                        ' Used for any workflow value other than "frist"/"aufgabe" or when no SOND
                        ' staff member exists; the document is stored without a mail marker.
                        zustKanzlei = SOAP_NTCS.ntcs_createDokument(prozesstext, aufgabedatei, zu_databox_SOND_dokkat, bi.Bezugsjahr, Postkennzeichen.KeinPoststück, Nothing, False, "")
                        processOK = zustKanzlei
                    End If
                ElseIf bi.anbringen = "WIEREGER" Then

                    ' pdf analysieren
                    Dim pdft As New pdftools()
                    ' Analyses the original delivered PDF, not the copy.
                    pdft.getWieRegFristfromPDF(bi.FilePathname)

                    prozesstext = "Androhung Zwangsstrafe – Meldung gem. § 5 WiEReG vom " & Format(bi.DatumVom, "dd.MM.yyyy") & getBescheidName(bi)

                    ' zuständigen FinanzOnline - Mitarbeiter aus Stammdaten holen
                    '
                    If isvalidSetting(zu_databox_rueckfall_email) Or isvalidSetting(zu_databox_WiEReG_rueckfall_email) Then
                        '
                        If isvalidSetting(zu_databox_WiEReG_rueckfall_email) Then
                            ' Address priority: the WiEReG fallback address, then the general
                            ' fallback address, then the client's own e-mail from getStNreMail.
                            mailstr = getFirmaEMailStr(zu_databox_WiEReG_rueckfall_email, finon_firma)
                        End If
                        ' wenn Repsonse nicht WIEREG zugestellt ist - sollte nicht passieren
                        If mailstr = "" And isvalidSetting(zu_databox_rueckfall_email) Then
                            mailstr = getFirmaEMailStr(zu_databox_rueckfall_email, finon_firma)
                        End If
                        If mailstr = "" Then
                            mailstr = getStNreMail(bi.fastnr)
                        End If
                        ' ------------------------------------------------------------------------
                        processOK2 = sendMail(mailstr, prozesstext, prozesstext & vbCrLf & _
                                 "siehe Dokument im Anhang!", aufgabedatei, False, "", False)
                        ' A failed mail here does not lower processOK; it keeps its earlier value.
                        If processOK2 Then
                            processOK = True
                        End If

                    End If
                ElseIf bi.anbringen = "ERV-BE" And zu_databox_fbzustell_abholung Then
                    '
                    ' 2024-02 ERV - Beschluss oder Verbesserungsauftrag ?
                    ' NEU 2024-02 / spezifische Fristverwaltungen
                    '               zuständige Sachbearbeiter (Kanzlei)
                    ' 2024.02
                    If zustKanzlei And erv_be_typ = "Verbesserungsauftrag" Then
                        ' Frist
                        zustKanzlei = SOAP_NTCS.VALNENEX_add_Frist(fastnrdst, "FA", bi.Bezugsjahr, zu_databox_fbzustell_fristart, prozesstext, 1, aufgabedatei, zu_databox_fbzustell_dokkat, bi.Zustelldatum, zu_databox_fbzustell_frist_erinnerungtage, "", Nothing)
                        ' Verbesserungsauftrag gets a deadline with the fbzustell deadline
                        ' settings; any other ERV-BE type becomes a task.
                        processOK = zustKanzlei
                    Else
                        If zustKanzlei Then
                            ' Aufgabe
                            zustKanzlei = ntcs_createAufgabe(prozesstext, zu_databox_fbzustell_aufgabe_kategorienr, 2, zu_databox_fbzustell_aufgabe_erinnerungtage, "GR", 1, 500, aufgabedatei, zu_databox_fbzustell_dokkat, "", "", False)
                            processOK = zustKanzlei
                        End If
                    End If

                ElseIf bi.Art = "M" Or bi.anbringen = "U70" Or bi.anbringen = "FBBEST" Or bi.anbringen = "VERF34" Or bi.anbringen = "VERF213B" Then
                    ' BINFO shares this branch but never creates a deadline or task itself; its
                    ' work depends only on finon_BINFO_DataboxPA.
                    If bi.anbringen = "BINFO" Then

                        Dim isZustVollmacht As Integer

                        '2022.10.13
                        If finon_BINFO_DataboxPA Then

                            ' 2024-08-06 nein - bereits angelegt aber wiederholend probieren
                            ' 2025-01-07
                            ' zustellung eines BINFO bedeutet auf zustellvollmacht prüfen und ggf.
                            ' für die Betreuungen pro Abgabe/Zeitraum eine Task anlegen
                            '
                            isZustVollmacht = isZustVM2(bi.fastnr)
                            ' isZustVM2 yields 0, 1 or another value; only 0 creates tasks, while
                            ' 1 and any other value just log the case named in their messages.
                            If isZustVollmacht = 0 Then

                                ' Reads the delivered file directly; any failure inside is logged
                                ' and does not change processOK.
                                Try
                                    ' Finmeldungen aus BEscheidinfo ermitteln
                                    '
                                    Dim doc As New XmlDocument()
                                    doc.Load(bi.FilePathname)
                                    ' Each Bescheid element under the root Bescheidinformation
                                    ' element stands for one notice and yields at most one task.
                                    Dim nodes As XmlNodeList = doc.SelectNodes("/Bescheidinformation/Bescheid")
                                    Dim abgab As String  ' LST

                                    '
                                    For Each node As XmlNode In nodes
                                        ' node(name) returns the first child element of that name
                                        ' or Nothing; a missing element raises on .InnerText and
                                        ' aborts the whole loop through the Catch below.
                                        abgab = node("Abgabenarttext").InnerText
                                        Dim bfastnr = node("FASTNR").InnerText
                                        Dim babgab = node("Abgabenart").InnerText
                                        Dim bzeitr = node("Zeitraum").InnerText
                                        Dim bdat = node("Bescheiddatum").InnerText

                                        '2025-06-24
                                        If babgab = "U" And node("Bescheidart").InnerText.Contains("Festsetzung") Then
                                            ' VAT notices whose Bescheidart contains "Festsetzung"
                                            ' are tracked under their own type code "FSU", apart
                                            ' from plain "U".
                                            babgab = "FSU"
                                        End If

                                        doLogDbg("BINFO2DBPA: " & abgab & ", " & bfastnr & ", " & babgab & ", " & bzeitr & ", " & bdat, "", "Debug", False)

                                        Dim taskexists As Boolean = False
                                        If finon_BINFO_DataboxPA_checkExisting Then
                                            ' The lookup key joins FASTNR, firm, period and type
                                            ' with semicolons, the type followed by "%"; e.g.
                                            ' FASTNR "1", firm "F", period "2024", type "U" gives
                                            ' "1;F;2024;U%;", checked together with the notice
                                            ' date.
                                            taskexists = TaskFX.taskExists(bfastnr & ";" & finon_firma & ";" & bzeitr & ";" & babgab & "%;", bdat)
                                        End If
                                        If Not taskexists Then
                                            doLogDbg("Bescheidinformation löst Databox p.a. Task aus!", "", "Debug", False)
                                            ' Without the existence check enabled, every delivery
                                            ' of the same notice creates another task.
                                            TaskFX.Task_new_DataBoxPASteuerAkt(bfastnr, finon_firma, bzeitr, babgab, "", abgab, bdat, "")
                                        End If

                                    Next

                                Catch ex As Exception
                                    ' Nodes after the failing one are skipped; tasks already
                                    ' created for earlier nodes remain.
                                    doLogErr("Exception (BINFO):" & ex.Message, "", False, "Debug")
                                End Try

                            ElseIf isZustVollmacht = 1 Then
                                doLogDbg("BINFO: Zustellvollmacht für " & bi.fastnr & " ist bei einer anderen Firma vorhanden, keine weitere Aktion.", "", "Debug", False)
                            Else
                                doLogDbg("BINFO: Zustellvollmacht für " & bi.fastnr & " ist vorhanden, keine weitere Aktion.", "", "Debug", False)
                            End If

                        End If

                    ElseIf zu_databox_BEN_frist_aufgabe = "frist" Then
                        ' Notifications use the BEN settings; the choice is between "frist" and
                        ' any other value, which means a task.
                        zustKanzlei = SOAP_NTCS.VALNENEX_add_Frist(fastnrdst, "FA", bi.Bezugsjahr, zu_databox_BEN_fristart, prozesstext, 1, aufgabedatei, zu_databox_BEN_dokkat, bi.Zustelldatum, zu_databox_BEN_frist_erinnerungtage, "", Nothing)
                        processOK = zustKanzlei
                    Else
                        ' VALNENEX Aufgabe anlegen
                        zustKanzlei = ntcs_createAufgabe(prozesstext, zu_databox_BEN_aufgabe_kategorienr, 2, zu_databox_BEN_aufgabe_erinnerungtage, "GR", 1, 500, aufgabedatei, zu_databox_BEN_dokkat, "", "", False)
                        processOK = zustKanzlei
                    End If

                Else

                    ' Purchase transactions (90a prefix) never carry the Bescheidinfo note, even
                    ' when the note setting is on.
                    If Left(bi.anbringen, 3) = "90a" Then
                        Bescheidinfostr = ""
                    ElseIf zu_databox_bescheid_bescheidinfonotiz Then
                        Bescheidinfostr = loadXMLBescheidInfoNotiz(bi) & vbCrLf
                    End If

                    ' Contains tests substrings of "E1;E7;L1", so E1, E7 and L1 match, as does any
                    ' shorter piece of that string. The donation hint needs a SOND item processed
                    ' earlier.
                    If ("E1;E7;L1".Contains(bi.anbringen) And gotSOND) Then

                        If Bescheidinfostr <> "" Then
                            Bescheidinfostr = Bescheidinfostr & vbCrLf & vbCrLf
                        End If
                        Bescheidinfostr = Bescheidinfostr & "Allfällige Spendeninformationen finden Sie im DMS unter der Kategorie " & zu_databox_SOND_dokkat
                        ' Clearing the flag limits the donation hint to the first matching notice
                        ' after a SOND item.
                        gotSOND = False
                    Else
                        If aufgabedatei.EndsWith(".xml") Then
                            ' Umwandeln von XML in ein pdf!
                            '
                            Dim html = prettyXML(getFileTXT(aufgabedatei, False)).Replace("<", "&lt;").Replace(">", "&gt;").Replace(vbCrLf, "<br>").Replace(" ", "&nbsp;")
                            ' Replace changes every ".xml" in the path, e.g. "x\a.xml" becomes
                            ' "x\a.pdf"; the PDF is then written there and attached instead of the
                            ' XML.
                            aufgabedatei = aufgabedatei.Replace(".xml", ".pdf")
                            Dim pdf_x As New PDF
                            pdf_x.setTitleSubject("VALNENEXGhost - XML zu PDF")
                            pdf_x.ConvertHtmlToFile(html, "", aufgabedatei)


                        End If
                    End If
                    ' General notices use the general deadline type and document category with the
                    ' system-wide reminder days.
                    zustKanzlei = SOAP_NTCS.VALNENEX_add_Frist(fastnrdst, "FA", bi.Bezugsjahr, zu_databox_fristart, prozesstext, 1, aufgabedatei, zu_databox_frist_dokkat, bi.Zustelldatum, sys_frist_erinnerungtage, Bescheidinfostr, Nothing)
                    processOK = zustKanzlei
                End If

            End If

            ' The client's own e-mail address takes priority in every fallback mail below; the
            ' configured fallback address is used only when it is empty.
            mailstr = getStNreMail(bi.fastnr)
            ' 2023-02 - fristl/gbv + rueckfall mail
            '           nur bei MAIL senden bei Benachrichtigung
            If (Left(bi.anbringen, 2) = "VO" Or bi.anbringen = "GBV") And
                    isvalidSetting(zu_databox_VO_rueckfall_email) And
                    (zu_databox_rueckfall_immer = True Or zustKanzlei = False) Then
                ' zuständigen FinanzOnline - Mitarbeiter aus Stammdaten holen
                '
                If mailstr = "" Then
                    mailstr = getFirmaEMailStr(zu_databox_VO_rueckfall_email, finon_firma)
                End If

                ' Fallback rule shared by all blocks below: mail only if the category's fallback
                ' address is valid and either the "always" flag is set or no deadline/task was
                ' created (zustKanzlei False). Example: a VO deadline fails, zustKanzlei is False,
                ' a mail is sent, and if it succeeds processOK becomes True.
                processOK2 = sendMail(mailstr, "DATABOX: " & bescheidtyp & " " & bi.Bezugsjahr & getBescheidName(bi), bescheidtyp & " " & bi.Bezugsjahr & getBescheidName(bi) & _
                                          " im Anhang." & vbCrLf & ntcs_errormsg, aufgabedatei, False, "", False)
                If Not processOK2 Then
                    processOK = zustKanzlei
                Else
                    processOK = True
                End If

            ElseIf bi.anbringen.StartsWith("WIEREG") And
                   isvalidSetting(zu_databox_WiEReG_rueckfall_email) And
                   (zu_databox_WiEReG_rueckfall_immer Or zustKanzlei = False) Then
                ' zuständigen FinanzOnline - Mitarbeiter aus Stammdaten holen
                '
                If mailstr = "" Then
                    mailstr = getFirmaEMailStr(zu_databox_WiEReG_rueckfall_email, finon_firma)
                End If

                processOK2 = sendMail(mailstr, "DATABOX: " & bescheidtyp & " " & bi.Bezugsjahr & getBescheidName(bi), bescheidtyp & " " & bi.Bezugsjahr & getBescheidName(bi) & _
                                          " im Anhang." & vbCrLf & ntcs_errormsg, aufgabedatei, False, "", False)
                If Not processOK2 Then
                    processOK = zustKanzlei
                Else
                    processOK = True
                End If

            ElseIf bi.anbringen = "ERV-BE" And zu_databox_fbzustell_abholung And
                    isvalidSetting(zu_databox_fbzustell_rueckfall_email) And
                    (zu_databox_fbzustell_rueckfall_immer Or zustKanzlei = False) Then
                ' zuständigen FinanzOnline - Mitarbeiter aus Stammdaten holen
                '
                If mailstr = "" Then
                    mailstr = getFirmaEMailStr(zu_databox_fbzustell_rueckfall_email, finon_firma)
                End If

                ' ntcs_errormsg is appended to the body so the recipient sees why the
                ' deadline/task could not be created.
                processOK2 = sendMail(mailstr, "DATABOX: " & bescheidtyp & " " & bi.Bezugsjahr & getBescheidName(bi),
                                      bescheidtyp & " " & bi.Bezugsjahr & getBescheidName(bi) &
                                      " im Anhang." & vbCrLf & ntcs_errormsg, aufgabedatei, False, "", False)
                If Not processOK2 Then
                    processOK = zustKanzlei
                Else
                    processOK = True
                End If

            ElseIf (bi.Art = "M" Or bi.anbringen = "U70" Or bi.anbringen = "FBBEST" Or bi.anbringen = "VERF34") And
                    isvalidSetting(zu_databox_BEN_rueckfall_email) And
                    (zu_databox_rueckfall_immer = True Or zustKanzlei = False) Then

                ' Only the first matching ElseIf sends a mail, so at most one fallback mail goes
                ' out per item.
                If mailstr = "" Then
                    mailstr = getFirmaEMailStr(zu_databox_BEN_rueckfall_email, finon_firma)
                End If
                Dim prozText As String
                Dim mText As String
                ' 2022.09
                If bi.Art = "M" And Bescheidinfotext <> "" Then
                    prozText = "Bescheidinformationen"
                    mText = Replace(Bescheidinfotext, "|", vbCrLf)
                Else
                    prozText = bescheidtyp & " vom " & Format(bi.DatumVom, "dd.MM.yyyy") & getBescheidName(bi)
                    mText = prozText
                End If
                processOK2 = sendMail(mailstr, "DATABOX: " & prozText, mText & " im Anhang." & vbCrLf & ntcs_errormsg, aufgabedatei, False, "", False)
                ' As in the other blocks, a failed mail resets processOK to zustKanzlei.
                If processOK2 Then
                    processOK = True
                Else
                    processOK = zustKanzlei
                End If
            ElseIf (isvalidSetting(zu_databox_rueckfall_email) And (zu_databox_rueckfall_immer = True Or zustKanzlei = False)) Then
                ' zuständigen FinanzOnline - Mitarbeiter aus Stammdaten holen
                '

                If mailstr = "" Then
                    ' General fallback; items of the VO, WIEREG, ERV-BE or BEN categories also
                    ' land here when their own fallback address setting is not valid.
                    mailstr = getFirmaEMailStr(zu_databox_rueckfall_email, finon_firma)
                End If

                processOK2 = sendMail(mailstr, "DATABOX: " & bi.anbringen & " " & bescheidtyp & " " & bi.Bezugsjahr & getBescheidName(bi), bi.anbringen & " " & bescheidtyp & " " & bi.Bezugsjahr & getBescheidName(bi) & _
                                          " im Anhang." & vbCrLf & ntcs_errormsg, aufgabedatei, False, "", False)

                If Not processOK2 Then
                    processOK = zustKanzlei
                Else
                    processOK = True
                End If

            End If

        Else
            ' Skipped cover letters are only logged and return True.
            doLogDbg("Begleitbrief - Abholen deaktiviert! (" & bi.Filename & ")", "", "Debug", False)
        End If
        ' processOK is True when no creation failed or when a fallback mail succeeded after a
        ' failure.
        Return processOK

    End Function


End Class
