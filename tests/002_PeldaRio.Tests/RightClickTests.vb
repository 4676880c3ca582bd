Imports System.Reflection
Imports System.Windows.Forms
Imports PeldaRio

''' <summary>
''' The grids' right-click menu, built anew on each right click from the same items, and the log
''' list's menu, clicked with the mouse as a user does.
''' </summary>
Partial Public Class PeldaRioTests

    <Fact>
    Public Sub DeleteTab_WorksFromEveryRightClicksMenu()
        File.WriteAllText(Path.Combine(logs, "oscuc_node1.log"), "2024-03-05 10:00:00,100 ERROR [com.uc.Call] call setup failed on trunk 1" & vbLf)
        Start()
        App.OnUi(form, Sub() form.ProcessBatch(logs, Nothing, modData.FileType.Unknown, False))
        For Each title In {"Events", "AuxFilesExt"}
            ' A right click on a grid's first row, then a left click on Delete Tab in the menu shown.
            Dim g As DataGridView = Grid(title)
            App.OnUi(form, Sub()
                               modData.Tabs.SelectTab(title)
                               Dim r As Drawing.Rectangle = g.GetCellDisplayRectangle(1, 0, False)
                               form.DGV_MouseDown(g, New MouseEventArgs(MouseButtons.Right, 1, r.X + 3, r.Y + 3, 0))
                           End Sub)
            App.OnUi(form, Sub() App.MouseClick(CType(GetType(frmMain).GetProperty("mnuDeleteTab", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), ToolStripItem)))
            Assert.True(App.WaitUntil(Function() Not Tabs().Contains(title), 10000), title & " | " & String.Join("|", Tabs()))
        Next
    End Sub

    <Fact>
    Public Sub LogList_ALineAnItem_ItsMenuViewsAndAnalysesTheVisibleLog()
        File.WriteAllText(Path.Combine(logs, "oscuc_node1.log"), "2024-03-05 10:00:00,100 ERROR [com.uc.Call] call setup failed on trunk 1" & vbLf)
        Start()
        Dim list As ListBox = App.Control(Of ListBox)(form, "lstlog")
        Dim items = Function() App.OnUi(form, Function() list.Items.Cast(Of Object)().Select(Function(i) i.ToString).ToArray)
        Assert.True(App.WaitUntil(Function() items().Length > 0, 10000))
        Threading.Thread.Sleep(6000)
        Dim before As Integer = items().Length
        App.OnUi(form, Sub() form.ProcessBatch(logs, Nothing, modData.FileType.Unknown, False))
        Assert.True(App.WaitUntil(Function() items().Length > before, 10000))
        Assert.All(items(), Sub(i) Assert.DoesNotContain(vbLf, i))

        Dim menu As ContextMenuStrip = CType(GetType(frmMain).GetProperty("mnuRightClickLog", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), ContextMenuStrip)
        For Each item In {"View Visible Log", "Analyze Log"}
            App.OnUi(form, Sub() GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(list, {New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0)}))
            Assert.True(App.WaitUntil(Function() App.OnUi(form, Function() menu.Visible), 5000), item)
            App.OnUi(form, Sub() App.MouseClick(menu.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = item)))
        Next
        Assert.True(App.WaitUntil(Function() Calls().Contains("notepad " & Path.Combine(res, "log-" & modData.AppName & "-snap.txt")), 10000), Calls())
        Dim gaps As String = Path.Combine(res, "log-gaps" & modData.AppName & "-display.txt")
        Assert.True(App.WaitUntil(Function() Calls().Contains("notepad " & gaps), 10000), Calls())
        Assert.Matches("------------ ([5-9]|\d\d+)\.\d\d Seconds", File.ReadAllText(gaps))
    End Sub
End Class
