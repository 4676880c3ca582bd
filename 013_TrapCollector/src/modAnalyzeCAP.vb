Option Compare Text
Imports System.Text
Imports System.Net
Imports System.IO
Module modAnalyzeCAP
    ''' <summary>
    ''' Base instant for every seconds count in this module: ToDate adds seconds to it and
    ''' NumSeconds measures seconds back to it, so the two stay inverses of each other.
    ''' </summary>
    Private D_Start As Date = CDate("January 1, 1970 00:00:00 GMT")
    ''' <summary>
    ''' Scale for packing a time into one ULong as seconds * 1,000,000 + microseconds; for example,
    ''' 5 s and 250 µs pack to 5000250.
    ''' </summary>
    Public SecondConv As ULong = 1000000

    ''' <summary>
    ''' Microseconds are turned into fractional milliseconds before being added, so 1500 µs adds 1.5
    ''' ms to the date built from the whole seconds.
    ''' </summary>
    Public Function ToDate(ByVal Seconds As Integer, ByVal USec As Integer) As Date
        Dim ms As Double
        ToDate = DateAdd(DateInterval.Second, Seconds, D_Start)
        ms = CDbl(USec / 1000)

        ToDate = ToDate.AddMilliseconds(ms)

    End Function

    Public Function ToDate(ByVal Seconds As Integer) As Date
        Return DateAdd(DateInterval.Second, Seconds, D_Start)

    End Function
    ''' <summary>
    ''' Splits a packed value back into its parts; 5000250 becomes 5 seconds and 250 microseconds,
    ''' which the two-argument overload then turns into a date.
    ''' </summary>
    Public Function ToDate(ByVal Secs As ULong) As Date
        Dim s As Long = GetSec(Secs)
        Return ToDate(CInt(s), GetUsec(Secs))
    End Function

    ''' <summary>
    ''' Inverse of GetSec and GetUsec; a negative seconds or microseconds argument makes CULng throw
    ''' OverflowException.
    ''' </summary>
    Public Function ToSec(ByVal Numsec As Integer, ByVal Usec As Integer) As ULong
        Return CULng(Numsec) * SecondConv + CULng(Usec)
    End Function

    ''' <summary>
    ''' Reads two little-endian signed 32-bit fields, seconds at Start and microseconds at Start +
    ''' 4, and packs them with the overload above.
    ''' </summary>
    Public Function ToSec(ByVal ar() As Byte, ByVal Start As Integer) As ULong
        Return ToSec(ArtoHI(ar, Start), ArtoHI(ar, Start + 4))
    End Function
    ''' <summary>
    ''' The remainder is always in 0..999999, so it fits an Integer.
    ''' </summary>
    Public Function GetUsec(ByVal Secs As ULong) As Integer
        Return Secs Mod SecondConv
    End Function
    ''' <summary>
    ''' Integer division drops the microseconds; a quotient above Integer.MaxValue makes CInt throw.
    ''' </summary>
    Public Function GetSec(ByVal Secs As ULong) As Integer
        Return CInt(Secs \ SecondConv)
    End Function

    ''' <summary>
    ''' Produces the date text, a dash, and the microseconds padded to six digits (5000250 ends in
    ''' "-000250"); any exception is logged and returned as text instead of thrown.
    ''' </summary>
    Public Function SectoString(ByVal Seconds As ULong) As String
        Try
            Return ToDate(GetSec(Seconds)).ToString & "-" & Format(GetUsec(Seconds), "000000")
        Catch ex As Exception
            Log("SectoString", ex, "")
            Return "Bad Date sec=" & Seconds
        End Try
    End Function
    ''' <summary>
    ''' A blank string counts as now; the text is parsed with CDate, so it follows the current
    ''' culture, and a parse failure or a result outside the Integer range is logged and also falls
    ''' back to now.
    ''' </summary>
    Public Function NumSeconds(ByVal [Date] As String) As Integer
        Dim D2 As Date
        Try
            If [Date].Trim = "" Then Return NumSeconds(Now)
            D2 = CDate([Date])
            Dim NumSec As Long
            NumSec = DateDiff(DateInterval.Second, D_Start, D2)
            Return CInt(NumSec)
        Catch ex As Exception
            Log("Error -- NumSeconds Unable to Convert Date date=" & [Date])
            Return NumSeconds(Now)   ' defaults to now
        End Try
    End Function

    ''' <summary>
    ''' DateDiff counts whole seconds from the base instant; CInt throws for dates too far from it,
    ''' which the Catch turns into the current time.
    ''' </summary>
    Public Function NumSeconds(ByVal [Date] As Date) As Integer
        Try
            Dim NumSec As Long
            NumSec = DateDiff(DateInterval.Second, D_Start, [Date])
            Return CInt(NumSec)
        Catch ex As Exception
            Log("Error -- NumSeconds Unable to Convert Date date=" & [Date].ToString)
            Return NumSeconds(Now)   ' defaults to now
        End Try
    End Function
    ''' <summary>
    ''' Little-endian unsigned read: the byte at Start is least significant, so 01 02 03 04 gives
    ''' &amp;H04030201; Long holds the full 0..4294967295 range.
    ''' </summary>
    Public Function ArtoHl(ByVal ar() As Byte, ByVal Start As Integer) As Long
        Dim ni As Integer
        Dim m1 As Integer
        ni = ar(Start + 3) * &H100 + ar(Start + 2)
        m1 = ar(Start + 1) * &H100 + ar(Start + 0)
        ArtoHl = ni * &H100L * &H100L + m1
    End Function

    ''' <summary>
    ''' Big-endian (network order) 16-bit read: bytes 01 02 give 258.
    ''' </summary>
    Public Function ArtoNs(ByVal ar() As Byte, ByVal Start As Integer) As Integer
        Return ar(Start) * &H100 + ar(Start + 1)
    End Function
    ''' <summary>
    ''' Little-endian 16-bit read: bytes 01 02 give 513.
    ''' </summary>
    Public Function ArtoHs(ByVal ar() As Byte, ByVal Start As Integer) As Integer
        Return (ar(Start + 1) * &H100 + ar(Start))
    End Function
    ''' <summary>
    ''' Same byte order as ArtoHl, but the result is folded into the signed 32-bit range, so FF FF
    ''' FF FF gives -1.
    ''' </summary>
    Public Function ArtoHI(ByVal ar() As Byte, ByVal Start As Integer) As Integer
        Dim ni As Integer
        Dim m1 As Integer
        Dim CC As Long

        ni = ar(Start + 3) * &H100 + ar(Start + 2)
        m1 = ar(Start + 1) * &H100 + ar(Start + 0)
        CC = (ni * &H100L * &H100L + m1)
        ' Values above Integer.MaxValue are shifted down by 2^32 so that CInt cannot overflow.
        If CC > &H7FFFFFFF Then
            Return CInt(CC - &H100000000L)

        End If
        Return CC

    End Function

    ''' <summary>
    ''' Little-endian unsigned 32-bit read; it is the inverse of HtoLinux.
    ''' </summary>
    Public Function ArtoHUI(ByVal ar() As Byte, ByVal Start As Integer) As UInteger
        Dim ni As Integer
        Dim m1 As Integer
        Dim u As UInteger
        ni = ar(Start + 3) * &H100 + ar(Start + 2)
        m1 = ar(Start + 1) * &H100 + ar(Start + 0)
        u = (ni * &H100L * &H100L + m1)
        Return u

    End Function
    ''' <summary>
    ''' Each byte becomes two lowercase hex digits plus a space, trailing space included; bytes 0A
    ''' FF give "0a ff ".
    ''' </summary>
    Public Function ArtoHex(ByVal ar() As Byte, ByVal Start As Integer, ByVal Len As Integer) As String
        Dim sb As New StringBuilder(128)
        Dim i As Integer
        For i = 0 To Len - 1
            sb.Append(ar(i + Start).ToString("x2") & " ")
        Next
        Return sb.ToString


    End Function
    ''' <summary>
    ''' Parses ASCII decimal digits from Start and stops at the first non-digit, so "12a3" yields 12
    ''' and a leading non-digit yields 0.
    ''' </summary>
    Public Function BytetoLng(ByVal b() As Byte, ByVal Start As Integer, ByVal Len As Integer) As Long
        Dim l As Long = 0
        For i As Integer = Start To Start + Len - 1
            If b(i) >= Asc("0") And b(i) < Asc("9") + 1 Then
                l = l * 10 + (b(i) - Asc("0"))
            Else
                Return l
            End If
        Next
        Return l
    End Function

    ''' <summary>
    ''' Writes the value in network byte order, high byte first: &amp;H1234 gives {&amp;H12,
    ''' &amp;H34}.
    ''' </summary>
    Public Function HtoNs(ByVal i As UInt16) As Byte()


        Dim ar(1) As Byte


        ar(1) = CByte(i And &HFF)
        ar(0) = CByte((i >> 8) And &HFF)

        Return ar

    End Function
    ''' <summary>
    ''' Same as the function above, but it writes into the caller's array at Start, which must have
    ''' two bytes of room.
    ''' </summary>
    Public Sub HtoNs(ByVal i As UInt16, ByVal ar() As Byte, ByVal Start As Integer)
        ar(Start + 1) = CByte(i And &HFF)
        ar(Start) = CByte((i >> 8) And &HFF)
    End Sub

    ''' <summary>
    ''' Big-endian 32-bit encoding: &amp;H01020304 gives 01 02 03 04.
    ''' </summary>
    Public Function HtoNl(ByVal i As UInt32) As Byte()


        Dim ar(3) As Byte

        ar(3) = CByte(i And &HFF&)
        ar(2) = CByte((i >> 8) And &HFF&)
        ar(1) = CByte((i >> 16) And &HFF&)
        ar(0) = CByte((i >> 24) And &HFF&)
        Return ar
    End Function

    Public Sub HtoNl(ByVal i As UInt32, ByVal ar() As Byte, ByVal Start As Integer)

        ar(Start + 3) = CByte(i And &HFF&)
        ar(Start + 2) = CByte((i >> 8) And &HFF&)
        ar(Start + 1) = CByte((i >> 16) And &HFF&)
        ar(Start) = CByte((i >> 24) And &HFF&)

    End Sub
    ''' <summary>
    ''' Little-endian encoding, the reverse of HtoNl: &amp;H01020304 is stored as 04 03 02 01.
    ''' </summary>
    Public Sub HtoLinux(ByVal i As UInt32, ByVal ar() As Byte, ByVal Start As Integer)
        ar(Start) = CByte(i And &HFF&)
        ar(Start + 1) = CByte((i >> 8) And &HFF&)
        ar(Start + 2) = CByte((i >> 16) And &HFF&)
        ar(Start + 3) = CByte((i >> 24) And &HFF&)
    End Sub
    ''' <summary>
    ''' Big-endian 16-bit read, the inverse of HtoNs.
    ''' </summary>
    Public Function NtoHs(ByVal ar() As Byte, ByVal start As Integer) As UInt16
        Return (CUShort(ar(start)) * &H100 + CUShort(ar(start + 1)))
    End Function

    Public Function NtoHs(ByVal ar() As Byte) As UInt16
        Return (CUShort(ar(0)) * &H100 + CUShort(ar(1)))
    End Function

    ''' <summary>
    ''' Big-endian unsigned 32-bit read into a Long, the inverse of HtoNl: bytes 01 02 03 04 give
    ''' &amp;H01020304.
    ''' </summary>
    Public Function NtoHl(ByVal ar() As Byte, ByVal Start As Integer) As Long
        Return ((CLng(ar(Start)) * &H100L + CLng(ar(Start + 1))) * &H100 + CLng(ar(Start + 2))) * &H100L + CLng(ar(Start + 3))
    End Function
    ''' <summary>
    ''' Reads big-endian, with the first byte most significant, just like NtoHl.
    ''' </summary>
    Public Function Htol(ByVal ar() As Byte, ByVal Start As Integer) As Long

        Return ((CLng(ar(Start + 0)) * &H100L + CLng(ar(Start + 1))) * &H100 + CLng(ar(Start + 2))) * &H100L + CLng(ar(Start + 3))

    End Function
    Public Function IPtoLong(ByVal ep As System.Net.IPEndPoint) As Long

        Dim i() As Byte = ep.Address.GetAddressBytes
        Dim l As Long
        If i.Length = 4 Then
            Dim b As Byte
            For Each b In i
                l = CLng(l * 256 + CLng(b))
            Next
        Else
            Dim b As Byte
            For Each b In i
                l += CLng(l * 4 + CLng(b))
            Next
        End If
        Return l
    End Function

    Public Function StringToIPAddress(ByVal IPAddress As String) As System.Net.IPAddress
        Try
            StringToIPAddress = System.Net.IPAddress.Parse(IPAddress)
        Catch Ex As Exception
            Log("nada" & Ex.ToString)

            StringToIPAddress = System.Net.IPAddress.Parse(IPAddress)

        End Try

    End Function
    ''' <summary>
    ''' will return true if string is of format ###.###.###.### 
    ''' </summary>
    ''' <param name="s">String</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function isIP(ByVal s As String) As Boolean
        ' A string passes only when it splits on dots into exactly four numeric parts, each in
        ' 0..255, and IPAddress.Parse also accepts it; "10.0.0" fails on the part count, and any
        ' exception yields False.
        Try
            Dim IP As String = s
            Dim sa() As String = IP.Split(".")
            If sa.Length <> 4 Then Return False
            For i As Integer = 0 To 3
                If Not IsNumeric(sa(i)) Then Return False
                If CInt(sa(i)) < 0 Or CInt(sa(i)) > 255 Then Return False
            Next
            Dim i1 As IPAddress = System.Net.IPAddress.Parse(s)
            Return True
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Checks that the capture file exists and is longer than 24 bytes before launching the viewer;
    ''' each problem, including a failed launch, is reported in a message box rather than thrown.
    ''' </summary>
    Public Sub ViewFileinWireShark(ByVal fn As String, Optional ByVal Parms As String = "")

        ' The extra parameters go between the quoted program path and the quoted file name; with
        ' none given, two spaces separate them.
        Dim CmdLine As String = String.Format("""{0}"" {2} ""{1}""", GetWireShark(), fn, Parms)
        Log("Open File ->" & fn & " in Ethereal / Wireshark")
        If Not File.Exists(fn) Then
            MsgBox("File " & fn & " does not exist", MsgBoxStyle.Critical)
            Return
        End If
        If FileLen(fn) <= 24 Then
            MsgBox("Nothing Captured in File=" & fn, , "Try Again")
            Return

        End If
        Try
            modMono.Shell(CmdLine.Trim, AppWinStyle.NormalFocus, False, -1)
        Catch ex As Exception
            MsgBox("Unable to Start WireShark / Etherreal for " & fn, MsgBoxStyle.Exclamation)
        End Try
    End Sub


End Module
