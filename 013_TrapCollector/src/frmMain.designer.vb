<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.ssStrip = New System.Windows.Forms.StatusStrip()
        Me.tslblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.slMsgs = New System.Windows.Forms.ToolStripStatusLabel()
        Me.slTraps = New System.Windows.Forms.ToolStripStatusLabel()
        Me.slTicks = New System.Windows.Forms.ToolStripStatusLabel()
        Me.slMPS = New System.Windows.Forms.ToolStripStatusLabel()
        Me.pbProgress = New System.Windows.Forms.ToolStripProgressBar()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FIleToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.ViewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEtherreal = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewTraces = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewTraps = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuViewwPhoneCAP = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewPhoneFilesDir = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuViewProgramLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.ActionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMakeDB = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuActionClearLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTracetoCAP = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTest = New System.Windows.Forms.ToolStripMenuItem()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.DGV = New System.Windows.Forms.DataGridView()
        Me.lstLog = New System.Windows.Forms.ListBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.ssStrip.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ssStrip
        '
        Me.ssStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tslblStatus, Me.slMsgs, Me.slTraps, Me.slTicks, Me.slMPS, Me.pbProgress})
        Me.ssStrip.Location = New System.Drawing.Point(0, 333)
        Me.ssStrip.Name = "ssStrip"
        Me.ssStrip.Size = New System.Drawing.Size(414, 22)
        Me.ssStrip.TabIndex = 1
        Me.ssStrip.Text = "StatusStrip1"
        '
        'tslblStatus
        '
        Me.tslblStatus.Name = "tslblStatus"
        Me.tslblStatus.Size = New System.Drawing.Size(0, 17)
        '
        'slMsgs
        '
        Me.slMsgs.Name = "slMsgs"
        Me.slMsgs.Size = New System.Drawing.Size(35, 17)
        Me.slMsgs.Text = "Msgs"
        '
        'slTraps
        '
        Me.slTraps.Name = "slTraps"
        Me.slTraps.Size = New System.Drawing.Size(36, 17)
        Me.slTraps.Text = "Traps"
        '
        'slTicks
        '
        Me.slTicks.Name = "slTicks"
        Me.slTicks.Size = New System.Drawing.Size(34, 17)
        Me.slTicks.Text = "Ticks"
        '
        'slMPS
        '
        Me.slMPS.Name = "slMPS"
        Me.slMPS.Size = New System.Drawing.Size(31, 17)
        Me.slMPS.Text = "MPS"
        '
        'pbProgress
        '
        Me.pbProgress.Name = "pbProgress"
        Me.pbProgress.Size = New System.Drawing.Size(100, 16)
        Me.pbProgress.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        '
        'Timer1
        '
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FIleToolStripMenuItem, Me.EditToolStripMenuItem, Me.ViewToolStripMenuItem, Me.ActionToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(414, 24)
        Me.MenuStrip1.TabIndex = 2
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FIleToolStripMenuItem
        '
        Me.FIleToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileExit})
        Me.FIleToolStripMenuItem.Name = "FIleToolStripMenuItem"
        Me.FIleToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FIleToolStripMenuItem.Text = "File"
        '
        'mnuFileExit
        '
        Me.mnuFileExit.Name = "mnuFileExit"
        Me.mnuFileExit.Size = New System.Drawing.Size(95, 22)
        Me.mnuFileExit.Text = "Exit "
        '
        'EditToolStripMenuItem
        '
        Me.EditToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOptions})
        Me.EditToolStripMenuItem.Name = "EditToolStripMenuItem"
        Me.EditToolStripMenuItem.Size = New System.Drawing.Size(39, 20)
        Me.EditToolStripMenuItem.Text = "Edit"
        '
        'mnuOptions
        '
        Me.mnuOptions.Name = "mnuOptions"
        Me.mnuOptions.Size = New System.Drawing.Size(116, 22)
        Me.mnuOptions.Text = "Options"
        '
        'ViewToolStripMenuItem
        '
        Me.ViewToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEtherreal, Me.mnuViewTraces, Me.mnuViewTraps, Me.ToolStripSeparator2, Me.mnuViewwPhoneCAP, Me.mnuViewPhoneFilesDir, Me.ToolStripSeparator4, Me.mnuViewProgramLog})
        Me.ViewToolStripMenuItem.Name = "ViewToolStripMenuItem"
        Me.ViewToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.ViewToolStripMenuItem.Text = "View"
        '
        'mnuEtherreal
        '
        Me.mnuEtherreal.Name = "mnuEtherreal"
        Me.mnuEtherreal.Size = New System.Drawing.Size(229, 22)
        Me.mnuEtherreal.Text = "WireShark for Selected Phone"
        '
        'mnuViewTraces
        '
        Me.mnuViewTraces.Name = "mnuViewTraces"
        Me.mnuViewTraces.Size = New System.Drawing.Size(229, 22)
        Me.mnuViewTraces.Text = "Traces for Selected Phone"
        '
        'mnuViewTraps
        '
        Me.mnuViewTraps.Name = "mnuViewTraps"
        Me.mnuViewTraps.Size = New System.Drawing.Size(229, 22)
        Me.mnuViewTraps.Text = "Traps for Selected"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(226, 6)
        '
        'mnuViewwPhoneCAP
        '
        Me.mnuViewwPhoneCAP.Name = "mnuViewwPhoneCAP"
        Me.mnuViewwPhoneCAP.Size = New System.Drawing.Size(229, 22)
        Me.mnuViewwPhoneCAP.Text = "View Phone.cap"
        '
        'mnuViewPhoneFilesDir
        '
        Me.mnuViewPhoneFilesDir.Name = "mnuViewPhoneFilesDir"
        Me.mnuViewPhoneFilesDir.Size = New System.Drawing.Size(229, 22)
        Me.mnuViewPhoneFilesDir.Text = "Phone Files  Directory"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(226, 6)
        '
        'mnuViewProgramLog
        '
        Me.mnuViewProgramLog.Name = "mnuViewProgramLog"
        Me.mnuViewProgramLog.Size = New System.Drawing.Size(229, 22)
        Me.mnuViewProgramLog.Text = "Program Log"
        '
        'ActionToolStripMenuItem
        '
        Me.ActionToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMakeDB, Me.mnuActionClearLog, Me.ToolStripSeparator1, Me.mnuTracetoCAP, Me.ToolStripSeparator3, Me.mnuTest})
        Me.ActionToolStripMenuItem.Name = "ActionToolStripMenuItem"
        Me.ActionToolStripMenuItem.Size = New System.Drawing.Size(54, 20)
        Me.ActionToolStripMenuItem.Text = "Action"
        '
        'mnuMakeDB
        '
        Me.mnuMakeDB.Name = "mnuMakeDB"
        Me.mnuMakeDB.Size = New System.Drawing.Size(267, 22)
        Me.mnuMakeDB.Text = "Make New Version of Trap Data Base"
        '
        'mnuActionClearLog
        '
        Me.mnuActionClearLog.Name = "mnuActionClearLog"
        Me.mnuActionClearLog.Size = New System.Drawing.Size(267, 22)
        Me.mnuActionClearLog.Text = "Clear Display Log"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(264, 6)
        '
        'mnuTracetoCAP
        '
        Me.mnuTracetoCAP.Name = "mnuTracetoCAP"
        Me.mnuTracetoCAP.Size = New System.Drawing.Size(267, 22)
        Me.mnuTracetoCAP.Text = "Convert Trace to CAP"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(264, 6)
        '
        'mnuTest
        '
        Me.mnuTest.Name = "mnuTest"
        Me.mnuTest.Size = New System.Drawing.Size(267, 22)
        Me.mnuTest.Text = "Test"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 24)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.DGV)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.lstLog)
        Me.SplitContainer1.Size = New System.Drawing.Size(414, 309)
        Me.SplitContainer1.SplitterDistance = 138
        Me.SplitContainer1.TabIndex = 3
        '
        'DGV
        '
        Me.DGV.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGV.Location = New System.Drawing.Point(0, 0)
        Me.DGV.Name = "DGV"
        Me.DGV.Size = New System.Drawing.Size(414, 138)
        Me.DGV.TabIndex = 0
        '
        'lstLog
        '
        Me.lstLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstLog.FormattingEnabled = True
        Me.lstLog.Location = New System.Drawing.Point(0, 0)
        Me.lstLog.Name = "lstLog"
        Me.lstLog.Size = New System.Drawing.Size(414, 160)
        Me.lstLog.TabIndex = 0
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(414, 355)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.ssStrip)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmMain"
        Me.Text = "Form1"
        Me.ssStrip.ResumeLayout(False)
        Me.ssStrip.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ssStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents tslblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FIleToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ActionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuActionClearLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuTest As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMakeDB As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEtherreal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewTraces As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents DGV As System.Windows.Forms.DataGridView
    Friend WithEvents lstLog As System.Windows.Forms.ListBox
    Friend WithEvents mnuViewTraps As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents slTicks As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents slMsgs As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents slMPS As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents slTraps As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents pbProgress As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuViewProgramLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTracetoCAP As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuViewwPhoneCAP As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuViewPhoneFilesDir As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog

End Class
