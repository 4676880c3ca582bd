''' <summary>
''' Shows the progress of a long job in the main form's status strip. The constructor binds to
''' frmMain's bar and label and stores the total, each Intermediate overload turns a count into a
''' whole percentage of that total for the bar, and Finished writes a closing message and resets the
''' bar to zero. c_ItemCount carries over between calls, so the no-argument and string-only
''' overloads step it by one while the other two overwrite or ignore it.
''' </summary>
Public Class clsStatusDisplay
    Private c_TotalItems As Long
    Private c_ItemCount As Integer
    Private c_Bar As ToolStripProgressBar
    Private c_Status As ToolStripStatusLabel
    Public Property Visible() As Boolean
        Get
            Return c_Bar.Visible
        End Get
        Set(ByVal value As Boolean)
            c_Bar.Visible = value
            c_Status.Visible = value
        End Set
    End Property
    Public Sub New(ByVal MaxItems As Long)
        ' Every instance binds to the same frmMain controls, so two live instances would write to
        ' one bar and label.
        Setup(frmMain.pbProgress, frmMain.tslblStatus, MaxItems)
    End Sub
    Private Sub Setup(ByVal Bar As ToolStripProgressBar, ByVal Status As ToolStripStatusLabel, ByVal MaxItems As Long)
        c_Bar = Bar
        c_Status = Status
        c_TotalItems = MaxItems
        c_Status.Text = "  Will Process " & MaxItems & " items"
        c_Bar.Value = 0
        frmMain.Refresh()
        c_ItemCount = 0
    End Sub
    Public Sub Intermediate()
        Try
            c_ItemCount += 1
            UpdateMainStatus("  Items=" & c_ItemCount & " of " & c_TotalItems & " processed", False)
            ' The percentage is rounded by CInt, so 1 of 3 gives 33.33, which becomes 33. A zero
            ' total makes CInt overflow, and that exception is swallowed, leaving the bar
            ' unchanged.
            c_Bar.Value = CInt(c_ItemCount * 100L / c_TotalItems)
            c_Bar.Owner.Refresh()
        Catch
        End Try
    End Sub
    Public Sub Intermediate(ByVal ItemCount As Integer)
        Try
            c_ItemCount = ItemCount
            c_Status.Text = "  Items=" & c_ItemCount
            c_Bar.Value = CInt(ItemCount * 100L / c_TotalItems)
            c_Bar.Owner.Refresh()
        Catch ex As Exception
        End Try
    End Sub
    Public Sub Intermediate(ByVal IntermediateStatus As String)
        Try
            c_Status.Text = IntermediateStatus
            c_ItemCount += 1
            ' Once the count passes the total, the bar is pinned at 100 rather than given a larger
            ' percentage.
            If c_ItemCount <= c_TotalItems Then
                c_Bar.Value = CInt(c_ItemCount * 100L / c_TotalItems)
            Else
                c_Bar.Value = 100
            End If
            c_Bar.Owner.Refresh()
        Catch ex As Exception
        End Try
    End Sub
    Public Sub Intermediate(ByVal ItemCount As Long, ByVal IntermediateStatus As String)
        Try
            c_Status.Text = IntermediateStatus
            ' clsSymphonia.Process passes a byte offset against a byte-length total, so offset
            ' 500000 of 2000000 gives 25.
            Dim v As Integer = CInt(ItemCount * 100L / c_TotalItems)
            If v > 5 Then
                Nop()
            End If
            c_Bar.Value = v
            c_Bar.Owner.Refresh()
        Catch ex As Exception
            Log("Intermediate", ex, "")
        End Try
    End Sub
    Public Sub Finished(ByVal FinalStatus As String)
        Try
            c_Status.Text = FinalStatus
            c_Bar.Value = 0
            c_Bar.Owner.Refresh()
        Catch
        End Try
    End Sub
End Class
