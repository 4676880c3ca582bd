' Walks libpcap-format capture files record by record and routes each captured IP payload to a
' protocol handler. AnalyzeCaps takes each file from the batch and calls GuessMasterIP to put the
' device's own IPv4 address into c_8KIPAddrAr. AnalyzeCap then steps through the 16-byte record
' headers and hands each frame to ProcessCAPMessage. ProcessCAPMessage strips the IP and TCP or
' UDP headers and passes SIP text to the batch's SIP task, frames with a 4-byte lead-in to c_Q931
' and other text to c_MGCP, or, when a callback was given, every IPv4 payload to that callback.
' MergeAndSortCaps and MakeCapfromIDsDNs build new capture files from existing ones, and the
' nested clsCAPRead reads one file's records in order. Option Compare Text makes every = and <>
' string comparison here case-insensitive.
Option Compare Text

Imports System.Net

Public Class clsCAPReader
  Private c_Batch As clsBatch
  Private c_SIPTask As clsSIPTask
  Private c_SIP As clsSIPParse
  Private c_Q931 As clsQ931
  Private c_MGCP As clsMGCP
  ''' <summary>
  ''' Holds the result of the last GuessMasterIP call, which is passed back into it for the next
  ''' file; -1 before the first file.
  ''' </summary>
  Private c_8KorRGIPAddr As Long = -1
  ''' <summary>
  ''' Four bytes of the device address in network order, written by GuessMasterIP and SetIP and
  ''' compared by DetermineSend against a frame's source and destination addresses.
  ''' </summary>
  Private c_8KIPAddrAr(3) As Byte
  ''' <summary>
  ''' Three-byte address prefix that DeterminePRINumber and Determine4KSend match at the start of a
  ''' frame's source or destination address.
  ''' </summary>
  Private c_4KIPAddrAR() As Byte = {0, &H28, 0}
  ''' <summary>
  ''' Timestamp of the record being processed, with the DST shift already added to the seconds; set
  ''' at the start of every ProcessCAPMessage call.
  ''' </summary>
  Private c_Usec As Integer
  Private c_NumSec As Integer
  Private c_FileID As String
  Private c_CallBack As CAPCallBack

  ''' <summary>
  ''' Receives each IPv4 frame's TCP or UDP payload as an offset and length into the whole file
  ''' array, together with the record time and the source and destination endpoints.
  ''' </summary>
  Public Delegate Sub CAPCallBack(ByVal ar As Byte(), ByVal Start As Integer, ByVal Length As Integer, ByVal NumSec As Integer, ByVal USec As Integer, ByVal IPA As IPEndPoint, ByVal IPB As IPEndPoint)

  ''' <summary>
  ''' Only this constructor sets c_Batch and creates c_SIP, which AnalyzeCaps, GuessMasterIP and the
  ''' SIP paths of ProcessCAPMessage all use.
  ''' </summary>
  Public Sub New(ByVal Batch As clsBatch)
    c_Batch = Batch
    c_8KorRGIPAddr = -1
    c_SIP = New clsSIPParse(Batch)
  End Sub
  ''' <summary>
  ''' With a callback set, ProcessCAPMessage hands every IPv4 TCP or UDP payload to it and does no
  ''' protocol parsing of its own.
  ''' </summary>
  Public Sub New(ByVal CallBack As CAPCallBack)
    c_CallBack = CallBack
  End Sub
  Public Sub New()
  End Sub
  ''' <summary>
  ''' Analyzes one file from disk without the batch loop; a missing file is ignored, and the start
  ''' and end times found by AnalyzeCap are thrown away.
  ''' </summary>
  Public Sub ProcessCapFile(ByVal FileName As String)
    Dim Bytes As Byte()
    If IO.File.Exists(FileName) = False Then Exit Sub
    Bytes = IO.File.ReadAllBytes(FileName)

    AnalyzeCap(Bytes, Bytes.Length, 0, 0, 0, FileName)
  End Sub

  Public Sub Clear()

  End Sub

  ''' <summary>
  ''' Processes files until the list runs out, the batch is stopped (which returns 0), or more than
  ''' 100000 events build up, and returns how many files were analyzed. For each file it guesses the
  ''' device address, analyzes either the whole array or only the tail after StartSeq, and stores
  ''' the first and last frame times.
  ''' </summary>
  Public Function AnalyzeCaps(ByVal Files As clsFiles) As Integer
    Dim Counts As Integer()
    Dim SIPMsgByteCount As Integer = 0
    Dim FileOk As Integer = 0
    Dim Msg As String
    Dim StatusDisplay As clsStatusDisplay
    Dim StartTime As Integer, ByteLen As Integer, Duration As Double, EndTime As Integer
    Dim ar As Byte()
    Dim StartDT As Date, ProcessTime As Double
    Dim StartOffset As Integer

    If Files.Count = 0 Then Return 0
    StatusDisplay = New clsStatusDisplay(Files.Count)
    Dim ChkPtr As Long = 0
    Log("Start Analysis for " & Files.Count & " files in directory=" & Files.NextFile.FileDir)


    ' The handlers are fetched from the batch on every call, so ProcessCAPMessage always uses the
    ' batch's current objects.
    c_SIPTask = c_Batch.bt_SIPTask
    c_Q931 = c_Batch.bt_Q931
    c_MGCP = c_Batch.bt_MGCP

    Do
      If c_Batch.bt_StopBatch = True Then
        StatusDisplay.Finished("Complete")
        Return 0
      End If

      StartDT = Now
      ar = Files.GetNextFile()

      If ar Is Nothing Then Exit Do
      ' Arrays under 10 bytes cannot hold a capture and are skipped; a one-byte array marks an
      ' empty file, and AdjustIndex receives the count analyzed so far.
      If ar.Length < 10 Then
        If ar.Length = 1 Then Files.AdjustIndex(FileOk)   'if a file is empty
        Continue Do
      End If

      With Files.CurrentFile
        ' Must run before AnalyzeCap so that c_8KIPAddrAr holds this file's device address when
        ' DetermineSend checks direction.
        c_8KorRGIPAddr = GuessMasterIP(ar, .ExtFileName, c_Batch.bt_Files.CurrentFile.DeviceName, c_Batch.bt_CurrentDeviceType, c_8KorRGIPAddr)
        c_FileID = .FileNumberforDB.ToString

        StartOffset = CInt(Files.CurrentFile.StartSeq)
        If Files.CurrentFile.PartialFile = True Or StartOffset > 0 Then
          ' Example: a 5000-byte array with StartSeq 3000 gives ByteLen 2000, and analysis starts
          ' at offset 3000; a partial file then stores 5000 as its sequence number, and any other
          ' file stores -1.
          ByteLen = CInt(ar.Length - StartOffset)
          ChkPtr += ByteLen
          Log("Partial -- " & .PartialFile.ToString & " Read " & ar.Length & "-" & StartOffset & " = " & ByteLen & " File=" & .ExtFileName)
          If ByteLen > 1 Then
            ' AnalyzeCap returns a record count, and that count is what accumulates in
            ' SIPMsgByteCount.
            SIPMsgByteCount += AnalyzeCap(ar, .Length, StartTime, EndTime, StartOffset, .ExtFileName)

            If Files.CurrentFile.PartialFile = True Then
              .SetSeqNum(ar.Length)
            Else
              .SetSeqNum(-1)
            End If
          End If

        Else
          SIPMsgByteCount += AnalyzeCap(ar, .Length, StartTime, EndTime, 0, .ExtFileName)
          ChkPtr += ar.Length
          ByteLen = ar.Length
        End If

        ' StartTime and EndTime were filled ByRef by AnalyzeCap.
        .SetStartParms(StartTime, 0, 0)
        .SetEndParms(EndTime, 0, 0)

        FileOk += 1

        ProcessTime = (Now - StartDT).TotalSeconds
        c_Batch.bt_Site.UpdateFileData(c_Batch.bt_CurrentDeviceType, .FileDatefromName, .FileNameNoPath, FileOk, Files.Count, ProcessTime, ar.Length, "")
        Log("Processed File " & .FileNameNoPath & " with " & ByteLen & " bytes in " & Format(ProcessTime, "###0.00") & " seconds.")

        StatusDisplay.Intermediate("Proceesed file " & FileOk & " of " & Files.Count)
      End With
      ' Past 100000 events the remaining files are abandoned and the site's wait count is set to
      ' -1, so the batch completes with what it already has.
      If c_Batch.bt_Events.Count > 100000 Then
        c_Batch.bt_Files.AbortRemainingFiles()
        Log("Too many CAP events -- will force batch to complete early, count=" & c_Batch.bt_Events.Count())
        Sites.GetSite(c_Batch.bt_Site.SiteName).c_WaitCount = -1   'site of selected batch
        Exit Do
      End If
    Loop


    Counts = c_Batch.bt_Events.SIPCounts
    Duration = c_Batch.bt_Events.BatchDuration
    Try
      ' Counts is indexed by method as labelled here (2, 3, 5, 11 and 4); ips is INVITEs per
      ' second of batch duration.
      c_Batch.bt_BatchSIPStats = " INVITE=" & Counts(2) & " SUBSCRIBE=" & Counts(3) & " NOTIFY=" & Counts(5) & " REGISTER=" & Counts(11) &
        " OPTIONS=" & Counts(4) & " ips=" & Math.Round(Counts(2) / Duration, 4)
      c_Batch.bt_FinalStatusBatch.Rows.Add(0, Now, c_Batch.bt_StartDate, c_Batch.bt_CurrentDeviceType.ToString, Duration,
                                           (Now - c_Batch.bt_BatchProcessingStartTime).TotalSeconds,
                                             Math.Round(c_Batch.bt_Events.Count / Duration, 2), c_Batch.bt_BatchSIPStats, c_Batch.bt_Files.GetActiveFileIds)
    Catch ex As Exception
      Log("Error -- Trying to set BatchSIPStats invites=" & Counts(2) & " files sec=" & Duration & DumpBatch(c_Batch))
    End Try
    Msg = "Finished Processing CAPs -- Processed " & ChkPtr & " bytes in " & Format(Duration, "###0.00") & " seconds."
    Log(Msg)
    StatusDisplay.Finished(Msg)

    c_SIP.Clear()
    Return FileOk
  End Function
  ''' <summary>
  ''' Walks the records of one capture array from offset 24, or from StartOffset when resuming, and
  ''' returns the number of records passed to ProcessCAPMessage. It returns 0 if the array is too
  ''' short, any record is malformed, or an exception occurs. StartTime and EndTime are set ByRef
  ''' from the first and last record seconds plus the DST shift; an early return for a bad record
  ''' leaves EndTime unchanged.
  ''' </summary>
  Private Function AnalyzeCap(ByVal ar As Byte(), ByVal Length As Integer, ByRef StartTime As Integer, ByRef EndTime As Integer, ByVal StartOffset As Integer, ByVal FileName As String) As Integer

    Dim Index As Integer = 24

    Dim Octets As Long, Length1 As Long, PktCnt As Integer
    Dim TZOffset As Integer, dt As Date, StartChar As Byte

    Dim BytesRead As Long = 0
    PktCnt = 0
    Try
      ' 60 bytes covers the 24-byte global header, one 16-byte record header and a minimal frame;
      ' exactly 24 bytes is a header-only capture and returns without logging.
      If Length <= 60 Then   'minimal layers without data
        If Length <> 24 Then Log("Error -- CAP File is " & FileName & " is Corupt or not a CAP File len=" & Length)
        Return 0
      End If


      ' Seconds of the first record sit at byte 24. When that date falls in daylight saving time,
      ' 3600 is added here and to every record time.
      StartTime = ArtoHI(ar, Index)
      dt = ToDate(StartTime)
      TZOffset = CInt(IIf(dt.IsDaylightSavingTime = True, 3600, 0))
      StartTime += TZOffset

      ' StartChar is the high byte of the first record's seconds. If the byte at the same position
      ' relative to StartOffset differs, StartOffset is taken to be one byte past a record start
      ' and is moved back by one.
      StartChar = ar(Index + 3)
      If StartOffset > 24 Then  'adjust for partial CAP File
        If StartOffset <> 0 Then
          If ar(StartOffset + 3) = StartChar Then
            Log("Partial CAP Logic -- No Adjust for file=" & FileName & " Offset=" & StartOffset)
          Else  'need to adjust
            StartOffset -= 1
            Log("Partial CAP Logic -- Will Adjust Offset by -1 for file=" & FileName & " Offset=" & StartOffset)
          End If
          Index = StartOffset
        End If
      End If


      ' Each record is a 16-byte header (seconds, microseconds, captured length, original length)
      ' followed by the frame. Example: a record at 24 with 100 captured bytes sends offset 54 and
      ' length 86 to ProcessCAPMessage, skipping the header and the 14-byte Ethernet header; the
      ' next record then starts at 140.
      While Index + 1 < Length
        Octets = ArtoHl(ar, Index + 8)
        Length1 = ArtoHl(ar, Index + 12)
        ' Captured and original lengths must match, so one truncated frame rejects the whole
        ' array.
        If Octets <> Length1 Then
          Log("Warning -- Octets and Length not identical in frame " & PktCnt & " Octets=" & Octets & " Length=" & Length1 & " for Cap File " & FileName)
          Return 0
        End If
        If Length1 <= 15 Or Length1 > 15000 Then   '15 byte min layers without data
          Log("Warning -- Cap File " & FileName & " is Corupt or not a CAP File found bad packet len=" & Length1)
          Return 0
        End If

        PktCnt += 1
        BytesRead += Octets

        ProcessCAPMessage(ar, Index + 16 + 14, CInt(Octets - 14), TZOffset, FileName)    'write data for single CAP element, Index = location in AR
        Index += 16 + CInt(Octets)   'setup for next
      End While


      ' After the loop Index is just past the last record, so stepping back by its length plus 16
      ' lands on that record's seconds field.
      EndTime = ArtoHI(ar, Index - 16 - CInt(Length1)) + TZOffset   'take time of last frame -- probably last packet

      Return PktCnt

    Catch ex As Exception
      Log("AnalyzeCap", ex, "Start=" & CStr(Index) & " ar len=" & CStr(Length) & " file=" & FileName)
      Return 0
    End Try
  End Function
  ''' <summary>
  ''' Byte patterns searched for in payloads: the SIP version marker in ProcessCAPMessage, and the
  ''' CRCX verb at the start of a payload in GuessMasterIP.
  ''' </summary>
  Dim b_sip20 As Byte() = StrToByte("SIP/2.0")
  Dim b_CRCX As Byte() = StrToByte("CRCX")
  ''' <summary>
  ''' Start points at the IP header, just after the 14-byte Ethernet header. The record timestamp is
  ''' read 30 and 26 bytes before Start, so it must be read before Start is moved.
  ''' </summary>
  Private Sub ProcessCAPMessage(ByVal Ar As Byte(), ByVal Start As Integer, ByVal Length As Integer, ByVal DSTAdjust As Integer, ByVal FileName As String)
    Dim Is16search As Boolean = True

    If Length < 0 Or Length + Start > Ar.Length Then
      Log("Error -- In file " & FileName & " read beyond end of file")
      Exit Sub
    End If
    ' As a Static local it persists between calls on the same instance. It holds the length of the
    ' last SIP message handed on, or 0 after any other frame, for the duplicate check further
    ' down.
    Static ProcessedOK As Integer = 0

    Dim WhichLayer As Integer, NextProtocol As Integer, Offset As Integer
    Dim dix As Integer
    Dim IPA As IPEndPoint, IPB As IPEndPoint
    Dim Direct As MessageDirection
    Dim StartOfMessage As Integer
    Dim EthStart As Integer
    Dim OK8K As Boolean

    WhichLayer = Ar(Start)   'used byte to make sure we got proper
    c_NumSec = ArtoHI(Ar, Start - 30) + DSTAdjust
    c_Usec = ArtoHI(Ar, Start - 26)
    StartOfMessage = Start
    OK8K = False
    EthStart = -9999999
    IPA = IPNullEP
    IPB = IPNullEP

    ' Fixed offsets assume no IPv6 extension headers: 72 is the 40-byte header plus 32 bytes of
    ' TCP header, and 48 is 40 plus the 8-byte UDP header. The payload goes straight to the SIP
    ' parser, without the SIP/2.0 check, the callback or direction logic.
    If (Ar(Start) And &HF0) = &H60 Then   'check for IP Version 6
      NextProtocol = Ar(Start + 6)
      IPA = ArtoIPv6(Ar, Start + 8, Start)
      IPB = ArtoIPv6(Ar, Start + 8 + 16, Start)
      Offset = -1
      If NextProtocol = 6 Then Offset = 72   'header for IP version 6 CAP files version 6 UDP with no options
      If NextProtocol = 17 Then Offset = 48
      If Offset = -1 Then Exit Sub

      Start += Offset
      Length -= Offset
      If c_SIP.Parse(Ar, Start, Length) = SIPMethod.Unknown Then
        Log("Bad SIP Message date=" & ToDate(c_NumSec) & " usec=" & c_Usec & " callid=" & c_SIP.CallID & c_Batch.bt_Files.CurrentFile.ExtFileName)
        Exit Sub
      End If
      Direct = MessageDirection.Unknown
      c_SIPTask.HandleSIPMessage(c_SIP, c_NumSec, c_Usec, c_FileID, Direct, IPA, IPB)
      ProcessedOK = Length

    Else   'ip version 4
      ' 0x45 is IPv4 with a 20-byte header; any other first byte except 8 is dropped, including
      ' IPv4 headers with options. A first byte of 8 means two more bytes come before the IP
      ' header; they are skipped, and OK8K marks the frame.
      If Ar(Start) <> &H45 Then  'ethernet header
        If Ar(Start) = 8 Then
          Start += 2
          Length -= 2
          StartOfMessage += 2
          OK8K = True
        Else
          ProcessedOK = 0
          Exit Sub
        End If
      End If

      EthStart = Start
      NextProtocol = Ar(Start + 9)    'this is the next protocol
      If NextProtocol <> 6 And NextProtocol <> 17 Then
        ProcessedOK = 0
        Exit Sub
      End If
      If NextProtocol = 6 Then
        ' The TCP data offset is the high nibble of TCP byte 12 times 4. For example, 0x80 gives
        ' 32, so the payload starts 52 bytes past the IP header; UDP always skips 20 plus 8.
        dix = (Ar(EthStart + 20 + 12) \ 16) * 4
        Start += 20 + dix
        Length -= 20 + dix
      End If
      If NextProtocol = 17 Then
        Start += 28
        Length -= 28
      End If

      ' If the frame is too short to hold the port fields, both endpoints stay IPNullEP.
      If EthStart + 24 <= Ar.Length Then
        ' Source address and port come from IP bytes 12 and 20, destination from 16 and 22; the
        ' ports in network order.
        IPA = New IPEndPoint(ArtoHUI(Ar, EthStart + 12), NtoHs(Ar, EthStart + 20))
        IPB = New IPEndPoint(ArtoHUI(Ar, EthStart + 16), NtoHs(Ar, EthStart + 22))
      Else
        Log("Unable to Find IP address length=" & Length)
      End If
      ' The callback ends processing here, so no SIP, c_Q931 or c_MGCP handling happens in
      ' callback mode.
      If c_CallBack IsNot Nothing Then
        c_CallBack.Invoke(Ar, Start, Length, c_NumSec, c_Usec, IPA, IPB)
        Exit Sub
      End If


      ' A payload starting 3, 0 with 8 in its fifth byte goes to c_Q931 past those 4 bytes, with a
      ' PRI number and direction taken from the address prefix match.
      If Ar(Start) = 3 And Ar(Start + 1) = 0 And Ar(Start + 4) = 8 Then   'revise for llc  header
        If c_Q931 IsNot Nothing Then c_Q931.Add(Ar, Start + 4, Length - 4, c_NumSec, c_Usec, c_FileID, DeterminePRINumber(Ar, EthStart + 12), Determine4KSend(Ar, EthStart + 12), IPA, IPB) 'skip llc, byte 0 is start of LLC
        ProcessedOK = 0
        Exit Sub
      End If


      ' Direction is Send when the source address equals the device address and Recv when the
      ' destination does. PH and RG devices flip the result, and for them Unknown also becomes
      ' Recv.
      If Length > 5 AndAlso isText(Ar, Start, 5) Then
        Direct = DetermineSend(Ar, EthStart + 12)
        If c_Batch.bt_CurrentDeviceType = DevType.PH Or c_Batch.bt_CurrentDeviceType = DevType.RG Then
          If Direct = MessageDirection.Recv Then
            Direct = MessageDirection.Send
          Else
            Direct = MessageDirection.Recv
          End If
        End If
        If FindStr(Ar, Start, Length, b_sip20) > 0 Then  '"SIP/2.0") > 0 Then
          ' A frame carrying the two extra header bytes whose length equals the previous SIP
          ' message is treated as a second copy of it and dropped.
          If ProcessedOK = Length And OK8K = True Then   'this is the transmitted from the DELER
            ProcessedOK = 0
            Exit Sub
          End If
          ' A message whose source and destination endpoints are equal is dropped too.
          If Is16search = True And IPA.Equals(IPB) Then   'weed out duplicate sip messages
            ProcessedOK = 0
            Exit Sub
          End If
          If c_SIP.Parse(Ar, Start, Length) = SIPMethod.Unknown Then
            Log("Bad SIP Message date=" & ToDate(c_NumSec) & " usec=" & c_Usec & " callid=" & c_SIP.CallID & c_Batch.bt_Files.CurrentFile.ExtFileName)
            Exit Sub
          End If
          c_SIPTask.HandleSIPMessage(c_SIP, c_NumSec, c_Usec, c_FileID, Direct, IPA, IPB)
          ProcessedOK = Length
          Exit Sub
        Else
          ' Other text goes to c_MGCP with the computed direction and only the destination
          ' endpoint.
          If c_MGCP IsNot Nothing Then c_MGCP.Add(Ar, Start, Length, c_NumSec, c_Usec, c_FileID, Direct, False, IPB)
        End If
      End If

      ProcessedOK = 0
    End If
  End Sub

  ''' <summary>
  ''' Writes a new capture holding the records that match CallIDs and returns whether any were
  ''' found. Array.Sort reorders the caller's array in place. CapFile comes back as the name the
  ''' logger actually used; an empty name returns False at once, and when nothing matches the new
  ''' file is deleted.
  ''' </summary>
  Public Function MakeCapfromIDsDNs(ByVal CallIDs As String(), ByVal SearchFiles As String(), ByRef CapFile As String) As Boolean
    Dim CapCount As Integer = 0
    If CapFile = "" Then Return False

    Array.Sort(CallIDs)
    Try
      Dim CAPL As New clsCAPLogger(CapFile, False)
      CapFile = CAPL.ActualFileName
      Dim StatusDisplay As clsStatusDisplay = New clsStatusDisplay(SearchFiles.Length)

      ' The first file's extension decides for all of them. Names ending cap or cap.gz are
      ' searched themselves; anything else falls back to the application's _Msg.cap.
      If SearchFiles.Length > 0 Then   'May or Maynot have files to search cap, sum, msg
        Dim Ext As String = SearchFiles(0).ToLower
        If Ext.EndsWith("cap") Or Ext.EndsWith("cap.gz") Then
          For Each SF As String In SearchFiles
            CapCount += CAPL.ReadandMakeCAP(SF, CallIDs)
            StatusDisplay.Intermediate("Processing file=" & SF)
          Next
        Else  'search the application's _Msg.cap File
          Dim fn As String = AppPath & "/" & AppName & "_Msg.cap"
          If IO.File.Exists(fn) Then
            CapCount += CAPL.ReadandMakeCAP(fn, CallIDs)
          End If
        End If
      End If

      StatusDisplay.Finished("Finished Making Cap's")
      CAPL.Close()

      If CapCount <= 0 Then
        FileSystem.Kill(CapFile)
        Log("MakeCapfromIDsDNs -- Did not find any records")
        Return False
      End If
      Log("Finished Making Cap for Selected Calls - created " & CapCount & " cap recoreds")
      Return True

    Catch ex As Exception
      Log("MakeCapfromIDsDNs", ex, "")
      Return False
    End Try
  End Function


  ''' <summary>
  ''' Checks the source address first, then the destination, against the device address.
  ''' </summary>
  Private Function DetermineSend(ByVal Ar As Byte(), ByVal Start As Integer) As MessageDirection
    If ArMatch(Ar, Start, c_8KIPAddrAr) = True Then Return MessageDirection.Send
    If ArMatch(Ar, Start + 4, c_8KIPAddrAr) = True Then Return MessageDirection.Recv

    Return MessageDirection.Unknown
  End Function
  ''' <summary>
  ''' Returns the last octet of whichever address has the prefix, checking the source first; -2 when
  ''' neither address does.
  ''' </summary>
  Private Function DeterminePRINumber(ByVal ar As Byte(), ByVal Start As Integer) As Integer
    If ArMatch(ar, Start, c_4KIPAddrAR) = True Then Return ar(Start + 3)
    If ArMatch(ar, Start + 4, c_4KIPAddrAR) = True Then Return ar(Start + 7)

    Return -2   'need number that is different than -1
  End Function
  ''' <summary>
  ''' Uses the opposite mapping to DetermineSend: a prefix match on the source gives Recv, on the
  ''' destination gives Send.
  ''' </summary>
  Private Function Determine4KSend(ByVal ar As Byte(), ByVal Start As Integer) As MessageDirection  'ip address Starts at xx.ar(32)=40
    If ArMatch(ar, Start, c_4KIPAddrAR) = True Then Return MessageDirection.Recv
    If ArMatch(ar, Start + 4, c_4KIPAddrAR) = True Then Return MessageDirection.Send

    Return MessageDirection.Unknown
  End Function

  ''' <summary>
  ''' Walks the records from the start and returns the device address found from the first frame
  ''' that matches one of the rules below, in host order. It returns 0 for a header-only array and
  ''' -1 on the first record length outside 16..5000. If the loop reaches the end with no match, PH
  ''' devices get IP8KLong and others get U.
  ''' </summary>
  Private Function GuessMasterIP(ByVal ar As Byte(), ByVal File As String, ByVal DevName As String, ByVal DevType As DevType, ByVal MasterIP As Long) As Long
    Dim U As Long, Layer4Offset As Integer = 24, ByteOffset As Integer = 0

    Try
      If ar.Length <= 24 Then Return 0 'how can this happen - seen when writing corupt but sufficient cap file
      While Layer4Offset + 1 < ar.Length
        Dim length As Integer = CInt(ArtoHl(ar, Layer4Offset + 12))
        If length <= 15 Or length > 5000 Then Return -1 'this is my end check
        Dim cl As Integer = length - 14
        Dim EthStart As Integer = Layer4Offset + 14 + 16  'this is where we expect the ethernet start
        Dim WhichLayer As Integer = ar(EthStart)   'used byte to make sure we got proper
        Dim IPOfset As Integer = EthStart
        U = NtoHl(ar, IPOfset + 12)
        If ar(EthStart) = 8 Then  'adjust for ethernet header
          EthStart += 2
          cl -= 2
          IPOfset += 2
        End If
        U = NtoHl(ar, IPOfset + 12)
        ' Each record's source address is copied into c_8KIPAddrAr, so when no rule matches, the
        ' last examined record's source stays there and, through U, is also the value returned.
        Array.Copy(ar, IPOfset + 12, c_8KIPAddrAr, 0, 4)
        Dim J As Integer = ar(EthStart + 9)
        If J = 6 Or J = 17 Then
          If J = 6 Then
            ' TCP here assumes a 40-byte IP plus TCP header with no options, unlike
            ' ProcessCAPMessage, which reads the TCP data offset.
            EthStart += 40                   'point to tcp start  6 = tcp
            cl -= 40
          End If
          If J = 17 Then
            EthStart += 28                       'point to start of UDP
            cl -= 28
          End If
          If cl > 5 AndAlso isSIP(ar, EthStart, 10) Then   'if sip
            c_SIP.Parse(ar, EthStart, cl)
            If c_SIP.SIPMethod = SIPMethod.INVITE Then  'INVITE
              ' An INVITE whose call ID contains "-11-" or "SEC11" uses SetIP with "Src"; other
              ' INVITEs, OPTIONS and REGISTER use "Dest". SetIP decides which address field each
              ' one reads.
              If c_SIP.CallID.Contains("-11-") Or c_SIP.CallID.Contains("SEC11") Then
                Return SetIP(ar, IPOfset, "Src")
              Else
                Return SetIP(ar, IPOfset, "Dest")
              End If
            ElseIf c_SIP.SIPMethod = SIPMethod.OPTIONS Then  'OPTIONS
              Return SetIP(ar, IPOfset, "Dest")

            ElseIf c_SIP.SIPMethod = SIPMethod.REGISTER Then  'REGISTER
              Return SetIP(ar, IPOfset, "Dest")
            End If
          ElseIf cl > 10 And ar.Length > EthStart + b_CRCX.Length Then
            If ArMatch(ar, EthStart, b_CRCX) Then
              Return SetIP(ar, IPOfset, "Src")
            End If
          End If
        End If
        ByteOffset += 1
        Layer4Offset += 16 + length

      End While
      If DevType = DevType.PH Then Return IP8KLong
      Log("Warning -- Unable to Guess 8K IP Address in File->" & File & " len=" & ar.Length)
      Return U

    Catch ex As Exception
      Log("GuessMasterIP", ex, "File=" & File)
      Return U
    End Try
  End Function

  ''' <summary>
  ''' "Dest" reads the address at IP header offset 12 and "Src" reads offset 16, and RG devices swap
  ''' them once more; for example, "Src" on an RG device reads offset 12. The four bytes are copied
  ''' to c_8KIPAddrAr for DetermineSend, and the value is returned in host order.
  ''' </summary>
  Private Function SetIP(ByVal ar As Byte(), ByVal Start As Integer, ByVal Addr As String) As Long
    Dim FIPOffset As Integer = 12, NIPOffset As Integer = 16
    If Addr = "Src" Then Swap(FIPOffset, NIPOffset)
    If c_Batch.bt_CurrentDeviceType = DevType.RG Then Swap(FIPOffset, NIPOffset)
    Dim IP8K As String = UinttoIP(NtoHl(ar, Start + FIPOffset))
    Array.Copy(ar, Start + FIPOffset, c_8KIPAddrAr, 0, 4)
    Return NtoHl(ar, Start + FIPOffset)
  End Function

  ''' <summary>
  ''' Merges the records of CapFiles and OrigFile into ResultFile in time order, shifting every file
  ''' except OrigFile by Offset seconds. Returns True if at least one record was collected. A file
  ''' that cannot be read aborts the merge with False, and no output is written.
  ''' </summary>
  Public Function MergeAndSortCaps(ByVal CapFiles As String(), ByVal OrigFile As String, ByVal ResultFile As String, ByVal Offset As Double) As Boolean
    Dim Table As DataTable = New DataTable
    Dim Cnt As Integer = 0

    Try
      Table.Columns.Add("Time", GetType(Double))
      Table.Columns.Add("Data", GetType(Byte()))

      If OrigFile <> "" Then
        ' ReDim Preserve replaces the local array with one a single element longer, so the
        ' caller's array is not changed.
        ReDim Preserve CapFiles(CapFiles.Length)
        CapFiles(CapFiles.Length - 1) = OrigFile
      End If

      For Each F As String In CapFiles
        If IO.File.Exists(F) = False Then
          Log("Merge and Sort Caps could not find file=" & F)
          Continue For
        End If

        Dim CapByte As Byte()
        Try
          CapByte = IO.File.ReadAllBytes(F)
        Catch ex As Exception
          Log("MergeAndSortCaps", ex, "Can not Open file=" & F)
          Return False
        End Try

        Dim Offset8 As Integer = 24
        If CapByte.Length <= 24 Then
          Log("MergeAndSortCaps file --> " & F & " not procressed length=" & CapByte.Length)
          GoTo NextFile
        End If
        Dim OffsetSt As Integer
        Dim ch, l As Integer
        Dim sec, usec As UInteger
        Dim TimeChk As Double
        Dim ar As Byte()
