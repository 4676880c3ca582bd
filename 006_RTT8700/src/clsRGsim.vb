' Simulates the device side of a UDP trace protocol: it listens on a fixed local port, answers
' start, stop and status commands, and streams synthetic trace packets once a trace type is set. A
' background thread started by RestartClient receives datagrams and passes each to GotMessage.
' GotMessage acknowledges the command and records where replies and traces go. TimerHitSecond,
' called from outside once per second, then emits the trace traffic. One UdpClient both receives
' and sends, so replies leave from the listening port, and the trace type field is shared between
' the listener thread and the timer caller.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Net.Sockets
Imports System.Net
Imports System.Threading


''' <summary>
''' Counters are only reset by ClearCounts; RGClose must run before disposal so the listener thread
''' can exit.
''' </summary>
Public Class clsRGSim

#Region "Variable Definitions"

    ''' <summary>
    ''' Result of SendMessage; the callers shown ignore it, and only failures are logged.
    ''' </summary>
    Private Enum SendResults As Integer
        OK = 0
        NotConnected = 1      'Not currently connected to destination
        NoSocket = 2          'Socket Failure
        Unknown = 3
    End Enum

    ''' <summary>
    ''' Refreshed from each received command's address, so it follows the last sender that issued a
    ''' command.
    ''' </summary>
    Dim m_IPAddressSend As String
    Dim m_IPAddressRecv As String
    Dim m_SendPort As Integer
    Dim m_RecvPort As Integer

    ''' <summary>
    ''' Public because the message counters are read outside the class; sends are counted with
    ''' Interlocked because the listener thread and the timer caller both send.
    ''' </summary>
    Public m_RecvMsgCount As Long
    Public m_SendMsgCount As Long
    Dim m_RecvByteCount As Long
    Dim m_SendByteCount As Long

    ''' <summary>
    ''' Set by StopLink and polled by UDPListener between receive batches; this is the only orderly
    ''' way the listener thread ends.
    ''' </summary>
    Dim m_HaltProtocol As Boolean
    Dim m_Active As Boolean
    Dim m_RGName As String

    ''' <summary>
    ''' Bit flags, tested with And in TimerHitSecond, so one start command can enable several trace
    ''' kinds at once.
    ''' </summary>
    Dim m_TraceType As RTTType
    Dim m_TraceTypeParms As String
    Dim m_SIPMess As String
    ''' <summary>
    ''' The field initializer creates an unbound client; RestartClient replaces it with one bound to
    ''' the receive endpoint and closes this one.
    ''' </summary>
    Dim u_ClientRecv As New UdpClient
    Dim u_ipEndPointSend As IPEndPoint
    Dim u_ipEndPointRecv As IPEndPoint

    Dim m_ListernThread As Thread

    ''' <summary>
    ''' Hex strings filled by SetMessages and cycled through by TimerHitSecond; it must not be empty
    ''' while Q931 tracing is on, or the Mod divides by zero.
    ''' </summary>
    Dim m_Messages As New List(Of String)
    Dim m_Calls As Long

#End Region

#Region "Constructors and Init/Close"
    ''' <summary>
    ''' SetMessages must run first, because the listener started by RestartClient can turn tracing
    ''' on before any timer tick.
    ''' </summary>
    Sub New()
        SetMessages()
        RestartClient()
    End Sub

    Private Sub RestartClient()

        Try
            m_RGName = "RG Sim"
            m_IPAddressSend = "127.0.0.1"
            m_IPAddressRecv = "127.0.0.1"
            ' Picks a local address, then overwrites the loopback default with it; an empty result
            ' would make the lookup below fail into the catch.
            m_IPAddressRecv = GetBestIPAddress("127.0.0.1")
            m_RecvPort = 41390

            ' Among the resolved addresses, the last one whose text matches the dotted four-number
            ' pattern wins; if none match, the first address is kept.
            Dim IPs() As IPAddress = System.Net.Dns.GetHostAddresses(m_IPAddressRecv)
            Dim bestIP As IPAddress = IPs(0)
            For Each IP In IPs
                If System.Text.RegularExpressions.Regex.IsMatch(IP.ToString, "(\d+)\.(\d+)\.(\d+)\.(\d+)") Then
                    bestIP = IP
                    Lg.Log("IPs=" & IP.ToString)
                Else
                    Lg.Log("Found IP Address not of form xxx.xxx.xxx.xxx - will ignore --> " & IP.ToString)
                End If
            Next

            u_ipEndPointRecv = New IPEndPoint(bestIP, m_RecvPort)
            Dim oldClient As UdpClient = u_ClientRecv
            ' The new client is bound before the old one is closed, so the field never points at a
            ' disposed client while it is being replaced.
            u_ClientRecv = New UdpClient(u_ipEndPointRecv)
            If oldClient IsNot Nothing Then oldClient.Close()

            u_ClientRecv.DontFragment = True
            Dim s As Socket = u_ClientRecv.Client
            s.ReceiveBufferSize = 131072
            s.SendBufferSize = 1048576

            ' The listener runs on its own thread and calls GotMessage there, so command handling
            ' runs concurrently with TimerHitSecond.
            m_ListernThread = New Thread(AddressOf UDPListener)

            Lg.LogDebug("RG Simulator Recv Port=" & m_RecvPort)
            m_ListernThread.Start()

        Catch ex As Exception
            Lg.Log("RG Simulator can not startup err=" & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Scores each local IPv4-pattern address with StrCompareCount against SendIP and keeps the
    ''' highest; ties keep the earlier address. If no address matches the pattern, the result is an
    ''' empty string.
    ''' </summary>
    Private Function GetBestIPAddress(ByVal SendIP As String) As String
        Dim hostName = System.Net.Dns.GetHostName() ' get the local machine name
        Dim IPs() As IPAddress = System.Net.Dns.GetHostAddresses(hostName) ' get the list of IP's

        Dim bestMatchIP As String = ""
        Dim bestMatchCount As Integer = -1
        Dim logStr As String = "GetMyIPAddresses Host=" & hostName & " IPs:"

        For Each ip As IPAddress In IPs
            If System.Text.RegularExpressions.Regex.IsMatch(ip.ToString, "(\d+)\.(\d+)\.(\d+)\.(\d+)") Then
                logStr &= ip.ToString & ", "
                Dim cm As Integer = StrCompareCount(SendIP, ip.ToString)
                If cm > bestMatchCount Then
                    bestMatchCount = cm
                    bestMatchIP = ip.ToString
                End If
            Else
                Lg.Log("Found IP Address not of form xxx.xxx.xxx.xxx - will ignore --> " & ip.ToString)
            End If
        Next
        Lg.LogDebug(RemoveLast(logStr, 2))
        GetBestIPAddress = bestMatchIP
    End Function

    Public Sub RGClose()
        StopLink()
    End Sub

    ''' <summary>
    ''' Also zeroes m_Calls, which feeds the call count and block figures reported by the
    ''' number-of-calls status reply.
    ''' </summary>
    Public Sub ClearCounts()
        m_RecvMsgCount = 0
        m_SendMsgCount = 0
        m_RecvByteCount = 0
        m_SendByteCount = 0
        m_Calls = 0
    End Sub

