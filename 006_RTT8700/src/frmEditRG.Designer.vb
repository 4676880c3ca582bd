<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditRG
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEditRG))
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtRGName = New System.Windows.Forms.TextBox
        Me.txtRGIPAddress = New System.Windows.Forms.TextBox
        Me.chkDeleteRG = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(12, 82)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(60, 24)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(78, 82)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(60, 24)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 6)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(54, 13)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "RG Name"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 35)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(77, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "RG IP Address"
        '
        'txtRGName
        '
        Me.txtRGName.Location = New System.Drawing.Point(93, 6)
        Me.txtRGName.Name = "txtRGName"
        Me.txtRGName.Size = New System.Drawing.Size(134, 20)
        Me.txtRGName.TabIndex = 1
        '
        'txtRGIPAddress
        '
        Me.txtRGIPAddress.Location = New System.Drawing.Point(93, 32)
        Me.txtRGIPAddress.Name = "txtRGIPAddress"
        Me.txtRGIPAddress.Size = New System.Drawing.Size(134, 20)
        Me.txtRGIPAddress.TabIndex = 2
        '
        'chkDeleteRG
        '
        Me.chkDeleteRG.AutoSize = True
        Me.chkDeleteRG.Location = New System.Drawing.Point(12, 59)
        Me.chkDeleteRG.Name = "chkDeleteRG"
        Me.chkDeleteRG.Size = New System.Drawing.Size(76, 17)
        Me.chkDeleteRG.TabIndex = 7
        Me.chkDeleteRG.Text = "Delete RG"
        Me.chkDeleteRG.UseVisualStyleBackColor = True
        '
        'frmEditRG
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(239, 112)
        Me.Controls.Add(Me.chkDeleteRG)
        Me.Controls.Add(Me.txtRGIPAddress)
        Me.Controls.Add(Me.txtRGName)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEditRG"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Add - Modify - Delete RG "
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtRGName As System.Windows.Forms.TextBox
    Friend WithEvents txtRGIPAddress As System.Windows.Forms.TextBox
    Friend WithEvents chkDeleteRG As System.Windows.Forms.CheckBox
End Class
