Option Compare Text
Imports System.Threading
Imports System.IO
Imports System.Text.RegularExpressions


Public Class clsSite
    Public SiteName As String = ""
    Public RunningBatch As Boolean = False
    Public SiteDirectory As String
    Friend SiteOptions As clsBatchOptions
    Public ForceCleanUP As Boolean = False
    Public Cleaning As Boolean = False

    Private c_CheckDataBase As Boolean = True
    Private c_ReadThread As Thread
    Private c_StopSite As Boolean = False
    Private c_NextCleanup As Date = GetDay(Now.AddDays(-1))
    Private isSiteStartup As Boolean = True

    Public Sub New(ByVal Site As String, ByVal SiteDir As String)
        Log("Startup for site: " & Site)

        SiteName = Site
        SiteDirectory = SiteDir
        If Not RefreshSiteOptions() Then Return
    End Sub

    ''' <summary>
    ''' Start site processing.
    ''' </summary>
    Public Sub StartSite()
        c_StopSite = False
        RunningBatch = True
        StartThread()
    End Sub

    Friend Function GetDBPartition() As DBPartition
        Try
            ' CType does not range-check the integer, so any numeric option value passes through.
            ' Only an exception falls back to SingleDB.
            Return CType(SiteOptions.IntOpt("DBPartition"), DBPartition)

        Catch ex As Exception
            Log("Error -- Invalid DBPartion Option for Site=" & SiteName)
        End Try

        Return DBPartition.SingleDB
    End Function

    ''' <summary>
    ''' Schedule site to stop the processing.
    ''' </summary>
    Public Sub StopSite()
        ' Only a flag, which is checked after each device. Work already under way is not
        ' interrupted.
        c_StopSite = True
    End Sub

    ''' <summary>
    ''' Shutdown site and clean-up.
    ''' </summary>
    Public Sub Close()
        Log("Close Down Site=" & SiteName)
    End Sub

    ''' <summary>
    ''' Delete files from trace directories for given site
    ''' </summary>
    ''' <param name="Today">only delete files dated today.</param>
    Public Sub CleanOldData(ByVal Today As Boolean, ByVal Auto As Boolean)
        ' create utility for this
        Dim cleaner As New clsCleanSiteData(SiteOptions, SiteDirectory)
        cleaner.CleanUp(Today, Auto)
    End Sub

    ''' <summary>
    ''' Creates an asynchronous processing thread for a single
    ''' Site.
    ''' </summary>
    Private Sub StartThread()
        ' A run still in progress is never overlapped. The call just returns, with RunningBatch
        ' left true.
        If Not c_ReadThread Is Nothing Then
            If c_ReadThread.IsAlive Then Return
        End If

        RunningBatch = True

        Log("Start update for Site=" & SiteName & " db=" & SiteOptions.Opt("DBType"))

        ' fire off a thread to separate out the processing
        c_ReadThread = New Thread(AddressOf ProcessSite)

        c_ReadThread.Name = "ReadThread"
        c_ReadThread.Priority = ThreadPriority.Normal
        ' Background, so the worker never keeps the service process alive on shutdown.
        c_ReadThread.IsBackground = True


        ' delay the sites starting by a few millisecs so they don't overlap
        Thread.Sleep(CInt(Rnd()) * 200 + 10)
        ' The sleep above is either 10 or 210 ms, since CInt rounds Rnd() to 0 or 1.
        c_ReadThread.Start()
    End Sub

    ''' <summary>
    ''' Setup and process all the file types for the given Site.
    ''' </summary>
    Private Sub ProcessSite()
        Dim NumDays As Integer
        Dim StartDate As Date = Now
        Dim numFiles As Integer = 0
        ' VB keeps Static locals of an instance method per instance, so each site keeps its own
        ' full-pass flag and last full-pass time across runs. c_LastAllDays is first set on this
        ' site's first run, not at class load.
        Static ProcessAllDays As Boolean = True
        Static c_LastAllDays As Date = Now
        Dim span As TimeSpan

        ' The first run after construction always does a full rescan.
        If isSiteStartup Then
            ProcessAllDays = True
        End If

        ' A full rescan is forced only during hour 0, and only if more than 12 hours have passed
        ' since the last one. That allows at most one per night. A site first run at 23:30 has a
        ' span under 12h at midnight and skips that night's rescan, though its startup run was
        ' already a full pass.
        Select Case Now.Hour
            Case 0
                span = Now - c_LastAllDays
                If span.TotalHours > 12 Then
                    ProcessAllDays = True
                    c_LastAllDays = Now
                End If

            Case Else

        End Select
        Log("Start Process Site=" & SiteName & " with db=" & SiteOptions.Opt("DBType") & " Alldays=" & ProcessAllDays.ToString)

        For Each dev As modData.DevType In modData.DeviceList
            ' make sure the database has been reset.
            If c_CheckDataBase Then
                DataTables.CheckDB(SiteName, SiteOptions, True, False, False, dev, Date.Today)
            End If

            numFiles += SetupBatches(dev, ProcessAllDays)
        Next
        ' CheckDB runs only on this instance's first pass.
        c_CheckDataBase = False
        isSiteStartup = False
        isStartUp = False

        ' Later runs are incremental until the next midnight or restart.
        ProcessAllDays = False
        DoDailyTask()
        SiteComplete(numFiles, (Now - StartDate).TotalSeconds)
    End Sub

    Public Function SetupBatches(ByVal Device As DevType, ByVal ProcessAllDays As Boolean) As Integer
        Dim DeviceDir As String
        Dim Results As String = ""
        Dim StartDate As Date
        Dim NumFiles As Integer = 0
        Dim NumDays As Integer = 0
        Dim NumQueueFiles As Integer = 0
        Dim NumQueueReferenceFiles As Integer = 0

        DeviceDir = GetExternalFileDirforDevice(Me, Device, Results, #1/1/1980#)
        ' An empty directory means the device is not configured for this site, and nothing is done
        ' for it.
        If DeviceDir.Equals("") Then Return 0

        StartDate = Now

        ' note:  move file process is also moving all relevent XCP files for device
        '   both current and rear days
        '  then move status files
        If ProcessAllDays Then
            NumDays = ProcessAllDaysFilesAndUpdateDB(SiteOptions.OptDir("DataDir"), DeviceDir, Device, SiteName, ProcessAllDays)
        Else

            NumQueueFiles = ProcessStatusFilesAndUpdateDB(configBaseDir & DirSep & "Queue", SiteName, Device)

            ' Only the on-demand analysis site consumes import lists.
            If SiteName.ToUpper = "ONDEMANDANALYSIS" Then
                NumQueueReferenceFiles = ProcessFilesByRefAndUpdateDB(Device, SiteName, configBaseDir & DirSep & "Queue", ProcessAllDays)
            End If
            NumDays = ProcessFilesAndUpdateDB(SiteOptions.OptDir("DataDir"), DeviceDir, Device, SiteName, ProcessAllDays)

        End If

        If NumDays <> 0 Then
            Log("Moved " & NumDays & " files for Site=" & SiteName & " device=" & Device.ToString & " in " & Now.Subtract(StartDate).TotalSeconds.ToString & " seconds.")
        End If


        ' Or does not short-circuit, so RefreshSiteOptions always runs here and the options are
        ' reloaded after every device. When stopping or when config.ini is missing, no Return is
        ' reached and the function yields 0. The caller's device loop still goes on.
        If c_StopSite Or Not RefreshSiteOptions() Then
            SiteComplete(0, 0)
        Else
            Return NumDays
        End If
    End Function

    ''' <summary>
    ''' Add file to the database so we can pick up status.
    ''' </summary>
    ''' <param name="QueueDir">Directory holding the status files.</param>
    ''' <param name="SiteName">Site associated with the status files.</param>
    ''' <param name="Device">Device type for files that we are processing</param>
    Public Function ProcessStatusFilesAndUpdateDB(ByVal QueueDir As String, ByVal SiteName As String, ByVal Device As DevType) As Integer
        Dim NumUpdates As Integer = 0
        Dim Results As New clsStatusFiles(SiteOptions)

        Try
            Dim dirInfo As New DirectoryInfo(QueueDir)

            ' Only files named for this site's database and device are taken, newest creation time first. A
            ' missing queue folder is logged and yields 0.
            Dim fiEnum As IEnumerable(Of String) = (From sfi As FileInfo In (From fi As FileInfo In dirInfo.GetFiles("FileAgent_" & SiteOptions.Opt("DBName") & "_" & Device.ToString & "_*.fa").Cast(Of FileInfo)() Order By fi.CreationTime Descending) Select sfi.FullName)
            Results.AddFiles(fiEnum.ToArray)

        Catch ex As Exception
            ' purposely Eaten up because of nothing to process
            Log("ProcessStatusFilesAndUpdateDB: ", ex, "")
            Return 0
        End Try
        ' With nothing queued the database is not opened.
        If Results.c_Count = 0 Then
            Return 0
        End If

        Try
            NumUpdates = UpdateDBFilesStatus(SiteName, Device, Results)

        Catch ex As Exception
            Log("ProcessStatusFilesAndUpdateDB: Update status", ex, "")
        End Try

        Return NumUpdates
    End Function

    Public Function UpdateDBFilesStatus(ByVal sitename As String, ByVal Device As DevType, ByVal StatusFiles As clsStatusFiles) As Integer
        Dim db As DataBase = modDataBase.GetDB(sitename, SiteOptions)
        Dim retcode As Integer
        Dim toArray As String()
        Dim sqlfilter As String
        Dim count As Integer = 0

        If Not db.OpenFilesDB(SiteOptions, True, Device, Now) Then
            Log("Error -- Unable to Open Data Base for UpdateDBFilesStatus Site=" & sitename & " dev=" & Device)
            Return 0
        End If
        ' All status files of this pass share one transaction, which is only ended after the loop.
        db.BeginTransaction()
        For Each SFile As clsStatusFiles.clsStatusFile In StatusFiles.GetFiles()
            Log("Processing state file: " & SFile.FileNameWithExt)

            Dim arr
            sqlfilter = ""
            toArray = Nothing
            Dim stat As String = FileStatus.Processed.ToString
            Dim DoneByDay As Boolean = False
            Dim DBPart As DBPartition = DBPartition.ByDeviceNoDate
            Dim Starttime As System.DateTime = #1/1/1980#
            Dim NonDateStatus As Boolean = False

            ' String.Contains is ordinal and case-sensitive even under Option Compare Text, so
            ' these status tokens must appear in lowercase in the file name. Import lists are left
            ' in the queue for ProcessFilesByRefAndUpdateDB.
            If SFile.FileName.Contains("_import_") Then
                Continue For
            End If

            ' translate file types to statuses.  default to processed
            If SFile.FileName.Contains("_processed_") Then stat = FileStatus.Processed.ToString
            If SFile.FileName.Contains("_pending_") Then stat = FileStatus.Pending.ToString
            If SFile.FileName.Contains("_na_") Then stat = FileStatus.NA.ToString
            If SFile.FileName.Contains("_onhold_") Then stat = FileStatus.OnHold.ToString
            If SFile.FileName.Contains("_missing_") Then stat = FileStatus.Missing.ToString
            If SFile.FileName.Contains("_unknown_") Then stat = FileStatus.Unknown.ToString
            If SFile.FileName.Contains("_all-entries_") Then
                NonDateStatus = True
            End If
            If SFile.FileName.Contains("_daily-entries_") Then
                NonDateStatus = True
                DBPart = DBPartition.ByDayByDevice
            End If
            If SFile.FileName.Contains("_weekly-entries_") Then
                NonDateStatus = True
                DBPart = DBPartition.ByWeekByDevice
            End If

            If Not NonDateStatus Then
                Try
                    Dim vArr() As String = File.ReadAllLines(SFile.FullFileName)

                    For Each strVal As String In vArr
                        strVal = strVal.Trim()
                        If Integer.TryParse(strVal, 0) Then
                            ' In VB a String compared to Nothing with = counts Nothing as "", so
                            ' the first valid code starts the list without a leading comma.
                            ' Example: lines "12", "x", "7" give "12,7" and one log line for "x".
                            If sqlfilter = Nothing Then
                                sqlfilter = strVal
                            Else
                                sqlfilter &= "," & strVal
                            End If
                        Else
                            Log("Info -- " & SFile.FileNameWithExt & " has invalide HSCode value: " & strVal)
                        End If
                    Next
                Catch ex As Exception
                    Log("Error -- Problem parsing status file: " & SFile.FileNameWithExt)
                    ' A status file that cannot be read stays in the queue and is tried again next
                    ' run.
                    Continue For
                End Try
                ' add in the filter on hscode so we apply to just those files
                ' in the most frequent use case
                sqlfilter = "UPDATE `Files` set status = '" & stat & "', processeddate = '" _
                            & Format(SFile.FileDate, "yyyy-MM-dd HH:mm:ss") & "' where HSCode in (" & sqlfilter & ");"
            Else
                ' read the date of the file and pick that off to use the filter
                ' now change to filter by date
                Dim m As Match = Regex.Match(SFile.FileNameWithExt, "(\d{4}-\d{2}-\d{2})")
                ' With no yyyy-MM-dd in the name, Starttime keeps its 1980-01-01 default and that
                ' day or week is targeted.
                If m.Success Then
                    Dim datestring As String = m.Groups(0).Value
                    Try
                        Starttime = Format(CDate(datestring), "yyyy-MM-dd")
                    Catch ex As Exception
                        Log("Warning -- Invalid queue files date string, " & SFile.FileNameWithExt)
                    End Try
                End If
                ' for now we are only using weekly and daily entries
                Select Case DBPart
                    ' Weekly ranges run Sunday to Saturday. A Wednesday gives diff 3, so the range
                    ' starts three days earlier and ends six days after that Sunday.
                    Case DBPartition.ByWeekByDevice
                        Dim diff As Integer = Starttime.DayOfWeek - DayOfWeek.Sunday
                        Starttime = Starttime.AddDays(-diff)
                        Dim EndTime As Date = Starttime.AddDays(6)

                        sqlfilter = "UPDATE `Files` set status = '" _
                            & stat & "' where Status <> 'NA' and date(File_date) between '" & Format(CDate(Starttime), "yyyy-MM-dd") & "' and '" & Format(CDate(EndTime), "yyyy-MM-dd") & "';"

                    Case DBPartition.ByDayByDevice
                        sqlfilter = "UPDATE `Files` set status = '" _
                            & stat & "' where Status <> 'NA' and date(File_date) = '" & Format(CDate(Starttime), "yyyy-MM-dd") & "';"

                    ' _all-entries_ leaves DBPart at ByDeviceNoDate and lands here: every non-NA
                    ' row gets the status.
                    Case Else ' DBPartion.SingleDB
                        sqlfilter = "UPDATE `Files` set status = '" _
                            & stat & "' where Status <> 'NA';"
                End Select
            End If

            ' A result of 0 or more deletes the status file. NotFound or NA leaves it in the queue
            ' untouched. Any other negative code hands it to MoveFiletoTemp.
            retcode = db.Execute(sqlfilter, False)
            If retcode >= 0 Then
                ' it did something
                File.Delete(SFile.FullFileName)
            Else
                If retcode = DBReturnCode.NotFound Or retcode = DBReturnCode.NA Then
                    ' file was not found and should not be processed by this agent.
                Else
                    ' file probably never got to the database.
                    ' try to process again
                    SFile.MoveFiletoTemp()
                End If
            End If
        Next
        db.EndTransaction()
        db.Close()

        Return count
    End Function


    ''' <summary>
    ''' Process all the files for a given device type for a given site
    ''' in the known directories for the device type.
    ''' </summary>
    ''' <param name="MasterDataDir">Trace Data directory of the site</param>
    ''' <param name="DeviceDir">Device Data Directory for the site.</param>
    ''' <param name="Device">Device type for file reading</param>
    ''' <param name="SiteName">Site associated with the files</param>
    ''' <param name="ProcessAlldays">If set to true, no files are processed here.</param>
    ''' <returns>Number of files moved.</returns>
    Public Function ProcessFilesAndUpdateDB(ByVal MasterDataDir As String, ByVal DeviceDir As String, ByVal Device As DevType, ByVal SiteName As String, ByVal ProcessAlldays As Boolean) As Integer
        Dim unProcessList As String()
        Dim count As Integer = 0

        Dim Files As New clsFiles(SiteOptions)
        Dim doneDate As System.DateTime
        unProcessList = Nothing

        If Not ProcessAlldays Then
            Try

                ' Make sure there are no files that are stuck in the -1 partition 
                ' Going to cause som many to be deleted unfortunately
                ' need to do this first as we will get some files associated with
                ' references for ondemandanalysis
                Files.AddFiles(Directory.GetFiles(DeviceDir, "*"), False)

                For Each file As clsFiles.clsFile In Files.GetFiles
                    doneDate = New Date(1980, 1, 1)
                    doneDate = file.MoveFile(MasterDataDir, DeviceDir, Device, SiteName)
                    ' MoveFile returns 1980-01-01 when a file was not moved. Only other dates
                    ' count as moved.
                    If doneDate <> #1/1/1980# Then
                        count += 1
                    End If
                Next
            Catch ex As Exception
                Log("ProcessFilesAndUpdateDB: ", ex, "")
            End Try

            ' PostBatch still runs after a failed move loop, with whatever files were added before
            ' the error.
            Try
                PostBatch(SiteName, Device, Files)
            Catch ex As Exception
                Log("ProcessFilesAndUpdateDB: PostBatch", ex, "")
            End Try
        End If

        Return count
    End Function

    ''' <summary>
    ''' Process the new files. Most always come from the queue directory
    ''' </summary>
    ''' <remarks>Must be from the current day. will pick up all historical files for the aux files.</remarks>
    Public Function ProcessFilesByRefAndUpdateDB(ByVal Device As DevType, ByVal SiteName As String, ByVal QueueDir As String, ByVal ProcessAlldays As Boolean) As Integer
        Dim count As Integer = 0
        Dim Files As New clsFiles(SiteOptions)

        If Not ProcessAlldays Then
            Try
                Dim dirInfo As New DirectoryInfo(QueueDir)
                ' This pattern matches import lists from any site for this device. Each line is a
                ' path, and paths that no longer exist are dropped.
                Dim fiEnum As IEnumerable(Of String) = (From sfi As FileInfo In (From fi As FileInfo In dirInfo.GetFiles("FileAgent_*_" & Device.ToString & "_import_*.fa").Cast(Of FileInfo)() Order By fi.CreationTime Descending) Select sfi.FullName)

                For Each FN As String In fiEnum.ToArray
                    If File.Exists(FN) Then
                        Dim arr As String()
                        arr = File.ReadAllLines(FN)
                        For Each ref As String In arr
                            If File.Exists(ref) Then
                                Files.AddReferenceFile(ref)
                            End If
                        Next
                        Try
                            ' The import list is deleted once read, including when some paths in
                            ' it were missing.
                            File.Delete(FN)
                        Catch ex As Exception
                            Log("ProcessStatusFilesAndUpdateDB: ", ex, "")
                        End Try
                    End If
                Next

            Catch ex As Exception
                Log("ProcessStatusFilesAndUpdateDB: ", ex, "")
                Return 0
            End Try

            count = Files.GetFiles.Count
            Try
                PostBatch(SiteName, Device, Files)
            Catch ex As Exception
                Log("ProcessFilesByRefAndUpdateDB: PostBatch", ex, "")
            End Try

        End If

        Return count
    End Function

    ''' <summary>
    ''' Process all previously unprocessed files for Device type 
    ''' </summary>
    Public Function ProcessAllDaysFilesAndUpdateDB(ByVal MasterDataDir As String, ByVal DeviceDir As String, ByVal Device As DevType, ByVal SiteName As String, ByVal ProcessAlldays As Boolean) As Integer
        Dim StartDirectory As String
        Dim foundFiles As String()
        Dim count As Integer = 0
        Dim Files As New clsFiles(SiteOptions)
        ' Only day folders dated strictly after today minus CleanDaysinRear are resynchronised.
        Dim startdate As Date = GetDay(Now).Subtract(TimeSpan.FromDays(SiteOptions.IntOpt("CleanDaysinRear")))
        Dim sdir As String()
        Dim unProcessedFiles As String()
        Dim dir As String
        Dim d As Date

        foundFiles = Nothing

        If Not Directory.Exists(MasterDataDir) Then
            Log("Error:  Tracedata directory, " & MasterDataDir & ", for Site=" & SiteName & " does not exist!")
            Return count
        End If

        If ProcessAlldays Then

            Log("Info -- Processing all days for Site=" & SiteName & " device=" & Device.ToString)
            Log("        It may take a few minutes to complete database - filesystem synchronisation.")
            Try
                ' Only subfolders whose names begin with "20" are treated as day folders.
                sdir = Directory.GetDirectories(MasterDataDir, "20*")
                Array.Reverse(sdir)
            Catch ex As Exception
                Log("ProcessAllDaysFilesAndUpdateDB: ", ex, "")
            End Try


            For Each dir In sdir
                d = GetDateFromPathName(dir)

                If d > startdate Then
                    '  need to use the batchFiledir so we map files correctly
                    '   to the Batches / BatchID in the database.
                    ' this is the directory that holds all the xcp files.
                    StartDirectory = GetBatchFileDirforDevice(MasterDataDir, SiteName, Device, d)
                    ' Days with no batch directory for this device are skipped.
                    If StartDirectory = "" Then Continue For

                    unProcessedFiles = getUnProcessedFiles(SiteName, StartDirectory, Device, System.IO.Path.GetFileName(dir))

                    If unProcessedFiles.Length <> 0 Then
                        Files.AddFiles(unProcessedFiles, True)

                        ' correct for possible changes in file type for non-xcp files.
                        For Each F As clsFiles.clsFile In Files.GetFiles
                            ' Files whose type does not match the device being processed are
                            ' posted with type NA.
                            If F.IntFileType.ToString <> Device.ToString Then
                                F.IntFileType = FileType.NA
                            End If
                        Next

                        Try
                            PostBatch(SiteName, Device, Files)
                        Catch ex As Exception
                            Log("ProcessAllDaysFilesAndUpdateDB: PostBatch", ex, "")
                        End Try
                    End If
                End If
            Next

        End If

        Return count
    End Function

    Private Sub PostBatch(ByVal sitename As String, ByVal Device As DevType, ByVal Files As clsFiles)
        Dim db As DataBase = modDataBase.GetDB(sitename, SiteOptions)
        Dim MaxId As Integer
        Dim dt As DataTable
        Dim count As Integer = 0

        ' The database is opened with the options held in the Sites registry for this name, not
        ' this instance's SiteOptions field.
        If Not db.OpenFilesDB(Sites.GetSite(sitename).SiteOptions, True, Device, Now) Then
            Log("Error -- Unable to Open Data Base for PostBatchActions Site=" & sitename & " dev=" & Device)
            Return
        End If
        ' MaxId is the next auto-increment value, the first free Index. For example, 101 gives
        ' 101, and FilesToDBDT numbers the new rows from there.
        MaxId = db.GetAutoIncrement("Files")

        ' need to take all the files that are going to be processed and
        ' load them into the Base for sitename
        dt = DataTables.InitDT(dbTable.Files)
        Files.FilesToDBDT(dt, MaxId)

        '  Need to add the files to the DB and make sure they are marked properly.
        db.BeginTransaction()
        db.DTtoDB(dt)
        db.EndTransaction()
        db.Close()

    End Sub

    ''' <summary>
    ''' Check all the files in folder and return all the files that
    ''' have not been processed in the database.
    ''' </summary>
    ''' <param name="folder">Directory to scan for Intercall files.</param>
    ''' <returns>Intercall files that have not been processed.</returns>
    ''' <remarks>Could be slow.  Make multi-threaded with differnt set for each thread.</remarks>
    Private Function getUnProcessedFiles(ByVal SiteName As String, ByVal folder As String, ByVal Device As DevType, ByVal D As String) As String()
        Dim UnProcessed As New List(Of String)
        Dim files As String()
        Dim searchstr As String
        Dim ActualSite As clsSite
        Dim FilePath As String
        Dim count As Integer
        Dim lFiles As String()
        Dim maxID As Integer
        Dim issqlite As Boolean
        Dim db As DataBase
        Dim filelist As DataTable
        Dim dblist As New List(Of String)
        Dim unproclist As List(Of String)
        Dim ind As Integer
        Dim xFiles As String()
        Dim xPath As String
        Dim ossFiles As String()
        Dim ossPath As String


        Try

            searchstr = ""
            If Directory.Exists(folder) Then
                files = Directory.GetFiles(folder, "*")
            End If
            ' If folder is missing, files stays Nothing and the first Union or Length throws. The
            ' handler below then returns an empty list and the day is skipped.
            If Directory.Exists(folder & "\Logs") Then
                lFiles = Directory.GetFiles(folder & "\Logs", "*")
                files = files.Union(lFiles).ToArray
            End If
            If Device = DevType.OSS Then
                ' OSS also scans oss_* files in the sibling OpenBranch folder and its Logs
                ' subfolder.
                xPath = Path.GetDirectoryName(folder) & DirSep & "OpenBranch"
                If Directory.Exists(xPath) Then
                    xFiles = Directory.GetFiles(xPath, "oss_*")
                    files = files.Union(xFiles).ToArray
                End If
                If Directory.Exists(xPath & "\Logs") Then
                    xFiles = Directory.GetFiles(xPath & "\Logs", "oss_*")
                    files = files.Union(xFiles).ToArray
                End If
            End If
            If files.Length = 0 Then
                Log("Info -- getUnProcessFiles -- no files to process for " & folder)
                Return UnProcessed.ToArray
            End If
            Array.Sort(files)

            ' try to limit the request by filtering new files only
            ActualSite = Sites.GetSite(SiteName)
            If Device = DevType.CDR Then
                searchstr = FormSQL("Select %cFile from %t% where %cDevice = 'CDR'", "Files")
                ' Only rows whose file_date matches the folder name are fetched. The folder name
                ' must be in yyyy_MM_dd form, and quotes in it are doubled.
                searchstr &= " and strftime('%Y_%m_%d',file_date) = '" & Replace(D, "'", "''") & "'"
            ElseIf Device = DevType.OSV Then
                searchstr = FormSQL("Select %cFile from %t% where %cDevice = 'OSV'", "Files")
                searchstr &= " and strftime('%Y_%m_%d',file_date) = '" & Replace(D, "'", "''") & "'"
            Else
                searchstr = FormSQL("Select %cFile from %t%", "Files")
                searchstr &= " where strftime('%Y_%m_%d',file_date) = '" & Replace(D, "'", "''") & "'"
            End If

            db = GetDB(SiteName, ActualSite.SiteOptions)

            If Not db.OpenFilesDB(ActualSite.SiteOptions, True, Device, Now) Then
                Log("Error -- Unable to Open Database for getUnProcessFiles Site=" & SiteName & " dev=" & Device)
                Return UnProcessed.ToArray
            End If

            maxID = db.GetAutoIncrement("Files") - 1

            filelist = db.DBtoDT(searchstr, "Files")

            ' SQLite DBs may may have to be removed from SQLite.
            db.Close()

            '  Make a object to search with a reduced set
            Dim dblistv As New List(Of String)
            Dim tempstr As String
            For Each row As DataRow In filelist.Rows
                ' Both sides are lowercased and the list is sorted with the default comparer that
                ' BinarySearch also uses. A file counts as known only if the stored name equals
                ' its full lowercased path.
                tempstr = row.Item(0).ToString.ToLower
                dblistv.Add(tempstr)
            Next
            ' Sort to invoke binary search.
            dblistv.Sort()

            count = 0

            For i As Integer = 0 To files.Length - 1
                If files(i).ToLower.EndsWith(".flag") Then
                    Continue For
                End If

                Select Case Device
                    Case DevType.XPR
                        ' XPR files are dated by last write time. All others are dated by the time
                        ' parsed from their name, and only files of day D are kept.
                        If Format(File.GetLastWriteTime(files(i)), "yyyy_MM_dd") <> D Then
                            Continue For
                        End If

                    Case Else
                        ' get the date from the file name
                        If Format(GetTimefromFN(Path.GetFileName(files(i))), "yyyy_MM_dd") <> D Then
                            Continue For
                        End If
                End Select

                ind = dblistv.BinarySearch(files(i).ToLower())
                If ind < 0 Then
                    UnProcessed.Add(files(i))
                    count += 1
                End If

            Next
            If UnProcessed.Count > 0 Then
                Log("Found " & UnProcessed.Count & " name=" & ActualSite.SiteOptions.Opt("DBName"))
            End If

            Return UnProcessed.ToArray

        Catch ex As Exception
            ' Any failure returns no files, so that day is left for a later full pass.
            Log("clsFileBroker.getUnProcessFiles ", ex, "Name=" & SiteName)
            UnProcessed.Clear()
            Return UnProcessed.ToArray
        End Try
    End Function

    Private Sub SiteComplete(ByVal NumFiles As Integer, ByVal Seconds As Double)
        Dim Message As String

        ' Cleared before the stop check, so a stopped site also reports not running.
        RunningBatch = False
        If c_StopSite Then
            Log("Site=" & SiteName & " stopped.")
            Return
        End If

        Message = "Complete Site Batches for Site=" & SiteName & " with " & NumFiles & " files in " & Format(Seconds, "###0.00") & " Seconds"
        Log(Message)

        RunningBatch = False
    End Sub

    Private Sub DoDailyTask()
        ' Cleanup starts only during hour 1, once c_NextCleanup has passed, and only when options
        ' are loaded.
        If Now.Hour = 1 And Now >= c_NextCleanup And Not SiteOptions Is Nothing Then
            ForceCleanUP = True
        End If

        If ForceCleanUP Then
            ' ForceCleanUP stays set, so this site tries again on its next run while another site
            ' is cleaning.
            If Sites.AnySiteCleaning() Then Return
            ForceCleanUP = False

            Cleaning = True

            ' run the cleanup tasks of moving files and deleting old ones.
            Log("Do Cleanup Actions - Delete Old Data")
            CleanOldData(False, True)

            ' The next cleanup is tied to the day after now, so together with the hour check it
            ' runs at most once per day.
            c_NextCleanup = GetDay(Now.AddHours(24))

            Cleaning = False
        End If
    End Sub
    Public Function RefreshSiteOptions() As Boolean
        Dim confdesc As String
        ' SiteDirectory is joined without a separator, so it must already end with one.
        Dim configdat As String = SiteDirectory & "config.ini"

        If IO.File.Exists(configdat) Then
            ' A new options object replaces the old one on each call. When config.ini is missing,
            ' the previous SiteOptions is kept.
            SiteOptions = New clsBatchOptions(
                  "Text,DBName,Data Base Name" &
                "|Text,IP,IP Address DB|Text,UserName,User Name|Text,Password,Password" &
                "|Combo,DBType,Data Base Type,MYSQL,SQLite" &
                "|TextBrowse,DataDir,Master Data Dir" &
                "|TextBrowse,AuxRGDirectory,RG Data Dir" &
                "|TextBrowse,AuxPhoneDirectory,Phones Data Dir" &
                "|TextBrowse,OBDirectory,Branch Data Dir" &
                "|TextBrowse,OSSDirectory,SBC Data Dir" &
                "|TextBrowse,OSUCDirectory,UC Data Dir" &
                "|TextBrowse,HMSDirectory,Media Server Dir" &
                "|TextBrowse,XPRDirectory,XPR Data Dir" &
                "|TextBrowse,OSCCDirectory,OSCC Data Dir" &
                "|TextBrowse,OSCCEDirectory,OSCCE Data Dir" &
                "|TextBrowse,CDRDirectory,CDR Data Dir" &
                "|TextBrowse,DBConfigPath,Database Dir" &
                "|Number,DaysinRear,Days in Rear,10" &
                "|Number,CleanDaysinRear,Clean Days in Rear,10" &
                "|Number,DBPartition,DB Partition Type,0" &
                "|Number,VacuumDataBase,,Vacuum Database,0")
            SiteOptions.InitOptions(configdat, False, False)
            Return True
        Else
            confdesc = "Error -- Unable to find configuration file for Site=" & SiteName & " fn=" & configdat
            Log(confdesc)
        End If
        Return False
    End Function

End Class
