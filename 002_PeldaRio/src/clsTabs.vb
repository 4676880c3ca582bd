' Wraps a TabControl whose pages hold a DataGridView in their Tag, finding pages by their text and
' returning the page's grid. Callers pass titles with underscores where page text has spaces, so
' each lookup swaps them, and SelectedTab swaps them back. Option Compare Text makes every title
' match with = case-insensitive. Pages are always removed through LeavePage, so focus moves off a
' page before it goes.
Option Compare Text

Imports System.Threading

Partial Public Class clsTabs
    Private c_Tabc As TabControl
    Private c_Parent As Form
    Private c_Count As Integer = 0
    Public Sub New(ByVal Tabc As TabControl, ByVal Parent As Form)
        ' Stores this instance in Tabs before the first clear runs.
        Tabs = Me
        c_Tabc = Tabc
        c_Parent = Parent
        ClearTabs(True)
    End Sub
    Public Function Count() As Integer
        Return c_Count
    End Function
    Public Sub ClearTabs(ByVal AllTab As Boolean)
        Try
            c_Count = 0
            If c_Tabc.TabCount = 0 Then Return
            If c_Tabc.TabPages Is Nothing Then Return
            If c_Tabc.TabPages.Count = 0 Then Return
            ' Loops over a snapshot array, because removing pages from TabPages while enumerating
            ' it directly would break the loop.
            For Each TabI As TabPage In c_Tabc.TabPages.Cast(Of TabPage).ToArray
                ' The "Site Status" page is kept, whatever its case, and every other page is
                ' removed.
                If Not TabI.Text = "Site Status" Then
                    LeavePage(TabI)
                    c_Tabc.TabPages.Remove(TabI)
                End If
            Next
        Catch ex As Exception
            Log("Error -- ClearTabs " & c_Tabc.TabCount)
        End Try
    End Sub
    Public Sub SelectTab(ByVal tbl As dbTable)
        SelectTab(tbl.ToString)
    End Sub
    ''' <summary>
    ''' "Call_Log" matches a page titled "Call Log", and the first match becomes the selected page.
    ''' </summary>
    Public Function SelectTab(ByVal Title As String) As TabPage ' Return Null or Tab
        Title = Title.Replace("_", " ")
        For Each pp As TabPage In c_Tabc.TabPages
            If pp.Text = Title Then
                c_Tabc.SelectedTab = pp
                Return pp
            End If
        Next
        Return Nothing
    End Function
    Public Function SelectedDGV() As DataGridView
        If c_Tabc.SelectedIndex < 0 Then Return Nothing
        ' Tab pages are the TabControl's child controls, so Controls and TabPages share the same
        ' index. A grid is returned only when the selected page tags one.
        If TypeOf c_Tabc.Controls(c_Tabc.SelectedIndex).Tag Is DataGridView Then
            Dim title = frmMain.tabControl.SelectedTab.Text
            Return GetDgv(title)
        Else
            Return Nothing
        End If
    End Function
    Public Function GetDgv(ByVal tbl As dbTable) As DataGridView
        Return GetDgv(tbl.ToString)
    End Function
    Public Function GetDgv(ByVal Title As String) As DataGridView ' Return Null or Tab
        Title = Title.Replace("_", " ")
        For Each pp As TabPage In c_Tabc.TabPages
            If pp.Text = Title Then
                ' A page with the right title but a different Tag is passed over, and the search
                ' goes on.
                If (TypeOf pp.Tag Is DataGridView) Then
                    Return pp.Tag
                End If
            End If
        Next
        Return Nothing
    End Function
    Public Function SelectedTab() As String
        If c_Tabc.SelectedIndex < 0 Then Return ""
        If TypeOf c_Tabc.Controls(c_Tabc.SelectedIndex).Tag Is DataGridView Then
            Dim I As Integer = c_Tabc.SelectedIndex
            ' Reverses the lookup mapping, so a page titled "Call Log" returns "Call_Log".
            Return Replace(c_Tabc.TabPages(I).Text, " ", "_")
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Mono: a page removed while it holds the active control leaves the TabControl on a page that
    ''' is gone, so the TabControl is made the active control first.
    ''' </summary>
    Private Sub LeavePage(ByVal Page As TabPage)
        Dim cc As IContainerControl = c_Tabc.GetContainerControl()
        If cc IsNot Nothing AndAlso cc.ActiveControl IsNot Nothing AndAlso Page.Contains(cc.ActiveControl) Then cc.ActivateControl(c_Tabc)
    End Sub
    Public Sub DeleteTab(ByVal Title As String)
        Title = Title.Replace("_", " ")
        Dim TabI As TabPage
        ' Removes every page with the title, not just the first, and iterates over a snapshot for
        ' the same reason as ClearTabs.
        For Each TabI In c_Tabc.TabPages.Cast(Of TabPage).ToArray
            If TabI.Text = Title Then
                LeavePage(TabI)
                c_Tabc.TabPages.Remove(TabI)
            End If
        Next
    End Sub
    Public Function KeyStroke(e As Keys) As Boolean
        Return False
    End Function
    Public Function SelectionChanged() As String
        Dim s As DataGridView = SelectedDGV()
        If s Is Nothing Then Return ""
        ' Produces text such as "Call_Log Count=12". The empty string means no grid page is
        ' selected.
        Dim m = SelectedTab() & " Count=" & SelectedDGV.Rows.Count
        lg.LogDebug("Clicked on " & m)
        Return m
    End Function

    Public Shared Sub CopytoClipBoard(ByVal DGV As DataGridView)
        If DGV Is Nothing Then
            MsgBox("Function can not be done on selected Tab", MsgBoxStyle.Information)
            Return
        End If
        ' Does nothing when no cells are selected.
        Dim iSelectedCount As Integer = DGV.GetCellCount(DataGridViewElementStates.Selected)
        If iSelectedCount > 0 Then
            Try
                Dim oClipboardContent As DataObject = DGV.GetClipboardContent()
                Dim S = oClipboardContent.GetText()
                ' When several cells are selected and the text starts with a tab, the leading tab
                ' is dropped from each row. "\t1\t2\r\n\t3" becomes "1\t2\r\n3". Only the summed
                ' text changes, and the clipboard gets the original content.
                If iSelectedCount <> 1 Then
                    If Mid(S, 1, 1) = vbTab Then
                        S = Mid(Replace(S, vbCrLf & vbTab, vbCrLf), 2)
                    End If
                End If
                ' The cleaned text goes to SumUP, and its result is logged and shown as "Sum=" in
                ' the main status.
                Dim s2 = SumUP(S)
                Log("Clipboard Sum=" & s2 & " Cnt=" & iSelectedCount)
                UpdateMainStatus("Sum=" & s2, True)
                Clipboard.SetDataObject(oClipboardContent)
            Catch ex As Exception
                Log("CopySelectedTab", ex, "")
            End Try
        End If
    End Sub
    Public Delegate Function SetupTab_in(ByVal Title As String) As DataGridView ' Return Null or Tab
    ''' <summary>
    ''' SetupTab supplies the grid for TaskName, which then takes the data view and the original
    ''' grid's layout.
    ''' </summary>
    Public Sub DataTabletoNewTab(ByVal TaskName As String, ByVal dt As DataView, ByVal OrigDGV As DataGridView)
        Dim NewDGV As DataGridView = SetupTab(TaskName)
        InitDGVfromDGV(NewDGV, dt, OrigDGV)
    End Sub
    Public Sub InitDGVfromDGV(ByVal NewDGV As DataGridView, ByVal DT As DataView, ByVal OrigDGV As DataGridView)
        Dim DGV As DataGridView = NewDGV
        Log("InitDGVfromDGV NewDGV=" & DGV.Name & " OrigDGV=" & OrigDGV.Name)
        DGV.ReadOnly = True
        ' Binding the view first creates the columns that the count check below compares.
        DGV.DataSource = DT
        ' When the counts differ, the grid keeps the data and ReadOnly but none of the original
        ' layout or Tag.
        If OrigDGV.ColumnCount <> DGV.ColumnCount Then
            Log("Error -- Orig and New Column Counts do not match orig=" & OrigDGV.ColumnCount & " new=" & DGV.ColumnCount)
            Return
        End If
        DGV.AllowUserToAddRows = False
        DGV.MultiSelect = True
        DGV.Tag = OrigDGV.Tag
        ' Copies by index, so this assumes both grids have their columns in the same order.
        For i As Integer = 0 To DGV.Columns.Count - 1
            DGV.Columns(i).Visible = OrigDGV.Columns(i).Visible
            DGV.Columns(i).Width = OrigDGV.Columns(i).Width
            DGV.Columns(i).AutoSizeMode = OrigDGV.Columns(i).AutoSizeMode
            DGV.Columns(i).FillWeight = OrigDGV.Columns(i).FillWeight
            DGV.Columns(i).DefaultCellStyle = OrigDGV.Columns(i).DefaultCellStyle
        Next
        ' With Opt_AutoSize_Rows set, cell text wraps and rows grow to fit all cells.
        If (Opt_AutoSize_Rows) Then DGV.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        If (Opt_AutoSize_Rows) Then DGV.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        DGV = Nothing
    End Sub
    Public Sub Timer(Cnt As Long)
        Dim DGV = SelectedDGV
        ' Repaints only the selected grid on each tick.
        If DGV IsNot Nothing Then DGV.Refresh()
    End Sub
    Public Function GetDGVs() As List(Of DataGridView)
        Dim A = New List(Of DataGridView)
        For Each CC As TabPage In c_Tabc.TabPages
            ' Requires the exact DataGridView type, so subclasses are left out, unlike the TypeOf
            ' checks above.
            If CC.Tag.GetType Is GetType(DataGridView) Then
                A.Add(CC.Tag)
            End If
        Next
        Return A
    End Function
End Class
