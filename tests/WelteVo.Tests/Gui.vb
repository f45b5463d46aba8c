Imports System.IO
Imports System.Linq
Imports System.Threading
Imports System.Windows.Forms

' The admin program, started once on a UI thread of its own on a database made from the shipped schema
' (in the program folder, where it looks for it), with the web service served from the web root Soap/ beside it as
' the service serves it. Its message and input boxes are answered with Answer/Input. As WelteVoTests' class fixture it
' ends the program's UI thread and the web server when their tests end, so that no UI thread runs at the process's exit.
Public Class Gui
    Implements IDisposable
    ''' <summary>
    ''' The test bin is also the program folder where frmApp looks for bmdghost.gdb, so the database
    ''' is made here and not in a temp folder.
    ''' </summary>
    Public Shared ReadOnly Dir As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared App As WelteVo.frmApp
    ''' <summary>
    ''' Answer is set as the DialogResult of each message box; tests that need Yes set it and put OK
    ''' back afterwards.
    ''' </summary>
    Public Shared Answer As DialogResult = DialogResult.OK
    ''' <summary>
    ''' The text typed into every input or file dialog until a test changes it.
    ''' </summary>
    Public Shared Input As String = ""
    ''' <summary>
    ''' Each answered dialog as "title: text"; startApp's timeout message lists them, so a start-up
    ''' error box becomes visible.
    ''' </summary>
    Public Shared ReadOnly Dialogs As New List(Of String)
    ''' <summary>
    ''' ready serves both as the lock serialising Start and Dispose and as the signal set once the
    ''' main form is shown.
    ''' </summary>
    Private Shared ReadOnly ready As New ManualResetEvent(False)
    Private Shared server As Cassini.Server, uiThread As Thread

    Public Shared Sub Start()
        SyncLock ready
            ' Only the first caller starts the program; after Dispose sets App to Nothing, the
            ' next Start recreates the database and the program.
            If App Is Nothing Then startApp()
        End SyncLock
    End Sub

    Private Shared Sub startApp()
        ' The database file and its side files from an earlier run are deleted, so MakeDb builds
        ' from the schema alone.
        For Each f In Directory.GetFiles(Dir, "bmdghost.gdb*") : File.Delete(f) : Next
        ' WelteVoTests depend on these rows: tasks 1001/1002, deleted tasks 2001/2002, database
        ' version 7 for the About box and one row for each list view.
        MakeDb(Dir, "
insert into settings (ekey,entry,crypt,type,info) values('sys_smtp_port','25',0,'s','SMPT Server Port');
insert into settings (ekey,entry,crypt,type,info) values('sys_smtp_pass','',1,'s','');
insert into settings (ekey,entry,crypt,type,info) values('hide_sys_ds_edikte','02.05.2024',0,'s','');
insert into settings (ekey,entry,crypt,type,info) values('hide_sys_dbversion','7',0,'s','');
insert into tasks (taskid,repeat,start,orgstart,aufgabe,ausgabe,fx,state,taskstate,errorcode,progress,restarts) values('1001',0,'2030-01-01 10:00:00','2024-01-01 10:00:00','Task A','zur Taskliste hinzugefügt','start_update_check','warten',1,0,0,0);
insert into tasks (taskid,repeat,start,orgstart,aufgabe,ausgabe,fx,state,taskstate,errorcode,progress,restarts) values('1002',24,'2030-01-01 10:00:00','2024-01-01 10:00:00','Task B','zur Taskliste hinzugefügt','start_update_check','warten',1,0,0,0);
insert into deltasks (taskid,repeat,start,orgstart,aufgabe,ausgabe,fx,state,taskstate,errorcode,progress,restarts) values('2001',0,'2024-01-01 10:00:00','2024-01-01 10:00:00','Task alt','fertig','start_fc_reset;1','beendet',3,0,100,0);
insert into deltasks (taskid,repeat,start,orgstart,aufgabe,ausgabe,fx,state,taskstate,errorcode,progress,restarts) values('2002',0,'2024-01-02 10:00:00','2024-01-02 10:00:00','Task älter','fertig','start_fc_reset;2','beendet',3,0,100,0);
insert into settings (ekey,entry,crypt,type,info) values('sys_logdays','30',0,'s','Tage');
insert into finon_verrechnungskonten (fastnr,finanzamtskonto,gelderunterwegs,unklarezahlung) values('123456789','3530','2895','9990');
insert into finon_abgabekonteninfo (fastnr,info,konto,text) values('123456789','gesperrt','U','Text');
insert into firmencompass (fn,flag,firma) values('123456a',1,100);
insert into edikte (az,fn,pdf,dt,sname,plz,ort,strasse) values('1 S 1/24','123456a','e1.pdf','2024-05-02 00:00:00','Muster GmbH','1010','Wien','Ring 1');
insert into vollmachtsspiegel (dst,fastnr,vname,anschriftkurz,p90,saldo,saldoper,notify,firma) values('01','12 345/6789','Muster','Wien','J',-100.5,'2024-05-02 00:00:00',0,100);
insert into SVSProtokoll (dt,SVNR,NTCS_Benutzer,info) values(datetime('now','localtime'),'1234010180','adm','ok');
insert into SVSDokumente (dt,SVNR,dokdt,doktyp,dokname,filename,archived) values(datetime('now','localtime'),'1234010180','01.01.2024','BV','Vorschreibung','x.pdf',datetime('now','localtime'));
insert into errors (dt,source,description) values(datetime('now','localtime'),'Test','Fehler 1');
insert into buchungen (fastnr,butag,flag) values('123456789','2024-01-01 00:00:00','vrb');
insert into settings (ekey,entry,crypt) values('sys_soapservice_mode','db',0);")
        Dim root = Path.Combine(Dir, "Soap")
        Directory.CreateDirectory(Path.Combine(root, "bin"))
        For Each f In Directory.GetFiles(Dir)
            Dim n = Path.GetFileName(f)
            ' The web root is laid out as in an install: .asmx files and web.config in Soap/, the
            ' assemblies and ZenvaTor.exe in Soap/bin/, overwritten on each start.
            If n.EndsWith(".asmx") OrElse n = "web.config" Then File.Copy(f, Path.Combine(root, n), True)
            If n.EndsWith(".dll") OrElse n = "ZenvaTor.exe" Then File.Copy(f, Path.Combine(root, "bin", n), True)
        Next
        Dim port = FreePort()
        server = New Cassini.Server(port, "/", root)
        server.Start()
        ' The web service address is set before the form exists, so frmApp uses the local server
        ' on the free port.
        WelteVo.My.MySettings.Default("WelteVo_PelnoLia_PelnoLiaSvc") = "http://127.0.0.1:" & port & "/PelnoLiaService.asmx"
        uiThread = New Thread(AddressOf run)
        ' Windows Forms and the clipboard need an STA thread.
        uiThread.SetApartmentState(ApartmentState.STA)
        ' A background thread can't keep the test process alive if the message loop never ends.
        uiThread.IsBackground = True
        uiThread.Start()
        ' Waits up to 60 s for the form to be shown.
        If Not ready.WaitOne(60000) Then Throw New TimeoutException("frmApp did not start: " & String.Join("; ", Dialogs))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock ready
            If App Is Nothing Then Return
            ' ExitThread ends the Application.Run loop on the UI thread; the join and server stop
            ' follow, and ready is reset so a later Start waits for the new form.
            Ui(Sub() Application.ExitThread())
            uiThread.Join(30000)
            server.Stop()
            App = Nothing
            ready.Reset()
        End SyncLock
    End Sub

    Private Shared Sub run()
        ' The default frmApp instance is created on the UI thread, so its window belongs to that
        ' thread.
        Dim a = Global.WelteVo.My.MyProject.Forms.frmApp
        ' This timer ticks on the UI thread every 200 ms, even while a modal dialog runs its own
        ' loop, so blocking dialogs get answered.
        Dim t As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler t.Tick, AddressOf answerDialogs
        t.Start()
        AddHandler a.Shown, Sub()
                                ' App is set only once the form is shown, so Ui can Invoke on a
                                ' window that exists.
                                App = a
                                ready.Set()
                            End Sub
        Application.Run(a)
    End Sub

    Private Shared Sub answerDialogs(sender As Object, e As EventArgs)
        ' ToArray takes a snapshot, because answering a dialog closes it and changes OpenForms.
        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToArray()
            Dim msg = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            ' A form with a private msgbox_text field is handled as a message box: its text is
            ' recorded and it closes with Answer.
            If msg IsNot Nothing Then
                Dialogs.Add(f.Text & ": " & CStr(msg.GetValue(f)))
                f.DialogResult = Answer
            Else
                ' Otherwise the first TextBox or editable ComboBox, searched depth-first through
                ' all nested controls, receives Input.
                Dim box = all(f).FirstOrDefault(Function(c) TypeOf c Is TextBox OrElse (TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown))
                If box IsNot Nothing Then box.Text = Input
                Dialogs.Add(f.Text & ": " & Input)
                ' Clicking AcceptButton runs the dialog's own OK handling; a dialog without one is
                ' closed with OK.
                If f.AcceptButton IsNot Nothing Then f.AcceptButton.PerformClick() Else f.DialogResult = DialogResult.OK
            End If
        Next
    End Sub

    Private Shared Function all(c As Control) As IEnumerable(Of Control)
        ' Each control is followed by all its descendants, recursively.
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(all(x)))
    End Function

    ' Runs f on the UI thread.
    Public Shared Function Ui(Of T)(f As Func(Of T)) As T
        ' Invoke blocks until f has run on the UI thread and returns its result.
        Return CType(App.Invoke(f), T)
    End Function

    Public Shared Sub Ui(a As Action)
        App.Invoke(a)
    End Sub

    ' The MDI child of that name (opened by a menu entry).
    Public Shared Function Child(name As String) As Form
        ' Disposed children are skipped, so a view closed by an earlier test isn't returned;
        ' returns Nothing when none matches.
        Return Ui(Function() App.MdiChildren.FirstOrDefault(Function(f) f.Name = name AndAlso Not f.IsDisposed))
    End Function

    Public Shared Function Open(item As ToolStripMenuItem, name As String) As Form
        Ui(Sub() item.PerformClick())
        ' Because Invoke waits for the click handler, a form that the handler opens at once
        ' already exists here.
        Return Child(name)
    End Function

    Public Shared Function WaitFor(cond As Func(Of Boolean)) As Boolean
        ' Up to 100 tries, 100 ms apart (about 10 s); returns False rather than throwing.
        For i = 1 To 100
            If cond() Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function
End Class
