' Wraps one UDP link that binds a local receive endpoint and runs a background listener thread,
' which reads datagrams, counts them and hands each one to a handler chosen by the link's name.
' The constructor checks the address, builds the receive and send endpoints and starts listening.
' Close stops the listener through a halt flag guarded by m_Lock, and ReStartLink runs Close and
' then sets up again. Every status change goes through UpdateStatus, which also recolours an
' optional grid cell using StatusColor.
Option Compare Text

Imports System.Diagnostics
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Drawing
Imports System.Collections.Specialized

Public Class clsUDP
    Public Enum SendResults
        OK
        NotConnected
        NoSocket
        Unknown
    End Enum

    Public Enum Status
        NotSet
        Inactive
        Waiting
        Connected
        NotConnected
        CannotSend
        MissedAck
    End Enum

    Private m_Name As String
    Public m_SIPP As Process
    Public m_Cell As DataGridViewCell
    Private m_Parent As clsUDPs
    Private m_Address As System.Net.IPAddress
    Private m_Thread As Thread
    Private m_Client As UdpClient
    Private m_RecvEP As System.Net.IPEndPoint
    Private m_SendEP As System.Net.IPEndPoint
    ''' <summary>
    ''' Set True by the listener when it starts and False when it exits; Close's log and UDPInfo
    ''' only read it.
    ''' </summary>
    Public m_Active As Boolean = False
    Private m_Halt As Boolean = False
    Private m_Status As Status = Status.NotSet
    ''' <summary>
    ''' Guards m_Halt and each receive-dispatch-count step, so Close's SyncLock waits until any
    ''' message in progress has been handled.
    ''' </summary>
    Private m_Lock As New Object
    Private m_RecvMsgCount As Long = 0
    Private m_SendMsgCount As Long = 0
    Private m_RecvByteCount As Long = 0
    Private m_SendByteCount As Long = 0

    Public Sub New(ByVal Parent As clsUDPs, ByVal Name As String, ByVal IP_Address As String, ByVal RecvPort As Integer, ByVal SendPort As Integer)
        ' set ip address
        Dim IP_Test As String = IP_Address
        Dim Address As IPAddress = Nothing
        ' On a bad address the constructor returns early, leaving the endpoints Nothing and the
        ' status NotSet; UDPInfo then reports empty ports, and Close returns True because no
        ' thread exists.
        If Not IPAddress.TryParse(IP_Test, Address) Then
            Log("Invalid IP : " & IP_Address)

            Exit Sub
        End If

        m_Address = System.Net.IPAddress.Parse(IP_Address)
        m_Name = Name
        m_Parent = Parent
        ' Both endpoints use the same address, and UdpClient binds the receive endpoint locally,
        ' so the address must belong to this host.
        m_RecvEP = New IPEndPoint(m_Address, RecvPort)
        m_SendEP = New IPEndPoint(m_Address, SendPort)
        UpdateStatus(Status.Inactive)
        ' When setup fails, T is Nothing and only the setup error already logged by
        ' SetupforReceiving remains.
        Dim T As Thread = SetupforReceiving()
        If T Is Nothing Then

        Else
            Log("UDP Started " & m_Name & " ClientEP=" & m_Client.Client.LocalEndPoint.ToString & " SendEP=" & m_SendEP.ToString)

        End If
    End Sub

    Public Sub ReStartLink()
        Log("Will try to restart the link for " & m_Name)
        Close()
        UpdateStatus(Status.Waiting)
        ' If setup succeeds, the new listener changes the status from Waiting to Connected; if it
        ' fails, the status falls back to Inactive.
        Me.SetupforReceiving()
        If m_Thread Is Nothing Then
            UpdateStatus(Status.Inactive)
        End If

    End Sub

    Public Function Close() As Boolean
        Dim Count As Integer = 0
        ' A missing or finished thread counts as already closed, and the client is left as it is.
        If m_Thread Is Nothing Then Return True
        If Not m_Thread.IsAlive Then Return True
        ' The listener sees this flag between datagrams, so the stop takes up to one datagram
        ' plus 1 ms.
        SyncLock m_Lock
            m_Halt = True
        End SyncLock
        ' The client is closed only after the thread has ended, so this path never raises
        ' ObjectDisposedException inside the listener.
        If m_Thread.Join(1000) Then
            Log("Stopped Correctly name=" & m_Name & " active=" & m_Active.ToString)
            m_Client.Close()
            Return True
        Else
            Log("Unable to stop " & m_Name)
        End If
        Return False
    End Function

    Public Sub ClearCounts()
        m_RecvMsgCount = 0
        m_SendMsgCount = 0
        m_RecvByteCount = 0
        m_SendByteCount = 0
    End Sub

    Private Function SetupforReceiving() As Thread
        Try
            Try
                m_Client = New UdpClient(m_RecvEP)
            Catch ex As Exception
                Log("Got error trying to set up Receiver Client for ip=" & Convert.ToString(m_RecvEP) & " err=" & ex.Message)
                m_Thread = Nothing
                Return m_Thread
            End Try
            With m_Client.Client
                ' Large socket buffers hold bursts of datagrams while the listener sleeps between
                ' polls.
                .ReceiveBufferSize = 512000
                .SendBufferSize = 512000
            End With
            ' Clearing m_Halt before the thread starts lets a link restarted after Close run
            ' instead of stopping at once.
            SyncLock m_Lock
                m_Halt = False
            End SyncLock
            ' Start a thread to read data from the server
            m_Thread = New Thread(AddressOf Me.UDPListener)
            m_Thread.Start()
            Return m_Thread
        Catch ex As Exception
            Log("Unable to Setup for Receiving ip=" & Convert.ToString(m_RecvEP) & " err=" & ex.Message)
            m_Thread = Nothing
        End Try
        Return m_Thread
    End Function

    Public Sub UDPListener()
        ' Receive overwrites Remote with each sender's endpoint, and that endpoint is passed to
        ' GotMessage.
        Dim Remote As New System.Net.IPEndPoint(IPAddress.Any, 0)
        Dim Halt As Boolean
        Dim Recv As Byte()

        m_Active = True

        ' A general exception is logged and the loop starts again, setting Connected once more;
        ' only ObjectDisposedException leaves this loop, and a halt leaves the whole sub.
        Do
            ' Block until another UDP message arrives 
            ' process it and then wait for the next
            UpdateStatus(Status.Connected)
            Try
                Do
                    ' Available > 0 means Receive will not block, and the queue is drained before
                    ' the halt flag is checked again; for example, three queued datagrams give
                    ' three receives and add 3 to m_RecvMsgCount.
                    While m_Client.Available > 0 AndAlso Not m_Halt
                        SyncLock m_Lock
                            Recv = m_Client.Receive(Remote)
                            GotMessage(Recv, Remote)
                            m_RecvMsgCount += 1
                            m_RecvByteCount += Recv.Length
                        End SyncLock
                    End While

                    SyncLock m_Lock
                        Halt = m_Halt
                    End SyncLock
                    ' The halt exit leaves the client open, because Close disposes it after Join
                    ' returns.
                    If Halt Then
                        Log("Shut Down Normally name=" & m_Name)
                        m_Active = False
                        UpdateStatus(Status.NotConnected)
                        Exit Sub
                    End If
                    Thread.Sleep(1)
                Loop
            Catch ex As System.ObjectDisposedException
                Log(m_Name & " Got Object Disposed")
                ' Happens when closing the connection from outside 
                Exit Do
            Catch ex As ThreadAbortException
                ' happens during shutdown
            Catch ex As Exception
                Log(m_Name & " Got UDPListener warning =" & ex.Message)
            End Try
        Loop
        ' Connection with remote server is closing 
        m_Active = False
        UpdateStatus(Status.Inactive)
        m_Client.Close()
    End Sub

    Public Function UDPInfo() As ListDictionary
        Dim LD As New ListDictionary
        With LD
            .Add("Active", m_Active.ToString)
            .Add("IP", Convert.ToString(m_Address))
            .Add("Recv Port", If(m_RecvEP Is Nothing, "", m_RecvEP.Port.ToString))
            .Add("Send Port", If(m_SendEP Is Nothing, "", m_SendEP.Port.ToString))
            .Add("Recv Count", m_RecvMsgCount.ToString)
            .Add("Send Count", m_SendMsgCount.ToString)
            ' Passing the current status back into UpdateStatus repaints the cell and returns the
            ' enum name, for example "Connected".
            .Add("Status", UpdateStatus(m_Status))
            Return LD
        End With
    End Function

    Public Sub TimerHitSecond(ByVal cnt As Long)
    End Sub

    ''' <summary>
    ''' Stores the status, refreshes the cell when one is attached, and returns the status name as
    ''' text.
    ''' </summary>
    Public Function UpdateStatus(ByVal Status As Status) As String
        m_Status = Status
        If Not m_Cell Is Nothing Then
            m_Cell.Value = Status.ToString
            m_Cell.Style.BackColor = StatusColor()
        End If
        Return Status.ToString
    End Function

    Public Function StatusColor() As Color
        ' NotSet and NotConnected fall through to white.
        Select Case m_Status
            Case Status.Connected
                Return Color.LightGreen
            Case Status.CannotSend, Status.Inactive, Status.MissedAck
                Return Color.Red
            Case Status.Waiting
                Return Color.Yellow
            Case Else
                Return Color.White
        End Select
    End Function

    Public Sub GotMessage(ByVal Ar() As Byte, ByVal FromEP As IPEndPoint)
        Dim SendTrapEP As String = FromEP.ToString

        ' String.Equals compares exactly and is not affected by Option Compare Text, so a link
        ' named "trace" or "trap" dispatches nothing. This runs inside m_Lock on the listener
        ' thread, so a slow handler delays Close.
        If m_Name.Equals("Trace") Then
            modPhone.Trace.SaveTrace(Ar, FromEP)
        End If

        If m_Name.Equals("Trap") Then
            modPhone.SaveTrap(Ar, FromEP)
            modPhone.Trace.CntTrap(FromEP)
        End If
    End Sub

End Class
