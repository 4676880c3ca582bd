' Collects the SIP, CSTA and other events decoded in a batch into one list, in the order they
' arrive, and turns that list into the batch's database tables. The constructor registers writer
' callbacks with the batch, choosing H8K or auxiliary tables by device type, and each callback
' later scans the list to fill its DataTable. ReadFilesComplete replays the SIP events into
' clsCSeq, SIPCounts tallies methods and records the time range that BatchDuration reads, and
' EndPointsToDt pairs each REGISTER with the next event on the same Call-ID. Clear resets both the
' list and clsCSeq, while Close empties only the list.
Option Compare Text
Option Explicit On
Option Strict On

Public Class clsEvents
    Implements StandardTasks

    ''' <summary>
    ''' Events in the order Add was called; every index returned by Add and stored in callIdIndices
    ''' points into this list.
    ''' </summary>
    Private c_AllEvents As List(Of EventData)
    Private c_CSeq As clsCSeq
    Private c_Batch As clsBatch

    ''' <summary>
    ''' Filled only by SIPCounts, so BatchDuration sees a real range only after SIPCounts has run.
    ''' </summary>
    Private c_MinTime As Integer
    Private c_MaxTime As Integer

    ''' <summary>
    ''' Maps each Call-ID to the ascending list positions of its events; rebuilt at the start of
    ''' EndPointsToDt so it matches the current list.
    ''' </summary>
    Private callIdIndices As Dictionary(Of String, List(Of Integer))

    ''' <summary>
    ''' The batch then writes the end points, the H8K's CSTA events (both H8K tables go through the
    ''' site's deferred update, which takes H8K batches only), the call associations (Aux for the
    ''' other devices), warning responses and, through clsCSeq, the CSeq, response-time and
    ''' call-time tables. The lowest time starts above every real one, so SIPCounts finds it.
    ''' </summary>
    Public Sub New(ByVal Batch As clsBatch)
        c_Batch = Batch
        c_AllEvents = New List(Of EventData)
        c_CSeq = New clsCSeq(Batch)
        callIdIndices = New Dictionary(Of String, List(Of Integer))
        c_MinTime = Integer.MaxValue
        Batch.AddBatchData(dbTable.EndPoints, AddressOf EndPointsToDt, "", True, True, True, True, "Index,IPNumber|LastRegister|Asc")
        If Batch.bt_CurrentDeviceType = DevType.H8K Then
            Batch.AddBatchData(dbTable.CSTAEvents, AddressOf CSTAtoDT, "", True, True, True, False, "Index|Date|Asc")
            Batch.AddBatchData(dbTable.CallAssociations, AddressOf CallAssociationstoDT, "", True, True, True, False, "Index|Date|Asc")
        Else
            Batch.AddBatchData(dbTable.AuxCallAssociations, AddressOf AuxCallAssociationstoDT, "", True, True, True, True, "Index|Date|Asc")
        End If
        Batch.AddBatchData(dbTable.SIPWarningResponse, AddressOf SIPWarningResptoDB, "", True, True, True, True, "Idx|Date|Asc")
        Batch.AddBatchData(dbTable.CSeq, AddressOf c_CSeq.Save, "", True, True, True, True, "Idx|StartTime|Asc")
        Batch.AddBatchData(dbTable.ResponseTimes, AddressOf c_CSeq.RespTime.Save, "", True, True, True, True, "Idx|Date|Asc")
        Batch.AddExtraBatchData(dbTable.ResponseTimes, AddressOf c_CSeq.RespTime.UpdateResptimeDB)
        Batch.AddBatchData(dbTable.CallTimes, AddressOf c_CSeq.CallTiming.Save, "", True, True, True, True, "Idx|StartTime|Asc")
    End Sub

    ''' <summary>
    ''' Shared, so it needs no instance; returns the DataTables.Add result for the six tables
    ''' handled here and hands any other type to clsCSeq.InitTables.
    ''' </summary>
    Public Shared Function InitTables(ByVal Type As Ixlaria.dbTable) As Boolean
        If Type = dbTable.Events Then Return DataTables.Add("Events", "Time,D|Usec,I|Direction,S,10|Files,I|Event,S,10|Type,S,10|To DN,S,15|From DN,S,15|CSeq,S,20|CallID,S,182|Misc,S,40", "Date|Usec", "", Agging.None, False)
        If Type = dbTable.EndPoints Then Return DataTables.Add("EndPoints", "Index,A|IP,S,64|DN,S,32|CallID,S,128|Dispostion,S,16|CType,S,16|UserAgent,S,64|LastRegister,D|NextRegisterDue,D|Files,S,32|IPNumber,I", "Index|DN|IP|CallID|IPNumber|LastRegister|NextRegisterDue", "LastRegister", Agging.Normal, True)
        If Type = dbTable.CSTAEvents Then Return DataTables.Add("CSTAEvents", "Index,A|Date,T|Type,S,32|MonitorID,S,32|CSTAID,S,64|Calling,S,64|Called,S,64|File,I|Transaction,S,8", "Index|Date|MonitorID|CSTAID", "Date", Agging.Normal, True)
        If Type = dbTable.AuxCallAssociations Then Return DataTables.Add("AuxCallAssociations", "Index,A|Date,D|CallIDA,S,128|CallIDB,S,128|Disposition,S,16|DNA,S,32|DNB,S,32|Device,S,24", "Index|CallIDA|CallIDB|Date|DNA|DNB|Device", "Date", Agging.Normal, True)
        If Type = dbTable.CallAssociations Then Return DataTables.Add("CallAssociations", "Index,A|Date,D|CallIDA,S,128|CallIDB,S,128|Disposition,S,16|DNA,S,32|DNB,S,32", "Index|CallIDA|CallIDB|Date|DNA|DNB", "Date", Agging.Normal, True)
        If Type = dbTable.SIPWarningResponse Then Return DataTables.Add(dbTable.SIPWarningResponse.ToString, "Idx,A|Date,D|CallID,S,128|File,S,16|Response,S,16|DN,S,32|IP,S,64|Warning,S,128", "Idx|DN|Warning", "Date", Agging.Normal, True)
        Return clsCSeq.InitTables(Type)
    End Function
    Public Sub Clear() Implements StandardTasks.Clear
        'Clear all the data
        c_AllEvents.Clear()
        ' Unlike Close, this also resets the CSeq tracker, passing a fixed early date.
        c_CSeq.Clear(#1/1/1980#)
    End Sub
    Public Sub Close() Implements StandardTasks.Close
        c_AllEvents.Clear()

    End Sub
    Public Function Count() As Integer
        'Number of events
        Return c_AllEvents.Count
    End Function
    ''' <summary>
    ''' Counts events per SIPMethod value and, in the same pass, widens c_MinTime and c_MaxTime.
    ''' ReDim takes an upper bound, so the array has one more slot than the enum has members. Every
    ''' event is counted, non-SIP ones included, in the slot of whatever SIPMethod value it holds.
    ''' </summary>
    Public Function SIPCounts() As Integer()
        Dim e As EventData
        Dim Cnt As Integer() 'Counts for each SIP message
        Dim Size As Integer = [Enum].GetValues(GetType(SIPMethod)).Length

        ReDim Cnt(Size)
        For Each e In c_AllEvents
            Cnt(e.SIPMethod) += 1
            If e.NumSec < c_MinTime Then c_MinTime = e.NumSec
            If e.NumSec > c_MaxTime Then c_MaxTime = e.NumSec

        Next


        Return Cnt
    End Function
    Public Sub ReadFilesComplete() Implements StandardTasks.ReadFilesComplete

        ' Resets clsCSeq to the batch start date before replaying the SIP events in list order,
        ' which feeds the CSeq, response-time and call-time data.
        c_CSeq.Clear(c_Batch.bt_Files.GetBatchStartDate)

        Dim i As Integer

        For i = 0 To c_AllEvents.Count - 1
            If c_AllEvents(i).Evt = EventType.SIP Then c_CSeq.Add(c_AllEvents(i))
        Next
    End Sub
    Public Function Name() As String Implements StandardTasks.Name
        Return "Events - End Points, Call Associations"
    End Function
    ''' <summary>
    ''' Returns the seconds between c_MinTime and c_MaxTime, or 1 for an empty list. Example: if
    ''' SIPCounts has not run, the range is 0 minus Integer.MaxValue, which is negative, so a
    ''' warning is logged and 1 is returned.
    ''' </summary>
    Public Function BatchDuration() As Double
        'What are the max and min numsec values for this batch
        If c_AllEvents.Count < 1 Then Return 1

        Dim Duration As Double = c_MaxTime - c_MinTime


        ' Spans of 10 seconds or less, or over 26 hours (93600 seconds), are logged but still
        ' returned, unless they are zero or negative.
        If Duration <= 10 Or Duration > 26 * 60 * 60 Then 'something is wrong
            Log("Warning -- Duration for Batch is wrong Seconds=" & Duration & " File=" & c_Batch.bt_Files.FirstFile.ExtFileName & _
            " low=" & ToDate(c_AllEvents(0).NumSec) & " high=" & ToDate(c_AllEvents(c_AllEvents.Count - 1).NumSec) & DumpBatch(c_Batch))
            If Duration <= 0 Then Duration = 1
        End If

        Return Duration
    End Function
    ''' <summary>
    ''' Returns the new event's index in c_AllEvents. The device name comes from the batch's current
    ''' file, so the call must happen while that file is current; SIPMethod and the name fields are
    ''' not set here.
    ''' </summary>
    Public Function Add(ByVal NumSec As Integer, ByVal USec As Integer, ByVal FileID As Integer, ByVal [Event] As EventType, _
        ByVal Direction As MessageDirection, ByVal Type As String, ByVal DN_From As String, ByVal DN_To As String, _
        ByVal ID As String, ByVal MiscData As String, ByVal CSeq As String) As Integer
        'Record a new event
        Dim T As New EventData
        T.NumSec = NumSec : T.USec = USec : T.Evt = [Event] : T.Direction = Direction : T.Type = Type
        T.DN_From = DN_From : T.DN_To = DN_To : T.ID = ID : T.File = FileID : T.MiscData = MiscData
        T.CSeq = CSeq

        T.DeviceName = c_Batch.bt_Files.CurrentFile.DeviceName
        c_AllEvents.Add(T)

        Return c_AllEvents.Count - 1
    End Function
    ''' <summary>
    ''' Like the general Add, but the fields come from the parsed SIP message and Evt is always SIP.
    ''' </summary>
    Public Function Add(ByVal SIP As clsSIPParse, ByVal NumSec As Integer, ByVal USec As Integer, ByVal FileID As Integer, _
        ByVal Direction As MessageDirection, ByVal MiscData As String) As Integer
        'Record a new SIP Event
        Dim T As New EventData
        Dim TID As String = SIP.XSiemensTID

        T.NumSec = NumSec : T.USec = USec : T.Evt = EventType.SIP : T.Direction = Direction
        T.SIPMethod = SIP.SIPMethod : T.Type = SIP.MSGType
        T.DN_From = SIP.FromDN : T.DN_To = SIP.ToDN : T.ID = SIP.CallID : T.File = FileID : T.MiscData = MiscData
        T.CSeq = SIP.CSeq

        T.DeviceName = c_Batch.bt_Files.CurrentFile.DeviceName
        T.FromName = SIP.FromName : T.ToName = SIP.ToName
        T.ContactName = SIP.ContactName : T.PAssertedName = SIP.PAssertedName

        ' Only INVITEs that carry a non-empty TID are passed to the batch's TID mapping, together
        ' with the event time, Call-ID and device.
        If Not SIP.XSiemensTID = "" And SIP.SIPMethod = SIPMethod.INVITE Then
            c_Batch.bt_TID_Mapping.Add(NumSec, USec, SIP.XSiemensTID, SIP.CallID, c_Batch.bt_Files.CurrentFile.DeviceName)
        End If

        c_AllEvents.Add(T)

        Return c_AllEvents.Count - 1
    End Function

    Friend Sub SIPWarningResptoDB(ByVal dt As DataTable)

        For Each c As EventData In c_AllEvents
            If c.Evt = EventType.SIPWarningResp Then

                ' The message text is cut to 128 characters to fit the Warning column.
                dt.Rows.Add(New Object() {0, ToDate(c.NumSec), c.ID, c.File, c.Type, c.DN_From, c.CSeq, TruncateStr(c.MiscData, 128, ",,")})
            End If
        Next

    End Sub
    Private Sub EventstoDt(ByVal dt As DataTable)
    End Sub
    Private Sub CSTAtoDT(ByVal dt As DataTable)
        'Write the CSTA events to the DataTable
        Dim c As EventData

        For Each c In c_AllEvents
            Try
                If c.MiscData Is Nothing Then Continue For
                ' Skips events without misc data, non-CSTA events and RequestSystemStatus types; a
                ' row that fails is logged and the loop goes on.
                If Not (c.Evt = EventType.CSTA And Not c.Type.StartsWith("RequestSystemStatus")) Then Continue For
                ' The Transaction column gets 0 when the CSeq text is empty.
                dt.Rows.Add(New Object() {0, ToDate(c.NumSec, c.USec), TruncateStr(c.Type, 32, "..."), c.MiscData, TruncateStr(c.ID, 64, "..."), TruncateStr(c.DN_From, 64, ".."), TruncateStr(c.DN_To, 64, "..."), c.File, IIf(c.CSeq.Equals(""), 0, c.CSeq)})
            Catch ex As Exception
                Log("FENNOTIX. CSTA to Dt Exception: err:" & CleanPrintable(ex.Message))
            End Try

        Next

        ' The filled table is also queued on the site's deferred database update.
        c_Batch.bt_Site.DeferredDBUpdate.Add(dt)

    End Sub
    Private Sub CallAssociationstoDT(ByVal dt As DataTable)
        'Build the Call Association DataTable

        Dim ca As New clsCallAssociations(c_Batch, c_AllEvents, c_Batch.bt_StartDate)

        ' Rows come from clsCallAssociations built over the full event list and the batch start
        ' date; the table is then queued for deferred update as well.
        ca.CallAssoiationstoDT(dt)

        c_Batch.bt_Site.DeferredDBUpdate.Add(dt)

    End Sub
    Private Sub AuxCallAssociationstoDT(ByVal dt As DataTable)
        'Build the Call Association DataTable

        Dim ca As New clsCallAssociations(c_Batch, c_AllEvents, c_Batch.bt_StartDate)

        ' OSB devices use the open-branch variant; unlike the H8K writers, this table is not
        ' queued for deferred update.
        If c_Batch.bt_CurrentDeviceType = DevType.OSB Then
            ca.AuxCallAssociationstoDBforOpenBranch(dt)
        Else
            ca.AuxCallAssociationstoDB(dt)
        End If

    End Sub
    Friend Sub FixCSeqDups(ByVal Batch As clsBatch, ByVal DB As DataBase)
        c_CSeq.FixDupsCSeq(Batch, DB)
    End Sub
    ''' <summary>
    ''' Returns the index of the next event after Start with the same ID, or -1 when none follows.
    ''' </summary>
    Private Function GetAck(ByVal Start As Integer) As Integer
        Dim ID As String = c_AllEvents(Start).ID
        Dim i As Integer

        For i = Start + 1 To c_AllEvents.Count - 1

            If c_AllEvents(i).ID.Equals(ID) Then Return i

        Next

        Return -1
    End Function
    ''' <summary>
    ''' Pads on the left when S is short. Example: S "ab", Len 4 becomes six characters, and Mid
    ''' from position 3 returns two spaces followed by ab.
    ''' </summary>
    Private Function GetLast(ByVal S As String, ByVal Len As Integer) As String
        'Use this funciton instead of Right$

        If S.Length < Len Then S = Space(Len) & S
        Return Mid$(S, S.Length - Len + 1, Len)
    End Function
    ''' <summary>
    ''' Writes every event as one CSV row, but only when the Make CAP and Event File option is on;
    ''' the time column holds whole seconds and USec has its own column.
    ''' </summary>
    Public Sub SaveEventData(ByVal fn As String)

        If Not c_Batch.bt_Opt_Make_Cap_Event_Files Then
            Log("Will not make Event File since the 'Make CAP and Event File' option is not set")
            Return
        End If
        UpdateMainStatus("Start SaveEventData events=" & c_AllEvents.Count, True)
        GC.Collect()
        Dim Time As New clsProgramTimer("SaveEventData", True)
        Dim Cnt As Integer = 0
        Dim CSV As New clsCSVLogger(fn, "Time,Usec,Direction,Event,Type,To DN,From DN,CSeq,CallID,Miscellaneous")
        For Each E As EventData In c_AllEvents
            CSV.WriteValues(ToDate(E.NumSec).ToString, E.USec.ToString, E.Direction.ToString, E.Evt.ToString, E.Type, CleanCSV(E.DN_To, False, False), CleanCSV(E.DN_From, False, False), E.CSeq, E.ID, E.MiscData)
            Cnt += 1
            ' Progress is reported every 50,000 rows.
            If Cnt Mod 50000 = 0 Then Time.Intermediate("SaveEventData cnt=" & Cnt) : UpdateMainStatus("SaveEventData cnt=" & Cnt, False)
        Next
        CSV.Close()
        Time.Finished("Finished SaveEventData with" & Cnt & " lines")
    End Sub
    ''' <summary>
    ''' For each REGISTER, finds the next event on the same Call-ID. Only when that event is a 200
    ''' OK is an endpoint row written, with IP, user agent and line type taken from the REGISTER and
    ''' the expiry taken from the reply.
    ''' </summary>
    Private Sub EndPointsToDt(ByVal dt As DataTable)
        Dim cnt As Integer = 0
        Dim i, j As Integer
        Dim RegisterExpires As Date
        Dim RegisterExpiresDue As Integer
        Dim UserAgent As String
        Dim LineType As String
        Dim IPAddress As String
        Dim ExpiredStr As String
        Dim RegisterDateTime As Date
        Dim e As EventData

        Try
            callIdIndices = New Dictionary(Of String, List(Of Integer))
            ' Indices are added in ascending order, and GetFirstIndexAfterOffset relies on that to
            ' find the earliest later event.
            For i = 0 To c_AllEvents.Count - 1
                AddIndex(callIdIndices, c_AllEvents(i).ID, i)
            Next

            For i = 0 To c_AllEvents.Count - 1
                e = c_AllEvents(i)
                ' String.Equals is ordinal, so Option Compare Text does not make this match
                ' case-insensitive.
                If e.Type.Equals("REGISTER") Then
                    j = GetFirstIndexAfterOffset(callIdIndices, c_AllEvents(i).ID, i)
                    If j > 0 Then
                        If c_AllEvents(j).Type.Equals("200 OK") Then
                            UserAgent = TruncateStr(GetSubstr(e.MiscData, "useragent=", ";"), 64, "...")
                            LineType = GetSubstr(e.MiscData, "linetype=", ";")
                            IPAddress = GetIPfromString(e.MiscData)

                            ' Example: if the text after expires= reads 3600;q=1, the split leaves
                            ' 3600, so NextRegisterDue is the register time plus one hour; text
                            ' cut at a pipe is handled the same way.
                            ExpiredStr = GetSubstr(c_AllEvents(j).MiscData, "expires=")
                            If ExpiredStr.Contains(";") Then
                                ExpiredStr = ExpiredStr.Split(";"c)(0)
                            End If
                            If ExpiredStr.Contains("|") Then
                                ExpiredStr = ExpiredStr.Split("|"c)(0)
                            End If
                            RegisterExpiresDue = toInt(ExpiredStr, 0)
                            RegisterDateTime = ToDate(e.NumSec)
                            RegisterExpires = ToDate(e.NumSec + RegisterExpiresDue)
                            dt.Rows.Add(New Object() {0, IPAddress, e.DN_From, e.ID, "Register", LineType, UserAgent, RegisterDateTime, RegisterExpires, e.File, 0})

                            ' The batch's interval tracker, when there is one, gets the same
                            ' register span.
                            If c_Batch.bt_Interval IsNot Nothing Then c_Batch.bt_Interval.AddRegister(e.ID, RegisterDateTime, RegisterExpires)
                            cnt += 1

                        End If
                    End If
                End If ' e.Type.Equals("REGISTER")
            Next
        Catch ex As Exception
            ' One Try covers the whole scan, so an exception stops it and only the rows added so
            ' far are kept.
            Log("EndPointstoDB", ex, "")
        End Try
    End Sub
    Private Sub AddIndex(ByRef idIndices As Dictionary(Of String, List(Of Integer)), ByVal id As String, ByVal index As Integer)
        If Not idIndices.ContainsKey(id) Then
            idIndices.Add(id, New List(Of Integer))
        End If

        idIndices(id).Add(index)
    End Sub

    ''' <summary>
    ''' Returns the first stored index greater than offset, or -1 for an unknown ID; since the lists
    ''' are ascending, that is the nearest later event.
    ''' </summary>
    Public Function GetFirstIndexAfterOffset(ByVal idIndices As Dictionary(Of String, List(Of Integer)), ByVal id As String, ByVal offset As Integer) As Integer
        If idIndices.ContainsKey(id) Then
            Dim indices = idIndices(id)
            For Each i In indices
                If i > offset Then Return i
            Next
        End If
        Return -1
    End Function
End Class
