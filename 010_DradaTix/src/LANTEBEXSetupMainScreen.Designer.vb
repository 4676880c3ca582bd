<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LANTEBEXSetupMainScreen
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
        Me.JREChk = New System.Windows.Forms.CheckBox()
        Me.MySQLChk = New System.Windows.Forms.CheckBox()
        Me.PHPChk = New System.Windows.Forms.CheckBox()
        Me.InstallBtn = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ApacheChk = New System.Windows.Forms.CheckBox()
        Me.CloseBtn = New System.Windows.Forms.Button()
        Me.WiresharkChk = New System.Windows.Forms.CheckBox()
        Me.PerlChk = New System.Windows.Forms.CheckBox()
        Me.SSHChk = New System.Windows.Forms.CheckBox()
        Me.WinPcapChk = New System.Windows.Forms.CheckBox()
        Me.ImDiskChk = New System.Windows.Forms.CheckBox()
        Me.VCDistChk = New System.Windows.Forms.CheckBox()
        Me.VCDistx64Chk = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'JREChk
        '
        Me.JREChk.AutoSize = True
        Me.JREChk.Enabled = False
        Me.JREChk.Location = New System.Drawing.Point(87, 106)
        Me.JREChk.Name = "JREChk"
        Me.JREChk.Size = New System.Drawing.Size(154, 17)
        Me.JREChk.TabIndex = 1
        Me.JREChk.Text = "Java Runtime Envronment "
        Me.JREChk.UseVisualStyleBackColor = True
        '
        'MySQLChk
        '
        Me.MySQLChk.AutoSize = True
        Me.MySQLChk.Enabled = False
        Me.MySQLChk.Location = New System.Drawing.Point(87, 129)
        Me.MySQLChk.Name = "MySQLChk"
        Me.MySQLChk.Size = New System.Drawing.Size(103, 17)
        Me.MySQLChk.TabIndex = 2
        Me.MySQLChk.Text = "MySQL RDBMS"
        Me.MySQLChk.UseVisualStyleBackColor = True
        '
        'PHPChk
        '
        Me.PHPChk.AutoSize = True
        Me.PHPChk.Enabled = False
        Me.PHPChk.Location = New System.Drawing.Point(87, 174)
        Me.PHPChk.Name = "PHPChk"
        Me.PHPChk.Size = New System.Drawing.Size(48, 17)
        Me.PHPChk.TabIndex = 3
        Me.PHPChk.Text = "PHP"
        Me.PHPChk.UseVisualStyleBackColor = True
        '
        'InstallBtn
        '
        Me.InstallBtn.Location = New System.Drawing.Point(115, 343)
        Me.InstallBtn.Name = "InstallBtn"
        Me.InstallBtn.Size = New System.Drawing.Size(75, 23)
        Me.InstallBtn.TabIndex = 4
        Me.InstallBtn.Text = "Install"
        Me.InstallBtn.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.Label1.Location = New System.Drawing.Point(70, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(195, 16)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Base Software Setup Utility"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'ApacheChk
        '
        Me.ApacheChk.AutoSize = True
        Me.ApacheChk.Enabled = False
        Me.ApacheChk.Location = New System.Drawing.Point(87, 60)
        Me.ApacheChk.Name = "ApacheChk"
        Me.ApacheChk.Size = New System.Drawing.Size(129, 17)
        Me.ApacheChk.TabIndex = 0
        Me.ApacheChk.Text = "Apache HTTP Server"
        Me.ApacheChk.UseVisualStyleBackColor = True
        '
        'CloseBtn
        '
        Me.CloseBtn.Location = New System.Drawing.Point(208, 343)
        Me.CloseBtn.Name = "CloseBtn"
        Me.CloseBtn.Size = New System.Drawing.Size(75, 23)
        Me.CloseBtn.TabIndex = 8
        Me.CloseBtn.Text = "Close"
        Me.CloseBtn.UseVisualStyleBackColor = True
        '
        'WiresharkChk
        '
        Me.WiresharkChk.AutoSize = True
        Me.WiresharkChk.Enabled = False
        Me.WiresharkChk.Location = New System.Drawing.Point(87, 269)
        Me.WiresharkChk.Name = "WiresharkChk"
        Me.WiresharkChk.Size = New System.Drawing.Size(159, 17)
        Me.WiresharkChk.TabIndex = 9
        Me.WiresharkChk.Text = "Wireshark Protocol Analyzer"
        Me.WiresharkChk.UseVisualStyleBackColor = True
        '
        'PerlChk
        '
        Me.PerlChk.AutoSize = True
        Me.PerlChk.Enabled = False
        Me.PerlChk.Location = New System.Drawing.Point(87, 37)
        Me.PerlChk.Name = "PerlChk"
        Me.PerlChk.Size = New System.Drawing.Size(77, 17)
        Me.PerlChk.TabIndex = 10
        Me.PerlChk.Text = "Active Perl"
        Me.PerlChk.UseVisualStyleBackColor = True
        '
        'SSHChk
        '
        Me.SSHChk.AutoSize = True
        Me.SSHChk.Enabled = False
        Me.SSHChk.Location = New System.Drawing.Point(87, 152)
        Me.SSHChk.Name = "SSHChk"
        Me.SSHChk.Size = New System.Drawing.Size(108, 17)
        Me.SSHChk.TabIndex = 12
        Me.SSHChk.Text = "OpenSSH Server"
        Me.SSHChk.UseVisualStyleBackColor = True
        '
        'WinPcapChk
        '
        Me.WinPcapChk.AutoSize = True
        Me.WinPcapChk.Enabled = False
        Me.WinPcapChk.Location = New System.Drawing.Point(87, 246)
        Me.WinPcapChk.Name = "WinPcapChk"
        Me.WinPcapChk.Size = New System.Drawing.Size(70, 17)
        Me.WinPcapChk.TabIndex = 13
        Me.WinPcapChk.Text = "WinPcap"
        Me.WinPcapChk.UseVisualStyleBackColor = True
        '
        'ImDiskChk
        '
        Me.ImDiskChk.AutoSize = True
        Me.ImDiskChk.Enabled = False
        Me.ImDiskChk.Location = New System.Drawing.Point(87, 83)
        Me.ImDiskChk.Name = "ImDiskChk"
        Me.ImDiskChk.Size = New System.Drawing.Size(58, 17)
        Me.ImDiskChk.TabIndex = 15
        Me.ImDiskChk.Text = "ImDisk"
        Me.ImDiskChk.UseVisualStyleBackColor = True
        '
        'VCDistChk
        '
        Me.VCDistChk.AutoSize = True
        Me.VCDistChk.Enabled = False
        Me.VCDistChk.Location = New System.Drawing.Point(87, 197)
        Me.VCDistChk.Name = "VCDistChk"
        Me.VCDistChk.Size = New System.Drawing.Size(269, 17)
        Me.VCDistChk.TabIndex = 16
        Me.VCDistChk.Text = "Visual C++ 2015-2022 x86 Redistributable Package"
        Me.VCDistChk.UseVisualStyleBackColor = True
        '
        'VCDistx64Chk
        '
        Me.VCDistx64Chk.AutoSize = True
        Me.VCDistx64Chk.Enabled = False
        Me.VCDistx64Chk.Location = New System.Drawing.Point(87, 220)
        Me.VCDistx64Chk.Name = "VCDistx64Chk"
        Me.VCDistx64Chk.Size = New System.Drawing.Size(269, 17)
        Me.VCDistx64Chk.TabIndex = 16
        Me.VCDistx64Chk.Text = "Visual C++ 2015-2022 x64 Redistributable Package"
        Me.VCDistx64Chk.UseVisualStyleBackColor = True
        '
        'LANTEBEXSetupMainScreen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(397, 407)
        Me.Controls.Add(Me.VCDistChk)
        Me.Controls.Add(Me.VCDistx64Chk)
        Me.Controls.Add(Me.ImDiskChk)
        Me.Controls.Add(Me.WinPcapChk)
        Me.Controls.Add(Me.SSHChk)
        Me.Controls.Add(Me.PerlChk)
        Me.Controls.Add(Me.WiresharkChk)
        Me.Controls.Add(Me.CloseBtn)
        Me.Controls.Add(Me.ApacheChk)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.InstallBtn)
        Me.Controls.Add(Me.PHPChk)
        Me.Controls.Add(Me.MySQLChk)
        Me.Controls.Add(Me.JREChk)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "LANTEBEXSetupMainScreen"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Base Software Setup"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents JREChk As System.Windows.Forms.CheckBox
    Friend WithEvents MySQLChk As System.Windows.Forms.CheckBox
    Friend WithEvents PHPChk As System.Windows.Forms.CheckBox
    Friend WithEvents InstallBtn As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ApacheChk As System.Windows.Forms.CheckBox
    Friend WithEvents CloseBtn As System.Windows.Forms.Button
    Friend WithEvents WiresharkChk As System.Windows.Forms.CheckBox
    Friend WithEvents PerlChk As System.Windows.Forms.CheckBox
    Friend WithEvents SSHChk As System.Windows.Forms.CheckBox
    Friend WithEvents WinPcapChk As System.Windows.Forms.CheckBox
    Friend WithEvents ImDiskChk As System.Windows.Forms.CheckBox
    Friend WithEvents VCDistChk As System.Windows.Forms.CheckBox
    Friend WithEvents VCDistx64Chk As System.Windows.Forms.CheckBox

End Class
