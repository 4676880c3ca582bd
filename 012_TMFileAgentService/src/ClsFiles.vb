' Builds a batch of files found on disk, sorts each one into a device file type by its name, moves
' it into a dated archive tree, and turns the batch into rows for the Files data table. clsFiles
' collects paths through AddDir, AddFiles or AddReferenceFiles, and each path becomes a clsFile.
' The clsFile constructor reads size and times, then runs DetermineFileType before
' DetermineDeviceName, because the latter picks name fields by type. MoveFile may set the type to
' NA and may change the status and full path; when it runs before FilesToDBDT, the rows carry the
' moved path and leave out files marked NA. Option Compare Text makes the = and <> string
' comparisons in this file case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Data.Sql
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient

Public Class clsFiles
    Private c_Files As New List(Of clsFile) 'Stores the file names
    ''' <summary>
    ''' Counts the files added through AddFile and AddReferenceFile, and AddFiles checks it against
    ''' its 10000 limit. Items added directly to the list returned by GetFiles are not counted.
    ''' </summary>
    Public c_Count As Integer = 0
    ''' <summary>
    ''' Passed to the constructor of every clsFile this collection creates.
    ''' </summary>
    Private c_Batch As clsBatchOptions
    Public Sub New(ByVal Batch As clsBatchOptions)
        c_Batch = Batch
    End Sub

    ''' <summary>
    ''' Registers the Files table when asked for dbTable.Files. For any other type no Return runs,
    ''' so the function yields False, the Boolean default.
    ''' </summary>
    Public Shared Function InitTables(ByVal Type As dbTable) As Boolean
        '**********************************************
        'Initiates data table
        '**********************************************
        If (Type = dbTable.Files) Then
            ' Each column is written as name, type code and optional size, and columns are
            ' separated by |. FilesToDBDT supplies its 18 values by position, so it must change in
            ' step whenever a column here is added or moved.
            Return DataTables.Add("Files", "Index,A|File,S,128|File_Date,D|Start_Time,D|End_Time,D|Duration,S,20|Seq_Diff,I|Patch,S,128|CAP_File,S,128|Event_File,S,128|Device,S,24|HSCode,LR|TransferDate,D|MoveDate,D|ProcessedDate,D|Size,I|Status,S,20|ComponentID,S,25",
                             "Index|File|File_Date|Device|HSCode|Status", "File_Date", Agging.Normal, True)
        End If
    End Function


    ''' <summary>
    ''' Adds the top-level files of Path first, then the files of every subdirectory at any depth,
    ''' with one AddFiles call per directory, so names are sorted within each directory, not across
    ''' the tree. Exceptions from the Directory calls, such as a missing or unreadable folder, are
    ''' not caught here.
    ''' </summary>
    Public Sub AddDir(ByVal Path As String)
        '**********************************************
        'Gets files recursively for a directory
        '
        '**********************************************
        Dim FileList() As String = Directory.GetFiles(Path)
        Dim Dirs() As String
        AddFiles(FileList)

        Dirs = Directory.GetDirectories(Path, "*", SearchOption.AllDirectories)
        For Each Dir As String In Dirs
            FileList = Directory.GetFiles(Dir)
            AddFiles(FileList)
        Next
    End Sub
    ''' <summary>
    ''' Array.Sort reorders the caller's array in place. The 10000 limit is checked against c_Count,
    ''' which includes earlier calls: with c_Count at 9998 and five files, only the first two sorted
    ''' names are added. Passing boolIsStartup as True skips the limit.
    ''' </summary>
    Public Sub AddFiles(ByVal Files() As String, Optional boolIsStartup As Boolean = False)
        'Ensure the arrays are ordered then, add to the files array
        Array.Sort(Files)
        For Each ftext As String In Files
            If Not boolIsStartup Then
                If c_Count >= 10000 Then Exit For
            End If
            AddFile(ftext)
        Next
    End Sub

    ''' <summary>
    ''' Sorts like AddFiles, but adds every entry whatever c_Count is.
    ''' </summary>
    Public Sub AddReferenceFiles(ByVal Files() As String, Optional boolIsStartup As Boolean = False)
        Array.Sort(Files)
        For Each ftext As String In Files
            AddReferenceFile(ftext)
        Next
    End Sub
    '*************************************************************
    'Adds Files to List
    '*************************************************************
    Public Sub AddFile(ByVal FileName As String)
        ' A Static local in an instance method keeps one value per clsFiles object across calls,
        ' so FileNumber runs 1, 2, 3 for each collection. AddReferenceFile keeps its own counter,
        ' so numbers from the two methods can repeat.
        Static i As Integer = 1
        Dim item As New clsFile(FileName, c_Batch)
        item.FileNumber = i
        i += 1

        c_Files.Add(item)
        c_Count += 1
    End Sub

    '*************************************************************
    'Adds Reference Files to List
    '*************************************************************
    Public Sub AddReferenceFile(ByVal FileName As String)
        Static i As Integer = 1
        Dim item As New clsFile(FileName, c_Batch)
        item.FileNumber = i
        i += 1
        c_Files.Add(item)
        c_Count += 1
    End Sub
    Function GetFileNames() As String()
        ' With no files the upper bound is -1, which gives an empty array rather than an error.
        ' Entries follow list order.
        Dim fnames(c_Files.Count - 1) As String
        For i As Integer = 0 To c_Files.Count - 1
            fnames(i) = c_Files(i).ExtFileName
        Next
        Return fnames
    End Function

    Function GetFiles() As List(Of clsFile)
        ' Returns the internal list itself, so FilesToDBDT sees the changes that MoveFile makes to
        ' its items.
        Return c_Files
    End Function
    ''' <summary>
    ''' Appends one row for each file whose type is not NA, numbering from startIndex, and skipped
    ''' files use up no index. startIndex is passed ByVal, so the caller's value does not advance.
    ''' An exception stops the loop and is logged, but rows already added stay in dt.
    ''' </summary>
    Public Sub FilesToDBDT(ByVal dt As DataTable, startIndex As Integer)
        '*************************************************************
        'Copies internal list to dt
        '*************************************************************

        Try
            For Each item As clsFile In c_Files

                If item.IntFileType <> FileType.NA Then
                    ' Values map to the Files columns by position. StartDate fills File_Date,
                    ' while Start_Time, End_Time and ProcessedDate are DBNull, and Duration
                    ' through Event_File get empty or zero placeholders. HSCode is the hash of the
                    ' lowercased name with extension, and Status is the enum name of
                    ' IntFileStatus.
                    dt.Rows.Add(startIndex, item.FullFileName, item.StartDate, DBNull.Value, DBNull.Value, "", 0, "", "", "", item.FileDeviceName, item.FileNameWithExt.GetHashCode, item.FileTransferTime, item.FileMoveTime,
                                DBNull.Value, item.FileSize, CType(item.IntFileStatus, FileStatus).ToString, item.FileComponentID)
                    startIndex += 1
                End If

            Next

        Catch ex As Exception
            Log("clsFiles.dbFilestoDT", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Describes one file: the constructor fills names, times and size from disk, then sets
    ''' IntFileType and the device fields from the name. MoveFile later relocates the file and may
    ''' set IntFileType to NA, which keeps it out of FilesToDBDT.
    ''' </summary>
    Public Class clsFile

        Public ExtFileName As String   'Filename with extension
        Public IntFileName As String   'FileName without extension
        Public FileDir As String

        Public FileDatefromName As DateTime
        Public StartTime As ULong     'This value identifies the start of the file and comes from the file name
        Public EndTime As ULong       'And end of the file.
        Public FullFileName As String
        ''' <summary>
        ''' The #1/1/1980# default marks a date that is not known; MoveFile refuses to move a file
        ''' whose StartDate still holds it.
        ''' </summary>
        Public FileDate As DateTime = #1/1/1980#
        Public YearStr As String
        Public YearInt As Integer
        Public StartDate As DateTime = #1/1/1980#
        Public EndDate As DateTime = #1/1/1980#
        Public FileName As String
        Public FileExt As String
        Public FileNameWithExt As String
        Public FileLengthBytes As Long = 0
        Public IntFileType As FileType = FileType.NA
        Public FileValid As Boolean = False
        Public FileNumber As Integer
        Public TotalLines As Integer
        Public ProcessedLines As Integer
        Public FileDuration As Integer
        Public FileModificationTime As DateTime = #1/1/1980#
        Public FileCreationTime As DateTime = #1/1/1980#
        Public FileMoveTime As DateTime = #1/1/1980#
        Public FileTransferTime As DateTime = #1/1/1980#
        ''' <summary>
        ''' The Long length from FileInfo is converted to Integer implicitly. A file of 2^31 bytes
        ''' or more therefore raises an overflow in the constructor, which is logged, and this stays
        ''' at 0.
        ''' </summary>
        Public FileSize As Integer = 0
        Public FileDeviceName As String = "Unknown"
        Public FileComponentID As String = "Unknown"
        Public isPhoneDLSLogFile As Boolean = False
        ''' <summary>
        ''' Starts as Pending. DetermineFileType sets NA for recognised log, txt or csv files and
        ''' Unknown for unrecognised ones, and MoveFile sets Archived on the OSCC and OSCCE files it
        ''' moves.
        ''' </summary>
        Public IntFileStatus As FileStatus = FileStatus.Pending

        Public Sub New(ByVal FullName As String, ByVal Batch As clsBatchOptions)
            ' Lowercasing here means every later name test, including the case-sensitive regexes
            ' and StartsWith checks, sees lower case, and every stored path is lower case.
            FullFileName = FullName.ToLower
            ' Holds the whole lowercased path, not a bare name.
            IntFileName = FullFileName
            FileName = IO.Path.GetFileNameWithoutExtension(FullFileName)
            'Get the length, fileinfo and directory of the file
            Dim info As IO.FileInfo

            ' If either FileInfo step throws, the error is logged and construction carries on with
            ' the fields already set, and the rest keep their defaults. A name or extension left
            ' as Nothing then makes DetermineFileType fail and return Unknown.
            Try
                info = New IO.FileInfo(FullFileName)
                Me.FileNameWithExt = info.Name
                Me.FileExt = info.Extension
                Me.FileDir = info.DirectoryName
                ' The times and size come from the path as given, which differs from the
                ' lowercased one where names differ by case (Mono on Linux).
                info = New IO.FileInfo(FullName)
                FileCreationTime = info.CreationTime
                FileModificationTime = info.LastWriteTime
                FileSize = info.Length
            Catch ex As Exception
                Log("Error getting file info for file=" & FullFileName)
            End Try
            ' Records when the file joined the batch and fills the MoveDate column. MoveFile does
            ' not update it.
            FileMoveTime = Now

            'Get the file Start Date
            StartDate = GetTimefromFN(FileNameWithExt)
            ' The creation time serves as the transfer time, and the last write time as FileDate.
            FileTransferTime = FileCreationTime
            FileDate = FileModificationTime

            'Determine File Type
            IntFileType = DetermineFileType()
            ' Unknown files take their start from the last write time instead of the name. This
            ' keeps StartDate off the 1980 value that MoveFile rejects, unless the file info could
            ' not be read.
            If (IntFileType = FileType.Unknown) Then
                StartDate = FileModificationTime
            End If

            ' Must run after DetermineFileType, because IntFileType decides which underscore
            ' fields it reads.
            DetermineDeviceName()
        End Sub

        ''' <summary>
        ''' Moves the file into the archive tree and returns GetDay(StartDate) on success, or
        ''' #1/1/1980# when the file is skipped, deleted or fails to move. Each of these paths
        ''' except the two for Unknown files also sets IntFileType to NA, so FilesToDBDT leaves the
        ''' file out.
        ''' </summary>
        Public Function MoveFile(ByVal MasterDataDir As String, ByVal DataDir As String, ByVal Device As DevType, ByVal SiteName As String) As Date

            Dim DestinationDir As String = ""
            Dim DestinationFile As String = ""
            Try
                ' A StartDate still at the 1980 default turns the file into NA, so it is neither
                ' moved nor written to the table.
                If (StartDate = #1/1/1980#) Then
                    IntFileType = FileType.NA
                End If

                'If New file type is "unknown" then send if to the Unknown subdirectory
                'And log that file was unknown and was sent to the Unknown subdirectory.

                If IntFileType = FileType.NA Then
                    Return #1/1/1980#
                End If

                ' Files sorted as status logs (status NA) are not moved when the batch comes from
                ' an OSV device.
                If IntFileStatus = FileStatus.NA AndAlso Device = DevType.OSV Then
                    IntFileType = FileType.NA
                    Return #1/1/1980#
                End If

                'Set the destination directory
                DestinationDir = MasterDataDir & DirSep & Format(StartDate, "yyyy_MM_dd")

                Dim ReassignPhoneDLSLogs As Boolean = False

                If IntFileType = FileType.Unknown Then
                    ' Unknown files whose extension ends in flag are deleted rather than archived.
                    ' A failed delete is only logged, and the file is still reported as not moved.
                    If FileExt.EndsWith("flag") Then
                        Log("Removing flag file: " & Me.FileNameWithExt)
                        Try
                            File.Delete(GetLocalDrive(FullFileName))
                        Catch ex As Exception
                            Log("Unable to remove flag file: " & FullFileName)
                        End Try
                        Return #1/1/1980#
                    End If
                    ' Other unknown files go to an Unknown folder inside the date folder, with the
                    ' device name as an extra level for devices other than OSV. Exceptions from
                    ' MoveFileToUnknown reach the Catch below, which sets IntFileType to NA.
                    Select Case Device
                        Case DevType.OSV  ' Real-time files
                            MoveFileToUnknown(DestinationDir)
                        Case Else
                            MoveFileToUnknown(DestinationDir & DirSep & Device.ToString())
                    End Select
                    Return #1/1/1980#
                End If
                ' The two enum names are compared as text, without regard to case under Option
                ' Compare Text. A file whose type name differs from the batch's device name, such
                ' as an osb_ capture arriving from a PH device, goes under the master directory
                ' itself, with no date folder.
                If IntFileType.ToString <> Device.ToString Then
                    DestinationDir = MasterDataDir
                    ReassignPhoneDLSLogs = True
                End If
                'Set the destination directory
                Select Case IntFileType
                    ' OSV files stay in the date folder, or go directly into MasterDataDir when
                    ' the names differed.
                    Case FileType.OSV   ' Real-time files
                        'Real-Time files are moved directly to the event subdir

                    Case Else
                        ' Examples for a PH batch: a reassigned OSB file goes to
                        ' MasterDataDir\OpenBranch, a ph_ status log goes to the date
                        ' folder\Phone\Logs, and a ph_ capture goes to the date folder\Phone.
                        If ReassignPhoneDLSLogs Then
                            DestinationDir = DestinationDir & DirSep & GetDeviceDir(IntFileType)
                        ElseIf IntFileStatus = FileStatus.NA Then 'Is a DLS status (.log) file
                            DestinationDir = DestinationDir & DirSep & GetDeviceDir(Device) & DirSep & "Logs"
                        Else
                            DestinationDir = DestinationDir & DirSep & GetDeviceDir(Device)
                        End If
                End Select

                ' Reassigned files are still moved below and return a date, but because their type
                ' is now NA they produce no Files row.
                If ReassignPhoneDLSLogs Then
                    IntFileType = FileType.NA
                End If

                'If the Data Directory has not been created yet for the attachment to go into then create it
                If Not Directory.Exists(DestinationDir) Then
                    MkDir(GetLocalDrive(DestinationDir))  'Create the Destination Directory if it does not exist
                End If

                ' When a file of the same name already exists at the destination, the incoming
                ' copy is deleted and treated as not moved, so the first arrival is the one kept.
                DestinationFile = DestinationDir & DirSep & Me.FileNameWithExt
                If Not File.Exists(DestinationFile) Then
                    File.Move(GetLocalDrive(FullFileName), GetLocalDrive(DestinationFile))

                    ' After a move the path points to the new location, in lower case and without
                    ' GetLocalDrive applied; FilesToDBDT writes this path.
                    Me.FullFileName = DestinationFile.ToLower
                Else
                    Log("Info:  Removing duplicate file: " & FullFileName)
                    Try
                        File.Delete(GetLocalDrive(FullFileName))
                    Catch ex As Exception
                        Log("Unable to remove duplicate file: " & FullFileName)
                    End Try
                    IntFileType = FileType.NA
                    Return #1/1/1980#
                End If

                ' OSCC and OSCCE files are marked Archived once moved; other types keep their
                ' status.
                If IntFileType = FileType.OSCC Or IntFileType = FileType.OSCCE Then
                    IntFileStatus = FileStatus.Archived
                End If

                Return GetDay(StartDate)
            Catch ex As Exception
                Log("clsFiles.MoveFile -- Unable to move file: " & FullFileName)
                Log("clsFiles.MoveFile -- Will retry next batch.")
                ' Any failure in the steps above, including creating the directory or the move
                ' itself, lands here and marks the file NA, so no row is written for it.
                IntFileType = FileType.NA
                GoTo NotMoved
            End Try
            Return #1/1/1980#
NotMoved:
            Return #1/1/1980#
        End Function

        ''' <summary>
        ''' Maps a device to its archive subfolder name. Values without a special case use the enum
        ''' name as it stands.
        ''' </summary>
        Public Function GetDeviceDir(ByVal DevType As DevType) As String

            Select Case DevType
                Case DevType.OSV
                    Return "" 'in this case there is no subdirectory
                Case DevType.OSB
                    Return "OpenBranch"
                Case DevType.PH
                    Return "Phone"
                Case Else
                    Return DevType.ToString
            End Select

        End Function

        ''' <summary>
        ''' Gives the same mapping keyed by file type, which MoveFile uses when a file is reassigned
        ''' away from its batch's device.
        ''' </summary>
        Public Function GetDeviceDir(ByVal ftype As FileType) As String
            Select Case ftype
                Case FileType.OSV
                    Return "" 'in this case there is no subdirectory
                Case FileType.OSB
                    Return "OpenBranch"
                Case FileType.PH
                    Return "Phone"
                Case Else
                    Return ftype.ToString
            End Select
        End Function

        ''' <summary>
        ''' Files with the .filepart extension are left in place. If the Unknown folder already
        ''' holds a file of that name, the source is deleted instead of moved. Errors are not caught
        ''' here; when called from MoveFile they reach its Catch.
        ''' </summary>
        Public Sub MoveFileToUnknown(ByVal DataDir As String)
            If FileExt.Equals(".filepart") Then Exit Sub
            Log("Warning -- File " & FullFileName & " will be moved to the ""Unknown"" directory")

            Dim DestinationDir As String = DataDir & DirSep & "Unknown"
            'If the Data Directory has not been created yet for the attachment to go into then create it
            If Not Directory.Exists(DestinationDir) Then
                MkDir(DestinationDir)  'Create the Destination Directory if it does not exist
            End If

            Dim DestinationFile As String = DestinationDir & DirSep & FileNameWithExt
            If File.Exists(DestinationFile) Then
                KillFileNoTest(FullFileName)
            Else
                File.Move(FullFileName, DestinationFile)
                FullFileName = DestinationFile.ToLower
            End If
        End Sub
        ''' <summary>
        ''' Follows the same flow as MoveFileToUnknown, but with a Confidential folder under
        ''' DataDir.
        ''' </summary>
        Public Sub MoveFileToConfidential(ByVal DataDir As String)
            If FileExt.Equals(".filepart") Then Exit Sub
            Log("Warning -- File " & FullFileName & " will be moved to the ""Condidential"" directory")

            Dim DestinationDir As String = DataDir & DirSep & "Confidential"
            'If the Data Directory has not been created yet for the attachment to go into then create it
            If Not Directory.Exists(DestinationDir) Then
                MkDir(DestinationDir)  'Create the Destination Directory if it does not exist
            End If

            Dim DestinationFile As String = DestinationDir & DirSep & FileNameWithExt
            If File.Exists(DestinationFile) Then
                KillFileNoTest(FullFileName)
            Else
                File.Move(FullFileName, DestinationFile)
                FullFileName = DestinationFile.ToLower
            End If
        End Sub

        ''' <summary>
        ''' Reads the device and component from underscore-separated fields of the lowercased name
        ''' without its last extension; for osb_node1_comp2_x the device is node1 and the component
        ''' comp2. A name with too few fields throws IndexOutOfRangeException, which is logged, and
        ''' the fields keep their defaults or any value set before the failure.
        ''' </summary>
        Private Sub DetermineDeviceName()

            Try

                Select Case IntFileType

                    Case FileType.OSB, FileType.OSS, FileType.HMS, FileType.XPR
                        Me.FileDeviceName = Split(FileName, "_")(1)
                        Me.FileComponentID = Split(FileName, "_")(2)

                    ' For phone files both values come from field 1, so ph_abc_x gives abc for
                    ' each.
                    Case FileType.PH
                        Me.FileDeviceName = Split(Me.FileName, "_")(1)
                        Me.FileComponentID = Split(Me.FileName, "_")(1)

                    Case FileType.OSUC, FileType.OSCC, FileType.OSCCE
                        Me.FileDeviceName = Split(Me.FileName, "_")(1)
                        Me.FileComponentID = Split(Me.FileName, "_")(3)

                    ' The three prefix tests are independent, and an oprtt name matches none of
                    ' them, so it keeps the Unknown defaults. The names are already lower case, so
                    ' IgnoreCase changes nothing for osfr.
                    Case FileType.OSV
                        If Regex.IsMatch(FileName, "^osv") Then
                            Me.FileDeviceName = Split(Me.FileName, "_")(1)
                            Me.FileComponentID = Split(Me.FileName, "_")(3)
                        End If
                        If Regex.IsMatch(FileName, "^hipath") Then
                            Me.FileDeviceName = "OSV"
                            Me.FileComponentID = Split(Me.FileName, "_")(2)
                        End If
                        If Regex.IsMatch(FileName, "^osfr", RegexOptions.IgnoreCase) Then
                            Me.FileDeviceName = Split(Me.FileName, "_")(2)
                            Me.FileComponentID = Split(Me.FileName, "_")(4)
                        End If

                    ' The device is field 0. For cats names it becomes the text after the first
                    ' hyphen, so cats-lab2_x gives lab2, or RG when there is no hyphen. Names
                    ' starting with log use RG, and other RG names, such as status- files, keep
                    ' field 0 as both values.
                    Case FileType.RG
                        Me.FileDeviceName = Split(Me.FileName, "_")(0)
                        If Regex.IsMatch(FileName, "^cats") Then
                            If Split(FileDeviceName, "-").Length > 1 Then
                                FileDeviceName = Split(FileDeviceName, "-")(1)
                            Else
                                FileDeviceName = "RG"
                            End If
                            Me.FileComponentID = FileDeviceName
                        ElseIf Regex.IsMatch(FileName, "^log") Then
                            FileDeviceName = "RG"
                            FileComponentID = FileDeviceName
                        Else
                            Me.FileComponentID = Me.FileDeviceName
                        End If

                    Case FileType.CDR
                        Me.FileDeviceName = FileType.CDR.ToString
                        Me.FileComponentID = FileType.CDR.ToString

                    Case Else
                        Me.FileDeviceName = "Not found"
                        Me.FileComponentID = "Not found"

                End Select
            Catch ex As Exception
                Log("ClsFiles.DetermineDeviceName: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' The tests run in order and the first match wins, so a ph_ capture ending in twelve
        ''' digits is PH, not RG, and an oscc_ log is OSCC, not a status log. Exceptions and names
        ''' that match nothing end as Unknown with status Unknown.
        ''' </summary>
        Public Function DetermineFileType() As FileType

            Try
                ' Compressed bz2 files and names containing the listed tokens become NA, and
                ' MoveFile returns at once for NA files.
                If FileExt.Contains("bz2") Then
                    Return FileType.NA
                End If

                If Regex.IsMatch(Me.FileNameWithExt, "(prttreader|ixlaria|cdrftp)") Then
                    Return FileType.NA
                End If

                ' Matches names that start with one of the four prefixes and end in .raw with any
                ' suffix or in .log, optionally followed by .gz, as in osv_a.raw1.gz.
                If Regex.IsMatch(FileNameWithExt, "^(hipath|oprtt|osv|osfr).*\.(raw.*|log)(\.gz)?$", RegexOptions.IgnoreCase) Then
                    Return FileType.OSV
                End If

                If Regex.IsMatch(Me.FileNameWithExt, "^ph_.*\.cap(\.gz)?$") Then
                    Return FileType.PH
                End If

                ' The pattern os?b_ accepts both ob_ and osb_.
                If Regex.IsMatch(Me.FileNameWithExt, "^os?b_.*\.cap(\.gz)?$") Then
                    Return FileType.OSB
                End If

                If Regex.IsMatch(Me.FileNameWithExt, "^oss_.*\.cap(\.gz)?$") Then
                    Return FileType.OSS
                End If

                ' Any name with an underscore and twelve digits just before .cap gets the RG type,
                ' whatever its prefix.
                If Regex.IsMatch(Me.FileNameWithExt, "_\d{12}\.cap(\.gz)?$") Then
                    Return FileType.RG
                End If

                If Regex.IsMatch(Me.FileNameWithExt, "^oscc_.*\.log(\.gz)?$") Then
                    Return FileType.OSCC
                End If

                If Regex.IsMatch(Me.FileNameWithExt, "^oscce_.*\.sil(\.gz)?$") Then
                    Return FileType.OSCCE
                End If

                ' OSUC is chosen by prefix alone, with any extension, and so are HMS and XPR
                ' below.
                If Me.FileNameWithExt.StartsWith("osuc_") Then
                    Return FileType.OSUC
                End If
                If Me.FileNameWithExt.StartsWith("oscuc_") Then
                    Return FileType.OSUC
                End If
                If Me.FileNameWithExt.StartsWith("hms_") Then
                    Return FileType.HMS
                End If

                If Me.FileNameWithExt.StartsWith("xpr_") Then 'Check For Any XPR files
                    Return FileType.XPR
                End If

                If Regex.IsMatch(Me.FileNameWithExt, "\.bf(\.gz)?$") Then
                    Return FileType.CDR
                End If

                ' Status is set to NA before the prefix tests, and if none of them matches, the
                ' code below overwrites it with Unknown. Only recognised log, txt and csv files
                ' therefore keep NA, which MoveFile uses to send them to a Logs folder.
                If Regex.IsMatch(Me.FileNameWithExt, "\.(log|txt|csv)(\.gz)?$") Then
                    Me.IntFileStatus = FileStatus.NA
                    If (FileName.StartsWith("ph_")) Then
                        Return FileType.PH
                    End If
                    If Regex.IsMatch(Me.FileNameWithExt, "^os?b_") Then
                        Return FileType.OSB
                    End If
                    If Regex.IsMatch(Me.FileNameWithExt, "^oss_") Then
                        Return FileType.OSS
                    End If
                    If Regex.IsMatch(Me.FileNameWithExt, "^cats-") Then
                        Return FileType.RG
                    End If
                    If Regex.IsMatch(Me.FileNameWithExt, "^log_") Then
                        Return FileType.RG
                    End If
                    If Regex.IsMatch(Me.FileNameWithExt, "^status-") Then
                        Return FileType.RG
                    End If

                End If
            Catch ex As Exception
                Log("clsFiles.DetermineFileType", ex, "")
            End Try
            Me.IntFileStatus = FileStatus.Unknown
            Return FileType.Unknown
        End Function

    End Class

End Class
