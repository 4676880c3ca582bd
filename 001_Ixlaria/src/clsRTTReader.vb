' Reads a batch of RTT trace files one at a time and hands matching records to registered tasks.
' ProcessRTTFiles pulls each file's bytes from clsFiles. ProcessRTTFile then uses the header
' decoded by GetFileInformation to pick the binary walker or the text walker. Each walker loops
' over records and compares every active clsTask's TaskStr at a fixed record offset. When a task
' matches and its Hit delegate returns True, the walker fills the shared Friend fields (c_Msg,
' c_UserStart, c_UserLength, c_NumSec, c_uSec) and then calls Task, so tasks read the current
' record through that state. Option Compare Text makes every string comparison here
' case-insensitive, including task names and the version check.
Option Compare Text
Public Class clsRTTReader
    ''' <summary>
    ''' Whole content of the current file, replaced by each GetNextFile call and cut down to one
    ''' element when the batch ends.
    ''' </summary>
    Friend c_ar() As Byte
    ''' <summary>
    ''' Byte offset of the current record. In the binary walker it starts at the first-record
    ''' position from the header and advances by each padded record length.
    ''' </summary>
    Friend c_Start As Integer
    Friend c_Length As Integer
    Friend c_Msg As New Msg
    ''' <summary>
    ''' Start and length of the record payload given to tasks, measured from the start of the
    ''' record.
    ''' </summary>
    Friend c_UserStart As Integer
    Friend c_UserLength As Integer
    ''' <summary>
    ''' Seconds (with the file set's adjustment added when a task fires) and microseconds of the
    ''' current record.
    ''' </summary>
    Friend c_NumSec As Integer
    Friend c_uSec As Integer
    Friend c_IP As System.Net.IPEndPoint
    ''' <summary>
    ''' Assigned only for version "b" headers, so other files keep the previous file's value.
    ''' </summary>
    Friend c_8KMajorVersion As Single
    Friend c_isbinary As Boolean
    Friend c_FileNumber As String

    Dim c_Batch As clsBatch
    Dim c_Fast As Boolean = False
    ''' <summary>
    ''' Four-space marker; in text records the payload begins after the first such run found beyond
    ''' column 82.
    ''' </summary>
    Dim c_4SPc() As Byte = StrToByte("    ")
    Dim c_Files As clsFiles
    Dim c_CurrentFile As clsFiles.clsFile
    Dim c_FileName As String
    Dim c_Offset As Integer
    Dim c_Information As String
    ''' <summary>
    ''' Only ever set to True here, so once a version 4 or later file is seen it stays True for the
    ''' reader's lifetime.
    ''' </summary>
    Dim c_Check_OP_RTT As Boolean = False

    ''' <summary>
    ''' List order is the order in which tasks are tried on each record; several tasks may fire for
    ''' the same record.
    ''' </summary>
    Friend c_Tasks As New List(Of clsTask)

    Public Sub New(ByVal Batch As clsBatch)
        c_Batch = Batch
    End Sub


    ''' <summary>
    ''' Disables only the first task whose name matches, ignoring case. An unknown name changes
    ''' nothing.
    ''' </summary>
    Public Sub DeActivateTask(ByVal TaskName As String)
        For Each q_Task In c_Tasks
            If q_Task.TaskName = TaskName Then
                q_Task.Active = False
                Exit For
            End If

        Next
    End Sub
    ''' <summary>
    ''' Re-enables only the first task with a matching name, ignoring case; later duplicates are
    ''' untouched.
    ''' </summary>
    Public Sub ReActivateTask(ByVal TaskName As String)
        For Each q_Task In c_Tasks
            If q_Task.TaskName = TaskName Then
                q_Task.Active = True
                Exit For
            End If

        Next
    End Sub

    ''' <summary>
    ''' Loops until the stop flag is set, no file remains, or the event cap is reached. The return
    ''' value sums the per-file counts, while NumFilesProcessed receives clsFiles.CountActive rather
    ''' than the loop's own tally.
    ''' </summary>
    Public Function ProcessRTTFiles(ByVal Files As clsFiles, ByRef NumFilesProcessed As Integer) As Integer

        c_Files = Files

        Dim SipCounts() As Integer
        Dim i_err As Integer = 0
        Dim Num_Files As Integer
        Dim Num_Files_processed As Integer = 0
        Dim Num_Lines As Integer
        Dim bq As String
        Dim StartBatch As DateTime = Now()
        Dim StartTime As DateTime

        Dim Batch_Duration As Double
        Dim Batch_text As String
        Dim file_text As String
        Dim fileduration As Double
        Dim Delta_seq As Long

        Dim StatusFiles As New clsStatusDisplay(c_Files.Count)
        Do

            ' Checked before each file, so a stop takes effect between files and never inside one.
            If c_Batch.bt_StopBatch Then
                Exit Do
            End If


            StartTime = Now()
            c_ar = c_Files.GetNextFile
            If c_ar Is Nothing Then Exit Do

            c_CurrentFile = c_Files.CurrentFile
            c_FileName = c_CurrentFile.FileNameNoPath
            c_FileNumber = c_CurrentFile.FileNumberforDB.ToString
            i_err = ProcessRTTFile()

            ' A zero result (rejected or failed file) skips the status, site and log updates. A
            ' file under 500 bytes returns 1 and is still counted as processed.
            If i_err <> 0 Then
                Num_Lines += i_err
                StatusFiles.Intermediate()

                Dim delta_time As TimeSpan = c_Files.GetTimeFilesDelta
                fileduration = delta_time.TotalSeconds
                file_text = c_Information
                c_CurrentFile.Information = c_Information
                ' Adds the time gap to the previous file when it exceeds 1 ms, and the sequence
                ' step when files are not consecutive (step other than 1).
                If fileduration > 0.001 Then
                    file_text = file_text & " diff=" & fileduration.ToString
                End If
                Delta_seq = c_Files.GetSequentialFilesDelta
                If Delta_seq <> 1 Then
                    file_text = file_text & " seq=" & Delta_seq
                End If

                Dim file_duration As TimeSpan = Now() - StartTime
                ' Elapsed milliseconds converted to seconds, e.g. 2500 ms gives 2.5.
                Dim ProcessingTimePerFile As Double = file_duration.TotalMilliseconds / 1000.0

                Num_Files_processed += 1
                If c_Batch.bt_Site IsNot Nothing Then
                    c_Batch.bt_Site.UpdateFileData(c_Batch.bt_CurrentDeviceType, c_CurrentFile.FileDatefromName, c_CurrentFile.FileNameNoPath, Num_Files_processed, Files.Count, ProcessingTimePerFile, c_ar.Length, file_text)
                End If

                ' The regex strips a trailing ".gz" in any case, so "a.rtt.GZ" is logged as
                ' "a.rtt".
                Log(String.Format("Processed {0} in {1:##0.00} secs with {2} bytes {3}", Text.RegularExpressions.Regex.Replace(c_FileName, "\.gz$", "", Text.RegularExpressions.RegexOptions.IgnoreCase), ProcessingTimePerFile, c_CurrentFile.Length, file_text))

                ' Past 100000 accumulated events, the remaining files are aborted and the site's
                ' wait count is set to -1 before leaving the loop.
                If c_Batch.bt_Events.Count > 100000 Then
                    c_Batch.bt_Files.AbortRemainingFiles()
                    Log("Too many events for " & c_Batch.bt_Name & " -- will force batch to complete early, count=" & c_Batch.bt_Events.Count)
                    If c_Batch.bt_Site IsNot Nothing Then
                        Sites.GetSite(c_Batch.bt_Site.SiteName).c_WaitCount = -1
                    End If
                    Exit Do
                End If
            End If
        Loop
        SipCounts = c_Batch.bt_Events.SIPCounts
        Dim Batch_Duration_NoAdjust As Double = Math.Abs(c_Batch.bt_Events.BatchDuration())

        ' The INVITE rate is INVITE count divided by batch seconds, e.g. 600 over 300 s gives 2. A
        ' zero duration yields Infinity or NaN in the text, not an exception, because Double
        ' division does not throw.
        c_Batch.bt_BatchSIPStats = " INVITE=" & SipCounts(2) & " SUBSCRIBE=" & SipCounts(3) & " NOTIFY=" & SipCounts(5) & " REGISTER=" & SipCounts(11) & " OPTIONS=" & SipCounts(4) & " ips=" & Math.Round(SipCounts(2) / Batch_Duration_NoAdjust, 4)
        c_Batch.bt_FinalStatusBatch.Rows.Add(0, Now, c_Batch.bt_StartDate, c_Batch.bt_CurrentDeviceType.ToString, Batch_Duration_NoAdjust, (Now - StartBatch).TotalSeconds, Math.Round(c_Batch.bt_Events.Count / Batch_Duration_NoAdjust, 2), c_Batch.bt_BatchSIPStats, c_Batch.bt_Files.GetActiveFileIds)

        ' Appended after the status row is added, so that row's stats text has no file duration.
        c_Batch.bt_BatchSIPStats = c_Batch.bt_BatchSIPStats & " file duration=" & Batch_Duration_NoAdjust & " seconds"

        NumFilesProcessed = c_Files.CountActive
        bq = "Complete Reading for " & c_Batch.bt_Name & " found " & NumFilesProcessed & " files with " & Num_Lines & " lines, " & c_Batch.bt_Events.Count & " events in " & Format((Now() - StartBatch).TotalSeconds, "###0.00") & " seconds"
        Log(bq)
        ' Shrinks the large file buffer and clears the message so GC.Collect can reclaim the
        ' memory.
        ReDim c_ar(0)
        c_Msg.Clear()

        GC.Collect()
        StatusFiles.Finished(bq)

        Return Num_Lines
    End Function

    ''' <summary>
    ''' GetFileInformation must run before either walker, because it sets c_Start, c_isbinary and
    ''' c_Offset, which the walkers read.
    ''' </summary>
    Private Function ProcessRTTFile() As Integer
        If c_ar.Length < 500 Then
            Log("Warning -- " & c_FileName & " is not a valid RTT file Length=" & c_ar.Length)
            Return 1
        End If
        GetFileInformation(c_Start, c_isbinary, c_Offset)

        If c_isbinary = True Then
            Return MakeFilesBinaryRTT()
        End If
        Return MakeFilesTextRTT()
    End Function
    ''' <summary>
    ''' Record layout as read here: length at +0, sequence at +4, task key at +16, seconds at +48,
    ''' microseconds at +52, and payload at +100 plus c_Offset. The return value is the number of
    ''' records stepped past.
    ''' </summary>
    Private Function MakeFilesBinaryRTT() As Integer
        Dim l_increment As Integer
        Dim Cntr As Integer = 0
        If c_Start >= c_CurrentFile.Length Then
            Log("Error -- File " & c_CurrentFile.FileNameNoPath & " is not a valid RTT file.")
            Return 0
        End If
        Dim DeltaNumSeq As Long
        Dim i_Offset As Integer
        Try
            ' The file's start parameters are its first record's adjusted seconds, microseconds
            ' and sequence.
            i_Offset = CInt(c_Files.AdjustNumSeconds(ArtoHI(c_ar, c_Start + 48), False, False))
            Static Begin_Seq As Long = ArtoHI(c_ar, c_Start + 4)
            c_CurrentFile.SetStartParms(i_Offset, ArtoHI(c_ar, c_Start + 52), ArtoHI(c_ar, c_Start + 4))
            Do
                c_Length = ArtoHI(c_ar, c_Start)
                ' A length outside 100..60000 ends the file and keeps the count so far. Lengths
                ' over 40000 are only logged and still processed.
                If c_Length < 100 Or c_Length > 60000 Then
                    Log("Warning -- RTT File is corrupted Will Stop Processing file ->" & c_CurrentFile.FileNameNoPath & " at cnt=" & Cntr & " len=" & c_Length & " date=" & ToDate(ArtoHI(c_ar, c_Start + 48) + c_Files.AdjustmentNumSecond) & "-" & ArtoHI(c_ar, c_Start + 52))
                    Return Cntr
                End If
                If c_Length > 40000 Then
                    Log("Warning -- RTT Long Record len=" & c_Length & " date=" & ToDate(ArtoHI(c_ar, c_Start + 48) + c_Files.AdjustmentNumSecond) & "-" & ArtoHI(c_ar, c_Start + 52) & DumpBatch(c_Batch))
                    Log("  msg=" & DumpAr(c_ar, c_Start, 200, True))
                End If

                ' Rounds the length up to a multiple of 4. For 101: 101+3-(100 Mod 4)=104. For
                ' 104: 104+3-(103 Mod 4)=104.
                l_increment = c_Length + 3 - (c_Length - 1) Mod 4
                ' A record that would run past the buffer is not processed and ends the walk.
                If c_Start + l_increment > c_ar.Length Then
                    Log("Warning -- Possible Corupt File=" & c_FileName & " read beyond end of file" & DumpBatch(c_Batch))
                    Exit Do
                End If

                For Each c_Task In c_Tasks

                    If c_Task.Active = False Then Continue For
                    If ArMatch(c_ar, c_Start + 16, c_Task.TaskStr) Then

                        ' With c_Offset 4 the payload starts 104 bytes in, so a 200-byte record
                        ' gives a 96-byte payload.
                        c_UserStart = c_Start + 16 + 52 + 32 + c_Offset
                        c_UserLength = c_Length - (c_UserStart - c_Start)

                        ' Hit already sees this record's c_UserStart and c_UserLength, but c_Msg,
                        ' c_NumSec and c_uSec still hold the previous hit's values.
                        If c_Task.Hit() Then
                            c_Msg.UpdateMsg(c_ar, c_UserStart, c_UserLength)

                            c_uSec = ArtoHI(c_ar, c_Start + 52)
                            c_NumSec = ArtoHI(c_ar, c_Start + 48) + c_Files.AdjustmentNumSecond
                            c_Task.Task()
                        End If
                    End If
                Next

                ' Reaching or passing the file length is the normal end of the walk.
                c_Start += l_increment
                If c_Start >= c_CurrentFile.Length Then
                    Exit Do
                End If

                ' Counted only when another record follows, so the total is one less than the
                ' number of records walked. This matches EndSeq minus StartSeq.
                Cntr += 1
                ' Compares each next record's unadjusted timestamp with the previous one. The
                ' Static dt_LastTime keeps its value across files and calls.
                If Opt_Time_Gap_MS > 0 Then
                    Static Dim dt_LastTime As DateTime = Now

                    c_uSec = ArtoHI(c_ar, c_Start + 52)
                    c_NumSec = ArtoHI(c_ar, c_Start + 48)

                    Dim dt_date As DateTime = ToDate(c_NumSec, c_uSec)
                    Dim deltaMS As Double = (dt_date - dt_LastTime).TotalMilliseconds
                    If deltaMS > Opt_Time_Gap_MS Then
                        Log("Warning -- Gap of " & deltaMS & " Milliseconds for date=" & dt_date & " usec=" & c_uSec & DumpBatch(c_Batch))
                    End If
                    dt_LastTime = dt_date
                End If
            Loop

            If c_Start >= c_CurrentFile.Length Then
                ' Steps back one increment to reach the last record, whose padded length is the
                ' final l_increment.
                c_CurrentFile.SetEndParms(ArtoHI(c_ar, c_Start + 48 - l_increment) + c_Files.AdjustmentNumSecond, ArtoHI(c_ar, c_Start + 52 - l_increment), ArtoHI(c_ar, c_Start + 4 - l_increment))
            Else
                ' On an early exit, the end sequence is read only if at least 8 bytes remain, and
                ' the end time is the last timestamp stored in c_NumSec and c_uSec.
                lg.LogDebug("Improper Ending of File=" & c_FileName & " read beyond end of file")
                Dim l_Endseq As Long
                If c_Start + 8 <= c_ar.Length Then
                    Try
                        l_Endseq = ArtoHI(c_ar, c_Start + 4)
                    Catch
                        Log("Error -- Improper end of file found for " & c_CurrentFile.IntFileName & DumpBatch(c_Batch))
                        l_Endseq = 0
                    End Try
                Else
                    l_Endseq = 0
                End If
                c_CurrentFile.SetEndParms(c_NumSec, c_uSec, l_Endseq)
            End If
            ' For example, 5 records numbered 10..14 give 14-10-4=0; any other result is reported
            ' as missing sequences.
            DeltaNumSeq = c_CurrentFile.EndSeq - c_CurrentFile.StartSeq - Cntr
            If DeltaNumSeq <> 0 Then
                Log("Warning -- Possible Corupt File=" & c_FileName & " missing " & DeltaNumSeq & " seqenence numbers" & DumpBatch(c_Batch))
            End If
            Return Cntr

        Catch e As Exception
            Log("MakeFilesBinaryRTT", e, "File=" & c_FileName & " cnt=" & Cntr & " offset=" & l_increment & DumpBatch(c_Batch))
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Text layout: a 19-character date, microseconds at +20, sequence at +27, task key at +38, and
    ''' payload after four spaces beyond +82. Line starts come from FindCRs into an 800001-slot
    ''' array.
    ''' </summary>
    Private Function MakeFilesTextRTT() As Integer
        Const OldMaxTextLines = 800000
        Dim Num_CRs(OldMaxTextLines) As Integer
        Dim i_err As Integer
        Dim NumCRs As Integer
        Dim NumSec As Integer
        Dim dt_StartingDate As DateTime
        Dim TimeString As String
        Try
            Try
                ' The first 19 bytes must parse as a date; if they don't, the file is rejected
                ' with 0.
                TimeString = BytetoStr(c_ar, 0, 19)
                dt_StartingDate = CDate(TimeString)
            Catch ex As Exception
                Log("File " & c_FileName & " is not a RTT Text File")
                Return 0
            End Try

            'Ok Lets count the number of lines in the file
            NumCRs = FindCRs(c_ar, Num_CRs)

            If NumCRs <= 0 Then
                Log("Error -- FindCRs got an Error with File ->" & c_FileName & " File Corrupted or Not RTT File")
            End If

            ' c_Fast is False, so this check runs on every text file, but its result is only
            ' logged.
            If c_Fast = False Then SEQNumbersValid(c_ar, Num_CRs, NumCRs)

            NumSec = c_Files.AdjustNumSeconds(NumSeconds(BytetoStr(c_ar, Num_CRs(0), 19)), True, False)

            c_CurrentFile.SetStartParms(NumSec, CInt(BytetoStr(c_ar, Num_CRs(0) + 20, 6)), BytetoLong(c_ar, Num_CRs(0) + 27, 11))

        Catch exx As Exception
            Log("MakeFilesTextRTT File " & c_FileName & " is corupt err=" & exx.Message)
            Return 0
        End Try

        Try
            For i_err = 0 To NumCRs
                c_Start = Num_CRs(i_err)
                ' The line length leaves out the two CR LF bytes, measured up to the next line
                ' start or the end sentinel.
                c_Length = Num_CRs(i_err + 1) - Num_CRs(i_err) - 2
                For Each c_Task In c_Tasks
                    If c_Task.Active = False Then Continue For
                    If ArMatch(c_ar, c_Start + 38, c_Task.TaskStr) = True Then
                        c_UserStart = FindStr(c_ar, c_Start + 82, c_Length - 82, c_4SPc) + 4
                        ' A result under 5 after adding 4 is taken as no separator found, and this
                        ' task is skipped.
                        If c_UserStart < 5 Then
                            Continue For
                        End If

                        ' Skips spaces and control bytes (value 32 or less) before the payload.
                        Do While c_ar(c_UserStart) <= 32
                            c_UserStart += 1
                        Loop
                        c_UserLength = c_Length - (c_UserStart - c_Start)

                        If c_Task.Hit() Then
                            Dim dt_str As String = BytetoStr(c_ar, c_Start, 19)
                            c_NumSec = NumSeconds(dt_str) + c_Files.AdjustmentNumSecond
                            c_uSec = CInt(BytetoStr(c_ar, c_Start + 20, 6))
                            c_Task.Task()
                        End If
                    End If

                Next
            Next
            ' After the loop i_err equals NumCRs+1, so i_err-1 indexes the last line start.
            c_CurrentFile.SetEndParms(NumSeconds(BytetoStr(c_ar, Num_CRs(i_err - 1), 19)) + c_Files.AdjustmentNumSecond, CInt(BytetoStr(c_ar, Num_CRs(i_err - 1) + 20, 6)), BytetoLong(c_ar, Num_CRs(i_err - 1) + 27, 11))

            ' With NumCRs 100 and a sequential difference of 100, the result is 100-101+1=0,
            ' meaning nothing is missing.
            Dim DeltaMissing As Long = c_CurrentFile.SequentialDiff - i_err + 1
            If DeltaMissing <> 0 Then
                Log("Possible Corupt File=" & c_FileName & " missing at least " & DeltaMissing & " trace records" & DumpBatch(c_Batch))
            End If
            Return i_err
        Catch exx As Exception
            Log("MakeFilesforTextRTT", exx, "Line Number=" & i_err)
            Return i_err
        End Try
    End Function
    ''' <summary>
    ''' If byte 511 is zero, the text starts after a 512-byte header; otherwise it starts at 0. A
    ''' line start is CR LF not followed by a space or LF, or LF followed by '2'. An index error,
    ''' such as more lines than the array holds, returns 0.
    ''' </summary>
    Private Function FindCRs(ByVal ar() As Byte, ByVal CRs() As Integer) As Integer

        Dim Cntr As Integer
        Dim RecEnd As Integer
        Dim StartWith As Integer = 0
        Dim Startindex As Integer = 0
        Dim Upbnd As Integer

        If ar(511) <> 00 Then ' Is it text or binary
            CRs(0) = 0
            StartWith = 0
        Else
            CRs(0) = 512
            StartWith = 512
        End If

        Upbnd = c_CurrentFile.Length
        Try
            For RecEnd = StartWith To Upbnd - 4
                If ar(RecEnd) = 13 AndAlso (ar(RecEnd + 1) = 10 And Not (ar(RecEnd + 2) = 32 Or ar(RecEnd + 2) = 10)) Then
                    If ar(RecEnd + 2) = 10 Then RecEnd = RecEnd
                    Cntr += 1
                    CRs(Cntr) = RecEnd + 2
                    RecEnd += 2
                End If
                If ar(RecEnd) = 10 AndAlso ar(RecEnd + 1) = Asc("2") Then
                    Cntr += 1
                    CRs(Cntr) = RecEnd + 1
                    RecEnd += 2
                End If
            Next RecEnd
        Catch e As Exception
            Return 0
        End Try

        ' The end sentinel lets the last line's length be computed like every other line's.
        CRs(Cntr + 1) = Upbnd
        CRs(Cntr + 2) = 0


        Return Cntr
    End Function
    ''' <summary>
    ''' Each line's sequence must be the previous one plus 1. Any value is accepted after a zero
    ''' sequence, including on the first line. The function stops at the first break.
    ''' </summary>
    Private Function SEQNumbersValid(ByVal ar() As Byte, ByVal CRs() As Integer, ByVal NumCRs As Integer) As Boolean
        Dim Start As Integer = 1
        Dim OldSeq As Long = 0
        Dim CurrentSeq As Long

        Dim cnt As Integer
        For cnt = 0 To NumCRs
            CurrentSeq = BytetoLng(ar, CRs(cnt) + 27, 10)
            If CurrentSeq - 1 <> OldSeq Then
                If OldSeq <> 0 Then
                    Log("Invalid Sequence Number for line=" & cnt & " oldseq=" & OldSeq & " s=" & BytetoStr(ar, CRs(cnt), 40))
                    Return False
                End If
            End If
            OldSeq = CurrentSeq
        Next
        Return True

    End Function
    Private Function Get8KVersion(ByVal ar() As Byte) As String
        ' The same 96-byte field at 416 is stored as PatchSet in GetSourceInfo.
        Return CleanPrintable(BytetoNullStr(ar, 416, 96))
    End Function
    ''' <summary>
    ''' Four magic/version pairs mark a file as binary, each setting the base start and payload
    ''' offset. The three header lengths at 16, 20 and 24 are added to the base, e.g. 512+100+200+0
    ''' gives a first record at 812.
    ''' </summary>
    Private Sub GetFileInformation(ByRef Start As Integer, ByRef isBinary As Boolean, ByRef Offset As Integer)

        c_Information = "Unknown"
        isBinary = False
        Start = 0

        Dim l_magic, l_Version As String
        l_magic = BytetoNullStr(c_ar, 0, 8)
        l_Version = BytetoNullStr(c_ar, 8, 8)

        If l_magic.StartsWith("Linux32") And l_Version.StartsWith("a") Then
            isBinary = True
            Offset = 0
            Start = 32
        End If
        If l_magic.StartsWith("RttLx") And l_Version.StartsWith("a") Then
            isBinary = True
            Offset = 0
            Start = 32
        End If

        If l_magic.StartsWith("Linux32") And l_Version.StartsWith("b") Then
            isBinary = True
            Offset = 4
            Start = 512
        End If
        If l_magic.StartsWith("Linux64") And l_Version.StartsWith("b") Then
            isBinary = True
            Offset = 4
            Start = 512
        End If

        Dim ar_length As Integer, L_LogLength As Integer
        Dim Packet_Body_length As Integer
        Dim overflow_length As Integer

        If isBinary = True Then
            ar_length = ArtoHI(c_ar, 16)
            L_LogLength = ArtoHI(c_ar, 20)
            Packet_Body_length = ArtoHI(c_ar, 24)
            overflow_length = ArtoHI(c_ar, 28)

            Start += ar_length + L_LogLength + Packet_Body_length

        End If
        ' Maps the version to a major number: "11" gives 3, "12" gives 3.1, "V4" gives 4, V
        ' followed by 5 or more gives 5, and anything else gives 2. A non-numeric V suffix throws
        ' in CInt and is logged, leaving the value set so far.
        If l_Version = "b" Then
            c_Information = GetSourceInfo(c_ar).Trim

            Dim l_8kVersion As String = Get8KVersion(c_ar)
            Try
                l_8kVersion = GetSubstr(l_8kVersion, "", ".")
                c_8KMajorVersion = 2
                If l_8kVersion = "11" Then c_8KMajorVersion = 3
                If l_8kVersion = "12" Then c_8KMajorVersion = 3.1F
                If l_8kVersion = "V4" Then c_8KMajorVersion = 4

                If l_8kVersion.StartsWith("V") Then
                    If CInt(l_8kVersion.Substring(l_8kVersion.IndexOf("V") + 1)) >= 5 Then
                        c_8KMajorVersion = 5
                    End If
                End If
                If c_8KMajorVersion >= 4 Then c_Check_OP_RTT = True
                lg.LogDebug("8K Major Version " & c_8KMajorVersion & " op_rtt flag=" & c_Check_OP_RTT.ToString)
            Catch ex As Exception
                Log("Error -- Could not get proper File information " & ex.Message)
            End Try

        End If
        lg.LogDebug("RTT Info Binary=" & isBinary.ToString & " Magic=" & l_magic & " Version=" & l_Version & " Start=" & Start)
    End Sub
    ''' <summary>
    ''' Node is 32 bytes at 128 and the patch set is 96 printable bytes at 416, which is also sent
    ''' to bt_SIProp when present. Any failure yields "Unknown".
    ''' </summary>
    Private Function GetSourceInfo(ByVal ar() As Byte) As String
        Try
            c_CurrentFile.Node = BytetoNullStr(ar, 128, 32)
            c_CurrentFile.PatchSet = CleanPrintable(BytetoNullStr(ar, 416, 96))
            If c_Batch.bt_SIProp IsNot Nothing Then
                c_Batch.bt_SIProp.PatchLevel(c_CurrentFile.PatchSet)
            End If

            Return "System=" & c_CurrentFile.Node & " Patch Level=" & c_CurrentFile.PatchSet
        Catch ex As Exception
            Log("GetSourceInfo", ex, "")
            Return "Unknown"
        End Try
    End Function
    ''' <summary>
    ''' TaskStr is the key compared at the record's key offset, Hit gates the match, Task does the
    ''' work, and Active is switched by name.
    ''' </summary>
    Friend Class clsTask
        Friend TaskName As String
        Friend Hit As d_Hit
        Friend Task As d_Task
        Friend TaskStr() As Byte
        Friend OrigTaskStr() As Byte
        Friend Active As Boolean
    End Class
    Public Delegate Function d_Hit() As Boolean
    Public Delegate Sub d_Task()
    ''' <summary>
    ''' Used as the For Each variable in both walkers, so during Hit and Task it refers to the task
    ''' being run.
    ''' </summary>
    Friend c_Task As clsTask

End Class
