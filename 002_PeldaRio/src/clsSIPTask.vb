' Feeds SIP messages given as text with their endpoints through one reused clsSIPParse and hands
' each result to clsSIPCalls, which keeps OPTIONS traffic apart from other calls. GetResults or
' PostBatch then clean up and compress the collected calls, turn both collections into DataTables
' and clear them, so they belong after the last message of a batch. SetupMasterData registers the
' table layouts those DataTables use. FixUpSIPMessage and CopyAddCRLF rebuild a log-formatted
' message into CRLF-terminated lines.
Option Compare Text

Imports System.Net

Public Class clsSIPTask
    Public SipCapLogger As clsCAPLogger
    Public c_SIPCalls As clsSIPCalls
    Private c_isSend As MessageDirection
    Private c_ParseResult(4000) As Byte
    Private c_SMStart As Integer
    Private c_SMLength As Integer
    Private c_SipStart As Integer
    Private c_SipLength As Integer
    Private c_ProcessingMime As Boolean = False
    Private c_SQMimeStart As Integer
    Private c_SQMimeLength As Integer
    Private c_TotalMimeLength As Integer
    ''' <summary>
    ''' One parser serves every message, so its fields describe only the latest; AddType receives it
    ''' right after each Parse.
    ''' </summary>
    Private c_SIP As clsSIPParse
    Private c_Batch As clsBatchforLogs
    Private b_SIPSM() As Byte = StrToByte("SIP-SM:")
    Private b_SendSIP() As Byte = StrToByte("SIP-SM: Sending SIP msg")
    Private b_RecvSIP() As Byte = StrToByte("SIP-SM: Received SIP msg")
    Private c_Search() As Byte = StrToByte("Received SIP msg")
    Private b_SIPQMime() As Byte = StrToByte("SIPQ-MIME")
    Private b_SIPQMimeLen() As Byte = StrToByte("Adding qsig body, ")
    ''' <summary>
    ''' SDP line-type letters; one of them followed by '=' after a space makes FixUpSIPMessage start
    ''' a new line.
    ''' </summary>
    Private b_MTline() As Byte = New Byte() {Asc("a"c), Asc("m"c), Asc("t"c), Asc("s"c), Asc("o"c), Asc("v"c)}

    Public Sub New(Batch As clsBatchforLogs, SIPSIGDT As DataTable)
        lg.LogDebug("Start SIP Task for " & Batch.bt_Name)
        c_SIP = New clsSIPParse(Batch)

        c_Batch = Batch
        c_SIPCalls = New clsSIPCalls(Nothing, SIPSIGDT, c_Batch)
    End Sub
    Public Shared Sub SetupMasterData()

        ' Both aux tables share one column layout, so the same DBCallstoDT call fills either from
        ' a clsSIPCalls collection.
        DataTables.Add("AuxCallID", "Index,A|CallID,S,128|Start,D|Duration,S,10|FileIDs,S,128|Disposition,S,16|Signature,S,128|Messages,S,512|DNA,S,32|DNB,S,32|IPA,S,64|IPB,S,64|IPNumA,I|IPNumB,I|Device,S,24", "Index|CallID|Start|DNA|DNB|IPNumA|IPNumB|Device", "Start", Agging.Normal, True)
        DataTables.Add("AuxOptionMessages", "Index,A|CallID,S,128|Start,D|Duration,S,10|FileIDs,S,128|Disposition,S,16|Signature,S,128|Messages,S,512|DNA,S,32|DNB,S,32|IPA,S,64|IPB,S,64|IPNumA,I|IPNumB,I|Device,S,24", "Index|CallID|Start|DNA|DNB|IPNumA|IPNumB|Device", "Start", Agging.Normal, True)
        DataTables.Add("SIPSig", "Index,A|Message,S,64|Code,S,4|Count,I", "Index", "", Agging.SignalTable, True)

        DataTables.AddBatchData(dbTable.AuxCallID, Nothing, "AuxCallIDs", True, True, True, True, "Index,IPNumA,IPNumB|Start|Asc")
        DataTables.AddBatchData(dbTable.SIPSig, Nothing, "", True, True, True, True, "Index|Message|Asc")
    End Sub

    ''' <summary>
    ''' Endpoints arrive as "address:port", possibly in brackets, and a missing B side falls back to
    ''' A. An endpoint without a port throws, and the message is then logged and dropped.
    ''' </summary>
    Public Sub AddSIPMessage(message As String, d As Date, str_ipa As String, str_ipb As String, MesssageDIr As MessageDirection, f As clsFile_UC)
        Try
            If String.IsNullOrEmpty(str_ipb) Then str_ipb = str_ipa
            str_ipa = str_ipa.Replace("[", "") : str_ipa = str_ipa.Replace("]", "")
            str_ipb = str_ipb.Replace("[", "") : str_ipb = str_ipb.Replace("]", "")
            If Not str_ipa.Contains(":") Then Nop()
            If Not str_ipb.Contains(":") Then Nop()
            ' Splitting at the last colon keeps IPv6 addresses whole: "[fe80::1]:5060" becomes
            ' "fe80::1:5060", giving address "fe80::1" and port 5060.
            Dim x() As String = New String() {str_ipa.Substring(0, str_ipa.LastIndexOf(":"c)), str_ipa.Substring(str_ipa.LastIndexOf(":"c) + 1)}
            Dim ipa As New Net.IPEndPoint(Net.IPAddress.Parse(x(0)), CType(x(1), Integer))
            x = New String() {str_ipb.Substring(0, str_ipb.LastIndexOf(":"c)), str_ipb.Substring(str_ipb.LastIndexOf(":"c) + 1)}
            Dim ipb As New Net.IPEndPoint(Net.IPAddress.Parse(x(0)), CType(x(1), Integer))

            ' The time goes on as the NumSeconds value of d plus its millisecond part, the file
            ' number as the id, and the direction as Unknown.
            HandleSIPMessage(StrToByte(message), NumSeconds(d), d.Millisecond, f.FileNumber.ToString, MessageDirection.Unknown, ipa, ipb)
        Catch ex As Exception
            Log("clsSIPTask.AddSIPMessage", ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Cleanup and compression precede conversion, and the collections are cleared only after both
    ''' tables are filled; only the call table is returned.
    ''' </summary>
    Public Function GetResults() As DataTable
        c_SIPCalls.CleanUp()
        c_SIPCalls.CompressCalls()
        Dim CallListDT As DataTable = DataTables.InitDT(dbTable.AuxCallID)
        Dim OptionListDT As DataTable = DataTables.InitDT(dbTable.AuxOptionMessages)
        c_SIPCalls.DBCallstoDT(CallListDT, c_SIPCalls.c_CallIds)
        c_SIPCalls.DBCallstoDT(OptionListDT, c_SIPCalls.c_CallIds_options)

        If c_SIP IsNot Nothing Then c_SIP.Clear()
        c_SIPCalls.Clear(True)
        Return CallListDT
    End Function
    Friend Sub PostBatch(db As DataBase)
        Try
            c_SIPCalls.CleanUp()
            c_SIPCalls.CompressCalls()
            Dim CallListDT As DataTable = DataTables.InitDT(dbTable.AuxCallID)
            Dim OptionListDT As DataTable = DataTables.InitDT(dbTable.AuxOptionMessages)
            c_SIPCalls.DBCallstoDT(CallListDT, c_SIPCalls.c_CallIds)
            c_SIPCalls.DBCallstoDT(OptionListDT, c_SIPCalls.c_CallIds_options)
            c_SIPCalls.Postbatch(db)
            If c_SIP IsNot Nothing Then c_SIP.Clear()
            c_SIPCalls.Clear(True)
            If CallListDT.Rows.Count > 0 Then db.DTtoDB(CallListDT)
            If OptionListDT.Rows.Count > 0 Then db.DTtoDB(OptionListDT)
            ' The duplicate-fix window starts 120 minutes before the batch but not in the previous
            ' day: a 01:00 start would reach 23:00 the day before, so dt becomes GetDay of the
            ' start plus one second; a 14:00 start keeps 12:00.
            Dim dt As Date = c_Batch.BatchDataStart.AddMinutes(-120)

            If GetDay(dt) <> GetDay(c_Batch.BatchDataStart) Then
                dt = GetDay(c_Batch.BatchDataStart).AddSeconds(1)
            End If
            c_Batch.bt_Site.FixCallIDs.PostBatchFixCallIDDups(c_Batch, dt, db, c_Batch.bt_SIP.c_SIPCalls)
        Catch ex As Exception
            Log("clsSIPTask.ReadFilesComplete", ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' A CSeq containing "OPTION" (case-sensitive) goes to the options collection, anything else to
    ''' the call collection. Messages Parse marked Unknown still reach AddType; an empty Call-ID
    ''' only adds a warning.
    ''' </summary>
    Private Function HandleSIPMessage(ar() As Byte, NumSec As Integer, USec As Integer, FileId As String, MsgDirection As MessageDirection, ipa As IPEndPoint, ipb As IPEndPoint) As SIPMethod
        Dim s As String = ""
        Try
            s = ""
            c_SIP.Parse(ar, 0, ar.Length)
            With c_SIP
                If c_SIP.CallID.Equals("") Then Log("Warning -- Bad Call Id " & DumpBatch(c_Batch) & " msgtype=" & .SIPMethod & " callid=" & .CallID)
                If .SIPMethod = SIPMethod.REGISTER Then
                    Try
                        s = .Contact
                        ' "epid" anywhere after the first character of the From line gives
                        ' "Prime", otherwise "Assoc".
                        Dim LineType As String = CType(IIf(.FromDNLine.IndexOf("epid") > 0, "Prime", "Assoc"), String)
                        Dim Expires As String = GetSubstr(.Contact, "expires=")
                        s = s & ";useragent=" & .UserAgent & ";linetype=" & LineType & ";"
                    Catch ex As Exception
                        Log("HandleSIPMessage", ex, "Processing Register")
                    End Try
                End If

                If .StatusCode = 200 Or (.SIPMethod = SIPMethod.BYE And .StatusCode = 200) Then
                    Dim ipos As Integer = .Contact.IndexOf("expires")
                    If ipos > 0 Then
                        s = s & .Contact.Substring(ipos)
                    End If
                End If
                If .SIPMethod = SIPMethod.INVITE Or .StatusCode = 200 Or .StatusCode = 183 Then
                    Try
                        Dim SDP As String = .GetSDP("o"c)
                        If Not SDP.Equals("") Then
                            ' In "o=- 123 456 IN IP4 h" index 2 is the session version "456"; in
                            ' "m=audio 49170 RTP/AVP 0" index 1 is the port. Too few fields throws
                            ' and logs the o-line.
                            s = s & " sdpver=" & SDP.Split(" "c)(2)
                            Dim SDP2 As String = .GetSDP("m"c)
                            If Not SDP2.Equals("") Then
                                s = s & " port=" & SDP2.Split(" "c)(1)
                            End If
                        End If
                    Catch
                        Log(DumpBatch(c_Batch) & "Invalid Oline=" & .GetSDP("o"c) & "  CallID=" & .CallID)
                    End Try
                End If
                If .SIPMethod = SIPMethod.INVITE Then
                    If Not .ToDNLine.Contains(";tag=") Then s = s & " NoTag"
                End If
                If .SIPMethod = SIPMethod.OPTIONS Then
                    s = .XSiemens

                End If
                Dim IsNew As Boolean
                If .CSeq.Contains("OPTION") Then
                    IsNew = c_SIPCalls.AddType(c_SIP, FileId, NumSec, USec, ipa, ipb, c_SIPCalls.c_CallIds_options)
                Else
                    IsNew = c_SIPCalls.AddType(c_SIP, FileId, NumSec, USec, ipa, ipb, c_SIPCalls.c_CallIds)
                End If
                Return .SIPMethod
            End With
        Catch ex As Exception
            Log("HandleSIPMessage", ex, DumpBatch(c_Batch))
            Return SIPMethod.Unknown
        End Try
    End Function

    ''' <summary>
    ''' Writes Ar(Start..Start+Len-1) into Res as CRLF-terminated lines plus a closing CRLF and
    ''' returns the byte count, or -1. A space as second byte means indented multi-line text: two
    ''' bytes dropped, CRs removed, spaces after a space or LF dropped, LF written as CRLF.
    ''' Otherwise an LF after position 0 returns -1. Overrunning Res also gives -1.
    ''' </summary>
    Private Function FixUpSIPMessage(ByVal Ar() As Byte, ByVal Start As Integer, Len As Integer, ByVal Res() As Byte) As Integer
        Dim Cnt = 0
        Try
            Dim i As Integer

            If Ar(Start + 1) = 32 And (Ar(Start) = 32 Or Ar(Start + 1) = 32) Then
                For i = Start + 2 To Start + Len - 1
                    If Ar(i) = 13 Then Continue For
                    If Ar(i) = 32 Then
                        If Ar(i - 1) = 32 Or Ar(i - 1) = 10 Then Continue For
                    End If
                    If Ar(i) = 10 Then
                        Res(Cnt) = 13
                        Res(Cnt + 1) = 10
                        Cnt = Cnt + 2
                    Else
                        Res(Cnt) = Ar(i)
                        Cnt = Cnt + 1
                    End If
                Next
                Res(Cnt) = 13 : Res(Cnt + 1) = 10 : Cnt = Cnt + 2
                Return Cnt
            End If
            Dim hstart As Integer = Start
            Dim hlpos As Integer = Start
            Dim hcl As Integer = Start
            If Array.IndexOf(Of Byte)(Ar, 10, Start, Len) > 0 Then
                Return -1
            End If

            ' A space right after a colon marks "Name: ", so the text from hcl to the space before
            ' that name becomes a line: "INVITE sip:a SIP/2.0 Via: ..." emits "INVITE sip:a
            ' SIP/2.0" at the space after "Via:".
            For i = Start To Start + Len - 1
                If Ar(i) = 58 Then 'end of Header Line full
                    hlpos = i
                End If
                If Ar(i) = 32 Then ' line with header name and the beginning of value
                    If hlpos = i - 1 Then
                        CopyAddCRLF(Ar, hcl, hstart - hcl, Res, Cnt)
                        hcl = hstart + 1
                    End If
                    hstart = i
                End If
                ' Likewise " v=" or " o=" starts a new line at the SDP field.
                If Ar(i) = 61 AndAlso Array.IndexOf(Of Byte)(b_MTline, Ar(i - 1)) >= 0 AndAlso Ar(i - 2) = 32 Then
                    CopyAddCRLF(Ar, hcl, hstart - hcl, Res, Cnt)
                    hcl = hstart + 1
                End If
            Next
            ' After the loop i equals Start + Len, so the tail is copied through the last byte.
            CopyAddCRLF(Ar, hcl, i - hcl, Res, Cnt)
            Res(Cnt) = 13 : Res(Cnt + 1) = 10 : Cnt = Cnt + 2
            Return Cnt
        Catch ex As Exception
            Log("ParseSIP", ex, "")
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Advances Cnt past the copied bytes and the CR LF, so consecutive calls place lines back to
    ''' back.
    ''' </summary>
    Private Sub CopyAddCRLF(ar() As Byte, Start As Integer, Length As Integer, Res() As Byte, ByRef Cnt As Integer)
        Array.Copy(ar, Start, Res, Cnt, Length)
        Cnt = Cnt + Length + 2
        Res(Cnt - 2) = 13 : Res(Cnt - 1) = 10
    End Sub


End Class
