Option Compare Text
Option Explicit On

Imports ZedGraph

Public Module modGraph
    Public Enum GraphType
        NoChange
        Bar
        HiLowBar
        Line
        StackedBar
        JapaneseCandleStick
    End Enum
    Public dtPerSec As DataTable
    Public dtSummary As DataTable
    Public Structure SummaryData
        Public NumSec As Integer
        Public R_Count As Integer
        Public R_Total As Integer
        Public R_Min As Integer
        Public R_Max As Integer
        Public S_Count As Integer
        Public S_Total As Integer
        Public S_Min As Integer
        Public S_Max As Integer
    End Structure
    <CLSCompliant(False)> Public Sub CreateChart(ByVal zgc As ZedGraphControl, ByVal gType As GraphType, ByVal Interval As Integer, ByVal dt As DataTable)
        Dim rowCount As Integer
        Dim slist As New PointPairList
        Dim slist2 As New PointPairList
		Dim slist3 As New PointPairList
        Dim PerSec As clsPerSecondData.clsGaps
        Dim datesinRows() As DataRow = dt.Select("", "Date ASC")
        rowCount = 0

        If datesinRows.Length <= 1 Then
            MsgBox("No Data to Display in Graph." & vbCrLf & "Reduce interval and try again", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        zgc.GraphPane.CurveList.Clear()
		Dim pane As GraphPane = zgc.GraphPane
		pane.Title.Text = "Summary of Sent and Received SIP Messages" & vbCrLf _
			& "Showing Results " & IntervaltoString(Interval)
		pane.XAxis.Title.Text = "Date"
		pane.YAxis.Title.Text = "Messages Per Second"
		Dim xxx As ZedGraph.XDate = New ZedGraph.XDate

		'We will normalize this to the first second of the second, minute, 15 minutes, hour or day
		Dim firstdate As XDate = CDate(datesinRows(0)("Date").ToString)
		PerSec = New clsPerSecondData.clsGaps(Interval, firstdate.DateTime)
		pane.XAxis.Scale.Format = "hh:mm:ss tt" & vbCrLf & "MM-dd"
		Static LastgraphType As GraphType = GraphType.Line
		If gType = GraphType.NoChange Then
			gType = LastgraphType
		Else
			LastgraphType = gType
		End If

		If gType = modGraph.GraphType.JapaneseCandleStick Then

			Dim cList As New StockPointList
			Dim cList2 As New StockPointList
			For Each row In datesinRows
				firstdate = CDate(row("Date").ToString)
				Dim idate As Double = firstdate.XLDate
				Dim High As Double = Max(CInt(row("Send Max")), CInt(row("Recv Max")))
				Dim Low As Double = Min(CInt(row("Send Min")), CInt(row("Recv Min")))
				Dim Open As Double = CDbl(row("Send Avg")) / CDbl(row("Send Count"))
				Dim Close As Double = CDbl(row("Recv Avg")) / CDbl(row("Recv Count"))
				Dim stck = New ZedGraph.StockPt(idate, High, Low, Open, Close, 100000)
				cList.Add(stck)

			Next
			Dim mycurve1 = pane.AddJapaneseCandleStick("Msgs", cList)
			mycurve1.Color = Color.Red
			' Set the XAxis to a date type
			pane.XAxis.Type = ZedGraph.AxisType.DateAsOrdinal
			pane.BarSettings.Type = ZedGraph.BarType.Cluster
			' Make the pane fill with a gradient
			pane.Chart.Fill = New ZedGraph.Fill(Color.White, Color.LightGoldenrodYellow, 45.0F)
			pane.Fill = New ZedGraph.Fill(Color.White, Color.FromArgb(220, 220, 255), 45.0F)
		Else
			' Convert the datetime values to an ordinal double for the ZedGraph
			For Each row In datesinRows
				firstdate = CDate(row("Date").ToString)
				Do
					For Each missingDate In PerSec.GetMissingDates(firstdate.DateTime)
						firstdate = missingDate
						slist.Add(firstdate.XLDate, 0, 0)
						slist2.Add(firstdate.XLDate, 0, 0)
						slist3.Add(firstdate.XLDate, 0, 0)
					Next
				Exit Do
				Loop

				firstdate = CDate(row("Date").ToString)
				Dim xdate As Double = firstdate.XLDate
				slist.Add(xdate, CDbl(row("Send Max")), CDbl(row("Send Min")))
				slist2.Add(xdate, CDbl(row("Recv Max")), CDbl(row("Recv Min")))
				slist3.Add(xdate, CDbl(row("Send Max")) - CDbl(row("Recv Max")) + 0.1)

				rowCount = rowCount + 1
			Next
			slist.Sort()
			slist2.Sort()
			slist3.Sort()

			'Lets re-check
			Dim LastXdate As Date = PerSec.GetStart.AddSeconds(-1)
			Dim ddd As Date
			Dim iSeconds As Long
			For Each X As PointPair In slist2
				xxx = X.X
				ddd = xxx.DateTime
				iSeconds = DateDiff(DateInterval.Second, LastXdate, ddd)
				If iSeconds <> Interval And iSeconds < PerSec.MaxGap Then Log("Gap Filling did not work for " & ddd & " diff=" & iSeconds)
				LastXdate = ddd
			Next
			If gType = modGraph.GraphType.HiLowBar Then
				Dim mycurve1 = pane.AddHiLowBar("Sent", slist, Color.Red)
				mycurve1 = pane.AddHiLowBar("Received", slist2, Color.Blue)
				mycurve1.Bar.Fill = New Fill(Color.Blue, Color.White, Color.Blue, 0F)
				pane.BarSettings.Type = BarType.Cluster
			End If

			If gType = modGraph.GraphType.Bar Then
				Dim mycurve1 = pane.AddBar("Sent", slist, Color.Red)
				mycurve1 = pane.AddBar("Received", slist2, Color.Blue)
				pane.BarSettings.Type = BarType.Cluster
			End If
			If gType = modGraph.GraphType.Line Then
				Dim LineCurve As LineItem = pane.AddCurve("Sent", slist, Color.Blue, SymbolType.None)
				LineCurve.Symbol.Size = 0
				LineCurve = pane.AddCurve("Received", slist2, Color.Green, SymbolType.None)
				LineCurve.Symbol.Size = 0
                LineCurve = pane.AddCurve("Diff", slist3, Color.Red)
                LineCurve.Symbol.Size = 0
            End If
		End If



		' Make the pane fill with a gradient
		pane.Chart.Fill = New Fill(Color.White, Color.FromArgb(255, 255, 166), 45.0F)
		' Set the XAxis to a date type
		pane.XAxis.Type = ZedGraph.AxisType.DateAsOrdinal
		zgc.AxisChange()
		zgc.Refresh()
	End Sub

	<CLSCompliant(False)> Public Function SetupUniqueTabGraph(ByVal tt As ViewType) As ZedGraphControl
		Dim a As ZedGraphControl
		Dim TabC As New TabControl


		For Each tabp As TabPage In TabC.TabPages
			If tabp.Text = Replace(tt.ToString, "_", " ") Then
				a = tabp.Tag
				If a IsNot Nothing Then Return a
			End If
		Next
		Return SetupTabGraph(TabC, tt.ToString)

	End Function
	<CLSCompliant(False)> Public Function SetupTabGraph(ByVal TabC As TabControl, ByVal tt As String) As ZedGraphControl
		Dim a As New ZedGraphControl
		With TabC
			Dim Tp As TabPage = New TabPage
			TabC.Controls.Add(Tp)
			Tp.Text = Replace(tt.ToString, "_", " ")
			Tp.Controls.Add(a)
			a.Dock = DockStyle.Fill
			a.Tag = tt
			Tp.Tag = a
		End With
		Return a
	End Function
	Public Function IntervaltoString(ByVal Interval As Integer) As String
		Select Case Interval
			Case 1
				Return "per Second"
			Case 60
				Return "per Minute"
			Case 900
				Return "per Quarter Hour"
			Case 3600
				Return "per Hour"
			Case 86400
				Return "per Day"
			Case Else
				Return "Unknown Interval"
		End Select

	End Function

	Public Function GraphingEnabled() As Boolean
		If IO.File.Exists(My.Application.Info.DirectoryPath & "/ZedGraph.dll") Then
			Return True
		End If

		Dim sb As String = "Unable to create graphs due to the missing graphing library"
		sb += vbCrLf & "If you would like to see the graphs please go to"
		sb += vbCrLf & "\\fileserver.example\Shared\Tools\TraceDump"
		sb += vbCrLf & "and copy the file ZedGraph.dll from the matching version of tracedump to"
		sb += vbCrLf & "to the directory that you run tracedump from."

		MsgBox(sb, MsgBoxStyle.Critical, "Graphs not possible")
		Return False
	End Function

End Module
