' Converts RTT headers, version 2 header extensions and command records between structures and
' fixed-length byte arrays. Two-byte and four-byte fields are written with HtoNs/HtoNl and read
' back with NtoHs/NtoHl at matching offsets, so each Pack function and its UnPack partner must
' keep the same layout. The Disp functions turn decoded structures into one-line log text.
' FormCapElementAr wraps a slice of trace data in a 30-byte record prefix plus transport-specific
' headers whose checksums come from CheckSumAR. ValidateStartupString screens a pipe-separated
' startup string, and GetCapTime shifts a header's capture time by a configured number of hours.
Option Compare Text
Option Explicit On

Public Module modRTT
    Public ActiveRGTracers As New List(Of clsRGTracer)
    Public Const RTTSig As String = "RGDump01"
    Public Const RTTClientName As String = "xx000001"
    ''' <summary>
    ''' Byte size of a packed RTTHeader: eleven fields at offsets 0 through 27, a 4-byte field at 24
    ''' ending the record.
    ''' </summary>
    Public Const RTTHdrLen As Integer = 28
    Public Const RTTHdrV2ExtLen As Integer = 16
    ''' <summary>
    ''' Byte size of a packed RTTCommand: fields run to offset 115, so bytes 116 and 117 stay zero.
    ''' </summary>
    Public Const RTTCmdLen As Integer = 118
    Public Const RTTRcvrPort As Integer = 41390
    Const MaxInt As Long = 1677721600

    Public Enum RTTDir As UShort
        RG_IN = 1
        RG_OUT = 2
    End Enum

    <Flags()> _
    Public Enum RTTType As UShort
        RTT_NONE = 0
        RTT_Q931 = 1
        RTT_SIP = 2
        RTT_DEBUG = 4
        RTT_ONLINE_CMDS = 8
        RTT_STATUS = 16 'will use for rg status - instead of cmd
        ''' <summary>
        ''' RTT_ALL is 1+2+4+8+16, every flag above set at once; flags combine with Or, as
        ''' RunRTTTests does with Q931 and SIP giving 3.
        ''' </summary>
        RTT_ALL = 31
    End Enum

    Public Enum RTTCmd As UShort
        RTT_CMD_NONE = 0
        RTT_START = 1
        RTT_STOP = 2
        RTT_ACK = 3
        RTT_TRACE_DATA = 4
        RTT_STATUS_MEMSHOW = 5
        RTT_STATUS_SHOWACTIVE = 6
        RTT_STATUS_NUM_CALLS = 7
        RTT_STATUS_SHOW_CHANNEL = 8
        RTT_STATUS_RG_MODE = 9
        RTT_STATUS_CPU_USAGE = 10
        RTT_STATUS_BUILD_INFO = 11
        RTT_CATALOG = 12
        RTT_STATISTICS = 13
        RTT_CONFIG = 14
        RTT_INFO = 15
        RTT_REGISTRATION = 16
    End Enum

    Public Enum RTTCause As UShort
        RTT_OK = 0
        RTT_ERROR_PACKET_TYPE = 10
        RTT_ERROR_COMMAND = 11
        RTT_ERROR_SIGNATURE = 12
        RTT_ERROR_IP_ADDRESS = 13
        RTT_ERROR_PORT = 14
        RTT_TRACE_FLAG_V2_CONT_MORE = 16
    End Enum

    Public Enum Protocol As UShort
        Version_1 = 1
        Version_2 = 2
    End Enum

    Public Enum Transport
        UDP = 1
        TCP = 2
    End Enum

    Public Structure RTTHeader
        Public Protocol As Protocol
        Public Encrption_Flags As UShort
        Public Msg_Len As UInteger
        Public Packet_Type As RTTType
        Public Command As RTTCmd
        Public Cause As RTTCause
        Public Seq_Number As UShort
        Public Packet_Len As UShort
        Public Direction As RTTDir
        Public CapTime As UInteger
        Public Ticks As UInteger
    End Structure

    Public Structure RTTCommand
        Public Protocol As Protocol
        Public Encrption_Flags As UShort
        Public Msg_Len As UInteger
        Public Packet_Type As RTTType
        Public Command As RTTCmd
        Public ClientName As String
        Public Signature As String
        Public IPaddr As UInteger
        Public Port As UShort
        Public TempData As UShort
        Public Parameters As String
    End Structure

    Public Structure RTTHeaderV2Ext
        Public srcIP As UInteger
        Public srcPort As UShort
        Public destIP As UInteger
        Public destPort As UShort
        Public Transport As Transport
    End Structure

    ''' <summary>
    ''' Round-trips one header and one command through their Pack and UnPack functions, showing a
    ''' message box only when a packed array's length differs from RTTHdrLen or RTTCmdLen.
    ''' </summary>
    Public Sub RunRTTTests()

        Dim s As String
        Dim p() As Byte

        Dim T1 As RTTHeader

        T1.Packet_Type = RTTType.RTT_Q931
        T1.Command = RTTCmd.RTT_STOP
        T1.Cause = RTTCause.RTT_ERROR_SIGNATURE


        p = PackRTTHeader(T1)
        If p.Length <> RTTHdrLen Then
            MsgBox("Invalid RTT Header Len=" & p.Length)
        End If
        T1 = UnPackRTTHeader(p)
        s = DispRttHeader(T1)

        Dim Cmd As RTTCommand
        Cmd.Packet_Type = RTTType.RTT_Q931
        Cmd.Command = RTTCmd.RTT_ACK
        Cmd.Signature = RTTSig
        Cmd.ClientName = RTTClientName
        Cmd.IPaddr = IPtoUint("10.17.5.233")
        Cmd.TempData = 8493
        Cmd.Parameters = "Test1"

        p = PackRTTCommand(Cmd)
        If p.Length <> RTTCmdLen Then
            MsgBox("Invalid RTT Command Len=" & p.Length)
        End If
        Dim C1 As RTTCommand = UnPackRTTCommand(p)
        Dim st As String = DispRttCommand(C1)

        Dim A As RTTType = 0
        A = RTTType.RTT_Q931 Or RTTType.RTT_SIP

    End Sub

    ''' <summary>
    ''' Layout: Protocol 0, Encrption_Flags 2, Msg_Len 4 (four bytes), Packet_Type 8, Command 10,
    ''' Cause 12, Seq_Number 14, Packet_Len 16, Direction 18, CapTime 20 and Ticks 24 (four bytes
    ''' each).
    ''' </summary>
    Public Function PackRTTHeader(ByVal hdr As RTTHeader) As Byte()
        Dim Ar(RTTHdrLen - 1) As Byte

        HtoNs(hdr.Protocol, Ar, 0)
        HtoNs(hdr.Encrption_Flags, Ar, 2)
        HtoNl(hdr.Msg_Len, Ar, 4)
        HtoNs(hdr.Packet_Type, Ar, 8)
        HtoNs(hdr.Command, Ar, 10)
        HtoNs(hdr.Cause, Ar, 12)
        HtoNs(hdr.Seq_Number, Ar, 14)
        HtoNs(hdr.Packet_Len, Ar, 16)
        HtoNs(hdr.Direction, Ar, 18)
        HtoNl(hdr.CapTime, Ar, 20)
        HtoNl(hdr.Ticks, Ar, 24)

        Return Ar
    End Function

    ''' <summary>
    ''' Layout: srcIP 0, destIP 4, srcPort 8, destPort 10, transport code 12 (2 for TCP, 1 for
    ''' anything else); bytes 14 and 15 stay zero.
    ''' </summary>
    Public Function PackRTTV2Header(ByVal hdr As RTTHeaderV2Ext) As Byte()
        Dim Ar(RTTHdrV2ExtLen - 1) As Byte

        HtoNl(hdr.srcIP, Ar, 0)
        HtoNl(hdr.destIP, Ar, 4)
        HtoNs(hdr.srcPort, Ar, 8)
        HtoNs(hdr.destPort, Ar, 10)
        If hdr.Transport = Transport.TCP Then
            HtoNs(2, Ar, 12)
        Else
            HtoNs(1, Ar, 12)
        End If
        Return Ar
    End Function

    Public Function UnPackRTTHeader(ByVal Ar() As Byte) As RTTHeader
        Dim Hdr As New RTTHeader
        Try
            ' Any protocol value other than 2 is read as Version_1, so an unknown version never
            ' reaches the structure.
            If NtoHs(Ar, 0) = 2 Then
                Hdr.Protocol = Protocol.Version_2
            Else
                Hdr.Protocol = Protocol.Version_1
            End If

            Hdr.Encrption_Flags = NtoHs(Ar, 2)
            Hdr.Msg_Len = NtoHl(Ar, 4)
            Hdr.Packet_Type = NtoHs(Ar, 8)
            Hdr.Command = NtoHs(Ar, 10)
            Hdr.Cause = NtoHs(Ar, 12)
            Hdr.Seq_Number = NtoHs(Ar, 14)
            Hdr.Packet_Len = NtoHs(Ar, 16)
            Hdr.Direction = NtoHs(Ar, 18)
            Hdr.CapTime = NtoHl(Ar, 20)
            Hdr.Ticks = NtoHl(Ar, 24)

        Catch
            Lg.Log("Very Bad -- Could not decode RTT Header ->" & Dump(Ar))
            ' Zero Packet_Len marks a failed decode; fields read before the failure keep their
            ' values.
            Hdr.Packet_Len = 0
        End Try

        Return Hdr
    End Function
    ''' <summary>
    ''' Start lets the extension be read from inside a larger packet. On failure the fields not yet
    ''' read stay zero, and Transport can then be 0, which is neither enum value.
    ''' </summary>
    Public Function UnPackRTTHeaderV2(ByVal Ar() As Byte, ByVal Start As Integer) As RTTHeaderV2Ext
        Dim Hdr As New RTTHeaderV2Ext
        Try
            Hdr.srcIP = NtoHl(Ar, Start + 0)
            Hdr.destIP = NtoHl(Ar, Start + 4)
            Hdr.srcPort = NtoHs(Ar, Start + 8)
            Hdr.destPort = NtoHs(Ar, Start + 10)
            ' Only code 1 means UDP; every other value, including 0, decodes as TCP.
            If NtoHs(Ar, Start + 12) = 1 Then
                Hdr.Transport = Transport.UDP
            Else
                Hdr.Transport = Transport.TCP
            End If
        Catch
            Lg.Log("Very Bad -- Could not decode RTT Header ->" & Dump(Ar))
        End Try
        Return Hdr
    End Function
    Public Function DispRttHeader(ByVal hdr As RTTHeader) As String
        Dim st As String = "Header "
        st &= " Ver=" & hdr.Protocol
        st &= " Cmd=" & hdr.Command.ToString
        st &= " Type=" & hdr.Packet_Type.ToString
        st &= " Cause=" & hdr.Cause
        st &= " Seq=" & hdr.Seq_Number
        st &= " Len=" & hdr.Packet_Len
        st &= " Dir=" & hdr.Direction
        st &= " Sec=" & hdr.CapTime
        ' The / operator gives a Double, so Ticks of 1500000 prints as 1.5.
        st &= " USec=" & hdr.Ticks / 1000000
        Return st
    End Function
    Public Function DispRTTV2Header(ByVal hdr As RTTHeaderV2Ext) As String
        Dim st As String = "Header V2"
        st &= " SRC=" & UinttoIP(hdr.srcIP) & ":" & hdr.srcPort
        st &= " Dest=" & UinttoIP(hdr.destIP) & ":" & hdr.destPort
        st &= " Trans=" & hdr.Transport.ToString
        Return st
    End Function
    ''' <summary>
    ''' Shares the first 12 bytes with the header layout, then ClientName 12 and Signature 28 (16
    ''' bytes each), IPaddr 44, Port 48, TempData 50 and Parameters 52 (64 bytes).
    ''' </summary>
    Public Function PackRTTCommand(ByVal cmd As RTTCommand) As Byte()
        Dim Ar(RTTCmdLen - 1) As Byte

        HtoNs(cmd.Protocol, Ar, 0)
        HtoNs(cmd.Encrption_Flags, Ar, 2)
        HtoNl(cmd.Msg_Len, Ar, 4)
        HtoNs(cmd.Packet_Type, Ar, 8)
        HtoNs(cmd.Command, Ar, 10)

        StrToByte(cmd.ClientName, Ar, 12, 16)
        StrToByte(cmd.Signature, Ar, 28, 16)  'a magic value - rg should verify
        HtoNl(cmd.IPaddr, Ar, 44)
        HtoNs(cmd.Port, Ar, 48)
        HtoNs(cmd.TempData, Ar, 50)

        StrToByte(cmd.Parameters, Ar, 52, 64)
        ' InStr is 1-based and compares without case, so "Debug" matches at 3 and logs, while text
        ' starting with "bug" returns 1 and does not.
        If InStr(cmd.Parameters, "bug", CompareMethod.Text) > 1 Then
            Lg.Log("RTT CMD with Debug: " & Dump(Ar))
        End If
        Return Ar
    End Function
    Public Function UnPackRTTCommand(ByVal ar() As Byte) As RTTCommand
        Dim Cmd As New RTTCommand
        Try
            ' Same version rule as UnPackRTTHeader: only 2 is Version_2.
            If NtoHs(ar, 0) = 2 Then
                Cmd.Protocol = Protocol.Version_2
            Else
                Cmd.Protocol = Protocol.Version_1
            End If

            Cmd.Encrption_Flags = NtoHs(ar, 2)
            Cmd.Msg_Len = NtoHl(ar, 4)
            Cmd.Packet_Type = NtoHs(ar, 8)
            Cmd.Command = NtoHs(ar, 10)
            Cmd.ClientName = BytetoStr(ar, 12, 16)
            Cmd.Signature = BytetoStr(ar, 28, 16)
            Cmd.IPaddr = NtoHl(ar, 44)
            Cmd.Port = NtoHs(ar, 48)
            Cmd.TempData = NtoHs(ar, 50)
            Cmd.Parameters = BytetoStr(ar, 52, 64)
        Catch ex As Exception
            ' The structure is still returned, holding whatever fields were decoded before the
            ' error.
            Lg.Log("Very Bad -- Could not decode RTT Commnad err=" & ex.Message)
            Lg.Log("RTT Command ->" & Dump(ar))
        End Try

        Return Cmd
    End Function
    Public Function DispRttCommand(ByVal hdr As RTTCommand) As String
        Dim st As String = "Command"
        st &= " Ver=" & hdr.Protocol
        st &= " Cmd=" & hdr.Command.ToString
        st &= " Type=" & hdr.Packet_Type.ToString
        st &= " IP=" & UinttoIP(hdr.IPaddr)
        st &= " Port=" & hdr.Port
        st &= " Sig=" & FixStr(hdr.Signature)
        st &= " Temp=" & hdr.TempData
        ' Parameters is Nothing when the field was never set, and Trim on it would throw.
        If hdr.Parameters IsNot Nothing Then
            st &= " Parm Hex=" & Dump(hdr.Parameters) & " Parm=" & hdr.Parameters.Trim
        End If
        Return st
    End Function

    ''' <summary>
    ''' Builds a capture record: a 30-byte prefix, then the transport-specific headers, then Length
    ''' bytes of Ar copied from Start.
    ''' </summary>
    Public Function FormCapElementAr(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, _
                                     ByVal Type As RTTType, ByVal CapTime As UInteger, ByVal uSec As UInteger, _
                                     ByVal IP_A As UInteger, ByVal IP_B As UInteger, _
                                     ByVal Port_A As UInteger, ByVal Port_B As UInteger, ByVal Transport As Transport) As Byte()

        Try

            Dim RTTvar As Integer = 0
            ' Q931 data gets a 4-byte prefix before the payload, so RTTvar shifts the copy offset
            ' and frame length.
            If Type = RTTType.RTT_Q931 Then RTTvar = 4
            ' SIP data always takes the UDP branch, whatever Transport was passed.
            If Type = RTTType.RTT_SIP Then Transport = Transport.UDP 'only udp for sip ??

            If Transport = Transport.TCP Then

                ' Worked case: Q931 with Length 100 gives Frame_Len 40+4+100=144, an array of 174
                ' bytes, record lengths of 158, and the payload copied to offset 74.
                Dim Frame_Len As Integer = 40 + RTTvar + Length
                Dim F(30 + Frame_Len - 1) As Byte 'zero filled
                ' Four values fill the first 16 bytes; the second block starts at RTTHdrV2ExtLen,
                ' offset 16, and runs to offset 29.
                BuildAr(F, 0, "G G G G", CapTime, uSec, Frame_Len + 14, Frame_Len + 14)  'cap time and two data len - add 14 for ethernet header
                BuildAr(F, RTTHdrV2ExtLen, "0001 307b ea00 0015 c500 c0a1 0800")

                BuildAr(F, 30, "4500 I 05e1 4000 80 06 0000 L L", Frame_Len, IP_A, IP_B)  'force proxy ip and dest ip
                ' GetNextSeq receives the payload size including the Q931 prefix, 104 in the
                ' worked case.
                BuildAr(F, 30 + 20, "I I L 00000000 5000fd1b 0000 0000", Port_A, Port_B, GetNextSeq(IP_A, IP_B, Frame_Len - 40))
                ' Checksums the 20 bytes from offset 30, with 40 as CheckSumAR's target position;
                ' it must run after both BuildAr calls have filled that block.
                CheckSumAR(F, 30, 20, 40, 0)

                ' The prefix value counts itself: 4 + 100 = 104 for a 100-byte payload.
                If Type = RTTType.RTT_Q931 Then BuildAr(F, 70, "0300 I", 4 + Length)

                Array.Copy(Ar, Start, F, 70 + RTTvar, Length)

                Dim TmpAr(14 - 1) As Byte
                ' A 12-byte block of both addresses, a 6 and the length Frame_Len-20 (124 in the
                ' worked case) is summed first; its result seeds the checksum over the segment
                ' from offset 50, stored at 66.
                BuildAr(TmpAr, 0, "L L 00 06 I 0000", IP_A, IP_B, Frame_Len - 20) 'this is the mail cheat sheet
                Dim x As Long = CheckSumAR(TmpAr, 0, 12, 12, 0)
                ' Must follow the Array.Copy so the payload is included in the sum.
                CheckSumAR(F, 50, Frame_Len - 20, 66, x)

                Return F
            Else
                ' RTTHdrLen (28) serves as the combined header size here: Length 100 gives
                ' Frame_Len 128, an array of 158 bytes and the payload at 58.
                Dim Frame_Len As Integer = RTTHdrLen + Length
                Dim F(30 + Frame_Len - 1) As Byte
                BuildAr(F, 0, "G G G G", CapTime, uSec, Frame_Len + 14, Frame_Len + 14)  'cap time and two data len - add 14 for ethernet header
                BuildAr(F, RTTHdrV2ExtLen, "0001 307b ea00 0015 c500 c0a1 0800")

                BuildAr(F, 30, "4500 I 05e1 4000 80 11 0000 L L", Frame_Len, IP_A, IP_B)  'force proxy ip and dest ip
                ' The length field is the payload plus 8, 108 in the worked case.
                BuildAr(F, 30 + 20, "I I I 0000", Port_A, Port_B, Length + 8)
                CheckSumAR(F, 30, 20, 40, 0)

                Dim Tmp(3) As Byte
                BuildAr(Tmp, 0, "00 11 I", Length + 8)
                ' This sum of a 4-byte block carrying the same length seeds the main checksum.
                Dim Cs1 As Long = CheckSumAR(Tmp, 0, 4, 0, 0) 'add the len twice for pseudo UDP header and UDP header
                Array.Copy(Ar, Start, F, 58, Length)
                ' Sums 8+8+Length bytes from offset 42, covering the two address fields at 42-49,
                ' the 8 bytes from 50 and the payload, with the result placed at 56.
                CheckSumAR(F, 42, Length + 8 + 8, 58 - 2, Cs1)
                Return F
            End If
        Catch ex As Exception
            ' On any error the input array Ar is returned unchanged instead of a built record.
            Lg.Log("Got Error modRtt.FormCapElementAr", ex, "")
            Lg.Log("SRC IP=" & UinttoIP(IP_A) & " DEST IP=" & UinttoIP(IP_B) & " TYpe=" & Type.ToString & "Trans=" & Transport.ToString)
            Lg.Log("AR=" & Dump(Ar, Start, Length))
            Dim F(RTTHdrV2ExtLen - 1) As Byte
            BuildAr(F, 0, "G G G G", 0, 0, 0, 0)
            Return Ar
        End Try
    End Function

    ''' <summary>
    ''' Maps RG_IN and RG_OUT to text; any other value, including 0, gives "??".
    ''' </summary>
    Public Function Direction(ByVal Dir As RTTDir) As String
        If Dir = RTTDir.RG_IN Then Return ("IN")
        If Dir = RTTDir.RG_OUT Then Return "OUT"
        Return "??"
    End Function

    Public Function GetCapTime(ByVal hdr As RTTHeader) As Integer
        Dim res As Integer
        Try
            Dim offset As Integer = ParmInt("txtTimeOffset", LogOpts, 0)


            ' The offset is in hours: an offset of 2 adds 7200 seconds. A CapTime above
            ' Integer.MaxValue makes CInt throw, and the catch then returns 0.
            res = CInt(hdr.CapTime) + offset * 60 * 60
            Return res
        Catch
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Expects "name|ip|type~cmd~cats". Returns the input unchanged when every check passes and an
    ''' empty string otherwise, logging the reason.
    ''' </summary>
    Public Function ValidateStartupString(ByVal s As String) As String
        Try
            Dim parts() As String = s.Split("|")
            Dim RgName As String
            Dim s2() As String
            Dim cat As String
            Dim Type As RTTType
            Dim Cmd As RTTCmd

            If parts.Length <> 3 Then
                Lg.Log("Invalid Startup String Found did not find the needed 3 elements - will Ignore startup string--> " & s)
                Return ""
            End If

            RgName = CleanName(parts(0))  ' to be same as rg
            ' Spaces in the name are tolerated because they are removed before comparing. Option
            ' Compare Text makes this comparison case-insensitive, so only other characters
            ' changed by CleanName cause a rejection.
            If parts(0).Replace(" ", "") <> RgName Then
                Lg.Log("Invalid Startup String Found RG Name contains invalid chars - will Ignore startup string --> " & s)
                Return ""
            End If

            ' A result of 0 is treated as an unparseable address.
            If IPtoUint(parts(1)) = 0 Then
                Lg.Log("Invalid Startup String Found IP Address not of form xxx.xxx.xxx.xxx - will Ignore startup string --> " & s)
                Return ""
            End If
            ' Fewer than three "~" parts make the indexing throw, and the catch rejects the
            ' string. Enum.Parse accepts member names or numbers and throws on anything else.
            s2 = parts(2).Split("~")
            Type = CType([Enum].Parse(GetType(RTTType), s2(0)), RTTType)
            Cmd = CType([Enum].Parse(GetType(RTTCmd), s2(1)), RTTCmd)
            ' Commas become spaces before CheckifCatsValid, so "a,b" is checked as "a b".
            cat = s2(2).Replace(",", " ")
            If Not CheckifCatsValid(cat) Then
                Lg.Log("Invalid Startup String Found Cats invalid - will Ignore startup string --> " & s)
                Return ""
            End If

            'we got1 good
            Lg.LogFileOnly("Found a valid RG Startup String s=" & s)
            Return s
        Catch ex As Exception
            Lg.Log("Invalid Startup String Found will Ignore it --> " & s)
            Return ""
        End Try
    End Function


End Module
