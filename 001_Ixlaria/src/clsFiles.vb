' Tracks the input files of one processing batch, reads them in order and records per-file timing
' and sequence data into a batch table. The constructor registers DBFilestoDT with the batch for a
' table chosen by file type and device, so rows are later built from the clsFile list. Callers add
' files with AddFiles and then pull them through GetNextFile, which advances the shared cursor
' c_Count. The date, sequence and time-adjust methods all index by that cursor. Each file's bytes
' come either from a background read started during the previous call or from a direct read.
' clsFixCallIDs keeps one call-ID duplicate fixer per device type.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports Ixlaria.modData

Imports System.Data
Imports System.Data.SQLite

Public Class clsFiles
    Implements StandardTasks
    Public LocalBatchCapFile As String = ""
    Public LocalBatchMimeFile As String = ""
    Public LocallBatchEventFile As String = ""
    ''' <summary>
    ''' ExtRemoteBatchEventFile fills the Event_File column of every row DBFilestoDT adds, and
    ''' ExtRemoteBatchCapFile fills CAP_File for batches that are not CAP.
    ''' </summary>
    Public ExtRemoteBatchCapFile As String = ""
    Public ExtRemoteBatchEventFile As String = ""

    Public IntRemoteBatchCapFile As String = ""
    Public IntRemoteBatchEventFile As String = ""

    ''' <summary>
    ''' Files are kept in the order added, and c_Count, GetBatchStartDate and GetBatchEndDate depend
    ''' on positions in this list.
    ''' </summary>
    Private c_Files As New List(Of clsFile)
    Private c_back As New clsGetFileBackGround
    ''' <summary>
    ''' -1 means no file has been taken yet. GetNextFile increments before indexing, so its first
    ''' call reads position 0, and after the last file the value equals c_Files.Count.
    ''' </summary>
    Private c_Count As Integer = -1
    ''' <summary>
    ''' c_LastNumSec is the raw time that last forced AdjustNumSeconds to recompute; c_NumSecDelta
    ''' is the whole-hour offset it then adds to every raw time.
    ''' </summary>
    Private c_LastNumSec As Integer = 0
    Private c_NumSecDelta As Integer = 0
    Private c_Batch As clsBatch
    ''' <summary>
    ''' Maps a file's Information string to the EndSeq of the last file seen with that string.
    ''' </summary>
    Private c_LastSeq As New Hashtable ' Need an entry for each proxy

    ''' <summary>
    ''' RTT batches and H8K CAP batches go to the Files table, other CAP devices go to AuxFiles, and
    ''' CDR batches go to CDRFiles; any other file type registers nothing.
    ''' </summary>
    Public Sub New(ByVal Batch As clsBatch)
        c_Batch = Batch
        If c_Batch.bt_FileType = FileType.RTT Then
            c_Batch.AddBatchData(modData.dbTable.Files, AddressOf DBFilestoDT, "", True, True, True, False, "Cap_File,Event_File|Index|Asc")
        End If
        If c_Batch.bt_FileType = FileType.CDR Then
            c_Batch.AddBatchData(modData.dbTable.CDRFiles, AddressOf DBFilestoDT, "", True, True, True, False, "Index|File|Asc")
        End If
        If c_Batch.bt_FileType = FileType.CAP Then
            If c_Batch.bt_CurrentDeviceType = DevType.H8K Then
                c_Batch.AddBatchData(modData.dbTable.Files, AddressOf DBFilestoDT, "", True, True, True, False, "Cap_File,Event_File,Patch|File|Asc")
            Else
                c_Batch.AddBatchData(modData.dbTable.AuxFiles, AddressOf DBFilestoDT, "", True, True, True, True, "Cap_File,Event_File,Patch|File|Asc")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Files and AuxFiles share one 18-column layout, which DBFilestoDT fills positionally. Any
    ''' other dbTable value returns False.
    ''' </summary>
    Public Shared Function InitTables(ByVal Type As dbTable) As Boolean
        If Type = dbTable.AuxFiles Then
            Return DataTables.Add("AuxFiles", "Index,A|File,S,128|File_Date,D|Start_Time,D|End_Time,D|Duration,S,20|Seq_Diff,I|Patch,S,128|CAP_File,S,128|Event_File,S,128|Device,S,24|HSCode,LR|TransferDate,D|MoveDate,D|ProcessedDate,D|Size,I|Status,S,20|ComponentID,S,25", "Index|File|Device", "Start_Time", Agging.Normal, True)
        End If
        If Type = dbTable.Files Then
            Return DataTables.Add("Files", "Index,A|File,S,128|File_Date,D|Start_Time,D|End_Time,D|Duration,S,20|Seq_Diff,I|Patch,S,128|CAP_File,S,128|Event_File,S,128|Device,S,24|HSCode,LR|TransferDate,D|MoveDate,D|ProcessedDate,D|Size,I|Status,S,20|ComponentID,S,25", "Index|File|Device", "Start_Time", Agging.Normal, True)
        End If
        If Type = dbTable.CDRFiles Then
            Return DataTables.Add("CDRFiles", "Idx,A|File_Name,S,128|File_Date,D|Records,I|Seq_Error,I", "Idx|File_Date", "File_Date", Agging.Normal, True)
        End If
    End Function

    ''' <summary>
    ''' Only the list and the cursor are reset; c_LastSeq and the time offset fields keep their
    ''' values across a Clear.
    ''' </summary>
    Public Sub Clear() Implements StandardTasks.Clear
        c_Files.Clear()
        c_Count = -1
    End Sub
    Public Sub ReadFilesComplete() Implements StandardTasks.ReadFilesComplete
        c_back.Clear()
    End Sub
    Public Sub Close() Implements StandardTasks.Close
    End Sub
    Public Function Name() As String Implements StandardTasks.Name
        Return "Files"
    End Function

    ''' <summary>
    ''' Numbers are consecutive from StartIndex, so three names added with StartIndex 10 get
    ''' FileNumberforDB 10, 11 and 12.
    ''' </summary>
    Public Sub AddFiles(ByVal Files() As String, ByVal Type As FileType, ByVal StartIndex As Integer)
        Dim fn As String
        For Each fn In Files
            c_Files.Add(New clsFile(fn, c_Batch, StartIndex))
            StartIndex = StartIndex + 1
        Next
    End Sub
    Public Function GetFileNames() As String()
        ' The VB bound is the last index, so the array has one slot per file.
        Dim Files(c_Files.Count - 1) As String
        For i As Integer = 0 To c_Files.Count - 1
            Files(i) = c_Files(i).ExtFileName
        Next
        Return Files
    End Function
    ''' <summary>
    ''' Builds a comma-joined list of FileNumberforDB for files whose read succeeded. For example,
    ''' valid files 3 and 5 give "3,5," before RemoveLast is applied.
    ''' </summary>
    Public Function GetActiveFileIds() As String
        Dim s_list As String = ""
        For i As Integer = 0 To c_Files.Count - 1
            If c_Files(i).FileValid Then
                s_list = s_list & c_Files(i).FileNumberforDB.ToString() & ","
            End If
        Next
        Return RemoveLast(s_list)
    End Function
    ''' <summary>
    ''' Results follow the order of FileNums; numbers with no match add nothing, and a repeated
    ''' number adds its name again.
    ''' </summary>
    Public Function GetFiles(ByVal FileNums As List(Of Integer)) As String()
        Dim Files As New List(Of String)
        For Each fn As Integer In FileNums
            For Each Cf As clsFile In c_Files
                If fn = Cf.FileNumberforDB Then
                    Files.Add(Cf.IntFileName)
                End If
            Next
        Next
        Return Files.ToArray
    End Function
    ''' <summary>
    ''' Shifts numbering down by one for every file at list position Start and after, so numbers 7,
    ''' 8, 9 in those positions become 6, 7, 8.
    ''' </summary>
    Public Sub AdjustIndex(ByVal Start As Integer)
        For i As Integer = Start To c_Files.Count - 1
            c_Files(i).FileNumberforDB = c_Files(i).FileNumberforDB - 1
        Next
    End Sub
    Public Function GetBatchStartDate() As Date
        ' Falls back to Now until at least two files have been taken, because c_Count is still 0
        ' after the first GetNextFile.
        If c_Count < 1 Then
            Return Now()
        End If
        Return ToDate(c_Files(0).StartTime)
    End Function
    ''' <summary>
    ''' Unlike GetBatchStartDate, this uses the list size and the name-derived date, so it works
    ''' before any file is read.
    ''' </summary>
    Public Function GetFilesStartDate() As Date
        If c_Files.Count < 1 Then
            Return Now()
        End If
        Return c_Files(0).FileDatefromName
    End Function
    Public Function GetBatchEndDate() As Date
        If c_Count < 1 Then
            Return Now()
        End If

        ' Uses the file just before the cursor, which is the last one fully handed out before the
        ' current file.
        Return ToDate(c_Files(c_Count - 1).EndTime)
    End Function
    Public Function GetTimeFilesDelta() As TimeSpan
        If c_Count < 1 Then
            Return TimeSpan.Zero
        End If

        ' Gap between the current file's start and the previous file's end; with c_Count 3 this is
        ' Files(3).StartTime minus Files(2).EndTime.
        Return ToDate(c_Files(c_Count).StartTime) - ToDate(c_Files(c_Count - 1).EndTime)
    End Function
    ''' <summary>
    ''' Requires c_Count to point at a real entry. Without a host key the delta is measured against
    ''' the previous list entry and stored as an absolute value. With a key it is measured against
    ''' that host's last EndSeq, and the first file of a host keeps Delta 1. For example, a last
    ''' EndSeq of 100 and a StartSeq of 150 give 50.
    ''' </summary>
    Public Function GetSequentialFilesDelta() As Long
        Dim Delta As Long = 1
        Dim HostID As String = c_Files(c_Count).Information
        If HostID Is Nothing Then
            If c_Count > 0 Then
                Delta = c_Files(c_Count).StartSeq - c_Files(c_Count - 1).EndSeq
            End If
            c_Files(c_Count).SequentialDiff = Math.Abs(Delta)
        Else
            ' A missing key reads as Nothing, which becomes 0 under Option Strict Off and is
            ' treated as no previous file.
            Dim LastSeq As Long = c_LastSeq(HostID)
            c_LastSeq(HostID) = c_Files(c_Count).EndSeq
            If LastSeq <> 0 Then
                Delta = c_Files(c_Count).StartSeq - LastSeq
            End If
            c_Files(c_Count).SequentialDiff = Delta
        End If

        Return Delta
    End Function
    ''' <summary>
    ''' Returns Nothing once the cursor passes the last file. The cursor still advances on that
    ''' call, so a later call moves it further past the end.
    ''' </summary>
    Public Function GetNextFile() As Byte()
        Dim F As Byte()
        c_Count = c_Count + 1
        If c_Count >= c_Files.Count Then
            Return Nothing
        End If
        Dim cf As clsFiles.clsFile = c_Files(c_Count)
        ' The background reader is used only when it is working on this exact file, which the
        ' previous call set up.
        If c_back.Working(cf.IntFileName) Then
            F = cf.GetWorking(c_back)
        Else
            ' Length is passed ByRef and is filled by GetFile with the byte count read or
            ' decompressed.
            F = cf.GetFile(0, cf.Length)
        End If
        ' Cap files are not read ahead, larger files just take too much memory
        If cf.IntFileName.Contains(".cap") Then
            Return F
        End If
        ' Starts reading the following file in the background so it loads while the caller
        ' processes this one.
        If c_Count + 1 < c_Files.Count Then
            c_back.StartRead(c_Files(c_Count + 1).IntFileName)
        End If
        Return F
    End Function
    ''' <summary>
    ''' Files after the cursor become invalid, so DBFilestoDT, CountActive and GetActiveFileIds skip
    ''' them.
    ''' </summary>
    Public Sub AbortRemainingFiles()
        For i As Integer = c_Count + 1 To c_Files.Count - 1
            c_Files(i).FileValid = False
        Next
    End Sub
    ''' <summary>
    ''' The cursor must be before the last entry; otherwise List indexing throws.
    ''' </summary>
    Public Function NextFile() As clsFile
        Return c_Files(c_Count + 1)
    End Function

    ''' <summary>
    ''' After GetNextFile has run past the end, c_Count equals the list count, so the last file is
    ''' returned instead. Before any GetNextFile call, indexing at -1 throws.
    ''' </summary>
    Public Function CurrentFile() As clsFile
        If c_Count = c_Files.Count Then
            Return c_Files(c_Count - 1)
        End If
        Return c_Files(c_Count)
    End Function
    Public Function FirstFile() As clsFile
        Return c_Files(0)
    End Function
    Public Function GetFileforNumber(ByVal Number As Integer) As clsFile
        For Each cf As clsFiles.clsFile In c_Files
            If cf.FileNumberforDB = Number Then
                Return cf
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Counts entries with a non-empty bare file name, whether or not they were read.
    ''' </summary>
    Public Function Count() As Integer
        Dim n As Integer = 0
        For i As Integer = 0 To c_Files.Count - 1
            If (c_Files(i).FileNameNoPath <> "") Then
                n = n + 1
            End If
        Next
        Return n
    End Function
    ''' <summary>
    ''' FileValid is set only by a successful read, so files not yet read count as inactive here.
    ''' </summary>
    Public Function CountActive() As Integer
        Dim n As Integer = 0
        For i As Integer = 0 To c_Files.Count - 1
            If (c_Files(i).FileNameNoPath <> "") And c_Files(i).FileValid Then
                n = n + 1
            End If
        Next
        Return n
    End Function
    ''' <summary>
    ''' The query sorts File_Date in descending order so the single returned value is the latest
    ''' date. An empty result or any error yields the 1980-01-01 value used throughout as "no date".
    ''' </summary>
    Friend Function GetDBHighDate(ByVal db As DataBase, ByVal d As Date) As Date
        Try
            Dim CmdText As String = "Select %cFile_Date from %tFiles where %rFile_Date order by %cFile_Date DESC %l"
            Dim s As String = FormSQL(CmdText, toDay(d), 1)
            Dim o As Object = db.ExecuteScalar(s, False)
            If o Is Nothing Then
                Return New Date(1980, 1, 1, 0, 0, 0)
            End If
            Return CDate(o.ToString())
        Catch ex As Exception
            Return New Date(1980, 1, 1, 0, 0, 0)
        End Try
    End Function
    ''' <summary>
    ''' Same as GetDBHighDate but in ascending order, so the earliest date is returned.
    ''' </summary>
    Friend Function GetDBLowDate(ByVal db As DataBase, ByVal d As Date) As Date
        Try
            Dim CmdText As String = "Select %cFile_Date from %tFiles where %rFile_Date order by %cFile_Date ASC %l"
            Dim s As String = modDataBase.FormSQL(CmdText, toDay(d), 1)
            Dim o As Object = db.ExecuteScalar(s, False)
            If o Is Nothing Then
                Return New Date(1980, 1, 1, 0, 0, 0)
            End If
            Return CDate(o.ToString())
        Catch ex As Exception
            Return New Date(1980, 1, 1, 0, 0, 0)
        End Try
    End Function
    ''' <summary>
    ''' A name date of 1980-01-01 is treated as no date and gives an empty string; any other date is
    ''' formatted with the general "G" pattern.
    ''' </summary>
    Public Function GetTimeStrFromFN(ByVal fn As String) As String
        Dim Test As Date = GetTimefromFN(fn)
        If Test <> New Date(1980, 1, 1, 0, 0, 0) Then
            Return Format(Test, "G")
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Maps a time read from file content onto the time in the file name, keeping an offset in
    ''' whole hours. A raw time within 43200 seconds (12 hours) of c_LastNumSec reuses the stored
    ''' offset. Otherwise the offset is recomputed from the current file's name, and that name time
    ''' is saved as InternalStartTime. Because c_LastNumSec starts at 0, the first realistic time
    ''' always forces a recompute.
    ''' </summary>
    Public Function AdjustNumSeconds(ByVal NumSec As Integer, ByVal RTTText As Boolean, ByVal CAP As Boolean) As Integer
        Dim Delta As Integer
        Dim NewT As Integer

        Delta = Math.Abs(c_LastNumSec - NumSec)
        If Delta <= 43200 Then
            Return NumSec + c_NumSecDelta
        End If

        Dim TimeDate As Date = ToDate(NumSec)
        Dim FileDate As String = GetTimeStrFromFN(c_Files(c_Count).FileNameNoPath)
        Dim FileNumSec As Integer = NumSeconds(FileDate)
        c_Files(c_Count).InternalStartTime = FileNumSec
        NewT = FileNumSec

        ' The DST check uses the content date in the local time zone.
        If TimeDate.IsDaylightSavingTime() Then
            P_DST_Adjust = -3600
        Else
            P_DST_Adjust = 0
        End If

        c_NumSecDelta = NewT - NumSec

        If c_NumSecDelta <> 0 And c_NumSecDelta <> 3600 Then
            Log("Adjustment time for the file is " & CStr(Math.Round((NewT - NumSec) / 3600)) & " hours")
            Log("File Date = " & FileDate & " Date in File = " & Format(TimeDate, "G"))
        End If
        ' A leftover that is not a whole hour is rounded to the nearest hour. For example, 7320
        ' gives 7320/3600 = 2.03, which rounds to 7200. Math.Round uses banker's rounding by
        ' default, so 5400 (1.5 h) becomes 7200 and 1800 (0.5 h) becomes 0.
        Dim Test As Integer = c_NumSecDelta Mod 3600
        If Test <> 0 Then
            Dim PrevDelta As Integer = c_NumSecDelta
            c_NumSecDelta = CInt(Math.Round(c_NumSecDelta / 3600, 0)) * 3600
            Log("Time messed up -- Will Fixed it at " & c_NumSecDelta / 3600 & " hours")
            Log("The Unix time in the RTT file is " & NumSec & " as a date is " & Format(ToDate(NumSec), "G"))
            Log("The Unix time in the File Name is " & FileNumSec & " as a date is " & Format(ToDate(FileNumSec), "G"))
        End If
        ' c_LastNumSec moves only here, so the 12-hour window is measured from the raw time that
        ' triggered the last recompute.
        c_LastNumSec = NumSec
        Return NumSec + c_NumSecDelta
    End Function
    Public Function AdjustmentNumSecond() As Integer
        Return c_NumSecDelta
    End Function
    Public Sub DBFilestoDT(ByVal dt As DataTable)
        Try
            Dim IsCap As Boolean = False
            ' Only CAP changes the row layout; the other cases leave IsCap False.
            Select Case c_Batch.bt_FileType
                Case FileType.CAP
                    IsCap = True
                Case FileType.RTT
                Case FileType.SIPContext
                Case FileType.CDR
            End Select
            Dim TS As TimeSpan
            Dim duration As String = ""
            For i As Integer = 0 To c_Files.Count - 1
                With c_Files(i)
                    If Not .FileValid Then
                        Continue For
                    End If
                    Dim FDate As Date = .FileDatefromName
                    Dim Diff As Long
                    ' The difference is divided by 1,000,000 to give seconds, rounded to a whole
                    ' number; for example, 90,500,000 gives 90.5, then 90, then "00:01:30". TS is
                    ' declared outside the loop, so on a conversion error the previous file's
                    ' duration (or zero) is written.
                    Try
                        Diff = CLng(.EndTime) - CLng(.StartTime)
                        TS = New TimeSpan(0, 0, Diff / 1000000)
                    Catch ex As Exception
                        Log("Invalid Time in DBFilestoDT diff=" & Diff)
                    End Try
                    duration = TS.ToString()
                    ' A SequentialDiff of 1 means consecutive files and stores 0; a diff of 5
                    ' stores 4.
                    Dim s As Long = Math.Abs(.SequentialDiff - 1)
                    Dim SDate As Date = ToDate(.StartTime)
                    ' Times before 1980, such as unset zero values, are replaced by the date
                    ' parsed from the file name.
                    If SDate < New Date(1980, 1, 1, 0, 0, 0) Then
                        SDate = FDate
                    End If
                    Dim EDate As Date = ToDate(.EndTime)
                    If EDate < New Date(1980, 1, 1, 0, 0, 0) Then
                        EDate = FDate
                    End If
                    ' CAP rows put the file's own path in CAP_File, while other rows use the
                    ' batch-wide cap file. HSCode is the hash of the lower-cased bare name, so
                    ' names differing only in case match. Size is 0 and Status is "Processed".
                    If IsCap Then
                        dt.Rows.Add(.FileNumberforDB, .IntFileName, FDate, SDate,
                                    EDate, TruncateStr(duration, 20, ".."), s,
                                    .Information, .IntFileName, ExtRemoteBatchEventFile, .DeviceName.ToString, .FileNameNoPath.ToLower.GetHashCode, DBNull.Value, DBNull.Value, Now(), 0, "Processed", DBNull.Value)
                    Else
                        dt.Rows.Add(.FileNumberforDB, .IntFileName, FDate, SDate,
                                    EDate, TruncateStr(duration, 20, ".."), s,
                                    .Information, ExtRemoteBatchCapFile, ExtRemoteBatchEventFile, .DeviceName.ToString, .FileNameNoPath.ToLower.GetHashCode, DBNull.Value, DBNull.Value, Now(), 0, "Processed", DBNull.Value)
                    End If
                End With
            Next
        Catch ex As Exception
            ' Any exception stops the loop, and rows already added stay in dt.
            Log("clsFiles.dbFilestoDT", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Describes one input file. Names, dates, node and device are derived in the constructor,
    ''' while times, sequence numbers and FileValid are filled later by reads and parsers.
    ''' </summary>
    Public Class clsFile
        Public ExtFileName As String
        Public IntFileName As String ' file name
        Public FileNameNoPath As String ' file name
        Public FileExt As String
        Public FileDir As String
        ''' <summary>
        ''' The constructor always replaces this default with the result of GetDeviceName.
        ''' </summary>
        Public DeviceName As String = "8K" ' Default To the 8K
        Public FileDatefromName As Date
        Public FileMovedDate As Date
        Public InternalStartTime As Integer
        ''' <summary>
        ''' DBFilestoDT divides the difference between these values by 1,000,000 to get seconds.
        ''' </summary>
        Public StartTime As ULong
        Public EndTime As ULong
        Public Length As Integer = 0
        Public FileIndex As Integer = 0
        Public FileValid As Boolean = False
        Public PartialFile As Boolean = False
        ''' <summary>
        ''' Acts as the host key in GetSequentialFilesDelta and is written to the Patch column.
        ''' </summary>
        Public Information As String = ""
        Public StartSeq As Long
        Public EndSeq As Long
        Public SequentialDiff As Long
        Public PatchSet As String
        Public Node As String
        Public NodeID As Integer = 0
        ''' <summary>
        ''' Serves as the Index column value and as the lookup key for GetFiles and
        ''' GetFileforNumber.
        ''' </summary>
        Public FileNumberforDB As Integer = 0
        Public Sub New(ByVal FullName As String, ByVal Batch As clsBatch, ByVal StartIndex As Integer)
            IntFileName = FullName
            FileDir = IO.Path.GetDirectoryName(FullName)
            FileNameNoPath = IO.Path.GetFileName(FullName)
            ExtFileName = Batch.bt_ExtFileDir & FileNameNoPath
            FileExt = Path.GetExtension(FileNameNoPath).ToLower
            ' Records the last access time of the file, not its write time.
            FileMovedDate = File.GetLastAccessTime(FullName)
            FileDatefromName = GetTimefromFN(FileNameNoPath)
            FileNumberforDB = StartIndex
            DeviceName = GetDeviceName(Batch.bt_CurrentDeviceType)
            ' A name marked "_1" gives node 1 and one marked "_2" gives node 2; if both appear,
            ' the later check wins, so "a_1_b_2.cap" gets NodeID 2.
            If FileNameNoPath.Contains("_1.") Or FileNameNoPath.Contains("_1_") Then
                NodeID = 1
            End If
            If FileNameNoPath.Contains("_2.") Or FileNameNoPath.Contains("_2_") Then
                NodeID = 2
            End If
        End Sub
        ''' <summary>
        ''' Returns "H8K" for H8K devices; the RG, PH, OSB and OSS branches build a prefixed name,
        ''' and any other type returns "Unkown". The OSB and OSS branches that use Parts(1) need at
        ''' least one underscore in the name; for example, "osb3_east_x.log" yields "OB-east".
        ''' </summary>
        Private Function GetDeviceName(ByVal DeviceType As DevType) As String
            Dim Parts() As String = FileNameNoPath.Split(New Char() {"_"c})
            If DeviceType = DevType.H8K Then
                Return "H8K"
            ElseIf DeviceType = DevType.RG Then
                Return TruncateStr("RG-" & GetSubstr(FileNameNoPath, "", "_"), 24, "..")
            ElseIf DeviceType = DevType.PH Then
                Return TruncateStr("PH-" & GetSubstr(FileNameNoPath, "", "_"), 24, "..")
            ElseIf DeviceType = DevType.OSB Then
                Parts(0) = Parts(0).ToUpper
                If Parts(0).StartsWith("OSS") Then
                    Return "OSS-" & Parts(1)
                ElseIf Parts(0).StartsWith("OSB") Then
                    Return "OB-" & Parts(1)
                ElseIf Parts(0).Contains("SBC") Then
                    Return TruncateStr("OSS-" & GetSubstr(FileNameNoPath, "", "_"), 24, "..")
                Else
                    Return TruncateStr("OB-" & GetSubstr(FileNameNoPath, "", "_"), 24, "..")
                End If
            ElseIf DeviceType = DevType.OSS Then
                Return TruncateStr("OSS-" & Parts(1), 24, "..")
            End If
            Return "Unkown"
        End Function
        ''' <summary>
        ''' FileValid is set only when the background result is not Nothing; a Nothing result is
        ''' returned as-is and leaves FileValid unchanged.
        ''' </summary>
        Public Function GetWorking(ByVal Back As clsGetFileBackGround) As Byte()
            Dim bt As Byte() = Back.GetResult(Length)
            Dim size As Integer = -1
            If bt IsNot Nothing Then
                size = bt.Length
            End If
            If bt IsNot Nothing Then
                FileValid = True
            End If
            Return bt
        End Function

        ''' <summary>
        ''' ".gz" files are decompressed, and other files are read whole. On failure a ".cap" file
        ''' gives up at once. Other files retry after a 5-second delay while Count is below 5, so a
        ''' call starting at 0 makes at most six attempts.
        ''' </summary>
        Public Function GetFile(ByVal Count As Integer, ByRef length As Integer) As Byte()
            ' The VB bound 0 gives a one-byte array, so a failed read returns one zero byte rather
            ' than an empty array.
            Dim nothing_to_read(0) As Byte
            Try
                Dim rts As Byte()
                If FileExt = ".gz" Then
                    rts = modCompress.DeCompressgz(IntFileName, length)
                Else
                    rts = File.ReadAllBytes(IntFileName)
                    length = rts.Length
                End If
                FileValid = True
                Return rts
            Catch ex As Exception
                If FileExt = ".cap" Then
                    lg.LogDebug("Found a Shared File and Opt_Partial_File is Off fn=" & IntFileName)
                    FileValid = False
                    Return nothing_to_read
                End If
                If Count < 5 Then
                    Log("Warning -- Unable to Read file " & IntFileName & " will try again in 5 seconds to read file ex=" & ex.Message & " stack=" & ex.StackTrace)
                    Delay(5)
                    Return GetFile(Count + 1, length)
                Else
                    Return nothing_to_read
                End If

            End Try
        End Function
        Private Function GetSharedFile() As Byte()
            Try
                Dim F As System.IO.FileStream
                ' FileShare.ReadWrite lets the file be opened while another process still has it
                ' open for writing.
                F = System.IO.File.Open(IntFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Dim Size As Integer = F.Length
                Log("Open Shared File len=" & CStr(Size) & " file-> " & IntFileName)
                ' With bound Size, the buffer holds Size + 1 bytes, one more than read.
                Dim Buff(Size) As Byte
                F.Read(Buff, 0, Size)
                F.Close()
                PartialFile = True
                Return Buff
            Catch ex As Exception
                Dim nothing_to_read(0) As Byte
                Return nothing_to_read
            End Try
        End Function
        Public Sub SetStartParms(ByVal Numsec As Integer, ByVal Usec As Integer, ByVal SeqNum As Long)
            StartTime = ToSec(Numsec, Usec)
            StartSeq = SeqNum
        End Sub
        Public Sub SetEndParms(ByVal Numsec As Integer, ByVal Usec As Integer, ByVal SeqNum As Long)
            EndTime = ToSec(Numsec, Usec)
            EndSeq = SeqNum
        End Sub

        ''' <summary>
        ''' Overwrites the value GetSequentialFilesDelta would otherwise store.
        ''' </summary>
        Public Sub SetSeqNum(ByVal Seq As Long)
            SequentialDiff = Seq
        End Sub
        ''' <summary>
        ''' Returns the first purely numeric segment of 2, 4 or 6 characters when the name is split
        ''' on "_" and "."; "trace_0042.cap" picks "0042". A name with no such segment returns 9999.
        ''' </summary>
        Private Shared Function GetFileNumber(ByVal FileName As String) As Integer
            Dim parts() As String
            Dim Part As String
            parts = FileName.Split(New Char() {"_"c, "."c})
            For Each Part In parts
                If IsNumeric(Part) And (Part.Length = 4 Or Part.Length = 2 Or Part.Length = 6) Then
                    Return CInt(toInt(Part))
                End If
            Next
            Return 9999
        End Function
    End Class
End Class

''' <summary>
''' H8K uses the CallID table, while the other four device types each get their own fixer over the
''' AuxCallID table name.
''' </summary>
Public Class clsFixCallIDs
    Private Devtypes As System.Array = System.Enum.GetValues(GetType(modData.DevType))
    Private c_H8K_IDs As New clsFixCallIDDups(TN(dbTable.CallID))
    Private c_OB_IDs As New clsFixCallIDDups(TN(dbTable.AuxCallID))
    Private c_PH_IDs As New clsFixCallIDDups(TN(dbTable.AuxCallID))
    Private c_RG_IDs As New clsFixCallIDDups(TN(dbTable.AuxCallID))
    Private c_OSS_IDs As New clsFixCallIDDups(TN(dbTable.AuxCallID))

    Friend Sub StartBatchFixCallID(ByVal db As DataBase, ByVal fn As String, ByVal Device As DevType)
        ' The batch start date passed to the fixer is taken from the file name.
        GetDupFixer(Device).StartBatchFixCallIDs(db, GetTimefromFN(fn), Device)
    End Sub
    Friend Function PostBatchFixCallIDDups(ByVal Batch As clsBatch,
                                           ByVal StartDate As Date, ByVal DB As DataBase, ByVal SIPCalls As clsSIPCalls) As Integer
        Batch.bt_Site.UpdateStatus("Start Fix CallID Dups")
        GetDupFixer(Batch.bt_CurrentDeviceType).PostBatchFixCallIDDups(Batch, StartDate, DB, SIPCalls)
        ' Nothing converts to 0 for an Integer, so this method always returns 0.
        Return Nothing
    End Function
    Friend Function GetDupFixer(ByVal Device As DevType) As clsFixCallIDDups
        Select Case Device
            Case DevType.H8K
                Return c_H8K_IDs
            Case DevType.OSB
                Return c_OB_IDs
            Case DevType.OSS
                Return c_OSS_IDs
            Case DevType.PH
                Return c_PH_IDs
            Case DevType.RG
                Return c_RG_IDs
            Case Else
                ' Any device type not listed above throws.
                Throw New Exception("Invalid Device type for GetdupFixer")
        End Select
    End Function
End Class
