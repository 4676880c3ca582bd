Imports System.Reflection
Imports System.Windows.Forms
Imports PeldaRio

''' <summary>
''' The grids' right-click menu, built anew on each right click from the same items, clicked with
''' the mouse as a user does.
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
End Class
