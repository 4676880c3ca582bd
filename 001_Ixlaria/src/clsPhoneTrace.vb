''' <summary>
''' Converts phone trace logs into CAP capture files. ReadAndMakeCap takes each .log file in the DLS
''' folder, names a capture after a normalized form of the file name and runs MakePhoneCap over it.
''' MakePhoneCap splits the log into messages at trace header lines, and PhoneTracetoCAP writes each
''' direction-marked SIP message as a UDP element. c_capname is set per file before parsing because
''' PhoneTracetoCAP reads it to find a fallback remote address, so files must be processed one at a
''' time in that order. The remaining functions parse addresses, SIP lines and message types.
''' </summary>
Public Class clsPhoneTrace

    Private c_batch As clsBatch
    Private dlsDir As String
    Private phdir As String
    Private c_capname As String
    Public Opt_syslog_format As Boolean = False

    Public Sub New(ByVal Batch As clsBatch)
        c_batch = Batch
        phdir = c_batch.bt_Options.OptDir("AuxPhoneDirectory")
        dlsDir = phdir & DirSep & "DLS"
    End Sub

    Public Function ReadAndMakeCap() As Boolean
        Dim files() As String
        Dim i As Integer
        Dim filenoext As String
        Dim filename As String
        Dim normalizedfn As String
        files = GetFilesByExtension(dlsDir, "*.log")
        For i = 0 To files.Length - 1
            filenoext = System.IO.Path.GetFileNameWithoutExtension(files(i).ToLower)
            filename = System.IO.Path.GetFullPath(files(i).ToLower)
            normalizedfn = getNormalizeFileName(filenoext)
            c_capname = normalizedfn & ".cap"
            Dim CAP1 As New clsCAPLogger(phdir & DirSep & c_capname, False)
            MakePhoneCap(filename, CAP1)
            CAP1.Close()
            Try
                ' Once the capture is written, the log is moved into the phone folder as .txt so
                ' it is not picked up again; a failed move is ignored.
                System.IO.File.Move(filename, phdir & DirSep & normalizedfn & ".txt")
            Catch ex As Exception
            End Try
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the number of capture elements written. Any exception stops the file and the
    ''' function then returns 0.
    ''' </summary>
    Private Function MakePhoneCap(ByVal TraceFN As String, ByVal CAP As clsCAPLogger) As Integer
        Dim count As Integer = 0
        Dim tmpMsg As String = ""
        Dim tmpMsg2 As String = ""
        Try
            Dim fileContent() As String = System.IO.File.ReadAllLines(TraceFN)
            ' A closing header line is appended so that the last message is handled too.
            ReDim Preserve fileContent(fileContent.Length)
            fileContent(fileContent.Length - 1) = "___TRACE:__"
            For Each s As String In fileContent

                ' A header line starts a new message; tmpMsg2 receives the finished previous one
                ' for processing while tmpMsg starts collecting the new one.
                If s.Contains("___TRACE:__") = True Then 'Mar 27 19:04:27.545 UTC: ___TRACE:__117879924__ip=10.194.27.44__Ver=7.5.2__Hdr=23.1.14.1__INV sip:NUMBER@10.194.27.40:48164 SIP/2.0
                    tmpMsg2 = tmpMsg
                    tmpMsg = s
                Else
                    tmpMsg &= s & " " & vbLf
                    Continue For
                End If
                If tmpMsg2.StartsWith("___TRACE:__") Then
                    ' Padding a header that has no leading timestamp gives the fixed positions
                    ' PhoneTracetoCAP reads, such as offset 16, and the il > 0 tests below
                    ' something to land on.
                    tmpMsg2 = Space(30) & tmpMsg2
                End If
                If tmpMsg2.Contains("SIP Messages") Then

                    ' Syslog-style messages encode line breaks and tabs as <010>, <013> and <009>,
                    ' which are turned back into real characters first.
                    If tmpMsg2.Contains("<010>") Then
                        Opt_syslog_format = True
                    Else
                        Opt_syslog_format = False
                    End If
                    If Opt_syslog_format = True Then
                        tmpMsg2 = Replace(tmpMsg2, "<010>", vbLf)
                        tmpMsg2 = Replace(tmpMsg2, "<013>", vbCr)
                        tmpMsg2 = Replace(tmpMsg2, "<009>", " ")
                    End If
                    Dim il As Integer
                    il = tmpMsg2.IndexOf("In<----")
                    ' The +7 skips the seven-character direction marker so parsing starts at the
                    ' local address.
                    If (il > 0) Then PhoneTracetoCAP(tmpMsg2, il + 7, False, CAP, "") : count += 1
                    il = tmpMsg2.IndexOf("In <---")
                    If (il > 0) Then PhoneTracetoCAP(tmpMsg2, il + 7, False, CAP, "") : count += 1
                    il = tmpMsg2.IndexOf("Out--->")
                    If (il > 0) Then PhoneTracetoCAP(tmpMsg2, il + 7, True, CAP, "") : count += 1
                End If
            Next

            Return count
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' The local address is the token right after the marker and the remote address is the token at
    ''' offset 16; if that is empty, the IP from the capture file name is used. The timestamp and
    ''' byte-size fields are cut from fixed offsets after the trace marker, falling back to the
    ''' current time and "000". The endpoint order is swapped for Sent, and both ports are fixed at
    ''' 5060. Dn receives the user part of the To header, and the return value is the SIP method or
    ''' status.
    ''' </summary>
    Public Function PhoneTracetoCAP(ByVal s As String, ByVal Idx As Integer, ByVal Sent As Boolean, ByVal CAP As clsCAPLogger, ByRef Dn As String) As String
        'begin parse cap
        'In 5060 10.193.182.143,,key=ingress body=INVITE sip:908sdsasriNUMBER54321@10.193.182.143:5060 SIP/2.0 Via: SIP/2.0/UDP 10.194.111.26:8800;branch=z9hG4bK3a.72136d38.0 To: sip:54321@10.193.182.143 From: "7-digit"<sip:0000000000@10.194.111.26> Call-ID: 9b328f39-68bd074-6506-1a6c2@10.193.182.143 CSeq: 1004 INVITE Contact: sip:10.194.111.26:8800 Content-Type: application/sdp Content-Length: 1000 
        Dim rip As Integer
        Dim lip As String
        Dim sip As Integer
        Dim sp As String
        Dim mytime As String
        Dim body As String
        Dim bytesize As String
        Dim myspace As Integer
        Dim ipstr As String
        Dim remoteipport As String

        rip = s.IndexOf(" "c, Idx)
        sp = "5060"

        sip = s.IndexOf("TRACE:_")
        If sip > 0 Then
            mytime = s.Substring(sip + 12, 10) & "," & s.Substring(sip + 32, 4) & " " & s.Substring(sip + 23, 8)
            bytesize = s.Substring(sip + 37, 3)
        Else
            mytime = Now.ToString
            bytesize = "000"
        End If

        lip = s.Substring(Idx, rip - Idx)
        lip = lip.Replace(vbCrLf, "")
        lip = lip.Replace(vbLf, "")
        myspace = s.IndexOf(" "c, 16) - 16

        remoteipport = s.Substring(16, myspace)
        remoteipport = remoteipport.Replace(vbCrLf, "")
        remoteipport = remoteipport.Replace(vbLf, "")
        ipstr = getIPAddressFromFileName(c_capname)
        If remoteipport = "" Then remoteipport = ipstr
        body = s.Substring(rip + 1)
        body = body.Trim
        body = CleanUpSIP(body)

        Dim insert As String
        Dim Ip1 As System.Net.IPAddress
        Dim Ip2 As System.Net.IPAddress
        If Sent Then
            Ip1 = StringToIPAddress(remoteipport)
            Ip2 = StringToIPAddress(lip)
        Else
            Ip1 = StringToIPAddress(lip)
            Ip2 = StringToIPAddress(remoteipport)
        End If
        CAP.WriteUDPCapElement(body & vbCrLf & vbCrLf, NumSeconds(CDate(mytime)), CInt(bytesize) * 1000, New System.Net.IPEndPoint(Ip1, 5060), New System.Net.IPEndPoint(Ip2, 5060))
        Dn = GetSubstr(GetSIPLine(body, "To:"), "<", ">")
        Dn = GetSubstr(Dn, "sip:", "@")

        insert = GetMsgType(body)
        Return insert
    End Function
    Public Function getIPAddressFromFileName(ByVal fname As String) As String
        Dim fn As String = fname
        Dim fields() As String = fn.Split("_"c)
        Dim tmp As String
        Try
            Dim ip As String = fields(2)
            If ip.Contains("-") Then
                tmp = ip.Replace("-", ":")
            Else
                tmp = ip
            End If
        Catch ex As Exception
            Return "8.0.0.0"
        End Try
        Return tmp
    End Function


    ''' <summary>
    ''' Form feeds are treated as line breaks. Lines are trimmed and blank ones dropped, and a blank
    ''' line is inserted before any "v=" line, which gives the SDP body its separating empty line.
    ''' </summary>
    Public Function CleanUpSIP(ByVal Msg As String) As String
        Msg = Msg.Replace(Chr(12), vbLf)
        Dim sb As New System.Text.StringBuilder(2 * 1000)
        Dim line As String

        Dim ss() As String = Msg.Split(vbLf)
        For Each line In ss
            line = line.Trim
            If line <> "" Then
                If line.StartsWith("v=") Then
                    sb.Append(vbCrLf)
                End If
                sb.Append(line)
                sb.Append(vbCrLf)
            End If
        Next
        sb.Append(vbCrLf) 'put an extra line at the end
        Return sb.ToString
    End Function
    Public Function getNormalizeFileName(ByVal fname As String) As String
        Dim mydayv As String
        fname = fname.ToLower()
        ' Example: "12345-abc_11112222.333333+4444_5555" becomes
        ' "ph_12345_abc_11112222333333_4444_5555"; the sign character is dropped. A name that does
        ' not match is returned lowercased.
        Dim match As Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(fname, "(\d{5})-(.*)_(\d{8}).(\d{6})[\+\-](\d{4})_(\d{4})")
        If match.Success Then
            Dim namke As String = match.Groups(0).Value
            Dim mydateformated = match.Groups(0).Value

            mydayv = "ph_" & match.Groups(1).Value & "_" & match.Groups(2).Value & "_" & match.Groups(3).Value & match.Groups(4).Value & "_" & match.Groups(5).Value & "_" & match.Groups(6).Value
            Return mydayv
        End If
        Return fname
    End Function
    Public Function StringToIPAddress(ByVal IPAddress As String) As System.Net.IPAddress
        Dim ipaddr As System.Net.IPAddress
        Try

            ipaddr = Net.IPAddress.Parse(IPAddress)
        Catch ex As Exception
            ' After logging, the same parse is repeated, so an unparsable string still raises to
            ' the caller.
            Log("nada" + ex.ToString)
            ipaddr = System.Net.IPAddress.Parse(IPAddress)
        End Try
        Return ipaddr
    End Function

    ''' <summary>
    ''' Returns "" when the header is absent; otherwise GetSubstr is given the header name and CRLF
    ''' as bounds.
    ''' </summary>
    Public Function GetSIPLine(ByVal Msg As String, ByVal Line As String) As String
        Dim idx As Integer

        idx = Msg.IndexOf(Line)
        If idx < 0 Then Return ""
        Return GetSubstr(Msg, Line, vbCrLf)
    End Function

    Public Function GetMsgType(ByVal Msg As String) As String
        Dim i As Integer
        Dim Type As String

        Try
            ' Status lines yield the text after "SIP/2.0 " up to the first CR, for example "200
            ' OK"; requests yield their first token, for example "INVITE". A missing CR or space
            ' raises, and the result is then "".
            If Msg.StartsWith("SIP/2.0") Then
                i = Msg.IndexOf(vbCr)
                Type = Msg.Substring(8, i - 8)
            Else
                i = Msg.IndexOf(" "c)
                Type = Msg.Substring(0, i)
            End If
        Catch
            Type = ""
        End Try
        Return Type

    End Function

End Class
