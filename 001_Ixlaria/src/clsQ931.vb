' Decodes Q.931 call-control messages from raw byte buffers, reassembles segmented messages, and
' tracks each call under a key made of its call reference and PRI number. Add parses one message's
' header and information elements into the per-message fields. CallDataAdd then folds those fields
' into a c_CallInfo in c_CallRefs, posts an event to the batch, and moves an older call to
' c_CallRefsComplete when a new Setup or Restart reuses its key. Each message type is stored as
' one letter, so a call's history is a string that clsQ931Disposition matches against regexes
' built from message names. When the batch is saved, DBCallstoDT and DBSigtoDt fill the tables
' registered in the constructor, and clsFixQ931Dups later merges stored rows that share a CallRef
' and are still Unknown.
Option Compare Text
Option Explicit On
Option Strict On
Imports System.Data
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Net

Public Class clsQ931
    Implements StandardTasks
    ''' <summary>
    ''' Pairs of hex message type and display name, separated by "|". The position in this list
    ''' gives the letter code: 01 Alerting is A, 02 Call Proceeding is B, 07 Connect is C, 0F
    ''' Connect Ack is D, 05 Setup is F, 45 Disconnect is O, 4D Release is P, 5A Release Comp is Q,
    ''' 46 Restart is R, and so on up to Facility as Z.
    ''' </summary>
    Dim Q931Verbs As String = "01,Alerting|02,Call Proceeding|07,Connect|0F,Connect Ack|03,Progress|05,Setup|0D,Setup Ack|26,Resume|2E,Resume Ack|22,Resume Rej|25,Suspend|2D,Suspend Ack|21,Suspend Rej|20,User Info|45,Disconnect|4D,Release|5A,Release Comp|46,Restart|4E,Restart Ack|60,Segment|79,Congestion Control|7B,Information|6E,Notify|7D,Status|75,Status Enq|62,Facility"
    ''' <summary>
    ''' Call histories in letter code. For example, "FBCDOPQ" reads Setup, Call Proceeding, Connect,
    ''' Connect Ack, Disconnect, Release, Release Comp.
    ''' </summary>
    Dim c_Q931ValidCalls() As String = {"FBCDOPQ", "FBACDXXOPQ", "FBACDOPQ", "FBAOPQ", "FBECDOPQ", "FBEOPQ", "FBEXOPQ"}
    Const c_MsgTypeSetup As Integer = 5
    ''' <summary>
    ''' 70 is 0x46, the Restart entry in Q931Verbs.
    ''' </summary>
    Const c_MsgTypeRestart As Integer = 70
    ''' <summary>
    ''' Holds the fragments of Segment messages until the last one arrives.
    ''' </summary>
    Dim c_Segmenter As New clsSegment
    Dim c_FixQ931Dups As clsFixQ931Dups
    Dim c_Q931Disposition As clsQ931Disposition
    ''' <summary>
    ''' Maps a formatted call reference such as "00:2A" to the mm:ss text first used for it in
    ''' GetCRef on RG devices. Entries leave only when DBCallstoDT sees an Answered or Abandoned
    ''' disposition, and Clear leaves this table intact.
    ''' </summary>
    Dim c_CallRefHT As New Hashtable
    Dim c_Batch As clsBatch
    Dim c_LastDay As DateTime = #1/1/1980#
    ''' <summary>
    ''' The verb lists must be filled before clsQ931Disposition is built, because its SetDisposition
    ''' turns message names into letters through TypetoCode. H8K devices store calls in Q931Calls
    ''' and all other devices in AuxQ931Calls. Q931Sig also gets an extra step that seeds the
    ''' database table.
    ''' </summary>
    Sub New(ByVal Batch As clsBatch)
        Dim Verbs() As String
        Dim Verb As String
        Dim CodePair() As String
        c_Batch = Batch
        Verbs = Split(Q931Verbs, "|")
        For Each Verb In Verbs
            CodePair = Split(Verb, ",")
            ' HextoLong turns the hex text of the pair into the message type number, so "0F" is
            ' stored as 15, in the same position as its name.
            c_Q931Codes.Add(CInt(HextoLong(CodePair(0))))
            c_Q931Messages.Add(CodePair(1))
        Next
        c_Q931Disposition = New clsQ931Disposition(Me)
        c_FixQ931Dups = New clsFixQ931Dups(Me)
        If c_Batch.bt_CurrentDeviceType = DevType.H8K Then
            c_Batch.AddBatchData(dbTable.Q931Calls, AddressOf DBCallstoDT, "", True, True, True, False, "Index,IPNumA,IPNumB|Start|Asc")
        Else
            c_Batch.AddBatchData(dbTable.AuxQ931Calls, AddressOf DBCallstoDT, "", True, True, True, True, "Index,IPNumA,IPNumB|Start|Asc")
        End If
        c_Batch.AddBatchData(dbTable.Q931Sig, AddressOf DBSigtoDt, "", True, True, True, True, "Index|Code|Asc")
        c_Batch.AddExtraBatchData(dbTable.Q931Sig, AddressOf UpdateQSIGDB)
    End Sub

    ''' <summary>
    ''' Both call tables share one column layout. The second list differs only in that AuxQ931Calls
    ''' also names Disposition and Device. Any other table type falls through and returns the
    ''' default False.
    ''' </summary>
    Public Shared Function InitTables(Type As dbTable) As Boolean

        If Type = dbTable.AuxQ931Calls Then
            Return DataTables.Add("AuxQ931Calls", "Index,A|CallRef,S,128|Start,D|Duration,S,16|Files,S,64|Disposition,S,16|" +
                                  "Cause,I|Signature,S,128|Messages,S,256|Channel,S,16|DNA,S,32|DNB,S,32|IPA,S,64|IPB,S,64|" +
                                  "IPNumA,I|IPNumB,I|Device,S,24", "Index|Start|CallRef|DNA|DNB|Disposition|Device", "Start", Agging.Normal, True)

        ElseIf Type = dbTable.Q931Calls Then
            Return DataTables.Add("Q931Calls", "Index,A|CallRef,S,128|Start,D|Duration,S,16|Files,S,64|Disposition,S,16|" +
                                  "Cause,I|Signature,S,128|Messages,S,256|Channel,S,16|DNA,S,32|DNB,S,32|IPA,S,64|IPB,S,64|" +
                                  "IPNumA,I|IPNumB,I|Device,S,24", "Index|Start|CallRef|DNA|DNB", "Start", Agging.Normal, True)

        ElseIf Type = dbTable.Q931Sig Then
            Return DataTables.Add("Q931Sig", "Index,A|Message,S,32|Code,S,1", "Index", "", Agging.SignalTable, True)
        End If
    End Function
    ''' <summary>
    ''' Empties live and completed calls between batches but keeps c_CallRefHT, so RG call
    ''' references keep their first time. A large c_CallRefHT is only logged.
    ''' </summary>
    Public Sub Clear() Implements StandardTasks.Clear
        c_CallRefs.Clear()
        c_CallRefsComplete.Clear()
        If c_CallRefHT.Count > 1000 Then
            Log("Error -- Q931 c_CallRefHT count too high " & CStr(c_CallRefHT.Count))
        End If
    End Sub
    Public Sub ReadFilesComplete() Implements StandardTasks.ReadFilesComplete
        c_LastDay = GetDay(c_Batch.bt_Files.FirstFile.FileDatefromName)
    End Sub
    Public Sub Close() Implements StandardTasks.Close
    End Sub
    Public Function Name() As String Implements StandardTasks.Name
        Return "Q931"
    End Function
    ''' <summary>
    ''' Per-message scratch fields. Add resets them at the start of each message, and CallDataAdd
    ''' reads them once parsing ends.
    ''' </summary>
    Dim c_Calling As String
    Dim c_Called As String
    Dim c_Channel As Integer
    Dim c_IPA, c_IPB As IPEndPoint
    Dim c_Cause As Integer
    Dim c_CallRef As Integer
    Dim c_MsgType As Integer
    Dim c_NumSec As Integer
    Dim c_Usec As Integer
    Dim c_FileID As String
    Dim c_PriNumber As Integer
    Dim c_MsgDirection As MessageDirection
    ''' <summary>
    ''' Accumulated state of one call. Codes is its letter history, FileIDs is a comma-terminated
    ''' list, and Channel 99 means not yet known. Because this is a structure, a value read from
    ''' c_CallRefs is a copy and must be stored back after changes.
    ''' </summary>
    Structure c_CallInfo
        Friend CallRef As Integer
        Friend Codes As String
        Friend StartSec As Integer
        Friend Usec As Integer
        Friend LastSec As Integer
        Friend Channel As Integer
        Friend PriNumber As Integer
        Friend Direction As MessageDirection
        Friend Cause As Integer
        Friend DN_A As String
        Friend DN_B As String
        Friend IPA As IPEndPoint
        Friend IPB As IPEndPoint
        Friend FileIDs As String
        Friend Device As String
    End Structure

    Dim c_Q931Codes As New List(Of Integer)
    Dim c_Q931Messages As New List(Of String)
    ''' <summary>
    ''' Calls pushed out of c_CallRefs when their key was reused by a new Setup or Restart.
    ''' </summary>
    Dim c_CallRefsComplete As New List(Of c_CallInfo)
    ''' <summary>
    ''' Live calls keyed by "CallRef:PriNumber", for example "42:1".
    ''' </summary>
    Dim c_CallRefs As New Hashtable
    ''' <summary>
    ''' Expects the message at Start: a discriminator byte, a call-reference length, the reference
    ''' bytes, the message type, then information elements. Returns the message name, or "Unknown"
    ''' when decoding fails, in which case nothing is recorded.
    ''' </summary>
    Public Function Add(ByVal StartAr() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal NumSec As Integer,
                           ByVal Usec As Integer, ByVal FileID As String, ByVal PriNumber As Integer, ByVal MsgDirection As MessageDirection,
                           ByVal IPA As IPEndPoint, ByVal IPB As IPEndPoint) As String
        Dim ar() As Byte = StartAr
        Dim i As Integer = Start
        Static TestCount As Integer = 0
        c_Channel = 99
        c_Calling = ""
        c_Called = ""
        c_Cause = 0
        c_CallRef = -1
        c_NumSec = NumSec
        c_Usec = Usec
        c_FileID = FileID
        c_PriNumber = PriNumber
        c_MsgDirection = MsgDirection
        c_IPA = IPA
        c_IPB = IPB
        Try

            ' With no direction given, the flag bit 0x80 of the first call-reference byte decides:
            ' clear gives Send, set gives Recv.
            If c_MsgDirection = MessageDirection.Unknown Then
                If (ar(Start + 2) And &H80) = 0 Then
                    c_MsgDirection = MessageDirection.Send
                Else
                    c_MsgDirection = MessageDirection.Recv
                End If
            End If

            If ar(i + 1) = 2 Then
                ' The mask drops the flag bit. If NtoHs returns 0x802A, the reference becomes
                ' 0x002A, which is 42.
                c_CallRef = NtoHs(ar, i + 2) And &H7FFF
                i = i + 4
            ElseIf ar(i + 1) = 1 Then
                c_CallRef = ar(i + 2) And &H7F
                i = i + 3
            Else
                ' Any other length is logged, recorded as reference 0, and skipped by its stated
                ' length.
                Log("Call Reference Does not have a length of 1 or 2 msg=" & DumpAr(ar, i, 20, True))
                c_CallRef = 0
                i = i + 2 + ar(i + 1)
            End If
            c_MsgType = CInt(ar(i))
            i = i + 1
            ' 0x60 is Segment. Length-5 removes the discriminator, length byte, two reference
            ' bytes and type byte. When the last fragment arrives, ar, Length and c_MsgType are
            ' replaced by the reassembled body, and i and Start restart at 0. Earlier fragments
            ' return "Segment" without touching call data.
            If c_MsgType = &H60 Then
                If c_Segmenter.CheckDone(ar, i, Length - 5, c_CallRef) Then
                    ar = c_Segmenter.GetMsg(Length, c_MsgType)
                    i = 0
                    Start = 0
                Else
                    Return TypetoStr(c_MsgType)
                End If
            End If

            ' Walks the information elements. Most are an id, a length byte and content, so i
            ' advances by 2 plus the length. If exactly 4 bytes remain and the next length byte is
            ' over 2, the rest is treated as trailing data. For example, 4 bytes left with length
            ' 9 ends the loop.
            While i < Length + Start
                Dim r As Integer = (Start + Length) - i
                Dim IELen As Integer
                If r = 4 Then
                    IELen = ar(i + 1)
                    If IELen > 2 Then Exit While
                End If
                Select Case ar(i)
                    Case &H4
                        i = i + 2 + ar(i + 1)
                    Case &H8  'Cause
                        ' Reads the two cause bytes; CallDataAdd keeps only the low 7 bits. For
                        ' example, bytes 0x80 0x90 give 0x8090, stored as 16.
                        c_Cause = NtoHs(ar, i + 2)
                        i = i + 2 + ar(i + 1)
                    ' Only the 3-byte form sets the channel, from the low 7 bits of the third
                    ' content byte; 0xA1 0x83 0x97 gives 23. Lengths 1 and 2 leave it at 99.
                    Case &H18   'Channel
                        Dim l As Integer = ar(i + 1)
                        If l = 3 Then
                            c_Channel = ar(i + 4) And &H7F
                        End If
                        If l = 1 Then
                            l = l
                        End If
                        If l = 2 Then
                            l = l
                        End If
                        i = i + 2 + ar(i + 1)
                    Case &H70 'Called number
                        ' One type/plan octet is skipped, so c-1 digits are read and i ends at the
                        ' next element. A digit other than 0-9 or # abandons the whole message
                        ' with "Unknown".
                        Dim c As Integer = ar(i + 1)
                        i = i + 3
                        Dim C1 As Char
                        While c > 1
                            C1 = Chr(ar(i))
                            If (C1 >= "0"c And C1 <= "9"c) Or C1 = "#"c Then
                                c_Called &= CStr(C1)
                            Else
                                Log("Warning -- Q931 -- Invalid Called Number Digit 0x" & Hex(Asc(C1)) &
                                    " MMessage Start=" & CStr(ToDate(NumSec)) & " Usec=" & Usec)
                                Return "Unknown"
                            End If
                            i = i + 1
                            c = c - 1
                        End While
                    Case &H6C 'Calling number
                        ' Two leading octets are skipped here, so only c-2 digits are read. i
                        ' still ends at i+2+c.
                        Dim c As Integer = ar(i + 1)
                        i = i + 4
                        Dim C1 As Char
                        While c > 2
                            C1 = Chr(ar(i))
                            If (C1 >= "0"c And C1 <= "9"c) Or C1 = "#"c Then
                                c_Calling &= CStr(C1)
                            Else
                                Log("Warning -- Q931 -- Invalid Calling Number Digit 0x" & Hex(Asc(C1)) &
                                    " Message Start=" & CStr(ToDate(NumSec)) & " Usec=" & Usec)
                                Return "Unknown"
                            End If
                            i = i + 1
                            c = c - 1
                        End While
                    Case &HA1
                        ' 0xA1 is a single-octet element with no length byte.
                        i = i + 1 'Skip
                    Case &H1E, &H74, &H14, &H1C, &HC
                        i = i + 2 + ar(i + 1)
                    Case &H4C, &H94, &H27, &H7C, &H7D, &H95, &H20, &H4D
                        i = i + 2 + ar(i + 1)
                    Case &H29, &HF, &H76, &H9E, &H79 _
                        , &H7E, &H96, &H6D, &H73, &HDF _
                        , &HE1, &HE6, &HEE, &HFC
                        i = i + 2 + ar(i + 1)
                    ' An unknown id with exactly 4 bytes left counts as check data. Otherwise the
                    ' message is logged. Either way the loop stops, and the fields parsed so far
                    ' are still recorded.
                    Case Else
                        If r = 4 Then
                            lg.LogDebug("Info -- Q931 -- Data contains check sum?? " & DumpAr(ar, i, 4, True))
                            Exit While
                        End If
                        Log("Warning -- Q931 -- Cannot Decode Msgtype=" & TypetoStr(c_MsgType) & " with Information Element=" & ar(i) _
                                           & " message start=" & CStr(ToDate(NumSec)) & " Usec=" & Usec _
                                           & " CallRef=" & c_CallRef & " Message=" & DumpAr(ar, Start, Length, True))

                        Exit While
                End Select
            End While
            CallDataAdd()
            Add = TypetoStr(c_MsgType)
        Catch ex As Exception
            Log("Could not decode Q.931 Date=" & CStr(ToDate(NumSec)) & " Usec=" & Usec _
                & " Message=" & DumpAr(ar, Start, Length, True))
            Return "Unknown"
        End Try
    End Function
    ''' <summary>
    ''' Chooses the table the same way the constructor does, so duplicates are fixed where the calls
    ''' were stored.
    ''' </summary>
    Friend Function FixQ931Dups(db As DataBase, Day As DateTime) As Integer
        If c_Batch.bt_CurrentDeviceType = DevType.H8K Then
            Return c_FixQ931Dups.FixDups(db, dbTable.Q931Calls.ToString, Day)
        Else
            Return c_FixQ931Dups.FixDups(db, dbTable.AuxQ931Calls.ToString, Day)
        End If
    End Function

    ''' <summary>
    ''' Merges the current message into the call under "CallRef:PriNumber". A missing key unboxes to
    ''' a default structure whose Codes is Nothing, which VB compares equal to "". Most fields keep
    ''' their first non-empty value, while LastSec and Codes grow with every message.
    ''' </summary>
    Private Sub CallDataAdd()
        Dim Type As Char
        Dim d_CallInfo As c_CallInfo
        Dim FileIDint As Integer
        Type = TypetoCode(c_MsgType)

        d_CallInfo = CType(c_CallRefs(CStr(c_CallRef) + ":" + CStr(c_PriNumber)), c_CallInfo)
        If d_CallInfo.Codes = "" Then
            'First Time
            d_CallInfo.Channel = 99
        End If
        'Move Setup only call refs out of memory
        If ((c_MsgType = c_MsgTypeSetup) Or (c_MsgType = c_MsgTypeRestart)) Then
            ' A new Setup on a key whose history is more than repeated Setups starts a new call.
            ' For example, "FBCDOPQ" followed by a Setup is archived, while "FF" keeps collecting.
            ' For Restart the comparison letter is R instead.
            If (d_CallInfo.Codes <> "" AndAlso SetupsOnly(d_CallInfo.Codes, Type) = False) Then
                c_CallRefsComplete.Add(d_CallInfo)
                d_CallInfo.Codes = ""
                d_CallInfo.DN_A = ""
                d_CallInfo.DN_B = ""
                d_CallInfo.Channel = 99
                d_CallInfo.Cause = 0
                d_CallInfo.PriNumber = 99
                d_CallInfo.LastSec = 0
                d_CallInfo.StartSec = 0
                d_CallInfo.Usec = 0
                d_CallInfo.FileIDs = ""
                d_CallInfo.IPA = IPNullEP
                d_CallInfo.IPB = IPNullEP
                d_CallInfo.Direction = MessageDirection.Unknown
                d_CallInfo.Device = ""
            End If
        End If
        ' Codes stops growing at 120 letters; later messages still update the times and files.
        If d_CallInfo.Codes = "" OrElse d_CallInfo.Codes.Length < 120 Then
            d_CallInfo.Codes = d_CallInfo.Codes & Type

        End If
        d_CallInfo.CallRef = c_CallRef
        d_CallInfo.PriNumber = c_PriNumber
        ' Direction, numbers, IPs and channel are taken from the first message that carries them
        ' and never overwritten.
        If d_CallInfo.Direction = MessageDirection.Unknown Then
            d_CallInfo.Direction = c_MsgDirection
        End If


        If d_CallInfo.DN_A = "" Then
            d_CallInfo.DN_A = TruncateStr(c_Calling, 32, "..")
        End If
        If d_CallInfo.DN_B = "" Then
            d_CallInfo.DN_B = TruncateStr(c_Called, 32, "..")
        End If
        If d_CallInfo.IPA Is Nothing OrElse d_CallInfo.IPA.Equals(IPNullEP) Then
            d_CallInfo.IPA = c_IPA
        End If
        If d_CallInfo.IPB Is Nothing OrElse d_CallInfo.IPB.Equals(IPNullEP) Then
            d_CallInfo.IPB = c_IPB
        End If

        If d_CallInfo.Channel = 99 Then
            d_CallInfo.Channel = c_Channel
        End If
        ' Connect clears the cause, so the next cause is taken from this message. After that, a
        ' cause stays fixed at its first non-zero value.
        If Type = "C" Then
            d_CallInfo.Cause = 0
        End If
        If d_CallInfo.Cause = 0 Then
            d_CallInfo.Cause = c_Cause And &H7F
        End If
        ' StartSec and Usec mark the first message of the call; LastSec is the latest, for the
        ' duration.
        If d_CallInfo.StartSec = 0 Then
            d_CallInfo.StartSec = c_NumSec
        End If
        d_CallInfo.LastSec = c_NumSec
        If d_CallInfo.Usec = 0 Then
            d_CallInfo.Usec = c_Usec
        End If

        ' A new call has Nothing here. Otherwise, wrapping both sides in commas avoids partial
        ' matches: searching ",7," in ",3,7," finds file 7 but not file 17. Appending stops at 64
        ' characters.
        If d_CallInfo.FileIDs Is Nothing Then
            d_CallInfo.FileIDs = c_FileID & ","
        Else
            If (InStr("," & d_CallInfo.FileIDs, "," & c_FileID & ",") <= 0) AndAlso (d_CallInfo.FileIDs.Length < 64) Then
                d_CallInfo.FileIDs = d_CallInfo.FileIDs & c_FileID & ","
            End If
        End If
        If d_CallInfo.Device = "" Then
            d_CallInfo.Device = c_Batch.bt_Files.CurrentFile.DeviceName
        End If

        ' Stores the modified copy back, since the structure was unboxed.
        c_CallRefs(CStr(c_CallRef) + ":" + CStr(c_PriNumber)) = d_CallInfo
        FileIDint = CInt(Val(c_FileID))
        ' The reference is split into its high byte and low byte, joined by a colon.
        Dim cref_q931_str As String = "q931.call_ref == " & Hex2(d_CallInfo.CallRef \ 256) & ":" & Hex2(d_CallInfo.CallRef Mod 256)

        ' The event carries the call's first time but this message's direction and name. The
        ' channel is shown as PRI.channel, such as "1.23".
        c_Batch.bt_Events.Add(d_CallInfo.StartSec, d_CallInfo.Usec, FileIDint, EventType.Q931, c_MsgDirection,
                              TypetoStr(c_MsgType), d_CallInfo.DN_A, d_CallInfo.DN_B, cref_q931_str,
                              CStr(d_CallInfo.PriNumber) & "." & Format(d_CallInfo.Channel, "00"), "")
    End Sub
    Public Function GetDirection(ByVal MessageDirection As MessageDirection) As String
        If MessageDirection = MessageDirection.Recv Then
            Return "R"
        ElseIf MessageDirection = MessageDirection.Send Then
            Return "S"
        Else
            Return "U"
        End If
    End Function
    ''' <summary>
    ''' True only for a non-empty string made entirely of SetupChar: "FF" with F is True, "FB" is
    ''' False, and "" is False.
    ''' </summary>
    Public Function SetupsOnly(ByVal Codes As String, ByVal SetupChar As Char) As Boolean
        Dim C As Char
        For Each C In Codes
            If (C <> SetupChar) Then Return False
        Next
        If Codes.Length >= 1 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Writes one row per live call and one per completed call, in the column order of InitTables.
    ''' IPNumA and IPNumB are written as 0, and IPA and IPB must be set. The CallRef cell combines
    ''' GetCRef with PRI and channel, such as "00:2A-12:34-1.23".
    ''' </summary>
    Sub DBCallstoDT(ByVal DT As DataTable)
        Dim i As Integer = 0
        Dim CallRef As String
        Dim Ci As c_CallInfo
        Dim Duration As String
        Dim Start As String
        Dim Channel As String
        Dim Signature As String
        Dim Disposition As String
        Dim Files As String
        Dim Messages As String
        Dim c_CRs As c_CallInfo
        For Each CallRef In c_CallRefs.Keys
            c_CRs = CType(c_CallRefs(CallRef), c_CallInfo)
            If DisplayCall(c_CRs.Codes) Then
                Start = Format(ToDate(c_CRs.StartSec), "G")
                CallRef = GetCRef(c_CRs.CallRef, c_CRs.StartSec)
                Duration = modGeneral.Duration(c_CRs.StartSec, c_CRs.LastSec, c_Batch, "cref=" & CallRef)
                Messages = TruncateStr(CodestoStr(c_CRs.Codes), 256, "...")
                Signature = TruncateStr(c_CRs.Codes, 128, "...")
                Channel = Format(c_CRs.PriNumber, "00") & ":" & Format(c_CRs.Channel, "00") & GetDirection(c_CRs.Direction)
                Files = TruncateStr(RemoveLast(c_CRs.FileIDs), 64, "...")
                Disposition = c_Q931Disposition.GetDisposition(Signature)
                ' A finished call frees its reference in c_CallRefHT, so a later call reusing it
                ' gets a new time. The text before "-" is the "hh:hh" key.
                If (Disposition.Equals("Abandoned") = True) Or (Disposition.Equals("Answered") = True) Then
                    Dim RemoveCRef As String = CallRef.Split("-"c)(0)
                    c_CallRefHT.Remove(RemoveCRef)
                End If
                DT.Rows.Add(New Object() {0, CallRef & "-" & CStr(c_CRs.PriNumber) & "." & Format(c_CRs.Channel, "00"), Start, Duration, Files, Disposition,
                            c_CRs.Cause, Signature, Messages, Channel,
                            c_CRs.DN_A, c_CRs.DN_B, c_CRs.IPA.Address.ToString, c_CRs.IPB.Address.ToString, 0, 0, c_CRs.Device})
                i = i + 1
            End If
        Next

        For Each Ci In c_CallRefsComplete
            If DisplayCall(Ci.Codes) Then
                Start = Format(ToDate(Ci.StartSec), "G")
                CallRef = GetCRef(Ci.CallRef, Ci.StartSec)
                Duration = modGeneral.Duration(Ci.StartSec, Ci.LastSec, c_Batch, "cref2=" & CallRef)
                Messages = TruncateStr(CodestoStr(Ci.Codes), 256, "...")
                Signature = TruncateStr(Ci.Codes, 128, "...")
                Channel = Format(Ci.PriNumber, "00") & ":" & Format(Ci.Channel, "00") & GetDirection(Ci.Direction)
                Files = TruncateStr(RemoveLast(Ci.FileIDs), 64, "...")
                Disposition = c_Q931Disposition.GetDisposition(Signature)
                If (Disposition.Equals("Abandoned") = True) Or (Disposition.Equals("Answered") = True) Then
                    Dim RemoveCRef As String = CallRef.Split("-"c)(0)
                    c_CallRefHT.Remove(RemoveCRef)
                End If
                DT.Rows.Add(New Object() {0, CallRef & "-" & CStr(Ci.PriNumber) & "." & Format(Ci.Channel, "00"), Start, Duration, Files, Disposition,
                            Ci.Cause, Signature, Messages, Channel, Ci.DN_A, Ci.DN_B, Ci.IPA.Address.ToString, Ci.IPB.Address.ToString, 0, 0, Ci.Device})
                i = i + 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds "hh:hh-mm:ss" from the reference bytes and the start minute and second. On RG devices
    ''' the first time stored for a reference is reused, so rows of one call split across batches
    ''' get the same CallRef and can be joined by clsFixQ931Dups.
    ''' </summary>
    Function GetCRef(ByVal CallRef As Integer, ByVal StartSec As Integer) As String
        Dim c_Ref As String = Hex2(CallRef \ 256) & ":" & Hex2(CallRef Mod 256)
        Dim c_Time As String = Format(ToDate(StartSec), "mm:ss")

        If (c_Batch.bt_CurrentDeviceType = DevType.RG) Then
            If (c_CallRefHT.ContainsKey(c_Ref)) Then
                c_Time = c_CallRefHT.Item(c_Ref).ToString
            Else
                c_CallRefHT.Add(c_Ref, c_Time)
            End If
            Return c_Ref & "-" & c_Time
        Else
            Return c_Ref & "-" & c_Time
        End If
    End Function
    ''' <summary>
    ''' One row per known message, with its name and letter, for example "Setup" and "F".
    ''' </summary>
    Sub DBSigtoDt(ByVal DT As DataTable)
        Dim ictr As Integer = 0
        Dim I As Integer
        For I = 0 To c_Q931Codes.Count - 1
            DT.Rows.Add(New Object() {0, CStr(c_Q931Messages(I)).Trim, TypetoCode(c_Q931Codes(I)).ToString})
        Next
    End Sub

    ''' <summary>
    ''' Seeds the signature table only when the database copy is empty, so existing rows are never
    ''' rewritten.
    ''' </summary>
    Friend Sub UpdateQSIGDB(DT As DataTable, DB As modDataBase.DataBase)
        Dim dbdt = DB.DBtoDT(DT.TableName)
        If dbdt.Rows.Count <> 0 Then Return
        DB.DTtoDB(DT)
    End Sub


    ''' <summary>
    ''' Writes every call as one comma-separated line. The file list is quoted with an "f=" prefix,
    ''' so its own commas stay inside one column.
    ''' </summary>
    Public Sub SaveCallData(ByVal FileName As String)

        Dim Results As New StringBuilder
        Dim CallRef As String
        Dim Ci As c_CallInfo
        Dim Duration As String
        Dim Start As String
        Dim Channel As String
        Dim FileIDs As String
        Dim c_CRs As c_CallInfo
        Results.AppendLine("Date,Usec,File IDs,Call Ref,Channel,Codes,Duration,Calling,Called,Messaages")
        For Each CallRef In c_CallRefs.Keys
            c_CRs = CType(c_CallRefs(CallRef), c_CallInfo)
            Start = Format(ToDate(c_CRs.StartSec), "G")
            FileIDs = """" + "f=" & RemoveLast(c_CRs.FileIDs) + """"
            Duration = modGeneral.Duration(c_CRs.StartSec, c_CRs.LastSec, c_Batch, "callref=" & CallRef)
            CallRef = "q931.call_ref == " & Hex2(c_CRs.CallRef \ 256) & ":" & Hex2(c_CRs.CallRef Mod 256)
            Channel = Format(c_CRs.PriNumber, "00") & ":" & Format(c_CRs.Channel, "00") & GetDirection(c_CRs.Direction)
            Results.AppendLine(Start & "," & c_CRs.Usec & "," & FileIDs & "," & CallRef & "," & Channel & "," & c_CRs.Codes & "," & Duration & "," & c_CRs.DN_A & "," & c_CRs.DN_B & "," & CodestoStr(c_CRs.Codes) & "")
        Next
        For Each Ci In c_CallRefsComplete
            Start = Format(ToDate(Ci.StartSec), "G")
            FileIDs = """" + "f=" & RemoveLast(Ci.FileIDs) + """"
            CallRef = "q931.call_ref == " & Hex2(Ci.CallRef \ 256) & ":" & Hex2(Ci.CallRef Mod 256)
            Duration = modGeneral.Duration(Ci.StartSec, Ci.LastSec, c_Batch, CallRef)
            Channel = Format(Ci.PriNumber, "00") & ":" & Format(Ci.Channel, "00") & GetDirection(Ci.Direction)
            Results.AppendLine(Start & "," & Ci.Usec & "," & FileIDs & "," & CallRef & "," & Channel & "," & Ci.Codes & "," & Duration _
                                          & "," & Ci.DN_A & "," & Ci.DN_B & "," & CodestoStr(Ci.Codes) & "")
        Next

        WriteExcelFile(FileName, Results.ToString)
    End Sub


    ''' <summary>
    ''' Maps a letter back to its name: 'A' gives Alerting, and '-' falls below 'A' and gives
    ''' "Unknown".
    ''' </summary>
    Private Function CodetoStr(ByVal code As Char) As String
        Dim Index As Integer = Asc(code) - Asc("A")
        If (Index < 0) Or (Index > 26) Then
            Return "Unknown"
        Else
            Return CStr(c_Q931Messages(Index))
        End If
    End Function

    ''' <summary>
    ''' Expands a history, so "FBC" becomes "Setup,Call Proceeding,Connect".
    ''' </summary>
    Private Function CodestoStr(ByVal Codes As String) As String
        Dim Result As String = ""
        Dim c As Char
        For Each c In Codes.ToCharArray
            Result &= CodetoStr(c) & ","
        Next
        Return RemoveLast(Result)
    End Function


    ''' <summary>
    ''' Turns a message type into its letter through its list position: type 5 is at index 5 and
    ''' gives 'F'. Unlisted types give '-'.
    ''' </summary>
    Private Function TypetoCode(ByVal MsgType As Integer) As Char
        Dim Index As Integer = c_Q931Codes.IndexOf(MsgType)
        If (Index < 0) Or (Index > 26) Then
            Return "-"c
        Else
            Return Chr(Asc("A") + Index)
        End If
    End Function
    ''' <summary>
    ''' Same mapping by message name. SetDisposition uses it to build patterns.
    ''' </summary>
    Function TypetoCode(ByVal Message As String) As Char
        Dim Index As Integer = c_Q931Messages.IndexOf(Message)
        If (Index < 0) Or (Index > 26) Then
            Return "-"c
        Else
            Return Chr(Asc("A") + Index)
        End If
    End Function
    Private Function TypetoStr(ByVal MsgType As Integer) As String
        Dim Index As Integer = c_Q931Codes.IndexOf(MsgType)
        If (Index < 0) Or (Index > 26) Then
            Return "Unknown"
        Else
            Return CStr(c_Q931Messages(Index))
        End If
    End Function

    ''' <summary>
    ''' Accepts every call, so both table writers emit every call.
    ''' </summary>
    Private Function DisplayCall(ByVal Codes As String) As Boolean
        Return True
    End Function
    Friend Function GetDisposition(ByVal Codes As String) As String
        Return c_Q931Disposition.GetDisposition(Codes)
    End Function


    ''' <summary>
    ''' One shared buffer collects the bodies of consecutive Segment messages. A fragment with a
    ''' different call reference is logged, yet still appended.
    ''' </summary>
    Public Class clsSegment
        Dim c_Msg(2100) As Byte
        Dim c_MsgType As Integer
        Dim c_LastSegNum As Integer = -1
        Dim c_Length As Integer = 0
        Dim c_CallRef As Integer = -1
        ''' <summary>
        ''' The segment element at Start holds its length, a remaining-fragment count in the low 7
        ''' bits and the original message type. Only the bytes after the element are copied, at
        ''' offset c_Length. A count of 0 means the message is complete; for example, three
        ''' fragments carry 2, 1 and 0.
        ''' </summary>
        Public Function CheckDone(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal CallRef As Integer) As Boolean
            Try
                If c_CallRef = -1 Then
                    c_CallRef = CallRef
                ElseIf c_CallRef <> CallRef Then
                    Log("Invalid Segmentation -- Bad Call Ref msg=" & DumpAr(ar, Start, Length, True))
                End If
                Dim MsgLen As Integer
                Dim i As Integer = Start
                Dim LastSeg As Integer = ar(i + 2) And &H7F
                c_MsgType = ar(i + 3)
                i = i + 2 + ar(i + 1)
                MsgLen = Length - (i - Start)
                If MsgLen = 245 And CallRef = 325 Then
                    MsgLen = MsgLen
                End If
                Array.Copy(ar, i, c_Msg, c_Length, MsgLen)
                c_Length = c_Length + MsgLen
                If LastSeg = 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Log("CheckDone", ex, "msg=" & DumpAr(ar, Start, Length, True))
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Returns the buffer itself, not a copy. Resetting c_Length makes the next Segment
        ''' overwrite it from the start, so the caller must finish parsing first.
        ''' </summary>
        Public Function GetMsg(ByRef Length As Integer, ByRef MsgType As Integer) As Byte()
            c_LastSegNum = -1
            c_CallRef = -1
            Length = c_Length
            MsgType = c_MsgType
            c_Length = 0
            Return c_Msg
        End Function

    End Class
    ''' <summary>
    ''' Classifies a letter history with ordered regex rules and caches each matched history in
    ''' FoundDispositions.
    ''' </summary>
    Public Class clsQ931Disposition
        Private Class Q931Disposition
            Friend Result As String
            Friend Pattern As String
            Friend Regexp As Regex
        End Class
        Dim Dispositions As New List(Of Q931Disposition)
        Dim FoundDispositions As New Hashtable
        Dim c_Parent As clsQ931
        Sub New(ByVal Parent As clsQ931)
            c_Parent = Parent
            SetupDisposition()
        End Sub

        ''' <summary>
        ''' Once the cache holds over 2000 entries, or when forced, writes each history with its
        ''' result and expanded names to a CSV file under AppPath, then empties the cache.
        ''' </summary>
        Public Sub CleanDumpDispositions(ByVal ForceCleanDump As Boolean)
            If (FoundDispositions.Count > 2000) Or (ForceCleanDump) Then
                Dim cf As New clsCSVLogger(AppPath & "/CallDisipostions.csv", "Disposition,Signature,Messages")
                Dim de As DictionaryEntry
                Dim h As IDictionaryEnumerator = FoundDispositions.GetEnumerator()
                Do While h.MoveNext
                    de = CType(h.Current, DictionaryEntry)
                    cf.WriteValuesQuoted(New String() {de.Value.ToString(), de.Key.ToString(), c_Parent.CodestoStr(de.Key.ToString())})

                Loop
                cf.Close()
                FoundDispositions.Clear()
            End If
        End Sub
        ''' <summary>
        ''' Answered is added first, so a history that matches both rules counts as Answered.
        ''' </summary>
        Private Sub SetupDisposition()
            If Dispositions.Count > 0 Then Exit Sub
            SetDisposition("Answered", "Setup,.*,Connect,.*,Release,Release Comp")
            SetDisposition("Abandoned", "Setup,.*,Release Comp")
        End Sub
        ''' <summary>
        ''' Expects at least one letter. Repeated letters collapse first: "FFBCCDOPQ" becomes
        ''' "FBCDOPQ". The rule patterns are unanchored, so "FBCDOPQ" matches Answered and "FBOPQ"
        ''' matches only Abandoned. A cache hit returns at once, and histories with no match return
        ''' "Unknown" without being cached.
        ''' </summary>
        Public Function GetDisposition(ByVal Codes As String) As String
            Dim r As Q931Disposition
            Dim I As Integer
            Dim StrB As New StringBuilder
            StrB.Append(Codes.Chars(0))
            Dim Num_Reduced As Integer = 0
            For I = 1 To Codes.Length - 1
                If (Codes.Chars(I - 1) = Codes.Chars(I)) Then
                    Num_Reduced = Num_Reduced + 1
                Else
                    StrB.Append(Codes.Chars(I))
                End If
            Next
            Codes = StrB.ToString

            For Each r In Dispositions
                With r
                    If .Regexp Is Nothing Then
                        Dim newCodes As String
                        newCodes = Codes.Replace(.Pattern, "")
                        If newCodes.Equals("") And .Result <> "" Then
                            Return .Result
                        ElseIf (newCodes.Length <> Codes.Length) Then
                            Codes = .Pattern & newCodes
                        End If
                    Else
                        If Codes.Length > 40 Then
                            Codes = Codes
                        End If
                        If FoundDispositions.Contains(Codes) Then
                            Return FoundDispositions(Codes).ToString
                        Else
                            If .Regexp.Match(Codes).Success Then
                                FoundDispositions.Add(Codes, .Result)
                                lg.LogDebug(.Result & " Codes=" & Codes)
                                Return .Result
                            End If
                        End If
                    End If
                End With
            Next
            Return "Unknown"
        End Function
        ''' <summary>
        ''' Tokens that start with a regex symbol are kept as they are, and names become letters.
        ''' "Setup,.*,Connect,.*,Release,Release Comp" becomes "F.*C.*PQ". A pattern that fails to
        ''' compile is logged and left out.
        ''' </summary>
        Private Sub SetDisposition(ByVal Result As String, ByVal Pattern As String)
            Dim Value As String
            Dim R As Q931Disposition
            Dim N As String
            Try
                Value = ""
                For Each N In Split(Pattern, ",")
                    If InStr("()|*.^$", N.Substring(0, 1)) > 0 Then
                        Value = Value & N
                    Else
                        Value = Value & c_Parent.TypetoCode(N)
                    End If
                Next
                R = New Q931Disposition
                R.Result = Result
                R.Pattern = Value
                R.Regexp = New Regex(Value)
                Dispositions.Add(R)
            Catch ex As Exception
                Log("SetDisposition", ex, "")
            End Try
        End Sub

    End Class
    Public Class clsFixQ931Dups
        Dim c_Parent As clsQ931
        Dim c_Deletes As New List(Of Integer)
        Sub New(ByVal Parent As clsQ931)
            c_Parent = Parent
        End Sub
        ''' <summary>
        ''' Loads the day's stored rows still marked Unknown, merges those with the same CallRef,
        ''' writes the changes back and deletes the absorbed rows. c_Deletes keeps growing across
        ''' calls, so the count taken before is used to return only this run's joins.
        ''' </summary>
        Friend Function FixDups(ByVal DB As DataBase, ByVal Table As String, ByVal CurrentDay As DateTime) As Integer
            Dim sql As String
            Dim DT As DataTable
            sql = FormSQL("Select * from %t% where %cDisposition = 'Unknown' and %eStart", New Object() {Table, CurrentDay})
            DT = DB.DBtoDT(sql, Table)
            Dim NumDeletes As Integer = c_Deletes.Count
            FixDupsinDT(DT)
            DB.DTtoDB(DT)
            If c_Deletes.Count <> 0 Then
                sql = FormSQL("Delete from %t% Where %cIndex %v", New Object() {Table, FormSQLINStr(c_Deletes)})
                Dim num = DB.Execute(sql, False)
            End If
            Return c_Deletes.Count - NumDeletes
        End Function
        ''' <summary>
        ''' Sorting by CallRef, then Start, puts rows of one call next to each other. row1 stays the
        ''' anchor while later rows share its CallRef; each one is merged in and queued for
        ''' deletion. For A, A, B, the second A joins the first and B becomes the next anchor.
        ''' Merging changes no sort key, so the view order holds.
        ''' </summary>
        Public Sub FixDupsinDT(ByVal dt As DataTable)
            Dim NumJoined As Integer = 0
            Dim ix As Integer
            Try
                If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                    Log("Found no Q.931 Duplicate Entries")
                    Return
                End If
                dt.DefaultView.Sort = "CallRef,Start"
                Dim row1 As DataRowView = dt.DefaultView(0)
                For ix = 0 To dt.Rows.Count - 2

                    Dim row2 As DataRowView = dt.DefaultView(ix + 1)
                    If row1.Item("CallRef").ToString() = row2.Item("CallRef").ToString() Then
                        Q931JoinRows(row1, row2)
                        c_Deletes.Add(CType(row2("Index"), Integer))
                        NumJoined = NumJoined + 1
                    Else
                        row1 = row2
                    End If
                Next
            Catch ex As Exception
                Log("clsQ931.FixDUps", ex, "")
            End Try
        End Sub
        ''' <summary>
        ''' Appends r2's signature, files and messages to r1 with the usual length caps, and
        ''' recomputes the disposition from the joined signature. The duration runs from r1's start
        ''' to r2's end, which is r2's Start in seconds plus its Duration converted back to seconds.
        ''' </summary>
        Private Sub Q931JoinRows(ByVal r1 As DataRowView, ByVal r2 As DataRowView)
            r1.Item("Signature") = TruncateStr(r1.Item("Signature").ToString() + r2.Item("Signature").ToString(), 128, "..")
            r1.Item("Disposition") = c_Parent.GetDisposition(r1.Item("Signature").ToString())
            r1.Item("Files") = TruncateStr(r1.Item("Files").ToString() + "," + r2.Item("Files").ToString(), 64, "..")
            r1.Item("Messages") = TruncateStr(r1.Item("Messages").ToString() + "," + r2.Item("Messages").ToString(), 256, "..")
            Dim StartSec As Integer = NumSeconds(CType(r2.Item("Start"), DateTime)) + DurationtoSec(r2.Item("Duration").ToString())
            r1.Item("Duration") = Duration(NumSeconds(CType(r1.Item("Start"), DateTime)), StartSec, c_Parent.c_Batch,
                                           "Q931JoinRows=" & c_Parent.c_CallRef)
        End Sub

        ''' <summary>
        ''' Joins the first eight columns of the row, each followed by "|".
        ''' </summary>
        Public Function Value(ByVal row As DataRowView) As String
            Dim r As String = ""
            Dim ictr As Integer = 0
            Do
                r = r & row(ictr).ToString & "|"
                ictr = ictr + 1
            Loop Until ictr > 7
            Return r
        End Function
    End Class
End Class
