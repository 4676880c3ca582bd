<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.pbProgress = New System.Windows.Forms.ToolStripProgressBar
        Me.tslblStatus = New System.Windows.Forms.ToolStripStatusLabel
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuOpenLogDirectory = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuOpenLogFiles = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuOpenDirectoryRestricted = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuOpenLogFilesRestricted = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuCloseFiles = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuOpenGZ = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRedoLast = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuSaveCurrentTabs = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRestoreTabs = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditOptions = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuView = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewLog = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFastView = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuViewResultsDir = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuMemoryStatus = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTest = New System.Windows.Forms.ToolStripMenuItem
        Me.ActionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuClearVisibleLog = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEraseLogFile = New System.Windows.Forms.ToolStripMenuItem
        Me.BatchToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDropAndRebuildDatabase = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuStartAutoMaticMode = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuStopRunningBatches = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRapidStat = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDoDailyCleanup = New System.Windows.Forms.ToolStripMenuItem
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.SplitContainer4 = New System.Windows.Forms.SplitContainer
        Me.lblStatus = New System.Windows.Forms.Label
        Me.btnClear = New System.Windows.Forms.Button
        Me.btnSeaarch = New System.Windows.Forms.Button
        Me.lblFilter = New System.Windows.Forms.Label
        Me.txtFilter = New System.Windows.Forms.TextBox
        Me.tabControl = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.lstlog = New System.Windows.Forms.ListBox
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.mnuRightClickLog = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuLstLogCopy = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewMainLog = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewVisibleLog = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuLstLogAnalyzeLog = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRightClickSiteLog = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuViewSiteLog = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAnalyseSiteLog = New System.Windows.Forms.ToolStripMenuItem
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer
        Me.tvSelector = New System.Windows.Forms.TreeView
        Me.btnUpdate = New System.Windows.Forms.Button
        Me.StatusStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SplitContainer4.Panel1.SuspendLayout()
        Me.SplitContainer4.Panel2.SuspendLayout()
        Me.SplitContainer4.SuspendLayout()
        Me.tabControl.SuspendLayout()
        Me.mnuRightClickLog.SuspendLayout()
        Me.mnuRightClickSiteLog.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.pbProgress, Me.tslblStatus})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 427)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(1141, 22)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'pbProgress
        '
        Me.pbProgress.Name = "pbProgress"
        Me.pbProgress.Size = New System.Drawing.Size(100, 16)
        '
        'tslblStatus
        '
        Me.tslblStatus.Name = "tslblStatus"
        Me.tslblStatus.Size = New System.Drawing.Size(121, 17)
        Me.tslblStatus.Text = "ToolStripStatusLabel1"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuEdit, Me.mnuView, Me.ActionsToolStripMenuItem, Me.BatchToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1141, 24)
        Me.MenuStrip1.TabIndex = 1
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpenLogDirectory, Me.mnuOpenLogFiles, Me.ToolStripSeparator2, Me.mnuOpenDirectoryRestricted, Me.mnuOpenLogFilesRestricted, Me.mnuCloseFiles, Me.ToolStripSeparator3, Me.mnuOpenGZ, Me.mnuRedoLast, Me.ToolStripSeparator1, Me.mnuSaveCurrentTabs, Me.mnuRestoreTabs, Me.ToolStripSeparator4, Me.mnuExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(37, 20)
        Me.mnuFile.Text = "File"
        '
        'mnuOpenLogDirectory
        '
        Me.mnuOpenLogDirectory.Name = "mnuOpenLogDirectory"
        Me.mnuOpenLogDirectory.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.mnuOpenLogDirectory.Size = New System.Drawing.Size(259, 22)
        Me.mnuOpenLogDirectory.Text = "Open Log Data Directory"
        '
        'mnuOpenLogFiles
        '
        Me.mnuOpenLogFiles.Name = "mnuOpenLogFiles"
        Me.mnuOpenLogFiles.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.L), System.Windows.Forms.Keys)
        Me.mnuOpenLogFiles.Size = New System.Drawing.Size(259, 22)
        Me.mnuOpenLogFiles.Text = "Open Log Files"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(256, 6)
        '
        'mnuOpenDirectoryRestricted
        '
        Me.mnuOpenDirectoryRestricted.Name = "mnuOpenDirectoryRestricted"
        Me.mnuOpenDirectoryRestricted.Size = New System.Drawing.Size(259, 22)
        Me.mnuOpenDirectoryRestricted.Text = "Open Log Data Directory Restricted"
        '
        'mnuOpenLogFilesRestricted
        '
        Me.mnuOpenLogFilesRestricted.Name = "mnuOpenLogFilesRestricted"
        Me.mnuOpenLogFilesRestricted.Size = New System.Drawing.Size(259, 22)
        Me.mnuOpenLogFilesRestricted.Text = "Open Log Files Restricted"
        '
        'mnuCloseFiles
        '
        Me.mnuCloseFiles.Name = "mnuCloseFiles"
        Me.mnuCloseFiles.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X), System.Windows.Forms.Keys)
        Me.mnuCloseFiles.Size = New System.Drawing.Size(259, 22)
        Me.mnuCloseFiles.Text = "Close Open Files"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(256, 6)
        '
        'mnuOpenGZ
        '
        Me.mnuOpenGZ.Name = "mnuOpenGZ"
        Me.mnuOpenGZ.Size = New System.Drawing.Size(259, 22)
        Me.mnuOpenGZ.Text = "Process a Trace8K .gz"
        '
        'mnuRedoLast
        '
        Me.mnuRedoLast.Name = "mnuRedoLast"
        Me.mnuRedoLast.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.R), System.Windows.Forms.Keys)
        Me.mnuRedoLast.Size = New System.Drawing.Size(259, 22)
        Me.mnuRedoLast.Text = "Redo Last Set of Files"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(256, 6)
        '
        'mnuSaveCurrentTabs
        '
        Me.mnuSaveCurrentTabs.Name = "mnuSaveCurrentTabs"
        Me.mnuSaveCurrentTabs.Size = New System.Drawing.Size(259, 22)
        Me.mnuSaveCurrentTabs.Text = "Save Current Tabs"
        '
        'mnuRestoreTabs
        '
        Me.mnuRestoreTabs.Name = "mnuRestoreTabs"
        Me.mnuRestoreTabs.Size = New System.Drawing.Size(259, 22)
        Me.mnuRestoreTabs.Text = "Restore Tabs"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(256, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.F4), System.Windows.Forms.Keys)
        Me.mnuExit.Size = New System.Drawing.Size(259, 22)
        Me.mnuExit.Text = "Exit"
        '
        'mnuEdit
        '
        Me.mnuEdit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEditOptions})
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit.Size = New System.Drawing.Size(39, 20)
        Me.mnuEdit.Text = "Edit"
        '
        'mnuEditOptions
        '
        Me.mnuEditOptions.Name = "mnuEditOptions"
        Me.mnuEditOptions.Size = New System.Drawing.Size(116, 22)
        Me.mnuEditOptions.Text = "Options"
        '
        'mnuView
        '
        Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuViewLog, Me.mnuFastView, Me.ToolStripSeparator7, Me.mnuViewResultsDir, Me.ToolStripSeparator8, Me.mnuMemoryStatus, Me.mnuTest})
        Me.mnuView.Name = "mnuView"
        Me.mnuView.Size = New System.Drawing.Size(44, 20)
        Me.mnuView.Text = "View"
        '
        'mnuViewLog
        '
        Me.mnuViewLog.Name = "mnuViewLog"
        Me.mnuViewLog.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.mnuViewLog.Size = New System.Drawing.Size(243, 22)
        Me.mnuViewLog.Text = "Program Log - Notepad"
        '
        'mnuFastView
        '
        Me.mnuFastView.Name = "mnuFastView"
        Me.mnuFastView.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.mnuFastView.Size = New System.Drawing.Size(243, 22)
        Me.mnuFastView.Text = "Program Log - Fast View"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(240, 6)
        '
        'mnuViewResultsDir
        '
        Me.mnuViewResultsDir.Name = "mnuViewResultsDir"
        Me.mnuViewResultsDir.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.D), System.Windows.Forms.Keys)
        Me.mnuViewResultsDir.Size = New System.Drawing.Size(243, 22)
        Me.mnuViewResultsDir.Text = "Results Dir"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(240, 6)
        '
        'mnuMemoryStatus
        '
        Me.mnuMemoryStatus.Name = "mnuMemoryStatus"
        Me.mnuMemoryStatus.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.M), System.Windows.Forms.Keys)
        Me.mnuMemoryStatus.Size = New System.Drawing.Size(243, 22)
        Me.mnuMemoryStatus.Text = "Memory Status"
        '
        'mnuTest
        '
        Me.mnuTest.Name = "mnuTest"
        Me.mnuTest.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.T), System.Windows.Forms.Keys)
        Me.mnuTest.Size = New System.Drawing.Size(243, 22)
        Me.mnuTest.Text = "Test"
        '
        'ActionsToolStripMenuItem
        '
        Me.ActionsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuClearVisibleLog, Me.mnuEraseLogFile})
        Me.ActionsToolStripMenuItem.Name = "ActionsToolStripMenuItem"
        Me.ActionsToolStripMenuItem.Size = New System.Drawing.Size(59, 20)
        Me.ActionsToolStripMenuItem.Text = "Actions"
        '
        'mnuClearVisibleLog
        '
        Me.mnuClearVisibleLog.Name = "mnuClearVisibleLog"
        Me.mnuClearVisibleLog.Size = New System.Drawing.Size(161, 22)
        Me.mnuClearVisibleLog.Text = "Clear Visible Log"
        '
        'mnuEraseLogFile
        '
        Me.mnuEraseLogFile.Name = "mnuEraseLogFile"
        Me.mnuEraseLogFile.Size = New System.Drawing.Size(161, 22)
        Me.mnuEraseLogFile.Text = "Erase Log File"
        '
        'BatchToolStripMenuItem
        '
        Me.BatchToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDropAndRebuildDatabase, Me.mnuStartAutoMaticMode, Me.mnuStopRunningBatches, Me.mnuRapidStat, Me.mnuDoDailyCleanup})
        Me.BatchToolStripMenuItem.Name = "BatchToolStripMenuItem"
        Me.BatchToolStripMenuItem.Size = New System.Drawing.Size(49, 20)
        Me.BatchToolStripMenuItem.Text = "Batch"
        '
        'mnuDropAndRebuildDatabase
        '
        Me.mnuDropAndRebuildDatabase.Name = "mnuDropAndRebuildDatabase"
        Me.mnuDropAndRebuildDatabase.Size = New System.Drawing.Size(217, 22)
        Me.mnuDropAndRebuildDatabase.Text = "Drop and Rebuild Database"
        '
        'mnuStartAutoMaticMode
        '
        Me.mnuStartAutoMaticMode.Name = "mnuStartAutoMaticMode"
        Me.mnuStartAutoMaticMode.Size = New System.Drawing.Size(217, 22)
        Me.mnuStartAutoMaticMode.Text = "Start Automatic Mode"
        '
        'mnuStopRunningBatches
        '
        Me.mnuStopRunningBatches.Name = "mnuStopRunningBatches"
        Me.mnuStopRunningBatches.Size = New System.Drawing.Size(217, 22)
        Me.mnuStopRunningBatches.Text = "Stop Running Batches"
        '
        'mnuRapidStat
        '
        Me.mnuRapidStat.Name = "mnuRapidStat"
        Me.mnuRapidStat.Size = New System.Drawing.Size(217, 22)
        Me.mnuRapidStat.Text = "Rapid Stat"
        '
        'mnuDoDailyCleanup
        '
        Me.mnuDoDailyCleanup.Name = "mnuDoDailyCleanup"
        Me.mnuDoDailyCleanup.Size = New System.Drawing.Size(217, 22)
        Me.mnuDoDailyCleanup.Text = "Do Daily Cleanup"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.SplitContainer4)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.lstlog)
        Me.SplitContainer1.Size = New System.Drawing.Size(1037, 403)
        Me.SplitContainer1.SplitterDistance = 283
        Me.SplitContainer1.TabIndex = 2
        '
        'SplitContainer4
        '
        Me.SplitContainer4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer4.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer4.IsSplitterFixed = True
        Me.SplitContainer4.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer4.Name = "SplitContainer4"
        Me.SplitContainer4.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer4.Panel1
        '
        Me.SplitContainer4.Panel1.Controls.Add(Me.lblStatus)
        Me.SplitContainer4.Panel1.Controls.Add(Me.btnClear)
        Me.SplitContainer4.Panel1.Controls.Add(Me.btnSeaarch)
        Me.SplitContainer4.Panel1.Controls.Add(Me.lblFilter)
        Me.SplitContainer4.Panel1.Controls.Add(Me.txtFilter)
        '
        'SplitContainer4.Panel2
        '
        Me.SplitContainer4.Panel2.Controls.Add(Me.tabControl)
        Me.SplitContainer4.Size = New System.Drawing.Size(1037, 283)
        Me.SplitContainer4.SplitterDistance = 40
        Me.SplitContainer4.TabIndex = 0
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(3, 28)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(40, 13)
        Me.lblStatus.TabIndex = 6
        Me.lblStatus.Text = "Status:"
        '
        'btnClear
        '
        Me.btnClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClear.Location = New System.Drawing.Point(973, 3)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(60, 20)
        Me.btnClear.TabIndex = 5
        Me.btnClear.Text = "Clear"
        Me.btnClear.UseVisualStyleBackColor = True
        '
        'btnSeaarch
        '
        Me.btnSeaarch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSeaarch.Location = New System.Drawing.Point(917, 3)
        Me.btnSeaarch.Name = "btnSeaarch"
        Me.btnSeaarch.Size = New System.Drawing.Size(50, 21)
        Me.btnSeaarch.TabIndex = 4
        Me.btnSeaarch.Text = "Search"
        Me.btnSeaarch.UseVisualStyleBackColor = True
        '
        'lblFilter
        '
        Me.lblFilter.AutoSize = True
        Me.lblFilter.Location = New System.Drawing.Point(3, 5)
        Me.lblFilter.Name = "lblFilter"
        Me.lblFilter.Size = New System.Drawing.Size(32, 13)
        Me.lblFilter.TabIndex = 2
        Me.lblFilter.Text = "Filter:"
        '
        'txtFilter
        '
        Me.txtFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFilter.Location = New System.Drawing.Point(41, 5)
        Me.txtFilter.Name = "txtFilter"
        Me.txtFilter.Size = New System.Drawing.Size(870, 20)
        Me.txtFilter.TabIndex = 3
        '
        'tabControl
        '
        Me.tabControl.Controls.Add(Me.TabPage1)
        Me.tabControl.Controls.Add(Me.TabPage2)
        Me.tabControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabControl.Location = New System.Drawing.Point(0, 0)
        Me.tabControl.Name = "tabControl"
        Me.tabControl.SelectedIndex = 0
        Me.tabControl.Size = New System.Drawing.Size(1037, 239)
        Me.tabControl.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(1029, 213)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "TabPage1"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(1029, 213)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "TabPage2"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'lstlog
        '
        Me.lstlog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstlog.FormattingEnabled = True
        Me.lstlog.Location = New System.Drawing.Point(0, 0)
        Me.lstlog.Name = "lstlog"
        Me.lstlog.Size = New System.Drawing.Size(1037, 108)
        Me.lstlog.TabIndex = 0
        '
        'mnuRightClickLog
        '
        Me.mnuRightClickLog.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLstLogCopy, Me.mnuViewMainLog, Me.mnuViewVisibleLog, Me.mnuLstLogAnalyzeLog})
        Me.mnuRightClickLog.Name = "ContextMenuStrip1"
        Me.mnuRightClickLog.Size = New System.Drawing.Size(160, 92)
        '
        'mnuLstLogCopy
        '
        Me.mnuLstLogCopy.Name = "mnuLstLogCopy"
        Me.mnuLstLogCopy.Size = New System.Drawing.Size(159, 22)
        Me.mnuLstLogCopy.Text = "Copy"
        '
        'mnuViewMainLog
        '
        Me.mnuViewMainLog.Name = "mnuViewMainLog"
        Me.mnuViewMainLog.Size = New System.Drawing.Size(159, 22)
        Me.mnuViewMainLog.Text = "View Log"
        '
        'mnuViewVisibleLog
        '
        Me.mnuViewVisibleLog.Name = "mnuViewVisibleLog"
        Me.mnuViewVisibleLog.Size = New System.Drawing.Size(159, 22)
        Me.mnuViewVisibleLog.Text = "View Visible Log"
        '
        'mnuLstLogAnalyzeLog
        '
        Me.mnuLstLogAnalyzeLog.Name = "mnuLstLogAnalyzeLog"
        Me.mnuLstLogAnalyzeLog.Size = New System.Drawing.Size(159, 22)
        Me.mnuLstLogAnalyzeLog.Text = "Analyze Log"
        '
        'mnuRightClickSiteLog
        '
        Me.mnuRightClickSiteLog.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuViewSiteLog, Me.mnuAnalyseSiteLog})
        Me.mnuRightClickSiteLog.Name = "ContextMenuStrip1"
        Me.mnuRightClickSiteLog.Size = New System.Drawing.Size(145, 48)
        '
        'mnuViewSiteLog
        '
        Me.mnuViewSiteLog.Name = "mnuViewSiteLog"
        Me.mnuViewSiteLog.Size = New System.Drawing.Size(144, 22)
        Me.mnuViewSiteLog.Text = "View Site Log"
        '
        'mnuAnalyseSiteLog
        '
        Me.mnuAnalyseSiteLog.Name = "mnuAnalyseSiteLog"
        Me.mnuAnalyseSiteLog.Size = New System.Drawing.Size(144, 22)
        Me.mnuAnalyseSiteLog.Text = "Analyze Log"
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 24)
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.SplitContainer3)
        Me.SplitContainer2.Panel1MinSize = 0
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.SplitContainer1)
        Me.SplitContainer2.Size = New System.Drawing.Size(1141, 403)
        Me.SplitContainer2.SplitterDistance = 100
        Me.SplitContainer2.TabIndex = 3
        '
        'SplitContainer3
        '
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer3.IsSplitterFixed = True
        Me.SplitContainer3.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer3.Name = "SplitContainer3"
        Me.SplitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.tvSelector)
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.btnUpdate)
        Me.SplitContainer3.Size = New System.Drawing.Size(100, 403)
        Me.SplitContainer3.SplitterDistance = 373
        Me.SplitContainer3.TabIndex = 0
        '
        'tvSelector
        '
        Me.tvSelector.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvSelector.Location = New System.Drawing.Point(0, 0)
        Me.tvSelector.Name = "tvSelector"
        Me.tvSelector.Size = New System.Drawing.Size(100, 373)
        Me.tvSelector.TabIndex = 0
        '
        'btnUpdate
        '
        Me.btnUpdate.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnUpdate.Location = New System.Drawing.Point(0, 0)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(61, 26)
        Me.btnUpdate.TabIndex = 0
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1141, 449)
        Me.Controls.Add(Me.SplitContainer2)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmMain"
        Me.Text = "Form1"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer4.Panel1.ResumeLayout(False)
        Me.SplitContainer4.Panel1.PerformLayout()
        Me.SplitContainer4.Panel2.ResumeLayout(False)
        Me.SplitContainer4.ResumeLayout(False)
        Me.tabControl.ResumeLayout(False)
        Me.mnuRightClickLog.ResumeLayout(False)
        Me.mnuRightClickSiteLog.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        Me.SplitContainer3.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents lstlog As System.Windows.Forms.ListBox
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pbProgress As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents tslblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents tabControl As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents mnuViewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewResultsDir As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuRightClickLog As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuLstLogCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLstLogAnalyzeLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRightClickSiteLog As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuViewSiteLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAnalyseSiteLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewMainLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewVisibleLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFastView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuMemoryStatus As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenLogDirectory As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents txtFilter As System.Windows.Forms.TextBox
    Friend WithEvents lblFilter As System.Windows.Forms.Label
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents SplitContainer3 As System.Windows.Forms.SplitContainer
    Friend WithEvents tvSelector As System.Windows.Forms.TreeView
    Friend WithEvents SplitContainer4 As System.Windows.Forms.SplitContainer
    Friend WithEvents mnuTest As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenLogFiles As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCloseFiles As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ActionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents btnSeaarch As System.Windows.Forms.Button
    Friend WithEvents mnuClearVisibleLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEraseLogFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenGZ As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveCurrentTabs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRestoreTabs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRedoLast As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BatchToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDropAndRebuildDatabase As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStartAutoMaticMode As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStopRunningBatches As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRapidStat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDoDailyCleanup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenDirectoryRestricted As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuOpenLogFilesRestricted As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator

End Class
