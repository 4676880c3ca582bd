' Builds per-day call statistics in 15-minute intervals from a table of CDRs into an interval
' DataTable made of blocks of c_MaxLen rows: an all-calls block first, then one block per report
' ID. SetDate loads endpoints and report assignments and maps each endpoint address to the row
' offsets of the report blocks it belongs to. SetDate and AddCDRs must be called before
' SaveIntervalData. SaveIntervalData creates empty rows when needed, resolves CDR column positions
' and counts starts and active calls per block through UpdateInterval. It then adds
' concurrent-call counts to the all-calls block.
Option Compare Text
Option Explicit On
Public Class clsCDRInterval
    Private c_Period As Integer = 900
    ''' <summary>
    ''' With c_Period at 900, each block has 86400 \ 900 = 96 rows, one per quarter hour of the day.
    ''' </summary>
    Private c_MaxLen As Integer = (86400 \ c_Period)
    Private c_Report_IDX_All As Integer = 9999
    Private c_Date As Date
    Private c_EPs As DataTable
    Private c_Reports As DataTable
    Private c_DB As DataBase
    Private c_CDRs As DataTable
    Private c_RptCrossRef As New List(Of List(Of Integer))
    ''' <summary>
    ''' c_RptCrossRef runs parallel to c_Rpts and holds endpoint IDs per report; c_EPCrossRef runs
    ''' parallel to c_FQDNs and holds report block offsets per endpoint address.
    ''' </summary>
    Private c_EPCrossRef As New List(Of List(Of Integer))
    Private c_Rpts As New List(Of Integer)
    Private c_FQDNs As New List(Of String)
    Private c_Calls As Integer = 0
    Private c_StartTime_Col As Integer
    Private c_RelTime_Col As Integer
    Private c_IngressEP_Col As Integer
    Private c_EgressEP_Col As Integer

    Friend Sub New(ByVal DataBase As DataBase)
        c_DB = DataBase
    End Sub
    Public Sub SetDate(d As Date)
        Try
            c_Date = d
            ' The two tables are read from the database only on the first call, but every call
            ' rebuilds the lookup lists from them.
            If c_EPs Is Nothing Then
                c_EPs = c_DB.DBtoDT("CDREndPoints")
            End If
            If c_Reports Is Nothing Then
                c_Reports = c_DB.DBtoDT("CDRReports")
            End If
            c_RptCrossRef.Clear()
            c_EPCrossRef.Clear()
            c_Rpts.Clear()
            c_FQDNs.Clear()
            ' Report IDs from column 2 are indexed in order of first appearance; SaveIntervalData
            ' creates report blocks in this same c_Rpts order, which the offsets below depend on.
            For Each row As DataRow In c_Reports.Rows
                Dim ID As Integer = row(2)
                If Not c_Rpts.Contains(ID) Then
                    c_Rpts.Add(ID)
                    c_RptCrossRef.Add(New List(Of Integer))
                End If
                Dim Index As Integer = c_Rpts.IndexOf(ID)
                c_RptCrossRef(Index).Add(row(1))
            Next
            For Each row As DataRow In c_EPs.Rows
                c_FQDNs.Add(row(1).ToString)
                Dim EP_Keys As New List(Of Integer)
                Dim EndPointID As Integer = row(0)
                For Each rptRow As DataRow In c_Reports.Rows
                    Dim reportEndPointID As Integer = rptRow(1)
                    If reportEndPointID = EndPointID Then
                        ' Look for the report ID
                        Dim ReportID As Integer = rptRow(2)
                        Dim Index As Integer = c_Rpts.IndexOf(ReportID)
                        If Index < 0 Then
                            Log("Ouch")
                        End If
                        ' Block 0 holds all calls, so the report at index 0 starts at row 96 and
                        ' index 1 at row 192.
                        EP_Keys.Add((Index + 1) * c_MaxLen)
                    End If
                Next
                c_EPCrossRef.Add(EP_Keys)
            Next
        Catch ex2 As Exception
            Log("cdrinteval.setdate", ex2, "")
        End Try
    End Sub
    Public Sub AddCDRs(dt As DataTable)
        c_CDRs = dt
    End Sub
    Public Sub SaveIntervalData(dt As DataTable)
        Try
            Log("SaveIntervalData for CDRs Date=" & c_Date & " cnt=" & dt.Rows.Count)
            If dt.Rows.Count = 0 Then
                ' An empty table gets 96 zero-count rows for the all-calls block, then 96 for each
                ' report, timestamped c_Date plus 0, 900, ... 85500 seconds.
                For i As Integer = 0 To 86399 Step c_Period
                    dt.Rows.Add(0, c_Date.AddSeconds(i), c_Report_IDX_All, 0, 0)
                Next
                For Each Report As Integer In c_Rpts
                    For i As Integer = 0 To 86399 Step c_Period
                        dt.Rows.Add(0, c_Date.AddSeconds(i), Report, 0, 0)
                    Next
                Next
            End If

            ' Column ordinals must be resolved before either pass reads the CDRs.
            SetCDRParms()
            SaveCDRsInterval_KG(dt)
            SaveCDRsInterval_JR(dt)
            If c_Date <> CDate(dt.Rows(0)(1)) Then
                Log("SaveIntervalData -- Dates do not match DT=" & CDate(dt.Rows(0)(1)) & " c_date=" & c_Date)
            End If
        Catch ex2 As Exception
            Log("SaveIntervalData", ex2, "cnt=" & dt.Rows.Count)
        End Try
    End Sub
    Public Sub SaveCDRsInterval_KG(dt As DataTable)
        Try
            ' Tables shorter than one block are left untouched.
            If dt.Rows.Count < c_MaxLen Then
                Log("SaveCDRsInterval_JR found dt with rows=" & dt.Rows.Count)
                Exit Sub
            End If
            For Each row As DataRow In c_CDRs.Rows

                ' Key 0 offers every CDR to the all-calls block; ingress offsets are added as they
                ' are and egress offsets only when missing, so a call with both ends in the same
                ' report counts there once. An address not among the endpoints adds nothing.
                Dim EPKeys As New List(Of Integer)
                EPKeys.Add(0)
                Dim EgressEP As String = ""
                Dim IngressEP As String = row(c_IngressEP_Col).ToString
                Dim EpIn_IDX As Integer = c_FQDNs.IndexOf(IngressEP)
                If EpIn_IDX >= 0 Then
                    EPKeys.AddRange(c_EPCrossRef(EpIn_IDX))
                End If
                EgressEP = row(c_EgressEP_Col).ToString
                Dim EpOut_IDX As Integer = c_FQDNs.IndexOf(EgressEP)
                If EpOut_IDX >= 0 Then
                    For Each key As Integer In c_EPCrossRef(EpOut_IDX)
                        If Not EPKeys.Contains(key) Then EPKeys.Add(key)
                    Next
                End If
                UpdateInterval(dt, row, EPKeys)

            Next
        Catch ex2 As Exception
            Log("SaveCDRsInterval_KAG", ex2, "cnt=" & c_CDRs.Rows.Count)
        End Try
    End Sub
    ''' <summary>
    ''' Adds to column 5 of the all-calls block the number of calls in progress at each row's
    ''' timestamp. Starts and releases are sorted separately, then a single sweep counts starts at
    ''' or before the timestamp minus releases at or before it. Example: starts 00:10 and 00:20 with
    ''' releases 00:25 and 00:40 give 1 at the 00:15 row, 1 at 00:30 and 0 at 00:45.
    ''' </summary>
    Public Sub SaveCDRsInterval_JR(dt As DataTable)
        Dim SDT As New List(Of DateTime)
        Dim RDT As New List(Of DateTime)
        Dim Release_Time As Date
        Dim Start_Time As Date
        Dim I = 0
        Try
            For Each CDR As DataRow In c_CDRs.Rows
                Start_Time = (CDR(c_StartTime_Col).ToString)
                Dim ReleaseString = CDR(c_RelTime_Col).ToString
                ' CDRs without a release time, and calls of one second or less, are skipped, just
                ' as UpdateInterval skips them.
                If ReleaseString.Equals("") Then
                    Continue For
                End If
                Release_Time = ReleaseString
                Dim elapsed = (Release_Time - Start_Time).TotalSeconds
                If elapsed <= 1 Then
                    Continue For
                End If
                SDT.Add(Start_Time)
                RDT.Add(Release_Time)
            Next
            SDT.Sort()
            RDT.Sort()
            Dim J As Integer = 0
            Dim K As Integer = 0
            Dim Max As Integer = 0
            c_Calls = 0
            If dt.Rows.Count < c_MaxLen Then
                Log("SaveCDRsInterval_JR found dt with rows=" & dt.Rows.Count)
                Exit Sub
            End If
            ' J and K never move back, which relies on the rows being in time order, as
            ' SaveIntervalData creates them.
            For Idx As Integer = 0 To c_MaxLen - 1
                Dim DefDate As DateTime = dt.Rows(Idx)(1)
                While J < SDT.Count
                    If SDT(J) > DefDate Then
                        Exit While
                    End If
                    J = J + 1
                    ' c_Calls is a field; it is reset before the sweep, so its value does not carry
                    ' into the next call of this method.
                    c_Calls += 1
                End While
                While K < RDT.Count
                    If RDT(K) > DefDate Then
                        Exit While
                    End If
                    K = K + 1
                    c_Calls -= 1
                End While
                Max = modGeneral.Max(Max, c_Calls)
                If c_Calls > 0 Then
                    If dt.Rows(Idx)(5).ToString = "" Then
                        dt.Rows(Idx)(5) = 0
                    End If
                    dt.Rows(Idx)(5) = CInt(dt.Rows(Idx)(5)) + c_Calls
                End If
            Next
        Catch ex2 As Exception
            Dim s As String = "SaveCDRsInterval_JR"

            Log(s, ex2, "Stime=" & Start_Time & " RTime=" & Release_Time & " cnt=" & I)
            Log("Rtime=" & RDT.Count & " Stime=" & SDT.Count & " dt cnt=" & dt.Rows.Count)
        End Try

    End Sub



    ''' <summary>
    ''' A column missing from the CDR table makes Columns return Nothing and the Ordinal read throw,
    ''' which SaveIntervalData catches and logs.
    ''' </summary>
    Public Sub SetCDRParms()
        c_StartTime_Col = c_CDRs.Columns("Start_Time").Ordinal
        c_RelTime_Col = c_CDRs.Columns("Release_Time").Ordinal
        c_IngressEP_Col = c_CDRs.Columns("Ingress_SIP_EP_Address").Ordinal
        c_EgressEP_Col = c_CDRs.Columns("Egress_SIP_EP_Address").Ordinal
    End Sub
    ''' <summary>
    ''' Adds one CDR to each block offset in indexes. Column 3 is incremented in the row for the
    ''' quarter hour the call starts in. Column 4 is incremented in that row and in each later row
    ''' in the block whose timestamp is not after the release. Example: start 00:20, release 00:50
    ''' gives sidx = 1200 \ 900 + 1 = 2, so the 00:30 row gets the start and the 00:30 and 00:45
    ''' rows count it active.
    ''' </summary>
    Public Sub UpdateInterval(dt As DataTable, cdr As DataRow, indexes As List(Of Integer))
        Dim I As Integer = 0
        Dim STime As DateTime
        Dim RTime As DateTime
        Try
            STime = cdr(c_StartTime_Col).ToString
            Dim ReleaseString = cdr(c_RelTime_Col).ToString
            If ReleaseString.Equals("") Then
                Exit Sub
            End If
            RTime = ReleaseString
            Dim DefRptLen1 As Double = cdr(4)
            ' A call whose GetDay(STime) differs from c_Date is counted from the start of c_Date,
            ' so only this day's rows are filled.
            If GetDay(STime) <> c_Date Then
                If GetDay(STime) <> GetDay(RTime) Then
                    Log("Call Lasted Over Midnight" & " Start Time=" & STime & " Release Time=" & RTime & " Day=" & GetDay(STime))
                End If
                STime = c_Date
            End If
            Dim DefRptLen As Double = (RTime - STime).TotalSeconds
            If DefRptLen <= 1 Then
                Exit Sub
            End If
            ' Row i is stamped at c_Date plus i * 900, so the +1 selects the row at the end of the
            ' start's quarter hour; a start in the day's last quarter hour gives 96 and is not
            ' counted.
            Dim sidx As Integer = CInt((STime - GetDay(STime)).TotalSeconds) \ c_Period + 1
            If sidx >= c_MaxLen Then Exit Sub
            For Each J In indexes
                I = 0
                If sidx + J >= dt.Rows.Count Then
                    Log("Error -- Update Interval - Attempt - sidx=" & sidx & " j=" & J & " count=" & dt.Rows.Count)
                    Dim Indexes1 = ""
                    For Each jj In indexes
                        Indexes1 += jj.ToString & ","
                    Next
                    Log("Indexes=" & Indexes1)

                Else
                    dt.Rows(sidx + J)(3) = CInt(dt.Rows(sidx + J)(3)) + 1 'Starting
                    ' K stops at the block's last row, J + 95, so a call never spills into the
                    ' next block.
                    For K As Integer = sidx + J To c_MaxLen + J - 1
                        If K >= dt.Rows.Count Then
                            Log("Error -- Update Interval row=" & K & " not in range")
                        Else
                            With dt.Rows(K)
                                If CDate(.Item(1)) > RTime Then
                                    Exit For
                                End If
                                .Item(4) = CInt(.Item(4)) + 1
                                I += 1
                            End With
                        End If
                    Next
                    ' More than one period of duration left over means the rows missed part of the
                    ' call, which is logged once.
                    Dim Leftover As Integer = CInt(DefRptLen) - (I * c_Period)
                    If Leftover > c_Period Then
                        lg.LogOnce("Error -- UpdateInterval cnt not correct")
                    End If
                End If
            Next
        Catch ex2 As Exception
            Dim s As String = "UpdateInterval"

            Log(s, ex2, "Stime=" & STime & " RTime=" & RTime & " cnt=" & I)
        End Try

    End Sub

End Class
