Option Compare Text

Imports System.Threading
Imports System.Collections.Specialized


Public Class clsRGTracer


    Public Enum Status

        NotSet = 0
        Inactive = 1
        Waiting = 2
        Connected = 3
        NotConnected = 4
        CannotSend = 5
        MissedAck = 6
    End Enum


    ''' <summary>
    ''' This is Shared across all tracers. Each link setup raises it by one, so the next search
    ''' for a free receive port starts one higher.
    ''' </summary>
    Private Shared m_StartingPort As Integer = 32000
    ''' <summary>
    ''' The lock is Shared, so receiving and trace processing for every tracer in the process
    ''' run one at a time. It also guards m_HaltProtocol between StopLink and the listener
    ''' thread.
    ''' </summary>
    Private Shared m_Lock As New [Object]()
    Public m_RGName As String                                   'The RG Name
    Public m_CleanRGName As String                              'The RG Name with spaces removed  used for fileNames
    Public m_Tag As Object
    Private m_SendPort As Integer
    Private m_RecvPort As Integer
    Public m_RecvMsgCount As Long = 0
    Public m_SendMsgCount As Long = 0
    Private m_RecvByteCount As Long = 0                         'Recieve Byte Count
    Private m_SendByteCount As Long = 0                         'Send Byte Count
    Private m_Active As Boolean = False                         'Flag showing if in use 
    Private m_HaltProtocol As Boolean = False                   'Flag indicating to halt all action
    Private u_ipEndPointSend As Net.IPEndPoint                  'The UDP End Point
    Private u_ipEndPointRecv As Net.IPEndPoint                  'The UDP End Point
    Private u_ClientRecv As New Net.Sockets.UdpClient           'The UDP Client 
    Private m_ListernThread As Thread                           'The listening thread
    Private m_myRecvIPAddress As UInt32                         'Used to tell RG which Address to send
    Public m_MissedMessages As Long = 0                         'Lost messages due to Looking for Ack
    Public m_TotalMissedMessages As Long = 0                    'Lost Messages due to lost seq Numbers
    Private m_ackCount As Integer = 0                           'Used to tell if waiting for Ack is still ok
    Private m_resendCount As Integer = 0                        'Used to count number of times Start is sent
    Public m_lastCmd As RTTCmd = RTTCmd.RTT_STOP                'The last Cmd Sent to Rginteger
    Private m_LastType As RTTType = RTTType.RTT_NONE            'The last Type of Command
    Public m_IPAddressSend As String = ""                       'The IP Address of RG
    Private m_IPAddressRecv As String = ""                      'The IP Address of Simulators
    Private m_seqNumber As Integer = -1                         'The Next expected Seq Number 
    Private m_memUsuage As UInteger = 0                         'reported memory usage
    Private m_RGCPUUsage As String = ""                         'the RG CPU Usage
    Private m_RGBuild_Info As String = ""                       'RG build info string 
    Private m_activeCallBlocks As UInteger = 0                  'Num Active calls
    Private m_Calls As UInteger = 0                             'Num total Calls
    Private m_RGMode As String = ""                             'RG Mode
    Private m_404Count As Integer = 0                           '404 Counts
    Private m_404Total As Integer = 0                           '404 Total
    Private m_Status As Status = Status.NotSet                  'Stores last status
    Private m_Parameter As String = ""                          'Stores Last Parameter for Cats etc.
    Private m_RGTime As Integer = 0                             'Time of last message from RG
    Private DisplayDebugs As Boolean
    Private DisplayMessages As Boolean
    Public m_IP_8K As UInteger = modByte.IPtoUint("0.80.0.0")       'The virtual IP Address for 8Ks
    Public m_IP_4K As UInteger = modByte.IPtoUint("0.40.0.0")       'The virtual IP Address for 4Ks
    Public m_IP_87 As UInteger = modByte.IPtoUint("0.87.0.0")       'The virtual IP Address for 8700/Sim

    Public m_Logger As clsLogger.clslogFile                     'The logger object
    Public m_CatLogger As clsLogger.clslogFile                  'Logger object for the Cat log
    Private m_StatusLogger As clsLogger.clslogFile              'The Logger object for the Status Log
    Private c_Options() As Byte = modByte.StrToByte("OPTIONS sip:") 'OPTIONS Message
    Private c_404_Not_Found() As Byte = modByte.StrToByte("SIP/2.0 404 Not Found")
    Private m_Row As Windows.Forms.DataGridViewRow              'Used to update the Datagrid form

    ''' <summary>
    ''' This is the reorder buffer, keyed by sequence number Mod MaxSeq, with the raw datagram
    ''' as the value. It is only touched under m_Lock.
    ''' </summary>
    Private m_MessageQueue As New Hashtable
    ''' <summary>
    ''' The reorder queue keys and the expected sequence number both wrap at this value.
    ''' </summary>
    Private Const MaxSeq As Integer = &HFFFF             'The Max Seq Number to Use 
#Region "StartProg"


    Public Sub New(ByVal Name As String, ByVal IP_Address As String, ByVal Row As Windows.Forms.DataGridViewRow)
        Dim FName As String


        m_RGName = Name

        m_CleanRGName = modGeneral.CleanName(Name)
        m_IPAddressSend = IP_Address
        ' Every RG is sent commands on this same fixed port. Only the receive port varies per
        ' tracer.
        m_SendPort = 41390
        ' At this point m_Row is not yet set, so only m_Status is recorded. The grid first
        ' changes during ReStartLink.
        UpdateStatus(Status.Inactive)
        m_Row = Row
        'Try to start a Renew CapLogger


        m_Logger = Lg.StartCapLogger(Name)

        FName = "Status-" & m_CleanRGName                                                'Status Logger
        ' The column list fixes the order of the fields written at tick 230 of each cycle.
        m_StatusLogger = Lg.StartCSVLogger(FName, "Date,Time,Memory,Calls,Call Blocks,RG Mode,CPU Usage,Version,404 Count", "csv")
        m_StatusLogger.NoRestart = True


        'Start the Link
        ReStartLink()

    End Sub

    'This starts up the Link 
    Sub ReStartLink()

        Lg.LogDebug("Will try to restart the link for rg=" & m_RGName)

        ' The order matters. The old listener must stop first, and the receive socket must be
        ' bound before sending is set up, because every command tells the RG our receive
        ' address and port.
        StopLink()

        If SetupforReceiving() Then                     'setup receive

            If SetupforSending() Then                   'Now Send

                Lg.LogDebug("Link Setup for RG=" & m_RGName & "" & _
                           " Sending IP=" & Me.m_IPAddressSend & ":" & CStr(Me.m_SendPort) & _
                            " Recv IP=" & modByte.UinttoIP(Me.m_myRecvIPAddress) & ":" & CStr(m_RecvPort))
                ' Waiting stays shown until the first ACK sets Connected.
                UpdateStatus(Status.Waiting)

            Else
                UpdateStatus(Status.CannotSend)

            End If

        Else
            UpdateStatus(Status.Inactive)

        End If
    End Sub


    'This Stops the link in an awkward way because the receiving Thread is sitting in the UPDListner Loop 
    Function StopLink() As Boolean

        Dim cnt As Integer = 0

        ' With no thread, or a thread that has already ended, there is nothing to stop and the
        ' call reports success.
        If m_ListernThread IsNot Nothing Then                           'If no thread go back
            If m_ListernThread.IsAlive Then
            Else
                Return True
            End If
        Else
            Return True
        End If

        ' The listener checks this flag only between receive batches. When it sees the flag,
        ' it closes the socket, shows NotConnected and returns.
        SyncLock (m_Lock)                                               'Stops the Receive Thread Loop
            m_HaltProtocol = True
        End SyncLock

        Lg.Log("Try to stop rg=" & m_RGName)
        Do While True


            My.Application.DoEvents()
            Thread.Sleep(1)
            SyncLock (m_Lock)                                            'Wait for loop to shut down
                If Not m_ListernThread.IsAlive Then cnt = -1
            End SyncLock
            If cnt = -1 Then Exit Do
            ' Gives up after 1000 passes and returns False. ReStartLink still goes on to set
            ' up a new link.
            If cnt > 1000 Then
                Lg.Log("RG=" & m_RGName & " Unable to stop link after 1000 trys")
                Return False
            End If

            cnt = cnt + 1
        Loop
        My.Application.DoEvents()


        Lg.Log("Link Stopped for RG=" & m_RGName & " cnt=" & CStr(cnt))
        Return True

    End Function

    Public Sub RGClose()

        StopLink()
        If m_CatLogger IsNot Nothing Then m_CatLogger.Close(True)
        m_StatusLogger.Close(True)
        m_Logger.Close(True)
    End Sub

    Sub ClearCounts()

        m_RecvMsgCount = 0
        m_SendMsgCount = 0
        m_RecvByteCount = 0
        m_SendByteCount = 0
        m_MissedMessages = 0
        m_TotalMissedMessages = 0

        m_404Count = 0
        m_404Total = 0


    End Sub


