' Stand-in for the outside browser-automation helper WEBEKU (it drives a bundled browser through the
' social-insurance portal), which can't be had here: only the members the code calls. No browser can be
' driven, so each operation reports what it was asked, then an Error status "no browser", and fails.
Namespace VALNENEXGhost

    Public Class WEBEKU

        Public Enum MessageTypes
            Debug
            Update
            Info
            Result
            [Error]
        End Enum

        Public Class TaskStatus
            Public [Type] As MessageTypes
            Public Topic As String = ""
            Public Message As String = ""
            Public Data As String = ""
        End Class

        Public Class BrowserSettings
            Public BrowserPath As String = ""
            Public headless As Boolean = True
            Public doNotClose As Boolean
            Public CleanTempDownloadfolder As Boolean
        End Class

        Public Class UserAuth
            Public finon_Teilnehmer As String = ""
            Public finon_Benutzer As String = ""
            Public finon_PIN As String = ""
        End Class

        Public Class WEBEKUSettings
            Public browser As New BrowserSettings
            Public userauth As New UserAuth
            Public OutputPath As String = ""
            Public LogPath As String = ""
            Public BeitragskontoNr As String = ""
            Public BuDatVon As String = ""
            Public BuDatBis As String = ""
            Public BeiZRVon As String = ""
            Public BeiZRBis As String = ""
            Public Buchungen_Beitragskonto As Boolean
            Public BeitragskontoPDF As Boolean
            Public Zeitraum As Integer
            Public Zeitraum_Default As Integer
            Public Stichtag As Date
        End Class

        Public ReadOnly Settings As New WEBEKUSettings
        Private ReadOnly progress As Action(Of TaskStatus)

        Public Sub New(ByVal progress As Action(Of TaskStatus))
            Me.progress = progress
        End Sub

        Public Function WaitForBrowser() As Task(Of Boolean)
            Return run("Browser", "")
        End Function

        Public Function BrowserTest() As Task(Of Boolean)
            Return run("Browser", "")
        End Function

        Public Function GKKBeitragskonto() As Task(Of Boolean)
            Dim zr = If(Settings.Zeitraum > 0, Settings.Zeitraum, Settings.Zeitraum_Default)
            Return run("Beitragskonto", $"{Settings.BeitragskontoNr} {Settings.BuDatVon}-{Settings.BuDatBis} ({zr} Monate)")
        End Function

        Public Function Beschaeftigtenstand() As Task(Of Boolean)
            Return GKKBeschaeftigtenstand()
        End Function

        Public Function GKKBeschaeftigtenstand() As Task(Of Boolean)
            Return run("Beschaeftigtenstand", $"{Settings.BeitragskontoNr} {Settings.Stichtag:dd.MM.yyyy}")
        End Function

        Public Function GKKGetBoxDocument(ByVal document As String) As Task(Of Boolean)
            Return run("Box", $"{Settings.BeitragskontoNr} {document}")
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
