' Task_new_* for the kinds the admin program (WelteVo frmNewTask) schedules, beside Task_new_Vollmachtsspiegel
' (TaskFX.DataboxPASteuerakt.vb); each fx is one the dispatcher in appFX.vb runs.
Partial Module TaskFX
    ''' <summary>
    ''' Each of these subs queues one task with the first field "warten" and passes the caller's wdh
    ''' and sz through unchanged, so only the display name and the fx string differ between them.
    ''' </summary>
    Public Sub Task_new_Firmencompass(ByVal sz As Date, ByVal wdh As Integer)
        add2TaskList({"warten", wdh, sz, "Firmencompass abgleichen", "zur Taskliste hinzugefügt"}, "start_firmencompass")
    End Sub
    Public Sub Task_new_Edikte(ByVal sz As Date, ByVal wdh As Integer)
        add2TaskList({"warten", wdh, sz, "Edikte abfragen", "zur Taskliste hinzugefügt"}, "start_edikte")
    End Sub
    Public Sub Task_new_Databox(ByVal sz As Date, ByVal wdh As Integer)
        add2TaskList({"warten", wdh, sz, "Databox abfragen", "zur Taskliste hinzugefügt"}, "start_finon_databox")
    End Sub
    Public Sub Task_new_FinOn_Autoverbuchen(ByVal sz As Date, ByVal wdh As Integer)
        add2TaskList({"warten", wdh, sz, "FinOn Autoverbuchen", "zur Taskliste hinzugefügt"}, "start_finon_autoverbuchen")
    End Sub
    ''' <summary>
    ''' The fx "start_finon_databox_pa" does not begin with "start_finon_dbxpastakt", so getTaskList
    ''' neither sorts these tasks last under priosort nor lists them among the old unsuccessful
    ''' Databox p.a. tasks.
    ''' </summary>
    Public Sub Task_new_Databox_pa(ByVal sz As Date, ByVal wdh As Integer)
        add2TaskList({"warten", wdh, sz, "Databox p.a. abfragen", "zur Taskliste hinzugefügt"}, "start_finon_databox_pa")
    End Sub
    Public Sub Task_new_GhostStatus(ByVal sz As Date, ByVal wdh As Integer)
        add2TaskList({"warten", wdh, sz, "Ghost Status", "zur Taskliste hinzugefügt"}, "start_ghoststatus")
    End Sub
    Public Sub Task_new_Protokolle(ByVal sz As Date, ByVal wdh As Integer)
        add2TaskList({"warten", wdh, sz, "Protokolle abfragen", "zur Taskliste hinzugefügt"}, "start_protokolle")
    End Sub
    Public Sub Task_new_Ergaenzungsersuchen(ByVal sz As Date, ByVal wdh As Integer)
        add2TaskList({"warten", wdh, sz, "Ergänzungsersuchen abfragen", "zur Taskliste hinzugefügt"}, "start_finon_ergaenzungsersuchen")
    End Sub
End Module
