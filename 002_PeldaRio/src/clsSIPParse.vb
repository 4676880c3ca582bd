' Parses one SIP message held in a byte buffer into public fields. The first CR-terminated line
' becomes the request or status line. Each following line is dispatched on its first letter and
' matched case-insensitively against lowercase header names. Lines that follow an SDP content type
' are collected in SDP. Each Parse resets most header fields, so one instance can be reused
' message after message, and GetViaHeaders, GetSDP and ToString read what the last Parse left
' behind.
Option Compare Text

Public Class clsSIPParse
    ''' <summary>
    ''' For responses RequestLine begins with "SIP", which is how Parse tells status replies from
    ''' requests.
    ''' </summary>
    Public RequestLine As String
    Public SIPMethod As SIPMethod
    Public StatusCode As Integer
    Public MSGType As String
    Public ToDN As String
    Public ToDNLine As String
    Public FromDN As String
    Public FromDNLine As String
    Public CSeq As String
    Public CallID As String
    Public Contact As String
    Public UserAgent As String
    ''' <summary>
    ''' MsgStart and MsgLength record the slice of the buffer the last Parse covered; ToString
    ''' rebuilds the text from them.
    ''' </summary>
    Public MsgLength As Integer
    Public MsgStart As Integer
    Public XSiemens As String
    Public XSiemensRTP As String
    Public ContentType As String
    Public ContentLength As Integer
    Public Warning As String
    ''' <summary>
    ''' Once a Content-Type containing "sdp" is seen, each later CR-terminated line is appended
    ''' here, including any remaining headers and the empty separator line; a final body line with
    ''' no trailing CR is not added.
    ''' </summary>
    Public SDP As New List(Of String)


    ''' <summary>
    ''' Patterns are lowercase because MatchStr folds each message byte with Or 32 before comparing;
    ''' "x-siemens" has no colon, so it matches as a prefix of every header starting with it.
    ''' </summary>
    Private b_CallID() As Byte = StrToByte("call-id:")
    Private b_CSEQ() As Byte = StrToByte("cseq:")
    Private b_Contact() As Byte = StrToByte("contact:")
    Private b_To() As Byte = StrToByte("to:")
    Private b_From() As Byte = StrToByte("from:")
    Private b_via() As Byte = StrToByte("via:")
    Private b_UserAgent() As Byte = StrToByte("user-agent:")
    Private b_Server() As Byte = StrToByte("server:")
    Private b_XSiemens() As Byte = StrToByte("x-siemens")
    Private b_XSiemensRTP() As Byte = StrToByte("x-siemens-rtp-stats:")
    Private b_XSiemensRTP1() As Byte = StrToByte("x-siemens-rtp-stats-list:")
    Private b_ContentType() As Byte = StrToByte("content-type:")
    Private b_ContentLength() As Byte = StrToByte("content-length:")
    Private b_Warning() As Byte = StrToByte("warning:")

    ''' <summary>
    ''' c_ar holds a reference to the caller's array, not a copy, so GetViaHeaders and ToString see
    ''' whatever that array holds when they run; Clear drops it.
    ''' </summary>
    Private c_ar() As Byte
    Private c_Start As Integer
    Private c_Length As Integer
    Private c_Batch As clsBatchforLogs
    Public Sub New(Batch As clsBatchforLogs)
        c_Batch = Batch
    End Sub
    Public Sub Clear()
        c_ar = Nothing
    End Sub


    ''' <summary>
    ''' Returns the method and stores it in SIPMethod, except on the early no-CR exit, which returns
    ''' Unknown without setting the field. Example: "SIP/2.0 180 Ringing" gives Status, StatusCode
    ''' 180, MSGType "180 Ringing"; "INVITE sip:..." gives INVITE when SIPTypes lists it.
    ''' </summary>
    Public Function Parse(Ar() As Byte, Start As Integer, Length As Integer) As SIPMethod
        Dim Inx As Integer = Start
        Dim tlen As Integer = Length
        Dim s As String = ""
        Dim iLine As Integer = -1


        CallID = "" : FromDNLine = "" : ToDNLine = "" : CSeq = "" : Contact = ""
        UserAgent = ""
        ContentType = "" : XSiemens = "" : XSiemensRTP = "" : ContentLength = 0
        Warning = ""
        SDP.Clear()
        MsgLength = tlen
        MsgStart = Inx
        c_ar = Ar
        c_Start = Start
        c_Length = Length

        Try
            ' The first CR is only searched when Start + Length fits in the array, so an overlong
            ' range takes the invalid-message path instead of throwing.
            If Ar.Length >= tlen + Inx Then
                iLine = Array.IndexOf(Of Byte)(Ar, 13, Inx, tlen) ' get End of REQUEST_LINE
            End If

            If iLine < 0 Then
                Log("Warning -- Parse --> Invalid SIP Message " & Clean(BytetoStr(Ar, Inx, Math.Min(40, Ar.Length - Inx)).Replace(vbCrLf, "|")))
                Return PeldaRio.SIPMethod.Unknown
            End If

            Dim IsSDP As Boolean = False
            Dim innerlen As Integer = iLine - Inx
            RequestLine = Text.Encoding.ASCII.GetString(Ar, Inx, innerlen)
            Contact = ""
            Do
                ' Steps past the line, its CR and the byte taken as its LF: a 14-byte line at 100
                ' moves Inx to 116 and cuts tlen by 16.
                Inx = Inx + (innerlen + 2)
                tlen = tlen - (innerlen + 2)
                ' Fewer than two bytes cannot hold another CRLF-terminated line.
                If tlen < 2 Then Exit Do
                iLine = Array.IndexOf(Of Byte)(Ar, 13, Inx, tlen)
                If iLine < 0 Then Exit Do
                innerlen = iLine - Inx

                ' Or 32 lowercases an ASCII letter, so one branch per initial letter covers any
                ' capitalization; the empty line before the body folds to a non-letter and matches
                ' nothing.
                Dim cl As Byte = Ar(Inx) Or 32
                s = Text.Encoding.ASCII.GetString(Ar, Inx, innerlen)
                If IsSDP Then SDP.Add(Text.Encoding.ASCII.GetString(Ar, Inx, innerlen))

                If cl = Asc("c"c) Then


                    If MatchStr(Ar, Inx, b_CSEQ) Then
                        CSeq = GetValue(Ar, Inx, innerlen)
                        ' Continue Do goes to the Loop While test, skipping the other header
                        ' checks for this line.
                        Continue Do
                    End If


                    If MatchStr(Ar, Inx, b_CallID) Then
                        CallID = GetValue(Ar, Inx, innerlen) ' call-id typically will proceed the Contact header
                        Continue Do
                    End If

                    If MatchStr(Ar, Inx, b_Contact) Then
                        ' Multiple Contact headers are joined with "|"; the trailing separator is
                        ' removed after the loop.
                        Contact = Contact & GetValue(Ar, Inx, innerlen) & "|"
                        Continue Do
                    End If

                    If MatchStr(Ar, Inx, b_ContentType) Then
                        ContentType = GetValue(Ar, Inx, innerlen)
                        ' This test is ordinal and case-sensitive; from here on every later line
                        ' goes into SDP.
                        If ContentType.Contains("sdp") Then IsSDP = True
                        Continue Do
                    End If
                    If MatchStr(Ar, Inx, b_ContentLength) Then
                        ContentLength = toInt(GetValue(Ar, Inx, innerlen), 0)
                        Continue Do
                    End If
                ElseIf cl = Asc("t"c) Then
                    If MatchStr(Ar, Inx, b_To) Then
                        ' To and From keep the whole line, header name included; GetDN extracts
                        ' the user part after the loop.
                        ToDNLine = Text.Encoding.ASCII.GetString(Ar, Inx, innerlen)
                    End If
                ElseIf cl = Asc("f"c) Then
                    If MatchStr(Ar, Inx, b_From) Then
                        FromDNLine = Text.Encoding.ASCII.GetString(Ar, Inx, innerlen)
                    End If
                ElseIf cl = Asc("u"c) Then
                    If MatchStr(Ar, Inx, b_UserAgent) Then
                        UserAgent = GetValue(Ar, Inx, innerlen)
                    End If
                ElseIf cl = Asc("s"c) Then
                    If MatchStr(Ar, Inx, b_Server) Then
                        ' Server also fills UserAgent, so whichever of the two headers comes last
                        ' wins.
                        UserAgent = GetValue(Ar, Inx, innerlen)
                    End If
                ElseIf cl = Asc("w"c) Then
                    If MatchStr(Ar, Inx, b_Warning) Then
                        Warning = GetValue(Ar, Inx, innerlen)
                    End If
                ElseIf cl = Asc("x"c) Then
                    ' Both checks run on the same line, so an x-siemens-rtp-stats header sets
                    ' XSiemens as well as XSiemensRTP.
                    If MatchStr(Ar, Inx, b_XSiemens) Then
                        XSiemens = GetValue(Ar, Inx, innerlen)
                    End If
                    If (MatchStr(Ar, Inx, b_XSiemensRTP) Or MatchStr(Ar, Inx, b_XSiemensRTP1)) Then
                        XSiemensRTP = GetValue(Ar, Inx, innerlen)
                    End If
                End If
            Loop While tlen > 0

            ' A valid CSeq is a number and a method separated by a space, e.g. "1 INVITE";
            ' otherwise, or with no Call-ID, the message is Unknown.
            If Not CSeq.Contains(" ") Then
                SIPMethod = PeldaRio.SIPMethod.Unknown
                Return SIPMethod
            End If
            If CallID.Equals("") Then
                SIPMethod = PeldaRio.SIPMethod.Unknown
                Return SIPMethod
            End If


            ToDN = GetDN(ToDNLine)
            FromDN = GetDN(FromDNLine)

            If Contact.EndsWith("|") Then Contact = RemoveLast(Contact)

            If RequestLine.StartsWith("SIP") Then ' RESPONSE "SIP/2.0 100 Trying
                ' Splitting into at most three parts keeps the reason phrase whole: "SIP/2.0 486
                ' Busy Here" gives "SIP/2.0", "486", "Busy Here". A non-numeric code becomes 999.
                Dim TH() As String = Split(RequestLine, " ", 3)
                If IsNumeric(TH(1)) Then
                    StatusCode = CType(TH(1), Integer)
                Else
                    StatusCode = 999
                End If
                MSGType = TruncateStr(TH(1) & " " & TH(2), 32, "").Trim

                SIPMethod = PeldaRio.SIPMethod.Status
                Return SIPMethod
            End If

            ' For a request MSGType is the token before the first space; names absent from
            ' SIPTypes become "Unknown".
            Me.MSGType = RequestLine.Split(" "c)(0)
            If SIPTypes.Contains(MSGType) Then
                SIPMethod = System.Enum.Parse(GetType(SIPMethod), MSGType)
                Return SIPMethod
            End If
            SIPMethod = PeldaRio.SIPMethod.Unknown
            MSGType = SIPMethod.ToString
            Return SIPMethod
        Catch ex As Exception
            ' Logs the line being examined and the whole message, then falls back to Unknown.
            Log("clsSIPParse.Parse", ex, "line=" & s)
            lg.LogLines(Text.Encoding.ASCII.GetString(Ar, Start, Length))
            SIPMethod = PeldaRio.SIPMethod.Unknown
            MSGType = SIPMethod.ToString
            Return SIPMethod
        End Try

    End Function

    ''' <summary>
    ''' Searches for each "via:" after the previous hit, takes the trimmed text between the header
    ''' name and the next ';', and reduces the part GetSubstr returns to an address with GetIP; a
    ''' non-IP address adds an empty string.
    ''' </summary>
    Public Function GetViaHeaders() As String()
        Dim Inx As Integer = c_Start
        Dim tLen As Integer = c_Length
        Dim ipArr As New List(Of String)
        Do
            Inx = FindStrIgnoreCase(c_ar, Inx + 1, tLen, b_via, False)
            If Inx < 0 Then Exit Do
            ' tLen becomes the bytes from the hit to the message end, bounding both the ';' search
            ' and the next header search.
            tLen = c_Length - (Inx - c_Start)
            Dim epos As Integer = Array.IndexOf(Of Byte)(c_ar, 59, Inx, tLen)
            Dim Line As String = BytetoStr(c_ar, Inx + b_via.Length, epos - Inx - b_via.Length).Trim

            ipArr.Add(GetIP(GetSubstr(Line, " ")))
        Loop While Inx > 0

        Return ipArr.ToArray
    End Function
    Public Function GetIP(ByVal s As String) As String
        Dim tpos As Integer = s.IndexOf("@"c)
        If tpos < 0 Then
            tpos = s.ToLower.IndexOf("sip:")
            ' A "sip:" at any position, including index 0, is skipped.
            If tpos >= 0 Then
                s = s.Substring(tpos + 4)
                tpos = -1
            End If
        End If
        tpos = tpos + 1
        ' Mapping ';' and ':' to '>' lets one IndexOf find the end of the address whichever
        ' delimiter follows it.
        s = s.Replace(";", ">").Replace(":"c, ">"c)
        Dim epos As Integer = s.IndexOf(">"c, tpos)

        If epos < 0 Then epos = s.Length
        Dim ip As String = s.Substring(tpos, epos - tpos)
        If isIP(ip) Then
            Return ip
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Returns the first collected SDP line starting with the given character, e.g. 'o' for the
    ''' origin line, or "" if none.
    ''' </summary>
    Public Function GetSDP(line As Char) As String
        For Each s As String In SDP
            If s.StartsWith(line) Then Return s
        Next
        Return ""
    End Function

    ''' <summary>
    ''' "101 INVITE" sets Method "INVITE", SeqNumber 101 and returns True. No space, a leading space
    ''' or a non-numeric number returns False; in the last case Method is already set.
    ''' </summary>
    Public Shared Function ParseCSeq(CSeq As String, ByRef Method As String, ByRef SeqNumber As Integer) As Boolean
        Dim Inx As Integer = CSeq.IndexOf(" "c)
        If Inx < 1 Then Return False
        Method = CSeq.Substring(Inx).Trim
        Dim s As String = CSeq.Substring(0, Inx).Trim
        If Not IsNumeric(s) Then Return False
        SeqNumber = CType(s, Integer)
        Return True
    End Function

    Public Overrides Function ToString() As String
        Return BytetoStr(c_ar, MsgStart, MsgLength)
    End Function
    ''' <summary>
    ''' Returns the rest of the line after its first colon, skipping one space: "CSeq: 1 INVITE"
    ''' gives "1 INVITE". With no colon IndexOf's -1 plus one is 0, so "" is returned.
    ''' </summary>
    Private Function GetValue(ar() As Byte, Start As Integer, Length As Integer) As String
        Dim Inx As Integer = Array.IndexOf(Of Byte)(ar, 58, Start, Length) + 1
        If Inx <= 0 Then Return ""
        If ar(Inx) = 32 Then Inx = Inx + 1
        Return Text.Encoding.ASCII.GetString(ar, Inx, Length - (Inx - Start))
    End Function
    ''' <summary>
    ''' Compares str as a prefix at Start after folding each byte with Or 32, so str must be
    ''' lowercase; a pattern running past the array end never matches.
    ''' </summary>
    Private Function MatchStr(ar() As Byte, Start As Integer, str() As Byte) As Boolean
        If Start + str.Length > ar.Length Then Return False
        For inx As Integer = 0 To str.Length - 1
            If CByte(ar(Start + inx) Or 32) <> str(inx) Then Return False
        Next
        Return True
    End Function
    Private Function GetDN(s As String) As String
        Dim spos As Integer = InStr(s, "sip:") + 4
        If spos <= 4 Then
            spos = InStr(s, "sips:") + 5
            If spos <= 5 Then Return ""
        End If
        Dim epos As Integer = InStr(spos, s, "@")
        If epos = 0 Then
            Return ""
        End If
        Dim rc As String = Mid(s, spos, epos - spos)
        Return rc
    End Function
End Class
