' Log viewer that reads every line of a log file into memory and fills a list box with the lines
' matching a free-text search or any active function-key toggle. UpdateListBox does all filtering
' over the cached c_ar lines. KeyDown flips toggles, reloads the file or changes the search, then
' calls UpdateListBox again. Toggles must be registered by AddToggle before the first fill. Search
' text, toggle states and form layout are saved on close and restored on load. Selecting list
' items reports the time between the first and last selected entries.
Option Compare Text

Public Class frmView
    Public FileName As String = modData.AppPath & modData.AppName & ".log"
    Private c_Toggles As New List(Of Toggle)
    ''' <summary>
    ''' Key is matched in KeyDown, Search is only displayed, SearchString is what lines are tested
    ''' against, and Active is persisted under KeyName.
    ''' </summary>
    Public Class Toggle
        Friend Key As System.Windows.Forms.Keys
        Friend KeyName As String
        Friend Search As String
        Friend SearchString As String
        Friend Active As Boolean
    End Class

    ''' <summary>
    ''' Cached file lines; the file is reread only on load, on activation or on Home / Ctrl+Enter.
    ''' </summary>
    Private c_ar As String()

    Private c_Abort As Boolean = False
    ''' <summary>
    ''' Lines processed by the running refresh; it is non-zero only while UpdateListBox is looping,
    ''' which lets Escape tell an in-progress fill from an idle form.
    ''' </summary>
    Private c_cnt As Integer = 0
    ''' <summary>
    ''' Starts three seconds ahead, so activations within about eight seconds of creation skip the
    ''' reload; afterwards UpdateListBox stamps it with Now.
    ''' </summary>
    Private c_LastUpdate As Date = Now.AddSeconds(3)

    Private Sub frmView_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        Log("Activiate")
        ' Skips rereading when the last refresh was under five seconds ago or the form is hidden.
        If (Now - c_LastUpdate).TotalSeconds < 5 Or Not Visible Then Exit Sub
        c_ar = IO.File.ReadAllLines(FileName)
        UpdateListBox(txtFind.Text)
    End Sub

    Private Sub frmView_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        c_ar = IO.File.ReadAllLines(FileName)
        AddToggle(Keys.F1, "F1", "Exception ")
        AddToggle(Keys.F2, "F2", "Error ")
        AddToggle(Keys.F3, "F3", "Startup ")
        AddToggle(Keys.F4, "F4", "Complete Site")
        AddToggle(Keys.F5, "F5", "Complete Reading Files")
        AddToggle(Keys.F6, "F6", "Complete Batch")
        AddToggle(Keys.F7, "F7", "Processing ")
        AddToggle(Keys.F8, "F8", "Callid ")
        AddToggle(Keys.F9, "F9", "Status ")

        Dim t As New clsProgramTimer("Fast View")

        txtFind.Text = GetSetting(AppName, Me.Name, "LastText", "")
        UpdateListBox(txtFind.Text)

        t.Finished()

        RestoreFormParms(Me, "")
        Timer1.Interval = 60000
        Timer1.Start()
        Refresh()
    End Sub
    Private Sub frmView_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        SaveFormParms(Me, "")
        SaveSetting(AppName, Me.Name, "LastText", txtFind.Text)
        For Each t As Toggle In c_Toggles
            SaveSetting(AppName, Me.Name, t.KeyName, t.Active.ToString)
        Next
    End Sub

    Private Sub frmView_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Dim Update As Boolean = False
        Dim i As Integer = e.KeyValue
        For Each t As Toggle In c_Toggles
            If e.KeyCode = t.Key Then
                t.Active = Not t.Active
                Update = True
            End If
        Next

        ' Enter refilters the cached lines; Home or Ctrl+Enter also rereads the file first.
        If e.KeyCode = Keys.Enter Then
            Update = True
        End If
        If e.KeyCode = Keys.Home Or (e.Control And e.KeyCode = Keys.Enter) Then
            c_ar = IO.File.ReadAllLines(FileName)
            Update = True
        End If
        ' Escape can arrive mid-fill because UpdateListBox pumps messages; then it only requests
        ' an abort, otherwise it clears every toggle and the search, leaving the list empty.
        If e.KeyCode = Keys.Escape Then
            If c_cnt > 0 Then
                c_Abort = True
                Exit Sub
            Else
                For Each t As Toggle In c_Toggles
                    t.Active = False
                Next
                txtFind.Text = ""
                Update = True
            End If

        End If
        ' "*" makes UpdateListBox show every non-blank line.
        If e.KeyCode = Keys.F12 Or (e.Alt And e.KeyCode = Keys.Enter) Then
            txtFind.Text = "*"
            Update = True
        End If
        If e.Control And e.KeyCode = Keys.C Then
            CopylstBoxtoClipboard(lstView)
        End If

        If Update Then UpdateListBox(txtFind.Text)

    End Sub

    Public Sub AddToggle(ByVal Key As System.Windows.Forms.Keys, ByVal KeyName As String, ByVal Search As String)
        Dim t As New Toggle
        t.Key = Key
        t.KeyName = KeyName
        t.Search = Search
        ' The Exception toggle matches "-- -" in lines while still displaying "Exception ".
        If Search.Equals("Exception ") Then Search = "-- -"
        t.SearchString = Search
        ' Nothing saved yet gives "0", i.e. inactive; saved values are the "True"/"False" strings
        ' written on close.
        t.Active = CBool(GetSetting(AppName, Me.Name, KeyName, "0"))
        c_Toggles.Add(t)
    End Sub
    Public Sub UpdateListBox(ByVal Search As String)

        With lstView
            c_cnt = 0
            .Items.Clear()
            Dim HasToggle As Boolean = False
            For Each t As Toggle In c_Toggles
                If t.Active Then HasToggle = True
            Next
            lblLinetop.Text = "Refreshing the data"
            Me.Refresh()

            ' A "*" anywhere shows every non-blank line. An empty search adds only toggle hits.
            Dim ShowEverthing As Boolean = Search.Contains("*")

            For Each s As String In c_ar
                ' A line hit by any active toggle is added once with a "* " prefix and blanked, so
                ' later toggles and the search skip it. Example: with F2 active and search "Site",
                ' "Error at Site" yields only "* Error at Site".
                If HasToggle Then
                    For Each t As Toggle In c_Toggles
                        If t.Active Then
                            If s.IndexOf(t.SearchString, StringComparison.OrdinalIgnoreCase) >= 0 Then
                                .Items.Add("* " & s)
                                s = ""
                            End If
                        End If
                    Next

                End If
                If Not s.Equals("") Then

                    If ShowEverthing Then
                        .Items.Add("  " & s)
                    Else
                        If Search <> "" AndAlso s.IndexOf(Search, StringComparison.OrdinalIgnoreCase) >= 0 Then
                            .Items.Add("  " & s)
                        End If
                    End If
                End If

                ' Pumps messages at counts 500, 2500, 4500 and so on, letting Escape set c_Abort,
                ' which is checked below.
                If c_cnt Mod 2000 = 500 Then My.Application.DoEvents()

                If c_cnt Mod 1000 = 0 Then
                    lblLinetop.Text = "Lines=" & lstView.Items.Count
                    Me.Refresh()
                End If
                If c_Abort Then Exit For
                c_cnt += 1
            Next
            If c_Abort Then
                lblLinetop.Text = "Aborted"
            Else
                lblLinetop.Text = "Lines=" & lstView.Items.Count
            End If

            lblLine1.Text = "Active:" & DisplayTogs(True)
            lblLine2.Text = "Inactive:" & DisplayTogs(False)
            lblLine3.Text = "Hit Home Key to Refresh, F12 Show all Lines"

            ' Scrolls so the last ten items are visible; with 25 items TopIndex becomes 15.
            If .Items.Count > 10 Then .TopIndex = .Items.Count - 10
        End With
        Me.Refresh()
        ' Resetting here keeps the next Escape from being taken as an abort request.
        c_Abort = False
        c_cnt = 0
        c_LastUpdate = Now
    End Sub
    Public Function DisplayTogs(ByVal Active As Boolean) As String
        Dim str As String = ""
        For Each t In c_Toggles
            ' True when the toggle's state equals Active; for Active = True, an active toggle
            ' gives True Xor False = True.
            If (t.Active Xor Not Active) Then
                ' Produces entries such as F2--"Error " .
                str = str & t.KeyName & "--""" & t.Search & """ "
            End If
        Next
        Return str
    End Function

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

    End Sub

    Private Sub mnuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopy.Click
        CopylstBoxtoClipboard(lstView)
    End Sub

    Private Sub mnuTimeDiff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTimeDiff.Click
        TimeDiff()
    End Sub

    ''' <summary>
    ''' Right-click opens the context menu at the cursor.
    ''' </summary>
    Private Sub lstView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstView.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            mnuRightClick.Show(lstView, e.X, e.Y)
        End If
    End Sub

    ''' <summary>
    ''' Parses characters 8 to 15 of the first and last selected items as times and shows their
    ''' difference in seconds. The offset counts the two-character prefix added by UpdateListBox.
    ''' One selected item gives zero; unparsable text is caught and logged.
    ''' </summary>
    Public Sub TimeDiff()
        Try
            Dim d1 As New Date
            Dim d2 As New Date
            Dim s1 As String = ""
            For Each idx As Integer In lstView.SelectedIndices
                ' d1 is set only while still the default Date, so it keeps the first selection,
                ' while s1 ends with the last.
                If d1 = New Date(1, 1, 1) Then d1 = CDate(lstView.Items.Item(idx).ToString.Substring(8, 8))
                s1 = lstView.Items.Item(idx).ToString.Substring(8, 8)

            Next
            If s1 = "" Then
                Log("Did not have two items selectect")
                Exit Sub
            End If
            If d1 = New Date(1, 1, 1) Then
                Log("Did not have two items selectect")
                Exit Sub
            End If
            d2 = CDate(s1)
            Dim t1 As TimeSpan = d2 - d1
            Dim i As Double = t1.TotalSeconds
            lblLinetop.Text = "Lines=" & lstView.Items.Count & " Time Difference is " & i & " Seconds"
            Log("Time Diff Between Selected Items " & i & " seconds")
        Catch ex As Exception
            Log("mnuTimeDiff", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes on every selection change, so the label tracks the current range.
    ''' </summary>
    Private Sub lstView_SelectedValueChanged(sender As Object, e As EventArgs) Handles lstView.SelectedValueChanged
        TimeDiff()
    End Sub
End Class
