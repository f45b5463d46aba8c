''' <summary>
''' Builds read-only report windows, one per procedure, each on a new frmList filled row by row
''' through add2list. Every procedure follows the same order: call basix.killForm with the name the
''' new form will take, set up menus and columns while the form is hidden, fill rows from a database
''' reader or from a DataSet, then hand the form to basix.showMDI. Most procedures query
''' basix.dbGHOST.sqlBMDGHOST directly. showVMSpiegelSoap and showAbgabekonto instead read a DataSet
''' passed in by the caller and dispose it. Hidden zero-width sort columns hold sortable copies of
''' amount and date values, and numeric column Tags point to them by value index.
''' </summary>
Module showForm
    ''' <summary>
    ''' Lists every firmencompass row ordered by firma and then fn, with the three columns passed
    ''' through unformatted.
    ''' </summary>
    Sub showFC()
        basix.killForm("firmencompass")
        Dim f As New frmList
        With f
            .Name = "Firmencompass"
            .mnuZoom.Visible = False
            .mnuAbgabenkonto.Visible = False
            .Hide()
            .lv.Items.Clear()
            .lv.Columns.Add("FN", 65, HorizontalAlignment.Left)
            .lv.Columns.Add("Firma", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("Flag", 30, HorizontalAlignment.Center)
            .Text = "Firmencompass"
            Dim cmd As Object = basix.dbGHOST.sqlBMDGHOST.CreateCommand
            cmd.CommandText = "select fn,firma,flag from firmencompass order by firma,fn;"
            Dim reader As Object = cmd.ExecuteReader
            Do While reader.Read
                .add2list({reader(0), reader(1), reader(2)}, "", "default")
            Loop
            reader.Close()
        End With
        basix.showMDI(f, True)
    End Sub
    ''' <summary>
    ''' Holds the per-month totals for showSVSQuartalscount; Monat holds the month key in yyyymm
    ''' form, as produced by format(dt,'yyyymm') in the query.
    ''' </summary>
    Class SVSCounter
        Public Monat As String
        Public AnzahlSVNR As Integer = 0
        Public AnzahlDoc As Integer = 0
        Public AnzahlWait As Integer = 0
        Public AnzahlNachtraeglich As Integer = 0
    End Class
    ''' <summary>
    ''' Shows one row per month, joining two aggregate queries on the yyyymm key. A month appears
    ''' only if it has both qualifying SVSProtokoll rows and SVSDokumente rows.
    ''' </summary>
    Sub showSVSQuartalscount()
        basix.killForm("SVSQuartalsview")
        Dim f As New frmList
        With f
            .Name = "SVSQuartalsview"
            .mnuZoom.Visible = False
            .mnuAbgabenkonto.Visible = False
            .Hide()
            .lv.Items.Clear()
            .lv.Columns.Add("Monat", 80, HorizontalAlignment.Left)
            .lv.Columns.Add("SVNR", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("archivierte Dokumente", 150, HorizontalAlignment.Center)
            .lv.Columns.Add("noch nicht archiviert", 160, HorizontalAlignment.Center)
            .lv.Columns.Add("nachtrgl. archiviert", 170, HorizontalAlignment.Center)
            .Text = "SVS-Cockpit * Monatsübersicht"
            ' Collects the first query's results so the second query's rows can be matched to them
            ' by month.
            Dim al As New List(Of SVSCounter)
            Dim cmd As Object = basix.dbGHOST.sqlBMDGHOST.CreateCommand
            Dim reader As Object
            ' The inner query groups by month and SVNR, so the outer count gives distinct SVNRs
            ' per month rather than raw log rows. Rows whose info is 'Fehler: ausgenommen',
            ' 'angemeldet' or 'Fehler: angemeldet' are left out, while null info is kept. The
            ' window compares fixed-width yyyymm strings, so it spans the month twelve back
            ' through the current one, 13 months in all.
            cmd.CommandText = String.Format("select Monat,count(SVNR) as anzahlSVNR from (select format(dt,'yyyymm') as Monat,SVNR from SVSProtokoll where ( format(dt,'yyyymm')>=format(DATEADD('m',-{0},Now()),'yyyymm') and (info is null or (info not like 'Fehler: ausgenommen' and info not like 'angemeldet' and info not like 'Fehler: angemeldet'))) group by format(dt,'yyyymm'),SVNR) group by Monat;", 12)
            reader = cmd.ExecuteReader
            Do While reader.Read
                Dim c As New SVSCounter
                c.Monat = reader(0)
                c.AnzahlSVNR = reader(1)
                al.Add(c)
            Loop
            reader.Close()
            ' The second query runs only if the first one found months; otherwise the form is
            ' shown with headers only.
            If al.Count > 0 Then
                ' For each month it counts archived documents, documents still waiting (archived
                ' null), and archived documents whose archive month differs from the month of dt.
                cmd.CommandText = String.Format("select format(dt,'yyyymm') as monat, sum(IIF(archived is null,0,1)) as anzahl,sum(IIF(archived is null,1,0)) as dokwait,sum(IIF(archived Is not null And Format(dt,'yyyymm')<>format(archived,'yyyymm'),1,0)) as notsamemonth from SVSDokumente where format(dt,'yyyymm')>=format(DATEADD('m',-{0},Now()),'yyyymm') group by format(dt,'yyyymm');", 12)
                reader = cmd.ExecuteReader
                Do While reader.Read
                    Dim Monat As String = reader(0)
                    Dim countDoc As Integer = reader(1)
                    Dim countWait As Integer = reader(2)
                    Dim countNotCurMonth As Integer = reader(3)
                    ' This is a linear search of al for each document row. A document month with
                    ' no matching SVNR month adds no row.
                    For Each c As SVSCounter In al
                        If c.Monat = Monat Then
                            ' Turns the key into a display form, for example YYYYMM becomes
                            ' YYYY-MM.
                            Dim displaymonat As String = c.Monat.Substring(0, 4) & "-" & c.Monat.Substring(4)
                            .add2list({displaymonat, c.AnzahlSVNR, countDoc, countWait, countNotCurMonth}, "", "default")
                        End If
                    Next
                Loop
                reader.Close()
            End If

        End With
        basix.showMDI(f, True)
    End Sub
    ''' <summary>
    ''' An empty Monat lists documents whose dt falls within twelve months before now. Otherwise
    ''' only that month is listed, newest first.
    ''' </summary>
    Sub showSVSDokumente(Monat As String)
        basix.killForm("SVSDokumente")
        Dim f As New frmList
        With f
            .Name = "SVSDokumente"
            .mnuZoom.Visible = False
            .mnuAbgabenkonto.Visible = False
            .Hide()
            .lv.Items.Clear()
            .lv.Columns.Add("Zeitpunkt", 130, HorizontalAlignment.Left)
            .lv.Columns.Add("SVNR", 80, HorizontalAlignment.Left)
            .lv.Columns.Add("Datum", 80, HorizontalAlignment.Left)
            .lv.Columns.Add("Typ", 130, HorizontalAlignment.Left)
            .lv.Columns.Add("Name", 220, HorizontalAlignment.Left)
            .lv.Columns.Add("PDF Datum", 80, HorizontalAlignment.Left)
            .lv.Columns.Add("Datei", 300, HorizontalAlignment.Left)
            .lv.Columns.Add("archiviert", 130, HorizontalAlignment.Left)

            .Text = "SVS-Cockpit * Dokumente (letzten 12 Monate)"
            Dim where As String = "dt>=DATEADD('m',-12,Now())"
            If Monat <> "" Then
                ' Removing the dash accepts both YYYY-MM (the display form from
                ' showSVSQuartalscount) and YYYYMM. Single quotes are doubled because the value is
                ' concatenated into the SQL text.
                where = "format(dt,'yyyymm') = '" & Monat.Replace("-", "").Replace("'", "''") & "'"
                .Text = "SVS-Cockpit * Dokumente (Monat:" & Monat & ")"
            End If
            Dim cmd As Object = basix.dbGHOST.sqlBMDGHOST.CreateCommand
            cmd.CommandText = String.Format("select dt,SVNR,dokdt,doktyp,dokname,PDFdt,filename,archived from SVSDokumente where {0} order by dt desc;", where)
            Dim reader As Object = cmd.ExecuteReader
            Do While reader.Read
                ' Only the archived column goes through n2e; the other seven values are passed to
                ' add2list as read.
                .add2list({reader(0), reader(1), reader(2), reader(3), reader(4), reader(5), reader(6), n2e(reader(7))}, "", "default")
            Loop
            reader.Close()
        End With
        basix.showMDI(f, True)
    End Sub
    ''' <summary>
    ''' Lists SVSProtokoll entries from the last twelve months, newest first, unformatted.
    ''' </summary>
    Sub showSVSProtokoll()
        basix.killForm("SVSProtokoll")
        Dim f As New frmList
        With f
            .Name = "SVSProtokoll"
            .mnuZoom.Visible = False
            .mnuAbgabenkonto.Visible = False
            .Hide()
            .lv.Items.Clear()
            .lv.Columns.Add("Zeitpunkt", 130, HorizontalAlignment.Left)
            .lv.Columns.Add("SVNR", 80, HorizontalAlignment.Left)
            .lv.Columns.Add("Benutzer", 50, HorizontalAlignment.Left)
            .lv.Columns.Add("Info", 220, HorizontalAlignment.Left)
            .Text = "SVS-Cockpit * Abfrageprotokoll"
            Dim cmd As Object = basix.dbGHOST.sqlBMDGHOST.CreateCommand
            cmd.CommandText = "select dt,SVNR,NTCS_Benutzer,info from SVSProtokoll where dt>=DATEADD('m',-12,Now()) order by dt desc;"
            Dim reader As Object = cmd.ExecuteReader
            Do While reader.Read
                .add2list({reader(0), reader(1), reader(2), reader(3)}, "", "default")
            Loop
            reader.Close()
        End With
        basix.showMDI(f, True)
    End Sub
    ''' <summary>
    ''' Shows the edikte rows whose dt equals the timestamp kept in the setting hide_sys_ds_edikte.
    ''' That setting value also appears in the window title.
    ''' </summary>
    Sub showEdikte()
        basix.killForm("edikte")
        Dim f As New frmList
        With f
            .Name = "edikte"
            .mnuZoom.Visible = False
            .mnuAbgabenkonto.Visible = False
            .Hide()
            .lv.Items.Clear()
            .lv.Columns.Add("Aktenzeichen", 110, HorizontalAlignment.Left)
            .lv.Columns.Add("FN", 65, HorizontalAlignment.Left)
            .lv.Columns.Add("Schuldner", 150, HorizontalAlignment.Left)
            .lv.Columns.Add("PLZ", 38, HorizontalAlignment.Left)
            .lv.Columns.Add("Ort", 150, HorizontalAlignment.Left)
            .lv.Columns.Add("Strasse", 220, HorizontalAlignment.Left)
            .lv.Columns.Add("GebDat", 70, HorizontalAlignment.Right)
            Dim dt As Object = basix.dbGHOST.getSetting("hide_sys_ds_edikte", "0", False, "s", "")
            ' On "n/a" the procedure leaves before any query, and the new form is never passed to
            ' showMDI.
            If dt = "n/a" Then
                'Fehlermeldung und Abbruch
                basix.killForm("edikte")
                MsgBox("Keine Edikte vorhanden!", MsgBoxStyle.Information)
                Exit Sub
            End If
            .Text = "Edikte - letzte Bekanntmachung: " & dt
            Dim cmd As Object = basix.dbGHOST.sqlBMDGHOST.CreateCommand
            ' Matches only the exact stored timestamp. The setting string is converted with cDate2
            ' and then basix.dt2ts before it is concatenated into the SQL.
            cmd.CommandText = "select az,fn,sname,plz,ort,strasse,pdf,gebdat from edikte where(dt=" & basix.dt2ts(cDate2(dt)) & ") order by sname"
            Dim reader As Object = cmd.ExecuteReader
            Do While reader.Read
                ' Column 6 (pdf) is not displayed. It is joined to dok_basispfad under edikte and
                ' passed as add2list's second argument with style "pdf". A null gebdat is shown as
                ' an empty string.
                .add2list({reader(0), reader(1), reader(2), reader(3), reader(4), reader(5), IIf(IsDBNull(reader(7)), "", reader(7))}, dok_basispfad & "\edikte\" & reader(6), "pdf")
            Loop
            reader.Close()
        End With
        basix.showMDI(f, True)
    End Sub
    ''' <summary>
    ''' Builds the Vollmachtsspiegel from the vollmachtsspiegel table. Unlike most other views,
    ''' mnuAbgabenkonto stays visible here.
    ''' </summary>
    Sub showVMSpiegel()
        basix.killForm("Vollmachtsspiegel")
        Dim f As New frmList
        With f
            .Name = "Vollmachtsspiegel"
            .mnuZoom.Visible = False
            .Hide()
            Dim vm_stand As Object = basix.dbGHOST.getSetting("hide_vmspiegel_last_update", "n/a", False, "s", "")
            .Text = "Vollmachtsspiegel Stand: " & vm_stand
            .lv.Columns.Add("DST", 40, HorizontalAlignment.Left)
            .lv.Columns.Add("Fa StNr", 90, HorizontalAlignment.Left)
            .lv.Columns.Add("Name", 120, HorizontalAlignment.Left)
            .lv.Columns.Add("Anschrift", 150, HorizontalAlignment.Left)
            .lv.Columns.Add("Saldo", 70, HorizontalAlignment.Right)
            ' Tag 17 points to value index 17 of each row, the fmtSortVal copy of saldo in the
            ' hidden sort1 column.
            .lv.Columns.Item(4).Tag = 17
            .lv.Columns.Add("Saldo per", 70, HorizontalAlignment.Right)
            ' Tag 18 points to value index 18, the yyyyMMdd copy of saldoper in hidden sort2. A
            ' yyyyMMdd string sorts in date order as text.
            .lv.Columns.Item(5).Tag = 18
            .lv.Columns.Add("Aussetzung", 80, HorizontalAlignment.Right)
            .lv.Columns.Add("letzte Abfrage", 100, HorizontalAlignment.Right)
            .lv.Columns.Add("Bereich", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("Team", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("§ 90a", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("Steuer", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("Zustell.", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("Geld", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("Q ab", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("Q bis", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("Firma", 60, HorizontalAlignment.Center)
            ' The two zero-width columns take the last two values of each row. They are counted in
            ' the indexes referenced by the Tags above.
            .lv.Columns.Add("sort1", 0, HorizontalAlignment.Center)
            .lv.Columns.Add("sort2", 0, HorizontalAlignment.Center)
            Dim cmd As Object = basix.dbGHOST.sqlBMDGHOST.CreateCommand
            cmd.CommandText = "select * from vollmachtsspiegel order by vname,firma"
            Dim reader As Object = cmd.ExecuteReader
            Do While reader.Read
                Dim style As Object = "person"
                ' A null notify is treated the same as True, so only rows where notify is not null
                ' and not True get the plain "person" style.
                If reader.item("notify").Equals(DBNull.Value) = True Then
                    style = "personred"
                ElseIf reader.item("notify") = True Then
                    style = "personred"
                End If
                .add2list({n2e(reader.item("dst")), n2e(reader.item("fastnr")), n2e(reader.item("vname")), n2e(reader.item("anschriftkurz")), fmtBetrag(reader.item("saldo")), fmtDT(reader.item("saldoper"), "dd.MM.yyyy"), fmtBetrag(reader.item("aussetzung")), fmtDT(reader.item("letzteabfrage"), "dd.MM.yyyy HH:mm"), n2e(reader.item("bereich")), n2e(reader.item("team")), n2e(reader.item("p90")), n2e(reader.item("steuer")), n2e(reader.item("zustell")), n2e(reader.item("geld")), n2e(reader.item("qab")), n2e(reader.item("qbis")), n2e(reader.item("firma")), fmtSortVal(reader.item("saldo")), fmtDT(reader.item("saldoper"), "yyyyMMdd")}, "", style)
            Loop
            reader.Close()
        End With
        basix.showMDI(f, True)
    End Sub
    ''' <summary>
    ''' Builds the same view as showVMSpiegel, but from a caller-supplied DataSet. It has no
    ''' Aussetzung column and enables double-click. The DataSet is disposed only after showMDI
    ''' returns.
    ''' </summary>
    Sub showVMSpiegelSoap(ByVal ds As DataSet)
        basix.doLog("Vollmachtspiegel wird aufgebaut...", False)
        basix.killForm("Vollmachtsspiegel")
        Dim f As New frmList
        With f
            .Name = "Vollmachtsspiegel"
            .mnuZoom.Visible = False
            .enaDblClick = True
            .Hide()
            Dim vm_stand As Object = basix.dbGHOST.getSetting("hide_vmspiegel_last_update", " ", False, "s", "")
            .Text = "Vollmachtsspiegel Stand: " & vm_stand
            .lv.Columns.Add("DST", 40, HorizontalAlignment.Left)
            .lv.Columns.Add("Fa StNr", 90, HorizontalAlignment.Left)
            .lv.Columns.Add("Name", 120, HorizontalAlignment.Left)
            .lv.Columns.Add("Anschrift", 150, HorizontalAlignment.Left)
            .lv.Columns.Add("Saldo", 70, HorizontalAlignment.Right)
            ' There is no Aussetzung value in each row, so the indexes move down by one: saldo's
            ' sort copy is value 16 and saldoper's is value 17.
            .lv.Columns.Item(4).Tag = 16
            .lv.Columns.Add("Saldo per", 70, HorizontalAlignment.Right)
            .lv.Columns.Item(5).Tag = 17
            .lv.Columns.Add("letzte Abfrage", 100, HorizontalAlignment.Right)
            .lv.Columns.Add("Bereich", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("Team", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("§ 90a", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("Steuer", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("Zustell.", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("Geld", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("Q ab", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("Q bis", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("Firma", 60, HorizontalAlignment.Center)
            .lv.Columns.Add("sort1", 0, HorizontalAlignment.Center)
            .lv.Columns.Add("sort2", 0, HorizontalAlignment.Center)
            Dim reader As Object = ds.CreateDataReader
            Do While reader.Read
                Dim style As Object = "person"
                ' Uses the same notify rule as showVMSpiegel: null or True gives "personred".
                If reader.item("notify").Equals(DBNull.Value) = True Then
                    style = "personred"
                ElseIf reader.item("notify") = True Then
                    style = "personred"
                End If
                .add2list({n2e(reader.item("dst")), n2e(reader.item("fastnr")), n2e(reader.item("vname")), n2e(reader.item("anschriftkurz")), fmtBetrag(reader.item("saldo")), fmtDT(reader.item("saldoper"), "dd.MM.yyyy"), fmtDT(reader.item("letzteabfrage"), "dd.MM.yyyy HH:mm"), n2e(reader.item("bereich")), n2e(reader.item("team")), n2e(reader.item("p90")), n2e(reader.item("steuer")), n2e(reader.item("zustell")), n2e(reader.item("geld")), n2e(reader.item("qab")), n2e(reader.item("qbis")), n2e(reader.item("firma")), fmtSortVal(reader.item("saldo")), fmtDT(reader.item("saldoper"), "yyyyMMdd")}, "", style)
            Loop
            reader.Close()
        End With
        basix.showMDI(f, True)
        ds.Dispose()
    End Sub
    ''' <summary>
    ''' params is split on ";" and only its first part is used, as the form name suffix and the key
    ''' for GHOST.getSaldo. So each account gets its own window, and reopening one account replaces
    ''' only that account's window.
    ''' </summary>
    Sub showAbgabekonto(ByVal ds As DataSet, ByVal params As String)
        Dim reader As Object = ds.CreateDataReader
        Dim p As Object = Split(params, ";")
        basix.doLog("Abgabenkonto-Übersicht wird aufgebaut...", False)

        basix.killForm("Abgabenkonto_" & p(0))
        Dim f As New frmList
        With f
            .Name = "Abgabenkonto_" & p(0)
            .mnuZoom.Visible = False
            .mnuAbgabenkonto.Visible = False
            .enaDblClick = False
            .Hide()
            .lv.Columns.Add("BelegDat", 90, HorizontalAlignment.Right)
            ' Column 0 sorts by value 3, the yyyyMMdd copy of belegdat.
            .lv.Columns.Item(0).Tag = 3 'Zeitpunkt
            .lv.Columns.Add("Betrag", 80, HorizontalAlignment.Right)
            ' Column 1 sorts by value 4, the fmtSortVal copy of betrag. The hidden order is date
            ' first here, which is the reverse of the Vollmachtsspiegel views.
            .lv.Columns.Item(1).Tag = 4 'Betrag
            .lv.Columns.Add("Info", 110, HorizontalAlignment.Left)
            .lv.Columns.Add("sort1", 0, HorizontalAlignment.Center)
            .lv.Columns.Add("sort2", 0, HorizontalAlignment.Center)
            reader = ds.CreateDataReader
            Do While reader.Read
                .add2list({fmtDT(reader.item("belegdat"), "dd.MM.yyyy"), fmtBetrag(reader.item("betrag")), n2e(reader.item("info")), fmtDT(reader.item("belegdat"), "yyyyMMdd"), fmtSortVal(reader.item("betrag"))}, "", "default")
            Loop
            reader.Close()
            ' The caller's DataSet is released here, before the saldo lookup, so it must not be
            ' used after this call.
            ds.Dispose()
            ' The title is set only when soap_enabled is True. If it is not, a message box is
            ' shown and the form still opens with its rows but without that title.
            If soap_enabled = True Then
                Dim saldo_ds As DataSet = GHOST.getSaldo(p(0))
                reader = saldo_ds.CreateDataReader
                ' Only the first row of the saldo result is read. Fields 1 and 0 go into the
                ' title, field 2 is formatted as an amount and field 3 as a date.
                reader.Read()
                .Text = "Abgabenkonto (" & reader(1) & ", " & reader(0) & ") - Aktueller Saldo: " & fmtBetrag(reader(2)) & "   Stand: " & fmtDT(reader(3), "dd.MM.yyyy")
                reader.Close()
                saldo_ds.Dispose()
            Else
                MsgBox("GHOST SOAP-Dienst nicht verfügbar!", MsgBoxStyle.Critical, "Saldo holen")
            End If

        End With
        basix.showMDI(f, True)
    End Sub
    ''' <summary>
    ''' Hides frmApp.errorIcon before listing the newest errors. zoomColumn 2 is the Meldung column,
    ''' and mnuZoom stays visible for this view only.
    ''' </summary>
    Sub showError()
        frmApp.errorIcon.Visible = False
        basix.killForm("error")
        Dim f As New frmList
        With f
            .Name = "error"
            .mnuAbgabenkonto.Visible = False
            .zoomColumn = 2
            .Hide()
            .lv.Columns.Add("Zeit", 140, HorizontalAlignment.Left)
            .lv.Columns.Add("Quelle", 110, HorizontalAlignment.Left)
            .lv.Columns.Add("Meldung", 300, HorizontalAlignment.Left)
            .Text = "Fehlermeldungen"
            Dim cmd As Object = basix.dbGHOST.sqlBMDGHOST.CreateCommand
            ' Returns the newest sys_errorshowtop rows by descending id, excluding the
            ' FinOnTaskCount source. The count is concatenated into the SQL text, so it must be a
            ' number for the query to run.
            cmd.CommandText = "select TOP " & sys_errorshowtop & " dt,source,description from errors where(source<>'FinOnTaskCount') order by id DESC;"
            Dim reader As Object = cmd.ExecuteReader
            Do While reader.Read
                ' Every row uses the "error" style, and the time is formatted with seconds.
                .add2list({fmtDT(reader(0), "dd.MM.yyyy HH:mm:ss"), reader(1), reader(2)}, "", "error")
            Loop
            reader.Close()
        End With
        basix.showMDI(f, True)
    End Sub
End Module
