''' <summary>
''' Shows tabular records in the ListView lv, with sorting, CSV export, clipboard copy, a zoom view
''' and per-row actions. Callers fill rows with add2list and may call sort; a header click goes
''' through lv_ColumnClick to sort, which builds a SortClass and assigns it as the sorter.
''' mIntSelectedCol carries state between sort calls, so a second sort on the same column reverses
''' the order. Double-click behaviour depends on the form's Name: a quarterly view opens the
''' documents for the clicked entry, a document list opens the file in column 6, and other lists
''' send the column 1 number to GHOST.FinOnAbfrage when enaDblClick is set. Export and copy skip
''' zero-width columns.
''' </summary>
Public Class frmList

    ''' <summary>
    ''' Index of the subitem shown by the Zoom menu item; -1 keeps the zoom disabled.
    ''' </summary>
    Public zoomColumn = -1
    ''' <summary>
    ''' Column of the last ascending sort, or -1 after a descending sort, so that repeated header
    ''' clicks toggle the direction.
    ''' </summary>
    Public mIntSelectedCol As Integer = -1
    ''' <summary>
    ''' Only gates the GHOST query in the last branch of the double-click handler; named views
    ''' ignore it.
    ''' </summary>
    Public enaDblClick As Boolean

    ''' <summary>
    ''' The first element of items becomes the row text and the rest become subitems in order. The
    ''' pdf value is kept in the row's Tag and icon picks the image by key.
    ''' </summary>
    Public Sub add2list(ByVal items, Optional ByVal pdf = "", Optional ByVal icon = "default")
        Dim lvi As ListViewItem = lv.Items.Add(items(0))
        lvi.ImageKey = icon
        lvi.Tag = pdf

        For i As Object = 1 To UBound(items)
            Dim istr As Object = items(i)
            ' Database nulls become empty text, so rows read from a query can be added without
            ' checks.
            If IsDBNull(istr) Then istr = ""
            lvi.SubItems.Add(istr)
        Next
    End Sub

    ''' <summary>
    ''' The numeric or text comparison is chosen from the first row only. If that row has no such
    ''' subitem or the list is empty, the exception is swallowed and the current sorter stays in
    ''' place.
    ''' </summary>
    Public Sub sort(ByVal col, Optional ByVal isdesc = False)
        Dim cs As New SortClass

        Try
            cs.column = col
            If IsNumeric(lv.Items(0).SubItems.Item(col).Text.ToUpper.Trim) Then
                cs.mNumeric = True
            Else
                cs.mNumeric = False
            End If
            ' With col 3, the first call sorts ascending and stores 3. A second call on 3 sorts
            ' descending and resets to -1, so a third call is ascending again. isdesc forces
            ' descending but still resets the stored column.
            If (mIntSelectedCol = col) Or isdesc Then
                cs.AltSort = True
                mIntSelectedCol = -1
            Else
                mIntSelectedCol = col
            End If
            ' Assigning a new sorter makes the ListView re-sort at once.
            lv.ListViewItemSorter = cs
        Catch
        End Try
    End Sub

    Private Sub lv_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lv.ColumnClick
        Dim col = e.Column
        Dim o As Object = lv.Columns.Item(col).tag
        ' A column's Tag can send the sort to another subitem. A header with Tag 5 sorts by
        ' subitem 5; Nothing or 0 converts to False and keeps the clicked column.
        If o Then col = o

        sort(col)
    End Sub

#Region "Double Klick - Ghost Onlline Abfrage / Dokumente zu Klient / Quartalsview"

    Private Sub lv_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lv.DoubleClick
        If Name = "SVSQuartalsview" Then
            showSVSDokumente(lv.SelectedItems(0).Text)
        ElseIf Name = "SVSDokumente" Then
            ' A file is opened only when column 7 is non-empty and the path in column 6 exists.
            ' Process.Start opens it with its associated program.
            If lv.SelectedItems(0).SubItems(7).Text <> "" Then
                Dim fname As String = lv.SelectedItems(0).SubItems(6).Text
                If IO.File.Exists(fname) Then
                    Process.Start(fname)
                End If
            End If
        Else
            If enaDblClick Then
                ' The tax number (column Fa StNr) goes to the query without slash and spaces, e.g.
                ' "12 345/6789" becomes "123456789".
                Dim klnr As Object = Replace(Replace(lv.SelectedItems(0).SubItems(1).Text, "/", ""), " ", "")
                If soap_enabled Then
                    taskID = GHOST.FinOnAbfrage(klnr)
                Else
                    MsgBox("GHOST SOAP-Dienst nicht verfügbar!", MsgBoxStyle.Critical, "Abgabenkonto starten")
                End If
            End If
        End If
    End Sub
