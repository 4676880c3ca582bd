' Registers a decoder with a clsRTTReader for records tagged "OP_RTT_MSG". Each time the reader
' calls it, the decoder reads the record's handle code and routes the payload to the SIP, MGCP,
' CSTA or UCE mapping handlers held by the clsBatch. All record data (c_ar, c_Start, c_UserStart,
' c_UserLength, c_Msg) is read through the shared c_RTT reference, so decoding is only meaningful
' while the reader sits on a record. Per-record fields are overwritten by each decode and reused
' by DumpOpRTT for diagnostics. RTT records are unpacked by Decode31HDR or Decode40HDR, which set
' direction, endpoints and message start before the embedded message is classified.
Option Compare Text
Imports System.Net

Public Class clsRTTTask

    Dim c_RTT As clsRTTReader
    Dim c_Batch As clsBatch
    Dim c_SIP As clsSIPParse

    ''' <summary>
    ''' The endpoints persist between records and are only reassigned by the branches that decode
    ''' them, so DumpOpRTT may show values left by an earlier record.
    ''' </summary>
    Dim c_IP_A As IPEndPoint = IP8KEP
    Dim c_IP_B As IPEndPoint = IP8KEP

    Dim c_Task_Str As String = ""
    ''' <summary>
    ''' Ensures the reader's "SIP" task is deactivated only once, on the first SIP message accepted
    ''' through this path.
    ''' </summary>
    Dim c_KilledSIP As Boolean = False

    Dim MakeRTTCSV As Boolean = True

    Dim c_Date As Date
    Dim c_MsgType As Integer
    Dim c_MsgDir As MessageDirection
    Dim c_Src As String
    Dim c_Dest As String
    Dim c_ComType As Integer
    Dim c_Ver As Integer
    Dim c_HdrLen As Integer
    Dim c_MSGLen As Integer
    Dim c_MSGStart As Integer

    Dim c_Direction As MessageDirection
    Dim c_LastMSG As String

    ''' <summary>
    ''' c_Task_Str must be set before Add, because Add converts it to the byte pattern the reader
    ''' matches on.
    ''' </summary>
    Sub New(ByVal RTT As clsRTTReader, ByVal Batch As clsBatch)
        c_RTT = RTT
        c_Task_Str = "OP_RTT_MSG"
        c_Batch = Batch
        Add(AddressOf Decode_OP_RTT)
        c_SIP = New clsSIPParse(Batch)
    End Sub

    ''' <summary>
    ''' Each call appends a new task to the reader's list, so calling it twice registers the decoder
    ''' twice.
    ''' </summary>
    Public Sub Add(ByVal Decoder As clsRTTReader.d_Task)
        Dim Task As New clsRTTReader.clsTask
        Task.TaskStr = StrToByte(c_Task_Str)
        Task.TaskName = "RTT"
        Task.Hit = New clsRTTReader.d_Hit(AddressOf RTTHit)
        Task.Task = Decoder
        Task.Active = True
        c_RTT.c_Tasks.Add(Task)
    End Sub

    Public Sub Close()
        c_SIP.Clear()
    End Sub

    ''' <summary>
    ''' Accepts every match unconditionally, so any record carrying the task string reaches the
    ''' decoder.
    ''' </summary>
    Public Function RTTHit() As Boolean
        Return True
    End Function

    Public Sub Decode_OP_RTT()
        '0000000000 00000030 00000001 1405 00010000 00000000 00000000  fla no tca 8KE 3.01
        'Sep 23, 2013 @ 10:34:07.170048
        'SIP NOTIFY:
        Dim CSeq As Integer = 0
        Dim CallID As String = ""
        Dim DisplayLine As String = ""

        Dim Use31Hdr As Boolean = True
        ' Versions up to 3.99 use the 3.1 RTT header, e.g. 3.01 goes to Decode31HDR and 4.0 to
        ' Decode40HDR.
        If c_RTT.c_8KMajorVersion > 3.99 Then Use31Hdr = False
        With c_RTT
            c_Src = BytetoNullStr(.c_ar, .c_Start + 72, 32)
            c_Dest = ""
            ' -1 marks a field not decoded for this record; DumpOpRTT prints it as is.
            c_Ver = -1
            c_MSGLen = -1
            c_ComType = -1

            Dim MsgType As EventType = EventType.Ignore
            Dim Code As HandleCode

            ' The handle code sits at offset 56 of the record; values not listed below fall
            ' through the Select and nothing is done.
            c_MsgType = ArtoHs(.c_ar, .c_Start + 56)
            Code = c_MsgType

            Try
                Dim Offset As Integer
                Select Case Code
                    Case HandleCode.SIP_In, HandleCode.SIP_Out
                        ' SIP text may follow an 8-byte or a 24-byte prefix; the endpoint's
                        ' address is at +4, with its port at +0 or +20 depending on the prefix.
                        If isSIP(.c_ar, .c_UserStart + 8, 14) Then
                            Offset = 8
                            c_IP_A = ArtoIP(.c_ar, .c_UserStart + 4, .c_UserStart, False)
                            c_IP_B = IP8KEP
                        ElseIf isSIP(.c_ar, .c_UserStart + 24, 14) Then
                            Offset = 24
                            c_IP_A = ArtoIP(.c_ar, .c_UserStart + 4, .c_UserStart + 20, True)
                            c_IP_B = IP8KEP

                        ElseIf BytetoStr(.c_ar, .c_UserStart + 24, 2).Equals(vbCrLf) Then
                            Exit Sub
                        Else
                            Dim Str As String = DumpAr(.c_ar, .c_UserStart, .c_UserLength, True)
                            Log("Warning -- Potentially Invalid OP_RTT Decode " & DumpBatch(c_Batch))
                            Log("Warning -- OP_RTT String=" & Str)
                            Exit Sub
                        End If
                        ' Trims the prefix so c_Msg starts at the SIP text.
                        .c_Msg.UpdateLen(Offset)
                        c_MSGLen = .c_Msg.Length
                        c_Direction = MessageDirection.Recv
                        ' Inbound keeps the decoded endpoint in A and IP8KEP in B; outbound swaps
                        ' them, so A/B always follow the message's own direction.
                        If Code = HandleCode.SIP_Out Then
                            Swap(c_IP_A, c_IP_B)
                            c_Direction = MessageDirection.Send
                        End If
                        SaveSIPMessageforRTT(c_Direction, Offset, Code)
                    Case HandleCode.MGCP_In, HandleCode.MGCP_Out
                        Dim MsgDir As MessageDirection = MessageDirection.Recv
                        If Code = HandleCode.MGCP_Out Then MsgDir = MessageDirection.Send

                        ' MGCP prefix is 24 bytes, or 6 for versions up to 4, e.g. 4.0 gives 6
                        ' while 4.5 gives 24; note CSTA below uses a strict < 4.
                        Dim Hdr As Integer = 24
                        c_IP_B = ArtoIP(.c_ar, .c_UserStart + 4, .c_UserStart + 20, True)  'Current IP
                        ' c_IP_B is already updated even when no MGCP handler exists.
                        If c_Batch.bt_MGCP Is Nothing Then Exit Sub
                        If c_RTT.c_8KMajorVersion <= 4 Then
                            Hdr = 6
                        End If

                        c_Batch.bt_MGCP.Add(.c_ar, .c_UserStart + Hdr, .c_UserLength - Hdr, .c_NumSec, .c_uSec, .c_FileNumber, MsgDir, True, c_IP_B)
                    Case HandleCode.CSTA_In, HandleCode.CSTA_Out
                        Dim Hdr As Integer = 24
                        ' With Hdr 24 the length is read at 26 and the body starts at 28; with Hdr
                        ' 8 at 10 and 12.
                        If c_RTT.c_8KMajorVersion < 4 Then Hdr = 8
                        c_IP_A = ArtoIP(.c_ar, .c_UserStart + 4, .c_UserStart + 20, True)  'Current IP
                        c_IP_B = IPCSTA
                        c_MSGLen = ArtoNs(.c_ar, .c_UserStart + Hdr + 2)
                        .c_Msg.UpdateLen(Hdr + 4)
                        c_Batch.bt_CSTA.AddMSG(.c_Msg, Code, c_IP_A, c_IP_B)
                    Case HandleCode.RTT_In, HandleCode.RTT_Out
                        ' Common RTT fields: ComType at 0, version at 4 and header length at 8 of
                        ' the user data.
                        c_ComType = ArtoHs(.c_ar, .c_UserStart)
                        c_Ver = ArtoHs(.c_ar, .c_UserStart + 4)
                        c_HdrLen = ArtoHs(.c_ar, .c_UserStart + 8)
                        If Use31Hdr Then
                            c_Dest = BytetoNullStr(.c_ar, .c_UserStart + 16, 16)
                            Decode31HDR()
                        Else
                            c_Dest = BytetoNullStr(.c_ar, .c_UserStart + 24, 16)
                            Decode40HDR()
                        End If
                        ' Both header decoders set length 0 when the record cannot be unpacked,
                        ' which stops processing here.
                        If c_MSGLen = 0 Then Exit Sub
                        .c_Msg.GetRTTMessageType()
                        If .c_Msg.Type = EventType.CSTA Then
                            ' Strips the 4-byte CSTA prefix; for outbound the swap puts IPCSTA in
                            ' A.
                            .c_Msg.UpdateLen(4)  'Remove hdr;
                            c_IP_B = IPCSTA
                            If Code = HandleCode.RTT_Out Then Swap(c_IP_A, c_IP_B)
                            c_Batch.bt_CSTA.AddMSG(.c_Msg, Code, c_IP_A, c_IP_B)
                        End If
                        If .c_Msg.Type = EventType.SIP Then
                            'Not sure on current decode of IP addresses for RTT/SIP
                            SaveSIPMessageforRTT(c_MsgDir, c_MSGStart - .c_UserStart, Code)
                        End If
                    Case HandleCode.UCE_Mapping
                        Dim D As Date = ToDate(.c_NumSec, .c_uSec)
                        c_Batch.bt_UCE_Mapping.AddMSG(.c_ar, .c_UserStart, .c_UserLength, D, .c_uSec)
                End Select
            Catch ex As Exception
                ' Any failure is logged with the current field values and a dump of the user data.
                Dim headerStr As String = DumpOpRTT(DumpAr(.c_ar, .c_UserStart, .c_UserLength, True))
                Log("Decode_OP_RTT", ex, DumpBatch(c_Batch) & " hdr=" & headerStr)
            End Try

        End With
    End Sub

    ''' <summary>
    ''' Builds one CSV line from the last decoded fields; when c_MSGLen is 0 or -1 the message text
    ''' is taken from the supplied dump instead of c_Msg.
    ''' </summary>
    Public Function DumpOpRTT(ByVal UsrMsg As String) As String
        Dim str As New Text.StringBuilder

        With c_RTT
            str.Append(Format(c_Date, " yyyy/MM/dd HH:mm:ss") & ",")
            str.Append(.c_uSec & ",")
            str.Append(c_MsgType & ",")
            str.Append(c_ComType & ",")
            str.Append(c_Src & ",")
            str.Append(c_Dest & ",")
            str.Append(c_Ver & ",")
            str.Append(c_MSGLen & ",")
            str.Append(c_IP_A.ToString & ",")
            str.Append(c_IP_B.ToString & ",")
            str.Append(.c_Msg.Type.ToString & ",")
            If c_MSGLen <= 0 Then
                str.Append(CleanCSV(UsrMsg, True, True))
            Else
                str.Append(CleanCSV(.c_Msg.toStr, True, True))
            End If
            str.Append(vbCrLf)
        End With
        Return str.ToString
    End Function

    Public Sub SaveSIPMessageforRTT(ByVal MsgDir As MessageDirection, ByVal DataStart As Integer, ByVal Code As HandleCode)
        Try
            With c_RTT
                ' DataStart at or past the end of user data means no SIP text; the debug dump
                ' deliberately reads 200 bytes beyond the user area.
                If DataStart >= .c_UserLength Then
                    lg.LogDebug("SaveSIPMessage -- Bad Length t=" & DumpAr(.c_ar, .c_UserStart, .c_UserLength + 200, True))
                    Exit Sub
                End If
                c_SIP.Parse(.c_ar, .c_UserStart + DataStart, .c_UserLength - DataStart)
                ' Unparseable SIP is logged with time, file and cleaned text, then dropped.
                If c_SIP.SIPMethod = SIPMethod.Unknown Then
                    Dim Msg As String = BytetoStr(.c_ar, .c_UserStart + DataStart, .c_UserLength - DataStart)
                    Log("Invalid SIP Msg " & ToDate(.c_NumSec) & _
                        " usec=" & .c_uSec & _
                        " File=" & c_Batch.bt_Files.CurrentFile().FileNameNoPath & _
                        " Msg len=" & Msg.Length & _
                        " msg=" & Clean(Msg))
                    Exit Sub
                End If
                ' The batch decides how the message is handled; a CSeq containing REGISTER is
                ' flagged, and only messages classed as SIP continue.
                Dim SIPType As EventType = c_Batch.bt_HandleMessage.GetSIPMsgHandleType(MsgDir, Code, .c_Msg, c_SIP.CSeq.Contains("REGISTER"))
                If SIPType <> EventType.SIP Then Exit Sub
                If c_KilledSIP = False Then
                    .DeActivateTask("SIP")
                    c_KilledSIP = True
                End If
                ' Capture output is optional; a missing logger is reported at most once through
                ' LogOnce.
                If c_Batch.bt_Opt_Make_Cap_Event_Files Then
                    Dim Cap As clsCAPLogger = c_Batch.bt_SIPTask.SipCapLogger
                    If Cap IsNot Nothing Then
                        Cap.WriteUDPCapElement(.c_ar, .c_UserStart + DataStart, .c_UserLength - DataStart, .c_NumSec, .c_uSec, c_IP_A, c_IP_B)
                    Else
                        lg.LogOnce(1000, "Warning -- SaveSIPMessageforRTT can not write Cap File for " & DumpBatch(c_Batch))
                    End If
                End If
                ' The parsed message is passed on with the A/B endpoints set by the caller's
                ' branch.
                c_Batch.bt_SIPTask.HandleSIPMessage(c_SIP, .c_NumSec, .c_uSec, .c_FileNumber, MsgDir, c_IP_A, c_IP_B)
            End With
        Catch ex As Exception
            Log("SaveSIPMessageforRTT", ex, DumpBatch(c_Batch) & " MSGDir=" & MsgDir.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Requires c_ComType already read: 5203 means Send with the block at UserStart+16, 5206 means
    ''' Recv at UserStart+8, anything else nulls the endpoints and sets length 0. Addresses are at
    ''' block+80 and +88, length at +96, body at +100. Example: 5203 with UserStart 0 puts the body
    ''' at 116, so UserLength should equal 116 plus c_MSGLen; a mismatch is logged but decoding
    ''' continues.
    ''' </summary>
    Public Sub Decode31HDR()
        Dim DisplayLine As String = ""
        With c_RTT
            ' Non-text destination bytes mean this is not a 3.1 header, so the length is zeroed to
            ' stop the caller.
            If isText(.c_ar, .c_UserStart + 16, 3) = False Then c_MSGLen = 0 : Exit Sub
            c_Dest = BytetoNullStr(.c_ar, .c_UserStart + 16, 16)
            Dim DestPrt As Integer = 0
            If c_ComType = 5203 Then DestPrt = .c_UserStart + 16 : c_MsgDir = MessageDirection.Send
            If c_ComType = 5206 Then DestPrt = .c_UserStart + 8 : c_MsgDir = MessageDirection.Recv
            If DestPrt = 0 Then
                c_IP_A = IPNullEP
                c_IP_B = IPNullEP
                c_MSGLen = 0
                Exit Sub
            End If
            c_IP_A = ArtoIP(.c_ar, DestPrt + 80, -1, False)
            c_IP_B = ArtoIP(.c_ar, DestPrt + 88, -1, False)
            c_MSGLen = ArtoHs(.c_ar, DestPrt + 96)
            c_MSGStart = DestPrt + 100
            .c_Msg.UpdateLen(DestPrt + 100 - .c_UserStart)
            Dim x As Integer = .c_UserLength - DestPrt + .c_UserStart - 100
            If x <> c_MSGLen Then lg.LogOnce("Bad Decode Length for File=" & c_Batch.bt_Files.CurrentFile().FileNameNoPath)
        End With
    End Sub

    ''' <summary>
    ''' Same role as Decode31HDR for the 4.0 layout: 5203 puts the block at UserStart+108 (Send),
    ''' 5206 at +100 (Recv). A is read at block+0 with port at +16, B at +24 with port at +48,
    ''' length at +44 and body at +48.
    ''' </summary>
    Public Sub Decode40HDR()
        '       To   From         Time                  ComType Mid  Ver Payld   Dat/Dev    Rec/Snd   Size      Time 
        'Remote:6005 @192.168.104.5:51679 
        '       72 65 6d 6f 74 65 3a 36 30 30 35 20 40 31 39 32 2e 31 36 38 2e 31 30 34 2e 35 3a 35 31 36 37 39 00 00 00 00 00 00 00 00 00 00
        '0377 0377 0a22 3b78 73a9 d093 39ef 04bc  ..."w;....s.9...  00f0 0123 0000 0000 0000 0000 ffff c0a8 6805  ...#........h.
        'c6ae c56c e4e2 0000 0000 2843 535b 3130  ...l....(CS[10
        '3833 5d20 4953 574d 6[1a81][0002][0001][0104][1000]0250 4e53 54ab 7b22 3437 3735 3836 3439 36d7 656e 756d 223a 39ccdf7b 8]ISWMi....PNST.{"474775]9 63]enum":9
        '7d         0000 0f5b 05dc 0001                      ..005] .....

        With c_RTT
            Dim DestPrt As Integer = 0
            If c_ComType = 5203 Then DestPrt = .c_UserStart + 108 : c_MsgDir = MessageDirection.Send
            If c_ComType = 5206 Then DestPrt = .c_UserStart + 100 : c_MsgDir = MessageDirection.Recv
            If DestPrt = 0 Then
                c_IP_A = IPNullEP
                c_IP_B = IPNullEP
                c_MSGLen = 0
                Exit Sub
            End If
            c_IP_A = ArtoIP(.c_ar, DestPrt, DestPrt + 16, True)
            c_IP_B = ArtoIP(.c_ar, DestPrt + 24, DestPrt + 48, True)
            c_MSGLen = ArtoHs(.c_ar, DestPrt + 44)
            c_MSGStart = DestPrt + 48
            .c_Msg.UpdateLen(DestPrt + 48 - .c_UserStart)
            ' Up to 7 bytes may trail the body. Example: 5206, UserStart 0 and UserLength 200 give
            ' DestPrt 100 and x 52; with length 50, y is 2 and passes, while length 60 gives y -8
            ' and is logged.
            Dim x As Integer = .c_UserLength - DestPrt + .c_UserStart - 48
            Dim y As Integer = x - c_MSGLen
            If y < 0 Or y > 7 Then lg.LogOnce("Bad AltDecode Length for File=" & c_Batch.bt_Files.CurrentFile().FileNameNoPath)
        End With
    End Sub

End Class
