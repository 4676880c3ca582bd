Option Compare Text

Partial Module modAnalyzeCAP
    ''' <summary>
    ''' Epoch that every seconds count in this module is measured from; ToDate adds to it and
    ''' NumSeconds subtracts from it.
    ''' </summary>
    Dim D_Start As DateTime = CDate("January 1, 1970 00:00:00 GMT")
    ''' <summary>
    ''' A packed time stamp is seconds * SecondConv + microseconds, so 5 s and 250 us pack to
    ''' 5,000,250.
    ''' </summary>
    Public SecondConv As ULong = 1000000 'number of microseconds in a second
    'Reset From my Unix Time stamp
    'I store the time as a usinged long.  MSB is the Numbers of Seconds
    'then the next unit32 is the number of Microseconds
    'This means numbers of seconds from 1970 to to the current date  n- date=OS time stamp (sec) * 1,000,000
    'usCurr = usCurr + Microsecond Part of date stamp
    'Function to convert the two pieces back together
    Public Function ToDate(ByVal Seconds As Integer, ByVal USec As Integer) As DateTime
        Dim ms As Double
        Dim dr As DateTime

        dr = DateAdd(DateInterval.Second, Seconds, D_Start)

        ' Dividing by 1000 keeps the fraction, so 1500 us becomes 1.5 ms. AddMilliseconds on .NET
        ' Framework rounds to whole milliseconds, so the last three microsecond digits are
        ' dropped.
        ms = (USec) / 1000 ' calc ms
        dr = dr.AddMilliseconds(ms)
        Return dr
    End Function
    Public Function ToDate(ByVal Seconds As Integer) As DateTime
        Dim dr As DateTime = DateAdd(DateInterval.Second, Seconds, D_Start)
        Return dr
    End Function
    ''' <summary>
    ''' GetSec throws an OverflowException when the seconds part of the packed value is above
    ''' Integer.MaxValue.
    ''' </summary>
    Public Function ToDate(ByVal Secs As UInt64) As DateTime
        Dim NumSec As Long = GetSec(Secs)
        Dim usec As Integer = GetUsec(Secs)
        Return ToDate(CInt(NumSec), usec)
    End Function
    ''' <summary>
    ''' A negative Numsec or Usec makes CULng throw. ToSec(10, 5) gives 10,000,005.
    ''' </summary>
    Public Function ToSec(ByVal Numsec As Integer, ByVal Usec As Integer) As ULong
        Return (CULng(Numsec) * SecondConv) + CULng(Usec)
    End Function
    ''' <summary>
    ''' Reads 8 bytes from Start: a little-endian seconds word, then a little-endian microseconds
    ''' word, as in a pcap record header time stamp.
    ''' </summary>
    Public Function ToSec(ByVal ar() As Byte, ByVal Start As Integer) As ULong
        Dim lng1 As Integer
        Dim Lng2 As Integer
        lng1 = ArtoHI(ar, Start)
        Lng2 = ArtoHI(ar, Start + 4)
        ToSec = ToSec(lng1, Lng2)
    End Function
    ''' <summary>
    ''' The result is always 0 to 999,999; 10,000,005 gives 5.
    ''' </summary>
    Public Function GetUsec(ByVal Secs As UInt64) As Integer
        GetUsec = CInt(Secs Mod SecondConv)
    End Function
    Public Function GetSec(ByVal Secs As UInt64) As Integer
        GetSec = CInt(Secs \ SecondConv)
    End Function
    ''' <summary>
    ''' The date part holds whole seconds only, and the microseconds follow a dash as six digits.
    ''' This never throws: a failure is logged and a "Bad Date" text is returned.
    ''' </summary>
    Function SectoString(ByVal Seconds As ULong) As String
        Dim ex As Exception
        Try
            SectoString = ToDate(GetSec(Seconds)).ToString & "-" & Format(GetUsec(Seconds), "000000")
        Catch ex
            Log("SectoString", ex, "")
            SectoString = "Bad Date sec=" & Seconds
        End Try
    End Function

    ''' <summary>
    ''' Blank text and unreadable text both return the current time, so callers cannot tell bad
    ''' input from now.
    ''' </summary>
    Public Function NumSeconds(ByVal [Date] As String) As Integer
        Dim n As Long
        Dim ex As Exception
        Dim ndate As DateTime
        Try
            'reset to microsofts time
            If [Date].Trim = "" Then
                NumSeconds = NumSeconds(Now())
                Exit Function
            Else
                ndate = CDate([Date])
                ' The week arguments have no effect on a difference in seconds. A difference above
                ' Integer.MaxValue makes CInt throw, which also ends in the current time.
                n = DateDiff(DateInterval.Second, D_Start, ndate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                NumSeconds = CInt(n)
            End If
        Catch ex
            Log("Error -- NumSeconds Unable to Convert Date date=" & [Date])
            NumSeconds = NumSeconds(Now())
        End Try
    End Function
    Public Function NumSeconds(ByVal [Date] As DateTime) As Integer
        Dim n As Long
        Dim ex As Exception
        Try
            'reset to microsofts time
            n = DateDiff(DateInterval.Second, D_Start, [Date], FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            NumSeconds = CInt(n)
        Catch ex
            Log("Error -- NumSeconds Unable to Convert Date date=" & [Date].ToString)
            NumSeconds = NumSeconds(Now())
        End Try
    End Function

    ''' <summary>
    ''' Reads 4 little-endian bytes as an unsigned value in a Long, so bytes 01 00 00 80 give
    ''' 2,147,483,649.
    ''' </summary>
    Public Function ArtoHl(ByVal ar() As Byte, ByVal Start As Integer) As Long
        Dim lng1 As Integer
        Dim Lng2 As Integer
        Lng2 = CInt(ar(Start + 3) * 256 + ar(Start + 2))
        lng1 = CInt(ar(Start + 1) * 256 + ar(Start + 0))
        ArtoHl = CLng(Lng2) * 256 * 256 + lng1
    End Function
    ''' <summary>
    ''' Big-endian (network order) 16 bits: bytes 01 02 give 258.
    ''' </summary>
    Public Function ArtoNs(ByVal ar() As Byte, ByVal Start As Integer) As Integer
        ArtoNs = CInt(ar(Start) * 256 + ar(Start + 1))
    End Function
    ''' <summary>
    ''' Little-endian 16 bits: bytes 01 02 give 513.
    ''' </summary>
    Public Function ArtoHs(ByVal ar() As Byte, ByVal Start As Integer) As Integer
        ArtoHs = CInt(ar(Start + 1) * 256 + ar(Start))
    End Function
    'Gets four bytes returns word 32
    Public Function ArtoHI(ByVal ar() As Byte, ByVal Start As Integer) As Integer
        Dim Lng2 As Integer
        Dim lng1 As Integer
        Dim lng3 As Long
        Dim Limit As Long
        Lng2 = CInt(ar(Start + 3) * 256 + ar(Start + 2))
        lng1 = CInt(ar(Start + 1) * 256 + ar(Start + 0))
        lng3 = CLng(Lng2) * 256 * 256 + lng1
        Limit = 2147483647
        ' Values above Integer.MaxValue wrap to negative as a signed 32-bit read, so
        ' 2,147,483,649 becomes -2,147,483,647 and bytes FF FF FF FF give -1.
        If lng3 > Limit Then
            'return them shifted
            ArtoHI = CInt(lng3 - 4294967296L)
        Else
            ArtoHI = CInt(lng3)
        End If
    End Function
    ''' <summary>
    ''' Same little-endian read as ArtoHl, but returned as UInteger over 0 to 4,294,967,295 without
    ''' the ArtoHI wrap to negative.
    ''' </summary>
    Public Function ArtoHUI(ByVal ar() As Byte, ByVal Start As Integer) As UInteger
        Dim SdpObject As Integer
        Dim lng1 As Integer
        Dim lng2 As Long
        SdpObject = CInt(ar(Start + 3) * 256 + ar(Start + 2))
        lng1 = CInt(ar(Start + 1) * 256 + ar(Start + 0))
        lng2 = CLng(SdpObject) * 256 * 256 + lng1
        Return CUInt(lng2)
    End Function
    'returns a string of Hex values
    Public Function ArtoHex(ByVal ar() As Byte, ByVal Start As Integer, ByVal Len As Integer) As String
        Dim sb As New System.Text.StringBuilder(128)
        Dim i As Integer
        For i = 0 To Len - 1
            sb.Append(ar(i + Start).ToString("x2") & " ")
        Next i
        Return sb.ToString
    End Function

    Public Function BytetoLng(ByVal b() As Byte, ByVal Start As Integer, ByVal Len As Integer) As Long
        Dim ret As Long = 0
        Dim i As Integer
        For i = Start To Start + Len - 1
            ' Only ASCII digits count and the first other byte ends the number, so "12a" gives 12
            ' and a leading non-digit gives 0.
            If b(i) >= 48 And b(i) < 58 Then
                ret = (ret * 10) + CLng(b(i) - 48)
            Else
                Return ret
            End If
        Next
        Return ret
    End Function
    '/*
    '*    Byte order conversion stuff
    '*
    '*    Htons - convert a short from host to network byte order
    '*    Htonl - convert a long from host to network byte order
    '*    Ntohs - convert a short from network to host byte order
    '*    Ntohl - convert a long from network to host byte order
    '*/
    Public Function HtoNs(ByVal i As UInt16) As Byte()
        Dim p(1) As Byte
        p(1) = CByte(i And 255)
        p(0) = CByte((i >> 8) And 255)
        HtoNs = p
    End Function
    Public Sub HtoNs(ByVal i As UInt16, ByVal ar() As Byte, ByVal Start As Integer)
        ar(Start + 1) = CByte(i And 255)
        ar(Start) = CByte((i >> 8) And 255)
    End Sub
    ''' <summary>
    ''' Most significant byte first: &amp;H01020304 gives 01 02 03 04.
    ''' </summary>
    Public Function HtoNl(ByVal i As UInt32) As Byte()
        Dim p(3) As Byte
        p(3) = CByte(i And &HFF)
        p(2) = CByte(((i >> 8) And &HFF))
        p(1) = CByte(((i >> 16) And &HFF))
        p(0) = CByte(((i >> 24) And &HFF))
        HtoNl = p
    End Function
    Public Sub HtoNl(ByVal i As UInt32, ByVal ar() As Byte, ByVal Start As Integer)
        ar(Start + 3) = CByte(i And &HFF)
        ' Shift binds tighter than And in VB, so this matches the bracketed form in HtoNl.
        ar(Start + 2) = CByte(i >> 8 And &HFF)
        ar(Start + 1) = CByte(i >> 16 And &HFF)
        ar(Start + 0) = CByte(i >> 24 And &HFF)
    End Sub
    ''' <summary>
    ''' Writes the least significant byte first, the reverse of HtoNl.
    ''' </summary>
    Public Sub HtoLinux(ByVal i As UInt32, ByVal ar() As Byte, ByVal Start As Integer)
        ar(Start + 0) = CByte(i And &HFF)
        ar(Start + 1) = CByte(i >> 8 And &HFF)
        ar(Start + 2) = CByte(i >> 16 And &HFF)
        ar(Start + 3) = CByte(i >> 24 And &HFF)
    End Sub
    Public Function NtoHs(ByVal ar() As Byte, ByVal start As Integer) As UInt16
        Dim i As UInt16
        i = CUShort(ar(start) * 256 + ar(start + 1))
        NtoHs = i
    End Function
    Public Function NtoHs(ByVal ar() As Byte) As UInt16
        Dim i As UInt16
        i = CUShort(ar(0) * 256 + ar(1))
        NtoHs = i
    End Function
    Public Function NtoHl(ByVal ar() As Byte, ByVal Start As Integer) As Long
        ' The result is never negative and ranges from 0 to 4,294,967,295.
        NtoHl = (((CLng(ar(Start)) * 256 + CLng(ar(Start + 1))) * 256 + CLng(ar(Start + 2))) * 256 + CLng(ar(Start + 3)))
    End Function
    ''' <summary>
    ''' Same byte order as NtoHl, with the first byte most significant.
    ''' </summary>
    Public Function Htol(ByVal ar() As Byte, ByVal Start As Integer) As Long
        Htol = (((CLng(ar(Start + 0)) * 256 + CLng(ar(Start + 1))) * 256 + CLng(ar(Start + 2))) * 256 + CLng(ar(Start + 3)))

    End Function
    'Very interesting algorithim to turn the IP address to a long
    'a[0] * 256 * 256 * 256 + a[1] * 256 * 256 + a[2] * 256 + a[3]
    Public Function IPtoLong(ByVal ep As System.Net.IPEndPoint) As Long
        Dim a() As Byte
        Dim b As Byte
        Dim ret As Long
        a = ep.Address.GetAddressBytes
        If a.Length = 4 Then
            For Each b In a
                ret = (ret * 256) + b
            Next
        Else
            ' Other lengths compute ret * 5 + b. The result cannot be turned back into an address,
            ' and different addresses can give the same value.
            For Each b In a
                ret += (ret * 4) + b
            Next
        End If
        Return ret

    End Function
    ''' <summary>
    ''' Only dotted four-part IPv4 text passes. IPv6 text and Nothing return False, because any
    ''' exception falls through to False.
    ''' </summary>
    Public Function isIP(ByVal s As String) As Boolean
        Dim sp() As String
        Dim i As Integer
        Dim ip As System.Net.IPAddress
        Try
            sp = s.Split("."c)
            If sp.Length <> 4 Then Return False
            For i = 0 To 3
                If Not IsNumeric(sp(i)) Then Return False
                If CInt(sp(i)) < 0 Or CInt(sp(i)) > 255 Then Return False
            Next
            ' Parse rejects forms that the part checks let through; its exception is caught and
            ' gives False.
            ip = System.Net.IPAddress.Parse(s)
            'just incase "123." was entered
            Return True
        Catch
        End Try
        Return False
    End Function
    Public Sub ViewFileinWireShark(ByVal fn As String, Optional ByVal Parms As String = "")

        Dim cmd As String
        ' Parms goes between the quoted program path and the quoted file name.
        cmd = String.Format("""{0}"" {2} ""{1}""", GetWireShark, fn, Parms)
        Log("Open File ->" & fn & " in Ethereal / Wireshark")
        If Not IO.File.Exists(fn) Then
            'maybe somebody delete it on us
            MsgBox("File " & fn & " does not exist", MsgBoxStyle.Critical)
            Exit Sub
        End If
        ' 24 bytes is the size of a pcap file header, so a file this small holds no packets.
        If FileLen(fn) <= 24 Then
            'only has a head in it
            MsgBox("Nothing Captured in File=" & fn, , "Try Again")
            Exit Sub
        End If
        Try
            ' Shell does not wait for Wireshark to exit. A missing program throws and is reported
            ' here.
            Shell(cmd.Trim, AppWinStyle.NormalFocus)
        Catch
            MsgBox("Unable to Start WireShark / Etherreal for " & fn, MsgBoxStyle.Exclamation)
        End Try
    End Sub

End Module
