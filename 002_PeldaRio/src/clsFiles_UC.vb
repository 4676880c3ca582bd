' Keeps the list of log files for one batch, numbers them and records them in two tables.
' ProcessedFile fills the per-file AuxFilesExt table, and PostBatch builds an AuxFiles table from
' the flagged files and writes it to the database. GetFilesforBatch picks the files to process: it
' loads the names already stored for a date, adds the incoming paths, flags new files up to a
' per-cycle limit and numbers them after the table's auto-increment value. Event rows keep these
' numbers, which GetFileData, GetFileIDName and GetFileNameInfo turn back into file names.
Option Compare Text

<Serializable()> _
Public Class clsFiles_UC
    Private Shared c_FileDT_Control As String = "Idx,A|File,S,128,20|File Date,D,15|Start_Time,D,15|End_Time,D,15|Duration,S,20,15|Total Lines,I,10" & _
                                     "|Processed Lines,I|Duplicate Lines,I|Ignored Lines,I|File Name,S,128,24"
    ''' <summary>
    ''' DBFilestoDT fills these eighteen columns in order: Seq_Diff gets 0, Patch gets the line
    ''' counts, and HSCode gets a hash of the file name.
    ''' </summary>
    Private Shared c_AuxFiles As String = "Index,A|File,S,128|File_Date,D|Start_Time,D|End_Time,D|Duration,S,20|Seq_Diff,I|Patch,S,128" & _
                                    "|CAP_File,S,128|Event_File,S,128|Device,S,24|HSCode,LR|TransferDate,D|MoveDate,D|ProcessedDate,D|Size,I|Status,S,20|ComponentID,S,25"
    Dim c_Files As New List(Of clsFile_UC)
    Dim c_FilesDT As DataTable
    Dim c_Batch As clsBatchforLogs

    Sub New()
    End Sub

    ''' <summary>
    ''' The file list, which Save Current Tabs writes and Restore Tabs reads back through the
    ''' XmlSerializer (it sees public members only).
    ''' </summary>
    Public Property FileList As List(Of clsFile_UC)
        Get
            Return c_Files
        End Get
        Set(ByVal value As List(Of clsFile_UC))
            c_Files = value
        End Set
    End Property

    ''' <summary>
    ''' Any existing AuxFilesExt tab is removed before a fresh table is built. c_FilesDT is only
    ''' created here, not by the parameterless constructor.
    ''' </summary>
    Public Sub New(ByVal Batch As clsBatchforLogs)
        c_Batch = Batch
        Tabs.DeleteTab(TN(dbTable.AuxFilesExt))
        c_FilesDT = DataTables.InitDT(dbTable.AuxFilesExt)
    End Sub
    Public Shared Sub SetupMasterData()
        DataTables.AddBatchData(dbTable.AuxFilesExt, Nothing, TN(dbTable.AuxFilesExt), True, True, True, False, "Idx|File Date|Asc")
        DataTables.Add(TN(dbTable.AuxFilesExt), c_FileDT_Control, "Idx", "File Date", Agging.Normal, True)
        DataTables.AddBatchData(dbTable.AuxFiles, Nothing, TN(dbTable.AuxFiles), True, True, True, False, "Index|File_Date|Asc")
        DataTables.Add(TN(dbTable.AuxFiles), c_AuxFiles, "Index|File|File_Date|Start_Time|Device", "Start_Time", Agging.Normal, True)
    End Sub
    Public Sub SetBatch(ByVal batch As clsBatchforLogs)
        c_Batch = batch
    End Sub
    Public Sub Clear()
        c_Files.Clear()
        If c_FilesDT IsNot Nothing Then c_FilesDT.Rows.Clear()
    End Sub
    Public Sub Close()
        c_Files.Clear()
        If c_FilesDT IsNot Nothing Then c_FilesDT.Rows.Clear()
    End Sub

    ''' <summary>
    ''' Files directly in Path come first, then those of each subdirectory at any depth. AddFiles
    ''' sorts each directory's files separately.
    ''' </summary>
    Public Sub AddDir(ByVal Path As String)
        Dim f(), Dirs() As String, s As String

        f = IO.Directory.GetFiles(Path)
        AddFiles(f)

        Dirs = IO.Directory.GetDirectories(Path, "*", IO.SearchOption.AllDirectories)
        For Each s In Dirs
            f = IO.Directory.GetFiles(s)
            AddFiles(f)
        Next
    End Sub ' AddDir

    Public Sub AddFiles(ByVal Files() As String)
        Dim k As String, fn As String
        Dim i As Integer
        Dim l As List(Of String)

        ' This sorts the caller's array in place. A path containing "symphonia.log" whose file
        ' name has no underscore is held back, and these are added last in reverse order. Sorted
        ' log, log.1, log.2 are therefore added as log.2, log.1, log.
        Array.Sort(Of String)(Files)
        l = New List(Of String)
        For Each k In Files
            fn = IO.Path.GetFileName(k)
            If k.ToLower.Contains("symphonia.log") Then
                If fn.Contains("_") Then
                    AddFile(k)
                Else
                    l.Add(k)
                End If
            Else
                AddFile(k)
            End If
        Next

        For i = l.Count - 1 To 0 Step -1
            AddFile(l(i))
        Next

    End Sub ' AddFiles

    Public Sub AddFile(ByVal FileName As String)
        ' A Static local in an instance method belongs to the instance. It starts at 1 and neither
        ' Clear nor Close resets it.
        Static FileNumber As Integer = 1

        Dim b As New clsFile_UC(FileName, c_Batch)


        b.FileNumber = FileNumber
        FileNumber += 1
        c_Files.Add(b)
    End Sub ' AddFiles

    Public Function Count() As Integer
        Return c_Files.Count
    End Function
    ''' <summary>
    ''' A new AuxFiles table is filled from the flagged files, written to the database, and then
    ''' handed to DTtoFileAgent with the batch name and device type.
    ''' </summary>
    Friend Sub PostBatch(ByVal db As DataBase)
        Dim dt As DataTable = DataTables.InitDT(dbTable.AuxFiles)

        DBFilestoDT(dt)
        db.DTtoDB(dt)
        DTtoFileAgent(dt, c_Batch.bt_Name, c_Batch.bt_CurrentDeviceType)

    End Sub
    Public Function GetFiles() As List(Of clsFile_UC)
        Return c_Files
    End Function
    Public Function GetFirstValidFile() As clsFile_UC
        Dim f As clsFile_UC
        For Each f In c_Files
            If f.ProcessThisBatch Then
                Return f
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The file whose FileNumber is n, the number that GetInfo puts in the rows. AddFile keeps
    ''' numbering across batches, so the second batch of a session starts above 1.
    ''' </summary>
    Public Function GetFileData(ByVal FileNumber As Integer) As clsFile_UC

        For Each f As clsFile_UC In c_Files
            If f.FileNumber = FileNumber Then Return f
        Next
        ' The error is logged and then thrown. GetFileIDName catches it and reports bad file
        ' information.
        Dim Str As String = "Error -- GetFileData Invalid File Number " & FileNumber
        Log(Str)
        Throw New Exception(Str)
    End Function
    Public Sub DBFilestoDT(ByVal dt As DataTable)

        Try


            For Each f As clsFile_UC In c_Files
                Dim lines As String, PC As Integer

                ' Only files with a known type that GetFilesforBatch flagged get a row.
                If f.FileType = FileType.Unknown Or Not f.ProcessThisBatch Then Continue For

                PC = 0
                ' For example, 500 total and 480 processed lines give "Lines=500,480". An
                ' exception ends the loop and keeps the rows already added.
                lines = "Lines=" & f.TotalLines & "," & f.ProcessedLines
                dt.Rows.Add(f.FileNumber, f.FullFileName, f.FileDate, f.StartDate, f.EndDate, f.FileDuration, PC, lines, "", "", c_Batch.bt_CurrentDeviceType, _
                            f.FileNameWithExt.ToLower.GetHashCode, DBNull.Value, DBNull.Value, Now, DBNull.Value, "Processed", DBNull.Value)
            Next
        Catch ex As Exception
            Log("clsFiles.dbFilestoDT", ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' FileInfo is a comma-separated list of file numbers. "3,7" gives the full names of files 3
    ''' and 7, each followed by a space. An empty or non-numeric part shows a message and returns
    ''' False.
    ''' </summary>
    Public Function GetFileIDName(ByVal FileInfo As String, ByRef FileName As String) As Boolean
        Dim k() As String, s As String

        Try
            FileName = ""
            k = FileInfo.Split(","c)

            For Each s In k
                If IsNumeric(s) Then
                    ' The lookup goes through the batch's own file list, not necessarily this
                    ' instance.
                    FileName &= c_Batch.bt_Files.GetFileData(CInt(s)).FullFileName & " "
                Else
                    MsgBox("File Information not correct " & s)
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            MsgBox("File Information not correct " & FileInfo)
            Return False

        End Try
    End Function ' GetFileIDName
    Public Function GetFileNameInfo(ByVal FileInfo As String, ByRef FileName As String, ByRef LineNumber As Integer) As Boolean
        Dim k() As String

        Try
            FileName = ""
            LineNumber = 0
            k = FileInfo.Split(";"c)
            If k.Length <> 2 Then
                MsgBox("File Information Not Correct --> " & FileInfo, MsgBoxStyle.Critical)
                Return False
            End If
            If IsNumeric(k(0)) Then
                FileName = c_Batch.bt_Files.GetFileData(CInt(k(0))).FullFileName
            Else
                FileName = k(0)
            End If
            If IsNumeric(k(1)) Then LineNumber = CInt(k(1))
            Return True
        Catch ex As Exception

            Return False
        End Try
    End Function ' GetFileIDName

    Public Function Files() As List(Of clsFile_UC)
        Return c_Files
    End Function
    Public Sub ProcessedFile(ByVal f As clsFile_UC)
        Dim dr As DataRow

        ' Unknown and PMap files get no row.
        If f.FileType = FileType.Unknown Then Exit Sub
        If f.FileType = FileType.PMap Then Exit Sub

        dr = c_FilesDT.Rows.Add()
        dr("idx") = 0
        dr("File") = f.FileName & f.FileExt
        dr("File Date") = f.FileDate
        ' #1/1/1980# marks a date not yet read, so the dates are read from the file when either is
        ' still unset.
        If f.StartDate = #1/1/1980# Or f.EndDate = #1/1/1980# Then f.GetStartEndDates()
        dr("Start_Time") = f.StartDate
        dr("End_Time") = f.EndDate
        dr("Duration") = f.FileDuration
        dr("Total Lines") = f.TotalLines
        dr("Processed Lines") = f.ProcessedLines
        dr("Duplicate Lines") = f.DuplicateLines
        dr("Ignored Lines") = f.IgnoreedLines
        dr("File Name") = f.FullFileName
    End Sub
    Public Function GetFilesDT() As DataTable
        Return c_FilesDT
    End Function
    Friend Function GetFilesforBatch(ByVal InFiles() As String, ByRef StartIndex As Integer, ByVal D As Date, ByVal DB As DataBase) As Integer
        Dim TableName As String
        Dim d_lastrow As Date
        Dim d_maxrow As Integer
        Dim sql As String
        Dim dt As DataTable
        Dim Count As Integer
        Dim s As String
        Dim keys As List(Of String)
        Dim CurrentIdx, MinNumberofFiles, FilesEachCycle As Integer
        Dim StartDate As Date
        Dim noteinfo As List(Of String)
        Dim no_file_info As List(Of String)

        Try
            ' The method returns 0 when there are no files or D is earlier than today less
            ' DaysinRear days.
            If InFiles.Length = 0 Then Return 0

            TableName = "AuxFiles"
            FilesEachCycle = c_Batch.bt_Site.SiteOptions.IntOpt("FilesEachCycle")
            MinNumberofFiles = c_Batch.bt_Site.SiteOptions.IntOpt("MinNumberofFiles")
            StartDate = toDay(Now).Subtract(TimeSpan.FromDays(c_Batch.bt_Site.SiteOptions.IntOpt("DaysinRear")))
            d_maxrow = -1
            If GetDay(D) < StartDate Then Return 0

            ' New files are numbered from one above this value.
            StartIndex = DB.GetAutoIncrement(TableName) - 1
            sql = FormSQL("Select %cIndex, %cFile from %t% where %rFile_Date ", TableName, D)
            dt = DB.DBtoDT(sql, TableName)
            If dt Is Nothing Then Return 0

            ' Names are lower-cased and sorted so BinarySearch can test each candidate's
            ' lower-cased name.
            keys = New List(Of String)
            For Each dr As DataRow In dt.Rows
                s = IO.Path.GetFileName(dr(1).ToString.ToLower)
                keys.Add(s)
                d_maxrow = Max(d_maxrow, CInt(dr(0)))
            Next
            keys.Sort()

            Count = 0

            ' The incoming paths are appended to the list, and the loop below checks every file in
            ' it, including earlier ones.
            AddFiles(InFiles)
            noteinfo = New List(Of String)
            no_file_info = New List(Of String)
            ' Files missing on disk are reported as "Missing" and already stored ones as
            ' "Processed". For a new file, its dates are read first. The loop stops once
            ' FilesEachCycle files are flagged, and a file without a start date is skipped. Only
            ' the four listed types are flagged.
            For Each f As clsFile_UC In Files()
                If Not IO.File.Exists(f.FullFileName) Then
                    no_file_info.Add(f.FileNameWithExt)
                    Continue For
                End If
                If keys.BinarySearch(f.FileNameWithExt.ToLower) < 0 Then

                    f.GetStartEndDates()
                    If Count >= FilesEachCycle Then Exit For
                    d_lastrow = f.StartDate
                    If d_lastrow = #1/1/1980# Then Continue For
                    If f.FileType = FileType.Symphonia Or f.FileType = FileType.Symphonia_V6 Or f.FileType = FileType.WebClient _
                                    Or f.FileType = FileType.Xpressions Then
                        f.ProcessThisBatch = True
                        Count += 1
                    End If
                Else
                    noteinfo.Add(f.FileNameWithExt)
                End If
            Next
            If noteinfo.Count > 0 Then
                ARtoFileAgent(noteinfo.ToArray, c_Batch.bt_Site.SiteOptions.Opt("DBName"), c_Batch.bt_CurrentDeviceType, "Processed")
            End If
            If no_file_info.Count > 0 Then
                ARtoFileAgent(no_file_info.ToArray, c_Batch.bt_Site.SiteOptions.Opt("DBName"), c_Batch.bt_CurrentDeviceType, "Missing")
            End If
            If d_maxrow = -1 Then d_maxrow = StartIndex
            If d_maxrow <> 0 And d_maxrow <> StartIndex Then d_maxrow = StartIndex

            ' The MinNumberofFiles check applies only when the DaysinRear window starts today and
            ' D is set. Too few new files returns 0 before the numbering below.
            If GetDay(StartDate) = GetDay(Now) Then
                If MinNumberofFiles > 0 And D <> #1/1/1980# Then
                    If Count < MinNumberofFiles Then
                        Log("Did not get enough files. Found " & Count & " files, need " & MinNumberofFiles & " files name=" & c_Batch.bt_Name & _
                         " type=" & c_Batch.bt_CurrentDeviceType.ToString & " for dir=" & c_Batch.bt_IntFileDir)
                        Return 0
                    End If
                End If
            End If
            CurrentIdx = StartIndex

            ' Flagged files get numbers following StartIndex, and the rest get -1. With StartIndex
            ' 41 and three flagged files, they become 42, 43 and 44.
            For Each f As clsFile_UC In Files()
                If f.ProcessThisBatch Then
                    CurrentIdx += 1
                    f.FileNumber = CurrentIdx
                Else
                    f.FileNumber = -1
                End If
            Next
            If Count > 0 Then
                Log("Found " & Count & " files. Need " & MinNumberofFiles & " files from a total of " & InFiles.Length & " files in Directory " & c_Batch.bt_ExtFileDir & " Start Date=" & D & " auto=" & StartIndex & ".")
            Else
                Log("Did not find any files to process in Directory " & c_Batch.bt_ExtFileDir & " Start Date=" & D)
            End If
            Return Count
        Catch ex As Exception
            ' Any exception is logged and counts as no files found.
            Log("clsBatch.GetFilesforBatch", ex, "")
            Return 0
        End Try

    End Function ' Get FilesforBatch

End Class
