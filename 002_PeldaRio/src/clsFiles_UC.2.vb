' Wraps one collected log file: the constructor derives its lowercased name and extension, its
' date (parsed from the name by GetTimefromFN, or the last write time) and its type from name
' rules, and then GetStartEndDates samples the file's head and tail to find the first and last
' timestamps. MoveFile uses StartDate to file it under a day and device directory, or sends it to
' a temp directory on a name clash. GetFileBytes and GetLines supply the content, with large files
' read in chunks from LargeFileStart. The date #1/1/1980# means "not set" throughout, and
' clsFixCallIDs routes batch call-ID fixing to one fixer per device type.
Option Compare Text

<Serializable()> Public Class clsFile_UC
    Public FullFileName As String
    ''' <summary>
    ''' #1/1/1980# marks an unset date; StartDate and EndDate use the same value, and the methods
    ''' below compare against it instead of using Nothing.
    ''' </summary>
    Public FileDate As Date = #1/1/1980#
    Public YearStr As String
    Public YearInt As Integer
    Public StartDate As Date = #1/1/1980#
    Public EndDate As Date = #1/1/1980#
    Public FileName As String
    Public FileExt As String
    Public FileNameWithExt As String
    Public FileNumber As Integer
    Public FileLengthBytes As Long = 0
    Public UCProcessorType As ProcessorType = ProcessorType.Unknown
    Public FileType As FileType = FileType.Unknown
    Public Device As DevType
    Public FileSubType As String
    Public ProcessorName As String
    Public TotalLines As Integer = 0
    Public ProcessedLines As Integer = 0
    Public DuplicateLines As Integer = 0
    Public IgnoreedLines As Integer = 0
    Public CSTAFile As Boolean = False
    Public NetworkElementName As String = ""
    Public ProcessThisBatch As Boolean = False
    Public FileValid As Boolean = False
    Private Const Opt_Partial_File As Boolean = False
    ''' <summary>
    ''' Byte offset where the next chunk of a large file starts; GetFileBytes reads from it but
    ''' never moves it, so it must be advanced between calls to get the next chunk.
    ''' </summary>
    Public LargeFileStart As Long = 0
    ''' <summary>
    ''' Files larger than this (200,000,000 bytes) are read in chunks of this size instead of all at
    ''' once.
    ''' </summary>
    Public Const FileBytesPerRead As Long = 200000000

    ''' <summary>
    ''' Pipe-separated regex alternation; it is unanchored, so each entry matches anywhere in the
    ''' name, e.g. "reg" matches any name containing those three letters. DetermineFileType consults
    ''' it only after the specific type rules, so an earlier rule wins over it.
    ''' </summary>
    Private IgnoreFiles As String =
            "boot|cpuusage|cstasmdump|dmesg|freemem|ipcs|license|messages.*|netstat|procfd|procstatus|" &
            "rssinfo|rtpsolid.*|rttflags|semstatus|sipsmdump.*|software-listing|solerror|solmsg|startuprttflags|" &
            "topinfo|usage|xdmshminit\.result|xlainit\.result|manifests|shutdown|startup|temp|verbosegc_fw|" &
            "activemq|addressmanager|alarmruleinserter|notificationmgr|" &
            "osgi|tomcat|symphonia-daemon.*|coldstandby|udpforwarder|sanity_checks|nodemanager|derby|" &
            "hpumelemmgr|reg|sf"

    ''' <summary>
    ''' Regex matching is case-sensitive regardless of Option Compare Text; it works here because
    ''' the constructor lowercases FileName first.
    ''' </summary>
    Private Reg_IgnoreFiles As New Text.RegularExpressions.Regex(IgnoreFiles)

    Private c_batch As clsBatchforLogs
    ''' <summary>
    ''' Yearless date at the start of a line (month/day and time, as in the example below); the year
    ''' is taken from YearInt when parsed.
    ''' </summary>
    Private c_WebClientDate As New Text.RegularExpressions.Regex("^(\d{2}[-\/]\d{2} \d{2}[:\.]\d{2}[:\.]\d{2}[,\.]\d*)")
    '09/02 11:40:34.125
    Private c_WebClientDatewithYear As New System.Text.RegularExpressions.Regex("^(\d{4}[-\/]\d{2}[-\/]\d{2} \d{2}[:\.]\d{2}[:\.]\d{2}[,\.]\d*)")
    '2015/09/02 11:40:34.125
    '2015-09-02 11:40:34,125 
    Private c_SymphoniaDate_1 As New System.Text.RegularExpressions.Regex("^(\d{4}[-]\d{2}[-]\d{2} \d{2}[:\.]\d{2}[:\.]\d{2}[,\.]\d*)|^\d{2}:\d{2}:\d{2},\d{3}")
    'Symphonia 2010-04-23 16:49:18,703 log
    'Symphonia 16:05:17,922  log

    ''' <summary>For the XmlSerializer of Restore Tabs.</summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The order matters: FileName and FileExt must be set before GetTimefromFN and
    ''' DetermineFileType read them, and FileDate must be final before YearInt is taken from it.
    ''' </summary>
    Public Sub New(FullPath As String, Batch As clsBatchforLogs)
        c_batch = Batch

        FullFileName = FullPath
        FileName = IO.Path.GetFileNameWithoutExtension(FullFileName).ToLower
        FileExt = IO.Path.GetExtension(FullFileName).ToLower
        FileNameWithExt = FileName & FileExt
        FileDate = GetTimefromFN(FileNameWithExt)
        ' A sentinel result means no date was found in the name, so the file system's last write
        ' time is used instead.
        If FileDate = #1/1/1980# Then FileDate = System.IO.File.GetLastWriteTime(FullFileName)
        FileType = DetermineFileType()
        FileSubType = FileType.ToString()
        YearInt = FileDate.Year
        ' "####-" appends a dash, e.g. 2015 gives "2015-".
        YearStr = Format(YearInt, "####-")
    End Sub

    ''' <summary>
    ''' Returns "FileNumber;TotalLines", e.g. "3;1200".
    ''' </summary>
    Public Function GetInfo() As String
        'FileNumber;Length
        Return FileNumber & ";" & TotalLines
    End Function

    ''' <summary>
    ''' The first call after construction sets StartDate and every call overwrites EndDate, so dates
    ''' must be fed in time order for the range to be right.
    ''' </summary>
    Public Sub UpdateDate(d As Date)
        If StartDate = #1/1/1980# Then StartDate = d
        EndDate = d
    End Sub

    ''' <summary>
    ''' Rules are checked top to bottom and the first match wins, e.g. "hiq_rtpdump" returns
    ''' RTPDumpLog because the rtpdump rule comes before hiq. It also sets FileLengthBytes as a side
    ''' effect; if FileLen throws (e.g. the file is gone), the error is logged and Unknown is
    ''' returned.
    ''' </summary>
    Public Function DetermineFileType() As FileType
        Try
            FileLengthBytes = FileLen(FullFileName)

            ' Checks the name with its extension, so both a ".xml" extension and "xml" anywhere in
            ' the name give XML.
            If FileNameWithExt.Contains("xml") Then Return FileType.XML
            If FileExt.Equals(".trc") Then Return FileType.Unknown
            If FileExt.Equals(".filepart") Then Return FileType.Unknown

            If FileName.StartsWith("oscuc_") Then Return FileType.Symphonia_V6
            If FileName.StartsWith("osuc_") Then Return FileType.Symphonia_V6
            If FileName.StartsWith("hms_") Then Return FileType.Symphonia_V6

            If FileName.StartsWith("xpr") Then Return FileType.Xpressions

            If FileName.StartsWith("solid") Then Return FileType.Unknown

            If FileName.Contains("rtpdump") Then Return FileType.RTPDumpLog

            If FileExt.Equals(".pmap") Then Return FileType.PMap
            If FileExt.Equals(".pstack") Then Return FileType.PStack
            If FileName.Contains("rapid") Then Return FileType.RapidStat
            If FileName.Contains("hiq") Then Return FileType.HiQLogFile
            If FileName.Contains("__") Then Return FileType.WebClient
            If FileName.Contains("symphonia") Then Return FileType.Symphonia
            If FileName.Contains("ixlaria") Then Return FileType.IXLARIA
            If FileName.Contains("nmon") Then Return FileType.NMON
            If FileName.Contains("ssdebug") Then Return FileType.SSDebug
            ' Catches "log*.txt" names that none of the Contains rules above matched.
            If FileName.StartsWith("log") And FileExt.Equals(".txt") Then Return FileType.IXLARIA

            If FileExt.Equals(".zip") Or FileExt.Equals(".gz") Or FileExt.Equals(".tgz") Then Return FileType.Unknown
            If Reg_IgnoreFiles.IsMatch(FileName) Then Return FileType.Unknown
            If FileExt.Equals(".txt") Or FileExt.Equals(".cap") Then Return FileType.Unknown
            ' Only names that passed every rule and were not excluded by extension or the ignore
            ' list get logged here.
            Log("Error -- Unable to determine file type for " & FullFileName)

        Catch ex As Exception
            Log("clsFiles.DetermineFileType", ex, "")
        End Try

        Return FileType.Unknown

    End Function

    ''' <summary>
    ''' Three paths: .gz files are decompressed whole; files over FileBytesPerRead return one chunk
    ''' starting at LargeFileStart; everything else is read whole. On failure it returns a one-byte
    ''' array holding zero.
    ''' </summary>
    Public Function GetFileBytes(Count As Integer, ByRef Length As Int64, ByRef More As Boolean) As Byte()
        Dim ErrorArray(0) As Byte, ar As Byte()
        Try

            If FileExt = ".gz" Then
                ar = DeCompressgz(FullFileName, Length)
            Else
                If FileLengthBytes > FileBytesPerRead Then
                    ar = ReadSomeBytes(FullFileName, FileBytesPerRead, LargeFileStart)
                    Log("Debug -- count=" & ar.Count() & " len=" & ar.Length)
                    ' E.g. for a 450,000,000-byte file, a 200,000,000-byte chunk from 0 ends
                    ' before the file does, so More is True; a 50,000,000-byte chunk from
                    ' 400,000,000 reaches the end, so More is False.
                    If ar.Count() + LargeFileStart < FileLengthBytes Then
                        More = True
                    Else
                        More = False
                    End If
                    Log("Info - Intermediate Read start=" & LargeFileStart & " more=" & More.ToString & " len=" & FileBytesPerRead & " res=" & BytetoStr(ar, 0, 50))
                    My.Application.DoEvents()
                    ' Length is set to the chunk size even when the final chunk is shorter, and
                    ' this path returns before FileValid and FileLengthBytes are updated.
                    Length = FileBytesPerRead
                    Return ar
                End If
                ar = IO.File.ReadAllBytes(FullFileName)
                Length = ar.Length
            End If
            FileValid = True
            FileLengthBytes = Length
            More = False
            Return ar
        Catch ex As Exception
            ' .cap files are not retried; they only mark the file invalid.
            If FileExt = ".cap" Then
                lg.LogDebug("Found a Shared File and Opt_Partial_File is Off fn=" & FullFileName)
                Me.FileValid = False
                Return ErrorArray
            End If

            ' Retries go through GetFile, which reads the whole file rather than the current
            ' chunk; starting from Count 0 this gives up to five more attempts, 5 seconds apart.
            If Count < 5 Then
                Log("Warning -- Unable to Read file " & FullFileName & " will try again in 5 seconds to read file ex=" & ex.Message & " stack=" & ex.StackTrace)
                Delay(5)
                ar = GetFile(Count + 1, Length)
                Return ar
            End If
            Return ErrorArray
        End Try

    End Function

    ''' <summary>
    ''' Recursive retry: each failure waits 5 seconds and calls itself with Count + 1 until Count
    ''' reaches 5, e.g. entered with Count 1 it tries at Count 1 through 5 before returning the
    ''' error array.
    ''' </summary>
    Private Function GetFile(Count As Integer, ByRef length As Int64) As Byte()
        ' A single zero byte, the same failure value GetFileBytes returns.
        Dim ErrorArray() = New Byte() {0}
        Try
            Dim rt As Byte()
            If FileExt = ".gz" Then
                rt = DeCompressgz(FullFileName, length)
            Else
                rt = IO.File.ReadAllBytes(FullFileName)
                length = rt.Length

            End If
            FileValid = True
            FileLengthBytes = length
            Return rt
        Catch ex As Exception
            'If we are here then we have an error.

            If FileExt = ".cap" Then
                lg.LogDebug("Found a Shared File and Opt_Partial_File is Off fn=" & FullFileName)
                Me.FileValid = False
                Return ErrorArray
            End If
            If Count < 5 Then
                Log("Warning -- Unable to Read file " & FullFileName & " will try again in 5 seconds to read file ex=" & ex.Message & " stack=" & ex.StackTrace)
                Delay(5)
                Return GetFile(Count + 1, length)
            End If
            Return ErrorArray

        End Try

    End Function

    Private Function GetSharedFile() As Byte()

        Try

            ' FileShare.ReadWrite lets the file be opened while another process still has it open
            ' for writing.
            Dim myFs As IO.FileStream = IO.File.Open(FullFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Dim n As Integer = CInt(myFs.Length)
            Log("Open Shared File len=" & n & " file-> " & FullFileName)
            ' ar(n) holds n + 1 bytes, so the last byte stays zero; CInt throws for files over
            ' Int32.MaxValue bytes, and the catch then returns a one-byte array.
            Dim ar(n) As Byte
            myFs.Read(ar, 0, n)
            myFs.Close()
            Return ar
        Catch ex As Exception
            Dim ar(0) As Byte
            Return ar
        End Try

    End Function

    ''' <summary>
    ''' Returns all lines of the file; .gz files are decompressed through GetFileBytes, written to a
    ''' fixed temp file and read back so ReadAllLines can do the line splitting.
    ''' </summary>
    Public Function GetLines() As String()
        FileLengthBytes = FileLen(FullFileName)
        If Me.FileExt = ".gz" Then
            Dim dt As Date = Now
            Dim ar As Byte()
            Dim List As New List(Of String)
            ' FileLengthBytes is passed ByRef, so it ends up holding the decompressed length
            ' rather than the size on disk.
            ar = GetFileBytes(0, FileLengthBytes, False)
            ' The temp file has a fixed name and is overwritten on every call.
            System.IO.File.WriteAllBytes(AppPath & AppName & "_temp.txt", ar)
            Dim s As String() = System.IO.File.ReadAllLines(AppPath & AppName & "_temp.txt")
            Log("Info -- Decompress File " & FullFileName & " took " & Format((Now - dt).Seconds, "###0.00") & " seconds")
            Return s
        End If

        Return System.IO.File.ReadAllLines(FullFileName)
    End Function

    ''' <summary>
    ''' Sets StartDate and EndDate once; types without parsable timestamps (and .gz, whose bytes are
    ''' compressed) just take FileDate for both.
    ''' </summary>
    Public Sub GetStartEndDates()
        'If both are set then just leave
        If StartDate <> #1/1/1980# And EndDate <> #1/1/1980# Then Return
        If FileExt.Equals(".filepart") Then Return
        If FileType = FileType.PStack Or FileType = FileType.PMap Or FileType = FileType.Unknown Or FileType = FileType.RapidStat _
            Or FileExt = ".gz" Or FileType = FileType.XML Then
            StartDate = FileDate
            EndDate = FileDate
            Return
        End If

        ' Holds the first and last 2000 bytes only, so ar has head lines at the front and tail
        ' lines at the back, with a partial line where the two halves meet.
        Dim LogFile As String = ReadBytes(2000)
        Dim ar() As String = Split(LogFile, vbCrLf)
        ' One element means there was no CRLF, so the text is split on bare LF instead.
        If ar.Length = 1 Then ar = Split(LogFile, vbLf)
        If FileType = FileType.HiQLogFile Then
            GetStartEndDatesHiQLog(ar)
        ElseIf FileType = FileType.RTPDumpLog Then
            GetStartEndDatesRTPDump(ar)
        Else
            GetStartEndDates(ar)
        End If
        If StartDate = #1/1/1980# Then Log("Error -- Unable to Find Start Date for file " & FullFileName)
        If EndDate = #1/1/1980# Then Log("Error -- Unable to Find End Date for file " & FullFileName)
    End Sub

    ''' <summary>
    ''' Start is taken from one of the first 11 lines and end from the last matching line, both from
    ''' "time =&gt;" lines whose quoted text has exactly 5 tokens.
    ''' </summary>
    Public Sub GetStartEndDatesHiQLog(ar As String())
        Try

            Dim n As Integer
            For n = 0 To Min(ar.Length - 1, 10)
                If Not ar(n).StartsWith("time =>") Then Continue For
                Dim sd As String = RemoveSpaces(GetSubstr(ar(n), "'", "'"))
                Dim temp As String() = sd.Split(CChar(" "))
                If temp.Length = 5 Then
                    ' Reorders the tokens: for tokens A B C D E the string parsed is "B C, E D";
                    ' the end date below uses the same order without the comma.
                    StartDate = CDate(temp(1) & " " & temp(2) & ", " & temp(4) & " " & temp(3))
                    Exit For
                End If
                ' Reached for every "time =>" line that does not have 5 tokens, so one file can
                ' log this more than once.
                Log("Error -- unable to convert " & ar(n) & " to a date")
            Next

            For n = ar.Length - 1 To 0 Step -1
                If Not ar(n).StartsWith("time =>") Then Continue For
                Dim sd As String = RemoveSpaces(GetSubstr(ar(n), "'", "'"))
                Dim temp As String() = sd.Split(CChar(" "))
                If temp.Length = 5 Then
                    EndDate = CDate(temp(1) & " " & temp(2) & " " & temp(4) & " " & temp(3))
                    Exit For
                End If
                Log("Error -- unable to convert " & ar(n) & " to a date")
            Next
        Catch ex As Exception
            Log("clsFile_UC.GetStartEndDatesHiQLog", ex, "")
        End Try
    End Sub

    Public Sub GetStartEndDatesRTPDump(ar As String())
        Try
            ' Each date is the first 19 characters of a line; the end uses the second-to-last
            ' element, skipping the final one after the last line break. Short lines or an empty
            ' array throw and are logged, leaving the dates as they were.
            StartDate = CDate(ar(0).Substring(0, 19))
            EndDate = CDate(ar(ar.Length - 2).Substring(0, 19))
        Catch ex As Exception
            Log("clsFile_UC.GetStartEndDatesRTPDump", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' With fewer than 8 lines FileDate is used for both dates; otherwise sd and se default to the
    ''' first and last lines and are then refined per type.
    ''' </summary>
    Public Sub GetStartEndDates(ar As String())
        Try
            'We have to figure out if we have a new log file (Symphonia 6.0) or an old log file
            Dim sd As String
            Dim se As String
            Dim n As Integer
            If ar.Length < 8 Then
                EndDate = FileDate : StartDate = FileDate
                Exit Sub
            End If
            sd = ar(0)
            se = ar(ar.Length - 1)
            'Web client - same for new and old
            If FileType = FileType.WebClient Then
                For n = 0 To Min(ar.Length - 1, 10)
                    ' "00/00" lines are skipped because they match the yearless pattern but carry
                    ' no real date.
                    If c_WebClientDate.IsMatch(ar(n)) = True And ar(n).StartsWith("00/00") = False Then
                        sd = ar(n)
                        Exit For
                    End If
                    If c_WebClientDatewithYear.IsMatch(ar(n)) = True Then
                        sd = ar(n)
                        Exit For
                    End If
                Next

                StartDate = GetWebClientDate(sd, YearInt)
                ' A start more than 2 seconds before the file's own date is treated as wrong, and
                ' the file date is used instead.
                If StartDate < FileDate.AddSeconds(-2) Then
                    Log("Warning -- Data Start is before File date for " & FullFileName & " will set StartDate to Date in the File Name")
                    StartDate = FileDate
                End If
                For n = ar.Length - 1 To 0 Step -1
                    If c_WebClientDate.IsMatch(ar(n)) = True Then
                        se = ar(n)
                        Exit For
                    End If
                    If c_WebClientDatewithYear.IsMatch(ar(n)) = True Then
                        se = ar(n)
                        Exit For
                    End If
                Next

                EndDate = GetWebClientDate(se, YearInt)
            End If
            'In both Symphonia and Symphonia 6 the format is exactly the same.
            If FileType = FileType.Symphonia Or FileType = FileType.Symphonia_V6 Then
                'We have only the time for the start will get the date from the file name
                If sd.Length > 23 Then
                    ' 23 characters cover "yyyy-MM-dd HH:mm:ss,fff"; FileDate supplies the date
                    ' when the line holds only a time.
                    StartDate = GetSymphoniaLogDate(sd.Substring(0, 23), FileDate)
                End If
                se = ""
                For n = ar.Length - 1 To 0 Step -1
                    If c_SymphoniaDate_1.IsMatch(ar(n)) = True Then
                        se = ar(n)
                        Exit For
                    End If
                Next
                If se = "" Then
                    EndDate = FileDate

                Else
                    EndDate = GetSymphoniaLogDate(se.Substring(0, 23), FileDate)
                End If
                ' Time-only lines can cross midnight, e.g. start 23:50 and end 00:10 on the same
                ' FileDate give End < Start, so Start is moved back one day.
                If EndDate < StartDate Then
                    StartDate = StartDate.AddDays(-1)
                End If

            End If
            'Xpressions Format YYMMDDHHMMSS
            If FileType = FileType.Xpressions Then
                ' The end line is the last line longer than 12 characters, enough for
                ' YYMMDDHHMMSS.
                For n = ar.Length - 1 To 0 Step -1
                    se = ar(n)
                    If se.Length > 12 Then Exit For
                Next
                StartDate = GetXressionsLogDate(sd.Substring(0, 12), FileDate)
                EndDate = GetXressionsLogDate(se.Substring(0, 12), FileDate)

            End If

            If EndDate < StartDate Then Log("Error -- Date Start > Date End start=" & StartDate & " end=" & EndDate & " file=" & FullFileName)
            If EndDate = #1/1/1980# Or StartDate = #1/1/1980# Then Log("Error -- Date Start or Date End is null start=" & StartDate & " end=" & EndDate & " file=" & FullFileName)
        Catch ex As Exception
            Log("clsFile_UC.GetStartEndDates", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first Number bytes followed by the last Number bytes as one string; the buffer
    ''' holds 2 * Number + 1 bytes, so for short files the rest stays zero, and for files between
    ''' Number and 2 * Number bytes the two halves overlap.
    ''' </summary>
    Public Function ReadBytes(Number As Integer) As String
        Try
            Dim stream As IO.Stream = New IO.FileStream(FullFileName, IO.FileMode.Open,
                                                    IO.FileAccess.Read)
            Dim x(2 * Number) As Byte

            stream.Read(x, 0, Number)
            If stream.Length > Number Then
                stream.Seek(stream.Length - Number, IO.SeekOrigin.Begin)
                stream.Read(x, Number, Number)
            End If
            stream.Close()

            Return BytetoStr(x)
        Catch ex As Exception
            Log("clsFile_UC.ReadBytes", ex, "")
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Formats EndDate - StartDate as "DDD HH:MM:SS"; negative spans and spans over 999 days show
    ''' as zero, e.g. 90061 seconds gives "001 01:01:01".
    ''' </summary>
    Public Function FileDuration() As String
        Dim ts As TimeSpan
        Dim Duration As Double
        ts = EndDate - StartDate
        Duration = ts.TotalSeconds
        If Duration < 0 Then Duration = 0
        If Duration > 60 * 60 * 24 * 999 Then Duration = 0

        Return String.Format("{0:000} {1:00}:{2:00}:{3:00}", _
        Math.Round(Duration) \ 86400, _
        Math.Round(Duration) \ 3600 Mod 24, _
        (CLng(Math.Round(Duration)) Mod 3600) \ 60, _
        Duration Mod 60)
    End Function


    ''' <summary>
    ''' Renames only Symphonia files to "OSCUC_" plus StartDate as "_yyyy.MM.dd_HH.mm.ss_" plus a
    ''' fixed suffix. It runs GetStartEndDates first if StartDate is unset. .gz files keep their
    ''' extension and get ".log" inside the name; other files get ".log" as the extension.
    ''' </summary>
    Private Sub SymphoniaFileNametoDateFormat(Sitename As String)

        If FileType = FileType.Symphonia Then
            If StartDate = #1/1/1980# Then GetStartEndDates()
            FileName = "OSCUC" & Format(StartDate, "_yyyy.MM.dd_HH.mm.ss_") & "vmlinux212-symphonia"
            If FileExt = ".gz" Then
                FileName = FileName & ".log"
            Else
                FileExt = ".log"
            End If
            FileNameWithExt = FileName & FileExt

        End If

    End Sub


    ''' <summary>
    ''' The new day directories are forced to local drives
    ''' </summary>
    Public Function MoveFile(MasterDataDir As String, DataDir As String, Device As DevType, SiteName As String) As Date
        Try
            ' The day directory is built from StartDate before the rename step below can fill
            ' StartDate in, so StartDate must already be set or the file lands under 1980_01_01.
            Dim NewDir As String = MasterDataDir & DirSep & Format(StartDate, "yyyy_MM_dd")

            NewDir = GetLocalDrive(NewDir)

            ' Devices other than these four have no subfolder and go straight into the day
            ' directory.
            If Device = DevType.OSUC Then NewDir = NewDir & DirSep & "OSUC"
            If Device = DevType.WebC Then NewDir = NewDir & DirSep & "OSUC_WebC"
            If Device = DevType.HMS Then NewDir = NewDir & DirSep & "HMS"
            If Device = DevType.XPR Then NewDir = NewDir & DirSep & "XPR"

            If IO.Directory.Exists(NewDir) = False Then MkDir(NewDir)
            Dim SaveFile As String
            Dim sffn As String = FullFileName
            ' Renaming comes before SaveFile is built, so Symphonia files land under their
            ' date-based name.
            SymphoniaFileNametoDateFormat(SiteName)

            SaveFile = NewDir & DirSep & FileNameWithExt

            If System.IO.File.Exists(SaveFile) = False Then
                lg.LogDebug("Debug -- Moving file = " & sffn & " to directory = " & DataDir)
                System.IO.File.Move(FullFileName, SaveFile)
                FullFileName = SaveFile
            Else
                ' A file with the same name already in the day directory is treated as a
                ' duplicate: it goes to junk and the sentinel date is returned.
                MoveFiletoJunk(DataDir)
                Return #1/1/1980#
            End If

            ' On success the returned day comes from GetDay(StartDate); the sentinel is returned
            ' on any failure.
            Return modDateTime.GetDay(StartDate)
        Catch ex As Exception
            Log("clsFiles_UC.MoveFile", ex, "")
        End Try

        Return #1/1/1980#
    End Function

    ''' <summary>
    ''' Moves the file into DataDir\temp and marks it not to be processed in this batch; if the temp
    ''' directory already has a file of that name, the source is deleted instead.
    ''' </summary>
    Public Sub MoveFiletoJunk(DataDir As String)
        Dim backupfn As String

        Log("Warning -- File " & FullFileName & " will be moved to the temp directory")
        ' .filepart files are left where they are and keep their ProcessThisBatch value.
        If FileExt.Equals(".filepart") Then Return
        ProcessThisBatch = False
        'when we get here the file is not an old duplicate file so we move it to the temp directory
        backupfn = DataDir & DirSep & "temp"
        If IO.Directory.Exists(backupfn) = False Then MkDir(backupfn)
        Dim SaveFile As String = backupfn & DirSep & FileNameWithExt
        If System.IO.File.Exists(SaveFile) Then
            KillFileNoTest(FullFileName)
            Return
        End If
        lg.LogDebug("Debug -- Moving file = " & FullFileName & " to directory = " & backupfn)
        System.IO.File.Move(FullFileName, SaveFile)
        FullFileName = SaveFile

    End Sub

