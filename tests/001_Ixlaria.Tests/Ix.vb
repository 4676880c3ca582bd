Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' A sandbox for one run of Ixlaria: the results folder (AppPath) with its sites, the inputs made
''' for the run as the readers take them (captures, RTT traces, call records), and the window started
''' through the program's own entry point on that folder.
''' </summary>
Public Class Ix
    Implements IDisposable

    Public ReadOnly Sb As New Sandbox()
    ''' <summary>The results folder, as -path= gives it.</summary>
    Public ReadOnly Data As String
    ''' <summary>The File Agent's queue folder, under the registry's ConfigPath.</summary>
    Public ReadOnly Queue As String
    ''' <summary>A time of today some minutes back: the inputs' time stamps.</summary>
    Public Shared ReadOnly T0 As Date = Date.Today.AddSeconds(Math.Max(0, Math.Floor((Now - Date.Today).TotalSeconds) - 600))
    Public Form As Form
    Private Shared ReadOnly Devices() As Ixlaria.modData.DevType = Ixlaria.modData.DeviceList.ToArray()

    Public Sub New()
        ' Run in the test host, the program takes its own name, as run from Ixlaria.exe, and the
        ' module state a new process starts with: no sites (nor their Site Status grid), the device
        ' list, no time gap, no call record fields listed.
        Ixlaria.modData.AppName = "Ixlaria"
        Ixlaria.modData.Sites = New Ixlaria.clsSites()
        Ixlaria.modData.DeviceList = New List(Of Ixlaria.modData.DevType)(Devices)
        Ixlaria.modData.Opt_Time_Gap_MS = 0
        CType(GetType(Ixlaria.clsCDR).GetField("c_FieldstoCopy", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Collections.IList).Clear()
        Data = Sb.Folder("data")
        Queue = Sb.Folder("cfg", "Queue")
        Sb.Env("TEMP", Sb.Folder("tmp"))
        Sb.Env("STUB_CALLS", Path.Combine(Sb.Root, "calls.txt"))
        Sb.PrependPath()
        Sb.Reg("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "ConfigPath", Path.Combine(Sb.Root, "cfg"))
        App.Seen.Clear()
        App.Answer = DialogResult.OK
    End Sub

    ''' <summary>The calls the stand-ins (notepad, wireshark, java, xdg-open) recorded.</summary>
    Public ReadOnly Property Calls As String
        Get
            Dim f As String = Path.Combine(Sb.Root, "calls.txt")
            Return If(File.Exists(f), File.ReadAllText(f), "")
        End Get
    End Property

    ''' <summary>The database file of a site's device for today, as the program names it.</summary>
    Public Function Db(ByVal site As String, ByVal device As String) As String
        Return Path.Combine(Sb.Root, "db", site, site.ToLower & "_" & device & "_" & Format(T0, "yyyy_MM_dd") & ".db3")
    End Function

    ''' <summary>The rows a query gives on a database file, each as its values' text.</summary>
    Public Shared Function Query(ByVal db As String, ByVal sql As String) As List(Of String())
        Dim rows As New List(Of String())
        Using c As New System.Data.SQLite.SQLiteConnection("Data Source=" & db)
            c.Open()
            Using r = New System.Data.SQLite.SQLiteCommand(sql, c).ExecuteReader()
                While r.Read()
                    rows.Add(Enumerable.Range(0, r.FieldCount).Select(Function(i) r(i).ToString()).ToArray())
                End While
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>
    ''' A site folder under Data with its config.ini (the extra lines first, as the first of a key
    ''' counts; SQLite databases under the sandbox's db folder)
    ''' and its input folders, named in lower case as the File Agent moves them; returns the site's
    ''' data folder (DataDIR), which takes the RTT traces, with rg and cdr inside.
    ''' </summary>
    Public Function Site(ByVal name As String, ByVal legacy As Boolean, ByVal ParamArray extra() As String) As String
        Dim dir As String = Sb.Folder("in", name.ToLower)
        Sb.Folder("in", name.ToLower, "rg")
        Sb.Folder("in", name.ToLower, "cdr")
        Sb.WriteFile(Path.Combine("data", name, "config.ini"), String.Join(vbLf, extra.Concat({"DBName=" & name, "DBType=SQLite", "DataDIR=" & dir,
            "AuxRGDirectory=" & dir & "/rg", "CDRDirectory=" & dir & "/cdr", "DBConfigPath=" & Sb.Folder("db"), "CleanDaysinRear=10",
            "DaysinRear=10", "FilesEachCycle=200", "LegacyMode=" & If(legacy, "1", "0"), "MakeCapandEventFiles=1"})) & vbLf)
        Return dir
    End Function

    ''' <summary>Starts the window on Data with these arguments and waits for its first second.</summary>
    Public Function Start(ByVal ParamArray args() As String) As Form
        ' The window refuses to start beside another process of its name: here another test host.
        App.WaitUntil(Function() Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length = 1, 900000)
        Form = App.Start(GetType(Ixlaria.frmMain).Assembly, "frmMain", {"-path=" & Data}.Concat(args).ToArray())
        Assert.NotNull(Form)
        Return Form
    End Function

    ''' <summary>Clicks one of the window's menu items (or a grid menu item) on its thread.</summary>
    Public Sub Click(ByVal item As String)
        Dim p As PropertyInfo = Form.GetType().GetProperty(item, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
        Form.BeginInvoke(New Action(Sub() CType(p.GetValue(Form), ToolStripItem).PerformClick()))
    End Sub

    ''' <summary>Clicks a grid menu item with the mouse, on the menu that shows it, as a user does.</summary>
    Public Sub MouseClick(ByVal item As String)
        Form.BeginInvoke(New Action(Sub() App.MouseClick(CType(Form.GetType().GetProperty(item, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), ToolStripItem))))
    End Sub

    ''' <summary>The texts of the window's tabs.</summary>
    Public Function Tabs() As String()
        Return App.OnUi(Form, Function() App.Control(Of TabControl)(Form, "tabControl").TabPages.Cast(Of TabPage)().Select(Function(p) p.Text).ToArray())
    End Function

    ''' <summary>A mouse button pressed on a grid tab's cell (row -1: its header), as the window's grid handler takes it.</summary>
    Public Sub Mouse(ByVal tab As String, ByVal col As Integer, ByVal row As Integer, ByVal button As MouseButtons)
        Form.BeginInvoke(New Action(Sub()
                                        Dim tc As TabControl = App.Control(Of TabControl)(Form, "tabControl")
                                        tc.SelectedTab = tc.TabPages.Cast(Of TabPage)().First(Function(p) p.Text = tab)
                                        Dim dgv As DataGridView = CType(tc.SelectedTab.Tag, DataGridView)
                                        If row >= 0 Then dgv.ClearSelection() : dgv.Item(col, row).Selected = True
                                        Dim r As Drawing.Rectangle = dgv.GetCellDisplayRectangle(col, row, False)
                                        GetType(DataGridView).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dgv, {New MouseEventArgs(button, 1, r.X + 3, r.Y + 3, 0)})
                                    End Sub))
    End Sub

    ''' <summary>The grid of a tab, Nothing when there is no such tab.</summary>
    Public Function Grid(ByVal title As String) As DataGridView
        Return App.OnUi(Form, Function() App.Control(Of TabControl)(Form, "tabControl").TabPages.Cast(Of TabPage)().Where(Function(p) p.Text = title).Select(Function(p) CType(p.Tag, DataGridView)).FirstOrDefault())
    End Function

    ''' <summary>The program log as written so far.</summary>
    Public Function Log() As String
        Dim f As String = Path.Combine(Data, "Ixlaria.log")
        App.WaitUntil(Function() File.Exists(f), 5000)
        Return App.ReadShared(f)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Close(Form)
        Sb.Dispose()
    End Sub
End Class

''' <summary>
''' Answers the program's own dialogs in the order queued: Mono's open-file dialog (the folder,
''' then the names), an input box, or a form of the given caption whose buttons are pressed.
''' </summary>
Public Class Dialogs
    Private Shared ReadOnly Handlers As New Queue(Of Func(Of Form, Boolean))
    Private Shared watcher As Thread
    Private Const BF As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Public Shared Sub Files(ByVal ParamArray files() As String)
        Add(Function(f)
                If f.GetType().Name <> "DialogForm" Then Return False
                Dim owner As Object = f.GetType().GetField("owner", BF).GetValue(f)
                Dim name As ComboBox = CType(GetType(FileDialog).GetField("fileNameComboBox", BF).GetValue(owner), ComboBox)
                Dim open As Button = CType(GetType(FileDialog).GetField("openSaveButton", BF).GetValue(owner), Button)
                name.Text = Path.GetDirectoryName(files(0))
                open.PerformClick()
                name.Text = String.Join(" ", files.Select(Function(x) """" & Path.GetFileName(x) & """"))
                open.PerformClick()
                Return True
            End Function)
    End Sub

    Public Shared Sub Input(ByVal text As String)
        Press("", Sub(f) f.Controls.OfType(Of TextBox)().First().Text = text, "OK")
    End Sub

    ''' <summary>
    ''' For the next plain form whose caption starts with caption, or form of that type name: act
    ''' on it, then press the buttons.
    ''' </summary>
    Public Shared Sub Press(ByVal caption As String, ByVal act As Action(Of Form), ByVal ParamArray buttons() As String)
        Add(Function(f)
                If f.GetType().Name <> caption AndAlso (f.GetType() IsNot GetType(Form) OrElse Not f.Text.StartsWith(caption)) Then Return False
                If act IsNot Nothing Then act(f)
                For Each b As String In buttons
                    f.Controls.OfType(Of Button)().First(Function(x) x.Text = b).PerformClick()
                Next
                Return True
            End Function)
    End Sub

    Public Shared Sub Clear()
        SyncLock Handlers
            Handlers.Clear()
        End SyncLock
    End Sub

    Private Shared Sub Add(ByVal h As Func(Of Form, Boolean))
        SyncLock Handlers
            Handlers.Enqueue(h)
        End SyncLock
        If watcher IsNot Nothing Then Return
        watcher = New Thread(Sub()
                                 Do
                                     Thread.Sleep(300)
                                     Dim forms As List(Of Form)
                                     Try
                                         forms = Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible).ToList()
                                     Catch
                                         Continue Do
                                     End Try
                                     For Each f As Form In forms
                                         Dim handler As Func(Of Form, Boolean)
                                         SyncLock Handlers
                                             If Handlers.Count = 0 Then Exit For
                                             handler = Handlers.Peek()
                                         End SyncLock
                                         Dim done As Boolean = False
                                         Try
                                             f.Invoke(New Action(Sub() done = handler(f)))
                                         Catch
                                         End Try
                                         If done Then
                                             SyncLock Handlers
                                                 Handlers.Dequeue()
                                             End SyncLock
                                         End If
                                     Next
                                 Loop
                             End Sub)
        watcher.IsBackground = True
        watcher.Start()
    End Sub
End Class

''' <summary>
''' Inputs written as the program's readers take them: a libpcap capture (Ethernet, IPv4, UDP or
''' TCP) of SIP calls and a Q.931 call over TPKT, a binary RTT trace ("RttLx", layout a) of
''' OP_RTT SIP records, and a call record file (.bf) of comma lines behind an 8-line header.
''' </summary>
Public Module Inputs
    Public Function Sip(ByVal callId As String, ByVal a As String, ByVal b As String) As List(Of Tuple(Of Boolean, String))
        Dim msgs As New List(Of Tuple(Of Boolean, String))
        For Each m In {"INVITE 1", "100 Trying 1 INVITE", "180 Ringing 1 INVITE", "200 OK 1 INVITE", "ACK 1", "BYE 2", "200 OK 2 BYE"}
            Dim p() As String = m.Split(" "c)
            Dim req As Boolean = Not Char.IsDigit(p(0)(0))
            Dim cseq As String = If(req, p(1) & " " & p(0), p(p.Length - 2) & " " & p(p.Length - 1))
            Dim first As String = If(req, p(0) & " sip:3001@" & b & ":5060 SIP/2.0", "SIP/2.0 " & p(0) & " " & p(1))
            msgs.Add(Tuple.Create(req, first & vbCrLf & "Via: SIP/2.0/UDP " & a & ":5060;branch=z9hG4bK" & cseq.Replace(" ", "") & vbCrLf &
                     "From: <sip:2001@" & a & ">;tag=a1" & vbCrLf & "To: <sip:3001@" & b & ">" & If(p(0) = "INVITE", "", ";tag=b1") & vbCrLf &
                     "Call-ID: " & callId & vbCrLf & "CSeq: " & cseq & vbCrLf & "Contact: <sip:2001@" & a & ":5060>" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf))
        Next
        Return msgs
    End Function

    Public Function B(ByVal ParamArray values() As Integer) As Byte()
        Return values.Select(Function(v) CByte(v)).ToArray()
    End Function

    Public Function Frame(ByVal src As String, ByVal dst As String, ByVal port As Integer, ByVal payload() As Byte, ByVal tcp As Boolean) As Byte()
        Dim l4 As New List(Of Byte)(B(port >> 8, port And 255, port >> 8, port And 255))
        l4.AddRange(If(tcp, B(0, 0, 0, 1, 0, 0, 0, 0, &H50, &H18, &H20, 0, 0, 0, 0, 0), B((8 + payload.Length) >> 8, (8 + payload.Length) And 255, 0, 0)))
        Dim total As Integer = 20 + l4.Count + payload.Length
        Dim f As New List(Of Byte)(B(0, &H11, &H22, &H33, &H44, &H55, &H66, &H77, &H88, &H99, &HAA, &HBB, 8, 0, &H45, 0, total >> 8, total And 255, 0, 1, 0, 0, 64, If(tcp, 6, 17), 0, 0))
        f.AddRange(Net.IPAddress.Parse(src).GetAddressBytes())
        f.AddRange(Net.IPAddress.Parse(dst).GetAddressBytes())
        f.AddRange(l4)
        f.AddRange(payload)
        Return f.ToArray()
    End Function

    ''' <summary>A capture of one SIP call per call id (a frame a second from t), then, with q931, a Q.931 call.</summary>
    Public Sub Pcap(ByVal file As String, ByVal t As Date, ByVal callIds() As String, Optional ByVal q931 As Boolean = True)
        Dim recs As New List(Of Byte())
        For Each id In callIds
            For Each m In Sip(id, "10.1.1.10", "10.1.1.20")
                recs.Add(Frame(If(m.Item1, "10.1.1.10", "10.1.1.20"), If(m.Item1, "10.1.1.20", "10.1.1.10"), 5060, Encoding.ASCII.GetBytes(m.Item2), False))
            Next
        Next
        If q931 Then
            Dim setup() As Byte = B(5, 4, 3, &H80, &H90, &HA3, &H18, 3, &HA9, &H83, &H81, &H6C, 6, 0, &H80, 50, 48, 48, 49, &H70, 5, &H80, 51, 48, 48, 49)
            For Each m In {setup, B(2), B(7), B(&HF), B(&H45, 8, 2, &H80, &H90), B(&H4D), B(&H5A)}
                Dim fromA As Boolean = {5, &HF, &H45, &H5A}.Contains(m(0))
                Dim q As Byte() = B(8, 2, If(fromA, 0, &H80), &H11).Concat(m).ToArray()
                recs.Add(Frame(If(fromA, "10.2.2.1", "10.2.2.2"), If(fromA, "10.2.2.2", "10.2.2.1"), 1720, B(3, 0, 0, q.Length + 4).Concat(q).ToArray(), True))
            Next
        End If
        Pcap(file, t, recs)
    End Sub

    ''' <summary>A capture of these frames, a frame a second from t.</summary>
    Public Sub Pcap(ByVal file As String, ByVal t As Date, ByVal recs As List(Of Byte()))
        Using w As New BinaryWriter(IO.File.Create(file))
            w.Write(&HA1B2C3D4UI) : w.Write(2S) : w.Write(4S) : w.Write(0) : w.Write(0) : w.Write(65535) : w.Write(1)
            For i As Integer = 0 To recs.Count - 1
                w.Write(CInt((t.AddSeconds(i) - #1/1/1970#).TotalSeconds)) : w.Write(0) : w.Write(recs(i).Length) : w.Write(recs(i).Length) : w.Write(recs(i))
            Next
        End Using
    End Sub

    ''' <summary>A binary RTT trace of SIP calls, one after another, as OP_RTT records (SIP_In 7 / SIP_Out 8), a record a second from t.</summary>
    Public Sub Rtt(ByVal file As String, ByVal t As Date, ByVal ParamArray callIds() As String)
        Using w As New BinaryWriter(IO.File.Create(file))
            w.Write(Encoding.ASCII.GetBytes("RttLx" & New String(ChrW(0), 3) & "a" & New String(ChrW(0), 23)))
            Dim seq As Integer = 1
            For Each m In callIds.SelectMany(Function(id) Sip(id, "10.3.3.3", "8.0.0.0"))
                Dim user() As Byte = B(&HC4, &H13, 0, 0, 10, 3, 3, 3).Concat(Encoding.ASCII.GetBytes(m.Item2)).ToArray()
                Dim rec(((100 + user.Length + 3) \ 4) * 4 - 1) As Byte
                BitConverter.GetBytes(100 + user.Length).CopyTo(rec, 0)
                BitConverter.GetBytes(seq).CopyTo(rec, 4)
                Encoding.ASCII.GetBytes("OP_RTT_MSG").CopyTo(rec, 16)
                BitConverter.GetBytes(CInt((t.AddSeconds(seq) - #1/1/1970#).TotalSeconds)).CopyTo(rec, 48)
                BitConverter.GetBytes(CShort(If(m.Item1, 8, 7))).CopyTo(rec, 56)
                user.CopyTo(rec, 100)
                w.Write(rec)
                seq += 1
            Next
        End Using
    End Sub

    ''' <summary>Call records of the given record types (0 origination, 1 termination) at t, each 12.5 s long.</summary>
    Public Sub Cdr(ByVal file As String, ByVal t As Date, ByVal ParamArray types() As Integer)
        Dim ts = Function(s As Integer) t.AddSeconds(s).ToString("yyyy-MM-ddTHH:mm:ss") & ".0+0000"
        Dim lines As New List(Of String)(Enumerable.Repeat("HDR", 8))
        For i As Integer = 0 To types.Length - 1
            Dim f(129) As String
            f(0) = CStr(i + 1) : f(1) = CStr(types(i)) : f(2) = ts(0) : f(3) = "125" : f(5) = "rec" & i : f(10) = "3001" : f(11) = "2001"
            f(17) = "1" : f(18) = "16" : f(39) = "1" : f(40) = "2" : f(47) = ts(2) : f(48) = ts(14) : f(63) = "5" : f(100) = "3001"
            f(125) = "10.1.1.10" : f(126) = "10.1.1.20"
            lines.Add(String.Join(",", f))
        Next
        lines.AddRange({"TRL", "END"})
        IO.File.WriteAllLines(file, lines)
    End Sub
End Module
