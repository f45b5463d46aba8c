' Stand-in for the outside browser-automation helper USPSVS (it drives a bundled browser through the USP and the SVS
' cockpit of the social-insurance portal with an ID Austria login), which can't be had here: only the members the code
' calls, doing their work over plain HTTP (PortalBrowser) against the portal, with what the caller put in Settings and
' the lists. The session stays open between calls while doNotLogout/doNotClose ask for it ("browser open").
Imports System.Xml.Linq

Namespace VALNENEXGhost

    Public Class USPSVS

        Public Enum MessageTypes
            Debug
            Status
            [Error]
        End Enum

        Public Class TaskStatus
            Public [Type] As MessageTypes
            Public Topic As String = ""
            Public Message As String = ""
            Public Data As String = ""
        End Class

        Public Class KlientenDaten
            Public SVNR As String = ""
            Public Name As String = ""
            Public Fehler As String = ""
            Public Zeitpunkt As Date
            Public Beitragsdetails As New BeitragsDaten
            Public DateiDetailsListe As New List(Of DateiDetails)

            Public Class DateiDetails
                Public DocID As Long
                Public Name As String = ""
                Public Datum As String = ""
                Public Typ As String = ""
                Public Filename As String = ""
                Public Zeitpunkt As Date
            End Class

            Public Class BeitragsDaten
                Public Saldo As String = ""
                Public Zahlungsvereinbarung As String = ""
                Public ZahlungsvereinbarungProgress As String = ""
                Public Beitragshoehe As String = ""
                Public BeitragshoeheTitel As String = ""
                Public Vorschreibung As String = ""
                Public VorschreibungTitel As String = ""
            End Class
        End Class

        Public Class BrowserSettings
            Public BrowserPath As String = ""
            Public headless As Boolean = True
            Public doNotClose As Boolean
            Public CleanTempDownloadfolder As Boolean
            Public signaturTimeout As Integer
            Public baseTimeout As Integer
            Public SignaturPageTimeout As Integer
        End Class

        Public Class UserAuth
            Public IDAutBenutzername As String = ""
            Public IDAutPasswort As String = ""
            Public USPTeilnehmer As String = ""
            Public USPBenutzer As String = ""
        End Class

        Public Class USPSVSSettings
            Public browser As New BrowserSettings
            Public userauth As New UserAuth
            Public doNotLogout As Boolean
            Public LogPath As String = ""
            Public OutputPath As String = ""
            Public OrganisationsID As String = ""
            Public Jahr As Integer
            Public VorJahre As Integer() = {}
            Public Quartal As Integer
            Public QuartalVariante As String = ""
            Public ErfassteKlientenHolen As Boolean
            Public BeitragsvorschreibungPDFaktuell As Boolean
            Public BeitragsvorschreibungenPDF As Boolean
            Public AntraegePDF As Boolean
            Public BescheinigungenPDF As Boolean
            Public JahreskontenPDF As Boolean
            Public MaskEuroValues As Boolean
            Public MaskFullNames As Boolean
            Public KlientenAutoanmelden As Boolean
        End Class

        Public ReadOnly Settings As New USPSVSSettings
        Public LimitedUsageEncrypt As String = ""
        ' "SVNR[;OrganisationsID]" of the clients to query, and what a run found for them
        Public KlientenListe As New List(Of String)
        Public KlientenDatenListe As New List(Of KlientenDaten)
        Public KlientenDatenAusschlussListe As New List(Of KlientenDaten)
        Public ErfassteKlientenListe As New Dictionary(Of String, String)
        Public AnmeldeSVNRListe As New List(Of String)
        Public AnmeldeSVNRListeSuccess As New List(Of String)
        Public AnmeldeSVNRListeFailed As New List(Of String)
        Public AnmeldeListeZeitpunkt As Date
        Public BereitsGeholteDokumente As New List(Of Long)
        Private ReadOnly progress As Action(Of TaskStatus)

        Public Sub New(ByVal progress As Action(Of TaskStatus))
            Me.progress = progress
        End Sub

        Public Function IsBrowserOpen() As Boolean
            Return browser IsNot Nothing
        End Function

        ''' <summary>Logs in with ID Austria and the USP participant/user and opens the organisation's SVS cockpit.</summary>
        Public Function MainTasksInit() As Task(Of Boolean)
            Return Task.Run(Function()
                                Try
                                    If open("Init") Is Nothing Then Return False
                                    Dim x = query("klienten", "")
                                    If x.Name = "fehler" Then Return fail("Init", x.Value)
                                    report(MessageTypes.Status, "Init", "SVS-Cockpit", $"Organisation {Settings.OrganisationsID}: {x.<klient>.Count()} Klient(en)")
                                    Return True
                                Catch ex As Exception
                                    Return fail("Init", ex.Message)
                                Finally
                                    finish(False)
                                End Try
                            End Function)
        End Function

        ''' <summary>The clients of KlientenListe ("SVNR[;OrganisationsID]"): their balances and the documents the settings
        ''' ask for into KlientenDatenListe (PDFs in OutputPath); documents given in KlientenDatenAusschlussListe are not
        ''' fetched again but go into BereitsGeholteDokumente. ErfassteKlientenHolen: the organisation's clients.</summary>
        Public Function MainTasksGO() As Task(Of Boolean)
            Return Task.Run(Function()
                                Try
                                    Dim b = open("Abfrage")
                                    If b Is Nothing Then Return False
                                    If Settings.ErfassteKlientenHolen Then
                                        For Each k In query("klienten", "").<klient>
                                            ErfassteKlientenListe(k.@SVNR) = k.@Name
                                        Next
                                    End If
                                    Dim i As Integer
                                    For Each entry In KlientenListe
                                        i += 1
                                        Dim svnr = entry.Split(";"c)(0), org = If(entry.Contains(";"), entry.Split(";"c)(1), Settings.OrganisationsID)
                                        report(MessageTypes.Status, "Abfrage", $"Klient {i}/{KlientenListe.Count}", "")
                                        Dim kd As New KlientenDaten With {.SVNR = svnr, .Zeitpunkt = Now}
                                        KlientenDatenListe.Add(kd)
                                        Dim x = query("klient", "&svnr=" & svnr, org)
                                        If x.Name = "fehler" Then kd.Fehler = x.Value : Continue For
                                        kd.Name = x.@Name
                                        kd.Beitragsdetails = New KlientenDaten.BeitragsDaten With {.Saldo = x.@Saldo, .Zahlungsvereinbarung = x.@Zahlungsvereinbarung, .ZahlungsvereinbarungProgress = x.@Fortschritt,
                                            .BeitragshoeheTitel = x.@BeitragshoeheTitel, .Beitragshoehe = x.@Beitragshoehe, .VorschreibungTitel = x.@VorschreibungTitel, .Vorschreibung = x.@Vorschreibung}
                                        Dim known = KlientenDatenAusschlussListe.Where(Function(k) k.SVNR = svnr).SelectMany(Function(k) k.DateiDetailsListe).ToList()
                                        For Each doc In x.<dokument>.Where(Function(e) wanted(e, x.<dokument>))
                                            Dim k = known.FirstOrDefault(Function(e) e.Typ = doc.@Typ AndAlso e.Name = doc.@Name AndAlso e.Datum = doc.@Datum)
                                            If k IsNot Nothing Then BereitsGeholteDokumente.Add(k.DocID) : Continue For
                                            Dim pdf As Byte() = b.Load($"{Base}dokument?org={Uri.EscapeDataString(org)}&svnr={svnr}&id={doc.@id}")
                                            If b.Status <> 200 Then Throw New Exception($"Dokument {doc.@Name} von {svnr} nicht erhalten")
                                            IO.Directory.CreateDirectory(Settings.OutputPath)
                                            Dim fn = IO.Path.Combine(Settings.OutputPath, $"{svnr}_{doc.@Typ}_{doc.@id}.pdf")
                                            IO.File.WriteAllBytes(fn, pdf)
                                            kd.DateiDetailsListe.Add(New KlientenDaten.DateiDetails With {.DocID = CLng(doc.@id), .Typ = doc.@Typ, .Name = doc.@Name, .Datum = doc.@Datum, .Filename = fn, .Zeitpunkt = Now})
                                        Next
                                    Next
                                    Return True
                                Catch ex As Exception
                                    Return fail("Abfrage", ex.Message)
                                Finally
                                    finish(False)
                                End Try
                            End Function)
        End Function

        Public Function FinishMain() As Task(Of Boolean)
            Return Task.Run(Function() finish(True))
        End Function

        Public Function BrowserClose(ByVal force As Boolean) As Task(Of Boolean)
            Return Task.Run(Function() finish(force))
        End Function

        Private Const Base As String = "https://www.sozialversicherung.at/svs-cockpit/"
        Private browser As PortalBrowser

        ''' <summary>The open session, else a new login; Nothing (after an Error) when the login is refused.</summary>
        Private Function open(topic As String) As PortalBrowser
            If browser IsNot Nothing Then Return browser
            Dim b As New PortalBrowser, a = Settings.userauth
            report(MessageTypes.Debug, topic, "Anmeldung ID Austria", a.IDAutBenutzername)
            Dim err = b.LoginUSP("/idaustria", PortalBrowser.Form("benutzer", a.IDAutBenutzername, "passwort", a.IDAutPasswort, "teilnehmer", a.USPTeilnehmer, "uspbenutzer", a.USPBenutzer), "SVS-CP")
            If err <> "" Then
                fail(topic, err)
                Return Nothing
            End If
            report(MessageTypes.Status, "IDAustria", "Vergleichswert", b.Vergleichswert)
            browser = b
            Return b
        End Function

        ''' <summary>Logs out unless the session is to stay (doNotLogout/doNotClose) and force is not set.</summary>
        Private Function finish(force As Boolean) As Boolean
            If browser Is Nothing OrElse Not force AndAlso (Settings.doNotLogout OrElse Settings.browser.doNotClose) Then Return True
            Try
                browser.Logout()
            Catch ex As Exception
                report(MessageTypes.Debug, "Abmeldung", ex.Message, "")
            End Try
            browser = Nothing
            Return True
        End Function

        Private Function query(path As String, args As String, Optional org As String = Nothing) As XElement
            Dim x = XElement.Parse(browser.Page($"{Base}{path}?org={Uri.EscapeDataString(If(org, Settings.OrganisationsID))}{args}"))
            report(MessageTypes.Debug, path, "Antwort", x.ToString(SaveOptions.DisableFormatting))
            Return x
        End Function

        ''' <summary>What the settings ask for: contribution notices (q-yyyy) of Jahr (Quartal: NUR that one, AB from it on) and
        ''' VorJahre, the latest one (BeitragsvorschreibungPDFaktuell), year accounts of those years, certificates, applications.</summary>
        Private Function wanted(d As XElement, all As IEnumerable(Of XElement)) As Boolean
            Dim jahr As Integer = Val(Right(d.@Name, 4)), jahre = Settings.VorJahre.Concat({Settings.Jahr})
            Select Case d.@Typ
                Case "Beitragsvorschreibung"
                    Dim q As Integer = Val(d.@Name)
                    If Settings.BeitragsvorschreibungPDFaktuell AndAlso d Is all.Where(Function(e) e.@Typ = d.@Typ).OrderBy(Function(e) Date.ParseExact(e.@Datum, "dd.MM.yyyy", Nothing)).Last() Then Return True
                    Return Settings.BeitragsvorschreibungenPDF AndAlso jahre.Contains(jahr) AndAlso
                        (jahr <> Settings.Jahr OrElse Settings.Quartal = 0 OrElse q = Settings.Quartal OrElse Settings.QuartalVariante = "AB" AndAlso q > Settings.Quartal)
                Case "Jahreskonten"
                    Return Settings.JahreskontenPDF AndAlso jahre.Contains(jahr)
                Case "Bescheinigungen"
                    Return Settings.BescheinigungenPDF
                Case Else
                    Return Settings.AntraegePDF
            End Select
        End Function

        Private Function fail(topic As String, msg As String) As Boolean
            report(MessageTypes.Error, topic, msg, "")
            Return False
        End Function

        Private Sub report(ByVal t As MessageTypes, ByVal topic As String, ByVal msg As String, ByVal data As String)
            If progress IsNot Nothing Then progress(New TaskStatus With {.Type = t, .Topic = topic, .Message = msg, .Data = data})
        End Sub

    End Class

End Namespace