#End Region

#Region "Commands"

    Function m_StartUPCommand() As String
        ' Produces the same string that SendRTTTraceCommand(String) parses back, without the NUL
        ' that ends a debug parameter.
        Return m_LastType.ToString & "~" & m_lastCmd.ToString & "~" & m_Parameter.Replace(ControlChars.NullChar, "")
    End Function

    Function GetSIPOn() As Boolean

        If (m_LastType And RTTType.RTT_SIP) = 0 Then

            Return False
        Else
            Return True
        End If

    End Function

    Function GetQ931On() As Boolean
        If (m_LastType And RTTType.RTT_Q931) = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region

#Region "SetupforSending"

    'This setups up the starting port number and  receives port
    Private Function SetupforReceiving() As Boolean

        Dim ipAdd As System.Net.IPAddress
        Dim ipArr As System.Net.IPAddress()
        Dim s As System.Net.IPAddress
        Dim StartingPort As Integer

        ' When the RG is given as loopback, both the send and receive addresses become this
        ' machine's chosen local address.
        If m_IPAddressSend = "127.0.0.1" Then                                       'If IP is loop back then use our machines
            m_IPAddressRecv = GetBestIPAddress(m_IPAddressRecv)
            m_IPAddressSend = m_IPAddressRecv
        Else
            m_IPAddressRecv = GetBestIPAddress(m_IPAddressSend)                     'Otherwise get best guess

        End If

        ' Example: the first link setup probes from 32001 upward and the next from 32002. If
        ' no port binds within 1000 tries, the Throw reaches the outer Catch and the method
        ' returns False.
        m_StartingPort = m_StartingPort + 1 'Each time we bump this up
        StartingPort = m_StartingPort

        Try

            While True                                                                  'Look for an unused Port to Use

                Try


                    ipArr = System.Net.Dns.GetHostAddresses(m_IPAddressRecv)
                    ipAdd = ipArr(0)
                    ' Only addresses in dotted four-number form are used, and the last such
                    ' one wins. If none matches, the first address from DNS stays selected.
                    For Each s In ipArr

                        If System.Text.RegularExpressions.Regex.IsMatch(s.ToString, "(\d+)\.(\d+)\.(\d+)\.(\d+)") Then
                            ipAdd = s
                            Lg.Log("IPs=" & s.ToString)
                        Else
                            Lg.Log("Found IP Address not of form xxx.xxx.xxx.xxx - will ignore --> " & s.ToString)
                        End If

                    Next


                    u_ipEndPointRecv = New Net.IPEndPoint(ipAdd, StartingPort)
                    ' Binding fails if the port is already taken, and the Catch then tries the
                    ' next port. The DNS lookup is inside the same Try, so a lookup failure
                    ' also uses up port attempts.
                    u_ClientRecv = New Net.Sockets.UdpClient(u_ipEndPointRecv)
                    Exit While                                                               'Found good port so exit

                Catch ex As Exception
                    StartingPort = StartingPort + 1
                    If (StartingPort > m_StartingPort + 1000) Then
                        Throw New Exception("Unable to find an Idle Port Number after 1000's tries")
                    End If

                End Try

            End While


            m_RecvPort = u_ipEndPointRecv.Port                                          'Setup Recv port
            ' The socket gets a 1 MiB receive buffer so bursts of trace datagrams can queue
            ' while the listener sleeps or waits on the shared lock.
            u_ClientRecv.DontFragment = True
            m_myRecvIPAddress = modByte.IPtoUint(u_ipEndPointRecv.Address.ToString)     'Save a copy of our recv Address

            ' The receive socket is also the socket SendMessage sends on, so commands leave
            ' from the port the RG is told to reply to.
            Dim s1 As Net.Sockets.Socket = u_ClientRecv.Client                          'SShould now Setup Buffer Lengths
            s1.ReceiveBufferSize = 1024 * 1024
            s1.SendBufferSize = 128 * 1024


            m_ListernThread = New Thread(New ThreadStart(AddressOf Me.UDPListener))
            m_ListernThread.Start()
            Return True

        Catch ex As Exception
            Lg.Log("RG=" & Me.m_RGName & " Unable to Setup for Receiving err=" & ex.Message & " line=" & ex.Source)
            Return False
        End Try

    End Function

    'Setups up the sending of messages to the RG
    Private Function SetupforSending() As Boolean

        Dim ipAdd As System.Net.IPAddress
        Dim ipArr As System.Net.IPAddress()
        Dim s As System.Net.IPAddress

        Try

            ipArr = System.Net.Dns.GetHostAddresses(m_IPAddressSend)
            ipAdd = ipArr(0)
            For Each s In ipArr

                If System.Text.RegularExpressions.Regex.IsMatch(s.ToString, "(\d+)\.(\d+)\.(\d+)\.(\d+)") Then
                    ipAdd = s
                    Lg.Log("IPs=" & s.ToString)
                Else
                    Lg.Log("Found IP Address not of form xxx.xxx.xxx.xxx - will ignore --> " & s.ToString)
                End If

            Next


            u_ipEndPointSend = New Net.IPEndPoint(ipAdd, m_SendPort)
            ' The last resolved RG address becomes the default destination written into
            ' capture records for packets without a version 2 address extension.
            Me.m_IP_87 = modByte.IPtoUint(ipArr(ipArr.Length - 1).ToString)
            Return True

        Catch                                                   'If unable to validate an IP Address
            Lg.Log("RG=" & m_RGName & " Could not Setup Sending due to bad IP Address")
            Return False

        End Try

    End Function

#End Region

