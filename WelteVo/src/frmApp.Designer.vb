<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmApp
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.mnuAnsicht = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVMSpiegelSoap = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVMSpiegel = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFC = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEdikte = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSVSMonat = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSVSDok = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSVSProt = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuError = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTasks = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTasklist = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTaskDel = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNewTask = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEinst = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMitteilungen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFOAT = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVerrechnungskonten = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAbgabekonteninfo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAVBReset = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHilfe = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLFS = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.errorIcon = New System.Windows.Forms.ToolStripMenuItem()
        Me.pollTimer = New System.Windows.Forms.Timer(Me.components)
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAnsicht, Me.mnuTasks, Me.mnuEinst, Me.mnuHilfe, Me.errorIcon})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1008, 24)
        Me.MenuStrip1.TabIndex = 0
        '
        'mnuAnsicht
        '
        Me.mnuAnsicht.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuVMSpiegelSoap, Me.mnuVMSpiegel, Me.mnuFC, Me.mnuEdikte, Me.mnuSVSMonat, Me.mnuSVSDok, Me.mnuSVSProt, Me.mnuError})
        Me.mnuAnsicht.Name = "mnuAnsicht"
        Me.mnuAnsicht.Text = "&Ansicht"
        '
        'mnuVMSpiegelSoap
        '
        Me.mnuVMSpiegelSoap.Name = "mnuVMSpiegelSoap"
        Me.mnuVMSpiegelSoap.Text = "&Vollmachtsspiegel"
        '
        'mnuVMSpiegel
        '
        Me.mnuVMSpiegel.Name = "mnuVMSpiegel"
        Me.mnuVMSpiegel.Text = "Vollmachtsspiegel (&Datenbank)"
        '
        'mnuFC
        '
        Me.mnuFC.Name = "mnuFC"
        Me.mnuFC.Text = "&Firmencompass"
        '
        'mnuEdikte
        '
        Me.mnuEdikte.Name = "mnuEdikte"
        Me.mnuEdikte.Text = "&Edikte"
        '
        'mnuSVSMonat
        '
        Me.mnuSVSMonat.Name = "mnuSVSMonat"
        Me.mnuSVSMonat.Text = "SVS-Cockpit &Monatsübersicht"
        '
        'mnuSVSDok
        '
        Me.mnuSVSDok.Name = "mnuSVSDok"
        Me.mnuSVSDok.Text = "SVS-Cockpit &Dokumente"
        '
        'mnuSVSProt
        '
        Me.mnuSVSProt.Name = "mnuSVSProt"
        Me.mnuSVSProt.Text = "SVS-Cockpit &Abfrageprotokoll"
        '
        'mnuError
        '
        Me.mnuError.Name = "mnuError"
        Me.mnuError.Text = "Fehler&meldungen"
        '
        'mnuTasks
        '
        Me.mnuTasks.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTasklist, Me.mnuTaskDel, Me.mnuNewTask})
        Me.mnuTasks.Name = "mnuTasks"
        Me.mnuTasks.Text = "&Tasks"
        '
        'mnuTasklist
        '
        Me.mnuTasklist.Name = "mnuTasklist"
        Me.mnuTasklist.Text = "&Taskliste"
        '
        'mnuTaskDel
        '
        Me.mnuTaskDel.Name = "mnuTaskDel"
        Me.mnuTaskDel.Text = "&Gelöschte Tasks"
        '
        'mnuNewTask
        '
        Me.mnuNewTask.Name = "mnuNewTask"
        Me.mnuNewTask.Text = "&Neuer Task"
        '
        'mnuEinst
        '
        Me.mnuEinst.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSettings, Me.mnuMitteilungen, Me.mnuFOAT, Me.mnuVerrechnungskonten, Me.mnuAbgabekonteninfo, Me.mnuAVBReset})
        Me.mnuEinst.Name = "mnuEinst"
        Me.mnuEinst.Text = "&Einstellungen"
        '
        'mnuSettings
        '
        Me.mnuSettings.Name = "mnuSettings"
        Me.mnuSettings.Text = "&Einstellungen"
        '
        'mnuMitteilungen
        '
        Me.mnuMitteilungen.Name = "mnuMitteilungen"
        Me.mnuMitteilungen.Text = "Databox &Mitteilungen"
        '
        'mnuFOAT
        '
        Me.mnuFOAT.Name = "mnuFOAT"
        Me.mnuFOAT.Text = "FinOn &AutoTask Zugänge"
        '
        'mnuVerrechnungskonten
        '
        Me.mnuVerrechnungskonten.Name = "mnuVerrechnungskonten"
        Me.mnuVerrechnungskonten.Text = "&Verrechnungskonten für Automatikbuchungen"
        '
        'mnuAbgabekonteninfo
        '
        Me.mnuAbgabekonteninfo.Name = "mnuAbgabekonteninfo"
        Me.mnuAbgabekonteninfo.Text = "Abgabekonten&info"
        '
        'mnuAVBReset
        '
        Me.mnuAVBReset.Name = "mnuAVBReset"
        Me.mnuAVBReset.Text = "Autoverbuchen &Startdatum zurücksetzen"
        '
        'mnuHilfe
        '
        Me.mnuHilfe.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLFS, Me.mnuAbout})
        Me.mnuHilfe.Name = "mnuHilfe"
        Me.mnuHilfe.Text = "&Hilfe"
        '
        'mnuLFS
        '
        Me.mnuLFS.Name = "mnuLFS"
        Me.mnuLFS.Text = "&Logdateien senden"
        '
        'mnuAbout
        '
        Me.mnuAbout.Name = "mnuAbout"
        Me.mnuAbout.Text = "Ü&ber"
        '
        'errorIcon
        '
        Me.errorIcon.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.errorIcon.ForeColor = System.Drawing.Color.Red
        Me.errorIcon.Name = "errorIcon"
        Me.errorIcon.Text = "Neue Fehlermeldungen!"
        Me.errorIcon.ToolTipText = "Fehlermeldungen anzeigen"
        Me.errorIcon.Visible = False
        '
        'pollTimer
        '
        Me.pollTimer.Interval = 3000
        '
        'frmApp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1008, 681)
        Me.Controls.Add(Me.MenuStrip1)
        Me.IsMdiContainer = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmApp"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "VALNENEXGhost Admin"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuAnsicht As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVMSpiegelSoap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVMSpiegel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFC As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEdikte As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSVSMonat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSVSDok As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSVSProt As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuError As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTasks As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTasklist As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTaskDel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNewTask As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEinst As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMitteilungen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFOAT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVerrechnungskonten As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAbgabekonteninfo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAVBReset As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHilfe As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLFS As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents errorIcon As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pollTimer As System.Windows.Forms.Timer
End Class
