<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub


    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public CommonDialog1 As System.Windows.Forms.OpenFileDialog
    Public WithEvents List1 As System.Windows.Forms.ListBox
    Public WithEvents mnuFileExit As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents MainMenu1 As System.Windows.Forms.MenuStrip
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.CommonDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.List1 = New System.Windows.Forms.ListBox
        Me.MainMenu1 = New System.Windows.Forms.MenuStrip
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileExit = New System.Windows.Forms.ToolStripMenuItem
        Me.EditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AddNewRGToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ModifySelectedRGToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.OptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewEtherrealForRG = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewStatusForRG = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewCATONs = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuProgramLogs = New System.Windows.Forms.ToolStripMenuItem
        Me.ActionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ClearLogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ClearCountersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAutoStart = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.ClearLogsAgressiveToolStripMenu = New System.Windows.Forms.ToolStripMenuItem
        Me.ClearLogsNormalToolStripMenu = New System.Windows.Forms.ToolStripMenuItem
        Me.ClearLogSelectedRGToolStripMenu = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator
        Me.CopyLToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MoveLogsForSelectedRgsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.ReStartCommunicationOnSelectRGToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator
        Me.ResetSettingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.btnStart = New System.Windows.Forms.Button
        Me.btnStopTrace = New System.Windows.Forms.Button
        Me.chkSIP = New System.Windows.Forms.CheckBox
        Me.chkQ931 = New System.Windows.Forms.CheckBox
        Me.dgAllRGs = New System.Windows.Forms.DataGridView
        Me.btnRefresh = New System.Windows.Forms.Button
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.dgvStatus = New System.Windows.Forms.DataGridView
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer
        Me.chkCats = New System.Windows.Forms.CheckBox
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel
        Me.mnuRightClick = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCopy = New System.Windows.Forms.ToolStripMenuItem
        Me.MainMenu1.SuspendLayout()
        CType(Me.dgAllRGs, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.mnuRightClick.SuspendLayout()
        Me.SuspendLayout()
        '
        'List1
        '
        Me.List1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.List1.BackColor = System.Drawing.SystemColors.Window
        Me.List1.Cursor = System.Windows.Forms.Cursors.Default
        Me.List1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.List1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.List1.ItemHeight = 14
        Me.List1.Location = New System.Drawing.Point(0, 0)
        Me.List1.Name = "List1"
        Me.List1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.List1.Size = New System.Drawing.Size(871, 172)
        Me.List1.TabIndex = 0
        '
        'MainMenu1
        '
        Me.MainMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.EditToolStripMenuItem, Me.ViewToolStripMenuItem, Me.ActionToolStripMenuItem})
        Me.MainMenu1.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu1.Name = "MainMenu1"
        Me.MainMenu1.Size = New System.Drawing.Size(871, 24)
        Me.MainMenu1.TabIndex = 1
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(35, 20)
        Me.mnuFile.Text = "File"
        '
        'mnuFileExit
        '
        Me.mnuFileExit.Name = "mnuFileExit"
        Me.mnuFileExit.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.F4), System.Windows.Forms.Keys)
        Me.mnuFileExit.Size = New System.Drawing.Size(132, 22)
        Me.mnuFileExit.Text = "Exit"
        '
        'EditToolStripMenuItem
        '
        Me.EditToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AddNewRGToolStripMenuItem, Me.ModifySelectedRGToolStripMenuItem, Me.ToolStripSeparator1, Me.OptionsToolStripMenuItem})
        Me.EditToolStripMenuItem.Name = "EditToolStripMenuItem"
        Me.EditToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.EditToolStripMenuItem.Text = "Edit"
        '
        'AddNewRGToolStripMenuItem
        '
        Me.AddNewRGToolStripMenuItem.Name = "AddNewRGToolStripMenuItem"
        Me.AddNewRGToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.AddNewRGToolStripMenuItem.Text = "Add New RG"
        '
        'ModifySelectedRGToolStripMenuItem
        '
        Me.ModifySelectedRGToolStripMenuItem.Name = "ModifySelectedRGToolStripMenuItem"
        Me.ModifySelectedRGToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.ModifySelectedRGToolStripMenuItem.Text = "Modify / Delete Selected RG"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(205, 6)
        '
        'OptionsToolStripMenuItem
        '
        Me.OptionsToolStripMenuItem.Name = "OptionsToolStripMenuItem"
        Me.OptionsToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.OptionsToolStripMenuItem.Text = "Options"
        '
        'ViewToolStripMenuItem
        '
        Me.ViewToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuViewEtherrealForRG, Me.mnuViewStatusForRG, Me.mnuViewCATONs, Me.ToolStripSeparator4, Me.mnuProgramLogs})
        Me.ViewToolStripMenuItem.Name = "ViewToolStripMenuItem"
        Me.ViewToolStripMenuItem.Size = New System.Drawing.Size(41, 20)
        Me.ViewToolStripMenuItem.Text = "View"
        '
        'mnuViewEtherrealForRG
        '
        Me.mnuViewEtherrealForRG.Name = "mnuViewEtherrealForRG"
        Me.mnuViewEtherrealForRG.Size = New System.Drawing.Size(235, 22)
        Me.mnuViewEtherrealForRG.Text = "Traces for Selected RG (Ethereal)"
        '
        'mnuViewStatusForRG
        '
        Me.mnuViewStatusForRG.Name = "mnuViewStatusForRG"
        Me.mnuViewStatusForRG.Size = New System.Drawing.Size(235, 22)
        Me.mnuViewStatusForRG.Text = "Status for Selected RG"
        '
        'mnuViewCATONs
        '
        Me.mnuViewCATONs.Name = "mnuViewCATONs"
        Me.mnuViewCATONs.Size = New System.Drawing.Size(235, 22)
        Me.mnuViewCATONs.Text = "View CATONs for Selected RG"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(232, 6)
        '
        'mnuProgramLogs
        '
        Me.mnuProgramLogs.Name = "mnuProgramLogs"
        Me.mnuProgramLogs.Size = New System.Drawing.Size(235, 22)
        Me.mnuProgramLogs.Text = "Program Log Files"
        '
        'ActionToolStripMenuItem
        '
        Me.ActionToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ClearLogToolStripMenuItem, Me.ClearCountersToolStripMenuItem, Me.mnuAutoStart, Me.ToolStripSeparator2, Me.ClearLogsAgressiveToolStripMenu, Me.ClearLogsNormalToolStripMenu, Me.ClearLogSelectedRGToolStripMenu, Me.ToolStripSeparator7, Me.CopyLToolStripMenuItem, Me.MoveLogsForSelectedRgsToolStripMenuItem, Me.ToolStripSeparator3, Me.ReStartCommunicationOnSelectRGToolStripMenuItem, Me.ToolStripSeparator5, Me.ResetSettingToolStripMenuItem})
        Me.ActionToolStripMenuItem.Name = "ActionToolStripMenuItem"
        Me.ActionToolStripMenuItem.Size = New System.Drawing.Size(49, 20)
        Me.ActionToolStripMenuItem.Text = "Action"
        '
        'ClearLogToolStripMenuItem
        '
        Me.ClearLogToolStripMenuItem.Name = "ClearLogToolStripMenuItem"
        Me.ClearLogToolStripMenuItem.Size = New System.Drawing.Size(379, 22)
        Me.ClearLogToolStripMenuItem.Text = "Clear Displayed Log"
        '
        'ClearCountersToolStripMenuItem
        '
        Me.ClearCountersToolStripMenuItem.Name = "ClearCountersToolStripMenuItem"
        Me.ClearCountersToolStripMenuItem.Size = New System.Drawing.Size(379, 22)
        Me.ClearCountersToolStripMenuItem.Text = "Clear Counters"
        '
        'mnuAutoStart
        '
        Me.mnuAutoStart.Name = "mnuAutoStart"
        Me.mnuAutoStart.Size = New System.Drawing.Size(379, 22)
        Me.mnuAutoStart.Text = "Do Auto Start"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(376, 6)
        '
        'ClearLogsAgressiveToolStripMenu
        '
        Me.ClearLogsAgressiveToolStripMenu.Name = "ClearLogsAgressiveToolStripMenu"
        Me.ClearLogsAgressiveToolStripMenu.Size = New System.Drawing.Size(379, 22)
        Me.ClearLogsAgressiveToolStripMenu.Text = "Clear Saved Logs and .cap(s) - Aggressive -- delete all files"
        '
        'ClearLogsNormalToolStripMenu
        '
        Me.ClearLogsNormalToolStripMenu.Name = "ClearLogsNormalToolStripMenu"
        Me.ClearLogsNormalToolStripMenu.Size = New System.Drawing.Size(379, 22)
        Me.ClearLogsNormalToolStripMenu.Text = "Clear Saved Logs and .cap(s) - Normal -- use the establish rules"
        '
        'ClearLogSelectedRGToolStripMenu
        '
        Me.ClearLogSelectedRGToolStripMenu.Name = "ClearLogSelectedRGToolStripMenu"
        Me.ClearLogSelectedRGToolStripMenu.Size = New System.Drawing.Size(379, 22)
        Me.ClearLogSelectedRGToolStripMenu.Text = "Clear Saved Logs and .cap(s)  - For Selected RG"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(376, 6)
        '
        'CopyLToolStripMenuItem
        '
        Me.CopyLToolStripMenuItem.Name = "CopyLToolStripMenuItem"
        Me.CopyLToolStripMenuItem.Size = New System.Drawing.Size(379, 22)
        Me.CopyLToolStripMenuItem.Text = "Copy .cap(s) for Selected RG"
        '
        'MoveLogsForSelectedRgsToolStripMenuItem
        '
        Me.MoveLogsForSelectedRgsToolStripMenuItem.Name = "MoveLogsForSelectedRgsToolStripMenuItem"
        Me.MoveLogsForSelectedRgsToolStripMenuItem.Size = New System.Drawing.Size(379, 22)
        Me.MoveLogsForSelectedRgsToolStripMenuItem.Text = "Move .cap(s) for Selected RG"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(376, 6)
        '
        'ReStartCommunicationOnSelectRGToolStripMenuItem
        '
        Me.ReStartCommunicationOnSelectRGToolStripMenuItem.Name = "ReStartCommunicationOnSelectRGToolStripMenuItem"
        Me.ReStartCommunicationOnSelectRGToolStripMenuItem.Size = New System.Drawing.Size(379, 22)
        Me.ReStartCommunicationOnSelectRGToolStripMenuItem.Text = "ReStart Communication on Select RG"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(376, 6)
        '
        'ResetSettingToolStripMenuItem
        '
        Me.ResetSettingToolStripMenuItem.Name = "ResetSettingToolStripMenuItem"
        Me.ResetSettingToolStripMenuItem.Size = New System.Drawing.Size(379, 22)
        Me.ResetSettingToolStripMenuItem.Text = "Reset Settings"
        '
        'Timer1
        '
        '
        'btnStart
        '
        Me.btnStart.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnStart.Location = New System.Drawing.Point(174, 151)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(56, 21)
        Me.btnStart.TabIndex = 9
        Me.btnStart.Text = "Start"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'btnStopTrace
        '
        Me.btnStopTrace.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnStopTrace.Location = New System.Drawing.Point(236, 150)
        Me.btnStopTrace.Name = "btnStopTrace"
        Me.btnStopTrace.Size = New System.Drawing.Size(56, 21)
        Me.btnStopTrace.TabIndex = 10
        Me.btnStopTrace.Text = "Stop"
        Me.btnStopTrace.UseVisualStyleBackColor = True
        '
        'chkSIP
        '
        Me.chkSIP.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkSIP.AutoSize = True
        Me.chkSIP.Location = New System.Drawing.Point(14, 150)
        Me.chkSIP.Name = "chkSIP"
        Me.chkSIP.Size = New System.Drawing.Size(41, 18)
        Me.chkSIP.TabIndex = 13
        Me.chkSIP.Text = "SIP"
        Me.chkSIP.UseVisualStyleBackColor = True
        '
        'chkQ931
        '
        Me.chkQ931.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkQ931.AutoSize = True
        Me.chkQ931.Location = New System.Drawing.Point(61, 151)
        Me.chkQ931.Name = "chkQ931"
        Me.chkQ931.Size = New System.Drawing.Size(52, 18)
        Me.chkQ931.TabIndex = 14
        Me.chkQ931.Text = "Q931"
        Me.chkQ931.UseVisualStyleBackColor = True
        '
        'dgAllRGs
        '
        Me.dgAllRGs.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgAllRGs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgAllRGs.Location = New System.Drawing.Point(0, 0)
        Me.dgAllRGs.Name = "dgAllRGs"
        Me.dgAllRGs.Size = New System.Drawing.Size(306, 174)
        Me.dgAllRGs.TabIndex = 15
        '
        'btnRefresh
        '
        Me.btnRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnRefresh.Location = New System.Drawing.Point(298, 151)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(56, 21)
        Me.btnRefresh.TabIndex = 16
        Me.btnRefresh.Text = "Refresh"
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'dgvStatus
        '
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.WhiteSmoke
        Me.dgvStatus.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvStatus.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvStatus.BackgroundColor = System.Drawing.SystemColors.Window
        Me.dgvStatus.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvStatus.Location = New System.Drawing.Point(3, 0)
        Me.dgvStatus.Name = "dgvStatus"
        Me.dgvStatus.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvStatus.Size = New System.Drawing.Size(558, 144)
        Me.dgvStatus.TabIndex = 19
        '
        'SplitContainer1
        '
        Me.SplitContainer1.BackColor = System.Drawing.SystemColors.Control
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 24)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.SplitContainer2)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.List1)
        Me.SplitContainer1.Size = New System.Drawing.Size(871, 374)
        Me.SplitContainer1.SplitterDistance = 174
        Me.SplitContainer1.TabIndex = 21
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.dgAllRGs)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.chkCats)
        Me.SplitContainer2.Panel2.Controls.Add(Me.chkSIP)
        Me.SplitContainer2.Panel2.Controls.Add(Me.chkQ931)
        Me.SplitContainer2.Panel2.Controls.Add(Me.btnStart)
        Me.SplitContainer2.Panel2.Controls.Add(Me.dgvStatus)
        Me.SplitContainer2.Panel2.Controls.Add(Me.btnStopTrace)
        Me.SplitContainer2.Panel2.Controls.Add(Me.btnRefresh)
        Me.SplitContainer2.Size = New System.Drawing.Size(871, 174)
        Me.SplitContainer2.SplitterDistance = 306
        Me.SplitContainer2.TabIndex = 22
        '
        'chkCats
        '
        Me.chkCats.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkCats.AutoSize = True
        Me.chkCats.Location = New System.Drawing.Point(119, 151)
        Me.chkCats.Name = "chkCats"
        Me.chkCats.Size = New System.Drawing.Size(48, 18)
        Me.chkCats.TabIndex = 20
        Me.chkCats.Text = "Cats"
        Me.chkCats.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.ToolStripStatusLabel2})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 376)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(871, 22)
        Me.StatusStrip1.TabIndex = 23
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(111, 17)
        Me.ToolStripStatusLabel1.Text = "ToolStripStatusLabel1"
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(111, 17)
        Me.ToolStripStatusLabel2.Text = "ToolStripStatusLabel2"
        '
        'mnuRightClick
        '
        Me.mnuRightClick.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCopy})
        Me.mnuRightClick.Name = "mnuRightClick"
        Me.mnuRightClick.Size = New System.Drawing.Size(100, 26)
        '
        'mnuCopy
        '
        Me.mnuCopy.Name = "mnuCopy"
        Me.mnuCopy.Size = New System.Drawing.Size(99, 22)
        Me.mnuCopy.Text = "Copy"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(871, 398)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.MainMenu1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(48, 64)
        Me.Name = "frmMain"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Real Time Tracer for 8700"
        Me.MainMenu1.ResumeLayout(False)
        Me.MainMenu1.PerformLayout()
        CType(Me.dgAllRGs, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvStatus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.Panel2.PerformLayout()
        Me.SplitContainer2.ResumeLayout(False)
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.mnuRightClick.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ActionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ClearLogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AddNewRGToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents btnStopTrace As System.Windows.Forms.Button
    Friend WithEvents OptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents chkSIP As System.Windows.Forms.CheckBox
    Friend WithEvents chkQ931 As System.Windows.Forms.CheckBox
    Friend WithEvents dgAllRGs As System.Windows.Forms.DataGridView
    Friend WithEvents ModifySelectedRGToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuViewEtherrealForRG As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnRefresh As System.Windows.Forms.Button
    Friend WithEvents ResetSettingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewStatusForRG As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuProgramLogs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReStartCommunicationOnSelectRGToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ClearLogsAgressiveToolStripMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ClearLogsNormalToolStripMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ClearLogSelectedRGToolStripMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ClearCountersToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyLToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents MoveLogsForSelectedRgsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents dgvStatus As System.Windows.Forms.DataGridView
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents chkCats As System.Windows.Forms.CheckBox
    Friend WithEvents mnuViewCATONs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAutoStart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRightClick As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuCopy As System.Windows.Forms.ToolStripMenuItem
End Class
