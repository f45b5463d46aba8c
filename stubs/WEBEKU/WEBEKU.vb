' Stand-in for the outside browser-automation helper WEBEKU (it drives a bundled browser through the USP and the
' contribution-account pages of the social-insurance portal), which can't be had here: only the members the code
' calls, doing their work over plain HTTP (PortalBrowser) against the portal, with what the caller put in Settings.
' It reports as the code's handlers read it: Update = an SQL statement (@TASKID@ set by the handler), Info/BOX
' empty|OK, Result/DOWNLOAD success = the local PDF, Error = the portal's message.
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
            Return Task.FromResult(True)
        End Function

        ''' <summary>Logs in at the USP and reaches WEBEKU's start page.</summary>
        Public Function BrowserTest() As Task(Of Boolean)
            Return run("Browser", Function(b) True)
        End Function

        ''' <summary>Bookings of the account for the period (BuDatVon/BuDatBis, else the last Zeitraum months; BeiZRVon/BeiZRBis
        ''' limit the contribution months): each row an Update with its gkkbeitragskonto insert (Buchungen_Beitragskonto),
        ''' the account statement a DOWNLOAD (BeitragskontoPDF).</summary>
        Public Function GKKBeitragskonto() As Task(Of Boolean)
            Return run("Beitragskonto", Function(b)
                Dim bis As Date = toDate(Settings.BuDatBis, Today)
                Dim von As Date = toDate(Settings.BuDatVon, bis.AddMonths(-If(Settings.Zeitraum > 0, Settings.Zeitraum, Settings.Zeitraum_Default)))
                Dim url = $"{Base}konto/buchungen?konto={Uri.EscapeDataString(Settings.BeitragskontoNr)}&von={von:dd.MM.yyyy}&bis={bis:dd.MM.yyyy}&bzvon={toMonth(Settings.BeiZRVon)}&bzbis={toMonth(Settings.BeiZRBis)}&format="
                Dim html As String = b.Page(url & "page")
                If b.Status <> 200 Then Return fail("Beitragskonto", PortalBrowser.Find(html, "div class=""message[^""]*"""))
                report(MessageTypes.Info, "Beitragskonto", "Buchungen", $"{Settings.BeitragskontoNr} {von:dd.MM.yyyy}-{bis:dd.MM.yyyy}")
                If Settings.Buchungen_Beitragskonto Then
                    For Each line In b.Page(url & "csv").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Skip(1)
                        Dim f As String() = line.Split(";"c)
                        Dim values As String = String.Join(",", f.Skip(1).Take(6).Select(AddressOf sqlText)) & "," & sqlDate(f(7)) & "," & sqlDate(f(8)) & "," &
                            String.Join(",", f.Skip(9).Take(3).Select(AddressOf sqlNumber)) & "," & sqlText(f(12))
                        report(MessageTypes.Update, "Beitragskonto", "Buchung", "insert into gkkbeitragskonto (TaskID,md5,Beitragskontonummer,Kontoinhaber,Waehrung,Sozialversicherungstraeger,Beitragszeitraum,Buchungstext,Buchungsdatum,Wertstellungsdatum,Soll,Haben,Saldo,Buchungszustand) " &
                            $"values('@TASKID@','{md5(values)}',{values});")
                    Next
                End If
                If Settings.BeitragskontoPDF Then download(b, url & "pdf", $"WEBEKU-Beitragskonto {Settings.BeitragskontoNr} von {von:dd.MM.yyyy} bis {bis:dd.MM.yyyy}.pdf")
                Return True
            End Function)
        End Function

        ''' <summary>With a Stichtag: asks for the headcount report of that day; then fetches it from the box (BOX empty/OK,
        ''' DOWNLOAD), waiting a while for a report asked for. Without one (box only): fetches what the box holds.</summary>
        Public Function Beschaeftigtenstand() As Task(Of Boolean)
            Return run("Beschaeftigtenstand", Function(b)
                Dim stichtag As String = If(Settings.Stichtag = Date.MinValue, "", Settings.Stichtag.ToString("dd.MM.yyyy"))
                If stichtag <> "" Then
                    Dim html = b.Page(Base & "beschaeftigtenstand", PortalBrowser.Form("konto", Settings.BeitragskontoNr, "stichtag", stichtag))
                    Dim msg = PortalBrowser.Find(html, "div class=""message[^""]*""")
                    If b.Status <> 200 Then Return fail("Beschaeftigtenstand", msg)
                    report(MessageTypes.Info, "Beschaeftigtenstand", msg, stichtag)
                End If
                For i As Integer = 0 To If(stichtag = "", 0, 30)
                    Dim row = Text.RegularExpressions.Regex.Match(b.Page(Base & "box"), $"<tr id=""(\d+)""><td>Beschäftigtenstand</td><td>([^<]*)</td><td>{Settings.BeitragskontoNr}</td><td>{If(stichtag = "", "[^<]*", stichtag)}</td>")
                    If row.Success Then
                        report(MessageTypes.Info, "BOX", row.Groups(2).Value, "OK")
                        download(b, Base & "box/dokument?id=" & row.Groups(1).Value, $"{row.Groups(2).Value} {Settings.BeitragskontoNr}.pdf")
                        b.Page(Base & "box/loeschen", PortalBrowser.Form("id", row.Groups(1).Value))
                        Return True
                    End If
                    If i = 0 Then report(MessageTypes.Info, "BOX", "Dokument noch nicht in der WEBEKU Box", "empty")
                    If stichtag <> "" Then Threading.Thread.Sleep(1000)
                Next
                Return True
            End Function)
        End Function

        Public Function GKKBeschaeftigtenstand() As Task(Of Boolean)
            Return Beschaeftigtenstand()
        End Function

        Public Function GKKGetBoxDocument(ByVal document As String) As Task(Of Boolean)
            Settings.Stichtag = Date.MinValue
            Return Beschaeftigtenstand()
        End Function

        Private Const Base As String = "https://www.sozialversicherung.at/webeku/"

        ''' <summary>Logs in (USP with the FinanzOnline participant/user/PIN), runs work, logs out; an Error and False when
        ''' the portal refuses or can't be reached.</summary>
        Private Function run(ByVal topic As String, work As Func(Of PortalBrowser, Boolean)) As Task(Of Boolean)
            Return Task.Run(Function()
                                Dim b As New PortalBrowser
                                Try
                                    report(MessageTypes.Debug, topic, "Anmeldung USP", Settings.userauth.finon_Teilnehmer & "/" & Settings.userauth.finon_Benutzer)
                                    Dim err = b.LoginUSP("/login", PortalBrowser.Form("BRZTID", Settings.userauth.finon_Teilnehmer, "BENID", Settings.userauth.finon_Benutzer, "PASSWORD", Settings.userauth.finon_PIN), "AP-UP-VA-WEBxP")
                                    If err <> "" Then Return fail(topic, err)
                                    Return work(b)
                                Catch ex As Exception
                                    Return fail(topic, ex.Message)
                                Finally
                                    Try
                                        b.Logout()
                                    Catch ex As Exception
                                    End Try
                                End Try
                            End Function)
        End Function

        Private Function fail(topic As String, msg As String) As Boolean
            report(MessageTypes.Error, topic, If(msg = "", "WEBEKU: unbekannter Fehler", msg), Settings.BeitragskontoNr)
            Return False
        End Function

        Private Sub download(b As PortalBrowser, url As String, name As String)
            Dim data As Byte() = b.Load(url)
            If b.Status <> 200 Then Throw New Exception("Download fehlgeschlagen: " & name)
            IO.Directory.CreateDirectory(Settings.OutputPath)
            Dim fn As String = IO.Path.Combine(Settings.OutputPath, name.Replace("/", " "))
            IO.File.WriteAllBytes(fn, data)
            report(MessageTypes.Result, "DOWNLOAD", "success", fn)
        End Sub

        Private Shared ReadOnly de As New Globalization.CultureInfo("de-DE")

        Private Shared Function toDate(s As String, dflt As Date) As Date
            Dim r As Date
            Return If(Date.TryParseExact(s, "dd.MM.yyyy", de, Globalization.DateTimeStyles.None, r), r, dflt)
        End Function

        Private Shared Function toMonth(s As String) As String
            Dim r As Date
            Return If(Date.TryParseExact(s, {"dd.MM.yyyy", "MM.yyyy", "MM/yyyy"}, de, Globalization.DateTimeStyles.None, r), r.ToString("MM\/yyyy"), "")
        End Function

        Private Shared Function sqlText(s As String) As String
            Return "'" & s.Replace("'", "''") & "'"
        End Function

        Private Shared Function sqlDate(s As String) As String
            Return toDate(s, Nothing).ToString("\#yyyy-MM-dd\#")
        End Function

        Private Shared Function sqlNumber(s As String) As String
            Return If(s = "", "NULL", Decimal.Parse(s, de).ToString(Globalization.CultureInfo.InvariantCulture))
        End Function

        Private Shared Function md5(s As String) As String
            Using h = Security.Cryptography.MD5.Create()
                Return String.Concat(h.ComputeHash(Text.Encoding.UTF8.GetBytes(s)).Select(Function(x) x.ToString("x2")))
            End Using
        End Function

        Private Sub report(ByVal t As MessageTypes, ByVal topic As String, ByVal msg As String, ByVal data As String)
            If progress IsNot Nothing Then progress(New TaskStatus With {.Type = t, .Topic = topic, .Message = msg, .Data = data})
        End Sub

    End Class

End Namespace
