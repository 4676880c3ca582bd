' Turns captured CSTA-over-TCP traffic into a CSV of messages, and separately converts a
' pipe-separated hex trace into a capture file. AnalyzeFiles gives ProcessCSTATCPMessage to the
' capture reader as its callback. That method stores the segment's time and direction in fields
' and hands the bytes to one of two clsHandleSegment buffers, which rebuild length-prefixed
' messages across segments and call NewResult. NewResult reads those same fields, so they are set
' before Add runs. Rows collect in c_Results and are appended to the result file after each input
' file.
Option Compare Text
Option Explicit On

Imports System.IO
Imports System.Net
Public Class clsConvertTCPtoCSTA
    Private c_Results As New Text.StringBuilder
    Private c_Seconds As Integer = 0
    Private c_Usec As Integer = 0
    Private c_isSend As Boolean = False

    Private c_Send As New clsHandleSegment(Me)
    Private c_Recv As New clsHandleSegment(Me)
    Private c_ResultFileName As String = ""


    Public Sub New()
    End Sub
    Public Sub AnalyzeFiles(FileNames As String(), Result As String)
        Dim TCP As New clsCAPReader(New clsCAPReader.CAPCallBack(AddressOf ProcessCSTATCPMessage))
        ' Any old result file is deleted first, so the file holds only this run's header and rows.
        If File.Exists(Result) Then
            Kill(Result)
        End If
        File.AppendAllText(Result, "Time,Seconds,Direction,Type,Invoke,Length,Message" & vbCrLf)
        c_ResultFileName = Result

        For Each FileName As String In FileNames
            Log("Analyse file=" & FileName & " CSTA TCP Messages")
            TCP.ProcessCapFile(FileName)
            My.Application.DoEvents()
            File.AppendAllText(c_ResultFileName, c_Results.ToString)
            c_Results.Remove(0, c_Results.Length)
        Next
        Log("Complete with Analyse TCP CSTA Files recv max=" & c_Recv.MaxCnt & " send max=" & c_Send.MaxCnt)
    End Sub

    Public Sub ProcessCSTATCPMessage(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal NumSec As Integer, ByVal USec As Integer, ByVal IPA As System.Net.IPEndPoint, ByVal IPB As System.Net.IPEndPoint)
        Dim S = Start
        Dim L = Length
        If Length = 0 Then
            Exit Sub
        End If
        c_Seconds = NumSec
        c_Usec = USec
        ' Port 1040 on IPA marks Send; one buffer per direction keeps partial messages of the two
        ' directions apart.
        c_isSend = (IPA.Port = 1040)

        If c_isSend Then
            c_Send.Add(Ar, Start, Length)
        Else
            c_Recv.Add(Ar, Start, Length)
        End If
    End Sub
    Public Sub Mike(MESSAGE As String)
        Dim RDR As New clsCAPLogger("c:\temp.cap", True)
        RDR.WriteUDPCapElement(MESSAGE, c_Seconds, c_Usec, IPCSTA, IPCSTA)
        RDR.Close()

    End Sub
    Public Sub NewResult(Type As String, InvokeID As String, Length As Integer, Message As String)
        ' Time is shifted by 3600 seconds, and the hh format gives a 12-hour clock.
        Dim ThisDate As DateTime = ToDate(c_Seconds + 3600)
        c_Results.Append(ThisDate & ":" & c_Usec & "," & Format(ThisDate, "hh:mm:ss") & "," & IIf(c_isSend, "Send", "Recv").ToString & ",")
        c_Results.Append(Type & "," & InvokeID & "," & Length & ",")
        c_Results.AppendLine(Message)
    End Sub
    ''' <summary>
    ''' Keeps the unfinished tail of the stream, up to 3001 bytes, in c_Buff and c_Len between
    ''' segments. A message is a 4-byte length read with NtoHl that counts the whole message, then 4
    ''' bytes of invoke ID text, then a body of length minus 8.
    ''' </summary>
    Public Class clsHandleSegment
        Private c_Buff(3000) As Byte
        Private c_Len As Integer
        Private c_Parent As clsConvertTCPtoCSTA
        Private c_twozeros() As Byte = {0, 0}

        Public MaxCnt As Integer = 0


        Public Sub New(parent As clsConvertTCPtoCSTA)
            c_Parent = parent
        End Sub
        Public Sub Add(ByVal ar() As Byte, Start As Integer, Length As Integer)
            Try

                Dim S = Start
                Dim L = Length
                ' Leftover and new bytes are joined in A; bytes past the data stay zero, so after
                ' the last whole message the header reads a zero length and the loop ends.
                Dim A(6000) As Byte
                Array.Copy(c_Buff, 0, A, 0, c_Len)
                Array.Copy(ar, Start, A, c_Len, Length)
                Start = 0
                Length = c_Len + Length
                Dim MesLen As Integer = 0
                Dim Cnt As Integer = 0
                While True
                    Cnt += 1
                    MaxCnt = Max(Cnt, MaxCnt)
                    If MesLen = Length Then
                        c_Len = 0
                    ElseIf MesLen + 9 > Length Then
                        If MesLen < Length Then
                            Start += MesLen
                            Length -= MesLen
                        End If
                        If Length < c_Buff.Length Then
                            Array.Copy(A, Start, c_Buff, 0, Length)
                            c_Len = Length
                            Exit Sub
                        End If
                    End If
                    Start += MesLen
                    Length -= MesLen
                    ' Two zero bytes are taken as the start of a length header; anything else
                    ' means the stream has lost its place.
                    If A(Start) = 0 And A(Start + 1) = 0 Then
                        Dim X As Integer = MesLen
                        MesLen = NtoHl(A, Start)
                        If MesLen = 0 Then
                            c_Len = 0
                            Exit While
                        End If
                        If Length >= MesLen Then
                            Dim InvokeID As String = BytetoStr(A, Start + 4, 4)
                            Dim STR As String = BytetoStr(A, (Start + 8), MesLen - 8)
                            Dim Type As String = GetSubstr(STR, "<", "><")
                            ' If the first tag is an XML declaration, the type comes from the next
                            ' element name.
                            If Type.Replace("?", "").StartsWith("xml") Then
                                Type = GetSubstr(STR, "><", " ")
                            End If
                            c_Parent.NewResult(Type, InvokeID, MesLen, STR)
                        End If
                    Else
                        ' Recovery logs a LostPlace row with a dump of the rest, then skips one
                        ' byte at a time until Valid accepts a header. Setting MesLen to 0 makes
                        ' the next pass start at that byte.
                        Dim S3 As String = "Lost place within File at " & ToDate(c_Parent.c_Seconds) & ":" & c_Parent.c_Usec
                        Log(S3)
                        c_Parent.NewResult("LostPlace", "----", 0, DumpAr(A, Start, Length, True))
                        While True
                            Dim H = DumpAr(A, Start, Length, True)
                            If Valid(A, Start, Length) Then
                                Exit While
                            End If
                            Start += 1
                            Length -= 1
                            If Length < 1 Then
                                Log("Could not find next message")
                                c_Len = 0
                                Exit Sub
                            End If
                        End While
                        MesLen = 0
                    End If
                End While

            Catch ex2 As Exception
                Log("clsHandleSegment.add", ex2, "")
            End Try
        End Sub
        ''' <summary>
        ''' A position counts as a message start when its length lies between 31 and 2499 and up to
        ''' 30 following bytes pass isText.
        ''' </summary>
        Public Function Valid(Ar() As Byte, Start As Integer, length As Integer) As Boolean
            Dim MesLength As Long = NtoHl(Ar, Start)
            If MesLength > 30 AndAlso MesLength < 2500 AndAlso isText(Ar, Start + 4, Min(30, length)) Then
                Return True
            End If
            Return False
        End Function


    End Class

    ''' <summary>
    ''' Lines need at least 7 pipe-separated fields, a numeric first field and Incoming or Outgoing
    ''' in field 5. Field 6 holds space-separated hex bytes, and CONTINUATION in field 4 extends the
    ''' previous message.
    ''' </summary>
    Public Shared Sub Convert3KtoCap(fn_in As String, fn_out As String)
        Dim capWR As New clsCAPLogger(fn_out, False)
        Try
        Dim CompleteMessage As New Text.StringBuilder
        Dim Direction As String
        Dim IPSRC As IPEndPoint
        Dim IPDST As IPEndPoint
        Dim CapTime As Integer
        For Each LINE In File.ReadAllLines(fn_in)
            Dim Ar() As String = LINE.Split("|")
            If Ar.Length < 7 Then
                Continue For
            End If
            If Not IsNumeric(Ar(0)) Then
                Continue For
            End If
            Direction = Ar(5).Trim
            If Not (Direction = "Incoming" Or Direction = "Outgoing") Then
                Continue For
            End If
            ' A new message first writes the previous one with that message's own endpoints and
            ' time, which is why this comes before the endpoints are reset; messages under 5 bytes
            ' are dropped.
            If Not Ar(4).Trim = "CONTINUATION" AndAlso CompleteMessage.Length >= 5 Then
                capWR.WriteTPKTCapElement(StrToByte(CompleteMessage.ToString), 4, CompleteMessage.Length - 4, CapTime, 0, IPSRC, IPDST)
            End If
            IPSRC = New IPEndPoint(IPAddress.Parse("3.0.0.0"), 0)
            IPDST = New IPEndPoint(IPAddress.Parse("0.0.0.0"), 0)
            If Direction = "Outgoing" Then
                ' For Outgoing lines the two placeholder endpoints trade places, so direction
                ' shows as source and destination.
                Swap(IPSRC, IPDST)
            End If
            If Not Ar(4).Trim = "CONTINUATION" Then
                CompleteMessage.Remove(0, CompleteMessage.Length)
            End If
            Dim codes() As String = Ar(6).Trim.Split(" ")
            For Each code As String In codes
                CompleteMessage.Append(Chr(HextoByte(code)))
            Next
            If CompleteMessage.Length >= 5 Then
                ' Field 1 is read as a time of day on a fixed base date and converted to seconds.
                CapTime = NumSeconds(CType("1/1/1980 " & Ar(1).Trim, DateTime))
            End If
        Next
        ' The last message has no following line to trigger its write, so it is written here.
        If CompleteMessage.Length >= 5 Then
            capWR.WriteTPKTCapElement(StrToByte(CompleteMessage.ToString), 4, CompleteMessage.Length - 4, CapTime, 0, IPSRC, IPDST)
        End If
        Finally
        capWR.Close()
        End Try

    End Sub
End Class