#Region "Listen & Send Messages"


    'Thread procedure to Listen for incoming UDP messages 
    Protected Sub UDPListener()
        Dim RecevBytes As Byte()
        Dim Shutdown As Boolean

        Dim str As String = ""
        ' The halt flag is cleared as the thread starts, so a flag left set by StopLink on an
        ' earlier link does not stop this listener at once.
        SyncLock (m_Lock)
            m_HaltProtocol = False
        End SyncLock
        m_Active = True
        Lg.LogFileOnly("Start UPDListener for RG=" & m_RGName)
        Try

            While True                                                      'Loops forever

                While (u_ClientRecv.Available > 0)                          'Recvs al messages waiting
                    ' All processing down to the capture log runs inside this lock.
                    ' ProcessTraceMessagefromRG and GetNewSeqNumber rely on being called under
                    ' it.
                    SyncLock (m_Lock)
                        RecevBytes = u_ClientRecv.Receive(u_ipEndPointRecv) 'Gets a byte array from the UPDClient 
                        GotMessage(RecevBytes)
                        m_RecvMsgCount = m_RecvMsgCount + 1             'Increments message count
                        m_RecvByteCount = m_RecvByteCount + RecevBytes.Length   'Increments Byte Count
                    End SyncLock
                End While

                SyncLock (m_Lock)
                    Shutdown = m_HaltProtocol
                End SyncLock

                ' This is the only normal exit. It closes the receive socket, so a later send
                ' on u_ClientRecv fails until ReStartLink binds a new one.
                If Shutdown Then                                        'IF halt protocol then shut down
                    Lg.LogFileOnly("Shut Down Normally RG=" & m_RGName)
                    m_Active = False
                    UpdateStatus(Status.NotConnected)
                    u_ClientRecv.Close()
                    Return
                End If

                ' The one-millisecond sleep keeps the empty-socket poll from spinning a core,
                ' and it is the moment StopLink's halt flag is seen.
                Thread.Sleep(1)
            End While


        Catch ex As System.ObjectDisposedException
            Lg.Log("RG=" & m_RGName & " Got Object Disposed")
        Catch ex As System.Threading.ThreadAbortException
            Lg.Log("RG=" & m_RGName & " Got Object ThreadAbortException")

        Catch ex As Exception
            Lg.Log("RG=" & m_RGName & " Got UDPListener error err=" & ex.Message)

        End Try

        ' After any exception ends the loop, the listener is marked inactive and the socket is
        ' closed. SendRTTTraceCommand then ignores commands until the link is restarted.
        m_Active = False
        u_ClientRecv.Close()

    End Sub

    'This will try to find an IP address which is closest it the Send address 
    Private Function GetBestIPAddress(ByVal SendIP As String) As String

        Dim ips As System.Net.IPAddress() = Nothing        'All addresses
        Dim HostName As String = System.Net.Dns.GetHostName
        Dim c As Integer
        Dim BestIP As String
        Dim BestCount As Integer


        'This gets the Local IP Address
        ips = System.Net.Dns.GetHostAddresses(HostName)
        BestIP = ""
        BestCount = -1
        Dim s As String
        Dim IP As System.Net.IPAddress

        s = "GetMyIPAddresses SendIP=" & SendIP & " Host=" & HostName & " IPs:"

        For Each IP In ips

            If System.Text.RegularExpressions.Regex.IsMatch(IP.ToString, "(\d+)\.(\d+)\.(\d+)\.(\d+)") Then

                c = modGeneral.StrCompareCount(SendIP, IP.ToString)
                s = s & IP.ToString & " c=" & CStr(c) & ", "
                ' On a tie in the compare count, the first address found is kept.
                If c > BestCount Then
                    BestCount = c
                    BestIP = IP.ToString
                End If
            Else
                Lg.Log("Found IP Address not of form xxx.xxx.xxx.xxx - will ignore --> " & IP.ToString)
            End If
        Next
        Lg.LogDebug(RemoveLast(s, 2))

        ' If no local address is in dotted four-number form, BestIP stays as it was
        ' initialised.
        Return BestIP
    End Function


    'Used to expand an IP Address s.s.s.s to 000.000.000.000
    Private Function ExpandIP(ByVal s As String) As String

        Try

            Dim ar As String() = Split(s, ".")
            Dim i As Integer

            ' Input without exactly four dot-separated parts, or that fails formatting, is
            ' returned unchanged.
            If ar.Length <> 4 Then
                Lg.Log("Bad IP for ExpandIP for s=" & s)
                Return s
            End If

            For i = 0 To 3
                ar(i) = Format(ar(i), "000")
            Next

            Return Join(ar, ".")

        Catch ex As Exception
            Lg.Log("Bad ExpandIP for s=" & s)
            Return s
        End Try
    End Function




    'This sends a message
    Public Enum SendResults
        OK
        NotConnected
        NoSocket
        Unknown

    End Enum



    Private Function SendMessage(ByVal message As Byte()) As SendResults

        If Me.m_Status = Status.MissedAck Or Me.m_Status = Status.CannotSend Then
        End If

        If u_ClientRecv IsNot Nothing Then
            Try

                u_ClientRecv.Send(message, message.Length, u_ipEndPointSend)
                m_SendMsgCount = m_SendMsgCount + 1
                m_SendByteCount = m_SendByteCount + message.Length
                Return SendResults.OK

            Catch ex1 As ObjectDisposedException
                UpdateStatus(Status.CannotSend)
                Lg.Log("RG=" & m_RGName & " Unable to Send UPD Message Object Disposed err=" & ex1.Message)
                Return SendResults.NotConnected

            Catch ex2 As Net.Sockets.SocketException

                Lg.Log("RG=" & m_RGName & " Unable to Send UPD Message Socket Exception err=" & ex2.Message)
                UpdateStatus(Status.CannotSend)
                Return SendResults.NoSocket

            Catch ex As Exception

                UpdateStatus(Status.CannotSend)
                Lg.Log("RG=" & m_RGName & " Unable to Send UPD Message err=" & ex.Message)
                Return SendResults.Unknown

            End Try

        End If

    End Function

    'RTT8700 CallLogger Version=4 LogType=Eth Count=707 Overlap=0
    'Ticks	   Time	    Section Type	Signaling Data


#End Region

