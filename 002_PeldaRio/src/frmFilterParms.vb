''' <summary>
''' A dialog for narrowing a log time window and choosing event options. The caller fills DataStart,
''' DataEnd and Batch before showing it, and Load copies them into the pickers and checkboxes. Two
''' sliders move the start and end within the window, snapping to five-minute marks. OK writes the
''' choices back to Batch and to the fields and sets OKHit, while Cancel only closes.
''' </summary>
Public Class frmFilterParms

    Public DataStart As DateTime
    Public DataEnd As DateTime

    Public Batch As clsBatchforLogs

    ''' <summary>
    ''' Stays False unless OK is clicked, so the caller can tell OK apart from Cancel or from
    ''' closing the window.
    ''' </summary>
    Public OKHit As Boolean = False

    Private Sub frmFilterParms_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        PickerEnd.Format = DateTimePickerFormat.Custom
        PickerEnd.CustomFormat = "MMM-dd-yy hh:mm:00 tt"
        PickerEnd.ShowUpDown = True
        PickerStart.Format = DateTimePickerFormat.Custom
        PickerStart.CustomFormat = "MMM-dd-yy hh:mm:00 tt"
        PickerStart.ShowUpDown = True

        PickerEnd.Value = DataEnd
        PickerStart.Value = DataStart

        With AdjustStart
            .TickStyle = TickStyle.None
            .TickFrequency = 1
            .Maximum = 1000
        End With

        With AdjustEnd
            .TickStyle = TickStyle.None
            .TickFrequency = 1
            .Maximum = 1000
            ' Moving the value from 0 to 1000 raises AdjustEnd_ValueChanged, which sets PickerEnd
            ' to DataEnd rounded down to five minutes.
            .Value = 1000
        End With

        chkSIP.Checked = Batch.Opt_SIP
        chkCSTA.Checked = Batch.Opt_CSTA
        chkExceptions.Checked = Batch.Opt_Exceptions
        chkAllEvents.Checked = Batch.Opt_AllEvents

    End Sub

    Private Sub AdjustStart_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AdjustStart.ValueChanged
        Dim AddSeconds As Double
        Dim slidervalue As Integer = AdjustStart.Value
        ' Takes the slider's fraction of the span from DataStart to the current end. For 10:00 to
        ' 12:00 at 500 of 1000, this gives 3600 seconds, so 11:00.
        AddSeconds = (PickerEnd.Value - DataStart).TotalSeconds * (slidervalue / AdjustStart.Maximum)
        PickerStart.Value = DataStart.AddSeconds(AddSeconds)
        ' Drops the minutes past a multiple of five and all seconds, so 11:07:30 becomes 11:05:00.
        PickerStart.Value = PickerStart.Value.AddMinutes(0 - (PickerStart.Value.Minute Mod 5)).AddTicks(0 - (PickerStart.Value.Ticks Mod TimeSpan.TicksPerMinute))
        lblDuration.Text = "Duration: " & Duration((PickerEnd.Value - PickerStart.Value).TotalSeconds)
    End Sub

    Private Sub AdjustEnd_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AdjustEnd.ValueChanged
        Dim AddSeconds As Double
        Dim slidervalue As Integer = AdjustEnd.Value
        ' At the maximum this is zero, which gives DataEnd. Lower values pull the end back toward
        ' the current start.
        AddSeconds = (DataEnd - PickerStart.Value).TotalSeconds * ((AdjustEnd.Maximum - slidervalue) / AdjustEnd.Maximum)
        PickerEnd.Value = DataEnd.AddSeconds(0 - AddSeconds)
        ' Round it down to a 5 minute period:
        PickerEnd.Value = PickerEnd.Value.AddMinutes(0 - (PickerEnd.Value.Minute Mod 5)).AddTicks(0 - (PickerEnd.Value.Ticks Mod TimeSpan.TicksPerMinute))
        lblDuration.Text = "Duration: " & Duration((PickerEnd.Value - PickerStart.Value).TotalSeconds)

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        Batch.Opt_SIP = chkSIP.Checked
        Batch.Opt_CSTA = chkCSTA.Checked
        Batch.Opt_Exceptions = chkExceptions.Checked
        Batch.Opt_AllEvents = chkAllEvents.Checked

        OKHit = True
        DataStart = PickerStart.Value
        DataEnd = PickerEnd.Value
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
