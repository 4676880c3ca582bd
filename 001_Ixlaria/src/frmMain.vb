' Hosts the main window: it settles the working directory and run mode at startup, starts the
' logger and the tab manager, and then drives periodic housekeeping from a once-a-second timer.
' Most menu and key handlers forward to the shared Sites, Tabs and logger objects. The grid
' handlers pull file IDs and call IDs from the selected rows and pass them to the capture and
' analysis tools. Load must finish AppPath, with its trailing separator, before anything builds a
' path from it, and FormClosed stops and waits for all sites before the logger is closed. Option
' Compare Text makes =, <> and similar string operators in this file case-insensitive, while .NET
' methods such as Equals, Contains and StartsWith stay case-sensitive.
Option Compare Text

Public Class frmMain

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'PATCH FOR MONO: VB LIB FILL SETTINGS BUG.
        If AppPath.StartsWith("\\") Then
            ' A starting AppPath that begins with two backslashes is a network path, so the
            ' default data directory falls back to RTTData on drive C. Otherwise it sits under
            ' AppPath. A stored "Path" setting wins over either default.
            AppPath = modMono.GetSetting(AppName, "Options", "Path", "c:" & DirSep & "RTTData")
        Else
            AppPath = modMono.GetSetting(AppName, "Options", "Path", AppPath & "RTTData")
        End If

        ' The spec string lists pipe-separated fields, each starting with a control kind and a key
        ' name. Later code reads the values back through Opt with those key names, as with
        ' MasterDir.
        MasterOptions = New clsOptions("TextBrowse,MasterDir,Master Directory|Check,DebugMode,,Debug Mode - Use with caution!", "IXLARIA Options", "Master", False, False)
        ' A non-empty Master Directory replaces the stored path. Because the command line is
        ' handled on the next lines, a -path= argument still overrides both.
        If MasterOptions.Opt("MasterDir") <> "" Then AppPath = MasterOptions.Opt("MasterDir")
        Dim CmdLine As String
        ' Besides returning the text for the startup log, this call can change AppPath,
        ' MasterMode, DisplayMode, DeviceList and Opt_Time_Gap_MS, so it must run before anything
        ' below reads them.
        CmdLine = HandleCommandLine(My.Application.CommandLineArgs)

        RapidStat = New clsRapidStat(tabControl)

        ' The directory has to exist before the logger opens its file inside it.
        If Not IO.Directory.Exists(AppPath) Then MkDir(AppPath)
        ' From here on AppPath always ends with the separator, so every later path is built by
        ' plain concatenation, such as AppPath & AppName & ".log".
        If Not AppPath.EndsWith(DirSep) Then AppPath &= DirSep

        'Start Logging
        lg = New clsLogger(lstlog, AppPath & AppName & ".log")

        'Check to see if we should do a vacuum/backup each day
        BoolVacuum = BoolOptEnhancedMode()

        Tabs = New clsTabs(tabControl, Me)

        ' When MultipleInstances reports another running instance, the user is warned and Close is
        ' requested.
        If MultipleInstances(Me) Then
            Dim warningText As String
            warningText = "Another instance of this process is already running" & vbCrLf
            warningText &= "With Application Path = " & AppPath & vbCrLf & "Program will not start"
            MessageBox.Show(warningText, "Only One Instance Allowed -- This instance will stop", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
        End If

        Dim tx As String
        ' IntPtr.Size is 4 bytes in a 32-bit process and 8 in a 64-bit one. IIf returns Object,
        ' hence the ToString.
        tx = IIf(IntPtr.Size = 4, " in 32", " in 64").ToString

        Log("Startup Ixlaria Version=" & Version() & tx & " bit mode, will use directory <" & AppPath & "> to save the results, MasterMode=" & MasterMode.ToString & " Command Line=" & CmdLine)

        Me.Text = "Ixlaria Ver=" & Version() & "   App Name=" & AppName

        RestoreFormParms(Me, "")

        'Start the Timer Last
        Timer1.Interval = 1000
        Timer1.Start()


        Try
            ' The stored setting comes back as a string, and "250" is used when none exists. If
            ' the conversion or the assignment throws, for example because the distance is outside
            ' what the splitter allows, the catch uses half the form height instead, computed with
            ' integer division.
            SplitContainer1.SplitterDistance = modMono.GetSetting(AppName, Me.Name, "Horizontal-Split", "250")
        Catch
            SplitContainer1.SplitterDistance = Me.Height \ 2
        End Try
        tslblStatus.Text = "Program Started"
        ' Seeds the VB random number generator used by Rnd.
        Randomize()

        DataTables = New clsDataTables


        ' The automatic-mode note is appended only when MasterMode is Automatic.
        Log("Ready " & IIf(MasterMode = ProgramMode.Automatic, " -- Will automatically start processing data in 5 seconds", "").ToString)

    End Sub

    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        'Stop All Sites
        Sites.StopAllSites()
        ' Waiting for every site to finish before Close and before the logger shuts down lets the
        ' final site work still write to the log.
        Sites.WaitforAllComplete()
        Sites.Close()
        ' The form's placement and the splitter position are stored so that Load can restore them
        ' next time.
        SaveFormParms(Me, "")
        modMono.SaveSetting(AppName, Me.Name, "Horizontal-Split", SplitContainer1.SplitterDistance)

        Log("Ixlaria Ended Normally")
        ' The logger closes last because the Log call just above still needs it.
        lg.Close()

    End Sub

    Private Sub frmMain_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        ' Placement is saved after each resize as well as at close, so it survives even if the
        ' program does not end normally.
        SaveFormParms(Me, "")
    End Sub

    Private Sub frmMain_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        ' The static buffer keeps every typed character across calls, so the checks below match
        ' the last three keys typed. For example, typing 9, 8, 7 leaves the buffer ending in
        ' "987".
        Static s As String = ""
        s &= e.KeyChar
        ' "987" switches to automatic batch processing, and "123" switches back to user-driven
        ' graph mode.
        If s.EndsWith("987") Then
            Log("Batch Mode Activated")
            MasterMode = ProgramMode.Automatic
            DisplayMode = UserMode.Batch
        End If
        If s.EndsWith("123") Then
            Log("Graph Mode Activated")
            DisplayMode = UserMode.Graph
            MasterMode = ProgramMode.UserMode
        End If

    End Sub

    Private Sub frmMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Escape only asks the sites to stop and returns at once, without waiting and without
        ' closing the form.
        If e.KeyCode = Keys.Escape Then
            Log("Program Got ESC -- Will stop reading new data as soon as practical")
            Sites.StopAllSites()
            Exit Sub
        End If
        ' Comparison binds tighter than And in VB, so this reads as Control held and the key is D.
        ' The form closes only after all sites have completed.
        If e.Control And e.KeyCode = Keys.D Then
            Log("Program Got Control-d -- Will exit as soon as practical")
            Sites.StopAllSites()
            Sites.WaitforAllComplete()
            Me.Close()
            Exit Sub
        End If
        ' Any other key goes to the tab manager, whose return value decides whether the keystroke
        ' counts as handled.
        e.Handled = Tabs.KeyStroke(e.KeyCode)
    End Sub


    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' N counts ticks. With the interval of 1000 ms set in Load, N is roughly the number of
        ' seconds since the timer started, and all the Mod checks below schedule work on it.
        Static N As Long = 0
        Dim s As String

        Try

            N += 1

            ' Creating shutdown-<AppName>.txt in the data directory ends the program from outside.
            ' The file is deleted first, so the next start is not closed by the same file.
            If IO.File.Exists(AppPath & "shutdown-" & AppName & ".txt") Then
                KillFileNoTest(AppPath & "shutdown-" & AppName & ".txt")
                Me.Close()
            End If

            '---------------------------------
            '
            'Dynamic Config Section

            'Reload Context Info every 60 seconds
            If N Mod 60 = 0 Then

                'For Dynamic Contexts
                If IO.File.Exists(AppPath & "ixlaria_context.conf") Then
                    s = ""

                    'Dynamic?  Let's add or delete some threads
                    If System.Text.RegularExpressions.Regex.IsMatch(AppName.ToUpper, "CTX[1-8]") Then
                        DeviceList = getContexts(AppPath & "ixlaria_context.conf")
                    End If

                    ' Builds a space-separated list of the context names for the log line below.
                    For Each tp As DevType In DeviceList

                        s &= " " & tp.ToString
                    Next

                    Log("Current contexts: " & DeviceList.Count & ":" & s)
                End If

                'Sanity
                If DeviceList.Contains(DevType.H8K) And Not DeviceList.Contains(DevType.CDR) Then DeviceList.Add(DevType.CDR)

                ' An empty device list ends the program, except for the names IXLARIA and
                ' IXLARIA-CTX1.
                If DeviceList.Count = 0 And Not (AppName.ToUpper = "IXLARIA" Or AppName.ToUpper = "IXLARIA-CTX1") Then
                    Log("Info -- No contexts to process.  Exiting...")
                    Me.Close()
                End If
            End If

            ' The logger's Flush is given the tick count on every tick.
            lg.Flush(N)

            ' A full garbage collection is forced every 5 ticks. Free disk space is checked at
            ' ticks 30, 330, 630 and so on, which is every 300 ticks offset by 30.
            If N Mod 5 = 0 Then GC.Collect()
            If N Mod 300 = 30 Then
                TestAvailableSpace(100)
            End If

            'If n mod 900 = 0  then do a rapid stat -- wait 10 to see if gui is running
            If N Mod 900 = 100 And MasterMode = ProgramMode.Automatic And Not DbVacuumInProgress Then

                ' A rapid stat runs at ticks 100, 1000, 1900 and so on, only in automatic mode and
                ' never while a database vacuum is running. It runs on its own thread with True,
                ' the same as the Rapid Stat All menu.
                If Not RapidStat Is Nothing Then RapidStat.Clear()

                Dim t As New Threading.Thread(AddressOf RapidStatStart)
                t.Start(True)

            End If
            ' Tabs and Sites get the tick count each second for their own periodic work.
            Tabs.Timer(N)
            Sites.Timer(N)

        Catch ex As Exception
            ' Any exception is logged and the rest of this tick is skipped. The timer keeps
            ' running, so the next tick starts the work again.
            Log("Timer Routine", ex, "Source=" & ex.Source)


        End Try

    End Sub

    Private Sub lstLog_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles lstlog.KeyPress
        ' Ctrl+C arrives in KeyPress as character code 3, so this copies the log list.
        If Asc(e.KeyChar) = 3 Then
            lg.Copy()
        End If
    End Sub


    ''' <summary>
    ''' Arguments are lower-cased before matching; a -path= value keeps its case. Later
    ''' arguments override earlier ones for the mode settings. The returned text lists every
    ''' argument for the startup log.
    ''' </summary>
    Function HandleCommandLine(ByVal Commands As System.Collections.ObjectModel.ReadOnlyCollection(Of String)) As String
        Dim s As String = ""
        Dim s2 As String = "Parms <"

        Try

            For Each Arg As String In Commands
                ' Each argument is matched in lower case and also recorded in the parameter text,
                ' separated by "|". For example, "-auto -device=h8k" gives "Parms
                ' <-auto|-device=h8k|" before RemoveLast is applied.
                s = Arg.ToLower
                s2 &= s & "|"
                If s.StartsWith("-auto") Then
                    DisplayMode = UserMode.Batch
                    MasterMode = ProgramMode.Automatic
                End If
                If s.StartsWith("-batch") Then
                    DisplayMode = UserMode.SuperUser
                    MasterMode = ProgramMode.UserMode
                End If

                ' A path argument also forces automatic batch mode, the same as -auto.
                If s.StartsWith("-path=") Then
                    DisplayMode = UserMode.Batch
                    MasterMode = ProgramMode.Automatic
                    ' The original argument is split here, not the lower-cased copy, so the path
                    ' keeps its case.
                    AppPath = Arg.Split("=")(1)
                    ' A path with neither ":" nor "\\" (nor a leading "/") is taken as relative to
                    ' the program directory. Example: "-path=data" becomes "<exe dir>\data".
                    If Not (AppPath.Contains(":") Or AppPath.Contains("\\") Or AppPath.StartsWith("/")) Then AppPath = My.Application.Info.DirectoryPath & DirSep & AppPath
                End If

                'If the Device List is Dynamic override
                If s.StartsWith("-device=") Then
                    Dim sx As String = ""

                    ' The device names come from the lower-cased argument and are upper-cased
                    ' before the lookup. An empty value leaves DeviceList unchanged, and otherwise
                    ' the list is cleared and rebuilt.
                    sx = s.Split("=")(1).Trim
                    If sx <> "" Then
                        DeviceList.Clear()

                        For Each str As String In sx.Split(",")
                            ' Enum.IsDefined with a string is case-sensitive, hence the ToUpper.
                            ' Unknown names are skipped silently, so "-device=h8k,foo" keeps only
                            ' H8K, and a list of only unknown names leaves DeviceList empty.
                            If [Enum].IsDefined(GetType(DevType), str.ToUpper) Then
                                DeviceList.Add(CType([Enum].Parse(GetType(DevType), str.ToUpper), DevType))
                            End If
                        Next
                    End If

                End If

                'Debug Override of Time Gaps
                If s.StartsWith("-timegapms=") Then
                    ' The text after "=" is assigned straight to Opt_Time_Gap_MS. If that
                    ' assignment throws, the catch below handles it.
                    Opt_Time_Gap_MS = (s.Split("="))(1)
                End If
            Next

            ' H8K processing always brings CDR with it. The timer repeats this rule whenever it
            ' reloads the contexts.
            If DeviceList.Contains(DevType.H8K) And Not DeviceList.Contains(DevType.CDR) Then DeviceList.Add(DevType.CDR)

            Return RemoveLast(s2.Trim)

        Catch ex As Exception
            ' On any exception the failing argument is logged, and the parameter text built so far
            ' is returned without RemoveLast and without the H8K/CDR step.
            Log("Command line is invalid for parm s=" & s)
            Return s2.Trim
        End Try


    End Function

    ''' <summary>
    ''' Has no Handles clause, so it runs only for grids it is attached to with AddHandler. Code 3
    ''' is Ctrl+C, and the copy always takes the currently selected grid.
    ''' </summary>
    Sub DGV_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

        If Asc(e.KeyChar) = 3 Then
            clsTabs.CopytoClipBoard(Tabs.SelectedDGV)
        End If

    End Sub
    Sub DGV_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        Dim DGV As DataGridView
        Dim ht As DataGridView.HitTestInfo
        Dim s As String = ""
        Dim FN As String
        Try
            ' The grid comes from the selected tab, not from sender. The hit test tells which row
            ' and column sit under the pointer.
            DGV = Tabs.SelectedDGV
            ht = DGV.HitTest(e.X, e.Y)
            s &= "Mouse Down Event " & e.Button.ToString

            ' On the Site Status grid, any button pressed on a data row records that row's
            ' first-column site name for the site menus and shows the site log menu. Nothing else
            ' is done.
            If DGV.Name = "Site Status" And ht.RowIndex >= 0 Then
                Sites.SelectedSite = DGV.Item(0, ht.RowIndex).Value.ToString
                mnuRightClickSiteLog.Show(DGV, e.X, e.Y)
                Exit Sub
            End If

            If e.Button = MouseButtons.Right Then
                ' RowIndex is -1 on the column header row, and also where no row was hit, so a
                ' right click there opens the filter dialog, while a right click on a row opens a
                ' context menu built for this grid.
                If ht.RowIndex = -1 Then
                    SetupFilter(DGV, ht)
                Else
                    SetupRightClick(DGV).Show(DGV, e.X, e.Y)
                End If
            End If

            If e.Button = MouseButtons.Left Then 'Left Mouse
                With ht


                    ' On the Program_Status tab a left click treats the clicked cell's text as a
                    ' file path and opens the file in notepad, but only if the file exists.
                    If Tabs.SelectedTab = "Program_Status" And ht.RowIndex <> -1 Then

                        FN = DGV.Item(.ColumnIndex, .RowIndex).Value.ToString

                        If IO.File.Exists(FN) Then
                            modMono.Shell("notepad """ & FN & """", AppWinStyle.NormalFocus, False, -1)
                        End If
                    End If

                    s &= "row=" & .RowIndex & " col=" & .ColumnIndex

                    If (.RowIndex >= 0) And (.ColumnIndex >= 0) Then
                        s &= " header=" & DGV.Columns(.ColumnIndex).HeaderText
                    End If

                End With

            End If

        Catch ex As Exception
            Log("DGV_MouseDown", ex, "")
        End Try
    End Sub

    Private Sub mnuOpenRTT_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOpenRTT.Click
        'MANUALLY PROCESS FILE
        Dim RTTFiles As String()

        RTTFiles = OpenMultiFileDialog("RTT", "RTT files (*.gz)(oprtt*.*)(*.txt)(*.raw)|*.gz;oprtt*;*.txt;*.raw|All files (*.*)|*.*")
        ' A cancelled or empty selection gives a zero-length array, so nothing is processed.
        If RTTFiles.Length > 0 Then
            Sites.ManuallyProcessFiles(RTTFiles, FileType.RTT)
        End If
    End Sub
    Private Sub mnuOpenCAPs_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOpenCAPs.Click
        'MANUALLY PROCESS FILE
        Dim CapFiles As String()

        CapFiles = OpenMultiFileDialog("CAP", "Cap files (*.cap;*.pcap;*.gz)|*.cap;*.pcap;*.gz|All files (*.*)|*.*")
        If CapFiles.Length > 0 Then
            Sites.ManuallyProcessFiles(CapFiles, FileType.CAP)
        End If
    End Sub

    Private Sub mnuLstLogCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        lg.Copy()
    End Sub

    Private Sub mnuDGVCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        clsTabs.CopytoClipBoard(Tabs.SelectedDGV)
    End Sub


    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub mnuEditOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditOptions.Click
        MasterOptions.ShowDialog()

        ' AppPath always carries a trailing separator, so the separator is added before comparing.
        ' Because of Option Compare Text the comparison ignores case. A change takes effect for
        ' paths built from now on, and a restart is suggested.
        Dim tmp As String = MasterOptions.Opt("MasterDir") & DirSep

        If tmp <> AppPath Then
            MsgBox("Master Directory Changed -- Suggest Restart of Ixlaria", MsgBoxStyle.Exclamation)
            AppPath = tmp
        End If


    End Sub

    Private Sub mnuBatchExit_Click(sender As System.Object, e As System.EventArgs) Handles mnuBatchExit.Click
        Me.Close()
    End Sub

    Private Sub mnuBatchOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBatchOptions.Click
        ' Acts on Sites.SelectedSite, which is set when a row of the Site Status grid is clicked.
        Sites.ShowOptionsSelectedSite()
    End Sub

    Private Sub mnuDeleteOldData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteOldData.Click
        ' False here and True in the delete-today's-data handler are the only difference between
        ' the two menu entries.
        Sites.DeleteOldData(False)

    End Sub

    Private Sub mnuStartAllBatches_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStartAllBatches.Click
        Sites.AutomaticallyProcessAllFilesAllSites()

    End Sub

    Private Sub mnuRapidStatQuick_Click(sender As System.Object, e As System.EventArgs) Handles mnuRapidStatQuick.Click

        If Not RapidStat Is Nothing Then RapidStat.Clear()
        Dim t As New Threading.Thread(AddressOf RapidStatStart)
        ' The quick variant passes False to RapidStatStart, while Rapid Stat All and the timer
        ' pass True.
        t.Start(False)

    End Sub

    Private Sub mnuRapidStatAll_Click(sender As System.Object, e As System.EventArgs) Handles mnuRapidStatAll.Click

        If Not RapidStat Is Nothing Then RapidStat.Clear()
        Dim t As New Threading.Thread(AddressOf RapidStatStart)
        t.Start(True)

    End Sub
    ''' <summary>
    ''' Takes Object because Thread.Start passes one argument of that type; CBool turns it back into
    ''' the database flag.
    ''' </summary>
    Sub RapidStatStart(ByVal DODataBase As Object)
        If Not RapidStat Is Nothing Then
            RapidStat.Start(CBool(DODataBase))
        End If
    End Sub

    Private Sub mnuTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTest.Click

        If MsgBox("Only to be used by Author -- unexpected results are possible -- Continue?", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Exit Sub
        Dim dt As Date = GetTimefromFN("oprtt_trace.raw.20101102134632.118.gz")


    End Sub

    Private Sub mnuViewResultsDir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewResultsDir.Click
        Dim myProcess As New System.Diagnostics.Process()
        ' Starting a process on a directory path opens that folder through the shell.
        myProcess.StartInfo = New ProcessStartInfo(AppPath)
        myProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
        myProcess.Start()

    End Sub


    Private Sub mnuViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewLog.Click
        lg.View()
    End Sub
    Private Sub mnuDropAndCreateDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDropAndCreateDB.Click

        DropandCreateDB(False)


    End Sub
    ''' <summary>
    ''' The options are the Manual site's config.ini, as File > Open takes them. This spec string
    ''' is repeated in DisplayTable and mnuAddSIPContext, and the copies must list the same fields.
    ''' </summary>
    Sub DropandCreateDB(ByVal Auto As Boolean)
        Dim DummyOptions As New clsOptions("Combo,Profile,Site,Default|Space,,|Text,IP,IP Address DB|Text,UserName,User Name|Text,Password,Password|Text,DBName,Data Base Name|Combo,DBType,Data Base Type,MYSQL,SQLite|TextBrowse,DataDIR,8K RTT Dir|TextBrowse,AuxRGDirectory,RG's CAP Dir|TextBrowse,AuxPhoneDirectory,Phone's CAP Dir|TextBrowse,OSSDirectory,SBC Dir|TextBrowse,OBDirectory,Open Branch Dir|TextBrowse,CDRDirectory,CDR Dir|Text,SIPRegExp,SIP Log SIP Msgs Matching|Text,DBConfigPath,SQLite DB Path|Text,Opt_Dump_Register_Regexp,RegExp for SIP Registers|Text,Opt_Dump_SIP_Regexp,RegExp for SIP Messages|Number,DaysinRear,Days in Rear,10|Number,FilesEachCycle,Files Each Cycle,200|Number,CleanDaysinRear,Clean Days in Rear,10|Number,MinNumberofFiles,Min Number of Files,1|Check,MakeCapandEventFiles,,Make CAP and Event File|Check,AgeRTTFiles,,Age RTT Files|Check,DoPerformanceCollection,,Enable V5+ Performance Collection,0|Check,enablePerformanceThreshold,,Perf Values Based upon Thresholds,1|Check,Opt_Save_Info_Messages,,Save Info Messages,1|Check,Opt_Save_Options,,Save Options Messages,1|Check,SubNotifytoDB,,Save Subscribe - Notify in DB,1|Check,Opt_Save_DNB_Star_2x,,Save DNB's with *2x,1|Check,Opt_Show_Phone_Codecs,,Save Phone Codecs in Log,0|Check,Opt_Slow_Cleanup,,Do a Slow Cleanup of the DataBase,0|Number,DBPartition,Database Mode,0|Number,VacuumDataBase,Vacuum Database,0|Number,LegacyMode,Legacy Mode,0|Number,RAMDriveUsage,Use RAM Drive,0|Number,Opt_BelvabexTest,Options - Testing,0", "Batch Options", "Batch", False, False)
        Dim Options As New clsBatch.clsBatchOptions("Combo,Profile,Site,Default|Space,,|Text,IP,IP Address DB|Text,UserName,User Name|Text,Password,Password|Text,DBName,Data Base Name|Combo,DBType,Data Base Type,MYSQL,SQLite|TextBrowse,DataDIR,8K RTT Dir|TextBrowse,AuxRGDirectory,RG's CAP Dir|TextBrowse,AuxPhoneDirectory,Phone's CAP Dir|TextBrowse,OSSDirectory,SBC Dir|TextBrowse,OBDirectory,Open Branch Dir|TextBrowse,CDRDirectory,CDR Dir|Text,SIPRegExp,SIP Log SIP Msgs Matching|Text,DBConfigPath,SQLite DB Path|Text,Opt_Dump_Register_Regexp,RegExp for SIP Registers|Text,Opt_Dump_SIP_Regexp,RegExp for SIP Messages|Number,DaysinRear,Days in Rear,10|Number,FilesEachCycle,Files Each Cycle,200|Number,CleanDaysinRear,Clean Days in Rear,10|Number,MinNumberofFiles,Min Number of Files,1|Check,MakeCapandEventFiles,,Make CAP and Event File|Check,AgeRTTFiles,,Age RTT Files|Check,DoPerformanceCollection,,Enable V5+ Performance Collection,0|Check,enablePerformanceThreshold,,Perf Values Based upon Thresholds,1|Check,Opt_Save_Info_Messages,,Save Info Messages,1|Check,Opt_Save_Options,,Save Options Messages,1|Check,SubNotifytoDB,,Save Subscribe - Notify in DB,1|Check,Opt_Save_DNB_Star_2x,,Save DNB's with *2x,1|Check,Opt_Show_Phone_Codecs,,Save Phone Codecs in Log,0|Check,Opt_Slow_Cleanup,,Do a Slow Cleanup of the DataBase,0|Number,DBPartition,Database Mode,0|Number,VacuumDataBase,Vacuum Database,0|Number,LegacyMode,Legacy Mode,0|Number,RAMDriveUsage,Use RAM Drive,0|Number,Opt_BelvabexTest,Options - Testing,0")
        ' The options directory is set before InitOptions reads the Manual site's config.ini.
        Options.OptionsDirectoryName = AppPath
        Options.InitOptions(AppPath & "Manual" & DirSep & "config.ini", False, False)

        'Init the DataTables
        DataTables.CheckDB("Test", Options, Auto, True, True, DevType.H8K, #1/1/1980#)

    End Sub
    Private Sub tabControl_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tabControl.SelectedIndexChanged

        ' The guard skips selection changes raised while Tabs is still Nothing. Otherwise the
        ' status bar shows the text SelectionChanged returns.
        If Not Tabs Is Nothing Then tslblStatus.Text = Tabs.SelectionChanged
    End Sub

    ''' <summary>
    ''' Shows the filter dialog for the given grid and, when a filter comes back, shows the filtered
    ''' rows on a Selected_Data tab. A header column is preselected only when the click hit a real
    ''' column.
    ''' </summary>
    Sub SetupFilter(ByVal dg As DataGridView, ByVal info As DataGridView.HitTestInfo)
        frmFilterList.DGV_Source = dg
        If info.ColumnIndex >= 0 Then frmFilterList.ColumnNumber = info.ColumnIndex
        frmFilterList.ShowDialog()
        ' An empty Filter, for example after the dialog is cancelled, leaves everything as it was.
        If frmFilterList.Filter = "" Then Exit Sub

        Log("Return Filter=" & frmFilterList.Filter)

        Try
            Dim DV As DataView

            ' On the Selected_Data tab the grid is already bound to a DataView, so the new filter
            ' replaces that view's RowFilter instead of building a new view.
            If Tabs.SelectedTab = "Selected_Data" Then
                DV = dg.DataSource
            Else
                Dim DT As DataTable
                DT = dg.DataSource
                ' Other grids are bound to a DataTable, so a new view is made over it, sorted by
                ' Date when that column exists.
                DV = New DataView(DT)
                If DT.Columns.Contains("Date") Then DV.Sort = "Date"
            End If

            ' A RowFilter with bad syntax, or a DataSource of an unexpected type, throws here or
            ' above. The catch logs the filter text and leaves the tabs as they were.
            DV.RowFilter = frmFilterList.Filter
            ' The old Selected_Data tab is deleted before a new one with the same name is created
            ' from the view.
            Tabs.DeleteTab("Selected_Data")
            Tabs.DataTabletoNewTab("Selected_Data", DV, dg)
            Tabs.SelectTab("Selected_Data")
        Catch ex As Exception
            Log("SetFilter", ex, "Had an issue trying to process filter=" & frmFilterList.Filter)
        End Try

    End Sub
    ''' <summary>
    ''' Created once for the form and reused in every context menu that SetupRightClick builds; the
    ''' Handles clauses below wire their Click events.
    ''' </summary>
    Private WithEvents mnuMakeWireShark As New ToolStripMenuItem("Make Wireshark of Selected Rows")
    Private WithEvents mnuCopy As New ToolStripMenuItem("Copy Data")
    Private WithEvents mnuEditData As New ToolStripMenuItem("Edit Data Item")
    Private WithEvents mnuDisplayTable As New ToolStripMenuItem("Display Table Data")
    Private WithEvents mnuCopyFiles As New ToolStripMenuItem("Copy Files")
    Private WithEvents mnuRunDATTool As New ToolStripMenuItem("Run Dat Tool on Selected Rows")
    Private WithEvents mnuRefreshPage As New ToolStripMenuItem("Refresh")
    Private WithEvents mnuDeleteTab As New ToolStripMenuItem("Delete Tab")

    ''' <summary>
    ''' Builds WireShark.cap in the data directory from the selected rows and opens it in Wireshark
    ''' only when MakeCapfromIDsDNs reports success.
    ''' </summary>
    Private Sub MakeWireShark(Sender As Object, E As EventArgs) Handles mnuMakeWireShark.Click
        Dim FNs As String()
        Dim IDs As List(Of String)

        FNs = GetFiles(Tabs.SelectedDGV)
        IDs = GetIDs(Tabs.SelectedDGV)
        ' When the grid has no file column, files are looked up through the call-ID tables
        ' instead. Because IDs is passed ByRef, signatures in it may be replaced by call IDs, so
        ' the IDs logged and used below can differ from those selected.
        If FNs.Length = 0 Then FNs = GetFiles(IDs)
        lg.logAr("WireShark Files", FNs)
        lg.logAr("WireShark IDs", IDs.ToArray)
        Dim CapFile As String = AppPath & "WireShark.cap"
        If New clsCAPReader().MakeCapfromIDsDNs(IDs.ToArray, FNs, CapFile) Then ViewFileinWireShark(CapFile, "")

    End Sub
    Private Sub DoCopy(sender As Object, e As EventArgs) Handles mnuCopy.Click
        clsTabs.CopytoClipBoard(Tabs.SelectedDGV)
    End Sub
    ''' <summary>
    ''' Edits one option in a grid laid out with option names in column 0 and one column per site,
    ''' its header being the site name. The first selected cell gives the site, option and current
    ''' value.
    ''' </summary>
    Private Sub DoEditData(sender As Object, e As EventArgs) Handles mnuEditData.Click
        Dim Cell As DataGridViewCell
        Dim DGV As DataGridView
        Dim S As String
        Dim NewValue As String
        Dim Data As String
        Dim Site As String
        Dim OptionName As String

        DGV = Tabs.SelectedDGV
        Cell = DGV.SelectedCells(0)
        Data = DGV.Item(Cell.ColumnIndex, Cell.RowIndex).Value.ToString
        Site = DGV.Columns(Cell.ColumnIndex).HeaderText
        OptionName = DGV.Item(0, Cell.RowIndex).Value.ToString
        S = " Site=" & Site & " Option=" & OptionName & " Value=" & Data
        Log("Edit Option Data for" & S)

        ' Column 0 holds option names, so a click there is logged and nothing else happens.
        If Cell.ColumnIndex = 0 Then Exit Sub 'Do nothing

        NewValue = InputBox("Would you like to change --> " & OptionName & " for Site --> " & Site & "?" & vbCrLf & "Enter a space to remove Option", "Change Option", Data)
        ' InputBox returns an empty string on Cancel and when cleared, and both leave the option
        ' alone. A single space is a real value, which the prompt describes as removing the
        ' option.
        If NewValue.Equals("") Then Exit Sub 'Do Nothing

        If Sites.EditOptionforSite(Site, OptionName, NewValue) Then
            ' After a successful edit a full rapid stat is started to refresh the displayed data.
            mnuRapidStatAll_Click(sender, e)
        Else
            MsgBox("Unable to Update " & S & " config.ini does not exisit or option not found")
        End If

        DGV = Nothing
    End Sub
    ''' <summary>
    ''' Opens a grid laid out with table names in column 0 and one column per site, and shows up to
    ''' 10000 rows of the chosen table for the chosen site. Column 0 and header cells are refused.
    ''' </summary>
    Private Sub DoDisplayTable(sender As Object, e As EventArgs) Handles mnuDisplayTable.Click
        Dim Cell As DataGridViewCell
        Dim DGV As DataGridView
        Dim Site As String
        Dim SQL As String
        Dim Table As String

        DGV = Tabs.SelectedDGV
        Cell = DGV.SelectedCells(0)
        If Cell.ColumnIndex = 0 Or Cell.RowIndex = -1 Then
            MsgBox("Please Select a cell with a number in it", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' A header such as "Main_2" is cut at the first underscore to "Main", which must match the
        ' site's directory name under AppPath.
        Site = DGV.Columns(Cell.ColumnIndex).HeaderText

        'Test for AbrevSiteName
        If Site.Contains("_") Then Site = Site.Split("_")(0)
        Table = DGV.Item(0, Cell.RowIndex).Value.ToString

        Log("Display Table Data for Site " & Site & " Table=" & Table)

        ' FormSQL receives the query with the %t% placeholder and the table name. The row limit
        ' keeps large tables from filling the grid.
        SQL = FormSQL("Select * from %t% limit 10000", Table)
        DisplayTable(Site, SQL, Table, DGV.Name)
        DGV = Nothing

    End Sub
    ''' <summary>
    ''' Reloads a table tab made by DisplayTable. Such tabs are named Site-Table, which is also why
    ''' SetupRightClick offers Refresh only for grid names containing "-".
    ''' </summary>
    Private Sub DoRefreshTable(sender As Object, e As EventArgs) Handles mnuRefreshPage.Click
        Dim Tmp As String()
        Dim SQL As String
        Dim DGV As DataGridView

        DGV = Tabs.SelectedDGV
        ' Only the first two parts are used, so this works only when neither the site nor the
        ' table name contains "-".
        Tmp = DGV.Name.Split("-")

        Log("Refresh Table Data for Site " & Tmp(0) & " Table=" & Tmp(1))

        SQL = FormSQL("Select * from %t% limit 10000", Tmp(1))
        DisplayTable(Tmp(0), SQL, Tmp(1), DGV.Name)
        DGV = Nothing

    End Sub

    ''' <summary>
    ''' Reads the site's config.ini from AppPath\Site, opens that site's database, runs the query
    ''' and shows the result on a tab named Site-Table, replacing the shown tab of that name.
    ''' </summary>
    Sub DisplayTable(ByVal Site As String, ByVal SQL As String, ByVal Table As String, ByVal TabName As String)
        Dim DB As DataBase
        Dim DT As DataTable
        Dim Options As New clsBatch.clsBatchOptions("Combo,Profile,Site,Default|Space,,|Text,IP,IP Address DB|Text,UserName,User Name|Text,Password,Password|Text,DBName,Data Base Name|Combo,DBType,Data Base Type,MYSQL,SQLite|TextBrowse,DataDIR,8K RTT Dir|TextBrowse,AuxRGDirectory,RG's CAP Dir|TextBrowse,AuxPhoneDirectory,Phone's CAP Dir|TextBrowse,OSSDirectory,SBC Dir|TextBrowse,OBDirectory,Open Branch Dir|TextBrowse,CDRDirectory,CDR Dir|Text,SIPRegExp,SIP Log SIP Msgs Matching|Text,DBConfigPath,SQLite DB Path|Text,Opt_Dump_Register_Regexp,RegExp for SIP Registers|Text,Opt_Dump_SIP_Regexp,RegExp for SIP Messages|Number,DaysinRear,Days in Rear,10|Number,FilesEachCycle,Files Each Cycle,200|Number,CleanDaysinRear,Clean Days in Rear,10|Number,MinNumberofFiles,Min Number of Files,1|Check,MakeCapandEventFiles,,Make CAP and Event File|Check,AgeRTTFiles,,Age RTT Files|Check,DoPerformanceCollection,,Enable V5+ Performance Collection,0|Check,enablePerformanceThreshold,,Perf Values Based upon Thresholds,1|Check,Opt_Save_Info_Messages,,Save Info Messages,1|Check,Opt_Save_Options,,Save Options Messages,1|Check,SubNotifytoDB,,Save Subscribe - Notify in DB,1|Check,Opt_Save_DNB_Star_2x,,Save DNB's with *2x,1|Check,Opt_Show_Phone_Codecs,,Save Phone Codecs in Log,0|Check,Opt_Slow_Cleanup,,Do a Slow Cleanup of the DataBase,0|Number,DBPartition,Database Mode,0|Number,VacuumDataBase,Vacuum Database,0|Number,LegacyMode,Legacy Mode,0|Number,RAMDriveUsage,Use RAM Drive,0|Number,Opt_BelvabexTest,Options - Testing,0")

        Options.InitOptions(AppPath & Site & "\config.ini", False, True, False)
        ' An empty DBType is taken to mean the site's options could not be read.
        If Options.Opt("DBType").Equals("") Then
            MsgBox("Could not find Options for Site=" & Site & vbCrLf & "Unable to proceed", MsgBoxStyle.Critical)
            Exit Sub
        End If
        DB = GetDB(Me.Name, Options, DevType.H8K)


        If Not DB.OpenDB(Options, DevType.H8K, True, Date.Today) Then
            Log("Error -- Can not open DataBase -- check options and try again")
            Exit Sub
        End If

        ' The result is loaded into a DataTable before the database is closed at the end.
        DT = DB.DBtoDT(SQL, Table)


        Dim NewTabName As String = Site & "-" & Table
        DataTables.InitDGV(NewTabName, DataTables.GetControl(Table), Tabs.SetupTab(NewTabName), DT, "", "Asc")
        Tabs.SelectTab(NewTabName)
        ' The DataTable is already bound to the grid, so closing the database here does not clear
        ' the tab.
        DB.Close()

    End Sub
    ''' <summary>
    ''' Collects file names and IDs the same way MakeWireShark does, including the ID-table
    ''' fallback, and passes both to the data analysis tool.
    ''' </summary>
    Private Sub RunDat(sender As Object, e As EventArgs) Handles mnuRunDATTool.Click
        Dim FNs As String()
        Dim IDs As List(Of String)
        FNs = GetFiles(Tabs.SelectedDGV)
        IDs = GetIDs(Tabs.SelectedDGV)
        If FNs.Length = 0 Then FNs = GetFiles(IDs)
        Run_DataAnalysisTool(FNs, IDs.ToArray)



    End Sub

    Private Sub CopyFilesToClipboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopyFiles.Click
        Dim FL As Collections.Specialized.StringCollection
        Dim FNs As String()
        Dim FN As String

        Try
            FL = New Collections.Specialized.StringCollection
            FNs = GetFiles(Tabs.SelectedDGV)
            lg.logAr("Copied Files=", FNs)
            For Each FN In FNs
                ' InitArray turns each name into an array, as AddRange needs.
                FL.AddRange(InitArray(FN))
            Next
            ' When no files were found the clipboard is left unchanged.
            If FL.Count = 0 Then Exit Sub
            ' A file drop list lets the files themselves be pasted, for example into a folder
            ' window.
            Clipboard.SetFileDropList(FL)
        Catch ex As Exception
            Log("mnuCopyFilesToClipboard_Click", ex, "")
        End Try


    End Sub

    ''' <summary>
    ''' A new ContextMenuStrip is built on every right click. The shared WithEvents items are
    ''' reused: each is first taken out of the strip that held it, which Windows does on Add but
    ''' Mono does not (the old strip would take it back, drawn blank in the new one). Separators
    ''' are created fresh each time.
    ''' </summary>
    Public Function SetupRightClick(ByVal DGV As DataGridView) As ContextMenuStrip
        Dim F As List(Of ToolStripItem)
        F = New List(Of ToolStripItem)
        Dim Tmp As ContextMenuStrip

        ' Delete Tab and Copy are always offered first. For example, a grid named Calls with a
        ' CallID column gets Delete Tab, Copy, a separator, Make Wireshark, a separator and Run
        ' Dat Tool.
        F.Add(mnuDeleteTab)
        F.Add(mnuCopy)


        With DGV.Columns
            ' A "-" in the grid name marks a table tab made by DisplayTable, which only gets
            ' Refresh and none of the entries below.
            If DGV.Name.Contains("-") Then
                F.Add(mnuRefreshPage)
            Else
                ' Copy Files is offered only for grids with a column that GetFiles can read file
                ' IDs from.
                If .Contains("Files") Or .Contains("AuxFiles") Or .Contains("File") Or .Contains("FileIDs") Then
                    F.Add(mnuCopyFiles)
                End If
                ' Wireshark and DAT entries need call IDs or call references, which come from the
                ' grid's columns or from the grid names listed here.
                If .Contains("CallID") Or .Contains("CallRef") Or DGV.Name.Contains("Associations") Or DGV.Name.Equals("Calls") Or DGV.Name.Contains("Files") Then
                    F.Add(New ToolStripSeparator)
                    F.Add(mnuMakeWireShark)
                    F.Add(New ToolStripSeparator)
                    F.Add(mnuRunDATTool)
                End If
                ' Equals is case-sensitive here, unlike the = operator under Option Compare Text,
                ' so the grid names must match exactly.
                If DGV.Name.Equals("Options") Then
                    F.Add(mnuEditData)
                End If
                If DGV.Name.Equals("DB_Table") Then
                    F.Add(mnuDisplayTable)
                End If
            End If

        End With

        F.ForEach(Sub(I) If I.Owner IsNot Nothing Then I.Owner.Items.Remove(I))
        Tmp = New ContextMenuStrip()
        Tmp.Items.AddRange(F.ToArray)

        Return Tmp

    End Function

    ''' <summary>
    ''' Turns the file IDs in the rows of the selected cells into file names through the manually
    ''' started batch's file list. An empty array is returned when there is no such batch or no file
    ''' column.
    ''' </summary>
    Public Function GetFiles(ByVal DGV As DataGridView) As String()
        Dim Col As Integer
        Dim Cell As DataGridViewCell
        Dim IDList As List(Of Integer)
        Dim S As String
        Dim ID As Integer
        Dim Tmp As String
        Dim FNs As String()


        ' Without a manually started batch and its file list there is nothing to look IDs up in.
        If Sites Is Nothing OrElse Sites.ManuallyStartedBatch Is Nothing OrElse Sites.ManuallyStartedBatch.bt_Files Is Nothing Then
            Return InitArray()
        End If

        IDList = New List(Of Integer)
        Col = -1

        With DGV.Columns
            ' Later checks win, so FileIDs is preferred over File, and File over Files.
            If .Contains("Files") Then Col = .IndexOf(DGV.Columns.Item("Files"))
            If .Contains("File") Then Col = .IndexOf(DGV.Columns.Item("File"))
            If .Contains("FileIDs") Then Col = .IndexOf(DGV.Columns.Item("FileIDs"))

            'Test for files
            If DGV.Name = "Files" Then
                ' A grid named Files keeps its IDs in the Index column instead.
                Col = .IndexOf(DGV.Columns.Item("Index"))
            End If

            If Col = -1 Then Return InitArray()
        End With

        ' Each selected cell stands for its whole row, so several cells in one row add that row's
        ' IDs only once.
        For Each Cell In DGV.SelectedCells
            S = DGV.Item(Col, Cell.RowIndex).Value.ToString
            For Each Tmp In S.Split(",")
                ID = toInt(Tmp, 0)
                ' A cell holds a comma-separated list. Values that toInt turns into 0 or less are
                ' dropped, and duplicates are skipped, so "12,7,12" yields 12 and 7, sorted below
                ' to 7, 12.
                If ID > 0 And Not IDList.Contains(ID) Then
                    IDList.Add(ID)
                End If
            Next
        Next

        IDList.Sort()

        FNs = Sites.ManuallyStartedBatch.bt_Files.GetFiles(IDList)
        Return FNs

    End Function
    ''' <summary>
    ''' Collects the distinct call identifiers from the rows of the selected cells, sorted, and
    ''' returns an empty list when there is no manually started batch or no ID column.
    ''' </summary>
    Public Function GetIDs(ByVal DGV As DataGridView) As List(Of String)
        Dim Col1 As Integer
        Dim Col2 As Integer
        Dim Cell As DataGridViewCell
        Dim S As String
        Dim CallIDs As List(Of String)

        CallIDs = New List(Of String)


        If Sites Is Nothing OrElse Sites.ManuallyStartedBatch Is Nothing OrElse Sites.ManuallyStartedBatch.bt_Files Is Nothing Then
            Return CallIDs
        End If

        Col1 = -1
        Col2 = -1
        With DGV.Columns

            ' Later checks win: CallIDA over CallRef over CallID, and the Signatures column for
            ' the grid named Calls over all three.
            If .Contains("CallID") Then Col1 = .IndexOf(DGV.Columns.Item("CallID"))
            If .Contains("CallRef") Then Col1 = .IndexOf(DGV.Columns.Item("CallRef"))
            If .Contains("CallIDA") Then Col1 = .IndexOf(DGV.Columns.Item("CallIDA"))
            If DGV.Name = "Calls" Then Col1 = .IndexOf(DGV.Columns.Item("Signatures"))

            If Col1 = -1 Then Return CallIDs
            ' CallIDB is read only as a second column next to the first, so both sides of a row
            ' are collected.
            If .Contains("CallIDB") Then Col2 = .IndexOf(DGV.Columns.Item("CallIDB"))
        End With

        For Each Cell In DGV.SelectedCells
            S = DGV.Item(Col1, Cell.RowIndex).Value.ToString
            ' Each value is added once, however many cells of the row are selected.
            If Not CallIDs.Contains(S) Then CallIDs.Add(S)

            If Col2 <> -1 Then
                S = DGV.Item(Col2, Cell.RowIndex).Value.ToString
                If Not CallIDs.Contains(S) Then CallIDs.Add(S)

            End If
        Next

        CallIDs.Sort()

        Return CallIDs


    End Function

    ''' <summary>
    ''' Finds files for the given call IDs by searching the ID tables in a fixed order and returns
    ''' the first non-empty result, or an empty array when none match.
    ''' </summary>
    Function GetFiles(ByRef IDs As List(Of String)) As String()
        Dim TabCallID As String(,)
        Dim FNs As String()
        Dim i As Integer
        ' Each pair is a tab name and the column to match against. The call-ID and call-reference
        ' columns are tried before the signature columns.
        TabCallID = New String(,) {{"CallIDs", "CallID"}, {"Q931Calls", "CallRef"}, {"AuxCallID", "CallID"}, {"AuxQ931Calls", "CallRef"}, {"CallIDs", "Signature"}, {"Q931Calls", "Signature"}, _
         {"AuxCallID", "Signature"}, {"AuxQ931Calls", "Signature"}}

        For i = 0 To TabCallID.GetLength(0) - 1
            FNs = GetFiles(IDs, Tabs.GetDgv(TabCallID(i, 0)), TabCallID(i, 1))
            ' Because IDs is ByRef, a replacement made while searching one table carries into the
            ' later tables and back to the caller, even when that table gave no files.
            If FNs.Length <> 0 Then Return FNs
        Next

        Return InitArray()
    End Function
    ''' <summary>
    ''' Scans every row of the given grid, not only the selected ones. It gathers the file IDs of
    ''' rows whose CheckCol value is in IDs and returns their file names.
    ''' </summary>
    Function GetFiles(ByRef IDs As List(Of String), ByVal DGV As DataGridView, ByVal CheckCol As String) As String()
        'CallIDs
        Dim Col1 As Integer
        Dim Col2 As Integer
        Dim Col3 As Integer
        Dim Row As DataGridViewRow
        Dim S As String
        Dim FNs As String()
        Dim IDList As List(Of Integer)
        Dim CallIDs As List(Of String)
        Dim FileList As String
        Dim ID As Integer
        Dim FN As String
        Dim CallID As String

        ' A missing batch or a tab that GetDgv did not find gives an empty array, so the caller
        ' moves on to the next table.
        If Sites Is Nothing OrElse Sites.ManuallyStartedBatch Is Nothing OrElse Sites.ManuallyStartedBatch.bt_Files Is Nothing OrElse DGV Is Nothing Then
            Return InitArray()
        End If

        IDList = New List(Of Integer)
        CallIDs = New List(Of String)
        With DGV.Columns

            Col1 = -1
            Col2 = -1
            Col3 = -1

            If .Contains(CheckCol) Then Col1 = .IndexOf(DGV.Columns(CheckCol))
            If .Contains("Files") Then Col2 = .IndexOf(DGV.Columns("Files"))
            ' FileIDs is preferred over Files. A grid lacking either the match column or a file
            ' column is skipped.
            If .Contains("FileIDs") Then Col2 = .IndexOf(DGV.Columns("FileIDs"))
            If .Contains("CallID") Then Col3 = .IndexOf(DGV.Columns("CallID"))

            If Col1 = -1 Or Col2 = -1 Then Return InitArray()
        End With

        For Each Row In DGV.Rows
            S = Row.Cells(Col1).Value.ToString
            If IDs.Contains(S) Then
                FileList = Row.Cells(Col2).Value.ToString
                For Each FN In FileList.Split(",")
                    ID = toInt(FN, 0)
                    If ID > 0 And Not IDList.Contains(ID) Then
                        IDList.Add(ID)
                    End If
                    ' When matching on Signature, the row's CallID is collected too. For example,
                    ' IDs {"sigA"} and a row with Signature sigA, Files "3,5" and CallID "c1" give
                    ' file IDs 3 and 5 and change IDs to {"c1"}.
                    If CheckCol.Equals("Signature") Then
                        CallID = Row.Cells(Col3).Value.ToString
                        If Not CallIDs.Contains(CallID) Then CallIDs.Add(CallID)
                    End If
                Next
            End If 'SearchIDS
        Next
        ' IDs is replaced only when call IDs were found, so a plain call-ID search leaves the
        ' caller's list as it was.
        If CallIDs.Count > 0 Then
            IDs = CallIDs
        End If

        IDList.Sort()
        FNs = Sites.ManuallyStartedBatch.bt_Files.GetFiles(IDList)

        Return FNs


    End Function

    Private Sub mnuDropDBforSites_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDropDBforSites.Click
        Dim SelectedSites As Dictionary(Of String, String)
        Dim Site As String
        SelectedSites = Sites.SelectSites("Drop and Create Data Base")
        For Each Site In SelectedSites.Keys
            ' Only sites whose dictionary value reads "True" are dropped. Option Compare Text
            ' makes this match regardless of case.
            If SelectedSites(Site).ToString = "True" Then
                Sites.InitDBandStopSite(Site, Date.Today)
            End If
        Next
    End Sub


    Private Sub mnuDeleteTab_Click(sender As Object, e As EventArgs) Handles mnuDeleteTab.Click
        ' Passes the selected grid's name to DeleteTab.
        Tabs.DeleteTab(Tabs.SelectedDGV.Name)
    End Sub

    Private Sub lstlog_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lstlog.MouseDown
        ' A right click on the log list shows the log context menu at the pointer.
        If e.Button = Windows.Forms.MouseButtons.Right Then mnuRightClickLog.Show(lstlog, e.X, e.Y)
    End Sub

    Private Sub mnuLstLogCopy_Click_1(sender As System.Object, e As System.EventArgs) Handles mnuLstLogCopy.Click
        lg.Copy()
    End Sub

    Private Sub mnuLstLogAnalyzeLog_Click(sender As System.Object, e As System.EventArgs) Handles mnuLstLogAnalyzeLog.Click
        AnalyzeListBoxLog(lstlog)
    End Sub

    Private Sub mnuDeleteTodaysData_Click(sender As System.Object, e As System.EventArgs) Handles mnuDeleteTodaysData.Click
        ' Passes True, where the Delete Old Data entry passes False.
        Sites.DeleteOldData(True)
    End Sub

    Private Sub mnuanalyzeEntireLog_Click(sender As System.Object, e As System.EventArgs) Handles mnuanalyzeEntireLog.Click
        lg.Analyse()
    End Sub

    Private Sub mnuViewSiteLog_Click(sender As System.Object, e As System.EventArgs) Handles mnuViewSiteLog.Click
        Sites.GetSite(Sites.SelectedSite).Logger.View()
    End Sub
    Private Sub mnuAnalyseSiteLog_Click(sender As System.Object, e As System.EventArgs) Handles mnuAnalyseSiteLog.Click
        Sites.GetSite(Sites.SelectedSite).Logger.Analyse()

    End Sub

    Private Sub mnuClearAllLogs_Click(sender As System.Object, e As System.EventArgs) Handles mnuEraseAllLogs.Click
        lg.EraseLog()
        ' Erases the main log first, then the logs of every site.
        Sites.Eraselogs()
    End Sub

    Private Sub mnuStopAllBatches_Click(sender As System.Object, e As System.EventArgs) Handles mnuStopAllBatches.Click
        Sites.StopAllSites()
    End Sub

    Private Sub mnuViewMainLog_Click(sender As System.Object, e As System.EventArgs) Handles mnuViewMainLog.Click
        lg.View()
    End Sub

    Private Sub mnuViewVisibleLog_Click(sender As System.Object, e As System.EventArgs) Handles mnuViewVisibleLog.Click
        lg.ViewVisible()
    End Sub

    Private Sub mnuClearVisibleLog_Click(sender As System.Object, e As System.EventArgs) Handles mnuClearVisibleLog.Click
        lg.ClearVisibleLog()

    End Sub

    Private Sub mnuClearTabs_Click(sender As System.Object, e As System.EventArgs) Handles mnuClearTabs.Click
        Tabs.ClearTabs(False)
    End Sub

    Private Sub mnuDropthenStartActive_Click(sender As System.Object, e As System.EventArgs) Handles mnuDropthenStartActive.Click
        ' The database is dropped and recreated completely before processing of all sites starts.
        DropandCreateDB(False)
        Sites.AutomaticallyProcessAllFilesAllSites()
    End Sub

    Private Sub mnu3KtoCAP_Click(sender As System.Object, e As System.EventArgs) Handles mnu3KtoCAP.Click
        Dim Files As String()
        Dim FN As String
        Dim i As Integer

        Files = OpenMultiFileDialog("3K", "Text files (*.txt)|*.txt|All files (*.*)|*.*")
        For i = 0 To Files.Length - 1
            FN = Files(i)
            ' The output name has no directory, so the capture file goes to the current working
            ' directory, not beside the input. For example, "C:\x\a.txt" becomes "a.cap".
            clsConvertTCPtoCSTA.Convert3KtoCap(FN, IO.Path.GetFileNameWithoutExtension(FN) & ".cap")
        Next

    End Sub

    Private Sub mnuAnalyzeCSTACap_Click(sender As System.Object, e As System.EventArgs) Handles mnuAnalyzeCSTACap.Click
        Dim CapFiles As String()
        Dim ConverTCP As clsConvertTCPtoCSTA

        CapFiles = OpenMultiFileDialog("CAP", "Cap files (*.cap;*.pcap)|*.cap;*.pcap|All files (*.*)|*.*")

        ConverTCP = New clsConvertTCPtoCSTA

        ' All selected captures are analysed into one CSV in the data directory, named after
        ' AppName.
        ConverTCP.AnalyzeFiles(CapFiles, AppPath & AppName & "_csta.csv")

    End Sub

    Private Sub mnuViewLastCAPFile_Click(sender As System.Object, e As System.EventArgs) Handles mnuViewLastCAPFile.Click
        ' Opens AppName_Msg.cap from the data directory in Wireshark.
        ViewFileinWireShark(AppPath & AppName & "_Msg.cap", "")
    End Sub

    ''' <summary>
    ''' Uses the Manual site's options, as DropandCreateDB does. The database must open before the
    ''' SIP contexts are updated.
    ''' </summary>
    Private Sub mnuAddSIPContext_Click(sender As System.Object, e As System.EventArgs) Handles mnuAddSIPContext.Click
        Dim DummyOptions As New clsOptions("Combo,Profile,Site,Default|Space,,|Text,IP,IP Address DB|Text,UserName,User Name|Text,Password,Password|Text,DBName,Data Base Name|Combo,DBType,Data Base Type,MYSQL,SQLite|TextBrowse,DataDIR,8K RTT Dir|TextBrowse,AuxRGDirectory,RG's CAP Dir|TextBrowse,AuxPhoneDirectory,Phone's CAP Dir|TextBrowse,OSSDirectory,SBC Dir|TextBrowse,OBDirectory,Open Branch Dir|TextBrowse,CDRDirectory,CDR Dir|Text,SIPRegExp,SIP Log SIP Msgs Matching|Text,DBConfigPath,SQLite DB Path|Text,Opt_Dump_Register_Regexp,RegExp for SIP Registers|Text,Opt_Dump_SIP_Regexp,RegExp for SIP Messages|Number,DaysinRear,Days in Rear,10|Number,FilesEachCycle,Files Each Cycle,200|Number,CleanDaysinRear,Clean Days in Rear,10|Number,MinNumberofFiles,Min Number of Files,1|Check,MakeCapandEventFiles,,Make CAP and Event File|Check,AgeRTTFiles,,Age RTT Files|Check,DoPerformanceCollection,,Enable V5+ Performance Collection,0|Check,enablePerformanceThreshold,,Perf Values Based upon Thresholds,1|Check,Opt_Save_Info_Messages,,Save Info Messages,1|Check,Opt_Save_Options,,Save Options Messages,1|Check,SubNotifytoDB,,Save Subscribe - Notify in DB,1|Check,Opt_Save_DNB_Star_2x,,Save DNB's with *2x,1|Check,Opt_Show_Phone_Codecs,,Save Phone Codecs in Log,0|Check,Opt_Slow_Cleanup,,Do a Slow Cleanup of the DataBase,0|Number,DBPartition,Database Mode,0|Number,VacuumDataBase,Vacuum Database,0|Number,LegacyMode,Legacy Mode,0|Number,RAMDriveUsage,Use RAM Drive,0|Number,Opt_BelvabexTest,Options - Testing,0", "Batch Options", "Batch", False, False)
        Dim Options As New clsBatch.clsBatchOptions("Combo,Profile,Site,Default|Space,,|Text,IP,IP Address DB|Text,UserName,User Name|Text,Password,Password|Text,DBName,Data Base Name|Combo,DBType,Data Base Type,MYSQL,SQLite|TextBrowse,DataDIR,8K RTT Dir|TextBrowse,AuxRGDirectory,RG's CAP Dir|TextBrowse,AuxPhoneDirectory,Phone's CAP Dir|TextBrowse,OSSDirectory,SBC Dir|TextBrowse,OBDirectory,Open Branch Dir|TextBrowse,CDRDirectory,CDR Dir|Text,SIPRegExp,SIP Log SIP Msgs Matching|Text,DBConfigPath,SQLite DB Path|Text,Opt_Dump_Register_Regexp,RegExp for SIP Registers|Text,Opt_Dump_SIP_Regexp,RegExp for SIP Messages|Number,DaysinRear,Days in Rear,10|Number,FilesEachCycle,Files Each Cycle,200|Number,CleanDaysinRear,Clean Days in Rear,10|Number,MinNumberofFiles,Min Number of Files,1|Check,MakeCapandEventFiles,,Make CAP and Event File|Check,AgeRTTFiles,,Age RTT Files|Check,DoPerformanceCollection,,Enable V5+ Performance Collection,0|Check,enablePerformanceThreshold,,Perf Values Based upon Thresholds,1|Check,Opt_Save_Info_Messages,,Save Info Messages,1|Check,Opt_Save_Options,,Save Options Messages,1|Check,SubNotifytoDB,,Save Subscribe - Notify in DB,1|Check,Opt_Save_DNB_Star_2x,,Save DNB's with *2x,1|Check,Opt_Show_Phone_Codecs,,Save Phone Codecs in Log,0|Check,Opt_Slow_Cleanup,,Do a Slow Cleanup of the DataBase,0|Number,DBPartition,Database Mode,0|Number,VacuumDataBase,Vacuum Database,0|Number,LegacyMode,Legacy Mode,0|Number,RAMDriveUsage,Use RAM Drive,0|Number,Opt_BelvabexTest,Options - Testing,0")


        Dim DB As DataBase
        Dim SC As clsSIPContext

        ' The options directory is set before InitOptions reads the Manual site's config.ini, the
        ' same order as in DropandCreateDB.
        Options.OptionsDirectoryName = AppPath
        Options.InitOptions(AppPath & "Manual" & DirSep & "config.ini", False, False)

        DB = GetDB(Me.Name, Options, DevType.H8K)

        'Estimated Days in Rear Required
        If Not DB.OpenDB(Options, DevType.H8K, True, Date.Today) Then
            Log("Error -- Can not open DataBase -- check options and try again")
            Exit Sub
        End If
        SC = New clsSIPContext(Options)
        SC.UpdateSIPContexts(True)

    End Sub

    Private Sub mnuSortMergeCap_Click(sender As System.Object, e As System.EventArgs) Handles mnuSortMergeCap.Click
        Dim CapFiles As String()
        Dim CapReader As clsCAPReader
        CapFiles = OpenMultiFileDialog("", "cap files (*.cap)|*.cap|All files (*.*)|*.*")

        CapReader = New clsCAPReader
        Dim OutFile As String = AppPath & "/Merged.cap"
        ' Any earlier merge file is deleted first, so the result holds only the files chosen now,
        ' merged with no base file and no offset.
        KillFile(OutFile)
        If CapReader.MergeAndSortCaps(CapFiles, "", OutFile, 0) Then ViewFileinWireShark(OutFile, "")
    End Sub

    Private Sub mnuActionClearMerge_Click(sender As System.Object, e As System.EventArgs) Handles mnuActionClearMerge.Click
        Log("User requested to Clear Merege File")
        ' KillFile reports False when the file could not be deleted, for example while another
        ' program holds it open.
        If Not KillFile(AppPath & "Merged.cap") Then MsgBox("Unable to Clear Merge File - Close and tool using it and re-try", MsgBoxStyle.Critical, "Try Again")

    End Sub

    Private Sub mnuAddtoMerge_Click(sender As System.Object, e As System.EventArgs) Handles mnuAddtoMerge.Click
        ' Adds files to the running merge file with no time offset.
        SortMergeCap(0)
    End Sub

    Private Sub mnuAddwithOffset_Click(sender As System.Object, e As System.EventArgs) Handles mnuAddwithOffset.Click
        Dim dblOffset As Double
        Try
            ' The last offset used is remembered per form in the CAP-Offset setting and offered as
            ' the default.
            dblOffset = modMono.GetSetting(AppName, Me.Name, "CAP-Offset", "0")
            ' CDbl throws on text that is not a number, including the empty string from Cancel.
            ' The catch then shows a message and resets the offset to 0, which is what gets saved.
            dblOffset = CDbl(InputBox("Please Enter the Offset in seconds use for the files you will open", "Enter Offset", dblOffset.ToString))
            SortMergeCap(dblOffset)
        Catch ex As Exception
            MsgBox("Invalid Offset", MsgBoxStyle.Critical, "Try Again")
            dblOffset = 0.0
        End Try
        modMono.SaveSetting(AppName, Me.Name, "CAP-Offset", dblOffset.ToString)

    End Sub

    Private Sub mnuViewMergeFile_Click(sender As System.Object, e As System.EventArgs) Handles mnuViewMergeFile.Click
        ViewFileinWireShark(AppPath & "Merged.cap", "")
    End Sub

    ''' <summary>
    ''' Merges newly chosen capture files into Merged.cap in the data directory, keeping what it
    ''' already holds. Offset is passed on unchanged to MergeAndSortCaps.
    ''' </summary>
    Sub SortMergeCap(ByVal Offset As Double)
        Dim CapFiles As String()
        Dim CapReader As clsCAPReader
        Dim MergeFile As String
        Dim TempFile As String


        CapFiles = OpenMultiFileDialog("Merger", "cap files (*.cap)|*.cap;*.pcap|All files (*.*)|*.*")
        Log("Add " & CapFiles.Length & " files to Merge File")

        CapReader = New clsCAPReader
        MergeFile = AppPath & "Merged.cap"
        TempFile = AppPath & "Temp.cap"

        ' The existing merge file is moved aside as Temp.cap and passed as the base, so its
        ' packets are merged with the new files into a fresh Merged.cap.
        If IO.File.Exists(MergeFile) Then
            ' File.Copy without overwrite throws when the target exists, so any leftover Temp.cap
            ' is deleted first.
            KillFile(TempFile)
            IO.File.Copy(MergeFile, AppPath & "Temp.cap")
            KillFile(MergeFile)
        Else
            ' An empty name tells MergeAndSortCaps there is no base file, which happens on the
            ' first add.
            TempFile = ""
        End If

        If Not CapReader.MergeAndSortCaps(CapFiles, TempFile, MergeFile, Offset) Then
            Log("Error -- Found in Generation of Sorted CAP File")
        End If

    End Sub

    Private Sub mnuFastView_Click(sender As System.Object, e As System.EventArgs) Handles mnuFastView.Click
        frmView.Show()
        ' Restores the view window if it was minimized, then brings it to the front.
        frmView.WindowState = FormWindowState.Normal
        frmView.Focus()
    End Sub

    Private Sub mnuRTTtoText_Click(sender As System.Object, e As System.EventArgs) Handles mnuRTTtoText.Click
        Dim RTTFiles As String()
        Dim i As Integer

        RTTFiles = OpenMultiFileDialog("RTTDump", "RTT files (*.gz)(oprtt*.*)(*.txt)(*.raw)|*.gz;oprtt*;*.txt;*.raw|All files (*.*)|*.*")
        i = 0

        ' Nothing is dumped when the dialog returns no files.
        If RTTFiles.Length > 0 Then
            Dim DumpRTT As New clsDumpRTTFile
            DumpRTT.DumpRTTFiles(RTTFiles)
        End If

    End Sub

    Private Sub RTPSeqToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles RTPSeqToolStripMenuItem.Click
        Dim CapFiles As String()
        Dim RTPCap As clsAnalyseRTP

        CapFiles = OpenMultiFileDialog("RTPCAP", "Cap files (*.cap;*.pcap)|*.cap;*.pcap|All files (*.*)|*.*")

        RTPCap = New clsAnalyseRTP
        RTPCap.AnalyzeFiles(CapFiles)
    End Sub

    Private Sub mnuTimeJump_Click(sender As System.Object, e As System.EventArgs) Handles mnuTimeJump.Click
        Dim Files As String()
        Dim FN As String
        Dim Lines As String()
        Dim OutFile As String
        Dim LastTime As Date
        Dim LastLine As String
        Dim sb As Text.StringBuilder
        Dim Line As String
        Dim DT As Date
        Dim diff As Integer

        Dim str As String

        Files = OpenMultiFileDialog("TimeDiff", "All files (*.*)|*.*")
        For Each FN In Files
            Lines = System.IO.File.ReadAllLines(FN)
            Log("File " & FN & " read with " & Lines.Length & " lines")
            LastTime = Now
            LastLine = ""
            sb = New Text.StringBuilder
            For Each Line In Lines
                Try

                    ' Only lines whose first two characters are "20" are checked, and their first
                    ' 19 characters are parsed as a date and time.
                    If Not Line.StartsWith("20") Then Continue For


                    DT = CDate(Line.Substring(0, 19))
                    ' diff is the previous time minus this line's time, in whole seconds, so it is
                    ' negative when time moved forward. It starts from Now, but the first timed
                    ' line is never reported because LastLine is still empty.
                    diff = (LastTime - DT).TotalSeconds
                    ' Gaps over 1000 seconds in either direction are written out with both lines
                    ' around the jump. For example, 13:00:00 followed by 13:20:00 gives a diff of
                    ' -1200 and a "+" heading.
                    If Math.Abs(diff) > 1000 And Not LastLine = "" Then
                        If diff < 0 Then str = "+" Else str = "-"
                        sb.AppendLine("---------- " & str & Duration(-Math.Abs(diff), 0) & " Delta Time ----------- ")
                        sb.AppendLine(LastLine)
                        sb.AppendLine(Line)
                        sb.AppendLine("")
                    End If
                    ' A line that fails to parse is logged and skipped, leaving the previous time
                    ' and line in place for the next comparison.
                    LastTime = DT
                    LastLine = Line

                Catch ex As Exception
                    Log("mnuTimeJump", ex, "")
                End Try

            Next
            ' Results go beside the input with the extension changed to .diff, replacing any
            ' earlier file of that name.
            OutFile = System.IO.Path.GetDirectoryName(FN) & DirSep & IO.Path.GetFileNameWithoutExtension(FN) & ".diff"
            Log("Complete with file " & FN & " will store results in " & OutFile)
            System.IO.File.WriteAllText(OutFile, sb.ToString)

        Next

    End Sub

    Private Sub mnuTestLargeAddressAwareToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles mnuTestLargeAddressAwareToolStripMenuItem.Click
        Dim i As Integer

        i = 200

        ' Tries 200 MB, then 300 MB and so on up to 3000 MB, stopping at the first allocation that
        ' fails.
        For i = 200 To 3000 Step 100
            If Not AllocateMemory(i) Then Exit For
            ' Collecting after each step frees the previous array before the next, larger request.
            GC.Collect()
        Next

    End Sub

    Function AllocateMemory(ByVal i As Integer) As Boolean
        Dim TmpAr As Byte()

        Try
            ' ReDim takes an upper bound, so this allocates i * 1,000,000 + 1 bytes. For example,
            ' i = 200 gives 200,000,001 bytes.
            ReDim TmpAr(i * 1000000)
            Log("Able to Allocate " & i & " megs of memory Current Size=" & Format(GetUsedMemory, "#,0.") & " bytes")
            Return True
        Catch ex As Exception
            ' Failures at 2000 MB or more end the test silently. Only smaller failures are
            ' reported.
            If i < 2000 Then
                Log("Large Address Aware is not Set unable to allocate " & i & " megs")
                MsgBox("Large Address Aware is not Set unable to allocate " & i & " megs")
            End If

            Return False
        End Try

    End Function

    Private Sub mnuMemoryStatus_Click(sender As System.Object, e As System.EventArgs) Handles mnuMemoryStatus.Click
        Dim proc As Process
        Dim s As String
        Dim NL As String

        proc = Process.GetCurrentProcess

        ' The separator is a space, so all the figures land on one log line.
        NL = " "


        s = NL

        ' The "#,0." format prints whole bytes with thousands separators.
        s &= "Non Paged Memory=" & Format(proc.NonpagedSystemMemorySize64, "#,0.") & NL
        s &= "Paged Memory=" & Format(proc.PagedMemorySize64, "#,0.") & NL
        s &= "Paged System Memory=" & Format(proc.PagedSystemMemorySize64, "#,0.") & NL
        s &= "Peak Virtual Memory=" & Format(proc.PeakVirtualMemorySize64, "#,0.") & NL
        s &= "Private Memory=" & Format(proc.PrivateMemorySize64, "#,0.") & NL
        s &= "Virtual Memory=" & Format(proc.VirtualMemorySize64, "#,0.") & NL
        s &= "Working Set Memory=" & Format(proc.WorkingSet64, "#,0.") & NL

        Log("Memory Status -- " & s)
    End Sub

    Private Sub mnuForceAutoClean_Click(sender As System.Object, e As System.EventArgs) Handles mnuForceAutoClean.Click
        ' Asks Sites to run its daily cleanup now instead of waiting for its schedule.
        Sites.ForceDailyCleanup()
    End Sub
End Class
