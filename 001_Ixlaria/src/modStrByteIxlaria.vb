Option Compare Text
''' <summary>
''' The rest of modStrByte (002's file is linked): the byte helpers that only this part's trace
''' readers call. Those marked 013 are taken from 013's modGeneral, the rest are written from their
''' callers.
''' </summary>
Partial Public Module modStrByte

    ''' <summary>
    ''' The bytes at Start are those of Str; False where Str runs past the end of the array.
    ''' </summary>
    Public Function ArMatch(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Str() As Byte) As Boolean
        If Start < 0 OrElse Start + Str.Length > Ar.Length Then Return False
        For i As Integer = 0 To Str.Length - 1
            If Ar(Start + i) <> Str(i) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The index of the first Second at or after the first First within Length bytes from Start
    ''' ("[" then "]" finds the end of "[10.1.2.3:5060]"); -1 when either is missing.
    ''' </summary>
    Public Function Find2(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal First As Byte, ByVal Second As Byte) As Integer
        Dim Last As Integer = Math.Min(Ar.Length, Start + Length)
        If Start < 0 OrElse Start >= Last Then Return -1
        Dim i As Integer = Array.IndexOf(Ar, First, Start, Last - Start)
        If i < 0 Then Return -1
        Return Array.IndexOf(Ar, Second, i, Last - i)
    End Function

    ''' <summary>
    ''' The first address a.b.c.d[:port] in the text from Start to the line end, as an end point;
    ''' 5060 when no port follows, IPNullEP when there is no address.
    ''' </summary>
    Public Function GetIP(ByVal Ar() As Byte, ByVal Start As Integer) As Net.IPEndPoint
        Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(BytetoLine(Ar, Start), "(\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3})(:(\d{1,5}))?")
        Dim IP As Net.IPAddress = Nothing
        If Not m.Success OrElse Not Net.IPAddress.TryParse(m.Groups(1).Value, IP) Then Return IPNullEP
        Dim Port As Integer = 5060
        If m.Groups(3).Success Then Port = CInt(m.Groups(3).Value) And &HFFFF
        Return New Net.IPEndPoint(IP, Port)
    End Function

    ''' <summary>
    ''' The number written in the Length characters from Start (spaces around it allowed); 0 when
    ''' they hold none.
    ''' </summary>
    Public Function BytetoLong(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Length As Integer) As Long
        Dim l As Long
        Dim s As String = BytetoStr(Ar, Start, Length).Trim
        Dim Digits As Integer = 0
        Do While Digits < s.Length AndAlso (Char.IsDigit(s(Digits)) OrElse (Digits = 0 AndAlso s(0) = "-"c))
            Digits += 1
        Loop
        If Long.TryParse(s.Substring(0, Digits), l) Then Return l
        Return 0
    End Function

    Public Function BytetoInt(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Length As Integer) As Integer
        Return CInt(BytetoLong(Ar, Start, Length))
    End Function

    ''' <summary>
    ''' A fixed-size text field: the Length bytes from Start up to the first 0 byte.
    ''' </summary>
    Public Function BytetoNullStr(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Length As Integer) As String
        If Start >= Ar.Length Then Return ""
        Dim n As Integer = Array.IndexOf(Ar, CByte(0), Start, Math.Min(Length, Ar.Length - Start))
        If n >= 0 Then Length = n - Start
        Return BytetoStr(Ar, Start, Length)
    End Function

    ''' <summary>
    ''' The value of one hex digit character (0-9, A-F, a-f); 0 for any other byte.
    ''' </summary>
    Public Function HextoInt(ByVal b As Byte) As Integer
        Select Case b
            Case 48 To 57 : Return b - 48
            Case 65 To 70 : Return b - 55
            Case 97 To 102 : Return b - 87
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' The four hex digits at Start ("0010" gives 16).
    ''' </summary>
    Public Function ArtoHex4(ByVal Ar() As Byte, ByVal Start As Integer) As Integer
        Return ((HextoInt(Ar(Start)) * 16 + HextoInt(Ar(Start + 1))) * 16 + HextoInt(Ar(Start + 2))) * 16 + HextoInt(Ar(Start + 3))
    End Function

    ''' <summary>
    ''' 013. The byte four before Start picks the family: 10 decodes IPv6, anything else IPv4.
    ''' </summary>
    Public Function ArtoIP(ByVal ar() As Byte, ByVal Start As Integer, ByVal PortStart As Integer, ByVal LookforIPV6 As Boolean) As Net.IPEndPoint
        If ar(Start - 4) = 10 Then
            Return ArtoIPv6(ar, Start, PortStart)
        Else
            Return ArtoIPV4(ar, Start, PortStart)
        End If
    End Function

    ''' <summary>
    ''' 013. A negative PortStart gives port 0.
    ''' </summary>
    Public Function ArtoIPV4(ByVal ar() As Byte, ByVal Start As Integer, ByVal PortStart As Integer) As Net.IPEndPoint
        Dim Port As Integer = 0
        If PortStart >= 0 Then Port = modAnalyzeCAP.ArtoHs(ar, PortStart)
        Return New Net.IPEndPoint(modAnalyzeCAP.ArtoHUI(ar, Start), Port)
    End Function

    ''' <summary>
    ''' 013.
    ''' </summary>
    Public Function ArtoIPv6(ByVal ar() As Byte, ByVal Start As Integer, ByVal PortStart As Integer) As Net.IPEndPoint
        Dim Port As Integer = 0
        If PortStart >= 0 Then Port = modAnalyzeCAP.ArtoHs(ar, PortStart)
        Dim sb As New Text.StringBuilder(128)
        For i As Integer = 0 To 15 Step 2
            sb.Append(Hex(modAnalyzeCAP.ArtoNs(ar, Start + i)) & ":")
        Next
        sb.Remove(sb.Length - 1, 1)
        Return New Net.IPEndPoint(Net.IPAddress.Parse(sb.ToString), Port)
    End Function

End Module
