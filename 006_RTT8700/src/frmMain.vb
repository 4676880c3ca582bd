' Main window of the tracing tool. At load it chooses where options come from: a -path directory
' on the command line, or the saved settings. It then fills the RG grid from startup files and
' saved settings, with one clsRGTracer per row, and ActiveRGTracers holds them all. A timer that
' ticks once a second drives TimerHit, which updates the status bar, ticks rgSim and every tracer,
' flushes loggers and saves auto-start settings now and then. activeRG is the shared selection
' that buttons and menus act on. frmEditRG reports edits back through AddRGComplete. Option
' Compare Text makes = on strings case-insensitive in this file, so RG names and status keys match
' regardless of case.
Option Compare Text
Option Explicit On 
Imports System.Threading
Imports System.IO
Imports Microsoft.Win32
Imports System.Diagnostics
Imports System.Collections.Specialized


Friend Class frmMain
	Inherits System.Windows.Forms.Form

    'The definition of the STatus message buffers
    Dim rgSim As clsRGSim
    ''' <summary>
    ''' The tracer every button and menu item acts on. Grid clicks, InitRgs and AddRGRow (which
    ''' points it at each newly created tracer) reassign it.
    ''' </summary>
    Dim activeRG As clsRGTracer
    ''' <summary>
    ''' Nonzero until DisplayRG first shows a tracer; while set, DisplayRG copies the tracer's last
    ''' trace types into the protocol checkboxes.
    ''' </summary>
    Dim Startup As Integer = 1
    ''' <summary>
    ''' Left unconfigured until RStatus sets its category, counter and instance on the tenth tick.
    ''' </summary>
    Dim MyCounter As New PerformanceCounter
    Public MouseOnListBox As Boolean = False
    Dim PerformanceCounts As Boolean = True
    ''' <summary>
    ''' Set when InitRgs creates a tracer from the -path startup list; it stops TimerHit from
    ''' showing the auto-start form on the first tick.
    ''' </summary>
    Dim c_StartwithPathOpt As Boolean = False



    ''' <summary>
    ''' Order matters here: options must be loaded before the directories are created. Lg must exist
    ''' before GetSplit and InitRgs, because both log.
    ''' </summary>
    Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Captured once so the startup log line and InitRgs get the raw command line as typed.
        Dim s As String = Microsoft.VisualBasic.Command()
        LogForm = Me
        ' With -path, GetPathDir gives the options directory, and config.ini there may override
        ' LogPath. Defaults are then written to the "options" store. Without -path, the stored
        ' options are read back.
        If Microsoft.VisualBasic.Command.ToLower.Contains("-path") Then
            OptionsPath = GetPathDir(Microsoft.VisualBasic.Command)
            'Here we have cited a path to get the options from
            Dim LogDir As String = GetLoggingDirectory(OptionsPath & "\" & "config.ini")
            If Not LogDir.Equals("") Then
                LogPath = LogDir
            End If
            LogOpts = New Hashtable
            SetDefaultstoStartUpwithPath(LogOpts)
            SaveOptions(LogOpts, "options")
        Else
            LogOpts = GetOptions("options")
        End If
        ' MkDir raises if the folder already exists; ignoring failures lets startup continue
        ' either way.
        Try
            MkDir(LogPath)
        Catch ex As Exception
        End Try
        Try
            MkDir(OptionsPath)
        Catch ex As Exception
        End Try
        ' A Nothing result from GetOptions means no option set could be loaded.
        If LogOpts Is Nothing Then
            Close()
        End If
        Lg = New clsLogger("Normal", List1)

        Lg.Log("Real Time Trace for 8700 Startup Version=" & Ver() & " With Command Line=" & s)
        Me.Text = Me.Text & "                              Version - " & Ver()
        Me.Show()
        ' The instance check runs after Show so the message box has a visible owner. End then
        ' stops the process without running FormClosed.
        If MultipleInstances(Me) Then
            Dim s1 As String = "Another instance of this process (" & AppName & ") is already running" & vbCrLf
            s1 &= "With Application Path = " & OptionsPath & vbCrLf & "Program will not start"
            MessageBox.Show(s1, "Only One Instance Allowed -- This instance will stop", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Lg.Log("RG 8700 Tracer -- Shut down due to Multiple Instances")
            End
        End If
        List1.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        RestoreFormParms(Me, "")
        ' Saved splitter positions are clamped by GetSplit against the form size already restored
        ' on the line above.
        SplitContainer1.SplitterDistance = GetSplit("Horizontal")
        SplitContainer2.SplitterDistance = GetSplit("Vertical")
        ToolStripStatusLabel2.Text = ""
        RunRTTTests()
        rgSim = New clsRGSim
        ' InitRgs gets the raw command line; it normally leaves activeRG on the first grid row,
        ' which DisplayRG then shows.
        InitRgs(s)
        DisplayRG(activeRG)
        Timer1.Start()
        ' The first tick comes almost at once; TimerHit then switches the interval to 1000 ms.
        Timer1.Interval = 1
        'Last update make sure that the window is not any bigger than the screen
        If Me.WindowState = FormWindowState.Normal Then
            Dim rect As Rectangle = Screen.PrimaryScreen.WorkingArea()
            If rect.Height < Me.Height Then
                Me.Height = Screen.PrimaryScreen.WorkingArea().Height()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads a saved splitter position, default "250", converted to Integer. A horizontal value
    ''' above the form height, or below 100, is replaced by half the height; a vertical one is
    ''' checked against the width the same way. Example: height 600 and stored 50 gives 600 \ 2 =
    ''' 300; stored 250 stays 250.
    ''' </summary>
    Public Function GetSplit(ByVal Type As String) As Integer
        Dim Dist As Integer = GetSetting(AppName, "Splits", Type, "250")
        If Type.StartsWith("Hor") Then
            If Dist > Me.Height Or Dist < 100 Then
                Dist = Me.Height \ 2
            End If
        End If

        If Type.StartsWith("Vert") Then
            If Dist > Me.Width Or Dist < 100 Then
                Dist = Me.Width \ 2
            End If
        End If
        Lg.Log("Split " & Type & " i=" & Dist)
        Return Dist
    End Function


    ''' <summary>
    ''' Stoaop everything for this module
    ''' </summary>
    Private Sub frmMain_FormClosed(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        StopAllTasks()
    End Sub
    ''' <summary>
    ''' Also used on close. Auto-start settings are saved first and loggers are closed last, so each
    ''' earlier step can still log. Layout and splitter positions are stored before exit.
    ''' </summary>
    Public Sub StopAllTasks()

        Application.DoEvents()
        Lg.Log("Termination of Process440Log -- Stop All Activites")
        frmAutoStart.SaveCurrentSettings()
        If rgSim IsNot Nothing Then
            rgSim.RGClose()
        End If

        ' Every tracer, not only the selected one, gets RGClose.
        For Each rg As clsRGTracer In ActiveRGTracers
            rg.RGClose()
        Next
        SaveFormParms(Me, "")
        SaveSetting(AppName, "Splits", "Horizontal", SplitContainer1.SplitterDistance)
        SaveSetting(AppName, "Splits", "Vertical", SplitContainer2.SplitterDistance)
        Timer1.Stop()
        Lg.CloseAllLoggers()
    End Sub

    Private Sub List1_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles List1.MouseDown
        ' MouseButtons.Right is &H200000 and Left is &H100000, so integer division by &H100000
        ' gives 2 for a right click and 1 for a left click.
        Dim Button As Integer = eventArgs.Button \ &H100000
        If Button = 2 Then
            Me.mnuRightClick.Show(List1, eventArgs.X, eventArgs.Y)
        End If
    End Sub


    Public Sub mnuFileExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFileExit.Click
        Me.Close()
    End Sub
    Private Sub ClearLogToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearLogToolStripMenuItem.Click
        List1.Items.Clear()
    End Sub

    ''' <summary>
    ''' Makes every selected item the active tracer in turn, so the last one selected ends up as
    ''' activeRG.
    ''' </summary>
    Private Sub lvAllRGs_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim lv = CType(sender, ListView)
        Dim coll = lv.SelectedItems
        For Each it As ListViewItem In coll
            Dim rg As clsRGTracer = CType(it.Tag, clsRGTracer)
            Lg.Log("Selected RG -> " & rg.m_RGName)
            activeRG = rg
            DisplayRG(rg)
        Next
    End Sub

    ''' <summary>
    ''' Given an RG Display on the console a display of all the pertinent RG Stuff
    ''' </summary>
    ''' <param name="rg">The RG Tracer</param>
    Public Sub DisplayRG(ByVal rg As clsRGTracer)
        ' A Nothing tracer leaves the grid as it is and keeps Startup set.
        If rg Is Nothing Then
        Else
            'Else we have a openerational RG -- display status
            Dim cmd As String = ""
            ' Rows are rebuilt from scratch on every call (once per timer tick), in the order the
            ' ListDictionary enumerates them.
            Dim ld As ListDictionary = rg.RGInfo
            Dim dc As Global.System.Collections.DictionaryEntry
            With dgvStatus
                .Rows.Clear()
                For Each dc In ld
                    Dim r = .Rows(.Rows.Add(""))
                    r.Cells("Parameter").Value = dc.Key.ToString
                    r.Cells("Value").Value = dc.Value.ToString
                    r.Height = 16
                    ' Runs only on the first successful display. Each protocol found in "Last
                    ' Type" turns its checkbox on; this code never turns a checkbox off.
                    If Startup Then
                        If dc.Key.ToString = "Last Cmd" And dc.Value.ToString = "RTT_STOP" Then
                            cmd = dc.Value.ToString             'Put the state back to OFF
                        End If
                        If dc.Key.ToString = "Last Type" Then
                            If dc.Value.ToString.Contains("RTT_Q931") And chkQ931.Checked = False Then
                                chkQ931.Checked = True
                            End If
                            If dc.Value.ToString.Contains("RTT_SIP") And chkSIP.Checked = False Then
                                chkSIP.Checked = True
                            End If
                            If dc.Value.ToString.Contains("RTT_DEBUG") And Not dc.Value.ToString = "" Then
                                If chkCats.Checked = False Then chkCats.Checked = True
                            End If
                        End If
                    End If
                Next
            End With
            ' Cleared after the first full pass, so later refreshes no longer touch the
            ' checkboxes.
            Startup = 0
        End If

    End Sub
    ''' <summary>
    ''' THis runs every second -- this is the main entry point for homoginous clocking
    ''' </summary>
    Public Sub TimerHit()
        Static ctn As Long = 0

        ' ctn is 0 only on the first call, where the 1 ms startup interval is replaced by the
        ' one-second interval.
        If ctn = 0 Then
            Me.Timer1.Interval = 1000
        End If
        ctn += 1
        RStatus(ctn)
        Try
            rgSim.TimerHitSecond(ctn)
        Catch ex As Exception
            Lg.Log("Timerhit Bad for RGSim err=" & ex.Message)
        End Try
        Try
            DisplayRG(activeRG)
            ' One exception here ends the loop, so tracers later in ActiveRGTracers miss that
            ' tick.
            For Each rg In ActiveRGTracers
                rg.TimerHitSecond(ctn)
            Next
        Catch ex As Exception
            Lg.Log("Timerhit Bad for RGTracer err=" & ex.Message)
        End Try
        Try
            Lg.FlushAllLoggers(ctn)
        Catch ex As Exception
            Lg.Log("Timerhit Bad for Loggers Flush err=" & ex.Message)
        End Try
        'This is the save some starup time on the autostart forms until we need them
        If ctn = 1 And Not c_StartwithPathOpt Then
            frmAutoStart.DispMsgBox = False
            frmAutoStart.Show()
        End If
        ' Every 60th tick (about once a minute at 1000 ms) the auto-start settings are saved.
        If ctn Mod 60 = 0 Then
            frmAutoStart.SaveCurrentSettings()
        End If
    End Sub
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        TimerHit()
    End Sub

    Private Sub btnStopTrace_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStopTrace.Click
        If activeRG Is Nothing Then
        Else
            'Stop Trace for SIP and Q931
            activeRG.SendRTTTraceCommand(RTTType.RTT_SIP Or RTTType.RTT_Q931, RTTCmd.RTT_STOP, True, "")
            ' The debug stream is stopped with its own command; its parameter is "debug:0" ended
            ' by a null character, matching the "debug:" form used when starting.
            activeRG.SendRTTTraceCommand(RTTType.RTT_DEBUG, RTTCmd.RTT_STOP, True, "debug:0" & vbNullChar)
            Lg.Log("Stop Trace for RG=" & activeRG.m_RGName)
        End If
    End Sub

    ''' <summary>
    ''' Builds a flag set from the checkboxes. Example: SIP and Q931 checked gives RTT_SIP Or
    ''' RTT_Q931. Debug adds RTT_DEBUG plus a parameter built from the per-RG "CatOns-&lt;name&gt;"
    ''' setting, so a stored "5 7" sends "debug:5 7 " and a null character.
    ''' </summary>
    Private Sub btnStartTrace_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        If activeRG Is Nothing Then
        Else
            'Enable Trace for SIP and Q931
            Dim cato As String = ""
            Dim rtt As RTTType = RTTType.RTT_NONE
            If chkSIP.Checked Then
                rtt = rtt Or RTTType.RTT_SIP
            End If
            If chkQ931.Checked Then
                rtt = rtt Or RTTType.RTT_Q931
            End If
            If chkCats.Checked Then
                rtt = rtt Or RTTType.RTT_DEBUG
                cato = "debug:" & GetSetting(AppName, "Setting", "CatOns-" & activeRG.m_RGName, "").Trim & " " & vbNullChar
                Lg.Log("Start Trace with CatsOn Parameter=" & cato)
            End If
            If Not rtt = RTTType.RTT_NONE Then
                'Get the logging streanms correct
                If Not activeRG.m_lastCmd = RTTCmd.RTT_START Then
                    Lg.Log("Will Recreate Trace and CATON files")
                    activeRG.ReStartCats(True)
                    activeRG.RestartCap()
                Else
                    activeRG.ReStartCats(False)
                    Lg.Log("Since Traces are Active will not recreate files")
                End If
                activeRG.SendRTTTraceCommand(rtt, RTTCmd.RTT_START, True, cato)
                Lg.Log("Start " & rtt.ToString() & " Tracing for RG=" & activeRG.m_RGName)
                ' Refreshes right after starting, so catalog, statistics and configuration are
                ' asked for again.
                btnRefresh_Click(sender, e)
            Else
                MsgBox("No protocol to start", MsgBoxStyle.Exclamation, "Try again")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Read in the rgs and create them if necessary
    ''' </summary>
    ''' <param name="cmd">The command line passed in as a conection string</param>
    Sub InitRgs(ByVal cmd As String)
        ' Both grids are reset here, so calling InitRgs again drops all rows, though tracers
        ' already in ActiveRGTracers stay.
        InitDGV(Me.dgvStatus, "Parameter,25,100|Value,75,100")
        InitDGV(dgAllRGs, "RG Name,25,100|IP Addr,25,100|Status,25,80|Last Cmd,25,80")
        'If -Path option is present with a Path create the alternate storage
        If Microsoft.VisualBasic.Command().ToLower.Contains("-path") Then
            'Alternare path of Registry loading
            Try
                DeleteSetting(AppName, "RGs")
            Catch
            End Try
            For Each strg As String In GetRGStartupSettings()
                Dim s As String = strg
                Dim st() As String = s.Split("|")
                ' Each entry is name|ip|init. An IP is accepted only if IPtoUint's result converts
                ' to True (nonzero). Example: "rgA|<ip>|debug:5" creates the tracer, sends
                ' "debug:5" after 500 ms, and saves "5" as CatOns-rgA for later starts.
                If st.Length = 3 Then
                    If IPtoUint(st(1)) Then
                        Dim rgt As clsRGTracer = AddRGRow(dgAllRGs, st(0), st(1))
                        Delay(500)
                        rgt.SendRTTTraceCommand(st(2))
                        c_StartwithPathOpt = True

                        SaveSetting(AppName, "RGs", st(0), st(1))
                        If st(2).Contains(":") Then
                            Dim s5() As String = Split(st(2), ":")
                            SaveSetting(AppName, "Setting", "CatOns-" & st(0), s5(1))
                        End If
                    End If
                End If
            Next
        End If
        'Now add in whatever available in the registry
        For Each dc As Global.System.Collections.DictionaryEntry In GetOptions("RGs")
            Dim rgname As String = Trim(dc.Key.ToString)
            Dim rgip As String = Trim(dc.Value.ToString)
            AddRGRow(dgAllRGs, rgname, rgip)
        Next
        ' A nonzero row count converts to True. The first row's tracer becomes active in place of
        ' the last one AddRGRow set.
        If dgAllRGs.Rows.Count Then
            activeRG = dgAllRGs.Rows(0).Tag
        End If
    End Sub

    ''' <summary>
    ''' ctl is a "|" list of "Name,weight,x" fields. Each name becomes a column that fills the width
    ''' in proportion to its weight; the third value is not read. Example:
    ''' "Parameter,25,100|Value,75,100" splits the width 25:75.
    ''' </summary>
    Sub InitDGV(ByVal Dgv As DataGridView, ByVal ctl As String)
        With Dgv
            .Rows.Clear()
            .Columns.Clear()
            For Each flds As String In Split(ctl, "|")
                Dim dat() As String = Split(flds, ",")
                .Columns.Add(dat(0), dat(0))
                .Columns(dat(0)).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                .Columns(dat(0)).FillWeight = CInt(dat(1))
                .Columns(dat(0)).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            Next
            .AllowUserToAddRows = False
            .AllowUserToResizeRows = False
            .BackgroundColor = Me.BackColor
            .BorderStyle = BorderStyle.FixedSingle
            .RowHeadersVisible = False

        End With
    End Sub


    ''' <summary>
    ''' Add a row to the RG Display
    ''' </summary>
    ''' <param name="DgV">The grid</param>
    ''' <param name="RGname">The RG Name</param>
    ''' <param name="RGIPAddress">The IP Address</param>
    ''' <returns>The RGTracer vreated or gotten</returns>
    Function AddRGRow(ByVal DgV As DataGridView, ByVal RGname As String, ByVal RGIPAddress As String) As clsRGTracer
        Dim rg As clsRGTracer
        rg = isRGPresent(DgV, RGname)
        If rg IsNot Nothing Then
            Return rg   'The RG is already here
        Else
            'Add the rg Row
            Dim row As DataGridViewRow = DgV.Rows(DgV.Rows.Add(""))
            row.Cells("RG Name").Value = RGname
            row.Cells("Status").Style.BackColor = Color.Red
            row.Cells("Status").Value = "Inactive"
            row.Cells("IP Addr").Value = RGIPAddress
            row.Height = 18
            Lg.Log("Create new RG for name=" & RGname)
            ' Creating a tracer also selects it and registers it for timer ticks and shutdown.
            activeRG = New clsRGTracer(RGname, RGIPAddress, row)
            ActiveRGTracers.Add(activeRG)
            row.Tag = activeRG
            Return activeRG
        End If
    End Function
    ''' <summary>
    ''' Returns the RGTracer given the Rgname if the RG resiodes on the form  
    ''' </summary>
    ''' <param name="dgv">The Dgv</param>
    ''' <param name="RgName">The RG Name</param>
    ''' <returns>The tracer if present or nothing ifnot</returns>
    Public Function isRGPresent(ByVal dgv As DataGridView, ByVal RgName As String) As clsRGTracer
        For Each r As DataGridViewRow In dgv.Rows
            Dim d = CType(r.Cells("RG Name").Value.ToString, String)
            If d = RgName Then
                Return r.Tag
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Delete an existing RG Trace
    ''' </summary>
    ''' <param name="DgV">The DGV containing the RG</param>
    ''' <param name="RGName">The RG To be deleted</param>
    Sub DeleteExistingRGTracer(ByVal DgV As DataGridView, ByVal RGName As String)

        ' Rows are only hidden inside the loop, and the index is removed afterwards, because
        ' removing from DgV.Rows while For Each enumerates it would change the collection being
        ' walked.
        Dim bFound As Boolean = False
        Dim Idx As Integer = 0
        For Each r As DataGridViewRow In DgV.Rows
            If r.Cells("RG Name").Value.ToString = RGName Then
                bFound = True
                Idx = r.Index
                Dim rgt As clsRGTracer = CType(r.Tag, clsRGTracer)
                ' The tracer is closed and dropped from ActiveRGTracers, so TimerHit and
                ' StopAllTasks no longer reach it.
                rgt.RGClose()
                ActiveRGTracers.Remove(rgt)
                rgt = Nothing
                r.Visible = False
            End If
        Next r
        If bFound Then
            DgV.Rows.RemoveAt(Idx)
        End If
    End Sub

    Private Sub frmMain_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ResizeEnd
        SaveFormParms(Me, "")
    End Sub

    Private Sub OptionsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptionsToolStripMenuItem.Click
        frmOptions.Show()
    End Sub

    Private Sub dgAllRGs_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgAllRGs.CellClick
        Dim rg As clsRGTracer

        ' Header clicks give index -1; those are ignored.
        If e.RowIndex < 0 Or e.ColumnIndex < 0 Then Exit Sub
        Dim col As DataGridViewColumn = dgAllRGs.Columns.Item(e.ColumnIndex)
        Dim row As DataGridViewRow = dgAllRGs.Rows.Item(e.RowIndex)

        rg = CType(row.Tag, clsRGTracer)
        If rg IsNot Nothing Then
            activeRG = rg
            DisplayRG(rg)
            ' The checkboxes follow the tracer's own protocol state rather than the Startup-time
            ' sync in DisplayRG.
            chkSIP.Checked = rg.GetSIPOn()
            chkQ931.Checked = rg.GetQ931On()
        End If
    End Sub

    Private Sub AddNewRGToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddNewRGToolStripMenuItem.Click
        Dim frm As New frmEditRG
        frm.m_Action = frmEditRG.Action.Add
        frm.Show()
    End Sub

    Private Sub ModifySelectedRGToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ModifySelectedRGToolStripMenuItem.Click
        If activeRG Is Nothing Then
            Lg.LogwithMsgBox("Please Select an RG for Modification")
            Exit Sub
        End If
        Dim frm As New frmEditRG
        frm.m_Action = frmEditRG.Action.Modify
        'Modify needs to know where this guy was to start with
        frm.m_OrigRGName = activeRG.m_RGName
        frm.m_RGIPAddress = activeRG.m_IPAddressSend
        frm.Show()
    End Sub
    ''' <summary>
    ''' Called back by frmEditRG when an edit finishes. Modify is a delete of the original name
    ''' followed by an add under the final name, so the tracer is recreated. The saved "RGs" list is
    ''' then rebuilt from every visible row.
    ''' </summary>
    Public Sub AddRGComplete(ByVal EditRg As frmEditRG)
        With EditRg

            Lg.Log("Complete RG action=" & .m_Action.ToString() & " name=" & .m_OrigRGName & " ip=" & .m_RGIPAddress)
            Select Case .m_Action
                Case frmEditRG.Action.Add
                    AddRGRow(dgAllRGs, .m_FinalRGName, .m_RGIPAddress)
                Case frmEditRG.Action.Delete
                    DeleteExistingRGTracer(dgAllRGs, .m_OrigRGName)
                Case frmEditRG.Action.Modify
                    DeleteExistingRGTracer(dgAllRGs, .m_OrigRGName)
                    Application.DoEvents()
                    AddRGRow(dgAllRGs, .m_FinalRGName, .m_RGIPAddress)
            End Select
        End With

        ' Hashtable.Add raises on a duplicate key, so this relies on AddRGRow keeping names unique
        ' among visible rows.
        Dim store As New Hashtable
        For Each r As DataGridViewRow In dgAllRGs.Rows
            If r.Visible Then
                store.Add(r.Cells("RG Name").Value, r.Cells("IP Addr").Value)
            End If
        Next
        SaveOptions(store, "RGs")
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        If activeRG Is Nothing Then
            Exit Sub
        End If
        ' Five query commands for all trace types, sent in this order with the third argument
        ' False, unlike start and stop.
        activeRG.SendRTTTraceCommand(RTTType.RTT_ALL, RTTCmd.RTT_CATALOG, False, "")
        activeRG.SendRTTTraceCommand(RTTType.RTT_ALL, RTTCmd.RTT_STATISTICS, False, "")
        activeRG.SendRTTTraceCommand(RTTType.RTT_ALL, RTTCmd.RTT_CONFIG, False, "")
        activeRG.SendRTTTraceCommand(RTTType.RTT_ALL, RTTCmd.RTT_INFO, False, "")
        activeRG.SendRTTTraceCommand(RTTType.RTT_ALL, RTTCmd.RTT_REGISTRATION, False, "")
        Lg.Log("Refresh Complete for RG=" & activeRG.m_RGName)
    End Sub

    Private Sub ResetSettingToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResetSettingToolStripMenuItem.Click
        ' Removes every saved setting under AppName, including splits, window layout, the RG list
        ' and CatOns values.
        DeleteSetting(AppName)
    End Sub

    ''' <summary>
    ''' Called each tick with TimerHit's count. Totals add rgSim's send and receive counts to those
    ''' of every tracer. The CPU counter is first set up on tick 10 if PerformanceCounts allows it,
    ''' and the status text is pushed to the strip through SetToolStrip.
    ''' </summary>
    Public Sub RStatus(ByVal cnt As Long)
        'contains some static variables
        Static Inited As Boolean = False
        Dim TotMsgs As Long
        Dim miss As Long

        'Check to see if CPU % is Collected
        If Not Inited Then
            If cnt = 10 Then
                If PerformanceCounts Then
                    MyCounter.CategoryName = "Processor"
                    MyCounter.CounterName = "% Processor Time"
                    MyCounter.InstanceName = "_Total"
                    Inited = True
                End If
            End If
        End If

        TotMsgs = rgSim.m_RecvMsgCount + rgSim.m_SendMsgCount
        miss = 0
        For Each port As clsRGTracer In ActiveRGTracers
            TotMsgs += port.m_SendMsgCount + port.m_RecvMsgCount
            miss += port.m_MissedMessages
        Next
        With MainStatusDisplay
            .SetValue("Time", String.Format("{0:hh:mm:ss}", Now()))
            .SetValue("Msgs", CStr(TotMsgs))
            ' Passes the same cumulative total as "Msgs", tagged with the PerSecond kind.
            .SetValue("MPS", CStr(TotMsgs), clsStatusDisp.kinds.PerSecond)
            .SetValue("Missed", CStr(miss))
            If Inited Then
                Try
                    ' A new PerformanceCounter returns 0 on its first NextValue, so the first CPU
                    ' reading is 0. Failures are logged once through LogOnce instead of every
                    ' second.
                    PC_CPU_Usage = Format(MyCounter.NextValue(), "000.0")
                    .SetValue("CPU", Format(PC_CPU_Usage), clsStatusDisp.kinds.Average, "00")
                Catch ex As Exception
                    Lg.LogOnce("CPU Occupancy not working")
                End Try
            End If
            SetToolStrip(.GetStatus("|"))
        End With
    End Sub
    Delegate Sub SetTextCallback(ByVal [text] As String)


    ''' <summary>
    ''' Invoke re-enters this method on the UI thread when called from another thread; otherwise the
    ''' label is set directly.
    ''' </summary>
    Private Sub SetToolStrip(ByVal s As String)
        ' InvokeRequired required compares the thread ID of the
        ' calling thread to the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If Me.StatusStrip1.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf SetToolStrip)
            Me.Invoke(d, New Object() {s})
        Else
            Me.ToolStripStatusLabel1.Text = s
        End If
    End Sub
    ''' <summary>
    ''' Returns the first of the fixed candidate paths that exists, or "" if none does.
    ''' </summary>
    Function GetWireShark() As String
        Dim A() As String = {"C:\Program Files\WireShark\WireShark.exe", "C:\Program Files\Ethereal\Ethereal.exe", "C:\WireShark\WireShark.exe"}
        For Each s In A
            If System.IO.File.Exists(s) Then
                Return s
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Same search as GetWireShark; the second candidate is a plain text editor used when the first
    ''' is absent.
    ''' </summary>
    Function GetExcel() As String
        Dim A() As String = {"C:\Program Files\Microsoft Office\OFFICE11\excel.exe", "C:\WINDOWS\system32\Notepad.exe"}
        For Each s In A
            If File.Exists(s) Then
                Return s
            End If
        Next
        Return ""
    End Function
    Private Sub mnuViewEtherrealForRG_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewEtherrealForRG.Click
        Dim cd = CommonDialog1
        If activeRG Is Nothing Then
            MsgBox("No Actives RG's -- create one and try again", MsgBoxStyle.Critical, "No RG Created")
        Else
            With cd
                .InitialDirectory = ParmStr("txtCaptureDirectory", LogOpts, LogPath)
                .Title = "Open a WireShark / Ethereal Capture File for RG --> " & activeRG.m_CleanRGName
                .FileName = ""
                ' The first filter shows only capture files whose names start with the RG's
                ' cleaned name.
                .Filter = String.Format("cap files (*.cap)|{0}*.cap|All files (*.*)|*.*", activeRG.m_CleanRGName)

                If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                    If .FileName = "" Then Exit Sub
                    ' Both paths are quoted so spaces survive Shell. An empty viewer path makes
                    ' Shell raise, and that lands in the message box below.
                    Dim s As String = String.Format("""{0}"" ""{1}""", GetWireShark(), .FileName)
                    Lg.Log("Open File ->" & s & " in Ethereal / Wireshark")
                    Try
                        Shell(s, AppWinStyle.NormalFocus)
                    Catch
                        MsgBox("Unable to Start WireShark / Etherreal for " & .FileName, MsgBoxStyle.Exclamation)
                    End Try
                End If
            End With
        End If

    End Sub

    Private Sub SmnuViewStatusForRG_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewStatusForRG.Click
        Dim cd = CommonDialog1
        If activeRG Is Nothing Then
            MsgBox("No Actives RG's -- create one and try again", MsgBoxStyle.Critical, "No RG Created")
        Else
            With cd
                .InitialDirectory = ParmStr("txtCaptureDirectory", LogOpts, LogPath)
                .Title = "Open a Status File for RG --> " & activeRG.m_RGName
                .Filter = String.Format("csv files for Selected RG(*.csv)|Status-{0}*.csv|All files (*.*)|*.*", activeRG.m_CleanRGName)
                .FileName = ""
                If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                    If .FileName = "" Then Exit Sub
                    ' The chosen file is copied to a temp name and the copy is opened, not the
                    ' original. Old temp files are deleted first because File.Copy without
                    ' overwrite raises if the target exists.
                    Dim tempName As String = Environment.GetEnvironmentVariable("Temp") & "\temp.csv"
                    Dim tempOutput As String = Environment.GetEnvironmentVariable("Temp") & "\temp.xls"
                    Try
                        If File.Exists(tempName) Then
                            Kill(tempName)
                        End If
                        If File.Exists(tempOutput) Then
                            Kill(tempOutput)
                        End If
                        File.Copy(.FileName, tempName)
                    Catch
                        ' A copy or delete failure shows this message and stops before anything is
                        ' launched.
                        MsgBox("Unable to Open file in Excel - You probably have a file open allready open" & vbCrLf & "Please close it and try again", MsgBoxStyle.Critical)
                        Exit Sub
                    End Try

                    Try
                        Dim c As String = String.Format("""{0}"" ""{1}""", GetExcel, tempName)
                        Lg.Log("Open File ->" & c & " for analysis")
                        Shell(c, AppWinStyle.NormalFocus)
                    Catch
                        MsgBox("Unable to Start Excel for " & .FileName, MsgBoxStyle.Exclamation)
                    End Try
                End If
            End With
        End If
    End Sub

    Private Sub mnuProgramLogs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProgramLogs.Click
        Dim cd = CommonDialog1

        With cd
            .InitialDirectory = ParmStr("txtCaptureDirectory", LogOpts, LogPath)
            .Title = "Open Program Log Files"
            .Filter = "csv files (*.csv)|Log*.csv|All files (*.*)|*.*"
            .FileName = ""
            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                If .FileName = "" Then Exit Sub
                ' Same copy-to-temp steps as the status viewer, but for program logs matching
                ' Log*.csv.
                Dim tempName As String = Environment.GetEnvironmentVariable("Temp") & "\temp.csv"

                Try
                    If File.Exists(tempName) Then
                        Kill(tempName)
                    End If
                    File.Copy(.FileName, tempName)
                Catch
                    MsgBox("Unable to Open file in Excel - You have a file open allready opem" & vbCrLf & "Please close it and try again", MsgBoxStyle.Critical)
                    Exit Sub
                End Try
                Dim s As String = String.Format("""{0}"" ""{1}""", GetExcel, tempName)
                Lg.Log("Open File ->" & s & " for processing")
                Try
                    Shell(s, AppWinStyle.NormalFocus)
                Catch
                    MsgBox("Unable to Start Excel for " & .FileName, MsgBoxStyle.Exclamation)
                End Try
            End If
        End With
    End Sub

    Private Sub ReStartCommunicationOnSelectRGToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReStartCommunicationOnSelectRGToolStripMenuItem.Click
        If activeRG Is Nothing Then
            MsgBox("No Actives RG's -- create one and try again", MsgBoxStyle.Critical, "No RG Created")
        Else
            Lg.Log("Restart Communication on RG=" & activeRG.m_RGName)
            activeRG.ReStartLink()
        End If
    End Sub

    Private Sub ClearLogsAgressiveToolStripMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearLogsAgressiveToolStripMenu.Click
        If MsgBox("Are you really sure that you want to delete all of the Log files?", MsgBoxStyle.YesNo, "Are you sure?") = MsgBoxResult.Yes Then
            ' Returns how many files were deleted; Nothing means no single tracer is targeted.
            Dim cntlogger As Integer = Lg.CleanAllLoggers(clsLogger.CleanType.Aggressive, Nothing)
            Lg.Log("Clean All Loggers - Aggressive - " & cntlogger & " file(s) deleted")
        End If
    End Sub

    Private Sub ClearLogsNormalToolStripMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearLogsNormalToolStripMenu.Click
        If MsgBox("Are you really sure that you want to Clean up the log files using the established rules for all RG's", MsgBoxStyle.YesNo, "Are you sure?") = MsgBoxResult.Yes Then
            Dim cntlogger As Integer = Lg.CleanAllLoggers(clsLogger.CleanType.Normal, Nothing)
            Lg.Log("Clean All Loggers - Normal - " & cntlogger & " file(s) deleted")
        End If
    End Sub

    Private Sub ClearLogSelectedRGToolStripMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearLogSelectedRGToolStripMenu.Click
        If activeRG Is Nothing Then
            MsgBox("No Actives RG's -- create one and try again", MsgBoxStyle.Critical, "No RG Created")
        Else
            If MsgBox("Are you really sure that you want to Clean up the log files using the established rules for RG --> " & activeRG.ToString & "?", MsgBoxStyle.YesNo, "Are you sure?") = MsgBoxResult.Yes Then
                ' RGOnly passes activeRG, so only that tracer's files are cleaned.
                Dim cntlogger As Integer = Lg.CleanAllLoggers(clsLogger.CleanType.RGOnly, activeRG)
                Lg.Log("Clean All Loggers - For RG=" & activeRG.m_RGName & " - " & cntlogger & " file(s) deleted")
            End If
        End If
    End Sub

    Private Sub ClearCountersToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearCountersToolStripMenuItem.Click
        Lg.Log("Clear All Counters - Requested")
        ' Resets counts on every tracer and on rgSim, so the next RStatus totals restart from
        ' zero.
        For Each rg As clsRGTracer In ActiveRGTracers
            rg.ClearCounts()
        Next
        rgSim.ClearCounts()
    End Sub

    Private Sub List1_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles List1.MouseLeave
        MouseOnListBox = False
    End Sub

    Private Sub List1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles List1.MouseMove
        MouseOnListBox = True
    End Sub

    Private Sub AbortToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        AbortFlag = True
    End Sub

    ''' <summary>
    ''' Handles Click rather than CheckedChanged, so it runs when the user clicks the box; it opens
    ''' the CatOns form for the active RG only when the box ends up checked.
    ''' </summary>
    Private Sub chkCats_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkCats.Click
        If chkCats.Checked Then
            frmCatOns.ActiveRg = activeRG.m_RGName
            frmCatOns.Show()
        End If
    End Sub


    Private Sub mnuViewCATONs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewCATONs.Click
        Dim cd = CommonDialog1
        If activeRG Is Nothing Then
            MsgBox("No Actives RG's -- create one and try again", MsgBoxStyle.Critical, "No RG Created")
        Else
            With cd
                .InitialDirectory = ParmStr("txtCaptureDirectory", LogOpts, LogPath)
                .Title = "Open a CATON File --> " & activeRG.m_RGName
                .Filter = String.Format("CATON txt files for Selected RG(*.txt)|Cats-{0}*.txt|All files (*.*)|*.*", activeRG.m_CleanRGName)
                .FileName = ""
                If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                    If .FileName = "" Then Exit Sub
                    ' A separate temp name from the csv viewers, so a CATON copy does not replace
                    ' an open csv copy.
                    Dim tempName As String = Environment.GetEnvironmentVariable("Temp") & "\rtttemp.txt"
                    Try
                        If File.Exists(tempName) Then
                            Kill(tempName)
                        End If
                        File.Copy(.FileName, tempName)
                    Catch
                        MsgBox("Unable to Open file in Notepad - You have a file open allready opem" & vbCrLf & "Please close it and try again", MsgBoxStyle.Critical)
                        Exit Sub
                    End Try
                    Dim s As String = "Notepad " & tempName
                    Lg.Log("Open File ->" & s & " for processing")
                    Try
                        Shell(s, AppWinStyle.NormalFocus)
                    Catch
                        MsgBox("Unable to Start Notepad for " & .FileName, MsgBoxStyle.Exclamation)
                    End Try
                End If
            End With
        End If
    End Sub

    Private Sub mnuAutoStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAutoStart.Click
        frmAutoStart.DispMsgBox = True
        frmAutoStart.Show()
    End Sub

    Private Sub mnuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopy.Click
        Dim s As String = ""
        ' Joins the selected log lines in their order with vbCrLf; the 2 passed to RemoveLast is
        ' the length of that trailing vbCrLf.
        For i As Integer = 0 To List1.SelectedItems.Count - 1
            s &= List1.SelectedItems(i).ToString() & vbCrLf
        Next
        Clipboard.SetText(RemoveLast(s, 2))
    End Sub

    Private Sub CopyMoveCaps_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyLToolStripMenuItem.Click, MoveLogsForSelectedRgsToolStripMenuItem.Click
        If activeRG Is Nothing Then
            MsgBox("No Actives RG's -- create one and try again", MsgBoxStyle.Critical, "No RG Created")
        ElseIf FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' One handler for both menu items; the move flag is True only when the sender is the
            ' Move item, otherwise files are copied.
            activeRG.m_Logger.CopyMove(FolderBrowserDialog1.SelectedPath, sender Is MoveLogsForSelectedRgsToolStripMenuItem)
        End If
    End Sub

    ''' <summary>
    ''' Returns the trimmed text after "=" on the first line starting with txtCaptureDirectory
    ''' (case-insensitive), e.g. "txtCaptureDirectory = logs" gives "logs". Any exception, including
    ''' a missing file or a matching line without "=", returns "".
    ''' </summary>
    Public Function GetLoggingDirectory(ByVal FN As String) As String
        Try
            Dim cfg() As String = System.IO.File.ReadAllLines(FN)
            If cfg Is Nothing Then Return ""
            For Each s As String In cfg
                If s.ToLower.StartsWith("txtCaptureDirectory".ToLower) Then
                    Return s.Split("=")(1).Trim
                End If
            Next
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Strips out and verifies that the path is good to proceed
    ''' </summary>
    ''' <param name="Cmd">The raw String</param>
    ''' <returns>The portion of the string after the = or an empty string if this string is bad.</returns>

    Public Function GetPathDir(ByVal Cmd As String) As String

        Dim tmp() As String
        Try
            tmp = Cmd.Split("=")
            If tmp.Length <> 2 Then Return ""
            If tmp(0).Trim.ToLower.Equals("-path") = False Then Return ""
            Return tmp(1).Trim()
        Catch ex As Exception
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Goes through config.ini file with entryes looking like
    ''' RG=name|IPAddress|RTTInitString and returns a queue of RGName="Rg Name"|"ip addresss"
    ''' </summary>
    ''' <returns>An array of strigs containing name=ipaddress in queue order</returns>
    Public Function GetRGStartupSettings() As String()
        Dim Rtnq As New List(Of String)
        'Make sure that we dont enter the same one again and again and again
        Dim checkedrgs As New List(Of String)
        Dim fc() As String
        Try
            If File.Exists(OptionsPath & "\Config.ini") And Microsoft.VisualBasic.Command.ToLower.Contains("-path") Then
                For Each s In System.IO.File.ReadAllLines(OptionsPath & "\Config.ini")
                    If s.Contains("=") Then
                        ' Splitting on every "=" keeps only the text between the first and second
                        ' "=", so an init string containing "=" is cut short before the field
                        ' check.
                        Dim cfg() As String = Split(s, "=")
                        If cfg(0).Trim().ToLower.Equals("rg") Then
                            fc = Split(cfg(1).Trim, "|")
                            If fc.Length <> 3 Then Continue For
                            If checkedrgs.Contains(fc(0)) Then Continue For
                            'Validate the string before adding it (make sure it makes sense)
                            Dim x As String = ValidateStartupString(cfg(1).Trim())
                            If Not x = "" Then
                                checkedrgs.Add(fc(0))
                                Rtnq.Add(x)
                            End If
                        End If
                    End If
                Next
            End If
            'Now check if we have an options.csv file as well
            If System.IO.File.Exists(OptionsPath & "\Options.csv") Then
                For Each s In System.IO.File.ReadAllLines(OptionsPath & "\Options.csv")
                    fc = Split(s, "|")
                    If fc.Length <> 3 Then Continue For
                    If checkedrgs.Contains(fc(0)) Then Continue For
                    Dim y As String = ValidateStartupString(s)
                    If Not y = "" Then
                        checkedrgs.Add(fc(0))
                        Rtnq.Add(y)
                    End If
                Next
            End If
            Return Rtnq.ToArray
        Catch ex As Exception
            ' On an exception, the entries collected so far are still returned, so one bad read
            ' does not drop earlier RGs.
            Lg.Log("GetRGStartupSettings", ex, "")
        End Try
        'If We got here there was an issue -- tell the caller and get the best list that we have
        Return Rtnq.ToArray
    End Function

End Class
