' Turns CSTA telephony messages into table rows and per-call summaries. Messages arrive in a
' space-separated text form through Add, or in an XML form prefixed by a transaction number
' through AddXML. Each message is parsed by clsCSTAParser. clsCSTATrans then pairs a response with
' the pending request that has the same transaction number. SaveRow appends one row, and
' CombineCSTAMessages folds the message into a call record keyed by its CSTA call ID, whose
' signature is a string of one-letter event codes. The request row pointer is the events table's
' row count taken before SaveRow runs, so those calls must stay in that order; Option Compare Text
' makes the = string comparisons here case-insensitive.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Xml
Public Class clsCSTA_UC
    Private c_Batch As clsBatchforLogs
    ''' <summary>
    ''' Every parsed message gets one row here, indexed by CSTACol; clsCSTATrans reaches into it by
    ''' row index to patch the causes and call IDs of earlier rows.
    ''' </summary>
    Private c_All_CSTA_Events_DT As DataTable
    ''' <summary>
    ''' Filled lazily from c_CSTA_Calls by GetAllCSTASignaturesDT, one row per call, with columns
    ''' written by position in the order of c_CSTA_Signatures_Control.
    ''' </summary>
    Private c_CSTA_Signature_Events_DT As DataTable
    ''' <summary>
    ''' Gets a row per message only outside user mode, written by position in SaveRow in the column
    ''' order of c_CSTA_Events.
    ''' </summary>
    Private c_CSTA_Events_DB As DataTable
    ''' <summary>
    ''' Column definitions for the all-events table, separated by '|' and each starting with the
    ''' column name; CSTACol lists the same columns in the same order, so reordering one requires
    ''' reordering the other.
    ''' </summary>
    Private Shared c_CSTA_All_Events_Control As String = "Index,A|Date,M,20,10|Type,S,16,10|RequestID,L,,10|TransactionID,I,,10|Cause,S,20,10|CSTAID,S,30,20|DeviceID,S,20,20|CallingID,S,20,20|Information,S,512,80|File Info,S,16,10"
    Private Shared c_CSTA_Signatures_Control As String = "Index,A|Start,D,10|Duration,S,16|Calling,S,32,15|Called,S,32,15|Requestid,I,,15|CSTAID,S,32,15|Cause,S,64,15|Events,S,128,40|DeviceType,S,24|File,S,16,10"
    Private Shared c_CSTA_Events As String = "Index,A|Date,T|UserType,S,32|MonitorID,S,32|CSTAID,S,64|Calling,S,64|Called,S,64|Device,S,24|Transaction,S,8|DeviceType,S,24|File,I"

    ''' <summary>
    ''' Column indexes into c_All_CSTA_Events_DT; the order must match c_CSTA_All_Events_Control.
    ''' </summary>
    Public Enum CSTACol
        Index
        [Date]
        Type
        RequestID
        TransactionID
        Cause
        CSTAID
        DeviceID
        CallingID
        Information
        FileInfo
    End Enum

    ''' <summary>
    ''' Summary of one call merged from all its messages; being a Structure, a record read from
    ''' c_CSTA_Calls is a copy and must be stored back for changes to stick.
    ''' </summary>
    Public Structure CSTA_Call_Def ' this stuff IE per call
        Dim Start As Date
        Dim LastStart As Date
        Dim Signature As String
        Dim Calling As String
        Dim Called As String
        Dim Cause As String
        Dim RefID As Integer
        Dim DeviceID As String
        Dim DeviceType As modData.DevType
        Dim FileInfo As String
        Dim FileNums As String
    End Structure
    ''' <summary>
    ''' The 48 event names that can be encoded; GetCode maps each to one letter, so beyond 52
    ''' entries GetCode would return an empty code.
    ''' </summary>
    Private c_CSTA_Valid_Events() As String = New String(47) {
    "AnswerCall", "BackInServiceEvent", "CallBackEvent", "CallInformationEvent", "ClearConnection",
    "ConferencedEvent", "ConnectionClearedEvent", "CSTAErrorCode", "DeliveredEvent", "DivertedEvent",
    "EstablishedEvent", "FailedEvent", "ForwardingEvent", "GetForwarding", "SetForwarding",
    "GetMessageWaitingIndicator", "HeldEvent", "MakeCall", "MonitorStart", "MonitorStop",
    "NetworkReachedEvent", "OfferedEvent", "OriginatedEvent", "OutOfServiceEvent", "RequestSystemStatus",
    "RetrievedEvent", "ServiceInitiatedEvent", "SnapshotCall", "SnapshotDevice", "TransferedEvent",
    "CallBack", "ConsultationCall", "ReconnectCall", "HoldCall", "Deflect", "Retrive", "SingleStepTransferCall",
   "DeflectCall", "ConferenceCall", "AlternateCall", "RetrieveCall", "TransferCall", "QueuedEvent",
   "SystemStatus", "SystemRegister", "AcceptCall", "CallBackNonCallRelated", "Unknown"
       }
    ''' <summary>
    ''' Sorted copy of c_CSTA_Valid_Events; a name's position in it is its letter code, so GetCode
    ''' and CodestoStr both depend on this order.
    ''' </summary>
    Private c_CSTA_Signature_Codes As New List(Of String)

    ''' <summary>
    ''' Open call records keyed by CSTA call ID, merged by CombineCSTAMessages and turned into rows
    ''' by GetAllCSTASignaturesDT.
    ''' </summary>
    Private c_CSTA_Calls As New Dictionary(Of String, CSTA_Call_Def)
    ''' <summary>
    ''' Receives Me so it can read and patch rows of c_All_CSTA_Events_DT.
    ''' </summary>
    Private c_CSTA_Trans As New clsCSTATrans(Me)


    ''' <summary>
    ''' Builds and sorts the code list before TestCode runs, because GetCode's BinarySearch and the
    ''' letter mapping both need the sorted order.
    ''' </summary>
    Public Sub New(Batch As clsBatchforLogs)
        c_Batch = Batch
        For Each v In c_CSTA_Valid_Events
            If v.EndsWith("Response") Then Nop()
            If c_CSTA_Signature_Codes.Contains(v) Then Nop()
            c_CSTA_Signature_Codes.Add(v)
        Next
        c_CSTA_Signature_Codes.Sort()

        TestCode()
        c_CSTA_Signature_Events_DT = modData.DataTables.InitDT(modData.dbTable.AuxCSTASignatures)
        c_All_CSTA_Events_DT = modData.DataTables.InitDT(modData.dbTable.AuxCSTA)

        c_CSTA_Events_DB = modData.DataTables.InitDT(modData.dbTable.AuxCSTAEvents)
        modData.Tabs.DeleteTab(modData.TN(modData.dbTable.AuxCSTASignatures)) ' this is only needed in a "save" if batch is run automatically, and we don't want it on the display
        modData.Tabs.DeleteTab(modData.TN(modData.dbTable.AuxCSTA)) ' this is only needed in a "save" if batch is run automatically, and we don't want it on the display
    End Sub ' New clsCSTA




    ''' <summary>
    ''' Registers the three tables' column definitions and batch settings with modData; the key and
    ''' sort strings refer to column names defined in the control strings above.
    ''' </summary>
    Public Shared Sub SetupMasterData()

        modData.DataTables.AddBatchData(modData.dbTable.AuxCSTASignatures, Nothing, modData.TN(modData.dbTable.AuxCSTASignatures), True, True, True,
                                         False, "Index,File|Start|Asc")
        modData.DataTables.Add(modData.TN(modData.dbTable.AuxCSTASignatures), c_CSTA_Signatures_Control, "Index", "Start", modData.Agging.Normal, True)
        modData.DataTables.AddBatchData(modData.dbTable.AuxCSTA, Nothing, modData.TN(modData.dbTable.AuxCSTA), True, True, False, False, "Index|Date|Asc")
        modData.DataTables.Add(modData.TN(modData.dbTable.AuxCSTA), c_CSTA_All_Events_Control, "Index", "Date", modData.Agging.Normal, False)
        modData.DataTables.Add(modData.TN(modData.dbTable.AuxCSTAEvents), c_CSTA_Events, "Index|Date|MonitorID|CSTAID", "Date", modData.Agging.Normal, True)
        modData.DataTables.AddBatchData(modData.dbTable.AuxCSTAEvents, Nothing, "", True, True, True, False, "Index|Date|Asc")

    End Sub ' SetupMasterData

    ''' <summary>
    ''' Handles a message in the old text form. A transaction number from 1 to 9998 goes through
    ''' clsCSTATrans first; if that returns False the message is dropped without a row, otherwise
    ''' SaveRow and CombineCSTAMessages run in that order, with TransRowPointer set to the request's
    ''' row when this message is a matched response.
    ''' </summary>
    Public Sub Add(f As clsFile_UC, d As Date, s As String, Reveived As Boolean)
        Try
            Dim CP As New clsCSTAParser
            Dim TransRowPointer As Integer = -1 ' if  transaction is found ==> RowPointer into All CSTA DataTable
            CP.Parse(s) ' build CSTA_Caller

            If CP.Transaction > 0 And CP.Transaction < 9999 Then ' it is the response "200 ..." maches a previous action
                If Not c_CSTA_Trans.AddCSTATransaction(f, d, CP, TransRowPointer) Then ' it is the response "200 ..." does not maches a previous action
                    Return
                End If
            End If
            SaveRow(f, d, CP, s)
            CombineCSTAMessages(f, d, CP, TransRowPointer)

        Catch ex As Exception
            Log("clsCSTA_UC.add", ex, "")
        End Try

    End Sub ' add

    ''' <summary>
    ''' Same flow as Add, but the transaction number is the text before the first space, e.g. "12
    ''' &lt;MakeCall ...&gt;" gives 12 and only the XML after the space is parsed; a missing space
    ''' or a non-number throws and is only logged. The full string, number included, is stored as
    ''' Information.
    ''' </summary>
    Public Sub AddXML(f As clsFile_UC, d As Date, s As String, Reveived As Boolean)
        Try
            Dim CP As New clsCSTAParser
            Dim TransRowPointer As Integer = -1 ' if  transaction is found ==> RowPointer into All CSTA DataTable
            Dim i As Integer = s.IndexOf(" "c)
            Dim Trans As Integer = CInt(s.Substring(0, i))
            CP.Parse(s.Substring(i + 1), Trans) ' build CSTA_Caller

            If Trans > 0 And Trans < 9999 Then ' it is the response "200 ..." maches a previous action
                If Not c_CSTA_Trans.AddCSTATransaction(f, d, CP, TransRowPointer) Then ' it is the response "200 ..." does not maches a previous action
                    Return
                End If
            End If

            SaveRow(f, d, CP, s)
            CombineCSTAMessages(f, d, CP, TransRowPointer)

        Catch ex As Exception
            Log("clsCSTA_UC.add", ex, "")
        End Try
    End Sub ' addxml

    ''' <summary>
    ''' Resets pending transactions, all tables and call records; the monitor fault counts in
    ''' clsCSTATrans are not held in c_TransActions and so survive.
    ''' </summary>
    Public Sub Clear()
        c_CSTA_Trans.Clear()
        c_All_CSTA_Events_DT.Clear()
        c_CSTA_Calls.Clear()
        c_CSTA_Events_DB.Clear()
        c_CSTA_Signature_Events_DT.Clear()
    End Sub ' clear

    ''' <summary>
    ''' Writes the call signatures and the per-event database rows, each only when non-empty, then
    ''' clears everything so the next batch starts empty; GetAllCSTASignaturesDT builds the
    ''' signature rows here if they don't exist yet.
    ''' </summary>
    Friend Sub PostBatch(DB As modDataBase.DataBase)
        Dim DT As DataTable = GetAllCSTASignaturesDT()
        If DT.Rows.Count <> 0 Then DB.DTtoDB(DT)
        If c_CSTA_Events_DB.Rows.Count <> 0 Then DB.DTtoDB(c_CSTA_Events_DB)

        Clear()
    End Sub ' PostBatch

    ''' <summary>
    ''' Appends exactly one row to c_All_CSTA_Events_DT per call; clsCSTATrans stores Rows.Count as
    ''' a pointer before this runs, so that pointer names the row added here.
    ''' </summary>
    Public Sub SaveRow(f As clsFile_UC, d As Date, c As clsCSTAParser, Information As String)

        Dim r As DataRow = c_All_CSTA_Events_DT.Rows.Add
        r(CSTACol.Index) = 0
        r(CSTACol.Date) = d
        r(CSTACol.Type) = c.Type
        ' Zero monitor or transaction numbers leave the cell empty rather than showing 0.
        If c.MonitorID <> 0 Then r(CSTACol.RequestID) = c.MonitorID
        If c.Transaction <> 0 Then r(CSTACol.TransactionID) = c.Transaction
        r(CSTACol.Cause) = c.Cause
        r(CSTACol.CSTAID) = c.CSTAID
        r(CSTACol.DeviceID) = c.DeviceID
        r(CSTACol.CallingID) = c.CallingID
        If c_Batch.bt_Mode = modData.ProgramMode.UserMode Then '  otherwise we want the info to put in the signiture line (RT) so it can sort
            r(CSTACol.Information) = Information
            r(CSTACol.FileInfo) = f.GetInfo
        Else
            ' Positions follow c_CSTA_Events: the event type goes into the UserType column and the
            ' file's device, as text, into DeviceType; the date is stored as formatted text.
            Dim DB As DataRow = c_CSTA_Events_DB.Rows.Add
            DB(0) = 0

            DB(1) = Format(d, "yyyy-MM-dd HH:mm:ss")
            DB(2) = c.Type
            DB(3) = c.MonitorID
            DB(4) = c.CSTAID
            DB(5) = c.CallingID
            DB(6) = c.CalledID
            DB(7) = c.DeviceID
            DB(8) = c.Transaction
            DB(9) = f.Device.ToString
            DB(10) = f.FileNumber

        End If
    End Sub ' save

    ''' <summary>
    ''' Folds one message into the call record for its CSTA call ID. A message without a call ID
    ''' borrows it from the request row given by RowPointer; with no such row, or if that row has
    ''' none either, the message is left out of the call records.
    ''' </summary>
    Public Sub CombineCSTAMessages(f As clsFile_UC, d As Date, c As clsCSTAParser, RowPointer As Integer)
        Try
            If c.CSTAID.Equals("") Then
                If RowPointer >= 0 Then
                    Dim r As DataRow = c_All_CSTA_Events_DT.Rows(RowPointer)
                    Dim CSTAID As String = r(CSTACol.CSTAID).ToString
                    lg.LogDebug("With Previous " & c.Type & " ptype=" & r(CSTACol.Type).ToString & " id=" & CSTAID)
                    If CSTAID.Equals("") Then Return
                    c.CSTAID = CSTAID
                Else
                    ' this could happen if the file get corrupted or has two entrys
                    lg.LogOnce("Ignore " & c.Type)
                    Return
                End If
            End If

            Dim CSTA_Call_Def As New CSTA_Call_Def


            If RowPointer >= 0 Then
                Dim r As DataRow = c_All_CSTA_Events_DT.Rows(RowPointer)
                Dim CSTAID As String = r(CSTACol.CSTAID).ToString
                Nop()
            End If

            ' TryGetValue leaves a default record when the call is new, whose Nothing signature
            ' concatenates as empty; the record is a copy, hence the write-back at the end.
            Dim bFound As Boolean = c_CSTA_Calls.TryGetValue(c.CSTAID, CSTA_Call_Def)
            CSTA_Call_Def.Signature &= GetCode(c.Type)
            ' The first non-empty called number wins and later ones are ignored, while the calling
            ' number below fills in whenever it is still empty.
            If c.CalledID <> "" Then
                If CSTA_Call_Def.Called Is Nothing Then ' is this the case tt originated221 from 104?
                    CSTA_Call_Def.Called = c.CalledID
                End If
            End If
            If c.CallingID <> "" Then
                If CSTA_Call_Def.Calling Is Nothing OrElse CSTA_Call_Def.Calling.Equals("") Then ' is this the case tt originated221 from 104?
                    CSTA_Call_Def.Calling = c.CallingID
                End If
            End If

            If CSTA_Call_Def.FileInfo Is Nothing Then
                CSTA_Call_Def.FileInfo = f.GetInfo  '  we should only add a file info once (?)
            End If

            ' Every message adds its file number, while FileInfo above keeps only the first file's
            ' info.
            CSTA_Call_Def.FileNums = modData.AddFileNum(CSTA_Call_Def.FileNums, f.FileNumber.ToString)  '  but we can add fileNumners

            ' Cause, LastStart, DeviceID and DeviceType take the latest message's value.
            CSTA_Call_Def.Cause = c.Cause
            ' A new record's Start is the default date, earlier than 2006, so the first message
            ' sets it; e.g. messages at 10:00:00 and 10:00:07 give Start 10:00:00 and LastStart
            ' 10:00:07.
            If CSTA_Call_Def.Start < New Date(2006, 1, 1) Then CSTA_Call_Def.Start = d
            CSTA_Call_Def.LastStart = d
            ' Keeps the first non-zero monitor reference.
            If CSTA_Call_Def.RefID = 0 Then CSTA_Call_Def.RefID = c.MonitorID

            CSTA_Call_Def.DeviceID = c.DeviceID
            CSTA_Call_Def.DeviceType = f.Device
            If bFound Then
                c_CSTA_Calls(c.CSTAID) = CSTA_Call_Def
            Else
                c_CSTA_Calls.Add(c.CSTAID, CSTA_Call_Def)
            End If


        Catch ex As Exception
            Log("CombineCSTAMessages", ex, "")
        End Try

    End Sub ' CombineCSTAMessages

    ''' <summary>
    ''' Encodes an event name as one letter from its index in the sorted list, 0 to 25 as 'A' to 'Z'
    ''' and 26 to 51 as 'a' to 'z'; a trailing "Response" is stripped before lookup and marked with
    ''' "*". E.g. the name at index 27 with Response gives "b*". Unknown names are logged and give
    ''' "-".
    ''' </summary>
    Public Function GetCode(Message As String) As String
        Dim i As Integer
        Dim Out As String = ""
        Dim CBR As Boolean = False
        If Message.EndsWith("Response") Then
            Message = Message.Replace("Response", "")
            CBR = True
        End If
        ' BinarySearch uses the same default comparer as the Sort in the constructor, which it
        ' needs in order to find anything.
        i = c_CSTA_Signature_Codes.BinarySearch(Message)
        If (i >= 0) And (i < 26) Then Out = Chr(i + Asc("A"))
        If (i >= 26) And (i < 26 + 26) Then Out = Chr(i - 26 + Asc("a"))
        If i < 0 Then
            Log("Error -- Found Invalid CSTA Message -- " & Message)
            Return "-"
        End If
        If CBR Then Out &= "*"
        Return Out
    End Function ' GetCode

    ''' <summary>
    ''' Reverses GetCode: each letter becomes its name followed by a comma, and "*" replaces the
    ''' comma just written with "Response,". E.g. "A*b" yields the first name plus "Response", a
    ''' comma, the 28th name and a comma, which then goes to RemoveLast. Any other character adds
    ''' only a comma.
    ''' </summary>
    Public Function CodestoStr(Codes As String) As String
        Dim o As New Text.StringBuilder

        For Each C As Char In Codes.ToCharArray
            If (C >= "A"c) And (C <= "Z"c) Then o.Append(c_CSTA_Signature_Codes.Item(Asc(C) - Asc("A")))
            If (C >= "a"c) And (C <= "z"c) Then o.Append(c_CSTA_Signature_Codes.Item(Asc(C) - Asc("a") + 26))
            If C = "*" Then
                o.Remove(o.Length - 1, 1) ' remove last ,
                o.Append("Response")
            End If
            o.Append(",")
        Next
        Return RemoveLast(o.ToString)
    End Function ' CodestoStr

    ''' <summary>
    ''' Round-trips each valid name through GetCode and CodestoStr and logs any mismatch; = compares
    ''' case-insensitively under Option Compare Text.
    ''' </summary>
    Public Sub TestCode()
        For i As Integer = 0 To c_CSTA_Valid_Events.Length - 1
            Dim Sig As String = c_CSTA_Valid_Events(i)
            Dim Codes As String = GetCode(Sig)
            Dim str As String = CodestoStr(Codes)
            If Not (Sig = str) Then Log("Error - Signature " & Sig)
        Next
    End Sub

    Public Function GetAllCSTAEventsDT() As DataTable
        Return c_All_CSTA_Events_DT
    End Function ' GetAllCSTAEvents

    ''' <summary>
    ''' Builds the rows only when the table is empty; once it has rows, calls combined later are not
    ''' added until Clear empties it.
    ''' </summary>
    Public Function GetAllCSTASignaturesDT() As DataTable
        If c_CSTA_Signature_Events_DT.Rows.Count <> 0 Then Return c_CSTA_Signature_Events_DT

        Dim AutoMode As Boolean = (c_Batch.bt_Mode = modData.ProgramMode.Automatic)
        For Each k As String In c_CSTA_Calls.Keys
            Dim c As CSTA_Call_Def = c_CSTA_Calls(k)
            Dim r As DataRow = c_CSTA_Signature_Events_DT.Rows.Add()
            ' A failure on one call is logged and the loop goes on to the next.
            Try

                r(0) = 0
                r(1) = c.Start
                ' Duration gets the seconds between the first and last message, 7 in the 10:00:00
                ' to 10:00:07 example.
                r(2) = Duration((c.LastStart - c.Start).TotalSeconds)
                r(3) = c.Calling
                r(4) = c.Called
                r(5) = c.RefID
                r(6) = k
                r(7) = c.Cause
                r(8) = CodestoStr(c.Signature)
                r(9) = c.DeviceType
                ' In automatic mode the file column lists the accumulated file numbers, otherwise
                ' the first file's info.
                If AutoMode Then
                    r(10) = RemoveLast(c.FileNums)
                Else
                    r(10) = c.FileInfo
                End If
            Catch ex As Exception
                Log("GetAllCSTASignaturesDT", ex, "")
            End Try
        Next


        Return c_CSTA_Signature_Events_DT
    End Function

    ''' <summary>
    ''' Pairs each response with the pending request carrying the same transaction number, and
    ''' collapses repeated monitor start errors for one device into a single counted row.
    ''' </summary>
    Public Class clsCSTATrans
        ''' <summary>
        ''' One pending request: its type in Signature, the device number in DN, its time, and the
        ''' index of its row in the all-events table.
        ''' </summary>
        Public Class TransAction
            Friend DN As String
            Friend CNT As Integer = 0
            Friend Start As Date = Nothing
            Friend ID As String
            Friend Signature As String
            Friend FileInfo As String
            Friend Transacton As Integer
            Friend RowPointer As Integer
            Friend DeviceType As modData.DevType
        End Class
        ''' <summary>
        ''' Per device number, how many CSTAErrorCode responses to MonitorStart were seen and which
        ''' row shows the count.
        ''' </summary>
        Public Class MonitorTransaction
            Friend Cnt As Integer
            Friend RowPointerCTSAError As Integer
            Friend RowPointerMonitorStart As Integer
        End Class
        Private c_TransActions As New Dictionary(Of Integer, TransAction)
        Private c_CSTA_Master As clsCSTA_UC
        Private c_Monitor_Faults As New Dictionary(Of String, MonitorTransaction)
        Public Sub New(ByVal Master As clsCSTA_UC)
            c_CSTA_Master = Master
        End Sub ' new clsCSTATrans

        ''' <summary>
        ''' Returns False to make the caller drop the message. RowPointer comes back as the
        ''' request's row for a matched response and -1 otherwise.
        ''' </summary>
        Public Function AddCSTATransaction(f As clsFile_UC, d As Date, c As clsCSTA_UC.clsCSTAParser, ByRef RowPointer As Integer) As Boolean

            Try
                RowPointer = -1
                Dim TransAction As TransAction = Nothing
                Dim bfnd = c_TransActions.TryGetValue(c.Transaction, TransAction)
                Dim CSTA_Call_Def As New CSTA_Call_Def
                Dim flg As Boolean = True
                If bfnd Then ' is this a response to a previous transaction (200 ...)

                    Dim TS As Double = (d - TransAction.Start).TotalSeconds

                    RowPointer = TransAction.RowPointer
                    ' A number seen again more than 10 seconds after its request is not treated as
                    ' a response: e.g. a request at 10:00:00 and another message at 10:00:12 gives
                    ' 12, so the old request row is marked IncompleteTransaction and this message
                    ' is registered below as a new request.
                    If TS > 10 Then  ' more then 10 seconds, then we reused it 
                        c_CSTA_Master.c_All_CSTA_Events_DT.Rows(TransAction.RowPointer)(CSTACol.Cause) = "IncompleteTransaction"
                        c_TransActions.Remove(c.Transaction) ' mark as we cannot do this by calling a monit
                        bfnd = False
                        RowPointer = -1
                    End If

                    If bfnd Then
                    ' An error for a device already counted bumps the count shown in the first
                    ' error row and drops this message; the first error to a MonitorStart records
                    ' the row SaveRow is about to add, since Rows.Count is its index.
                    If c.Type.Equals("CSTAErrorCode") Then
                        Dim mt As MonitorTransaction = Nothing
                        If c_Monitor_Faults.TryGetValue(TransAction.DN, mt) Then
                            mt.Cnt += 1
                            Dim Dr As DataRow = c_CSTA_Master.c_All_CSTA_Events_DT.Rows(mt.RowPointerCTSAError)
                            Dr(CSTACol.Cause) = "cnt=" & CStr(mt.Cnt)
                            c_Monitor_Faults(TransAction.DN) = mt
                            flg = False
                        Else
                            If TransAction.Signature = "MonitorStart" Then
                                mt = New MonitorTransaction
                                mt.Cnt = 1
                                mt.RowPointerCTSAError = c_CSTA_Master.c_All_CSTA_Events_DT.Rows.Count
                                ' No entry is kept for an empty device number, so such errors are
                                ' never collapsed.
                                If Not (TransAction.DN.Equals("")) Then c_Monitor_Faults.Add(TransAction.DN, mt)
                            End If
                        End If
                    End If

                    Try
                        ' For other responses the call ID is shared both ways: the response
                        ' borrows it from the request row, or fills the request row when that was
                        ' empty.
                        If Not (c.Type.Equals("CSTAErrorCode")) Then
                            Dim CSTAID_DR As DataRow = c_CSTA_Master.c_All_CSTA_Events_DT.Rows(TransAction.RowPointer)
                            If c.CSTAID.Equals("") Then
                                If CSTAID_DR(CSTACol.CSTAID).Equals("") Then
                                    Nop()
                                Else
                                    c.CSTAID = CSTAID_DR(CSTACol.CSTAID).ToString
                                End If
                            Else
                                If CSTAID_DR(CSTACol.CSTAID).Equals("") Then
                                    CSTAID_DR(CSTACol.CSTAID) = c.CSTAID  ' may match previous start
                                Else
                                    Nop()
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        Nop()
                    End Try

                    ' The request is finished once answered, so its number is free to be reused.
                    c_TransActions.Remove(c.Transaction)
                    Return flg
                    End If
                End If

                flg = True
                ' A MonitorStart for a device with counted errors is still registered, but its row
                ' is dropped, so repeated attempts don't flood the table.
                If c.Type.Equals("MonitorStart") Then
                    Dim mt As MonitorTransaction = Nothing
                    If c_Monitor_Faults.TryGetValue(c.CallingID, mt) Then
                        flg = False
                    End If
                End If

                TransAction = New TransAction()
                With TransAction
                    .FileInfo = f.GetInfo
                    .Start = d
                    .Transacton = c.Transaction
                    .Signature = c.Type
                    .ID = c.CSTAID
                    .DN = c.CallingID
                    .DeviceType = f.Device
                    ' Rows.Count is the index of the row SaveRow will add for this message.
                    .RowPointer = c_CSTA_Master.c_All_CSTA_Events_DT.Rows.Count
                End With
                c_TransActions.Add(c.Transaction, TransAction)

                Return flg
            Catch ex As Exception
                Log("AddCSTATransaction", ex, "")
                Return False
            End Try

        End Function ' AddCSTATransaction 


        ''' <summary>
        ''' Only pending requests are cleared; c_Monitor_Faults keeps its counts.
        ''' </summary>
        Public Sub Clear()
            c_TransActions.Clear()
        End Sub

    End Class

