' Byte-level helpers for building and reading packet buffers. They convert 16- and 32-bit integers
' to and from big-endian (network) or little-endian byte order, turn ASCII bytes into strings and
' back, search byte ranges, make hex or printable dumps, convert IPv4 dotted strings to and from
' UInt32, compute the internet checksum and keep sequence counters for address pairs. BuildAr
' reads a format string and writes bytes through HtoNs, HtoNl and HtoLinux, and ArSubString uses
' the string FindStr with BytetoStr. Most failures are logged through Lg and come back as -1, 0 or
' an empty string, not as exceptions.
Option Compare Text
Option Strict On
Option Explicit On 

Public Module modByte
    ''' <summary>
    ''' None is the zero member, so a field of this type that is never assigned reads as None.
    ''' </summary>
    Public Enum PktType
        None
        UDP
        TCP
        TPKT
    End Enum

    ''' <summary>
    ''' Most significant byte first, so 0x1234 gives {0x12, 0x34}.
    ''' </summary>
    Public Function HtoNs(ByVal i As UInt16) As Byte()
        Dim arDone(1) As Byte
        arDone(1) = CType(i And &HFF, Byte)
        arDone(0) = CType((i >> 8) And &HFF, Byte)
        Return (arDone)
    End Function

    ' Codewarrior does not like big pkts
    ' Internet Pkts are in Network order
    ' Intel pkts are in Host Order
    Public Sub HtoNs(ByVal i As UInt16, ByVal ar As Byte(), ByVal Start As Integer)
        ' Writes ar(Start) and ar(Start + 1) in place; the caller must supply an array with room,
        ' or an index exception is thrown.
        ar(Start + 1) = CType(i And &HFF, Byte)
        ar(Start) = CType((i >> 8) And &HFF, Byte)
    End Sub

    ' this function takes In Intel Formatted and Converts it to 
    ' Internet formatted So we use a conversion technique. 
    Public Function HtoNl(ByVal i As UInt32) As Byte()
        ' Four bytes, most significant first: 0x0A000001 gives {10, 0, 0, 1}, which is the order
        ' UinttoIP relies on.
        Dim arDone(3) As Byte

        arDone(3) = CType(i And &HFFL, Byte)
        arDone(2) = CType((i >> 8) And &HFFL, Byte)
        arDone(1) = CType((i >> 16) And &HFFL, Byte)
        arDone(0) = CType((i >> 24) And &HFFL, Byte)
        Return (arDone)

    End Function

    ''' <summary>
    ''' The in-place form of HtoNl, filling ar(Start) through ar(Start + 3).
    ''' </summary>
    Public Sub HtoNl(ByVal i As UInt32, ByVal ar As Byte(), ByVal Start As Integer)
        ar(Start + 3) = CType(i And &HFFL, Byte)
        ar(Start + 2) = CType((i >> 8) And &HFFL, Byte)
        ar(Start + 1) = CType((i >> 16) And &HFFL, Byte)
        ar(Start) = CType((i >> 24) And &HFFL, Byte)
    End Sub

    ''' <summary>
    ''' The reverse of HtoNl: least significant byte first, so 0x0A000001 is written as 1, 0, 0, 10;
    ''' BuildAr uses it for the G code.
    ''' </summary>
    Public Sub HtoLinux(ByVal i As UInt32, ByVal ar As Byte(), ByVal Start As Integer)

        ar(Start) = CType(i And &HFFL, Byte)
        ar(Start + 1) = CType((i >> 8) And &HFFL, Byte)
        ar(Start + 2) = CType((i >> 16) And &HFFL, Byte)
        ar(Start + 3) = CType((i >> 24) And &HFFL, Byte)

    End Sub

    ' Converts a byte array From Network to Host Order
    Public Function NtoHs(ByVal ar() As Byte, ByVal start As Integer) As UInt16
        Dim i As UInt16
        ' Byte times an Integer literal is Integer arithmetic, so the high byte cannot overflow:
        ' {0x12, 0x34} gives 18*256+52 = 4660.
        i = CType(ar(start) * 256 + ar(start + 1), UInt16)
        Return (i)
    End Function

    ''' <summary>
    ''' Same as the overload above, reading ar(0) and ar(1).
    ''' </summary>
    Public Function NtoHs(ByVal ar() As Byte) As UInt16
        Dim i As UInt16
        i = CType(ar(0) * 256 + ar(1), UInt16)
        Return (i)
    End Function

    ' Converts a byte range from network order.
    Public Function NtoHl(ByVal ar() As Byte, ByVal Start As Integer) As UInt32
        ' The two 16-bit halves are joined in Int64 so that a first byte of 128 or more does not
        ' overflow Int32: {192,168,1,2} gives i1=49320, i2=258, l=3232235778.
        Dim i1 As Int32
        Dim i2 As Int32
        Dim l As Int64
        Dim i As UInt32

        i1 = ar(Start + 0) * 256 + ar(Start + 1)
        i2 = ar(Start + 2) * 256 + ar(Start + 3)
        l = i1 * 256L * 256L + i2
        i = CType(l, UInt32)
        Return (i)
    End Function

    ''' <summary>
    ''' Same big-endian read from index 0, done wholly in Int64.
    ''' </summary>
    Public Function NtoHl(ByVal ar() As Byte) As UInt32
        Dim l As Int64
        Dim i As UInt32

        l = ((CType(ar(0), Int64) * 256L + CType(ar(1), Int64)) * 256L + CType(ar(2), Int64)) * 256L + CType(ar(3), Int64)
        i = CType(l, UInt32)
        Return (i)
    End Function

    'Converts a String to a Byte Array
    Public Function StrToByte(ByVal s As String) As Byte()

        ' One byte per character via Asc; an empty string yields an empty array, and a character
        ' whose Asc code is above 255 makes the Byte conversion throw.
        Dim ar(s.Length - 1) As Byte
        Dim t() As Char
        Dim i As Integer

        t = s.ToCharArray
        For i = 0 To s.Length - 1
            ar(i) = CType(Asc(t(i)), Byte)
        Next
        Return (ar)
    End Function

    ' Copies an ASCII Byte Array to an destination from Start Length characters.
    Public Sub StrToByte(ByVal s As String, ByRef ar() As Byte, ByVal Start As Integer, ByVal Length As Integer)
        ' Writes at most Length bytes and stops early when s is shorter, leaving the rest of ar
        ' untouched; an empty s writes nothing.
        Dim t() As Char
        Dim i As Integer

        t = s.ToCharArray
        If t.Length = 0 Then 'could make fake SIP
            Return
        End If
        For i = 0 To Length - 1
            If i > (t.Length - 1) Then Return
            ar(Start + i) = CType(Asc(t(i)), Byte)
        Next
    End Sub

    Public Function BytetoStr(ByVal ar() As Byte) As String
        Dim s As String

        s = BytetoStr(ar, 0, ar.Length)
        Return (s)
    End Function

    'Converts a Byte Range to a String
    Public Function BytetoStr(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer) As String
        ' When the range runs past the end of ar, the length is clamped to the bytes left
        ' (ar.Length=10, Start=6, Length=8 reads 4 bytes); if Start itself is past the end,
        ' GetString throws and "" is returned after logging. ASCII decoding turns bytes above 127
        ' into '?'.
        Dim ar2() As Byte
        Dim Length2 As Integer
        Dim s As String

        If ar.Length < Start + Length Then
            Try
                Length2 = Min(Length, ar.Length - Start)
                s = System.Text.Encoding.ASCII.GetString(ar, Start, Length2)
                Return (s)
            Catch ex As Exception
                Lg.Log("BytetoStr", ex, "")
                Return ("")
            End Try
        End If
        s = System.Text.Encoding.ASCII.GetString(ar, Start, Length)
        Return (s)

    End Function

    ''' <summary>
    ''' Takes an array of bytes, and turns it into a string of characters , that are valid (from 32 through 127, and CR and LF).
    ''' Place a period (.) symbol for invalid characters. 
    ''' </summary>
    ''' <param name="ar">The Array of bytes to be printed</param>
    ''' <param name="Start">The start array to be dumped</param>
    ''' <param name="Length">The length in characters</param>
    Public Function BytetoValidStr(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer) As String
        ' Bytes 32 through 127 plus LF and CR are kept and all others become '.', so {0x41, 0x00,
        ' 0x0D} gives "A." followed by CR. Length is not clamped, so a range past the array end
        ' throws.
        Dim sb As New Text.StringBuilder(2048)
        Dim b As Byte
        For i As Integer = 0 To Length - 1
            b = ar(Start + i)
            If (b >= 32 And b <= 127) Or (b = 10) Or (b = 13) Then
                sb.Append(Chr(b))
            Else
                sb.Append(".")
            End If
        Next
        Return (sb.ToString)
    End Function

    'Converts a Network Long to a Host Long Int
    Public Function ArtoHl(ByVal ar() As Byte, ByVal Start As Integer) As Integer
        ' Byte Start is the least significant (little-endian). Values above Int32.MaxValue are
        ' shifted down by 2^32 to give the signed result: {FF,FF,FF,FF} gives l=4294967295 and
        ' returns -1.
        Dim i3 As Integer
        Dim i2 As Integer
        Dim i1 As Integer
        Dim l As Long

        i3 = ar(Start + 3) * 256 + ar(Start + 2)
        i2 = ar(Start + 1) * 256 + ar(Start + 0)
        l = i3 * 256L * 256L + i2
        If l > Int32.MaxValue Then l -= 4294967296L
        i1 = CType(l, Int32)
        Return (i1)

    End Function

    ''' <summary>
    ''' Each byte becomes two lowercase hex digits and a space, so {0x0A, 0xFF} gives "0a ff " with
    ''' a trailing space.
    ''' </summary>
    Public Function ArtoHex(ByVal ar() As Byte, ByVal Start As Integer, ByVal Len As Integer) As String
        Dim s As New System.Text.StringBuilder(128)


        For i As Integer = 0 To Len - 1
            s.Append(ar(i + Start).ToString("x2") + " ")
        Next
        Return (s.ToString)
    End Function

    ''' <summary>
    ''' One character per byte through Chr with no filtering, unlike BytetoValidStr.
    ''' </summary>
    Public Function ArtoStr(ByVal ar() As Byte, ByVal Start As Integer, ByVal Len As Integer) As String
        Dim s As New System.Text.StringBuilder(128)


        For i As Integer = 0 To Len - 1
            s.Append(Chr(ar(i + Start)))
        Next
        Return (s.ToString)
    End Function

    ' Find CR
    Public Function FindCR(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Len As Integer) As Integer
        Dim i As Integer
        Dim CRPos As Integer

        ' Only the first CR in the range is tested: it is returned when the next byte is LF, and
        ' otherwise -1 is returned without looking at later CRs. The LF check may read one byte
        ' past the range but stays inside the array.
        CRPos = Array.IndexOf(Ar, CType(13, Byte), Start, Len)
        If CRPos >= 0 AndAlso CRPos + 1 < Ar.Length AndAlso Ar(CRPos + 1) = 10 Then Return (CRPos)

        Return (-1)

    End Function


    Public Function FindSpace(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Len As Integer) As Integer
        Dim i As Integer
        Dim spacePos As Integer

        ' Array.IndexOf returns the absolute index of the first space in the range, or -1.
        spacePos = Array.IndexOf(Ar, CType(32, Byte), Start, Len)
        Return (spacePos)

    End Function


    ''' <summary>
    ''' Tries each start position Start2 in turn and returns the first at which all of Str matches;
    ''' -1 is returned when it is not found or on any exception, including an empty Str, which fails
    ''' on Str(0).
    ''' </summary>
    Public Function FindStrIgnoreCase(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal Str() As Byte, ByVal LogErr As Boolean) As Integer
        Dim i As Integer
        Dim j As Integer
        Dim c As Integer
        Dim Start2 As Integer

        i = Start
        j = 0
        Start2 = Start

        Try
            Do
                i = Start2
                j = 0
                ' Stops once Str no longer fits in the rest of the range: Start=10, Length=5 and a
                ' 3-byte Str test positions 10, 11 and 12, and at 13 the check 3+3 > 5 ends the
                ' search.
                If i - Start + Str.Length > Length Then
                    If LogErr Then Lg.Log("FindStrIgnoreCase --> Could not Find Str=" & BytetoStr(Str) & " in msg=" & BytetoStr(Ar, Start, Length))
                    Return (-1)
                End If
                ' A byte pair matches when Ar's byte minus Str's byte is exactly 0 or 32, so an
                ' uppercase Str matches either case in Ar ('a'-'A' = 32). A lowercase Str does not
                ' match uppercase text, and any pair differing by +32, such as '@' against a
                ' space, also matches.
                Do While ((CInt(Ar(i)) - Str(j)) Or 32) = 32
                    i += 1
                    j += 1
                    If j >= Str.Length Then Exit Do
                Loop

                If j = Str.Length Then Return (Start2)
                Start2 = Start2 + 1

            Loop

        Catch ex As Exception
            Lg.Log("FindStrIgnoreCase --> Got an error Start=" & Start & " length=" & Length, ex, "")
            Return (-1)

        End Try

    End Function


    ' This section holds a maximum of 40 IPs and the Sequence Numbers
    ' of each pair of them. It will increment them for you by the given
    ' Increment.

    Public Function GetNextSeq(ByVal A As UInt32, ByVal B As UInt32, ByVal Increment As Integer) As UInt32
        ' Static locals keep their values across every call: 41 address slots and a 41x41 counter
        ' grid indexed by the positions of A and B. Mtx(i,j) and Mtx(j,i) are separate, so
        ' direction matters. The value before the increment is returned: the first call for (A, B,
        ' 100) returns 0 and stores 100, and the next returns 100.
        Static IPTable(40) As UInt32
        Static Mtx(40, 40) As Integer
        Static IPCount As Integer
        Dim i As Integer
        Dim j As Integer
        Dim Num As Integer
        Dim s As String

        Try
            ' Once 40 distinct addresses are stored, every call returns 0, even for pairs already
            ' known, and the limit is logged through LogOnce.
            If IPCount >= 40 Then
                Lg.LogOnce("Hit Max IP Address with ipa=" & UinttoIP(A) & " ipb=" & UinttoIP(B))
                Return (0)
            End If

            i = Array.IndexOf(IPTable, A)
            If i = -1 Then
                IPTable(IPCount) = A
                i = IPCount
                IPCount += 1
            End If

            j = Array.IndexOf(IPTable, B)
            If j = -1 Then
                IPTable(IPCount) = B
                j = IPCount
                IPCount += 1
            End If

            Num = Mtx(i, j)
            ' When the stored counter has reached 1677721600, that value is still returned but the
            ' counter restarts at 0 instead of being incremented.
            If Num < (1677721600) Then
                Mtx(i, j) += Increment
            Else
                Mtx(i, j) = 0
            End If

            GetNextSeq = CType(Num, UInt32)
            Exit Function
        Catch ex As Exception
            ' Lists the stored addresses up to the first empty slot, which still holds 0.
            Lg.Log("GetNextSeq", ex, "idx=" & IPCount & " and should be less than 30")
            Dim s1 As String
            s1 = "IPs in IP Table="
            For i = 0 To 39
                If IPTable(i) = 0 Then Exit For
                s1 = s1 & UinttoIP(IPTable(i)) & " "
            Next
            Lg.Log(s1)
            Return (0)
        End Try

    End Function

    'the ar array will be modified as well as all of the other "ByRef" parameters
    ' This Method does a range check - and if you get an error in the Parms Parameter - then you can 
    ' See which one is causing the problem. 
    Public Function BuildAr(ByRef ar() As Byte, ByVal Start As Integer, ByVal s As String, ByVal ParamArray Parm() As Object) As Integer

        Dim c As Char
        Dim x As Integer
        Dim x2 As Integer = 0
        Dim ph As Integer = -1

        ' Upper-casing lets lowercase hex digits and codes work with the uppercase cases below.
        s = UCase(s)
        For Each c In s.ToCharArray
            Select Case c
                Case " "c
                Case "!"c
                Case """"c
                Case "#"c
                Case "$"c
                Case "%"c
                Case "&"c
                Case "'"c
                Case "("c
                Case ")"c
                Case "*"c
                Case "+"c
                Case ","c
                Case "-"c
                Case "."c
                Case "/"c
                Case "0"c To "9"c
                    x = Asc(c) - 48
                    If ph = -1 Then
                        ph = x
                    Else
                        ar(Start) = CType(ph * 16 + x, Byte)
                        ph = -1
                        Start += 1
                    End If

                Case "A"c To "F"c
                    x = Asc(c) - 65 + 10
                    If ph = -1 Then
                        ph = x
                    Else
                        ar(Start) = CType(ph * 16 + x, Byte)
                        ph = -1
                        Start += 1
                    End If

                Case "G"c
                    ' Parm is Object, so the conversion happens at run time; a value out of range
                    ' or of an unconvertible type throws here.
                    HtoLinux(CType(Parm(x2), UInt32), ar, Start)
                    Start += 4
                    x2 += 1
                    Continue For

                Case "I"c
                    HtoNs(CType(Parm(x2), UInt16), ar, Start)
                    Start += 2
                    x2 += 1
                    Continue For

                Case "L"c
                    HtoNl(CType(Parm(x2), UInt32), ar, Start)
                    Start += 4
                    x2 += 1
                    Continue For

                Case Else
                    Continue For

            End Select
        Next
        Return (Start)

    End Function

    ' Returns the Checksum - also it computes the checksum and places it at position
    Public Function CheckSumAR(ByVal AR() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal Position As Integer, Optional ByVal Sum As Int64 = 0) As Int64

        ' Sums big-endian 16-bit words; when Length is odd the loop leaves i at the last byte,
        ' which is added as a high byte with a zero low byte. For Length 3 at Start 0, bytes 0-1
        ' form a word and byte 2 is added times 256. A passed-in Sum lets a caller chain partial
        ' sums.
        Dim i As Integer
        Try
            For i = Start To Start + Length - 2 Step 2
                Sum = Sum + (AR(i) * 256 + AR(i + 1))
            Next
            If i <> Start + Length Then
                Sum = Sum + (AR(i) * 256)
            End If

            ' The raw, unfolded sum is the return value, while the folded checksum is only written
            ' into AR.
            CheckSumAR = Sum
            'their sum as a value
            ' take the top and the bottom 
            Dim tmp As Int64
            tmp = Sum >> 16
            ' Two folds add the carries back into the low 16 bits, and -Sum-1 is the bitwise
            ' complement: 0x12345 folds to 0x2346 and is written as DC B9. Bytes at Position
            ' inside the range are summed too, so they must hold zero for the written value to be
            ' the checksum of the rest.
            Sum = (Sum And &HFFFF&) + (Sum >> 16)
            Sum = (Sum And &HFFFF&) + (Sum >> 16)
            Sum = -Sum - 1
            AR(Position) = CType(((Sum) >> 8) And &HFF, Byte)
            AR(Position + 1) = CType((Sum) And &HFF, Byte)
        Catch ex As Exception
            ' On an exception 0 is returned and AR may hold no checksum.
            Return (0)
        End Try
    End Function
    Public Function UinttoIP(ByVal addr As UInt32) As String

        Dim ar() As Byte
        ar = HtoNl(addr)
        Return (ar(0) & "." & ar(1) & "." & ar(2) & "." & ar(3))

    End Function

    Public Function UinttoIP(ByVal addr As Int64) As String

        Dim ar() As Byte
        ' The conversion throws for values outside 0 through 4294967295.
        ar = HtoNl(CType(addr, UInt32))
        Return (ar(0) & "." & ar(1) & "." & ar(2) & "." & ar(3))

    End Function


    ' Needs to convert any ip adddress to an unit32 number, If the number is upto 255, then 
    ' That is ok, If its greater than 255 then it logs an error and returns 0. 
    Public Function IPtoUint(ByVal IPAddr As String) As UInt32

        Dim ar() As String
        Dim i As Integer
        Dim ComponentNum As Integer
        Dim ip_total As Int64

        ip_total = 0 ' 


        ar = Split(IPAddr.Trim, ".")

        'If it has length 4 then There is 4 numbers
        If UBound(ar) <> 3 Then
            Lg.Log("Invalid IP Address " & IPAddr)
            Return (CType(0, UInt32))
        End If

        For i = 0 To 3

            ComponentNum = 0
            If IsNumeric(ar(i)) And ar(i).Trim.Length < 4 Then
                ComponentNum = CType(ar(i), Int32)
            Else
                ComponentNum = -1
            End If

            If ComponentNum < 0 Or ComponentNum > 255 Then
                Lg.Log("Invalid IP Address " & IPAddr)
                Return (CType(0, UInt32))
            End If
        Next

        Try
            ip_total = (((CType(ar(0), UInt32) * 256L + CType(ar(1), UInt32)) * 256L + CType(ar(2), UInt32)) * 256L + CType(ar(3), UInt32))
            Return (CType(ip_total, UInt32))
        Catch ex As Exception
            Lg.Log("Invalid IP Address " & IPAddr)
            Return (CType(0, UInt32))
        End Try


    End Function

    ''' <summary>
    ''' Widening the UInt32 keeps the result non-negative, 0 through 4294967295.
    ''' </summary>
    Public Function IPtoLng(ByVal IPAddr As String) As Long

        Dim l As Long
        l = IPtoUint(IPAddr)
        Return (l)

    End Function

    Public Function ArSubString(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Len As Integer, ByVal StrStart As String, ByVal StrEnd As String) As String

        Dim sStart As Integer
        Dim sEnd As Integer
        Dim s As String

        ' Returns the text between the first StrStart and the next StrEnd after it, or "" if
        ' either is missing: "To: <a>" with "<" and ">" gives "a".
        sStart = FindStr(Ar, Start, Len, StrStart)
        If sStart = -1 Then
            Return ("")
        End If
        sStart = sStart + StrStart.Length
        ' The shortened length keeps the second search ending where the original range ends.
        sEnd = FindStr(Ar, sStart, Len - (sStart - Start), StrEnd)
        If sEnd = -1 Then
            Return ("")
        End If
        s = modByte.BytetoStr(Ar, sStart, sEnd - sStart)
        Return (s)
    End Function

    'FindStr on Array
    Public Function FindStr(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Len As Integer, ByVal Str As String) As Integer

        Dim b() As Byte
        Dim i As Integer
        Dim j As Integer
        Dim FirstPos As Integer
        Dim lastPos As Integer

        ' A case-sensitive scan that tests each position against the bytes of Str and keeps the
        ' whole match inside the range; an empty Str makes b(0) throw, and no handler here catches
        ' it.
        b = StrToByte(Str)
        lastPos = b.Length - 1
        j = 0


        For i = Start To Start + Len - 1
            If b(0) = Ar(i) Then
                For j = 1 To lastPos
                    If i + j >= Start + Len OrElse b(j) <> Ar(i + j) Then Exit For
                Next
                ' A For loop that runs to the end leaves j at lastPos+1, while Exit For leaves it
                ' lower, so this detects a full match; a one-character Str never enters the loop
                ' and matches at once.
                If j = lastPos + 1 Then
                    FirstPos = i
                    Return (FirstPos)
                End If
            End If
        Next
        Return (-1)

    End Function

    ' This Returns an Unsigned int
    Public Function EPtoUIP(ByVal ep As System.Net.IPEndPoint) As UInt32
        Dim Addr As String
        Dim UIP As UInt32

        ' An IPv6 address string does not pass IPtoUint's four-part numeric check, so it yields 0.
        Addr = ep.Address.ToString
        UIP = IPtoUint(Addr)
        Return (UIP)
    End Function

    Public Function FirstLine(ByVal ar() As Byte) As String
        Dim s As String
        Dim sar() As String
        Dim i As Integer

        s = ArtoStr(ar, 0, ar.Length)
        ' VB Split returns the whole text when there is no CRLF and a single "" for an empty
        ' array, so sar(0) always exists.
        sar = Split(s, ControlChars.CrLf)
        Return (sar(0))
    End Function


    'FindStr on Array of bytes
    Public Function FindStr(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal Str() As Byte) As Integer
        Dim lastPos As Integer
        Dim j As Integer
        Dim FirstPos As Integer
        Dim Start2 As Integer
        Dim Length2 As Integer


        Try
            ' An empty pattern counts as found at Start.
            If Str.Length = 0 Then
                Return (Start) 'could remove the need for FAKESIP
                '"would cause text Passwd to get Filled as ""
            End If

            If Ar.Length < Start + Length Then
                Lg.Log("--- File Corupted --- Trying to Search Beyond the end of the file")
                Return (-1)
            End If

            Do
                Length2 = Length
                Start2 = Start
                ' Array.IndexOf jumps to the next copy of the first byte, and Length is reduced by
                ' the bytes skipped so that Start+Length stays at the original range end; for
                ' Start=0 and Length=10 with a hit at 4, Length becomes 6. Once Length reaches 0,
                ' IndexOf returns -1.
                Start = Array.IndexOf(Ar, Str(0), Start, Length)
                If Start < 0 Then
                    Return (-1)
                Else
                    Length = Length - (Start - Start2)
                End If

                ' The rest of Str is compared without checking the range end, so a match may run
                ' past Start+Length; reading past the array end throws and is logged as -1.
                For j = 1 To Str.Length - 1
                    If Str(j) <> Ar(Start + j) Then Exit For
                Next

                If j = Str.Length Then
                    Return (Start)
                Else
                    If Ar.Length < Start + Length Then
                        Return (-1)
                    End If
                End If
                Start = Start + 1
                Length = Length - 1
            Loop

        Catch ex As Exception
            Lg.Log("FindStr got an err start=" & Start & " length=" & Length, ex, "")
            Return (-1)
        End Try

    End Function

End Module
