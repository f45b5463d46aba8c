<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmList
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmList))
        Me.lv = New System.Windows.Forms.ListView()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuZoom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAbgabenkonto = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportCSVToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InZwischenablageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZeileKopierenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TabelleKopierenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lv
        '
        Me.lv.AllowColumnReorder = True
        Me.lv.BackColor = System.Drawing.SystemColors.Info
        Me.lv.ContextMenuStrip = Me.ContextMenuStrip1
        Me.lv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lv.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lv.FullRowSelect = True
        Me.lv.GridLines = True
        Me.lv.HideSelection = False
        Me.lv.LabelWrap = False
        Me.lv.Location = New System.Drawing.Point(0, 0)
        Me.lv.MultiSelect = False
        Me.lv.Name = "lv"
        Me.lv.Size = New System.Drawing.Size(636, 307)
        Me.lv.SmallImageList = Me.ImageList1
        Me.lv.TabIndex = 2
        Me.lv.UseCompatibleStateImageBehavior = False
        Me.lv.View = System.Windows.Forms.View.Details
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuZoom, Me.mnuAbgabenkonto, Me.ExportCSVToolStripMenuItem, Me.InZwischenablageToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(174, 92)
        '
        'mnuZoom
        '
        Me.mnuZoom.Name = "mnuZoom"
        Me.mnuZoom.Size = New System.Drawing.Size(173, 22)
        Me.mnuZoom.Text = "&Zoom"
        Me.mnuZoom.ToolTipText = "Inhalt in Zoom Fenster anzeigen"
        '
        'mnuAbgabenkonto
        '
        Me.mnuAbgabenkonto.Name = "mnuAbgabenkonto"
        Me.mnuAbgabenkonto.Size = New System.Drawing.Size(173, 22)
        Me.mnuAbgabenkonto.Text = "Abgaben&konto"
        Me.mnuAbgabenkonto.ToolTipText = "Abgabenkonto zu Klient anzeigen"
        '
        'ExportCSVToolStripMenuItem
        '
        Me.ExportCSVToolStripMenuItem.Name = "ExportCSVToolStripMenuItem"
        Me.ExportCSVToolStripMenuItem.Size = New System.Drawing.Size(173, 22)
        Me.ExportCSVToolStripMenuItem.Text = "&Tabelle exportieren"
        Me.ExportCSVToolStripMenuItem.ToolTipText = "Tabelle nach CSV exportieren"
        '
        'InZwischenablageToolStripMenuItem
        '
        Me.InZwischenablageToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ZeileKopierenToolStripMenuItem, Me.TabelleKopierenToolStripMenuItem})
        Me.InZwischenablageToolStripMenuItem.Name = "InZwischenablageToolStripMenuItem"
        Me.InZwischenablageToolStripMenuItem.Size = New System.Drawing.Size(173, 22)
        Me.InZwischenablageToolStripMenuItem.Text = "&Zwischenablage"
        '
        'ZeileKopierenToolStripMenuItem
        '
        Me.ZeileKopierenToolStripMenuItem.Name = "ZeileKopierenToolStripMenuItem"
        Me.ZeileKopierenToolStripMenuItem.Size = New System.Drawing.Size(159, 22)
        Me.ZeileKopierenToolStripMenuItem.Text = "&Zeile kopieren"
        Me.ZeileKopierenToolStripMenuItem.ToolTipText = "Aktuelle Zeile in die Zwischenablage kopieren"
        '
        'TabelleKopierenToolStripMenuItem
        '
        Me.TabelleKopierenToolStripMenuItem.Name = "TabelleKopierenToolStripMenuItem"
        Me.TabelleKopierenToolStripMenuItem.Size = New System.Drawing.Size(159, 22)
        Me.TabelleKopierenToolStripMenuItem.Text = "&Tabelle kopieren"
        Me.TabelleKopierenToolStripMenuItem.ToolTipText = "Ganze Tabelle in die Zwischenablage kopieren"
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "red")
        Me.ImageList1.Images.SetKeyName(1, "yellow")
        Me.ImageList1.Images.SetKeyName(2, "green")
        Me.ImageList1.Images.SetKeyName(3, "info")
        Me.ImageList1.Images.SetKeyName(4, "default")
        Me.ImageList1.Images.SetKeyName(5, "pdf")
        Me.ImageList1.Images.SetKeyName(6, "pin")
        Me.ImageList1.Images.SetKeyName(7, "zip")
        Me.ImageList1.Images.SetKeyName(8, "error")
        Me.ImageList1.Images.SetKeyName(9, "person")
        Me.ImageList1.Images.SetKeyName(10, "personred")
        Me.ImageList1.Images.SetKeyName(11, "check")
        '
        'frmList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(636, 307)
        Me.Controls.Add(Me.lv)
        Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "frmList"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmList"
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lv As System.Windows.Forms.ListView
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuZoom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAbgabenkonto As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExportCSVToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InZwischenablageToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ZeileKopierenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TabelleKopierenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