#End Region

#Region "Private (and Protected) Methods"
    ''' <summary>
    ''' Drains every datagram waiting in the buffer before checking the halt flag, then sleeps 1 ms,
    ''' so the loop polls instead of blocking inside Receive. Any exception ends the thread and
    ''' closes the client.
    ''' </summary>
    Private Sub UDPListener()
        Dim AllMessages As String = ""

        m_Active = True
        Try
            Do
                While (u_ClientRecv.Available > 0)
                    Dim ar As Byte()
                    ' Receive overwrites u_ipEndPointRecv with the sender's endpoint; replies use
                    ' the address and port carried inside the command instead.
                    ar = u_ClientRecv.Receive(u_ipEndPointRecv)    'Receive Blocks until packed arrives
                    GotMessage(ar)
                    m_RecvMsgCount += 1
                    m_RecvByteCount += ar.Length
                End While

                If m_HaltProtocol = True Then
                    Lg.LogFileOnly("RG Simulator -- UDP Successfully Shut Down")
                    m_Active = False
                    u_ClientRecv.Close()
                    Exit Sub
                End If
                Thread.Sleep(1)
            Loop
        Catch ex As System.ObjectDisposedException
            Lg.Log("Close RG Simulator - Got Object Disposed")
            m_Active = False
            u_ClientRecv.Close()
        Catch ex As Threading.ThreadAbortException
            Lg.Log("Close RG Simulator - Got Object ThreadAbortException")
            m_Active = False
            u_ClientRecv.Close()
        Catch ex As Exception
            Lg.Log("Close RG Simulator - Got UDPListener error=" & ex.Message)
            m_Active = False
            u_ClientRecv.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Sets the halt flag and pumps the UI message loop while waiting for the listener to exit. It
    ''' gives up and returns False after about 1000 checks. Returns True at once when no listener is
    ''' running.
    ''' </summary>
    Private Function StopLink() As Boolean
        Dim i As Integer = 0

        If m_ListernThread Is Nothing Then GoTo done
        If m_ListernThread.IsAlive = False Then GoTo done

        m_HaltProtocol = True
        While m_ListernThread.IsAlive
            My.Application.DoEvents()
            If i > 1000 Then
                Lg.Log("RG=" & m_RGName & " Unable to stop link after 1000 trys")
                Return (False)
            End If
            i += 1
        End While

