''' <summary>
''' Shows the rows of the tasks table in a list that refreshes itself on a timer. The user can sort
''' by a column, filter one column by a search term, delete tasks or start a waiting task now. The
''' shared command sqlCom holds the current select statement. Column clicks rewrite its order
''' clause, the search entry replaces it with a parameterised filter, and the show-all entry
''' restores the default; each then calls refreshList to run it. Handlers that act on the selection
''' pause the timer while they work, since each refresh clears and rebuilds the items.
''' </summary>
Public Class frmTasklist
    Private addTitle As String = ""
    Private sqlCom As OleDb.OleDbCommand
    Private rs As OleDb.OleDbDataReader
    ''' <summary>
    ''' sort is the order clause that the search filter reuses; orgsort stays fixed as the default
    ''' for the show-all entry.
    ''' </summary>
    Private sort As String = "closedat asc,start asc"
    Private orgsort As String = "closedat asc,start asc"
    ''' <summary>
    ''' Set to True only if the command was created; Load and ColumnClick skip the database while it
    ''' is False.
    ''' </summary>
    Private dbConnected As Boolean = False
    ''' <summary>
    ''' Last click position in the list, read later by the search entry to find which cell was
    ''' clicked.
    ''' </summary>
    Private mouseX As Integer
    Private mouseY As Integer
    Private lvsi(11) As ListViewItem.ListViewSubItem
    Private rpt(168) As String
    ''' <summary>
    ''' Index of the column currently showing a sort arrow, so the next column click can clear it.
    ''' </summary>
    Private psortidx As Integer = 0
    Private wdh As Hashtable

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Try
            Me.Text = "Open Tasklist..."
            ' If creating the command throws, dbConnected stays False and the timer stays off, so
            ' refreshList never runs.
            sqlCom = dbGHOST.sqlBMDGHOST.CreateCommand
            sqlCom.CommandText = "select * from tasks order by " & sort
            dbConnected = True
            Me.Text = "enable autorefresh..."
            TimerTasks.Enabled = True
        Catch ex As Exception
            dbConnected = False
            Me.Text = "ERROR."
            doLog(ex.Message, False)
        End Try
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub frmTasklist_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Each column's Name is the SQL column it shows, and ColumnClick and the search entry
        ' build their SQL from these names. The restarts column has width 0, so it is hidden.
        lv.Columns.Add("state", "Status", 70, HorizontalAlignment.Left, "")
        lv.Columns.Add("repeat", "Wiederholung", 85, HorizontalAlignment.Left, "")
        lv.Columns.Add("start", "Startzeit", 120, HorizontalAlignment.Left, "")
        lv.Columns.Add("aufgabe", "Aufgabe", 190, HorizontalAlignment.Left, "")
        lv.Columns.Add("ausgabe", "Status", 215, HorizontalAlignment.Left, "")
        lv.Columns.Add("progress", "Fortschritt %", 85, HorizontalAlignment.Left, "")
        lv.Columns.Add("orgstart", "Erstellt", 120, HorizontalAlignment.Left, "")
        lv.Columns.Add("closedat", "Endzeit", 120, HorizontalAlignment.Left, "")
        lv.Columns.Add("restarts", "restarts", 0, HorizontalAlignment.Left, "")

        lvsi(0) = New ListViewItem.ListViewSubItem
        lvsi(1) = New ListViewItem.ListViewSubItem
        lvsi(2) = New ListViewItem.ListViewSubItem
        lvsi(3) = New ListViewItem.ListViewSubItem
        lvsi(4) = New ListViewItem.ListViewSubItem
        lvsi(5) = New ListViewItem.ListViewSubItem
        lvsi(6) = New ListViewItem.ListViewSubItem
        lvsi(7) = New ListViewItem.ListViewSubItem
        lvsi(8) = New ListViewItem.ListViewSubItem
        ' A sub-item's name is the index of the column it fills, since the item text fills column
        ' 0. The search entry reads this back with Val.
        lvsi(0).Name = "1"
        lvsi(1).Name = "2"
        lvsi(2).Name = "3"
        lvsi(3).Name = "4"
        lvsi(4).Name = "5"
        lvsi(5).Name = "6"
        lvsi(6).Name = "7"
        lvsi(7).Name = "8"
        lvsi(8).Name = "9"

        wdh = New Hashtable
        ' Keys are the repeat values read from each row, e.g. 24 is shown as täglich. A value with
        ' no key here gets no label.
        wdh.Add(0, "einmalig")
        wdh.Add(1, "stündlich")
        wdh.Add(24, "täglich")
        wdh.Add(168, "wöchentlich")
        wdh.Add(5000, "monatlich")

        If dbConnected Then refreshList()


    End Sub

    Sub refreshList()
        ' get this view 
        Dim fii As Integer = -1
        Dim closedat As Object = ""
        Dim taskstate

        Try
            If Not IsNothing(lv.FocusedItem) Then fii = lv.FocusedItem.Index
        Catch ex As Exception
        End Try
        ' The title shows the refresh time plus the filter note set by the search entry.
        Text = "Taskliste (" & Format(Now, "HH:mm:ss") & ")" & addTitle
        lv.BeginUpdate()
        Try
        lv.Items.Clear()
        rs = sqlCom.ExecuteReader()

        Do While rs.Read
            ' taskstate becomes a zero-based image index and is clamped at 0. For example,
            ' taskstate 3 gives image 2 and taskstate 0 gives 0.
            taskstate = rs("taskstate") - 1
            If taskstate < 0 Then taskstate = 0
            With CType(lv.Items.Add(rs("state"), taskstate), ListViewItem)
                ' The item Name holds taskid, which the delete and start handlers use as the row
                ' key.
                .Name = rs("taskid")
                For i As Integer = 0 To 8
                    ' Each row needs new sub-item objects, because AddRange attaches these to the
                    ' item and reusing them would let the next row overwrite this row's cells.
                    lvsi(i) = New ListViewItem.ListViewSubItem With {.Name = CStr(i + 1)}
                Next
                lvsi(1).Text = rs("start")
                lvsi(1).Tag = Format(rs("start"), "yyyy-MM-dd HH:mm")
                closedat = rs("closedat")
                If Not IsDBNull(closedat) Then
                    closedat = Format(closedat, "yyyy-MM-dd HH:mm")
                Else
                    closedat = ""
                End If
                ' The value is converted to Integer because Hashtable compares boxed keys by type,
                ' so only an Integer matches the Integer keys added in Load.
                Dim wdh_nr As Integer = rs("repeat")
                lvsi(0).Text = wdh.Item(wdh_nr)
                lvsi(0).Tag = rs("repeat")
                lvsi(2).Text = rs("aufgabe")
                lvsi(3).Text = rs("ausgabe")
                lvsi(4).Text = rs("progress")
                lvsi(5).Tag = rs("orgstart")
                lvsi(5).Text = Format(lvsi(5).Tag, "yyyy-MM-dd HH:mm")
                lvsi(6).Text = closedat
                lvsi(7).Text = nc2z(rs("restarts"))
                ' The row Tag joins aufgabe, ausgabe and orgstart with "|" and is written to the
                ' log when a task is deleted or started.
                .Tag = lvsi(2).Text & "|" & lvsi(3).Text & "|" & lvsi(5).Tag
                .SubItems.AddRange(lvsi)
            End With
        Loop
        rs.Close()
        ' restore view
        If fii > -1 And lv.Items.Count > (fii) Then
            lv.Items(fii).Focused = True
            lv.Items(fii).Selected = True
            lv.Items(fii).EnsureVisible()
        End If
        Finally
            ' This runs even when reading throws, so EndUpdate is still reached.
            If rs IsNot Nothing Then rs.Close()
            lv.EndUpdate()
        End Try

    End Sub

    Private Sub TimerTasks_Tick(sender As Object, e As EventArgs) Handles TimerTasks.Tick
        ' The timer is off during the refresh so a slow query cannot overlap the next tick. Errors
        ' are only logged, and the timer is turned back on.
        TimerTasks.Enabled = False
        Try
            refreshList()
        Catch ex As Exception
            doLog(ex.Message, False)
        End Try
        TimerTasks.Enabled = True
    End Sub

    Private Sub cm_delTask_Click(sender As Object, e As EventArgs) Handles cm_delTask.Click
        If lv.SelectedItems.Count > 0 Then
            TimerTasks.Enabled = False
            Dim li = lv.SelectedItems
            ' Each selected task is logged and deleted by taskid, with quotes in the id doubled
            ' for the SQL literal. The list shows the change on the next timer refresh.
            For Each it As ListViewItem In li
                Dim id = it.Name
                doLog("Delete Task: " & it.Tag & "|" & it.Text, False)
                execSQL("delete from tasks where taskid='" & Replace(id, "'", "''") & "'", False)
            Next
            TimerTasks.Enabled = True
        End If
    End Sub

    Private Sub lv_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lv.ColumnClick
        If Not dbConnected Then Exit Sub
        Dim col = e.Column
        Dim col_sql = "`" & lv.Columns(col).Name & "`"
        lv.Columns(psortidx).ImageKey = ""
        psortidx = col
        ' orderStart points at the space after "by". For the default command, sq is " closedat
        ' asc,start asc".
        Dim orderStart = sqlCom.CommandText.IndexOf(" by ") + 3
        Dim sq = sqlCom.CommandText.Substring(orderStart)
        ' The direction toggles only when this column, in backticks, is already in the clause. For
        ' example, the first click on Startzeit gives `start` asc, the next desc, the next asc
        ' again. Any " asc" in the clause counts.
        If sq.Contains(col_sql) Then
            If sq.Contains(" asc") Then
                sort = col_sql & " desc"
                lv.Columns(col).ImageKey = "desc"
            Else
                sort = col_sql & " asc"
                lv.Columns(col).ImageKey = "asc"
            End If
        Else
            sort = col_sql & " asc"
            lv.Columns(col).ImageKey = "asc"
        End If
        ' Everything after "by" is replaced with the single clicked column, and any filter before
        ' it is kept.
        sqlCom.CommandText = sqlCom.CommandText.Substring(0, orderStart) & " " & sort
        refreshList()
    End Sub

    Private Sub lv_MouseClick(sender As Object, e As MouseEventArgs) Handles lv.MouseClick
        TimerTasks.Enabled = False
        ' Kept for the search entry, which resolves the clicked cell from this point.
        mouseX = e.X
        mouseY = e.Y
        ' re-eanble Timer if single selection
        If lv.SelectedItems.Count < 2 Then TimerTasks.Enabled = True
    End Sub

    Private Sub ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem1.Click
        TimerTasks.Enabled = False
        ' get selected column from subitem:
        Dim idx As Integer
        Try
            ' Val turns the sub-item Name set in refreshList back into a column index. If no cell
            ' is under the point or nothing is focused, this throws and the user is asked to click
            ' inside the list.
            idx = Val(lv.FocusedItem.GetSubItemAt(mouseX, mouseY).Name)
        Catch ex As Exception
            MsgBox("Bitte innerhalb der Liste klicken!", MsgBoxStyle.Information, "Suche")
            TimerTasks.Enabled = True
            Exit Sub
        End Try
        Dim col_sql = lv.Columns(idx).Name
        Dim col_displ = lv.Columns(idx).Text
        Dim q = InputBox("Suchbegriff:", "Suche in Spalte '" & col_displ & "'")
        If q <> "" Then
            addTitle = "     ***FILTER auf Spalte '" & col_displ & "' ***"
            cm1.Items(2).Enabled = True
            ' Replaces the whole command with a filter on that column and keeps the current sort.
            ' The ? is filled by position from the parameter below, whose % on both sides matches
            ' any cell containing the term.
            sqlCom.CommandText = "select * from tasks where(" & col_sql & " like ?) order by " & sort
            sqlCom.Parameters.Clear()
            sqlCom.Parameters.AddWithValue("q", "%" & q & "%")
            ' Selection and focus are cleared so refreshList does not re-focus an old row index in
            ' the filtered result.
            lv.SelectedItems.Clear()
            lv.FocusedItem.Focused = False
            refreshList()
        End If
        ' Cancel or invalid inout was submitted: re-enable autorefresh:
        TimerTasks.Enabled = True
    End Sub

    Private Sub TaskStartenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TaskStartenToolStripMenuItem.Click
        If lv.SelectedItems.Count > 0 Then
            TimerTasks.Enabled = False
            ' Only the first selected task is considered.
            Dim t As ListViewItem = lv.SelectedItems(0)
            Dim id = t.Name
            ' Only a task whose status text is warten may be started. Its start is set to the
            ' current time as a #...# date literal.
            If t.Text = "warten" Then
                doLog("Task starten: " & t.Tag & "|" & t.Text, False)
                execSQL("update tasks set start=#" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "# where taskid='" & Replace(id, "'", "''") & "'", False)
            Else
                MsgBox("Nur Tasks mit Status 'warten' können manuell gestartet werden!", MsgBoxStyle.Exclamation)
            End If
            TimerTasks.Enabled = True
        End If
    End Sub

    Private Sub AlleAnzeigenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AlleAnzeigenToolStripMenuItem.Click
        cm1.Items(2).Enabled = False
        addTitle = ""
        ' Restores the unfiltered query with the default order and drops the search parameter. The
        ' sort field is left as it was, so a later search still orders by it.
        sqlCom.CommandText = "select * from tasks order by " & orgsort
        sqlCom.Parameters.Clear()
        lv.SelectedItems.Clear()
        If lv.FocusedItem IsNot Nothing Then lv.FocusedItem.Focused = False
        refreshList()
        TimerTasks.Enabled = True
    End Sub


End Class
