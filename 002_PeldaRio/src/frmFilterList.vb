' Builds a pick list of the distinct trimmed values in one column of a caller-supplied grid, with
' how often each occurs, and turns the user's selection into a row-filter expression. The caller
' sets DGV_Source and ColumnNumber before the form loads. Load fills c_dt through AddItem, and the
' optional text expressions narrow that list through MakeFilter and GenerateFilter. OK runs
' GetRowsByFilter, which fills Filter, Filters and FilterValues for the caller to read. Option
' Compare Text makes the = and Select Case string tests here case-insensitive, but List.IndexOf in
' AddItem still compares case-sensitively.
Option Compare Text

Imports System.Text

Public Class frmFilterList
    Public DGV_Source As DataGridView
    Public ColumnNumber As Integer 'index of this column on source DGV
    Public Filter As String 'filters to be applied to first column
    Public FirstColumnName As String = "" 'name of first column
    ''' <summary>
    ''' Kept in step with Filters: entry i is the selected value whose expression is Filters entry
    ''' i. GetRowsByFilter appends to both lists on every call.
    ''' </summary>
    Public FilterValues As New List(Of String) 'array of filternames
    Public Filters As New List(Of String) 'array of filters

    Dim c_ColumnName As String 'name of the column this form was opened on
    Dim c_UseLike As Boolean 'Use Like SQL statement in Filter
    ''' <summary>
    ''' Index i here matches c_dt.Rows(i), because AddItem appends to both together and Load clears
    ''' both.
    ''' </summary>
    Dim c_All_Items As New List(Of String) 'List of all Items
    ''' <summary>
    ''' Column 0 holds the value and column 1 its count, as AddItem writes them; MakeFilter filters
    ''' on the column named Value.
    ''' </summary>
    Dim c_dt As DataTable = DataTables.InitDT("FilterList", "Value,S,40|Count,I") 'Data table that contains the unique values and counts
    Dim c_dv As DataView 'current dataview
    Dim c_Alt_ColumnName As String 'name of the second column
    ''' <summary>
    ''' These texts must match the Case labels in GenerateExp, or GenerateExp logs the type and
    ''' returns an empty expression.
    ''' </summary>
    Dim c_ComparisonTypes() As String = New String() {"Contains", "Equals", "Not Equal", "Begins with", "Ends with", "Does Not Contain"}

    Private Sub frmFilter_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            With dgv_filter
                Me.Filter = ""
                .DataSource = c_dt
                .AllowUserToAddRows = False
                .Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill 'do this before filling it for some reason otherwise its buggy
                .Columns(0).FillWeight = 90
                .Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill 'do this before filling it for some reason otherwise its buggy
                .Columns(1).FillWeight = 10

                .MultiSelect = True

                'Other comparison type combo boxes
                c_All_Items.Clear()
                ArtoCmb(c_ComparisonTypes, cmbExpA)
                ArtoCmb(c_ComparisonTypes, cmbExpB)

                ArtoCmb(ParmstoAr("Or", "And"), cmbOperator)

                ' Restores what SaveFormParms stored when a resize ended.
                RestoreFormParms(Me, "")

                'Set variables
                c_ColumnName = DGV_Source.Columns(ColumnNumber).Name
                Dim ColumnType As Type = DGV_Source.Columns(ColumnNumber).ValueType
                ' String columns are matched with like patterns and any other type with =; see
                ' GetRowsByFilter.
                If ColumnType Is GetType(String) Then
                    c_UseLike = True
                Else
                    c_UseLike = False
                End If

                Me.Text = "Set Filter for " & c_ColumnName
                lblTop.Text = "Select items you want to see filtered."

                'now read from source DatagridView
                Dim SecondRows As New List(Of Integer)
                cbAllDNs.Visible = False 'hide DNs checkbox
                btnRestore.Visible = False
                c_Alt_ColumnName = ""

                c_dt.Rows.Clear()

                .Columns(0).HeaderCell.SortGlyphDirection = SortOrder.Ascending
                .Sort(.Columns(0), System.ComponentModel.ListSortDirection.Ascending)

                Dim i As Integer
                Dim items() As String

                Select Case c_ColumnName
                    Case "Messages"
                        For i = 0 To DGV_Source.Rows.Count - 1
                            ' A cell such as "a, b" yields "a" and "b", because AddItem trims each
                            ' piece.
                            items = DGV_Source.Item(ColumnNumber, i).Value.ToString.Split(","c)
                            For Each s As String In items
                                AddItem(s)
                            Next
                        Next
                        c_UseLike = True

                    Case "DN A", "DN B", "Calling", "Called", "DNA", "DNB"
                        'Counts items in Both DN A and DN B
                        cbAllDNs.Checked = True 'reset checkbox
                        cbAllDNs.Visible = True 'show DNs checkbox

                        ' If the paired column name is not in DGV_Source, Columns returns Nothing
                        ' and .Index throws; the Catch then logs the error and closes the form.
                        Dim AltColumnNumber As Integer = -1
                        If c_ColumnName = "DN A" Then AltColumnNumber = DGV_Source.Columns("DN B").Index
                        If c_ColumnName = "DNB" Then AltColumnNumber = DGV_Source.Columns("DNA").Index
                        If c_ColumnName = "DNA" Then AltColumnNumber = DGV_Source.Columns("DNB").Index
                        If c_ColumnName = "DN B" Then AltColumnNumber = DGV_Source.Columns("DN A").Index
                        If c_ColumnName = "Calling" Then AltColumnNumber = DGV_Source.Columns("Called").Index
                        If c_ColumnName = "Called" Then AltColumnNumber = DGV_Source.Columns("Calling").Index

                        c_Alt_ColumnName = DGV_Source.Columns(AltColumnNumber).Name

                        ' Both columns feed the same counts, so a number seen once in DN A and
                        ' once in DN B is listed once with count 2.
                        For i = 0 To DGV_Source.Rows.Count - 1
                            ' A cell holding DBNull gives an empty string, which AddItem skips; a
                            ' cell whose Value is Nothing throws and lands in the Catch.
                            AddItem(DGV_Source.Item(ColumnNumber, i).Value.ToString)
                        Next

                        For i = 0 To DGV_Source.Rows.Count - 1
                            AddItem(DGV_Source.Item(AltColumnNumber, i).Value.ToString)
                        Next

                    Case Else
                        For i = 0 To DGV_Source.Rows.Count - 1
                            AddItem(DGV_Source.Item(ColumnNumber, i).Value.ToString)
                        Next
                End Select

                SetDisp(c_dt)
                Me.Show()
            End With 'dgv_filter
        Catch ex As Exception
            Log("Load Filter Form", ex, "Error Loading Form")
            Me.Close()
        End Try
    End Sub

    Private Sub AddItem(ByVal s As String)
        s = s.Trim
        If s.Length = 0 Then Exit Sub
        ' The position found in c_All_Items is the row index in c_dt. Sorting the grid sorts the
        ' table's view, not its Rows collection, so the two lists stay aligned.
        Dim index As Integer = c_All_Items.IndexOf(s)
        If index < 0 Then
            'not found so add it to the all items List
            c_All_Items.Add(s) 'add item to the allitems list
            c_dt.Rows.Add(New Object() {s, 1}) 'add the item to the list of unique items along with the count
        Else
            'found so increment the count by 1
            c_dt.Rows(index).Item(1) = CInt(c_dt.Rows(index).Item(1)) + 1
        End If
    End Sub

    Private Sub GetRowsByFilter()
        'create a filter based on the selected values in dgv_filter
        Dim x As DataGridViewRow
        Dim Values As New List(Of String)
        For Each x In dgv_filter.Rows
            ' Collects values from selected cells in the grid's current order and filtering, so
            ' only rows shown and selected count.
            If x.Cells(0).Selected Then
                Values.Add(x.Cells(0).Value.ToString)
            End If
        Next

        Filter = ""
        FirstColumnName = c_ColumnName

        Try
            'Get matching rows from source DGV and save the filter
            Dim val As String
            If c_UseLike Then

                For Each val In Values
                    ' [ ] * % in the value are bracketed, so the like pattern takes them as themselves.
                    Dim Pat As String = RegularExpressions.Regex.Replace(Replace(val, "'", "''"), "[\[\]*%]", "[$0]")
                    Dim Exp As String = "[" & c_ColumnName & "] like '*" & Pat & "*'"
                    Filters.Add(Exp)
                    FilterValues.Add(val)
                    Filter &= Exp & " or "
                    ' When the DN checkbox is ticked, each value also matches the paired column,
                    ' e.g. [DN A] like '*123*' or [DN B] like '*123*'. Filters holds only the
                    ' first-column expression.
                    If c_Alt_ColumnName <> "" And cbAllDNs.Checked Then
                        Filter &= "[" & c_Alt_ColumnName & "] like '*" & Pat & "*' or "
                    End If
                Next
                Filter = RemoveLast(Filter, 4)

            Else

                For Each val In Values
                    Dim Exp As String = "[" & c_ColumnName & "] = '" & Replace(val, "'", "''") & "'"
                    Filters.Add(Exp)
                    FilterValues.Add(val)
                    Filter &= Exp & " or "
                    If c_Alt_ColumnName <> "" And cbAllDNs.Checked Then
                        Filter &= "[" & c_Alt_ColumnName & "] = '" & Replace(val, "'", "''") & "' or "
                    End If
                Next
                Filter = RemoveLast(Filter, 3)

            End If

        Catch ex As Exception
            Log("GetRowsbyFilter Filter=" & Filter, ex, "")
            Filter = ""
        End Try

    End Sub


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Filter = ""
        Me.Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        GetRowsByFilter()
        ' Empty when nothing was selected; answering No keeps the dialog open so the user can pick
        ' again.
        If Me.Filter = "" Then
            If MsgBox("No items Selected - Are you sure you want to exit", MsgBoxStyle.YesNo, "No items Selected") = MsgBoxResult.No Then Exit Sub
        End If
        ' Hides rather than closes so the caller can still read Filter, Filters and FilterValues.
        ' The DialogResult hides the dialog and ends it, after which Mono enables the main window.
        Me.DialogResult = DialogResult.OK

    End Sub

    Public Sub MakeFilter()
        Dim fltrstr As String = GenerateFilter("Value")
        Log("Filter=" & fltrstr)
        Try
            ' Filters the unique-value table, not the source grid, using the Value column and the
            ' two expression boxes.
            c_dv = New DataView(c_dt)
            ' A malformed expression throws here; the Catch logs it and the grid keeps its current
            ' source.
            c_dv.RowFilter = fltrstr
            lg.LogDebug("Applied Filter Found " & CStr(c_dv.Count) & " with Filter=" & fltrstr)
            ' On zero matches the grid keeps whatever it was showing, which may be an earlier
            ' filtered view.
            If c_dv.Count > 0 Then
                ' Resets the Select All caption because rebinding drops the selection; the count
                ' it writes is then replaced by the view's count.
                SetDisp(c_dt)
                dgv_filter.DataSource = c_dv
                lblCount.Text = c_dv.Count & " unique items"
            Else
                MsgBox("Nothing to Display with given filter." & vbNewLine & "All items will be displayed.", MsgBoxStyle.OkOnly, "Try Again")
                Exit Sub
            End If
        Catch ex As Exception
            Log("Invalid Filter=" & fltrstr, ex, "")
            Exit Sub
        End Try
    End Sub
    Public Function GenerateFilter(ByVal ColName As String) As String
        Dim x As String = GenerateExp(ColName, txtExpA.Text, cmbExpA.Text)
        Dim y As String = GenerateExp(ColName, txtExpB.Text, cmbExpB.Text)

        ' Example: A is Contains abc and B is empty, giving [Value]  like '*abc*'. If only B is
        ' filled, the result is empty and the view shows every row.
        If y = "" Then Return x
        If x = "" Then Return ""
        ' Any operator text other than Or, compared case-insensitively, joins with and.
        If cmbOperator.Text = "Or" Then
            Return x & " or " & y
        Else
            Return x & " and " & y
        End If
    End Function

    Public Function GenerateExp(ByVal ColName As String, ByVal Value As String, ByVal type As String) As String
        Dim exp As String = "[" & ColName & "] "
        If Value = "" Then Return ""
        Value = Replace(Value, "'", "''")
        ' Only like patterns get * and % bracketed; Equals and Not Equal use the value as typed,
        ' apart from doubled quotes. Example: 50% with Begins with gives [Value]  like '50[%]*'.
        Dim s_Value As String = Replace(Value, "*", "[*]")
        s_Value = Replace(s_Value, "%", "[%]")
        Select Case type
            Case "Contains"
                Return exp & " like '*" & s_Value & "*'"
            Case "Equals"
                Return exp & " = '" & Value & "'"
            Case "Not Equal"
                Return exp & " <> '" & Value & "'"
            Case "Begins with"
                Return exp & " like '" & s_Value & "*'"
            Case "Ends with"
                Return exp & " like '*" & s_Value & "'"
            Case "Does Not Contain"
                Return exp & " not like '*" & s_Value & "*'"
        End Select

        Log("GenerateExp invalid type=" & type)
        Return ""
    End Function


    Private Sub lstData_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Keeps the button caption in step with the selection, so the next click on it clears.
        If e.KeyCode = Keys.A Then
            SelectAll(dgv_filter, True)
            btnSelectAll.Text = "Clear All"
        End If
        If e.KeyCode = Keys.C Then
            Dim sb As New StringBuilder
            For Each row As DataRow In dgv_filter.SelectedRows
                sb.AppendLine(row.Item(0).ToString)
            Next
            'add to clipboard
            Clipboard.SetText(sb.ToString)
            Log("Copied " & dgv_filter.SelectedRows.Count & " selected items to the clipboard")
        End If
    End Sub

    Private Sub cbAllDNs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbAllDNs.Click
        ' The box is only shown for the paired DN, Calling and Called columns.
        If cbAllDNs.Visible = False Then Exit Sub
        SetDisp(c_dt)
        MakeFilter()
    End Sub

    Private Sub btnSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectAll.Click

        With btnSelectAll
            If .Text = "Select All" Then
                .Text = "Clear All"
                SelectAll(dgv_filter, True)
            Else
                .Text = "Select All"
                SelectAll(dgv_filter, False)
            End If
        End With
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        ' Lets the user return to the full list after narrowing it.
        btnRestore.Visible = True
        MakeFilter()
    End Sub

    Private Sub btnRestore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRestore.Click
        ' Rebinds the full table; the filtered view made by MakeFilter is no longer shown.
        dgv_filter.DataSource = c_dt
        lblCount.Text = c_dt.Rows.Count & " unique items"
        btnRestore.Visible = False
    End Sub

    Public Sub SetDisp(ByVal dt As DataTable)
        ' Counts every row of the table passed in, whatever view the grid is bound to.
        lblCount.Text = dt.Rows.Count & " unique items"
        btnSelectAll.Text = "Select All"
    End Sub

    Private Sub frmFilterList_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        ' Saved here so that RestoreFormParms in Load can bring it back the next time.
        SaveFormParms(Me, "")
    End Sub
End Class
