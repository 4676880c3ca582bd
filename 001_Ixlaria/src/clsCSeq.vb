' Groups SIP events into transactions keyed by CSeq number, method and call ID, and times each
' transaction from its first message. Add creates or updates an entry in a hashtable for each
' parsed event. Save walks that table once. It writes alarmed transactions to a table, checks each
' message sequence against a sorted list of known flows, and passes every transaction to the
' nested clsResponseTime. clsResponseTime sorts the times into per-minute slots for one day and
' merges those slots with rows already stored for that day. Clear must run with the batch start
' date before Add, because the day filter depends on it.
Option Compare Text

Imports System
Imports System.Data

Public Class clsCSeq

    Dim c_Valid As New List(Of String)
    Dim c_HT As New Hashtable
    Dim c_Batch As clsBatch
    ''' <summary>
    ''' Each "|"-separated entry is one accepted flow, with message types comma-joined in arrival
    ''' order. Save compares the joined Messages against these strings exactly, so a flow with one
    ''' more retransmission (for example a fourth 180 Ringing) counts as invalid unless it is
    ''' listed.
    ''' </summary>
    Dim c_ValidTransactions As String = "SUBSCRIBE,200 OK|SUBSCRIBE,401 Unauthorized|SUBSCRIBE,403 Forbidden|NOTIFY,200 OK|NOTIFY,401 Unauthorized|INFO,200 OK|REGISTER,404 Not Found|OPTIONS,200 OK|200 OK,OPTIONS|REGISTER,401 Unauthorized|REGISTER,200 OK|BYE,200 OK|BYE,401 Unauthorized|INVITE,100 Trying,401 Unauthorized,ACK|INVITE,100 Trying,180 Ringing,200 OK,ACK|CANCEL,200 OK|INVITE,180 Ringing,200 OK,ACK|INVITE,100 Trying,183 Session Progress,200 OK,ACK|INVITE,100 Trying,200 OK,ACK|INVITE,200 OK,ACK|INVITE,100 Trying,180 Ringing,487 Request Terminated,ACK|INVITE,100 Trying,180 Ringing,180 Ringing,200 OK,ACK|INVITE,100 Trying,180 Ringing,180 Ringing,180 Ringing,200 OK,ACK|INVITE,100 Trying,486 Busy Here,ACK|INVITE,100 Trying,183 Session Progress,487 Request Terminated,ACK|INVITE,486 Busy Here,ACK|INVITE,100 Trying,180 Ringing,CANCEL,200 OK,487 Request Terminated,ACK|INVITE,180 Ringing,302 Moved Temporarily,ACK|INVITE,100 Trying,181 Call Is Being Forwarded,180 Ringing,200 OK,ACK"
    Public RespTime As clsResponseTime
    Public CallTiming As clsCallTiming

    Public Sub New(ByVal Batch As clsBatch)
        c_Batch = Batch
        RespTime = New clsResponseTime(Batch)
        CallTiming = New clsCallTiming(Batch)

        For Each s As String In c_ValidTransactions.Split("|")
            c_Valid.Add(s)
        Next
        ' The sort is needed because Save looks flows up with BinarySearch, which gives
        ' meaningless results on an unsorted list.
        c_Valid.Sort()

    End Sub

    ''' <summary>
    ''' Registers the CSeq and ResponseTimes table layouts and hands any other table type to
    ''' clsCallTiming.InitTables.
    ''' </summary>
    Public Shared Function InitTables(ByVal Type As dbTable) As Boolean
        If Type = dbTable.CSeq Then
            Return DataTables.Add("CSeq", _
                      "Idx,A|StartTime,D|ResponseTime,F|FirstRespTime,F|CSeq,S,32|Direction,S,16|Alarm,S,8|Valid,S,8|Messages,S,256|CallID,S,128|DN,S,32", _
                      "Idx|StartTime|CSeq|CallID", _
                      "StartTime", Agging.Normal, True)

        ElseIf Type = dbTable.ResponseTimes Then
            Return DataTables.Add("ResponseTimes", _
                                  "Idx,A|Date,D|Count,I|AvgFirstResp,F|MaxFirstResp,F|MinFirstResp,F|AvgTotalResp,F|MaxTotalResp,F|MinTotalResp,F", _
                                  "Idx|Date", "Date", Agging.Normal, True)
        End If

        Return clsCallTiming.InitTables(Type)
    End Function

    ''' <summary>
    ''' This is a value type, so Add works on a copy read from the hashtable and must store it back.
    ''' Messages is a list, so copies share the same list.
    ''' </summary>
    Structure CSEQ
        Dim CSeq As String
        Dim Start As Long
        Dim TotalResp As Long
        Dim FirstResp As Long
        Dim Messages As List(Of String)
        Dim Direction As MessageDirection
        Dim Method As String
        Dim SeqNum As Integer
        Dim CallID As String
        Dim DN As String
    End Structure

    Public Sub Add(ByVal Evt As EventData)
        Dim cRate As CSEQ
        Dim Method As String
        Dim [cStr] As String
        Dim Seq As Integer
        Dim Start As Long = ToSec(Evt.NumSec, Evt.USec)

        [cStr] = Evt.CSeq
        Method = ""
        Seq = 0
        ' Events whose CSeq does not parse are dropped completely and never reach CallTiming.
        If Not clsSIPParse.ParseCSeq([cStr], Method, Seq) Then
            Exit Sub
        End If

        ' CallTiming sees every parsed event before ACK and CANCEL are folded, so it still gets
        ' the original CSeq text.
        CallTiming.Add(Start, Evt.Type, Evt.CSeq, Evt.ID, Evt.MiscData)

        ' ACK and CANCEL are folded into INVITE so they join the INVITE's entry, as the listed
        ' flows expect. For example, "5 ACK" becomes the key "5 INVITE|callid".
        If Method.Equals("ACK") Then
            Method = "INVITE"
        End If
        If Method.Equals("CANCEL") Then
            Method = "INVITE"
        End If

        [cStr] = Seq.ToString & " " & Method
        ' A missing key returns Nothing, which converts to a default CSEQ whose CSeq is Nothing;
        ' that is how a new transaction is detected.
        cRate = c_HT([cStr] & "|" & Evt.ID)
        If cRate.CSeq Is Nothing Then
            cRate.TotalResp = 0
            cRate.Start = Start
            cRate.CSeq = [cStr]
            cRate.Method = Method
            cRate.SeqNum = Seq
            cRate.Direction = Evt.Direction
            cRate.Messages = New List(Of String)
            cRate.Messages.Add(Evt.Type)
            cRate.CallID = Evt.ID
            cRate.DN = Evt.DN_From
        Else
            cRate.Messages.Add(Evt.Type)
            ' TotalResp is always measured from the first message, so it ends as the gap to the
            ' last one. Example: INVITE at 1000, 100 Trying at 1200 and 200 OK at 5000 give
            ' TotalResp 4000.
            cRate.TotalResp = Start - cRate.Start
            ' FirstResp takes the first message sent in the direction opposite to the opener; in
            ' the example above it is 200. A value of zero means none has been seen yet, so a
            ' same-tick reply leaves it open for the next reply.
            If (cRate.FirstResp = 0 And Not cRate.Direction = Evt.Direction) Then
                cRate.FirstResp = cRate.TotalResp
            End If


            ' A reply with an identical timestamp forces TotalResp to 1, so it stays
            ' distinguishable from a transaction with no reply at all.
            If (Start = cRate.Start) Then
                cRate.TotalResp = 1
            End If

            If Not cRate.CallID = Evt.ID Then
                Log("CallID Mismatch orig=" & cRate.CallID & " new=" & Evt.ID)
            End If
        End If
        ' The write-back is required because cRate is a copy of the stored structure.
        c_HT([cStr] & "|" & Evt.ID) = cRate

    End Sub

    Public Sub Save(ByVal dt As DataTable)
        Dim cnt As Integer = 0
        Dim AddZeros As Boolean = False
        Dim alarm As Boolean
        Dim Resp As Double
        Dim seqResp As Double
        Dim StrMsg As String
        Dim Valid As Boolean

        Try
            Log("CSeq Save cnt=" & dt.Rows.Count & " unique CSeqs=" & c_HT.Count)

            For Each seq As String In c_HT.Keys
                Dim cRate As CSEQ = c_HT(seq)

                ' Alarm thresholds and the output columns are in seconds, so raw times are divided
                ' by SecondConv first.
                seqResp = cRate.TotalResp / SecondConv
                Resp = cRate.FirstResp / SecondConv
                alarm = ChkAlarm(seqResp, cRate.CSeq)

                ' The string is capped to fit the 256-character Messages column. A truncated
                ' string ends in ".." and so can never match a valid flow.
                StrMsg = TruncateStr(Join(cRate.Messages.ToArray, ","), 256, "..")

                Valid = IIf(c_Valid.BinarySearch(StrMsg) >= 0, True, False)

                ' While AddZeros stays False, only alarmed transactions become rows. The column
                ' order matches the CSeq layout in InitTables.
                If alarm Or AddZeros Then
                    With dt.Rows
                        .Add(New Object() {0, _
                                            ToDate(cRate.Start), _
                                            Format(seqResp, "##00.000000"), _
                                            Format(Resp, "##00.000000"), _
                                            TruncateStr(cRate.CSeq, 32, ".."), _
                                            cRate.Direction, _
                                            alarm.ToString, _
                                            (Valid).ToString, _
                                            StrMsg, _
                                            cRate.CallID, _
                                            cRate.DN})
                    End With
                End If
                ' Every transaction, alarmed or not, reaches the per-minute statistics in raw
                ' units.
                RespTime.Add(cRate.Start, cRate.TotalResp, cRate.FirstResp, Valid, cRate.CSeq)
                cnt += 1
            Next


        Catch ex As Exception
            Log("clsCSeq.Save", ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' INVITE transactions may take up to 30 s, since their flows include ringing; all others may
    ''' take 0.6 s. For example, a 0.7 s REGISTER raises an alarm, while a 0.7 s INVITE does not.
    ''' </summary>
    Function ChkAlarm(ByVal RespTime As Double, ByVal CSeq As String) As Boolean
        Dim ret As Boolean = False
        If (CSeq.Contains("INVITE")) Then
            ret = (RespTime > 30)
        Else
            ret = (RespTime > 0.6)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Clear is run between batches; it empties the transaction table and resets the buckets to the
    ''' new day.
    ''' </summary>
    Public Sub Clear(ByVal BatchStartDate As Date)
        c_HT.Clear()
        RespTime.Clear(BatchStartDate)
    End Sub

    Friend Sub FixDupsCSeq(ByVal Batch As clsBatch, ByVal db As DataBase)
    End Sub

    ''' <summary>
    ''' Collects per-minute first and total response statistics for a single day, and only when the
    ''' batch's current device type is H8K.
    ''' </summary>
    Public Class clsResponseTime

        Dim c_Period As Integer = 60


        Dim c_SumFirst As Long = 0
        Dim c_SumTotal As Long = 0
        Dim c_CNT As Integer = 0

        ''' <summary>
        ''' 86400 \ 60 gives 1440 slots, one per minute, indexed 0 to 1439.
        ''' </summary>
        Dim c_Num As Integer = 86400 \ c_Period
        ''' <summary>
        ''' The array is sized when the fields are initialised, so changing c_Period later does not
        ''' resize it.
        ''' </summary>
        Dim c_Times(c_Num - 1) As Resp
        ''' <summary>
        ''' The 1980 date makes Add reject every event until Clear sets the real day.
        ''' </summary>
        Dim c_Date As Date = New Date(1980, 1, 1)
        Dim c_NumSec As Integer
        Dim c_Batch As clsBatch

        Structure Resp
            Dim Count As Integer
            Dim Idx As Integer
            Dim SumTotalTime As Long
            Dim SumFirstTime As Long
            Dim MaxFirst As Long
            Dim MinFirst As Long
            Dim MaxTotal As Long
            Dim MinTotal As Long
        End Structure

        ''' <summary>
        ''' These are column ordinals in the same order as the ResponseTimes layout;
        ''' UpdateResptimeDB indexes rows by them.
        ''' </summary>
        Enum rd
            idx
            r_date
            count
            AvgFirstResp
            MaxFirstResp
            MinFirstResp
            AvgTotalResp
            MaxTotalResp
            MinTotalResp
        End Enum

        ''' <summary>
        ''' This random value appears only in UpdateResptimeDB's mismatch log line.
        ''' </summary>
        Dim t As Double = Rnd()


        Public Sub New(ByVal batch As clsBatch)
            c_Batch = batch
        End Sub

        Sub Clear(ByVal StartDate As Date)
            For n As Integer = 0 To c_Times.Length - 1
                With c_Times(n)
                    .Count = 0
                    .SumFirstTime = 0
                    .SumTotalTime = 0
                    .MaxTotal = 0
                    ' 500000000 is the "no minimum yet" sentinel, which Save turns back into 0.
                    .MinTotal = 500000000
                    .MaxFirst = 0
                    .MinFirst = 500000000
                End With
            Next

            c_SumTotal = 0
            c_SumFirst = 0
            c_CNT = 0

            'GetDay is called to make sure have start of day
            c_Date = GetDay(StartDate)
            ' c_NumSec is the day start in seconds. Add multiplies it by 1000000 to compare it
            ' with event start times.
            c_NumSec = NumSeconds(c_Date)

        End Sub

        Public Sub Add(ByVal Start As Long, ByVal TotalResp As Long, ByVal FirstResp As Long, _
                       ByVal Valid As Boolean, ByVal CSeq As String)
            Try
                If c_Batch.bt_CurrentDeviceType <> DevType.H8K Then Exit Sub

                ' Events dated outside the current day are ignored.
                Dim d As Date = GetDay(ToDate(Start))
                If Not c_Date = d Then
                    Exit Sub
                End If

                Dim l As Long = Start - (c_NumSec * 1000000L)
                ' The "/" operator gives a Double, which is rounded (to even) on assignment rather
                ' than truncated. So 90 s gives 1.5, which rounds to 2, and 30 s gives 0.5, which
                ' rounds to 0.
                Dim idx As Integer = (l / (1000000 * c_Period))

                ' idx equal to Length is allowed here because rounding near the day's end can
                ' reach 1440; the next line clamps it to 1439.
                If (idx < 0) Or idx > c_Times.Length Then
                    Log("Error -- Can not find index for clsRespTime idx=" & idx & " l=" & l)
                    Exit Sub
                End If

                If idx = c_Times.Length Then idx -= 1
                With c_Times(idx)
                    .Count += 1
                    .Idx = idx
                    .MaxFirst = Max(.MaxFirst, FirstResp)
                    .MinFirst = MinNon0(.MinFirst, FirstResp)
                    .SumFirstTime += FirstResp
                    '----------
                    .MaxTotal = Max(.MaxTotal, TotalResp)
                    .MinTotal = MinNon0(.MinTotal, TotalResp)
                    .SumTotalTime += TotalResp
                    ' The day totals are used only for the averages that Save logs.
                    c_SumTotal += TotalResp
                    c_SumFirst += FirstResp
                    c_CNT += 1
                End With

            Catch ex As Exception
                Log("clsResponseTime.add", ex, "")
            End Try

        End Sub

        Public Sub Save(ByVal dt As DataTable)
            Dim cnt As Integer = 0

            Try
                'See if have data for day
                If Not c_Batch.bt_CurrentDeviceType = DevType.H8K Then
                    Exit Sub
                End If

                If Not c_CNT = 0 Then
                    Log("Average First Response Time=" & Format((c_SumFirst / (c_CNT * 1000000L)), "###0.00") _
                     & " Average Total Response Time=" & Format(c_SumTotal / (c_CNT * 1000000L), "###0.00"))
                Else
                    Log("clsResponseTime.c_save found c_cnt=0")
                End If

                If dt Is Nothing Then
                    Exit Sub
                End If

                ' The 1440 zero rows are added only to an empty table, so row i lines up with slot
                ' i and is dated the day start plus i minutes.
                If (dt.Rows.Count = 0) Then
                    For i As Integer = 0 To c_Num - 1
                        dt.Rows.Add(New Object() {0, ToDate(c_NumSec + (i * c_Period)), 0, 0, 0, 0, 0, 0, 0})
                    Next
                End If

                For Each Time As Resp In c_Times
                    cnt += 1

                    If Time.Count > 0 Then
                        Dim d As Double = Time.Count * 1000000.0
                        ' Rows are found by slot index, which assumes dt has exactly the prefilled
                        ' layout. Idx is set only in slots with Count > 0, and this check guards
                        ' that.
                        With dt.Rows(Time.Idx)
                            .Item("Count") = Time.Count
                            '----------------
                            .Item("AvgFirstResp") = Math.Round(Time.SumFirstTime / d, 4)
                            .Item("MaxFirstResp") = Math.Round(Time.MaxFirst / 1000000, 4)
                            .Item("MinFirstResp") = IIf(Time.MinFirst = 500000000, 0, Math.Round(Time.MinFirst / 1000000, 4))

                            .Item("AvgTotalResp") = Math.Round(Time.SumTotalTime / d, 4)
                            .Item("MaxTotalResp") = Math.Round(Time.MaxTotal / 1000000, 4)
                            .Item("MinTotalResp") = IIf(Time.MinTotal = 500000000, 0, Math.Round(Time.MinTotal / 1000000, 4))
                        End With
                    End If
                Next
            Catch ex As Exception
                Log("clsResponseTime.c_save", ex, "cnt=" & cnt)
            End Try
        End Sub


        ''' <summary>
        ''' Loads the stored rows for c_Date. If their count matches, it merges each row with new
        ''' data: weighted averages, max, non-zero min and summed counts. It then saves the merged
        ''' table. On a count mismatch it logs the problem and saves the new rows unmerged.
        ''' </summary>
        Friend Sub UpdateResptimeDB(ByVal dt As DataTable, ByVal DB As DataBase)
            If c_Batch.bt_CurrentDeviceType <> DevType.H8K Then Exit Sub

            Dim i As Integer
            Dim dbDT As DataTable
            Dim sql As String = "Select * from %t% where %rDate"
            Dim drDB As DataRow
            Dim drDT As DataRow

            sql = FormSQL(sql, dt.TableName, c_Date)
            dbDT = DB.DBtoDT(sql, dt.TableName)

            If Not dbDT.Rows.Count = 0 Then
                If dbDT.Rows.Count = dt.Rows.Count Then
                    For i = 0 To dt.Rows.Count - 1
                        drDT = dt.Rows(i)
                        drDB = dbDT.Rows(i)
                        ' Slots with no new data leave the stored row unchanged.
                        If CInt(drDT(rd.count).ToString) = 0 Then Continue For

                        '--------------- Averaging -----------------
                        drDB(rd.AvgFirstResp) = Math.Round(Avgr(drDB(rd.count), drDB(rd.AvgFirstResp), drDT(rd.count), drDT(rd.AvgFirstResp)), 4)
                        drDB(rd.MaxFirstResp) = Max(CDbl(drDB(rd.MaxFirstResp)), CDbl(drDT(rd.MaxFirstResp)))
                        drDB(rd.MinFirstResp) = MinNon0(CDbl(drDB(rd.MinFirstResp)), CDbl(drDT(rd.MinFirstResp)))
                        '-------------------------------------------
                        drDB(rd.AvgTotalResp) = Math.Round(Avgr(drDB(rd.count), drDB(rd.AvgTotalResp), drDT(rd.count), drDT(rd.AvgTotalResp)), 4)
                        drDB(rd.MaxTotalResp) = Max(CDbl(drDB(rd.MaxTotalResp)), CDbl(drDT(rd.MaxTotalResp)))
                        drDB(rd.MinTotalResp) = MinNon0(CDbl(drDB(rd.MinTotalResp)), CDbl(drDT(rd.MinTotalResp)))

                        ' The count is summed last because Avgr needs the old stored count.
                        drDB(rd.count) = CInt(drDB(rd.count)) + CInt(drDT(rd.count))

                    Next
                    ' dt is reassigned so that DTtoDB writes the merged rows.
                    dt = dbDT
                Else
                    Log("Error -- UpdateRespTimeDB old cnt=" & dbDT.Rows.Count & " new cnt=" & dt.Rows.Count & " for date=" & c_Date _
                    & " name=" & DB.DBName & " t = " & t)
                End If
            End If
            i = DB.DTtoDB(dt)
        End Sub

        ''' <summary>
        ''' Count-weighted mean: Avgr(10, 0.2, 30, 0.4) = (2 + 12) / 40 = 0.35. The caller skips a
        ''' zero CountB, so with non-negative counts the divisor stays positive.
        ''' </summary>
        Function Avgr(ByVal CountA As Integer, ByVal AverageA As Double, ByVal CountB As Integer, ByVal AverageB As Double) As Double
            Return ((AverageA * CountA) + (AverageB * CountB)) / (CountA + CountB)
        End Function
    End Class
End Class
