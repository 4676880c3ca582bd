Option Compare Text
''' <summary>
''' String and byte-array helpers for the log and capture parsers. Shared with 001, which links
''' this file; the members are taken from 013's modGeneral and 006's modByte, BytetoLine is new.
''' Partial, so that a part can add the byte helpers only it calls.
''' </summary>
Partial Public Module modStrByte

    ''' <summary>
    ''' Each character becomes one byte. An empty string gives an empty array.
    ''' </summary>
    Public Function StrToByte(ByVal s As String) As Byte()
        Dim ar(s.Length - 1) As Byte
        Dim t() As Char = s.ToCharArray
        For i As Integer = 0 To s.Length - 1
            ar(i) = CType(Asc(t(i)), Byte)
        Next
        Return ar
    End Function

    Public Function BytetoStr(ByVal ar() As Byte) As String
        ' Bytes above 127 decode as "?".
        Return System.Text.Encoding.ASCII.GetString(ar)
    End Function

    Public Function BytetoStr(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer) As String
        ' A range past the end is clipped: with length 10, Start 8 and Length 5, two characters
        ' come back. Start past the end logs and gives "".
        If ar.Length < Start + Length Then
            Try
                Dim x As Integer = Min(Length, ar.Length - Start)
                Return System.Text.Encoding.ASCII.GetString(ar, Start, x)
            Catch e As Exception
                Log("BytetoStr", e)
                Return ""
            End Try
        Else
            Return System.Text.Encoding.ASCII.GetString(ar, Start, Length)
        End If
    End Function

    ''' <summary>
    ''' The line that starts at Start, without its line end (CR or LF). Past the end gives "".
    ''' </summary>
    Public Function BytetoLine(ByVal ar() As Byte, ByVal Start As Integer) As String
        If ar Is Nothing OrElse Start >= ar.Length Then Return ""
        Dim i As Integer = Start
        Do While i < ar.Length AndAlso ar(i) <> 13 AndAlso ar(i) <> 10
            i += 1
        Loop
        Return System.Text.Encoding.ASCII.GetString(ar, Start, i - Start)
    End Function

    ''' <summary>
    ''' Looks for the byte pattern Str whose first byte lies in [Start, Start+Length). It returns
    ''' that index, or -1. An empty pattern returns Start. A window running past the array end logs
    ''' and returns -1.
    ''' </summary>
    Public Function FindStr(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal Str As Byte()) As Integer
        Try
            If Str.Length = 0 Then Return Start
            If Ar.Length < Start + Length Then
                Log("Warning -- File Corupted Trying to Search Beyond the end of the file")
                Return -1
            End If
            Dim oldstart As Integer
            Dim i As Integer
            Do
                oldstart = Start
                Start = Array.IndexOf(Ar, Str(0), Start, Length)
                If Start < 0 Then Return -1
                Length = Length - (Start - oldstart)
                For i = 1 To Str.Length - 1
                    If i + Start >= Ar.Length Then Return -1
                    If Str(i) <> Ar(Start + i) Then Exit For
                Next
                If i = Str.Length Then Return Start
                If Ar.Length < Start + Length Then Return -1
                Start = Start + 1
                Length = Length - 1
            Loop
        Catch e As Exception
            Log("FindStr got an err ar.len=" & Ar.Length & " start=" & Start & " length=" & Length & " str=" & BytetoStr(Str), e)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Str must already be lowercase ASCII, because only A-Z in the array are folded. Candidate
    ''' starts run while offset + Str.Length &lt; Length.
    ''' </summary>
    Public Function FindStrIgnoreCase(ByVal Ar As Byte(), ByVal Start As Integer, ByVal Length As Integer, ByVal Str As Byte(), ByVal LogErr As Boolean) As Integer
        Dim ArIndex As Integer = Start
        Dim StrIndex As Integer = 0
        Dim StartOfStr As Integer = Start
        Try
            Do
                ArIndex = StartOfStr
                StrIndex = 0
                If ArIndex - Start + Str.Length >= Length Then
                    If LogErr Then
                        Log("FindStrIgnoreCase --> Could not Find Str=" & BytetoStr(Str) & " in msg=" & BytetoStr(Ar, Start, Length))
                    End If
                    Return -1
                End If
                Do
                    Dim C As Byte = Ar(ArIndex)
                    If C >= AscW("A"c) And C <= AscW("Z"c) Then C += CByte(32)
                    If C = Str(StrIndex) Then
                        ArIndex += 1
                        StrIndex += 1
                        If StrIndex < Str.Length Then Continue Do
                    End If
                    Exit Do
                Loop
                If StrIndex = Str.Length Then
                    Return StartOfStr
                End If
                StartOfStr += 1
            Loop
        Catch e As Exception
            Log("FindStrIgnoreCase --> Got an error Start=" & Start & " length=" & Length, e)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Start+Len must stay within the array or Array.IndexOf throws.
    ''' </summary>
    Public Function FindByte(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Len As Integer, ByVal [Byte] As Byte) As Integer
        Return Array.IndexOf(Ar, [Byte], Start, Len)
    End Function

    ''' <summary>
    ''' Hex of indexes Start to Start+Length-1, then their text with "." for bytes outside 32-127.
    ''' An index out of range is logged and the hex gathered so far is returned.
    ''' </summary>
    Public Function DumpAr(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, Optional ByVal IncludeText As Boolean = True) As String
        Dim s As String = ""
        Dim s2 As String = ""
        Try
            For i As Integer = Start To Start + Length - 1
                s &= Right("0" & Hex(ar(i)), 2) & " "
                If ar(i) < 32 Or ar(i) >= 128 Then
                    s2 &= "."
                Else
                    s2 &= Chr(ar(i))
                End If
            Next
            If IncludeText Then s &= s2
        Catch e As Exception
            Log("DumpAR -> Unable to display entire ar res=" & s)
        End Try
        Return s
    End Function

End Module
