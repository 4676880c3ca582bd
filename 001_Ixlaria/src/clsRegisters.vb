Option Compare Text


''' <summary>
''' Follows each DN through its REGISTER and response cycle, records late re-registrations as rows
''' and writes per-day summaries.
''' </summary>
Public Class clsRegisters
    Implements StandardTasks

    ''' <summary>
    ''' Keyed by DN; the same DN seen from another IP is stored under a suffixed key such as 2001_01
    ''' (see GetDNInfo).
    ''' </summary>
    Dim C_DNs As New Dictionary(Of String, DNTable)
    Dim c_Batch As clsBatch
    Dim c_dt As DataTable
    ''' <summary>
    ''' Call-ID to the contact of a REGISTER still waiting for its response; the entry is removed
    ''' when the response arrives.
    ''' </summary>
    Dim c_CallID As New Dictionary(Of String, String)
    ''' <summary>
    ''' This date means no message has been seen yet.
    ''' </summary>
    Dim c_LastDay As Date = #1/1/1980#
    Dim c_NewDay As Boolean = False
    ''' <summary>
    ''' The previous day's DNs, kept until toDT has written them after a day change.
    ''' </summary>
    Dim c_PrevDNs As Dictionary(Of String, DNTable) = Nothing

    Public Sub ClearInternal()
        C_DNs.Clear()
        c_dt.Rows.Clear()
        c_CallID.Clear()
    End Sub

    Public Sub ReadFilesComplete() Implements StandardTasks.ReadFilesComplete
    End Sub

    Public Sub Clear() Implements StandardTasks.Clear
    End Sub

    Public Sub Close() Implements StandardTasks.Close
    End Sub

    Public Function Name() As String Implements StandardTasks.Name
        Return "Registers"
    End Function

    Public Shared Function DataBaseDef(ByVal Type As modData.dbTable) As Boolean
        If Type = dbTable.Registers Then
            Return DataTables.Add(dbTable.Registers.ToString, "Idx,A|" & _
                                    "Start,D|" & _
                                    "DN,S,32|" & _
                                    "IP,S,128|" & _
                                    "LastStatus,S,16|" & _
                                    "GapDuration,I|" & _
                                    "GoodRegisters,I|" & _
                                    "FailedRegisters,I|" & _
                                    "Signature,S,128", "Idx|Start|DN|IP", "Start", Agging.Normal, True)
        Else
            Return False
        End If

    End Function

    Friend Sub StartUP(ByVal Batch As clsBatch)
        c_Batch = Batch
        ' Only H8K batches are tracked; for other device types c_dt stays Nothing and no batch
        ' callback is registered.
        If c_Batch.bt_CurrentDeviceType <> DevType.H8K Then Exit Sub

        c_Batch.AddBatchData(dbTable.Registers, AddressOf toDT, "", True, False, True, False, "Idx|Start|Asc")
        If c_dt Is Nothing Then
            c_dt = DataTables.InitDT(dbTable.Registers)
        End If
    End Sub

    Class DNTable 'the data structure that is stored in the dictionary and keeps track of what is happening to each DN
        Friend Expire As Integer = 0
        Friend IP As Net.IPEndPoint = modData.IP8KEP
        Friend LastStatus As String = "Nothing"
        Friend NextContact As String = ""
        Friend GoodRegisters As Integer = 0
        Friend FailedRegisters As Integer = 0
        Friend Registered As Boolean = False
        Friend Signature As String = ""
    End Class

    Friend Sub AddRegister(ByVal NumSec As Integer, ByVal SIP As clsSIPParse, ByVal IP As Net.IPEndPoint)
        'main routine to add at register message to this class
        Dim NewDay As Date = GetDay(ToDate(NumSec))

        ' All per-DN state is per day and is reset on a day change; c_NewDay is set only when an
        ' earlier day existed, so the very first message does not force a write.
        If NewDay <> c_LastDay Then
            ' The previous day's DNs are kept for the forced write, and late-register rows stay in
            ' c_dt until toDT exports them.
            If c_LastDay <> #1/1/1980# Then c_PrevDNs = New Dictionary(Of String, DNTable)(C_DNs)
            C_DNs.Clear()
            c_CallID.Clear()

            If c_LastDay <> #1/1/1980# Then c_NewDay = True 'something was cleared so force a write
            c_LastDay = NewDay
        End If


        c_CallID(SIP.CallID) = SIP.Contact 'keep track of the call ID so we can see the contacts that are being registered
        c_Batch.bt_SIP_Logger.logSIPRegisterMessage(NumSec, SIP, "")
    End Sub

    Friend Sub AddResponse(ByVal NumSec As Integer, ByVal SIP As clsSIPParse, ByVal IP As Net.IPEndPoint)
        'add a 200 message from the endpoint
        'figure out if this is the first time we have seen a DN or if we have seen it before.
        'if we seen it before then see if it is same IP and CallID as the last time
        'also figure out if we missed any register cycles

        Dim LogText As String
        Dim Expire As Integer = -1
        Dim Con As String = ""
        Dim Gap As Integer = -1
        Try
            ' Con stays empty when no REGISTER with this Call-ID was seen.
            If c_CallID.TryGetValue(SIP.CallID, Con) Then c_CallID.Remove(SIP.CallID)

            ' A 401 challenge is only logged; it leaves the DN state and the failure count
            ' untouched.
            If SIP.StatusCode = 401 Then 'authentication is turned on for the endpoint
                c_Batch.bt_SIP_Logger.logSIPRegisterMessage(NumSec, SIP, "")
                Exit Try
            End If
            Dim D As DNTable = Nothing
            ' Underscores are swapped for '-' because GetDNInfo uses '_' for its own per-IP
            ' suffix.
            Dim DN As String = SIP.FromDN.Replace("_", "-")

            GetDNInfo(DN, IP, D) 'see if we already have a record of this DN
            With D
                If SIP.StatusCode = 200 Then
                    'get the expire time in seconds from NumSec
                    Dim Cons() As String = SIP.Contact.Split("|"c)

                    'in rare cases the endpoint will not return a contact header with the same format as we send
                    'if this case happens then check for another format
                    'this occurs on ROLM units in the field with custom hardware
                    'one way to identify these units is that they have an extra  "x" on the end of the user name in contact sent by the endpoint back to the server
                    Dim u As String = GetSubstr(Con, "@").Split(CChar(";"))(0) 'get the user name along with the optinal extra "x" user name

                    For Each C As String In Cons
                        ' The leading "0" keeps the text numeric when the value is empty;
                        ' "3600;q=1" becomes "03600", which is 3600.
                        Dim s As String = ("0" & GetSubstr(C, "expires=")).Split(CChar(";"))(0)
                        If IsNumeric(s) Then 'we are fine
                            Expire = CInt(s)
                            ' If no contact contains u, Expire holds the value from the last
                            ' contact.
                            If C.Contains(u) Then Exit For 'exit from the loop because we found the write contact
                            Continue For 'we found a correctly formated contact that is for another user name
                        Else
                            Log("Warning -- Contact header seems invaild contact=" & SIP.Contact & " for callid=" & SIP.CallID & DumpBatch(c_Batch))

                            ' A non-numeric expires value abandons the message without updating or
                            ' storing the DN.
                            Exit Sub
                        End If
                    Next

                    ' Expires of 0 is an unregister; .Expire then holds the time it happened, not
                    ' a due time.
                    If Expire = 0 Then 'endpoint is unregistering so set up to monitor the reregister time
                        .Expire = NumSec
                        .LastStatus = "Unregistered"
                        .Registered = False
                        .Signature &= "U"
                    Else
                        ' .Expire is the due time NumSec + expires. A register at 1000 with 3600
                        ' is due at 4600; a 200 at 4620 gives a gap of 20 and a "200 Exp" row.
                        If .Registered And NumSec > .Expire Then 'we are reregistering
                            Gap = (NumSec - .Expire) 'how long we missed our register time

                            If Gap < 0 Then
                                Gap = 99000000 * Gap * -1
                            End If
                            ' Up to 10 seconds late still counts as on time.
                            If Gap > 10 Then
                                .LastStatus = "200 Exp"
                                .Signature &= "E"

                                ' Values follow the Registers column order in DataBaseDef.
                                c_dt.Rows.Add(0, ToDate(NumSec), DN, IP.ToString, .LastStatus, Gap, .GoodRegisters, .FailedRegisters, CompressSignature(.Signature))

                            Else
                                .LastStatus = "200"
                                .Signature &= "R"
                            End If
                        Else
                            .Signature &= "R"
                            .LastStatus = "200"
                        End If
                        .Expire = NumSec + Expire
                        .Registered = True
                        .GoodRegisters += 1
                    End If
                Else
                    ' Any status other than 200 or 401 counts as a failure, and the next register
                    ' is due at once.
                    .FailedRegisters += 1
                    .Expire = NumSec
                    .LastStatus = SIP.StatusCode.ToString
                    .Registered = False
                    .Signature &= "F"
                    'write out the failure later
                End If
                ' Kept short by run-length compression, for example "RRRRF" becomes "4RF".
                If .Signature.Length > 50 Then
                    .Signature = CompressSignature(.Signature)
                End If
            End With
            LogText = "IP=" & IP.ToString & " newexp=" & ToDate(D.Expire) & " expire=" & Expire & "sig=" & D.Signature & " gap=" & Gap & vbCrLf
            c_Batch.bt_SIP_Logger.logSIPRegisterMessage(NumSec, SIP, LogText)

            ' DN may have been changed to a suffixed key by GetDNInfo, so the record is stored
            ' under that key.
            C_DNs(DN) = D
        Catch ex As Exception
            Log("clsRegister.add", ex, "dn=" & SIP.FromDN & " ip=" & IP.ToString & DumpBatch(c_Batch))
        End Try
    End Sub

    ''' <summary>
    ''' DN is ByRef and returns the key to use. The result is True when a record for this IP already
    ''' exists and False when a new record was made, which the caller must store. The NextContact
    ''' chain is followed to its end.
    ''' </summary>
    Function GetDNInfo(ByRef DN As String, ByVal IP As Net.IPEndPoint, ByRef DNInfo As DNTable) As Boolean
        'get the information on a DN or create new information
        'A DN/IP one to one mapping has to exist so find it or create it
        'Some registrations contain _, because they are residential gateways. For these, we will record a different DN for each registration cycle

        Try
            Do
                If C_DNs.TryGetValue(DN, DNInfo) Then
                    If DNInfo.IP.Equals(IP) Then
                        Return True
                    Else
                        ' Each key from a different IP points to the next suffix. "2001" from a
                        ' second IP makes "2001_01"; a third IP walks to "2001_01" and makes
                        ' "2001_02".
                        If DNInfo.NextContact = "" Then 'found a DN but it is not for the IP we are looking for.  start making new contexts
                            If DN.Contains("_") Then
                                Dim s() As String = DN.Split(CChar("_"))
                                If s.Length = 2 And IsNumeric(s(1)) Then
                                    ' "00" pads the suffix, so "_01" becomes "_02" and "_09"
                                    ' becomes "_10".
                                    DN = s(0) & "_" & Format(CInt(s(1)) + 1, "00")
                                Else
                                    lg.LogOnce("Warning -- DN has incorrect format dn=" & DN & DumpBatch(c_Batch), DN)
                                End If
                            Else
                                DN = DN & "_01"
                            End If
                            DNInfo.NextContact = DN
                            DNInfo = New DNTable
                            DNInfo.IP = IP
                            Return False
                        Else
                            DN = DNInfo.NextContact 'see of the next one is already set up
                        End If
                    End If
                Else 'this is the first time we have seen the DN so lets add it to the dictionary
                    DNInfo = New DNTable
                    DNInfo.IP = IP
                    Return False
                End If
            Loop

        Catch ex As Exception
            Log("clsRegister.CetDNInfo", ex, "dn=" & DN & " ip=" & DumpBatch(c_Batch))
        End Try
    End Function

    ''' <summary>
    ''' Batch callback: moves the late-register rows into DT and clears them, and writes one summary
    ''' per failing DN only in user mode or after a day change.
    ''' </summary>
    Function toDT(ByVal DT As DataTable) As DataTable
        ' More than 100 unanswered Call-IDs are dropped.
        If c_CallID.Count > 100 Then
            Log("Warning -- Too many CallID's with no response in the batch count=" & c_CallID.Count & DumpBatch(c_Batch))

            c_CallID.Clear()
        End If

        For Each DR As DataRow In c_dt.Rows
            DT.ImportRow(DR)
        Next

        Log("clsRegister write to DataBase records=" & c_dt.Rows.Count & " contexts=" & C_DNs.Count & " callids=" & c_CallID.Count & DumpBatch(c_Batch))
        c_dt.Rows.Clear()
        If c_LastDay = #1/1/1980# Then c_LastDay = c_Batch.bt_StartDate

        If c_Batch.bt_Mode = ProgramMode.UserMode Or c_NewDay Then
            c_NewDay = False
            Dim FoundFailures As Boolean = False 'turned on when there has been a failure during the day.  Output only endpoints with failures
            Dim DNs As Dictionary(Of String, DNTable) = C_DNs
            If c_PrevDNs IsNot Nothing Then
                DNs = c_PrevDNs
                c_PrevDNs = Nothing
            End If
            For Each Key As String In DNs.Keys
                Dim D As DNTable = DNs(Key)
                If D.FailedRegisters > 0 Then FoundFailures = True
                If FoundFailures Then
                    If D.LastStatus Is Nothing Then D.LastStatus = "NA"

                    'if user is not displaying all the failed registers then there will be too many of them.
                    DT.Rows.Add(0, ToDate(D.Expire), TruncateStr(Key, 32, ".."), D.IP.ToString, D.LastStatus, 0, D.GoodRegisters, D.FailedRegisters, CompressSignature(D.Signature))
                    ' Reset after each row, so only DNs with at least one failed register are
                    ' written.
                    FoundFailures = False
                End If
                D = Nothing 'help the garbage collector out
            Next
            Log("Status -- clsRegister write to DataBase and clear everything for per-day activity records=" & DT.Rows.Count & DumpBatch(c_Batch))
        End If
        Return DT
    End Function

    ''' <summary>
    ''' Run-length compresses a signature; digits already present are read as run lengths, so
    ''' recompressing is stable. "3RRF" becomes "4RF", and an empty signature gives "".
    ''' </summary>
    Function CompressSignature(ByVal Signature As String) As String
        Dim C As String = ""
        Dim cnt As Integer = 0
        Dim cp1 As Integer = 0
        Dim sign As Char = " "c
        Dim sign1 As Char = " "c

        For Each Ch As Char In Signature.ToCharArray
            'collect up numbers
            If Ch >= "0"c And Ch <= "9"c Then
                cp1 = cp1 * 10 + Val(Ch)
            Else 'is not a number
                If sign = " "c Then sign = Ch
                If sign = Ch Then 'collecting an numeric invarant group
                    If cp1 = 0 Then cnt += 1 Else cnt += cp1
                    cp1 = 0
                End If
                If sign <> Ch Then
                    If cnt = 1 Then C &= sign Else C &= cnt.ToString & sign
                    sign = Ch
                    cnt = 0
                    If cp1 = 0 Then cnt += 1 Else cnt += cp1
                    cp1 = 0
                End If
            End If
        Next
        If cnt > 0 Then
            If cnt = 1 Then
                C &= sign
            Else
                C &= cnt.ToString & sign
            End If
        End If
        ' 128 is the width of the Signature column.
        C = TruncateStr(C, 128, "..")
        Return C
    End Function

End Class
