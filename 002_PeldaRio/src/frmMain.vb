' Main window of a log-analysis tool. At load it settles the results folder in AppPath from the
' saved setting, the MasterDir option and the command line, in that order. It then creates the
' shared logger under that folder, the tab manager and the stat collector, and runs periodic
' housekeeping from a one-second timer. Menu, grid and search actions load log files into the
' batch held in c_MasterBatch through ProcessBatch, filter grid rows into new tabs, open files in
' an editor and show per-site database tables. Option Compare Text makes the string "=" tests in
' this file case-insensitive, such as tab and grid name checks.
Option Compare Text

Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Collections.Specialized
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Threading

Imports PeldaRio.modData
Imports PeldaRio.modGeneral
Imports PeldaRio.modDataBase

Public Class frmMain

    ''' <summary>
    ''' Menu items are created once. WithEvents lets the Handles clauses below fire for them, and
    ''' SetupRightClick puts these same instances into every strip it builds.
    ''' </summary>
    Private WithEvents mnuCopy As New System.Windows.Forms.ToolStripMenuItem("Copy Selected Data to Clipboard")
    Private WithEvents mnuCopyFiles As New System.Windows.Forms.ToolStripMenuItem("Copy Files to ClipBoard")    ' Copy the files identified in the file column to the clipboard
    Private WithEvents mnuViewFile As New System.Windows.Forms.ToolStripMenuItem("View File")
    Private WithEvents mnuRunDATTool As New System.Windows.Forms.ToolStripMenuItem("Run Dat Tool on Selected File")
    Private WithEvents mnuDeleteTab As New System.Windows.Forms.ToolStripMenuItem("Delete Tab")
    Private WithEvents mnuGraphResults As New System.Windows.Forms.ToolStripMenuItem("Graph Page")
    Private WithEvents mnuDisplayTable As New System.Windows.Forms.ToolStripMenuItem("Display Table Data")
    Private WithEvents mnuRefreshPage As New System.Windows.Forms.ToolStripMenuItem("Refresh")   ' this will refresh the database table

    ''' <summary>
    ''' The batch of loaded logs. ProcessBatch closes it and replaces it unless the user chose to
    ''' append. ViewFile and GetFiles decode file-info cells through its bt_Files, so both need a
    ''' batch to exist first; their Catch blocks absorb the case where it is Nothing.
    ''' </summary>
    Dim c_MasterBatch As clsBatchforLogs
    ''' <summary>
    ''' Holds the paths last picked in the multi-file open dialogs.
    ''' </summary>
    Dim c_LastFiles() As String
    ''' <summary>
    ''' Read only by the startup line that the first timer tick logs.
    ''' </summary>
    Dim CommandLine As String

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim s As String
        Dim Heading As String

        ' A program folder starting with "\\" gets a fixed local default. Otherwise the default is
        ' "Results" appended directly to AppPath. In both cases a saved Path setting wins over the
        ' default.
        If AppPath.StartsWith("\\") Then
            AppPath = modMono.GetSetting(AppName, "Options", "Path", "c:" & DirSep & "Results")
        Else
            AppPath = modMono.GetSetting(AppName, "Options", "Path", AppPath & "Results")
        End If
        ' Each "|"-separated entry declares one option, starting with its control kind and the key
        ' that Opt reads back. For example, MasterDir is read on the next line.
        MasterOptions = New clsOptions( _
        "TextBrowse,MasterDir,Master Directory" & "|" & _
        "Number,DaysinRear,Default Last Days,5" & "|" & _
        "TextBrowseFile,TextEditor,Text Editor Location" & "|" & _
        "TextBrowseFile,DatTool,Dat Tool Location" & "|" & _
        "Check,DebugMode,,Debug Mode - Use with caution!" _
        , "LogDump Options", "Master", False, False)
        ' A non-empty MasterDir overrides both the saved path and the default.
        If MasterOptions.Opt("MasterDir") <> "" Then AppPath = MasterOptions.Opt("MasterDir")

        If Not Directory.Exists(AppPath) Then MkDir(AppPath)
        ' Runs before the separator check and the logger, because -path= may replace AppPath. The
        ' log file must land in the final folder.
        s = HandleCommandLine(My.Application.CommandLineArgs)

        ' The trailing separator lets later code build paths by plain concatenation, such as
        ' AppPath & AppName & ".log".
        If Not AppPath.EndsWith(DirSep) Then AppPath &= DirSep
        lg = New clsLogger(lstlog, AppPath & AppName & ".log")
        Tabs = New clsTabs(tabControl, Me)
        ' The second pass happens after the logger exists, and its returned string is what startup
        ' logs. Each option is reassigned from the arguments, and -device= clears before
        ' refilling, so repeating the parse gives the same settings.
        s = HandleCommandLine(My.Application.CommandLineArgs)

        BoolVacuum = BoolOptEnhancedMode() 'Sets VACUUM status on DB

        ' The instance check comes after AppPath is final, because the warning reports that path.
        If MultipleInstances(Me) Then
            Heading = "Another instance of this process is already running" & vbCrLf
            Heading &= "With Application Path = " & AppPath & vbCrLf & "Program will not start"
            MessageBox.Show(Heading, "Only One Instance Allowed -- This instance will stop", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
        End If

        ' IntPtr is 4 bytes in a 32-bit process and 8 in a 64-bit one.
        Dim Bit = IIf(IntPtr.Size = 4, " in 32", " in 64").ToString

        Log("Startup Ixlaria Version=" & Version() & Bit & " bit mode, will use directory <" & AppPath & ">" _
            & " to save the results, MasterMode=" & MasterMode.ToString & " Command Line=" & s)

        MasterHeader = "PeldaRio Ver=" & Version() & "   App Name=" & AppName
        Text = MasterHeader

        ' Restores the position and size saved under this form. ResizeEnd and FormClosed save them
        ' again.
        RestoreFormParms(Me, "")
        RapidStat = New clsRapidStat_IXLARIA(tabControl)
        ' At 1000 ms the tick counter in Timer1_Tick counts roughly seconds, and every modulo
        ' schedule there depends on that.
        Timer1.Interval = 1000
        Timer1.Start()

        Try
            ' A stored distance that the control rejects throws. The Catch then falls back to half
            ' the form height, or to 125 for the vertical split.
            SplitContainer1.SplitterDistance = modMono.GetSetting(AppName, Me.Name, "Horizontal-Split", "250")
        Catch
            SplitContainer1.SplitterDistance = Me.Height \ 2
        End Try
        Try
            SplitContainer2.SplitterDistance = modMono.GetSetting(AppName, Me.Name, "Vertical-Split", "100")
        Catch
            SplitContainer2.SplitterDistance = 125
        End Try

        tslblStatus.Text = "Program Started"

        Randomize()

        DataTables = New clsDataTables  'Must be created after the clsSites is created

        clsBatchforLogs.SetupMasterData()

        ' An empty string collapses the extra status panel to its short height.
        ExtraStatus("")
    End Sub
    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' The vertical split is set to 0 just before it is saved, so the next start restores that
        ' value rather than the last one the user dragged.
        SplitContainer2.SplitterDistance = 0
        SaveFormParms(Me, "")
        modMono.SaveSetting(AppName, Me.Name, "Horizontal-Split", SplitContainer1.SplitterDistance)
        modMono.SaveSetting(AppName, Me.Name, "Vertical-Split", SplitContainer2.SplitterDistance)

        Log("Ixlaria Ended Normally")
        ' The logger is closed last, after the final log line.
        lg.Close()
    End Sub
    Private Sub frmMain_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        SaveFormParms(Me, "")
    End Sub
    Private Sub frmMain_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' Static, so it keeps every character typed while the form has focus. Only the tail
        ' matters to the EndsWith tests, which just write a log line.
        Static KeySeq As String = ""
        KeySeq &= e.KeyChar
        If KeySeq.EndsWith("987") Then
            Log("Batch Mode Activated")
        End If
        If KeySeq.EndsWith("123") Then
            Log("Graph Mode Activated")
        End If
    End Sub
    Private Sub frmMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Escape sets the shared BatchStop flag and returns without passing the key on to the
        ' tabs.
        If e.KeyCode = 27 Then ' 27=Escape Key Press
            Log("Program Got ESC")
            BatchStop = True
            Exit Sub
        End If
        ' PageUp and PageDown step the graph by +1 or -1. These keys still reach Tabs.KeyStroke
        ' below, because there is no Exit Sub.
        If e.KeyCode = Keys.PageUp Then
            Me.Cursor = Cursors.WaitCursor
            RefreshGraph(1, tabControl)
            Me.Cursor = Cursors.Default
        End If
        If e.KeyCode = Keys.PageDown Then
            Me.Cursor = Cursors.WaitCursor
            RefreshGraph(-1, tabControl)
            Me.Cursor = Cursors.Default
        End If

        If e.Control = True And e.KeyCode = Keys.D Then
            Log("Program Got Control-d -- Will exit as soon as practical")
            Me.Close()
            Exit Sub
        End If

        ' Any other key is offered to the tab manager, whose result decides whether the form marks
        ' it handled.
        e.Handled = Tabs.KeyStroke(e.KeyCode)

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Counts ticks for the life of the form, so it is roughly the number of seconds since
        ' start. All the schedules below key off it.
        Static FirstTime As Long = 0

        Try
            If FirstTime = 0 Then
                Log("Startup of PeldaRio Version " & Version() & " with command line=" & CommandLine)
                ' IIf returns Object, so ToString is needed before concatenation.
                Log("Ready " & IIf(MasterMode = ProgramMode.Automatic, " -- Will automatically start processing data in 5 seconds", "").ToString)
            End If

            FirstTime = FirstTime + 1
            ' The log is flushed with the tick number, and flushed again after the minute block so
            ' lines written there go out on the same tick.
            lg.Flush(FirstTime)
            ' Dropping this file into AppPath stops the instance from outside. The file is deleted
            ' first so the next start is not closed straight away.
            If IO.File.Exists(AppPath & "Shutdown-" & AppName & ".txt") Then
                KillFileNoTest(AppPath & "Shutdown-" & AppName & ".txt")
                Me.Close()
            End If
            If FirstTime Mod 60 = 0 Then
                ' The context list is reloaded from the config file only when AppName contains
                ' CTX1 to CTX8. The regex is unanchored, so "PeldaRio-CTX3" matches. Other names
                ' just log the current list.
                If IO.File.Exists(AppPath & "ixlaria_context.conf") Then
                    Dim devlist As String = ""
                    If System.Text.RegularExpressions.Regex.IsMatch(AppName.ToUpper, "CTX[1-8]") Then
                        DeviceList = getContexts(AppPath & "ixlaria_context.conf")  'Updates the list of Contexts if in CTX mode
                    End If
                    For Each dv In DeviceList
                        devlist &= " " & dv.ToString
                    Next
                    Log("Current contexts: " & DeviceList.Count & ":" & devlist.ToString)
                End If
                ' This is the same rule as at the end of HandleCommandLine: OSUC always brings
                ' WebC with it.
                If DeviceList.Contains(DevType.OSUC) And Not DeviceList.Contains(DevType.WebC) Then DeviceList.Add(DevType.WebC)
                ' An empty device list closes the program no earlier than second 60, and never for
                ' the instance names PELDARIO and PELDARIO-CTX1.
                If DeviceList.Count = 0 And Not (AppName.ToUpper = "PELDARIO" Or AppName.ToUpper = "PELDARIO-CTX1") Then Me.Close()
            End If
            lg.Flush(FirstTime)
            ' Forces a collection every fifth tick.
            If FirstTime Mod 5 = 0 Then GC.Collect()
            ' Mod 300 = 30 fires at ticks 30, 330, 630 and so on.
            If FirstTime Mod 300 = 30 Then TestAvailableSpace(100)
            ' Mod 900 = 100 fires at ticks 100, 1000, 1900 and so on. It only runs in automatic
            ' mode and while no vacuum is running. The collector is cleared, then restarted on a
            ' worker thread so the UI stays responsive.
            If FirstTime Mod 900 = 100 And MasterMode = ProgramMode.Automatic And Not DbVacuumInProgress Then
                If RapidStat IsNot Nothing Then
                    RapidStat.Clear()
                End If
                Dim Tr As New Thread(AddressOf RapidStatStart)
                Tr.Start(True)
            End If
            ' The tab manager and the sites get the same counter to run their own schedules.
            Tabs.Timer(FirstTime)
            Sites.Timer(FirstTime)
        Catch ex As Exception
            Log("Timer Routine", ex, "Source=" & ex.Source)
        End Try
    End Sub
    ''' <summary>
    ''' Each argument is lowercased before matching, so "-AUTO" works, and so are the values taken
    ''' from it, including the -path= folder. The arguments are joined after "Parms &lt;" with "|"
    ''' and returned through RemoveLast. For example, "-auto -device=osuc" builds "Parms
    ''' &lt;-auto|-device=osuc|" before that call.
    ''' </summary>
    Public Function HandleCommandLine(ByVal Commands As ReadOnlyCollection(Of String)) As String
        Dim arg = "", Parms As String = "Parms <"
        Dim tlist() As String
        Dim Devs As String

        Try
            For Each arg In Commands
                arg = arg.ToLower
                Parms &= arg & "|"
                ' Mode flags are applied in argument order, so a later -batch overrides an earlier
                ' -auto and the reverse.
                If arg.StartsWith("-auto") Then
                    DisplayMode = UserMode.Batch
                    MasterMode = ProgramMode.Automatic
                End If
                If arg.StartsWith("-batch") Then
                    DisplayMode = UserMode.SuperUser
                    MasterMode = ProgramMode.UserMode
                End If
                ' -path= also switches to automatic mode. Split("=")(1) keeps only the text
                ' between the first and second "=".
                If arg.StartsWith("-path=") Then
                    DisplayMode = UserMode.Batch
                    MasterMode = ProgramMode.Automatic
                    AppPath = arg.Split("=")(1)
                    If Not AppPath.EndsWith(DirSep) Then AppPath &= DirSep
                    ' A path with no drive colon, no "\\" and no leading "/" (an absolute path under
                    ' Mono) is taken relative to the program folder, so "-path=res" gives
                    ' "<program folder>\res\".
                    If Not AppPath.Contains(":") And Not AppPath.Contains("\\") And Not AppPath.StartsWith("/") Then AppPath = My.Application.Info.DirectoryPath & DirSep & AppPath
                End If
                ' Names are uppercased and kept only if DevType defines them; unknown names are
                ' dropped. An empty value leaves the list as it was. For example,
                ' "-device=osuc,foo" gives {OSUC}, and WebC is added below.
                If arg.StartsWith("-device=") Then
                    Devs = ""
                    Devs = arg.Split("=")(1).Trim
                    If Devs <> "" Then
                        DeviceList.Clear()
                        tlist = Devs.Split(",")
                        For Each t In tlist
                            If [Enum].IsDefined(GetType(DevType), t.ToUpper) = True Then DeviceList.Add([Enum].Parse(GetType(DevType), t.ToUpper))
                        Next
                    End If

                End If
                If arg.StartsWith("-timegapms=") Then
                    ' Implicit conversion. A non-numeric value throws, and the Catch logs that
                    ' argument and returns the string built so far without RemoveLast.
                    Opt_Time_Gap_MS = arg.Split("=")(1)
                End If
            Next
            If DeviceList.Contains(DevType.OSUC) And Not DeviceList.Contains(DevType.WebC) Then DeviceList.Add(DevType.WebC)
            Return RemoveLast(Parms.Trim)

        Catch ex As Exception
            Log("Command line is invalid for parm s=" & arg)
            Return Parms.Trim
        End Try
    End Function
    ''' <summary>
    ''' Thread entry point. The Object parameter fits the parameterized thread start, and every
    ''' caller here passes True.
    ''' </summary>
    Sub RapidStatStart(ByVal DODataBase As Object)
        If RapidStat IsNot Nothing Then RapidStat.Start(DODataBase)
    End Sub
    Private Sub lstLog_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles lstlog.KeyPress
        ' Character code 3 is what Ctrl+C produces in KeyPress.
        If Asc(e.KeyChar) = 3 Then lg.Copy()
    End Sub

    ''' <summary>
    ''' Joins the arguments the same way as HandleCommandLine, but also trims each one, adds no
    ''' "Parms &lt;" prefix and applies no options.
    ''' </summary>
    Public Function CommandLinetoString(ByVal Commands As ReadOnlyCollection(Of String)) As String
        Dim arg = ""
        Dim Parms As String = ""

        Try
            For Each arg In Commands
                arg = arg.ToLower.Trim
                Parms &= arg & "|"
            Next
            Return RemoveLast(Parms.Trim)
        Catch ex As Exception
            Log("Command line is invalid for parm s=" & arg)
            Return Parms.Trim
        End Try
    End Function
    Sub DGV_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Ctrl+C copies from the currently selected tab's grid, not from the sender.
        If Asc(e.KeyChar) = 3 Then
            clsTabs.CopytoClipBoard(Tabs.SelectedDGV)
        End If

    End Sub
    ''' <summary>
    ''' Checked in order: a click on a data row of the "Site Status" grid shows the site menu and
    ''' stops there. A right click on the header row opens the filter dialog, and a right click on a
    ''' data row opens the context strip. A left click on a data row of the Program_Status tab opens
    ''' that cell's value in Notepad when it names an existing file.
    ''' </summary>
    Sub DGV_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        Dim s = ""

        Try

            Dim dg As DataGridView = sender
            Dim info = dg.HitTest(e.X, e.Y)

            s &= "Mouse Down Event " & e.Button.ToString

            If dg.Name = "Site Status" And info.RowIndex >= 0 Then
                ' Column 0 holds the site name, for the menu's handlers.
                mnuRightClickSiteLog.Tag = dg.Item(0, info.RowIndex).Value.ToString
                mnuRightClickSiteLog.Show(dg, e.X, e.Y)
                Exit Sub
            End If
            If e.Button = Windows.Forms.MouseButtons.Right Then
                ' RowIndex -1 means the click landed on the column header row rather than a data
                ' row.
                If info.RowIndex = -1 Then
                    SetupFilter(dg, info)
                Else
                    SetupRightClick(dg).Show(dg, e.X, e.Y)
                End If
            End If
            If e.Button = MouseButtons.Left Then
                With info
                    ' In Program_Status any clicked cell is tried as a file path. A click on the
                    ' row header gives ColumnIndex -1, which throws and is logged by the Catch.
                    If Tabs.SelectedTab = "Program_Status" _
                        And Not info.RowIndex = -1 Then
                        Dim FName As String = dg(.ColumnIndex, .RowIndex).Value.ToString
                        If File.Exists(FName) Then
                            Shell("notepad " & Chr(34) & FName & Chr(34), AppWinStyle.NormalFocus)
                        End If
                    End If

                    s &= "row=" & .RowIndex & " col=" & .ColumnIndex
                    If .RowIndex >= 0 And .ColumnIndex >= 0 Then
                        s &= " header=" & dg.Columns(.ColumnIndex).HeaderText
                    End If
                End With
            End If

        Catch ex As Exception
            Log("DGV_MouseDown", ex, "")
        End Try
    End Sub

    Private Sub tabControl_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tabControl.SelectedIndexChanged
        If Tabs IsNot Nothing Then
            ' Updates the status text, then focuses the new tab's grid so keyboard shortcuts reach
            ' it.
            tslblStatus.Text = Tabs.SelectionChanged()
            If Tabs.SelectedDGV Is Nothing Then Exit Sub
            Tabs.SelectedDGV().Select()
        End If
    End Sub

    ''' <summary>
    ''' The filter dialog is a shared default instance, fed the source grid and the clicked column.
    ''' An empty Filter on return means nothing was chosen. The result tab is "Selected_Data" unless
    ''' exactly one value was picked, in which case that value names the tab.
    ''' </summary>
    Public Sub SetupFilter(ByVal dg As DataGridView, ByVal info As DataGridView.HitTestInfo)

        frmFilterList.DGV_Source = dg
        If info.ColumnIndex >= 0 Then
            frmFilterList.ColumnNumber = info.ColumnIndex
        End If
        Me.Cursor = Cursors.WaitCursor
        frmFilterList.ShowDialog()
        Me.Cursor = Cursors.Default
        If frmFilterList.Filter = "" Then Exit Sub
        Log("Return Filter=" & frmFilterList.Filter)
        Dim tabname = "Selected_Data"
        If frmFilterList.FilterValues.Count = 1 Then tabname = frmFilterList.FilterValues(0)

        Try
            Dim ColumnFilter As String = dg.Columns(info.ColumnIndex).Name
            frmFilterList.FilterValues.Clear()
            If frmFilterList.FilterValues.Count = 0 Then
                Dim DataV As DataView
                ' When the user is already on the destination tab, the grid's own view is reused
                ' so the new filter replaces the old one. Otherwise a fresh view is built over the
                ' table.
                If Tabs.SelectedTab = tabname Then
                    DataV = dg.DataSource 'This will take the DataView from the Active dataGridView Object
                Else
                    Dim DB As DataTable
                    Try
                        ' DataSource may hold a DataTable or a DataView. Assigning a DataView here
                        ' throws an invalid cast, and the Catch turns it into a table with
                        ' ToTable.
                        DB = dg.DataSource
                    Catch ex As Exception
                        DB = CType(dg.DataSource, DataView).ToTable
                    End Try
                    DataV = New DataView(DB)
                    ' Rows are ordered by Date whenever the table has that column.
                    If DB.Columns.Contains("Date") Then DataV.Sort = "Date"
                End If

                DataV.RowFilter = frmFilterList.Filter

                ' Any tab of the same name is removed first, so filtering again replaces it rather
                ' than duplicating it.
                Tabs.DeleteTab(tabname)
                Tabs.DataTabletoNewTab(tabname, DataV, dg)

            Else 'This will division the data up based upon the values checked 
                For idx = 0 To frmFilterList.FilterValues.Count - 1
                    tabname = frmFilterList.FilterValues(idx)
                    Dim DataV As DataView
                    If Tabs.SelectedTab = tabname Then
                        DataV = dg.DataSource 'This will take the DataView from the Active dataGridView Object
                    Else
                        Dim DB As DataTable

                        Try
                            DB = dg.DataSource
                        Catch ex As Exception
                            DB = CType(dg.DataSource, DataView).ToTable
                        End Try
                        DataV = New DataView(DB)
                        If DB.Columns.Contains("Date") Then DataV.Sort = "Date"
                    End If

                    DataV.RowFilter = frmFilterList.Filters(idx)

                    Tabs.DeleteTab(tabname)
                    Tabs.DataTabletoNewTab(tabname, DataV, dg)
                Next
            End If
            ' The tab built last is selected, and the window is restored in case it was minimized.
            Tabs.SelectTab(tabname)
            Me.WindowState = FormWindowState.Normal
        Catch ex As Exception
            Log("SetFilter", ex, "Had an issue trying to process filter=" & frmFilterList.Filter)
        End Try
    End Sub


    Private Sub DoCopy(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopy.Click
        clsTabs.CopytoClipBoard(Tabs.SelectedDGV)
    End Sub
    Private Sub ViewFile(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewFile.Click
        Dim c As DataGridViewCell
        Dim r As Integer = 0, col As Integer = 0
        With Tabs.SelectedDGV

            Try

                Dim FName As String = ""
                Dim LineNumber As Integer = 0
                c = .SelectedCells(0)

                If .Columns.Contains("FileInfo") Then
                    c_MasterBatch.bt_Files.GetFileNameInfo(.Item("FileInfo", c.RowIndex).Value.ToString, FName, LineNumber)
                ElseIf .Columns.Contains("File Info") Then
                    c_MasterBatch.bt_Files.GetFileNameInfo(.Item("File Info", c.RowIndex).Value.ToString, FName, LineNumber)
                ElseIf .Columns.Contains("File Name") Then
                    FName = .Item("File Name", c.RowIndex).Value.ToString
                ElseIf .Columns.Contains("File") Then
                    c_MasterBatch.bt_Files.GetFileNameInfo(.Item("File", c.RowIndex).Value.ToString, FName, LineNumber)
                ElseIf .Columns.Contains("FileIDs") Then
                    Dim s As String = .Item("FileIDs", c.RowIndex).Value.ToString
                    c_MasterBatch.bt_Files.GetFileNameInfo(.Item("FileIDs", c.RowIndex).Value.ToString, FName, LineNumber)
                Else
                    MsgBox("File Information Not Present", MsgBoxStyle.Critical)
                    Exit Sub
                End If
                Log("Edit File " & FName & " LineNumber=" & LineNumber)
                If Not File.Exists(FName) Then
                    MsgBox("File " & FName & " does not exist", vbCritical)
                    Exit Sub
                End If
                ' Gzip files are unpacked into a buffer capped at the size in FLen. ReDim then
                ' keeps the first FLen bytes, the length left in FLen after the call. The text
                ' goes to AppPath & AppName & "_temp.txt", overwritten each time, and the editor
                ' opens that copy.
                If FName.ToLower.EndsWith(".gz") Then
                    Dim FLen As Long = 160000000
                    Dim Data() As Byte = {}
                    Try
                        Data = DeCompressgz(FName, FLen)
                        ReDim Preserve Data(FLen - 1)
                    Catch
                        MsgBox("Unable to Decompress file " & FName & vbCrLf & "Try outside of the tool", vbCritical)
                        Exit Sub
                    End Try
                    FName = AppPath & AppName & "_temp.txt"
                    File.WriteAllBytes(FName, Data)
                End If

                Dim TextEditor = GetTextEditor()
                If TextEditor = "" Or FName = "" Then
                    MsgBox("Unable to Find File or Editor", vbCritical)
                    Exit Sub
                End If
                If TextEditor.Contains("++") And LineNumber <> 0 Then
                    Shell(Chr(34) & TextEditor & Chr(34) & " -y50 -n" & LineNumber & " " & Chr(34) & FName & Chr(34), AppWinStyle.NormalFocus)
                Else
                    Shell(Chr(34) & TextEditor & Chr(34) & " " & Chr(34) & FName & Chr(34), AppWinStyle.NormalFocus)
                End If
            Catch
                MsgBox("Unable to Display File row=" & r & " col=" & col, vbCritical)
            End Try
        End With
    End Sub
    ''' <summary>
    ''' Unlike the four-argument overload below, this one loads no site config file: the options
    ''' keep their built-in defaults. It opens the database for the given device and always formats
    ''' the grid as dbTable.UCEvents.
    ''' </summary>
    Sub DisplayTable(ByVal Site As String, ByVal Device As DevType, ByVal SQL As String, ByVal Table As String, ByVal TabName As String)
        Dim d As DataBase
        Dim DT As DataTable
        Dim SitesOptions As clsBatchOptions = New clsBatchOptions("Combo,Profile,Site,Default|Space,,|Text,IP,IP Address DB|Text,UserName,User Name|Text,Password,Password|Text,DBName,Data Base Name|Combo,DBType,Data Base Type,MYSQL,SQLite|TextBrowse,DataDir,Master Data Dir|TextBrowse,OSUCDirectory,UC Data Dir|TextBrowse,HMSDirectory,Media Server Dir|TextBrowse,XPRDirectory,Xpressions Dir|Text,SIPRegExp,SIP Log SIP Msgs Matching|Text,Opt_Dump_Register_Regexp,RegExp for SIP Registers|Text,Opt_Dump_SIP_Regexp,RegExp for SIP Messages|Text,DBConfigPath,Database Dir|Number,DaysinRear,Days in Rear,10|Number,FilesEachCycle,Files Each Cycle,200|Number,CleanDaysinRear,Clean Days in Rear,10|Number,MinNumberofFiles,Min Number of Files,1|Check,MakeCapandEventFiles,,Make CAP and Event File|Check,AgeRTTFiles,,Age RTT Files|Check,DoPerformanceCollection,,Enable V5+ Performance Collection,0|Check,enablePerformanceThreshold,,Perf Values Based upon Thresholds,1|Check,Opt_Save_Info_Messages,,Save Info Messages,1|Check,Opt_Save_Options,,Save Options Messages,1|Check,SubNotifytoDB,,Save Subscribe - Notify in DB,1|Check,Opt_Save_DNB_Star_2x,,Save DNB's with *2x,1|Check,Opt_Show_Phone_Codecs,,Save Phone Codecs in Log,0|Check,Opt_Slow_Cleanup,,Do a Slow Cleanup of the DataBase,0|Number,DBPartition,DB Partition Type,0|Number,VacuumDataBase,Vacuum Database,0|Number,LegacyMode,Legacy Mode,0|Number,RAMDriveUsage,Use RAM Drive,0|Number,Opt_BelvabexTest,Options - Testing,0")   'Start off with just the basic options 
        d = GetDB(Me.Name, SitesOptions)

        If d.OpenDB(SitesOptions, True, Device, DateTime.Today) = False Then    ' Did not initialize Data Base correctly
            Log("Error -- Can not open DataBase -- check options and try again")
            Exit Sub
        End If
        DT = d.DBtoDT(SQL, Table)
        Dim S = Site & "-" & Table
        ' The tab is named "<Site>-<Table>", for example "North-Events". DoRefreshTable and
        ' SetupRightClick rely on that "-", so a site name must not contain one.
        DataTables.InitDGV(S, DataTables.GetControl(Table), Tabs.SetupTab(S), DT, dbTable.UCEvents, "", "Asc")
        Tabs.SelectTab(S)

        ' The connection is closed once the rows are in the DataTable shown by the grid.
        d.Close()
    End Sub

    Private Sub mnuDeleteTab_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteTab.Click
        ' Tabs and their grids share names, so the grid's name identifies the tab to remove.
        Tabs.DeleteTab(Tabs.SelectedDGV.Name)
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub
    Private Sub mnuGraphRight_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim m As ToolStripMenuItem = sender
        ' The Tag holds the interval text that SetupRightClickGraphInterval took from
        ' GraphIntervals, converted to an integer here.
        MakeNewGraph(CInt(m.Tag), tabControl)

    End Sub

    Private Sub mnuFastView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFastView.Click
        frmView.Show()
        frmView.WindowState = FormWindowState.Normal
        frmView.Focus()
    End Sub
    Private Sub mnuTestLargeAddressAwareToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Tries arrays of 200 MB up to 3000 MB in 100 MB steps, stopping at the first failure. A
        ' collection between attempts frees the previous array.
        For IDToTest = 200 To 3000 Step 100
            If Not AllocateMemory(IDToTest) Then Exit Sub
            GC.Collect()
        Next
    End Sub

    Private Sub mnuMemoryStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMemoryStatus.Click
        Dim MemoryUsage = Process.GetCurrentProcess()
        Dim s As String
        Dim j As String = " "

        s = j
        ' "#,0." prints a whole number with group separators, so 1234567 shows as "1,234,567".
        s &= "Non Paged Memory=" & Format(MemoryUsage.NonpagedSystemMemorySize64, "#,0.") & j
        s &= "Paged Memory=" & Format(MemoryUsage.PagedMemorySize64, "#,0.") & j
        s &= "Paged System Memory=" & Format(MemoryUsage.PagedSystemMemorySize64, "#,0.") & j
        s &= "Peak Virtual Memory=" & Format(MemoryUsage.PeakVirtualMemorySize64, "#,0.") & j
        s &= "Private Memory=" & Format(MemoryUsage.PrivateMemorySize64, "#,0.") & j
        s &= "Virtual Memory=" & Format(MemoryUsage.VirtualMemorySize64, "#,0.") & j
        s &= "Working Set Memory=" & Format(MemoryUsage.WorkingSet64, "#,0.") & j
        Log("Memory Status -- " & s)

    End Sub


    Private Sub mnuBatchExit_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub mnuOpenLogDirectory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenLogDirectory.Click
        Dim s = OpenDirDialog("LogDirectory")
        ' A cancelled dialog gives an empty path, and ProcessBatch returns at once because no file
        ' list is passed either.
        ProcessBatch(s, Nothing, FileType.Unknown, False)
    End Sub

    Private Sub mnuOpenLogFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenLogFiles.Click
        Dim Filter = "All files(*.*)|*.*|Log files(*.log)|*.log"
        Dim s() = OpenMultiFileDialog("TraceFiles", Filter, True)

        ' An empty selection leaves the current batch untouched.
        If s.Length = 0 Then Exit Sub
        c_LastFiles = s
        ProcessBatch("", s, FileType.Unknown, False)
    End Sub

    ''' <summary>
    ''' Same as the unrestricted directory open, but ProcessBatch first asks for the date range,
    ''' search text and file type.
    ''' </summary>
    Private Sub mnuOpenDirectoryRestricted_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOpenDirectoryRestricted.Click
        Dim s = OpenDirDialog("LogDirectory")
        ProcessBatch(s, Nothing, FileType.Unknown, True)
    End Sub

    Private Sub mnuOpenLogFilesRestricted_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenLogFilesRestricted.Click
        Dim Filter = "All files(*.*)|*.*|Log files(*.log)|*.log"
        Dim s() = OpenMultiFileDialog("TraceFiles", Filter, True)

        If s.Length = 0 Then Exit Sub
        c_LastFiles = s
        ProcessBatch("", s, FileType.Unknown, True)
    End Sub

    Private Sub mnuCloseFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCloseFiles.Click
        If c_MasterBatch IsNot Nothing Then c_MasterBatch.Close()
    End Sub

    Private Sub mnuEditOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditOptions.Click
        MasterOptions.ShowDialog()
        Dim s = MasterOptions.Opt("MasterDir")
        ' Only AppPath changes here; the logger opened at startup keeps writing its original file.
        ' An empty MasterDir keeps the current folder, as at startup.
        If s <> "" And Not s.EndsWith(DirSep) Then s &= DirSep
        If s <> "" And s <> AppPath Then AppPath = s
    End Sub
    Private Sub mnuViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewLog.Click
        lg.View()
    End Sub

    Private Sub mnuViewResultsDir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewResultsDir.Click
        Dim p As New Process

        ' Starting a process on a folder path opens it with the shell's default handler.
        p.StartInfo = New ProcessStartInfo(AppPath)
        p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
        p.Start()


    End Sub

    Private Sub mnuTest_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuTest.Click
        With tnStartDate
            ' Shows the restriction dialog only to log what was chosen. Nothing else is changed.
            If .ShowDialog() = DialogResult.OK Then
                Log("Start:" & .StartDate & " End:" & .EndDate & " Search:" & .SearchStr & " AllLines:" & CStr(.ShowAllLines) & _
                    " AllDates:" & CStr(.ShowAllDates) & " Append File:" & CStr(.AppendtoLoadedFiles))
            End If
        End With
    End Sub

    Private Sub mnuGetDateRange_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Rebuilds AppPath\tabs from scratch. The batch's file list goes to myfilename.xml, left empty
    ''' when there is no batch, and each tab's grid goes to &lt;grid name&gt;.csv. FileType.txt
    ''' records "csv path,table name" lines, which mnuRestoreTabs_Click uses to pick each table's
    ''' layout.
    ''' </summary>
    Private Sub mnuSaveCurrentTabs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSaveCurrentTabs.Click
        Dim DataT As DataTable
        Dim xWrite As System.IO.StreamWriter
        Dim SaveParms As String = AppPath & "tabs"
        Dim Name As String


        Try
            ' A recursive delete plus a new folder leaves no stale CSVs to be restored later. If
            ' either step fails the method stops before writing anything.
            If Directory.Exists(SaveParms) Then IO.Directory.Delete(SaveParms, True)
            MkDir(SaveParms)
        Catch
            Log("Error -- Unable to make directory path=" & SaveParms)
            Exit Sub
        End Try

        ' save File Information
        Dim XMLfile As New System.Xml.Serialization.XmlSerializer(GetType(clsFiles_UC))
        xWrite = New System.IO.StreamWriter(SaveParms & DirSep & "myfilename.xml")
        If c_MasterBatch IsNot Nothing Then
            XMLfile.Serialize(xWrite, c_MasterBatch.bt_Files)
        End If
        xWrite.Close()

        ' This local list hides the FileType enum name inside this method.
        Dim FileType As New List(Of String)
        FileType.Add("File,Type")
        'For each DGV in the TAB then save it


        Try
            Cursor = Cursors.WaitCursor
            For Each dgv In Tabs.GetDGVs
                Name = dgv.Name
                Try
                    DataT = dgv.DataSource
                Catch ex As Exception
                    DataT = CType(dgv.DataSource, DataView).ToTable
                End Try

                Dim FName = SaveParms & DirSep & Name & ".csv"
                DTtoCSV(DataT, FName)
                ' DataTable.ToString gives the table name. Restore looks that name up among the
                ' dbTable member names.
                FileType.Add(FName & "," & DataT.ToString)
                Log("Saved tab " & Name & " to a CSV file=" & FName)
            Next
            IO.File.WriteAllLines(SaveParms & DirSep & "FileType.txt", FileType.ToArray)
        Catch ex As Exception
            Log("SaveCurrentTabs", ex, "")
        End Try
        Cursor = Cursors.Default

    End Sub
    ''' <summary>
    ''' Starts a fresh batch and rebuilds its file list from the XML. A failure is logged and the
    ''' tabs are still restored, but file-info cells then cannot be decoded. Each CSV is loaded into
    ''' a table laid out for its recorded type and displayed under its file name.
    ''' </summary>
    Private Sub mnuRestoreTabs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRestoreTabs.Click
        Dim Files() As String
        Dim SaveParms As String = AppPath & "tabs"
        c_MasterBatch = New clsBatchforLogs
        Dim dbT As dbTable
        Dim FileTypes() As String
        Dim fileReader As StreamReader
        Try
            fileReader = New StreamReader(SaveParms & DirSep & "myfilename.xml")
            Dim SerializerObj As New XmlSerializer(GetType(clsFiles_UC))
            c_MasterBatch.bt_Files = New clsFiles_UC(c_MasterBatch)
            c_MasterBatch.bt_Files = CType(SerializerObj.Deserialize(fileReader), clsFiles_UC)
            fileReader.Close()
            ' Links the deserialized file list back to the new batch that owns it.
            c_MasterBatch.bt_Files.SetBatch(c_MasterBatch)
        Catch
            Log("Error -- Unable to DeSerialize File data")
        End Try

        Files = InitArray()
        If Directory.Exists(SaveParms) Then
            Files = Directory.GetFiles(SaveParms, "*.csv")
        End If
        If Files.Length = 0 Then
            MsgBox("No CSV Files in path=" & SaveParms, vbCritical)
            Exit Sub
        End If
        Tabs.ClearTabs(True)
        FileTypes = IO.File.ReadAllLines(SaveParms & DirSep & "FileType.txt")

        ' Set once, before the loop. A CSV with no matching FileType.txt line keeps the type
        ' chosen for the previous file, or Events for the first one.
        dbT = dbTable.Events

        Dim DT As DataTable
        Try
            For Each Filename In Files
                Log("Restore file=" & Filename)
                Dim TabName = Path.GetFileNameWithoutExtension(Filename)
                For Each FT In FileTypes
                    Dim SP = FT.Split(",")
                    ' Matches on the full saved path, so the lines only match while AppPath is the
                    ' same as when the tabs were saved.
                    If Filename = SP(0) Then
                        ' Converts a member name to its position among the enum names; IndexOf
                        ' gives -1 when the name is absent.
                        dbT = Array.IndexOf([Enum].GetNames(GetType(dbTable)), SP(1))
                    End If
                Next
                DT = DataTables.InitDT(dbT)
                CSVtoDT(Filename, DT)
                Dim td As clsTableDef = DataTables.GetTableDefinition(dbT)
                DataTables.DoDisplays(td, DT, TabName)

            Next
        Catch ex As Exception
            Log("RestoreTabs", ex, "")
        End Try


    End Sub

    Private Sub mnuGraphOfCurrentPage_Click(ByVal sender As Object, ByVal e As EventArgs)
        MakeNewGraph(300, tabControl)
    End Sub

    Private Sub mnuClearVisibleLog_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClearVisibleLog.Click
        lstlog.Items.Clear()

    End Sub

    Private Sub mnuEraseLogFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEraseLogFile.Click
        lg.EraseLog()
    End Sub

    Private Sub mnuOpenGZ_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenGZ.Click
        Dim s = OpenMultiFileDialog("OpenGZ", "Trace 8K Data File(*.gz)|*.gz|All Files(*.*)|*.*", False)
        If s.Length = 0 Then Exit Sub
        ' Only the first selected archive is processed.
        DecompressandAnalyse(s(0))
    End Sub

    Private Sub mnuOpenIXLARIALogs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim s = OpenMultiFileDialog("IXLARIALogs", "All files(*.*)|*.*|Log files(*.txt)|*.txt", True)
        If s.Length = 0 Then Exit Sub
        ' Forces the IXLARIA file type instead of letting the batch detect it.
        ProcessBatch("", s, FileType.IXLARIA, False)
    End Sub
    Private Sub mnuRedoLast_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRedoLast.Click
        MsgBox("This function is not implemented at this time -- Contact Author", vbCritical)
        Exit Sub
    End Sub

    Private Sub btnSeaarch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSeaarch.Click
        StartSearch()
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        txtFilter.Text = ""
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        Dim Heading As String

        Heading = "Update of the Data" & vbCrLf & vbCrLf & "Please note: This will reread all of the filess and can take some time."

        If MsgBox(Heading, vbOKCancel, "Update Data") = vbCancel Then Exit Sub
        MsgBox("This function is still under development", vbCritical)
    End Sub
    Private Sub txtFilter_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtFilter.KeyPress
        If e.KeyChar = vbCr Then StartSearch()
    End Sub
    Public Sub StartSearch()
        Dim NLines As Integer
        Dim SS As String

        Cursor = Cursors.WaitCursor
        Log("Start Search with -> " & txtFilter.Text)
        ' The short key keeps only letters and digits, trimmed and cut to 8 characters. For
        ' example, "sipinvite01" becomes "sipinvit". Text that reduces to nothing runs no search.
        ' The full text and the short key are both passed on.
        SS = OnlyLettersandNumbers(txtFilter.Text).Trim
        If SS.Length > 8 Then
            SS = SS.Substring(0, 8)
        End If
        If SS.Length = 0 Then
            Cursor = Cursors.Default
            Exit Sub
        End If
        NLines = SearchandDisplayResults(txtFilter.Text, SS, -1)
        Cursor = Cursors.Default
        If NLines = 0 Then
            MsgBox("Search for " & txtFilter.Text & vbCrLf & "Did not find anything", vbCritical)
        End If

    End Sub
    ''' <summary>
    ''' Unpacks a .tar.gz log bundle with an external archive tool into a folder named after a title
    ''' the user confirms, then processes its data subfolder as a batch.
    ''' </summary>
    Public Sub DecompressandAnalyse(ByVal FileName As String)

        Try
            If Not File.Exists(FileName) Then
                MsgBox("File " & FileName & " does not exist", vbCritical)
                Exit Sub
            End If
            Dim ZipFileTool = "c:\Program Files\7-zip\7z.exe"

            If Not File.Exists(ZipFileTool) Then
                Dim Heading As String = "Need to install 7zip for this functionality to work" & vbCrLf
                Heading &= "The installation file can be found at" & vbCrLf & "\\fileserver.example\Programs\7z920.exe"
                MsgBox(Heading, vbCritical)
                Exit Sub
            End If

            Dim LogPath = Path.GetDirectoryName(FileName)
            ' The last element is the name of the file's immediate parent folder.
            Dim ar = LogPath.Split(DirSep)
            Dim NewTitle = ar(ar.Length - 1)
            Dim SavePath = AppPath
            ' For example, "C:\logs\siteA\trace-a-b-c.tar.gz" loses ".gz", becomes
            ' "trace-a-b-c-tar" and splits into 5 parts. The suggested title is then
            ' "siteA-a-b-c".
            Dim NewName As String = Path.GetFileNameWithoutExtension(FileName).Replace(".", "-")
            Dim sp = NewName.Split("-")

            If sp.Length = 5 Then
                NewTitle &= "-" & sp(1) & "-" & sp(2) & "-" & sp(3)
            End If
            NewTitle = InputBox("Is Title for Saving Data OK?" & vbCrLf & vbCrLf & "Pleae note: This task may take a couple of minutes.", "Is title OK?", NewTitle)
            ' Quotes are stripped because the title becomes part of a quoted shell argument. An
            ' empty title cancels the whole operation.
            NewTitle = NewTitle.Replace(Chr(34), "")
            If NewTitle.Length = 0 Then
                Exit Sub
            End If

            SavePath = SavePath & NewTitle & DirSep

            ' An existing output folder is deleted only after the user confirms. Cancel leaves it
            ' and aborts.
            If Directory.Exists(SavePath) Then
                If MsgBox("Is it OK to Erase Data in " & SavePath, vbOKCancel) = vbCancel Then
                    Exit Sub
                End If
                Directory.Delete(SavePath, True)
            End If

            ' Both calls wait for the tool to finish. The first unpacks the gzip layer into
            ' SavePath as data.tar. The second unpacks that tar, keeping its folders, into the
            ' same place. The tar is then deleted and the data folder is analysed.
            Shell(Chr(34) & ZipFileTool & Chr(34) & " e " & Chr(34) & FileName & Chr(34) & "  -o" & Chr(34) & SavePath & Chr(34), AppWinStyle.NormalFocus, True)
            Shell(Chr(34) & ZipFileTool & Chr(34) & " x " & Chr(34) & SavePath & "data.tar" & Chr(34) & "  -o" & Chr(34) & SavePath & Chr(34) & " ", AppWinStyle.NormalFocus, True)
            KillFile(SavePath & "data.tar")
            ProcessBatch(SavePath & "data", Nothing, FileType.Unknown, False)
        Catch ex As Exception
            Log("frmMain.DecompressandAnalyse", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Takes a "|"-separated string. A single entry ending in tar.gz is unpacked and analysed.
    ''' Otherwise "data" is appended directly to the first entry, so it must end with a separator:
    ''' "D:\run1\" gives "D:\run1\data".
    ''' </summary>
    Public Sub ProcessCommandLine(ByVal CommandLine As String)
        Dim s = CommandLine.Split("|")

        If s.Length = 1 AndAlso s(0).EndsWith("tar.gz") Then
            DecompressandAnalyse(s(0))
            Return
        End If

        If s.Length > 0 And CommandLine <> "" Then
            ProcessBatch(s(0) & "data", Nothing, FileType.Unknown, False)
        End If
    End Sub
    Public Sub TestReg()
        Dim m As Match, S As String
        Dim R As New System.Text.RegularExpressions.Regex("^at|^\#|^\-")

        S = "Please. Please"
        m = R.Match(S)
        If m.Success Then
            For Each c As Capture In m.Captures
                S = c.Value.ToString
            Next
        End If

    End Sub

    Private Sub RunDat(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRunDATTool.Click
        ' Passes the distinct files from the selected rows, as resolved by GetFiles.
        Dim s = GetFiles(Tabs.SelectedDGV)
        Log("Run Dat Tool on the Selected Files " & Join(s, ","))
        Run_DataAnalysisTool(s, Nothing)


    End Sub


    ''' <summary>
    ''' Nothing happens when both the path and the file list are empty. With restrictions,
    ''' cancelling the dialog aborts before the current batch is touched, and "append" keeps the
    ''' loaded batch. Without restrictions the old batch is always closed and replaced. Processing
    ''' then runs on the UI thread under a wait cursor.
    ''' </summary>
    Public Sub ProcessBatch(ByVal Path As String, ByVal Files() As String, ByVal FileType As FileType, ByVal WithRestrictions As Boolean)
        If Path.Equals("") And Files Is Nothing Then Exit Sub
        ExtraStatus("")
        If WithRestrictions Then
            If tnStartDate.ShowDialog = DialogResult.OK Then
                Log("Set Restrictions OK " & tnStartDate.Results)
                If c_MasterBatch Is Nothing Then c_MasterBatch = New clsBatchforLogs
                If tnStartDate.AppendtoLoadedFiles = False Then
                    c_MasterBatch.Close()
                    c_MasterBatch = New clsBatchforLogs
                End If
                c_MasterBatch.BatchDataStart = tnStartDate.StartDate
                c_MasterBatch.BatchDataEnd = tnStartDate.EndDate
                c_MasterBatch.BatchAllLines = tnStartDate.ShowAllDates
                ' The flag set from ShowAllDates goes into BatchAllLines; ShowAllLines is not read
                ' here.
                c_MasterBatch.BatchSpecialRegex = tnStartDate.SearchRegex
                c_MasterBatch.BatchSpecialSearchStr = tnStartDate.SearchStr
                ' Ixlaria Logs Files or Skunk Logs Files gives that type to the log. files; Automatic keeps FileType.
                If tnStartDate.cmbFileType.SelectedIndex > 0 Then FileType = {modData.FileType.IXLARIA, modData.FileType.Skunk}(tnStartDate.cmbFileType.SelectedIndex - 1)
                ExtraStatus("Path=" & Path & " " & tnStartDate.Results)
            Else
                Exit Sub
            End If
        Else
            If c_MasterBatch IsNot Nothing Then c_MasterBatch.Close()
            c_MasterBatch = New clsBatchforLogs
        End If
        ' An empty path means a file list was given; otherwise the whole directory is added.
        If Path.Equals("") Then
            c_MasterBatch.AddFiles(Files) ' This can trigger the batch to work -- may need to put it on a thread
        Else
            c_MasterBatch.AddDirectory(Path)
        End If
        Cursor = Cursors.WaitCursor
        c_MasterBatch.StartManaulBatch(FileType)
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Builds a new strip on each right click from the shared menu items, each first taken out of
    ''' the strip that held it, which Windows does on Add but Mono does not (the old strip would
    ''' take it back, drawn blank in the new one). Which items appear depends on the grid's column
    ''' names and its tab name.
    ''' </summary>
    Public Function SetupRightClick(ByVal DGV As DataGridView) As ContextMenuStrip
        Dim mnu As New List(Of ToolStripItem)
        mnu.Add(mnuDeleteTab)
        mnu.Add(mnuCopy)
        With DGV.Columns

            If .Contains("File Name") Or _
            .Contains("FileInfo") Or .Contains("Start") Or .Contains("File") Or .Contains("File Info") Then
                mnu.Add(mnuViewFile)
                mnu.Add(mnuCopyFiles)  ' First add the standard CopyFiles
                mnu.Add(mnuRunDATTool)
                mnu.Add(mnuGraphResults)
                AddHandler mnuGraphResults.MouseDown, AddressOf GraphResultsRightClick  'THis is special -- triggers when we get the submenu popup
            End If
        End With
        ' Only the "DB_Table" grid offers Display Table Data. Grids whose name contains "-", such
        ' as the "<site>-<table>" tabs from DisplayTable, offer Refresh.
        If DGV.Name.Equals("DB_Table") Then mnu.Add(mnuDisplayTable)
        If DGV.Name.Contains("-") Then mnu.Add(mnuRefreshPage)
        mnu.ForEach(Sub(I) If I.Owner IsNot Nothing Then I.Owner.Items.Remove(I))
        Dim rtn As New ContextMenuStrip
        rtn.Items.AddRange(mnu.ToArray)
        Return (rtn)
    End Function
    Function AllocateMemory(ByVal i As Integer) As Boolean
        Try
            ' The upper bound i * 1000000 gives an array of i million bytes plus one.
            Dim B(i * 1000000) As Byte
            Log("Able to Allocate " & i & " megs of memory Current Size=" & Format(GetUsedMemory, "#,0.") & " bytes")
            AllocateMemory = True
        Catch ex As Exception

            ' A failure below 2000 MB is reported to the user. Larger sizes fail silently apart
            ' from returning False.
            If i < 2000 Then 'We had a failure at 4 meg -- this field is not set
                Log("Large Address Aware is not Set unable to allocate " & i & " megs")
                MsgBox("Large Address Aware is not Set unable to allocate " & i & " megs")
            End If
            AllocateMemory = False
        End Try

    End Function

    Private Sub GraphResultsRightClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim m As ToolStripMenuItem = sender
        ' The interval menu opens at the top-left corner of the strip that owns the clicked item.
        SetupRightClickGraphInterval().Show(m.Owner, 0, 0)
    End Sub

    Private Sub CopyFilesToClipboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopyFiles.Click
        'For each filename in the first column in the tab, copy that filename to the clipbaoard

        Try
            Dim files As New StringCollection
            Dim a() = GetFiles(Tabs.SelectedDGV)
            lg.logAr("Copied Files=", a)
            For Each s In a
                files.AddRange(InitArray({s}))
            Next
            ' When no file column or no selection gives a name, the clipboard is left as it was.
            If files.Count = 0 Then Exit Sub
            Clipboard.SetFileDropList(files)
        Catch ex As Exception
            Log("mnuCopyFilesToClipboard_Click", ex, "")
        End Try


    End Sub

    ''' <summary>
    ''' The file column is the first of File Name, FileInfo or File; this order differs from
    ''' ViewFile's, and File Info is not checked. Values containing ";" are decoded through
    ''' bt_Files, and others are taken as paths. Duplicates are dropped, so several selected cells
    ''' in one row yield one entry. A grid with none of these columns gives an empty array.
    ''' </summary>
    Function GetFiles(ByVal DGV As DataGridView) As String()
        Dim Filenames As New List(Of String)
        Dim FileCell As Integer

        Try
            If DGV.Columns.Contains("File Name") Then
                FileCell = DGV.Columns.IndexOf(DGV.Columns.Item("File Name"))
            ElseIf DGV.Columns.Contains("FileInfo") Then
                FileCell = DGV.Columns.IndexOf(DGV.Columns.Item("FileInfo"))
            ElseIf DGV.Columns.Contains("File") Then
                FileCell = DGV.Columns.IndexOf(DGV.Columns.Item("File"))
            Else
                Return Filenames.ToArray
            End If
            For Each dgvc As DataGridViewCell In DGV.SelectedCells
                Dim s As String = DGV(FileCell, dgvc.RowIndex).Value.ToString
                If s.Contains(";") Then
                    Dim Fn As String = ""
                    c_MasterBatch.bt_Files.GetFileNameInfo(s, Fn, 0)
                    If Not Filenames.Contains(Fn) Then Filenames.Add(Fn)
                ElseIf Not Filenames.Contains(s) Then
                    Filenames.Add(s)
                End If
            Next
            Return Filenames.ToArray
        Catch ex As Exception
            Log("GetFiles", ex, "")
            Return Filenames.ToArray
        End Try
    End Function
    Public Function SetupRightClickGraphInterval() As ContextMenuStrip
        Dim mnu As New List(Of ToolStripItem)
        Dim S() As String

        ' Each GraphIntervals entry is "label,value". The label is shown and the value goes into
        ' Tag for mnuGraphRight_Click. New items are made on each call.
        For Each S1 In GraphIntervals
            S = S1.Split(",")
            Dim mnuGr As New ToolStripMenuItem(S(0))
            mnuGr.Tag = S(1)
            mnu.Add(mnuGr)
            AddHandler mnuGr.Click, AddressOf mnuGraphRight_Click
        Next
        Dim rtn As New ContextMenuStrip
        rtn.Items.AddRange(mnu.ToArray)
        Return (rtn)
    End Function

    Private Sub mnuDropAndRebuildDatabase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDropAndRebuildDatabase.Click
        c_MasterBatch = New clsBatchforLogs
        Dim s = Sites.SelectSites("Drop and Create Data Base")
        For Each SiteName In s.Keys
            ' The selection map's values are compared as text, so only entries whose value prints
            ' as "True" are rebuilt.
            If s(SiteName).ToString = "True" Then
                Sites.InitDBandStopSite(SiteName, DateTime.Today)
            End If
        Next

    End Sub

    Private Sub mnuStartAutoMaticMode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStartAutoMaticMode.Click
        UpdateMainStatus("Start Batches", True)
        Sites.AutomaticallyProcessAllFilesAllSites()
    End Sub

    Private Sub mnuStopRunningBatches_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStopRunningBatches.Click
        Sites.StopAllSites()
    End Sub

    Private Sub mnuViewSiteLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewSiteLog.Click
        ' The Tag holds the site name that DGV_MouseDown stored when this menu was opened.
        Sites.GetSite(mnuRightClickSiteLog.Tag).Logger.View()
    End Sub

    Private Sub mnuAnalyseSiteLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAnalyseSiteLog.Click
        Sites.GetSite(mnuRightClickSiteLog.Tag).Logger.Analyse()
    End Sub

    Private Sub lstlog_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstlog.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then mnuRightClickLog.Show(lstlog, e.X, e.Y)
    End Sub

    Private Sub mnuLstLogCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLstLogCopy.Click
        lg.Copy()
    End Sub

    Private Sub mnuViewMainLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewMainLog.Click
        lg.View()
    End Sub

    Private Sub mnuViewVisibleLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewVisibleLog.Click
        lg.ViewVisible()
    End Sub

    Private Sub mnuLstLogAnalyzeLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLstLogAnalyzeLog.Click
        AnalyzeListBoxLog(lstlog)
    End Sub

    Public Sub myDGV_CellToolTipTextNeeded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellToolTipTextNeededEventArgs)
        Dim DGV As DataGridView = sender
        ' Strict ">" leaves the first row and first column without the wrapped tooltip.
        If e.RowIndex > 0 And e.ColumnIndex > 0 Then
            e.ToolTipText = SplitTrim(DGV(e.ColumnIndex, e.RowIndex).Value.ToString, 70)
        End If
    End Sub
    ''' <summary>
    ''' Builds words that end at any of ",.&gt; " and adds each to the current line while the
    ''' combined length stays below Width. Otherwise the line is closed with CrLf and the word
    ''' starts the next one. For example, Width 10 and "aaaa bbbb cccc" give "aaaa " &amp; CrLf
    ''' &amp; "bbbb cccc". The trailing word with no delimiter is appended whole. A first word of
    ''' Width or more leaves an empty first line.
    ''' </summary>
    Public Function SplitTrim(ByVal s As String, ByVal Width As Integer) As String
        Dim rtn = ""
        Dim Tmp = ""
        Dim tmp1 = ""
        Dim Dels = ",.> "
        For Each C As Char In s.ToCharArray
            tmp1 &= C
            If Dels.Contains(C) Then
                If Tmp.Length + tmp1.Length < Width Then
                    Tmp &= tmp1
                Else
                    rtn &= Tmp & vbCrLf
                    Tmp = tmp1
                End If
                tmp1 = ""
            End If

        Next
        Return rtn & Tmp & tmp1

    End Function

    Private Sub mnuRapidStat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRapidStat.Click
        ' Unlike the timer schedule, this runs in any mode and does not check for a vacuum in
        ' progress.
        If RapidStat IsNot Nothing Then RapidStat.Clear()
        Dim Tr As New Thread(AddressOf RapidStatStart)
        Tr.Start(True)

    End Sub

    ''' <summary>
    ''' In the DB_Table grid, column 0 lists table names and each other column header names a site.
    ''' The clicked cell picks both: its column gives the site and its row gives the table. At most
    ''' 10000 rows are fetched.
    ''' </summary>
    Private Sub DoDisplayTable(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDisplayTable.Click
        Dim c As DataGridViewCell
        Dim Site As String
        Dim SQL As String
        Dim Table As String
        With Tabs.SelectedDGV

            c = .SelectedCells(0)
            ' Column 0 holds names, not counts, and row -1 is the header, so neither can pick a
            ' table.
            If c.ColumnIndex = 0 Or c.RowIndex = -1 Then
                MsgBox("Please Select a cell with a number in it", vbExclamation)
                Exit Sub
            End If

            Site = .Columns(c.ColumnIndex).HeaderText
            ' The DB_Table columns are named <site>_<device>; the site's folder is <site>.
            If Site.Contains("_") Then Site = Site.Substring(0, Site.LastIndexOf("_"))
            Table = .Item(0, c.RowIndex).Value.ToString
            Log("Display Table Data for Site " & Site & " Table=" & Table)
            SQL = FormSQL("Select * from %t% limit 10000", Table)
            ' Calls the four-argument overload, which reads the site's config.ini.
            DisplayTable(Site, SQL, Table, .Name)
        End With
    End Sub

    Private Sub DoRefreshTable(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRefreshPage.Click
        Dim DGV As DataGridView
        Dim SQL As String
        Dim Site() As String

        DGV = Tabs.SelectedDGV
        ' Relies on the "<site>-<table>" tab name. Site(1) is only the text between the first and
        ' second "-".
        Site = DGV.Name.Split("-")
        Log("Refresh Table Data for Site " & Site(0) & " Table=" & Site(1))
        SQL = FormSQL("Select * from %t% limit 10000", Site(1))
        DisplayTable(Site(0), SQL, Site(1), DGV.Name)

    End Sub
    ''' <summary>
    ''' Loads the site's options from AppPath\&lt;site&gt;\config.ini before opening the database as
    ''' the OSUC device. The grid layout is looked up from the table name rather than fixed.
    ''' </summary>
    Public Sub DisplayTable(ByVal Site As String, ByVal SQL As String, ByVal Table As String, ByVal TabName As String)
        Dim d As DataBase
        Dim DT As DataTable
        Dim SitesOptions As clsBatchOptions = New clsBatchOptions("Combo,Profile,Site,Default|Space,,|Text,IP,IP Address DB|Text,UserName,User Name|Text,Password,Password|Text,DBName,Data Base Name|Combo,DBType,Data Base Type,MYSQL,SQLite|TextBrowse,DataDir,Master Data Dir|TextBrowse,OSUCDirectory,UC Data Dir|TextBrowse,HMSDirectory,Media Server Dir|TextBrowse,XPRDirectory,Xpressions Dir|Text,SIPRegExp,SIP Log SIP Msgs Matching|Text,Opt_Dump_Register_Regexp,RegExp for SIP Registers|Text,Opt_Dump_SIP_Regexp,RegExp for SIP Messages|Text,DBConfigPath,Database Dir|Number,DaysinRear,Days in Rear,10|Number,FilesEachCycle,Files Each Cycle,200|Number,CleanDaysinRear,Clean Days in Rear,10|Number,MinNumberofFiles,Min Number of Files,1|Check,MakeCapandEventFiles,,Make CAP and Event File|Check,AgeRTTFiles,,Age RTT Files|Check,DoPerformanceCollection,,Enable V5+ Performance Collection,0|Check,enablePerformanceThreshold,,Perf Values Based upon Thresholds,1|Check,Opt_Save_Info_Messages,,Save Info Messages,1|Check,Opt_Save_Options,,Save Options Messages,1|Check,SubNotifytoDB,,Save Subscribe - Notify in DB,1|Check,Opt_Save_DNB_Star_2x,,Save DNB's with *2x,1|Check,Opt_Show_Phone_Codecs,,Save Phone Codecs in Log,0|Check,Opt_Slow_Cleanup,,Do a Slow Cleanup of the DataBase,0|Number,DBPartition,DB Partition Type,0|Number,VacuumDataBase,Vacuum Database,0|Number,LegacyMode,Legacy Mode,0|Number,RAMDriveUsage,Use RAM Drive,0|Number,Opt_BelvabexTest,Options - Testing,0")   'Start off with just the basic options 
        SitesOptions.InitOptions(AppPath & Site & "\config.ini", False, True, False)
        d = GetDB(Me.Name, SitesOptions)

        If d.OpenDB(SitesOptions, True, DevType.OSUC, DateTime.Today) = False Then    ' Did not initialize Data Base correctly
            Log("Error -- Can not open DataBase -- check options and try again")
            Exit Sub
        End If
        DT = d.DBtoDT(SQL, Table)
        Dim S = Site & "-" & Table
        DataTables.InitDGV(S, DataTables.GetControl(Table), Tabs.SetupTab(S), DT, DataTables.GetTableIdx(Table), "", "Asc")
        Tabs.SelectTab(S)
        d.Close()


    End Sub


    Private Sub mnuDoDailyCleanup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDoDailyCleanup.Click
        Sites.ForceDailyCleanup()
    End Sub
    Sub ExtraStatus(ByVal s As String)
        ' An empty string narrows the extra status panel and leaves the old label text hidden in
        ' place. Any other text widens the panel and shows that text.
        If s.Length = 0 Then
            SplitContainer4.SplitterDistance = 25
        Else
            SplitContainer4.SplitterDistance = 45
            lblStatus.Text = s
        End If
    End Sub
End Class
