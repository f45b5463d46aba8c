Imports System.ComponentModel
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AVBReset
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.StartDT = New System.Windows.Forms.DateTimePicker()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.FAStNr = New System.Windows.Forms.TextBox()
        Me.rGlobal = New System.Windows.Forms.RadioButton()
        Me.rStNr = New System.Windows.Forms.RadioButton()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'StartDT
        '
        Me.StartDT.CalendarFont = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StartDT.CalendarMonthBackground = System.Drawing.SystemColors.Info
        Me.StartDT.CalendarTitleForeColor = System.Drawing.SystemColors.Info
        Me.StartDT.CustomFormat = "dd.MM.yyyy"
        Me.StartDT.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StartDT.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.StartDT.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.StartDT.Location = New System.Drawing.Point(107, 140)
        Me.StartDT.MinDate = New Date(2000, 1, 1, 0, 0, 0, 0)
        Me.StartDT.Name = "StartDT"
        Me.StartDT.ShowUpDown = True
        Me.StartDT.Size = New System.Drawing.Size(125, 25)
        Me.StartDT.TabIndex = 12
        Me.StartDT.Value = New Date(2018, 1, 1, 0, 0, 0, 0)
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(64, 195)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(88, 25)
        Me.Button1.TabIndex = 13
        Me.Button1.Text = "ausführen"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(10, 143)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(80, 18)
        Me.Label1.TabIndex = 14
        Me.Label1.Text = "Startdatum"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.FAStNr)
        Me.GroupBox1.Controls.Add(Me.rGlobal)
        Me.GroupBox1.Controls.Add(Me.rStNr)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(220, 100)
        Me.GroupBox1.TabIndex = 17
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Zurücksetzen für"
        '
        'FAStNr
        '
        Me.FAStNr.Location = New System.Drawing.Point(95, 40)
        Me.FAStNr.MaxLength = 9
        Me.FAStNr.Name = "FAStNr"
        Me.FAStNr.Size = New System.Drawing.Size(100, 24)
        Me.FAStNr.TabIndex = 18
        '
        'rGlobal
        '
        Me.rGlobal.AutoSize = True
        Me.rGlobal.Checked = True
        Me.rGlobal.Location = New System.Drawing.Point(7, 67)
        Me.rGlobal.Name = "rGlobal"
        Me.rGlobal.Size = New System.Drawing.Size(68, 22)
        Me.rGlobal.TabIndex = 17
        Me.rGlobal.TabStop = True
        Me.rGlobal.Text = "global"
        Me.rGlobal.UseVisualStyleBackColor = True
        '
        'rStNr
        '
        Me.rStNr.AutoSize = True
        Me.rStNr.Location = New System.Drawing.Point(7, 40)
        Me.rStNr.Name = "rStNr"
        Me.rStNr.Size = New System.Drawing.Size(77, 22)
        Me.rStNr.TabIndex = 16
        Me.rStNr.Text = "FAStNr"
        Me.rStNr.UseVisualStyleBackColor = True
        '
        'AVBReset
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(246, 232)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.StartDT)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AVBReset"
        Me.Text = "AVBReset"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents StartDT As DateTimePicker
    Friend WithEvents Button1 As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents FAStNr As TextBox
    Friend WithEvents rGlobal As RadioButton
    Friend WithEvents rStNr As RadioButton
End Class
