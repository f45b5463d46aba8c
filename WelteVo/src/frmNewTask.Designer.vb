<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewTask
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
        Me.Button1 = New System.Windows.Forms.Button()
        Me.dtstart = New System.Windows.Forms.DateTimePicker()
        Me.task = New System.Windows.Forms.ListBox()
        Me.wiederholung = New System.Windows.Forms.GroupBox()
        Me.RadioButton5 = New System.Windows.Forms.RadioButton()
        Me.RadioButton4 = New System.Windows.Forms.RadioButton()
        Me.RadioButton3 = New System.Windows.Forms.RadioButton()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Zeitraum = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.zrbis = New System.Windows.Forms.DateTimePicker()
        Me.zrab = New System.Windows.Forms.DateTimePicker()
        Me.wiederholung.SuspendLayout()
        Me.Zeitraum.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.Location = New System.Drawing.Point(105, 279)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(142, 25)
        Me.Button1.TabIndex = 8
        Me.Button1.Text = "&hinzufügen"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'dtstart
        '
        Me.dtstart.CalendarFont = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtstart.CalendarMonthBackground = System.Drawing.SystemColors.Info
        Me.dtstart.CalendarTitleForeColor = System.Drawing.SystemColors.Info
        Me.dtstart.CustomFormat = "ddd dd.MM.yyyy HH:mm"
        Me.dtstart.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtstart.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtstart.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.dtstart.Location = New System.Drawing.Point(59, 202)
        Me.dtstart.Name = "dtstart"
        Me.dtstart.ShowUpDown = True
        Me.dtstart.Size = New System.Drawing.Size(142, 21)
        Me.dtstart.TabIndex = 1
        Me.dtstart.Value = New Date(2006, 4, 28, 0, 0, 0, 0)
        '
        'task
        '
        Me.task.BackColor = System.Drawing.SystemColors.Info
        Me.task.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.task.FormattingEnabled = True
        Me.task.ItemHeight = 15
        Me.task.Location = New System.Drawing.Point(12, 13)
        Me.task.Name = "task"
        Me.task.Size = New System.Drawing.Size(220, 184)
        Me.task.TabIndex = 0
        '
        'wiederholung
        '
        Me.wiederholung.Controls.Add(Me.RadioButton5)
        Me.wiederholung.Controls.Add(Me.RadioButton4)
        Me.wiederholung.Controls.Add(Me.RadioButton3)
        Me.wiederholung.Controls.Add(Me.RadioButton2)
        Me.wiederholung.Controls.Add(Me.RadioButton1)
        Me.wiederholung.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.wiederholung.Location = New System.Drawing.Point(238, 6)
        Me.wiederholung.Name = "wiederholung"
        Me.wiederholung.Size = New System.Drawing.Size(118, 144)
        Me.wiederholung.TabIndex = 2
        Me.wiederholung.TabStop = False
        Me.wiederholung.Text = "Wiederholung"
        '
        'RadioButton5
        '
        Me.RadioButton5.AutoSize = True
        Me.RadioButton5.Location = New System.Drawing.Point(10, 119)
        Me.RadioButton5.Name = "RadioButton5"
        Me.RadioButton5.Size = New System.Drawing.Size(79, 19)
        Me.RadioButton5.TabIndex = 6
        Me.RadioButton5.TabStop = True
        Me.RadioButton5.Text = "monatlich"
        Me.RadioButton5.UseVisualStyleBackColor = True
        '
        'RadioButton4
        '
        Me.RadioButton4.AutoSize = True
        Me.RadioButton4.Location = New System.Drawing.Point(10, 95)
        Me.RadioButton4.Name = "RadioButton4"
        Me.RadioButton4.Size = New System.Drawing.Size(90, 19)
        Me.RadioButton4.TabIndex = 5
        Me.RadioButton4.TabStop = True
        Me.RadioButton4.Text = "wöchentlich"
        Me.RadioButton4.UseVisualStyleBackColor = True
        '
        'RadioButton3
        '
        Me.RadioButton3.AutoSize = True
        Me.RadioButton3.Location = New System.Drawing.Point(10, 70)
        Me.RadioButton3.Name = "RadioButton3"
        Me.RadioButton3.Size = New System.Drawing.Size(61, 19)
        Me.RadioButton3.TabIndex = 4
        Me.RadioButton3.TabStop = True
        Me.RadioButton3.Text = "täglich"
        Me.RadioButton3.UseVisualStyleBackColor = True
        '
        'RadioButton2
        '
        Me.RadioButton2.AutoSize = True
        Me.RadioButton2.Location = New System.Drawing.Point(10, 45)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(75, 19)
        Me.RadioButton2.TabIndex = 3
        Me.RadioButton2.TabStop = True
        Me.RadioButton2.Text = "stündlich"
        Me.RadioButton2.UseVisualStyleBackColor = True
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.Location = New System.Drawing.Point(10, 20)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(73, 19)
        Me.RadioButton1.TabIndex = 2
        Me.RadioButton1.TabStop = True
        Me.RadioButton1.Text = "einmalig"
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(8, 206)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(50, 15)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Startzeit"
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 10000
        '
        'Zeitraum
        '
        Me.Zeitraum.Controls.Add(Me.Label3)
        Me.Zeitraum.Controls.Add(Me.Label2)
        Me.Zeitraum.Controls.Add(Me.zrbis)
        Me.Zeitraum.Controls.Add(Me.zrab)
        Me.Zeitraum.Enabled = False
        Me.Zeitraum.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Zeitraum.Location = New System.Drawing.Point(12, 229)
        Me.Zeitraum.Name = "Zeitraum"
        Me.Zeitraum.Size = New System.Drawing.Size(322, 42)
        Me.Zeitraum.TabIndex = 11
        Me.Zeitraum.TabStop = False
        Me.Zeitraum.Text = "Zeitraum"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(167, 20)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(24, 15)
        Me.Label3.TabIndex = 14
        Me.Label3.Text = "bis"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 20)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(26, 15)
        Me.Label2.TabIndex = 13
        Me.Label2.Text = "von"
        '
        'zrbis
        '
        Me.zrbis.CalendarFont = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.zrbis.CalendarMonthBackground = System.Drawing.SystemColors.Info
        Me.zrbis.CalendarTitleForeColor = System.Drawing.SystemColors.Info
        Me.zrbis.CustomFormat = "ddd dd.MM.yyyy"
        Me.zrbis.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.zrbis.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.zrbis.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.zrbis.Location = New System.Drawing.Point(198, 16)
        Me.zrbis.MinDate = New Date(2000, 1, 1, 0, 0, 0, 0)
        Me.zrbis.Name = "zrbis"
        Me.zrbis.ShowUpDown = True
        Me.zrbis.Size = New System.Drawing.Size(108, 21)
        Me.zrbis.TabIndex = 12
        Me.zrbis.Value = New Date(2006, 4, 28, 0, 0, 0, 0)
        '
        'zrab
        '
        Me.zrab.CalendarFont = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.zrab.CalendarMonthBackground = System.Drawing.SystemColors.Info
        Me.zrab.CalendarTitleForeColor = System.Drawing.SystemColors.Info
        Me.zrab.CustomFormat = "ddd dd.MM.yyyy"
        Me.zrab.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.zrab.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.zrab.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.zrab.Location = New System.Drawing.Point(46, 16)
        Me.zrab.MinDate = New Date(2000, 1, 1, 0, 0, 0, 0)
        Me.zrab.Name = "zrab"
        Me.zrab.ShowUpDown = True
        Me.zrab.Size = New System.Drawing.Size(108, 21)
        Me.zrab.TabIndex = 11
        Me.zrab.Value = New Date(2006, 4, 28, 0, 0, 0, 0)
        '
        'frmNewTask
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(368, 310)
        Me.Controls.Add(Me.Zeitraum)
        Me.Controls.Add(Me.dtstart)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.wiederholung)
        Me.Controls.Add(Me.task)
        Me.Controls.Add(Me.Button1)
        Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "frmNewTask"
        Me.ShowIcon = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Neuer Task"
        Me.TopMost = True
        Me.wiederholung.ResumeLayout(False)
        Me.wiederholung.PerformLayout()
        Me.Zeitraum.ResumeLayout(False)
        Me.Zeitraum.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents dtstart As System.Windows.Forms.DateTimePicker
    Friend WithEvents task As System.Windows.Forms.ListBox
    Friend WithEvents wiederholung As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButton4 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton3 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents RadioButton5 As System.Windows.Forms.RadioButton
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Zeitraum As System.Windows.Forms.GroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents zrbis As System.Windows.Forms.DateTimePicker
    Friend WithEvents zrab As System.Windows.Forms.DateTimePicker
End Class
