' Picks CSTA XML messages out of trace records scanned by an RTT reader, parses each one and
' records it as a CSTA event in the batch. The constructor registers a reader task. Its hit test,
' CSTAHit, finds the message bytes inside the reader's user region and stores their start and
' length in shared fields. The dump callback, CSTADump, copies those bytes, splits off a
' four-position transaction prefix and passes the rest to clsCSTAParser; a parsed message goes to
' clsCSTACalls, which adds a batch event. CSTAHit must run before CSTADump or GetMSG, because both
' read the range it leaves behind. Under Option Compare Text the = and <> string comparisons
' ignore case, while String.Equals, Contains and Array.IndexOf do not.
Option Compare Text
Imports System.Xml

Public Class clsCSTATask
    Implements StandardTasks

    Private c_Batch As clsBatch
    Private c_RTT As clsRTTReader
    Private c_Parser As clsCSTAParser
    ''' <summary>
    ''' Start offset into the reader's byte buffer and byte count of the current CSTA message; set
    ''' by CSTAHit and read by CSTADump and GetMSG.
    ''' </summary>
    Private c_MsgStart As Integer
    Private c_MSGLength As Integer
    ''' <summary>
    ''' Built with this task as parent so the call list can reach the batch's event store and the
    ''' reader's timestamps and file number.
    ''' </summary>
    Private c_Calls As New clsCSTACalls(Me)

    ''' <summary>
    ''' Adds an event only when Parse does not report "BadXMLMessage", but it keeps the transaction
    ''' and text and writes the raw text to the SIP task's capture logger, with the reader's current
    ''' seconds and microseconds, whatever the parse result.
    ''' </summary>
    Private Sub AddMSG(ByVal Msg As String, ByVal Transaction As String, ByVal ipa As Net.IPEndPoint, ByVal ipb As Net.IPEndPoint)
        If c_Parser.Parse(Msg, Transaction, c_Batch) <> "BadXMLMessage" Then
            c_Calls.AddCSTAMsg(c_Parser)
        End If
        c_Transaction = Transaction
        c_Msg = Msg
        With c_Parser
            If c_Batch.bt_SIPTask.SipCapLogger IsNot Nothing Then
                c_Batch.bt_SIPTask.SipCapLogger.WriteTCPCapElement(Msg, c_RTT.c_NumSec, c_RTT.c_uSec, ipa, ipb, Transaction)
            End If
        End With

    End Sub

    Private Sub Close() Implements StandardTasks.Close
    End Sub

    Private Sub Clear() Implements StandardTasks.Clear
        c_Calls.Clear()
    End Sub

    ''' <summary>
    ''' Hands the call list a path built from the batch save directory, AppName and the suffix
    ''' "_CSTA.txt".
    ''' </summary>
    Private Sub ReadFilesComplete() Implements StandardTasks.ReadFilesComplete
        c_Calls.SaveCallData(c_Batch.bt_SaveDir & AppName & "_CSTA.txt")
    End Sub

    Private Function Name() As String Implements StandardTasks.Name
        Return "CSTA Task"
    End Function

    ''' <summary>
    ''' The task is registered only when the batch has a reader; without one, no hit or dump
    ''' callbacks ever reach this instance.
    ''' </summary>
    Public Sub New(ByVal Batch As clsBatch)
        c_Batch = Batch
        c_Parser = New clsCSTAParser
        c_RTT = Batch.bt_RTT
        If c_RTT IsNot Nothing Then Me.Add()
    End Sub

    ''' <summary>
    ''' Registers against the given reader with the caller's dump delegate in place of CSTADump, so
    ''' CSTAHit still locates the message while the caller decides what to do with it.
    ''' </summary>
    Public Sub New(ByVal Reader As clsRTTReader, ByVal DumpDecoder As clsRTTReader.d_Task)
        c_RTT = Reader

        Dim newRTreader As New clsRTTReader.clsTask
        With newRTreader
            .TaskName = "CSTA"
            .Hit = New clsRTTReader.d_Hit(AddressOf CSTAHit)
            .Task = DumpDecoder
            .TaskStr = StrToByte("CSTA_TRACE")
            .Active = True
        End With
        c_RTT.c_Tasks.Add(newRTreader)

    End Sub

    ''' <summary>
    ''' Byte patterns searched for in the reader buffer: the incoming-message marker, the XML
    ''' declaration start, the outgoing-message marker and the length suffix that can end an
    ''' incoming message.
    ''' </summary>
    Private b_Msg() As Byte = StrToByte("Incoming TTUD message")
    Private b_XML() As Byte = StrToByte("<?xml version")
    Private b_TTUDOut() As Byte = StrToByte("SRS_TTUD_OUT_MSG")
    Private b_Len() As Byte = StrToByte(", length=")
    ''' <summary>
    ''' Adds a reader task whose hit test is CSTAHit and whose dump action is CSTADump, both bound
    ''' to this instance.
    ''' </summary>
    Public Sub Add()
        Dim newRTreader As New clsRTTReader.clsTask
        With newRTreader
            .TaskName = "CSTA"
            .Hit = New clsRTTReader.d_Hit(AddressOf CSTAHit)
            .Task = New clsRTTReader.d_Task(AddressOf CSTADump)
            .TaskStr = StrToByte("CSTA_TRACE")
            .Active = True
        End With
        c_RTT.c_Tasks.Add(newRTreader)
    End Sub

    ''' <summary>
    ''' Decides whether the reader's current user region holds a CSTA message and, if so, leaves its
    ''' range in c_MsgStart and c_MSGLength. Incoming messages are located after their marker,
    ''' outgoing ones from the XML declaration. Positions from FindStr and FindByte count as found
    ''' only when greater than zero.
    ''' </summary>
    Public Function CSTAHit() As Boolean
        Dim MsgEnd As Integer
        With c_RTT
            c_MsgStart = FindStr(.c_ar, .c_UserStart, .c_UserLength, b_Msg)

            If c_MsgStart > 0 Then
                ' The body starts five bytes past the end of the marker: with user start 100, user
                ' length 200 and the marker at 120, the marker's 21 bytes put the start at 146 and
                ' the remaining length at 200 - 46 = 154.
                c_MsgStart += b_Msg.Length + 5
                c_MSGLength = .c_UserLength - (c_MsgStart - .c_UserStart)

                'second test to see if CSTA message is in the same trace message
                MsgEnd = FindStr(.c_ar, c_MsgStart, c_MSGLength, b_Len)
                ' With no length suffix, the body is taken to begin at the first "<". With that
                ' byte at 150 in the example, the start moves to 150 and the length drops by (150
                ' - 146) + 1 to 149.
                If MsgEnd < 0 Then
                    MsgEnd = FindByte(.c_ar, c_MsgStart, c_MSGLength, AscW("<"))
                    If MsgEnd > 0 Then
                        c_MSGLength -= (MsgEnd - c_MsgStart) + 1
                        c_MsgStart = MsgEnd
                    Else
                        ' A body with neither a length suffix nor a "<" is logged and the record
                        ' is rejected.
                        Log("Invalid Char in CSTA message msg=" & BytetoStr(.c_ar, c_MsgStart, c_MSGLength))
                        Return False
                    End If
                Else
                    ' A suffix found at 180 in the example ends the body there, giving 180 - 146 =
                    ' 34 bytes.
                    c_MSGLength = MsgEnd - c_MsgStart
                End If

                Return True
            End If

            ' Outgoing messages: once the outgoing marker is present, the XML declaration is
            ' searched from the region start again, not after the marker. The body runs from there
            ' to the region end plus one byte.
            c_MsgStart = FindStr(.c_ar, .c_UserStart, .c_UserLength, b_TTUDOut)
            If c_MsgStart > 0 Then
                c_MsgStart = FindStr(.c_ar, .c_UserStart, .c_UserLength, b_XML)
                If c_MsgStart > 0 Then
                    c_MSGLength = .c_UserLength - (c_MsgStart - .c_UserStart) + 1
                    Return True
                End If
            End If
        End With

        Return False

    End Function

    ''' <summary>
    ''' Only messages that the batch's handler classifies as CSTA events for the given code are
    ''' kept. Substr(0, 4) becomes the transaction and Substr(4) the XML body; a negative length
    ''' returns at once.
    ''' </summary>
    Public Sub AddMSG(ByVal Msg As Msg, ByVal Code As HandleCode, ByVal ipa As Net.IPEndPoint, ByVal ipb As Net.IPEndPoint)
        If Msg.Length < 0 Then Return
        Dim EventType As EventType = c_Batch.bt_HandleMessage.GetCSTAMsgHandleType(Code, Msg)

        If EventType = EventType.CSTA Then AddMSG(Msg.Substr(4), Msg.Substr(0, 4), ipa, ipb)
    End Sub

    ''' <summary>
    ''' Transaction and message text from the most recent call to the private AddMSG.
    ''' </summary>
    Private c_Transaction As String
    Private c_Msg As String
    ''' <summary>
    ''' Loads the range CSTAHit found into the reader's message object, adjusts its length by -4 as
    ''' CSTADump does, and returns its text; CSTAHit must have accepted the current record first.
    ''' </summary>
    Public Function GetMSG() As String
        c_RTT.c_Msg.UpdateMsg(c_RTT.c_ar, c_MsgStart, c_MSGLength)
        c_RTT.c_Msg.UpdateLen(-4)
        GetMSG = c_RTT.c_Msg.toStr
    End Function

    ''' <summary>
    ''' Dump callback for a record that CSTAHit accepted. It loads the same range, adjusts the
    ''' length by -4, and submits the message with the CSTA trace code and IPCSTA as both endpoints.
    ''' </summary>
    Public Sub CSTADump()
        c_RTT.c_Msg.UpdateMsg(c_RTT.c_ar, c_MsgStart, c_MSGLength)
        c_RTT.c_Msg.UpdateLen(-4)
        AddMSG(c_RTT.c_Msg, HandleCode.CSTA_Trace, IPCSTA, IPCSTA)
    End Sub

    Public Sub SaveCallData(ByVal FileName As String)
        c_Calls.SaveCallData(FileName)
    End Sub

    Public Function Count() As Integer
        Return c_Calls.Count
    End Function

    ''' <summary>
    ''' An empty input returns empty rather than a lone prefix; ("42", "Call=") gives "Call=42".
    ''' </summary>
    Private Function id(ByVal s As String, ByVal prepend As String) As String
        If s = "" Then
            Return ""
        Else
            Return prepend & s
        End If
    End Function

    ''' <summary>
    ''' Keeps a table of message type names, each with a one-letter code, and turns parsed messages
    ''' into batch events through its parent task's batch and reader.
    ''' </summary>
    Public Class clsCSTACalls
        Private c_MsgTypes As New List(Of MsgType)
        Private c_CallIds As New Hashtable
        ''' <summary>
        ''' The counter starts one below "A", so the first type registered gets "A".
        ''' </summary>
        Private c_LastCode As Integer = AscW("@")
        Private c_Parent As clsCSTATask
        ''' <summary>
        ''' Field initializers run before this body, so MakeCall, MakeCallResponse, MonitorStart,
        ''' SnapshotDevice and RequestSystemStatus already hold codes A to E. Here
        ''' RequestSystemStatus finds E again, and RequestSystemStatusResponse is added as F, giving
        ''' c_NoDisplayCodes "EF". Count is False, so no counts change.
        ''' </summary>
        Public Sub New(ByVal Parent As clsCSTATask)
            Dim NoDisplay As String = "RequestSystemStatus,RequestSystemStatusResponse"
            For Each s As String In NoDisplay.Split(","c)
                c_NoDisplayCodes &= TypetoCode(s, False)
            Next
            c_Parent = Parent
        End Sub

        Public Function Count() As Integer
            Return c_CallIds.Count
        End Function

        ''' <summary>
        ''' One entry of the type table: the type name, how many times it was counted, and its code
        ''' letter.
        ''' </summary>
        Private Class MsgType
            Public [Type] As String
            Public Count As Long
            Public Code As Char
        End Class

        ''' <summary>
        ''' Zeroes every type's count but keeps the types and their codes, so codes already handed
        ''' out, including those held in fields, stay valid.
        ''' </summary>
        Public Sub Clear()
            c_CallIds.Clear()
            For Each msg As MsgType In c_MsgTypes
                msg.Count = 0
            Next
        End Sub

        Private Class CallInfo
            Friend ID As String = ""
            Friend Tranaction As String
            Friend CallID As String = ""
            Friend MakeCallEvt As Integer
            Friend Messages As String = ""
            Friend Codes As String = ""
            Friend FileIds As String
            Friend DV_Id As String = ""
            Friend DN_A As String = ""
            Friend DN_B As String = ""
            Friend MonitorID As String = ""
            Friend StartSec As Integer
            Friend LastSec As Integer
            Friend Usec As Integer
        End Class

        ''' <summary>
        ''' Transaction "9999" and any type containing "Response" (case-sensitive) are recorded as
        ''' Send; every other type is recorded as Recv. For example, MakeCall with transaction
        ''' "0042" is Recv, while MakeCallResponse is Send. Exceptions are logged and not rethrown.
        ''' </summary>
        Public Sub AddCSTAMsg(ByVal cp As clsCSTAParser)
            Try
                Dim Direction As MessageDirection = MessageDirection.Send
                If cp.c_Transaction <> "9999" Then
                    If Not cp.c_Type.Contains("Response") Then Direction = MessageDirection.Recv
                End If
                ' The event takes the reader's current seconds, microseconds and file number, so
                ' this must run while the reader is still on the record the message came from.
                Dim id As Integer = c_Parent.c_Batch.bt_Events.Add(c_Parent.c_RTT.c_NumSec, c_Parent.c_RTT.c_uSec, CInt(c_Parent.c_RTT.c_FileNumber), EventType.CSTA, Direction, cp.c_Type, cp.c_CallingID, cp.c_CalledID, cp.c_CSTAID, cp.c_MonitorID, cp.c_Transaction.ToString)
            Catch ex As Exception
                Log("AddCSTAMsg", ex, "")
            End Try
        End Sub

        Private c_NoDisplayCodes As String = ""
        Public Sub SaveCallData(ByVal FileName As String)
            Try
            Catch ex As Exception
                Log("clsCSTATask.SaveCallData", ex, "")
            End Try

        End Sub

        ''' <summary>
        ''' Evaluated in declaration order, these take codes A, B, C and D on a new instance.
        ''' </summary>
        Private c_MakeCallCode As Char = TypetoCode("MakeCall", False)
        Private c_MakeCallRespCode As Char = TypetoCode("MakeCallResponse", False)
        Private c_MonitorStartCode As Char = TypetoCode("MonitorStart", False)
        Private c_SnapShotCode As Char = TypetoCode("SnapshotDevice", False)

        ''' <summary>
        ''' Looks up the type by name with String.Equals, so the match is case-sensitive; a known
        ''' type returns its code, and a new one is appended with the next letter. After "Z" the
        ''' counter jumps to "a", so the 27th type gets "a". When Count is True, the type's count is
        ''' raised by one, or a new type starts at one.
        ''' </summary>
        Private Function TypetoCode(ByVal Type As String, ByVal Count As Boolean) As Char
            For Each msg As MsgType In c_MsgTypes
                If msg.Type.Equals(Type) Then
                    If Count Then msg.Count += 1
                    Return msg.Code
                End If
            Next
            Dim Newmsg As New MsgType
            Newmsg.Count = 0
            If Count Then Newmsg.Count += 1
            Newmsg.Type = Type
            If Chr(c_LastCode) = "Z" Then
                c_LastCode = AscW("a")
            Else
                c_LastCode += 1
            End If

            Newmsg.Code = Chr(c_LastCode)
            c_MsgTypes.Add(Newmsg)
            Return Newmsg.Code
        End Function

        ''' <summary>
        ''' Maps a code back to its list index. Uppercase letters give Asc minus 65, so "C" is index
        ''' 2, MonitorStart on a new instance. Lowercase letters subtract a further 6, so "a" gives
        ''' 97 - 65 - 6 = 26, the 27th type. Codes below "A", and lowercase codes past the end of
        ''' the list, return "Unknown".
        ''' </summary>
        Private Function CodetoStr(ByVal Code As Char) As String
            Dim c As Integer = Asc(Code) - AscW("A"c)
            If c < 0 Then Return "Unknown"
            If c <= AscW("Z"c) - AscW("A"c) + 1 Then
                Return c_MsgTypes.Item(c).Type
            End If
            c -= (AscW("a"c) - AscW("Z"c) - 1)
            If c < c_MsgTypes.Count Then
                Return c_MsgTypes.Item(c).Type
            End If
            Return "Unknown"
        End Function
        ''' <summary>
        ''' This initializer comes after the four above, so it receives "E"; the Char result is
        ''' stored as a String.
        ''' </summary>
        Private c_RequestSystemStatusCode As String = TypetoCode("RequestSystemStatus", False)

        ''' <summary>
        ''' Expands each code to its name followed by a comma and passes the result to RemoveLast;
        ''' "AC" gives "MakeCall,MonitorStart," before that step.
        ''' </summary>
        Private Function CodestoStr(ByVal Codes As String) As String
            CodestoStr = ""
            For Each Code As Char In Codes.ToCharArray
                CodestoStr &= CodetoStr(Code) & ","
            Next
            Return RemoveLast(CodestoStr)
        End Function

        ''' <summary>
        ''' Every code is accepted for display.
        ''' </summary>
        Private Function DisplayCall(ByVal code As String) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' An empty input returns empty rather than a lone prefix.
        ''' </summary>
        Private Function id(ByVal s As String, ByVal prepend As String) As String
            If s = "" Then
                Return ""
            Else
                Return prepend & s
            End If
        End Function

    End Class

    ''' <summary>
    ''' Turns one CSTA XML message into a type name plus calling, called, call, device and monitor
    ''' IDs, held in Friend fields that the caller reads after Parse. Parsing runs twice: SlowParse
    ''' builds a flat token list for GetParm, and an XmlDocument queried with XPath supplies the
    ''' device elements for the types that name them.
    ''' </summary>
    Public Class clsCSTAParser
        Friend c_Type As String
        Friend c_CSTAID As String
        Friend c_MonitorID As String
        Friend c_Transaction As String
        Friend c_DeviceID As String
        Friend c_CalledID As String
        Friend c_CallingID As String
        ''' <summary>
        ''' Flat token list: element names, each leaf name followed by its text, in document order.
        ''' </summary>
        Private r_Parse As New List(Of String)

        Private m_xmld As New XmlDocument

        Public Sub New()
            ' With XmlResolver set to Nothing, LoadXml does not fetch external DTDs or entities.
            m_xmld.XmlResolver = Nothing
            r_Parse.Clear()
        End Sub

        ''' <summary>
        ''' Returns the message type. It returns "BadXMLMessage" when no token is found, when only
        ''' an xml declaration is found, or when any step throws. After a failure the ID fields keep
        ''' values from an earlier message or from the steps already run.
        ''' </summary>
        Public Function Parse(ByVal Msg As String, ByVal Transaction As String, ByVal Batch As clsBatch) As String
            Try
                If Msg.Contains("AA:") Then
                    Msg = Msg.Replace("AA:", "")
                End If
                r_Parse.Clear()
                c_Transaction = Transaction
                SlowParse(Msg)

                If r_Parse.Count < 1 Then
                    lg.LogDebug("Could not parse msg=" & Msg)
                    Return "BadXMLMessage"
                End If

                ' The first token is the root name unless the text starts with an xml declaration,
                ' which SlowParse reports as "xml"; in that case the second token is the root.
                c_Type = r_Parse.Item(0).ToString


                If c_Type = "xml" And r_Parse.Count < 2 Then
                    Log("Warning -- CSTADump could Not Parse CSTA Message=" & Msg & DumpBatch(Batch))
                    c_Type = "BadXMLMessage"
                    Return c_Type
                End If

                If c_Type = "xml" And r_Parse.Count > 1 Then
                    c_Type = r_Parse.Item(1).ToString
                End If

                ' Text after the last ">" would make LoadXml throw, so it is trimmed first; Msg is
                ' passed ByRef and changes here.
                RightCleanBadXMLMsg(Msg)
                m_xmld.LoadXml(Msg)

                Dim nsm_xmld As New System.Xml.XmlNamespaceManager(m_xmld.NameTable)
                ' Root elements are matched through the prefix ns for the edition 4 CSTA namespace
                ' and ns2 for edition 3.
                nsm_xmld.AddNamespace("ns", "http://www.ecma-international.org/standards/ecma-323/csta/ed4")
                nsm_xmld.AddNamespace("ns2", "http://www.ecma-international.org/standards/ecma-323/csta/ed3")

                Dim xn_GetChannels As XmlNodeList = Nothing
                Dim x_GetChannel As XmlNode
                Dim s_GetChannelName As String = ""

                ' Each value is the token after the first token equal to the name, wherever it
                ' sits in the message, or "" when the name is absent.
                c_CSTAID = GetParm("callID")
                c_DeviceID = GetParm("deviceID")
                c_MonitorID = GetParm("monitorCrossRefID")

                c_CallingID = ""
                c_CalledID = ""
                Dim IsMakeCallResponse As Boolean = False
                Dim CallClearedEvent As Boolean = False
                ' Each branch picks the element holding the calling side for one type, compared
                ' case-sensitively. Other types leave the list Nothing and take their calling ID
                ' from the token fallbacks further down.
                If c_Type.Equals("DeliveredEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:DeliveredEvent/ns:callingDevice", nsm_xmld)
                ElseIf c_Type.Equals("DivertedEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:DivertedEvent/ns:callingDevice", nsm_xmld)
                ElseIf c_Type.Equals("EstablishedEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:EstablishedEvent/ns:callingDevice", nsm_xmld)
                ElseIf c_Type.Equals("NetworkReachedEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:NetworkReachedEvent/ns:callingDevice", nsm_xmld)
                ElseIf c_Type.Equals("OfferedEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:OfferedEvent/ns:callingDevice", nsm_xmld)
                ElseIf c_Type.Equals("OriginatedEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:OriginatedEvent/ns:callingDevice", nsm_xmld)
                ElseIf c_Type.Equals("CallInformationEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:CallInformationEvent/ns:device", nsm_xmld)
                ElseIf c_Type.Equals("ConnectionClearedEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:ConnectionClearedEvent/ns:releasingDevice", nsm_xmld)
                ElseIf c_Type.Equals("ServiceInitiatedEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:ServiceInitiatedEvent/ns:initiatingDevice", nsm_xmld)
                ElseIf c_Type.Equals("SnapshotDeviceResponse") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:SnapshotDeviceResponse/ns:crossRefIDorSnapshotData/ns:snapshotData/ns:snapshotDeviceResponseInfo/ns:endpointDevice", nsm_xmld)
                ElseIf c_Type.Equals("FailedEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:FailedEvent/ns:callingDevice", nsm_xmld)
                ElseIf c_Type.Equals("TransferedEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:TransferedEvent/ns:transferredToDevice", nsm_xmld)
                ElseIf c_Type.Equals("MakeCallResponse") Then
                    ' For MakeCallResponse and ClearConnection the ID comes from the second child
                    ' node's text; for every other type it comes from the first child's.
                    xn_GetChannels = m_xmld.SelectNodes("/ns:MakeCallResponse/ns:callingDevice", nsm_xmld)
                    IsMakeCallResponse = True
                ElseIf c_Type.Equals("ClearConnection") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns2:ClearConnection/ns2:connectionToBeCleared", nsm_xmld)
                    IsMakeCallResponse = True
                    CallClearedEvent = True
                    ' The edition 3 namespaced ClearConnection path turns on OND handling. If that
                    ' path matches nothing, the unqualified path is tried and OND handling is
                    ' turned off.
                    If xn_GetChannels.Count < 1 Then
                        xn_GetChannels = m_xmld.SelectNodes("/ClearConnection/connectionToBeCleared", nsm_xmld)
                        CallClearedEvent = False
                    End If
                ElseIf c_Type.Equals("HeldEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:HeldEvent/ns:holdingDevice", nsm_xmld)
                ElseIf c_Type.Equals("JoinCall") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns2:JoinCall/ns2:joiningDevice", nsm_xmld)
                ElseIf c_Type.Equals("JoinCallResponse") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:JoinCallResponse", nsm_xmld)
                End If

                ' When several nodes match, only the last node's text is kept; CSTA_XML_Parse then
                ' cuts it down to what lies between the first "<" and the first ">", if there is a
                ' ">".
                If IsMakeCallResponse Then
                    For Each x_GetChannel In xn_GetChannels
                        s_GetChannelName = x_GetChannel.ChildNodes.Item(1).InnerText
                        c_CallingID = s_GetChannelName
                    Next
                    c_CallingID = CSTA_XML_Parse(c_CallingID, CallClearedEvent)
                Else
                    If Not xn_GetChannels Is Nothing Then
                        For Each x_GetChannel In xn_GetChannels
                            s_GetChannelName = x_GetChannel.ChildNodes.Item(0).InnerText
                            c_CallingID = s_GetChannelName
                        Next
                        c_CallingID = CSTA_XML_Parse(c_CallingID, False)
                    End If
                End If

                ' Types without a device element take their calling ID from a named token instead,
                ' replacing anything found above.
                If c_Type.Equals("SnapshotDevice") Then
                    c_CallingID = GetParm("snapshotObject")
                End If

                If c_Type.Equals("BackInServiceEvent") Then
                    c_CallingID = GetParm("deviceIdentifier")
                End If

                If c_Type.Equals("CSTAErrorCode") Then
                    c_CallingID = GetParm("operation")
                End If

                If c_Type.Equals("MakeCall") Then
                    c_CallingID = GetParm("callingDevice")
                    c_CalledID = GetParm("calledDirectoryNumber")
                End If

                If c_Type.Equals("OutOfServiceEvent") Then
                    c_CallingID = GetParm("deviceIdentifier")
                    c_CalledID = ""
                End If

                ' A calling ID that is still empty tries the tokens deviceObject, then device,
                ' then deviceID.
                If c_CallingID.Equals("") Then
                    c_CallingID = GetParm("deviceObject")
                End If

                If c_CallingID.Equals("") Then
                    c_CallingID = GetParm("device")
                End If

                If c_CallingID.Equals("") Then
                    c_CallingID = GetParm("deviceID")
                End If

                ' A calling ID whose text is exactly "DeflectCall" is replaced by the deviceID
                ' token.
                If c_CallingID.Equals("DeflectCall") Then
                    c_CallingID = GetParm("deviceID")
                    c_CallingID = CSTA_XML_Parse(c_CallingID, False)
                End If

                ' DeflectCall and AnswerCall IDs are also cut at ";ond" by the OND handling.
                If c_Type.Equals("DeflectCall") Or c_Type.Equals("AnswerCall") Then
                    c_CallingID = CSTA_XML_Parse(c_CallingID, True)
                End If


                ' Second pass for the called side. SnapshotDeviceResponse uses the same
                ' endpointDevice path as above, so its calling and called IDs come from the same
                ' last node.
                Dim Calling As Boolean = False
                If c_Type.Equals("DeliveredEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:DeliveredEvent/ns:calledDevice", nsm_xmld)
                    Calling = True
                ElseIf c_Type.Equals("DivertedEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:DivertedEvent/ns:calledDevice", nsm_xmld)
                    Calling = True
                ElseIf c_Type.Equals("EstablishedEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:EstablishedEvent/ns:calledDevice", nsm_xmld)
                    Calling = True
                ElseIf c_Type.Equals("NetworkReachedEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:NetworkReachedEvent/ns:calledDevice", nsm_xmld)
                    Calling = True
                ElseIf c_Type.Equals("OfferedEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:OfferedEvent/ns:calledDevice", nsm_xmld)
                    Calling = True
                ElseIf c_Type.Equals("OriginatedEvent") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:OriginatedEvent/ns:calledDevice", nsm_xmld)
                    Calling = True
                ElseIf c_Type.Equals("SnapshotDeviceResponse") Then
                    xn_GetChannels = m_xmld.SelectNodes("/ns:SnapshotDeviceResponse/ns:crossRefIDorSnapshotData/ns:snapshotData/ns:snapshotDeviceResponseInfo/ns:endpointDevice", nsm_xmld)
                    Calling = True
                End If

                If Calling Then
                    For Each x_GetChannel In xn_GetChannels
                        s_GetChannelName = x_GetChannel.ChildNodes.Item(0).InnerText
                        c_CalledID = s_GetChannelName
                    Next
                    c_CalledID = CSTA_XML_Parse(c_CalledID, False)
                    Calling = False
                End If

                c_CallingID = CleanDN(c_CallingID)
                c_CalledID = CleanDN(c_CalledID)
                Return c_Type

            Catch ex As Exception
                ' The log line carries the message length, a batch dump, the message and the
                ' cleaned exception text; the function then falls through to "BadXMLMessage".
                Log("Warning -- CSTADump could Not Parse XML Message -- Len=" & Msg.Length & DumpBatch(Batch) & " Msg=" & Msg & " Err=" & CleanPrintable(ex.Message))
            End Try
            Return "BadXMLMessage"
        End Function

        ''' <summary>
        ''' Drops anything after the last "&gt;" when the text does not already end with one, so
        ''' "&lt;a&gt;1&lt;/a&gt;xx" becomes "&lt;a&gt;1&lt;/a&gt;". Text with no "&gt;", or with
        ''' its only "&gt;" at index 0, is left as is.
        ''' </summary>
        Private Sub RightCleanBadXMLMsg(ByRef Msg As String)
            Dim i As Integer
            Try
                If Msg IsNot Nothing AndAlso Msg.Length > 0 AndAlso Not (Msg.EndsWith(">")) Then
                    i = Msg.LastIndexOf(">")
                    If i > 0 Then
                        Msg = Msg.Substring(0, i + 1)
                    End If
                End If
            Catch ex As Exception
                Log("RightCleanBadXMLMsg. Exception! ", ex, "msg=" & CleanCSV(Msg, False, False))
            End Try
        End Sub

        ''' <summary>
        ''' DOM-based tokeniser giving the same name/text layout as SlowParse: each top-level node's
        ''' name, followed by MoreCSTA's tokens for it.
        ''' </summary>
        Private Sub ParseCSTA(ByVal D As XmlDocument)
            r_Parse.Clear()
            For Each n As XmlNode In D.ChildNodes
                Dim t As String = n.Name
                r_Parse.Add(t)
                MoreCSTA(n)
            Next
        End Sub

        ''' <summary>
        ''' Walks children depth first. An element whose first child has children adds its name and
        ''' recurses; any other element adds its name and inner text, so
        ''' &lt;callID&gt;42&lt;/callID&gt; gives "callID", "42". A child with no child nodes ends
        ''' the walk of its remaining siblings through the Return.
        ''' </summary>
        Private Sub MoreCSTA(ByVal c As XmlNode)
            For Each d As XmlNode In c.ChildNodes
                Dim t As String = d.Name
                If d.ChildNodes.Count = 0 Then Return
                If d.FirstChild.HasChildNodes Then
                    r_Parse.Add(t)
                    MoreCSTA(d)
                Else
                    r_Parse.Add(t)
                    r_Parse.Add(d.InnerText)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns the token after a name, so tokens "callID", "42" make GetParm("callID") return
        ''' "42". Each name is searched from the start of the list and only the last name's position
        ''' is used. A missing last name returns "", and a name that is the final token is logged
        ''' and returns "".
        ''' </summary>
        Public Function GetParm(ByVal ParamArray ar() As String) As String
            Dim a() As String = r_Parse.ToArray
            Dim NxtPos As Integer
            For i As Integer = 0 To ar.Length - 1
                NxtPos = 0
                NxtPos = System.Array.IndexOf(a, ar(i), NxtPos)
                If NxtPos < 0 And i >= ar.Length - 1 Then Return ""
            Next
            If NxtPos + 1 >= a.Length Then
                Log("GetParm -- Invalid CSTA Message -- could not find parms=" & Join(ar, " "))
                Return ""
            End If
            Return a(NxtPos + 1)
        End Function

        ''' <summary>
        ''' Returns the text between the first "&lt;Tag" and the next "&lt;/Tag&gt;", comparing
        ''' case-insensitively and matching the opening by prefix. For "&lt;a&gt;&lt;b
        ''' x='1'&gt;hi&lt;/b&gt;&lt;/a&gt;" and Tag "b", the opening is at 4, its "&gt;" at 12 and
        ''' the close at 15, so Mid takes the 2 characters "hi". Any miss or exception returns "".
        ''' </summary>
        Public Function GetXMLParm(ByVal XML As String, ByVal Tag As String) As String
            Dim a As Integer
            Dim b As Integer
            Try

                a = InStr(XML, "<" & Tag, vbTextCompare)
                If a = 0 Then Return ""
                b = InStr(a, XML, ">", vbTextCompare)
                If b = 0 Then Return ""
                Dim c As Integer = InStr(b, XML, "</" & Tag & ">", vbTextCompare)
                If c = 0 Then Return ""

                Return Mid(XML, b + 1, c - b - 1)


            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Returns what follows "displayNumber=", matched case-insensitively. For
        ''' "x;displayNumber=123" the marker starts at 3, so Mid from 17 gives "123". A missing
        ''' marker, or one followed by at most one character, returns the input unchanged.
        ''' </summary>
        Private Function GetDNFromCSTA(ByVal DN As String) As String
            Dim p As String = "displayNumber="
            Dim i As Integer = InStr(DN, p, vbTextCompare)
            If i > 0 Then
                If i + p.Length >= DN.Length Then Return DN
                Return Mid(DN, i + p.Length)
            End If
            Return DN
        End Function

        ''' <summary>
        ''' String tokeniser that does not need well-formed XML. Opening tags add their name, and a
        ''' closing tag adds the text between the previous "&gt;" and its "&lt;".
        ''' "&lt;a&gt;hi&lt;/a&gt;" gives "a", "hi"; in "&lt;x&gt;&lt;a&gt;1&lt;/a&gt;&lt;/x&gt;"
        ''' the closing "&lt;/x&gt;" yields empty text that is skipped, leaving "x", "a", "1".
        ''' </summary>
        Private Sub SlowParse(ByVal Msg As String)
            Try
                Dim m As String = Msg
                Dim LTPos As Integer = 1
                Dim GTPos As Integer = 1
                Dim LastGTPos As Integer = 1
                r_Parse.Clear()
                If Msg.Trim.Length = 0 Then Return
                Dim cx As String
                While True
                    LTPos = InStr(GTPos, m, "<")
                    If LTPos < 1 Then Exit While
                    GTPos = InStr(LTPos, m, ">")
                    If GTPos < 1 Then GTPos = Msg.Length - 1
                    Dim l As Integer = GTPos - LTPos - 1
                    If l < 0 Then
                        Return
                    End If
                    cx = Mid(m, LTPos + 1, l)

                    If InStr(cx, "/") = 1 Then
                        ' The length works out to this tag's "<" position minus LastGTPos, because
                        ' cx plus one covers the "</" and the name before the ">".
                        cx = Mid(m, LastGTPos, GTPos - LastGTPos - cx.Length - 1)
                    ElseIf InStr(cx, " ") > 0 Then
                        ' Tags containing a space, such as those with attributes or the xml
                        ' declaration, go through GetSubstr with a space as the end marker.
                        cx = GetSubstr(cx, "", " ")
                    End If

                    LastGTPos = GTPos + 1
                    If cx <> "" Then
                        Me.r_Parse.Add(cx)
                    End If

                End While

                ' The declaration token "?xml" is renamed "xml", the form Parse checks for.
                ' Non-blank text with no "<" leaves the list empty, so this line throws; the Catch
                ' logs it, and Parse then sees no tokens.
                If r_Parse.Item(0) = "?xml" Then r_Parse.Item(0) = "xml"
            Catch ex As Exception
                Log("SlowParse", ex, "msg=" & CleanCSV(Msg, False, False))
            End Try
        End Sub

        ''' <summary>
        ''' Keeps the text before the first "&gt;" and after the first "&lt;" within it, so
        ''' "x&lt;1234&gt;y" gives "1234". "5&lt;6" has no "&gt;" and is returned whole. With
        ''' ond_Handling the result also goes through OND_CSTA_XML_Parse.
        ''' </summary>
        Public Function CSTA_XML_Parse(ByVal call_Name As String, Optional ByVal ond_Handling As Boolean = False) As String

            Dim SearchStr As String
            Dim EndPos As Integer
            Dim StartPos As Integer

            ' find the > marker at end of calling ID
            SearchStr = ">"
            EndPos = InStr(call_Name, SearchStr, vbTextCompare)
            CSTA_XML_Parse = ""
            Dim rightpart As String
            If EndPos > 0 Then
                CSTA_XML_Parse = call_Name.Substring(0, EndPos - 1)
                rightpart = call_Name.Substring(EndPos + SearchStr.Length - 1)

                ' find the < marker before > marker
                SearchStr = "<"
                StartPos = InStr(CSTA_XML_Parse, SearchStr, vbTextCompare)
                If StartPos > 0 Then
                    CSTA_XML_Parse = CSTA_XML_Parse.Substring(StartPos + SearchStr.Length - 1)
                End If
            Else
                CSTA_XML_Parse = call_Name
            End If

            If ond_Handling Then
                CSTA_XML_Parse = OND_CSTA_XML_Parse(CSTA_XML_Parse)
            End If

        End Function

        ''' <summary>
        ''' Keeps the text before the first ";ond" (case-insensitive) and after the first "&lt;"
        ''' before it, so "x&lt;1234;ond" gives "1234"; text without ";ond" is returned unchanged.
        ''' </summary>
        Public Function OND_CSTA_XML_Parse(ByVal call_Name As String) As String

            Dim SearchStr As String
            Dim EndPos As Integer
            Dim StartPos As Integer

            ' find the ;ond marker at end of OND calling ID
            SearchStr = ";ond"
            EndPos = InStr(call_Name, SearchStr, vbTextCompare)
            OND_CSTA_XML_Parse = ""
            Dim rightpart As String
            If EndPos > 0 Then
                OND_CSTA_XML_Parse = call_Name.Substring(0, EndPos - 1)
                rightpart = call_Name.Substring(EndPos + SearchStr.Length - 1)


                ' find the < marker before ;ond marker
                SearchStr = "<"
                StartPos = InStr(OND_CSTA_XML_Parse, SearchStr, vbTextCompare)
                If StartPos > 0 Then
                    OND_CSTA_XML_Parse = OND_CSTA_XML_Parse.Substring(StartPos + SearchStr.Length - 1)
                End If
            Else
                OND_CSTA_XML_Parse = call_Name

            End If

        End Function

    End Class

End Class
