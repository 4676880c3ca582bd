Imports System.Reflection
Imports System.Windows.Forms
Imports PeldaRio

''' <summary>
''' The grids' right-click menu, built anew on each right click from the same items, clicked with
''' the mouse as a user does.
''' </summary>
Public Class RightClickTests
    Implements IDisposable

    Private Const BF As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    Private ReadOnly sb As New Sandbox()
    Private form As frmMain

    Public Sub New()
        sb.PrependPath()
        sb.Reg("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & modData.AppName & "\Options", "Path", sb.Folder("results"))
        sb.Reg("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & modData.AppName & "\Master", "Default-MasterDir", "")
        modData.MasterMode = modData.ProgramMode.UserMode
        modData.DeviceList = New List(Of modData.DevType) From {modData.DevType.OSUC, modData.DevType.HMS, modData.DevType.XPR}
        modData.Sites = New clsSites
        modData.DataTables = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Close(form)
        sb.Dispose()
    End Sub

    Private Function Tabs() As TabControl
        Return App.Control(Of TabControl)(form, "tabControl")
    End Function

    <Fact>
    Public Sub DeleteTab_WorksFromEveryRightClicksMenu()
        Dim logs As String = sb.Folder("logs")
        File.WriteAllText(Path.Combine(logs, "oscuc_node1.log"), "2024-03-05 10:00:00,100 ERROR [com.uc.Call] call setup failed on trunk 1" & vbLf)
        form = CType(App.Start(GetType(frmMain).Assembly, "frmMain"), frmMain)
        Assert.True(App.WaitUntil(Function() modData.DataTables IsNot Nothing AndAlso modData.DataTables.GetIndexName("SIPWarningResponse") <> "", 30000))
        App.OnUi(form, Sub() form.ProcessBatch(logs, Nothing, modData.FileType.Unknown, False))
        For Each title In {"Events", "AuxFilesExt"}
            ' A right click on a grid's first row, then a left click on Delete Tab in the menu shown.
            App.OnUi(form, Sub()
                               Tabs().SelectedTab = Tabs().TabPages.Cast(Of TabPage)().First(Function(p) p.Text = title)
                               Dim g As DataGridView = modData.Tabs.GetDgv(title)
                               Dim r As Drawing.Rectangle = g.GetCellDisplayRectangle(1, 0, False)
                               GetType(DataGridView).GetMethod("OnMouseDown", BF).Invoke(g, {New MouseEventArgs(MouseButtons.Right, 1, r.X + 3, r.Y + 3, 0)})
                           End Sub)
            App.OnUi(form, Sub()
                               Dim it As ToolStripItem = CType(GetType(frmMain).GetProperty("mnuDeleteTab", BF).GetValue(form), ToolStripItem)
                               For Each m In {"OnMouseMove", "OnMouseDown", "OnMouseUp"}
                                   GetType(Control).GetMethod(m, BF).Invoke(it.Owner, {New MouseEventArgs(If(m = "OnMouseMove", MouseButtons.None, MouseButtons.Left), 1, it.Bounds.X + 5, it.Bounds.Y + 5, 0)})
                               Next
                           End Sub)
            Dim titles = Function() App.OnUi(form, Function() Tabs().TabPages.Cast(Of TabPage)().Select(Function(p) p.Text).ToArray)
            Assert.True(App.WaitUntil(Function() Not titles().Contains(title), 10000), title & " | " & String.Join("|", titles()))
        Next
    End Sub
End Class
