<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class tnStartDate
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(tnStartDate))
        Me.chkShowAllDates = New System.Windows.Forms.CheckBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.chkAppendtoLoadedFiles = New System.Windows.Forms.CheckBox
        Me.chkShowAllLines = New System.Windows.Forms.CheckBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.dtStartDate = New System.Windows.Forms.DateTimePicker
        Me.dtEndDate = New System.Windows.Forms.DateTimePicker
        Me.Label3 = New System.Windows.Forms.Label
        Me.updownStartHour = New System.Windows.Forms.NumericUpDown
        Me.updownEndHour = New System.Windows.Forms.NumericUpDown
        Me.updownStartMinute = New System.Windows.Forms.NumericUpDown
        Me.updownEndMinute = New System.Windows.Forms.NumericUpDown
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtAboveandBeyond = New System.Windows.Forms.TextBox
        Me.lblDuration = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.cmbFileType = New System.Windows.Forms.ComboBox
        Me.tbStartDate = New System.Windows.Forms.TrackBar
        Me.tbEndDate = New System.Windows.Forms.TrackBar
        Me.btnApply = New System.Windows.Forms.Button
        CType(Me.updownStartHour, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updownEndHour, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updownStartMinute, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updownEndMinute, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbStartDate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbEndDate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkShowAllDates
        '
        Me.chkShowAllDates.AutoSize = True
        Me.chkShowAllDates.Location = New System.Drawing.Point(52, 31)
        Me.chkShowAllDates.Name = "chkShowAllDates"
        Me.chkShowAllDates.Size = New System.Drawing.Size(98, 17)
        Me.chkShowAllDates.TabIndex = 0
        Me.chkShowAllDates.Text = "Show All Dates"
        Me.chkShowAllDates.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(52, 222)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(241, 222)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'chkAppendtoLoadedFiles
        '
        Me.chkAppendtoLoadedFiles.AutoSize = True
        Me.chkAppendtoLoadedFiles.Location = New System.Drawing.Point(269, 31)
        Me.chkAppendtoLoadedFiles.Name = "chkAppendtoLoadedFiles"
        Me.chkAppendtoLoadedFiles.Size = New System.Drawing.Size(138, 17)
        Me.chkAppendtoLoadedFiles.TabIndex = 3
        Me.chkAppendtoLoadedFiles.Text = "Append to Loaded Files"
        Me.chkAppendtoLoadedFiles.UseVisualStyleBackColor = True
        '
        'chkShowAllLines
        '
        Me.chkShowAllLines.AutoSize = True
        Me.chkShowAllLines.Location = New System.Drawing.Point(156, 31)
        Me.chkShowAllLines.Name = "chkShowAllLines"
        Me.chkShowAllLines.Size = New System.Drawing.Size(95, 17)
        Me.chkShowAllLines.TabIndex = 4
        Me.chkShowAllLines.Text = "Show All Lines"
        Me.chkShowAllLines.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(49, 111)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(58, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Start Time:"
        '
        'dtStartDate
        '
        Me.dtStartDate.CausesValidation = False
        Me.dtStartDate.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtStartDate.Location = New System.Drawing.Point(113, 111)
        Me.dtStartDate.MinDate = New Date(1900, 1, 1, 0, 0, 0, 0)
        Me.dtStartDate.Name = "dtStartDate"
        Me.dtStartDate.Size = New System.Drawing.Size(127, 20)
        Me.dtStartDate.TabIndex = 9
        '
        'dtEndDate
        '
        Me.dtEndDate.CausesValidation = False
        Me.dtEndDate.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtEndDate.Location = New System.Drawing.Point(113, 137)
        Me.dtEndDate.MinDate = New Date(1900, 1, 1, 0, 0, 0, 0)
        Me.dtEndDate.Name = "dtEndDate"
        Me.dtEndDate.Size = New System.Drawing.Size(127, 20)
        Me.dtEndDate.TabIndex = 12
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(49, 139)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 13)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "End Time:"
        '
        'updownStartHour
        '
        Me.updownStartHour.Location = New System.Drawing.Point(255, 111)
        Me.updownStartHour.Maximum = New Decimal(New Integer() {23, 0, 0, 0})
        Me.updownStartHour.Name = "updownStartHour"
        Me.updownStartHour.Size = New System.Drawing.Size(45, 20)
        Me.updownStartHour.TabIndex = 16
        '
        'updownEndHour
        '
        Me.updownEndHour.Location = New System.Drawing.Point(255, 137)
        Me.updownEndHour.Maximum = New Decimal(New Integer() {23, 0, 0, 0})
        Me.updownEndHour.Name = "updownEndHour"
        Me.updownEndHour.Size = New System.Drawing.Size(45, 20)
        Me.updownEndHour.TabIndex = 17
        '
        'updownStartMinute
        '
        Me.updownStartMinute.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.updownStartMinute.Location = New System.Drawing.Point(306, 111)
        Me.updownStartMinute.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.updownStartMinute.Name = "updownStartMinute"
        Me.updownStartMinute.Size = New System.Drawing.Size(41, 20)
        Me.updownStartMinute.TabIndex = 18
        '
        'updownEndMinute
        '
        Me.updownEndMinute.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.updownEndMinute.Location = New System.Drawing.Point(306, 137)
        Me.updownEndMinute.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.updownEndMinute.Name = "updownEndMinute"
        Me.updownEndMinute.Size = New System.Drawing.Size(41, 20)
        Me.updownEndMinute.TabIndex = 19
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(52, 61)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(243, 13)
        Me.Label2.TabIndex = 20
        Me.Label2.Text = "Above and Beyond Search (Regular Expresssion):"
        '
        'txtAboveandBeyond
        '
        Me.txtAboveandBeyond.Location = New System.Drawing.Point(55, 77)
        Me.txtAboveandBeyond.Name = "txtAboveandBeyond"
        Me.txtAboveandBeyond.Size = New System.Drawing.Size(529, 20)
        Me.txtAboveandBeyond.TabIndex = 21
        '
        'lblDuration
        '
        Me.lblDuration.AutoSize = True
        Me.lblDuration.Location = New System.Drawing.Point(49, 170)
        Me.lblDuration.Name = "lblDuration"
        Me.lblDuration.Size = New System.Drawing.Size(50, 13)
        Me.lblDuration.TabIndex = 22
        Me.lblDuration.Text = "Duration:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(46, 195)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(53, 13)
        Me.Label4.TabIndex = 23
        Me.Label4.Text = "File Type:"
        '
        'cmbFileType
        '
        Me.cmbFileType.FormattingEnabled = True
        Me.cmbFileType.Location = New System.Drawing.Point(105, 192)
        Me.cmbFileType.Name = "cmbFileType"
        Me.cmbFileType.Size = New System.Drawing.Size(134, 21)
        Me.cmbFileType.TabIndex = 24
        '
        'tbStartDate
        '
        Me.tbStartDate.Location = New System.Drawing.Point(369, 111)
        Me.tbStartDate.Maximum = 1000
        Me.tbStartDate.Name = "tbStartDate"
        Me.tbStartDate.Size = New System.Drawing.Size(215, 45)
        Me.tbStartDate.TabIndex = 25
        Me.tbStartDate.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'tbEndDate
        '
        Me.tbEndDate.Location = New System.Drawing.Point(369, 137)
        Me.tbEndDate.Maximum = 1000
        Me.tbEndDate.Name = "tbEndDate"
        Me.tbEndDate.Size = New System.Drawing.Size(215, 45)
        Me.tbEndDate.TabIndex = 26
        Me.tbEndDate.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'btnApply
        '
        Me.btnApply.Location = New System.Drawing.Point(147, 222)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(75, 23)
        Me.btnApply.TabIndex = 27
        Me.btnApply.Text = "Apply"
        Me.btnApply.UseVisualStyleBackColor = True
        '
        'tnStartDate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(596, 254)
        Me.Controls.Add(Me.btnApply)
        Me.Controls.Add(Me.tbEndDate)
        Me.Controls.Add(Me.tbStartDate)
        Me.Controls.Add(Me.cmbFileType)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.lblDuration)
        Me.Controls.Add(Me.txtAboveandBeyond)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.updownEndMinute)
        Me.Controls.Add(Me.updownStartMinute)
        Me.Controls.Add(Me.updownEndHour)
        Me.Controls.Add(Me.updownStartHour)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.dtEndDate)
        Me.Controls.Add(Me.dtStartDate)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.chkShowAllLines)
        Me.Controls.Add(Me.chkAppendtoLoadedFiles)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.chkShowAllDates)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "tnStartDate"
        Me.Text = "Setup Files Restrcitions for the Selected Set of Files"
        CType(Me.updownStartHour, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updownEndHour, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updownStartMinute, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updownEndMinute, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbStartDate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbEndDate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkShowAllDates As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents chkAppendtoLoadedFiles As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowAllLines As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents dtStartDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtEndDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents updownStartHour As System.Windows.Forms.NumericUpDown
    Friend WithEvents updownEndHour As System.Windows.Forms.NumericUpDown
    Friend WithEvents updownStartMinute As System.Windows.Forms.NumericUpDown
    Friend WithEvents updownEndMinute As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtAboveandBeyond As System.Windows.Forms.TextBox
    Friend WithEvents lblDuration As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmbFileType As System.Windows.Forms.ComboBox
    Friend WithEvents tbStartDate As System.Windows.Forms.TrackBar
    Friend WithEvents tbEndDate As System.Windows.Forms.TrackBar
    Friend WithEvents btnApply As System.Windows.Forms.Button
End Class