NextRecord:
        ' A malformed or truncated record stops reading that file but keeps the records already
        ' taken from it; Cnt counts records across all files.
        OffsetSt = Offset8
        ch = CInt(ArtoHl(CapByte, Offset8 + 8))
        l = CInt(ArtoHl(CapByte, Offset8 + 12))
        If ch <> l Then
          Log("File Corupt fn=" & F & " Octets and Length not identical in frame " & Cnt & " Octets=" & ch & " Length=" & l)
          GoTo NextFile
        End If
        If l > 5000 Then
          Log("File Corupt fn=" & F & " Found Very Long packet len=" & l & " in frame " & Cnt)
          GoTo NextFile
        End If

        sec = CUInt(ArtoHl(CapByte, Offset8))
        usec = CUInt(ArtoHl(CapByte, Offset8 + 4))
        TimeChk = sec + usec / SecondConv
        ' The comparison is case-insensitive under Option Compare Text. Example: 100.5 plus an
        ' Offset of 2.25 gives 102.75, so sec becomes 102 and usec becomes 0.75 times SecondConv.
        ' Both are written back into CapByte so the copied record carries the shifted time.
        If F <> OrigFile Then
          TimeChk += Offset
          sec = CUInt(Int(TimeChk))
          usec = CUInt((TimeChk - Int(TimeChk)) * SecondConv)
          HtoLinux(sec, CapByte, Offset8)
          HtoLinux(usec, CapByte, Offset8 + 4)
        End If

        If CapByte.Length < OffsetSt + l + 16 Then
          Log("Error -- found in CAP File " & F & " Merged as much as possible")
          GoTo NextFile
        End If
        ReDim ar(l + 16 - 1)
        Array.Copy(CapByte, OffsetSt, ar, 0, l + 16)

        ' Each row holds the time and the complete record, header included, so it can be written
        ' out unchanged.
        Table.Rows.Add(TimeChk, ar)
        Cnt += 1


        Offset8 = OffsetSt + 16 + l
        If Offset8 < CapByte.Length Then GoTo NextRecord