#End Region

#Region "Menü"

    Private Sub ZoomToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuZoom.Click
        ' Needs both a configured zoomColumn and a selected row, so frmZoom never receives text
        ' from a missing item.
        If zoomColumn > -1 And lv.SelectedItems.Count > 0 Then
            frmZoom.txt.Text = lv.SelectedItems(0).SubItems.Item(zoomColumn).text
            showMDI(frmZoom, True)
        End If
    End Sub

    Private Sub mnuAbgabenkonto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbgabenkonto.Click
        If lv.SelectedItems.Count = 0 Then Exit Sub
        ' Same number clean-up as the double-click handler, but it returns early when no row is
        ' selected.
        Dim klnr As Object = Replace(Replace(lv.SelectedItems(0).SubItems(1).Text, "/", ""), " ", "")
        If soap_enabled Then
            taskID = GHOST.FinOnAbfrage(klnr)
        Else
            MsgBox("GHOST SOAP-Dienst nicht verfügbar!", MsgBoxStyle.Critical, "Abgabenkonto starten")
        End If
    End Sub

    Private Sub ExportCSVToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExportCSVToolStripMenuItem.Click
        ' Turns the word "tab" in the shared delimiter setting into a real tab character, in any
        ' case. The setting is changed for the rest of the program.
        sys_export_delim = Replace(sys_export_delim, "tab", vbTab, 1, -1, vbTextCompare)
        If lv.Items.Count > 0 Then
            Dim fname = getSaveFile(Name & ".csv")
            If fname <> "" Then
                Dim row = False
                ' FileMode.Create overwrites an existing file of that name. The Using block closes
                ' the writer and its stream.
                Dim str As New IO.FileStream(fname, IO.FileMode.Create, IO.FileAccess.Write)
                Using writer As New IO.StreamWriter(str, System.Text.Encoding.GetEncoding("Windows-1252"))
                For Each ch As ColumnHeader In lv.Columns
                    ' Only visible columns get a header; the first field has no leading separator.
                    If ch.Width > 0 Then
                        If row = True Then
                            writer.Write(";")
                        Else
                            row = True
                        End If
                        writer.Write(ch.Text)
                    End If
                Next
                writer.Write(Chr(13) & Chr(10))

                Dim cu = lv.Columns.Count - 1

                For i = 0 To lv.Items.Count - 1
                    row = False
                    For c = 0 To cu
                        Dim a As Object = lv.Columns.Item(c)
                        If a.Width > 0 Then
                            If row = True Then
                                writer.Write(";")
                            Else
                                row = True
                            End If
                            ' Rows with fewer subitems than columns still get the separator, so
                            ' each field stays under its header and missing cells are left empty.
                            If c < lv.Items.Item(i).SubItems.Count Then writer.Write(lv.Items.Item(i).SubItems.item(c).text)
                        End If
                    Next
                    writer.Write(Chr(13) & Chr(10))
                Next
                End Using
                MsgBox("Tabelle erfolgreich exportiert!", MsgBoxStyle.Information, "Export")
            End If
        End If
    End Sub

    Private Sub TabelleKopierenToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabelleKopierenToolStripMenuItem.Click
        sys_export_delim = Replace(sys_export_delim, "tab", vbTab, 1, -1, vbTextCompare)
        If lv.Items.Count > 0 Then
            Dim str As String = ""
            Dim f = False

            For Each ch As ColumnHeader In lv.Columns
                If ch.Width > 0 Then
                    If f = True Then
                        str = str & sys_export_delim
                    Else
                        f = True
                    End If
                    str = str & ch.Text
                End If
            Next
            str = str & vbCrLf

            For i = 0 To lv.Items.Count - 1
                f = False
                ' Loops over the row's own subitems, so cells beyond the last subitem are left out
                ' and no separator is written for them.
                For c = 0 To lv.Items.Item(i).subitems.Count - 1
                    Dim a As Object = lv.Columns.Item(c)
                    If a.Width > 0 Then
                        If f = True Then
                            str = str & sys_export_delim
                        Else
                            f = True
                        End If
                        str = str & lv.Items.Item(i).subitems.item(c).text
                    End If
                Next
                str = str & vbCrLf
            Next

            ' Header and all rows go to the clipboard as one text block, each line ending in CRLF.
            Clipboard.SetText(str)
            MsgBox("Tabelle in die Zwischenablage kopiert!", MsgBoxStyle.Information, "Export")

        End If
    End Sub

    Private Sub ZeileKopierenToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ZeileKopierenToolStripMenuItem.Click
        sys_export_delim = Replace(sys_export_delim, "tab", vbTab, 1, -1, vbTextCompare)
        If lv.Items.Count > 0 Then
            Dim str As String = ""
            Dim f = False

            For Each ch As ColumnHeader In lv.Columns
                If ch.Width > 0 Then
                    If f = True Then
                        str = str & sys_export_delim
                    Else
                        f = True
                    End If
                    str = str & ch.Text
                End If
            Next
            str = str & vbCrLf
            str = ""
            ' Copies only the first selected row, with visible columns joined by the delimiter and
            ' no header line.
            If lv.SelectedItems.Count = 0 Then Exit Sub
            Dim i = lv.SelectedItems(0).Index

            f = False
            For c = 0 To lv.Items.Item(i).subitems.Count - 1
                Dim a As Object = lv.Columns.Item(c)
                If a.Width > 0 Then
                    If f = True Then
                        str = str & sys_export_delim
                    Else
                        f = True
                    End If
                    str = str & lv.Items.Item(i).subitems.item(c).text
                End If
            Next
            str = str & vbCrLf

            Clipboard.SetText(str)

        End If
    End Sub
