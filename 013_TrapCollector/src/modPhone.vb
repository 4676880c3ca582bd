' Decodes binary trap reports received over UDP into table rows, and turns phone trace text files
' into capture files. SaveTrap(bytes, endpoint) walks the BER-style trap envelope and passes the
' octet string found at element position 12 to the overload. The overload reads fields in the
' order of a control string (ctl or ctlV6), fills one DataTable row whose columns InitDT builds,
' logs a summary and appends the row to traps.csv. Convert_Trace_CAP groups trace lines into
' blocks. TraceBlocktoCAP sets the shared Opt_syslog_format flag for each block before
' PhoneTracetoCAP uses it to find the addresses, timestamp and SIP text that CleanUpSIP normalizes
' for the clsCAPLogger. MakeDB derives the traps table schema from ctl.
Option Compare Text
Option Strict On
Option Explicit On
Imports System.Net
Module modPhone
    Public Status As New DataTable
    Public Messages As Long = 0
    Public Traps As Long = 0
    Public Trace As clsPhonesTrace
    Public UDPs As clsUDPs
    Public ctl As String = "prot_ver,1|max_jit_thr,1|avg_del_thr,2|nc_lost_pa_thr,1|nc_co_lost_thr,1|nc_co_good_thr,1|cc_lost_pa_thr,1|cc_co_lost_thr,1|cc_co_good_thr,1|report_mode,1|report_int,2|observ_int,1|jit_buf_mode,1|jit_buf_size,2|min_ses_len,1|rtp_beg_time,T|-rtp_beg_time_us,U|rtp_end_time,T|-rtp_end_time_us,U|local_ip,I|local_port,2|remote_ip,I|remote_port,2|ssrc_own,4|ssrc_reported,4|codec,1|max_pa_size,1|sil_sup_act,1|good_pa_cnt,3|max_jit,2|max_jit_int,2|period_hi_jit,1|avg_rt_del,2|period_del_exc,1|lost_pa_cnt,2|dis_pa_cnt,2|period_exe_lost,1|-per_hi_cons_lost,11|period_hi_lost,1|-per_low_cons_gd,11|per_gd_excd,1|jit_buf_ovr,1|jit_but_udr,1|codec_chg,1|one_thr_excd,1|-switch,S,32|-LTU,1|-Slot,1|endpoint,S,32|version,S,32|-sub_type,1|sub_num,S,32|call_id,S,128|mac,M"
    ''' <summary>
    ''' Uses the same format as ctl, with V marking 16-byte IPv6 addresses and extra fields such as
    ''' off_set_qos, payload and the mgcp counters; chosen when a report's first byte is 1.
    ''' </summary>
    Public ctlV6 As String = "prot_ver,1|off_set_qos,2|max_jit_thr,1|avg_del_thr,2|nc_lost_pa_thr,1|nc_co_lost_thr,1|nc_co_good_thr,1|cc_lost_pa_thr,1|cc_co_lost_thr,1|cc_co_good_thr,1|report_mode,1|report_int,2|observ_int,1|jit_buf_mode,1|jit_buf_size,2|min_ses_len,1|rtp_beg_time,T|-rtp_beg_time_us,U|rtp_end_time,T|-rtp_end_time_us,U|local_ip,V|local_port,2|remote_ip,V|remote_port,2|ssrc_own,4|ssrc_reported,4|codec,1|payload,1|max_pa_size,1|sil_sup_act,1|good_pa_cnt,3|max_jit,2|max_jit_int,2|period_hi_jit,1|avg_rt_del,2|period_del_exc,1|lost_pa_cnt,2|dis_pa_cnt,2|period_exe_lost,1|-per_hi_cons_lost,11|period_hi_lost,1|-per_low_cons_gd,11|per_gd_excd,1|jit_buf_ovr,1|jit_but_udr,1|codec_chg,1|one_thr_excd,1|equ_imp_fact,1|wtd_cpl_lost,1|mgcp_pa_snt,3|mgcp_oct_snt,2|mgcp_oct_rcv,3|-switch,S,32|-LTU,1|-Slot,1|endpoint,S,32|version,S,32|-sub_type,1|sub_num,S,32|call_id,S,128|mac,M"

    ''' <summary>
    ''' These are overwritten by each call to SaveTrap(bytes, endpoint) with the last IpAddress and
    ''' OID seen in that trap.
    ''' </summary>
    Private IP As String = ""
    Private OID As String = ""
    ''' <summary>
    ''' Shared between TraceBlocktoCAP, which sets it for each block, and PhoneTracetoCAP, which
    ''' reads it, so a block must be classified before it is parsed.
    ''' </summary>
    Public Opt_syslog_format As Boolean = False
    Public PhoneDataDir As String
    Private protocol_version As Integer
    Public Options As clsOptions

    ''' <summary>
    ''' Walks the trap as a flat sequence of tag, length and value elements, and counts them in
    ''' State to pick out the OID and the report by position.
    ''' </summary>
    Public Sub SaveTrap(ByVal ar() As Byte, ByVal FromEP As System.Net.IPEndPoint)

        Dim State As Integer = 0
        Dim Cnt As Integer
        Dim ParmLen As Integer
        Dim line As String
        IP = ""
        OID = ""

        ' Trace text that arrives on the trap port is recognised within its first 10 bytes and
        ' only logged.
        line = BytetoStr(ar, 0, 10)
        If line.Contains("TRACE:") Then
            Log("Got Trace Event on Trap port for ip=" & FromEP.ToString)
            Exit Sub
        End If

        Try
            For Cnt = 0 To ar.Length - 1
                ' Only the low 7 bits of the length byte are kept. For a long-form length such as
                ' 0x82 this gives the count of following length bytes (2), not the content length.
                ParmLen = ar(Cnt + 1) And &H7F

                Select Case ar(Cnt)
                    Case &H4
                        ' The report is the octet string at element position 12. Its real length
                        ' is read from the ParmLen length bytes, and its data starts after the
                        ' tag, the 0x82-style byte and those bytes; for example, 04 82 01 2C gives
                        ' 300 bytes starting 4 bytes in.
                        If State = 12 Then
                            SaveTrap(ar, Cnt + ParmLen + 2, CInt(ArtoLong(ar, Cnt + 2, ParmLen)), FromEP)
                            ' The skip below then steps over the report itself, as if its length
                            ' took two bytes.
                            ParmLen = CInt(ArtoLong(ar, Cnt + 2, ParmLen)) + 2
                        End If
                    Case &H6
                        If State = 11 Then
                            OID = ArtoOID(ar, Cnt + 2, ParmLen)
                        End If
                    Case &H40
                        ' Tag 0x40 is the SNMP IpAddress type, whose four bytes follow the tag and
                        ' the length byte.
                        IP = ArtoIP(ar, Cnt + 2)

                End Select
                ' Together with the loop's own step this moves past tag, length byte and ParmLen
                ' bytes. For a long-form length it only clears the header, so the loop enters the
                ' contents of constructed elements.
                Cnt = Cnt + (ParmLen + 1)
                ' Stops at the first length that reaches past the buffer, so later elements of a
                ' malformed trap are ignored.
                If Cnt > ar.Length Then
                    line = BytetoStr(ar)
                    LogOnce("Got in a invalid Trap  msg=" & line)
                    Exit Sub
                End If
                State = State + 1
            Next
        Catch ex As Exception
            Log("SaveTrap", ex, "ar=" & DumpAr(ar, 0, ar.Length, True))
        End Try

    End Sub

    ''' <summary>
    ''' Decodes one report at Start by reading the fields of the control string in order, with Cnt
    ''' advancing by each field's size.
    ''' </summary>
    Public Sub SaveTrap(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Len As Integer, ByVal fromEP As System.Net.IPEndPoint)

        Dim Min As Long
        Dim Cnt As Integer
        Dim HeadColumn As String
        Dim FldType As String
        Dim Save2DB As Boolean = True

        Cnt = Start
        Dim DT As New DataTable("traps")
        Dim ctl As String = modPhone.ctl

        ' The first report byte is the protocol version. 0 keeps the current layout, 1 takes the
        ' IPv6 layout for this report, and anything higher is rejected.
        If Ar(Start) = 1 Then
            ctl = ctlV6
        ElseIf Ar(Start) > 1 Then
            Log("invalid  -- protocol = " & Ar(Start) & "String = " & DumpAr(Ar, Start, Ar.Length, True))
            Exit Sub
        End If

        InitDT(ctl, DT)

        ' One report always produces exactly one row.
        Dim DR As DataRow = DT.Rows.Add()
        Dim Data As Object
        Try
            For Each ele As String In Split(ctl, "|")
                HeadColumn = Split(ele, ",")(0)
                FldType = Split(ele, ",")(1)
                ' Unknown types leave the column as an empty string rather than a stale value.
                Data = ""
                Select Case FldType
                    Case "1", "2", "3", "4"
                        ' For example, a type 2 field with bytes 01 2C stores 300 and advances Cnt
                        ' by 2.
                        Data = CObj(ArtoLong(Ar, Cnt, CInt(FldType)))
                        Cnt = Cnt + CInt(FldType)
                    Case "11"
                        Data = CObj(BytetoStr(Ar, Cnt, CInt(FldType)))
                        Cnt = Cnt + CInt(FldType)
                    Case "M" 'mac
                        ' The six bytes become colon-separated hex pairs.
                        Data = CObj(Replace(RemoveLast(DumpAr(Ar, Cnt, 6, False)), " ", ":"))
                        Cnt = Cnt + 6
                    Case "I"  'IP address
                        Data = ArtoIP(Ar, Cnt)
                        Cnt = Cnt + 4
                        If HeadColumn = "local_ip" Then
                            ' The reported local address is skipped and replaced by the sender's
                            ' address, although its bytes are still consumed.
                            Data = fromEP.Address.ToString
                        End If
                    Case "V"  'IPV6 address
                        Data = ArtoIPv6(Ar, Cnt, -1).Address.ToString
                        Cnt = Cnt + 16
                        If HeadColumn = "local_ip" Then
                            Data = fromEP.Address.ToString
                        End If

                    Case "T" 'Time
                        ' The 2 bytes after the seconds (the following hidden microsecond field)
                        ' are divided by 1000 for milliseconds; 45678 gives 45 ms. Cnt moves only
                        ' 4, so the U field still reads those bytes.
                        Min = ArtoLong(Ar, Cnt + 4, 2) \ 1000
                        Data = CObj(TodateNTP(ArtoLong(Ar, Cnt, 4)).AddMilliseconds(Min))
                        Cnt = Cnt + 4
                    Case "U" 'UTime 
                        Data = CObj(ArtoLong(Ar, Cnt, 2))
                        Cnt = Cnt + 2

                    Case "S"
                        ' A length byte, the text, then one byte expected to be zero; a length of
                        ' 5 consumes 7 bytes.
                        Data = CObj(BytetoStr(Ar, Cnt + 1, CInt(Ar(Cnt))))
                        Cnt = Cnt + (Ar(Cnt) + 2)

                        If Ar(Cnt - 1) <> 0 Then
                            Log("Bad Data at cnt=" & Cnt & " data=" & DumpAr(Ar, Cnt - 1, 5, True))
                        End If
                    Case Else
                        Log("Bad Type=" & FldType & "fld = " & HeadColumn)
                End Select
                ' Hidden fields are still read to keep Cnt aligned with the layout.
                If Not HeadColumn.StartsWith("-") Then
                    DR(HeadColumn) = Data
                End If
            Next
            ' A report that ends early or late is logged but still saved.
            If Ar.Length <> Cnt Then
                Log("Bad Data Received " & DumpAr(Ar, Start, Len, True))
            End If
            Dim msg As String = "IP=" & DR("local_ip").ToString & " Start=" & CStr(CDate(DR("rtp_beg_time"))) & _
                               " Good=" & DR("good_pa_cnt").ToString & " Bad=" & DR("lost_pa_cnt").ToString
            Dim PacketTime As TimeSpan = CDate(DR("rtp_end_time")) - CDate(DR("rtp_beg_time"))
            ' Sent is the duration times 50, rounded by adding 0.5; 10.21 s gives 511.
            msg = msg & " Sec=" & CStr(PacketTime.TotalMilliseconds / 1000) & " Sent=" & CStr((CInt(PacketTime.TotalMilliseconds / 1000 * 50 + 0.5)))
            msg = msg & " Codec=" & DR("codec").ToString & " Max=" & DR("max_pa_size").ToString
            ' Calc is seconds times 1000 divided by max_pa_size; 10 s with max_pa_size 20 gives
            ' 500.
            msg = msg & " Calc=" & CStr(PacketTime.TotalSeconds * (1 / CInt(DR("max_pa_size")) * 1000))
            Log(msg)
            ' As Save2DB is initialised, the row goes to traps.csv under AppPath; the database
            ' branch runs only when it is false.
            If Save2DB Then
                DTtoCSVAppend(DT, AppPath & "/traps.csv")
            Else
                Dim DB As DataBase = GetDB("SaveTrap", Options)
                If Not DB.OpenDB(Options, False) Then
                    Log("Unable to Open DB")
                    Exit Sub
                End If
                DB.DTtoDB(DT)
                DB.Close()
            End If

        Catch ex As Exception
            Log("SaveTrapData " & ex.Message)
            Log("SaveTrapData " & DumpAr(Ar, Start, Ar.Length, True))
        End Try

    End Sub

    ''' <summary>
    ''' Adds one column per stored field and skips names already present. Types 1 to 3 become
    ''' Integer, 4 becomes Long and T becomes Date, and all others stay as the default String.
    ''' </summary>
    Public Sub InitDT(ByVal Control As String, ByVal DT As DataTable)
        Dim Parm() As String
        For Each fld As String In Control.Split("|"c)
            Parm = fld.Split(","c)
            If Parm(0).StartsWith("-") Then
                Continue For
            End If
            If Not DT.Columns.Contains(Parm(0)) Then
                DT.Columns.Add(Parm(0))
                If Parm(1) = "1" Or Parm(1) = "2" Or Parm(1) = "3" Then
                    DT.Columns(Parm(0)).DataType = GetType(Integer)
                End If
                If Parm(1) = "4" Then
                    DT.Columns(Parm(0)).DataType = GetType(Long)
                End If
                If Parm(1) = "T" Then
                    DT.Columns(Parm(0)).DataType = GetType(Date)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Converts seconds since 1900-01-01 to local time.
    ''' </summary>
    Public Function TodateNTP(ByVal Seconds As Double) As Date
        Dim start As New DateTime(1900, 1, 1, 0, 0, 0)
        Dim c_Now As Date = Date.Now

        ' The UTC offset is taken for the current moment, not for the converted timestamp.
        Dim diff As TimeSpan = TimeZone.CurrentTimeZone.GetUtcOffset(c_Now)

        Return start.AddSeconds(Seconds + diff.TotalSeconds)
    End Function

    ''' <summary>
    ''' Each byte becomes one decimal number, so bytes 43, 6, 1 give "43.6.1"; multi-byte
    ''' subidentifiers are not combined.
    ''' </summary>
    Public Function ArtoOID(ByVal ar() As Byte, ByVal Start As Integer, ByVal Len As Integer) As String
        Dim ID As String = ""
        Dim Cnt As Integer
        For Cnt = Start To Start + Len - 1
            ID = ID & CStr(CInt(ar(Cnt))) & "."
        Next
        Return RemoveLast(ID)

    End Function

    ''' <summary>
    ''' Big-endian accumulation, so bytes 01 2C give 300; a length of 0 gives 0.
    ''' </summary>
    Public Function ArtoLong(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Len As Integer) As Long
        Dim Cnt As Integer
        Dim value As Long = 0
        For Cnt = Start To Start + Len - 1
            value = value * 256 + CUInt(Ar(Cnt))
        Next
        Return value
    End Function

    ''' <summary>
    ''' Recreates the traps table from the version 0 layout only, so fields found only in ctlV6 get
    ''' no column.
    ''' </summary>
    Public Function MakeDB() As Boolean
        Dim DB As DataBase = GetDB("MakeDB", Options)

        If Not DB.OpenDB(Options, True) Then
            Log("Unable to Open DB")
            Exit Function
        End If
        Dim Parm() As String
        Dim Sql As String
        If DB.TablePresent("traps") Then DB.Execute(FormSQL("Drop Table %ttraps"), False)
        Dim Map As String = ",T>,D|,U>,I"

        ' Each column is "name,type", starting with the idx column of type A.
        Sql = "idx,A|"
        For Each ele As String In Split(ctl, "|")
            Parm = Split(ele, ",")
            If Parm(0).StartsWith("-") Then
                Continue For
            End If
            ' Integer and microsecond fields map to I, MAC, IPv4 and 11-byte strings map to
            ' 20-character strings, S keeps its declared size, and T maps to D.
            Select Case Parm(1)
                Case "1", "2", "3", "4", "U"
                    Parm(1) = "I"
                Case "M", "I", "11"
                    Parm(1) = "S,20"
                Case "S"
                    Parm(1) = "S," & Parm(2)
                Case "T"
                    Parm(1) = "D"
            End Select

            Sql = Sql & Parm(0) & "," & Parm(1) & "|"
        Next
        DB.CreateTable("traps", RemoveLast(Sql), "idx|call_id")
        DB.Close()

    End Function

    Public Function StrToByte(ByVal s As String) As Byte()
        Dim Result() As Byte
        Dim ar() As Char
        Dim idx As Integer
        Try

            ReDim Result(s.Length - 1)
            ar = s.ToCharArray()

            For idx = 0 To s.Length - 1
                ' Asc gives the code-page value; a value above 255 makes CByte fail, which returns
                ' an empty array.
                Result(idx) = CByte(Asc(ar(idx)))
            Next
            Return Result
        Catch ex As Exception
            Log(" StrToByte", ex, "")
            Return New Byte() {}
        End Try

    End Function

    Public Function PhoneTracetoCAP(ByVal s As String, ByVal Idx As Integer, ByVal Sent As Boolean, ByVal CAP As clsCAPLogger, ByRef Dn As String) As String
        ' Returns the type of msg 
        ' idx = index of the start
        ' ex: %154001  172.24.25.230 20  172.24.25.230[50825]: UDP: SipTransport: 
        Dim Add As String
        Dim Data As String
        Dim msgtype As String
        Dim fn As String
        Dim Size As Integer
        ' Add, the address after the arrow, ends at the next space, or at the next line feed in
        ' syslog format.
        Dim I2 As Integer = s.IndexOf(" "c, Idx)
        Dim Addr As System.Net.IPAddress
        Dim DestAddr As System.Net.IPAddress

        Dim TS As String
        Dim LineData As String
        Dim MS As String
        Dim SrcIP As String
        Dim Port As String = "5060"

        If Opt_syslog_format Then
            I2 = s.IndexOf(vbLf, Idx)
        End If

        Dim Idx2 As Integer = s.IndexOf("TRACE:_")

        ' The timestamp is cut from fixed offsets after the marker, and the milliseconds from 3
        ' characters at offset 37. A marker at index 0 counts as absent, which is why
        ' TraceBlocktoCAP pads the block.
        If Idx2 > 0 Then
            TS = (s.Substring(Idx2 + 12, 10) & "," & s.Substring(Idx2 + 32, 4)) & " " & s.Substring((Idx2 + 23), 8)
            MS = s.Substring(Idx2 + 37, 3)

        Else
            TS = Now.ToString
            MS = "000"
        End If

        Add = s.Substring(Idx, I2 - Idx)
        Add = Add.Replace(vbCrLf, "")
        Add = Add.Replace(vbLf, "")

        ' The other party's address is the text from column 16 up to the next space; in syslog
        ' format it is the text between the first and second tabs.
        Size = s.IndexOf(" "c, 16) - 16
        Data = s.Substring(16, Size)
        Data = Data.Replace(vbCrLf, "")
        Data = Data.Replace(vbLf, "")
        If Opt_syslog_format Then
            Size = s.IndexOf(vbTab, 0)

            Data = GetSubstr(s.Substring(Size + 1), vbTab, vbTab)
        End If

        'Data is the ip address of the other party 
        fn = CAP.c_FileName
        SrcIP = getIPAddressFromFileName(fn)
        ' With no address in the text, the address taken from the capture file name is used.
        If Data = "" Then Data = SrcIP
        LineData = s.Substring(I2 + 1).Trim
        LineData = CleanUpSIP(LineData)
        ' Direction decides which address is the source. Both endpoints are written with port
        ' 5060.
        If Sent Then
            Addr = TrapCollector.modAnalyzeCAP.StringToIPAddress(Data)
            DestAddr = TrapCollector.modAnalyzeCAP.StringToIPAddress(Add)
        Else
            Addr = TrapCollector.modAnalyzeCAP.StringToIPAddress(Add)
            DestAddr = TrapCollector.modAnalyzeCAP.StringToIPAddress(Data)
        End If

        ' The message is written with a blank line after it, and milliseconds are converted to
        ' microseconds.
        CAP.WriteUDPCapElement(LineData & vbCrLf & vbCrLf, NumSeconds(CDate(TS)), CInt(MS) * 1000, New IPEndPoint(Addr, 5060), New IPEndPoint(DestAddr, 5060))
        ' The dialled number is taken from the To header, between "sip:" and "@".
        Dn = GetSubstr(GetSIPLine(LineData, "To:"), "<", ">")
        Dn = GetSubstr(Dn, "sip:", "@")
        msgtype = GetMsgType(LineData)
        If Options.BoolOpt("Debug") Then
            Log("Type=" & msgtype & " DN=" & Dn & " Sent=" & Sent.ToString)
        End If
        Return msgtype
    End Function

    ''' <summary>
    ''' For "SIP/2.0 200 OK" followed by CR this gives "200 OK", and for "INVITE sip:x" it gives
    ''' "INVITE". Text without CR or space makes Substring throw, which returns "".
    ''' </summary>
    Public Function GetMsgType(ByVal Msg As String) As String

        Dim Idx As Integer
        Try
            If (Msg.StartsWith("SIP/2.0")) Then
                Idx = Msg.IndexOf(vbCr)

                Return Msg.Substring(8, Idx - 8)
            Else
                Idx = Msg.IndexOf(" "c)
                Return Msg.Substring(0, Idx)
            End If
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the rest of the header line after the header name, ending at CRLF, which matches the
    ''' line ends CleanUpSIP produces.
    ''' </summary>
    Public Function GetSIPLine(ByVal Msg As String, ByVal Line As String) As String
        ' idx points to the first char of the to
        Dim Idx As Integer = Msg.IndexOf(Line)
        If Idx < 0 Then
            Return ""
        End If
        Return GetSubstr(Msg, Line, vbCrLf)
    End Function
    ''' <summary>
    ''' Throws when no space follows start.
    ''' </summary>
    Public Function UntilSP(ByVal s As String, ByVal start As Integer) As String
        Dim I2 As Integer = s.IndexOf(" "c, start)
        Return s.Substring(start, I2 - start)
    End Function

    ''' <summary>
    ''' Returns the number of SIP messages written to the capture file.
    ''' </summary>
    Public Function Convert_Trace_CAP(ByVal FileNameIn As String, ByVal FileNameOut As String) As Integer
        Dim Cnt As Integer = 0

        Dim LastAdd As String = ""
        Dim TraceAdd As String = ""

        Dim CAP As New clsCAPLogger(FileNameOut, True)

        Dim AllLines() As String = System.IO.File.ReadAllLines(FileNameIn)

        For Each line As String In AllLines
            ' A marker line starts a new block. The previous block is processed when the next
            ' marker arrives, the last one after the loop.
            If line.Contains("___TRACE:__") Then
                TraceAdd = LastAdd
                LastAdd = line
            Else
                ' Each continuation line is joined with a space and a line feed, so the blocks
                ' keep their line structure for CleanUpSIP.
                LastAdd = LastAdd & line & " " & vbLf
                Continue For
            End If
            Cnt = Cnt + TraceBlocktoCAP(TraceAdd, CAP)
        Next
        Cnt = Cnt + TraceBlocktoCAP(LastAdd, CAP)

        CAP.Close()
        Return Cnt
    End Function

    ''' <summary>
    ''' Writes the SIP messages of one trace block and returns how many.
    ''' </summary>
    Private Function TraceBlocktoCAP(ByVal TraceAdd As String, ByVal CAP As clsCAPLogger) As Integer
        Dim Cnt As Integer = 0
        ' Thirty leading spaces push the marker to a positive index and leave room for the fixed
        ' column offsets in PhoneTracetoCAP.
        If TraceAdd.StartsWith("___TRACE:__") Then
            TraceAdd = Space(30) & TraceAdd
        End If
        If TraceAdd.Contains("SIP Messages") Then
            ' Escaped control codes mark syslog format and are turned back into LF, CR and a
            ' space.
            If TraceAdd.Contains("<010>") Then Opt_syslog_format = True Else Opt_syslog_format = False
            If Opt_syslog_format Then
                TraceAdd = Replace(TraceAdd, "<010>", vbLf)
                TraceAdd = Replace(TraceAdd, "<013>", vbCr)
                TraceAdd = Replace(TraceAdd, "<009>", " ")
            End If
            Dim Idx As Integer = TraceAdd.IndexOf("In<----")
            ' Only the first incoming and the first outgoing message of a block are written, so
            ' each block adds 0, 1 or 2.
            If Idx > 0 Then PhoneTracetoCAP(TraceAdd, Idx + 7, False, CAP, "") : Cnt = Cnt + 1
            Idx = TraceAdd.IndexOf("Out--->")
            If Idx > 0 Then PhoneTracetoCAP(TraceAdd, Idx + 7, True, CAP, "") : Cnt = Cnt + 1
        End If
        Return Cnt
    End Function

    ''' <summary>
    ''' Trims each line, drops empty ones and ends lines with CRLF. A blank line is inserted before
    ''' any "v=" line so the SDP body is set apart from the headers; "A\n\nv=0" gives "A", CRLF,
    ''' CRLF, "v=0", CRLF, CRLF.
    ''' </summary>
    Public Function CleanUpSIP(ByVal Msg As String) As String

        Msg = Msg.Replace(ControlChars.FormFeed, ControlChars.Lf)

        Dim SB As New Text.StringBuilder(2000)
        For Each line As String In Msg.Split(ControlChars.Lf)
            line = line.Trim
            If line = "" Then Continue For

            If line.StartsWith("v=") Then
                SB.Append(vbCrLf)
            End If
            SB.Append(line)
            SB.Append(vbCrLf)
        Next
        ' The final CRLF closes the message with an empty line.
        SB.Append(vbCrLf)
        Return SB.ToString
    End Function

End Module
