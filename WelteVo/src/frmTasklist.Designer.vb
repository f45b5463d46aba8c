<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTasklist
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTasklist))
        Me.lv = New System.Windows.Forms.ListView()
        Me.cm1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cm_delTask = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.AlleAnzeigenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.TimerTasks = New System.Windows.Forms.Timer(Me.components)
        Me.TaskStartenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.cm1.SuspendLayout()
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
        Me.lv.Size = New System.Drawing.Size(663, 378)
        Me.lv.SmallImageList = Me.ImageList1
        Me.lv.TabIndex = 3
        Me.lv.UseCompatibleStateImageBehavior = False
        Me.lv.View = System.Windows.Forms.View.Details
        '
        'cm1
        '
        Me.cm1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.cm1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cm_delTask, Me.ToolStripMenuItem1, Me.AlleAnzeigenToolStripMenuItem, Me.TaskStartenToolStripMenuItem})
        Me.cm1.Name = "ContextMenuStrip1"
        Me.cm1.Size = New System.Drawing.Size(176, 128)
        '
        'cm_delTask
        '
        Me.cm_delTask.Name = "cm_delTask"
        Me.cm_delTask.Size = New System.Drawing.Size(175, 24)
        Me.cm_delTask.Text = "Task &entfernen"
        Me.cm_delTask.ToolTipText = "Task vorzeitig entfernen"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(175, 24)
        Me.ToolStripMenuItem1.Text = "&Suchen"
        '
        'AlleAnzeigenToolStripMenuItem
        '
        Me.AlleAnzeigenToolStripMenuItem.Enabled = False
        Me.AlleAnzeigenToolStripMenuItem.Name = "AlleAnzeigenToolStripMenuItem"
        Me.AlleAnzeigenToolStripMenuItem.Size = New System.Drawing.Size(175, 24)
        Me.AlleAnzeigenToolStripMenuItem.Text = "&Alle anzeigen"
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "wait")
        Me.ImageList1.Images.SetKeyName(1, "run")
        Me.ImageList1.Images.SetKeyName(2, "success")
        Me.ImageList1.Images.SetKeyName(3, "stop")
        Me.ImageList1.Images.SetKeyName(4, "desc")
        Me.ImageList1.Images.SetKeyName(5, "asc")
        '
        'TimerTasks
        '
        Me.TimerTasks.Interval = 3000
        '
        'TaskStartenToolStripMenuItem
        '
        Me.TaskStartenToolStripMenuItem.Name = "TaskStartenToolStripMenuItem"
        Me.TaskStartenToolStripMenuItem.Size = New System.Drawing.Size(175, 24)
        Me.TaskStartenToolStripMenuItem.Text = "Task starten"
        '
        'frmTasklist
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(663, 378)
        Me.Controls.Add(Me.lv)
        Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "frmTasklist"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Taskliste"
        Me.cm1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lv As System.Windows.Forms.ListView
    Friend WithEvents TimerTasks As System.Windows.Forms.Timer
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents cm1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cm_delTask As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AlleAnzeigenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TaskStartenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
