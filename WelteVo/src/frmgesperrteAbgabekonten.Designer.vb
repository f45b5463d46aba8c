<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmgesperrteAbgabekonten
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmgesperrteAbgabekonten))
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.fastnr = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.info = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.konto = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.itext = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.id = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DataGridView1
        '
        Me.DataGridView1.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.fastnr, Me.info, Me.konto, Me.itext, Me.id})
        Me.DataGridView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridView1.Location = New System.Drawing.Point(0, 0)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.RowHeadersWidth = 30
        Me.DataGridView1.Size = New System.Drawing.Size(536, 294)
        Me.DataGridView1.TabIndex = 6
        '
        'fastnr
        '
        Me.fastnr.DataPropertyName = "fastnr"
        Me.fastnr.HeaderText = "FAStNr"
        Me.fastnr.MaxInputLength = 9
        Me.fastnr.Name = "fastnr"
        '
        'info
        '
        Me.info.DataPropertyName = "info"
        Me.info.HeaderText = "Info"
        Me.info.MaxInputLength = 100
        Me.info.Name = "info"
        Me.info.Width = 150
        '
        'konto
        '
        Me.konto.DataPropertyName = "konto"
        Me.konto.HeaderText = "Konto"
        Me.konto.MaxInputLength = 7
        Me.konto.Name = "konto"
        Me.konto.Width = 80
        '
        'itext
        '
        Me.itext.DataPropertyName = "text"
        Me.itext.HeaderText = "Text"
        Me.itext.MaxInputLength = 18
        Me.itext.Name = "itext"
        Me.itext.Width = 150
        '
        'id
        '
        Me.id.DataPropertyName = "id"
        Me.id.HeaderText = "id"
        Me.id.Name = "id"
        Me.id.ReadOnly = True
        Me.id.Visible = False
        Me.id.Width = 5
        '
        'frmgesperrteAbgabekonten
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(536, 294)
        Me.Controls.Add(Me.DataGridView1)
        Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmgesperrteAbgabekonten"
        Me.Text = "Abgabekonteninfo"
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents fastnr As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents info As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents konto As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents itext As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents id As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
