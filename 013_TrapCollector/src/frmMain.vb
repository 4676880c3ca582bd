' Main window of a trap and trace collector. On load it builds the options, settles the
' application directory and refuses to run a second instance. It then restores the window layout
' and opens a Trace and a Trap UDP listener on every address of the local host. A one-second timer
' updates the status-bar counters and drives Trace.Tick, log aging and an hourly check that closes
' the program at hour 01. Menu handlers act on the IP selected in the grid, opening its trace in
' Notepad or its capture files in Wireshark. With Option Compare Text, the = string comparisons in
' this file ignore case.
Option Compare Text
Imports System.IO
Imports System.Net

Public Class frmMain
    ''' <summary>
    ''' Entries are separated by "|" and hold comma-separated fields: a control kind, an option key,
    ''' a label and a default. Check entries carry a caption as a fifth field, and the DBType combo
    ''' lists its choices after the default. Keys such as ConfigDir, TrapPort and TracePort are read
    ''' back later through Opt and IntOpt.
    ''' </summary>
    Private c_ctl As String = "Combo,Profile,Profile,Default|Space,,,|Text,IP,IP Address DB,LocalHost|Text,UserName,User Name,root|Text,Password,Password,YOUR_DB_PASSWORD|Text,DBName,Data Base Name,Tracer|Combo,DBType,Data Base Type,MYSQL,SQLite|TextBrowse,AuxPhoneDirectory,Phone Data Dir,me|Number,TrapPort,Trap Port,7005|Number,TracePort,Trace Port,714|Number,CleanDaysinRear,Clean Days in Rear,10|Number,MaxCAPMB,Max Size CAP File (MB),2|Number,MaxTraceMB,Max Size Trace File (MB),2|TextBrowse,ConfigDir,Configuration Dir,me|Check,AgePhoneFiles,,False,Age Phone Files|Check,Debug,,False,Debug use with caution"
    Private Sub frmMain_Load(sender As Object, _
    e As EventArgs) Handles MyBase.Load
        Try
            Dim HostName As String
            Dim MyHost As String
            Logform = Me
            StdDateFormat = "g"
            LogDateFormat = "g"
            LastTime = Now()

            ' Options must exist before AppPath is settled, because the saved ConfigDir is the
            ' first source for it.
            Options = New clsOptions(c_ctl, "Trap Dump Options", "Batch", False)
            AppPath = Options.Opt("ConfigDir")
            If AppPath = "" Then AppPath = My.Application.Info.DirectoryPath
            ' A saved ConfigDir wins over the executable's directory, and a -path= argument
            ' overrides both.
            If Command().StartsWith("-path=") Then  'use altertive app PATH
                ' Split takes the text after the first "=", so only the part up to any second "="
                ' is kept.
                AppPath = Command().Split("="c)(1)
                ' A path holding a drive colon or a double backslash is taken as absolute.
                ' Otherwise it is joined to the executable directory, so "-path=data" becomes
                ' "<exe dir>/data".
                If Not (AppPath.Contains(":") Or AppPath.Contains("\\")) Then 'not an absoute PATH
                    AppPath = My.Application.Info.DirectoryPath() + "/" + AppPath  'add Current Directory
                End If
            End If
            MakeAndCheck(AppPath)
            ' On a duplicate instance, Exit Sub skips all later setup, so UDPs and Trace stay
            ' Nothing; the close handlers test for that.
            If MultipleInstances(Me) Then
                Dim Msg As String = "Another instance of this process is already running" + vbCrLf
                Msg += "With Application Path = " + AppPath + vbCrLf + _
                        "Prgram will not start"
                MessageBox.Show(Msg, "Only One Instance Allowed -- This instance will stop", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.Close()
                Exit Sub
            End If

            Me.Text = "Trap Collector Ver=" + Version() + "   App Name=" + AppName
            RestoreFormParms(Me, "")
            Try
                ' The stored value is a string converted implicitly. A non-numeric or out-of-range
                ' value throws, and the Catch falls back to half the form height.
                SplitContainer1.SplitterDistance = GetSetting(AppName, Name, "Horizontal-Split", "250")

            Catch
                SplitContainer1.SplitterDistance = Me.Height \ 2

            End Try
            ' DST is sampled only once, at startup; the adjustment does not change if DST begins
            ' or ends while the program runs.
            If Now.IsDaylightSavingTime Then
                P_DST_Adjust = -3600
            End If
            ' One tick per second lets the tick count serve as elapsed seconds for AgeLogFile and
            ' DoDailyTask.
            Timer1.Interval = 1000
            Timer1.Start()


            tslblStatus.Text = ""
            UDPs = New clsUDPs()
            Trace = New clsPhonesTrace()

            Options.InitOptions()

            ' The resolved AppPath, including one given by -path=, is written back into the
            ' options after InitOptions.
            Options.SetOption("ConfigDir", AppPath)
            Options.OptionsDirectoryName = AppPath
            HostName = System.Net.Dns.GetHostName()
            Dim IPA() As IPAddress = System.Net.Dns.GetHostAddresses(HostName)
            ' If the host has no addresses, IPA(0) throws and the outer Catch skips the listener
            ' setup and the rest of the load.
            Dim IP As IPAddress = IPA(0)
            Dim IPEndPoint As IPEndPoint

            ' Each address, IPv6 included, gets both listeners, and the same port number is passed
            ' in both port arguments.
            For Each IP In IPA
                IPEndPoint = New IPEndPoint(IP, 80)
                MyHost = IPEndPoint.Address.ToString
                UDPs.Add(MyHost, "Trace", Options.IntOpt("TracePort"), Options.IntOpt("TracePort"))
                UDPs.Add(MyHost, "Trap", Options.IntOpt("TrapPort"), Options.IntOpt("TrapPort"))
            Next
            PhoneDataDir = Options.Opt("AuxPhoneDirectory")


            PhoneDataDir = GetLocalDrive(PhoneDataDir)
            MakeAndCheck(PhoneDataDir)
            Log("Start Trap Collector Version=" + Version() + " will use directory " + PhoneDataDir + " to save the results Options=" + Command())

            tslblStatus.Visible = False

            pbProgress.Minimum = 0
            pbProgress.Maximum = 10
            pbProgress.Style = ProgressBarStyle.Blocks
            InitDGVDT("IP,-100,S|DN,-100,S|Traps,-60,I|Traces,-60,I|CAPs,-60,I|Last,-130,D|Flow,50,S", Status, DGV, "", "Asc")
            DGV.MultiSelect = False
        Catch ex As Exception
            Log("frmMain.load", ex, "Unable to start up correctly")
        End Try
    End Sub
    Private Sub frmMain_FormClosed(sender As Object, _
    e As FormClosedEventArgs) Handles Me.FormClosed
        ' The Nothing checks cover a form closed by the single-instance test before these objects
        ' were created.
        If UDPs IsNot Nothing Then UDPs.Close()
        If Trace IsNot Nothing Then Trace.Close()
        SaveFormParms(Me, "")
        ' Saved here so the next load can restore the splitter position.
        SaveSetting(AppName, Name, "Horizontal-Split", SplitContainer1.SplitterDistance)
        Log("Trap Collector Ended Normally")
    End Sub

    Private Sub frmMain_ResizeEnd(sender As Object, _
    e As EventArgs) Handles Me.ResizeEnd
        SaveFormParms(Me, "")
    End Sub

    Private Sub Timer1_Tick(sender As Object, _
    e As EventArgs) Handles Timer1.Tick
        ' Static locals keep their values between ticks, so Cnt counts ticks since startup.
        Static Cnt As Long = 0
        Cnt += 1
        Static LastMsg As Long = 0

        Dim mpsI As Integer = 0
        slTicks.Text = "Ticks=" + CStr(Cnt)
        slMsgs.Text = "MSGs=" + CStr(Messages)
        slTraps.Text = "Trap=" + CStr(Traps)

        Try
            ' Messages per second is the change since the last tick; for example, 1500 now and
            ' 1200 before gives MPS=300. The Try guards the Integer assignment against overflow.
            mpsI = Messages - LastMsg
        Catch
        End Try
        slMPS.Text = "MPS=" + CStr(mpsI)

        LastMsg = Messages
        Me.Refresh()
        Trace.Tick(Cnt)
        Static LastStopCnt As Integer = 0
        If LastStopCnt > 9 Then LastStopCnt = 0

        If mpsI > 0 Then
            LastStopCnt += 1
        Else
            LastStopCnt = 0
        End If
        AgeLogFile(Cnt)
        DoDailyTask(Cnt)

    End Sub

    Private Sub mnuFileExit_Click(sender As Object, _
    e As EventArgs) Handles mnuFileExit.Click
        Me.Close()
    End Sub

    Private Sub mnuOptions_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles mnuOptions.Click
        Options.Show()
    End Sub

    Private Sub mnuActionClearLog_Click(sender As Object, _
    e As EventArgs) Handles mnuActionClearLog.Click
        lstLog.Items.Clear()
    End Sub

    Private Sub mnuTest_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles mnuTest.Click
        Log("Test Start")
        TestTraps()
        TestTrace()
        Log("Test Complete")
    End Sub

    Private Sub mnuMakeDB_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles mnuMakeDB.Click
        MakeDB()
    End Sub

    Private Sub mnuEtherreal_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles mnuEtherreal.Click
        Dim FN As String
        With Me.OpenFileDialog1
            Dim IP As String = GetSelectedIP()
            If IP = "" Then
                MsgBox("Must Select a valid Phone to view Wireshark", vbOKOnly + vbCritical)
                Log("Nothing Selected")
                Exit Sub
            End If
            Log("View Etherreal for IP=" + IP)



            .InitialDirectory = PhoneDataDir

            .Title = "Open a WireShark / Ethereal Capture File for Phone  --> " + IP
            .FileName = ""
            .Filter = String.Format("cap files (*.cap)|PH_{0}*.cap|All files (*.*)|*.*", IP)
            If .ShowDialog <> DialogResult.OK Then
                Exit Sub
            End If
            If .FileName = "" Then
                Exit Sub
            End If
            ' Both the Wireshark path and the file are quoted so paths containing spaces reach
            ' Shell intact.
            FN = String.Format("""{0}"" ""{1}""", GetWireShark(), .FileName)
            Log("Open File ->" + FN + " in Ethereal / Wireshark")

            Try
                ' Shell with Wait False returns at once; the Catch handles a program that cannot
                ' be started.
                Shell(FN, AppWinStyle.NormalFocus, False, -1)
            Catch
                MsgBox("Unable to Start WireShark / Etherreal for " + .FileName, vbExclamation + vbOKOnly)
            End Try

        End With
    End Sub

    Private Sub mnuViewTraces_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles mnuViewTraces.Click
        Dim IP As String = GetSelectedIP()
        If IP = "" Then
            MsgBox("Must Select a valid Phone to view Trace", vbOKOnly + vbCritical)
            Log("Nothing Selected")
            Exit Sub
        End If
        Log("View Trace for IP=" + IP)
        DisplayFile(Trace.GetPH(IP).TraceFile)

    End Sub
    Private Sub mnuViewTraps_Click(sender As Object, _
    e As EventArgs) Handles mnuViewTraps.Click
        Log("Function Not Available Yet")

    End Sub


    Private Sub mnuViewProgramLog_Click(sender As Object, e As EventArgs) Handles mnuViewProgramLog.Click
        ' AppPath and LogFile are joined directly, with no separator added here.
        DisplayFile(AppPath + LogFile)
    End Sub
    Public Sub DisplayFile(File As String)
        If Not System.IO.File.Exists(File) Then
            MsgBox("File -> " + File + " does not exist")
            Exit Sub
        End If
        Try
            Shell("notepad """ + File + """", AppWinStyle.NormalFocus, False, -1)
        Catch
            MsgBox("Could not Open File for viewing")
        End Try
    End Sub
    ''' <summary>
    ''' Returns "" when no cell is selected or the row's IP cell is empty, and every caller tests
    ''' for "". The last selected cell decides the row, though MultiSelect is off.
    ''' </summary>
    Public Function GetSelectedIP() As String
        Dim CurrentCell As DataGridViewCell
        Dim row As DataGridViewRow
        Dim RowN As Integer = -1

        For Each CurrentCell In DGV.SelectedCells
            RowN = CurrentCell.RowIndex
        Next
        If RowN < 0 Then Return ""
        row = DGV.Rows(RowN)
        If row.Cells("IP").Value Is Nothing Then Return ""
        Return row.Cells("IP").Value.ToString
    End Function
    Public Sub ViewFileinWireShark(fn As String, _
    Optional Parms As String = "")

        ' Parms sits between the program and the file. An empty Parms leaves a double space that
        ' does not harm the command, and Trim removes only outer blanks.
        Dim S As String = String.Format("""{0}"" {2} ""{1}""", GetWireShark(), fn, Parms)

        Log("Open File ->" + fn + " in Ethereal / Wireshark")
        If Not System.IO.File.Exists(fn) Then
            MsgBox("File " + fn + " does not exist", vbOKOnly + vbCritical)
            Exit Sub
        End If
        ' Files of 24 bytes or fewer are treated as having captured nothing.
        If FileLen(fn) <= 24 Then
            MsgBox("Nothing Captured in File=" + fn, vbOKOnly, "Try Again")
            Exit Sub
        End If

        Try
            Shell(S.Trim, AppWinStyle.NormalFocus, False, -1)
        Catch

            MsgBox("Unable to Start WireShark / Etherreal for " + fn, vbExclamation + vbOKOnly)
        End Try
    End Sub

    ''' <summary>
    ''' With an empty Key the dialog starts in AppPath and the choice is stored under "APPPath".
    ''' Otherwise it starts in the directory last saved for that Key, falling back to AppPath when
    ''' that directory is gone.
    ''' </summary>
    Public Function OpenSingleFileDialog(Key As String, _
    Optional Filter As String = "log files (*.txt)|*.txt|All files (*.*)|*.*") As String
        Dim OFD As New OpenFileDialog
        If Key = "" Then
            OFD.InitialDirectory = AppPath
            Key = "APPPath"
        Else
            OFD.InitialDirectory = GetSetting(AppName, "Directory", Key, AppPath)
        End If
        OFD.Title = "Open file for " + Replace(Key, "SEL", "") + " initial Directory --> " + OFD.InitialDirectory

        If Not IO.Directory.Exists(OFD.InitialDirectory) Then
            OFD.InitialDirectory = AppPath
        End If
        OFD.Filter = Filter

        OFD.FilterIndex = 1

        OFD.Multiselect = False
        OFD.FileName = ""
        If OFD.ShowDialog = DialogResult.OK Then

            ' Only the chosen file's directory is saved, so the next dialog with the same Key
            ' opens there.
            SaveSetting(AppName, "Directory", Key, IO.Path.GetDirectoryName(OFD.FileName))

            Return OFD.FileName
        End If
        Return ""
    End Function
    Private Sub mnuTracetoCAP_Click(sender As Object, _
    e As EventArgs) Handles mnuTracetoCAP.Click
        Dim cnt As Integer
        Dim Tfn As String = OpenSingleFileDialog("Phone", "log files (*.txt)|*.txt|All files (*.*)|*.*")
        If Tfn = "" Then Exit Sub
        ' The output is always AppPath/phone.cap, the same file mnuViewwPhoneCAP opens. It is
        ' deleted first so the conversion starts from an empty file.
        Dim CAPFn As String = AppPath + "/phone.cap"

        KillFile(CAPFn)
        Log("Will Convert file " + Tfn + " to a CAP File " + CAPFn)
        ' The count returned is the number of cap records written, which is logged.
        cnt = Convert_Trace_CAP(Tfn, CAPFn)
        Log("Complete found " + CStr(cnt) + " cap records")

    End Sub

    Private Sub mnuViewwPhoneCAP_Click(sender As Object, _
    e As EventArgs) Handles mnuViewwPhoneCAP.Click
        Dim CAPFn As String = AppPath + "/phone.cap"

        Me.ViewFileinWireShark(CAPFn, "")
    End Sub

    Private Sub mnuViewPhoneFilesDir_Click(sender As Object, _
    e As EventArgs) Handles mnuViewPhoneFilesDir.Click
        Dim Dir As New Process
        ' Starting a process on a directory path lets the shell open that folder.
        Dir.StartInfo = New ProcessStartInfo(PhoneDataDir)
        Dir.StartInfo.WindowStyle = ProcessWindowStyle.Normal
        Dir.Start()
    End Sub
    Public Sub DoDailyTask(Cnt As Long)
        ' Only every 3600th tick, about once an hour, checks the hour, so the 01 test fires once
        ' during that hour.
        If Cnt Mod 3600 <> 0 Then Exit Sub
        If Format(Now, "HH") = "01" Then
            If UDPs IsNot Nothing Then UDPs.Close()
            If Trace IsNot Nothing Then Trace.Close()
            Log("Trap Collector Ended Normally ")
            ' Closing raises FormClosed, which closes UDPs and Trace again, saves the layout and
            ' logs a second end message.
            Close()
        End If
    End Sub


End Class
