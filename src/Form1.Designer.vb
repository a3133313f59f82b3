<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.chkNeedPassword = New System.Windows.Forms.CheckBox
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.chkRunWithWindows = New System.Windows.Forms.CheckBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.chkPasswordChar = New System.Windows.Forms.CheckBox
        Me.txtStatus = New System.Windows.Forms.TextBox
        Me.cmdStart = New System.Windows.Forms.Button
        Me.Button1 = New System.Windows.Forms.Button
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox
        Me.SuspendLayout()
        '
        'chkNeedPassword
        '
        Me.chkNeedPassword.AutoSize = True
        Me.chkNeedPassword.Location = New System.Drawing.Point(7, 139)
        Me.chkNeedPassword.Name = "chkNeedPassword"
        Me.chkNeedPassword.Size = New System.Drawing.Size(398, 17)
        Me.chkNeedPassword.TabIndex = 0
        Me.chkNeedPassword.Text = "Vor dem Synchronisieren nachfolgendes Passwort vom Smartphone verlangen:"
        Me.chkNeedPassword.UseVisualStyleBackColor = True
        '
        'txtPassword
        '
        Me.txtPassword.Enabled = False
        Me.txtPassword.Location = New System.Drawing.Point(26, 162)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(289, 20)
        Me.txtPassword.TabIndex = 1
        '
        'chkRunWithWindows
        '
        Me.chkRunWithWindows.AutoSize = True
        Me.chkRunWithWindows.Location = New System.Drawing.Point(7, 210)
        Me.chkRunWithWindows.Name = "chkRunWithWindows"
        Me.chkRunWithWindows.Size = New System.Drawing.Size(257, 17)
        Me.chkRunWithWindows.TabIndex = 2
        Me.chkRunWithWindows.Text = "Schulfix-Smartphone-Sync mit Windows starten? "
        Me.chkRunWithWindows.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(25, 230)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(427, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "(nur wenn dieses Programm läuft, kann das Smartphone auf die PC-Datenbank zugreif" & _
            "en)"
        '
        'chkPasswordChar
        '
        Me.chkPasswordChar.AutoSize = True
        Me.chkPasswordChar.Enabled = False
        Me.chkPasswordChar.Location = New System.Drawing.Point(25, 185)
        Me.chkPasswordChar.Name = "chkPasswordChar"
        Me.chkPasswordChar.Size = New System.Drawing.Size(191, 17)
        Me.chkPasswordChar.TabIndex = 4
        Me.chkPasswordChar.Text = "Passwort unverschlüsselt anzeigen"
        Me.chkPasswordChar.UseVisualStyleBackColor = True
        '
        'txtStatus
        '
        Me.txtStatus.Location = New System.Drawing.Point(7, 109)
        Me.txtStatus.Multiline = True
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.Size = New System.Drawing.Size(465, 24)
        Me.txtStatus.TabIndex = 5
        Me.txtStatus.Text = "Warte auf Verbindung ..."
        '
        'cmdStart
        '
        Me.cmdStart.Location = New System.Drawing.Point(12, 6)
        Me.cmdStart.Name = "cmdStart"
        Me.cmdStart.Size = New System.Drawing.Size(147, 20)
        Me.cmdStart.TabIndex = 6
        Me.cmdStart.Text = "Starte Server"
        Me.cmdStart.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(253, 10)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(87, 15)
        Me.Button1.TabIndex = 7
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'RichTextBox1
        '
        Me.RichTextBox1.Location = New System.Drawing.Point(15, 36)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.Size = New System.Drawing.Size(436, 58)
        Me.RichTextBox1.TabIndex = 8
        Me.RichTextBox1.Text = ""
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(486, 266)
        Me.Controls.Add(Me.RichTextBox1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.cmdStart)
        Me.Controls.Add(Me.txtStatus)
        Me.Controls.Add(Me.chkPasswordChar)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.chkRunWithWindows)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.chkNeedPassword)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Schulfix-Smartphone-Sync"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkNeedPassword As System.Windows.Forms.CheckBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents chkRunWithWindows As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkPasswordChar As System.Windows.Forms.CheckBox
    Friend WithEvents txtStatus As System.Windows.Forms.TextBox
    Friend WithEvents cmdStart As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox

End Class
