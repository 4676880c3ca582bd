' Dialog for choosing a start and end time window, show-all-dates, show-all-lines and append
' flags, and a regular-expression search string, persisted under the FileRestrictions settings
' section. Load reads the saved values and pushes them into date pickers, hour and minute spinners
' and two offset trackbars. Every control change rebuilds StartDate or EndDate and passes through
' DisplayDuration, which rejects a start later than the end by restoring the last accepted pair.
' OK validates the pattern, saves the settings and copies the choices into public fields for the
' caller to read after the dialog closes.
Imports System.Text.RegularExpressions

Public Class tnStartDate

#Region " Variables "
    Public StartDate As Date = GetDay(Now)
    Public EndDate As Date = Now
    Public ShowAllDates As Boolean = True
    Public ShowAllLines As Boolean = False
    Public AppendtoLoadedFiles As Boolean = False
    Public SearchStr As String = ""
    ''' <summary>
    ''' Set only by the OK handler, and set to Nothing when the search text is empty.
    ''' </summary>
    Public SearchRegex As Regex

    ''' <summary>
    ''' Last pair DisplayDuration accepted, used to restore the controls when a change would put the
    ''' start after the end.
    ''' </summary>
    Private c_LastStartDate As Date
    Private c_LastEndDate As Date
    ''' <summary>
    ''' Anchors that trackbar offsets are measured from; Apply moves them to the current dates.
    ''' </summary>
    Private c_OrigStartDate As Date
    Private c_OrigEndDate As Date
    ''' <summary>
    ''' True while DisplayDuration rewrites controls, so the ValueChanged handlers exit instead of
    ''' recursing.
    ''' </summary>
    Private c_Changing As Boolean = False
    ''' <summary>
    ''' One-shot flags that swallow the single trackbar event raised when Apply recentres a bar.
    ''' </summary>
    Private c_StartChange As Boolean = False
    Private c_EndChange As Boolean = False
    Private c_FileTypes() As String = New String() {"Automatic", "Ixlaria Logs Files", "Skunk Logs Files"}
    Private Const c_Section As String = "FileRestrictions"
#End Region

#Region " Get the Parameters Back "
    Public Function Results() As String
        Return "Start=" & StartDate & " End=" & EndDate & _
            " AllLines=" & ShowAllLines & " AllDates=" & ShowAllDates & _
            " Append File=" & AppendtoLoadedFiles & " Search=" & SearchStr
    End Function
#End Region

#Region " Set up the Form "
    Private Sub frmFileRestrictions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        btnOK.DialogResult = Windows.Forms.DialogResult.OK
        btnCancel.DialogResult = Windows.Forms.DialogResult.Cancel

        ' Dates and booleans round-trip as text in the current culture's format; the first run
        ' defaults to the last four hours.
        Me.StartDate = CDate(GetSetting(AppName, c_Section, "StartDate", Now.AddHours(-4).ToString))
        Me.EndDate = CDate(GetSetting(AppName, c_Section, "EndDate", Now.ToString))
        Me.ShowAllDates = CBool(GetSetting(AppName, c_Section, "ShowAllDates", "True"))
        Me.ShowAllLines = CBool(GetSetting(AppName, c_Section, "ShowAllLines", "False"))
        Me.AppendtoLoadedFiles = CBool(GetSetting(AppName, c_Section, "AppendtoLoadedFiles", "False"))
        Me.SearchStr = GetSetting(AppName, c_Section, "SearchString", "")

        chkShowAllDates.Checked = Me.ShowAllDates
        chkShowAllLines.Checked = Me.ShowAllLines
        chkAppendtoLoadedFiles.Checked = Me.AppendtoLoadedFiles
        txtAboveandBeyond.Text = Me.SearchStr
        cmbFileType.Items.Clear()
        cmbFileType.Items.AddRange(c_FileTypes)
        cmbFileType.SelectedText = c_FileTypes(0)

        ' Seconds are dropped so both ends are whole minutes, matching what the hour and minute
        ' spinners can represent.
        StartDate = StartDate.AddSeconds(-StartDate.Second)
        EndDate = EndDate.AddSeconds(-EndDate.Second)
        c_OrigStartDate = StartDate
        c_OrigEndDate = EndDate

        ' Pickers show only the day; the time of day comes from the spinners.
        dtEndDate.Format = Windows.Forms.DateTimePickerFormat.Custom
        dtEndDate.CustomFormat = "MMM-dd-yy"
        dtStartDate.Format = Windows.Forms.DateTimePickerFormat.Custom
        dtStartDate.CustomFormat = "MMM-dd-yy"
        ' A value of 500 is zero offset; GetDelta turns distance from 500 into minutes.
        With tbStartDate
            .TickStyle = Windows.Forms.TickStyle.None
            .TickFrequency = 1
            .Maximum = 1000
            .Value = 500
        End With

        With tbEndDate
            .TickStyle = Windows.Forms.TickStyle.None
            .TickFrequency = 1
            .Maximum = 1000
            .Value = 500
        End With
        DisplayDuration()
    End Sub

    ''' <summary>
    ''' Flags and search text are read straight from the controls, so the saved values match the
    ''' screen even before the OK handler copies them into the fields.
    ''' </summary>
    Public Sub SaveParms()
        SaveSetting(AppName, c_Section, "StartDate", Me.StartDate.ToString())
        SaveSetting(AppName, c_Section, "EndDate", Me.EndDate.ToString)
        SaveSetting(AppName, c_Section, "ShowAllLines", chkShowAllLines.Checked.ToString)
        SaveSetting(AppName, c_Section, "ShowAllDates", chkShowAllDates.Checked.ToString)
        SaveSetting(AppName, c_Section, "AppendtoLoadedFiles", chkAppendtoLoadedFiles.Checked.ToString)
        SaveSetting(AppName, c_Section, "SearchString", txtAboveandBeyond.Text)
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            ' An empty pattern builds a regex that matches everything.
            SearchRegex = New Regex(txtAboveandBeyond.Text)
        Catch x As Exception
            Dim msg As String = "Invalid Regular Expresssion " & txtAboveandBeyond.Text & vbCrLf & _
                    "Please correct and try again"
            MsgBox(msg, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Invalid Regular Expression")
            ' Clearing DialogResult keeps the dialog open, overriding the OK result set on the
            ' button in Load.
            Me.DialogResult = System.Windows.Forms.DialogResult.None
            Exit Sub
        End Try
        If txtAboveandBeyond.Text.Equals("") Then
            SearchRegex = Nothing
        End If
        ' Saved before the show-all override below, so the wide fixed range is never stored as the
        ' user's dates.
        SaveParms()
        Me.ShowAllLines = chkShowAllLines.Checked
        Me.SearchStr = txtAboveandBeyond.Text
        Me.ShowAllDates = chkShowAllDates.Checked

        If Me.ShowAllDates Then
            Me.StartDate = #1/1/1980#
            Me.EndDate = #1/1/2100#
        End If

        Me.AppendtoLoadedFiles = chkAppendtoLoadedFiles.Checked

        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        btnCancel.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Each spinner and picker handler rebuilds its date from all three of its controls, then
    ''' validates through DisplayDuration.
    ''' </summary>
    Private Sub updownStartHour_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updownStartHour.ValueChanged
        If c_Changing Then Exit Sub
        StartDate = GetStartDate()
        DisplayDuration()
    End Sub

    Private Sub updownStartMinute_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updownStartMinute.ValueChanged
        If c_Changing Then Exit Sub
        StartDate = GetStartDate()
        DisplayDuration()
    End Sub

    Private Sub updownEndHour_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updownEndHour.ValueChanged
        If c_Changing Then Exit Sub
        EndDate = GetEndDate()
        DisplayDuration()
    End Sub

    Private Sub updownEndMinute_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updownEndMinute.ValueChanged
        If c_Changing Then Exit Sub
        EndDate = GetEndDate()
        DisplayDuration()
    End Sub

    Private Sub dtStartDate_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtStartDate.ValueChanged
        If c_Changing Then Exit Sub
        StartDate = GetStartDate()
        DisplayDuration()
    End Sub

    Private Sub dtEndDate_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtEndDate.ValueChanged
        If c_Changing Then Exit Sub
        EndDate = GetEndDate()
        DisplayDuration()
    End Sub

#End Region

#Region " Get the End and Start Dates "

    Public Sub DisplayDuration()
        c_Changing = True
        ' Time of the last rejected change; a rejection within 100 ms of the previous one shows no
        ' message, so a burst of events from one edit raises a single box.
        Static t As Date = Now
        Try
            lg.LogDebug("Update Duration: " & Duration((EndDate - StartDate).TotalSeconds) & " Start=" & StartDate & " End=" & EndDate)

            If StartDate > EndDate Then
                If t.AddMilliseconds(100) < Now Then
                    MsgBox("Start date can not be greater than end date" & ControlChars.NewLine & _
                            "Please correct and try again", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                End If
                ' Restores the last accepted pair in the controls.
                UpdateStartDisplay(c_LastStartDate)
                UpdateEndDisplay(c_LastEndDate)
                t = Now
            Else
                UpdateStartDisplay(StartDate)
                UpdateEndDisplay(EndDate)
            End If
            ' The label always shows the current fields, whichever branch ran.
            lblDuration.Text = "Duration: " & Duration((EndDate - StartDate).TotalSeconds) & " Start:" & StartDate & " End:" & EndDate
        Catch x As Exception
            Log("DisplayDuration", x, "")
        End Try
        c_Changing = False
    End Sub

    Public Sub UpdateStartDisplay(ByVal d As Date)

        ' Controls are written only when they differ from the date, and c_Changing blocks the
        ' resulting ValueChanged events. The date is then recorded as the last accepted start.
        If d <> GetStartDate() Then
            updownStartHour.Value = d.Hour
            updownStartMinute.Value = d.Minute
            dtStartDate.Value = d
            StartDate = d
        End If
        c_LastStartDate = d
    End Sub

    Public Sub UpdateEndDisplay(ByVal d As Date)
        If d <> GetEndDate() Then
            updownEndHour.Value = d.Hour
            updownEndMinute.Value = d.Minute
            dtEndDate.Value = d
            EndDate = d
        End If
        c_LastEndDate = d
    End Sub

    ''' <summary>
    ''' The picker text holds only the day at midnight, so hour 9 and minute 30 give that day at
    ''' 09:30.
    ''' </summary>
    Public Function GetStartDate() As Date
        Return CType(dtStartDate.Text, Date).AddHours(updownStartHour.Value) _
                    .AddMinutes(updownStartMinute.Value)
    End Function

    Public Function GetEndDate() As Date
        Return CType(dtEndDate.Text, Date) _
        .AddHours(updownEndHour.Value).AddMinutes(updownEndMinute.Value)
    End Function

    Private Sub tbStartDate_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbStartDate.ValueChanged
        ' Skips only the event raised by Apply's recentring, so the date is not pulled back to the
        ' old anchor.
        If c_StartChange Then
            c_StartChange = False
            Exit Sub
        End If

        Dim d As Date = c_OrigStartDate.AddMinutes(GetDelta(tbStartDate.Value))
        ' A start that would pass the end keeps the current start.
        If d > Me.EndDate Then
            d = Me.StartDate
        End If
        StartDate = d
        DisplayDuration()
    End Sub

    Private Sub tbEndDate_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbEndDate.ValueChanged
        If c_EndChange Then
            c_EndChange = False
            Exit Sub
        End If

        Dim d As Date = c_OrigEndDate.AddMinutes(GetDelta(tbEndDate.Value))
        If d < Me.StartDate Then
            d = Me.EndDate
        End If
        EndDate = d
        DisplayDuration()
    End Sub

    ''' <summary>
    ''' Three speeds by distance from the centre: value 600 gives 10 minutes, 700 gives 50, and 900
    ''' gives 2000. CInt rounds halves to even, so value 525 gives 0.
    ''' </summary>
    Public Function GetDelta(ByVal i As Integer) As Integer
        i = i - 500
        If Math.Abs(i) < 150 Then
            Return CInt(i / 50) * 5
        ElseIf Math.Abs(i) < 300 Then
            Return CInt(i / 20) * 5
        End If

        Return CInt(i / 1) * 5
    End Function

    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApply.Click
        ' Flags are set only when the value really changes, because setting an unchanged Value
        ' raises no event and a leftover flag would swallow the next real move.
        c_StartChange = (tbStartDate.Value <> 500)
        tbStartDate.Value = 500
        c_OrigStartDate = StartDate

        c_EndChange = (tbEndDate.Value <> 500)
        tbEndDate.Value = 500
        c_OrigEndDate = EndDate
    End Sub

#End Region

    ''' <summary>
    ''' Checking show-all disables every date control; the OK handler then replaces both dates with
    ''' the wide fixed range.
    ''' </summary>
    Private Sub chkShowAllDates_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowAllDates.CheckedChanged
        updownStartHour.Enabled = Not chkShowAllDates.Checked
        updownStartMinute.Enabled = Not chkShowAllDates.Checked
        dtStartDate.Enabled = Not chkShowAllDates.Checked
        tbStartDate.Enabled = Not chkShowAllDates.Checked

        updownEndHour.Enabled = Not chkShowAllDates.Checked
        updownEndMinute.Enabled = Not chkShowAllDates.Checked
        dtEndDate.Enabled = Not chkShowAllDates.Checked
        tbEndDate.Enabled = Not chkShowAllDates.Checked
    End Sub
End Class
