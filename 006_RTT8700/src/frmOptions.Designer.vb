<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOptions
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOptions))
        Me.btnOK = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtTimeOffset = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtStatusSeconds = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.chkDisplayMessages = New System.Windows.Forms.CheckBox()
        Me.chkDisplayDebugs = New System.Windows.Forms.CheckBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.chkNextMegabytes = New System.Windows.Forms.CheckBox()
        Me.txtNextFileMegs = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtNextFileMinutes = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.chkNextFileMinutes = New System.Windows.Forms.CheckBox()
        Me.txtCaptureDirectory = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnBrowseDirectory = New System.Windows.Forms.Button()
        Me.chkRingBuffer = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtMaxLoggingSize = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtRingFiles = New System.Windows.Forms.TextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(2, 340)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(74, 22)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.txtTimeOffset)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.txtStatusSeconds)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.chkDisplayMessages)
        Me.GroupBox2.Controls.Add(Me.chkDisplayDebugs)
        Me.GroupBox2.Location = New System.Drawing.Point(4, 194)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(250, 140)
        Me.GroupBox2.TabIndex = 4
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Display Options"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(137, 108)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(33, 13)
        Me.Label8.TabIndex = 7
        Me.Label8.Text = "hours"
        '
        'txtTimeOffset
        '
        Me.txtTimeOffset.Location = New System.Drawing.Point(80, 105)
        Me.txtTimeOffset.Name = "txtTimeOffset"
        Me.txtTimeOffset.Size = New System.Drawing.Size(51, 20)
        Me.txtTimeOffset.TabIndex = 6
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(12, 108)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(61, 13)
        Me.Label7.TabIndex = 5
        Me.Label7.Text = "Time Offset"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(177, 78)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(47, 13)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "seconds"
        '
        'txtStatusSeconds
        '
        Me.txtStatusSeconds.Location = New System.Drawing.Point(128, 75)
        Me.txtStatusSeconds.Name = "txtStatusSeconds"
        Me.txtStatusSeconds.Size = New System.Drawing.Size(40, 20)
        Me.txtStatusSeconds.TabIndex = 3
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 78)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(112, 13)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "Request Status every "
        '
        'chkDisplayMessages
        '
        Me.chkDisplayMessages.AutoSize = True
        Me.chkDisplayMessages.Location = New System.Drawing.Point(19, 51)
        Me.chkDisplayMessages.Name = "chkDisplayMessages"
        Me.chkDisplayMessages.Size = New System.Drawing.Size(160, 17)
        Me.chkDisplayMessages.TabIndex = 1
        Me.chkDisplayMessages.Text = "Display Received Messages"
        Me.chkDisplayMessages.UseVisualStyleBackColor = True
        '
        'chkDisplayDebugs
        '
        Me.chkDisplayDebugs.AutoSize = True
        Me.chkDisplayDebugs.Location = New System.Drawing.Point(18, 23)
        Me.chkDisplayDebugs.Name = "chkDisplayDebugs"
        Me.chkDisplayDebugs.Size = New System.Drawing.Size(151, 17)
        Me.chkDisplayDebugs.TabIndex = 0
        Me.chkDisplayDebugs.Text = "Display Debug Statements"
        Me.chkDisplayDebugs.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(82, 340)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(81, 22)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'chkNextMegabytes
        '
        Me.chkNextMegabytes.AutoSize = True
        Me.chkNextMegabytes.Location = New System.Drawing.Point(13, 19)
        Me.chkNextMegabytes.Name = "chkNextMegabytes"
        Me.chkNextMegabytes.Size = New System.Drawing.Size(93, 17)
        Me.chkNextMegabytes.TabIndex = 1
        Me.chkNextMegabytes.Text = "Next file every"
        Me.chkNextMegabytes.UseVisualStyleBackColor = True
        '
        'txtNextFileMegs
        '
        Me.txtNextFileMegs.Location = New System.Drawing.Point(126, 19)
        Me.txtNextFileMegs.Name = "txtNextFileMegs"
        Me.txtNextFileMegs.Size = New System.Drawing.Size(75, 20)
        Me.txtNextFileMegs.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(208, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(59, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Megabytes"
        '
        'txtNextFileMinutes
        '
        Me.txtNextFileMinutes.Location = New System.Drawing.Point(126, 47)
        Me.txtNextFileMinutes.Name = "txtNextFileMinutes"
        Me.txtNextFileMinutes.Size = New System.Drawing.Size(75, 20)
        Me.txtNextFileMinutes.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(208, 50)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(44, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Minutes"
        '
        'chkNextFileMinutes
        '
        Me.chkNextFileMinutes.AutoSize = True
        Me.chkNextFileMinutes.Location = New System.Drawing.Point(13, 46)
        Me.chkNextFileMinutes.Name = "chkNextFileMinutes"
        Me.chkNextFileMinutes.Size = New System.Drawing.Size(93, 17)
        Me.chkNextFileMinutes.TabIndex = 6
        Me.chkNextFileMinutes.Text = "Next file every"
        Me.chkNextFileMinutes.UseVisualStyleBackColor = True
        '
        'txtCaptureDirectory
        '
        Me.txtCaptureDirectory.Location = New System.Drawing.Point(74, 111)
        Me.txtCaptureDirectory.Name = "txtCaptureDirectory"
        Me.txtCaptureDirectory.Size = New System.Drawing.Size(150, 20)
        Me.txtCaptureDirectory.TabIndex = 7
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 111)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(52, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Directory:"
        '
        'btnBrowseDirectory
        '
        Me.btnBrowseDirectory.Location = New System.Drawing.Point(241, 111)
        Me.btnBrowseDirectory.Name = "btnBrowseDirectory"
        Me.btnBrowseDirectory.Size = New System.Drawing.Size(67, 24)
        Me.btnBrowseDirectory.TabIndex = 9
        Me.btnBrowseDirectory.Text = "Browse"
        Me.btnBrowseDirectory.UseVisualStyleBackColor = True
        '
        'chkRingBuffer
        '
        Me.chkRingBuffer.AutoSize = True
        Me.chkRingBuffer.Location = New System.Drawing.Point(13, 76)
        Me.chkRingBuffer.Name = "chkRingBuffer"
        Me.chkRingBuffer.Size = New System.Drawing.Size(107, 17)
        Me.chkRingBuffer.TabIndex = 10
        Me.chkRingBuffer.Text = "Ring buffer every"
        Me.chkRingBuffer.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(208, 76)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(28, 13)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Files"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.txtMaxLoggingSize)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.txtRingFiles)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.chkRingBuffer)
        Me.GroupBox1.Controls.Add(Me.btnBrowseDirectory)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtCaptureDirectory)
        Me.GroupBox1.Controls.Add(Me.chkNextFileMinutes)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.txtNextFileMinutes)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtNextFileMegs)
        Me.GroupBox1.Controls.Add(Me.chkNextMegabytes)
        Me.GroupBox1.Location = New System.Drawing.Point(2, 5)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(324, 172)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Capture Files"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(205, 142)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(55, 13)
        Me.Label10.TabIndex = 15
        Me.Label10.Text = "GigaBytes"
        '
        'txtMaxLoggingSize
        '
        Me.txtMaxLoggingSize.Location = New System.Drawing.Point(126, 139)
        Me.txtMaxLoggingSize.Name = "txtMaxLoggingSize"
        Me.txtMaxLoggingSize.Size = New System.Drawing.Size(73, 20)
        Me.txtMaxLoggingSize.TabIndex = 14
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(19, 142)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(91, 13)
        Me.Label9.TabIndex = 13
        Me.Label9.Text = "Max Logging Size"
        '
        'txtRingFiles
        '
        Me.txtRingFiles.Location = New System.Drawing.Point(126, 76)
        Me.txtRingFiles.Name = "txtRingFiles"
        Me.txtRingFiles.Size = New System.Drawing.Size(76, 20)
        Me.txtRingFiles.TabIndex = 12
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'frmOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(343, 374)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnOK)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOptions"
        Me.Text = "8700 Trace Collection Options"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents chkDisplayDebugs As System.Windows.Forms.CheckBox
    Friend WithEvents chkDisplayMessages As System.Windows.Forms.CheckBox
    Friend WithEvents txtStatusSeconds As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtTimeOffset As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents chkNextMegabytes As System.Windows.Forms.CheckBox
    Friend WithEvents txtNextFileMegs As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtNextFileMinutes As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents chkNextFileMinutes As System.Windows.Forms.CheckBox
    Friend WithEvents txtCaptureDirectory As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnBrowseDirectory As System.Windows.Forms.Button
    Friend WithEvents chkRingBuffer As System.Windows.Forms.CheckBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents txtRingFiles As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtMaxLoggingSize As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
End Class
