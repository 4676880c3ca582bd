<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmView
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmView))
        Me.txtFind = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lstView = New System.Windows.Forms.ListBox()
        Me.lblLinetop = New System.Windows.Forms.Label()
        Me.lblLine1 = New System.Windows.Forms.Label()
        Me.lblLine2 = New System.Windows.Forms.Label()
        Me.lblLine3 = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.mnuRightClick = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTimeDiff = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRightClick.SuspendLayout
        Me.SuspendLayout
        '
        'txtFind
        '
        Me.txtFind.Location = New System.Drawing.Point(34, 6)
        Me.txtFind.Name = "txtFind"
        Me.txtFind.Size = New System.Drawing.Size(271, 20)
        Me.txtFind.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = true
        Me.Label1.Location = New System.Drawing.Point(-2, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(30, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Find:"
        '
        'lstView
        '
        Me.lstView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top  _
            Or System.Windows.Forms.AnchorStyles.Bottom)  _
            Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.lstView.FormattingEnabled = true
        Me.lstView.Location = New System.Drawing.Point(12, 79)
        Me.lstView.Name = "lstView"
        Me.lstView.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lstView.Size = New System.Drawing.Size(574, 420)
        Me.lstView.TabIndex = 3
        '
        'lblLinetop
        '
        Me.lblLinetop.AutoSize = true
        Me.lblLinetop.Location = New System.Drawing.Point(320, 6)
        Me.lblLinetop.Name = "lblLinetop"
        Me.lblLinetop.Size = New System.Drawing.Size(49, 13)
        Me.lblLinetop.TabIndex = 4
        Me.lblLinetop.Text = "Top Line"
        '
        'lblLine1
        '
        Me.lblLine1.AutoSize = true
        Me.lblLine1.Location = New System.Drawing.Point(-2, 29)
        Me.lblLine1.Name = "lblLine1"
        Me.lblLine1.Size = New System.Drawing.Size(36, 13)
        Me.lblLine1.TabIndex = 5
        Me.lblLine1.Text = "Line 1"
        '
        'lblLine2
        '
        Me.lblLine2.AutoSize = true
        Me.lblLine2.Location = New System.Drawing.Point(-2, 42)
        Me.lblLine2.Name = "lblLine2"
        Me.lblLine2.Size = New System.Drawing.Size(36, 13)
        Me.lblLine2.TabIndex = 6
        Me.lblLine2.Text = "Line 2"
        '
        'lblLine3
        '
        Me.lblLine3.AutoSize = true
        Me.lblLine3.Location = New System.Drawing.Point(-2, 55)
        Me.lblLine3.Name = "lblLine3"
        Me.lblLine3.Size = New System.Drawing.Size(36, 13)
        Me.lblLine3.TabIndex = 7
        Me.lblLine3.Text = "Line 3"
        '
        'Timer1
        '
        '
        'mnuRightClick
        '
        Me.mnuRightClick.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCopy, Me.mnuTimeDiff})
        Me.mnuRightClick.Name = "ContextMenuStrip1"
        Me.mnuRightClick.Size = New System.Drawing.Size(124, 48)
        '
        'mnuCopy
        '
        Me.mnuCopy.Name = "mnuCopy"
        Me.mnuCopy.Size = New System.Drawing.Size(123, 22)
        Me.mnuCopy.Text = "Copy"
        '
        'mnuTimeDiff
        '
        Me.mnuTimeDiff.Name = "mnuTimeDiff"
        Me.mnuTimeDiff.Size = New System.Drawing.Size(123, 22)
        Me.mnuTimeDiff.Text = "Time Diff"
        '
        'frmView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(598, 509)
        Me.Controls.Add(Me.lblLine3)
        Me.Controls.Add(Me.lblLine2)
        Me.Controls.Add(Me.lblLine1)
        Me.Controls.Add(Me.lblLinetop)
        Me.Controls.Add(Me.lstView)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtFind)
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.KeyPreview = true
        Me.Name = "frmView"
        Me.Text = "Fast View"
        Me.mnuRightClick.ResumeLayout(false)
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents txtFind As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lstView As System.Windows.Forms.ListBox
    Friend WithEvents lblLinetop As System.Windows.Forms.Label
    Friend WithEvents lblLine1 As System.Windows.Forms.Label
    Friend WithEvents lblLine2 As System.Windows.Forms.Label
    Friend WithEvents lblLine3 As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents mnuRightClick As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTimeDiff As System.Windows.Forms.ToolStripMenuItem
End Class
