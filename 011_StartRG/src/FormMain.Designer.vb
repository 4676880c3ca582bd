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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.gbRGListener = New System.Windows.Forms.GroupBox
        Me.btnExit = New System.Windows.Forms.Button
        Me.btnStopRG = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnStartRG = New System.Windows.Forms.Button
        Me.cbRGListener = New System.Windows.Forms.ComboBox
        Me.btnRefresh = New System.Windows.Forms.Button
        Me.gbRGListener.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbRGListener
        '
        Me.gbRGListener.Controls.Add(Me.btnRefresh)
        Me.gbRGListener.Controls.Add(Me.btnExit)
        Me.gbRGListener.Controls.Add(Me.btnStopRG)
        Me.gbRGListener.Controls.Add(Me.Label1)
        Me.gbRGListener.Controls.Add(Me.btnStartRG)
        Me.gbRGListener.Controls.Add(Me.cbRGListener)
        Me.gbRGListener.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gbRGListener.Location = New System.Drawing.Point(0, 0)
        Me.gbRGListener.Name = "gbRGListener"
        Me.gbRGListener.Size = New System.Drawing.Size(470, 214)
        Me.gbRGListener.TabIndex = 0
        Me.gbRGListener.TabStop = False
        Me.gbRGListener.Text = "Configured RG Listener(s)"
        '
        'btnExit
        '
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(265, 158)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(193, 42)
        Me.btnExit.TabIndex = 8
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'btnStopRG
        '
        Me.btnStopRG.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStopRG.Location = New System.Drawing.Point(265, 62)
        Me.btnStopRG.Name = "btnStopRG"
        Me.btnStopRG.Size = New System.Drawing.Size(193, 42)
        Me.btnStopRG.TabIndex = 7
        Me.btnStopRG.Text = "Stop RG Listener"
        Me.btnStopRG.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(11, 35)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Select RG Listener"
        '
        'btnStartRG
        '
        Me.btnStartRG.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStartRG.Location = New System.Drawing.Point(265, 14)
        Me.btnStartRG.Name = "btnStartRG"
        Me.btnStartRG.Size = New System.Drawing.Size(193, 42)
        Me.btnStartRG.TabIndex = 5
        Me.btnStartRG.Text = "Launch RG Listener"
        Me.btnStartRG.UseVisualStyleBackColor = True
        '
        'cbRGListener
        '
        Me.cbRGListener.FormattingEnabled = True
        Me.cbRGListener.Location = New System.Drawing.Point(14, 51)
        Me.cbRGListener.MaxDropDownItems = 20
        Me.cbRGListener.Name = "cbRGListener"
        Me.cbRGListener.Size = New System.Drawing.Size(234, 21)
        Me.cbRGListener.TabIndex = 4
        '
        'btnRefresh
        '
        Me.btnRefresh.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRefresh.Location = New System.Drawing.Point(265, 110)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(193, 42)
        Me.btnRefresh.TabIndex = 9
        Me.btnRefresh.Text = "Refresh"
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(470, 214)
        Me.Controls.Add(Me.gbRGListener)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormMain"
        Me.Text = "Start RG Listener"
        Me.gbRGListener.ResumeLayout(False)
        Me.gbRGListener.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents gbRGListener As System.Windows.Forms.GroupBox
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents btnStopRG As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnStartRG As System.Windows.Forms.Button
    Friend WithEvents cbRGListener As System.Windows.Forms.ComboBox
    Friend WithEvents btnRefresh As System.Windows.Forms.Button

End Class
