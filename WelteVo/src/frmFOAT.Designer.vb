<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmFOAT
  Inherits System.Windows.Forms.Form

  'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
  <System.Diagnostics.DebuggerNonUserCode()>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso components IsNot Nothing Then
      components.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub

  'Wird vom Windows Form-Designer benötigt.
  Private components As System.ComponentModel.IContainer

  'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
  'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
  'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Me.lv = New System.Windows.Forms.ListView()
    Me.cm1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
    Me.EintragEntfernenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
    Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
    Me.PinWS = New System.Windows.Forms.TextBox()
    Me.Label5 = New System.Windows.Forms.Label()
    Me.BenutzerWS = New System.Windows.Forms.TextBox()
    Me.Label6 = New System.Windows.Forms.Label()
    Me.Pin = New System.Windows.Forms.TextBox()
    Me.Label4 = New System.Windows.Forms.Label()
    Me.Benutzer = New System.Windows.Forms.TextBox()
    Me.Label3 = New System.Windows.Forms.Label()
    Me.Teilnehmer = New System.Windows.Forms.TextBox()
    Me.Label2 = New System.Windows.Forms.Label()
    Me.FirmenNr = New System.Windows.Forms.TextBox()
    Me.Label1 = New System.Windows.Forms.Label()
    Me.addLogin = New System.Windows.Forms.Button()
    Me.cm1.SuspendLayout()
    CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SplitContainer1.Panel1.SuspendLayout()
    Me.SplitContainer1.Panel2.SuspendLayout()
    Me.SplitContainer1.SuspendLayout()
    Me.SuspendLayout()
    '
    'lv
    '
    Me.lv.AllowColumnReorder = True
    Me.lv.BackColor = System.Drawing.SystemColors.Info
    Me.lv.ContextMenuStrip = Me.cm1
    Me.lv.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lv.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lv.FullRowSelect = True
    Me.lv.GridLines = True
    Me.lv.LabelWrap = False
    Me.lv.Location = New System.Drawing.Point(0, 0)
    Me.lv.Name = "lv"
    Me.lv.Size = New System.Drawing.Size(529, 364)
    Me.lv.TabIndex = 3
    Me.lv.UseCompatibleStateImageBehavior = False
    Me.lv.View = System.Windows.Forms.View.Details
    '
    'cm1
    '
    Me.cm1.ImageScalingSize = New System.Drawing.Size(20, 20)
    Me.cm1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EintragEntfernenToolStripMenuItem})
    Me.cm1.Name = "ContextMenuStrip1"
    Me.cm1.Size = New System.Drawing.Size(193, 28)
    '
    'EintragEntfernenToolStripMenuItem
    '
    Me.EintragEntfernenToolStripMenuItem.Name = "EintragEntfernenToolStripMenuItem"
    Me.EintragEntfernenToolStripMenuItem.Size = New System.Drawing.Size(192, 24)
    Me.EintragEntfernenToolStripMenuItem.Text = "Eintrag entfernen"
    '
    'SplitContainer1
    '
    Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
    Me.SplitContainer1.Name = "SplitContainer1"
    Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
    '
    'SplitContainer1.Panel1
    '
    Me.SplitContainer1.Panel1.Controls.Add(Me.PinWS)
    Me.SplitContainer1.Panel1.Controls.Add(Me.Label5)
    Me.SplitContainer1.Panel1.Controls.Add(Me.BenutzerWS)
    Me.SplitContainer1.Panel1.Controls.Add(Me.Label6)
    Me.SplitContainer1.Panel1.Controls.Add(Me.Pin)
    Me.SplitContainer1.Panel1.Controls.Add(Me.Label4)
    Me.SplitContainer1.Panel1.Controls.Add(Me.Benutzer)
    Me.SplitContainer1.Panel1.Controls.Add(Me.Label3)
    Me.SplitContainer1.Panel1.Controls.Add(Me.Teilnehmer)
    Me.SplitContainer1.Panel1.Controls.Add(Me.Label2)
    Me.SplitContainer1.Panel1.Controls.Add(Me.FirmenNr)
    Me.SplitContainer1.Panel1.Controls.Add(Me.Label1)
    Me.SplitContainer1.Panel1.Controls.Add(Me.addLogin)
    '
    'SplitContainer1.Panel2
    '
    Me.SplitContainer1.Panel2.Controls.Add(Me.lv)
    Me.SplitContainer1.Size = New System.Drawing.Size(529, 478)
    Me.SplitContainer1.SplitterDistance = 110
    Me.SplitContainer1.TabIndex = 4
    '
    'PinWS
    '
    Me.PinWS.Location = New System.Drawing.Point(388, 79)
    Me.PinWS.Name = "PinWS"
    Me.PinWS.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
    Me.PinWS.Size = New System.Drawing.Size(117, 23)
    Me.PinWS.TabIndex = 12
    '
    'Label5
    '
    Me.Label5.AutoSize = True
    Me.Label5.Location = New System.Drawing.Point(388, 60)
    Me.Label5.Name = "Label5"
    Me.Label5.Size = New System.Drawing.Size(55, 16)
    Me.Label5.TabIndex = 11
    Me.Label5.Text = "PIN WS"
    '
    'BenutzerWS
    '
    Me.BenutzerWS.Location = New System.Drawing.Point(265, 79)
    Me.BenutzerWS.Name = "BenutzerWS"
    Me.BenutzerWS.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
    Me.BenutzerWS.Size = New System.Drawing.Size(117, 23)
    Me.BenutzerWS.TabIndex = 10
    '
    'Label6
    '
    Me.Label6.AutoSize = True
    Me.Label6.Location = New System.Drawing.Point(265, 60)
    Me.Label6.Name = "Label6"
    Me.Label6.Size = New System.Drawing.Size(90, 16)
    Me.Label6.TabIndex = 9
    Me.Label6.Text = "Benutzer WS"
    '
    'Pin
    '
    Me.Pin.Location = New System.Drawing.Point(388, 28)
    Me.Pin.Name = "Pin"
    Me.Pin.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
    Me.Pin.Size = New System.Drawing.Size(117, 23)
    Me.Pin.TabIndex = 8
    '
    'Label4
    '
    Me.Label4.AutoSize = True
    Me.Label4.Location = New System.Drawing.Point(388, 9)
    Me.Label4.Name = "Label4"
    Me.Label4.Size = New System.Drawing.Size(29, 16)
    Me.Label4.TabIndex = 7
    Me.Label4.Text = "PIN"
    '
    'Benutzer
    '
    Me.Benutzer.Location = New System.Drawing.Point(265, 28)
    Me.Benutzer.Name = "Benutzer"
    Me.Benutzer.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
    Me.Benutzer.Size = New System.Drawing.Size(117, 23)
    Me.Benutzer.TabIndex = 6
    '
    'Label3
    '
    Me.Label3.AutoSize = True
    Me.Label3.Location = New System.Drawing.Point(265, 9)
    Me.Label3.Name = "Label3"
    Me.Label3.Size = New System.Drawing.Size(64, 16)
    Me.Label3.TabIndex = 5
    Me.Label3.Text = "Benutzer"
    '
    'Teilnehmer
    '
    Me.Teilnehmer.Location = New System.Drawing.Point(139, 28)
    Me.Teilnehmer.Name = "Teilnehmer"
    Me.Teilnehmer.Size = New System.Drawing.Size(117, 23)
    Me.Teilnehmer.TabIndex = 4
    '
    'Label2
    '
    Me.Label2.AutoSize = True
    Me.Label2.Location = New System.Drawing.Point(139, 9)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(77, 16)
    Me.Label2.TabIndex = 3
    Me.Label2.Text = "Teilnehmer"
    '
    'FirmenNr
    '
    Me.FirmenNr.Location = New System.Drawing.Point(12, 28)
    Me.FirmenNr.Name = "FirmenNr"
    Me.FirmenNr.Size = New System.Drawing.Size(117, 23)
    Me.FirmenNr.TabIndex = 2
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.Location = New System.Drawing.Point(12, 9)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(66, 16)
    Me.Label1.TabIndex = 1
    Me.Label1.Text = "FirmenNr"
    '
    'addLogin
    '
    Me.addLogin.Location = New System.Drawing.Point(12, 78)
    Me.addLogin.Name = "addLogin"
    Me.addLogin.Size = New System.Drawing.Size(247, 24)
    Me.addLogin.TabIndex = 0
    Me.addLogin.Text = "Eintrag hinzufügen"
    Me.addLogin.UseVisualStyleBackColor = True
    '
    'frmFOAT
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(529, 478)
    Me.Controls.Add(Me.SplitContainer1)
    Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Name = "frmFOAT"
    Me.ShowIcon = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "FinOn AutoTask Zugänge"
    Me.cm1.ResumeLayout(False)
    Me.SplitContainer1.Panel1.ResumeLayout(False)
    Me.SplitContainer1.Panel1.PerformLayout()
    Me.SplitContainer1.Panel2.ResumeLayout(False)
    CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
    Me.SplitContainer1.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents lv As ListView
  Friend WithEvents cm1 As ContextMenuStrip
  Friend WithEvents cm_delTask As ToolStripMenuItem
  Friend WithEvents SplitContainer1 As SplitContainer
  Friend WithEvents PinWS As TextBox
  Friend WithEvents Label5 As Label
  Friend WithEvents BenutzerWS As TextBox
  Friend WithEvents Label6 As Label
  Friend WithEvents Pin As TextBox
  Friend WithEvents Label4 As Label
  Friend WithEvents Benutzer As TextBox
  Friend WithEvents Label3 As Label
  Friend WithEvents Teilnehmer As TextBox
  Friend WithEvents Label2 As Label
  Friend WithEvents FirmenNr As TextBox
  Friend WithEvents Label1 As Label
  Friend WithEvents addLogin As Button
  Friend WithEvents EintragEntfernenToolStripMenuItem As ToolStripMenuItem

End Class
