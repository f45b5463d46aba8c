<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSettings
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(frmSettings))
        TabPage2 = New TabPage()
        lv = New ListView()
        tc = New TabControl()
        Search = New ContextMenuStrip(components)
        ToolStripMenuItem1 = New ToolStripMenuItem()
        EintragÄndernToolStripMenuItem = New ToolStripMenuItem()
        GlobaleSucheToolStripMenuItem = New ToolStripMenuItem()
        ZurückToolStripMenuItem = New ToolStripMenuItem()
        ImageList = New ImageList(components)
        TabPage2.SuspendLayout()
        tc.SuspendLayout()
        Search.SuspendLayout()
        SuspendLayout()
        ' 
        ' TabPage2
        ' 
        TabPage2.Controls.Add(lv)
        TabPage2.Location = New Point(4, 25)
        TabPage2.Name = "TabPage2"
        TabPage2.Padding = New Padding(3)
        TabPage2.Size = New Size(590, 327)
        TabPage2.TabIndex = 1
        TabPage2.Text = "TabPage2"
        TabPage2.UseVisualStyleBackColor = True
        ' 
        ' lv
        ' 
        lv.BackColor = SystemColors.Window
        lv.Dock = DockStyle.Fill
        lv.Font = New Font("Arial", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lv.FullRowSelect = True
        lv.GridLines = True
        lv.HeaderStyle = ColumnHeaderStyle.Nonclickable
        lv.LabelWrap = False
        lv.Location = New Point(3, 3)
        lv.MultiSelect = False
        lv.Name = "lv"
        lv.Size = New Size(584, 321)
        lv.TabIndex = 2
        lv.UseCompatibleStateImageBehavior = False
        lv.View = View.Details
        ' 
        ' tc
        ' 
        tc.Controls.Add(TabPage2)
        tc.Dock = DockStyle.Fill
        tc.Location = New Point(0, 0)
        tc.Name = "tc"
        tc.SelectedIndex = 0
        tc.Size = New Size(598, 356)
        tc.TabIndex = 1
        ' 
        ' Search
        ' 
        Search.ImageScalingSize = New Size(20, 20)
        Search.Items.AddRange(New ToolStripItem() {ToolStripMenuItem1, EintragÄndernToolStripMenuItem, GlobaleSucheToolStripMenuItem, ZurückToolStripMenuItem})
        Search.Name = "Search"
        Search.Size = New Size(176, 100)
        ' 
        ' ToolStripMenuItem1
        ' 
        ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        ToolStripMenuItem1.Size = New Size(175, 24)
        ToolStripMenuItem1.Text = "Suchen"
        ' 
        ' EintragÄndernToolStripMenuItem
        ' 
        EintragÄndernToolStripMenuItem.Name = "EintragÄndernToolStripMenuItem"
        EintragÄndernToolStripMenuItem.Size = New Size(175, 24)
        EintragÄndernToolStripMenuItem.Text = "Eintrag ändern"
        ' 
        ' GlobaleSucheToolStripMenuItem
        ' 
        GlobaleSucheToolStripMenuItem.Name = "GlobaleSucheToolStripMenuItem"
        GlobaleSucheToolStripMenuItem.Size = New Size(175, 24)
        GlobaleSucheToolStripMenuItem.Text = "Globale Suche"
        ' 
        ' ZurückToolStripMenuItem
        ' 
        ZurückToolStripMenuItem.Name = "ZurückToolStripMenuItem"
        ZurückToolStripMenuItem.Size = New Size(175, 24)
        ZurückToolStripMenuItem.Text = "Zurück"
        ' 
        ' ImageList
        ' 
        ImageList.ImageStream = CType(resources.GetObject("ImageList.ImageStream"), ImageListStreamer)
        ImageList.TransparentColor = Color.Transparent
        ImageList.Images.SetKeyName(0, "desc")
        ImageList.Images.SetKeyName(1, "asc")
        ImageList.Images.SetKeyName(2, "filter")
        ImageList.Images.SetKeyName(3, "setting")
        ImageList.Images.SetKeyName(4, "pin")
        ' 
        ' frmSettings
        ' 
        AutoScaleDimensions = New SizeF(8F, 16F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(598, 356)
        Controls.Add(tc)
        Font = New Font("Arial", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Name = "frmSettings"
        ShowIcon = False
        SizeGripStyle = SizeGripStyle.Hide
        StartPosition = FormStartPosition.CenterParent
        Text = "Einstellungen"
        TabPage2.ResumeLayout(False)
        tc.ResumeLayout(False)
        Search.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents lv As ListView
    Friend WithEvents tc As TabControl
    Friend WithEvents Search As ContextMenuStrip
    Friend WithEvents ToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ImageList As ImageList
    Friend WithEvents EintragÄndernToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GlobaleSucheToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ZurückToolStripMenuItem As ToolStripMenuItem

End Class