End Class

''' <summary>
''' Keeps one duplicate call-ID fixer per supported device type, so each device's state stays
''' separate across a batch.
''' </summary>
Public Class clsFixCallIDs

    Private Devtypes As Array = [Enum].GetValues(GetType(DevType))

    ''' <summary>
    ''' The three fixers are separate instances built on the same table name.
    ''' </summary>
    Private c_HMS_IDs As New clsFixCallIDDups(TN(dbTable.AuxCallID))
    Private c_XPR_IDs As New clsFixCallIDDups(TN(dbTable.AuxCallID))
    Private c_OSUC_IDs As New clsFixCallIDDups(TN(dbTable.AuxCallID))

    ''' <summary>
    ''' Routes the batch-start call to the fixer for Device; unsupported devices throw from
    ''' GetDupFixer.
    ''' </summary>
    Friend Sub StartBatchFixCallID(db As DataBase, FirstFile As clsFile_UC, Device As DevType)
        GetDupFixer(Device).StartBatchFixCallIDs(db, FirstFile, Device)
    End Sub
    'Called before a batch is problem that occurs with fixing callid changes is that a callid might be changed in a day file but the parent is in a previous day. 
    'To handle this problem we try to fix all the dups. When we do this we must do this against all the dbs in NE or GSX.
    Friend Function PostBatchFixCallIDDups(Batch As clsBatchforLogs, StartDate As Date, DB As DataBase, SIPCalls As clsSIPCalls) As Integer
        Dim Devices As Integer
        Dim dt As Date = Now
        Batch.bt_Site.UpdateStatus("Start Fix CallID Dups")

        ' The fixer is chosen by the batch's current device type, not by a parameter, and status
        ' messages are posted to the site before and after the call.
        GetDupFixer(Batch.bt_CurrentDeviceType).PostBatchFixCallIDDups(Batch, StartDate, DB, SIPCalls)

        Batch.bt_Site.UpdateStatus(ProgramTime(dt, "PostBacthFixCallIDDups"))
        Return Devices
    End Function

    ''' <summary>
    ''' Only HMS, XPR and OSUC have fixers; any other value, e.g. DevType.WebC, throws.
    ''' </summary>
    Friend Function GetDupFixer(Device As DevType) As clsFixCallIDDups
        Select Case Device
            Case DevType.HMS
                Return c_HMS_IDs
            Case DevType.XPR
                Return c_XPR_IDs
            Case DevType.OSUC
                Return c_OSUC_IDs
            Case Else
                Throw New Exception("Invalid Device type for GetdupFixer")
        End Select
    End Function

End Class
