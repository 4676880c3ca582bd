Option Compare Text

Imports ZedGraph
''' <summary>
''' Graphs in tabs of their own (ZedGraph), after 001's modGraph.CreateChart: values over time
''' (MakeGraph), and the rows of a grid tab counted per interval (MakeNewGraph), whose interval
''' PageUp and PageDown step through GraphIntervals (RefreshGraph).
''' </summary>
Public Module modGraph

    ''' <summary>
    ''' "label,seconds" entries, shortest first.
    ''' </summary>
    Public GraphIntervals() As String = {"Per Second,1", "Per Minute,60", "Per 5 Minutes,300", "Per Quarter Hour,900", "Per Hour,3600", "Per Day,86400"}

    ''' <summary>
    ''' What an interval graph counts, kept in its control's Tag to draw it again.
    ''' </summary>
    Private Class GraphSource
        Public Rows As New List(Of DateTime)
        Public Page As String
        Public Interval As Integer
    End Class

    ''' <summary>
    ''' A line of dt's Count column over its Date column, in the tab GraphTitle, titled Title, with
    ''' YAxis as the value axis and Name on the line.
    ''' </summary>
    Public Sub MakeGraph(ByVal dt As DataTable, ByVal Name As String, ByVal TabC As TabControl, ByVal YAxis As String, ByVal Title As String, ByVal GraphTitle As String)
        If TabC.InvokeRequired Then
            TabC.Invoke(New Action(Of DataTable, String, TabControl, String, String, String)(AddressOf MakeGraph), dt, Name, TabC, YAxis, Title, GraphTitle)
            Return
        End If
        Dim Points As New PointPairList
        For Each Row As DataRow In dt.Select("", "Date ASC")
            Points.Add(New XDate(CDate(Row("Date"))).XLDate, CDbl(Row("Count")))
        Next
        Dim zgc As ZedGraphControl = SetupTabGraph(TabC, GraphTitle)
        Dim Pane As GraphPane = zgc.GraphPane
        Pane.CurveList.Clear()
        Pane.Title.Text = Title
        Pane.YAxis.Title.Text = YAxis
        Pane.AddCurve(Name, Points, Color.Blue, SymbolType.None)
        DrawPane(zgc)
    End Sub

    ''' <summary>
    ''' Counts the rows of the selected grid tab per Interval seconds, by its first date column,
    ''' into a bar graph in a new tab.
    ''' </summary>
    Public Sub MakeNewGraph(ByVal Interval As Integer, ByVal TabC As TabControl)
        Dim DGV As DataGridView = Tabs.SelectedDGV
        If DGV Is Nothing Then
            MsgBox("Select a tab with data to graph", MsgBoxStyle.Information)
            Return
        End If
        Dim DateCol As Integer = -1
        For Each Col As DataGridViewColumn In DGV.Columns
            If Col.ValueType Is GetType(DateTime) Then
                DateCol = Col.Index
                Exit For
            End If
        Next
        If DateCol < 0 Then
            MsgBox("The tab " & TabC.SelectedTab.Text & " has no date column to graph", MsgBoxStyle.Information)
            Return
        End If
        Dim Src As New GraphSource With {.Page = TabC.SelectedTab.Text, .Interval = Interval}
        For Each Row As DataGridViewRow In DGV.Rows
            If TypeOf Row.Cells(DateCol).Value Is DateTime Then Src.Rows.Add(CDate(Row.Cells(DateCol).Value))
        Next
        Log("Graph of " & Src.Page & " with " & Src.Rows.Count & " rows, interval " & Interval & " seconds")
        Dim zgc As ZedGraphControl = SetupTabGraph(TabC, "Graph " & Src.Page)
        zgc.Tag = Src
        DrawIntervalGraph(zgc)
        TabC.SelectedTab = CType(zgc.Parent, TabPage)
    End Sub

    ''' <summary>
    ''' Draws the selected interval graph again with the next longer (Direction 1) or shorter (-1)
    ''' interval of GraphIntervals; other tabs are left alone.
    ''' </summary>
    Public Sub RefreshGraph(ByVal Direction As Integer, ByVal TabC As TabControl)
        If TabC.SelectedTab Is Nothing Then Return
        Dim zgc As ZedGraphControl = TryCast(TabC.SelectedTab.Tag, ZedGraphControl)
        If zgc Is Nothing OrElse Not TypeOf zgc.Tag Is GraphSource Then Return
        Dim Src As GraphSource = CType(zgc.Tag, GraphSource)
        Dim i As Integer = 0
        Do While i < GraphIntervals.Length - 1 AndAlso CInt(GraphIntervals(i).Split(","c)(1)) < Src.Interval
            i += 1
        Loop
        i = Math.Max(0, Math.Min(GraphIntervals.Length - 1, i + Direction))
        Src.Interval = CInt(GraphIntervals(i).Split(","c)(1))
        DrawIntervalGraph(zgc)
    End Sub

    Private Sub DrawIntervalGraph(ByVal zgc As ZedGraphControl)
        Dim Src As GraphSource = CType(zgc.Tag, GraphSource)
        Dim Counts As New SortedDictionary(Of DateTime, Integer)
        For Each d As DateTime In Src.Rows
            Dim Slot As DateTime = New DateTime(d.Ticks - d.Ticks Mod (Src.Interval * TimeSpan.TicksPerSecond))
            If Counts.ContainsKey(Slot) Then
                Counts(Slot) += 1
            Else
                Counts.Add(Slot, 1)
            End If
        Next
        Dim Points As New PointPairList
        For Each kv As KeyValuePair(Of DateTime, Integer) In Counts
            Points.Add(New XDate(kv.Key).XLDate, kv.Value)
        Next
        Dim Label As String = Src.Interval & " Seconds"
        For Each S As String In GraphIntervals
            If CInt(S.Split(","c)(1)) = Src.Interval Then Label = S.Split(","c)(0)
        Next
        Dim Pane As GraphPane = zgc.GraphPane
        Pane.CurveList.Clear()
        Pane.Title.Text = Src.Page & vbCrLf & "Rows " & Label
        Pane.YAxis.Title.Text = "Rows"
        Pane.AddBar("Rows", Points, Color.Blue)
        DrawPane(zgc)
    End Sub

    Private Sub DrawPane(ByVal zgc As ZedGraphControl)
        Dim Pane As GraphPane = zgc.GraphPane
        Pane.XAxis.Title.Text = "Date"
        Pane.XAxis.Type = AxisType.Date
        Pane.XAxis.Scale.Format = "MM-dd" & vbCrLf & "HH:mm:ss"
        Pane.Chart.Fill = New Fill(Color.White, Color.FromArgb(255, 255, 166), 45.0F)
        zgc.AxisChange()
        zgc.Refresh()
    End Sub

    ''' <summary>
    ''' The graph of the tab titled Title, made when missing (page Tag = the control).
    ''' </summary>
    Private Function SetupTabGraph(ByVal TabC As TabControl, ByVal Title As String) As ZedGraphControl
        For Each Tp As TabPage In TabC.TabPages
            If Tp.Text = Title AndAlso TypeOf Tp.Tag Is ZedGraphControl Then Return CType(Tp.Tag, ZedGraphControl)
        Next
        Dim zgc As New ZedGraphControl
        Dim Page As New TabPage(Title)
        Page.Name = Title
        Page.Controls.Add(zgc)
        zgc.Dock = DockStyle.Fill
        Page.Tag = zgc
        TabC.TabPages.Add(Page)
        Return zgc
    End Function

End Module
