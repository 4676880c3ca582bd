' Writes network capture files record by record. The constructor writes a 24-byte file header.
' Each Write*CapElement call passes a payload and two endpoints to FormCapElement, which builds a
' 16-byte time/length record header, a fixed link header, an IPv4 or IPv6 header and a UDP or TCP
' header. It lays these out with the BuildAr format language and fills checksums with CheckSumAR.
' c_LastPostionWritten marks where the latest record starts, so AppendMoretoLastSIPMessage can
' reread and rewrite that record in place. ReadandMakeCAP scans an existing capture file and
' copies whole records whose SIP Call-ID or call reference is in a given list.
Option Compare Text
Public Class clsCAPLogger
    Public ActualFileName As String
    ''' <summary>
    ''' FormCapElement gives UDP its own branch; every other value, None included, gets a TCP
    ''' header, and TPKT also puts a 4-byte header ahead of the payload.
    ''' </summary>
    Enum PktType
        None
        UDP
        TCP
        TPKT
    End Enum

    ''' <summary>
    ''' Opened ReadWrite so that AppendMoretoLastSIPMessage can read back the record it rewrites.
    ''' </summary>
    Private c_BinStream As System.IO.FileStream
    Private c_FileName As String = ""
    ''' <summary>
    ''' Counts records written by every write path, including the records ReadandMakeCAP copies; it
    ''' is not incremented when FormCapElement returns Nothing.
    ''' </summary>
    Private c_Cnt As Integer = 0
    ''' <summary>
    ''' Stream offset where the latest record from the Write methods began. ReadandMakeCAP's copies
    ''' do not move it.
    ''' </summary>
    Private c_LastPostionWritten As Long = 0
    ''' <summary>
    ''' Header name that GetSIPElement looks for case-insensitively; the rest of the line after it
    ''' becomes the call id.
    ''' </summary>
    Private b_callid() As Byte = StrToByte("call-id:")
    Private b_sip20() As Byte = StrToByte("SIP/2.0")
    ''' <summary>
    ''' Byte pair searched for inside SIP packets; the two bytes after a match are read as a 15-bit
    ''' call reference.
    ''' </summary>
    Private b_Q931() As Byte = {8, 2}

    Public Sub New(ByVal FileName As String, ByVal ThrowException As Boolean)
        Test()
        ' If KillFile reports failure and ThrowException is False, construction continues and
        ' opens whatever file is already there.
        If Not KillFile(FileName) Then
            If ThrowException Then
                Throw New Exception("Unable to Open File " & FileName & " for writing - Please Close it")
            End If
        End If
        c_Cnt = 0
        ' FileShare.Read lets other processes read the capture while this stream keeps write
        ' access.
        c_BinStream = New System.IO.FileStream(FileName, IO.FileMode.OpenOrCreate, System.IO.FileAccess.ReadWrite, IO.FileShare.Read)
        ActualFileName = FileName
        c_LastPostionWritten = 0
        ' The 24-byte file header comes before every record.
        Dim ar(23) As Byte 'create header
        BuildAr(ar, 0, "D4C3B2 A1 0200 0400 00000000 00000000 ffff0000 01000000")
        ' Position is 0 here, so until the first record is written the header counts as the last
        ' thing written.
        c_LastPostionWritten = c_BinStream.Position
        c_BinStream.Write(ar, 0, ar.Length)

        c_FileName = FileName
    End Sub


    ''' <summary>
    ''' Each character becomes two uppercase hex digits of its Asc code, e.g. "AB" gives "4142", so
    ''' BuildAr can turn the result back into bytes.
    ''' </summary>
    Public Function ConvertStringToHex(ByVal StringToConvert As String) As String
        Dim i As Integer
        Dim HexResult As String = ""
        For i = 1 To Len(StringToConvert)
            HexResult = HexResult & Right("0" & Hex(Asc(Mid(StringToConvert, i, 1))), 2)
        Next
        Return HexResult
    End Function

    ''' <summary>
    ''' Unlike the UDP string overloads, this passes Transaction through to WriteCapElement.
    ''' </summary>
    Public Sub WriteTCPCapElement(ByVal Data As String, ByVal Numsec As Integer, ByVal USec As Integer, ByVal EP_A As Net.IPEndPoint, ByVal EP_B As Net.IPEndPoint, ByVal Transaction As String)
        WriteCapElement(Data, Numsec, USec, EP_A, EP_B, Transaction, PktType.TCP)
    End Sub

    Public Overloads Sub WriteUDPCapElement(ByVal Data As String, ByVal Numsec As Integer, ByVal USec As Integer, ByVal EP_A As Net.IPEndPoint, ByVal EP_B As Net.IPEndPoint)
        WriteUDPCapElement(Data, Numsec, USec, EP_A, EP_B, "")
    End Sub


    Public Overloads Sub WriteUDPCapElement(ByVal Data As String, ByVal Numsec As Integer, ByVal USec As Integer, ByVal EP_A As Net.IPEndPoint, ByVal EP_B As Net.IPEndPoint, ByVal Transaction As String)
        WriteCapElement(Data, Numsec, USec, EP_A, EP_B, "", PktType.UDP)
    End Sub

    ''' <summary>
    ''' Data is converted with StrToByte and framed whole, starting at index 0.
    ''' </summary>
    Public Sub WriteCapElement(ByVal Data As String, ByVal Numsec As Integer, ByVal USec As Integer, ByVal EP_A As Net.IPEndPoint, ByVal EP_B As Net.IPEndPoint, ByVal Transaction As String, ByVal Type As PktType)
        ' Blank or whitespace-only data is logged with its decoded timestamp, and no record is
        ' written.
        If Data.Trim.Equals("") Then
            Log("No Data on WriteCapElement date=" & ToDate(Numsec, USec))
            Exit Sub
        End If
        Dim ar() As Byte = StrToByte(Data)


        Dim bar() As Byte = FormCapElement(ar, 0, ar.Length, Numsec, USec, Type, EP_A, EP_B, Transaction)
        ' Nothing means framing failed, so the file and c_Cnt stay unchanged.
        If bar Is Nothing Then Exit Sub
        ' The start is saved before writing so that AppendMoretoLastSIPMessage can find and reread
        ' this record.
        c_LastPostionWritten = c_BinStream.Position
        c_BinStream.Write(bar, 0, bar.Length)
        c_Cnt += 1
    End Sub



    Public Overloads Sub WriteUDPCapElement(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal Numsec As Integer, ByVal USec As Integer, ByVal EP_A As Net.IPEndPoint, ByVal EP_B As Net.IPEndPoint)
        Try
            ' A zero or negative length is rejected before any framing work.
            If Length <= 0 Then
                Log("WriteUPDCAPElement: Bad Len=" & Length)
                Exit Sub
            End If
            Dim bar() As Byte = FormCapElement(ar, Start, Length, Numsec, USec, PktType.UDP, EP_A, EP_B)
            If bar Is Nothing Then Exit Sub

            c_LastPostionWritten = c_BinStream.Position
            c_BinStream.Write(bar, 0, bar.Length)
            c_Cnt += 1
        Catch ex As Exception
            Log("Error -- Unable to Write Cap Element -- Probabably due to Bad IP Address ipa=" & EP_A.ToString & " ipb=" & EP_B.ToString)
            Log("MSG=" & BytetoStr(ar, Start, Length))
        End Try
    End Sub
    ''' <summary>
    ''' The bytes go to the file as given, with no record header added. The caller supplies a
    ''' complete record if the file is to stay readable.
    ''' </summary>
    Public Sub WriteRawCapElement(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer)
        c_LastPostionWritten = c_BinStream.Position
        c_BinStream.Write(ar, Start, Length)
        c_Cnt += 1

    End Sub

    Public Sub WriteTPKTCapElement(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal Numsec As Integer, ByVal USec As Integer, ByVal a_ep As Net.IPEndPoint, ByVal b_ep As Net.IPEndPoint)
        Try
            ' The TPKT type produces a TCP record with a 4-byte TPKT header before the payload.
            Dim bar() As Byte = FormCapElement(ar, Start, Length, Numsec, USec, PktType.TPKT, a_ep, b_ep)
            If bar Is Nothing Then Exit Sub

            c_LastPostionWritten = c_BinStream.Position
            c_BinStream.Write(bar, 0, bar.Length)
            c_Cnt += 1
        Catch ex As Exception
            Log("WriteTPKTCapElement", ex, "Cap File not closed correctly")
        End Try

    End Sub
    Public Sub Close()
        c_LastPostionWritten = 0
        c_BinStream.Close()
    End Sub

    Private Function FormCapElement(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal NumSec As Integer, ByVal Usec As Integer, ByVal Type As PktType, ByVal srcEP As Net.IPEndPoint, ByVal destEP As Net.IPEndPoint) As Byte()
        Return FormCapElement(ar, Start, Length, NumSec, Usec, Type, srcEP, destEP, "")
    End Function
    ''' <summary>
    ''' Returns one complete record (record header through payload), or Nothing on any exception.
    ''' Every writer checks for Nothing before writing.
    ''' </summary>
    Private Function FormCapElement(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal NumSec As Integer, ByVal Usec As Integer, ByVal Type As PktType, ByVal srcEP As Net.IPEndPoint, ByVal destEP As Net.IPEndPoint, ByVal Transaction As String) As Byte()
        ' If either endpoint is IPv6, the whole packet uses the 40-byte IPv6 layout.
        Dim ipv6 As Boolean = isIPV6(srcEP) Or isIPV6(destEP)
        ' The seconds are shifted by P_DST_Adjust before going into the record header.
        NumSec += P_DST_Adjust
        Dim datalen As Integer = 0
        ' The layout is the record header (16 bytes), then the link header (14), then the IP
        ' header. iptypeofserv holds the transport header length: 20 for TCP, 8 for UDP.
        Dim headerofs As Integer = 16
        Dim ipofs As Integer = 14
        Dim iphdrlen As Integer = 20
        Dim ipprotocol As Integer = 6
        Dim iptypeofserv As Integer = 20
        Dim tpktlen As Integer = 0
        Dim tsipheadlen As String
        If Type = PktType.TPKT Then tpktlen = 4
        If ipv6 Then iphdrlen = 40 'ipv6 is bigger

        If Type = PktType.UDP Then
            iptypeofserv = 8
            ipprotocol = 17
        End If
        ' A transaction takes 4 bytes before the payload. Length grows by 4 and the payload copies
        ' use Length - trlen.
        Dim trlen = 4 'transaction line length
        If Transaction <> "" Then
            Length += trlen
        End If

        ' Example: IPv4 UDP with a 100-byte payload and no transaction gives 20+8+0+100 = 128, so
        ' res holds 16+14+128 = 158 bytes.
        datalen = iphdrlen + iptypeofserv + tpktlen + Length
        Dim res(headerofs + ipofs + datalen - 1) As Byte
        Try
            ' Fields are seconds, microseconds, captured length and original length. Both lengths
            ' are datalen+14, which counts the link header but not the record header (142 in the
            ' example).
            BuildAr(res, 0, "G G G G", NumSec, Usec, datalen + 14, datalen + 14) 'header time
            ' Fixed 14-byte link header; only the ethernet type of IPv6 records differs.
            BuildAr(res, 16, "0001 307b ea00 0015 c500 c0a1 0800") 'mac address
            If ipv6 Then
                BuildAr(res, headerofs + 12, "86dd")
                ' IPv6 header: the payload length excludes the 40-byte header, the protocol goes
                ' in the next-header byte, and a fixed hop-limit byte follows it.
                BuildAr(res, headerofs + ipofs, "60 00 00 00 I S 10 V V", datalen - iphdrlen, ipprotocol, srcEP, destEP)
            Else
                ' The IPv4 total length is datalen. The checksum field is written as 0000 so the
                ' next line can sum the header and store the result at offset 10.
                BuildAr(res, headerofs + ipofs, "4500 I 05e1 4000 80 S 0000 P P", datalen, ipprotocol, srcEP, destEP)
                CheckSumAR(res, headerofs + ipofs, 20, headerofs + ipofs + 10)
            End If


            If Type = PktType.UDP Then


                ' UDP header: source port, destination port, length (payload + 8) and a zero
                ' checksum that is filled in below.
                BuildAr(res, headerofs + ipofs + iphdrlen, "I I I 0000", srcEP.Port, destEP.Port, Length + 8) 'udp header
                Dim tmp(3) As Byte
                ' Pseudo-header partial sum: protocol 0x0011 and the UDP length. The addresses are
                ' left out because the checksum below starts 8 bytes before the UDP header, on the
                ' IPv4 source and destination fields.
                BuildAr(tmp, 0, "00 11 I", Length + 8)
                Dim checksumofTmp As Long = CheckSumAR(tmp, 0, 4, 0)
                Try
                    If Transaction <> "" Then
                        Dim Trline As String = ConvertStringToHex(Transaction)
                        ' The transaction hex bytes come first, and the payload follows 4 bytes
                        ' later.
                        BuildAr(res, headerofs + ipofs + iphdrlen + iptypeofserv, Trline)
                        Array.Copy(ar, Start, res, headerofs + ipofs + iphdrlen + iptypeofserv + trlen, Length - trlen)
                    Else
                        Array.Copy(ar, Start, res, headerofs + ipofs + iphdrlen + iptypeofserv, Length)
                    End If
                Catch ex As Exception
                    ' When the copy throws, the sizes and the last payload bytes are logged and a
                    ' second copy is tried at offset 58 (16+14+20+8). If that also throws, the
                    ' outer Catch returns Nothing.
                    Log("Bad Copy length=" & Length & " res.len=" & res.Length & " ar.length=" & ar.Length & " start=" & Start & "Bad Copy Dump=" & Dump(BytetoStr(ar, Start + Length - 10, 8), False))
                    Array.Copy(ar, Start, res, 16 + 14 + 20 + 8, Length - 1)

                End Try


                If Not ipv6 Then
                    ' IPv4 only: sums the 8 address bytes, the UDP header and the payload, seeded
                    ' with the pseudo-header sum, and stores the result at UDP offset 6. IPv6
                    ' records keep a zero UDP checksum.
                    CheckSumAR(res, headerofs + ipofs + iphdrlen - 8, Length + iptypeofserv + 8, headerofs + ipofs + iphdrlen + 6, checksumofTmp)

                End If
            Else

                ' The TCP header starts at 50 = 16+14+20. The sequence number comes from
                ' GetNextSeq, which advances by datalen-40, the payload size when the IP and TCP
                ' headers are 20 bytes each. 5000 gives a 20-byte header with no flag bits.
                BuildAr(res, 34 + 16, "I I L 00000000 5000fd1b 0000 0000", srcEP.Port, destEP.Port, GetNextSeq(srcEP, destEP, datalen - 40)) 'tcpheader  ' ports   squence,
                If Type = PktType.TPKT Then
                    ' The TPKT header sits right after the 20-byte TCP header at 70. Its length
                    ' field, 4+Length, includes its own 4 bytes.
                    BuildAr(res, 70 + 0, "0300 I", 4 + Length)

                End If
                If Transaction <> "" Then
                    tsipheadlen = ConvertStringToHex(Transaction)
                    BuildAr(res, 70 + tpktlen, tsipheadlen)
                    Array.Copy(ar, Start, res, 70 + tpktlen + trlen, Length - trlen)
                Else

                    Array.Copy(ar, Start, res, 70 + tpktlen, Length)
                End If
                ' Pseudo-header of source address, destination address, zero, protocol 6 and TCP
                ' length (datalen-20). Only the first 12 bytes are summed; bytes 12-13 receive the
                ' discarded folded result.
                Dim v6tmp(13) As Byte 'setup an array to do the checksum
                BuildAr(v6tmp, 0, "P P 00 06 I 0000", srcEP, destEP, datalen - 20)
                Dim checkv6tcp As Long = CheckSumAR(v6tmp, 0, 12, 12)
                ' Sums the TCP header and data from offset 50, seeded with the pseudo-header sum,
                ' and stores the checksum at offset 66, byte 16 of the TCP header.
                CheckSumAR(res, 34 + 16, datalen - 20, 34 + 16 + 16, checkv6tcp)
            End If


            Return res
        Catch ex As System.Exception
            Log("FormCapElementAr", ex, "")
            Dim ar2(15) As Byte
            BuildAr(ar2, 0, "G G G G", 0, 0, 0, 0)

            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Debug helper: logs a length mismatch, then every differing byte within the shorter length.
    ''' </summary>
    Public Sub CompareAR(ByVal ar1() As Byte, ByVal ar2() As Byte)
        If ar1.Length <> ar2.Length Then
            Log("Length Diff ar1=" & ar1.Length & " ar2=" & ar2.Length)
        End If
        For i = 0 To (Min(ar1.Length, ar2.Length) - 1)
            If ar1(i) <> ar2(i) Then
                Log("Diff at i=" & i & " ar1=" & ar1(i) & " ar2=" & ar2(i))
            End If
        Next
    End Sub
    ' assumes that the last created sip message in the file
    Public Sub AppendMoretoLastSIPMessage(ByVal Append() As Byte)
        ' The previous record runs from its saved start to the current stream end, which assumes
        ' nothing else was written after it.
        Dim prevlen As Integer = c_BinStream.Position - c_LastPostionWritten  'get the length of the previous sip message

        ' Size is 58 (record 16 + link 14 + IPv4 20 + UDP 8) plus Append. The bytes of Append
        ' become the whole new payload and replace the old one.
        Dim ar(58 + Append.Length - 1) As Byte
        c_BinStream.Position = c_LastPostionWritten
        Try
            ' The rewrite must be at least as long as the old record so that no old bytes are left
            ' behind; otherwise the file position is restored and nothing changes.
            If ar.Length < prevlen Then
                Log("AppendMoretoLastSIPMessage Previous Len=" & prevlen & " last len=" & ar.Length)
                c_BinStream.Position = c_LastPostionWritten + prevlen
                Exit Sub
            End If
            ' The old record is read into ar so its headers (addresses, ports, link header) are
            ' reused.
            c_BinStream.Read(ar, 0, prevlen)
            Dim octs As Integer = ArtoHl(ar, 8)
            Dim lens As Integer = ArtoHl(ar, 12)
            If Not lens = octs Or lens + 14 = prevlen Then
                Log("Bad Read from cap file for AppendMoretoLast plen=" & lens & " octets=" & octs & " len=" & prevlen)
                Exit Sub
            End If
            ' Byte 39 is the IPv4 protocol field (16+14+9); 17 is UDP.
            Dim proto As Integer = ar(39)
            If proto <> 17 Then Exit Sub 'only do UDP packets
            Array.Copy(Append, 0, ar, 16 + 14 + 20 + 8, Append.Length)
            ' Example: a 100-byte Append gives ar of 158 bytes. The record lengths become 142, the
            ' IP total length 128 (next line) and the UDP length 108.
            BuildAr(ar, 8, "G G", ar.Length - 16, ar.Length - 16)
            BuildAr(ar, 16 + 14 + 2, "I", ar.Length - (16 + 14))
            ' The checksum field is zeroed before recomputing, because CheckSumAR includes it in
            ' the sum.
            ar(16 + 14 + 10) = 0
            ar(16 + 14 + 11) = 0
            CheckSumAR(ar, 16 + 14, 20, 16 + 14 + 10)
            BuildAr(ar, 16 + 14 + 20 + 4, "I", ar.Length - (16 + 14 + 20))
            ' The UDP checksum is zeroed for the same reason before it is recomputed below.
            ar(16 + 14 + 20 + 6) = 0
            ar(16 + 14 + 20 + 7) = 0

            Dim tmp(3) As Byte
            BuildAr(tmp, 0, "00 11 I", Append.Length + 8)
            Dim checksumofTmp As Long = CheckSumAR(tmp, 0, 4, 0)
            ' Seeded with the protocol/length pseudo-header, this sums the addresses (from offset
            ' 42), the UDP header and the payload, Append.Length+16 bytes in all, and stores the
            ' result at offset 56.
            checksumofTmp = CheckSumAR(ar, 16 + 14 + 12, Append.Length + 8 + 8, 16 + 14 + 20 + 6, checksumofTmp)

            ' c_LastPostionWritten stays on this record, so a later call rereads the rewritten
            ' version.
            c_BinStream.Position = c_LastPostionWritten ' back up the file pointer
            c_BinStream.Write(ar, 0, ar.Length)
        Catch ex As Exception
            Log("AppendMoretoLastSIPMessag", ex, "")
        End Try

    End Sub
    ''' <summary>
    ''' Computes the Internet ones-complement checksum and stores it big-endian at Position.
    ''' Example: bytes 01 02 03 give 0x0102+0x0300 = 0x0402, stored as FB FD.
    ''' </summary>
    Private Function CheckSumAR(ByVal AR() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal Position As Integer, Optional ByVal Sum As Long = 0) As Long
        Static logcnt As Integer = 0 ' only log a few
        Try
            Dim i As Integer
            For i = Start To Start + Length - 2 Step 2
                Sum += AR(i) * 256 + AR(i + 1)
            Next
            ' For an odd length, the last byte is added as a high byte padded with zero.
            If i <> Start + Length Then Sum += AR(i) * 256
            Dim res As Long = Sum
            Dim topshort As Long = (Sum >> 16)
            ' Two folds of the carries are enough to bring the sum within 16 bits.
            Sum = (Sum And &HFFFF&) + (Sum >> 16)
            Sum = (Sum And &HFFFF&) + (Sum >> 16)
            Sum = Not Sum
            AR(Position) = (Sum >> 8) And &HFF&
            AR(Position + 1) = Sum And &HFF&
            If logcnt < 0 Then
                Log("Start=" & Start & " len=" & Length & " pos=" & Position & " sum=" & Sum & " res=" & res & " ar=" & AR.Length)
                logcnt += 1
            End If
            ' Returns the raw unfolded sum, not the checksum. That lets a pseudo-header sum seed a
            ' second call through Sum.
            Return res

        Catch ex As Exception
            ' On any exception it returns 0, and the checksum bytes may be left unwritten.
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Returns the current byte count for the source/destination address pair, then advances it by
    ''' Increment. The two directions of a pair are counted separately.
    ''' </summary>
    Public Function GetNextSeq(ByVal EP_A As Net.IPEndPoint, ByVal EP_B As Net.IPEndPoint, ByVal Increment As Integer) As Integer
        ' Static locals in an instance method belong to each logger. The key table holds at most
        ' 21 distinct addresses.
        Static seq As Long() = New Long(20) {}
        Static ctable(20, 20) As Integer
        Static iptab As Integer = 0
        Dim a As Long = IPtoLong(EP_A)
        Dim b As Long = IPtoLong(EP_B)
        Dim ai As Integer = Array.IndexOf(seq, a)
        If ai = -1 Then
            seq(iptab) = a
            ai = iptab
            iptab += 1
        End If
        Dim bi As Integer = Array.IndexOf(seq, b)
        If bi = -1 Then
            seq(iptab) = b
            bi = iptab
            iptab += 1
        End If
        Dim ans As Integer = ctable(ai, bi)

        ' Once a counter reaches &H64000000, it returns that value and restarts the pair at 0
        ' without adding Increment.
        If ans < &H64000000 Then
            ctable(ai, bi) += Increment
            Return ans
        Else
            ctable(ai, bi) = 0
            Return ans
        End If
    End Function
    Public Function isIPV6(ByVal ep As Net.IPEndPoint) As Boolean
        ' Decides by the colon in the address text, which only IPv6 notation contains.
        Return ep.Address.ToString.Contains(":")
    End Function


    ''' <summary>
    ''' Function builds a byte array based on the parameters
    '''              b sets 1 byte to the value of the parameter assumes string is valid Hex
    ''' G            reads 1 parameter sets it to 4 bytes in Linux format 
    ''' I            reads 1 parameter sets it to 2 bytes in Inetword format 
    ''' L            reads 1 parameter sets it to 4 bytes in Inetword format 
    ''' N            a sockaddr_in is passed in.  It reads it port and puts it in net format and ads one to start
    ''' P            ads a sockaddr_in parameter - ads the 4 bytes of the ip address
    ''' S            reads 1 parameter sets it to 1 byte
    ''' V            ads a sockaddr_in parameter - ads the 16 bytes of the ip address, ads 8 if address is valid
    ''' </summary>
    Public Function BuildAr(ByRef ar() As Byte, ByVal Start As Integer, ByVal s As String, ByVal ParamArray Parm() As Object) As Integer
        ' Hex digit pairs become bytes, spaces and the listed punctuation are skipped, and
        ' unlisted letters are ignored. Each letter code consumes the next parameter. Returns the
        ' index after the last byte written. Example: "0300 I" with 8 gives 03 00 00 08.
        Dim param As Integer = 0
        Dim bv As Integer
        Dim curra As Integer = -1
        ' Uppercasing lets lowercase hex such as "86dd" match the A-F case.
        s = UCase(s)
        Dim c As Char
        For Each c In s.ToCharArray
            If Start >= 38 Then Start = Start
            Select Case c
                Case " "
                Case "!"
                Case """"
                Case "#"
                Case "$"
                Case "%"
                Case "&"
                Case "'"
                Case "("
                Case ")"
                Case "*"
                Case "+"
                Case ","
                Case "-"
                Case "."
                Case "/"
                Case "0"c To "9"c
                    bv = Asc(c) - Asc("0"c)
                    ' The first digit of a pair is held in curra as the high nibble; the second
                    ' completes the byte and advances Start.
                    If curra = -1 Then
                        curra = bv
                    Else
                        ar(Start) = CByte(curra * 16 + bv)
                        curra = -1
                        Start += 1
                    End If
                Case "A"c To "F"c
                    bv = Asc(c) - Asc("A"c) + 10
                    If curra = -1 Then
                        curra = bv
                    Else
                        ar(Start) = CByte(curra * 16 + bv)
                        curra = -1
                        Start += 1
                    End If

                Case "I"c
                    HtoNs(Parm(param), ar, Start)
                    Start += 2
                    param += 1
                Case "L"c
                    HtoNl(Parm(param), ar, Start)
                    Start += 4
                    param += 1
                Case "G"c
                    HtoLinux(Parm(param), ar, Start)
                    Start += 4
                    param += 1

                Case "N"c 'uses the port of the IPEndPoint
                    HtoNs(CType(Parm(param), Net.IPEndPoint).Port)
                Case "S"c 'short
                    ' The parameter is converted to Byte, so it must fit in 0-255.
                    ar(Start) = Parm(param)
                    Start += 1
                    param += 1

                Case "P"c ' p - does not handle port (IPv4)
                    Dim ip() As Byte = CType(Parm(param), Net.IPEndPoint).Address.GetAddressBytes
                    If ip.Length = 4 Then
                        Array.Copy(ip, 0, ar, Start, ip.Length)
                        Start += 4
                        param += 1
                    Else
                        Log("Error -- BuildAR Invalid IP type" & Parm(param).ToString)
                    End If
                Case "V"c ' p - does not handle port (IPv6)
                    Dim ep As Net.IPEndPoint = CType(Parm(param), Net.IPEndPoint)
                    Dim ip() As Byte = ep.Address.GetAddressBytes
                    ' A 16-byte address is copied whole. An IPv4 address fills only the last four
                    ' of the 16 bytes and leaves the first twelve as they were.
                    If ip.Length = 16 Then
                        Array.Copy(ip, 0, ar, Start, ip.Length)
                    ElseIf ep.Equals(IP8KEP) Then
                        ar(Start + 12) = 8
                    ElseIf ip.Length = 4 Then
                        ar(Start + 12) = ip(0)
                        ar(Start + 13) = ip(1)
                        ar(Start + 14) = ip(2)
                        ar(Start + 15) = ip(3)
                    Else
                        Log("Error -- BuildAR Invalid IP type" & Parm(param).ToString)
                    End If
                    ' V always advances 16 bytes and one parameter, even after logging an invalid
                    ' address.
                    Start += 16
                    param += 1
            End Select
        Next
        Return Start
    End Function


    ''' <summary>
    ''' Reads and ENET cap file and converts it into a SIP decode file        
    ''' </summary>
    ''' <param name="FileName">Name of the ENET CapFile</param>
    ''' <returns>Number of messages Written</returns>
    ''' <remarks></remarks>
    Public Function ReadandMakeCAP(ByVal FileName As String, ByVal CallIds() As String) As Integer
        ' Walks the records after the 24-byte file header and copies each matching record, header
        ' included, to this logger's file. CallIds must be sorted in the default comparer's order,
        ' because SIP Call-IDs are matched with Array.BinarySearch.
        Try
            Dim StartofContents As Integer
            Dim ar() As Byte 'read the enet file
            Dim tot As Integer = 0
            Dim numwrote As Integer = 0
            Dim proto As String = ""
            Dim datalen As Integer = 0
            ' Files ending in .gz (any case) are decompressed, and DeCompressgz supplies datalen.
            If Not FileName.ToLower.EndsWith(".gz") Then
                Try
                    ar = IO.File.ReadAllBytes(FileName)
                    datalen = ar.Length
                Catch ex As Exception
                    Log("ReadandMakeCap", ex, "Process .cap Can not Open file=" & FileName)
                    Return 0
                End Try

            Else
                ar = DeCompressgz(FileName, datalen)
            End If

            StartofContents = 24
            ' Input under 50 bytes is treated as having no records.
            If ar.Length < 50 Then
                Log("ReadandMakeCAP file --> " & FileName & " not procressed length=" & ar.Length)
                Return 0
            End If

            Do

                Dim StartLine As Integer = StartofContents
                ' Bytes 8 and 12 of each record header are the two length fields. A mismatch, or a
                ' length over 5000, stops the scan but keeps what was already written.
                Dim octs As Integer = ArtoHl(ar, StartofContents + 8)
                Dim iplen As Integer = ArtoHl(ar, StartofContents + 12)
                If octs <> iplen Then
                    Log("File Corupt fn=" & FileName & " Octets and Length not identcial in frame " & tot & " Octets=" & octs & " Length=" & iplen)
                    Exit Do
                ElseIf iplen > 5000 Then
                    Log("File Corupt fn=" & FileName & " Found Very Long packet len=" & iplen & " in frame " & tot)
                    Exit Do
                Else
                    ' 30 = 16-byte record header + 14-byte link header, which puts StartofContents
                    ' on the IPv4 header, whose protocol byte is at +9.
                    StartofContents += 30
                    Dim pktlen As Integer = iplen - 14
                    Dim protclid As Integer = ar(StartofContents + 9)
                    If protclid = 6 Or protclid = 17 Then
                        If protclid = 6 Then
                            ' Both skips assume a 20-byte IP header (plus 20 for TCP or 8 for
                            ' UDP), leaving StartofContents on the payload.
                            StartofContents += 40
                            pktlen -= 40
                        End If
                        If protclid = 17 Then
                            StartofContents += 28
                            pktlen -= 28
                        End If


                        ' A payload starting with 3 takes the call-reference path: byte Ref+1 must
                        ' be 2, and the next two bytes, masked to 15 bits, give the id, compared
                        ' as a decimal string such as "1234".
                        If ar(StartofContents) = 3 Then 'is a Q931
                            Dim Ref As Integer = StartofContents + 4
                            Dim cid As Integer
                            If ar(Ref + 1) = 2 Then 'length of call ref id must be 2 

                                cid = NtoHs(ar, Ref + 2) And 32767
                                If (Array.IndexOf(CallIds, cid.ToString) >= 0) Then
                                    c_BinStream.Write(ar, StartLine, iplen + 16)
                                    numwrote += 1
                                    c_Cnt += 1
                                End If
                            Else
                                Log("Call Reference Does not have a length of 2 msg=" & DumpAr(ar, StartofContents + 5, 20, True))
                                cid = 0
                            End If

                            Dim msgtype As Integer = ar(Ref + 4)
                        Else
                            ' Only packets containing "SIP/2.0" are considered further on this
                            ' path.
                            Dim l As Integer = FindStr(ar, StartofContents, pktlen, b_sip20)
                            If l > 0 Then 'try and filter sip packets
                                ' Payloads whose first two bytes are zero are skipped without
                                ' being counted in tot.
                                If ar(StartofContents) = 0 And ar(StartofContents + 1) = 0 Then
                                    StartofContents = StartLine + 16 + iplen
                                    If StartofContents >= datalen Then Exit Do
                                    Continue Do
                                Else

                                    Dim cid As String = GetSIPElement(ar, StartofContents, pktlen, b_callid, False)
                                    If Array.BinarySearch(CallIds, cid) >= 0 Then
                                        c_BinStream.Write(ar, StartLine, iplen + 16)
                                        numwrote += 1
                                        c_Cnt += 1

                                    End If
                                    ' The call-reference pattern is also tested, independently of
                                    ' the Call-ID match, so one record can be written and counted
                                    ' twice.
                                    Dim pos As Integer = FindStr(ar, StartofContents, pktlen, b_Q931)
                                    If pos > 0 Then 'also grab q931 msg
                                        Dim cid2 As Integer = NtoHs(ar, pos + 2) And 32767
                                        If Array.IndexOf(CallIds, cid2.ToString) >= 0 Then
                                            c_BinStream.Write(ar, StartLine, iplen + 16)
                                            numwrote += 1
                                            c_Cnt += 1

                                        End If

                                    End If


                                End If
                            End If
                        End If
                    End If
                    tot += 1
                    ' The next record starts after this record's 16-byte header and iplen bytes.
                    StartofContents = StartLine + 16 + iplen
                    If StartofContents >= datalen Then Exit Do
                End If

            Loop

            lg.LogDebug("Searched " & FileName & " and found " & tot & " records and " & numwrote & " matches")


            Return numwrote

        Catch ex As Exception
            Log("ReadandMakeCAP", ex, "Error Making CAP File")
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Returns the rest of the line after a header name. Example: "Call-ID: abc\r\n" gives "abc".
    ''' Returns "" when the name or the line end is not found.
    ''' </summary>
    Private Function GetSIPElement(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal StrStart() As Byte, ByVal LogErr As Boolean) As String
        Dim s As Integer = FindStrIgnoreCase(ar, Start, Length, StrStart, LogErr)
        If s < 0 Then
            Return ""
        End If
        s += StrStart.Length
        ' Length is reduced by how far s moved, so the line-end search stays inside the original
        ' range.
        Length -= s - Start
        If Length < 0 Then Return ""

        Dim e As Integer = FindByte(ar, s, Length, &HA)

        If e <= 0 Then Return ""
        ' A CR before the LF is dropped, and one leading space after the colon is skipped.
        If ar(e - 1) = &HD Then e -= 1
        If ar(s) = &H20 Then s += 1
        Return BytetoStr(ar, s, e - s)

    End Function

End Class
