' Recognizes SIP and SIP-Q MIME trace lines in the dump reader's current record and turns them
' into parsed SIP messages that feed the batch's call, event, RTP, registration, property and
' interval collectors. SIPHit and SIPDump are registered with the reader as a pair. SIPDump and
' GetMSG rely on the offsets SIPHit leaves in the shared c_SM*, c_SQMime* fields, so SIPHit must
' run first on the same record. SaveSIP rebuilds the text into proper CRLF-separated lines in
' c_ParseResult through FixUpSIPMessage before parsing, and HandleSIPMessage distributes the
' parsed result. ReadFilesComplete compresses the calls and closes the MIME and CAP writers.
Option Compare Text
Imports System.Net


Public Class clsSIPTask
    Implements modData.StandardTasks
    Public SipCapLogger As clsCAPLogger
    Dim c_RTT As clsRTTReader   'User Class containing Data Dump Tasks 
    Public c_SIPCalls As clsSIPCalls
    ''' <summary>
    ''' Direction of the message being saved; SIPDump sets it before SaveSIP so HandleSIPMessage can
    ''' record it.
    ''' </summary>
    Dim c_isSend As modData.MessageDirection
    ''' <summary>
    ''' Scratch buffer for FixUpSIPMessage, indexes 0 to 4000; a rebuilt message that would overrun
    ''' it raises an exception, which makes the fix-up return -1 so the raw bytes are parsed
    ''' instead.
    ''' </summary>
    Dim c_ParseResult(4000) As Byte
    ''' <summary>
    ''' Offsets into the reader's c_ar: c_SMStart/c_SMLength cover the marker to the end of the user
    ''' data, and c_SipStart/c_SipLength cover only the SIP text after the marker header.
    ''' </summary>
    Dim c_SMStart, c_SMLength, c_SipStart, c_SipLength As Int32
    Dim c_ProcessingMime As Boolean = False

    ''' <summary>
    ''' Start and length of the SIP-Q MIME body; SIPHit resets the start to 0 on every call, and a
    ''' value of 0 or below means no MIME body.
    ''' </summary>
    Dim c_SQMimeStart, c_SQMimeLength As Int32
    ''' <summary>
    ''' Filled from the number after the qsig body marker; SIPHit still returns False for that line.
    ''' </summary>
    Dim c_TotalMimeLength As Int32
    Dim c_SIPQMime As clsMime
    Dim c_SIP As clsSIPParse
    Dim c_Batch As clsBatch
    ''' <summary>
    ''' Byte patterns compared against c_ar; the Send and Recv forms are matched at c_SMStart to
    ''' choose the direction.
    ''' </summary>
    Dim b_SIPSM() As Byte = modStrByte.StrToByte("SIP-SM:")
    Dim b_SendSIP() As Byte = modStrByte.StrToByte("SIP-SM: Sending SIP msg")
    Dim b_RecvSIP() As Byte = modStrByte.StrToByte("SIP-SM: Received SIP msg")
    ''' <summary>
    ''' Matched when the record lacks the SIP-SM: prefix but still carries a received message.
    ''' </summary>
    Dim c_Search() As Byte = modStrByte.StrToByte("Received SIP msg")

    Dim b_SIPQMime() As Byte = modStrByte.StrToByte("SIPQ-MIME")
    Dim b_SIPQMimeLen() As Byte = modStrByte.StrToByte("Adding qsig body, ")
    ''' <summary>
    ''' Byte table used only by the extra line-split test in FixUpSIPMessage.
    ''' </summary>
    Dim b_MTline() As Byte = {97, 109, 116, 115, 111, 118}


    ''' <summary>
    ''' Full batch mode: builds the parser and call store, opens the MIME and CAP writers, then
    ''' registers with the batch's reader when it has one.
    ''' </summary>
    Public Sub New(ByVal Batch As clsBatch, ByVal SIPSIGDT As DataTable)
        Log("Start SIP Task for " + Batch.bt_Name)
        c_SIP = New clsSIPParse(Batch)
        c_Batch = Batch
        ' Add Task to existing Data Dump Object
        c_RTT = Batch.bt_RTT
        c_SIPCalls = New clsSIPCalls(Nothing, SIPSIGDT, c_Batch)
        ' If either writer fails to open, the constructor returns before Add, so the task is never
        ' registered with the reader, though c_SIPCalls already exists.
        Try
            c_SIPQMime = New clsMime(Batch.bt_Q931, Batch.bt_Files.LocalBatchMimeFile)
            SipCapLogger = New clsCAPLogger(Batch.bt_Files.LocalBatchCapFile, True)
        Catch
            Log("Can not Open CAP File -- Will Stop Task for " + Batch.bt_Name)
            Return
        End Try
        If Not c_RTT Is Nothing Then Add()
    End Sub

    ''' <summary>
    ''' Lightweight mode for decoding only: no batch, call store or writers, and the caller's
    ''' decoder replaces SIPDump as the task, so only SIPHit and GetMSG are used here.
    ''' </summary>
    Public Sub New(ByVal Reader As clsRTTReader, ByVal DumpDecoder As clsRTTReader.d_Task)
        c_SIP = New clsSIPParse(Nothing)
        c_RTT = Reader
        Dim C_Task As New clsRTTReader.clsTask
        C_Task.TaskName = "SIP"
        C_Task.Hit = AddressOf SIPHit
        C_Task.Task = DumpDecoder
        C_Task.TaskStr = modStrByte.StrToByte("SIP")
        C_Task.Active = True
        c_RTT.c_Tasks.Add(C_Task)
    End Sub

    Public Sub Clear() Implements modData.StandardTasks.Clear
        Me.c_SIPCalls.Clear(False)
    End Sub

    ''' <summary>
    ''' End-of-input step: finish and compress the calls, then close the writers and clear the
    ''' parser; any exception is logged rather than passed to the caller.
    ''' </summary>
    Public Sub ReadFilesComplete() Implements modData.StandardTasks.ReadFilesComplete
        Try
            Me.c_SIPCalls.CleanUp()
            c_SIPCalls.CompressCalls()
            If Not c_SIPQMime Is Nothing Then c_SIPQMime.Close()
            If Not SipCapLogger Is Nothing Then SipCapLogger.Close()
            If Not c_SIP Is Nothing Then c_SIP.Clear()
        Catch ex As Exception
            Log("clsSIPTask.ReadFilesComplete", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both writers are null-checked because the first constructor can return before creating them
    ''' and the second never creates them.
    ''' </summary>
    Public Sub Close() Implements modData.StandardTasks.Close
        If Not SipCapLogger Is Nothing Then SipCapLogger.Close()
        If Not c_SIPQMime Is Nothing Then c_SIPQMime.Close()
    End Sub

    Public Function Name() As String Implements modData.StandardTasks.Name
        Return "SIP Task - SIP CallID, SIP Signals"
    End Function
    ''' <summary>
    ''' Registers the schema for one table type and returns the result of DataTables.Add. The Aux
    ''' variants add a Device column and index on the IP numbers and device, and the index types are
    ''' handed to clsFixCallIDDups, returning False, as does any other type.
    ''' </summary>
    Public Shared Function InitTables(ByVal Type As modData.dbTable) As Boolean
        If Type = modData.dbTable.AuxCallID Then
            Return modData.DataTables.Add("AuxCallID", "Index,A|CallID,S,128|Start,D|Duration,S,10|FileIDs,S,128|Disposition,S,16|Signature,S,128|Messages,S,512|DNA,S,32|DNB,S,32|IPA,S,64|IPB,S,64|IPNumA,I|IPNumB,I|Device,S,24", "Index|CallID|Start|DNA|DNB|IPNumA|IPNumB|Device", "Start", modData.Agging.Normal, True)
        ElseIf Type = modData.dbTable.CallID Then
            Return modData.DataTables.Add("CallID", "Index,A|CallID,S,128|Start,T|Duration,S,10|FileIDs,S,128|Disposition,S,16|Signature,S,128|Messages,S,512|DNA,S,32|DNB,S,32|IPA,S,64|IPB,S,64|IPNumA,I|IPNumB,I|FromName,S,128|ToName,S,128|ContactName,S,128|PAssertedName,S,128", "Index|CallID|Start|DNA|DNB|Disposition", "Start", modData.Agging.Normal, True)
        ElseIf Type = modData.dbTable.OptionMessages Then
            Return modData.DataTables.Add("OptionMessages", "Index,A|CallID,S,128|Start,T|Duration,S,10|FileIDs,S,128|Disposition,S,16|Signature,S,128|Messages,S,512|DNA,S,32|DNB,S,32|IPA,S,64|IPB,S,64|IPNumA,I|IPNumB,I", "Index|CallID|Start|DNA|DNB|Disposition", "Start", modData.Agging.Normal, True)
        ElseIf Type = modData.dbTable.AuxOptionMessages Then
            Return modData.DataTables.Add("AuxOptionMessages", "Index,A|CallID,S,128|Start,D|Duration,S,10|FileIDs,S,128|Disposition,S,16|Signature,S,128|Messages,S,512|DNA,S,32|DNB,S,32|IPA,S,64|IPB,S,64|IPNumA,I|IPNumB,I|Device,S,24", "Index|CallID|Start|DNA|DNB|IPNumA|IPNumB|Device", "Start", modData.Agging.Normal, True)
        ElseIf Type = modData.dbTable.SIPSig Then
            Return modData.DataTables.Add("SIPSig", "Index,A|Message,S,64|Code,S,4|Count,I", "Index", "", modData.Agging.SignalTable, True)
        ElseIf Type = modData.dbTable.Calls Then
            Return modData.DataTables.Add("Calls", "Index,A|Signatures,S,20|Messages,S,60|Counts,I|Type,S,5|Disposition,S,10", "", "", modData.Agging.None, False)
        ElseIf Type = modData.dbTable.SIPProperties Then
            Return modData.DataTables.Add("SIPProperties", "Idx,A|Item,S,20|Value,S,20|Count,I|Extra,S,40", "", "", modData.Agging.None, False)
        ElseIf Type = modData.dbTable.CallIDIdx Or Type = modData.dbTable.AuxCallIDIdx Then
            clsFixCallIDDups.InitCallIDIdx(Type)
        End If
        Return False
    End Function


    ''' <summary>
    ''' Registers SIPHit as the match test and SIPDump as the handler; the reader's c_Tasks list
    ''' owns the task object.
    ''' </summary>
    Private Sub Add()
        ' Callback Describe Task to add to Task List for DataDump
        Dim C_Task As New clsRTTReader.clsTask
        C_Task.TaskName = "SIP"
        C_Task.Hit = AddressOf SIPHit
        C_Task.Task = AddressOf SIPDump
        C_Task.TaskStr = modStrByte.StrToByte("SIP")
        C_Task.Active = True
        c_RTT.c_Tasks.Add(C_Task)
    End Sub

    ''' <summary>
    ''' Looks for, in order, the SIP-SM: prefix, the bare received text, and the SIPQ-MIME marker in
    ''' the current user data; the first match sets the shared offsets and returns True.
    ''' </summary>
    Private Function SIPHit() As Boolean
        Dim mimeStart As Int32
        c_SQMimeStart = 0
        With c_RTT
            ' The length runs from the marker to the end of the user data, e.g. user data at 100
            ' with length 300 and a marker at 150 gives c_SMLength = 300 - 50 = 250.
            c_SMStart = modStrByte.FindStr(.c_ar, .c_UserStart, .c_UserLength, b_SIPSM)
            If c_SMStart >= 0 Then 'had SIP message
                c_SMLength = .c_UserLength - (c_SMStart - .c_UserStart)
                ' Drops one trailing zero byte so a terminator does not become part of the SIP
                ' text.
                If .c_ar(c_SMStart + c_SMLength - 1) = 0 Then c_SMLength -= 1
                Return True
            End If

            c_SMStart = modStrByte.FindStr(.c_ar, .c_UserStart, .c_UserLength, c_Search)
            If c_SMStart >= 0 Then 'had SIP message
                c_SMLength = .c_UserLength - (c_SMStart - .c_UserStart)
                If .c_ar(c_SMStart + c_SMLength - 1) = 0 Then c_SMLength -= 1
                Return True
            End If

            ' On a miss this leaves a negative start; SIPDump and GetMSG only treat values above 0
            ' as a MIME body.
            c_SQMimeStart = modStrByte.FindStr(.c_ar, .c_UserStart, .c_UserLength, b_SIPQMime)
            If c_SQMimeStart >= 0 Then
                ' Skips the marker and the two bytes that follow it, so the body starts right
                ' after them.
                c_SQMimeStart += (b_SIPQMime.Length + 2)
                c_SQMimeLength = .c_UserLength - (c_SQMimeStart - .c_UserStart)
                Return True
            End If

            ' Records the announced total body length from the following 10 bytes without claiming
            ' the record.
            mimeStart = modStrByte.FindStr(.c_ar, .c_UserStart, .c_UserLength, b_SIPQMimeLen)
            If mimeStart > 0 Then
                c_TotalMimeLength = modStrByte.BytetoInt(.c_ar, mimeStart + b_SIPQMimeLen.Length, 10)
            End If
        End With
        Return False
    End Function

    ''' <summary>
    ''' Handles a record SIPHit accepted: the direction comes from which marker text sits at
    ''' c_SMStart, the endpoint from the IP after it, and the SIP body start from Find2 plus 2;
    ''' local endpoint IP8KEP is source for sends and destination for receives.
    ''' </summary>
    Private Sub SIPDump()
        With c_RTT
            Try
                Dim msgDate As Long

                If c_SMStart > 0 AndAlso modStrByte.ArMatch(.c_ar, c_SMStart, b_SendSIP) Then
                    c_isSend = modData.MessageDirection.Send
                    .c_IP = modStrByte.GetIP(.c_ar, c_SMStart + b_SendSIP.Length)
                    c_SipStart = modStrByte.Find2(.c_ar, c_SMStart + b_SendSIP.Length, 100, 93, 93) + 2
                    ' A start of 4 or less is treated as Find2 finding no body, so the record is
                    ' logged instead of saved.
                    If c_SipStart > 4 Then
                        SaveSIP(IP8KEP, .c_IP)
                    Else
                        Log("Bad SIP Send " + modStrByte.BytetoStr(.c_ar, c_SMStart, c_SMLength))
                    End If
                ElseIf c_SMStart > 0 AndAlso modStrByte.ArMatch(.c_ar, c_SMStart, b_RecvSIP) Then
                    c_isSend = modData.MessageDirection.Recv
                    .c_IP = modStrByte.GetIP(.c_ar, c_SMStart + b_RecvSIP.Length)
                    c_SipStart = modStrByte.Find2(.c_ar, c_SMStart + b_RecvSIP.Length, 100, 91, 93) + 2
                    If c_SipStart > 4 Then
                        SaveSIP(.c_IP, IP8KEP)
                    Else
                        Log("Bad SIP Recv " + modStrByte.BytetoStr(.c_ar, c_SMStart, c_SMLength))
                    End If
                ElseIf c_SMStart > 0 AndAlso modStrByte.ArMatch(.c_ar, c_SMStart, c_Search) Then
                    c_isSend = modData.MessageDirection.Recv
                    .c_IP = modStrByte.GetIP(.c_ar, c_SMStart + b_RecvSIP.Length)
                    c_SipStart = modStrByte.Find2(.c_ar, c_SMStart + b_RecvSIP.Length, 100, 91, 93) + 2
                    If c_SipStart > 4 Then
                        SaveSIP(.c_IP, IP8KEP)
                    Else
                        Log("Bad SIP Recv " + modStrByte.BytetoStr(.c_ar, c_SMStart, c_SMLength))
                    End If
                ElseIf c_SQMimeStart > 0 Then 'Search for SVC Mime messages
                    c_ProcessingMime = True
                    ' Reads a 4-byte network-order value 12 bytes into the record as the message
                    ' date passed with the MIME body.
                    msgDate = modAnalyzeCAP.NtoHl(.c_ar, .c_Start + 12)
                    c_SIPQMime.Add(.c_ar, c_SQMimeStart, c_SQMimeLength, .c_NumSec, .c_uSec, .c_FileNumber, msgDate)
                End If
            Catch ex As Exception
                Log("SIPDump", ex)
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Returns the SIP text or MIME body for the record SIPHit matched, or an empty string when
    ''' neither was found.
    ''' </summary>
    Public Function GetMSG() As String
        Try
            With c_RTT
                If c_SMStart > 0 Then
                    If modStrByte.ArMatch(.c_ar, c_SMStart, b_SendSIP) Then c_SipStart = modStrByte.Find2(.c_ar, c_SMStart + b_SendSIP.Length, 100, 93, 93) + 2
                    If modStrByte.ArMatch(.c_ar, c_SMStart, b_RecvSIP) Then c_SipStart = modStrByte.Find2(.c_ar, c_SMStart + b_RecvSIP.Length, 100, 91, 93) + 2
                    If modStrByte.ArMatch(.c_ar, c_SMStart, c_Search) Then c_SipStart = modStrByte.Find2(.c_ar, c_SMStart + b_RecvSIP.Length, 100, 91, 93) + 2
                    If c_SipStart > c_SMStart Then
                        ' Reduces the shared c_SMLength in place, so it needs the fresh value
                        ' SIPHit set for this record.
                        c_SMLength -= (c_SipStart - c_SMStart)

                        Return modStrByte.BytetoStr(.c_ar, c_SipStart, c_SMLength)
                    End If
                End If
                If c_SQMimeStart > 0 Then
                    c_ProcessingMime = True
                    Return modStrByte.BytetoStr(.c_ar, c_SQMimeStart, c_SQMimeLength)
                End If
                Return ""
            End With
        Catch ex As Exception
            Log("clsSIPTask.GetMSG", ex)
            Return "Error Converting SIP Message"
        End Try
    End Function
#Region "SIP Protocol Processing"

    ''' <summary>
    ''' Parses one SIP message from the current record and passes it on; ip_a and ip_b are source
    ''' and destination as chosen by SIPDump.
    ''' </summary>
    Private Sub SaveSIP(ByVal ip_a As IPEndPoint, ByVal ip_b As IPEndPoint)

        Dim parselen As Int32
        With c_RTT
            ' Length of the SIP text alone, e.g. c_SMLength 250 with the body 40 bytes after the
            ' marker gives 210.
            c_SipLength = c_SMLength - (c_SipStart - c_SMStart)
            ' A single remaining byte is skipped without logging; lengths 2 to 4 are logged as
            ' errors.
            If c_SipLength = 1 Then Return
            If c_SipLength < 5 Then
                lg.LogDebug("Error -- Length=" & c_SipLength & " " & modStrByte.BytetoStr(.c_ar, .c_UserStart, .c_UserLength))
                Return
            End If
            ' A negative result means the text already has line breaks or the rebuild failed, so
            ' the original bytes are parsed instead.
            parselen = FixUpSIPMessage(.c_ar, c_SipStart, c_SipLength, c_ParseResult)
            If parselen < 0 Then
                ' Messages the parser cannot classify are dropped before any collector or CAP file
                ' sees them.
                If c_SIP.Parse(.c_ar, c_SipStart, c_SipLength) = modData.SIPMethod.Unknown Then Exit Sub
                Me.HandleSIPMessage(c_SIP, .c_NumSec, .c_uSec, .c_FileNumber, c_isSend, ip_a, ip_b)
                If c_Batch.bt_Opt_Make_Cap_Event_Files Then SipCapLogger.WriteUDPCapElement(.c_ar, c_SipStart, c_SipLength, .c_NumSec, .c_uSec, ip_a, ip_b)
            Else
                ' The CAP file receives the rebuilt buffer, so its output has proper CRLF line
                ' ends.
                If c_SIP.Parse(c_ParseResult, 0, parselen) = modData.SIPMethod.Unknown Then Exit Sub
                Me.HandleSIPMessage(c_SIP, .c_NumSec, .c_uSec, .c_FileNumber, c_isSend, ip_a, ip_b)
                If c_Batch.bt_Opt_Make_Cap_Event_Files Then SipCapLogger.WriteUDPCapElement(c_ParseResult, 0, parselen, .c_NumSec, .c_uSec, ip_a, ip_b)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Builds a ContactInfo summary from the parsed message and records it in the batch's
    ''' collectors; returns the method, or Unknown if any step throws, including CInt on a
    ''' non-numeric FileId.
    ''' </summary>
    Public Function HandleSIPMessage(ByVal c_sip As clsSIPParse, ByVal NumSec As Int32, ByVal USec As Int32, ByVal FileId As String, ByVal MsgDirection As modData.MessageDirection, ByVal ipa As IPEndPoint, ByVal ipb As IPEndPoint) As modData.SIPMethod
        Try
            Dim ContactInfo As String = ""
            With c_sip
                ' When INFO saving is off, INFO transactions are returned before anything is
                ' logged or stored.
                If c_Batch.Opt_Save_Info_Messages = False Then
                    If .CSeq.Contains("INFO") Then
                        Return .SIPMethod
                    End If
                End If
                ' An empty Call-ID is only logged; the message is still processed.
                If c_sip.CallID.Equals("") Then
                    Log("Warning -- Bad Call Id " + DumpBatch(c_Batch) + " msgtype=" + CInt(.SIPMethod).ToString + " callid=" + .CallID)
                End If

                If .SIPMethod = modData.SIPMethod.REGISTER Then
                    Try
                        ContactInfo = .Contact
                        ' The line type is Prime only when "epid" occurs past index 0 of the From
                        ' line.
                        Dim AssocPrime As String = IIf(.FromDNLine.IndexOf("epid") > 0, "Prime", "Assoc")
                        If .UserAgent <> "" Then
                            c_Batch.bt_SIProp.UserAgent(.UserAgent)
                        End If
                        ' The registration expiry is taken from the Contact header and recorded
                        ' only when it is numeric.
                        Dim expstr = GetSubstr(.Contact, "expires=")
                        If IsNumeric(expstr) Then c_Batch.bt_SIProp.RegistrationExpTime(CInt(expstr))
                        ContactInfo &= ";useragent=" & .UserAgent & ";linetype=" & AssocPrime & ";"
                    Catch ex As Exception
                        Log("HandleSIPMessage", ex, "Processing Register")
                    End Try
                End If


                ' A 200 response or BYE adds an RTP record when the XSiemensRTP value is
                ' non-empty.
                If .StatusCode = 200 Or .SIPMethod = modData.SIPMethod.BYE Then
                    If Not .XSiemensRTP.Length = 0 Then
                        If .XSiemensRTP <> "" Then
                            c_Batch.bt_RTP.Add(NumSec, USec, .XSiemensRTP, .CallID, .FromDN, .ToDN, FileId, ipa, .UserAgent)
                        Else
                            c_Batch.bt_RTP.Add(NumSec, USec, .XSiemens, .CallID, .FromDN, .ToDN, FileId, ipa, .UserAgent)
                        End If
                    End If
                    ' For 200 responses, everything in Contact from "expires" on is appended to
                    ' the summary.
                    If .StatusCode = 200 Then
                        Dim eidx As Int32 = .Contact.IndexOf("expires")
                        If eidx > 0 Then ContactInfo &= .Contact.Substring(eidx)
                    End If
                End If

                ' Takes space-separated fields of the SDP o- and m-lines: an o-line "- 123 456 IN
                ' IP4 h" gives sdpsession=123 and sdpver=456, and an m-line "audio 49170 RTP/AVP
                ' 0" gives port=49170; too few fields throw and are logged.
                If .SIPMethod = modData.SIPMethod.INVITE Or .StatusCode = 200 Or .StatusCode = 183 Then
                    Try
                        Dim ol As String = .GetSDP("o"c)
                        If Not ol.Equals("") Then
                            ContactInfo = ContactInfo & " sdpver=" & ol.Split(" "c)(2) & " sdpsession=" & ol.Split(" "c)(1)
                            Dim ml As String = .GetSDP("m"c)
                            If Not ml.Equals("") Then
                                ContactInfo = ContactInfo & " port=" & ml.Split(" "c)(1)
                            End If
                        End If
                    Catch
                        Log(DumpBatch(c_Batch) & "Invalid Oline=" & .GetSDP("o"c) & "  CallID=" & .CallID)
                    End Try
                End If

                c_Batch.bt_SIP_Logger.logSIPMessage(NumSec, c_sip, "")

                If .SIPMethod = modData.SIPMethod.INVITE Then
                    ' Flags an INVITE whose To line lacks a tag.
                    If Not .ToDNLine.Contains(";tag=") Then ContactInfo &= " NoTag"
                    ' With VB precedence this logs codecs when the option is on and the agent
                    ' starts with "Open", or whenever it starts with "opti".
                    If c_Batch.Opt_Show_Phone_Codecs AndAlso .UserAgent.StartsWith("Open") Or .UserAgent.StartsWith("opti") Then
                        Dim audiconfig As String = .GetSDP("a"c)
                        Dim audioinfo As String = audiconfig & "," & .FromDN & "," & ipa.ToString & "," & .UserAgent
                        Log("Info -- " & audioinfo)
                    End If
                End If
                ' Registration transactions are tracked only for RTT files: requests under the
                ' source endpoint, responses under the destination.
                If .CSeq.Contains("REGISTER") AndAlso c_Batch.bt_FileType = modData.FileType.RTT Then
                    If .SIPMethod = modData.SIPMethod.REGISTER Then
                        c_Batch.bt_Site.Registers.AddRegister(NumSec, c_sip, ipa)
                    Else
                        c_Batch.bt_Site.Registers.AddResponse(NumSec, c_sip, ipb)
                    End If
                End If

                ' OPTIONS messages replace any summary built so far with the XSiemens value.
                If .SIPMethod = modData.SIPMethod.OPTIONS Then
                    ContactInfo = .XSiemens
                End If


                If .StatusCode = 404 Then
                    c_Batch.bt_SIProp.Contact404(.FromDN, .Contact)
                End If
                If .StatusCode = 403 Then
                    c_Batch.bt_SIProp.Subscribes403(.FromDN, .ToDN)
                End If

                Dim OptionMsg As Boolean

                ' Transactions whose CSeq contains "OPTION" go into the separate options map,
                ' others into the main call map; AddType's result tells the interval collectors
                ' whether it was an option message.
                If .CSeq.Contains("OPTION") Then
                    OptionMsg = c_SIPCalls.AddType(c_sip, FileId, NumSec, USec, ipa, ipb, c_SIPCalls.c_CallIds_options)
                Else
                    OptionMsg = c_SIPCalls.AddType(c_sip, FileId, NumSec, USec, ipa, ipb, c_SIPCalls.c_CallIds)
                End If

                If Not c_Batch.bt_Interval Is Nothing Then c_Batch.bt_Interval.AddSIPEvent(NumSec, c_sip, OptionMsg, ipa, ipb)
                If Not c_Batch.bt_BranchInterval Is Nothing Then c_Batch.bt_BranchInterval.AddSIPEvent(NumSec, c_sip, OptionMsg, ipa, ipb)

                ' Non-401 responses carrying a Warning become a separate event tagged with the
                ' last Via header, or the source endpoint when there is none.
                If Not .Warning Is Nothing AndAlso .Warning.Length > 0 And Not .StatusCode = 401 Then
                    'Add Warning ..
                    Dim hdrs As String() = .GetViaHeaders()
                    Dim ipadd As String = ipa.ToString
                    If hdrs.Length > 0 Then ipadd = hdrs(hdrs.Length - 1)
                    c_Batch.bt_Events.Add(NumSec, USec, CInt(FileId), modData.EventType.SIPWarningResp, modData.MessageDirection.Send, .StatusCode.ToString, .FromDN, .ToDN, .CallID, .Warning, ipadd)
                End If

                ' Every message that gets this far is recorded as an event and counted per second,
                ' with INVITEs flagged.
                c_Batch.bt_Events.Add(c_sip, NumSec, USec, CInt(FileId), MsgDirection, ContactInfo)
                c_Batch.bt_PerSecond.RecordEvent(NumSec, (.SIPMethod = modData.SIPMethod.INVITE), .MsgLength, MsgDirection)
                Return .SIPMethod
            End With
        Catch ex As Exception
            Log("HandleSIPMessage", ex, DumpBatch(c_Batch))
            Return modData.SIPMethod.Unknown
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a SIP message into res with CRLF line ends and a closing blank line; returns the
    ''' byte count, or -1 when the original should be parsed as is.
    ''' </summary>
    Private Function FixUpSIPMessage(ByVal Ar() As Byte, ByVal Start As Int32, ByVal Len As Int32, ByVal res() As Byte) As Int32
        Dim T As Int32 = 0
        Dim J As Int32
        Dim CheckStart As Int32
        Dim ColStart As Int32
        Dim StringStart As Int32
        Try
            ' First form: the text starts with a space in its second byte, so it is copied from
            ' the third byte on, dropping CRs, collapsing spaces after a space or LF, and turning
            ' each LF into CRLF.
            If Ar(Start + 1) = 32 And (Ar(Start) = 32 Or Ar(Start + 1) = 32) Then
                For J = (Start + 2) To Start + Len - 1
                    If Not Ar(J) = 13 Then
                        ' Example: "\n  Via: a" becomes "\r\nVia: a", since both indent spaces
                        ' follow an LF or a space.
                        If Ar(J) = 32 AndAlso (Ar(J - 1) = 32 Or Ar(J - 1) = 10) Then
                            Continue For
                        End If
                        If Ar(J) = 10 Then
                            res(T) = 13
                            res(T + 1) = 10
                            T += 2
                        Else
                            res(T) = Ar(J)
                            T += 1
                        End If
                    End If
                Next
                ' The extra CRLF after the last line ends the header block.
                res(T) = 13
                res(T + 1) = 10
                T += 2
                Return T
            End If

            CheckStart = Start
            ColStart = Start
            StringStart = Start

            ' Second form applies only to text with no LF, where headers are run together on one
            ' line.
            If Array.IndexOf(Ar, CByte(10), Start, Len) > 0 Then
                Return -1
            End If

            ' Splits the single line before each header: when a space directly follows a colon,
            ' everything up to the previous space becomes a line; e.g. "INVITE sip:a SIP/2.0 Via:
            ' x" yields "INVITE sip:a SIP/2.0" then "Via: x".
            For J = Start To Start + Len - 1
                If Ar(J) = 58 Then
                    ColStart = J
                End If
                If Ar(J) = 32 Then
                    If ColStart = J - 1 Then
                        CopyAddCRLF(Ar, StringStart, (CheckStart - StringStart), res, T)
                        StringStart = CheckStart + 1
                    End If
                    CheckStart = J
                End If
                'This is a fix for application/mtsover with application/vnd.siemens.chango-offnet-info+xml
                If Ar(J) = 61 AndAlso Array.IndexOf(b_MTline, Ar(J - 1)) >= 0 AndAlso Ar(J - 2) = 32 Then
                    ' Also splits at the previous space when an '=' follows one byte from b_MTline
                    ' that itself follows a space.
                    CopyAddCRLF(Ar, StringStart, (CheckStart - StringStart), res, T)
                    StringStart = CheckStart + 1
                End If
            Next

            ' J is one past the last byte here, so the remaining text becomes the last line before
            ' the closing CRLF.
            CopyAddCRLF(Ar, StringStart, (J - StringStart), res, T)
            res(T) = 13 : res(T + 1) = 10 : T += 2
            Return T
        Catch ex As Exception
            Log("ParseSIP", ex)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Appends Length bytes from ar at position Cnt followed by CRLF, leaving Cnt after the CRLF.
    ''' </summary>
    Private Sub CopyAddCRLF(ByVal ar() As Byte, ByVal Start As Int32, ByVal Length As Int32, ByVal Res() As Byte, ByRef Cnt As Int32)
        Array.Copy(ar, Start, Res, Cnt, Length)
        Cnt += Length + 2
        Res(Cnt - 2) = 13
        Res(Cnt - 1) = 10
    End Sub

#End Region

End Class