#Region "Start a Link"


    'Now will see if there is a RTTCommand in the byte array
    Private Sub GotMessage(ByVal ar As Byte())

        Try

            Dim Hdr As RTTHeader

            Hdr = UnPackRTTHeader(ar)

            Select Case Hdr.Command


                Case RTTCmd.RTT_ACK
                    Lg.LogDebug("RG=" & Me.m_RGName & " Got Ack Message " & DispRttHeader(Hdr))
                    ' An ACK cancels the missed-ACK countdown started by the last send.
                    m_ackCount = 0
                    UpdateStatus(Status.Connected)


                Case RTTCmd.RTT_TRACE_DATA
                    'Processing  often means adding to a log-file. To prevent multiple threads from attempting to add to a Logfile
                    'then we need to keep the messages relatively in order so something interesting can happen 

                    HandleMessage(Hdr, ar)
                Case RTTCmd.RTT_STATUS_MEMSHOW, RTTCmd.RTT_STATUS_SHOWACTIVE, _
                    RTTCmd.RTT_STATUS_NUM_CALLS, RTTCmd.RTT_STATUS_SHOW_CHANNEL, _
                    RTTCmd.RTT_STATUS_RG_MODE, RTTCmd.RTT_STATUS_CPU_USAGE, RTTCmd.RTT_STATUS_BUILD_INFO

                    ProcessStatusMessagefromRG(ar, Hdr)
                Case Else
                    Lg.Log("Got Invalid Command=" & Hdr.Command.ToString & " from RG=" & m_RGName)
            End Select

        Catch ex As Exception
            ' Errors are logged and swallowed so one bad datagram does not end the listener
            ' loop.
            Lg.Log("RG=" & m_RGName & " Got an err in GotMessage err=" & ex.Message)
        End Try


    End Sub

    'This will send or re-send a start up command This feature replaces the regular RG startup
    Function SendRTTTraceCommand(ByVal StartCMD As String) As SendResults

        Dim s As String
        Dim a As String()
        s = StartCMD
        ' Expects the "Type~Cmd~Parameter" form built by m_StartUPCommand. Fewer than three
        ' parts, or names that are not enum members, throw and return Unknown. Example:
        ' "RTT_SIP~RTT_START~" resends a SIP start with no parameter.
        a = s.Split("~"c)
        Dim Cmd As RTTCmd
        Dim Type As RTTType

        Try
            Type = [Enum].Parse(GetType(RTTType), a(0))
            Cmd = [Enum].Parse(GetType(RTTCmd), a(1))

            ' A saved stop is never resent. Only trace starts are replayed.
            If Cmd <> RTTCmd.RTT_STOP Then
                Return SendRTTTraceCommand(Type, Cmd, True, a(2))
            Else
                Return clsRGTracer.SendResults.Unknown
            End If
        Catch ex As Exception
            Lg.Log("SendRTTTraceCommand", ex, StartCMD)  'Log an error
            Return clsRGTracer.SendResults.Unknown
        End Try


    End Function

    'This will send or re-send a start up command This feature replaces the regular RG startup
    Function SendRTTTraceCommand(ByVal Type As RTTType, ByVal Command As RTTCmd, ByVal UpdateLast As Boolean, Optional ByVal ParaMeter As String = "") As SendResults

        ' Command:     Packet_Type:   Temp_Data:   Status Bar Text
        ' RTT_STOP                <retaining value>
        '  RTT_START                          0x01   SIP
        '  RTT_START                          0x02   Q.931
        '  RTT_START                          0x04   ROSE
        'The following sets up command to send to the RG 

        If m_Active = False Then
            ' Commands are refused while no listener thread is running, because no ACK or
            ' reply could be received.
            Lg.Log("RG=" & m_RGName & " is not Active -- Command Ignored")
            Return SendResults.NotConnected

        End If

        Dim Command1 As RTTCommand

        Command1 = Nothing
        Command1.Protocol = Protocol.Version_2
        Command1.Encrption_Flags = 0
        Command1.Msg_Len = 0                                   'Override this 
        Command1.Packet_Type = Type                            'Pkt type 
        Command1.Command = Command                             'cmd byte 
        Command1.ClientName = "client01"                       'client name
        Command1.Signature = "RGDump01"                        '8 Byte Trace sig
        ' The RG sends its trace data and replies to this address and port, which is the
        ' socket bound in SetupforReceiving.
        Command1.IPaddr = m_myRecvIPAddress                    'use our IP Address
        Command1.Port = m_RecvPort                             'Tell RG which Port to use
        Command1.TempData = 0                                  'scratch data
        Command1.Parameters = ParaMeter.Trim

        Lg.LogDebug("Send Command rg=" & m_RGName & " " & DispRttCommand(Command1))

        If Type = RTTType.RTT_STATUS Then
            Lg.LogMessage(m_RGName & " sent " & Command.ToString)
        Else
            Lg.LogMessage(m_RGName & " sent " & Command.ToString & " " & Type.ToString)
        End If

        Dim rt As SendResults
        rt = SendMessage(PackRTTCommand(Command1))   'Sent the Message

        If rt = SendResults.OK Then
            ' Status queries pass False, so they never replace the trace command, type and
            ' parameter that TimerHitSecond resends.
            If UpdateLast Then
                Me.m_lastCmd = Command
                Me.m_LastType = Type
                If Command = RTTCmd.RTT_STOP Then
                    m_Parameter = ""
                Else
                    m_Parameter = ParaMeter

                End If
            End If

            ' TimerHitSecond counts this down. If no ACK clears it, the tick that sees 1 flags
            ' MissedAck, which is the fifth tick after the send (5, 4, 3, 2, then 1 is
            ' flagged).
            m_ackCount = 5  'Expect an Ack within approx 5 seconds or flag a Trouble
        Else
            Lg.Log("RG Simulator -- Got Error Sending Message - Will stop Sending")
            ' Clearing the last command stops every RTT_START-gated resend and status poll in
            ' TimerHitSecond until a later start succeeds.
            Me.m_lastCmd = RTTCmd.RTT_CMD_NONE    'RG did not Acknowlege

        End If

        Return rt
    End Function


#End Region

