' Wraps the form's TabControl so callers can find pages by title and reach the DataGridView kept
' in each page's Tag. Option Compare Text makes every title comparison case-insensitive. Titles
' may come from table names: underscores become spaces on lookup, and spaces become underscores
' when the selected title is reported back. The selection helpers feed status text, refreshes and
' clipboard copies, and DataTabletoNewTab builds a new page that copies another grid's column
' layout.
Option Compare Text
Imports System.Windows.Forms
Imports Ixlaria.modData


Partial Public Class clsTabs
    Private c_Tabc As TabControl
    Private c_Parent As Form
    ''' <summary>
    ''' Only ever reset to 0 by ClearTabs; Count returns it.
    ''' </summary>
    Private c_Count As Integer = 0

    Sub New(ByVal Tabc As TabControl, ByVal Parent As Form)
        Tabs = Me
        c_Tabc = Tabc
        c_Parent = Parent
        ClearTabs(True)
    End Sub

    Public Function Count() As Integer
        Return c_Count
    End Function

    ''' <summary>
    ''' Removes every page except the one titled "Site Status". A failure is logged together with
    ''' the current page count.
    ''' </summary>
    Public Sub ClearTabs(ByVal AllTab As Boolean)
        Try
            c_Count = 0
            If c_Tabc.TabCount = 0 Then
                Exit Sub
            End If
            If c_Tabc.TabPages Is Nothing Then
                Exit Sub
            End If
            If c_Tabc.TabPages.Count = 0 Then
                Exit Sub
            End If
            ' Iterates over an array copy so that removing pages does not change the collection
            ' being enumerated.
            For Each TB As TabPage In c_Tabc.TabPages.Cast(Of TabPage).ToArray
                If TB.Text <> "Site Status" Then
                    c_Tabc.TabPages.Remove(TB)
                End If
            Next
        Catch ex As Exception
            Log("Error -- ClearTabs " + CStr(c_Tabc.TabCount()))
        End Try

    End Sub

    Public Sub SelectTab(ByVal tbl As dbTable)
        SelectTab(tbl.ToString())
    End Sub

    Public Sub SelectTab(ByVal Title As String)
        ' Matches names such as Trace_ID against the page title "Trace ID".
        Title = Title.Replace("_", " ")
        For Each TB As TabPage In c_Tabc.TabPages
            If TB.Text = Title Then
                c_Tabc.SelectedTab = TB
                Exit Sub
            End If
        Next
    End Sub

    Public Function SelectedDGV() As DataGridView
        ' With no page selected, SelectedIndex is -1, so Nothing is returned before indexing.
        If c_Tabc.SelectedIndex < 0 Then
            Return Nothing
        End If
        If TypeOf (c_Tabc.Controls(c_Tabc.SelectedIndex).Tag) Is DataGridView Then
            Return c_Tabc.Controls(c_Tabc.SelectedIndex).Tag
        End If

        Return Nothing
    End Function

    Public Function GetDgv(ByVal tbl As dbTable) As DataGridView
        Return GetDgv(tbl.ToString())
    End Function

    Public Function GetDgv(ByVal Title As String) As DataGridView
        Title = Title.Replace("_", " ")
        For Each TB As TabPage In c_Tabc.TabPages
            If TB.Text = Title Then
                If TypeOf (TB.Tag) Is DataGridView Then
                    Return TB.Tag
                End If
            End If
        Next
        Return Nothing
    End Function

    Public Function SelectedTab() As String
        If TypeOf (c_Tabc.Controls(c_Tabc.SelectedIndex).Tag) Is DataGridView Then
            ' Turns the title back into its underscore form, for example "Trace ID" becomes
            ' "Trace_ID".
            Return Replace(c_Tabc.TabPages(c_Tabc.SelectedIndex).Text, " ", "_")
        End If

        Return ""
    End Function

    Public Sub DeleteTab(ByVal Title As String)
        Title = Title.Replace("_", " ")
        For Each TB As TabPage In c_Tabc.TabPages
            If TB.Text = Title Then
                c_Tabc.TabPages.Remove(TB)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Always reports that no key was handled.
    ''' </summary>
    Public Function KeyStroke(ByVal e As Keys) As Boolean
        Return False
    End Function

    Public Function SelectionChanged() As String
        If SelectedDGV() Is Nothing Then
            Return ""
        End If

        ' The result looks like "Trace_ID Count=12", the title followed by the grid's row count.
        Dim SelectTitle As String = SelectedTab() + " Count=" + CStr(SelectedDGV().Rows.Count())
        lg.LogDebug("Clicked on " + SelectTitle)
        Return SelectTitle
    End Function

    Public Shared Sub CopytoClipBoard(ByVal DGV As DataGridView)
        If DGV Is Nothing Then
            MsgBox("Function can not be done on selected Tab", MsgBoxStyle.Information)
            Exit Sub
        End If

        Dim Cnt As Integer = DGV.GetCellCount(DataGridViewElementStates.Selected)
        If Cnt > 0 Then
            Try
                Dim dataO As DataObject = DGV.GetClipboardContent()

                Dim s As String = dataO.GetText()
                ' For several cells whose text starts with a tab, the leading tab of each line is
                ' dropped: "\t1\t2\r\n\t3" becomes "1\t2\r\n3".
                If Cnt <> 1 Then
                    If Mid(s, 1, 1) = vbTab Then
                        s = Mid(Replace(s, vbCrLf & vbTab, vbCrLf), 2)
                    End If
                End If

                ' The sum of the copied text is logged and shown in the status bar before the text
                ' goes to the clipboard.
                Dim Sum As Double = SumUP(s)

                Log("Clipboard Sum=" + CStr(Sum) + " Cnt=" + CStr(Cnt))
                UpdateMainStatus("Sum=" + CStr(Sum), True)
                Clipboard.SetText(s)
            Catch ex As Exception
                Log("CopySelectedTab", ex, "")
            End Try
        End If
    End Sub

    Public Delegate Function SetupTab_in(ByVal Title As String) As DataGridView
    ''' <summary>
    ''' SetupTab supplies the grid for a page named TaskName, and dt is then bound to it with
    ''' OrigDGV's column layout.
    ''' </summary>
    Public Sub DataTabletoNewTab(ByVal TaskName As String, ByVal dt As DataView, ByVal OrigDGV As DataGridView)
        Dim NewDGV As DataGridView = SetupTab(TaskName)
        InitDGVfromDGV(NewDGV, dt, OrigDGV)
    End Sub

    Public Sub InitDGVfromDGV(ByVal NewDGV As DataGridView, ByVal DT As DataView, ByVal OrigDGV As DataGridView)
        With NewDGV
            .ReadOnly = True
            .DataSource = DT
            .AllowUserToAddRows = False
            .MultiSelect = True

            ' Columns are matched by position, so OrigDGV needs at least as many columns as the
            ' new grid.
            For I = 0 To .Columns.Count - 1
                .Columns(I).Visible = OrigDGV.Columns(I).Visible
                .Columns(I).Width = OrigDGV.Columns(I).Width
                .Columns(I).AutoSizeMode = OrigDGV.Columns(I).AutoSizeMode
                .Columns(I).FillWeight = OrigDGV.Columns(I).FillWeight
                .Columns(I).DefaultCellStyle = OrigDGV.Columns(I).DefaultCellStyle
            Next
        End With

    End Sub

    Public Sub Timer(ByVal Cnt As Long)
        ' Only the selected page's grid is redrawn; Cnt is not used.
        Dim DGV As DataGridView = SelectedDGV()
        If DGV IsNot Nothing Then
            DGV.Refresh()
        End If
    End Sub


End Class
