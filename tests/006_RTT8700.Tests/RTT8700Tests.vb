Imports System.Windows.Forms
Imports RTT8700

Public Class RTT8700Tests
    Implements IDisposable

    Private ReadOnly sb As New Sandbox()
    Private ReadOnly cap As String
    Private ReadOnly opt As String
    Private ReadOnly appName As String = Path.GetFileNameWithoutExtension(Application.ExecutablePath)
    Private form As Form

    ''' <summary>
    ''' Mono keeps HKCU under HOME/.mono/registry, which MONO_REGISTRY_PATH does not move and every
    ''' other run shares: this process keeps it in the run's registry folder.
    ''' </summary>
    Shared Sub New()
        Dim store As String = Path.Combine(If(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH"), Path.GetTempPath()), "hkcu_006")
        GetType(Object).Assembly.GetType("Microsoft.Win32.KeyHandler").GetField("user_store", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, store)
    End Sub

    Public Sub New()
        ' A second process of the same name makes the program stop as a second instance.
        Dim self As String = Process.GetCurrentProcess.ProcessName
        Assert.True(App.WaitUntil(Function() Process.GetProcessesByName(self).Length = 1, 600000), "another " & self & " is running")
        cap = sb.Folder("cap")
        opt = sb.Folder("opt")
        sb.Env("Temp", sb.Folder("tmp"))
        ClearSettings()
        SetGlobal("OptionsPath", opt)
        SetGlobal("LogPath", sb.Folder("logs"))
        Reg("options", "txtCaptureDirectory", cap)
        Reg("options", "txtMaxLoggingSize", "2")
        App.Seen.Clear()
        App.Answer = DialogResult.Yes
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If form IsNot Nothing AndAlso Not form.IsDisposed Then
            Ui(Sub() Application.OpenForms.Cast(Of Form)().Where(Function(x) x IsNot form).ToList().ForEach(Sub(x) x.Close()))
        End If
        App.Close(form)
        ClearSettings()
        sb.Dispose()
    End Sub

    ''' <summary>
    ''' Empties the program's settings. Their keys stay: once a key is deleted, Mono keeps writing
    ''' its subkeys through stale handles into folders that are gone.
    ''' </summary>
    Private Sub ClearSettings()
        Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\" & appName, True)
            If k Is Nothing Then Return
            For Each s As String In k.GetSubKeyNames()
                Using sk As Microsoft.Win32.RegistryKey = k.OpenSubKey(s, True)
                    For Each v As String In sk.GetValueNames()
                        sk.DeleteValue(v)
                    Next
                End Using
            Next
        End Using
    End Sub

    Private Shared Sub SetGlobal(ByVal name As String, ByVal value As Object)
        GetType(clsLogger).Assembly.GetType("RTT8700.modGeneral").GetField(name).SetValue(Nothing, value)
    End Sub

    Private Sub Reg(ByVal section As String, ByVal name As String, ByVal value As String)
        Interaction.SaveSetting(appName, section, name, value)
    End Sub

    Private Function Setting(ByVal section As String, ByVal name As String) As String
        Return Interaction.GetSetting(appName, section, name, "")
    End Function

    Private Function Start() As Form
        ' The program's lists of tracers and log files outlive a run in this process.
        ActiveRGTracers.Clear()
        CType(GetType(clsLogger).GetField("c_Loggers", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), System.Collections.IList).Clear()
        form = App.Start(GetType(clsLogger).Assembly, "frmMain")
        Assert.NotNull(form)
        ' The first clock tick follows the end of Load.
        Assert.True(App.WaitUntil(Function() Logged("Simulator at"), 10000))
        Return form
    End Function

    ''' <summary>
    ''' Runs on the program's UI thread. Mono's Form.InvokeRequired is always False (its handle is
    ''' made without noting the thread), so this goes through a control of the main form.
    ''' </summary>
    Private Sub Ui(ByVal a As Action)
        form.Controls(0).Invoke(a)
    End Sub

    Private Function Ui(Of T)(ByVal fn As Func(Of T)) As T
        Return CType(form.Controls(0).Invoke(fn), T)
    End Function

    Private Sub Click(ByVal f As Form, ByVal name As String)
        Ui(Sub() App.Control(Of Button)(f, name).PerformClick())
    End Sub

    Private Sub Menu(ByVal name As String)
        Ui(Sub() FindItem(App.Control(Of MenuStrip)(form, "MainMenu1").Items, name).PerformClick())
    End Sub

    Private Shared Function FindItem(ByVal items As ToolStripItemCollection, ByVal name As String) As ToolStripItem
        For Each it As ToolStripItem In items
            If it.Name = name Then Return it
            Dim d As ToolStripMenuItem = TryCast(it, ToolStripMenuItem)
            If d IsNot Nothing AndAlso FindItem(d.DropDownItems, name) IsNot Nothing Then Return FindItem(d.DropDownItems, name)
        Next
        Return Nothing
    End Function

    Private Function Cell(ByVal row As Integer, ByVal col As String) As String
        Return Ui(Function() CStr(App.Control(Of DataGridView)(form, "dgAllRGs").Rows(row).Cells(col).Value))
    End Function

    Private Function RowCount() As Integer
        Return Ui(Function() App.Control(Of DataGridView)(form, "dgAllRGs").Rows.GetRowCount(DataGridViewElementStates.Visible))
    End Function

    Private Function Logged(ByVal text As String) As Boolean
        Return Ui(Function() App.Control(Of ListBox)(form, "List1").Items.Cast(Of Object)().Any(Function(x) x.ToString().Contains(text)))
    End Function

    Private Function WaitForm(ByVal name As String) As Form
        Dim f As Form = Nothing
        App.WaitUntil(Function()
                          f = App.FindForm(name)
                          Return f IsNot Nothing AndAlso f.Visible
                      End Function, 10000)
        Assert.NotNull(f)
        Return f
    End Function

    Private Sub Check(ByVal name As String, ByVal value As Boolean)
        Ui(Sub() App.Control(Of CheckBox)(form, name).Checked = value)
    End Sub

    Private Shared Function ReadShared(ByVal file As String) As Byte()
        Using fs As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim ar(CInt(fs.Length) - 1) As Byte
            fs.Read(ar, 0, ar.Length)
            Return ar
        End Using
    End Function

    Private Shared Function U16(ByVal ar() As Byte, ByVal i As Integer) As Integer
        Return ar(i) * 256 + ar(i + 1)
    End Function

    ''' <summary>The frames of a pcap file, after checking its global header.</summary>
    Private Shared Function PcapFrames(ByVal file As String) As List(Of Byte())
        Dim ar() As Byte = ReadShared(file)
        Assert.Equal(&HA1B2C3D4UI, BitConverter.ToUInt32(ar, 0))
        Assert.Equal(1, BitConverter.ToInt32(ar, 20))
        Dim frames As New List(Of Byte())
        Dim i As Integer = 24
        Do While i + 16 <= ar.Length
            Dim len As Integer = BitConverter.ToInt32(ar, i + 8)
            Assert.Equal(len, BitConverter.ToInt32(ar, i + 12))
            If i + 16 + len > ar.Length Then Exit Do
            Dim f(len - 1) As Byte
            Array.Copy(ar, i + 16, f, 0, len)
            frames.Add(f)
            i += 16 + len
        Loop
        Return frames
    End Function

    ''' <summary>The one's complement sum over a range: 0xFFFF when its checksum holds.</summary>
    Private Shared Function Sum(ByVal f() As Byte, ByVal start As Integer, ByVal len As Integer, Optional ByVal s As Long = 0) As Long
        For i As Integer = start To start + len - 1 Step 2
            s += f(i) * 256 + If(i + 1 < start + len, f(i + 1), 0)
        Next
        Do While s > &HFFFF
            s = (s And &HFFFF) + (s >> 16)
        Loop
        Return s
    End Function

    Private Shared Function Payload(ByVal f() As Byte) As Byte()
        Dim ihl As Integer = (f(14) And 15) * 4
        Dim at As Integer = 14 + ihl + If(f(23) = 6, (f(14 + ihl + 12) >> 4) * 4, 8)
        Dim p(f.Length - at - 1) As Byte
        Array.Copy(f, at, p, 0, p.Length)
        Return p
    End Function

    <Fact>
    Public Sub Trace_WritesPcapOfQ931AndSipAndCatsFile_ThenStops()
        Reg("RGs", "RG1", "127.0.0.1")
        Reg("Setting", "CatOns-RG1", "5 9")
        Start()
        Check("chkSIP", True)
        Check("chkQ931", True)
        Check("chkCats", True)
        Click(form, "btnStart")
        Assert.True(App.WaitUntil(Function() Cell(0, "Status") = "Tracing", 10000), Cell(0, "Status"))
        Dim capFile As String = Nothing
        Dim frames As List(Of Byte()) = Nothing
        Assert.True(App.WaitUntil(Function()
                                      capFile = Directory.GetFiles(cap, "RG1_*.cap").SingleOrDefault()
                                      If capFile Is Nothing OrElse New FileInfo(capFile).Length < 24 Then Return False
                                      frames = PcapFrames(capFile)
                                      Return frames.Where(Function(x) x(23) = 6).Count() >= 3 AndAlso frames.Where(Function(x) x(23) = 17).Count() >= 3
                                  End Function, 20000))
        For Each f As Byte() In frames
            Assert.Equal(&H800, U16(f, 12))
            Assert.Equal(&HFFFFL, Sum(f, 14, 20))
            Dim p() As Byte = Payload(f)
            Dim segLen As Integer = U16(f, 16) - 20
            Dim pseudo As Long = U16(f, 26) + U16(f, 28) + U16(f, 30) + U16(f, 32) + f(23) + segLen
            Assert.Equal(&HFFFFL, Sum(f, 34, segLen, pseudo))
            If f(23) = 6 Then
                ' TPKT then the Q.931 protocol discriminator
                Assert.Equal({3, 0, p.Length >> 8, p.Length And 255, 8}, p.Take(5).Select(Function(b) CInt(b)))
            Else
                Assert.StartsWith("SIP/2.0 404 Not Found", Text.Encoding.ASCII.GetString(p))
            End If
        Next
        Dim cats As String = Nothing
        Assert.True(App.WaitUntil(Function()
                                      Dim c As String = Directory.GetFiles(cap, "Cats-RG1_*.txt").SingleOrDefault()
                                      If c Is Nothing Then Return False
                                      cats = Text.Encoding.ASCII.GetString(ReadShared(c))
                                      Return cats.Contains("Cat for type = 5") AndAlso cats.Contains("Cat for type = 9")
                                  End Function, 10000))
        Assert.StartsWith("Active Cats -> 5 9", cats)
        Assert.True(Logged("Got Invalid Message cmd=RTT_REGISTRATION"))

        Click(form, "btnStopTrace")
        Assert.True(App.WaitUntil(Function() Cell(0, "Status") = "Connected" AndAlso Cell(0, "Last Cmd") = "Stop", 10000))
        ' What was sent before the stop is written at the next ticks.
        Threading.Thread.Sleep(2000)
        Dim count As Integer = PcapFrames(capFile).Count
        Threading.Thread.Sleep(2500)
        Assert.Equal(count, PcapFrames(capFile).Count)
    End Sub

    <Fact>
    Public Sub AutoStart_ResendsTheTraceSavedInOptionsCsvOnClose()
        Reg("RGs", "RG1", "127.0.0.1")
        Reg("Setting", "CatOns-RG1", "5 9")
        Start()
        Check("chkQ931", True)
        Check("chkCats", True)
        Click(form, "btnStart")
        Assert.True(App.WaitUntil(Function() Cell(0, "Status") = "Tracing", 10000), Cell(0, "Status"))
        App.Close(form)
        Dim saved() As String = File.ReadAllLines(Path.Combine(opt, "Options.csv"))
        Assert.Equal({"RGName,IP,Status", "RG1|127.0.0.1|RTT_Q931, RTT_DEBUG~RTT_START~debug:5 9 "}, saved)

        Start()
        Dim auto As Form = WaitForm("frmAutoStart")
        Assert.Equal({"RG1 -> RTT_Q931, RTT_DEBUG"}, Ui(Function() App.Control(Of ListBox)(auto, "ListBox1").Items.Cast(Of String)().ToArray()))
        Assert.Equal("Waiting", Cell(0, "Status"))
        Click(auto, "btnOk")
        Assert.True(App.WaitUntil(Function() Cell(0, "Status") = "Tracing" AndAlso Cell(0, "Last Cmd") = "Q931 CATs ", 10000))
    End Sub

    <Fact>
    Public Sub EditRG_AddsModifiesAndDeletesTheSavedRG()
        Start()
        Menu("AddNewRGToolStripMenuItem")
        Dim ed As Form = WaitForm("frmEditRG")
        Ui(Sub()
            App.Control(Of TextBox)(ed, "txtRGName").Text = "RG1"
            App.Control(Of TextBox)(ed, "txtRGIPAddress").Text = "127.0.0.1"
        End Sub)
        Click(ed, "btnOK")
        Assert.Equal(1, RowCount())
        Assert.Equal("127.0.0.1", Setting("RGs", "RG1"))

        Menu("ModifySelectedRGToolStripMenuItem")
        ed = WaitForm("frmEditRG")
        Assert.Equal("127.0.0.1", Ui(Function() App.Control(Of TextBox)(ed, "txtRGIPAddress").Text))
        Ui(Sub() App.Control(Of TextBox)(ed, "txtRGName").Text = "RG2")
        Click(ed, "btnOK")
        Assert.Equal(1, RowCount())
        Assert.Equal("", Setting("RGs", "RG1"))
        Assert.Equal("127.0.0.1", Setting("RGs", "RG2"))

        Menu("ModifySelectedRGToolStripMenuItem")
        ed = WaitForm("frmEditRG")
        Ui(Sub() App.Control(Of CheckBox)(ed, "chkDeleteRG").Checked = True)
        App.Answer = DialogResult.OK
        Click(ed, "btnOK")
        Assert.Equal(0, RowCount())
        Assert.Null(Interaction.GetAllSettings(appName, "RGs"))
        App.Close(form)
        Assert.Equal({"RGName,IP,Status"}, File.ReadAllLines(Path.Combine(opt, "Options.csv")))
    End Sub

    <Fact>
    Public Sub EditRG_RefusesAnAddressAlreadyInUse()
        Reg("RGs", "RG1", "127.0.0.1")
        Start()
        Menu("AddNewRGToolStripMenuItem")
        Dim ed As Form = WaitForm("frmEditRG")
        Ui(Sub()
            App.Control(Of TextBox)(ed, "txtRGName").Text = "RG2"
            App.Control(Of TextBox)(ed, "txtRGIPAddress").Text = "127.0.0.1"
        End Sub)
        Click(ed, "btnOK")
        Assert.Contains("IP 127.0.0.1 already in use", App.Seen)
        Assert.Equal(1, RowCount())
        Assert.Equal("", Setting("RGs", "RG2"))
    End Sub

    <Fact>
    Public Sub Options_StartsFromDefaultsAndSavesOnlyNumbers()
        ClearSettings()
        Start()
        Menu("OptionsToolStripMenuItem")
        Dim op As Form = WaitForm("frmOptions")
        Assert.Equal("10", Ui(Function() App.Control(Of TextBox)(op, "txtRingFiles").Text))
        Ui(Sub() App.Control(Of TextBox)(op, "txtMaxLoggingSize").Text = "many")
        Click(op, "btnOK")
        Assert.Contains("Field MaxLoggingSize with value =many is not numeric", App.Seen)
        Ui(Sub()
            App.Control(Of TextBox)(op, "txtMaxLoggingSize").Text = "3"
            App.Control(Of CheckBox)(op, "chkDisplayMessages").Checked = True
        End Sub)
        Click(op, "btnOK")
        Assert.Equal("3", Setting("options", "txtMaxLoggingSize"))
        Assert.Equal("True", Setting("options", "chkDisplayMessages"))
        Assert.Equal("10", Setting("options", "txtRingFiles"))
    End Sub

    <Fact>
    Public Sub Cats_PickedCategoriesAreSavedForTheRG()
        Reg("RGs", "RG1", "127.0.0.1")
        Reg("Setting", "CatOns-RG1", "9")
        Start()
        Ui(Sub()
            Dim c As CheckBox = App.Control(Of CheckBox)(form, "chkCats")
            c.Checked = False
            GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
        End Sub)
        Dim co As Form = WaitForm("frmCatOns")
        Ui(Sub()
            Dim l As CheckedListBox = App.Control(Of CheckedListBox)(co, "lstCats")
            Assert.Equal({"9"}, l.CheckedItems.Cast(Of String)().Select(Function(s) s.Split(ControlChars.Tab)(0)))
            l.SetItemChecked(0, True)
            l.SetItemChecked(2, True)
        End Sub)
        Click(co, "btnOk")
        Assert.Equal("5 9 17", Setting("Setting", "CatOns-RG1"))
    End Sub

    <Fact>
    Public Sub CleanLogs_SelectedRGTakesItsCapsNormalKeepsTenAggressiveNone()
        Reg("RGs", "RG1", "127.0.0.1")
        For i As Integer = 1 To 12
            File.WriteAllText(Path.Combine(cap, String.Format("RG1_{0:0000}_260101000000.cap", i)), "")
            File.WriteAllText(Path.Combine(cap, String.Format("Status-RG1_{0:0000}_260101000000.csv", i)), "")
        Next
        Start()
        Menu("ClearLogSelectedRGToolStripMenu")
        Assert.Equal(10, Directory.GetFiles(cap, "RG1_*").Length)
        Assert.Equal(12, Directory.GetFiles(cap, "Status-RG1_*").Length)
        Menu("ClearLogsNormalToolStripMenu")
        Assert.Equal(10, Directory.GetFiles(cap, "Status-RG1_*").Length)
        Menu("ClearLogsAgressiveToolStripMenu")
        Assert.Empty(Directory.GetFiles(cap, "*RG1_*"))
        Assert.Single(Directory.GetFiles(cap, "log_*"))
    End Sub

    <Fact>
    Public Sub CopyAndMove_TakeTheSelectedRGsCapsToTheChosenFolder()
        Reg("RGs", "RG1", "127.0.0.1")
        For i As Integer = 1 To 2
            File.WriteAllText(Path.Combine(cap, String.Format("RG1_{0:0000}_260101000000.cap", i)), "x")
        Next
        File.WriteAllText(Path.Combine(cap, "RG2_0001_260101000000.cap"), "x")
        Start()
        Dim copied As String = sb.Folder("copied")
        ChooseFolder("CopyLToolStripMenuItem", copied)
        Assert.True(App.WaitUntil(Function() Directory.GetFiles(copied).Length = 2, 10000))
        Assert.Equal(2, Directory.GetFiles(cap, "RG1_*").Length)
        Dim moved As String = sb.Folder("moved")
        ChooseFolder("MoveLogsForSelectedRgsToolStripMenuItem", moved)
        Assert.True(App.WaitUntil(Function() Directory.GetFiles(cap, "RG1_*").Length = 0, 10000))
        Assert.Equal(2, Directory.GetFiles(moved, "RG1_*").Length)
        Assert.Single(Directory.GetFiles(cap, "RG2_*"))
    End Sub

    ''' <summary>Picks a menu item that asks for a folder, and answers the dialog with it.</summary>
    Private Sub ChooseFolder(ByVal menuName As String, ByVal folder As String)
        Dim dlg As FolderBrowserDialog = CType(form.GetType().GetProperty("FolderBrowserDialog1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), FolderBrowserDialog)
        dlg.SelectedPath = folder
        form.Controls(0).BeginInvoke(New Action(Sub() Menu(menuName)))
        Dim box As Form = WaitForm("DialogForm")
        Ui(Sub() box.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick())
    End Sub

    <Fact>
    Public Sub Header_And_Command_PackAndUnpack()
        Dim h As New RTTHeader With {.Protocol = Protocol.Version_2, .Msg_Len = 70000, .Packet_Type = RTTType.RTT_SIP, .Command = RTTCmd.RTT_TRACE_DATA,
            .Cause = RTTCause.RTT_TRACE_FLAG_V2_CONT_MORE, .Seq_Number = 65535, .Packet_Len = 300, .Direction = RTTDir.RG_OUT, .CapTime = 3000000000UI, .Ticks = 999999000}
        Dim p() As Byte = PackRTTHeader(h)
        Assert.Equal(RTTHdrLen, p.Length)
        Assert.Equal({0, 2, 0, 0, 0, 1, &H11, &H70, 0, 2, 0, 4}, p.Take(12).Select(Function(b) CInt(b)))
        Assert.Equal(h, UnPackRTTHeader(p))

        Dim c As New RTTCommand With {.Protocol = Protocol.Version_2, .Packet_Type = RTTType.RTT_Q931 Or RTTType.RTT_DEBUG, .Command = RTTCmd.RTT_START,
            .ClientName = "client01", .Signature = RTTSig, .IPaddr = IPtoUint("127.0.0.1"), .Port = 32001, .Parameters = "x:103 104 105 145 146 173 175 176"}
        p = PackRTTCommand(c)
        Assert.Equal(RTTCmdLen, p.Length)
        Assert.Equal({127, 0, 0, 1, &H7D, 1}, p.Skip(44).Take(6).Select(Function(b) CInt(b)))
        Dim u As RTTCommand = UnPackRTTCommand(p)
        Assert.Equal(c.Packet_Type, u.Packet_Type)
        Assert.Equal(c.Command, u.Command)
        Assert.Equal(c.Port, u.Port)
        Assert.Equal(c.IPaddr, u.IPaddr)
        Assert.Equal(RTTSig, u.Signature.TrimEnd(ControlChars.NullChar))
        Assert.Equal(c.Parameters, u.Parameters.TrimEnd(ControlChars.NullChar))
    End Sub

    <Fact>
    Public Sub PathStart_TracesTheRGsOfConfigIniAndOptionsCsv()
        Dim exe As String = Path.Combine(sb.Folder("app"), "RTT8700.exe")
        File.Copy(GetType(clsLogger).Assembly.Location, exe)
        Dim profile As String = sb.Folder("cfg", "P1")
        Dim ini As String = "txtCaptureDirectory=" & cap & vbCrLf & "RG=RG1|127.0.0.1|RTT_Q931, RTT_DEBUG~RTT_START~debug:5 9" & vbCrLf
        ' Windows reads one file under both spellings.
        File.WriteAllText(Path.Combine(profile, "config.ini"), ini)
        File.WriteAllText(Path.Combine(profile, "Config.ini"), ini)
        File.WriteAllText(Path.Combine(profile, "Options.csv"), "RGName,IP,Status" & vbCrLf & "RG2|127.0.0.1|RTT_SIP~RTT_START~" & vbCrLf & "RG3|bad|RTT_SIP~RTT_START~" & vbCrLf)
        ' Its own registry (Mono keeps HKCU under HOME), and its own PID namespace, so that no
        ' other RTT8700 counts as a first instance.
        sb.Env("HOME", sb.Root)
        Dim r = App.Run("unshare", "-p -f --mount-proc timeout 12 mono """ & exe & """ -path=" & profile, sb.Root, 60000)
        Dim log As String = File.ReadAllText(Directory.GetFiles(cap, "log_*.csv").Single())
        Assert.True(log.Contains("Simulator at"), r.Item2)
        Assert.Contains("With Command Line=-path=" & profile, log)
        Assert.Contains("Create new RG for name=RG1", log)
        Assert.Contains("Create new RG for name=RG2", log)
        Assert.DoesNotContain("name=RG3", log)
        Assert.Contains("RTT CMD with Debug", log)
        ' Both starts were answered by the simulator.
        Assert.DoesNotContain("Did Not Get Ack", log)
    End Sub
End Class
