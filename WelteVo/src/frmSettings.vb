' Shows the rows of the settings table in a tabbed editor, with one ListView per category tab plus
' a search tab at index 0, where the user can sort, search and edit values. loadSettings fills a
' DataSet once, derives the category list from key prefixes, builds each tab's ListView and calls
' setTabSettings, which copies matching rows in and usually deletes them from the DataSet, so tabs
' built later only see leftovers. Edits go through editEntry, which writes the value to the
' database, mirrors it into other tabs via updateTabItem and sets didchanges, so closing the form
' queues a reread. All ListViews share one context menu, and the Tag of its fourth item remembers
' which tab to return to after a search.
Imports System.Data.OleDb

Public Class frmSettings
    ''' <summary>
    ''' Set by editEntry once any value is saved; read on close to decide whether a reread task is
    ''' queued.
    ''' </summary>
    Dim didchanges As Boolean = False
    ''' <summary>
    ''' Sub-item index under the last mouse-down in a list, set by setColClick; it picks the column
    ''' the search menu searches.
    ''' </summary>
    Dim selColIdx As Integer

    ''' <summary>
    ''' Comparer for ListViewItemSorter that orders rows by the text of sub-item column; AltSort
    ''' reverses the text comparison for descending order.
    ''' </summary>
    Public Class SortClass
        Implements IComparer
        Private mColumn As Integer
        Public mNumeric As Boolean
        Public m_bAltSort As Boolean

        Property column() As Integer
            Get
                Return mColumn
            End Get
            Set(ByVal Value As Integer)
                mColumn = Value
            End Set
        End Property

        Property Numeric() As Boolean
            Get
                Return mNumeric
            End Get
            Set(ByVal Value As Boolean)
                mNumeric = Value
            End Set
        End Property

        Property AltSort() As Boolean
            Get
                Return m_bAltSort
            End Get
            Set(ByVal Value As Boolean)
                m_bAltSort = Value
            End Set
        End Property

        ''' <summary>
        ''' Casts both arguments to ListViewItem and compares sub-item mColumn. Text mode uses
        ''' String.Compare with the operands swapped under AltSort, so 'b' against 'a' gives a value
        ''' above 0 ascending and below 0 descending. In numeric ascending mode the values pass
        ''' through basix.n2z and are subtracted, e.g. 5 and 3 give 2. Any failure, such as a
        ''' missing sub-item, makes the pair compare as equal.
        ''' </summary>
        Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim myResult As Integer
            Dim obj1, obj2 As ListViewItem

            Try
                obj1 = CType(x, ListViewItem)
                obj2 = CType(y, ListViewItem)

                If mNumeric = True Then
                    If m_bAltSort = True Then
                        myResult = CDbl(basix.n2z(obj1.SubItems(mColumn).Text)) + CDbl(basix.n2z(obj2.SubItems(mColumn).Text))
                    Else
                        myResult = CDbl(basix.n2z(obj1.SubItems(mColumn).Text)) - CDbl(basix.n2z(obj2.SubItems(mColumn).Text))
                    End If
                Else
                    If m_bAltSort = True Then
                        myResult = String.Compare(obj2.SubItems(mColumn).Text, obj1.SubItems(mColumn).Text)
                    Else
                        myResult = String.Compare(obj1.SubItems(mColumn).Text, obj2.SubItems(mColumn).Text)
                    End If
                End If

                'return result
                Return myResult

            Catch ex As Exception
                Return 0
            End Try

        End Function
    End Class

    ''' <summary>
    ''' Holds the rows read once by loadSettings; setTabSettings deletes rows from it as tabs claim
    ''' them, so its contents shrink while the tabs are built.
    ''' </summary>
    Private settingsDS As DataSet = New DataSet

    ''' <summary>
    ''' Fills the search tab's list with matches for searchWhat in column col, always clearing it
    ''' first. From a category tab it filters that tab's rows in memory; from the search tab itself
    ''' it queries the settings table.
    ''' </summary>
    Private Sub searchItems(ByVal lvs As ListView, ByVal col As Integer, ByVal searchWhat As String)
        With tc
            Dim lv As ListView = DirectCast(.TabPages(0).Controls(0), ListView)
            lv.Items.Clear()

            Dim myitem As ListViewItem
            Dim where As String = ""
            ' Only columns 0, 1 and 4 map to a table column; for any other col, where stays empty
            ' and the query returns every listed setting.
            Select Case col
                Case 0
                    where = " and ekey like ?"
                Case 1
                    where = " and entry like ?"
                Case 4
                    where = " and info like ?"
            End Select

            If .SelectedIndex > 0 Then
                Dim vlv As ListView = DirectCast(.SelectedTab.Controls(0), ListView)
                For Each litm As ListViewItem In vlv.Items
                    ' Case-insensitive substring match, e.g. 'PORT' matches a cell reading 'Smtp
                    ' Port'.
                    If litm.SubItems(col).Text.ToLower.Contains(searchWhat.ToLower) Then
                        myitem = litm.Clone
                        ' Clone's sub-items stay with the original row and lose their tags: the copy gets its own.
                        For i As Integer = 1 To litm.SubItems.Count - 1
                            myitem.SubItems(i) = New ListViewItem.ListViewSubItem(myitem, litm.SubItems(i).Text) With {.Tag = litm.SubItems(i).Tag}
                        Next
                        ' Yellow marks rows copied into the search tab, matching that list's own
                        ' background.
                        myitem.BackColor = Color.LightYellow
                        lv.Items.Add(myitem)
                    End If
                Next

                If lv.Items.Count > 0 Then
                    .SelectTab(0)
                    .TabPages(0).ImageKey = "filter"
                Else
                    .TabPages(0).ImageKey = ""
                    MsgBox("Keine passenden Einträge zu Ihrem Suchbegriff gefunden!", MsgBoxStyle.Information, "Suche")
                End If
            Else
                'globale Suche 
                Dim ssds As New DataSet
                ' Keys starting with hide_ are never listed. The search text is bound as a
                ' positional OleDb parameter with % on both sides, so 'smtp' becomes '%smtp%'.
                Dim ssola As New OleDbDataAdapter("select * from settings where(ekey not like 'hide_%' " & where & ") order by ekey;", dbGHOST.sqlBMDGHOST)
                If where <> "" Then
                    ssola.SelectCommand.Parameters.AddWithValue("?", "%" & searchWhat & "%")
                End If
                ssola.Fill(ssds, "settingsDS")
                ' Header icons are reset to the ascending key order that the ORDER BY produces.
                lv.Columns(0).ImageKey = "asc"
                lv.Columns(1).ImageKey = ""
                lv.Columns(4).ImageKey = ""

                Dim rows As DataRow() = ssds.Tables(0).Select
                ' With no matches the filter icon is removed and the method returns, leaving the
                ' list empty.
                If rows.Length > 0 Then
                    .SelectTab(0)
                    .TabPages(0).ImageKey = "filter"
                Else
                    .TabPages(0).ImageKey = ""
                    MsgBox("Keine passenden Einträge zu Ihrem Suchbegriff gefunden!", MsgBoxStyle.Information, "Suche")
                    Exit Sub
                End If

                Dim i As Integer = 0
                Dim ekey, info As Object
                For i = 0 To rows.Length - 1
                    ekey = rows(i).Item(0)
                    ' The display name drops everything up to the first underscore and turns the
                    ' remaining underscores into spaces, e.g. 'sys_smtp_port' gives 'smtp port'
                    ' before startUpper. A key without an underscore stays whole, because InStr
                    ' returns 0 and Mid then starts at 1.
                    Dim ent As String = startUpper(Replace(Mid(ekey, InStr(ekey, "_") + 1), "_", " "))
                    myitem = lv.Items.Add(ent)
                    ' Tag and Name both hold the raw key: Name lets updateTabItem find the row
                    ' with IndexOfKey, and Tag is what editEntry reads.
                    myitem.Tag = rows(i).Item(0)
                    myitem.Name = rows(i).Item(0)
                    If Not IsDBNull(rows(i).Item(4)) Then
                        info = rows(i).Item(4)
                    Else
                        info = ""
                    End If
                    myitem.ToolTipText = info

                    ' Field 2 is the encryption flag; when it is true the list shows a fixed mask
                    ' instead of the value.
                    Dim entri As Object = IIf(CBool(rows(i).Item(2)), "************************", rows(i).Item(1))
                    Dim descr As Object = rows(i).Item(3)
                    If IsDBNull(rows(i).Item(3)) Then
                        descr = ""
                    End If
                    ' Sub-items 1 to 4 hold the shown value, the flag, the fourth field (read by
                    ' editEntry as the type code) and the info text; columns 2 and 3 are
                    ' zero-width.
                    myitem.SubItems.AddRange(New String() {entri, rows(i).Item(2), descr, info})
                    ' The stored value, encrypted when flagged, is kept in the Tag so that editing
                    ' never works from the mask.
                    myitem.SubItems(1).Tag = rows(i).Item(1)
                    myitem.ImageKey = "setting"
                Next
                ssds.Dispose()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Fills lvx with the settingsDS rows matching the filter in lvx.Tag plus addsql. A filter
    ''' starting with '&amp;' marks a tab whose rows may also appear elsewhere: the '&amp;' is
    ''' stripped and the rows are kept. Otherwise each listed row is deleted from the DataSet, and
    ''' because Select skips deleted rows by default, tabs built later cannot list that key. No
    ''' Update is called here, so the database is not changed.
    ''' </summary>
    Private Sub setTabSettings(ByVal lvx As ListView, Optional ByVal addsql As String = "")
        Dim myitem As ListViewItem

        Dim ekey, info As Object
        Dim deleteit As Boolean = False
        lvx.Columns(0).ImageKey = "asc"
        lvx.Columns(1).ImageKey = ""
        lvx.Columns(4).ImageKey = ""

        lvx.Items.Clear()
        Dim where As String = lvx.Tag
        If where.StartsWith("&") Then
            where = where.Substring(1)
            deleteit = True
        End If
        ' The filter is wrapped in parentheses so that its OR clauses bind before addsql, e.g. '(a
        ' or b) and c'.
        Dim rows As DataRow() = settingsDS.Tables(0).Select("(" & where & ") " & addsql)
        Dim i As Integer = 0
        For i = 0 To rows.Length - 1
            ekey = rows(i).Item(0)
            Dim ent As String = startUpper(Replace(Mid(ekey, InStr(ekey, "_") + 1), "_", " "))
            myitem = lvx.Items.Add(ent)
            myitem.Tag = rows(i).Item(0)
            myitem.Name = rows(i).Item(0)
            If Not IsDBNull(rows(i).Item(4)) Then
                info = rows(i).Item(4)
            Else
                info = ""
            End If
            myitem.ToolTipText = info

            Dim entri As Object = IIf(CBool(rows(i).Item(2)), "************************", rows(i).Item(1))
            Dim descr As Object = rows(i).Item(3)
            If IsDBNull(rows(i).Item(3)) Then
                descr = ""
            End If
            myitem.SubItems.AddRange(New String() {entri, rows(i).Item(2), descr, info})
            myitem.SubItems(1).Tag = rows(i).Item(1)
            myitem.ImageKey = "setting"

            If Not deleteit Then
                rows(i).Delete()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds every tab. The fixed names come first so they claim their keys before the
    ''' prefix-derived tabs; the order of mylist therefore decides which tab a shared key lands in.
    ''' </summary>
    Private Sub loadSettings()
        Dim i As Object = 0
        Dim pre As Object = Nothing
        Dim lvx As ListView
        Dim mylist As New List(Of String)

        Dim settingsAdapter As New OleDbDataAdapter("select * from settings where(ekey not like 'hide_%') order by ekey;", dbGHOST.sqlBMDGHOST)
        settingsAdapter.Fill(settingsDS, "settingsDS")

        Dim rows As DataRow() = settingsDS.Tables(0).Select("ekey not like 'hide_%'")
        Dim lastg As Object = ""
        mylist.Add("Suche")
        mylist.Add("Databox")
        mylist.Add("Edikte")
        mylist.Add("Firmencompass")
        mylist.Add("FB Zustell")
        mylist.Add("Lohnzettel")
        mylist.Add("Protokolle")
        mylist.Add("FinanzOnline Eingaben")
        mylist.Add("Zahlungsplan")
        mylist.Add("WeBeKu")
        mylist.Add("WiEReG")
        mylist.Add("DSGVO")
        mylist.Add("SVS-ONLY")
        mylist.Add("SVS-Cockpit")

        ' Rows are sorted by key, so comparing with lastg skips runs of the same prefix, and
        ' Contains catches names already listed. The prefix 'SVS' gets no tab of its own, since
        ' the two SVS tabs cover it. Example: 'sys_logday' gives group 'sys'.
        For i = 0 To rows.Length - 1
            Dim group As Object = rows(i).Item(0).ToString.Split("_")(0)
            If group <> "SVS" And group <> lastg And Not mylist.Contains(CStr(group)) Then
                mylist.Add(group)
            End If
            lastg = group
        Next
        i = 0
        ' Under Mono a tab's ImageKey can only be set once the TabControl has its ImageList.
        tc.ImageList = ImageList
        For Each prodg As String In mylist
            pre = prodg
            ' Each case turns the tab name into a DataTable filter and, for some prefixes, a
            ' readable title in pre. 'Suche' gets 'ekey Is NULL' so it starts empty.
            Select Case prodg
                Case "NTCS"
                    prodg = "ekey like '" & prodg & "_%'"
                Case "finon"
                    'only FinOn!
                    pre = "FinanzOnline"
                    prodg = "ekey like '" & prodg & "_%'"
                Case "dok"
                    pre = "Dokumente"
                    prodg = "ekey like '" & prodg & "_%'"
                Case "sys"
                    'general settings - keep other settings (sys_) in conjunction
                    pre = "System"
                    prodg = "ekey like '" & prodg & "_%'"
                Case "zu"
                    pre = "Zuordnungen"
                    prodg = "ekey like '" & prodg & "_%'"
                Case "pdf"
                    pre = "PDF"
                    prodg = "ekey like '" & prodg & "_%'"
                Case "DSGVO"
                    ' The leading '&' keeps these rows available, so the listed keys still appear
                    ' in their own category tabs built later.
                    prodg = "&ekey like '" & prodg & "_%' or ekey IN('sys_edikte_archiv_monate','zu_databox_archiv_tage','sys_logday','sys_FinOnLogArchivMonate','zu_Firmencompass_Archiv_Tage')"
                Case "FinanzOnline Eingaben"
                    prodg = "ekey like '" & prodg & "_%' or ekey like '%_uebertragungsantrag_%' or ekey IN('zu_vmspiegel_kanzlei_email','zu_vmspiegel_zu_mitarb_bereich','zu_vollmachtsspiegel_aufgabe_dokkat','zu_vollmachtsspiegel_aufgabe_katnr')"
                Case "SVS-ONLY"
                    prodg = "&ekey like 'SVS_%' or ekey IN('sys_email_absender','sys_smtp_user','sys_smtp_pass','sys_smtp_server','sys_smtp_ssl','sys_smtp_port','sys_update_notifyadmin','sys_ghostinfo_email','sys_NTCS_SOAP_Service','sys_soapservice_port','sys_soapservice_mode','NTCS_Benutzer','NTCS_Kennwort')"
                Case "SVS-Cockpit"
                    prodg = "&ekey like 'SVS_%'"
                Case "Databox"
                    prodg = "ekey like '" & prodg & "_%' or ekey like '%databox%' or ekey IN('zu_ArchivNr_FirmenNr','zu_FAStNr_FirmenNr','zu_FinOn_Archivpfad')"
                Case "Edikte"
                    prodg = "ekey like '" & prodg & "_%' or ekey like '%edikte%' or ekey IN('zu_Dokumente_Basispfad')"
                Case "Firmencompass"
                    prodg = "ekey like '" & prodg & "_%' or ekey like '%firmencompass%'"
                Case "FB Zustell"
                    prodg = "ekey like '" & prodg & "_%' or ekey like '%fbzustell%'"
                Case "Lohnzettel"
                    prodg = "ekey like '" & prodg & "_%' or ekey Like '%lohnzettel%'"
                Case "Protokolle"
                    prodg = "ekey like '" & prodg & "_%' or ekey like '%protokolle%' or ekey IN('zu_StNr_rueckfall_email')"
                Case "Zahlungsplan"
                    prodg = "ekey like '" & prodg & "_%' or ekey like '%zahlungsplan%'"
                Case "WeBeKu"
                    prodg = "ekey like '" & prodg & "_%' or ekey like '%webeku%'"
                Case "WiEReG"
                    prodg = "ekey like '" & prodg & "_%' or ekey like '%wiereg%'"
                Case "Suche"
                    prodg = "ekey Is NULL"
                Case Else
                    prodg = "ekey like '" & prodg & "_%'"
            End Select

            ' The form's own first page, holding lv, is still at index 0, so the new page sits at
            ' i + 1; lv only supplies colour and size for the new lists.
            tc.TabPages.Add(pre)
            lvx = New ListView()
            lvx.BackColor = lv.BackColor
            ' Every list gets the same context menu instance, so menu item state set here is
            ' shared by all tabs.
            lvx.ContextMenuStrip = Search
            If pre = "Suche" Then
                tc.TabPages(tc.TabPages.Count - 1).ImageKey = "filter"
                lvx.BackColor = Color.LightYellow
                lvx.ContextMenuStrip.Items(1).Enabled = False
            Else
                lvx.ContextMenuStrip.Items(1).Enabled = True
            End If
            lvx.ShowItemToolTips = True
            lvx.Top = lv.Top
            lvx.Left = lv.Left
            lvx.Height = lv.Height
            lvx.Width = lv.Width
            lvx.Dock = DockStyle.Fill
            ' Column order must match the sub-items written by setTabSettings and searchItems and
            ' the indices read by editEntry and the sorter.
            lvx.Columns.Add("Parameter", 170, HorizontalAlignment.Left)
            lvx.Columns.Add("Wert", 200, HorizontalAlignment.Left)
            lvx.Columns.Add("", 0, HorizontalAlignment.Left)
            lvx.Columns.Add("", 0, HorizontalAlignment.Left)
            lvx.Columns.Add("Beschreibung", 450, HorizontalAlignment.Left)
            lvx.View = View.Details
            lvx.FullRowSelect = True
            lvx.GridLines = True
            ' The filter is stored in Tag for setTabSettings to read.
            lvx.Tag = prodg
            lvx.SmallImageList = ImageList
            AddHandler lvx.ColumnClick, AddressOf listColumnClick
            AddHandler lvx.DoubleClick, AddressOf listDoubleClick
            AddHandler lvx.ItemMouseHover, AddressOf listHover
            AddHandler lvx.MouseDown, AddressOf setColClick
            AddHandler lvx.ColumnWidthChanged, AddressOf ColumnWidthChanged
            tc.TabPages.Item(i + 1).Controls.Add(lvx)

            i += 1
            tc.ImageList = ImageList
            setTabSettings(lvx)
        Next
        ' Removing the template page shifts every tab down by one and makes Suche index 0, which
        ' the search, menu and updateTabItem code rely on.
        tc.TabPages.RemoveAt(0)
        settingsDS.Dispose()
        settingsAdapter.Dispose()
        ' Opens on the first category tab rather than the empty search tab.
        tc.SelectTab(1)
    End Sub

    ''' <summary>
    ''' Keeps the flag and type columns (2 and 3) at zero width even if the user drags them.
    ''' </summary>
    Private Sub ColumnWidthChanged(sender As Object, e As ColumnWidthChangedEventArgs)
        If e.ColumnIndex > 1 And e.ColumnIndex < 4 Then
            If sender.columns(e.ColumnIndex).width > 0 Then
                sender.columns(e.ColumnIndex).width = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only when a value was saved does closing queue the start_readsettings task through
    ''' dbGHOST.addTask.
    ''' </summary>
    Private Sub frmSettings_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If didchanges = True Then
            Dim par As Object() = {"warten", 0, Now, "Einstellungen neu einlesen", "zur Taskliste hinzugefügt"}
            dbGHOST.addTask(par, "start_readsettings")
        End If
    End Sub

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        loadSettings()
    End Sub

    ''' <summary>
    ''' The tab page's Tag remembers the last sorted column. Clicking the same column again sorts
    ''' descending and stores -1, so a third click sorts ascending again. With the Tag empty the
    ''' last column counts as 0, so a first click on Parameter sorts descending, which fits the
    ''' 'asc' icon set at load. Assigning ListViewItemSorter triggers the sort, and errors are
    ''' ignored.
    ''' </summary>
    Private Sub listColumnClick(sender As Object, e As ColumnClickEventArgs)
        Dim SortObj As New SortClass
        Dim vLastClickedCol As Integer = 0
        Dim vClicked As Integer

        vClicked = e.Column
        Try
            SortObj.column = vClicked

            SortObj.mNumeric = False

            If sender.parent.tag <> "" Then
                vLastClickedCol = Val(sender.parent.tag)
            End If

            Dim Order As String
            If vLastClickedCol = vClicked Then
                SortObj.AltSort = True
                vLastClickedCol = -1
                Order = "desc"
            Else
                vLastClickedCol = vClicked
                Order = "asc"
            End If

            sender.parent.tag = vLastClickedCol.ToString

            ' Only columns 0, 1 and 4 carry a sort icon.
            sender.Columns(0).ImageKey = ""
            sender.Columns(1).ImageKey = ""
            sender.Columns(4).ImageKey = ""
            sender.columns(vClicked).ImageKey = Order
            sender.ListViewItemSorter = SortObj
        Catch
        End Try
    End Sub

    Private Sub listHover(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemMouseHoverEventArgs)
        Dim info As String = CStr(e.Item.ToolTipText)
    End Sub

    ''' <summary>
    ''' Alt reveals a decrypted encrypted value in the prompt, Shift forces a text prompt even for
    ''' ja/nein values, and no modifier uses the default path. ModifierKeys must equal the key
    ''' exactly, so Alt+Shift takes the default path.
    ''' </summary>
    Private Sub listDoubleClick(sender As Object, e As System.EventArgs)
        Dim lvitem As ListViewItem = sender.SelectedItems.Item(0)
        If Control.ModifierKeys = Keys.Alt Then
            editEntry(lvitem, False, True)
        ElseIf Control.ModifierKeys = Keys.Shift Then
            editEntry(lvitem, True)
        Else
            editEntry(lvitem, False)
        End If
    End Sub

    ''' <summary>
    ''' Saves the current tab index in the shared menu's fourth item so that the back item can
    ''' return there, then searches the column last clicked. hdr entries 2 and 3 stay empty because
    ''' those columns are hidden. An empty answer or Cancel ends without searching.
    ''' </summary>
    Private Sub ToolStripMenuItem1_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripMenuItem1.Click
        Dim lv As ListView = DirectCast(tc.SelectedTab.Controls(0), ListView)
        tc.TabPages(0).Controls(0).ContextMenuStrip.Items(3).Tag = tc.SelectedIndex
        ' IndexOf gives -1 when the hit test finds no sub-item; that falls back to the Parameter
        ' column.
        If selColIdx < 0 Then
            selColIdx = 0
        End If
        Dim hdr(4) As String
        hdr(0) = "Parameter"
        hdr(1) = "Wert"
        hdr(4) = "Beschreibung"
        Dim title As String = tc.SelectedTab.Text
        Dim wht As String = "Suchen in Kategorie '" & title & "'"
        If title = "Suche" Then
            wht = "Globale Suche"
        End If
        Dim erg As String = InputBox("Spalte '" & hdr(selColIdx) & "' durchsuchen nach:", wht, "")
        If erg = "" Then Exit Sub

        Select Case selColIdx
            Case 0
                title = " and ekey like '%" & erg & "%'"
            Case 1
                title = " and entry like '%" & erg & "%'"
            Case 4
                title = " and info like '%" & erg & "%'"
        End Select
        searchItems(lv, selColIdx, erg)
    End Sub

    ''' <summary>
    ''' A click off any row leaves Item as Nothing, so the exception is swallowed and the previous
    ''' selColIdx stays.
    ''' </summary>
    Private Sub setColClick(sender As System.Object, e As System.Windows.Forms.MouseEventArgs)
        Try
            'Index der Spalte bestimmen
            Dim MyPoint As Point = tc.SelectedTab.Controls(0).PointToClient(MousePosition)
            Dim MyLV = CType(tc.SelectedTab.Controls(0), ListView)
            Dim MyHTI As ListViewHitTestInfo = MyLV.HitTest(MyPoint)
            selColIdx = MyHTI.Item.SubItems.IndexOf(MyHTI.SubItem)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' On the search tab, item 2 is disabled and item 3 is enabled only while a return index is
    ''' stored. Any category tab disables item 3 and clears the stored index, so returning works
    ''' only right after a search. The window title shows the current tab name.
    ''' </summary>
    Private Sub tc_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tc.SelectedIndexChanged
        If tc.SelectedIndex = 0 Then
            tc.SelectedTab.Controls(0).ContextMenuStrip.Items(2).Enabled = False
            tc.SelectedTab.Controls(0).ContextMenuStrip.Items(3).Enabled = True
            If IsNothing(tc.TabPages(0).Controls(0).ContextMenuStrip.Items(3).Tag) Then
                tc.SelectedTab.Controls(0).ContextMenuStrip.Items(3).Enabled = False
            End If
        Else
            tc.SelectedTab.Controls(0).ContextMenuStrip.Items(2).Enabled = True
            tc.SelectedTab.Controls(0).ContextMenuStrip.Items(3).Enabled = False
            tc.TabPages(0).Controls(0).ContextMenuStrip.Items(3).Tag = Nothing
        End If
        Me.Text = "Einstellungen ::  " & tc.SelectedTab.Text
    End Sub

    ''' <summary>
    ''' Editing from the context menu always uses override, so ja/nein values get a text prompt
    ''' instead of the Yes/No box.
    ''' </summary>
    Private Sub EintragÄndernToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EintragÄndernToolStripMenuItem.Click
        Dim lv As ListView = DirectCast(tc.SelectedTab.Controls(0), ListView)
        Dim lvItm As ListViewItem
        If lv.SelectedItems.Count = 0 Then
            Exit Sub
        End If
        lvItm = lv.SelectedItems(0)
        editEntry(lvItm, True)
    End Sub

    ''' <summary>
    ''' Asks for a new value according to the type code in sub-item 3 ('p' a folder picker, 's' a
    ''' text or Yes/No prompt) and saves a non-empty answer. Any other type code leaves inp empty,
    ''' so nothing is saved.
    ''' </summary>
    Private Sub editEntry(ByVal lvItem As ListViewItem, ByVal override As Boolean, Optional ByVal reveal As Boolean = False)

        Dim inp As Object = ""
        Dim hide As Object = "************************"
        Dim ekey As Object = lvItem.Tag
        Dim entry As Object = lvItem.SubItems(1).Tag
        Dim crypt As Object = lvItem.SubItems(2).Text
        Dim type As Object = lvItem.SubItems(3).Text
        Dim info As Object = lvItem.SubItems(4).Text
        Dim titl As String = "Wert für " & startUpper(Replace(Mid(ekey, InStr(ekey, "_") + 1), "_", " ")) & " festlegen"
        ' Sub-item 2 holds the flag as text and is compared to True. Without reveal the prompt
        ' starts blank, so the stored value is not shown.
        If crypt = True Then
            If reveal Then
                entry = minCrypt(entry, False)
            Else
                entry = ""
                titl = "Verschlüsselter Wert für " & startUpper(Replace(Mid(ekey, InStr(ekey, "_") + 1), "_", " ")) & " wird nicht angezeigt." & vbCrLf & "Abbrechen, um den bestehenden Wert zu behalten oder Eingabe eines neuen Wertes:"
            End If
        End If
        If type = "p" Then
            inp = GetFolder(entry)
        ElseIf type = "s" Then
            If (entry Like "ja" Or entry Like "nein") And Not override Then
                ' eine Yes/No Sequenz hinausgeben
                Dim flg As Integer
                ' 35 is Yes/No/Cancel (3) plus the question icon (32); adding 256 makes No the
                ' default button, so the default matches the current value. Cancel leaves inp
                ' empty.
                If entry Like "ja" Then flg = 0 Else flg = 256
                Dim msg As MsgBoxResult = MsgBox(info, 35 + flg, titl)
                If msg = MsgBoxResult.Yes Then inp = "ja"
                If msg = MsgBoxResult.No Then inp = "nein"
            Else
                inp = InputBox(titl, "Einstellungen", entry)
            End If
        End If

        ' An empty result counts as cancel and the old value stays, so this path cannot set a
        ' value to empty. Whitespace can still be saved and is logged as '(->leer)'.
        If inp <> "" Then
            didchanges = True
            Dim newValue As Object = inp
            If crypt = True Then
                'crypt before saving
                newValue = minCrypt(newValue, True)
            End If
            ' Single quotes are doubled before they go into the SQL literals.
            Dim sql As String = "update settings set entry='" & Replace(CStr(newValue), "'", "''") & "' where ekey='" & Replace(CStr(ekey), "'", "''") & "';"
            dbGHOST.execSQL(sql, False)
            lvItem.SubItems(1).Tag = newValue
            ' Tag keeps the stored form (encrypted when flagged), and Text the mask or the plain
            ' value.
            lvItem.SubItems(1).Text = IIf(crypt, hide, newValue)
            ' This key also updates the running sys_message_port variable at once.
            If ekey = "sys_message_port" Then
                sys_message_port = Val(newValue)
            End If
            updateTabItem(ekey, newValue, lvItem.SubItems(1).Text)

            doLog("Setting '" & ekey & "' " & IIf(newValue.trim = "", "(->leer) ", "") & "geändert.", False)
        End If
    End Sub

    ''' <summary>
    ''' Copies an edit to the other copies of the row. From a category tab, that is the search tab
    ''' and every category tab holding the key. From the search tab, it is every category tab
    ''' holding the key. IndexOfKey works because each item's Name is its ekey.
    ''' </summary>
    Private Sub updateTabItem(ekey As String, tag As String, txt As String)
        Dim column As Integer = tc.TabPages.Count - 1
        Dim tabPge As Integer = 1
        If tc.SelectedIndex > 0 Then
            tabPge = 0
        End If
        For y = tabPge To column
            Dim tit As String = tc.TabPages(y).Text
            Dim lvx As ListView = DirectCast(tc.TabPages(y).Controls(0), ListView)
            Dim i As Integer = lvx.Items.IndexOfKey(ekey)
            ' -1 means the tab does not list the key, e.g. the search tab after a search that did
            ' not include it.
            If i > -1 Then
                lvx.Items(i).SubItems(1).Tag = tag
                lvx.Items(i).SubItems(1).Text = txt
            End If
        Next
    End Sub

    Private Sub GlobaleSucheToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GlobaleSucheToolStripMenuItem.Click
        ' The index is stored before SelectTab, because switching to tab 0 raises
        ' SelectedIndexChanged, which enables the back item only when this Tag is set.
        tc.TabPages(0).Controls(0).ContextMenuStrip.Items(3).Tag = tc.SelectedIndex
        tc.SelectTab(0)
    End Sub

    Private Sub ZurückToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ZurückToolStripMenuItem.Click
        ' Returns to the tab index stored by the search actions.
        tc.SelectTab(tc.TabPages(0).Controls(0).ContextMenuStrip.Items(3).Tag)
    End Sub
End Class
