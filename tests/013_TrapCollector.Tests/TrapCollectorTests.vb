Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient

Public Class TrapCollectorTests
    Implements IDisposable

    ' The two recorded traps of the program's Action > Test (modTest.vb): SNMPv1 traps whose one
    ' varbind holds a phone's version-0 voice-quality report.
    Private Const Trap1 As String = "30 81 CF 02 01 00 04 05 51 4F 53 44 43 A4 81 C2 06 09 2B 06 01 04 01 A1 69 02 21 40 04 A5 DA B4 C9 02 01 06 02 01 00 43 03 6B 53 DE 30 81 A3 30 81 A0 06 0B 2B 06 01 04 01 A1 69 02 21 02 03 04 81 90 00 0F 00 64 0A 02 08 0A 02 08 03 00 3C 0A FF FF FF 14 CC BD B1 CB 00 2D CC BD B1 CD E6 93 A5 DA B4 C9 13 8C A5 DA B5 8D 13 96 33 A9 63 01 0D CB 84 E8 00 00 00 00 00 85 00 01 00 00 00 FF FF FF 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 FF FF 08 4F 50 34 32 30 53 74 64 00 09 56 37 20 52 32 2E 33 2E 30 00 00 0B 31 35 36 31 39 32 33 31 36 39 33 00 00 00 00 1A E8 05 6D 83"
    Private Const Trap2 As String = "30 81 FE 02 01 00 04 05 51 4F 53 44 43 A4 81 F1 06 09 2B 06 01 04 01 A1 69 02 21 40 04 A5 DA B5 8D 02 01 06 02 01 00 43 05 00 8B AF 7C A7 30 81 D0 30 81 CD 06 0B 2B 06 01 04 01 A1 69 02 21 02 00 04 81 BD 00 0F 00 64 0A 02 08 0A 02 08 03 00 3C 0A 01 00 00 14 CC BE 2B 38 AF A6 CC BE 2B 42 F0 38 A5 DA B5 8D 13 96 A5 DA B4 C9 13 8C 94 4B 0F FD DC CD 7B 01 00 14 00 00 01 93 00 02 00 00 00 00 00 00 00 00 00 00 00 FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF 00 08 00 00 07 55 6E 6B 6E 6F 77 6E 00 FF FF 0C 4F 70 65 6E 53 74 61 67 65 20 38 30 00 1B 56 31 20 52 34 2E 31 37 2E 30 20 20 20 20 20 20 53 49 50 20 20 30 38 30 39 31 36 00 00 0B 31 35 36 31 39 32 33 32 34 30 39 00 10 31 39 66 61 30 65 34 39 36 31 63 37 32 64 38 61 00 00 01 E3 2D 65 CF"
    ' A phone's trace block with one sent SIP message.
    Private Const Invite As String = "___TRACE:__ 01 Tue Sep 16 12:34:56 2014.123 SIP Messages" & vbLf &
        "Out--->127.0.0.2 INVITE sip:100@127.0.0.2 SIP/2.0" & vbCrLf & "To: <sip:100@127.0.0.2>" & vbCrLf & "Call-ID: 17@127.0.0.1" & vbCrLf & vbCrLf

    Private ReadOnly sb As New Sandbox()
    Private ReadOnly dir As String
    Private ReadOnly phones As String
    Private ReadOnly calls As String
    Private ReadOnly settings As String = "HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & Path.GetFileNameWithoutExtension(Application.ExecutablePath) & "\"
    Private form As Form
    Private proc As Process

    Public Sub New()
        dir = sb.Folder("app")
        phones = sb.Folder("app", "phones")
        calls = Path.Combine(sb.Root, "calls.txt")
        sb.Env("STUB_CALLS", calls)
        sb.PrependPath()
        App.Seen.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Close(form)
        If proc IsNot Nothing AndAlso Not proc.HasExited Then
            proc.Kill()
            proc.WaitForExit()
        End If
        sb.Dispose()
    End Sub

    ''' <summary>config.ini names every option that the program reads (its Startup profile).</summary>
    Private Sub Config(Optional ByVal db As String = "DBType=SQLite")
        sb.WriteFile("app/config.ini", String.Join(vbCrLf, "AuxPhoneDirectory=" & phones, "TrapPort=7005", "TracePort=714",
                                                   "IP=127.0.0.1", "UserName=root", "Password=", "DBName=Tracer", db))
    End Sub

    ''' <summary>Starts the window in this process, in the folder that the ConfigDir option names.</summary>
    Private Sub Start()
        sb.Reg(settings & "Batch", "Default-ConfigDir", dir)
        form = App.Start(GetType(TrapCollector.frmMain).Assembly, "frmMain")
        Assert.NotNull(form)
        Assert.True(App.WaitUntil(Function() LogText().Contains("UDP Started Trap"), 10000), LogText())
    End Sub

    Private Sub Menu(ByVal name As String)
        Dim item = CType(form.GetType().GetProperty(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), ToolStripItem)
        form.BeginInvoke(New Action(AddressOf item.PerformClick))
    End Sub

    ''' <summary>Options in the menu, and its dialog once shown.</summary>
    Private Function OpenOptions() As Form
        Menu("mnuOptions")
        Dim opts As Form = Nothing
        Assert.True(App.WaitUntil(Function()
                                      opts = App.FindForm("Form")
                                      Return opts IsNot Nothing AndAlso opts.Visible
                                  End Function, 10000))
        Return opts
    End Function

    ''' <summary>Answers the open file dialog (Mono's) with a file: its name typed in, then Open (or the button given).</summary>
    Private Sub ChooseFile(ByVal file As String, Optional ByVal button As String = "Open")
        Dim dlg As Form = Nothing
        Assert.True(App.WaitUntil(Function()
                                      dlg = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot form AndAlso f.Controls.OfType(Of ComboBox)().Any())
                                      Return dlg IsNot Nothing AndAlso dlg.Visible
                                  End Function, 10000), String.Join("|", App.Seen) & LogText())
        App.OnUi(dlg, Sub()
                          dlg.Controls.OfType(Of ComboBox)().Last(Function(c) c.GetType() Is GetType(ComboBox)).Text = file
                          dlg.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = button).PerformClick()
                      End Sub)
    End Sub

    Private Function LogText() As String
        Return ReadShared(Path.Combine(dir, "ph_log.txt"))
    End Function

    ''' <summary>A file that the program may hold open; "" while it is missing.</summary>
    Private Shared Function ReadShared(ByVal f As String) As String
        Return App.ReadShared(f, Encoding.GetEncoding(28591))
    End Function

    ''' <summary>traps.csv as rows of column name and value.</summary>
    Private Function Rows() As List(Of Dictionary(Of String, String))
        Dim lines() As String = ReadShared(Path.Combine(dir, "traps.csv")).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Return lines.Skip(1).Select(Function(l) lines(0).Split(","c).Zip(l.Split(","c), Function(k, v) New KeyValuePair(Of String, String)(k, v)).ToDictionary(Function(p) p.Key, Function(p) p.Value)).ToList()
    End Function

    Private Shared Sub Send(ByVal port As Integer, ByVal data As Byte())
        Using u As New UdpClient()
            u.Send(data, data.Length, New IPEndPoint(IPAddress.Loopback, port))
        End Using
    End Sub

    Private Shared Function Hex(ByVal s As String) As Byte()
        Return s.Split(" "c).Select(Function(x) Convert.ToByte(x, 16)).ToArray()
    End Function

    ''' <summary>An SNMPv1 trap of the phones' enterprise carrying the report (128 to 255 bytes).</summary>
    Private Shared Function TrapOf(ByVal report As Byte()) As Byte()
        Dim tlv = Function(tag As Byte, content As IEnumerable(Of Byte)) New Byte() {tag, &H81, CByte(content.Count)}.Concat(content)
        Dim varbind = tlv(&H30, tlv(&H30, Hex("06 0B 2B 06 01 04 01 A1 69 02 21 02 03").Concat(tlv(4, report))))
        Dim pdu = tlv(&HA4, Hex("06 09 2B 06 01 04 01 A1 69 02 21 40 04 7F 00 00 01 02 01 06 02 01 00 43 01 00").Concat(varbind))
        Return tlv(&H30, Hex("02 01 00 04 05 51 4F 53 44 43").Concat(pdu)).ToArray()
    End Function

    ''' <summary>A version-1 report in the program's own IPv6 layout (modPhone.ctlV6): every number is
    ''' 0 but those named, the remote address 2001:db8::1.</summary>
    Private Shared Function V1Report(ByVal values As Dictionary(Of String, Object)) As Byte()
        Dim layout As String = CStr(GetType(TrapCollector.frmMain).Assembly.GetType("TrapCollector.modPhone").GetField("ctlV6").GetValue(Nothing))
        Dim r As New List(Of Byte)
        For Each f As String In layout.Split("|"c)
            Dim p() As String = f.Split(","c)
            Dim v As Object = If(values.ContainsKey(p(0)), values(p(0)), Nothing)
            Select Case p(1)
                Case "S"
                    Dim s As String = If(CStr(v), "")
                    r.Add(CByte(s.Length)) : r.AddRange(Encoding.ASCII.GetBytes(s)) : r.Add(0)
                Case "V"
                    r.AddRange(If(p(0) = "remote_ip", IPAddress.Parse("2001:db8::1").GetAddressBytes(), New Byte(15) {}))
                Case "M"
                    r.AddRange({0, 1, 2, 3, 4, 5}.Select(Function(b) CByte(b)))
                Case Else
                    Dim b(If(p(1) = "T", 4, If(p(1) = "U", 2, CInt(p(1)))) - 1) As Byte
                    BitConverter.GetBytes(CLng(If(v, 0L))).Take(b.Length).ToArray().CopyTo(b, 0)
                    r.AddRange(b.Reverse())
            End Select
        Next
        Return r.ToArray()
    End Function

    <Fact>
    Public Sub Start_WithPath_CollectsTheRecordedTrapsIntoCsv()
        Config()
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TrapCollector.exe")
        ' Under Linux -path= takes a folder relative to the program's own.
        Dim rel As String = String.Concat(Enumerable.Repeat("../", Path.GetDirectoryName(exe).Split("/"c).Length - 1)) & dir.TrimStart("/"c)
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ -path=" & rel) With {.UseShellExecute = False}
        ' Mono keeps HKCU, where the settings go, under $HOME/.mono/registry: the run gets its own.
        psi.EnvironmentVariables("HOME") = sb.Folder("home")
        proc = Process.Start(psi)
        Assert.True(App.WaitUntil(Function() LogText().Contains("UDP Started Trap ClientEP=127.0.0.1:7005"), 30000), LogText())

        Send(7005, Hex(Trap1))
        Send(7005, Hex(Trap2))

        Assert.True(App.WaitUntil(Function() Rows().Count = 2, 10000), LogText())
        Dim r = Rows()
        Assert.Equal({"127.0.0.1", "165.218.181.141", "OP420Std", "V7 R2.3.0", "133", "0", "00:1A:E8:05:6D:83"},
                     {"local_ip", "remote_ip", "endpoint", "version", "good_pa_cnt", "lost_pa_cnt", "mac"}.Select(Function(k) r(0)(k)))
        Assert.Equal({"127.0.0.1", "165.218.180.201", "OpenStage 80", "19fa0e4961c72d8a", "403", "15619232409"},
                     {"local_ip", "remote_ip", "endpoint", "call_id", "good_pa_cnt", "sub_num"}.Select(Function(k) r(1)(k)))
        Assert.Contains(" Good=403 Bad=0 Sec=10.017 ", LogText())
    End Sub

    <Fact>
    Public Sub Decoder_TakesEachReportInItsOwnLayout()
        Config()
        Start()
        Send(7005, TrapOf(V1Report(New Dictionary(Of String, Object) From {{"prot_ver", 1}, {"good_pa_cnt", 777}, {"lost_pa_cnt", 5},
            {"rtp_beg_time", 3786825600L}, {"rtp_end_time", 3786825612L}, {"endpoint", "Phone V6"}, {"call_id", "v6call"}})))
        Send(7005, Hex(Trap1))

        Assert.True(App.WaitUntil(Function() Rows().Count = 2, 10000), LogText())
        Dim log As String = LogText()
        Assert.Contains("IP=127.0.0.1 Start=" & CStr(New Date(2020, 1, 1).Add(TimeZone.CurrentTimeZone.GetUtcOffset(Now))) & " Good=777 Bad=5 Sec=12 ", log)
        Assert.Contains(" Good=133 Bad=0 Sec=2.059 ", log)
        Assert.DoesNotContain("Bad Data", log)
        Assert.Contains(",2001:db8::1,", File.ReadAllLines(Path.Combine(dir, "traps.csv"))(1))
        Assert.Contains(",OP420Std,V7 R2.3.0,", File.ReadAllLines(Path.Combine(dir, "traps.csv"))(2))
    End Sub

    <Fact>
    Public Sub Decoder_LogsAndSkipsBadDatagrams()
        Config()
        Start()
        Send(7005, Hex(Trap1).Take(20).ToArray())
        Send(7005, TrapOf(New Byte() {0}.Concat(Enumerable.Repeat(CByte(&HFF), 140)).ToArray()))
        Send(7005, TrapOf(New Byte() {2}.Concat(New Byte(139) {}).ToArray()))
        Send(7005, Hex(Trap2))

        Assert.True(App.WaitUntil(Function() Rows().Count = 1, 10000), LogText())
        Dim log As String = LogText()
        Assert.Contains("Got in a invalid Trap", log)
        Assert.Contains("SaveTrapData Index was outside the bounds of the array", log)
        Assert.Contains("invalid  -- protocol = 2String", log)
        Assert.Equal("OpenStage 80", Rows()(0)("endpoint"))
    End Sub

    <Fact>
    Public Sub Trace_SipBlockGivesPhoneFilesAndGridRow()
        Config()
        Start()
        Send(714, Encoding.ASCII.GetBytes(Invite))

        Dim dgv = App.Control(Of DataGridView)(form, "DGV")
        Dim row As DataGridViewRow = Nothing
        ' The one-second refresh fills the phone's row.
        Assert.True(App.WaitUntil(Function() App.OnUi(form, Function()
                                                                   row = dgv.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(x) CStr(x.Cells("IP").Value) = "127.0.0.1")
                                                                   Return row IsNot Nothing AndAlso CStr(row.Cells("Flow").Value) = "INVITE"
                                                               End Function), 10000), LogText())
        Assert.Equal({"100", "1", "1"}, {"DN", "Traces", "CAPs"}.Select(Function(c) CStr(App.OnUi(form, Function() row.Cells(c).Value))))

        Dim txt As String = Directory.GetFiles(phones, "PH_127.0.0.1_*.txt").Single()
        Assert.Equal(Invite.Replace(vbCrLf, vbLf) & vbLf, ReadShared(txt).Replace(vbCrLf, vbLf))
        ' One pcap record: Ethernet, IPv4 127.0.0.1 -> 127.0.0.2, UDP 5060 -> 5060, the SIP message.
        Dim cap() As Byte = Encoding.GetEncoding(28591).GetBytes(ReadShared(Path.ChangeExtension(txt, ".cap")))
        Assert.Equal(&HA1B2C3D4UI, BitConverter.ToUInt32(cap, 0))
        Dim len As Integer = BitConverter.ToInt32(cap, 32)
        Assert.Equal(24 + 16 + len, cap.Length)
        Assert.Equal(CUInt((New Date(2014, 9, 16, 12, 34, 56) - New Date(1970, 1, 1)).TotalSeconds), BitConverter.ToUInt32(cap, 24))
        Assert.Equal(123000, BitConverter.ToInt32(cap, 28))
        Assert.Equal(New Byte() {8, 0}, cap.Skip(52).Take(2))
        Assert.Equal(17, cap(63))
        Assert.Equal(New Byte() {127, 0, 0, 1, 127, 0, 0, 2, &H13, &HC4, &H13, &HC4}, cap.Skip(66).Take(12))
        Assert.StartsWith("INVITE sip:100@127.0.0.2 SIP/2.0" & vbCrLf & "To: <sip:100@127.0.0.2>", Encoding.ASCII.GetString(cap, 82, len - 42))

        ' View > Traces for the selected phone opens its trace file in the editor.
        App.OnUi(form, Sub() row.Selected = True)
        Menu("mnuViewTraces")
        Assert.True(App.WaitUntil(Function() ReadShared(calls).Contains("notepad " & phones), 10000), String.Join("|", App.Seen) & LogText())
        Assert.Contains(Path.GetFileName(txt), ReadShared(calls).Replace("\", "/"))
        ' View > WireShark for the selected phone opens the capture chosen.
        Menu("mnuEtherreal")
        ChooseFile(Path.ChangeExtension(txt, ".cap"))
        Assert.True(App.WaitUntil(Function() File.ReadAllLines(calls).Length = 2, 10000), ReadShared(calls) & LogText())
        Assert.Equal("wireshark " & Path.ChangeExtension(txt, ".cap"), File.ReadAllLines(calls)(1))
    End Sub

    <Fact>
    Public Sub ConvertTraceToCap_WritesPhoneCapThatViewOpens()
        Config()
        ' A saved phone trace: two SIP blocks and one without SIP.
        Dim trace As String = sb.WriteFile("app/phones/PH_127.0.0.9_20140916123456.txt", Invite & "___TRACE:__ 02 Tue Sep 16 12:34:57 2014.456 SIP Messages" & vbLf &
            "In<----127.0.0.2 SIP/2.0 200 OK" & vbCrLf & "To: <sip:100@127.0.0.2>" & vbCrLf & vbCrLf & "___TRACE:__ 03 Tue Sep 16 12:34:58 2014.000 end" & vbLf)
        Start()
        Menu("mnuTracetoCAP")
        ChooseFile(trace)
        Assert.True(App.WaitUntil(Function() LogText().Contains("Complete found 2 cap records"), 10000), LogText())
        Dim cap() As Byte = File.ReadAllBytes(Path.Combine(dir, "phone.cap"))
        Dim second As Integer = 40 + BitConverter.ToInt32(cap, 32)
        Assert.Equal(second + 16 + BitConverter.ToInt32(cap, second + 8), cap.Length)
        Assert.Equal(New Byte() {127, 0, 0, 2}, cap.Skip(second + 16 + 26).Take(4))
        Assert.StartsWith("SIP/2.0 200 OK", Encoding.ASCII.GetString(cap, second + 16 + 42, 14))
        ' Cancel in the file dialog keeps phone.cap as it is.
        Menu("mnuTracetoCAP")
        ChooseFile("", "Cancel")

        ' View > View Phone.cap opens it in WireShark, View > Program Log the log in the editor.
        Menu("mnuViewwPhoneCAP")
        Menu("mnuViewProgramLog")
        Assert.True(App.WaitUntil(Function() File.Exists(calls) AndAlso File.ReadAllLines(calls).Length = 2, 10000), String.Join("|", App.Seen))
        Assert.Equal({"notepad " & dir & "/ph_log.txt", "wireshark " & dir & "/phone.cap"}, File.ReadAllLines(calls).OrderBy(Function(l) l))
        Assert.Equal(cap, File.ReadAllBytes(Path.Combine(dir, "phone.cap")))
    End Sub

    <Fact>
    Public Sub ConvertTraceToCap_TakesTheLastBlockToo()
        Config()
        Dim trace As String = sb.WriteFile("app/phones/PH_127.0.0.9_20140916123456.txt", Invite & Invite.Replace(" 01 ", " 02 ").Replace("Out--->127.0.0.2 INVITE", "In<----127.0.0.2 BYE"))
        Start()
        Menu("mnuTracetoCAP")
        ChooseFile(trace)
        Assert.True(App.WaitUntil(Function() LogText().Contains("Complete found "), 10000), LogText())
        Assert.Contains("Complete found 2 cap records", LogText())
        Assert.Contains("BYE sip:100@127.0.0.2 SIP/2.0" & vbCrLf & "To: <sip:100@127.0.0.2>", ReadShared(Path.Combine(dir, "phone.cap")))
    End Sub

    <Fact>
    Public Sub MakeDB_SQLite_CreatesTrapsTableEachTime()
        Config()
        Start()
        Menu("mnuMakeDB")
        Menu("mnuMakeDB")
        Assert.True(App.WaitUntil(Function() System.Text.RegularExpressions.Regex.Matches(LogText(), "DB Close").Count = 2, 20000), LogText())
        Assert.DoesNotContain("Exception", LogText())
        Using c As New System.Data.SQLite.SQLiteConnection("Data Source=" & Path.Combine(dir, "tracer.db3"))
            c.Open()
            Dim cols As New List(Of String)
            Using r = New System.Data.SQLite.SQLiteCommand("PRAGMA table_info(traps)", c).ExecuteReader()
                While r.Read()
                    cols.Add(r.GetString(1))
                End While
            End Using
            Assert.Equal({"idx", "prot_ver", "max_jit_thr"}, cols.Take(3))
            Assert.Equal({"endpoint", "version", "sub_num", "call_id", "mac"}, cols.Skip(cols.Count - 5))
            Assert.Equal(1L, New System.Data.SQLite.SQLiteCommand("SELECT count(*) FROM sqlite_master WHERE type='index' AND tbl_name='traps' AND sql LIKE '%call_id%'", c).ExecuteScalar())
        End Using
    End Sub

    <Fact>
    Public Sub MakeDB_MariaDB_CreatesTrapsTableInSchemaTracer()
        Config("DBType=MYSQL")
        Start()
        Menu("mnuMakeDB")
        Assert.True(App.WaitUntil(Function() LogText().Contains("DB Close tracer"), 20000), LogText())
        Using c As New MySqlConnection("server=127.0.0.1;user=root;password=;database=tracer")
            c.Open()
            Dim keys As New List(Of String)
            Using r = New MySqlCommand("SELECT COLUMN_NAME, COLUMN_KEY FROM information_schema.COLUMNS WHERE TABLE_SCHEMA='tracer' AND TABLE_NAME='traps' ORDER BY ORDINAL_POSITION", c).ExecuteReader()
                While r.Read()
                    keys.Add(r.GetString(0) & ":" & r.GetString(1))
                End While
            End Using
            Assert.Equal({"idx:PRI", "prot_ver:"}, keys.Take(2))
            Assert.Contains("call_id:MUL", keys)
            Assert.Equal("mac:", keys.Last())
        End Using
    End Sub

    <Fact>
    Public Sub TestMenu_SavesTheRecordedTraps()
        Config()
        Start()
        Menu("mnuTest")
        Assert.True(App.WaitUntil(Function() LogText().Contains("Test Complete"), 10000), LogText())
        Assert.Equal({"127.0.0.1 OP420Std", "127.0.0.1 OpenStage 80"}, Rows().Select(Function(r) r("local_ip") & " " & r("endpoint")))
    End Sub

    <Fact>
    Public Sub LogOver3MB_IsKeptAsPrevAndStartedAgain()
        Config()
        sb.WriteFile("app/ph_log.txt", New String("x"c, 3000001))
        Start()
        Assert.True(App.WaitUntil(Function() LogText().Contains("Log File got too big and was re-created"), 10000))
        Assert.StartsWith(New String("x"c, 3000001), File.ReadAllText(Path.Combine(dir, "ph_log-prev.txt")))
        Assert.True(New FileInfo(Path.Combine(dir, "ph_log.txt")).Length < 10000)
    End Sub

    <Fact>
    Public Sub Options_OkSavesTheEditedValueInTheProfile()
        ' Without config.ini the program runs on its Default profile.
        sb.Reg(settings & "Batch", "Default-AuxPhoneDirectory", phones)
        Start()
        Dim opts As Form = OpenOptions()
        App.OnUi(opts, Sub()
                           Assert.Equal("Trap Dump Options", opts.Text)
                           opts.Controls.OfType(Of TextBox)().Single(Function(t) CStr(t.Tag) = "TrapPort").Text = "7006"
                           opts.Controls.OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
                       End Sub)
        Assert.False(App.OnUi(opts, Function() opts.Visible))
        Dim name As String = Path.GetFileNameWithoutExtension(Application.ExecutablePath)
        Assert.Equal("Default", Interaction.GetSetting(name, "Batch", "LastProfile"))
        Assert.Equal("7006", Interaction.GetSetting(name, "Batch", "Default-TrapPort"))
        Assert.Contains("New Options -> ", LogText())
    End Sub

    <Fact>
    Public Sub Options_NewProfileIsTheOneSaved()
        Config()
        Start()
        Dim opts As Form = OpenOptions()
        ' New Profile asks for the name in an input box.
        App.OnUi(opts, Sub() opts.BeginInvoke(New Action(AddressOf opts.Controls.OfType(Of Button)().Single(Function(b) b.Text = "New Profile").PerformClick)))
        Dim ask As Form = Nothing
        Assert.True(App.WaitUntil(Function()
                                      ask = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot form AndAlso f IsNot opts AndAlso f.Visible)
                                      Return ask IsNot Nothing
                                  End Function, 10000))
        App.OnUi(ask, Sub()
                          ask.Controls.OfType(Of TextBox)().Single().Text = "Lab"
                          ask.Controls.OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
                      End Sub)
        Assert.True(App.WaitUntil(Function() LogText().Contains("Hit New Profile for Options=Trap Dump Options for Profile=Lab"), 10000), LogText())
        App.OnUi(opts, Sub()
                           For Each n As String In {"TrapPort", "TracePort", "CleanDaysinRear", "MaxCAPMB", "MaxTraceMB"}
                               opts.Controls.OfType(Of TextBox)().Single(Function(t) CStr(t.Tag) = n).Text = If(n = "TrapPort", "7006", "9")
                           Next
                           opts.Controls.OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
                       End Sub)
        Dim name As String = Path.GetFileNameWithoutExtension(Application.ExecutablePath)
        Assert.Equal({"Lab", "7006", "7005"}, {"LastProfile", "Lab-TrapPort", "Startup-TrapPort"}.Select(Function(k) Interaction.GetSetting(name, "Batch", k)))
    End Sub

End Class