NextFile:
      Next

      ' Rows are sorted by Time ascending before writing.
      Dim Rows As DataRow() = Table.Select("", "Time")
      Dim CAPL As New clsCAPLogger(ResultFile, True)
      Dim Rawbyte As Byte()
      For Each R As DataRow In Rows
        Rawbyte = CType(R(1), Byte())
        CAPL.WriteRawCapElement(Rawbyte, 0, Rawbyte.Length)
      Next
      CAPL.Close()
      If Cnt > 0 Then
        Return True
      Else
        Return False
      End If

    Catch ex As Exception
      Log("MergeAndSortCaps", ex, "Error Making CAP File")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Loads a whole capture into memory and steps through its records one Read at a time, exposing
  ''' the current record through Element. A file that is missing or cannot be read leaves RawData
  ''' Nothing, so Read returns False at once and ReadAll returns an empty list.
  ''' </summary>
  Public Class clsCAPRead
    Public Structure CAPElement
      <CLSCompliant(False)>
      Public RecordTime As ULong   'seconds + anxseconds
      ''' <summary>
      ''' Source and destination IPv4 addresses in host order, read assuming a 14-byte Ethernet
      ''' header.
      ''' </summary>
      Public IPA As Long
      Public IPB As Long
      Public Protocol As Integer   '6 = tcp, etc 
      Public DataLength As Integer
      Public DataStart As Integer
      ''' <summary>
      ''' The whole file, shared by every copy of the element.
      ''' </summary>
      Public RawData() As Byte
      Public RawDataStart As Integer
      Public RawDataLength As Integer
    End Structure

    Public Element As CAPElement
    Private Const MAXBYTES As Integer = 4000
    Private c_FileName As String
    ''' <summary>
    ''' Offset of the next record header; 24 skips the global header.
    ''' </summary>
    Private c_Start As Integer = 24
    Private c_RecCnt As Integer = 0

    Public Sub New(ByVal FileName As String)
      Open(FileName)
    End Sub
    ''' <summary>
    ''' Element is a Structure, so each Add copies it, but every copy shares the one RawData array.
    ''' A record that runs past the end of the file is not added.
    ''' </summary>
    Public Function ReadAll() As List(Of CAPElement)
      Dim L As New List(Of CAPElement)
      While Read()
        L.Add(Element)
      End While
      Return L
    End Function
    Private Function Open(ByVal FileName As String) As Boolean
      c_FileName = FileName
      If IO.File.Exists(c_FileName) = False Then
        Log("clsCAPRead could not find file=" & c_FileName)
        Element.RawData = Nothing
        Return False
      End If
      Try
        GC.Collect()
        Element.RawData = IO.File.ReadAllBytes(c_FileName)
      Catch ex As Exception
        Log("clsCAPRead", ex, "Can not Read file=" & c_FileName)
        Element.RawData = Nothing
        Return False
      End Try
      Element.RawDataStart = 24   'start of data
      Return True
    End Function

    ''' <summary>
    ''' Returns False at the end of the data or on a record whose lengths differ or exceed MAXBYTES;
    ''' otherwise fills Element and moves c_Start to the next record.
    ''' </summary>
    Public Function Read() As Boolean
      If Element.RawData Is Nothing Then Return False
      If c_Start >= Element.RawData.Length Then Return False
      Element.RawDataStart = c_Start
      Dim Cnt As Integer = CInt(ArtoHl(Element.RawData, c_Start + 8))
      Dim length As Integer = CInt(ArtoHl(Element.RawData, c_Start + 12))

      If Cnt <> length Then
        Log("File Corupt fn=" & c_FileName & " Octets and Length not identical in frame " & c_RecCnt & " Octets=" & Cnt & " Length=" & length)
        Return False
      End If
      If length > MAXBYTES Then
        Log("File Corupt fn=" & c_FileName & " Found Very Long packet len=" & length & " in frame " & c_RecCnt)
        Return False
      End If

      Element.RawDataLength = length + 16
      Element.RecordTime = ToSec(Element.RawData, c_Start)
      Element.IPA = NtoHl(Element.RawData, c_Start + 16 + 14 + 12)
      Element.IPB = NtoHl(Element.RawData, c_Start + 16 + 14 + 16)
      Element.DataStart = c_Start + 16 + 14
      Element.DataLength = length - 14
      Element.Protocol = Element.RawData(Element.DataStart + 9)

      ' The protocol byte is IP header byte 9. TCP and UDP use fixed header sizes of 40 and 28;
      ' other protocols leave the payload at the IP header.
      If Element.Protocol = 6 Or Element.Protocol = 17 Then

        If Element.Protocol = 6 Then
          Element.DataStart += 40                       'point to start of data tcp Tsharks
          Element.DataLength -= 40
        End If
        If Element.Protocol = 17 Then
          Element.DataStart += 28                       'point to start of UDP tshark
          Element.DataLength -= 28
        End If
      End If
      ' A payload starting with 3 skips the same 4-byte lead-in that ProcessCAPMessage strips
      ' before c_Q931.
      If Element.RawData(Element.DataStart) = 3 Then
        Element.DataStart += 4
        Element.DataLength -= 4
      End If
      c_RecCnt += 1
      c_Start += 16 + length
      ' A record that ends past the file returns False even though Element has already been filled
      ' from it.
      If c_Start > Element.RawData.Length Then Return False
      Return True
    End Function
    Public Overrides Function ToString() As String
      Return BytetoStr(Element.RawData, Element.DataStart, Element.DataLength)
    End Function

    ''' <summary>
    ''' Tests RawDataStart, the start of the last record read, not c_Start, so it stays False after
    ''' a normal end of reading.
    ''' </summary>
    Public Function EOF() As Boolean
      If Element.RawData Is Nothing Then Return True
      If Element.RawDataStart > Element.RawData.Length Then Return True
      Return False
    End Function
    Public Sub Close()

    End Sub

  End Class

End Class
