<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFilterParms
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFilterParms))
        Me.AdjustStart = New System.Windows.Forms.TrackBar
        Me.AdjustEnd = New System.Windows.Forms.TrackBar
        Me.Label1 = New System.Windows.Forms.Label
        Me.PickerStart = New System.Windows.Forms.DateTimePicker
        Me.Label2 = New System.Windows.Forms.Label
        Me.PickerEnd = New System.Windows.Forms.DateTimePicker
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.lblDuration = New System.Windows.Forms.Label
        Me.chkExceptions = New System.Windows.Forms.CheckBox
        Me.chkCSTA = New System.Windows.Forms.CheckBox
        Me.chkAllEvents = New System.Windows.Forms.CheckBox
        Me.chkSIP = New System.Windows.Forms.CheckBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        CType(Me.AdjustStart, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AdjustEnd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AdjustStart
        '
        Me.AdjustStart.Location = New System.Drawing.Point(84, 38)
        Me.AdjustStart.Maximum = 1000
        Me.AdjustStart.Name = "AdjustStart"
        Me.AdjustStart.Size = New System.Drawing.Size(816, 45)
        Me.AdjustStart.TabIndex = 14
        Me.AdjustStart.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'AdjustEnd
        '
        Me.AdjustEnd.Location = New System.Drawing.Point(84, 68)
        Me.AdjustEnd.Maximum = 1000
        Me.AdjustEnd.Name = "AdjustEnd"
        Me.AdjustEnd.Size = New System.Drawing.Size(816, 45)
        Me.AdjustEnd.TabIndex = 15
        Me.AdjustEnd.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(111, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Start Time for Analysis"
        '
        'PickerStart
        '
        Me.PickerStart.Location = New System.Drawing.Point(126, 11)
        Me.PickerStart.Name = "PickerStart"
        Me.PickerStart.Size = New System.Drawing.Size(200, 20)
        Me.PickerStart.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(356, 12)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(108, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "End Time for Analysis"
        '
        'PickerEnd
        '
        Me.PickerEnd.Location = New System.Drawing.Point(470, 12)
        Me.PickerEnd.Name = "PickerEnd"
        Me.PickerEnd.Size = New System.Drawing.Size(201, 20)
        Me.PickerEnd.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 38)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(69, 13)
        Me.Label3.TabIndex = 16
        Me.Label3.Text = "Change Start"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(9, 68)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(66, 13)
        Me.Label4.TabIndex = 17
        Me.Label4.Text = "Change End"
        '
        'lblDuration
        '
        Me.lblDuration.AutoSize = True
        Me.lblDuration.Location = New System.Drawing.Point(697, 12)
        Me.lblDuration.Name = "lblDuration"
        Me.lblDuration.Size = New System.Drawing.Size(50, 13)
        Me.lblDuration.TabIndex = 18
        Me.lblDuration.Text = "Duration:"
        '
        'chkExceptions
        '
        Me.chkExceptions.AutoSize = True
        Me.chkExceptions.Location = New System.Drawing.Point(12, 116)
        Me.chkExceptions.Name = "chkExceptions"
        Me.chkExceptions.Size = New System.Drawing.Size(78, 17)
        Me.chkExceptions.TabIndex = 19
        Me.chkExceptions.Text = "Exceptions"
        Me.chkExceptions.UseVisualStyleBackColor = True
        '
        'chkCSTA
        '
        Me.chkCSTA.AutoSize = True
        Me.chkCSTA.Location = New System.Drawing.Point(126, 116)
        Me.chkCSTA.Name = "chkCSTA"
        Me.chkCSTA.Size = New System.Drawing.Size(54, 17)
        Me.chkCSTA.TabIndex = 20
        Me.chkCSTA.Text = "CSTA"
        Me.chkCSTA.UseVisualStyleBackColor = True
        '
        'chkAllEvents
        '
        Me.chkAllEvents.AutoSize = True
        Me.chkAllEvents.Location = New System.Drawing.Point(279, 116)
        Me.chkAllEvents.Name = "chkAllEvents"
        Me.chkAllEvents.Size = New System.Drawing.Size(73, 17)
        Me.chkAllEvents.TabIndex = 21
        Me.chkAllEvents.Text = "All Events"
        Me.chkAllEvents.UseVisualStyleBackColor = True
        '
        'chkSIP
        '
        Me.chkSIP.AutoSize = True
        Me.chkSIP.Location = New System.Drawing.Point(212, 116)
        Me.chkSIP.Name = "chkSIP"
        Me.chkSIP.Size = New System.Drawing.Size(43, 17)
        Me.chkSIP.TabIndex = 22
        Me.chkSIP.Text = "SIP"
        Me.chkSIP.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(12, 153)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(94, 23)
        Me.btnOK.TabIndex = 23
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(126, 152)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(83, 25)
        Me.btnCancel.TabIndex = 24
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmFilterParms
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(929, 189)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.chkSIP)
        Me.Controls.Add(Me.chkAllEvents)
        Me.Controls.Add(Me.chkCSTA)
        Me.Controls.Add(Me.chkExceptions)
        Me.Controls.Add(Me.lblDuration)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.PickerEnd)
        Me.Controls.Add(Me.AdjustEnd)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.AdjustStart)
        Me.Controls.Add(Me.PickerStart)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmFilterParms"
        Me.Text = "Filter Parameters"
        CType(Me.AdjustStart, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AdjustEnd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents AdjustStart As System.Windows.Forms.TrackBar
    Friend WithEvents AdjustEnd As System.Windows.Forms.TrackBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PickerStart As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PickerEnd As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblDuration As System.Windows.Forms.Label
    Friend WithEvents chkExceptions As System.Windows.Forms.CheckBox
    Friend WithEvents chkCSTA As System.Windows.Forms.CheckBox
    Friend WithEvents chkAllEvents As System.Windows.Forms.CheckBox
    Friend WithEvents chkSIP As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
