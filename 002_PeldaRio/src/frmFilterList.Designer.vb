<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFilterList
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFilterList))
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblTop = New System.Windows.Forms.Label
        Me.btnRefresh = New System.Windows.Forms.Button
        Me.lblCount = New System.Windows.Forms.Label
        Me.txtExpA = New System.Windows.Forms.TextBox
        Me.txtExpB = New System.Windows.Forms.TextBox
        Me.lblContains = New System.Windows.Forms.Label
        Me.cmbExpA = New System.Windows.Forms.ComboBox
        Me.cmbOperator = New System.Windows.Forms.ComboBox
        Me.cmbExpB = New System.Windows.Forms.ComboBox
        Me.btnSelectAll = New System.Windows.Forms.Button
        Me.cbAllDNs = New System.Windows.Forms.CheckBox
        Me.btnRestore = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.dgv_filter = New System.Windows.Forms.DataGridView
        CType(Me.dgv_filter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(15, 420)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(66, 23)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(87, 420)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(65, 23)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblTop
        '
        Me.lblTop.AutoSize = True
        Me.lblTop.Location = New System.Drawing.Point(10, 9)
        Me.lblTop.Name = "lblTop"
        Me.lblTop.Size = New System.Drawing.Size(83, 13)
        Me.lblTop.TabIndex = 2
        Me.lblTop.Text = "Display data for:"
        '
        'btnRefresh
        '
        Me.btnRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnRefresh.Location = New System.Drawing.Point(229, 420)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(65, 23)
        Me.btnRefresh.TabIndex = 6
        Me.btnRefresh.Text = "Refresh"
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'lblCount
        '
        Me.lblCount.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblCount.AutoSize = True
        Me.lblCount.Location = New System.Drawing.Point(12, 404)
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Size = New System.Drawing.Size(35, 13)
        Me.lblCount.TabIndex = 7
        Me.lblCount.Text = "Count"
        '
        'txtExpA
        '
        Me.txtExpA.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtExpA.Location = New System.Drawing.Point(69, 346)
        Me.txtExpA.Name = "txtExpA"
        Me.txtExpA.Size = New System.Drawing.Size(105, 20)
        Me.txtExpA.TabIndex = 10
        '
        'txtExpB
        '
        Me.txtExpB.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtExpB.Location = New System.Drawing.Point(69, 372)
        Me.txtExpB.Name = "txtExpB"
        Me.txtExpB.Size = New System.Drawing.Size(105, 20)
        Me.txtExpB.TabIndex = 12
        '
        'lblContains
        '
        Me.lblContains.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblContains.AutoSize = True
        Me.lblContains.Location = New System.Drawing.Point(12, 346)
        Me.lblContains.Name = "lblContains"
        Me.lblContains.Size = New System.Drawing.Size(51, 13)
        Me.lblContains.TabIndex = 13
        Me.lblContains.Text = "Contains:"
        '
        'cmbExpA
        '
        Me.cmbExpA.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmbExpA.FormattingEnabled = True
        Me.cmbExpA.Location = New System.Drawing.Point(177, 346)
        Me.cmbExpA.Name = "cmbExpA"
        Me.cmbExpA.Size = New System.Drawing.Size(106, 21)
        Me.cmbExpA.TabIndex = 14
        '
        'cmbOperator
        '
        Me.cmbOperator.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmbOperator.FormattingEnabled = True
        Me.cmbOperator.Location = New System.Drawing.Point(289, 346)
        Me.cmbOperator.Name = "cmbOperator"
        Me.cmbOperator.Size = New System.Drawing.Size(71, 21)
        Me.cmbOperator.TabIndex = 15
        '
        'cmbExpB
        '
        Me.cmbExpB.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmbExpB.FormattingEnabled = True
        Me.cmbExpB.Location = New System.Drawing.Point(177, 373)
        Me.cmbExpB.Name = "cmbExpB"
        Me.cmbExpB.Size = New System.Drawing.Size(106, 21)
        Me.cmbExpB.TabIndex = 16
        '
        'btnSelectAll
        '
        Me.btnSelectAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSelectAll.Location = New System.Drawing.Point(158, 420)
        Me.btnSelectAll.Name = "btnSelectAll"
        Me.btnSelectAll.Size = New System.Drawing.Size(65, 23)
        Me.btnSelectAll.TabIndex = 17
        Me.btnSelectAll.Text = "Select All"
        Me.btnSelectAll.UseVisualStyleBackColor = True
        '
        'cbAllDNs
        '
        Me.cbAllDNs.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbAllDNs.AutoSize = True
        Me.cbAllDNs.Location = New System.Drawing.Point(289, 375)
        Me.cbAllDNs.Name = "cbAllDNs"
        Me.cbAllDNs.Size = New System.Drawing.Size(61, 17)
        Me.cbAllDNs.TabIndex = 18
        Me.cbAllDNs.Text = "All DNs"
        Me.cbAllDNs.UseVisualStyleBackColor = True
        '
        'btnRestore
        '
        Me.btnRestore.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnRestore.Location = New System.Drawing.Point(300, 420)
        Me.btnRestore.Name = "btnRestore"
        Me.btnRestore.Size = New System.Drawing.Size(65, 23)
        Me.btnRestore.TabIndex = 19
        Me.btnRestore.Text = "Restore"
        Me.btnRestore.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(14, 451)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(280, 26)
        Me.Label1.TabIndex = 20
        Me.Label1.Text = "Use Filter / Refresh  to redcue the number of items" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Select Items you want to see in S" & _
            "elected Tab  then hit OK"
        '
        'dgv_filter
        '
        Me.dgv_filter.AccessibleDescription = ""
        Me.dgv_filter.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgv_filter.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv_filter.Location = New System.Drawing.Point(3, 25)
        Me.dgv_filter.Name = "dgv_filter"
        Me.dgv_filter.Size = New System.Drawing.Size(740, 306)
        Me.dgv_filter.TabIndex = 21
        '
        'frmFilterList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(745, 494)
        Me.Controls.Add(Me.dgv_filter)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnRestore)
        Me.Controls.Add(Me.cbAllDNs)
        Me.Controls.Add(Me.btnSelectAll)
        Me.Controls.Add(Me.cmbExpB)
        Me.Controls.Add(Me.cmbOperator)
        Me.Controls.Add(Me.cmbExpA)
        Me.Controls.Add(Me.lblContains)
        Me.Controls.Add(Me.txtExpB)
        Me.Controls.Add(Me.txtExpA)
        Me.Controls.Add(Me.lblCount)
        Me.Controls.Add(Me.btnRefresh)
        Me.Controls.Add(Me.lblTop)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmFilterList"
        Me.Text = "Filter"
        CType(Me.dgv_filter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblTop As System.Windows.Forms.Label
    Friend WithEvents btnRefresh As System.Windows.Forms.Button
    Friend WithEvents lblCount As System.Windows.Forms.Label
    Friend WithEvents txtExpA As System.Windows.Forms.TextBox
    Friend WithEvents txtExpB As System.Windows.Forms.TextBox
    Friend WithEvents lblContains As System.Windows.Forms.Label
    Friend WithEvents cmbExpA As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOperator As System.Windows.Forms.ComboBox
    Friend WithEvents cmbExpB As System.Windows.Forms.ComboBox
    Friend WithEvents btnSelectAll As System.Windows.Forms.Button
    Friend WithEvents cbAllDNs As System.Windows.Forms.CheckBox
    Friend WithEvents btnRestore As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents dgv_filter As System.Windows.Forms.DataGridView

End Class
