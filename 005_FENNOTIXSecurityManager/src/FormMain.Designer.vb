<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnReset = New System.Windows.Forms.Button()
        Me.lbFirewallRule = New System.Windows.Forms.Label()
        Me.cbPhone = New System.Windows.Forms.CheckBox()
        Me.cbRG = New System.Windows.Forms.CheckBox()
        Me.cbFADE = New System.Windows.Forms.CheckBox()
        Me.cbSFTP = New System.Windows.Forms.CheckBox()
        Me.cbFTP = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(152, 268)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(68, 23)
        Me.btnSave.TabIndex = 1
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(226, 268)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(68, 23)
        Me.btnClose.TabIndex = 2
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnReset
        '
        Me.btnReset.Location = New System.Drawing.Point(71, 268)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(75, 23)
        Me.btnReset.TabIndex = 10
        Me.btnReset.Text = "Reset"
        Me.btnReset.UseVisualStyleBackColor = True
        '
        'lbFirewallRule
        '
        Me.lbFirewallRule.AutoSize = True
        Me.lbFirewallRule.Location = New System.Drawing.Point(21, 29)
        Me.lbFirewallRule.Name = "lbFirewallRule"
        Me.lbFirewallRule.Size = New System.Drawing.Size(0, 16)
        Me.lbFirewallRule.TabIndex = 21
        '
        'cbPhone
        '
        Me.cbPhone.AutoSize = True
        Me.cbPhone.Location = New System.Drawing.Point(24, 125)
        Me.cbPhone.Name = "cbPhone"
        Me.cbPhone.Size = New System.Drawing.Size(116, 20)
        Me.cbPhone.TabIndex = 20
        Me.cbPhone.Text = "Phone Listener"
        Me.cbPhone.UseVisualStyleBackColor = True
        '
        'cbRG
        '
        Me.cbRG.AutoSize = True
        Me.cbRG.Location = New System.Drawing.Point(24, 158)
        Me.cbRG.Name = "cbRG"
        Me.cbRG.Size = New System.Drawing.Size(125, 20)
        Me.cbRG.TabIndex = 19
        Me.cbRG.Text = "RG8700 Listener"
        Me.cbRG.UseVisualStyleBackColor = True
        '
        'cbFADE
        '
        Me.cbFADE.AutoSize = True
        Me.cbFADE.Location = New System.Drawing.Point(24, 91)
        Me.cbFADE.Name = "cbFADE"
        Me.cbFADE.Size = New System.Drawing.Size(63, 20)
        Me.cbFADE.TabIndex = 18
        Me.cbFADE.Text = "FADE"
        Me.cbFADE.UseVisualStyleBackColor = True
        '
        'cbSFTP
        '
        Me.cbSFTP.AutoSize = True
        Me.cbSFTP.Location = New System.Drawing.Point(24, 59)
        Me.cbSFTP.Name = "cbSFTP"
        Me.cbSFTP.Size = New System.Drawing.Size(62, 20)
        Me.cbSFTP.TabIndex = 17
        Me.cbSFTP.Text = "SFTP"
        Me.cbSFTP.UseVisualStyleBackColor = True
        '
        'cbFTP
        '
        Me.cbFTP.AutoSize = True
        Me.cbFTP.Enabled = False
        Me.cbFTP.Location = New System.Drawing.Point(24, 195)
        Me.cbFTP.Name = "cbFTP"
        Me.cbFTP.Size = New System.Drawing.Size(108, 20)
        Me.cbFTP.TabIndex = 16
        Me.cbFTP.Text = "FENNOTIX FTP"
        Me.cbFTP.UseVisualStyleBackColor = True
        Me.cbFTP.Visible = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cbSFTP)
        Me.GroupBox1.Controls.Add(Me.lbFirewallRule)
        Me.GroupBox1.Controls.Add(Me.cbFTP)
        Me.GroupBox1.Controls.Add(Me.cbPhone)
        Me.GroupBox1.Controls.Add(Me.cbFADE)
        Me.GroupBox1.Controls.Add(Me.cbRG)
        Me.GroupBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(2, 27)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(362, 221)
        Me.GroupBox1.TabIndex = 22
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Firewall Rules"
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(365, 318)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnReset)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnSave)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Name = "FormMain"
        Me.Text = "FENNOTIX Security Manager"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnReset As System.Windows.Forms.Button
    Friend WithEvents lbFirewallRule As System.Windows.Forms.Label
    Friend WithEvents cbPhone As System.Windows.Forms.CheckBox
    Friend WithEvents cbRG As System.Windows.Forms.CheckBox
    Friend WithEvents cbFADE As System.Windows.Forms.CheckBox
    Friend WithEvents cbSFTP As System.Windows.Forms.CheckBox
    Friend WithEvents cbFTP As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox

End Class
