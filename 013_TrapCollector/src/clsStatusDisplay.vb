''' <summary>
''' Drives a status-strip progress bar and label through a long job. The constructor records the
''' expected item total and resets the display. The Intermediate overloads advance or set the count
''' and show it as a percentage, and Finished shows a final message and empties the bar. The
''' constructor without controls binds to frmMain's bar and label. Each update either pumps the
''' message loop with DoEvents or only repaints.
''' </summary>
Public Class clsStatusDisplay

    Private c_TotalItems As Long
    Private c_Doevents As Boolean
    Private c_ItemCount As Integer
    Private c_Bar As ToolStripProgressBar
    Private c_Status As ToolStripStatusLabel
    Public Property Visible As Boolean
        Get
            Return c_Bar.Visible
        End Get
        Set(ByVal value As Boolean)
            c_Bar.Visible = value
            c_Status.Visible = value
        End Set
    End Property
    Public Sub New(ByVal Bar As ToolStripProgressBar, ByVal Status As ToolStripStatusLabel, ByVal MaxItems As Long, Optional ByVal DoEvents As Boolean = False)
        Setup(Bar, Status, MaxItems, DoEvents)

    End Sub
    Public Sub New(ByVal MaxItems As Long, Optional ByVal DoEvents As Boolean = False)
        Setup(frmMain.pbProgress, frmMain.tslblStatus, MaxItems, DoEvents)
    End Sub

    Private Sub Setup(ByVal Bar As ToolStripProgressBar, ByVal Status As ToolStripStatusLabel, ByVal MaxItems As Long, ByVal DoEvents As Boolean)
        c_Bar = Bar
        c_Status = Status
        c_TotalItems = MaxItems
        c_Status.Text = "  Will Process " & MaxItems & " items"
        c_Bar.Value = 0
        c_Doevents = DoEvents
        ' DoEvents lets the form handle pending painting and input during a loop on the UI thread;
        ' without it only a repaint is forced.
        If c_Doevents Then
            My.Application.DoEvents()
        Else
            frmMain.Refresh()
        End If

        c_ItemCount = 0
    End Sub
    Public Sub Intermediate()
        Try
            c_ItemCount += 1
            c_Status.Text = "  Items=" & c_ItemCount & " of " & c_TotalItems & " processed"
            ' "/" is floating division, and the result is rounded into the Integer Value, so 1 of
            ' 3 items gives 33.33, which becomes 33. A zero total or a value past the bar's range
            ' throws, and the empty Catch then skips the rest of the update.
            c_Bar.Value = (c_ItemCount * 100) / c_TotalItems
            If c_Doevents Then
                My.Application.DoEvents()
            Else
                c_Bar.Owner.Refresh()
            End If
        Catch
        End Try
    End Sub
    Public Sub Intermediate(ByVal ItemCount As Integer)
        Try
            c_ItemCount = ItemCount
            c_Status.Text = "  Items=" & c_ItemCount
            c_Bar.Value = (ItemCount * 100) / c_TotalItems
            If c_Doevents Then
                My.Application.DoEvents()
            Else
                c_Bar.Owner.Refresh()
            End If
        Catch
        End Try
    End Sub
    Public Sub Intermediate(ByVal IntermediateStatus As String)
        Try
            c_ItemCount += 1
            c_Status.Text = IntermediateStatus
            c_Bar.Value = (c_ItemCount * 100) / c_TotalItems
            If c_Doevents Then
                My.Application.DoEvents()
            Else
                c_Bar.Owner.Refresh()
            End If
        Catch
        End Try
    End Sub
    Public Sub Intermediate(ByVal ItemCount As Long, ByVal IntermediateStatus As String)
        Try

            c_Status.Text = IntermediateStatus
            ' This overload sets the bar from the given count without storing it, so a later
            ' parameterless Intermediate continues from the old c_ItemCount.
            c_Bar.Value = (ItemCount * 100) / c_TotalItems
            If c_Doevents Then
                My.Application.DoEvents()
            Else
                c_Bar.Owner.Refresh()
            End If
        Catch
        End Try
    End Sub

    Public Sub Finished(ByVal FinalStatus As String)
        Try

            c_Status.Text = FinalStatus
            c_Bar.Value = 0
            If c_Doevents Then
                My.Application.DoEvents()
            Else
                c_Bar.Owner.Refresh()
            End If
        Catch
        End Try
    End Sub
End Class