#Region "Process Incoming Messages"

    'CatOns
    '1-HexDump
    '2-MessageSend
    '3-MsgBufSend
    '4-MessageSend
    '5-SocketWrite
    '6-TCPSend
    '7-TCPSendData
    '8-RCCEvents
    '9-STCPGeneral
    '10-TCPRecv
    '11-TCPInitiatorConnectComplete
    '12-TCPInitBeginConnect
    '13-TCPInitConnectRequest

    ' Active Cats -> 1;2;3;4;5;6;7;8;9;10;11;12;13; 8700 08.00.39 06/12/06

    '1-MGC-HeartBeat


    Public Sub ReStartCats(ByVal RestartAlways As Boolean)

        ' Static locals in an instance method are kept per tracer. Unless RestartAlways is
        ' set, the category file restarts only when the header text changes.
        Static LastHeader As String = ""
        Dim s As String

        If RestartAlways Then
            If m_CatLogger IsNot Nothing Then m_CatLogger.ReStart(CatONHeader)
        Else
            s = CatONHeader()
            If s <> LastHeader Then
                LastHeader = s
                If m_CatLogger IsNot Nothing Then m_CatLogger.ReStart(CatONHeader)
                Lg.Log("Will Recreate CATON files due to changed CATONs")
            End If
        End If

    End Sub

    'This causes the associated cap file to start a new file 
    Sub RestartCap()
        If m_Logger IsNot Nothing Then m_Logger.ReStart()


    End Sub


    'This returns information to Form1 about the RG
    Public Function RGInfo() As ListDictionary

        Dim LD As New ListDictionary
        Dim T As TimeSpan
        With LD
            .Add("Name", m_RGName)
            .Add("Active", m_Active.ToString)
            .Add("Send IP", m_IPAddressSend)
            .Add("Recv IP", m_IPAddressRecv)
            .Add("Send Port", m_SendPort.ToString)
            .Add("Recv Port", m_RecvPort.ToString)
            .Add("Recv Count", m_RecvMsgCount.ToString)
            .Add("Send Count", m_SendMsgCount.ToString)
            .Add("Queue Count", m_Logger.getQueueLength())
            ' This shows the running total plus the 404s counted since the last status row.
            .Add("404 Count", (m_404Count + m_404Total).ToString)
            .Add("Missed Msgs", m_MissedMessages.ToString)
            .Add("Last Cmd", m_lastCmd.ToString)
            .Add("Last Type", m_LastType.ToString)
            .Add("Free Memory", m_memUsuage.ToString)
            .Add("Call Blocks Used", m_activeCallBlocks.ToString)
            .Add("Num Calls", m_Calls.ToString)
            .Add("CPU Usage", m_RGCPUUsage)
            .Add("RG Mode", m_RGMode)
            .Add("Cats", modGeneral.Clean(m_Parameter))
            ' m_RGTime is 0 until a status or trace message has been timed. After that the
            ' delta shows how long ago the RG's last message was.
            If m_RGTime = 0 Then
                .Add("RG Time of Last Msg", "")
            Else
                T = Now - modGeneral.Todate(m_RGTime)
                .Add("RG Time of Last Msg", Format(modGeneral.Todate(m_RGTime), "G") & "   Delta --> " & Format(T.TotalSeconds, "F") & " seconds")
            End If
            .Add("Version", m_RGBuild_Info)

        End With

        Return LD

    End Function

    Sub TimerHitSecond(ByVal cnt As Long)

        ' These options are cached once per tick so the listener thread does not read the
        ' option store for every message.
        DisplayDebugs = CBool(LogOpts("chkDisplayDebugs"))              'This gets the current settings of these values so we dont have to constantly access the gui
        DisplayMessages = CBool(LogOpts("chkDisplayMessages"))

        ' The cycle repeats every 240 ticks. The last trace command is resent at 0, then
        ' memory, mode, calls, CPU and build info are requested at 180 to 220, and the status
        ' row is written at 230. Example: cnt 470 gives 470 Mod 240 = 230, so a row is
        ' written.
        If cnt Mod 240 = 230 Then

            ' ULong.MinValue is zero, so a row is written only when at least one of memory,
            ' calls or call blocks has been reported.
            If m_memUsuage <> ULong.MinValue Or m_Calls <> ULong.MinValue Or m_activeCallBlocks <> ULong.MinValue Then  'Used to flag false calls 

                Lg.LogStatusMessage(m_StatusLogger, String.Format("{0:MM/dd},{0:HH:mm:ss},{1},{2},{3},{4},{5},{6},{7}", Now, _
                m_memUsuage, m_Calls, Me.m_activeCallBlocks, m_RGMode, m_RGCPUUsage, m_RGBuild_Info, Me.m_404Count))
                ' The 404 count written in the row is the count since the last row. It is then
                ' folded into the running total shown by RGInfo.
                m_404Total = m_404Total + m_404Count
                m_404Count = 0
            End If
        End If


        'This part insures that the connection stays alive
        If (cnt Mod 240 = 0) Then                                                                       '4 minutes after not hearing from Simulator
            ' Resending the last start keeps the RG tracing toward this receive port even if
            ' an earlier start was lost.
            If m_lastCmd = RTTCmd.RTT_START Then
                SendRTTTraceCommand(Me.m_LastType, Me.m_lastCmd, True, m_Parameter)                     'This resends last Trace setting 
            End If
        End If

        If (cnt Mod 240 = 180) Then
            If m_lastCmd = RTTCmd.RTT_START Then
                SendRTTTraceCommand(RTTType.RTT_STATUS, RTTCmd.RTT_STATUS_MEMSHOW, False)                 'This requests  show memory
            End If
        End If

        If (cnt Mod 240 = 190) Then
            If m_lastCmd = RTTCmd.RTT_START Then
                SendRTTTraceCommand(RTTType.RTT_STATUS, RTTCmd.RTT_STATUS_RG_MODE, False)                'This requests  show modes
            End If
        End If

        If (cnt Mod 240 = 200) Then
            If m_lastCmd = RTTCmd.RTT_START Then
                SendRTTTraceCommand(RTTType.RTT_STATUS, RTTCmd.RTT_STATUS_NUM_CALLS, False)              'This requests number of calls
            End If
        End If

        If (cnt Mod 240 = 210) Then
            If m_lastCmd = RTTCmd.RTT_START Then
                SendRTTTraceCommand(RTTType.RTT_STATUS, RTTCmd.RTT_STATUS_CPU_USAGE, False)             'This requests CPU Usage
            End If
        End If

        If (cnt Mod 240 = 220) Then
            If m_lastCmd = RTTCmd.RTT_START Then
                SendRTTTraceCommand(RTTType.RTT_STATUS, RTTCmd.RTT_STATUS_BUILD_INFO, False)           'This requests Build Info
            End If
        End If


        If m_ackCount = 0 Then
            'Nothing

        Else
            ' The count reaches 1 only when no ACK arrived after the last send. The miss is
            ' counted once and the countdown ends at 0.
            If m_ackCount = 1 Then                                                                          'Did not get an Ack back
                Lg.Log("Did Not Get Ack - Please start again after connection established to RG=" & m_RGName)
                m_MissedMessages = m_MissedMessages + 1                                                         'Keep a running counts of Missed messags
                UpdateStatus(Status.MissedAck)                                                                  'Used to check status
            End If
            m_ackCount = m_ackCount - 1
        End If

    End Sub


    'Must be called with m_Lock
    Private Sub ProcessTraceMessagefromRG(ByVal Hdr As RTTHeader, ByVal Ar As Byte())

        Dim str As String
        Dim IP_8K As UInteger = m_IP_8K
        Dim IP_87 As UInteger = m_IP_87
        Dim SrcPort As UInteger = 0                 'The RTT Header may supply this 
        Dim DestPort As UInteger = 0
        Dim d As Integer
        ' Payload starts after the fixed 28-byte RTT header. A version 2 header adds a further
        ' 16 bytes carrying addresses, ports and transport.
        Dim Start As Integer = 28
        Dim FName As String
        Dim Seconds As UInteger
        Dim ar2 As Byte()
        Dim HDRV2 As RTTHeaderV2Ext
        Dim inTransport As Transport = Transport.TCP  'This sets the type of packet we are looking for in the cap log 

        Try

            d = Ar.Length - 28

            If (Hdr.Packet_Len = Ar.Length) Or True Then                'Needs for some reason

                If Hdr.Protocol = Protocol.Version_2 Then                       'Get the addresses from the RTT if version 2

                    ' For version 2, the addresses and ports in the extension replace the
                    ' defaults. A Q.931 packet still overrides them below.
                    HDRV2 = UnPackRTTHeaderV2(Ar, Start)

                    IP_8K = HDRV2.srcIP
                    IP_87 = HDRV2.destIP
                    SrcPort = HDRV2.srcPort
                    DestPort = HDRV2.destPort
                    inTransport = HDRV2.Transport

                    Lg.LogDebug(m_CleanRGName & " " & DispRTTV2Header(HDRV2))

                    Start = Start + 16
                    d = d - 16

                    ' Version 2 SIP is always marked RG_IN, so it is never swapped below.
                    If Hdr.Packet_Type = RTTType.RTT_SIP Then
                        Hdr.Direction = RTTDir.RG_IN               'This makes SIP messages from RGs go from 8k to 8500
                    End If

                    ' Example: Ticks 123456 gives 123 here.
                    Seconds = CUInt(Hdr.Ticks \ 1000)                   'THIS A HACK TO MAKE THEM SEND OUT AT THE PROPER TIME

                Else

                    ' Example: Ticks 125 gives (125 Mod 60) * 1000000 / 60 = 83333.
                    Seconds = CUInt((Hdr.Ticks Mod 60) * 1000000 / 60)

                End If

                ' A negative length means the datagram is shorter than its headers, and
                ' nothing is logged to the capture file.
                If d < 0 Then
                    Lg.Log(m_RGName & " -- Got Bad Packet Length ar.len=" & CStr(Ar.Length) & " hdr.len=" & CStr(Hdr.Packet_Len) & " " & DispRttHeader(Hdr))
                    Exit Sub
                End If

                If Hdr.Packet_Type = RTTType.RTT_DEBUG Then
                    ' The debug-category logger is created only when the first debug packet
                    ' arrives, so RGClose and ReStartCats check it for Nothing.
                    If m_CatLogger Is Nothing Then                                  'Have we already started a CatLOGGER
                        FName = "Cats-" & m_CleanRGName
                        m_CatLogger = Lg.StartCSVLogger(FName, CatONHeader(), "txt")         'Start a Cat Logger
                    End If

                    str = modByte.BytetoStr(Ar, Start, d)

                    If DisplayDebugs Or DisplayMessages Then
                        If DisplayDebugs Then Lg.Log(m_RGName & " CatOn Trace " & DispRttHeader(Hdr) & " msg=" & str)
                        If DisplayMessages Then Lg.Log(m_RGName & " Seq=" & CStr(Hdr.Seq_Number) & " CatOn =" & str)
                    End If

                    'Need a special strategy for CatOns
                    'Check if there are more than one in message.

                    If str.Contains(vbLf) Then              'Break each line up int separate lines
                        Dim s1 As String
                        ' One datagram can hold several category lines. Each non-blank line
                        ' becomes its own log entry.
                        For Each s1 In str.Split(ControlChars.Lf)
                            If s1.Trim <> "" Then
                                Lg.LogStatusMessage(m_CatLogger, s1)
                            End If
                        Next
                    Else
                        Lg.LogStatusMessage(m_CatLogger, str)
                    End If
                    ' Debug packets end here and are never written to the capture file.
                    Exit Sub

                ElseIf Hdr.Packet_Type = RTTType.RTT_Q931 Then

                    If DisplayDebugs Or DisplayMessages Then
                        str = StrtoHex(modByte.ArtoStr(Ar, Start, d))

                        If DisplayDebugs Then Lg.Log(m_RGName & " Trace " & DispRttHeader(Hdr) & " Msg=" & Dump(str))
                        If DisplayMessages Then Lg.Log(m_RGName & " Seq=" & CStr(Hdr.Seq_Number) & " " & _
                            Direction(Hdr.Direction) & " Q931 " & Q931Decode(str) & " " & Q931SecondaryDecode(str))

                    End If

                    ' Q.931 ignores any transport and addresses from the version 2 extension.
                    inTransport = Transport.TCP                 'Q931 messages have to be a TCP Message 

                    ' The cause value is added to the base address so that each cause value
                    ' gets its own source address in the capture.
                    IP_8K = m_IP_4K + CUInt(Hdr.Cause)            'Creates a unique knumber for a 4000 VSTP gateway
                    IP_87 = m_IP_87                         'All chan traffic to the 8700 is routed through the 8700 which is the Proxy in this case 


                ElseIf Hdr.Packet_Type = RTTType.RTT_SIP Then


                    'Get Updated IP Address - This has to be done before restarting cats 
                    d = Ar.Length - Start                       'This is the length of the msg in bytes
                    ' An OPTIONS request in the first 20 payload bytes updates m_IP_8K from
                    ' the text between "@" and ":". The local IP_8K was copied at the start,
                    ' so the new value applies from the next packet on.
                    If d > 20 AndAlso modByte.FindStrIgnoreCase(Ar, Start, 20, c_Options, False) > 0 Then
                        'This gets the rest of the message and try to extract the IP Address from it

                        str = modByte.BytetoStr(Ar, Start, d)
                        Dim ipAdd As UInteger
                        ipAdd = modByte.IPtoUint(modGeneral.GetSubstr(str, "@", ":"))

                        ' Text that does not convert to a nonzero address leaves the previous
                        ' value in place.
                        If ipAdd <> 0 Then
                            m_IP_8K = ipAdd
                        End If

                    End If

                    If DisplayDebugs Or DisplayMessages Then
                        Dim s1 As String
                        s1 = Replace(modByte.BytetoStr(Ar, Start, d), ControlChars.CrLf, "|")
                        If DisplayDebugs Then Lg.Log(m_RGName & " Trace " & DispRttHeader(Hdr) & " msg=" & s1)
                        If DisplayMessages Then Lg.Log(m_RGName & " seq=" & CStr(Hdr.Seq_Number) & " " & Direction(Hdr.Direction) & " " & s1)

                    End If

                    ' SIP packets without ports, including every version 1 packet, get port
                    ' 5060 on both sides.
                    If (SrcPort = 0) Then SrcPort = 5060
                    If (DestPort = 0) Then DestPort = 5060

                    'SIP Packets do not have IP numbers so we provide defaults

                    Dim inx As Integer
                    inx = modByte.FindStrIgnoreCase(Ar, Start, d, c_404_Not_Found, False)

                    If inx > 0 Then
                        m_404Count = m_404Count + 1

                    End If

                End If

                m_RGTime = GetCapTime(Hdr)                              'Gets the Current time of the RG
                ' For RG_OUT, addresses and ports are swapped so the capture's source and
                ' destination follow the message direction.
                If Hdr.Direction = RTTDir.RG_OUT Then
                    Swap(IP_8K, IP_87)                                  'Swap IP Addresses if neded
                    Swap(SrcPort, DestPort)
                End If

                ar2 = FormCapElementAr(Ar, Start, d, CType(Hdr.Packet_Type, RTTType), CUInt(m_RGTime), Seconds, _
                                                              IP_8K, IP_87, SrcPort, DestPort, inTransport)

                Lg.LogEtherealMessage(m_Logger, ar2)

            Else
                Lg.Log(m_RGName & " -- Got Bad Packet Length ar.len=" & CStr(Ar.Length) & " hdr.len=" & CStr(Hdr.Packet_Len) & " " & DispRttHeader(Hdr))
            End If

        Catch ex As Exception
            Lg.Log("ProcessTraceMessagefromRG", ex, "")
            Lg.Log("Source=" & ex.Source)
            Lg.Log("Message=" & Dump(Ar))
        End Try

    End Sub

    Public Function CatONHeader() As String
        ' The header also includes build info, so a new build string reported by the RG also
        ' restarts the category file.
        Dim CatOns As String = GetSetting(modGeneral.AppName, "Setting", "CatOns-" & m_RGName, "None")
        Return "Active Cats -> " & CatOns & " " & m_RGBuild_Info
    End Function

    'This will process Status messages from RG
    Private Sub ProcessStatusMessagefromRG(ByVal ar As Byte(), ByVal Hdr As RTTHeader)

        Dim msg As String
        Dim MsgNew As String
        Dim n As Integer


        Try

            ' Status replies are parsed only when the header length matches the datagram
            ' exactly. Anything else is logged and ignored.
            If Hdr.Packet_Len = ar.Length Then

                msg = modByte.BytetoValidStr(ar, 28, ar.Length - 28)  'Form msg string
                ' CleanMSG removes the padding after colons so GetInt and GetSubstr can read a
                ' value up to the next space. Example: "call blocks:       1999" becomes "call
                ' blocks:1999".
                MsgNew = CleanMSG(msg)

                Lg.LogDebug("RG=" & m_RGName & " " & DispRttHeader(Hdr) & " msg=" & msg)
                m_RGTime = GetCapTime(Hdr)

                Select Case Hdr.Command

                    Case RTTCmd.RTT_STATUS_MEMSHOW
                        ' GetInt returns 0 when the marker is missing or the text is not a
                        ' number.
                        m_memUsuage = CUInt(GetInt(MsgNew, "free ", " "))
                        Lg.LogDebug(m_RGName & " FreeMemory=" & CStr(m_memUsuage))

                    Case RTTCmd.RTT_STATUS_NUM_CALLS
                        'RG=921726.733 call blocks:       1999
                        'RG=921727.062 Total calls:picked:      1 dropped:      0 rejected:     18 handled:      8 active:      0
                        'RG=921727.072 Total Handled calls:                              0

                        n = GetInt(MsgNew, "call blocks:", " ")
                        ' &H7CF is 1999, so the reported count is subtracted from 1999.
                        ' Example: a report of 1990 gives 9. A report above 1999 makes CUInt
                        ' throw, and the Catch skips the rest of this message.
                        m_activeCallBlocks = CUInt(&H7CF - n)
                        m_Calls = CUInt(GetInt(MsgNew, "Total Handled calls:", " "))
                        Lg.Log("RG=" & m_RGName & " CallBlocks=" & CStr(m_activeCallBlocks) & " Calls=" & CStr(m_Calls) & " FreeMemory=" & CStr(m_memUsuage) & " RG Mode=" & m_RGMode & " CPU Usage=" & m_RGCPUUsage)
                        Lg.LogDebug("Msg=" & msg)


                    Case RTTCmd.RTT_STATUS_RG_MODE

                        m_RGMode = Trim(GetSubstr(MsgNew, "Mode:", " "))
                        Lg.LogDebug("RG=" & m_RGName & " RG_Mode msg=" & msg)

                    Case RTTCmd.RTT_STATUS_CPU_USAGE
                        m_RGCPUUsage = SubStr(MsgNew, "CPU Usage:", "percent", 1, "").Trim

                    Case RTTCmd.RTT_STATUS_BUILD_INFO
                        m_RGBuild_Info = modGeneral.SubStr(MsgNew, "Version", 1, "No Build Data")
                        Lg.LogDebug("RG=" & m_RGName & " Build =" & m_RGBuild_Info)

                End Select

            Else
                Lg.Log(m_RGName & " Got Bad Packet Length in ->" & DispRttHeader(Hdr))
            End If

        Catch ex As Exception
            Lg.Log("RG=" & m_RGName & " cmd=" & CStr(Hdr.Command) & " Got error Processing Status Message err=" & ex.Message)

        End Try

    End Sub

    'This cleans up message by removing some junk
    Public Function CleanMSG(ByVal s As String) As String

        'Any crlf is a space 
        'Any repeated chars are removed
        'Any space following a : is removed


        Dim sb As New System.Text.StringBuilder
        Dim prev As Char
        Dim c As Char
        prev = Chr(&H0)             'Initialize the current char

        ' Example: "Mode:  Active\r\n" becomes "Mode:Active ". Only spaces and periods
        ' collapse when repeated. Skipped spaces do not update prev, so every space after a
        ' colon is dropped.
        For Each c In s.ToCharArray

            If c = ControlChars.Lf Or c = ControlChars.Cr Then c = " "c     'Convert all newlines to space
            If prev = ":" And c = " "c Then                 ' If last char is a : and the current char is a space - Skip
                'Forget this CHar
            ElseIf c = ":"c And prev = " "c Then
                ' A space before a colon is removed so "x :y" and "x: y" both become "x:y".
                sb.Remove(sb.Length - 1, 1)                   'If last char is a space and current char is : then remove the last char 
                prev = c
                sb.Append(c)                                  'add the current Char
            ElseIf c = " "c And prev = c Then               'Two spaces in a row - Skip 
                'Skip
            ElseIf c = "."c And prev = c Then               'Two Periods in a row skip 
                'Skip 
            Else
                prev = c
                sb.Append(c)
            End If

        Next

        CleanMSG = sb.ToString


    End Function

    'Used to get parts of message
    Public Function GetInt(ByVal s As String, ByVal Start As String, ByVal EndStr As String) As Integer

        Dim u As String = ""
        ' Any conversion failure is logged and gives 0, so one missing field does not stop the
        ' rest of the status message.
        Try
            u = GetSubstr(s, Start, EndStr)
            Return CInt(u)
        Catch ex As Exception
            Lg.Log("Getlong", ex, "Unable to convert u=" & u & " to int")
            Return 0
        End Try
    End Function

