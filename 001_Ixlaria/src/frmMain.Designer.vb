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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.pbProgress = New System.Windows.Forms.ToolStripProgressBar()
        Me.tslblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenRTT = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenCAPs = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewLastCAPFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuViewLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFastView = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuViewResultsDir = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuMemoryStatus = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAction = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClearTabs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClearVisibleLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEraseAllLogs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuanalyzeEntireLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSortMergeCap = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuActionClearMerge = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddtoMerge = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddwithOffset = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewMergeFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRTTtoText = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTimeJump = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAnalyzeCSTACap = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnu3KtoCAP = New System.Windows.Forms.ToolStripMenuItem()
        Me.RTPSeqToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTest = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTestLargeAddressAwareToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBatch = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDropDBforSites = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeleteTodaysData = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeleteOldData = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuForceAutoClean = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuStartAllBatches = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStopAllBatches = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRapidStatQuick = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRapidStatAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBatchOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDropAndCreateDB = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddSIPContext = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDropthenStartActive = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBatchExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.tabControl = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.lstlog = New System.Windows.Forms.ListBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.mnuRightClickLog = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuLstLogCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewMainLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewVisibleLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLstLogAnalyzeLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRightClickSiteLog = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuViewSiteLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAnalyseSiteLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.tabControl.SuspendLayout()
        Me.mnuRightClickLog.SuspendLayout()
        Me.mnuRightClickSiteLog.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.pbProgress, Me.tslblStatus})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 251)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(296, 22)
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
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuEdit, Me.mnuView, Me.mnuAction, Me.mnuBatch})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(296, 24)
        Me.MenuStrip1.TabIndex = 1
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpenRTT, Me.mnuOpenCAPs, Me.ToolStripSeparator1, Me.mnuExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(37, 20)
        Me.mnuFile.Text = "File"
        '
        'mnuOpenRTT
        '
        Me.mnuOpenRTT.Name = "mnuOpenRTT"
        Me.mnuOpenRTT.Size = New System.Drawing.Size(134, 22)
        Me.mnuOpenRTT.Text = "Open RTT"
        '
        'mnuOpenCAPs
        '
        Me.mnuOpenCAPs.Name = "mnuOpenCAPs"
        Me.mnuOpenCAPs.Size = New System.Drawing.Size(134, 22)
        Me.mnuOpenCAPs.Text = "Open CAP"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(131, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.F4), System.Windows.Forms.Keys)
        Me.mnuExit.Size = New System.Drawing.Size(134, 22)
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
        Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuViewLastCAPFile, Me.ToolStripSeparator6, Me.mnuViewLog, Me.mnuFastView, Me.ToolStripSeparator7, Me.mnuViewResultsDir, Me.ToolStripSeparator8, Me.mnuMemoryStatus})
        Me.mnuView.Name = "mnuView"
        Me.mnuView.Size = New System.Drawing.Size(44, 20)
        Me.mnuView.Text = "View"
        '
        'mnuViewLastCAPFile
        '
        Me.mnuViewLastCAPFile.Name = "mnuViewLastCAPFile"
        Me.mnuViewLastCAPFile.Size = New System.Drawing.Size(243, 22)
        Me.mnuViewLastCAPFile.Text = "Last Generated CAP File"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(240, 6)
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
        'mnuAction
        '
        Me.mnuAction.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuClearTabs, Me.mnuClearVisibleLog, Me.mnuEraseAllLogs, Me.mnuanalyzeEntireLog, Me.ToolStripSeparator9, Me.mnuSortMergeCap, Me.mnuActionClearMerge, Me.mnuAddtoMerge, Me.mnuAddwithOffset, Me.mnuViewMergeFile, Me.ToolStripSeparator10, Me.mnuRTTtoText, Me.mnuTimeJump, Me.mnuAnalyzeCSTACap, Me.mnu3KtoCAP, Me.RTPSeqToolStripMenuItem, Me.ToolStripSeparator11, Me.mnuTest, Me.mnuTestLargeAddressAwareToolStripMenuItem})
        Me.mnuAction.Name = "mnuAction"
        Me.mnuAction.Size = New System.Drawing.Size(54, 20)
        Me.mnuAction.Text = "Action"
        '
        'mnuClearTabs
        '
        Me.mnuClearTabs.Name = "mnuClearTabs"
        Me.mnuClearTabs.Size = New System.Drawing.Size(300, 22)
        Me.mnuClearTabs.Text = "Clear All Tabs"
        '
        'mnuClearVisibleLog
        '
        Me.mnuClearVisibleLog.Name = "mnuClearVisibleLog"
        Me.mnuClearVisibleLog.Size = New System.Drawing.Size(300, 22)
        Me.mnuClearVisibleLog.Text = "Clear Visible  Log"
        '
        'mnuEraseAllLogs
        '
        Me.mnuEraseAllLogs.Name = "mnuEraseAllLogs"
        Me.mnuEraseAllLogs.Size = New System.Drawing.Size(300, 22)
        Me.mnuEraseAllLogs.Text = "Erase All Log  Files"
        '
        'mnuanalyzeEntireLog
        '
        Me.mnuanalyzeEntireLog.Name = "mnuanalyzeEntireLog"
        Me.mnuanalyzeEntireLog.Size = New System.Drawing.Size(300, 22)
        Me.mnuanalyzeEntireLog.Text = "Analyze Log"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(297, 6)
        '
        'mnuSortMergeCap
        '
        Me.mnuSortMergeCap.Name = "mnuSortMergeCap"
        Me.mnuSortMergeCap.Size = New System.Drawing.Size(300, 22)
        Me.mnuSortMergeCap.Text = "Sort and Merge Cap Files to the Merge File"
        '
        'mnuActionClearMerge
        '
        Me.mnuActionClearMerge.Name = "mnuActionClearMerge"
        Me.mnuActionClearMerge.Size = New System.Drawing.Size(300, 22)
        Me.mnuActionClearMerge.Text = "Clear Merge File"
        '
        'mnuAddtoMerge
        '
        Me.mnuAddtoMerge.Name = "mnuAddtoMerge"
        Me.mnuAddtoMerge.Size = New System.Drawing.Size(300, 22)
        Me.mnuAddtoMerge.Text = "Add to Merge"
        '
        'mnuAddwithOffset
        '
        Me.mnuAddwithOffset.Name = "mnuAddwithOffset"
        Me.mnuAddwithOffset.Size = New System.Drawing.Size(300, 22)
        Me.mnuAddwithOffset.Text = "Add to Merge with Offset"
        '
        'mnuViewMergeFile
        '
        Me.mnuViewMergeFile.Name = "mnuViewMergeFile"
        Me.mnuViewMergeFile.Size = New System.Drawing.Size(300, 22)
        Me.mnuViewMergeFile.Text = "View Merge File in Wireshark"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(297, 6)
        '
        'mnuRTTtoText
        '
        Me.mnuRTTtoText.Name = "mnuRTTtoText"
        Me.mnuRTTtoText.Size = New System.Drawing.Size(300, 22)
        Me.mnuRTTtoText.Text = "Convert RTT File to Text"
        '
        'mnuTimeJump
        '
        Me.mnuTimeJump.Name = "mnuTimeJump"
        Me.mnuTimeJump.Size = New System.Drawing.Size(300, 22)
        Me.mnuTimeJump.Text = "Analyse Time Jump Shift in RTP Dump Log"
        '
        'mnuAnalyzeCSTACap
        '
        Me.mnuAnalyzeCSTACap.Name = "mnuAnalyzeCSTACap"
        Me.mnuAnalyzeCSTACap.Size = New System.Drawing.Size(300, 22)
        Me.mnuAnalyzeCSTACap.Text = "Analyze CSTA TCP Messages"
        '
        'mnu3KtoCAP
        '
        Me.mnu3KtoCAP.Name = "mnu3KtoCAP"
        Me.mnu3KtoCAP.Size = New System.Drawing.Size(300, 22)
        Me.mnu3KtoCAP.Text = "3K Trace to Ethereal"
        '
        'RTPSeqToolStripMenuItem
        '
        Me.RTPSeqToolStripMenuItem.Name = "RTPSeqToolStripMenuItem"
        Me.RTPSeqToolStripMenuItem.Size = New System.Drawing.Size(300, 22)
        Me.RTPSeqToolStripMenuItem.Text = "Analyse RTP Data"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(297, 6)
        '
        'mnuTest
        '
        Me.mnuTest.Name = "mnuTest"
        Me.mnuTest.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.T), System.Windows.Forms.Keys)
        Me.mnuTest.Size = New System.Drawing.Size(300, 22)
        Me.mnuTest.Text = "Test"
        '
        'mnuTestLargeAddressAwareToolStripMenuItem
        '
        Me.mnuTestLargeAddressAwareToolStripMenuItem.Name = "mnuTestLargeAddressAwareToolStripMenuItem"
        Me.mnuTestLargeAddressAwareToolStripMenuItem.Size = New System.Drawing.Size(300, 22)
        Me.mnuTestLargeAddressAwareToolStripMenuItem.Text = "Test Large Address Aware"
        '
        'mnuBatch
        '
        Me.mnuBatch.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDropDBforSites, Me.mnuDeleteTodaysData, Me.mnuDeleteOldData, Me.mnuForceAutoClean, Me.ToolStripSeparator5, Me.mnuStartAllBatches, Me.mnuStopAllBatches, Me.ToolStripSeparator2, Me.mnuRapidStatQuick, Me.mnuRapidStatAll, Me.ToolStripSeparator3, Me.mnuBatchOptions, Me.mnuDropAndCreateDB, Me.mnuAddSIPContext, Me.mnuDropthenStartActive, Me.ToolStripSeparator4, Me.mnuBatchExit})
        Me.mnuBatch.Name = "mnuBatch"
        Me.mnuBatch.Size = New System.Drawing.Size(49, 20)
        Me.mnuBatch.Text = "Batch"
        '
        'mnuDropDBforSites
        '
        Me.mnuDropDBforSites.Name = "mnuDropDBforSites"
        Me.mnuDropDBforSites.Size = New System.Drawing.Size(287, 22)
        Me.mnuDropDBforSites.Text = "Drop and Create DB for  Sites"
        '
        'mnuDeleteTodaysData
        '
        Me.mnuDeleteTodaysData.Name = "mnuDeleteTodaysData"
        Me.mnuDeleteTodaysData.Size = New System.Drawing.Size(287, 22)
        Me.mnuDeleteTodaysData.Text = "Delete Today's Data"
        '
        'mnuDeleteOldData
        '
        Me.mnuDeleteOldData.Name = "mnuDeleteOldData"
        Me.mnuDeleteOldData.Size = New System.Drawing.Size(287, 22)
        Me.mnuDeleteOldData.Text = "Delete Old Data"
        '
        'mnuForceAutoClean
        '
        Me.mnuForceAutoClean.Name = "mnuForceAutoClean"
        Me.mnuForceAutoClean.Size = New System.Drawing.Size(287, 22)
        Me.mnuForceAutoClean.Text = "Force Auto Cleanup"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(284, 6)
        '
        'mnuStartAllBatches
        '
        Me.mnuStartAllBatches.Name = "mnuStartAllBatches"
        Me.mnuStartAllBatches.Size = New System.Drawing.Size(287, 22)
        Me.mnuStartAllBatches.Text = "Start - All Batches"
        '
        'mnuStopAllBatches
        '
        Me.mnuStopAllBatches.Name = "mnuStopAllBatches"
        Me.mnuStopAllBatches.Size = New System.Drawing.Size(287, 22)
        Me.mnuStopAllBatches.Text = "Stop - All Batches"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(284, 6)
        '
        'mnuRapidStatQuick
        '
        Me.mnuRapidStatQuick.Name = "mnuRapidStatQuick"
        Me.mnuRapidStatQuick.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.R), System.Windows.Forms.Keys)
        Me.mnuRapidStatQuick.Size = New System.Drawing.Size(287, 22)
        Me.mnuRapidStatQuick.Text = "Rapid Stat - Quick"
        '
        'mnuRapidStatAll
        '
        Me.mnuRapidStatAll.Name = "mnuRapidStatAll"
        Me.mnuRapidStatAll.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
                    Or System.Windows.Forms.Keys.R), System.Windows.Forms.Keys)
        Me.mnuRapidStatAll.Size = New System.Drawing.Size(287, 22)
        Me.mnuRapidStatAll.Text = "Rapid Stat - All"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(284, 6)
        '
        'mnuBatchOptions
        '
        Me.mnuBatchOptions.Name = "mnuBatchOptions"
        Me.mnuBatchOptions.Size = New System.Drawing.Size(287, 22)
        Me.mnuBatchOptions.Text = "Options for Site - Manual"
        '
        'mnuDropAndCreateDB
        '
        Me.mnuDropAndCreateDB.Name = "mnuDropAndCreateDB"
        Me.mnuDropAndCreateDB.Size = New System.Drawing.Size(287, 22)
        Me.mnuDropAndCreateDB.Text = "Drop and Create DB for Site - Manual"
        '
        'mnuAddSIPContext
        '
        Me.mnuAddSIPContext.Name = "mnuAddSIPContext"
        Me.mnuAddSIPContext.Size = New System.Drawing.Size(287, 22)
        Me.mnuAddSIPContext.Text = "Add SIP Contexts to DB"
        '
        'mnuDropthenStartActive
        '
        Me.mnuDropthenStartActive.Name = "mnuDropthenStartActive"
        Me.mnuDropthenStartActive.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A), System.Windows.Forms.Keys)
        Me.mnuDropthenStartActive.Size = New System.Drawing.Size(287, 22)
        Me.mnuDropthenStartActive.Text = "Drop DB then Start Site - Manual"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(284, 6)
        '
        'mnuBatchExit
        '
        Me.mnuBatchExit.Name = "mnuBatchExit"
        Me.mnuBatchExit.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.F4), System.Windows.Forms.Keys)
        Me.mnuBatchExit.Size = New System.Drawing.Size(287, 22)
        Me.mnuBatchExit.Text = "Exit"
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
        Me.SplitContainer1.Panel1.Controls.Add(Me.tabControl)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.lstlog)
        Me.SplitContainer1.Size = New System.Drawing.Size(296, 227)
        Me.SplitContainer1.SplitterDistance = 98
        Me.SplitContainer1.TabIndex = 2
        '
        'tabControl
        '
        Me.tabControl.Controls.Add(Me.TabPage1)
        Me.tabControl.Controls.Add(Me.TabPage2)
        Me.tabControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabControl.Location = New System.Drawing.Point(0, 0)
        Me.tabControl.Name = "tabControl"
        Me.tabControl.SelectedIndex = 0
        Me.tabControl.Size = New System.Drawing.Size(296, 98)
        Me.tabControl.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(288, 72)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "TabPage1"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(288, 72)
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
        Me.lstlog.Size = New System.Drawing.Size(296, 121)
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
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(296, 273)
        Me.Controls.Add(Me.SplitContainer1)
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
        Me.tabControl.ResumeLayout(False)
        Me.mnuRightClickLog.ResumeLayout(False)
        Me.mnuRightClickSiteLog.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents lstlog As System.Windows.Forms.ListBox
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenRTT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenCAPs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAction As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBatch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pbProgress As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents tslblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents mnuClearVisibleLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tabControl As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents mnuBatchOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDropAndCreateDB As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStartAllBatches As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRapidStatQuick As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRapidStatAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDropthenStartActive As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuBatchExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeleteOldData As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTest As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewResultsDir As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuDropDBforSites As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRightClickLog As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuLstLogCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLstLogAnalyzeLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeleteTodaysData As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuanalyzeEntireLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRightClickSiteLog As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuViewSiteLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAnalyseSiteLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEraseAllLogs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStopAllBatches As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewMainLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewVisibleLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAnalyzeCSTACap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClearTabs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnu3KtoCAP As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuViewLastCAPFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAddSIPContext As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSortMergeCap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuActionClearMerge As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAddtoMerge As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAddwithOffset As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewMergeFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFastView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRTTtoText As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RTPSeqToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuTimeJump As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTestLargeAddressAwareToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuMemoryStatus As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuForceAutoClean As System.Windows.Forms.ToolStripMenuItem

End Class
