Option Compare Text

Imports System.Data

''' <summary>
''' The site's 15-minute statistics for the whole system (IP 8.0.0.0), one Interval row a slot and
''' 96 a day, as clsIntervalGraph draws them: calls by disposition, calls talking, registered lines,
''' SIP requests and RTP quality. Modelled on clsBranchInterval: the site keeps one instance, each
''' H8K batch adds to the day's rows, and they are written back after the batch.
''' </summary>
Public Class clsInterval
    Implements StandardTasks

    Public Shared Function InitTables(ByVal tbl As dbTable) As Boolean
        If tbl = dbTable.Interval Then
            Return DataTables.Add(dbTable.Interval.ToString,
                                  "Index,A|Date,D|IP,S,32|Total,I|Answered,I|Abandoned,I|Incomplete,I|ErroredCalls,I|RegisteredLines,F|Registers,I" _
                                  & "|StableCalls,I|RegisterErrors,I|PacketsSent,F|PacketsRecv,F|Lost,F|Jitter,F|Delay,F|Duplicate,F|Valid,I" _
                                  & "|IneffectiveCalls,I|DeltaRegisters,F|Options,I|Notify,I|Subscribe,I|AverageRegistered,F",
                                  "Index|Date", "Date", Agging.Normal, True)
        End If
        Return False
    End Function

    Private Const SlotSec As Integer = 15 * 60
    Private c_Batch As clsBatch
    Private c_DT As DataTable
    Private c_StartDay As DateTime
    Private c_StartNumSeconds As Integer
    Private c_BatchStartNumSec As Integer
    Private c_LastNumSec As Integer
    ''' <summary>
    ''' Per call ID the registration time and its expiry, and the answer and release times of
    ''' answered calls (release 0 while the call talks), in seconds; kept for the day.
    ''' </summary>
    Private c_Registers As New Dictionary(Of String, Integer())
    Private c_Calls As New Dictionary(Of String, Integer())
    Private c_QoSCallIDs As New HashSet(Of String)

    Public Sub StartBatch(ByVal Batch As clsBatch)
        c_Batch = Batch
        c_Batch.AddBatchData(dbTable.Interval, AddressOf toDT, "", True, True, True, False, "Index|Date|Asc")
        c_Batch.AddExtraBatchData(dbTable.Interval, AddressOf SaveAllDataforBatch)
    End Sub

    ''' <summary>
    ''' Reads the day of Start from the database (or makes its 96 rows) when the day changes; the
    ''' counts of the day so far are kept.
    ''' </summary>
    Friend Sub StartofBatch(ByVal Start As DateTime, ByVal db As modDataBase.DataBase, ByVal Name As String, ByVal Batch As clsBatch)
        c_Batch = Batch
        Dim MyDay As DateTime = GetDay(Start)
        c_BatchStartNumSec = NumSeconds(Start)
        If MyDay = c_StartDay AndAlso c_DT IsNot Nothing Then Return
        c_StartDay = MyDay
        c_StartNumSeconds = NumSeconds(MyDay)
        c_Calls.Clear()
        c_QoSCallIDs.Clear()
        For Each ID As String In New List(Of String)(c_Registers.Keys)
            If c_Registers(ID)(1) <= c_StartNumSeconds Then c_Registers.Remove(ID)
        Next
        c_DT = Nothing
        If db IsNot Nothing AndAlso db.isDataBaseOpen Then
            c_DT = db.DBtoDT(DaySQL() & " order by `Date` asc", dbTable.Interval.ToString)
            If c_DT IsNot Nothing AndAlso c_DT.Rows.Count <> 96 Then c_DT = Nothing
        End If
        If c_DT Is Nothing Then c_DT = MakeNewDT()
        Log("Interval for " & Name & " day " & Format(MyDay, "yyyy-MM-dd") & " rows=" & c_DT.Rows.Count)
    End Sub

    Private Function DaySQL() As String
        Return FormSQL("select * from %t% where %rDate and %cIP = '%v'", dbTable.Interval.ToString, c_StartDay, IP8)
    End Function

    Private Function MakeNewDT() As DataTable
        Dim dt As DataTable = DataTables.InitDT(dbTable.Interval)
        For i As Integer = 0 To 95
            Dim dr As DataRow = dt.NewRow
            For c As Integer = 3 To dt.Columns.Count - 1
                dr(c) = 0
            Next
            dr("Index") = 0
            dr("Date") = c_StartDay.AddSeconds(i * SlotSec)
            dr("IP") = IP8
            dt.Rows.Add(dr)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' The slot of a time of the day, -1 outside it.
    ''' </summary>
    Private Function Slot(ByVal NumSec As Integer) As Integer
        If c_DT Is Nothing Then Return -1
        Dim idx As Integer = (NumSec - c_StartNumSeconds) \ SlotSec
        If NumSec < c_StartNumSeconds Or idx > 95 Then Return -1
        Return idx
    End Function

    Private Shared Function Value(ByVal dr As DataRow, ByVal Column As String) As Double
        If IsDBNull(dr(Column)) Then Return 0
        Return CDbl(dr(Column))
    End Function

    Private Sub Peg(ByVal NumSec As Integer, ByVal Column As String, Optional ByVal Add As Double = 1)
        Dim idx As Integer = Slot(NumSec)
        If idx < 0 Then Return
        Dim dr As DataRow = c_DT.Rows(idx)
        dr(Column) = Value(dr, Column) + Add
    End Sub

    ''' <summary>
    ''' A call's disposition, counted in the slot it started in.
    ''' </summary>
    Public Sub AddWithDispostion(ByVal StartTime As DateTime, ByVal Disposition As String, ByVal Messages As String, ByVal CallID As String)
        Dim Column As String
        Select Case Disposition
            Case "Answered", "Talking" : Column = "Answered"
            Case "Abandoned" : Column = "Abandoned"
            Case "Incomplete" : Column = "Incomplete"
            Case "Busy", "Call Forward", "DoNotDisturb" : Column = "IneffectiveCalls"
            Case Else
                ' Register, Subscribe, Notify, Options and Publish exchanges are no calls.
                If Not Disposition.StartsWith("Error ") OrElse Not IsNumeric(Disposition.Substring(6)) Then Return
                Column = "ErroredCalls"
        End Select
        Dim NumSec As Integer = NumSeconds(StartTime)
        Peg(NumSec, "Total")
        Peg(NumSec, Column)
    End Sub

    ''' <summary>
    ''' SIP requests by method; responses of 300 and above to a REGISTER are register errors.
    ''' </summary>
    Public Sub AddSIPEvent(ByVal NumSec As Integer, ByVal SIP As clsSIPParse, ByVal FirstMessage As Boolean, ByVal ipa As Net.IPEndPoint, ByVal ipb As Net.IPEndPoint)
        If NumSec > c_LastNumSec Then c_LastNumSec = NumSec
        Select Case SIP.SIPMethod
            Case SIPMethod.OPTIONS : Peg(NumSec, "Options")
            Case SIPMethod.NOTIFY : Peg(NumSec, "Notify")
            Case SIPMethod.SUBSCRIBE : Peg(NumSec, "Subscribe")
            Case SIPMethod.REGISTER : Peg(NumSec, "Registers")
            Case SIPMethod.Status
                If SIP.StatusCode >= 300 AndAlso SIP.CSeq.Contains("REGISTER") Then Peg(NumSec, "RegisterErrors")
        End Select
    End Sub

    ''' <summary>
    ''' A line registered from Registered until Expires (the latest registration of the call ID).
    ''' </summary>
    Public Sub AddRegister(ByVal ID As String, ByVal Registered As DateTime, ByVal Expires As DateTime)
        c_Registers(ID) = New Integer() {NumSeconds(Registered), NumSeconds(Expires)}
    End Sub

    ''' <summary>
    ''' An answered call, with its answer and release second (0 while it still talks).
    ''' </summary>
    Public Sub AddCall(ByVal CallID As String, ByVal AnswerSec As Integer, ByVal ReleaseSec As Integer)
        c_Calls(CallID) = New Integer() {AnswerSec, ReleaseSec}
        If ReleaseSec > c_LastNumSec Then c_LastNumSec = ReleaseSec
    End Sub

    ''' <summary>
    ''' One call's RTP report: packets add up, jitter and delay average over the valid reports. A
    ''' second report of a call counts as a duplicate only.
    ''' </summary>
    Public Sub AddQoSData(ByVal NumSec As Integer, ByVal PS As Integer, ByVal PR As Integer, ByVal PL As Integer, ByVal JI As Integer, ByVal LA As Integer, ByVal DU As Integer, ByVal CallID As String)
        Dim idx As Integer = Slot(NumSec)
        If idx < 0 Then Return
        Dim dr As DataRow = c_DT.Rows(idx)
        If Not c_QoSCallIDs.Add(CallID) Then
            dr("Duplicate") = Value(dr, "Duplicate") + 1
            Return
        End If
        Dim n As Double = Value(dr, "Valid") + 1
        dr("Valid") = n
        dr("PacketsSent") = Value(dr, "PacketsSent") + PS
        dr("PacketsRecv") = Value(dr, "PacketsRecv") + PR
        dr("Lost") = Value(dr, "Lost") + PL
        dr("Jitter") = Value(dr, "Jitter") + (JI - Value(dr, "Jitter")) / n
        dr("Delay") = Value(dr, "Delay") + (LA - Value(dr, "Delay")) / n
    End Sub

    ''' <summary>
    ''' For the slots of this batch: the calls talking and the lines registered at some time in the
    ''' slot, the average of lines registered over it, and the change from the slot before.
    ''' </summary>
    Private Sub UpdateSlots()
        Dim First As Integer = Math.Max(0, Slot(Math.Max(c_BatchStartNumSec, c_StartNumSeconds)))
        Dim Last As Integer = Slot(c_LastNumSec)
        If Last < 0 Then Last = 95
        For idx As Integer = First To Last
            Dim SlotStart As Integer = c_StartNumSeconds + idx * SlotSec
            Dim SlotEnd As Integer = SlotStart + SlotSec
            Dim Stable As Integer = 0
            For Each c As Integer() In c_Calls.Values
                Dim Released As Integer = c(1)
                If Released <= 0 Then Released = c_LastNumSec
                If c(0) < SlotEnd AndAlso Released >= SlotStart Then Stable += 1
            Next
            Dim Lines As Integer = 0
            Dim Seconds As Double = 0
            For Each r As Integer() In c_Registers.Values
                If r(0) >= SlotEnd OrElse r(1) <= SlotStart Then Continue For
                Lines += 1
                Seconds += Math.Min(r(1), SlotEnd) - Math.Max(r(0), SlotStart)
            Next
            Dim dr As DataRow = c_DT.Rows(idx)
            dr("StableCalls") = Stable
            dr("RegisteredLines") = Lines
            dr("AverageRegistered") = Seconds / SlotSec
            If idx > 0 Then dr("DeltaRegisters") = Lines - Value(c_DT.Rows(idx - 1), "RegisteredLines")
        Next
    End Sub

    ''' <summary>
    ''' The day's rows, for the grid and the CSV; SaveAllDataforBatch writes the database. It runs
    ''' after the call and end-point tables, which add the batch's calls and registrations.
    ''' </summary>
    Private Sub toDT(ByVal dt As DataTable)
        If c_DT Is Nothing Then Return
        UpdateSlots()
        For Each dr As DataRow In c_DT.Rows
            dt.Rows.Add(dr.ItemArray)
        Next
    End Sub

    ''' <summary>
    ''' New rows get their Index from the table's next one; rows read back are updated. Where the
    ''' database no longer holds them, the day is written anew.
    ''' </summary>
    Private Sub SaveAllDataforBatch(ByVal DT As DataTable, ByVal db As modDataBase.DataBase)
        If c_DT Is Nothing Then Return
        If CInt(c_DT.Rows(0)("Index")) = 0 Then FixUpIndexes(db)
        If db.DTtoDB_DataAdapter(DaySQL(), c_DT, False) = -1 Then
            db.Execute(Replace(DaySQL(), "select *", "Delete"))
            Dim NewDT As DataTable = c_DT.Clone
            For Each dr As DataRow In c_DT.Rows
                NewDT.Rows.Add(dr.ItemArray)
            Next
            c_DT = NewDT
            FixUpIndexes(db)
            db.DTtoDB_DataAdapter(DaySQL(), c_DT, False)
        End If
    End Sub

    Private Sub FixUpIndexes(ByVal db As modDataBase.DataBase)
        Dim idx As Integer = db.GetAutoIncrement(dbTable.Interval.ToString)
        For Each dr As DataRow In c_DT.Rows
            dr("Index") = idx
            idx += 1
        Next
    End Sub

    ''' <summary>
    ''' Before the batch's files are read: its last time starts at its first.
    ''' </summary>
    Private Sub Clear() Implements StandardTasks.Clear
        c_LastNumSec = c_BatchStartNumSec
    End Sub
    ''' <summary>
    ''' The site keeps this instance: the finished batch is let go.
    ''' </summary>
    Private Sub Close() Implements StandardTasks.Close
        c_Batch = Nothing
    End Sub
    ''' <summary>
    ''' The span the batch's files were read over bounds the slots UpdateSlots works out.
    ''' </summary>
    Private Sub ReadFilesComplete() Implements StandardTasks.ReadFilesComplete
        If c_Batch Is Nothing OrElse c_Batch.bt_Files Is Nothing OrElse c_Batch.bt_Files.Count = 0 Then Return
        c_BatchStartNumSec = Math.Min(c_BatchStartNumSec, NumSeconds(c_Batch.bt_Files.GetBatchStartDate))
        c_LastNumSec = Math.Max(c_LastNumSec, NumSeconds(c_Batch.bt_Files.GetBatchEndDate))
    End Sub
    Private Function Name() As String Implements StandardTasks.Name
        Return "Interval"
    End Function
End Class
