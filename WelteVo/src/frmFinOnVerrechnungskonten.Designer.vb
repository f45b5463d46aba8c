<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFinOnVerrechnungskonten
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFinOnVerrechnungskonten))
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.id = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.fastnr = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.finanzamtskonto = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.gelderunterwegs = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.unklarezahlung = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.mavstartdate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DataGridView1
        '
        Me.DataGridView1.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.id, Me.fastnr, Me.finanzamtskonto, Me.gelderunterwegs, Me.unklarezahlung, Me.mavstartdate})
        Me.DataGridView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridView1.Location = New System.Drawing.Point(0, 0)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.RowHeadersWidth = 30
        Me.DataGridView1.Size = New System.Drawing.Size(574, 294)
        Me.DataGridView1.TabIndex = 6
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
        'fastnr
        '
        Me.fastnr.DataPropertyName = "fastnr"
        Me.fastnr.HeaderText = "FAStNr"
        Me.fastnr.MaxInputLength = 9
        Me.fastnr.Name = "fastnr"
        '
        'finanzamtskonto
        '
        Me.finanzamtskonto.DataPropertyName = "finanzamtskonto"
        Me.finanzamtskonto.HeaderText = "Finanzamtskonto"
        Me.finanzamtskonto.MaxInputLength = 9
        Me.finanzamtskonto.Name = "finanzamtskonto"
        Me.finanzamtskonto.Width = 120
        '
        'gelderunterwegs
        '
        Me.gelderunterwegs.DataPropertyName = "gelderunterwegs"
        Me.gelderunterwegs.HeaderText = "Gelder unterwegs"
        Me.gelderunterwegs.MaxInputLength = 9
        Me.gelderunterwegs.Name = "gelderunterwegs"
        '
        'unklarezahlung
        '
        Me.unklarezahlung.DataPropertyName = "unklarezahlung"
        Me.unklarezahlung.HeaderText = "Unklare Zahlung"
        Me.unklarezahlung.MaxInputLength = 9
        Me.unklarezahlung.Name = "unklarezahlung"
        '
        'mavstartdate
        '
        Me.mavstartdate.DataPropertyName = "mavstartdate"
        Me.mavstartdate.HeaderText = "mAV Start"
        Me.mavstartdate.MaxInputLength = 10
        Me.mavstartdate.MinimumWidth = 10
        Me.mavstartdate.Name = "mavstartdate"
        Me.mavstartdate.ToolTipText = "Startdatum für manuelle Autoverbuchung"
        '
        'frmFinOnVerrechnungskonten
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(574, 294)
        Me.Controls.Add(Me.DataGridView1)
        Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmFinOnVerrechnungskonten"
        Me.Text = "Verrechnungskonten für Automatikbuchungen"
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents id As DataGridViewTextBoxColumn
    Friend WithEvents fastnr As DataGridViewTextBoxColumn
    Friend WithEvents finanzamtskonto As DataGridViewTextBoxColumn
    Friend WithEvents gelderunterwegs As DataGridViewTextBoxColumn
    Friend WithEvents unklarezahlung As DataGridViewTextBoxColumn
    Friend WithEvents mavstartdate As DataGridViewTextBoxColumn
End Class
