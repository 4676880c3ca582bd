' Tracks SIP calls by call ID, turning each message type into a one-character code so that a
' call's message history is a short code string. AddType builds one record per call ID in a
' caller-supplied hashtable, and messages timed before the call's start go into a separate
' negative record. FixupNegative merges that record in before output. CompressCalls and CleanUp
' tally code strings against call cases. GetDisposition classifies each code string, first by
' literal patterns and then by regular expressions tried in setup order, and DBCallstoDT writes
' one row per call. Option Compare Text makes the =, <> and InStr comparisons here
' case-insensitive.
Option Compare Text
Option Explicit On
Imports System.Text
Imports System.Text.RegularExpressions

Public Class clsSIPCalls
    ''' <summary>
    ''' Record for one call ID. It is a Structure, so reading it from a hashtable yields a copy, and
    ''' every change must be written back under the same key.
    ''' </summary>
    Private Structure CallIDInfo
        ''' <summary>
        ''' One code character per message in arrival order, grown through JoinMessages.
        ''' </summary>
        Dim Messages As String
        ''' <summary>
        ''' Comma-terminated list of file IDs, for example "3,12,", kept so each ID can be found by
        ''' searching for ",ID,".
        ''' </summary>
        Dim FileIds As String
        Dim DN_A As String
        Dim DN_B As String
        Dim Contact As String
        Dim LastNumSec As Integer
        ''' <summary>
        ''' Seconds of the first message; 0 counts as not yet set.
        ''' </summary>
        Dim StartNumSec As Integer
        ''' <summary>
        ''' Sub-second part of the start time, paired with StartNumSec whenever a start date is
        ''' built.
        ''' </summary>
        Dim Usec As Integer
        Dim IP_A       As System.Net.IPEndPoint
        Dim IP_B       As System.Net.IPEndPoint
        Dim Device As String
        ''' <summary>
        ''' Set once Messages has reached 500 characters, after which AddType ignores further
        ''' messages for the call.
        ''' </summary>
        Dim MessageOverFlow As Boolean
        ''' <summary>
        ''' Holds messages whose time is before StartNumSec. It is a class, so copies of the
        ''' structure share the same object.
        ''' </summary>
        Dim Negative As NegCallIDInfo
    End Structure
    ''' <summary>
    ''' Mirrors CallIDInfo as a reference type, so edits made through any copy of the owning
    ''' structure reach the object stored in the hashtable.
    ''' </summary>
    Private Class NegCallIDInfo
        Friend Messages As String
        Friend FileIds As String
        Friend DN_A As String
        Friend DN_B As String
        Friend Contact As String
        Friend LastNumSec As Integer
        Friend StartNumSec As Integer
        Friend Usec As Integer
        Friend IP_A       As System.Net.IPEndPoint
        Friend IP_B       As System.Net.IPEndPoint
        Friend Device  As String
        Friend MessageOverFlow As Boolean
    End Class
    ''' <summary>
    ''' A call case: Value is the readable comma-separated list, Coded is its code string, and Count
    ''' is the number of calls matched to it.
    ''' </summary>
    Private Class ValidCase
        Public Value As String
        Public Coded As String
        Public Count As Integer
    End Class
    ''' <summary>
    ''' A classification rule. When Regexp is Nothing, Pattern is a literal code string; otherwise
    ''' Pattern is the source of Regexp.
    ''' </summary>
    Private Class Disposition
        Friend Result As String
        Friend Pattern As String
        Friend Regexp As Regex
    End Class
    Private c_Codes As clsCodes
    Private c_Batch As clsBatchforLogs
    ''' <summary>
    ''' Cases supplied to the constructor, encoded once; their counts grow as calls are matched.
    ''' </summary>
    Private c_ValidCases As New List(Of ValidCase)
    ''' <summary>
    ''' Second table of call records keyed by call ID. CleanUp merges any ID it shares with
    ''' c_CallIds into c_CallIds.
    ''' </summary>
    Private c_ValidCallIds As New hashtable
    ''' <summary>
    ''' Coded forms of the valid cases, each followed by a comma. CallCountstoDT searches it to mark
    ''' a case valid.
    ''' </summary>
    Private c_ValidCasesString As String
    ''' <summary>
    ''' Case list rebuilt by CompressCalls: valid cases that were counted, plus one new case per
    ''' unmatched message sequence.
    ''' </summary>
    Private c_CallCases As New List(Of ValidCase)
    Friend c_CallIds As New hashtable
    Friend c_CallIds_options As New hashtable
    Private c_RemovedCalls As Integer = 0
    Private c_Clean As Boolean = False
    Private c_Compress As Boolean = False
    Private Dispositions As New List(Of Disposition)
    ''' <summary>
    ''' Cache from collapsed code string to disposition, filled by regex matches and emptied by
    ''' CleanDumpDispositions.
    ''' </summary>
    Private FoundDispositions As New hashtable
    ''' <summary>
    ''' c_Codes must exist before InitMsgTypes, the valid cases and SetupDisposition run, because
    ''' all three encode names through it.
    ''' </summary>
    Public Sub New(ByVal ValidCallCases() As String, ByVal SIPSIGDT As DataTable, ByVal Batch As clsBatchforLogs)
        c_Batch = Batch
        c_Codes = New clsCodes(SIPSIGDT)
        InitMsgTypes()
        If ValidCallCases IsNot Nothing Then
            For Each VC As String In ValidCallCases
                ' Empty entries are skipped. Names are encoded with the counting flag off, so
                ' setup does not add to message counts.
                If VC.Length <> 0 Then NewCallCase(VC, c_ValidCases, False)
            Next
            For Each CC As ValidCase In c_ValidCases
                c_ValidCasesString &= CC.Coded & ","
            Next
        End If
        ' Runs last so disposition patterns are encoded with the same code table as the cases
        ' above.
        SetupDisposition()
    End Sub

    ''' <summary>
    ''' Resets per-batch state. The valid case definitions, c_ValidCasesString, Dispositions and the
    ''' disposition cache are kept; HardClear is passed on to the code table.
    ''' </summary>
    Public Sub Clear(ByVal HardClear As Boolean)
        For Each CC In c_ValidCases
            CC.Count = 0
        Next
        c_Codes.ClearCodes(HardClear)
        c_CallCases.Clear()
        c_CallIds.Clear()
        c_ValidCallIds.Clear()
        c_RemovedCalls = 0
        c_Compress = False
    End Sub
    ''' <summary>
    ''' Total calls held across both call-ID tables.
    ''' </summary>
    Public Function Count() As Integer
        Return c_ValidCallIds.Count + c_CallIds.Count
    End Function
    ''' <summary>
    ''' Encodes a comma-separated list of message names into one code per non-empty name and appends
    ''' the result as a new case with a zero count. Value keeps the split entries rejoined as given,
    ''' empty ones included.
    ''' </summary>
    Private Sub NewCallCase(ByVal CallCase As String, ByVal Lst As List(Of ValidCase), ByVal CountFlag As Boolean)
        Try
            CallCase = Trim(CallCase)
            If CallCase.Equals("") Then Exit Sub
            Dim Coded As String = ""
            Dim Values() As String = Split(CallCase, ",")
            For Each V As String In Values
                If V <> "" Then Coded &= c_Codes.TypetoCode(V, CountFlag)
            Next
            Dim [Case] As ValidCase = New ValidCase
            [Case].Value = Join(Values, ",")
            [Case].Count = 0
            [Case].Coded = Coded
            Lst.Add([Case])
        Catch ex As Exception
            ' Failures are logged and the case is not added; the caller continues.
            Log("clsSIPCalls.NewCallCase", ex, "CallCase.len=" & CallCase.Length & " Valid Cases=" & Lst.Count & " CallCase=" & TruncateStr(CallCase, 25, "..."))
        End Try
    End Sub
    ''' <summary>
    ''' Records one parsed message against its call ID in HT_CallIds. It returns True only when this
    ''' message began a new record, that is, when the record's message string is now exactly this
    ''' one code. It returns False for rejected messages, for overflow and for any exception.
    ''' </summary>
    Public Function AddType(ByVal SIP As clsSIPParse, ByVal FileID As String, ByVal NumSec As Integer, ByVal USec As Integer, ByVal ipa As System.Net.IPEndPoint, ByVal ipb As System.Net.IPEndPoint, ByRef HT_CallIds As hashtable) As Boolean
        Dim C As Char
        Dim PrevCID As String
        Dim IsNewCallID As Boolean
        Dim Info, NewInfo As CallIDInfo

        Try
            PrevCID = SIP.CallID
            If SIP.RequestLine.Equals("") Then
                Log("Warning -- Invalid Message type=<" & SIP.RequestLine & "> Call ID=<" & SIP.CallID & "> id=" & FileID)
                Return False
            End If
            If SIP.CallID.Equals("") Then
                Log("Warning -- Invalid Call ID=<" & PrevCID & "> type=<" & SIP.RequestLine & "> id=" & FileID)
                Return False
            End If

            ' The counting flag is True here, unlike the setup calls, so live traffic is what gets
            ' tallied.
            C = c_Codes.TypetoCode(SIP.MSGType, True)

            ' A missing key yields Nothing, which becomes an all-default structure: Messages is
            ' Nothing and StartNumSec is 0.
            Info = HT_CallIds(PrevCID)
            NewInfo = Info
            If NewInfo.Messages Is Nothing OrElse NewInfo.Messages.Length < 500 Then
                ' A message earlier than the recorded start goes into the negative record instead,
                ' so the main record's start time stays the earliest time seen in order.
                If NumSec < NewInfo.StartNumSec Then
                    If NewInfo.Negative Is Nothing Then
                        NewInfo.Negative = New NegCallIDInfo
                        ' The write-back is needed only when the negative record is created. Later
                        ' calls change that shared object directly, so the stored structure
                        ' already sees the changes.
                        HT_CallIds(PrevCID) = NewInfo
                    End If
                    Return SetNegative(NewInfo, C, SIP, FileID, NumSec, USec, ipa, ipb)
                End If

                NewInfo.Messages = JoinMessages(NewInfo.Messages, C)
                ' True only when Messages held nothing before this call, because JoinMessages then
                ' returns just this code.
                IsNewCallID = NewInfo.Messages.Equals(C)

                NewInfo.LastNumSec = NumSec
                ' The first non-empty value wins for each party field; later messages do not
                ' overwrite it.
                If NewInfo.DN_A = "" Then NewInfo.DN_A = SIP.FromDN
                If NewInfo.DN_B = "" Then NewInfo.DN_B = SIP.ToDN
                If NewInfo.IP_A Is Nothing Then NewInfo.IP_A = ipa
                If NewInfo.IP_B Is Nothing Then NewInfo.IP_B = ipb
                If NewInfo.Device = "" Then NewInfo.Device = c_Batch.bt_CurrentDeviceType.ToString
                If NewInfo.Contact = "" Then NewInfo.Contact = SIP.Contact
                ' A record at time 0 is treated as unset and takes the next message's time.
                If NewInfo.StartNumSec = 0 Then NewInfo.StartNumSec = NumSec
                If NewInfo.Usec = 0 Then NewInfo.Usec = USec
                If NewInfo.FileIds Is Nothing Then
                    NewInfo.FileIds = FileID & ","
                ElseIf InStr("," & NewInfo.FileIds, "," & FileID & ",", CompareMethod.Text) <= 0 Then
                    NewInfo.FileIds &= FileID & ","
                End If
                ' Required because NewInfo is a copy of the stored structure.
                HT_CallIds(PrevCID) = NewInfo
                Return IsNewCallID
            ElseIf Not NewInfo.MessageOverFlow Then
                NewInfo.MessageOverFlow = True
                HT_CallIds(PrevCID) = NewInfo
                Return False
            End If
        Catch ex As Exception
            Log("clsSIPCalls.AddType", ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Writes the per-message-type counts gathered by c_Codes into a fresh SIP signal table and
    ''' then to the database.
    ''' </summary>
    Friend Sub Postbatch(ByVal db As modDataBase.DataBase)
        Dim Dt As DataTable = modData.DataTables.InitDT(modData.dbTable.SIPSig)
        c_Codes.MsgCountstoDT(Dt)
        c_Codes.MsgCountstoDB(Dt, db)
    End Sub
    ''' <summary>
    ''' Applies the same accumulation as AddType to Master.Negative. Master is a copy, but Negative
    ''' is a reference, so the stored record sees the updates.
    ''' </summary>
    Private Function SetNegative(ByVal Master As CallIDInfo, ByVal C As Char, ByVal SIP As clsSIPParse, ByVal FileID As String, ByVal NumSec As Integer, ByVal USec As Integer, ByVal ipa As System.Net.IPEndPoint, ByVal ipb As System.Net.IPEndPoint) As Boolean
        Dim IsNewCallID As Boolean
        Dim NewInfo As NegCallIDInfo
        NewInfo = Master.Negative
        NewInfo.Messages = JoinMessages(NewInfo.Messages, C)
        ' True only if this is the first message in the negative record.
        IsNewCallID = NewInfo.Messages.Equals(C)
        NewInfo.LastNumSec = NumSec
        If NewInfo.DN_A = "" Then NewInfo.DN_A = SIP.FromDN
        If NewInfo.DN_B = "" Then NewInfo.DN_B = SIP.ToDN
        If NewInfo.IP_A Is Nothing Then NewInfo.IP_A = ipa
        If NewInfo.IP_B Is Nothing Then NewInfo.IP_B = ipb
        If NewInfo.Contact = "" Then NewInfo.Contact = SIP.Contact
        If NewInfo.StartNumSec = 0 Then NewInfo.StartNumSec = NumSec
        If NewInfo.Usec = 0 Then NewInfo.Usec = USec
        If NewInfo.FileIds Is Nothing Then
            NewInfo.FileIds = FileID & ","
        ElseIf InStr("," & NewInfo.FileIds, "," & FileID & ",", CompareMethod.Text) <= 0 Then
            NewInfo.FileIds &= FileID & ","
        End If
        ' Clears only the local reference; the stored negative record remains.
        NewInfo = Nothing
    End Function
    ''' <summary>
    ''' Merges the negative record into Info before output. Its messages happened earlier, so they
    ''' go first, and its start time and microseconds replace the record's.
    ''' </summary>
    Private Sub FixupNegative(ByRef Info As CallIDInfo, ByVal CallID As String)
        Dim NewInfo As NegCallIDInfo
        NewInfo = Info.Negative
        ' Logs negative then main message sequences, separated by "||", as readable names.
        lg.LogDebug("Info -- Negative Duration Call id=" & CallID & " msg=" & c_Codes.CodestoString(NewInfo.Messages) & "||" & c_Codes.CodestoString(Info.Messages))
        If NewInfo.DN_A <> "" Then Info.DN_A = NewInfo.DN_A
        If NewInfo.DN_B <> "" Then Info.DN_B = NewInfo.DN_B
        If NewInfo.Device <> "" Then Info.Device = NewInfo.Device
        If NewInfo.Contact <> "" Then Info.Contact = NewInfo.Contact
        ' Appends without the duplicate check used when IDs are first recorded.
        Info.FileIds &= NewInfo.FileIds
        Info.Messages = NewInfo.Messages & Info.Messages
        If NewInfo.IP_A IsNot Nothing Then Info.IP_A = NewInfo.IP_A
        If NewInfo.IP_B IsNot Nothing Then Info.IP_B = NewInfo.IP_B
        Info.StartNumSec = NewInfo.StartNumSec
        Info.Usec = NewInfo.Usec
        NewInfo = Nothing
    End Sub
    ''' <summary>
    ''' Runs at most once per instance. For call IDs present in both tables, it merges the
    ''' c_ValidCallIds record into c_CallIds, with that record's messages first, and removes it from
    ''' c_ValidCallIds.
    ''' </summary>
    Public Sub CleanUp()
        Dim Info As CallIDInfo
        Dim New_Info As CallIDInfo
        Dim S As String
        Dim Newly_Validated As Integer = 0

        Dim Keys As List(Of String) = New List(Of String)
        Dim Key As String

        Try
            If c_Clean Then Exit Sub
            c_Clean = True
            ' Keys are copied first because assigning c_CallIds(S) below changes the table, and
            ' doing that while enumerating its Keys would throw.
            For Each Key In c_CallIds.Keys
                Keys.Add(Key)
            Next
            For Each S In Keys
                If c_ValidCallIds.ContainsKey(S) Then
                    New_Info = Nothing
                    New_Info = c_CallIds(S)

                    Info = c_ValidCallIds(S)

                    New_Info.Messages = Info.Messages & New_Info.Messages

                    New_Info.FileIds = FixFileIDs(Info.FileIds, New_Info.FileIds)

                    c_CallIds(S) = New_Info
                    ' Subtracts one from the valid case matching the removed record's messages, so
                    ' the merged call is not counted twice.
                    IsCallValid(Info.Messages, -1, c_ValidCases)
                    c_ValidCallIds.Remove(S)
                    Newly_Validated += 1
                End If
            Next
            lg.LogDebug("Cleanup found " & c_RemovedCalls & " valid calls and " & Newly_Validated & " duplicated calls")
        Catch ex As Exception
            Log("clsSIPCalls.Cleanup", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds c_CallCases: counted valid cases first, then every call in c_CallIds adds one to
    ''' the first case whose code string equals its messages exactly. An unmatched sequence becomes
    ''' a new case by decoding and re-encoding it, and is then counted.
    ''' </summary>
    Public Sub CompressCalls()
        Dim CC As ValidCase, CC2 As ValidCase
        Dim S As String
        Try
            ' Runs at most once between Clears. It rebuilds c_CallCases from copies, so counts
            ' on c_ValidCases stay as they are.
            If c_Compress Then Exit Sub
            c_Compress = True
            c_CallCases.Clear()
            For Each CC In c_ValidCases
                ' Cases that no call matched are left out of the output list.
                If CC.Count = 0 Then
                Else
                    CC2 = New ValidCase
                    CC2.Count = CC.Count
                    CC2.Coded = CC.Coded
                    CC2.Value = CC.Value
                    c_CallCases.Add(CC2)
                End If
            Next
            For Each S In c_CallIds.Keys
                Dim Info As CallIDInfo = c_CallIds(S)
                If Not IsCallValid(Info.Messages, 1, c_CallCases) Then
                    ' NewCallCase adds the case with a zero count; the following IsCallValid
                    ' supplies the count for this call.
                    NewCallCase(c_Codes.CodestoString(Info.Messages), c_CallCases, False)
                    IsCallValid(Info.Messages, 1, c_CallCases)
                End If
            Next
        Catch ex As Exception
            Log("clsSIPCalls.CompressCalls", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Adds one numbered row per case, starting at 1, with its short printable form, names, count,
    ''' validity flag and disposition.
    ''' </summary>
    Public Sub CallCountstoDT(ByVal dt As DataTable)
        Dim i As Integer = 1
        Dim V As String
        For Each CC In c_CallCases
            ' Validity is found by a comma-bounded search: with c_ValidCasesString "ab,cd," and
            ' Coded "cd", ",cd," is found in ",ab,cd," so the flag is "V".
            V = IIf(InStr("," & c_ValidCasesString, "," & CC.Coded & ",", CompareMethod.Text) > 0, "V", "NV")
            dt.Rows.Add(i, c_Codes.CodestoPrintableShort(CC.Coded), CC.Value, CC.Count, V, GetDisposition(CC.Coded))
            i += 1
        Next
    End Sub

    ''' <summary>
    ''' Writes one row per call in the given table. A table named "AuxOptionMessages" takes every
    ''' call; any other table drops Notify and Subscribe unless Opt_Save_Sub_Notify is set, and
    ''' skips calls the duplicate fixer reports as already seen. An exception ends the loop, and
    ''' rows already added stay.
    ''' </summary>
    Public Sub DBCallstoDT(ByVal DT As DataTable, ByVal ht_callids As hashtable)
        Dim I As Integer = 0
        Dim Duration, CallId, Disp, Msgs, PMsgs, SMsg, Options_Code As String
        Dim cal As Date
        Dim IsNew As Boolean
        Dim Dup As clsFixCallIDDups
        Dim NewInfo As CallIDInfo
        Try
            Options_Code = c_Codes.TypetoCode("Options", False)
            modGeneral.Log("Jordan3--- DBCallstoDT enter 1")
            Dup = Nothing
            ' The duplicate fixer is used only when the batch has a site, chosen by the current
            ' device type.
            If c_Batch.bt_Site IsNot Nothing Then Dup = c_Batch.bt_Site.FixCallIDs.GetDupFixer(c_Batch.bt_CurrentDeviceType)
            For Each CallId In ht_callids.Keys
                modGeneral.Log("Jordan3--- DBCallstoDT enter 2 with callID:" & CallId)
                NewInfo = ht_callids(CallId)
                ' NewInfo is a copy, so the merge affects only this output row, not the stored
                ' record.
                If NewInfo.Negative IsNot Nothing Then FixupNegative(NewInfo, CallId)
                Msgs = NewInfo.Messages
                ' Only the first 128 codes are classified and written; sequences over 2000 are
                ' also logged as a warning.
                If Msgs.Length > 128 Then
                    If Msgs.Length > 2000 Then
                        Log("Warning -- CALLID=" & CallId & " starting at " & ToDate(NewInfo.StartNumSec, NewInfo.Usec) & " had large length of " & Msgs.Length)
                    End If
                    Msgs = TruncateStr(Msgs, 128)
                End If

                Disp = GetDisposition(Msgs)
                cal = ToDate(NewInfo.StartNumSec, NewInfo.Usec)
                ' Duration is computed from first and last message seconds; the call ID is passed
                ' as a label.
                Duration = modDateTime.Duration(NewInfo.StartNumSec, NewInfo.LastNumSec, c_Batch, "dbcalls=" & CallId)
                SMsg = TruncateStr(c_Codes.CodestoString(Msgs), 512)
                PMsgs = TruncateStr(c_Codes.CodestoPrintableShort(Msgs), 128)
                If DT.TableName.Equals("AuxOptionMessages") Then
                    modGeneral.Log("Jordan3--- DBCallstoDT enter 3")
                    DT.Rows.Add(
                               0,
                               CallId,
                               cal,
                               Duration,
                               TruncateStr(RemoveLast(NewInfo.FileIds), 128, ""),
                               Disp,
                               PMsgs,
                               SMsg,
                               TruncateStr(NewInfo.DN_A, 32),
                               TruncateStr(NewInfo.DN_B, 32),
                               NewInfo.IP_A.Address.ToString,
                               NewInfo.IP_B.Address.ToString,
                               0,
                               0,
                               NewInfo.Device
                               )
                    I += 1
                Else
                    If Not Opt_Save_Sub_Notify AndAlso (Disp.Equals("Notify") Or Disp.Equals("Subscribe")) Then Continue For
                    If Dup IsNot Nothing Then
                        ' The fixer receives the running row index I. When it returns False the
                        ' call is treated as a duplicate and no row is written.
                        IsNew = Dup.UpdateCallID(CallId, I, Msgs, SMsg, NewInfo.FileIds, NewInfo.StartNumSec, NewInfo.LastNumSec, NewInfo.Device)
                        If Not IsNew Then Continue For
                    End If
                    modGeneral.Log("Jordan3--- DBCallstoDT enter 4")
                    DT.Rows.Add(
                                0,
                                CallId,
                                cal,
                                Duration,
                                TruncateStr(RemoveLast(NewInfo.FileIds), 128, ""),
                                Disp,
                                PMsgs,
                                SMsg,
                                TruncateStr(NewInfo.DN_A, 32),
                                TruncateStr(NewInfo.DN_B, 32),
                                NewInfo.IP_A.Address.ToString,
                                NewInfo.IP_B.Address.ToString,
                                0,
                                0,
                                NewInfo.Device
                                )
                    I += 1
                End If
            Next
        Catch ex As Exception
            Log("clsSIPCalls.todt", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same row building as the other overload, but over c_CallIds. Calls classified "Options" go
    ''' to DT_Opt without filtering; all others go to DT_SIP after the Notify/Subscribe and
    ''' duplicate checks.
    ''' </summary>
    Public Sub DBCallstoDT(ByVal DT_SIP As DataTable, ByVal DT_Opt As DataTable)
        Dim I As Integer = 0
        Dim Duration, CallId, Disp, Msgs, PMsgs, SMsg, Options_Code As String
        Dim cal As Date
        Dim IsNew As Boolean
        Dim Dup As clsFixCallIDDups
        Dim NewInfo As CallIDInfo

        Try
            Options_Code = c_Codes.TypetoCode("Options", False)
            Dup = Nothing
            If c_Batch.bt_Site IsNot Nothing Then Dup = c_Batch.bt_Site.FixCallIDs.GetDupFixer(c_Batch.bt_CurrentDeviceType)
            For Each CallId In c_CallIds.Keys
                NewInfo = c_CallIds(CallId)
                If NewInfo.Negative IsNot Nothing Then FixupNegative(NewInfo, CallId)
                Msgs = NewInfo.Messages
                If Msgs.Length > 128 Then
                    If Msgs.Length > 2000 Then
                        Log("Warning -- CALLID=" & CallId & " starting at " & ToDate(NewInfo.StartNumSec, NewInfo.Usec) & " had large length of " & Msgs.Length)
                    End If
                    Msgs = TruncateStr(Msgs, 128)
                End If

                Disp = GetDisposition(Msgs)
                cal = ToDate(NewInfo.StartNumSec, NewInfo.Usec)
                Duration = modDateTime.Duration(NewInfo.StartNumSec, NewInfo.LastNumSec, c_Batch, "dbcalls=" & CallId)
                SMsg = TruncateStr(c_Codes.CodestoString(Msgs), 512)
                PMsgs = TruncateStr(c_Codes.CodestoPrintableShort(Msgs), 128)
                ' Routing is by disposition here rather than by table name.
                If Disp.Equals("Options") Then
                    DT_Opt.Rows.Add(
                               0,
                               CallId,
                               cal,
                               Duration,
                               TruncateStr(RemoveLast(NewInfo.FileIds), 128, ""),
                               Disp,
                               PMsgs,
                               SMsg,
                               TruncateStr(NewInfo.DN_A, 32),
                               TruncateStr(NewInfo.DN_B, 32),
                               NewInfo.IP_A.Address.ToString,
                               NewInfo.IP_B.Address.ToString,
                               0,
                               0,
                               NewInfo.Device
                               )
                    I += 1
                Else
                    If Not Opt_Save_Sub_Notify AndAlso (Disp.Equals("Notify") Or Disp.Equals("Subscribe")) Then Continue For
                    If Dup IsNot Nothing Then
                        IsNew = Dup.UpdateCallID(CallId, I, Msgs, SMsg, NewInfo.FileIds, NewInfo.StartNumSec, NewInfo.LastNumSec, NewInfo.Device)
                        If Not IsNew Then Continue For
                    End If
                    DT_SIP.Rows.Add(
                                0,
                                CallId,
                                cal,
                                Duration,
                                TruncateStr(RemoveLast(NewInfo.FileIds), 128, ""),
                                Disp,
                                PMsgs,
                                SMsg,
                                TruncateStr(NewInfo.DN_A, 32),
                                TruncateStr(NewInfo.DN_B, 32),
                                NewInfo.IP_A.Address.ToString,
                                NewInfo.IP_B.Address.ToString,
                                0,
                                0,
                                NewInfo.Device
                                )
                    I += 1
                End If
            Next
        Catch ex As Exception
            Log("clsSIPCalls.todt", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Adds Count to the first case whose code string equals Messages exactly and returns True.
    ''' Count may be negative, as CleanUp passes -1. Returns False when nothing matches.
    ''' </summary>
    Private Function IsCallValid(ByVal Messages As String, ByVal Count As Integer, ByVal Lst As List(Of ValidCase)) As Boolean
        For Each CC In Lst
            If CC.Coded = Messages Then
                CC.Count += Count
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Identical lists are kept once; otherwise they are concatenated without removing shared
    ''' entries.
    ''' </summary>
    Private Function FixFileIDs(ByVal s1 As String, ByVal s2 As String) As String
        If s1 = s2 Then Return s1
        Return s1 & s2
    End Function
    ''' <summary>
    ''' Passes each non-empty name in Mstr through TypetoCode with counting off.
    ''' </summary>
    Private Sub InitMsgTypes()
        Dim Mstr As String = "INVITE|" & _
                             "100 Trying|" & _
                             "180 Ringing|" & _
                             "200 OK|" & _
                             "ACK|" & _
                             "BYE|" & _
                             "Cancel|" & _
                             "Options|" & _
                             "Register|" & _
                             "401 Unauthorized|" & _
                             "404 Not Found|" & _
                             "Register|" & _
                             "Subscribe|" & _
                             "Notify|" & _
                             "Info|" & _
                             "CANCEL|" & _
                             "UPDATE|" & _
                             "REFER|" & _
                             "403 Forbidden|" & _
                             "489 Bad Event|" & _
                             "422 Session Interval Too Small|" & _
                             "481 Call leg/transaction does not exist|" & _
                             "503 Service Unavailable|" & _
                             "603 Decline|" & _
                             "181 Call Is Being Forwarded|" & _
                             "302 Moved Temporarily|" & _
                             "481 Call Does Not Exist|" & _
                             "486 Busy Here|" & _
                             "487 Request Terminated|" & _
                             "183 Session Progress|" & _
                             "481 Call/Transaction Does Not Exist|" & _
                             "401 Unauthorized|" & _
                             "489 Bad Event|" & _
                             "422 Session Interval Too Small|" & _
                             "503 Service Unavailable|" & _
                             "603 Decline|" & _
                             "606 Not Acceptable|" & _
                             "480 Temporarily not available|" & _
                             "400 Bad Request|" & _
                             "501 Not Implemented|" & _
                             "504 Gateway Time-out|" & _
                             "504 Gateway Time-out|" & _
                             "500 Internal Server Error|" & _
                             "408 Request Timeout|" & _
                             "484 Address Incomplete|" & _
                             "PUBLISH"

        Dim CMstr As String = "700|" & _
                              "701|" & _
                              "702|" & _
                              "703|" & _
                              "704|" & _
                              "705|" & _
                              "706|" & _
                              "707|" & _
                              "708|" & _
                              "709|" & _
                              "710|" & _
                              "711|" & _
                              "712|" & _
                              "712|" & _
                              "714|" & _
                              "714|" & _
                              "716|" & _
                              "717|" & _
                              "718|" & _
                              "719|" & _
                              "720|" & _
                              "800|" & _
                              "801|" & _
                              "802|" & _
                              "803|" & _
                              "804|" & _
                              "805|" & _
                              "806|" & _
                              "807|" & _
                              "808|" & _
                              "809|" & _
                              "810|" & _
                              "811|" & _
                              "812|" & _
                              "812|" & _
                              "814|" & _
                              "814|" & _
                              "816|" & _
                              "817|" & _
                              "818|" & _
                              "819|" & _
                              "820"


        Dim Str As String = ""
        ' Splitting on "|" yields one name per entry; repeated names call TypetoCode again with
        ' the same text.
        For Each S As String In Mstr.Split("|")
            If S <> "" Then Str &= c_Codes.TypetoCode(S, False)
        Next
    End Sub
#If True Then
    ''' <summary>
    ''' Writes the disposition cache to a CSV file under AppPath once it holds more than 2000
    ''' entries, or when forced, then empties it. Each row has the disposition, the collapsed code
    ''' string and its decoded message names.
    ''' </summary>
    Public Sub CleanDumpDispositions(ByVal ForceCleanDump As Boolean)
        Dim CSV As clsCSVLogger
        If FoundDispositions.Count > 2000 Or ForceCleanDump Then
            CSV = New clsCSVLogger(AppPath & "/CallDisipostions.csv", "Disposition,Signature,Messages")
            For Each Entry As DictionaryEntry In FoundDispositions
                CSV.WriteValuesQuoted(Entry.Value.ToString, Entry.Key.ToString, c_Codes.CodestoString(Entry.Key.ToString))
            Next
            CSV.Close()
            FoundDispositions.Clear()
        End If
    End Sub
#End If

    Public Sub SetupDisposition()
        ' Runs only once, since the list is never cleared.
        If Dispositions.Count > 0 Then Exit Sub
        lg.LogDebug("Setup Call Dispositions for " & c_Batch.bt_Name)
        Dim S As String
        For Each S In Split("INVITE,100 Trying,180 Ringing,200 OK,ACK,BYE,200 OK", ",", , CompareMethod.Text)
            c_Codes.TypetoCode(S, False)
        Next

        ' Literal patterns are added first, so GetDisposition applies all of them before any
        ' regular expression. An empty Result means the pattern only normalizes repeats and never
        ' ends the search.
        SetPattern("Options,200 OK", "Options")
        SetPattern("200 OK,Options", "Options")

        SetPattern("Register,401 Unauthorized", "")
        SetPattern("Register,200 OK", "")
        SetPattern("Register,404 Not Found", "")

        SetPattern("Subscribe,401 Unauthorized", "")
        SetPattern("Subscribe,200 OK", "")
        SetPattern("Notify,200 OK", "")
        SetPattern("Info,200 OK", "")

        SetPattern("INVITE,100 Trying,200 OK,ACK", "")
        SetPattern("INVITE,200 OK,ACK", "")

        ' From here on, rules are regular expressions tried in this order, and the first match
        ' wins. Rules are unanchored unless they start with "^", so the final "INVITE,.*" catches
        ' any INVITE-containing sequence that nothing earlier matched.
        SetDisposition("Error 403", ".*,403 Forbidden,.*")
        SetDisposition("Error 404", ".*,404 Not Found,.*")
        SetDisposition("Error 489", ".*,489 Bad Event,.*")
        SetDisposition("Error 481", ".*,481 Call leg/transaction does not exist,.*")
        SetDisposition("Error 503", ".*,503 Service Unavailable,.*")
        SetDisposition("Error 603", ".*,603 Decline,.*")


        SetDisposition("Call Forward", ".*,181 Call Is Being Forwarded")
        SetDisposition("Call Forward", ".*,302 Moved Temporarily,.*")
        SetDisposition("Error 481", ".*,481 Call Does Not Exist,.*")

        SetDisposition("Subscribe", "^,SUBSCRIBE,.*,200 OK,.*")
        SetDisposition("Error Subscribe", "^,SUBSCRIBE,401 Unauthorized,.*")

        SetDisposition("Register", "REGISTER,.*,200 OK")
        SetDisposition("Error Register", "REGISTER,401 Unauthorized,.*")

        SetDisposition("Notify", "^,NOTIFY,.*,200 OK")
        SetDisposition("Error Notify", "NOTIFY,NOTIFY,NOTIFY,NOTIFY,NOTIFY")

        ' Encodes as "(" + code(200 OK) + code(OPTIONS) + "|" + code(OPTIONS) + code(200 OK) +
        ' ")", matching either order anywhere in the sequence.
        SetDisposition("Options", "(,200 OK,OPTIONS,|,OPTIONS,200 OK,)")

        SetDisposition("Busy", "INVITE,.*,486 Busy Here")
        SetDisposition("Answered", "INVITE,.*,ACK,200 OK,.*,BYE,200 OK")

        SetDisposition("Answered", "INVITE,.*,200 OK,ACK,.*,BYE,200 OK")
        SetDisposition("Answered", "INVITE,.*,200 OK,ACK,BYE,200 OK")
        SetDisposition("Answered", "INVITE,200 OK,ACK,BYE,200 OK")
        SetDisposition("Answered", "INVITE,.*,200 OK,ACK,.*,487 Request Terminated")

        SetDisposition("Abandoned", "INVITE,.*,CANCEL,.*,ACK,.*")
        SetDisposition("Abandoned", "INVITE,.*,487 Request Terminated,.*,ACK")
        SetDisposition("Talking", "INVITE,.*,200 OK,ACK,.*")


        SetDisposition("Abandoned", "INVITE,.*,BYE,ACK")

        SetDisposition("Publish", "PUBLISH,200 OK")
        SetDisposition("DoNotDisturb", "INVITE,.*,480 Do Not Disturb,ACK")
        SetDisposition("Incomplete", "INVITE,.*")

    End Sub
    ''' <summary>
    ''' Builds a literal rule: the codes of the listed names are concatenated with no regex.
    ''' </summary>
    Private Sub SetPattern(ByVal Messages As String, ByVal Result As String)
        Dim AryMsgs As String() = Messages.Split(",")
        Dim D As Disposition = New Disposition
        For Each S As String In AryMsgs
            D.Pattern &= c_Codes.TypetoCode(S, False)
        Next
        D.Result = Result
        D.Regexp = Nothing
        Dispositions.Add(D)
    End Sub
#If True Then
    ''' <summary>
    ''' Classifies a code string. Codes must hold at least one character, because the first is read
    ''' directly. Runs of the same code are collapsed first, so "AABBBC" becomes "ABC".
    ''' </summary>
    Public Function GetDisposition(ByVal Codes As String) As String
        Dim TmpS As String
        Dim Disp As Disposition

        Dim SB As New StringBuilder
        SB.Append(Codes(0))
        Dim Repeatingcount As Integer = 0
        For I As Integer = 1 To Codes.Length - 1
            If Codes(I - 1) = Codes(I) Then
                Repeatingcount += 1
            Else
                SB.Append(Codes(I))
            End If
        Next
        Codes = SB.ToString
        For Each Disp In Dispositions
            With Disp
                If Disp.Regexp Is Nothing Then
                    ' Removes every occurrence of the literal pattern. If nothing remains and the
                    ' rule has a result, that result is returned.
                    TmpS = Codes.Replace(Disp.Pattern, "")
                    If TmpS.Equals("") And Not Disp.Result = "" Then Return Disp.Result
                    ' If anything was removed, the string becomes one leading copy of the pattern
                    ' plus the rest. With pattern "RO" and codes "RXRO", the removal leaves "X"
                    ' and the string becomes "ROX", so repeated register exchanges reduce to one.
                    If Not TmpS.Length = Codes.Length Then Codes = Disp.Pattern & TmpS
                Else
                    ' Collapsed strings already classified by a regex are answered from the cache.
                    If FoundDispositions.Contains(Codes) Then Return FoundDispositions(Codes).ToString
                    If (Disp.Regexp.Match(Codes).Success) Then
                        FoundDispositions.Add(Codes, Disp.Result)
                        lg.LogDebug(Disp.Result & " Codes=" & Codes)
                        Return Disp.Result
                    End If
                End If
            End With
        Next
        ' Sequences that match no rule are reported as "Unknown" and are not cached.
        Return "Unknown"
    End Function
#End If
    ''' <summary>
    ''' Builds a regex rule from comma-separated tokens. A token starting with one of ( ) | * . ^ $
    ''' is copied as regex text; any other token is replaced by its message code. For example,
    ''' ".*,403 Forbidden,.*" becomes ".*" + code + ".*". An empty token or a bad regex throws, and
    ''' the rule is logged and skipped.
    ''' </summary>
    Private Sub SetDisposition(ByVal Result As String, ByVal Pattern As String)
        Dim Disp As Disposition
        Try
            Dim PatA As String = ""
            For Each Pat As String In Split(Pattern, ",")
                If InStr("()|*.^$", Pat.Substring(0, 1)) > 0 Then
                    PatA &= Pat
                Else
                    PatA &= c_Codes.TypetoCode(Pat, False)
                End If
            Next
            Disp = New Disposition
            Disp.Result = Result
            Disp.Pattern = PatA
            Disp.Regexp = New Regex(PatA)
            Dispositions.Add(Disp)
        Catch ex As Exception
            Log("SetDisposition", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Appends one message code with a length cap. Strings under 119 characters grow by one code.
    ''' At 119 or more, the code is followed by "..", so 119 becomes 122. A string ending in ".." is
    ''' returned unchanged, so it stops growing.
    ''' </summary>
    Public Function JoinMessages(ByVal s As String, ByVal c As Char) As String
        If s Is Nothing Then Return c
        If Not s.EndsWith("..") And s.Length < 50 Then
            Return s & c
        End If
        If s.EndsWith("..") Then Return s
        If s.Length > 118 Then
            Return s & c & ".."
        End If
        Return s & c
    End Function
End Class