#End Region

#Region "Status Messages"
    Private Delegate Sub UpdateStatusDelegate(ByVal Status As Status)
    'This is used to update the DataGridView
    Private Sub UpdateStatus(ByVal Status As Status)
        Dim s As String
        m_Status = Status

        If m_Row IsNot Nothing AndAlso m_Row.DataGridView IsNot Nothing AndAlso m_Row.DataGridView.InvokeRequired Then
            m_Row.DataGridView.BeginInvoke(New UpdateStatusDelegate(AddressOf UpdateStatus), Status)
            Return
        End If

        If m_Row IsNot Nothing Then             'Incase nothing

            With m_Row.Cells("Status")
                .Value = Status.ToString
                Select Case Status
                    Case clsRGTracer.Status.Connected
                        ' While connected, the cell shows "Tracing" after a start and
                        ' "Connected" after a stop. Any other last command leaves the enum
                        ' name.
                        If m_lastCmd = RTTCmd.RTT_STOP Then
                            .Value = "Connected"
                        End If
                        If m_lastCmd = RTTCmd.RTT_START Then
                            .Value = "Tracing"
                        End If
                        .Style.BackColor = Color.LightGreen
                    Case clsRGTracer.Status.Inactive, clsRGTracer.Status.CannotSend, clsRGTracer.Status.MissedAck
                        .Style.BackColor = Color.Red
                    Case clsRGTracer.Status.Waiting

                        .Style.BackColor = Color.Yellow
                End Select

            End With

            With m_Row.Cells("Last Cmd")
                ' The Last Cmd cell lists the enabled trace types only while connected. In
                ' every other status it is blanked.
                If Status = clsRGTracer.Status.Connected Then

                    Select Case m_lastCmd
                        Case RTTCmd.RTT_STOP
                            .Style.BackColor = Color.Red
                            .Value = "Stop"

                        Case RTTCmd.RTT_START
                            .Style.BackColor = Color.LightGreen
                            s = ""
                            If (Me.m_LastType And RTTType.RTT_Q931) <> 0 Then
                                s = s & "Q931 "
                            End If
                            If (Me.m_LastType And RTTType.RTT_SIP) <> 0 Then
                                s = s & "SIP "
                            End If
                            If (Me.m_LastType And RTTType.RTT_DEBUG) <> 0 Then
                                s = s & "CATs "
                            End If
                            .Value = s
                    End Select

                Else
                    .Value = ""
                    .Style.BackColor = Color.White
                End If

            End With

        End If

    End Sub


    'This will flag missed Seq Numbers This does not work 
    Private Function CheckSeq(ByVal Hdr As RTTHeader, ByVal Ar As Byte()) As Boolean

        Static LastHdr As RTTHeader = Nothing
        Static LastMsg() As Byte = Nothing

        Dim n As Integer
        Dim EnSeq As Integer
        Dim GotSeq As Integer

        'Don't let seq Numbers roll over on us 
        EnSeq = Hdr.Seq_Number Mod MaxSeq

        If m_seqNumber = -1 Then
            m_seqNumber = EnSeq - 1
        End If

        n = m_seqNumber

        m_seqNumber = (m_seqNumber + 1) Mod MaxSeq

        GotSeq = EnSeq

        If GotSeq <> m_seqNumber Then                                'Missed a message
            Lg.Log(m_RGName & " Missed a message Prev=" & CStr(m_seqNumber) & " Latest=" & CStr(GotSeq) & " Total=" & CStr(Me.m_MissedMessages))
            m_MissedMessages = m_MissedMessages + Math.Abs(GotSeq - m_seqNumber) Mod MaxSeq             'Count number of messages that were missed
        End If

        If m_seqNumber = &HFFFE Then
            m_seqNumber = 0
        Else
            m_seqNumber = GotSeq
        End If

    End Function

    'Will return True if end of message 
    'Will concatenate any continuation message
    Private Function ContinuationMessage(ByVal Hdr As RTTHeader, ByRef ar As Byte(), ByVal Start As Integer) As Boolean             'Will concat  msg ar with PrevMsg 
        Static PrevMsg As Byte() = New Byte() {}
        Static GotFirstPart As Boolean = False

        Dim Msg() As Byte = ar      'This points to the first Modified array for this traffic

        ' The pending first part lives in Static locals, so each tracer holds at most one
        ' partial SIP message at a time.
        If (Hdr.Cause And RTTCause.RTT_TRACE_FLAG_V2_CONT_MORE) <> 0 Then      'Continuation msg
            If GotFirstPart Then
                ' If a second first part arrives while one is pending, it returns False and
                ' goes on as an ordinary message. The pending part is kept for the next final
                ' part.
                Lg.Log("Found Two Continuation Messages -- ignore it") 'This should not happen but seems to.
                Return False
            Else
                GotFirstPart = True
                PrevMsg = Msg                                       'Start new concatenated array with msg first part data 
                Return True
            End If

        Else
            If GotFirstPart Then

                Dim End2 As Integer
                Dim ar2 As Byte()

                ' If a final part is shorter than the header offset, the pending first part is
                ' thrown away and the current message passes through unmerged.
                If ar.Length < Start Then
                    Lg.Log("Continuation message too short len=" & CStr(ar.Length) & " -- ignore it")
                    GotFirstPart = False
                    Return False
                End If

                End2 = ar.Length                                        'Create new array with continuation data appended
                ar2 = New Byte(End2) {}
                Array.Copy(ar, ar2, End2)

                ' The merged array is the whole first part, header included, followed by the
                ' payload of the final part after Start.
                ar = New Byte(PrevMsg.Length + End2 - Start - 1) {}


                Array.Copy(PrevMsg, ar, PrevMsg.Length)
                Array.Copy(ar2, Start, ar, PrevMsg.Length, End2 - Start)

                Lg.Log("Will return a concatenated array of previous and current array Prevlen=" & CStr(PrevMsg.Length) & " contlen=" & CStr(End2) _
                    & " arlen=" & CStr(ar.Length))

                Hdr.Packet_Len = CUShort(ar.Length)

                GotFirstPart = False                                'Clears flag
            End If

            Return False                                            'Last message complete

        End If  'Continuation msg
    End Function

    'This will add messages to a list until the expected seq Number is in the collection of messages
    'Then all messages in the Collection will be sent in order to the worker 
    Public Sub HandleMessage(ByVal hdr As RTTHeader, ByVal ar As Byte())

        Dim sn As Integer
        Dim xx As Integer

        If hdr.Packet_Type = RTTType.RTT_SIP Then
            'THis FLAG may be changed in the continuation of a SIP message we want to use the last header of the continuation 

            Dim Start As Integer = 28                                                   'This is Cap Size
            If hdr.Protocol = Protocol.Version_2 Then Start = Start + 16                'Starting of message
            ' A SIP first part flagged as having more data is held back and nothing is queued.
            ' When the final part arrives, ar comes back ByRef as the merged array.
            If ContinuationMessage(hdr, ar, Start) Then                                 'Deal with any fragmented messages 
                If m_seqNumber = hdr.Seq_Number Mod MaxSeq Then m_seqNumber = (m_seqNumber + 1) Mod MaxSeq
                Exit Sub
            End If

        End If

        ' Sequence numbers are reduced modulo MaxSeq (65535), so queue keys run from 0 to
        ' 65534. A raw sequence number of 65535 becomes key 0.
        sn = hdr.Seq_Number Mod MaxSeq                                              'Gets our determined Seq Number for this bunch of messages

        ' The first trace message after construction sets the expected number to its own
        ' sequence, so it is processed at once instead of being queued.
        If m_seqNumber = -1 Then m_seqNumber = sn                                   'Init our Seq Number 
        ' Sequence 1 is taken as a restart of the sender's numbering, so messages still
        ' waiting from before are thrown away.
        If sn = 1 Then m_MessageQueue.Clear()                                       'Just started or we had a miss and skipped 1 - this is used for misses

        ' A repeated sequence number is dropped while the first copy is still waiting, so the
        ' queue holds at most one array per key.
        If m_MessageQueue.Contains(sn) Then
            Lg.Log(m_CleanRGName & " -- Duplicate Seq Number " & CStr(sn) & " ignored")
            Exit Sub
        End If
        Me.m_MessageQueue.Add(sn, ar)                                               'This adds the current awaiting message to the queue

        ' This is the gap recovery. When more than five messages wait behind a missing one,
        ' the expected number jumps to the smallest queued key, and the gap counts as a single
        ' miss however many numbers were skipped. Example: expected is 10 and 12 through 17
        ' arrive. Adding 17 makes six queued, so expected becomes 12, then 12 through 17 drain
        ' and expected ends at 18.
        If Me.m_MessageQueue.Count > 5 Then                                                                 'We missed one or two 

            ' Keys never equal MaxSeq, so an expected value of MaxSeq could never be matched
            ' and is moved to 1.
            If m_seqNumber = MaxSeq Then m_seqNumber = 1                                                    'The seqnumber has gone past the last number Let try 1 
            xx = m_seqNumber
            m_seqNumber = GetNewSeqNumber()

            Lg.Log(m_CleanRGName & " -- Missed Messages expected=" & CStr(xx) & " next=" & CStr(m_seqNumber))
            m_MissedMessages = m_MissedMessages + 1                                                          'Keep a running counts of Missed messags

        End If

        ' Drains every consecutive message that is already queued. A message is processed only
        ' when its key equals the expected number, so trace data reaches the capture file in
        ' sequence order.
        Do While m_MessageQueue.Contains(m_seqNumber)                           'Is the expected message in the Queue 

            ar = m_MessageQueue.Item(m_seqNumber)                               'Gets the expected type of message from the right place , sorted by SEQNumber 
            hdr = UnPackRTTHeader(ar)

            m_MessageQueue.Remove(m_seqNumber)
            ' The next expected number follows the reduced key of the message just processed.
            m_seqNumber = (m_seqNumber + 1) Mod MaxSeq
            ProcessTraceMessagefromRG(hdr, ar)              'This is the real work

        Loop

    End Sub

    ' Only Called when in SyncLock Routine 
    Public Function GetNewSeqNumber() As Integer

        'Find the smallest number
        Dim minSeq As Integer = MaxSeq
        Dim s As String = ""
        Dim pos As Integer
        Dim deb As Boolean = False

        ' Returns the smallest queued key. An empty queue would return MaxSeq, but
        ' HandleMessage calls this only when more than five keys are queued.
        For Each pos In m_MessageQueue.Keys
            If deb Then Lg.Log("GetNewSeqNumber key=" & CStr(pos))
            minSeq = Min(pos, minSeq)
            s = s & CStr(pos) & ","
        Next

        Return minSeq

    End Function
#End Region
End Class
