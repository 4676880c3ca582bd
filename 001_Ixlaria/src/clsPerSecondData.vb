''' <summary>
''' Accumulates SIP send and receive counts per second of the day, grouped into hour buckets, then
''' turns them into a per-second table and a per-minute summary table. The batch is handed both
''' table builders in the constructor. PerSeondDataToDT walks every hour bucket, fills in zero rows
''' for missing seconds through AddGaps and clsGaps, and keeps the result in PerSecondDT.
''' ChangeInterval then reads PerSecondDT, so the per-second table must be built before the summary.
''' FindElement maps a second count to its slot, caching the last hour bucket so that events within
''' one hour skip the array search.
''' </summary>
Public Class clsPerSecondData
    Implements modData.StandardTasks

    ''' <summary>
    ''' One hour of per-second counters. Slots 0 to 3599 are filled at construction, and a second
    ''' count is placed by Seconds Mod 3600.
    ''' </summary>
    Public Class clsSecondData
        Public SecondData(3600) As clsPSData
        Public Sub New()
            Dim i As Integer
            For i = 0 To 3599
                SecondData(i) = New clsPSData
            Next

        End Sub
        ''' <summary>
        ''' Drops every slot reference, so the bucket cannot be used again after Clear.
        ''' </summary>
        Public Sub Clear()
            Dim i As Integer
            For i = 0 To 3599
                SecondData(i) = Nothing
            Next
        End Sub
    End Class

    Public Class clsPSData
        ''' <summary>
        ''' Set by any recorded event; only Valid slots become table rows.
        ''' </summary>
        Public Valid As Boolean
        Public SendCalls As Integer
        Public SentMsgCnt As Integer
        Public SentMsgBytes As Integer
        Public RecvCalls As Integer
        Public RecvMsgCnt As Integer
        Public RecvMsgBytes As Integer
    End Class

    Public Class clsGaps
        Private c_LastDate As Date
        Private c_IntervalPeriodSeconds As Integer
        Private c_StartDate As Date
        Private c_GapCount As Integer
        Public Sub New(ByVal interval As Integer, ByVal InitialDate As Date)
            c_IntervalPeriodSeconds = interval
            c_LastDate = InitialDate
            c_StartDate = InitialDate
            c_GapCount = 0
        End Sub
        ''' <summary>
        ''' Appends one timestamp for each missing step between the last seen date and LatestDate,
        ''' then advances the last date. Example with interval 1: last is 10:00:00 and LatestDate is
        ''' 10:00:04, so diff is 4, and 10:00:01, 10:00:02 and 10:00:03 are added, GapCount rises by
        ''' 3 and the last date becomes 10:00:04. Dates must arrive in ascending order, since a diff
        ''' at or below the interval just moves the last date.
        ''' </summary>
        Public Function GetMissingDates(ByVal LatestDate As Date, ByVal Gaps As List(Of DateTime)) As List(Of DateTime)
            Dim diff As Long
            diff = DateDiff(DateInterval.Second, c_LastDate, LatestDate)
            If diff > c_IntervalPeriodSeconds Then
                ' With interval 1, MaxGap is 900 seconds, so a silence of 15 minutes or more is
                ' logged and skipped instead of filled.
                If diff < MaxGap() Then 'this is an artibrary break point in the chart if there is a gap in the chart that is more than DEFAULT_MAX_GAP
                    Dim idx As Integer = 1
                    For idx = 1 To diff - 1
                        c_LastDate = c_LastDate.AddSeconds(c_IntervalPeriodSeconds)
                        Gaps.Add(c_LastDate)
                    Next
                    c_GapCount += CInt(diff - 1)
                    ' Steps once more so the last date lands on LatestDate itself and the next
                    ' call measures from there.
                    c_LastDate = c_LastDate.AddSeconds(c_IntervalPeriodSeconds)
                Else
                    Dim testspan As TimeSpan
                    Dim s As String
                    testspan = New TimeSpan(0, 0, diff)
                    With testspan
                        s = .ToString
                    End With
                    Log("Missing a gap from " & c_LastDate.ToString("G") & " to " & LatestDate.ToString("G") & " of " & s & " - will not show missing interval on graph")
                    c_LastDate = LatestDate
                End If
            Else
                c_LastDate = LatestDate
            End If
            Return Gaps
        End Function
        Public Function GetMissingDates(ByVal LatestDate As Date) As List(Of DateTime)
            Dim Gaps As List(Of DateTime)
            Gaps = New List(Of DateTime)
            Return GetMissingDates(LatestDate, Gaps)
        End Function
        Public Function GetNext() As Date
            Return c_LastDate
        End Function
        Public Function GetStart() As Date
            Return c_StartDate
        End Function

        Public Function GapCount() As Integer
            Return c_GapCount
        End Function

        ''' <summary>
        ''' Largest gap, in seconds, that GetMissingDates will fill for the known interval sizes;
        ''' any other interval gets five days.
        ''' </summary>
        Public Function MaxGap() As Long
            Select Case c_IntervalPeriodSeconds
                Case 1
                    Return 60 * 15
                Case 60
                    Return 60 * 60
                Case 900
                    Return 60 * 60 * 3
                Case 3600
                    Return 60 * 60 * 24 / 2
                Case 86400
                    Return 60 * 60 * 24 * 5
                Case Else
                    Return 60 * 60 * 24 * 5
            End Select

        End Function

    End Class


    Public Sub New(ByVal Batch As clsBatch, ByVal Name As String, ByVal MaxHours As Integer)
        Dim s As String

        c_Batch = Batch
        c_Name = Name
        c_MaxHours = MaxHours

        ' Sort string handed to the batch for both tables, ordering rows by Date ascending.
        s = "|Date|Asc"
        c_Batch.AddBatchData(dbTable.PerSecond, AddressOf PerSeondDataToDT, "PerSecond", True, True, False, False, s)
        c_Batch.AddBatchData(dbTable.PerPeriodSummary, AddressOf PerIntervalSumtoDT, "PerMinuteSummary", True, True, False, False, s)
    End Sub


    ''' <summary>
    ''' Field initializers run before the constructor body, so the two arrays below are sized from
    ''' this 1000 (1001 slots), not from the MaxHours argument; FindElement grows them when they
    ''' fill.
    ''' </summary>
    Private c_MaxHours As Integer = 1000
    Private c_Name As String = ""
    ''' <summary>
    ''' Hour numbers (Seconds \ 3600) parallel to c_TimeData; only the first c_Count entries are in
    ''' use.
    ''' </summary>
    Private c_StartTimes(c_MaxHours) As Integer
    Private c_TimeData(c_MaxHours) As clsSecondData
    Private c_Count As Integer = 0
    ''' <summary>
    ''' Cache of the last hour number and its index, used by FindElement to skip Array.IndexOf.
    ''' </summary>
    Private s_Last As Integer = 0
    Private s_LastIdx As Integer = 0

    Public PerSecondDT As DataTable = Nothing
    Friend c_Batch As clsBatch

    ''' <summary>
    ''' Registers the column layout for either table type; both start with a Date column followed by
    ''' unsigned counts.
    ''' </summary>
    Public Shared Function InitTables(ByVal Type As dbTable) As Boolean
        If Type = dbTable.PerSecond Then
            Dim b As Boolean
            b = DataTables.Add("PerSecond", _
                     "Date,D" & _
                    "|Calls,U|SIP Messages,U|SIP Bytes,U|Sent Messages,U|Sent Bytes,U|Recv Messages,U|Recv Bytes,U|Diff,U", "", "", Agging.None, False)
            Return b
        ElseIf Type = dbTable.PerPeriodSummary Then
            Return DataTables.Add("PerPeriodSummary", _
                "Date,D" & _
                "|Recv Max,U|Recv Min,U|Recv Avg,U|Recv Count,U|Send Max,U|Send Min,U|Send Avg,U|Send Count,U|Diff Count,U", "", "", Agging.None, False)
        End If
    End Function

    ''' <summary>
    ''' Releases every hour bucket and resets the lookup cache and stored table, so recording can
    ''' begin again from empty.
    ''' </summary>
    Public Sub Clear() Implements modData.StandardTasks.Clear
        Dim i As Integer
        For i = 0 To c_Count - 1
            c_TimeData(i).Clear()
            c_TimeData(i) = Nothing
            c_StartTimes(i) = 0
        Next
        c_Count = 0
        s_Last = 0
        s_LastIdx = 0
        PerSecondDT = Nothing
    End Sub
    Public Sub Close() Implements modData.StandardTasks.Close

    End Sub
    Public Sub ReadFilesComplete() Implements modData.StandardTasks.ReadFilesComplete

    End Sub


    Public Function Name() As String Implements modData.StandardTasks.Name
        Return "clsPerSecond " & c_Name
    End Function

    Public Sub SendEvent(ByVal Seconds As Integer, ByVal Start As Boolean, ByVal Bytes As Integer)
        Dim El As clsPSData

        El = FindElement(Seconds)
        If Start Then
            El.SendCalls += 1
        End If
        El.SentMsgBytes += Bytes
        El.SentMsgCnt += 1
        El.Valid = True

    End Sub

    Public Sub RecvEvent(ByVal Seconds As Integer, ByVal Start As Boolean, ByVal Bytes As Integer)
        Dim El As clsPSData

        El = FindElement(Seconds)
        If Start Then
            El.RecvCalls += 1
        End If
        El.RecvMsgBytes += Bytes
        El.RecvMsgCnt += 1
        El.Valid = True
    End Sub

    ''' <summary>
    ''' Same counting as SendEvent or RecvEvent, with the direction chosen by MessageDir. Start
    ''' marks the first message of a call and also bumps the call count.
    ''' </summary>
    Public Sub RecordEvent(ByVal Seconds As Integer, ByVal Start As Boolean, ByVal Bytes As Integer, ByVal MessageDir As modData.MessageDirection)
        Dim El As clsPSData
        El = FindElement(Seconds)
        If MessageDir = modData.MessageDirection.Send Then
            If Start Then
                El.SendCalls += 1
            End If
            El.SentMsgBytes += Bytes
            El.SentMsgCnt += 1
        Else
            If Start Then
                El.RecvCalls += 1
            End If
            El.RecvMsgBytes += Bytes
            El.RecvMsgCnt += 1
        End If
        El.Valid = True
    End Sub

    ''' <summary>
    ''' Example: Seconds 7265 gives hour t = 2 and slot 65. An unseen hour is appended as a new
    ''' bucket, so buckets stay in first-seen order, not time order.
    ''' </summary>
    Public Function FindElement(ByVal Seconds As Integer) As clsPSData
        Dim t As Integer = Seconds \ 3600
        Dim i As Integer

        If (s_Last = t) Then
            Return c_TimeData(s_LastIdx).SecondData(Seconds Mod 3600)
        End If

        i = Array.IndexOf(c_StartTimes, t, 0, c_Count)
        If i < 0 Then
            ' Doubles the upper bound once the arrays are full, which keeps appends amortised.
            If c_Count > UBound(c_StartTimes) Then
                ReDim Preserve c_StartTimes(c_Count * 2)
                ReDim Preserve c_TimeData(c_Count * 2)
            End If
            c_TimeData(c_Count) = New clsSecondData
            c_StartTimes(c_Count) = t
            i = c_Count
            c_Count += 1
        End If
        s_Last = t
        s_LastIdx = i
        Return c_TimeData(i).SecondData(Seconds Mod 3600)
    End Function

    Public Sub PerIntervalSumtoDT(ByVal dt As DataTable)
        ChangeInterval(dt, 60)
    End Sub

    ''' <summary>
    ''' Buckets rows by key = Seconds \ Interval. Example with Interval 60: a row at second 125 gets
    ''' key 2 and NumSec 120. Each bucket keeps the max, nonzero min, total and count of rows with
    ''' messages, for each direction.
    ''' </summary>
    Private Sub ChangeInterval(ByVal Dt As DataTable, ByVal Interval As Integer)
        'Summary Data is sumamry over a minute so if the interval was changed to 180 - it would calculate the average of the 3 minutes over the interval
        Dim SumData As SummaryData

        Dim HS As New Hashtable
        Dim key As integer
        Dim r_CallCount As Integer
        Dim s_CallCount As Integer
        Dim Row As DataRow
        Dim Seconds As Integer
        Dim i As integer
        Dim r_avg As double
        Dim s_avg As double

        For Each Row In PerSecondDT.Rows
            Seconds = NumSeconds(Row("Date").ToString)
            key = Seconds \ Interval
            SumData = HS.Item(key)
            r_CallCount = CInt(Row("Recv Messages"))
            s_CallCount = CInt(Row("Sent Messages"))

            SumData.NumSec = key * Interval

            ' Seconds with no messages are left out, so the minimums and averages cover only
            ' active seconds.
            If r_CallCount <> 0 Then
                SumData.R_Count += 1
                SumData.R_Max = Max(SumData.R_Max, r_CallCount)
                SumData.R_Min = MinNon0(SumData.R_Min, r_CallCount)
                SumData.R_Total += r_CallCount
            End If

            If s_CallCount > 0 Then
                SumData.S_Count += 1
                SumData.S_Max = Max(SumData.S_Max, s_CallCount)
                SumData.S_Min = MinNon0(SumData.S_Min, s_CallCount)
                SumData.S_Total += s_CallCount
            End If
            HS.Item(key) = SumData


        Next

        For Each i In HS.Keys

            SumData = CType(HS.Item(i), modGraph.SummaryData)

            ' Averages divide by active seconds, not by the interval length, and are 0 when no
            ' second had traffic.
            r_avg = IIf(SumData.R_Count = 0, 0, SumData.R_Total / SumData.R_Count)
            s_avg = IIf(SumData.S_Count = 0, 0, SumData.S_Total / SumData.S_Count)
            ' The Recv Count and Send Count columns receive the message totals. Rows are added in
            ' Hashtable key order, which is not sorted.
            Dt.Rows.Add(ToDate(SumData.NumSec), SumData.R_Max, SumData.R_Min, Math.Round(r_avg, 3), SumData.R_Total, _
                        SumData.S_Max, SumData.S_Min, Math.Round(s_avg, 3), SumData.S_Total, SumData.S_Total - SumData.R_Total)

        Next
        lg.LogDebug("Change Interval from " & PerSecondDT.Rows.Count & " rows to " & Dt.Rows.Count & " rows")
    End Sub

    ''' <summary>
    ''' Builds rows for valid seconds only, stamping each with its hour start plus the slot offset,
    ''' and also reports each second's sent and received counts to the batch's SIProp.
    ''' </summary>
    Public Sub PerSeondDataToDT(ByVal dt As DataTable)
        Dim i As Integer
        Dim j As Integer
        Dim dt_start As DateTime

        For i = 0 To c_Count - 1
            dt_start = ToDate(c_StartTimes(i) * 3600)
            With c_TimeData(i)
                For j = 0 To 3599
                    With .SecondData(j)
                        If .Valid Then
                            dt.Rows.Add(dt_start.ToString("G"), (.RecvCalls + .SendCalls).ToString, (.RecvMsgCnt + .SentMsgCnt).ToString, (.RecvMsgBytes + .SentMsgBytes).ToString, _
                                         .SentMsgCnt.ToString, .SentMsgBytes.ToString, _
                                         .RecvMsgCnt.ToString, .RecvMsgBytes.ToString, (.RecvMsgCnt - .SentMsgCnt).ToString)
                            c_Batch.bt_SIProp.SentMPS(.SentMsgCnt)
                            c_Batch.bt_SIProp.RecvMPS(.RecvMsgCnt)
                        End If
                    End With
                    ' Advances for every slot, valid or not, so the row date always matches slot
                    ' j.
                    dt_start = DateAdd(DateInterval.Second, 1, dt_start)
                Next
            End With
        Next
        ' Gap rows are added before the table is stored, so ChangeInterval also sees the
        ' zero-traffic seconds.
        AddGaps(dt, 1)
        PerSecondDT = dt
    End Sub


    ''' <summary>
    ''' Walks rows in Date order through clsGaps and appends one all-zero row per missing date.
    ''' Returns the number of rows added, or 0 for an empty table.
    ''' </summary>
    Public Function AddGaps(ByRef dt As DataTable, ByVal Interval As Integer) As Integer
        Dim aggStart As Date
        Dim LastDate As Date
        Dim firstRow As DataRow
        Dim rows As System.Data.DataRow()
        Dim row As System.Data.DataRow
        Dim d As Date
        Dim dg As clsGaps
        Dim gaps As List(Of DateTime)

        rows = dt.Select("", "Date ASC")
        gaps = New List(Of DateTime)
        If rows.Length <= 0 Then Return 0
        firstRow = rows(0)
        aggStart = CDate(firstRow("Date"))
        dg = New clsGaps(Interval, aggStart)
        For Each row In rows
            d = CDate(row("Date"))
            gaps = dg.GetMissingDates(d, gaps)
        Next
        lg.LogDebug("Add Gaps --> Start Date=" & CDate(rows(0)("Date")) & " End Date=" & aggStart & " with " & gaps.Count & " gaps")
        For Each LastDate In gaps
            ' Nine values match the nine PerSecond columns: Date followed by eight counts.
            dt.Rows.Add(LastDate, 0, 0, 0, 0, 0, 0, 0, 0)
        Next
        Return gaps.Count
    End Function


End Class
