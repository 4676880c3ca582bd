' Keeps per-device call counters for a day, split into 96 fifteen-minute rows per branch or
' gateway, and writes the changed rows to a database table. StartofBatch loads the branch list
' from the database or a CSV file into c_BranchIP, together with each device's interval table, and
' must run before any SIP event because it sets the day base that every row index is measured
' from. AddSIPEvent sends OPTIONS messages straight to a counter. A first INVITE is parked in
' c_CallIDs under its Call-ID until AddWithDispostion supplies the outcome, which then pegs the
' matching counter in the INVITE's interval. SaveAllDataforBatch recomputes the ratio columns and
' writes only the tables that PegCounter marked Changed.
Option Compare Text

Imports System.Data
Imports Ixlaria.modDateTime

Public Class clsBranchInterval
    Implements StandardTasks
    ''' <summary>
    ''' The numeric values matter: Orig_On through Term_Off are 0 to 3, and UpdateDispositionforCall
    ''' multiplies them by 3 to reach that type's group of three counters, which starts at column 4.
    ''' </summary>
    Public Enum CallType
        Orig_On
        Orig_Off
        Term_On
        Term_Off
        Ignore
        Term_Direct_PH
        Term_Direct_GW
    End Enum
    ''' <summary>
    ''' Rows are read and written by position, so this order must match both the column list in
    ''' InitTable and the value order in MakeNewBranchDT.
    ''' </summary>
    Public Enum ColInterval
        Idx
        Start
        Device_Idx
        Device_IP
        Orig_On_Net_Answered
        Orig_On_Net_AbandOned
        Orig_On_Net_Errored
        Orig_Off_Net_Answered
        Orig_Off_Net_Abandoned
        Orig_Off_Net_Errored
        Term_On_Net_Answered
        Term_On_Net_Abandoned
        Term_On_Net_Errored
        Term_Off_Net_Answered
        Term_Off_Net_Abandoned
        Term_Off_Net_Errored
        Answer_Ratio
        Errored_Ratio
        Abandoned_Ratio
        Option_Normal
        Option_SA
    End Enum
    ''' <summary>
    ''' The positions follow the Branch_Data column list in InitTable, and rows loaded from the
    ''' database or CSV are read by these indexes.
    ''' </summary>
    Public Enum ColData
        Idx
        IP
        Name
        Type
        Answer_Threshold
        Errored_Threshold
        Abandoned_Threshold
        ISActive
    End Enum

    ''' <summary>
    ''' Registers the column layout for either interval or branch-list tables. For any other table
    ''' it falls through and returns the Boolean default, False.
    ''' </summary>
    Public Shared Function InitTable(ByVal tbl As dbTable) As Boolean
        If tbl = dbTable.Branch_Interval Then
            Return DataTables.Add(dbTable.Branch_Interval.ToString _
                                  , "Idx,A|Start,D|Device_Idx,I|Device_IP,S,64" _
                                     & "|orig_on_net_answered,I|orig_on_net_abandoned,I|orig_on_net_errored,I" _
                                     & "|orig_off_net_answered,I|orig_off_net_abandoned,I|orig_off_net_errored,I" _
                                     & "|term_on_net_answered,I|term_on_net_abandoned,I|term_on_net_errored,I" _
                                     & "|term_off_net_answered,I|term_off_net_abandoned,I|term_off_net_errored,I" _
                                     & "|answer_ratio,I|errored_ratio,I|abandoned_ratio,I|Option_Normal,I|Option_SA,I" _
                                  , "Idx|Start|Device_Idx" _
                                  , "Start" _
                                  , Agging.Normal _
                                  , True)

        ElseIf tbl = dbTable.Branch_Data Then
            Return DataTables.Add( _
                dbTable.Branch_Data.ToString, _
                "Idx,A|IP,S,64|Name,S,64|Type,S,8|Answer_Threshold,I|Errored_Threshold,I|Abandoned_Threshold,I|IsActive,I", _
                "Idx|IP", _
                "", _
                Agging.None, _
                True _
                )
        End If
    End Function
    ''' <summary>
    ''' Holds the To IPs seen in OPTIONS messages, each added once.
    ''' </summary>
    Private c_8KIP As New List(Of String)
    ''' <summary>
    ''' Maps a device IP string to its Branch. Hashtable.Item returns Nothing for an unknown key,
    ''' and the lookups below rely on that to skip unknown devices.
    ''' </summary>
    Private c_BranchIP As New Hashtable
    Private c_BranchName As String
    ''' <summary>
    ''' Sorted after every addition, because isBBCGW searches it with BinarySearch, which needs
    ''' sorted input.
    ''' </summary>
    Private c_GWIP As New List(Of String)   'IPs of the gateways.
    Private c_Batch As clsBatch
    Private c_Branches As DataTable
    Private c_StartDay As DateTime
    Private c_StartNumSeconds As Integer

    ''' <summary>
    ''' Maps a Call-ID to the CallInfo recorded at its first INVITE, until a disposition arrives or
    ''' the day changes.
    ''' </summary>
    Private c_CallIDs As New Hashtable
    Private Opt_Create_Branch_Name_Table As Boolean = True
    Private Opt_Debug As Boolean = False

    ''' <summary>
    ''' Starts at the construction time, so the first existing branches file whose creation time
    ''' differs is read once by UpdateBranchFile.
    ''' </summary>
    Private c_LastBranchFile As DateTime = Now
    ''' <summary>
    ''' Holds one device's interval table for the current day. PegCounter sets Changed, and
    ''' SaveAllDataforBatch clears it after writing.
    ''' </summary>
    Public Class Branch
        Friend IP As String
        Friend DT As DataTable
        Friend BranchIndex As Integer
        Friend Changed As Boolean
    End Class
    ''' <summary>
    ''' Hands the batch the callbacks for the branch list and the interval table. The meaning of the
    ''' flag arguments lives in clsBatch.
    ''' </summary>
    Public Sub StartBatch(ByVal Batch As clsBatch)
        c_Batch = Batch
        c_Batch.AddBatchData(dbTable.Branch_Data, AddressOf toDT, "", True, True, True, False, "Idx|Name|Asc")
        c_Batch.AddExtraBatchData(dbTable.Branch_Data, AddressOf SaveAllDataforBatch)
        c_Batch.AddBatchData(dbTable.Branch_Interval, Nothing, "", False, False, True, False, "Idx|Start|Asc")
    End Sub
    Private Sub Close() Implements StandardTasks.Close
    End Sub
    Private Sub Clear() Implements StandardTasks.Clear
    End Sub

    Private Sub ReadFilesComplete() Implements StandardTasks.ReadFilesComplete
    End Sub

    Private Function Name() As String Implements StandardTasks.Name
        Return "BranchInterval"
    End Function

    ''' <summary>
    ''' Must run before each batch's events. On the first call with a database it builds c_BranchIP.
    ''' On every call it moves to a new day when Start falls on a different day, and it then checks
    ''' the branches file for newly added devices.
    ''' </summary>
    Friend Sub StartofBatch(ByVal Start As DateTime, ByVal db As modDataBase.DataBase, ByVal BranchName As String, ByVal Batch As clsBatch)
        Dim AllBranches As String

        Dim MyDay As DateTime = GetDay(Start)
        AllBranches = Batch.bt_SaveDir & "branches.csv"
        If db IsNot Nothing Then
            If c_Branches Is Nothing Then
                c_Branches = db.DBtoDT(dbTable.Branch_Data.ToString)
                ' An empty branch-list table is seeded from branches.csv in the save directory and
                ' written back, so later runs read it from the database.
                If c_Branches.Rows.Count = 0 AndAlso IO.File.Exists(AllBranches) Then
                    CSVtoDT(AllBranches, c_Branches)
                    db.DTtoDB(c_Branches)
                End If

                Dim dr As DataRow, IP As String, Type As String, binfo As Branch, cnt As Integer, SQL As String
                For Each dr In c_Branches.Rows
                    IP = dr.Item(ColData.IP).ToString
                    Type = dr.Item(ColData.Type).ToString.ToLower
                    ' Only rows typed branch or gw become counted devices. Gateways appear both
                    ' here and in c_GWIP.
                    If Type.Equals("branch") Or Type.Equals("gw") Then
                        binfo = New Branch
                        binfo.IP = IP
                        binfo.BranchIndex = dr(ColData.Idx)
                        SQL = FormSQL( _
                        "select * from %t% where %rStart and %cDevice_Idx = %v" _
                        , dbTable.Branch_Interval.ToString _
                        , MyDay _
                        , binfo.BranchIndex _
                                     )
                        binfo.DT = db.DBtoDT(SQL, dbTable.Branch_Interval.ToString)
                        cnt = binfo.DT.Rows.Count
                        ' Hashtable.Add throws on a key that already exists, so two branch or gw
                        ' rows with the same IP stop this load.
                        c_BranchIP.Add(IP, binfo)
                    End If
                    If Type.Equals("gw") Then
                        c_GWIP.Add(IP)
                    End If
                Next
                c_GWIP.Sort()
                Log("Read in all of the Branch Interval Table Branches= " & c_Branches.Rows.Count & " GW=" & c_GWIP.Count)
            ElseIf c_Branches.Rows.Count = 0 Then
                c_Branches = DataTables.InitDT(dbTable.Branch_Data)
            Else
                Dim cnt As Integer = db.Count(dbTable.Branch_Data.ToString)
                If cnt = 0 Then
                    db.DTtoDB(c_Branches)
                End If
            End If
        Else
            ' Without a database, the branch list comes from the application folder and every
            ' device gets blank rows. An error is logged only in automatic mode.
            If c_Batch IsNot Nothing AndAlso c_Batch.bt_Mode = ProgramMode.Automatic Then
                Log("Error -- clsBranchInterval.StartofBatch - DB is not open")
            End If
            c_Branches = DataTables.InitDT(dbTable.Branch_Data)
            CSVtoDT(AppPath & "branches.csv", c_Branches)
            AddBranches(c_Branches, MyDay, Nothing)
        End If

        ' This also runs on the first call, while c_StartDay still holds its default value. It
        ' replaces every branch table with 96 blank rows, except complete tables just loaded from
        ' the database on the first call, and forgets calls still waiting for a disposition.
        If MyDay <> c_StartDay Then
            ' c_StartDay still equal to the default DateTime marks the first call. Only then are
            ' database-loaded tables allowed to survive.
            Dim FirstDay As Boolean = (c_StartDay = Nothing)
            c_StartDay = MyDay
            ' This value is the base that Get15MinIdx subtracts from each event time.
            c_StartNumSeconds = NumSeconds(c_StartDay)
            Dim Obj As Object, binfo As Branch
            For Each Obj In c_BranchIP.Keys
                binfo = c_BranchIP.Item(Obj)
                If Not FirstDay OrElse db Is Nothing OrElse binfo.DT Is Nothing OrElse binfo.DT.Rows.Count <> 96 Then
                    ' c_StartDay was updated above so that MakeNewBranchDT stamps the new day's
                    ' times into the fresh rows.
                    binfo.DT = MakeNewBranchDT(binfo.BranchIndex, binfo.IP)
                End If
            Next
            c_CallIDs.Clear()

            GC.Collect()
        End If
        ' Runs on every call, so edits to the branches file take effect at the next batch without
        ' a restart.
        UpdateBranchFile(c_StartDay, AllBranches, db)
    End Sub
    Private Sub UpdateBranchFile(ByVal StartDay As DateTime, ByVal FileName As String, ByVal db As modDataBase.DataBase)
        If Not IO.File.Exists(FileName) Then Exit Sub
        Dim Filetime As DateTime = IO.File.GetCreationTime(FileName)
        ' A file is reread only when its creation time changes, so rewriting it in place without
        ' changing that time goes unnoticed.
        If Filetime = c_LastBranchFile Then Exit Sub

        Log("Update the Branch File=" & FileName & " with Date=" & Filetime)
        Dim DT As DataTable = DataTables.InitDT(dbTable.Branch_Data)
        modGeneral.CSVtoDT(FileName, DT)
        c_LastBranchFile = Filetime
        AddBranches(DT, StartDay, db)
        Log("Read in all of the Branch Interval Table Branches =" & c_BranchIP.Count & " GW=" & c_GWIP.Count)

    End Sub
    ''' <summary>
    ''' Adds the branch and gw rows of DT whose IP is new, with that day's interval rows from db, or
    ''' blank rows without one.
    ''' </summary>
    Private Sub AddBranches(ByVal DT As DataTable, ByVal StartDay As DateTime, ByVal db As modDataBase.DataBase)
        Dim dr As DataRow, IP As String, Type As String, binfo As Branch, cnt As Integer, SQL As String
        For Each dr In DT.Rows
            IP = dr.Item(ColData.IP).ToString
            Type = dr.Item(ColData.Type).ToString.ToLower
            If Type.Equals("branch") Or Type.Equals("gw") Then
                ' Devices already present keep their table and index, even if the new file gives
                ' the IP a different Idx.
                binfo = c_BranchIP.Item(IP)
                If binfo Is Nothing Then
                    binfo = New Branch
                    binfo.IP = IP
                    binfo.BranchIndex = dr(ColData.Idx)
                    SQL = FormSQL( _
                              "select * from %t% where %rStart and %cDevice_Idx = %v" _
                              , dbTable.Branch_Interval.ToString _
                              , StartDay _
                              , binfo.BranchIndex _
                                )
                    If db IsNot Nothing Then
                        binfo.DT = db.DBtoDT(SQL, dbTable.Branch_Interval.ToString)
                        ' A stored day with other than 96 rows is replaced by blank rows, so every
                        ' table can be indexed by Get15MinIdx.
                        If binfo.DT.Rows.Count <> 96 Then
                            binfo.DT = MakeNewBranchDT(binfo.BranchIndex, IP)
                        End If
                    Else
                        binfo.DT = MakeNewBranchDT(binfo.BranchIndex, IP)
                    End If
                    cnt = binfo.DT.Rows.Count
                    c_BranchIP.Add(IP, binfo)
                End If
            End If
            If Type.Equals("gw") AndAlso c_GWIP.Contains(IP) = False Then
                c_GWIP.Add(IP)
            End If
        Next
        ' Restores the order that BinarySearch in isBBCGW needs after new gateways are appended.
        c_GWIP.Sort()
    End Sub

    ''' <summary>
    ''' Callback given to the batch for Branch_Data. It adds a single row whose first column is 0.
    ''' </summary>
    Private Sub toDT(ByVal dt As DataTable)
        dt.Rows.Add(0)
    End Sub

    ''' <summary>
    ''' Writes each changed device table for c_StartDay. The DT argument is only counted in the log.
    ''' </summary>
    Private Sub SaveAllDataforBatch(ByVal DT As DataTable, ByVal db As modDataBase.DataBase)
        Dim cnt As Integer
        Dim tm As clsProgramTimer = New clsProgramTimer("Updated " & c_Branches.Rows.Count & " Branch Tables")

        cnt = c_Branches.Rows.Count
        Log("SaveAllData for " & c_Batch.bt_Name _
                & " Branch IP Names cnt=" & cnt _
                & " rows=" & DT.Rows.Count)

        Dim Obj As Object
        Dim info As Branch
        Dim sql, delsql As String
        For Each Obj In c_BranchIP.Keys
            info = c_BranchIP.Item(Obj)
            If info.Changed Then
                ' New tables still have Idx 0 in their first row, and they receive real keys
                ' before the write.
                FixUpIndexes(db, info.DT)
                FixRatios(info.DT)

                ' Selects the same day and device that the table holds, so the data adapter
                ' matches rows for update.
                sql = FormSQL("select * from %t% where %rStart and %cDevice_Idx = %v", dbTable.Branch_Interval.ToString, c_StartDay, info.BranchIndex)
                cnt = db.DTtoDB_DataAdapter(sql, info.DT, False)
                ' When the adapter reports -1, the day's stored rows for this device are deleted,
                ' a copy with Idx reset to 0 is inserted, and the table is reloaded so its keys
                ' come from the database.
                If cnt = -1 Then
                    ' Because the comparison ignores case, "Select *" also matches the lowercase
                    ' "select *" produced by FormSQL.
                    delsql = Replace(sql, "Select *", "Delete", 1, -1, CompareMethod.Text)
                    db.ExecuteScalar(delsql, False)
                    cnt = db.DTtoDB_DataAdapter(sql, MakeNewDT(info.DT), True)
                    info.DT = db.DBtoDT(sql, "Interval")
                End If

                info.Changed = False
            End If
        Next
        tm.Finished()
    End Sub
    ''' <summary>
    ''' Copies every row into a table with the same schema, with Idx set to 0. The source rows are
    ''' also changed, since Idx is set on them before copying.
    ''' </summary>
    Public Function MakeNewDT(ByVal dt As DataTable) As DataTable
        Dim newDT As DataTable = dt.Clone()
        Dim row As DataRow
        For Each row In dt.Rows
            row.Item(ColInterval.Idx) = 0
            newDT.Rows.Add(row.ItemArray)
        Next
        Return newDT
    End Function
    ''' <summary>
    ''' Classifies a new outgoing or incoming call for one known branch and stores it until its
    ''' outcome arrives. Anything it cannot place is dropped.
    ''' </summary>
    Public Sub HandleFirstInvite(ByVal NumSec As Integer, ByVal Sip As clsSIPParse, ByVal FirstMessage As Boolean, ByVal ipa As Net.IPEndPoint, ByVal ipb As Net.IPEndPoint)
        If FirstMessage = False Then Exit Sub
        ' A To header that already carries a tag belongs to an established dialog, so only initial
        ' INVITEs are counted.
        If Sip.ToDNLine.Contains("tag=") Then Exit Sub
        Dim toip As String, reqip As String, destip As String, vias() As String
        Dim is8K As Boolean
        Dim info As Branch
        Dim ct As CallType
        toip = Sip.GetIP(Sip.ToDNLine)
        reqip = Sip.GetIP(Sip.RequestLine)
        destip = ipb.Address.ToString
        vias = Sip.GetViaHeaders()

        ' Call-IDs containing this marker or starting with this prefix take the is8K path, and
        ' GotOptionMessage ignores them.
        is8K = ((Sip.CallID.Contains("-11-")) Or (Sip.CallID.StartsWith("SEC11")))

        ct = CallType.Ignore
        info = Nothing

        Dim UA As String = Sip.UserAgent
        ' UA is only used in the debug log lines.
        If Sip.UserAgent.Contains("Open") Then UA = "Phone"
        If Sip.UserAgent.Contains("4000") Then UA = "4K"
        If is8K Then
            ' For an is8K call with a single Via, the branch is the packet's destination. The call
            ' is Term_Off when the To IP is any known device or gateway, and Term_On otherwise.
            If vias.Length = 1 Then
                info = c_BranchIP.Item(destip)
                If info Is Nothing Then Exit Sub
                Dim offnet As Boolean
                offnet = c_BranchIP.ContainsKey(toip) Or isBBCGW(toip)
                If Opt_Debug Then Log("Branch -- Call from 8K offnet=" & offnet.ToString & " toip=" & toip)
                If offnet Then
                    ct = CallType.Term_Off
                Else
                    ct = CallType.Term_On
                End If
            End If
        Else
            ' For other calls the topmost Via names the originating branch, and the second Via
            ' decides between Orig_Off (a listed gateway) and Orig_On.
            If vias.Length > 1 Then
                info = c_BranchIP.Item(vias(0))
                If info Is Nothing Then Exit Sub

                Dim viaip As String, viaoffnet As Boolean
                viaip = vias(1)
                viaoffnet = isBBCGW(viaip)
                If info IsNot Nothing Then
                    If viaoffnet Then
                        ct = CallType.Orig_Off
                    Else
                        ct = CallType.Orig_On
                    End If
                End If
            Else
                    ct = CallType.Ignore
            End If
        End If
        If info IsNot Nothing Then
            If Opt_Debug Then Log("Call Type=" & ct.ToString & " 8K=" & is8K.ToString & " ua=" & UA & " Branch=" & info.IP & " dest=" & destip & " requri=" & reqip & " vias=" & Join(vias, ",") & " callid=" & Sip.CallID)
        ElseIf Opt_Debug Then
            Log("Call No Branch Type=" & ct.ToString & " 8K=" & is8K.ToString & " ua=" & UA & " dest=" & destip & " requri=" & reqip & " vias=" & Join(vias, ",") & " callid=" & Sip.CallID)
        End If
        ' By this point ct is never Ignore, because every path that leaves info set also picks one
        ' of the four counted types.
        If info Is Nothing Then Exit Sub

        Dim ci As CallInfo
        ci = c_CallIDs.Item(Sip.CallID)
        If ci IsNot Nothing Then
            ' For a repeated Call-ID the first CallInfo and its interval time are kept.
            Log("Warning -- Found duplicate CallID for HandleFirstInvite ip=" & info.IP & " callid=" & Sip.CallID & " file=" & c_Batch.bt_Files.CurrentFile.ExtFileName)
        Else
            ci = New CallInfo
            ci.CallType = ct
            ci.Branch = info
            ci.NumSec = NumSec
            c_CallIDs.Item(Sip.CallID) = ci
        End If

    End Sub
    ''' <summary>
    ''' NumSec is the INVITE time, so the outcome is counted in the interval where the call began,
    ''' not where it ended.
    ''' </summary>
    Public Class CallInfo
        Friend CallType As CallType
        Friend Branch As Branch
        Friend NumSec As Integer
    End Class
    ''' <summary>
    ''' Turns a stored call's outcome into one counter increment and then forgets the Call-ID.
    ''' Unknown Call-IDs are ignored.
    ''' </summary>
    Public Sub UpdateDispositionforCall(ByVal Disposition As String, ByVal CallID As String)
        Try
            Dim ci As CallInfo = c_CallIDs.Item(CallID)
            If ci Is Nothing Then Exit Sub
            If ci.Branch Is Nothing Then Exit Sub
            Dim DT As DataTable
            Dim Column As Integer
            DT = ci.Branch.DT
            If DT Is Nothing Then
                Log("Error -- UpdateDisposition unable to find DataTable")
                Exit Sub
            End If

            ' Every disposition starting with Error is counted together.
            If Disposition.StartsWith("Error") Then
                Disposition = "Error"
            End If

            ' Example: a Term_Off call (3) gives 4 + 9 = 13, which is Term_Off_Net_Answered.
            ' Abandoned adds 1 to reach column 14, and Error adds 2 to reach column 15.
            Column = 4 + ci.CallType * 3
            ' Option Compare Text makes these matches ignore case.
            Select Case Disposition
                Case "Answered"
                Case "Incomplete"
                    Column = 0
                Case "Error"
                    Column = Column + 2
                Case "Abandoned"
                    Column = Column + 1
                ' Busy, Call Forward and any unlisted value leave Column on the answered counter.
                ' Only Incomplete skips counting.
                Case "Call Forward", "Busy"

                Case Else
                    Nop()
            End Select
            If Column <> 0 Then
                PegCounter(ci.Branch, ci.NumSec, Column)

            End If
            ' The entry is removed even when nothing was counted, so a later disposition for the
            ' same Call-ID does nothing.
            c_CallIDs.Remove(CallID)

        Catch ex As Exception
            Log("UpdateDispositionforCall", ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Only OPTIONS and INVITE are handled, and other methods are ignored.
    ''' </summary>
    Public Sub AddSIPEvent(ByVal NumSec As Integer, ByVal SIP As clsSIPParse, ByVal FirstMessage As Boolean, ByVal ipa As Net.IPEndPoint, ByVal ipb As Net.IPEndPoint)
        If SIP.SIPMethod = SIPMethod.OPTIONS Then
            GotOptionMessage(NumSec, SIP)
        End If
        If SIP.SIPMethod = SIPMethod.INVITE Then
            HandleFirstInvite(NumSec, SIP, FirstMessage, ipa, ipb)
        End If
    End Sub
    ''' <summary>
    ''' Counts an OPTIONS message against the branch in its topmost Via, in the interval of NumSec.
    ''' </summary>
    Public Sub GotOptionMessage(ByVal NumSec As Integer, ByVal SIP As clsSIPParse)
        Dim toip As String, vias() As String, first As String, Column As Integer

        toip = SIP.GetIP(SIP.ToDNLine)
        If toip = "" Then Exit Sub

        ' OPTIONS whose Call-ID carries the is8K marker are not counted.
        If (SIP.CallID.Contains("-11-")) Or (SIP.CallID.StartsWith("SEC11")) Then
            Exit Sub
        End If

        If c_8KIP.Contains(toip) = False Then
            c_8KIP.Add(toip)
        End If
        vias = SIP.GetViaHeaders
        If vias.Length = 0 Then
            Log("Error -- Could not find via headers in Option Message at " & ToDate(NumSec))
            Exit Sub
        End If
        first = vias(0)
        If first.Equals("") Then Exit Sub
        ' Column 20 is Option_SA. It becomes 19, Option_Normal, when the parsed header equals
        ' "normal" ignoring case.
        Column = 20
        If SIP.XSiemens.ToLower.Equals("normal") Then Column = 19
        PegCounter(first, NumSec, Column)
    End Sub
    Public Sub AddWithDispostion(ByVal Disposition As String, ByVal CallID As String)
        UpdateDispositionforCall(Disposition, CallID)
    End Sub
    ''' <summary>
    ''' Builds a blank day for one device, with Idx 0 so FixUpIndexes assigns keys at save time.
    ''' </summary>
    Private Function MakeNewBranchDT(ByVal Device As Integer, ByVal DeviceIP As String) As DataTable
        Dim dt As DataTable, i As Integer
        dt = DataTables.InitDT(dbTable.Branch_Interval)
        ' Row i starts at c_StartDay plus 15 * i minutes, so row 95 starts at 23:45.
        For i = 0 To 95
            dt.Rows.Add(0, c_StartDay.AddMinutes(i * 15), Device, DeviceIP _
                          , 0, 0, 0 _
                          , 0, 0, 0 _
                          , 0, 0, 0 _
                          , 0, 0, 0 _
                          , 0, 0, 0, 0, 0)

        Next
        Return dt
    End Function
    ''' <summary>
    ''' Increments one counter for the device with this IP. Unknown IPs and out-of-day times are
    ''' skipped.
    ''' </summary>
    Private Sub PegCounter(ByVal IP As String, ByVal NumSec As Integer, ByVal Column As Integer)
        If IP.Equals("") Then
            Log("Error -- Peg Counter with no IP date=" & ToDate(NumSec))
            Exit Sub
        End If

        Dim info As Branch, idx As Integer, dr As DataRow

        info = c_BranchIP.Item(IP)
        If info Is Nothing Then
            Exit Sub
        End If

        idx = Get15MinIdx(NumSec, c_StartNumSeconds)
        If idx < 0 Then Exit Sub
        ' Guards against a table shorter than the index before the row is read.
        If idx >= info.DT.Rows.Count Then
            Log("Error -- Branch Interval PegCount - DT not setup")
            Exit Sub
        End If
        ' Columns 0 to 3 hold Idx, Start, Device_Idx and Device_IP and must never be incremented.
        If Column < 4 Then
            Log("Error -- Bad Column for Increment col=" & Column)
            Exit Sub
        End If

        ' Marks the table so that SaveAllDataforBatch writes it.
        info.Changed = True
        dr = info.DT.Rows(idx)
        dr.Item(Column) = CInt(dr.Item(Column)) + 1
    End Sub
    ''' <summary>
    ''' Same as the IP overload but takes the Branch stored at INVITE time. It does not check the
    ''' row count, so Branch.DT must have a row at idx.
    ''' </summary>
    Private Sub PegCounter(ByVal Branch As Branch, ByVal NumSec As Integer, ByVal Column As Integer)
        Dim idx As Integer, dr As DataRow
        idx = Get15MinIdx(NumSec, c_StartNumSeconds)
        If idx < 0 Then Exit Sub

        If Column < 4 Then
            Log("Error -- Bad Column for Increment col=" & Column)
            Exit Sub
        End If

        Branch.Changed = True
        dr = Branch.DT.Rows(idx)
        dr.Item(Column) = CInt(dr.Item(Column)) + 1
    End Sub
    ''' <summary>
    ''' Runs only for tables whose first Idx is 0. With an auto-increment value of 500, the 96 rows
    ''' get 500 through 595.
    ''' </summary>
    Private Sub FixUpIndexes(ByVal db As modDataBase.DataBase, ByVal dt As DataTable)
        If CInt(dt.Rows(0).Item(0)) = 0 Then
            Dim idx As Integer, dr As DataRow
            idx = db.GetAutoIncrement(dt.TableName)
            For Each dr In dt.Rows
                dr.Item(0) = idx
                idx += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' True when the IP is in the sorted gateway list.
    ''' </summary>
    Private Function isBBCGW(ByVal IP As String) As Boolean
        If c_GWIP.BinarySearch(IP) >= 0 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Recomputes the three ratio columns of every row as whole percentages of that row's answered,
    ''' abandoned and errored counts.
    ''' </summary>
    Public Sub FixRatios(ByVal dt As DataTable)
        Dim answer As Integer, abandon As Integer, errored As Integer
        Dim dr As DataRow, tot As Integer
        For Each dr In dt.Rows
            errored = CInt(dr(ColInterval.Orig_Off_Net_Errored)) _
                + CInt(dr(ColInterval.Orig_On_Net_Errored)) _
                + CInt(dr(ColInterval.Term_Off_Net_Errored)) _
                + CInt(dr(ColInterval.Term_On_Net_Errored))
            answer = CInt(dr(ColInterval.Orig_Off_Net_Answered)) _
                + CInt(dr(ColInterval.Orig_On_Net_Answered)) _
                + CInt(dr(ColInterval.Term_Off_Net_Answered)) _
                + CInt(dr(ColInterval.Term_On_Net_Answered))
            abandon = CInt(dr(ColInterval.Orig_Off_Net_Abandoned)) _
                + CInt(dr(ColInterval.Orig_On_Net_AbandOned)) _
                + CInt(dr(ColInterval.Term_Off_Net_Abandoned)) _
                + CInt(dr(ColInterval.Term_On_Net_Abandoned))

            ' Example: 7 answered, 2 abandoned and 1 errored give tot 10 and ratios of 70, 20 and
            ' 10. With 1, 1 and 1 each ratio is 33, because \ truncates.
            tot = errored + answer + abandon
            ' A row with no counted calls gets zeros instead of dividing by zero.
            If tot > 0 Then
                dr(ColInterval.Answer_Ratio) = (answer * 100) \ tot
                dr(ColInterval.Abandoned_Ratio) = (abandon * 100) \ tot
                dr(ColInterval.Errored_Ratio) = (errored * 100) \ tot
            Else
                dr(ColInterval.Answer_Ratio) = 0
                dr(ColInterval.Abandoned_Ratio) = 0
                dr(ColInterval.Errored_Ratio) = 0
            End If
        Next
    End Sub
    ''' <summary>
    ''' Maps an event time in seconds to its row on the current day, or returns -1 when it falls
    ''' outside.
    ''' </summary>
    Private Function Get15MinIdx(ByVal NumSec As Integer, ByVal StartDayNumSec As Integer) As Integer
        Dim idx As Integer
        idx = NumSec - StartDayNumSec
        ' Example: 3725 seconds after the day start gives 3725 \ 900 = 4, the 01:00 row. \
        ' truncates toward zero, so a time under 900 seconds before the start also gives 0.
        idx = idx \ (15 * 60)
        If idx < 0 Or idx > 95 Then
            ' Index 96 is the first quarter hour of the next day. It is dropped without logging,
            ' while other out-of-range times are logged.
            If idx = 96 Then Return -1

            Log("Error -- Update Interval -- Invalid Time for Get15MinIdx " & modAnalyzeCAP.ToDate(NumSec) & " Name=" & c_Batch.bt_Name)
            Return -1
        End If
        Return idx

    End Function
End Class
