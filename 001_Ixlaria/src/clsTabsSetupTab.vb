Option Compare Text
''' <summary>
''' The other half of clsTabs: the grid tabs themselves (as 002's, without the tool tips that this
''' part's window has no handler for).
''' </summary>
Partial Public Class clsTabs
    ''' <summary>
    ''' The grid of the tab titled Title (underscores shown as spaces), made when missing: a new
    ''' page whose Tag is its DataGridView, named Title, with the main window's grid handlers.
    ''' Callers on other threads are passed to the window's thread.
    ''' </summary>
    Public Function SetupTab(ByVal Title As String) As DataGridView
        If c_Tabc.InvokeRequired Then
            Return CType(c_Tabc.Invoke(New SetupTab_in(AddressOf SetupTab), Title), DataGridView)
        End If
        Dim DGV As DataGridView = GetDgv(Title)
        If DGV IsNot Nothing Then Return DGV

        DGV = New DataGridView
        DGV.Name = Title
        DGV.Dock = DockStyle.Fill
        Dim Page As New TabPage(Title.Replace("_", " "))
        Page.Name = Title
        Page.Tag = DGV
        Page.Controls.Add(DGV)
        c_Tabc.TabPages.Add(Page)

        Dim Main As frmMain = DirectCast(c_Parent, frmMain)
        AddHandler DGV.MouseDown, AddressOf Main.DGV_MouseDown
        AddHandler DGV.KeyPress, AddressOf Main.DGV_KeyPress
        c_Count += 1
        Return DGV
    End Function
End Class
