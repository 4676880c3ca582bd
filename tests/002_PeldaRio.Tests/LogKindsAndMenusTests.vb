Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports PeldaRio

''' <summary>Nmon with other logs, skunk logs, Rapid Stat texts, the site menu, filters with brackets.</summary>
Partial Public Class PeldaRioTests

    <Fact>
    Public Sub NmonOpenedWithAnotherLog_GraphsItsProcesses()
        File.WriteAllText(Path.Combine(logs, "oscuc_node1.log"), UcLog(#3/5/2024 10:00:00 AM#))
        File.WriteAllText(Path.Combine(logs, "host_nmon.csv"),
            "ZZZZ,T0001,10:00:00,05-MAR-2024" & vbLf &
            "UARG,T0001,1234,java,/opt/symphonia-daemon-current/bin/java" & vbLf &
            "TOP,1234,T0001,5.50,4.00,1.50,20480,10240" & vbLf &
            "ZZZZ,T0002,10:01:00,05-MAR-2024" & vbLf &
            "TOP,1234,T0002,7.25,5.00,2.25,20480,10300" & vbLf)
        Start()
        App.OnUi(form, Sub() form.ProcessBatch(logs, Nothing, modData.FileType.Unknown, False))

        Assert.Contains("CPU1234", Tabs())
        Assert.Contains("MEM1234", Tabs())
    End Sub

    <Fact>
    Public Sub RestrictedOpen_SkunkLogsFiles_ReadsTheLogAsSkunk()
        File.WriteAllText(Path.Combine(logs, "node1.log.1"),
            "10:00:00,100 [main] {BTS: NONE} ERROR  trunk 7 lost" & vbLf &
            "10:00:01,200 [main] {BTS: NONE} INFO  heartbeat" & vbLf &
            "10:00:02,300 [main] {BTS: OFF} WARN  trunk 7 slow" & vbLf)
        Start()
        WithDialog(Sub() form.ProcessBatch(logs, Nothing, modData.FileType.Unknown, True), "tnStartDate",
                   Sub(d)
                       CType(d.Controls.Find("cmbFileType", True)(0), ComboBox).SelectedIndex = 2
                       ClickOK(d)
                   End Sub)

        Assert.Contains("Events", Tabs())
        Dim events As DataGridView = Grid("Events")
        Assert.Equal({"ERROR", "WARN"}, Column(events, "Event"))
        Assert.Equal({"BTS: NONE", "BTS: OFF"}, Column(events, "UserType"))
        Assert.Equal({"trunk 7 lost", "trunk 7 slow"}, Column(events, "Information"))
    End Sub

    <Fact>
    Public Sub RapidStatReport_EventKeepsItsText()
        File.WriteAllText(Path.Combine(logs, "rapid_node1.txt"),
            "-----------------------------" & vbLf & "Tue Mar 05 10:00:00 CET 2024" & vbLf &
            "WARNING: disk /var usage at 91 percent" & vbLf)
        Start()
        App.OnUi(form, Sub() form.ProcessBatch(logs, Nothing, modData.FileType.Unknown, False))

        Assert.Equal({"WARNING: disk /var usage at 91 percent"}, Column(Grid("Rapid Stat"), "Information"))
    End Sub

    <Fact>
    Public Sub SiteStatusMenu_ViewsAndAnalysesTheClickedSitesLog()
        Site("site1", "DBType=SQLite" & vbLf & "DBConfigPath=" & sb.Folder("db"), "")
        Site("site2", "DBType=SQLite" & vbLf & "DBConfigPath=" & sb.Folder("db"), "")
        Dim log As String = sb.WriteFile("results/site2/" & modData.AppName & ".log",
            "03-05 10:00:00.0001 -- Startup" & vbCrLf & "03-05 10:00:01.0001 Error -- disk full" & vbCrLf)
        Start()
        Assert.True(App.WaitUntil(Function() modData.Sites.GetSitesNames().Length = 2, 10000))
        Dim status As DataGridView = Grid("Site Status")
        App.OnUi(form, Sub() modData.Tabs.SelectTab("Site Status"))
        Dim r As Rectangle = App.OnUi(form, Function() status.GetCellDisplayRectangle(0,
            status.Rows.Cast(Of DataGridViewRow)().First(Function(x) x.Cells(0).Value.ToString = "site2").Index, False))
        Dim menu As ContextMenuStrip = CType(GetType(frmMain).GetProperty("mnuRightClickSiteLog", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), ContextMenuStrip)
        App.OnUi(form, Sub() form.DGV_MouseDown(status, New MouseEventArgs(MouseButtons.Left, 1, r.X + 5, r.Y + 5, 0)))

        App.OnUi(form, Sub() menu.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "View Site Log").PerformClick())
        Assert.True(App.WaitUntil(Function() Calls().Contains("notepad " & log), 10000), Calls())
        App.OnUi(form, Sub() menu.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Analyze Log").PerformClick())
        Dim snap As String = Path.Combine(res, "site2", "log-" & modData.AppName & "-snap.txt")
        Assert.True(App.WaitUntil(Function() Calls().Contains("notepad " & snap), 10000), Calls())
        Assert.Contains("Error -- disk full", File.ReadAllText(snap))
    End Sub

    <Fact>
    Public Sub HeaderFilter_ValueWithBrackets_MakesItsTab()
        File.WriteAllText(Path.Combine(logs, "oscuc_node1.log"), UcLog(#3/5/2024 10:00:00 AM#))
        Start()
        App.OnUi(form, Sub() form.ProcessBatch(logs, Nothing, modData.FileType.Unknown, False))
        Dim events As DataGridView = Grid("Events")
        App.OnUi(form, Sub()
                           modData.Tabs.SelectTab("Events")
                           events.FirstDisplayedScrollingColumnIndex = events.Columns("UserData").Index
                       End Sub)
        HeaderFilter(events, "UserData", "[com.uc.Call]")
        Assert.Contains("[com.uc.Call]", Tabs())
        Assert.Equal(4, Column(Grid("[com.uc.Call]"), "UserData").Count(Function(u) u = "[com.uc.Call]"))
    End Sub

End Class