#End Region

#Region "Sortier-Klasse"

    Public Class SortClass
        Implements System.Collections.IComparer

        Private mColumn As Integer
        Public mNumeric As Boolean
        ''' <summary>
        ''' When true, Compare swaps its operands, which gives descending order.
        ''' </summary>
        Public m_bAltSort As Boolean

        Property column() As Integer
            Get
                column = mColumn
            End Get
            Set(value As Integer)
                mColumn = value
            End Set
        End Property

        Property Numeric() As Boolean
            Get
                Numeric = mNumeric
            End Get
            Set(value As Boolean)
                mNumeric = value
            End Set
        End Property

        Property AltSort() As Boolean
            Get
                AltSort = m_bAltSort
            End Get
            Set(ByVal value As Boolean)
                m_bAltSort = value
            End Set
        End Property

        ''' <summary>
        ''' Both arguments must be ListViewItems that have a subitem at mColumn. A negative result
        ''' places x before y.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim r As Integer
            Dim lviX As Windows.Forms.ListViewItem = x
            Dim lviY As Windows.Forms.ListViewItem = y

            If mNumeric Then
                If m_bAltSort Then
                    ' Numeric mode compares by the difference of the n2z values of the two cells,
                    ' with the operands in reverse order for descending.
                    r = n2z(lviY.SubItems(mColumn).Text) - n2z(lviX.SubItems(mColumn).Text)
                Else
                    r = n2z(lviX.SubItems(mColumn).Text) - n2z(lviY.SubItems(mColumn).Text)
                End If
            Else
                If m_bAltSort Then
                    ' Text mode uses String.Compare, which is culture-sensitive and
                    ' case-sensitive, so "10" sorts before "9".
                    r = String.Compare(lviY.SubItems(mColumn).Text, lviX.SubItems(mColumn).Text)
                Else
                    r = String.Compare(lviX.SubItems(mColumn).Text, lviY.SubItems(mColumn).Text)
                End If
            End If

            Return r
        End Function
    End Class
#End Region

End Class
