' Parses one SIP message held in a byte buffer between Start and Start+Length into public header
' fields, and classifies it as a status response or a request method. Parse keeps the buffer and
' its bounds in c_ar, c_Start and c_Length. GetViaHeaders and ToString read those fields later, so
' they only work after a Parse and before Clear. Lines are split at CR and assumed to end in CRLF.
' A header is recognized by dispatching on its lower-cased first letter, then comparing the
' lower-case byte patterns with MatchStr. The name helpers GetDN and GetName then derive numbers
' and display names from the stored header lines.
Option Compare Text
Imports System
Imports System.Text

Public Class clsSIPParse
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
    Public MsgLength As Integer
    Public MsgStart As Integer
    Public XSiemens As String
    Public XSiemensRTP As String
    Public XSiemensTID As String
    Public ContentType As String
    Public ContentLength As Integer
    Public Warning As String
    ''' <summary>
    ''' Every line after a Content-Type header containing "sdp", including the blank separator line
    ''' and any later headers.
    ''' </summary>
    Public SDP As List(Of String) = New List(Of String)

    Public FromName As String
    Public ToName As String
    Public ContactName As String
    Public PAssertedLine As String
    Public PAssertedName As String


    ''' <summary>
    ''' The patterns must be lower case, because MatchStr only lowers the buffer bytes by OR-ing
    ''' 0x20. Hyphen and colon already have that bit set, so they compare unchanged.
    ''' </summary>
    Dim b_CallID() As Byte = StrToByte("call-id:")
    Dim b_CSEQ() As Byte = StrToByte("cseq:")
    Dim b_Contact() As Byte = StrToByte("contact:")
    Dim b_To() As Byte = StrToByte("to:")
    Dim b_From() As Byte = StrToByte("from:")
    Dim b_via() As Byte = StrToByte("via:")
    Dim b_UserAgent() As Byte = StrToByte("user-agent:")
    Dim b_Server() As Byte = StrToByte("server:")
    ''' <summary>
    ''' Has no colon, so it is also a prefix of the trace-id and rtp-stats names. Those headers also
    ''' overwrite XSiemens.
    ''' </summary>
    Dim b_XSiemens() As Byte = StrToByte("x-siemens")
    Dim b_XSiemensTID() As Byte = StrToByte("x-siemens-trace-id")
    Dim b_XSiemensRTP() As Byte = StrToByte("x-siemens-rtp-stats:")
    Dim b_XSiemensRTP1() As Byte = StrToByte("x-siemens-rtp-stats-list:")
    Dim b_ContentType() As Byte = StrToByte("content-type:")
    Dim b_ContentLength() As Byte = StrToByte("content-length:")
    Dim b_Warning() As Byte = StrToByte("warning:")
    Dim b_PAssertedID() As Byte = StrToByte("p-asserted-identity:")


    Dim c_ar() As Byte
    Dim c_Start As Integer
    Dim c_Length As Integer
    Dim c_Batch As clsBatch

    Public Sub New(ByVal Batch As clsBatch)
        c_Batch = Batch
    End Sub

    Public Sub Clear()
        c_ar = Nothing
    End Sub

    ''' <summary>
    ''' Returns Unknown when the message has no CR, no CSeq containing a space, or no Call-ID, or
    ''' when anything throws. The header fields are reset first, so no value carries over from an
    ''' earlier message.
    ''' </summary>
    Public Function Parse(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Length As Integer) As SIPMethod

        Dim b As Integer = Start
        Dim l As Integer = Length
        Dim line As String = ""
        Dim f As Integer = -1
        CallID = ""
        FromDNLine = ""
        ToDNLine = ""
        CSeq = ""
        Contact = ""
        UserAgent = ""
        ContentType = ""
        XSiemens = ""
        XSiemensTID = ""
        XSiemensRTP = ""
        ContentLength = 0
        Warning = ""
        PAssertedLine = ""
        SDP.Clear()
        MsgLength = l
        MsgStart = b
        c_ar = Ar
        c_Start = Start
        c_Length = Length
        Try
            ' If Start+Length runs past the buffer, no search is made and f stays -1, so the
            ' message is rejected as invalid.
            If Ar.Length >= (l + b) Then
                f = Array.IndexOf(Ar, CByte(Asc(vbCr)), b, l)
            End If
            If f < 0 Then 'End of Message Not Found
                Log("Warning -- Parse --> Invalid SIP Message " & Clean(BytetoStr(Ar, b, Math.Min(40, Ar.Length - b)).Replace(vbNewLine, "|")))
                Return SIPMethod.Unknown
            End If
            Dim SDPStart As Boolean = False
            Dim ll As Integer = f - b
            RequestLine = Encoding.ASCII.GetString(Ar, b, ll)
            Contact = ""
            Do
                ' Skips the line and its CR LF. For "CSeq: 1 INVITE" (14 bytes), b moves 16 and l
                ' drops by 16.
                b += (ll + 2)
                l -= (ll + 2)
                ' Fewer than two bytes left cannot hold another CRLF-terminated line.
                If l < 2 Then
                    Exit Do
                End If
                ' A last line with no CR, such as an SDP body without a trailing CRLF, is not
                ' read.
                f = Array.IndexOf(Ar, CByte(Asc(vbCr)), b, l)
                If f < 0 Then 'End of Message Not Found
                    Exit Do
                End If
                ll = f - b
                ' When the line is empty, Ar(b) is the CR byte. 0x0D OR 0x20 gives 0x2D, which
                ' matches no branch.
                Dim firstChar As Byte = Ar(b) Or &H20 'Shift next character into lower case ("A" -> "a")
                line = Encoding.ASCII.GetString(Ar, b, ll)

                If SDPStart Then
                    ' Added before header matching, so once SDP collection starts every later line
                    ' lands in SDP, headers included.
                    SDP.Add(Encoding.ASCII.GetString(Ar, b, ll))
                End If
                If firstChar = Asc("c"c) Then
                    If MatchStr(Ar, b, b_CSEQ) Then
                        CSeq = GetValue(Ar, b, ll)
                        Continue Do
                    End If
                    If MatchStr(Ar, b, b_CallID) Then
                        CallID = GetValue(Ar, b, ll)
                        Continue Do
                    End If
                    If MatchStr(Ar, b, b_Contact) Then
                        ' Multiple Contact headers are joined with "|". The trailing separator is
                        ' removed after the loop.
                        Contact = Contact & GetValue(Ar, b, ll) & "|"
                        Continue Do
                    End If
                    If MatchStr(Ar, b, b_ContentType) Then
                        ContentType = GetValue(Ar, b, ll)
                        If ContentType.Contains("sdp") Then
                            SDPStart = True
                        End If
                        Continue Do
                    End If
                    If MatchStr(Ar, b, b_ContentLength) Then
                        ContentLength = toInt(GetValue(Ar, b, ll), 0)
                        Continue Do
                    End If
                ElseIf firstChar = Asc("t"c) Then
                    If MatchStr(Ar, b, b_To) Then
                        ToDNLine = Encoding.ASCII.GetString(Ar, b, ll)
                    End If
                ElseIf firstChar = Asc("f"c) Then
                    If MatchStr(Ar, b, b_From) Then
                        FromDNLine = Encoding.ASCII.GetString(Ar, b, ll)
                    End If
                ElseIf firstChar = Asc("u"c) Then
                    If MatchStr(Ar, b, b_UserAgent) Then
                        UserAgent = GetValue(Ar, b, ll)
                    End If
                ElseIf firstChar = Asc("s"c) Then
                    ' A Server header, as sent in responses, also fills UserAgent, so the last of
                    ' the two in the message wins.
                    If MatchStr(Ar, b, b_Server) Then
                        UserAgent = GetValue(Ar, b, ll)
                    End If
                ElseIf firstChar = Asc("w"c) Then
                    If MatchStr(Ar, b, b_Warning) Then
                        Warning = GetValue(Ar, b, ll)
                    End If
                ElseIf firstChar = Asc("x"c) Then
                    If MatchStr(Ar, b, b_XSiemens) Then
                        XSiemens = GetValue(Ar, b, ll)
                    End If
                    If (MatchStr(Ar, b, b_XSiemensRTP) Or MatchStr(Ar, b, b_XSiemensRTP1)) Then
                        XSiemensRTP = GetValue(Ar, b, ll)
                    End If
                    If MatchStr(Ar, b, b_XSiemensTID) Then
                        XSiemensTID = GetValue(Ar, b, ll)
                    End If
                ElseIf firstChar = Asc("p"c) Then
                    If MatchStr(Ar, b, b_PAssertedID) Then
                        PAssertedLine = GetValue(Ar, b, ll)
                    End If
                End If
            Loop Until l <= 0
            If Not CSeq.Contains(" ") Then
                SIPMethod = SIPMethod.Unknown
                Return SIPMethod
            End If
            If CallID.Equals("") Then
                SIPMethod = SIPMethod.Unknown
                Return SIPMethod
            End If
            ToDN = GetDN(ToDNLine)
            FromDN = GetDN(FromDNLine)
            FromName = GetName(FromDNLine).Replace("""", "")
            ToName = GetName(ToDNLine).Replace("""", "")
            PAssertedName = GetName(PAssertedLine).Replace("""", "")
            If Contact.EndsWith("|") Then
                Contact = RemoveLast(Contact)
            End If
            ContactName = GetName(Contact).Replace("""", "")
            If RequestLine.StartsWith("SIP") Then
                ' Splits into at most three parts, so "SIP/2.0 486 Busy Here" gives StatusCode 486
                ' and MSGType "486 Busy Here". A non-numeric code becomes 999.
                Dim x() As String = Split(RequestLine, " ", 3, CompareMethod.Text)
                If IsNumeric(x(1)) Then
                    StatusCode = CInt(x(1))
                Else
                    StatusCode = 999
                End If
                MSGType = TruncateStr(x(1) & " " & x(2), 32, "").Trim
                SIPMethod = SIPMethod.Status
                Return SIPMethod
            End If
            ' For requests, the first word, e.g. "INVITE", becomes the method only if it is listed
            ' in SIPTypes; otherwise the message is Unknown.
            MSGType = RequestLine.Split(CChar(" "))(0)
            If SIPTypes.Contains(MSGType) Then
                SIPMethod = [Enum].Parse(GetType(SIPMethod), MSGType)
                Return SIPMethod
            End If
            SIPMethod = SIPMethod.Unknown
            MSGType = SIPMethod.ToString
            Return SIPMethod

        Catch ex As Exception
            Log("clsSIPParse.Parse", ex, "line=" & line)
            ' Writes the whole message to the log so the line that failed can be seen in context.
            lg.LogLines(System.Text.Encoding.ASCII.GetString(Ar, Start, Length))
            SIPMethod = SIPMethod.Unknown
            MSGType = SIPMethod.ToString
            Return SIPMethod
        End Try
    End Function

    ''' <summary>
    ''' Finds each "via:" header in the last parsed message. It cuts the text after the name up to
    ''' the next ";" and reduces it with GetSubstr and GetIP, adding "" where no IP address is
    ''' found.
    ''' </summary>
    Public Function GetViaHeaders() As String()
        Dim x As Integer = c_Start
        Dim l As Integer = c_Length
        Dim l1 As List(Of String) = New List(Of String)
        Do
            x = FindStrIgnoreCase(c_ar, x + 1, l, b_via, False)
            If x < 0 Then
                Exit Do
            End If
            ' Remaining length is measured from the match, so the next search stays inside the
            ' message.
            l = c_Length - (x - c_Start)
            Dim f As Integer = Array.IndexOf(c_ar, CByte(Asc(";")), x, l)
            Dim s As String = BytetoStr(c_ar, x + b_via.Length, f - x - b_via.Length).Trim
            l1.Add(GetIP(GetSubstr(s, " ")))
        Loop While x > 0
        Return l1.ToArray
    End Function

    Public Function GetIP(ByVal s As String) As String
        Dim l As Integer
        l = s.IndexOf("@"c)
        If l < 0 Then
            l = s.ToLower.IndexOf("sip:")
            If l >= 0 Then
                s = s.Substring(l + 4)
                l = -1
            End If
        End If
        l += 1
        s = s.Replace(";", ">").Replace(":"c, ">"c)

        Dim l1 As Integer = s.IndexOf(">"c, l)
        If l1 < 0 Then
            l1 = s.Length
        End If
        Dim r As String = s.Substring(l, l1 - l)
        If isIP(r) Then
            Return r
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Returns the first collected SDP line starting with the given character, e.g. "c" for the
    ''' connection line, or "" when none matches.
    ''' </summary>
    Public Function GetSDP(ByVal line As Char) As String
        For Each sdpLine As String In SDP
            If sdpLine.StartsWith(line) Then
                Return sdpLine
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' "101 INVITE" sets SeqNumber 101 and Method "INVITE" and returns True. A missing or leading
    ''' space returns False. A non-numeric number also returns False, but Method is already set.
    ''' </summary>
    Public Shared Function ParseCSeq(ByVal CSeq As String, ByRef Method As String, ByRef SeqNumber As Integer) As Boolean
        Dim p As Integer = CSeq.IndexOf(" "c)
        If p < 1 Then
            Return False
        End If
        Method = CSeq.Substring(p).Trim
        Dim s As String = CSeq.Substring(0, p).Trim
        If IsNumeric(s) Then
            SeqNumber = CInt(s)
            Return True
        End If
        Return False
    End Function

    Public Overrides Function ToString() As String
        ' Re-reads the last parsed message from the stored buffer, so it depends on Clear not
        ' having run.
        Return BytetoStr(c_ar, MsgStart, MsgLength)
    End Function

    ''' <summary>
    ''' Returns the rest of the line after its first colon, skipping one space. "Call-ID: abc@host"
    ''' gives "abc@host", and a line with no colon gives "".
    ''' </summary>
    Private Function GetValue(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer) As String
        Dim l As Integer = Array.IndexOf(ar, CByte(Asc(":"c)), Start, Length) + 1
        If l <= 0 Then
            Return ""
        End If
        'Skip White Space
        If ar(l) = Asc(" "c) Then
            l += 1
        End If
        Return Encoding.ASCII.GetString(ar, l, Length - (l - Start))
    End Function

    ''' <summary>
    ''' Compares only the first str.Length bytes, so it matches a prefix. The bound check keeps the
    ''' comparison inside the buffer.
    ''' </summary>
    Private Function MatchStr(ByVal ar() As Byte, ByVal Start As Integer, ByVal str() As Byte) As Boolean
        If Start + str.Length > ar.Length Then
            Return False
        End If
        For x As Integer = 0 To str.Length - 1
            If (ar(Start + x) Or &H20) <> str(x) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the user part between "sip:" (or "sips:") and "@", e.g. "4711" from "To:
    ''' &lt;sip:4711@host&gt;". InStr returns 0 when the text is not found, so "+ 4" gives 4 for a
    ''' missing "sip:".
    ''' </summary>
    Private Function GetDN(ByVal s As String) As String
        Dim l As Integer
        Dim l1 As Integer
        Dim r As String

        l = InStr(s, "sip:", CompareMethod.Text) + 4
        If l <= 4 Then
            l = InStr(s, "sips:", CompareMethod.Text) + 5
            If l <= 5 Then
                Return ""
            End If
        End If
        l1 = InStr(l, s, "@", CompareMethod.Text)
        If l1 = 0 Then
            Return ""
        End If
        r = Mid(s, l, l1 - l)
        Return r
    End Function

    ''' <summary>
    ''' Takes the text between ": " and " &lt;", so 'From: "Bob" &lt;sip:1@h&gt;' gives '"Bob"'.
    ''' Values with no header name, such as Contact or P-Asserted-Identity, start at position 1.
    ''' With no " &lt;", or an empty name, it returns "".
    ''' </summary>
    Private Function GetName(ByVal s As String) As String
        Dim l As Integer
        Dim l1 As Integer
        Dim r As String
        l = InStr(s, ": ", CompareMethod.Text)
        If l > 0 Then
            l += 2
        End If
        l1 = InStr(s, " <", CompareMethod.Text)
        If l1 = 0 And l = 0 Then
            Return ""
        End If
        If l >= l1 Then
            Return ""
        End If
        If l = 0 Then
            l += 1
        End If
        r = Mid(s, l, l1 - l)
        Return r
    End Function

End Class