done:
        Return (True)
    End Function

    ''' <summary>
    ''' Sends from the listening socket to u_ipEndPointSend, so StartSend must have run first. Any
    ''' send failure resets the trace type to none, which stops TimerHitSecond from generating
    ''' further traffic.
    ''' </summary>
    Private Function SendMessage(ByVal message As Byte()) As SendResults
        If Not (u_ClientRecv Is Nothing) Then
            Try
                u_ClientRecv.Send(message, message.Length, u_ipEndPointSend)
                Interlocked.Increment(m_SendMsgCount)
                Interlocked.Add(m_SendByteCount, message.Length)
                Return (SendResults.OK)
            Catch ex As System.ObjectDisposedException
                Lg.Log("Unable to Send UPD Message Object Disposed rg=" & m_RGName & " err=" & ex.Message)
                m_TraceType = RTTType.RTT_NONE
                Return (SendResults.NotConnected)
            Catch ex As System.Net.Sockets.SocketException
                Lg.Log("Unable to Send UPD Message Socket Exception rg=" & m_RGName & " err=" & ex.Message)
                m_TraceType = RTTType.RTT_NONE
                Return (SendResults.NoSocket)
            Catch ex As Exception
                Lg.Log("Unable to Send UPD Message rg=" & m_RGName & " err=" & ex.Message)
                m_TraceType = RTTType.RTT_NONE
                Return (SendResults.Unknown)
            End Try
        Else
            Lg.Log("No Client Setup Sending for rg=" & m_RGName)
        End If
    End Function

    ''' <summary>
    ''' Every recognised command is acknowledged before any status payload, so a client sees the ACK
    ''' first. Parse or processing errors are logged and the datagram is dropped.
    ''' </summary>
    Private Sub GotMessage(ByVal ar() As Byte)
        Dim cmd As RTTCommand
        Dim Count As Integer
        Dim msg As String

        Try
            cmd = UnPackRTTCommand(ar)
            Lg.LogDebug("RG Simulator Got UDP Message -> " & DispRttCommand(cmd))
            Select Case cmd.Command

                Case RTTCmd.RTT_START
                    m_TraceType = cmd.Packet_Type
                    m_TraceTypeParms = cmd.Parameters.Trim
                    ' Replies and later traces go to the address carried in the command, not to
                    ' the datagram's source.
                    m_IPAddressSend = UinttoIP(cmd.IPaddr)
                    SendRTTAck(cmd)

                Case RTTCmd.RTT_STOP
                    m_TraceType = RTTType.RTT_NONE
                    m_IPAddressSend = UinttoIP(cmd.IPaddr)
                    SendRTTAck(cmd)

                Case RTTCmd.RTT_STATUS_MEMSHOW
                    SendRTTAck(cmd)
                    ' Rnd returns values in [0,1), so the reported figure falls between 4300000
                    ' and 4310000.
                    Count = 4300000 + (CInt(Rnd() * 10000))
                    SendStatus(RTTCmd.RTT_STATUS_MEMSHOW, StrToByte("free   " & Count & "  "))
                Case RTTCmd.RTT_STATUS_NUM_CALLS
                    SendRTTAck(cmd)
                    ' The block figure counts down through 1999 and wraps. For example, m_Calls =
                    ' 2500 gives 2500 Mod 1999 = 501, so 1999 - 501 = 1498.
                    msg = "Total Handled calls         :" & m_Calls & ".  call blocks  : " & 1999 - (m_Calls Mod 1999) & ".  "
                    SendStatus(RTTCmd.RTT_STATUS_NUM_CALLS, StrToByte(msg))

                Case RTTCmd.RTT_STATUS_BUILD_INFO
                    SendRTTAck(cmd)
                    SendStatus(RTTCmd.RTT_STATUS_BUILD_INFO, StrToByte("Version of RTT Simulator is: " & Ver))

                Case RTTCmd.RTT_STATUS_RG_MODE
                    SendRTTAck(cmd)
                    SendStatus(RTTCmd.RTT_STATUS_RG_MODE, StrToByte("RG Mode: Normal ."))

                Case RTTCmd.RTT_STATUS_CPU_USAGE
                    SendRTTAck(cmd)
                    SendStatus(RTTCmd.RTT_STATUS_CPU_USAGE, StrToByte("CPU Usage: " & PC_CPU_Usage & " percent."))

                ' Only acknowledged; no status payload follows.
                Case RTTCmd.RTT_STATUS_SHOWACTIVE
                    SendRTTAck(cmd)

                Case Else
                    Lg.Log("RG Sim - Got Invalid Message cmd=" & cmd.Command.ToString)
            End Select
        Catch ex As Exception
            Lg.Log("GotMessage -- Error during processing of message err=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the reply endpoint on every acknowledgement. As in RestartClient, the last resolved
    ''' address matching the IPv4 pattern wins.
    ''' </summary>
    Private Sub StartSend(ByVal Port As Integer, ByVal IPAddress As UInt32)
        m_SendPort = Port
        m_IPAddressSend = UinttoIP(IPAddress)
        Dim IPs() As IPAddress = System.Net.Dns.GetHostAddresses(m_IPAddressSend)
        Dim bestIP As IPAddress = IPs(0)

        For Each IP In IPs
            If System.Text.RegularExpressions.Regex.IsMatch(IP.ToString, "(\d+)\.(\d+)\.(\d+)\.(\d+)") Then
                bestIP = IP
                Lg.Log("IPs=" & IP.ToString)
            Else
                Lg.Log("Found IP Address not of form xxx.xxx.xxx.xxx - will ignore --> " & IP.ToString)
            End If
        Next

        u_ipEndPointSend = New IPEndPoint(bestIP, m_SendPort)
        Lg.LogDebug("RG Simulator Start Send Ports Recv=" & m_RecvPort & " Send=" & m_SendPort)
    End Sub

    ''' <summary>
    ''' A header-only acknowledgement of the 28-byte header length with a zero message length. It
    ''' echoes the command's protocol and packet type.
    ''' </summary>
    Private Sub SendRTTAck(ByVal cmd As RTTCommand)
        StartSend(cmd.Port, cmd.IPaddr)

        Dim h As New RTTHeader
        h.Protocol = cmd.Protocol
        h.Encrption_Flags = 0
        h.Msg_Len = 0
        h.Packet_Type = cmd.Packet_Type
        h.Command = RTTCmd.RTT_ACK
        h.Cause = RTTCause.RTT_OK
        h.Seq_Number = 0
        h.Packet_Len = 28
        h.CapTime = NumSeconds(Now.ToString)
        h.Ticks = String.Format("{0:ffff}", Now)

        SendMessage(PackRTTHeader(h))
    End Sub


    ''' <summary>
    ''' Each enabled trace kind emits its traffic once per iteration. The iteration count comes from
    ''' the LogOpts entry read below, so output scales linearly with that value. Because trace types
    ''' are flags, one iteration can produce a Q931, a SIP and several debug packets.
    ''' </summary>
    Public Sub TimerHitSecond(ByVal Cnt As Long)
        Dim MsgNum As Integer
        Dim ar() As Byte

        If u_ClientRecv Is Nothing Then RestartClient()
        Dim CallsPerSecond = CInt(Val(LogOpts.Item("txtMaxLoggingSize")))
        Lg.LogOnce("Simulator at " & CallsPerSecond & " CPS")

        For i = 1 To CallsPerSecond
            If (m_TraceType And RTTType.RTT_Q931) Then
                ' Rotates through the stored frames. For example, with Cnt = 10, i = 3 and four
                ' messages, (10 + 3) Mod 4 = 1 selects the second frame.
                MsgNum = (CInt(Cnt) + i) Mod m_Messages.Count
                ar = StrToByte(HextoStr(m_Messages(MsgNum)))
                ' CInt(Rnd() * 4) rounds, so the cause varies from 0 through 4.
                SendTraceV1(RTTType.RTT_Q931, ar, CType(CInt(Rnd() * 4), RTTCause))
                m_Calls += 1
            End If

            If (m_TraceType And RTTType.RTT_SIP) Then
                Dim msg As String
                Static Incrementer1 As Integer = 0
                Incrementer1 = Incrementer1 + 1

                ' The static counter replaces the digit run in the template's Call-ID; for
                ' example, 42 becomes 0000042, so consecutive SIP messages differ.
                msg = m_SIPMess.Replace("94985243", Format(Incrementer1, "0000000"))
                ar = StrToByte(msg)

                ' Even counts go out as version 1 packets and odd counts as version 2, so SIP
                ' traffic alternates between the two header formats.
                If Incrementer1 Mod 2 = 0 Then
                    SendTraceV1(RTTType.RTT_SIP, ar, RTTCause.RTT_OK)
                Else
                    SendTraceV2(RTTType.RTT_SIP, ar, RTTCause.RTT_OK)
                End If
                m_Calls += 1
            End If

            If (m_TraceType And RTTType.RTT_DEBUG) Then
                Dim Cats As String
                Dim cat As String

                ' Colons and spaces both separate categories; "a:b c" yields three debug packets
                ' per iteration, and empty pieces are skipped.
                Cats = m_TraceTypeParms.Replace(":", " ")
                Dim strarray() As String = Cats.Split(New Char() {" "c})
                For Each cat In strarray
                    If Not (cat.Trim = "") Then
                        ar = StrToByte(Format(Now, "yyyy-MM-dd HH:mm:ss-ffff ") & "Cat for type = " & cat.Trim)
                        SendTraceV1(RTTType.RTT_DEBUG, ar, RTTCause.RTT_OK)
                        m_Calls += 1
                    End If
                Next
            End If

        Next

        ' Shows total messages sent, which includes acknowledgements and status replies as well as
        ' traces.
        MainStatusDisplay.SetValue("SimCalls", m_SendMsgCount.ToString)
    End Sub


    ''' <summary>
    ''' Frames a status payload behind a version 1 header. The length is the 28-byte header plus the
    ''' payload; a payload too large for the 16-bit length fails the conversion and is only logged.
    ''' </summary>
    Private Sub SendStatus(ByVal Command As RTTCmd, ByVal ar() As Byte)

        Try
            Dim h As New RTTHeader
            Dim NowTime As Date = "January 1, 1970 00:00:00 GMT"
            ' Whole seconds from the epoch string to the current local time; this becomes the
            ' capture time.
            Dim diff As Long = DateDiff(DateInterval.Second, NowTime, Now)

            h.Protocol = Protocol.Version_1
            h.Packet_Type = RTTType.RTT_STATUS
            h.Command = Command
            h.Cause = RTTCause.RTT_OK
            h.Packet_Len = CType(28 + ar.Length, UInt16)
            h.CapTime = diff
            h.Direction = RTTDir.RG_OUT

            Dim arOut(h.Packet_Len - 1) As Byte
            ' Only the first 28 bytes of the packed header are copied; the payload starts right
            ' after them.
            Array.Copy(PackRTTHeader(h), arOut, 28)
            Array.Copy(ar, 0, arOut, 28, ar.Length)
            SendMessage(arOut)
        Catch ex As Exception
            Lg.Log("Send Stats -> Problem Forming Message err=" & ex.Message)
        End Try
    End Sub


    Private Sub SendTraceV1(ByVal Type As RTTType, ByVal ar() As Byte, ByVal Cause As RTTCause)

        Try
            Dim tm As Integer
            Dim h As New RTTHeader
            Dim NowTime As Date = "January 1, 1970 00:00:00 GMT"
            Dim diff As Long = DateDiff(DateInterval.Second, NowTime, Now)

            h.Protocol = Protocol.Version_1
            h.Packet_Type = Type
            h.Command = RTTCmd.RTT_TRACE_DATA
            h.Cause = Cause
            h.Packet_Len = CType(28 + ar.Length, UInt16)
            h.Seq_Number = NextSeqNumber

            ' The format yields the current ten-thousandths of a second, 0 to 9999. Scaling by
            ' 60/10000 maps it to 0 to 59; for example, 5000 becomes 30.
            tm = CInt(String.Format("{0:ffff}", Now))
            h.Ticks = CType(60 * tm / 10000, UInteger)
            h.CapTime = diff

            If Rnd() < 0.5 Then
                h.Direction = RTTDir.RG_OUT
            Else
                h.Direction = RTTDir.RG_IN
            End If

            Dim arOut(h.Packet_Len - 1) As Byte
            Array.Copy(PackRTTHeader(h), arOut, 28)
            Array.Copy(ar, 0, arOut, 28, ar.Length)
            SendMessage(arOut)

        Catch ex As Exception
            Lg.Log("Send Trace V1 -> Problem Forming Message err=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Like SendTraceV1, but inserts a 16-byte extension after the 28-byte header, so the payload
    ''' starts at byte 44.
    ''' </summary>
    Private Sub SendTraceV2(ByVal Type As RTTType, ByVal ar() As Byte, ByVal Cause As RTTCause)

        Try

            Dim tm As UInt32
            Dim h As New RTTHeader
            Dim h2 As RTTHeaderV2Ext
            Dim NowTime As Date = "January 1, 1970 00:00:00 GMT"
            Dim diff As Long = DateDiff(DateInterval.Second, NowTime, Now)

            h.Protocol = Protocol.Version_2
            h.Packet_Type = Type
            h.Command = RTTCmd.RTT_TRACE_DATA
            h.Cause = Cause
            h.Packet_Len = CType(44 + ar.Length, UInt16)
            h.Seq_Number = NextSeqNumber

            ' The format gives the current millionths of a second. Multiplying by 1000 gives
            ' billionths; the largest value, 999999000, still fits in UInt32.
            tm = CType(CUInt(String.Format("{0:ffffff}", Now)) * 1000, UInt32)
            h.Ticks = tm
            h.CapTime = diff

            If Rnd() < 0.5 Then
                h.Direction = RTTDir.RG_OUT
            Else
                h.Direction = RTTDir.RG_IN
            End If

            h2 = New RTTHeaderV2Ext
            ' The extension always carries these fixed endpoints; only the transport varies.
            h2.srcIP = IPtoUint("10.20.30.40")
            h2.srcPort = 1234
            h2.destIP = IPtoUint("50.60.70.80")
            h2.destPort = 5678

            h2.Transport = Transport.TCP
            ' Non-SIP traces are always marked TCP; SIP traces are marked UDP about half the time.
            If Type = RTTType.RTT_SIP And Rnd() < 0.5 Then
                h2.Transport = Transport.UDP
            End If

            Dim arOut(h.Packet_Len - 1) As Byte
            Array.Copy(PackRTTHeader(h), arOut, 28)
            Array.Copy(PackRTTV2Header(h2), 0, arOut, 28, 16)
            Array.Copy(ar, 0, arOut, 44, ar.Length)

            SendMessage(arOut)

        Catch ex As Exception
            Lg.Log("Send Trace V2 -> Problem Forming Message err=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the Q931 frame list and the SIP template; TimerHitSecond decodes the hex strings with
    ''' HextoStr before sending.
    ''' </summary>
    Private Sub SetMessages()

        m_Messages.Add("0802807345080280904C0C008335353538383835323831")
        m_Messages.Add("0802022B4508028090")
        m_Messages.Add("0802803D071C389FAA068001008201008B0100A12A0202100306082B0C028853020108301A03020640A014A10F0A0100120A353535383838353238370A01011E0281824C0C018135353538383835323837")
        m_Messages.Add("080201C65A")

        m_SIPMess = "SIP/2.0 404 Not Found" & vbCrLf &
                    "Via: SIP/2.0/TLS 203.0.113.96:5061;branch=z9hG4bK_brancha_0023426231" & vbCrLf &
                    "From: <sips:15550100001@203.0.113.96>;tag=snl_0008390798" & vbCrLf &
                    "To: <sips:15550100001@203.0.113.152>;tag=2799835638" & vbCrLf &
                    "Call-ID: 5682403121-5105710887123121-11-94985243" & vbCrLf &
                    "CSeq: 1 NOTIFY" & vbCrLf &
                    "Server: OpenStage_80_V1 R4.7.3 SIP 080417" & vbCrLf &
                    "Content-Length: 0" & vbCrLf
    End Sub

    ''' <summary>
    ''' Each read advances the static counter, so reading the property for display alone would also
    ''' skip a number. The counter wraps to 0 once it reaches 65535, and the next value after a wrap
    ''' is 1.
    ''' </summary>
    Public ReadOnly Property NextSeqNumber() As UShort
        Get
            Static CallCount As Integer = 0
            Static SeqNum As UShort = 0
            Static Pending As UShort = 0

            If SeqNum >= 65535 Then
                SeqNum = 0
            End If

            ' When the counter reaches 5, that call returns 6 and the next call returns 5, so the
            ' sequence deliberately runs 4, 6, 5, 7. This repeats after every wrap.
            If Pending <> 0 Then
                Pending = 0
                Return 5
            Else
                SeqNum += 1
                ' The extra increments at call counts 100 and 100000 each leave a one-number gap
                ' in the sequence. CallCount restarts after 100000 calls, so the gap at 100 recurs
                ' each cycle.
                If CallCount = 100000 Then
                    CallCount = 0
                    SeqNum += 1
                End If
                If CallCount = 100 Then
                    SeqNum += 1
                End If
                If SeqNum = 5 Then
                    SeqNum = 6
                    Pending = 5
                End If
                CallCount += 1
                Return SeqNum
            End If
        End Get
    End Property

#End Region

End Class
