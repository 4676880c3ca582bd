Imports System.Data.SQLite
Imports System.Windows.Forms
Imports PeldaRio

''' <summary>
''' 002_PeldaRio through its own start (frmMain), in this process unless a test runs the program
''' itself; the files dialogs are skipped by calling ProcessBatch, which the Open menus call with
''' the chosen files.
''' </summary>
Public Class PeldaRioTests
    Implements IDisposable

    Private ReadOnly sb As New Sandbox()
    Private ReadOnly res As String
    Private ReadOnly logs As String
    Private form As frmMain

    Public Sub New()
        res = sb.Folder("results")
        logs = sb.Folder("logs")
        sb.PrependPath()
        sb.Env("STUB_CALLS", Path.Combine(sb.Root, "calls.txt"))
        Setting("Options", "Path", res)
        Setting("Master", "Default-MasterDir", "")
        Setting("Master", "Default-TextEditor", Path.Combine(Sandbox.StubsBin, "notepad"))
        ' What a new process holds: the program's state lives in modules.
        modData.MasterMode = modData.ProgramMode.UserMode
        modData.DeviceList = New List(Of modData.DevType) From {modData.DevType.OSUC, modData.DevType.HMS, modData.DevType.XPR}
        modData.Sites = New clsSites
        App.Seen.Clear()
        App.Answer = DialogResult.Yes
    End Sub

    ''' <summary>
    ''' A setting of the program (VB SaveSetting), written through to the registry file: Mono reads a
    ''' key again from its file when no handle holds it, and loses values not written out yet.
    ''' </summary>
    Private Sub Setting(ByVal section As String, ByVal key As String, ByVal value As String)
        sb.Reg("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & modData.AppName & "\" & section, key, value)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If form IsNot Nothing AndAlso Not form.IsDisposed Then
            App.OnUi(form, Sub() modData.Sites.StopAllSites())
            App.Close(form)
        End If
        sb.Dispose()
    End Sub

    Private Function Start(ByVal ParamArray args() As String) As frmMain
        modData.DataTables = Nothing
        form = CType(App.Start(GetType(frmMain).Assembly, "frmMain", args), frmMain)
        ' Mono shows the window before Load ends; Load defines the database tables last.
        Assert.True(App.WaitUntil(Function() modData.DataTables IsNot Nothing AndAlso modData.DataTables.GetIndexName("SIPWarningResponse") <> "", 30000))
        Return form
    End Function

    ''' <summary>A UC server log: four ERROR and four WARN lines (events) and an INFO line, a minute apart.</summary>
    Private Shared Function UcLog(ByVal day As Date) As String
        Dim s As New Text.StringBuilder
        For i As Integer = 0 To 3
            s.Append(Format(day.AddMinutes(i), "yyyy-MM-dd HH:mm:ss") & ",100 ERROR [com.uc.Call] call setup failed on trunk " & i & vbLf)
            s.Append(Format(day.AddMinutes(i), "yyyy-MM-dd HH:mm:ss") & ",200 WARN  [com.uc.Disk] disk nearly full on node " & i & vbLf)
        Next
        s.Append(Format(day.AddMinutes(5), "yyyy-MM-dd HH:mm:ss") & ",300 INFO  [com.uc.Main] heartbeat line without an event" & vbLf)
        Return s.ToString
    End Function

    Private Sub WriteGz(ByVal name As String, ByVal text As String)
        Using fs As FileStream = File.Create(Path.Combine(logs, name)), gz As New IO.Compression.GZipStream(fs, IO.Compression.CompressionMode.Compress)
            Dim b() As Byte = System.Text.Encoding.ASCII.GetBytes(text)
            gz.Write(b, 0, b.Length)
        End Using
    End Sub

    ''' <summary>Two UC logs (one .gz) and the program's own log kind, IXLARIA.</summary>
    Private Sub WriteLogs()
        File.WriteAllText(Path.Combine(logs, "oscuc_node1.log"), UcLog(#3/5/2024 10:00:00 AM#))
        WriteGz("osuc_node2.log.gz", UcLog(#3/6/2024 11:00:00 AM#))
        File.WriteAllText(Path.Combine(logs, "ixlaria_run.txt"),
            "03-05 10:00:00-01 -- Setup for OSUC" & vbLf &
            "03-05 10:00:05-01 -- Processed a.log with 100 bytes in 1.5 seconds" & vbLf &
            "03-05 10:00:12-01 -- Complete Batch for H8K with 5 events in 12 seconds" & vbLf)
    End Sub

    Private Function Grid(ByVal title As String) As DataGridView
        Return App.OnUi(form, Function() modData.Tabs.GetDgv(title))
    End Function

    Private Function Column(ByVal g As DataGridView, ByVal name As String) As String()
        Return App.OnUi(form, Function() g.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells(name).FormattedValue.ToString).ToArray)
    End Function

    Private Function Tabs() As String()
        Return App.OnUi(form, Function() App.Control(Of TabControl)(form, "tabControl").TabPages.Cast(Of TabPage)().Select(Function(p) p.Text).ToArray)
    End Function

    Private Shared Function FindItem(ByVal items As ToolStripItemCollection, ByVal name As String) As ToolStripMenuItem
        For Each m As ToolStripMenuItem In items.OfType(Of ToolStripMenuItem)()
            If m.Name = name Then Return m
            Dim sub1 As ToolStripMenuItem = FindItem(m.DropDownItems, name)
            If sub1 IsNot Nothing Then Return sub1
        Next
        Return Nothing
    End Function

    Private Sub ClickMenu(ByVal name As String)
        App.OnUi(form, Sub() FindItem(form.Controls.OfType(Of MenuStrip)().First().Items, name).PerformClick())
    End Sub

    ''' <summary>Clicks an item of the grid's right-click menu, as the program builds it.</summary>
    Private Sub RowMenu(ByVal g As DataGridView, ByVal text As String)
        App.OnUi(form, Sub() form.SetupRightClick(g).Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = text).PerformClick())
    End Sub

    ''' <summary>Runs an action that opens a dialog of the given type, works the dialog, and waits for the action.</summary>
    Private Sub WithDialog(ByVal act As Action, ByVal dialogType As String, ByVal work As Action(Of Form))
        Dim done As New Threading.ManualResetEvent(False)
        form.BeginInvoke(New Action(Sub()
                                        Try
                                            act()
                                        Finally
                                            done.Set()
                                        End Try
                                    End Sub))
        Dim d As Form = Nothing
        Assert.True(App.WaitUntil(Function()
                                      d = App.FindForm(dialogType)
                                      Return d IsNot Nothing AndAlso d.Visible
                                  End Function, 20000), dialogType & " did not open")
        App.OnUi(d, Sub() work(d))
        Assert.True(done.WaitOne(60000))
    End Sub

    ''' <summary>The dialog's btnOK, or for the options dialogs (plain forms) its OK button.</summary>
    Private Shared Sub ClickOK(ByVal d As Form)
        Dim b As Button = d.Controls.Find("btnOK", True).OfType(Of Button)().FirstOrDefault()
        If b Is Nothing Then b = d.Controls.OfType(Of Button)().First(Function(x) x.Text = "OK")
        b.PerformClick()
    End Sub

    ''' <summary>A right click on a column's header, and one of its values picked in the filter dialog.</summary>
    Private Sub HeaderFilter(ByVal g As DataGridView, ByVal column As String, ByVal value As String)
        Dim x As Integer = App.OnUi(form, Function() g.GetColumnDisplayRectangle(g.Columns(column).Index, False).X + 5)
        Dim y As Integer = App.OnUi(form, Function() g.ColumnHeadersHeight \ 2)
        WithDialog(Sub() form.DGV_MouseDown(g, New MouseEventArgs(MouseButtons.Right, 1, x, y, 0)), "frmFilterList",
                   Sub(d)
                       Dim values As DataGridView = CType(d.Controls.Find("dgv_filter", True)(0), DataGridView)
                       values.ClearSelection()
                       values.Rows.Cast(Of DataGridViewRow)().First(Function(r) r.Cells(0).Value.ToString = value).Cells(0).Selected = True
                       ClickOK(d)
                   End Sub)
    End Sub

    Private Function Calls() As String
        Dim f As String = Path.Combine(sb.Root, "calls.txt")
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

    <Fact>
    Public Sub OpenLogDirectory_ReadsBothKindsAndGzIntoTabsTreeAndCsv()
        WriteLogs()
        File.WriteAllText(Path.Combine(logs, "trace.cap"), "not a log")
        Start()
        App.OnUi(form, Sub() form.ProcessBatch(logs, Nothing, modData.FileType.Unknown, False))

        Dim events As DataGridView = Grid("Events")
        Dim types As String() = Column(events, "FileType")
        Assert.Equal(16, types.Count(Function(t) t = "Symphonia_V6"))
        Assert.Equal(2, types.Count(Function(t) t = "IXLARIA"))
        ' The .gz log is read whole: its day is there.
        Assert.Equal(8, Column(events, "EventDate").Count(Function(d) d.StartsWith("03-06-24")))
        Assert.Equal({"ixlaria_run.txt", "oscuc_node1.log", "osuc_node2.log.gz"}, Column(Grid("AuxFilesExt"), "File").OrderBy(Function(x) x).ToArray)
        Dim tree As TreeView = App.Control(Of TreeView)(form, "tvSelector")
        Dim kinds As String() = App.OnUi(form, Function() tree.Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = "File Types").Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray)
        Assert.Equal({"IXLARIA", "Symphonia_V6"}, kinds)
        Dim days As String() = App.OnUi(form, Function() tree.Nodes.Cast(Of TreeNode)().Take(2).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)()).Select(Function(n) n.Text).ToArray)
        Assert.Contains("03/05/2024", days)
        Assert.StartsWith("Count,Total Duration,SQL Query", File.ReadAllText(Path.Combine(res, "sql.csv")))
    End Sub

    <Fact>
    Public Sub OpenLogDirectory_GenericLog_EachLineOfARulesFileConditionIsAnEvent()
        File.WriteAllText(Path.Combine(res, "EventConditions.ini"), "Description=Logins" & vbLf & "FileMask=client" & vbLf & "QuickContains=login accepted" & vbLf & "Event=UserLogin" & vbLf)
        File.WriteAllText(Path.Combine(logs, "client__node1.log"), "2024-03-05 10:00:00.100 INFO user1 login accepted" & vbLf & "2024-03-05 10:00:01.200 INFO user2 login accepted" & vbLf)
        Start()
        App.OnUi(form, Sub() form.ProcessBatch(logs, Nothing, modData.FileType.Unknown, False))

        Assert.Equal({"UserLogin", "UserLogin"}, Column(Grid("Events"), "Event"))
    End Sub

    <Fact>
    Public Sub RestrictedOpen_KeepsOnlyTheChosenDays()
        File.WriteAllText(Path.Combine(logs, "oscuc_node1.log"), UcLog(#3/5/2024 10:00:00 AM#))
        File.WriteAllText(Path.Combine(logs, "oscuc_node3.log"), UcLog(#3/7/2024 10:00:00 AM#))
        WriteGz("osuc_node2.log.gz", UcLog(#3/6/2024 11:00:00 AM#))
        Setting("FileRestrictions", "StartDate", #3/5/2024#.ToString)
        Setting("FileRestrictions", "EndDate", #3/5/2024 11:00:00 PM#.ToString)
        Setting("FileRestrictions", "ShowAllDates", "False")
        Start()
        WithDialog(Sub() form.ProcessBatch(logs, Nothing, modData.FileType.Unknown, True), "tnStartDate", Sub(d) ClickOK(d))

        Dim days As String() = Column(Grid("Events"), "EventDate")
        Assert.Equal(8, days.Length)
        Assert.All(days, Sub(d) Assert.StartsWith("03-05-24", d))
        ' The file outside the range is skipped, the .gz one is read and its lines dropped.
        Assert.Equal({"oscuc_node1.log", "osuc_node2.log.gz"}, Column(Grid("AuxFilesExt"), "File").OrderBy(Function(x) x).ToArray)
    End Sub

    <Fact>
    Public Sub SaveTabs_CloseFiles_RestoreTabs_BringBackRowsAndFiles()
        WriteLogs()
        Start()
        App.OnUi(form, Sub() form.ProcessBatch(logs, Nothing, modData.FileType.Unknown, False))
        ' A second open in the session: its files are numbered on.
        App.OnUi(form, Sub() form.ProcessBatch(logs, Nothing, modData.FileType.Unknown, False))
        Dim before As String() = Column(Grid("Events"), "Information")

        ClickMenu("mnuSaveCurrentTabs")
        ClickMenu("mnuCloseFiles")
        Assert.Empty(Tabs())
        ClickMenu("mnuRestoreTabs")

        Assert.Equal({"AuxFilesExt", "Events"}, Tabs().OrderBy(Function(x) x).ToArray)
        Assert.Equal(before.OrderBy(Function(x) x), Column(Grid("Events"), "Information").OrderBy(Function(x) x))
        ' The restored rows still lead to their files.
        Dim events As DataGridView = Grid("Events")
        App.OnUi(form, Sub()
                           modData.Tabs.SelectTab("Events")
                           Dim row As DataGridViewRow = events.Rows.Cast(Of DataGridViewRow)().First(Function(r) r.Cells("FileType").Value.ToString = "IXLARIA")
                           events.ClearSelection()
                           row.Cells(0).Selected = True
                       End Sub)
        RowMenu(events, "View File")
        Assert.True(App.WaitUntil(Function() Calls().Contains("notepad " & Path.Combine(logs, "ixlaria_run.txt")), 10000), String.Join("|", App.Seen))
    End Sub

    <Fact>
    Public Sub GridMenus_HeaderFilterMakesATab_DatToolGetsTheRowsFiles()
        WriteLogs()
        Dim tool As String = sb.WriteFile("dat.jar", "jar")
        Setting("Master", "Default-DatTool", tool)
        ' The machine's java would run the tool: a recorder takes its place.
        File.WriteAllText(sb.WriteFile("bin/java", ""), "#!/bin/sh" & vbLf & "echo ""java $*"" >> """ & Path.Combine(sb.Root, "calls.txt") & """" & vbLf)
        Process.Start("chmod", "+x """ & Path.Combine(sb.Root, "bin/java") & """").WaitForExit()
        sb.PrependPath(Path.Combine(sb.Root, "bin"))
        Start()
        App.OnUi(form, Sub() form.ProcessBatch(logs, Nothing, modData.FileType.Unknown, False))
        Dim events As DataGridView = Grid("Events")
        App.OnUi(form, Sub() modData.Tabs.SelectTab("Events"))

        HeaderFilter(events, "FileType", "IXLARIA")
        Assert.Equal({"IXLARIA", "IXLARIA"}, Column(Grid("IXLARIA"), "FileType"))

        App.OnUi(form, Sub()
                           modData.Tabs.SelectTab("Events")
                           events.ClearSelection()
                           For Each r As DataGridViewRow In events.Rows
                               If r.Cells("FileType").Value.ToString = "Symphonia_V6" Then r.Cells(0).Selected = True
                           Next
                       End Sub)
        RowMenu(events, "Run Dat Tool on Selected File")
        Assert.True(App.WaitUntil(Function() Calls().Contains("java"), 10000))
        Dim line As String = Calls().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).First(Function(l) l.StartsWith("java"))
        Assert.StartsWith("java -jar " & tool & " ", line)
        Assert.Equal({Path.Combine(logs, "oscuc_node1.log"), Path.Combine(logs, "osuc_node2.log.gz")}, line.Split(" "c).Skip(3).OrderBy(Function(f) f).ToArray)
        ' The main window takes input again after the dialog (Mono).
        Assert.True(App.OnUi(form, Function() form.Enabled))
    End Sub

    <Fact>
    Public Sub EditOptions_MasterDirBecomesTheResultsFolder()
        WriteLogs()
        Dim other As String = sb.Folder("other")
        Start()
        WithDialog(Sub() ClickMenu("mnuEditOptions"), "Form",
                   Sub(d)
                       d.Controls.OfType(Of TextBox)().First(Function(t) CStr(t.Tag) = "MasterDir").Text = other & "/"
                       ClickOK(d)
                   End Sub)
        Assert.Equal(other & "/", modData.AppPath)
        App.OnUi(form, Sub() form.ProcessBatch(logs, Nothing, modData.FileType.Unknown, False))
        Assert.True(File.Exists(Path.Combine(other, "sql.csv")))
        Assert.True(App.OnUi(form, Function() form.Enabled))
    End Sub

    <Fact>
    Public Sub FileKind_ComesFromTheName()
        Dim kinds As New Dictionary(Of String, modData.FileType) From {
            {"oscuc_20240305.log", modData.FileType.Symphonia_V6}, {"xpr_mail.log", modData.FileType.Xpressions},
            {"node_rtpdump.txt", modData.FileType.RTPDumpLog}, {"core.pstack", modData.FileType.PStack},
            {"a__b.log", modData.FileType.WebClient}, {"symphonia.log", modData.FileType.Symphonia},
            {"log_1.txt", modData.FileType.IXLARIA}, {"host_nmon.csv", modData.FileType.NMON},
            {"oscuc_x.trc", modData.FileType.Unknown}, {"registry.dat", modData.FileType.Unknown}}
        For Each k In kinds
            Dim f As String = sb.WriteFile(Path.Combine("kinds", k.Key), "x")
            Assert.True(k.Value = New clsFile_UC(f, Nothing).FileType, k.Key)
        Next
    End Sub

    ''' <summary>A site as the program reads it: the folder Results/&lt;name&gt; holding config.ini.</summary>
    Private Function Site(ByVal name As String, ByVal db As String, ByVal extra As String) As String
        Dim incoming As String = sb.Folder("incoming")
        sb.WriteFile("results/" & name & "/config.ini",
            db & vbLf & "DBName=" & name & vbLf & "DataDir=" & sb.Folder("data") & vbLf & "OSUCDirectory=" & incoming & vbLf &
            "LegacyMode=1" & vbLf & "DBPartition=0" & vbLf & "FilesEachCycle=200" & vbLf & "DaysinRear=10" & vbLf &
            "MinNumberofFiles=1" & vbLf & extra)
        sb.Reg("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "ConfigPath", sb.Folder("cfg"))
        sb.Folder("cfg", "Queue")
        File.WriteAllText(Path.Combine(incoming, "oscuc_node1.log"), UcLog(Today.AddHours(1)))
        Return incoming
    End Function

    ''' <summary>Runs the program with -auto until its site has done a batch, then stops it with the Shutdown file.</summary>
    Private Function RunAuto() As String
        Dim log As String = Path.Combine(res, "PeldaRio.log")
        Dim shutdown As String = Path.Combine(res, "Shutdown-PeldaRio.txt")
        Dim stopper As New Threading.Thread(Sub()
                                                App.WaitUntil(Function() File.Exists(log) AndAlso File.ReadAllText(log).Contains("Complete Site Batches"), 60000)
                                                File.WriteAllText(shutdown, "")
                                            End Sub)
        stopper.Start()
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PeldaRio.exe")
        Dim r = App.Run(exe, "-auto -path=" & res & " -device=osuc", sb.Root, 90000)
        stopper.Join()
        Assert.Equal(0, r.Item1)
        Assert.False(File.Exists(shutdown), "the Shutdown file is deleted on closing")
        Return File.ReadAllText(log)
    End Function

    Private Sub AssertSiteBatch(ByVal name As String, ByVal incoming As String, ByVal log As String)
        Dim moved As String = Path.Combine(sb.Root, "data", Format(Today, "yyyy_MM_dd"), "OSUC", "oscuc_node1.log")
        Assert.True(File.Exists(moved), log)
        Assert.Empty(Directory.GetFiles(incoming))
        Assert.True(File.Exists(Path.Combine(Path.GetDirectoryName(moved), "PeldaRio_msg.cap")))
        Dim queued As String() = Directory.GetFiles(Path.Combine(sb.Root, "cfg", "Queue"), "FileAgent_" & name & "_OSUC_processed_*.fa").
            Select(Function(f) File.ReadAllLines(f)).FirstOrDefault(Function(t) t.Contains("oscuc_node1.log".GetHashCode.ToString))
        Assert.NotNull(queued)
    End Sub

    <Fact>
    Public Sub SqliteSite_AutoFromTheCommandLine_MovesProcessesQueuesAndStopsOnShutdownFile()
        Dim incoming As String = Site("site1", "DBType=SQLite" & vbLf & "DBConfigPath=" & sb.Folder("db"), "")
        Dim log As String = RunAuto()
        AssertSiteBatch("site1", incoming, log)
        Using c As New SQLiteConnection("Data Source=" & Path.Combine(sb.Root, "db", "site1", "site1.db3"))
            c.Open()
            Assert.Equal(8L, CLng(New SQLiteCommand("select count(*) from Events", c).ExecuteScalar()))
            Assert.Equal(1L, CLng(New SQLiteCommand("select count(*) from AuxFiles where File like '%oscuc_node1.log'", c).ExecuteScalar()))
        End Using
    End Sub

    <Fact>
    Public Sub MySqlSite_AutoFromTheCommandLine_CreatesTheTablesAndFillsThem()
        ' MariaDB on 127.0.0.1 (tests/start-servers.sh); a database of its own for each run.
        Dim name As String = "site" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim incoming As String = Site(name, "DBType=MYSQL" & vbLf & "IP=127.0.0.1" & vbLf & "UserName=root" & vbLf & "Password=", "")
        Dim log As String = RunAuto()
        Using c As New MySql.Data.MySqlClient.MySqlConnection("server=127.0.0.1;user=root;password=;database=" & name)
            c.Open()
            Try
                AssertSiteBatch(name, incoming, log)
                Assert.Equal(8L, CLng(New MySql.Data.MySqlClient.MySqlCommand("select count(*) from Events", c).ExecuteScalar()))
                Assert.Equal(1L, CLng(New MySql.Data.MySqlClient.MySqlCommand("select count(*) from AuxFiles", c).ExecuteScalar()))
            Finally
                Call New MySql.Data.MySqlClient.MySqlCommand("drop database " & name, c).ExecuteNonQuery()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DoDailyCleanup_DeletesDayFoldersPastCleanDaysInRear()
        Site("site1", "DBType=SQLite" & vbLf & "DBConfigPath=" & sb.Folder("db"), "CleanDaysinRear=3")
        Dim old As String = sb.Folder("data", "2020_01_01")
        Dim recent As String = sb.Folder("data", Format(Today.AddDays(-1), "yyyy_MM_dd"))
        Start("-auto", "-device=osuc")
        Assert.True(App.WaitUntil(Function() modData.Sites.GetSitesNames().Length = 1, 10000))
        ClickMenu("mnuDoDailyCleanup")
        Assert.True(App.WaitUntil(Function() Not Directory.Exists(old), 60000))
        Assert.True(Directory.Exists(recent))
    End Sub

End Class
