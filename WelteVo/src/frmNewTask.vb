''' <summary>
''' Lets the user choose a job type, a start time, a repeat value and, for three of the jobs, a date
''' range, and then schedules that job. The load handler fills the task list and sets the defaults.
''' The radio buttons store the chosen repeat value in wiederholung.Tag, which doIt reads as the
''' period. doIt runs from the button or from Enter in the task list, raises a past start time to
''' now, and dispatches on the selected item's text either to a Task_new_ routine or to
''' add2TaskList, passing a waiting status row and a command string. The timer and the index-changed
''' handler keep the start time and the date-range panel in step with the selection.
''' </summary>
Public Class frmNewTask
    Private Sub frmNewTask_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The start time defaults to now, and the date range defaults to the seven days before
        ' now.
        dtstart.Value = Now()
        zrab.Value = DateAdd(DateInterval.Day, -7, Now())
        zrbis.Value = Now()

        ' Order matters here: task_SelectedIndexChanged enables the date range by position, so
        ' entries 9 to 11 must stay the three "Zeitraum gelesen" tasks.
        task.Items.Add("Vollmachtsspiegel")
        task.Items.Add("Edikte")
        task.Items.Add("Firmencompass")
        task.Items.Add("Databox Manager")
        task.Items.Add("Autoverbuchen")
        task.Items.Add("Protokolle")
        task.Items.Add("Databox p.a.")
        task.Items.Add("Ghost Status")
        task.Items.Add("Ergänzungsersuchen")

        task.Items.Add("Databox Zeitraum gelesen")
        task.Items.Add("Databox p.a. Zeitraum gelesen")
        task.Items.Add("Databox BINFO Zeitraum gelesen")
        task.Items.Add("Zahlungspläne")
        task.Items.Add("Logdaten")
        ' Setting the index raises SelectedIndexChanged, which disables Zeitraum because index 0
        ' is outside the range tasks.
        task.SelectedIndex = 0
        ' Tag holds the repeat value that doIt passes on, and 0 matches RadioButton1. It is set
        ' here because checking the button in code does not raise its Click handler.
        wiederholung.Tag = 0
        RadioButton1.Checked = True
    End Sub

    Private Sub RadioButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton1.Click
        wiederholung.Tag = 0
    End Sub

    Private Sub RadioButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton2.Click
        wiederholung.Tag = 1
    End Sub

    Private Sub RadioButton3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton3.Click
        wiederholung.Tag = 24
    End Sub

    Private Sub RadioButton4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton4.Click
        wiederholung.Tag = 168

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        doIt()
    End Sub

    Private Sub task_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles task.KeyDown
        If e.KeyCode = Keys.Enter Then
            doIt()
        End If
    End Sub

    Public Sub doIt()
        ' period is the raw Tag object, handed unchanged to whichever routine the selection picks.
        Dim period = wiederholung.Tag
        ' A start time already in the past is moved to now, and the control is updated too, so the
        ' form shows the time actually used.
        If dtstart.Value < Now() Then
            dtstart.Value = Now()
        End If
        Dim starttime = dtstart.Value
        ' Dispatch compares item text, so an entry renamed in the load handler without updating
        ' its Case makes doIt do nothing for it.
        Select Case task.Items(task.SelectedIndex)
            Case "Firmencompass"
                Task_new_Firmencompass(starttime, period)
            Case "Vollmachtsspiegel"
                Task_new_Vollmachtsspiegel(starttime, period)
            Case "Edikte"
                Task_new_Edikte(starttime, period)
            Case "Databox Manager"
                Task_new_Databox(starttime, period)
            Case "Autoverbuchen"
                Task_new_FinOn_Autoverbuchen(starttime, period)
            Case "Databox p.a."
                Task_new_Databox_pa(starttime, period)
            Case "Ghost Status"
                Task_new_GhostStatus(starttime, period)
            Case "Protokolle"
                Task_new_Protokolle(starttime, period)
            Case "Ergänzungsersuchen"
                Task_new_Ergaenzungsersuchen(starttime, period)
            Case "Databox Zeitraum gelesen"
                ' Equal dates pass; only a from date later than the to date is rejected, and in
                ' that case nothing is queued.
                If zrab.Value > zrbis.Value Then
                    MsgBox("Zeitraum VON muss kleiner als BIS sein!", MsgBoxStyle.Critical, "Warnung")
                    Exit Sub
                End If
                ' Both dates are written as ddMMyyyy with day and month zero-padded, then joined
                ' to the command name with semicolons as command;from;to.
                Dim zrabis = Format(zrab.Value, "ddMMyyyy")
                Dim zrbiss = Format(zrbis.Value, "ddMMyyyy")
                ' The array is the task-list row: status, period, start time, description and
                ' message.
                add2TaskList({"warten", period, starttime, "Databox Zeitraum gelesen abfragen", "zur Taskliste hinzugefügt"}, "start_finon_databox" & ";" & zrabis & ";" & zrbiss, False, 0, False, False)
            Case "Databox p.a. Zeitraum gelesen"
                If zrab.Value > zrbis.Value Then
                    MsgBox("Zeitraum VON muss kleiner als BIS sein!", MsgBoxStyle.Critical, "Warnung")
                    Exit Sub
                End If
                Dim zrabis = Format(zrab.Value, "ddMMyyyy")
                Dim zrbiss = Format(zrbis.Value, "ddMMyyyy")
                add2TaskList({"warten", period, starttime, "Databox p.a. Zeitraum gelesen abfragen", "zur Taskliste hinzugefügt"}, "start_finon_databox_pa" & ";" & zrabis & ";" & zrbiss, False, 0, False, False)
            Case "Databox BINFO Zeitraum gelesen"
                If zrab.Value > zrbis.Value Then
                    MsgBox("Zeitraum VON muss kleiner als BIS sein!", MsgBoxStyle.Critical, "Warnung")
                    Exit Sub
                End If
                Dim zrabis = Format(zrab.Value, "ddMMyyyy")
                Dim zrbiss = Format(zrbis.Value, "ddMMyyyy")
                add2TaskList({"warten", period, starttime, "Databox BINFO Zeitraum gelesen abfragen", "zur Taskliste hinzugefügt"}, "start_finon_databox_binfo" & ";" & zrabis & ";" & zrbiss, False, 0, False, False)
            Case "Zahlungspläne"
                add2TaskList({"warten", period, starttime, "Zahlungspläne", "zur Taskliste hinzugefügt"}, "start_finon_zahlungsplanauto", False, 0, False, False)
            Case "Lohnabgaben"
                add2TaskList({"warten", period, starttime, "Lohnabgaben", "zur Taskliste hinzugefügt"}, "start_finon_lohnabgaben", False, 0, False, False)
            Case "Logdaten"
                add2TaskList({"warten", period, starttime, "Logdaten", "zur Taskliste hinzugefügt"}, "start_finon_logdaten", False, 0, False, False)
        End Select
    End Sub

    Private Sub RadioButton5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton5.Click
        wiederholung.Tag = 5000
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Runs on each tick so that the picker never shows a past start time while the form stays
        ' open.
        If dtstart.Value < Now() Then dtstart.Value = Now()
    End Sub

    Private Sub task_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles task.SelectedIndexChanged
        ' The condition is true only for indexes 9, 10 and 11, the three range-based entries, so
        ' the date controls are usable only for those tasks.
        If task.SelectedIndex > 8 And task.SelectedIndex < 12 Then
            Zeitraum.Enabled = True
        Else
            Zeitraum.Enabled = False
        End If


    End Sub
End Class
