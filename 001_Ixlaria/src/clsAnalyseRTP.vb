' Reads packet-capture files as raw bytes, walks each record, strips the link, IP and TCP or UDP
' headers, and groups RTP and RTCP packets by source and destination endpoint into nested
' clsRTPStream objects. AnalyzeFiles opens one Summary.csv in the folder of the first file,
' processes every file in order, and then has each stream write a Finish row before the CSV is
' closed. ProcessCAPMessage stores the current packet's time and record number in parent fields,
' and the streams read them through c_Parent. The stream update methods must therefore run only
' right after those fields are set. Streams persist across all files of one AnalyzeFiles call.
Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Math

Public Class clsAnalyseRTP

    ''' <summary>
    ''' Time of the packet being processed, set by ProcessCAPMessage and read by clsRTPStream for
    ''' deltas and CSV rows.
    ''' </summary>
    Dim c_Usec As Integer = 0
    Dim c_NumSec As Integer = 0
    Dim c_CAP As clsCAPLogger
    Dim c_CSV As clsCSVLogger
    ''' <summary>
    ''' Keyed by "source endpoint,destination endpoint", so the two directions of one call are
    ''' separate streams.
    ''' </summary>
    Dim c_Streams As New Hashtable
    ''' <summary>
    ''' Reset for each file in ProcessCapFile, so Record numbers in the CSV restart with every file.
    ''' </summary>
    Dim c_MessageCount As Integer = 0


    Public Sub AnalyzeFiles(ByVal FileNames As String())

        If FileNames.Length <= 0 Then Exit Sub

        Dim Path1 As String = System.IO.Path.GetDirectoryName(FileNames(0))

        ' CommonFields supplies the first six columns, and each WriteValues call adds Delta, Type,
        ' Sequence and Data.
        c_CSV = New clsCSVLogger(Path1 & "\Summary.csv", "Record,Time,Usec,Relative,Source,Destination,Delta (MS),Type,Sequence,Data")
        If c_CSV Is Nothing Then Exit Sub

        Dim cnt As Integer
        For Each FN As String In FileNames
            modGeneral.Log("Analyse File=" & FN & " RTP Files")
            cnt = ProcessCapFile(FN)
            modGeneral.Log("Complete Process " & FN & " with " & cnt & " records")
            My.Application.DoEvents()
        Next

        ' Finish rows are written only after every file is read, so a stream spanning several
        ' files is summarised once.
        For Each Stream As clsRTPStream In c_Streams.Values
            Stream.Complete()
        Next
        c_CSV.Close()

    End Sub

    ''' <summary>
    ''' Returns the number of records read, or 0 when the file is missing (Exit Function leaves the
    ''' default) or an exception occurs.
    ''' </summary>
    Public Function ProcessCapFile(ByVal FileName As String) As Integer

        Try

            If File.Exists(FileName) = False Then Exit Function

            Dim Data() As Byte = File.ReadAllBytes(FileName)
            c_MessageCount = 0
            Return AnalyzeCap(Data, Data.Length, 0, FileName)

        Catch Excep As Exception

            Log("clsRTP.ProcessCapFile", Excep, "")

            Return 0

        End Try

    End Function

    ''' <summary>
    ''' Start of 24 skips the file header; each record then has a 16-byte header whose offsets 8 and
    ''' 12 hold the captured and original lengths, followed by the frame.
    ''' </summary>
    Private Function AnalyzeCap(ByVal ar() As Byte, ByVal Length As Integer, ByVal StartOffset As Integer, ByVal FileName As String) As Integer

        Dim Start As Integer = 24

        Dim Octets As Integer, Len1 As Integer, NewLength As Integer
        Try

            ' A 24-byte file is a header with no records and returns 0 silently; any other length
            ' up to 60 is logged as corrupt.
            If Length <= 60 Then
                If Length <> 24 Then LOG("Error -- CAP File " & FileName & " is Corupt or not a CAP File len=" & Length)
                Return 0
            End If

            ' A StartOffset above 24 is checked against byte 3 of the first record header, and is
            ' moved back one byte when that byte differs.
            Dim FirstByte As Byte = ar(Start + 3)
            If StartOffset > 24 Then
                If StartOffset <> 0 Then
                    If ar(StartOffset + 3) = FirstByte Then
                        LOG("Partial -- No Adjust for file=" & FileName & " Offset=" & StartOffset)
                    Else
                        StartOffset -= 1
                        LOG("Partial -- Will Adjust Offset by -1 for file=" & FileName & " Offset=" & StartOffset)
                    End If
                    Start = StartOffset
                End If
            End If

            Do While Start + 1 < Length

                Octets = ArtoHl(ar, Start + 8)
                NewLength = ArtoHl(ar, Start + 12)
                If Octets <> NewLength Then LOG("Octets and Length not identical in frame " & c_MessageCount & " Octets=" & Octets & " Length=" & NewLength & " for Cap File " & FileName)

                ' A length outside 16..5000 aborts the whole file with 0, even when earlier
                ' records were already processed.
                If NewLength <= 15 Or NewLength > 5000 Then
                    Log("Error -- Cap File " & FileName & " is Corupt or not a CAP File len=" & NewLength)
                    Return 0
                End If

                c_MessageCount += 1

                Len1 += Octets

                ' Skips the 16-byte record header and a 14-byte Ethernet header, so the message
                ' length is the captured length minus 14.
                ProcessCAPMessage(ar, Start + 16 + 14, Octets - 14, FileName)

                ' Example: a record at 24 with Octets 214 puts the next record at 24+16+214 = 254.
                Start += 16 + Octets

            Loop

        Catch ex As Exception

            Log("AnalyzeCap", ex, "Start=" & Start & " ar len=" & Length)
            Return 0

        End Try

        Return c_MessageCount

    End Function

    Private Sub ProcessCAPMessage(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal FileName As String)

        If Length < 0 Or Length + Start > Ar.Length Then
            LOG("Error -- In file " & FileName & " read beyond end of file")
            Exit Sub
        End If

        Static LastByte As Integer = 0

        Dim X As Integer = Ar(Start)

        ' Start-30 steps back over the Ethernet and record headers to the record's seconds field,
        ' and Start-26 to its microseconds; 3600 seconds is added to every timestamp.
        c_NumSec = ArtoHI(Ar, Start - 30) + 3600
        c_Usec = ArtoHI(Ar, Start - 26)

        Dim TimeStart As Integer = Start

        ' When the frame begins with &HA8, four bytes are skipped before the IP header is looked
        ' for.
        If Ar(Start) = &HA8 Then
            Start += 4
            Length -= 4
        End If

        Dim Has0800 As Boolean = False
        ' &H45 is an IPv4 header of 20 bytes; a leading &H08 shifts two bytes, and anything else
        ' is dropped.
        If Ar(Start) <> &H45 Then
            If Ar(Start) = &H8 Then
                Start += 2
                Length -= 2
                TimeStart += 2
                Has0800 = True
            Else
                LastByte = 0
                Exit Sub
            End If
        End If

        Dim Adsphdr As Integer = Start

        ' Byte 9 of the IPv4 header is the protocol: 6 for TCP, 17 for UDP.
        Dim Protocol As Integer = Ar(Start + 9)
        If Protocol <> 6 And Protocol <> 17 Then
            LastByte = 0
            Exit Sub
        End If

        If Protocol = 6 Then
            ' The TCP data offset is the high nibble of header byte 12, counted in 4-byte words;
            ' for example &H50 gives 5*4 = 20, so Start moves 20+20 = 40.
            Dim TCPHeader As Integer = (Ar(Adsphdr + 20 + 12) \ &H10) * 4
            Start += 20 + TCPHeader
            Length -= 20 + TCPHeader
        End If

        If Protocol = 17 Then
            ' A 20-byte IP header plus an 8-byte UDP header.
            Start += 28
            Length -= 28
        End If

        Dim IPA, IPB As Net.IPEndPoint
        IPA = IPNullEP
        IPB = IPNullEP

        ' Addresses sit at IP offsets 12 and 16, and ports at 20 and 22, the first bytes of the
        ' TCP or UDP header after a 20-byte IP header. A short frame keeps IPNullEP for both, so
        ' all such packets share one key.
        If Adsphdr + 24 <= Ar.Length Then
            IPA = New System.Net.IPEndPoint(Net.IPAddress.Parse(TempGetIP(Ar, Adsphdr + 12)), NtoHs(Ar, Adsphdr + 20))
            IPB = New System.Net.IPEndPoint(Net.IPAddress.Parse(TempGetIP(Ar, Adsphdr + 16)), NtoHs(Ar, Adsphdr + 22))
        Else
            Log("Unable to Find IP address length=" & Length)
        End If

        Dim Hash As String = IPA.ToString & "," & IPB.ToString

        LastByte = 0

        ' A first byte of &H80 or &H81 has version 2 in its top two bits; a stream is created for
        ' either, even if no update follows.
        If Length > 0 AndAlso (Ar(Start) = &H80 Or Ar(Start) = &H81) Then
            Dim Stream As clsRTPStream
            If c_Streams.ContainsKey(Hash) Then
                Stream = c_Streams(Hash)
            Else
                Stream = New clsRTPStream(c_CSV, IPA.ToString, IPB.ToString, Me)
                c_Streams.Add(Hash, Stream)
            End If
            ' RTP is counted only when the second byte is 8, meaning marker clear and payload type
            ' 8.
            If Ar(Start) = &H80 And Ar(Start + 1) = 8 Then
                Stream.RTPUpdate(Ar, Start)
            End If
            If Ar(Start) = &H81 Then
                Stream.RTCPUpdate(Ar, Start)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a dotted address string from four consecutive bytes.
    ''' </summary>
    Function TempGetIP(ByVal ar() As Byte, ByVal Start As Integer) As String
        Return ar(Start) & "." & ar(Start + 1) & "." & ar(Start + 2) & "." & ar(Start + 3)
    End Function

    ''' <summary>
    ''' One instance per endpoint pair; it tracks sequence and timing and writes rows to the shared
    ''' CSV logger.
    ''' </summary>
    Public Class clsRTPStream


        ''' <summary>
        ''' -1 makes sequence 0 the expected first value and follows the 65535 wrap.
        ''' </summary>
        Private c_LastSEQ As Integer = -1
        Private c_LastTime As Long = 0
        Private c_TotalCnt As Integer = 0
        Private c_ErrorCnt As Integer = 0
        Private c_LastNumSec As Integer
        Private c_LastUSec As Integer

        Dim c_CSV As clsCSVLogger
        Dim c_Parent As clsAnalyseRTP
        ''' <summary>
        ''' #1/1/1980# marks a start time that has not been set yet.
        ''' </summary>
        Private c_StartDate As Date = #1/1/1980#
        Dim c_IPA As String
        Dim c_IPB As String

        Public Sub New(ByVal CSV As clsCSVLogger, ByVal IPA As String, ByVal IPB As String, ByVal Parent As clsAnalyseRTP)
            c_CSV = CSV
            c_IPA = IPA
            c_IPB = IPB
            c_Parent = Parent
        End Sub

        Public Function RTPUpdate(ByVal Ar() As Byte, ByVal Start As Integer) As String

            With c_Parent

                Dim Sequence As Integer
                Dim Extra As String = ""
                Dim Loss1 As String = ""

                ' Absolute time in microseconds.
                Dim Time As Long = .c_NumSec * 1000000L + .c_Usec
                Dim DiffFromLast As Long

                ' Seeding the first packet 20000 µs back makes its delta exactly 20 ms.
                If c_LastTime = 0 Then
                    c_LastTime = Time - 20000
                End If

                DiffFromLast = Time - c_LastTime

                ' Deltas between 5 ms and 35 ms pass; for example 40000 µs gives |40000-20000| =
                ' 20000 > 15000, which is Bad Delta.
                If Abs(DiffFromLast - 20000) > 15000 Then
                    Extra = "Bad Delta"
                End If

                c_LastTime = Time

                Sequence = ArtoNs(Ar, Start + 2)

                ' Example: last 100 and now 103 gives Loss= 2. A first packet other than 0 still
                ' counts as an error, though its row is labelled Start.
                If Sequence <> c_LastSEQ + 1 Then
                    Extra = "Bad Seq"
                    Loss1 = "Loss= " & Sequence - c_LastSEQ - 1
                    c_ErrorCnt += 1
                End If

                ' Counts 0, 3000 and 6000 with no other label get a Normal row as a periodic
                ' marker.
                If c_TotalCnt Mod 3000 = 0 And Extra = "" Then
                    Extra = "Normal"
                End If

                ' After 65535 the expected next sequence becomes 0.
                If Sequence = 65535 Then
                    c_LastSEQ = -1
                Else
                    c_LastSEQ = Sequence
                End If

                If c_TotalCnt = 0 Then
                    Extra = "Start"
                    DiffFromLast = 0
                    c_StartDate = ToDate(.c_NumSec, .c_Usec)
                End If
                c_TotalCnt += 1

                If Extra <> "" Then
                    ' A delta of 20000 µs is written as 20.
                    c_CSV.WriteValues(CommonFields, Format(DiffFromLast / 1000, "###.##"), Extra, Sequence.ToString, Loss1)
                End If

                c_LastNumSec = .c_NumSec
                c_LastUSec = .c_Usec

                Return ""

            End With

        End Function

        Public Function RTCPUpdate(ByVal Ar() As Byte, ByVal Start As Integer) As String

            If c_StartDate = #1/1/1980# Then
                c_StartDate = ToDate(c_Parent.c_NumSec, c_Parent.c_Usec)
            End If

            ' Joins the 16-bit value at offset 33 with byte 35 into a 24-bit count; the sequence
            ' is read at offset 38.
            Dim pkt_cumulative As Integer = ((ArtoNs(Ar, Start + 33)) * &H100) + Ar(Start + 35)
            Dim highest_seq_no As Integer = ArtoNs(Ar, Start + 38)

            c_CSV.WriteValues(CommonFields, "0.0", "RTCP", highest_seq_no.ToString, "Loss=" & pkt_cumulative)

            c_TotalCnt += 1
            ' The next RTP packet is checked against this sequence.
            c_LastSEQ = highest_seq_no

            Return ""

        End Function

        Public Function Complete() As String

            ' A stream with no rows writes no Finish line.
            If c_TotalCnt = 0 Then Return ""
            c_CSV.WriteValues(CommonFields(True), "0.0", "Finish", c_LastSEQ.ToString, "Count=" & c_TotalCnt & ", Errors=" & c_ErrorCnt)

            Return ""

        End Function

        Public Function CommonFields(Optional ByVal Last As Boolean = False) As String

            Dim D As Date
            Dim Time1 As String
            If Last Then
                ' Last uses the time saved by RTPUpdate, which stays unset for RTCP-only streams.
                D = ToDate(c_LastNumSec)
                Time1 = D.ToString & "," & c_LastUSec.ToString
            Else
                D = ToDate(c_Parent.c_NumSec)
                Time1 = D.ToString & "," & c_Parent.c_Usec.ToString
            End If

            ' Produces Record, Time, Usec, Relative, Source and Destination.
            Return c_Parent.c_MessageCount.ToString & "," & Time1 & "," & If(Last, RelativeTime(ToDate(c_LastNumSec, c_LastUSec)), RelativeTime()) & "," & c_IPA & "," & c_IPB

        End Function

        Public Function RelativeTime() As String
            Return RelativeTime(ToDate(c_Parent.c_NumSec, c_Parent.c_Usec))
        End Function

        Private Function RelativeTime(ByVal D As Date) As String

            Dim Second As Double = (D - c_StartDate).TotalSeconds
            ' Example: 3725.25 s after start formats as "01:02:05-250".
            Dim MS As Long = ((D - c_StartDate).Milliseconds Mod 1000)

            Return String.Format("{0:00}:{1:00}:{2:00}", Fix(Second) \ 3600, (CLng(Fix(Second)) Mod 3600) \ 60, CLng(Fix(Second)) Mod 60) & "-" & Format(MS, "000")

        End Function

    End Class

End Class
