Option Compare Text
Option Explicit On
Option Strict On

''' <summary>
''' Drives the main form's progress bar and status label. The bar value is a percentage of
''' c_TotalItems.
''' </summary>
Public Class clsStatusDisplay
    Private c_TotalItems As Long
    Private c_ItemCount As Integer
    Private c_Bar As ToolStripProgressBar
    Private c_Status As ToolStripStatusLabel
    Public Property Visible() As Boolean
        Get
            ' Reads only the bar's visibility; the setter applies to both controls.
            Return c_Bar.Visible
        End Get
        Set(ByVal value As Boolean)
            c_Bar.Visible = value
            c_Status.Visible = value
        End Set
    End Property
    ' New is executed when clsStatusDisplay is dimensioned. The code inside
    ' new is exectued before the code following New in the Dim statement.
    Public Sub New(ByVal MaxItems As Long)
        Setup(frmMain.pbProgress, frmMain.tslblStatus, MaxItems)
    End Sub

    ' Because we do not mind if there is another display update still
    ' being processed when a new update is generated, the code to handle these
    ' updates need not be critical code.
    Private Sub Setup(ByVal Bar As ToolStripProgressBar, ByVal Status As ToolStripStatusLabel, _
        ByVal MaxItems As Long)
        c_Bar = Bar
        c_Status = Status
        c_TotalItems = MaxItems
        c_Status.Text = "  Will Process " & MaxItems & " items"
        c_Bar.Value = 0
        ' Repaints now so the starting text shows before processing begins.
        frmMain.Refresh()
        c_ItemCount = 0
    End Sub

    Public Sub Intermediate()
        ' Sometimes fields do not get applied because data changes.
        ' I should probably log the exception but until I figure out why
        ' these exception occur, I will just ignore them
        Try
            c_ItemCount += 1
            UpdateMainStatus("  Items=" & c_ItemCount & " of " & c_TotalItems & " processed", False)
            ' For example, 3 of 12 items gives 25. With zero total, CInt fails and the Catch
            ' leaves the bar unchanged.
            c_Bar.Value = CInt(c_ItemCount * 100 / c_TotalItems)
            c_Bar.Owner.Refresh()
        Catch
        End Try
    End Sub

    Public Sub Intermediate(ByVal ItemCount As Integer)
        ' Sometimes fields do not get applied because data changes.
        ' I should probably log the exception but until I figure out why
        ' these exception occur, I will just ignore them
        Try
            c_ItemCount = ItemCount
            c_Status.Text = "  Items=" & c_ItemCount
            c_Bar.Value = CInt(ItemCount * 100 / c_TotalItems)
            c_Bar.Owner.Refresh()
        Catch
        End Try
    End Sub
    Public Sub Intermediate(ByVal IntermediateStatus As String)
        ' Sometimes fields do not get applied because data changes.
        ' I should probably log the exception but until I figure out why
        ' these exception occur, I will just ignore them
        Try
            c_Status.Text = IntermediateStatus
            c_ItemCount += 1
            ' Counts past the total are capped at 100 only in this overload.
            If c_ItemCount <= c_TotalItems Then
                c_Bar.Value = CInt((c_ItemCount * 100 / c_TotalItems))
            Else
                c_Bar.Value = 100
            End If
            c_Bar.Owner.Refresh()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' ItemCount is not stored, so a later Intermediate() continues from the earlier count.
    ''' </summary>
    Public Sub Intermediate(ByVal ItemCount As Long, ByVal IntermediateStatus As String)
        ' Sometimes fields do not get applied because data changes.
        ' I should probably log the exception but until I figure out why
        ' these exception occur, I will just ignore them
        Try
            c_Status.Text = IntermediateStatus
            c_Bar.Value = CInt(ItemCount * 100 / c_TotalItems)
            c_Bar.Owner.Refresh()
        Catch
        End Try
    End Sub

    Public Sub Finished(ByVal FinalStatus As String)
        ' Sometimes fields do not get applied because data changes.
        ' I should probably log the exception but until I figure out why
        ' these exception occur, I will just ignore them
        Try
            c_Status.Text = FinalStatus
            ' Resets only the bar; the final text stays visible.
            c_Bar.Value = 0
            c_Bar.Owner.Refresh()
        Catch
        End Try
    End Sub

End Class
