' Writes network traffic into a libpcap-format capture file and can also filter an existing
' capture into it. The constructor writes the 24-byte global header; each Write method then
' appends one record, either as given or built by FormCapElement, which wraps a payload in a
' record header, a fixed Ethernet header, an IPv4 or IPv6 header and a UDP or TCP header with
' checksums from CheckSumAR. BuildAr turns compact format strings into the bytes of all these
' headers. The stream offset of the latest record is kept so AppendMoretoLastSIPMessage can seek
' back and rewrite it in place, and ReadandMakeCAP copies matching records from another capture
' into the same stream.
Imports PeldaRio.modStrByte
Imports PeldaRio.modGeneral
Public Class clsCAPLogger

    Public ActualFileName As String
    Dim c_BinStream As System.IO.FileStream
    Public c_FileName As String = "" 'FN used to create BinStream


    ''' <summary>
    ''' Number of records written by this instance; every successful write method and each match in
    ''' ReadandMakeCAP adds one. It is never written to the file.
    ''' </summary>
    Dim c_Cnt As Integer = 0
    ''' <summary>
    ''' Stream offset where the most recently written record starts, set before each write so
    ''' AppendMoretoLastSIPMessage can seek back to that record. Close resets it to 0, and
    ''' ReadandMakeCAP does not move it.
    ''' </summary>
    Dim c_LastPostionWritten As Long = 0

    ''' <summary>
    ''' Search patterns for ReadandMakeCAP: the call-id header name (matched case-insensitively in
    ''' GetSIPElement), the SIP/2.0 marker, and the two bytes 08 02 whose next two bytes are read as
    ''' a call reference.
    ''' </summary>
    Dim b_callid() As Byte = StrToByte("call-id:")
    Dim b_sip20() As Byte = StrToByte("SIP/2.0")
    Dim b_Q931() As Byte = {&H8, &H2}

    ''' <summary>
    ''' Selects the transport layout in FormCapElement: UDP gives an 8-byte header, every other
    ''' value takes the 20-byte TCP path, and TPKT also inserts a 4-byte TPKT header before the
    ''' payload.
    ''' </summary>
    Public Enum PktType
        None
        UDP
        TCP
        TPKT

    End Enum

    ''' <summary>
    ''' A failed KillFile throws only when ThrowException is set; otherwise the stream is opened
    ''' over whatever file is there. FileShare.Read lets other readers open the file while it is
    ''' being written.
    ''' </summary>
    Public Sub New(ByVal FileName As String, ByVal ThrowException As Boolean)
        Dim tempAr() As Byte
        If KillFile(FileName) = False Then
            If ThrowException Then
                Throw (New Exception("Unable to Open File " & FileName & " for writing - Please Close it"))
            End If
        End If
        c_Cnt = 0

        c_BinStream = New System.IO.FileStream(FileName, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.Read)
        ActualFileName = FileName


        c_LastPostionWritten = 0
        ' 24-byte pcap global header: the magic number in little-endian order, version 2.4, zero
        ' timezone and accuracy, snapshot length 65535 and link type 1 (Ethernet).
        ReDim tempAr(23)
        BuildAr(tempAr, 0, "D4C3B2 A1 0200 0400 00000000 00000000 ffff0000 01000000")
        c_LastPostionWritten = c_BinStream.Position
        c_BinStream.Write(tempAr, 0, tempAr.Length)
        c_FileName = FileName

    End Sub


    ''' <summary>
    ''' Converts the string with StrToByte and frames it as one UDP record; empty or whitespace-only
    ''' data is logged with its timestamp and nothing is written. Unlike the byte-array overload,
    ''' exceptions here reach the caller.
    ''' </summary>
    Public Sub WriteUDPCapElement(ByVal Data As String, ByVal Numsec As Integer, ByVal USec As Integer, ByVal EP_A As System.Net.IPEndPoint, ByVal EP_B As System.Net.IPEndPoint)
        Dim Ar() As Byte
        Dim res() As Byte

        If Data.Trim.Equals("") Then
            Log("No Data on WriteUPPCapElement date=" & ToDate(Numsec, USec))
            Exit Sub
        End If
        Ar = StrToByte(Data)
        res = FormCapElement(Ar, 0, Ar.Length, Numsec, USec, PktType.UDP, EP_A, EP_B)
        If res Is Nothing Then
            '//FormCapElement has already logged the error
            Exit Sub
        End If
        ' Taking the start offset before writing makes this record the target of
        ' AppendMoretoLastSIPMessage.
        c_LastPostionWritten = c_BinStream.Position
        c_BinStream.Write(res, 0, res.Length)
        c_Cnt = c_Cnt + 1
    End Sub
    ''' <summary>
    ''' Frames ar(Start..Start+Length-1) as one UDP record. A non-positive Length is logged and
    ''' skipped, and any failure while framing or writing is caught and logged with both endpoints
    ''' and the payload text.
    ''' </summary>
    Public Sub WriteUDPCapElement(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal Numsec As Integer, ByVal USec As Integer, ByVal EP_A As System.Net.IPEndPoint, ByVal EP_B As System.Net.IPEndPoint)
        Dim Res() As Byte

        Try
            If Length <= 0 Then
                Log("WriteUPDCAPElement: Bad Len=" & CStr(Length))
                Exit Sub
            End If
            Res = FormCapElement(ar, Start, Length, Numsec, USec, PktType.UDP, EP_A, EP_B)
            If Res Is Nothing Then
                '//FormCapElement has already logged the error
                Exit Sub
            End If
            c_LastPostionWritten = c_BinStream.Position
            c_BinStream.Write(Res, 0, Res.Length)
            c_Cnt = c_Cnt + 1
        Catch ex As Exception
            Log("Error -- Unable to Write Cap Element -- Probabably due to Bad IP Address ipa=" & EP_A.ToString & " ipb=" & EP_B.ToString)
            Log("MSG=" & BytetoStr(ar, Start, Length))

        End Try

    End Sub
    ''' <summary>
    ''' Writes the bytes unchanged, so the caller must supply a complete record including its
    ''' 16-byte record header; it still counts as a record and becomes the append target.
    ''' </summary>
    Public Sub WriteRawCapElement(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer)
        c_LastPostionWritten = c_BinStream.Position
        c_BinStream.Write(ar, Start, Length)
        c_Cnt = c_Cnt + 1
    End Sub
    ''' <summary>
    ''' Frames the payload as TCP carrying a TPKT header; framing errors are logged inside
    ''' FormCapElement and stream errors here, so neither reaches the caller.
    ''' </summary>
    Public Sub WriteTPKTCapElement(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal Numsec As Integer, ByVal USec As Integer, ByVal a_ep As System.Net.IPEndPoint, ByVal b_ep As System.Net.IPEndPoint)
        Dim tpktAr() As Byte

        Try
            tpktAr = FormCapElement(ar, Start, Length, Numsec, USec, PktType.TPKT, a_ep, b_ep)
            If tpktAr Is Nothing Then
                '//FormCapElement has already logged the error
                Exit Sub
            End If
            c_LastPostionWritten = c_BinStream.Position
            c_BinStream.Write(tpktAr, 0, tpktAr.Length)
            c_Cnt = c_Cnt + 1
        Catch ex As Exception
            Log("WriteTPKTCapElement", ex, "Cap File not closed correctly")
        End Try
    End Sub

    ''' <summary>
    ''' Resets the append target and closes the stream; no write method can use this instance
    ''' afterwards.
    ''' </summary>
    Public Sub Close()
        c_LastPostionWritten = 0
        c_BinStream.Close()
    End Sub
    Public Sub Flush()
        c_BinStream.Flush()
    End Sub
    ''' <summary>
    ''' Closing first releases the handle before KillFile deletes the file at ActualFileName.
    ''' </summary>
    Public Sub RemoveFile()
        Close()
        KillFile(ActualFileName)
    End Sub

    ''' <summary>
    ''' Builds one complete pcap record in memory: 16-byte record header, 14-byte Ethernet header,
    ''' IP header (20 bytes IPv4, 40 IPv6), transport header (8 UDP, 20 TCP), 4 more bytes for TPKT,
    ''' then the payload. IPv6 is chosen when either endpoint's address text contains a colon.
    ''' Returns Nothing after logging if any step throws.
    ''' </summary>
    Private Function FormCapElement(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal NumSec As Integer, ByVal Usec As Integer, ByVal Type As PktType, ByVal srcEP As System.Net.IPEndPoint, ByVal destEP As System.Net.IPEndPoint) As Byte()
        Dim res() As Byte
        Dim ipv6 As Boolean = isIPV6(srcEP) Or isIPV6(destEP)
        ' The seconds value is shifted by P_DST_Adjust before it goes into the record header.
        NumSec = NumSec + P_DST_Adjust
        Dim IpLen, TptLen, TotPktlen As Integer
        Dim IpOffset, fltOffset, TptOffset As Integer
        Dim l_udpChecksum As Long
        Dim udpCheckAr() As Byte
        Dim Extralen As Integer


        TotPktlen = 0
        fltOffset = 16
        IpOffset = 14
        IpLen = 20 '//40 for IPV6
        TptLen = 20
        ' TptOffset is not an offset: the S code writes it as the IP protocol or next-header byte,
        ' 6 unless UDP sets 17.
        TptOffset = 6
        Extralen = 0
        If Type = PktType.TPKT Then
            Extralen = 4
        End If
        If ipv6 Then
            IpLen = 40
        End If
        If Type = PktType.UDP Then
            TptLen = 8
            TptOffset = 17
        End If
        ' Example: a 100-byte UDP payload over IPv4 gives TotPktlen 20+8+0+100 = 128, res holds
        ' 16+14+128 = 158 bytes, and both record lengths are 142.
        TotPktlen = IpLen + TptLen + Extralen + Length
        ReDim res(fltOffset + IpOffset + TotPktlen - 1)
        Try


            ' Record header: seconds, microseconds, captured length and original length, the two
            ' lengths equal because nothing is truncated.
            BuildAr(res, 0, "G G G G", NumSec, Usec, TotPktlen + 14, TotPktlen + 14)
            '//Setup Eth Headers as Fixed 


            BuildAr(res, 16, "0001 307b ea00 0015 c500 c0a1 0800")
            ' The Ethernet header at offset 16 uses fixed MAC bytes and type 0800; for IPv6 the
            ' type field at offset 28 is overwritten with 86dd.
            If ipv6 Then
                BuildAr(res, fltOffset + 12, "86dd")
                ' IPv6 header: version 6, payload length TotPktlen - 40, next header, hop limit
                ' 0x10, then both 16-byte addresses.
                BuildAr(res, fltOffset + IpOffset, "60 00 00 00 I S 10 V V", TotPktlen - IpLen, TptOffset, srcEP, destEP)
            Else
                ' IPv4 header with total length, fixed identification, don't-fragment flag, TTL
                ' 0x80, protocol, a zero checksum placeholder and both addresses; its checksum is
                ' then computed over the 20 bytes at offset 30 and stored at offset 40.
                BuildAr(res, fltOffset + IpOffset, "4500 I 05e1 4000 80 S 0000 P P", TotPktlen, TptOffset, srcEP, destEP)
                CheckSumAR(res, fltOffset + IpOffset, 20, fltOffset + IpOffset + 10, 0)
            End If
            If Type = PktType.UDP Then
                ' UDP header at offset 50 (IPv4) or 70 (IPv6): ports, length = payload + 8, and a
                ' zero checksum so the field adds nothing to the sum below.
                BuildAr(res, fltOffset + IpOffset + IpLen, "I I I 0000", srcEP.Port, destEP.Port, Length + 8)

                Dim tempAr(3) As Byte
                ' Partial pseudo-header of a zero byte, protocol 17 and the UDP length; CheckSumAR
                ' returns its unfolded sum as the seed for the UDP checksum, and the checksum it
                ' writes into tempAr is discarded.
                BuildAr(tempAr, 0, "00 11 I", Length + 8)
                l_udpChecksum = CheckSumAR(tempAr, 0, 4, 0, 0)
                Try
                    Array.Copy(ar, Start, res, fltOffset + IpOffset + IpLen + TptLen, Length)
                Catch exp As Exception
                    Log("Bad Copy length=" & CStr(Length) & " res.len=" & CStr(res.Length) & " ar.length=" & CStr(ar.Length) & " start=" & CStr(Start) & "Bad Copy Dump=" & Dump(BytetoStr(ar, Start + Length - 10, 8), False))
                    Array.Copy(ar, Start, res, 58, Length - 1)
                End Try
                If ipv6 = False Then
                    ' Sums from offset 42, the address fields at the end of the IPv4 header,
                    ' through the UDP header and payload (8 + 8 + Length bytes) on top of the
                    ' seed, completing the pseudo-header, and stores the result at offset 56. For
                    ' IPv6 the UDP checksum stays zero.
                    CheckSumAR(res, fltOffset + IpOffset + IpLen - 8, Length + TptLen + 8, fltOffset + IpOffset + IpLen + 6, l_udpChecksum)
                End If
            Else
                '//This Handles TCP
                BuildAr(res, 50, "108d 057b L 00000000 5000fd1b 0000 0000", GetNextSeq(srcEP, destEP, TotPktlen - 40))
                ' The TCP header at offset 50 has fixed port bytes, a sequence number from
                ' GetNextSeq advanced by TotPktlen - 40, zero ack, a 20-byte header length and a
                ' zero checksum at 66. TPKT then adds version 3 and length 4 + payload at 70.
                If Type = PktType.TPKT Then
                    BuildAr(res, 70, "0300 I", 4 + Length)
                End If
                ' The payload follows the TCP header, 4 bytes further on when a TPKT header is
                ' present.
                Array.Copy(ar, Start, res, 70 + Extralen, Length)


                ' TCP pseudo-header: both IPv4 addresses, a zero byte, protocol 6 and the segment
                ' length TotPktlen - 20; only its first 12 bytes are summed, and bytes 12 and 13
                ' just receive the unused checksum.
                udpCheckAr = New Byte(13) {}
                BuildAr(udpCheckAr, 0, "P P 00 06 I 0000", srcEP, destEP, TotPktlen - 20)

                l_udpChecksum = CheckSumAR(udpCheckAr, 0, 12, 12, 0)
                ' Checksums the TCP header and data from offset 50, seeded with the pseudo-header
                ' sum, and stores the result at 66, the TCP checksum field.
                CheckSumAR(res, 50, TotPktlen - 20, 66, l_udpChecksum)
            End If


        Catch ex As Exception
            Log("FormCapElementAr", ex, "")
            Dim DummyAr(15) As Byte
            BuildAr(DummyAr, 0, "G G G G", 0, 0, 0, 0)
            Return Nothing
        End Try



        Return res

    End Function
    ''' <summary>
    ''' Diagnostic only: logs a length mismatch, then every differing byte within the shorter
    ''' array's length.
    ''' </summary>
    Public Sub CompareAR(ByVal ar1() As Byte, ByVal ar2() As Byte)
        Dim i As Integer
        If ar1.Length <> ar2.Length Then
            Log("Length Diff ar1=" & CStr(ar1.Length) & " ar2=" & CStr(ar2.Length))
        End If
        For i = 0 To (Min(ar1.Length, ar2.Length) - 1)
            If ar1(i) <> ar2(i) Then
                Log("Diff at i=" & CStr(i) & " ar1=" & CStr(ar1(i)) & " ar2=" & CStr(ar2(i)))
            End If
        Next
    End Sub
    'AR Needs to be UDP Packet
    Public Sub AppendMoretoLastSIPMessage(ByVal Append() As Byte)
        ' Size of the last record, from its start offset to the current end of the stream.
        Dim previousLen As Integer = CInt(c_BinStream.Position - c_LastPostionWritten)
        ' Buffer for the rewritten record: 58 header bytes (16 record, 14 Ethernet, 20 IPv4, 8
        ' UDP) plus Append, which replaces whatever payload the old record carried from offset 58
        ' on.
        Dim ar(57 + (Append.Length)) As Byte
        Dim mySipLen As Integer
        Dim myipLen As Integer
        Dim ipProto As Integer
        Dim udpCheckAr() As Byte
        Dim l_udpChecksum As Long
        ' The early exits and the rewrite all leave the position at the end of the file again.
        c_BinStream.Position = c_LastPostionWritten

        Try
            ' A previous record longer than the new one can't be overwritten in place, so it is
            ' left untouched.
            If ar.Length < previousLen Then
                Log("AppendMoretoLastSIPMessage Previous Len=" & CStr(previousLen) & " last len=" & ar.Length)
                c_BinStream.Position = c_LastPostionWritten + previousLen
                Exit Sub
            End If
            c_BinStream.Read(ar, 0, previousLen)
            ' The captured and original lengths in the record header must agree, otherwise nothing
            ' is changed.
            mySipLen = ArtoHl(ar, 8)
            myipLen = ArtoHl(ar, 12)
            If (myipLen <> mySipLen) Or (myipLen + 14 = previousLen) Then
                Log("Bad Read from cap file for AppendMoretoLast plen=" & CStr(myipLen) & " octets=" & CStr(mySipLen) & " len=" & CStr(previousLen))
                Exit Sub
            End If
            'IP Protocol Field
            ipProto = ar(39)
            ' Offset 39 is the IPv4 protocol byte (16 + 14 + 9); only UDP records are rewritten.
            If ipProto <> 17 Then   '//IS UDP
                Exit Sub
            End If

            Array.Copy(Append, 0, ar, 58, Append.Length)
            ' Example with a 100-byte Append: ar is 158 bytes, so both record lengths become 142,
            ' the IP total length at 32 becomes 128 and the UDP length at 54 becomes 108. Each
            ' checksum field is zeroed before recomputing so its old value doesn't enter the sum.
            BuildAr(ar, 8, "G G", ar.Length - 16, ar.Length - 16)
            BuildAr(ar, 32, "I", ar.Length - 16 - 14)
            ar(40) = 0 : ar(41) = 0
            ' IPv4 header checksum over offsets 30 to 49, stored at 40.
            CheckSumAR(ar, 30, 20, 40)
            BuildAr(ar, 54, "I", ar.Length - 50)
            ar(56) = 0 : ar(57) = 0
            udpCheckAr = New Byte(3) {}
            ' As in FormCapElement, the UDP checksum is seeded with zero, protocol 17 and the UDP
            ' length, then summed from the addresses at 42 through the payload and stored at 56.
            BuildAr(udpCheckAr, 0, "00 11 I", Append.Length + 8)
            l_udpChecksum = CheckSumAR(udpCheckAr, 0, 4, 0, 0)
            l_udpChecksum = CheckSumAR(ar, 42, Append.Length + 8 + 8, 56, l_udpChecksum)
            c_BinStream.Position = c_LastPostionWritten
            c_BinStream.Write(ar, 0, ar.Length)

        Catch ex As Exception
            Log("AppendMoretoLastSIPMessag", ex, "")
        End Try

        '' Checksum is in 56 57
        'UDP
        'Length is in 54 55
    End Sub
    ''' <summary>
    ''' Computes the ones'-complement checksum of AR(Start..Start+Length-1) read as big-endian
    ''' 16-bit words plus the seed Sum, and writes it big-endian at AR(Position). It returns the raw
    ''' unfolded sum so one call can seed another, as the pseudo-header callers do; an exception
    ''' gives 0.
    ''' </summary>
    Private Function CheckSumAR(ByVal AR() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal Position As Integer, Optional ByVal Sum As Long = 0) As Long
        Static Count As Integer = 0
        Dim k As Integer
        Dim res As Long
        Dim oldSum As Long
        Try
            ' After the loop k is the first unsummed index; for odd Length that is the last byte,
            ' added as a high byte padded with zero. Example: Start 0, Length 5 sums the words at
            ' 0 and 2, then AR(4)*256.
            For k = Start To Start + Length - 2 Step 2
                Sum = Sum + (AR(k) * 256 + AR(k + 1))
            Next
            If k <> Start + Length Then
                Sum = Sum + AR(k) * 256
            End If
            oldSum = Sum
            res = Sum >> 16
            ' Carries above 16 bits are folded back twice; -Sum-1 is the bitwise complement, of
            ' which only the low 16 bits are stored.
            Sum = (Sum And &HFFFF) + (Sum >> 16)
            Sum = (Sum And &HFFFF) + (Sum >> 16)
            Sum = -Sum - 1
            AR(Position) = (Sum >> 8) And &HFF
            AR(Position + 1) = Sum And &HFF
            If Count < 0 Then
                Log("Start=" & CStr(Start) & " len=" & CStr(Length) & " pos=" & CStr(Position) & " sum=" & CStr(Sum) & " res=" & CStr(oldSum) & " ar=" & CStr(AR.Length))
                Count = Count + 1
            End If
            res = oldSum
        Catch ex As Exception
            res = 0
        End Try
        Return res
    End Function
    ''' <summary>
    ''' Returns the current TCP sequence number for the direction EP_A to EP_B, then advances it by
    ''' Increment, so each segment starts where the last one ended. Addresses are keyed by IPtoLong
    ''' and take slots in arrival order; the tables hold 21 slots, and the Static locals persist for
    ''' the life of this logger.
    ''' </summary>
    Public Function GetNextSeq(ByVal EP_A As System.Net.IPEndPoint, ByVal EP_B As System.Net.IPEndPoint, ByVal Increment As Integer) As Integer
        Static IPAr(20) As Long '//Smallest reasonable number
        Static SeqMap(20, 20) As Integer '//Smallest reasonable number
        Static cntr As Integer = 0
        Dim Seq As Integer
        '// A to B

        Dim myA, myB As Long
        Dim indexA, indexB As Integer

        myA = IPtoLong(EP_A)
        myB = IPtoLong(EP_B)
        indexA = Array.IndexOf(Of Long)(IPAr, myA)
        If indexA = -1 Then
            IPAr(cntr) = myA
            indexA = cntr
            cntr = cntr + 1
        End If
        indexB = Array.IndexOf(Of Long)(IPAr, myB)
        If indexB = -1 Then
            IPAr(cntr) = myB
            indexB = cntr
            cntr = cntr + 1
        End If
        Seq = SeqMap(indexA, indexB)
        ' Once the stored value reaches 1677721600 it is returned one last time and the counter
        ' restarts at 0. Example: increments of 100 return 0, 100, 200 on successive calls; the
        ' reverse direction keeps its own counter.
        If Seq < 1677721600 Then
            SeqMap(indexA, indexB) = SeqMap(indexA, indexB) + Increment
        Else
            SeqMap(indexA, indexB) = 0
        End If
        Return Seq
    End Function

    ''' <summary>
    ''' A colon in the address text marks IPv6, since IPv4 dotted form never contains one.
    ''' </summary>
    Public Function isIPV6(ByVal ep As System.Net.IPEndPoint) As Boolean
        Return ep.Address.ToString.Contains(":")

    End Function
    Public Function BuildAr(ByRef ar() As Byte, ByVal Start As Integer, ByVal s As String, ByVal ParamArray Parm() As Object) As Integer
        Dim Param As Integer = 0

        Dim v, hd As Integer
        Dim c As Char
        Dim tempAr() As Byte
        Dim ep As System.Net.IPEndPoint
        hd = -1
        ' Upper-casing lets hex digits and letter codes be written in either case.
        s = UCase(s)


        For Each c In s.ToCharArray
            Select Case c
                Case " "c, "!"c, """"c, "#"c, "$"c, "%"c, "&"c, "'"c, "("c, ")"c, "*"c, "+"c, ","c, "-"c, "."c, "/"c
                    Continue For
                Case "0"c To "9"c
                    v = Asc(c) - 48
                    ' hd holds a pending high nibble, and a byte is stored only when its second
                    ' digit arrives, so "0a" gives 0x0A and a lone trailing digit is dropped.
                    If hd = -1 Then
                        hd = v
                    Else
                        ar(Start) = CByte((hd * 16) + v)
                        hd = -1
                        Start = Start + 1
                    End If
                Case "A"c To "F"c
                    v = Asc(c) - 65 + 10
                    If hd = -1 Then
                        hd = v
                    Else
                        ar(Start) = CByte((hd * 16) + v)
                        hd = -1
                        Start = Start + 1
                    End If
                Case "I"c
                    HtoNs(CUShort(Parm(Param)), ar, Start)
                    Start = Start + 2
                    Param = Param + 1
                Case "L"c
                    HtoNl(CUInt(Parm(Param)), ar, Start)
                    Start = Start + 4
                    Param = Param + 1
                Case "G"c ' Linux
                    HtoLinux(CUInt(Parm(Param)), ar, Start)
                    Start = Start + 4
                    Param = Param + 1


                Case "N"c
                    HtoNs(CUShort(DirectCast(Parm(Param), System.Net.IPEndPoint).Port))
                Case "S"c
                    ar(Start) = CByte(Parm(Param))
                    Start = Start + 1
                    Param = Param + 1
                Case "P"c
                    ep = DirectCast(Parm(Param), System.Net.IPEndPoint)
                    tempAr = ep.Address.GetAddressBytes
                    ' Only a 4-byte address is copied; otherwise the problem is logged and neither
                    ' Start nor the parameter index moves.
                    If tempAr.Length = 4 Then
                        Array.Copy(tempAr, 0, ar, Start, tempAr.Length)
                        Start = Start + 4
                        Param = Param + 1
                    Else
                        Log("Error -- BuildAR Invalid IP type" & Parm(Param).ToString)
                    End If
                Case "V"c
                    ep = DirectCast(Parm(Param), System.Net.IPEndPoint)

                    tempAr = ep.Address.GetAddressBytes
                    If tempAr.Length = 16 Then
                        Array.Copy(tempAr, 0, ar, Start, tempAr.Length)
                    ElseIf ep.Equals(IP8KEP) Then
                        ar(Start + 12) = 8
                    Else
                        Log("Error -- BuildAR Invalid IP type" & Parm(Param).ToString)
                    End If
                    Start = Start + 16
                    Param = Param + 1

            End Select

        Next
        Return Start
    End Function
    ''' <summary>
    ''' Seaches for packets with a specific CallId and create a cap file with them
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <param name="CallIds"></param>
    ''' <returns>The number of matches found</returns>
    ''' <remarks></remarks>
    Public Function ReadandMakeCAP(ByVal FileName As String, ByVal CallIds() As String) As Integer
        ' Matching records are appended whole and unchanged to this logger's own stream, after its
        ' header. Files ending in .gz are decompressed first, and DeCompressgz supplies the byte
        ' count that bounds the scan.
        Dim ar() As Byte
        Dim i_frmLen As Integer
        Dim i_filePos As Integer
        Dim i_Count As Integer
        Dim l_OctSize As Long

        Dim i_nextPos As Integer
        Dim writeLen As Integer
        Dim s_lastpatternSnip As String = ""
        Dim i_sipLen, i_ipLen, i_proto As Integer


        Try
            i_frmLen = 0
            i_filePos = 0
            i_Count = 0
            s_lastpatternSnip = ""

            l_OctSize = 0
            If FileName.ToLower.EndsWith(".gz") = False Then

                Try
                    ar = IO.File.ReadAllBytes(FileName)
                    l_OctSize = ar.Length
                Catch ex As Exception
                    Log("ReadandMakeCap", ex, "Process .cap Can not Open file=" & FileName)
                    Return 0
                End Try
            Else
                ar = DeCompressgz(FileName, l_OctSize)
            End If
            ' Skip the 24-byte global header; input under 50 bytes is rejected.
            i_nextPos = 24
            If ar.Length < 50 Then
                Log("ReadandMakeCAP file --> " & FileName & " not procressed length=" & ar.Length)
                Return 0
            End If
            Do
                i_filePos = i_nextPos
                ' Captured length sits at +8 and original length at +12; a mismatch or a length
                ' above 5000 is treated as corruption and ends the scan, keeping the matches found
                ' so far.
                i_sipLen = ArtoHl(ar, i_nextPos + 8)
                i_ipLen = ArtoHl(ar, i_nextPos + 12)
                If i_sipLen <> i_ipLen Then
                    Log("File Corupt fn=" & FileName & " Octets and Length not identcial in frame " & CStr(i_frmLen) & " Octets=" & CStr(i_sipLen) & " Length=" & CStr(i_ipLen))
                    Exit Do
                ElseIf i_ipLen > 5000 Then
                    Log("File Corupt fn=" & FileName & " Found Very Long packet len=" & CStr(i_ipLen) & " in frame " & CStr(i_frmLen))
                    Exit Do
                Else
                    '//VALID ipPacket
                    i_nextPos = i_nextPos + 30
                    ' i_nextPos now points at the IP header, past the 16-byte record header and
                    ' 14-byte Ethernet header, and writeLen is the IP packet length. The offsets
                    ' below take 20-byte IPv4 and TCP headers, as FormCapElement writes them.
                    writeLen = i_ipLen - 14
                    '//Check to see if we should write it out
                    i_proto = ar(i_nextPos + 9)
                    ' Protocol byte at IP offset 9: 6 is TCP, 0x11 is UDP; other protocols are
                    ' only counted as frames.
                    If (i_proto = &H6) Or (i_proto = &H11) Then
                        If i_proto = &H6 Then   ' TCP 
                            i_nextPos = i_nextPos + 40
                            writeLen = writeLen - 40
                        End If
                        If i_proto = &H11 Then  '//UDP
                            i_nextPos = i_nextPos + 28
                            writeLen = writeLen - 28
                        End If
                        ' A first payload byte of 3 is treated as a TPKT header; the call
                        ' reference length at payload offset 5 must be 2, and the next 15 bits
                        ' (top bit masked off) are compared as decimal text against CallIds by
                        ' linear search.
                        If ar(i_nextPos) = &H3 Then '//TPKT
                            Dim i_call As Integer
                            Dim cr As Integer
                            i_call = i_nextPos + 4
                            If ar(i_call + 1) = &H2 Then
                                cr = NtoHs(ar, i_call + 2) And &H7FFF
                                If Array.IndexOf(CallIds, cr.ToString) >= 0 Then
                                    ' The whole record is copied: its 16-byte header plus the
                                    ' captured length.
                                    c_BinStream.Write(ar, i_filePos, i_ipLen + 16)
                                    i_Count = i_Count + 1
                                    c_Cnt = c_Cnt + 1
                                End If
                            Else
                                Log("Call Reference Does not have a length of 2 msg=" & DumpAr(ar, i_call + 1, 20, True))
                                cr = 0
                            End If
                            Dim msg As Integer
                            msg = ar(i_call + 4)
                        Else

                            Dim j As Integer
                            ' Only payloads containing SIP/2.0 go further; FindStr returns an
                            ' absolute index, so 0 or less means not found.
                            j = FindStr(ar, i_nextPos, writeLen, b_sip20)
                            If j > 0 Then
                                Dim s As String
                                ' A payload starting with two zero bytes is skipped as a
                                ' retransmit, jumping to the next record without counting it as a
                                ' frame.
                                If (ar(i_nextPos) = 0 And ar(i_nextPos + 1) = 0) Then
                                    '//Must be Retransmit
                                    i_nextPos = i_filePos + 16 + i_ipLen
                                    Continue Do
                                Else
                                    s = GetSIPElement(ar, i_nextPos, writeLen, b_callid, False)

                                    ' BinarySearch needs CallIds sorted in default string order,
                                    ' unlike the IndexOf lookups elsewhere in this loop.
                                    If Array.BinarySearch(CallIds, s) >= 0 Then
                                        c_BinStream.Write(ar, i_filePos, i_ipLen + 16)
                                        i_Count = i_Count + 1
                                        c_Cnt = c_Cnt + 1
                                    End If
                                    ' The same payload is also searched for the bytes 08 02 with
                                    ' the two following bytes compared as a call reference, so a
                                    ' record that matches both tests is written twice.
                                    j = FindStr(ar, i_nextPos, writeLen, b_Q931)
                                    If j > 0 Then
                                        Dim refId As Integer
                                        refId = NtoHs(ar, j + 2) And &H7FFF
                                        If Array.IndexOf(CallIds, refId.ToString) >= 0 Then
                                            c_BinStream.Write(ar, i_filePos, i_ipLen + 16)
                                            i_Count = i_Count + 1
                                            c_Cnt = c_Cnt + 1

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    i_frmLen = i_frmLen + 1

                    ' Advance by the record header plus captured length; the loop ends once this
                    ' reaches the data size.
                    i_nextPos = i_filePos + 16 + i_ipLen

                End If

            Loop While i_nextPos < l_OctSize
            lg.LogDebug("Searched " & FileName & " and found " & CStr(i_frmLen) & " records and " & CStr(i_Count) & " matches")
            Return i_Count
        Catch ex As Exception
            Log("ReadandMakeCAP", ex, "Error Making CAP File")
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Returns the value of the header named by StrStart within ar(Start..Start+Length-1): it finds
    ''' the name case-insensitively, takes the text up to the next LF, drops a CR before it and one
    ''' leading space. Example: "Call-ID: abc" followed by CR LF yields "abc". A missing name or LF
    ''' gives an empty string.
    ''' </summary>
    Private Function GetSIPElement(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal StrStart() As Byte, ByVal LogErr As Boolean) As String
        Dim vPos, vEnd As Integer

        vPos = FindStrIgnoreCase(ar, Start, Length, StrStart, LogErr)

        If vPos < 0 Then
            Return ""
        End If
        vPos = vPos + StrStart.Length

        ' Bytes left after the name, so the LF search stays inside the given range.
        Length = Length - (vPos - Start)
        If Length < 0 Then
            Return ""
        End If
        vEnd = FindByte(ar, vPos, Length, &HA)
        If vEnd <= 0 Then
            Return ""
        End If
        If ar(vEnd - 1) = &HD Then
            vEnd = vEnd - 1
        End If
        If ar(vPos) = &H20 Then
            vPos = vPos + 1
        End If
        Return BytetoStr(ar, vPos, vEnd - vPos)


    End Function


End Class
