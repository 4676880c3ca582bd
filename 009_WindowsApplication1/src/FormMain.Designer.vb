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
        Me.btnNext = New System.Windows.Forms.Button()
        Me.cbTracedata = New System.Windows.Forms.CheckBox()
        Me.cbConfig = New System.Windows.Forms.CheckBox()
        Me.cbApps = New System.Windows.Forms.CheckBox()
        Me.cbSecurity = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBoxDesc = New System.Windows.Forms.GroupBox()
        Me.lbDesc = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.BtnFinish = New System.Windows.Forms.Button()
        Me.GroupBoxComponents = New System.Windows.Forms.GroupBox()
        Me.cbImDisk = New System.Windows.Forms.CheckBox()
        Me.cbBackupData = New System.Windows.Forms.CheckBox()
        Me.GroupBoxDesc.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.GroupBoxComponents.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnNext
        '
        Me.btnNext.Location = New System.Drawing.Point(322, 253)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(75, 23)
        Me.btnNext.TabIndex = 1
        Me.btnNext.Text = "Uninstall"
        Me.btnNext.UseVisualStyleBackColor = True
        '
        'cbTracedata
        '
        Me.cbTracedata.AutoSize = True
        Me.cbTracedata.Location = New System.Drawing.Point(19, 133)
        Me.cbTracedata.Name = "cbTracedata"
        Me.cbTracedata.Size = New System.Drawing.Size(78, 17)
        Me.cbTracedata.TabIndex = 3
        Me.cbTracedata.Text = "Trace Files"
        Me.cbTracedata.UseVisualStyleBackColor = True
        '
        'cbConfig
        '
        Me.cbConfig.AutoSize = True
        Me.cbConfig.Location = New System.Drawing.Point(19, 64)
        Me.cbConfig.Name = "cbConfig"
        Me.cbConfig.Size = New System.Drawing.Size(166, 17)
        Me.cbConfig.TabIndex = 1
        Me.cbConfig.Text = "FENNOTIX Server Configuration"
        Me.cbConfig.UseVisualStyleBackColor = True
        '
        'cbApps
        '
        Me.cbApps.AutoSize = True
        Me.cbApps.Checked = True
        Me.cbApps.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbApps.Enabled = False
        Me.cbApps.Location = New System.Drawing.Point(19, 19)
        Me.cbApps.Name = "cbApps"
        Me.cbApps.Size = New System.Drawing.Size(161, 17)
        Me.cbApps.TabIndex = 0
        Me.cbApps.Text = "FENNOTIX Server Applications"
        Me.cbApps.UseVisualStyleBackColor = True
        '
        'cbSecurity
        '
        Me.cbSecurity.AutoSize = True
        Me.cbSecurity.Location = New System.Drawing.Point(19, 110)
        Me.cbSecurity.Name = "cbSecurity"
        Me.cbSecurity.Size = New System.Drawing.Size(102, 17)
        Me.cbSecurity.TabIndex = 2
        Me.cbSecurity.Text = "SecuritySettings"
        Me.cbSecurity.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(11, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(94, 16)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Components"
        '
        'GroupBoxDesc
        '
        Me.GroupBoxDesc.Controls.Add(Me.lbDesc)
        Me.GroupBoxDesc.Location = New System.Drawing.Point(11, 188)
        Me.GroupBoxDesc.Name = "GroupBoxDesc"
        Me.GroupBoxDesc.Size = New System.Drawing.Size(470, 50)
        Me.GroupBoxDesc.TabIndex = 5
        Me.GroupBoxDesc.TabStop = False
        Me.GroupBoxDesc.Text = "Description"
        '
        'lbDesc
        '
        Me.lbDesc.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbDesc.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lbDesc.Location = New System.Drawing.Point(3, 16)
        Me.lbDesc.Name = "lbDesc"
        Me.lbDesc.Size = New System.Drawing.Size(464, 31)
        Me.lbDesc.TabIndex = 0
        Me.lbDesc.Text = "Hover above components to see description"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(27, 40)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(215, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Select which features of FENNOTIX to remove"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.IsSplitterFixed = True
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.Panel3)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.Panel2)
        Me.SplitContainer1.Size = New System.Drawing.Size(494, 372)
        Me.SplitContainer1.SplitterDistance = 79
        Me.SplitContainer1.TabIndex = 7
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.SystemColors.ControlLight
        Me.Panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel3.Controls.Add(Me.Label1)
        Me.Panel3.Controls.Add(Me.Label2)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel3.Location = New System.Drawing.Point(0, 0)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(494, 79)
        Me.Panel3.TabIndex = 0
        '
        'Panel2
        '
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.BtnFinish)
        Me.Panel2.Controls.Add(Me.GroupBoxComponents)
        Me.Panel2.Controls.Add(Me.btnNext)
        Me.Panel2.Controls.Add(Me.GroupBoxDesc)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(494, 289)
        Me.Panel2.TabIndex = 0
        '
        'BtnFinish
        '
        Me.BtnFinish.Location = New System.Drawing.Point(403, 253)
        Me.BtnFinish.Name = "BtnFinish"
        Me.BtnFinish.Size = New System.Drawing.Size(75, 23)
        Me.BtnFinish.TabIndex = 7
        Me.BtnFinish.Text = "Cancel"
        Me.BtnFinish.UseVisualStyleBackColor = True
        '
        'GroupBoxComponents
        '
        Me.GroupBoxComponents.Controls.Add(Me.cbImDisk)
        Me.GroupBoxComponents.Controls.Add(Me.cbBackupData)
        Me.GroupBoxComponents.Controls.Add(Me.cbConfig)
        Me.GroupBoxComponents.Controls.Add(Me.cbTracedata)
        Me.GroupBoxComponents.Controls.Add(Me.cbApps)
        Me.GroupBoxComponents.Controls.Add(Me.cbSecurity)
        Me.GroupBoxComponents.Location = New System.Drawing.Point(11, 4)
        Me.GroupBoxComponents.Name = "GroupBoxComponents"
        Me.GroupBoxComponents.Size = New System.Drawing.Size(470, 178)
        Me.GroupBoxComponents.TabIndex = 6
        Me.GroupBoxComponents.TabStop = False
        Me.GroupBoxComponents.Text = "Select Components to Remove"
        '
        'cbImDisk
        '
        Me.cbImDisk.AutoSize = True
        Me.cbImDisk.Enabled = False
        Me.cbImDisk.Location = New System.Drawing.Point(19, 41)
        Me.cbImDisk.Name = "cbImDisk"
        Me.cbImDisk.Size = New System.Drawing.Size(145, 17)
        Me.cbImDisk.TabIndex = 6
        Me.cbImDisk.Text = "ImDisk Virtual Disk Driver"
        Me.cbImDisk.UseVisualStyleBackColor = True
        '
        'cbBackupData
        '
        Me.cbBackupData.AutoSize = True
        Me.cbBackupData.Location = New System.Drawing.Point(19, 87)
        Me.cbBackupData.Name = "cbBackupData"
        Me.cbBackupData.Size = New System.Drawing.Size(171, 17)
        Me.cbBackupData.TabIndex = 4
        Me.cbBackupData.Text = "Backed Up Configuration Data"
        Me.cbBackupData.UseVisualStyleBackColor = True
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(494, 372)
        Me.Controls.Add(Me.SplitContainer1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "FormMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FENNOTIX Server Uninstall"
        Me.GroupBoxDesc.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.GroupBoxComponents.ResumeLayout(False)
        Me.GroupBoxComponents.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents cbTracedata As System.Windows.Forms.CheckBox
    Friend WithEvents cbConfig As System.Windows.Forms.CheckBox
    Friend WithEvents cbApps As System.Windows.Forms.CheckBox
    Friend WithEvents cbSecurity As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBoxDesc As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents GroupBoxComponents As System.Windows.Forms.GroupBox
    Friend WithEvents lbDesc As System.Windows.Forms.Label
    Friend WithEvents BtnFinish As System.Windows.Forms.Button
    Friend WithEvents cbBackupData As System.Windows.Forms.CheckBox
    Friend WithEvents cbImDisk As System.Windows.Forms.CheckBox

End Class
