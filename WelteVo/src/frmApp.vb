''' <summary>
''' Main window: an MDI host whose menu opens every list and form. Load starts the program (system
''' key, database, settings, SOAP client); a timer shows new error messages and the tax account of a
''' finished query (taskID).
''' </summary>
Public Class frmApp
    ' The system key, encrypted with GHCrypt99.crypt99 for the assembly name WelteVo.
    Const ENCRYPTED_SYSTEM_KEY As String = "7CF0E5E21373F3B0D113086172034A3A12"
    ''' <summary>
    ''' Highest errors id already signalled. Starting at 0 means the first tick that finds any error
    ''' row shows the icon.
    ''' </summary>
    Private lastErrorID As Long = 0

    Private Sub frmApp_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' When startApp fails, the reason has usually been logged, so the message points to the
        ' log and the main window closes before the timer is started.
        If Not startApp() Then
            MsgBox("Start fehlgeschlagen, siehe Logdatei!", MsgBoxStyle.Critical, Text)
            Close()
            Exit Sub
        End If
        ' The timer is enabled only after a successful start, so checkErrors never runs without an
        ' open dbGHOST.
        pollTimer.Enabled = True
    End Sub

    Private Function startApp() As Boolean
        Try
            ' This must come first, because helpers such as encrypt19 in basix read
            ' system_crypt_key.
            system_crypt_key = crypt.decrypt99(ENCRYPTED_SYSTEM_KEY, My.Application.Info.AssemblyName, True)
            dbGHOST = New sqlApp
            ' A failed connection returns False without its own log entry, and frmApp_Load then
            ' reports the failure.
            If Not dbGHOST.connectSQLL() Then Return False
            ' The task helpers of the service (add2TaskList) write through its own sqlApp.
            GHFX.dbGHOST = New ZenvaTor.sqlApp
            GHFX.dbGHOST.initDB()
            ' Val turns a non-numeric stored value into 0 rather than throwing.
            sys_message_port = Val(setting("sys_message_port", "1334", "Port für den internen Ghost Datenaustausch"))
            sys_export_delim = setting("sys_export_delim", ";", "Export Trennzeichen [,;TAB]")
            sys_errorshowtop = Val(setting("sys_errorshowtop", "25", "Anzahl der letzten Fehlermeldungen die angezeigt werden."))
            dok_basispfad = getPath(setting("zu_Dokumente_Basispfad", getAppPath(), "Basispfad für Dokumente"))
        Catch ex As Exception
            doLog("Start: " & ex.Message, False)
            Return False
        End Try
        ' The SOAP client is outside the first Try: if getVersion fails, only SOAP features are
        ' disabled and the start still succeeds.
        GHOST = New PelnoLia.PelnoLiaSvc
        Try
            doLog("GHOST SOAP-Dienst " & GHOST.getVersion(), False)
            soap_enabled = True
        Catch ex As Exception
            doLog("GHOST SOAP-Dienst nicht verfügbar: " & ex.Message, False)
            soap_enabled = False
        End Try
        Return True
    End Function

    ' getSetting stores a missing key with its default and returns "" for it.
    Private Function setting(ByVal key As String, ByVal def As String, ByVal info As String) As String
        Dim v As String = dbGHOST.getSetting(key, def, False, "s", info)
        ' A stored empty value is treated the same as a missing key and falls back to the default.
        If v = "" Then v = def
        Return v
    End Function

    Private Sub pollTimer_Tick(sender As Object, e As EventArgs) Handles pollTimer.Tick
        ' The timer is stopped while a tick runs, so a slow query or an open message box cannot
        ' start a second tick. Exceptions are caught, so the timer is always re-enabled.
        pollTimer.Enabled = False
        Try
            checkErrors()
            ' The task is polled only while a query is pending and the SOAP service answered at
            ' start.
            If taskID <> 0 And soap_enabled Then checkTask()
        Catch ex As Exception
            doLog(ex.Message, False)
        End Try
        pollTimer.Enabled = True
    End Sub

    ' A row in errors newer than the last one seen shows errorIcon; showError hides it.
    Sub checkErrors()
        Dim cmd = dbGHOST.sqlBMDGHOST.CreateCommand
        ' Rows whose source is FinOnTaskCount never raise the icon.
        cmd.CommandText = "select max(id) from errors where(source<>'FinOnTaskCount');"
        Dim r = cmd.ExecuteReader
        ' AndAlso stops on an empty table, where max(id) is DBNull. With lastErrorID 0 and max 57,
        ' the icon shows and 57 is kept, so the next tick sees nothing new until a row above 57
        ' appears.
        If r.Read AndAlso Not IsDBNull(r(0)) AndAlso r(0) > lastErrorID Then
            lastErrorID = r(0)
            errorIcon.Visible = True
        End If
        r.Close()
    End Sub

    ' Once the query task has finished, its bookings are shown; the tax number is field 3 of its fx
    ' (start_finon_abfrage;von;bis;FAStNr).
    Sub checkTask()
        Dim st = GHOST.getTaskState(taskID)
        If st.State = PelnoLia.TaskStates.TaskFinished Then
            Dim id = taskID
            ' taskID is cleared before the lookup and display, so an exception there does not make
            ' every later tick repeat them.
            taskID = 0
            Dim cmd = dbGHOST.sqlBMDGHOST.CreateCommand
            cmd.CommandText = "select fx from tasks where(taskid=?);"
            ' OleDb binds parameters by position, so the single "?" takes the task id.
            cmd.Parameters.AddWithValue("?", id.ToString)
            Dim r = cmd.ExecuteReader
            Dim fx = If(r.Read, r(0).ToString, "")
            r.Close()
            ' Padding with ";;;" guarantees an index 3. "start_finon_abfrage;a;b;X" gives "X", and
            ' a bare "start_finon_abfrage" or a missing row gives "".
            showAbgabekonto(GHOST.getAbgabenkonto(id), (fx & ";;;").Split(";"c)(3))
        ElseIf st.State = PelnoLia.TaskStates.TaskError Then
            ' A failed task also ends polling, and its error code is shown once.
            taskID = 0
            MsgBox("Abfrage fehlgeschlagen (" & st.ErrorCode.ToString & ")!", MsgBoxStyle.Critical, "Abgabenkonto")
        End If
    End Sub

    Private Sub mnuVMSpiegelSoap_Click(sender As Object, e As EventArgs) Handles mnuVMSpiegelSoap.Click
        If soap_enabled Then
            ' Without a SOAP connection at start, this menu item only reports the service as
            ' unavailable.
            showVMSpiegelSoap(GHOST.getVMSpiegel(0L))
        Else
            MsgBox("GHOST SOAP-Dienst nicht verfügbar!", MsgBoxStyle.Critical, "Vollmachtsspiegel")
        End If
    End Sub

    Private Sub mnuVMSpiegel_Click(sender As Object, e As EventArgs) Handles mnuVMSpiegel.Click
        showVMSpiegel()
    End Sub

    Private Sub mnuFC_Click(sender As Object, e As EventArgs) Handles mnuFC.Click
        showFC()
    End Sub

    Private Sub mnuEdikte_Click(sender As Object, e As EventArgs) Handles mnuEdikte.Click
        showEdikte()
    End Sub

    Private Sub mnuSVSMonat_Click(sender As Object, e As EventArgs) Handles mnuSVSMonat.Click
        showSVSQuartalscount()
    End Sub

    Private Sub mnuSVSDok_Click(sender As Object, e As EventArgs) Handles mnuSVSDok.Click
        showSVSDokumente("")
    End Sub

    Private Sub mnuSVSProt_Click(sender As Object, e As EventArgs) Handles mnuSVSProt.Click
        showSVSProtokoll()
    End Sub

    ''' <summary>
    ''' The error icon shares this handler with the menu item.
    ''' </summary>
    Private Sub mnuError_Click(sender As Object, e As EventArgs) Handles mnuError.Click, errorIcon.Click
        showError()
    End Sub

    Private Sub mnuTasklist_Click(sender As Object, e As EventArgs) Handles mnuTasklist.Click
        ' Each of these menu items passes a form to showMDI, which makes it a child of this window
        ' and activates it.
        showMDI(frmTasklist, True)
    End Sub

    Private Sub mnuTaskDel_Click(sender As Object, e As EventArgs) Handles mnuTaskDel.Click
        showMDI(frmTaskDel, True)
    End Sub

    Private Sub mnuNewTask_Click(sender As Object, e As EventArgs) Handles mnuNewTask.Click
        showMDI(frmNewTask, True)
    End Sub

    Private Sub mnuSettings_Click(sender As Object, e As EventArgs) Handles mnuSettings.Click
        showMDI(frmSettings, True)
    End Sub

    Private Sub mnuMitteilungen_Click(sender As Object, e As EventArgs) Handles mnuMitteilungen.Click
        showMDI(Mitteilungen, True)
    End Sub

    Private Sub mnuFOAT_Click(sender As Object, e As EventArgs) Handles mnuFOAT.Click
        showMDI(frmFOAT, True)
    End Sub

    Private Sub mnuVerrechnungskonten_Click(sender As Object, e As EventArgs) Handles mnuVerrechnungskonten.Click
        showMDI(frmFinOnVerrechnungskonten, True)
    End Sub

    Private Sub mnuAbgabekonteninfo_Click(sender As Object, e As EventArgs) Handles mnuAbgabekonteninfo.Click
        showMDI(frmgesperrteAbgabekonten, True)
    End Sub

    Private Sub mnuAVBReset_Click(sender As Object, e As EventArgs) Handles mnuAVBReset.Click
        showMDI(AVBReset, True)
    End Sub

    Private Sub mnuLFS_Click(sender As Object, e As EventArgs) Handles mnuLFS.Click
        showMDI(LFS, True)
    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As EventArgs) Handles mnuAbout.Click
        ' The about form is opened as an MDI child like the other forms.
        showMDI(about, True)
    End Sub
End Class
