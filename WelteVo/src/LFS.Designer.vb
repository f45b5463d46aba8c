<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LFS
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
        Me.Button1 = New System.Windows.Forms.Button()
        Me.prob = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.kuid = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.zbereich = New System.Windows.Forms.GroupBox()
        Me.Tage7 = New System.Windows.Forms.RadioButton()
        Me.alles = New System.Windows.Forms.RadioButton()
        Me.zbereich.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(449, 205)
        Me.Button1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(115, 36)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "senden"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'prob
        '
        Me.prob.Location = New System.Drawing.Point(20, 31)
        Me.prob.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.prob.Multiline = True
        Me.prob.Name = "prob"
        Me.prob.Size = New System.Drawing.Size(544, 149)
        Me.prob.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 11)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(146, 17)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Problembeschreibung"
        '
        'kuid
        '
        Me.kuid.Enabled = False
        Me.kuid.Location = New System.Drawing.Point(97, 216)
        Me.kuid.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.kuid.Name = "kuid"
        Me.kuid.Size = New System.Drawing.Size(84, 22)
        Me.kuid.TabIndex = 5
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 219)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 17)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "KundenNr"
        '
        'zbereich
        '
        Me.zbereich.Controls.Add(Me.alles)
        Me.zbereich.Controls.Add(Me.Tage7)
        Me.zbereich.Location = New System.Drawing.Point(209, 196)
        Me.zbereich.Name = "zbereich"
        Me.zbereich.Size = New System.Drawing.Size(172, 51)
        Me.zbereich.TabIndex = 7
        Me.zbereich.TabStop = False
        Me.zbereich.Text = "Zeitbereich"
        '
        'Tage7
        '
        Me.Tage7.AutoSize = True
        Me.Tage7.Checked = True
        Me.Tage7.Location = New System.Drawing.Point(6, 21)
        Me.Tage7.Name = "Tage7"
        Me.Tage7.Size = New System.Drawing.Size(74, 21)
        Me.Tage7.TabIndex = 0
        Me.Tage7.TabStop = True
        Me.Tage7.Text = "7 Tage"
        Me.Tage7.UseVisualStyleBackColor = True
        '
        'alles
        '
        Me.alles.AutoSize = True
        Me.alles.Location = New System.Drawing.Point(98, 21)
        Me.alles.Name = "alles"
        Me.alles.Size = New System.Drawing.Size(59, 21)
        Me.alles.TabIndex = 1
        Me.alles.Text = "Alles"
        Me.alles.UseVisualStyleBackColor = True
        '
        'LFS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(580, 254)
        Me.Controls.Add(Me.zbereich)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.kuid)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.prob)
        Me.Controls.Add(Me.Button1)
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Name = "LFS"
        Me.Text = "Logdateien senden"
        Me.zbereich.ResumeLayout(False)
        Me.zbereich.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents prob As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents kuid As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents zbereich As GroupBox
    Friend WithEvents alles As RadioButton
    Friend WithEvents Tage7 As RadioButton
End Class
