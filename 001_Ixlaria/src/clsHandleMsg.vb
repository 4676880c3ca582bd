''' <summary>
''' Routes messages to one of six clsHandleType state machines: four for SIP, split by direction and
''' registration, one for CSTA and one for MGCP. It returns the event type the caller should report,
''' or Ignore. Each machine keeps its own State and starts in Trace, so a transition in one stream
''' leaves the others unchanged.
''' </summary>
Public Class clsHandleMsg
    Private SIP_In As New clsHandleType(modData.EventType.SIP)
    Private SIP_Out As New clsHandleType(modData.EventType.SIP)
    Private SIP_REG_In As New clsHandleType(modData.EventType.SIP)
    Private SIP_REG_Out As New clsHandleType(modData.EventType.SIP)
    Private CSTA As New clsHandleType(modData.EventType.CSTA)
    Private MGCP As New clsHandleType(modData.EventType.MGCP)
    Private Class clsHandleType
        Private State As HandleState
        Private Type As modData.EventType
        Private savedMsg() As Byte
        Public Sub New(ByVal Type As modData.EventType)
            Me.Type = Type
            Me.State = HandleState.Trace
        End Sub
        ''' <summary>
        ''' The result depends on the code range and State. For codes 1 to 255, Segment returns
        ''' Type, while Trace or RAWData move to Segment and return Check. For codes 256 and up,
        ''' Segment saves the message and returns Ignore, RAWData returns Type, and Trace moves to
        ''' Segment and returns Check. For example, a fresh machine given code 300 returns Type, and
        ''' a second code 300 returns Ignore.
        ''' </summary>
        Public Function GetHandle(ByVal MSGCode As modData.HandleCode, ByVal Msg As Msg) As modData.EventType
            Select Case CInt(MSGCode)
                Case 1 To 255
                    Select Case Me.State
                        Case HandleState.Segment
                            Return Me.Type
                        Case HandleState.RAWData
                            State = HandleState.Segment
                            Return Check(Msg)
                        Case HandleState.Trace
                            State = HandleState.Segment
                            Return Check(Msg)
                    End Select
                Case Is >= 256
                    Select Case Me.State
                        Case HandleState.Segment
                            SaveMsg(Msg)
                            Return modData.EventType.Ignore
                        Case HandleState.RAWData
                            Return Me.Type
                        Case HandleState.Trace
                            State = HandleState.Segment
                            Return Check(Msg)
                    End Select
            End Select
            ' Codes of zero or below land here. Segment and RAWData save the message and return
            ' Ignore, and Trace returns Type without changing state.
            Select Case Me.State
                Case HandleState.Segment
                    SaveMsg(Msg)
                    Return modData.EventType.Ignore
                Case HandleState.RAWData
                    SaveMsg(Msg)
                    Return modData.EventType.Ignore
                Case HandleState.Trace
                    Return Me.Type
            End Select
            ' Reached only when State is Invalid; Nothing becomes the enum's zero value.
            Return Nothing
        End Function
        ''' <summary>
        ''' Ignores Msg and always returns the machine's Type.
        ''' </summary>
        Public Function Check(ByVal Msg As Msg) As modData.EventType
            Return Me.Type
        End Function
        Public Sub SaveMsg(ByVal Msg As Msg)
        End Sub
    End Class
    Public Enum HandleState
        Invalid = 0
        Trace = 1
        Segment = 2
        RAWData = 3
    End Enum
    ''' <summary>
    ''' Register picks the REG machines. A Direction other than Recv or Send returns Ignore and
    ''' leaves every state untouched.
    ''' </summary>
    Public Function GetSIPMsgHandleType(ByVal Direction As modData.MessageDirection, ByVal MsgCode As modData.HandleCode, ByVal Msg As Msg, ByVal Register As Boolean) As modData.EventType
        If Register Then
            Select Case Direction
                Case modData.MessageDirection.Recv
                    Return SIP_REG_In.GetHandle(MsgCode, Msg)
                Case modData.MessageDirection.Send
                    Return SIP_REG_Out.GetHandle(MsgCode, Msg)
            End Select
        Else
            Select Case Direction
                Case modData.MessageDirection.Recv
                    Return SIP_In.GetHandle(MsgCode, Msg)
                Case modData.MessageDirection.Send
                    Return SIP_Out.GetHandle(MsgCode, Msg)
            End Select
        End If
        Return modData.EventType.Ignore
    End Function
    Public Function GetCSTAMsgHandleType(ByVal MsgCode As modData.HandleCode, ByVal msg As Msg) As modData.EventType
        Return CSTA.GetHandle(MsgCode, msg)
    End Function
    Public Function GetMGCPMsgHandleType(ByVal MsgCode As modData.HandleCode, ByVal msg As Msg) As modData.EventType
        Return MGCP.GetHandle(MsgCode, msg)
    End Function
End Class
