''' <summary>
''' Shows the rows of the deltasks table in a list view and lets the user sort, filter and restore
''' them. A single OleDb command, created in the constructor, is shared by all handlers: column
''' clicks rewrite its ORDER BY part, the filter menu replaces its text with a LIKE query and a
''' parameter, and "show all" resets it. After each change, refreshList runs the command again and
''' rebuilds every row. Restoring copies the selected deleted tasks into the tasks table under new
''' task ids. If the command cannot be created, dbConnected stays False, and loading and sorting are
''' skipped.
''' </summary>
Public Class frmTaskDel
    Dim addTitle As String = ""
    Dim sqlCom As OleDb.OleDbCommand
    Dim rs As OleDb.OleDbDataReader
    Dim sort As String = "closedat asc,start asc"
    Dim orgsort As String = "closedat asc,start asc"
    Dim dbConnected As Boolean = False
    Dim mouseX As Integer
    Dim mouseY As Integer
    Dim lvsi(11) As ListViewItem.ListViewSubItem
    Dim rpt(168) As String
    ''' <summary>
    ''' Index of the column that currently shows a sort arrow, so the next column click can clear
    ''' that arrow.
    ''' </summary>
    Dim psortidx As Integer = 0
    ''' <summary>
    ''' Maps repeat values to display labels, for example 24 to "täglich" and 168 to "wöchentlich".
    ''' A value missing from the table returns Nothing, so that row's repeat cell stays empty.
    ''' </summary>
    Dim wdh As System.Collections.Hashtable

    Public Sub New()

        MyBase.New()

        InitializeComponent()
        Try
            Me.Text = "Open Tasklist..."
            sqlCom = dbGHOST.sqlBMDGHOST.CreateCommand
            sqlCom.CommandText = "select * from deltasks order by " & sort
            dbConnected = True
        Catch ex As Exception
            dbConnected = False
            Me.Text = "ERROR."
            doLog(ex.Message, False)
        End Try
    End Sub

    Private Sub frmTasklist_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Me.lv.Columns.Add("state", "Status", 70, HorizontalAlignment.Left, "")
        Me.lv.Columns.Add("repeat", "Wiederholung", 85, HorizontalAlignment.Left, "")
        Me.lv.Columns.Add("start", "Startzeit", 120, HorizontalAlignment.Left, "")
        Me.lv.Columns.Add("aufgabe", "Aufgabe", 190, HorizontalAlignment.Left, "")
        Me.lv.Columns.Add("ausgabe", "Status", 215, HorizontalAlignment.Left, "")
        Me.lv.Columns.Add("progress", "Fortschritt %", 85, HorizontalAlignment.Left, "")
        Me.lv.Columns.Add("orgstart", "Erstellt", 120, HorizontalAlignment.Left, "")
        Me.lv.Columns.Add("closedat", "Endzeit", 120, HorizontalAlignment.Left, "")
        ' Zero width keeps this column out of sight.
        Me.lv.Columns.Add("restarts", "restarts", 0, HorizontalAlignment.Left, "")

        lvsi(0) = New ListViewItem.ListViewSubItem
        lvsi(1) = New ListViewItem.ListViewSubItem
        lvsi(2) = New ListViewItem.ListViewSubItem
        lvsi(3) = New ListViewItem.ListViewSubItem
        lvsi(4) = New ListViewItem.ListViewSubItem
        lvsi(5) = New ListViewItem.ListViewSubItem
        lvsi(6) = New ListViewItem.ListViewSubItem
        lvsi(7) = New ListViewItem.ListViewSubItem
        lvsi(8) = New ListViewItem.ListViewSubItem

        lvsi(0).Name = "1"
        lvsi(1).Name = "2"
        lvsi(2).Name = "3"
        lvsi(3).Name = "4"
        lvsi(4).Name = "5"
        lvsi(5).Name = "6"
        lvsi(6).Name = "7"
        lvsi(7).Name = "8"
        lvsi(8).Name = "9"

        wdh = New Collections.Hashtable
        With wdh
            .Add(0, "einmalig")
            .Add(1, "stündlich")
            .Add(24, "täglich")
            .Add(168, "wöchentlich")
            .Add(5000, "monatlich")
        End With

        If dbConnected Then refreshList()
    End Sub
    ''' <summary>
    ''' Reruns whatever sqlCom currently holds and rebuilds the list, then refocuses the row at the
    ''' old index if that index still exists.
    ''' </summary>
    Sub refreshList()
        Dim lastindex As Integer = -1
        Dim closedat As Object = ""
        Dim restarts

        ' FocusedItem is Nothing when no row has focus, which throws here. lastindex then stays -1
        ' and no row is reselected.
        Try
            lastindex = lv.FocusedItem.Index
        Catch ex As Exception
        End Try
        Me.Text = "Gelöschte Tasks (" & Format(Now, "HH:mm:ss") & ")" & addTitle
        lv.BeginUpdate()
        Try
        lv.Items.Clear()
        rs = sqlCom.ExecuteReader
        Do While rs.Read
            ' The image index is taskstate minus 1, clamped at 0. For example, taskstate 3 gives
            ' image 2, and taskstate 0 gives -1, which becomes 0.
            restarts = rs.Item("taskstate") - 1
            If restarts < 0 Then restarts = 0
            With lv.Items.Add(rs.Item("state"), restarts)
                .Name = rs.Item("taskid")
                For i As Integer = 0 To 8
                    ' New subitem objects are needed for every row, because AddRange adds these
                    ' very instances to the row. Each Name is i+1, which equals the index of its
                    ' column, and the filter menu reads that index back.
                    lvsi(i) = New ListViewItem.ListViewSubItem With {.Name = CStr(i + 1)}
                Next
                lvsi(1).Text = rs.Item("start")
                lvsi(1).Tag = Format(rs.Item("start"), "yyyy-MM-dd HH:mm")
                closedat = rs.Item("closedat")
                If Not IsDBNull(closedat) Then
                    closedat = Format(closedat, "yyyy-MM-dd HH:mm")
                Else
                    closedat = ""
                End If
                Dim x As Integer = rs.Item("repeat")
                lvsi(0).Text = wdh.Item(x)
                lvsi(0).Tag = rs.Item("repeat")
                lvsi(2).Text = rs.Item("aufgabe")
                lvsi(3).Text = rs.Item("ausgabe")
                lvsi(4).Text = rs.Item("progress")
                lvsi(5).Tag = rs.Item("orgstart")
                lvsi(5).Text = Format(lvsi(5).Tag, "yyyy-MM-dd HH:mm")
                lvsi(6).Text = closedat
                lvsi(7).Text = nc2z(rs.Item("restarts"))
                ' This item Tag, aufgabe|ausgabe|orgstart, is written to the log when a task is
                ' restored.
                .Tag = lvsi(2).Text & "|" & lvsi(3).Text & "|" & lvsi(5).Tag
                .SubItems.AddRange(lvsi)
            End With
        Loop
        rs.Close()
        If lastindex > -1 And lv.Items.Count > lastindex Then
            lv.Items.Item(lastindex).Focused = True
            lv.Items.Item(lastindex).Selected = True
            lv.Items.Item(lastindex).EnsureVisible()
        End If
        Finally
            ' Closes the reader and resumes drawing even if reading fails partway through.
            If rs IsNot Nothing Then rs.Close()
            lv.EndUpdate()
        End Try
    End Sub


    Private Sub lv_ColumnClick(sender As Object, e As System.Windows.Forms.ColumnClickEventArgs) Handles lv.ColumnClick
        If Not dbConnected Then Exit Sub
        Dim cx As Integer = e.Column
        Dim col As String = "`" & lv.Columns.Item(cx).Name & "`"

        lv.Columns.Item(psortidx).ImageKey = ""
        psortidx = cx

        ' ix points at the space after "by", so everything from there on is the current sort
        ' clause. Because a filter query also contains " by ", this works on it too, and the
        ' filter stays in place.
        Dim ix = sqlCom.CommandText.IndexOf(" by ") + 3
        Dim lastsort As String = sqlCom.CommandText.Substring(ix)
        ' The default sort has no backticks, so the first click on any column always sorts
        ' ascending. Clicking the same column again flips between asc and desc.
        If lastsort.Contains(col) Then
            If lastsort.Contains(" asc") Then
                sort = col & " desc"
                lv.Columns.Item(cx).ImageKey = "desc"
            Else
                sort = col & " asc"
                lv.Columns.Item(cx).ImageKey = "asc"
            End If
        Else
            sort = col & " asc"
            lv.Columns.Item(cx).ImageKey = "asc"
        End If
        ' Example: "...order by closedat asc,start asc" becomes "...order by `start` asc".
        sqlCom.CommandText = sqlCom.CommandText.Substring(0, ix) & " " & sort
        refreshList()
    End Sub

    Private Sub lv_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lv.MouseClick
        mouseX = e.X
        mouseY = e.Y
    End Sub

    Private Sub ToolStripMenuItem1_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripMenuItem1.Click
        Dim cx As Integer
        Dim col, colname, keyword

        Try
            ' Uses the position of the last list click to find the subitem that was clicked. Its
            ' Name gives the column index. If no row has focus or no subitem was hit, the user
            ' gets a message and nothing changes.
            cx = Val(lv.FocusedItem.GetSubItemAt(mouseX, mouseY).Name)
        Catch ex As Exception
            MsgBox("Bitte innerhalb der Liste klicken!", MsgBoxStyle.Information, "Suche")
            Exit Sub
        End Try

        col = lv.Columns.Item(cx).Name
        colname = lv.Columns.Item(cx).Text
        keyword = InputBox("Suchbegriff:", "Suche in Spalte '" & colname & "'")
        If keyword <> "" Then
            addTitle = "     ***FILTER auf Spalte '" & colname & "' ***"
            cm1.Items.Item(1).Enabled = True
            sqlCom.Parameters.Clear()
            ' Wrapping the keyword in % makes the match a substring match. The ? placeholder in
            ' the query is filled from this one positional parameter.
            sqlCom.Parameters.AddWithValue("@keyword", "%" & keyword & "%")
            ' Keeps the current sort, so the filtered list stays in the same order.
            sqlCom.CommandText = "select * from deltasks where(" & col & " like ?) order by " & sort
            lv.SelectedItems.Clear()
            ' Removing focus makes refreshList skip reselecting the old row index.
            lv.FocusedItem.Focused = False
            refreshList()
        End If
    End Sub

    Private Sub TaskStartenToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles TaskStartenToolStripMenuItem.Click
        If lv.SelectedItems.Count > 0 Then
            For cx As Integer = 0 To lv.SelectedItems.Count - 1
                With lv.SelectedItems.Item(cx)
                    Dim taskid = .Name
                    doLog("Task wiederherstellen: " & .Tag & "|" & .Text, False)
                    Dim newtaskid As String = TaskFX.getnextTaskID
                    ' The restored task gets a new id, repeat 0 (one-off), the current time as
                    ' start and orgstart, a fixed output text, the state 'warten' and the TaskNew
                    ' state. Only aufgabe and fx are copied from the deleted row, and that row
                    ' stays in deltasks.
                    Dim sql As String = "insert into tasks (taskid,repeat,start,orgstart,aufgabe,ausgabe,fx,state,taskstate,errorcode,progress) " _
                                        & "select '" & newtaskid & "' as taskid,0,#" _
                                        & Format(Now, "yyyy-MM-dd HH:mm:ss") & "#,#" _
                                        & Format(Now, "yyyy-MM-dd HH:mm:ss") & "#,aufgabe,'Wiederhergestellter Task',fx,'warten'," & TaskStates.TaskNew & ",0,0 from deltasks where(taskid='" & taskid & "');"
                    dbGHOST.execSQL(sql, False)
                End With
            Next
            MsgBox(lv.SelectedItems.Count & " gelöschte(r) Task(s) wurde(n) erfolgreich zur Taskliste hinzugefügt!")
        End If
    End Sub

    Private Sub cm_delTask_Click(sender As System.Object, e As System.EventArgs)
    End Sub

    Private Sub AlleAnzeigenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AlleAnzeigenToolStripMenuItem.Click
        ' Undoes the filter: it disables the menu item again, clears the title suffix and the
        ' parameter, and goes back to the default order.
        cm1.Items.Item(1).Enabled = False
        addTitle = ""
        sqlCom.Parameters.Clear()
        sqlCom.CommandText = "select * from deltasks order by " & orgsort
        lv.SelectedItems.Clear()
        If Not IsNothing(lv.FocusedItem) Then
            lv.FocusedItem.Focused = False
        End If
        refreshList()
    End Sub
End Class
