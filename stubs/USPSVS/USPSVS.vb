' Stand-in for the outside browser-automation helper USPSVS (it drives a bundled browser through the USP
' and social-insurance portals with an ID Austria login), which can't be had here: only the members the
' code calls. No browser can be driven: a run reports an Error status "no browser" and fails; with no
' browser open, closing and finishing succeed.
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
            Return False
        End Function

        Public Function MainTasksInit() As Task(Of Boolean)
            Return run("Init", $"USP {Settings.userauth.USPTeilnehmer}/{Settings.userauth.USPBenutzer}, Organisation {Settings.OrganisationsID}")
        End Function

        Public Function MainTasksGO() As Task(Of Boolean)
            Return run("Abfrage", $"{KlientenListe.Count} Klient(en), Jahr {Settings.Jahr}, Quartal {Settings.Quartal}")
        End Function

        Public Function FinishMain() As Task(Of Boolean)
            Return Task.FromResult(Not IsBrowserOpen())
        End Function

        Public Function BrowserClose(ByVal force As Boolean) As Task(Of Boolean)
            Return Task.FromResult(Not IsBrowserOpen())
        End Function

        Private Function run(ByVal topic As String, ByVal request As String) As Task(Of Boolean)
            Return Task.Run(Function()
                                report(MessageTypes.Debug, topic, "Anfrage", request)
                                report(MessageTypes.Error, topic, $"Kein Browser verfügbar ({Settings.browser.BrowserPath})", request)
                                Return False
                            End Function)
        End Function

        Private Sub report(ByVal t As MessageTypes, ByVal topic As String, ByVal msg As String, ByVal data As String)
            If progress IsNot Nothing Then progress(New TaskStatus With {.Type = t, .Topic = topic, .Message = msg, .Data = data})
        End Sub

    End Class

End Namespace