#Region "CSTA"

    ''' <summary>
    ''' Extracts type, call ID, device, monitor reference, transaction, calling and called numbers
    ''' and cause from one message. For XML it first flattens the document into r_Parse, a list of
    ''' element names each followed by its text when it has one.
    ''' </summary>
    Public Class clsCSTAParser

        Friend Type As String ' event Type
        Friend CSTAID As String
        Friend MonitorID As Integer
        Friend Transaction As Integer
        Friend DeviceID As String

        Friend CalledID As String
        Friend CallingID As String
        Friend Cause As String 'CSTACause

        Private r_Parse As New List(Of String)
        Private doc As New XmlDocument

        Public Sub New()
            r_Parse.Clear()
        End Sub ' new

        ''' <summary>
        ''' Old form: tokens are split on spaces, the first being the event type and the rest
        ''' key=value pairs. A key starting "req" sets the transaction and "ref" the monitor
        ''' reference, "device:" takes the next token, and "con=17-4711" gives call ID 17 and device
        ''' 4711. Any exception, such as a non-numeric number or a con= value without '-', leaves
        ''' Type as "Unknown".
        ''' </summary>
        Public Function Parse(s As String) As String 'parse old cstatype msg
            Try
                CalledID = ""
                CallingID = ""
                CSTAID = ""
                Cause = ""
                MonitorID = 0
                DeviceID = ""
                Transaction = 0
                Dim parts() As String
                Dim i As Integer
                parts = s.Split(" "c)
                Type = parts(0)
                For i = 1 To parts.Length - 1
                    If parts(i).StartsWith("req") Then Transaction = CInt(parts(i).Split("="c)(1))
                    If parts(i).StartsWith("ref") Then MonitorID = CInt(parts(i).Split("="c)(1))
                    If parts(i).StartsWith("device=") Then DeviceID = parts(i).Split("="c)(1)
                    If parts(i).Equals("device:") Then
                        DeviceID = parts(i + 1)
                        i += 1
                    End If
                    If parts(i).StartsWith("calling=") Then CallingID = CleanDN(parts(i).Split("="c)(1))
                    If parts(i).StartsWith("called=") Then CalledID = CleanDN(parts(i).Split("="c)(1))
                    If parts(i).StartsWith("code=") Then Cause = parts(i).Split("="c)(1)
                    If parts(i).StartsWith("cause=") Then Cause = parts(i).Split("="c)(1)
                    If parts(i).StartsWith("con=") Then ' is this total right!
                        Dim s1() As String = parts(i).Split("="c)(1).Split("-"c)
                        CSTAID = s1(0)
                        DeviceID = s1(1)
                    End If
                    ' Checked after each token, so a MonitorStart without a calling number uses
                    ' the device seen so far.
                    If Type.Equals("MonitorStart") And CallingID.Equals("") Then CallingID = DeviceID
                Next


                Return parts(0)
            Catch ex As Exception
                Type = "Unknown"
                Return Type
            End Try
        End Function ' parse

        ''' <summary>
        ''' XML form: the transaction comes from the caller. Text that ends with '&gt;' (or has it
        ''' third from the end) goes through XmlDocument; on failure, or otherwise, it goes through
        ''' SlowParse. Both fill r_Parse, from which the fields are looked up by name, and any
        ''' exception gives "BadXMLMessage".
        ''' </summary>
        Public Function Parse(Msg As String, Trans As Integer) As String 'parse xml cstatype msg


            CalledID = ""
            CallingID = ""
            CSTAID = ""
            Cause = ""
            MonitorID = 0
            DeviceID = ""
            Transaction = 0
            Try
                ' Removing "AA:" lets element names match the plain names used in GetParm.
                If Msg.Contains("AA:") Then Msg = Msg.Replace("AA:", "")
                r_Parse.Clear()
                Transaction = Trans
                If Msg.EndsWith(">") Or Msg.Substring(Msg.Length - 3, 1).Equals(">") Then ' three is a strange error with ">" not at the end
                    Try
                        doc.LoadXml(Msg)
                        ParseCSTA(doc)
                    Catch ex As Exception
                        If Msg.Length < 840 Then
                            lg.LogDebug("Warning -- Invalid CSTA Message -- Len=" & Msg.Length & " Msg=" & Msg)
                        End If
                        SlowParse(Msg)
                    End Try
                Else
                    SlowParse(Msg)
                End If

                If r_Parse.Count < 1 Then
                    lg.LogDebug("Could not parse msg=" & Msg)
                    Return "BadXMLMessage"
                End If
                Type = r_Parse(0).ToString
                ' XmlDocument names the declaration node "xml", so when it comes first the event
                ' type is the next entry.
                If Type.Equals("xml") And r_Parse.Count() < 2 Then
                    Log("Warning -- CSTADump could Not Parse CSTA Message=" & Msg)
                    Type = "BadXMLMessage"
                    Return Type
                End If
                If Type.Equals("xml") And r_Parse.Count() > 1 Then
                    Type = r_Parse(1).ToString
                End If
                If Type = "FailedEvent" Then Nop()
                CSTAID = GetParm("callID")
                DeviceID = GetParm("deviceID")
                ' Prefixing "0" turns a missing reference into 0 instead of a CInt failure.
                MonitorID = CInt("0" & GetParm("monitorCrossRefID"))
                CallingID = GetParm("callingDevice", "deviceIdentifier")
                CalledID = GetParm("calledDevice", "deviceIdentifier")
                If Type.Equals("SnapshotDevice") Then CallingID = GetParm("snapshotObject")
                ' For error responses the last entry in the list is used as the calling number.
                If Type.Equals("CSTAErrorCode") Then
                    Dim p() As String = r_Parse.ToArray
                    CallingID = p(p.Length - 1)
                End If

                If Type.Equals("MakeCall") Then
                    CallingID = GetParm("callingDevice")
                    CalledID = GetParm("calledDirectoryNumber")
                End If
                ' the device may also come in XML like <device>82012</device>
                If CallingID.Equals("") Then CallingID = GetParm("deviceIdentifier")
                ' Each fallback only fills a still-empty calling number, so the order of these
                ' lines sets their priority.
                If CallingID.Equals("") Then CallingID = GetParm("deviceObject")
                If CallingID.Equals("") Then CallingID = GetParm("deviceID")
                If CallingID.Equals("") Then CallingID = GetParm("device")

                ' CleanDN keeps only digits and '+' up to the first '>'.
                CalledID = CleanDN(CalledID)
                CallingID = CleanDN(CallingID)


                Cause = GetParm("cause")
                Return Type
            Catch ex As Exception
                Log("Warning -- CSTADump could Not Parse XML Message -- Len=" & Msg.Length & " Msg=" & Msg & " Err=" & CleanPrintable(ex.Message))
                Return "BadXMLMessage"
            End Try
        End Function ' parse


        ''' <summary>
        ''' Adds each top-level node's name, then its descendants via MoreCSTA.
        ''' </summary>
        Private Sub ParseCSTA(D As XmlDocument)
            r_Parse.Clear()
            Dim s As String
            For Each Node As XmlNode In D.ChildNodes
                s = Node.Name ' parent = xml
                r_Parse.Add(s)
                MoreCSTA(Node)

            Next
        End Sub ' ParseCSTA

        ''' <summary>
        ''' Walks children depth-first: a child whose first child has children adds its name and is
        ''' walked in turn; otherwise its name and InnerText are added, so
        ''' &lt;callID&gt;5&lt;/callID&gt; gives "callID", "5". A child with no child nodes ends the
        ''' walk of that level, skipping its later siblings.
        ''' </summary>
        Private Sub MoreCSTA(c As XmlNode)
            Dim s As String
            For Each child As XmlNode In c.ChildNodes
                s = child.Name
                If child.ChildNodes.Count = 0 Then Return
                If child.FirstChild.HasChildNodes Then
                    r_Parse.Add(s)
                    MoreCSTA(child)
                Else
                    ' it is a child with a value
                    r_Parse.Add(s)
                    r_Parse.Add(child.InnerText)
                End If
            Next
        End Sub ' MoreCSTA


        ''' <summary>
        ''' Searches for each name in turn, each search starting at the previous match, and returns
        ''' the entry after the last match. So GetParm("callingDevice", "deviceIdentifier") gets the
        ''' value of the first deviceIdentifier at or after callingDevice. Names must match exactly;
        ''' a missing name gives "", and a match that is the last entry is logged and also gives "".
        ''' </summary>
        Public Function GetParm(ParamArray ar() As String) As String
            Dim Index As Integer = 0

            Dim p() As String = r_Parse.ToArray
            For Each s As String In ar
                Index = Array.IndexOf(p, s, Index)
                If Index < 0 Then Return ""
            Next
            If Index + 1 >= p.Length Then
                Log("GetParm -- Invalid CSTA Message -- could not find parms=" & Join(ar, " "))
                Return ""
            End If
            Return p(Index + 1)
        End Function ' GetParm


        ''' <summary>
        ''' Returns the text between the first "&lt;Tag" and the next "&lt;/Tag&gt;",
        ''' case-insensitively and 1-based. E.g. "&lt;a&gt;5&lt;/a&gt;" with Tag "a" finds '&gt;' at
        ''' 3 and "&lt;/a&gt;" at 5, then takes Mid from 4 for 1 character, giving "5". Anything not
        ''' found gives "".
        ''' </summary>
        Public Function GetXMLParm(XML As String, Tag As String) As String
            Try
                Dim Start As Integer
                Start = InStr(XML, "<" & Tag, CompareMethod.Text)
                If Start = 0 Then Return ""
                Start = InStr(Start, XML, ">", CompareMethod.Text)
                If Start = 0 Then Return ""
                Dim Finish = InStr(Start, XML, "</" & Tag & ">", CompareMethod.Text)
                If Finish = 0 Then Return ""
                Return Mid(XML, Start + 1, Finish - Start - 1)
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Returns the text after "displayNumber=", or the input unchanged when the marker is
        ''' absent or followed by at most one character.
        ''' </summary>
        Private Function GetDNFromCSTA(DN As String) As String
            Dim Start As Integer
            Dim s As String = "displayNumber="
            Start = InStr(DN, s, vbTextCompare)
            If Start > 0 Then
                If Start + s.Length >= DN.Length Then Return DN
                Return Mid(DN, Start + s.Length)
            Else
                Return DN
            End If
        End Function ' GetDNFromCSTA



        ''' <summary>
        ''' Tag scanner used when XmlDocument isn't used or fails, producing the same name/value
        ''' list. Each opening tag adds its name cut at the first space, and each closing tag adds
        ''' the text since the previous '&gt;', which is empty and skipped after a nested closing
        ''' tag. E.g. "&lt;a&gt;&lt;b&gt;7&lt;/b&gt;&lt;/a&gt;" gives "a", "b", "7".
        ''' </summary>
        Private Sub SlowParse(Msg As String)
            Try


                Dim BeginS As Integer
                Dim FinishS As Integer ' start and finish of a string in CSTA_String
                Dim CS As String = Msg
                Dim s As String
                Dim FinishSStart As Integer ' start of last parsed 
                Dim l As Integer
                BeginS = 1
                FinishS = 1
                FinishSStart = 1
                r_Parse.Clear()

                If Msg.Trim.Length = 0 Then Return
                Do
                    BeginS = InStr(FinishS, CS, "<", vbTextCompare)
                    If BeginS < 1 Then Exit Do
                    FinishS = InStr(BeginS, CS, ">", vbTextCompare)
                    ' A '<' without a following '>' uses the length minus one; if that lies before
                    ' the '<', the scan stops.
                    If FinishS < 1 Then FinishS = Msg.Length - 1
                    l = FinishS - BeginS - 1
                    If l < 0 Then Return
                    s = Mid(CS, BeginS + 1, l)
                    If InStr(s, "/", vbTextCompare) = 1 Then
                        ' The closing tag starts at FinishS - s.Length - 1, so this length is
                        ' exactly the text between the previous '>' and this '<'.
                        s = Mid(CS, FinishSStart, FinishS - FinishSStart - s.Length - 1)
                    Else
                        If InStr(s, " ", vbTextCompare) > 0 Then
                            s = GetSubstr(s, "", " ")
                        End If
                    End If
                    FinishSStart = FinishS + 1
                    If s = "" Then ' created by space after first element <msg> s 
                        Continue Do
                    End If
                    ' Declaration tags are skipped.
                    If s = "?xml" Then Continue Do
                    r_Parse.Add(s)
                Loop

                If r_Parse(0).Equals("?xml") Then r_Parse(0) = "xml"

            Catch ex As Exception
                Log("SlowParse", ex, "msg=" & modGeneral.CleanCSV(Msg, False, False))
            End Try
        End Sub ' SlowParse


        ''' <summary>
        ''' Keeps digits and '+', drops every other character and stops at the first '&gt;'; e.g.
        ''' "+1 (234)5&gt;9" gives "+12345".
        ''' </summary>
        Public Function CleanDN(s As String) As String
            Dim o As String = ""
            For Each c As Char In s.ToCharArray
                Select Case c
                    Case "0"c To "9"c
                        o &= c
                    Case "+"c
                        o &= c
                    Case ">"c
                        Return o
                End Select
            Next
            Return o
        End Function

    End Class ' clsCSTAParser
#End Region

End Class
