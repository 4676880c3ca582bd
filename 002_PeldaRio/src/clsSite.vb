' Runs one monitored site: it loads the site's config.ini into SiteOptions, owns the site's log
' file, and repeatedly runs a processing pass on a background read thread. Each pass goes over
' DeviceList; for each device it collects the days to handle (from moved raw files in legacy mode,
' otherwise from the Files database plus existing day folders) and then runs clsBatchforLogs
' batches for each day. Timer is expected to be called periodically from outside. It restarts the
' thread immediately after a pass that produced events, or after a short countdown when a pass
' found nothing. StopSite sets c_StopSite, which the batch loops check, and Timer then clears
' Started once the thread has ended. Status text and counters go into the shared StatusLine row
' while holding a lock on Sites.
Option Compare Text
Imports System.Text

''' <summary>
''' Most members assume a successful RefreshSiteOptions in the constructor. When config.ini is
''' missing, the object is left without options and is never added to Sites.SiteStatus.
''' </summary>
Public Class clsSite
    Public SiteName As String = ""
    Public StatusLine As DataRow
    Public Logger As clsLogger
    ''' <summary>
    ''' Set by StartSite and cleared by Timer once the read thread has ended with a stop requested;
    ''' InitDB polls it to wait for the stop.
    ''' </summary>
    Public Started As Boolean = False
    ''' <summary>
    ''' True from StartThread until SiteComplete, that is, while a processing pass is in progress on
    ''' the read thread.
    ''' </summary>
    Public RunningBatch As Boolean = False
    Public SiteDirectory As String
    Friend SiteOptions As clsBatchOptions
    ''' <summary>
    ''' Set by DoDailyTask in the 3 o'clock hour, and possibly by outside callers since it is
    ''' public. It stays set until a cleanup actually runs in Automatic mode.
    ''' </summary>
    Public ForceCleanUP As Boolean = False
    Public Cleaning As Boolean = False
    Public FixCallIDs As clsFixCallIDs

    ''' <summary>
    ''' Column indexes into StatusLine, from Site=0 through Last_MediaServer=5. St.Site also serves
    ''' as the "no date column" marker in UpdateFileData.
    ''' </summary>
    Private Enum St As Integer
        Site
        Status
        Sec_File
        Last_Symphonia
        Last_WebClient
        Last_MediaServer
    End Enum
    Private c_LogFile As String = ""
    Private c_CheckDataBase As Boolean = True
    Private c_CDRFirstTime As Boolean = True
    Private c_PID As Integer
    ''' <summary>
    ''' Event count of the last finished pass as written by SiteComplete; -1 means a restart is
    ''' already under way. Timer reads it to choose between restarting at once and waiting.
    ''' </summary>
    Private c_LastRunCount As Integer = -1
    ''' <summary>
    ''' Countdown of Timer ticks before the next pass; -1 means no countdown is active.
    ''' </summary>
    Private c_WaitCount As Integer = -1
    Private c_ReadThread As System.Threading.Thread
    Private c_RunningAvg As New clsRunningAverage(50)
    Private c_Batch As clsBatchforLogs
    Private c_StopSite As Boolean = False
    ''' <summary>
    ''' Next moment the daily cleanup may run, as checked by DoDailyTask. It starts from the day
    ''' before construction, so the first pass in the 3 o'clock hour qualifies.
    ''' </summary>
    Private c_NextCleanup As Date = GetDay(Now.AddDays(-1))
    Private c_CallAssociationCallID As clsIntList
    Private c_isSiteStartup As Boolean = False
    Public c_isRAMDrive As Boolean = False
    ''' <summary>
    ''' SiteDir is joined directly with file names here and in RefreshSiteOptions, so it must
    ''' already end with a directory separator.
    ''' </summary>
    Public Sub New(ByVal Site As String, ByVal SiteDir As String, Optional ByVal RAMDriveUsage As Boolean = False)
        Log("Startup for site ->" + Site)
        SiteName = Site
        SiteDirectory = SiteDir
        c_isRAMDrive = RAMDriveUsage

        c_LogFile = SiteDirectory & AppName + ".log"
        ' String.Equals is case-sensitive even under Option Compare Text, so only the exact
        ' spelling "Manual" selects temp.txt as the log.
        If SiteName.Equals("Manual") Then
            c_LogFile = SiteDirectory & "temp.txt"
        End If

        Logger = New clsLogger(Nothing, c_LogFile)

        FixCallIDs = New clsFixCallIDs

        ' Without a config file the constructor stops here, so the site is never registered with
        ' Sites.SiteStatus.
        If Not RefreshSiteOptions(RAMDriveUsage) Then
            Exit Sub
        End If
        c_CallAssociationCallID = New clsIntList
        Sites.SiteStatus.AddSite(Me)
        SiteLog("Startup of Site with IXLARIA " + Version())
    End Sub

    ''' <summary>
    ''' Clears any earlier stop request before starting, so a site stopped by StopSite can be
    ''' started again.
    ''' </summary>
    Public Sub StartSite()
        Started = True
        c_StopSite = False
        StartThread()
    End Sub
    ''' <summary>
    ''' Recreates the site's databases, optionally stopping a running site first with the user's
    ''' consent. The wait loop runs 21 times with a 0.5-second delay, about 10.5 seconds in total,
    ''' and relies on Timer to clear Started once the read thread ends.
    ''' </summary>
    Friend Function InitDB(ByVal d As DateTime) As Boolean
        If Started Then
            If MsgBox("Must Stop Site in order to clean up database -- Do you want to stop?" + vbNewLine + vbNewLine + "Note: Site will automatcially restart, after a few seconds", MsgBoxStyle.OkCancel, "ReCreate DB") <> MsgBoxResult.Ok Then
                Log("User did not want to stop running batch for " + SiteName)
                Return (False)
            End If
            c_StopSite = True
            Dim i As Integer
            For i = 0 To 20
                Delay(0.5)
                If Not Started Then
                    Exit For
                End If
            Next
            If Started Then
                MsgBox("Unable to stop site in 10 seconds -- Stop all sites and try again", MsgBoxStyle.Critical)
                Return (False)
            End If
        End If

        ' Only *.db3 files whose names start with the site name plus an underscore are deleted;
        ' the prefix check is done in lower case on both sides.
        Dim DBNameFiles() As String = System.IO.Directory.GetFiles(SiteOptions.Opt("DBConfigPath") & DirSep & SiteOptions.Opt("DBName"), "*.db3")
        For Each site_db_file As String In DBNameFiles

            If System.IO.Path.GetFileName(site_db_file.ToLower).StartsWith(SiteName.ToLower + "_") Then
                If Not KillFileNoTest(site_db_file) Then

                    MsgBox("Unable to delete file " + site_db_file + " the file is probably in use." + vbNewLine + "Please get out Data Base Viewer" + vbNewLine + vbNewLine + "-- Activity will be stopped --", MsgBoxStyle.Critical)
                    Return (False)
                End If
            End If
        Next
        ' With a single-database partition, one CheckDB call covers every device, so the loop
        ' stops after the first entry of DeviceList.
        For Each DevTypeT As DevType In DeviceList
            DataTables.CheckDB(SiteName, SiteOptions, False, True, False, DevTypeT, d)
            If GetDBPartition() = DBPartition.SingleDB Then Exit For
        Next
        Return (True)
    End Function
    ''' <summary>
    ''' Falls back to SingleDB if reading the DBPartition option throws, so callers always get a
    ''' value.
    ''' </summary>
    Friend Function GetDBPartition() As DBPartition
        Try
            Return (CType(SiteOptions.IntOpt("DBPartition"), DBPartition))
        Catch ex As Exception
            Log("Error -- Invalid DBPartion Option for site=" + SiteName)
        End Try
        Return (DBPartition.SingleDB)
    End Function
    ''' <summary>
    ''' Both flags are needed: bt_StopBatch is checked inside the running batch object, and
    ''' c_StopSite is checked by the day loops in SetupBatches and by Timer.
    ''' </summary>
    Public Sub StopSite()
        If c_Batch IsNot Nothing Then
            c_Batch.bt_StopBatch = True
        End If
        c_StopSite = True
    End Sub

    Public Sub Close()

        SiteLog("Close Down Site")
        If Logger IsNot Nothing Then
            Logger.Close()
        End If
        Sites.SiteStatus.RemoveSite(SiteName)

    End Sub
    ''' <summary>
    ''' Messages starting with "Wait ", "Stopped" or "Process" only update the status column and are
    ''' not written to the site log, which keeps the countdown from flooding the log. Exit Sub
    ''' inside SyncLock still releases the lock.
    ''' </summary>
    Public Sub UpdateStatus(ByVal s As String)

        SyncLock Sites
            StatusLine(St.Status) = s
            If s.StartsWith("Wait ") Or s.StartsWith("Stopped") Or s.StartsWith("Process") Then Exit Sub
            SiteLog(s)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Maps the device to its date column: OSUC to Last_Symphonia, WebC to Last_WebClient, HMS to
    ''' Last_MediaServer. Any other device leaves ind at St.Site, so no date column is written for
    ''' it.
    ''' </summary>
    Public Sub UpdateFileData(ByVal DeviceType As DevType, ByVal [Date] As Date, ByVal FileName As String, ByVal FileCount As Integer, ByVal TotalFiles As Integer, ByVal Seconds As Double, ByVal FileLen As Long, ByVal MiscData As String)

        Dim ind As St
        If DeviceType = DevType.OSUC Then
            ind = St.Last_Symphonia
        End If
        If DeviceType = DevType.WebC Then
            ind = St.Last_WebClient
        End If
        If DeviceType = DevType.HMS Then
            ind = St.Last_MediaServer
        End If

        SyncLock Sites
            If ind <> St.Site Then StatusLine(ind) = [Date]
            Dim s As String = DeviceType.ToString + " " + CStr(FileCount) + " of " + CStr(TotalFiles)
            StatusLine(St.Status) = s
            ' Passes this file's seconds to c_RunningAvg and shows the value it returns with two
            ' decimals.
            StatusLine(St.Sec_File) = Format(c_RunningAvg.Average(CSng(Seconds)), "#0.00")
            SiteLog("Processed " + FileName + " with " + CStr(FileLen) + " bytes in " + Format(Seconds, " ##.## ") + "seconds " + MiscData)

        End SyncLock
    End Sub

    Public Sub SiteLog(ByVal s As String)
        If Logger IsNot Nothing Then
            Logger.log(s)
        End If
    End Sub

    Public Sub CleanOldData(ByVal Today As Boolean, ByVal Auto As Boolean)
        Dim clean As New clsCleanSiteData(SiteOptions, SiteDirectory)
        clean.CleanUp(Today, Auto)
    End Sub

    ''' <summary>
    ''' Periodic driver of the restart cycle. The logger is flushed on even counts. When the read
    ''' thread has ended: an active countdown is decremented, and a pending stop clears Started.
    ''' Otherwise, a pass with events (c_LastRunCount &gt; 0) or an expired countdown restarts the
    ''' thread and resets both counters to -1. A pass with 0 events starts a new countdown instead.
    ''' </summary>
    Public Sub Timer(ByVal Count As Long)
        Try

            If Logger IsNot Nothing And Count Mod 2 = 0 Then
                Logger.Flush(Count)
            End If

            ' Nothing happens until StartSite has created the first thread.
            If c_ReadThread IsNot Nothing Then
                If Not c_ReadThread.IsAlive Then
                    If c_WaitCount > 0 Then
                        c_WaitCount = c_WaitCount - 1
                        If c_StopSite Then
                            UpdateStatus("Stopped")
                            Started = False
                        Else
                            UpdateStatus("Wait " + CStr(c_WaitCount) + " seconds")
                        End If
                    Else
                        If c_StopSite Then
                            Started = False
                            Exit Sub
                        End If
                        ' Resetting c_LastRunCount to -1 before StartThread keeps the following
                        ' c_LastRunCount = 0 test from also arming a countdown on this tick.
                        If c_LastRunCount > 0 Or c_WaitCount = 0 Then
                            c_LastRunCount = -1
                            c_WaitCount = -1

                            StartThread()
                        End If
                        If c_LastRunCount = 0 Then
                            ' The = operator compares without case under Option Compare Text, so a
                            ' manual site of any casing stops after a pass that found nothing.
                            If SiteName = "Manual" Then
                                Started = False
                                Exit Sub
                            End If
                            ' Rnd() is in [0,1), so 5*Rnd()+10 lies in [10,15) and Int gives a
                            ' wait of 10 to 14 ticks.
                            c_WaitCount = CInt(Int(5 * Rnd() + 10))
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Log("clsSite", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Refuses to start a second thread while the current one is alive, so at most one pass per
    ''' site runs from here.
    ''' </summary>
    Private Sub StartThread()
        If c_ReadThread IsNot Nothing Then
            If c_ReadThread.IsAlive Then Exit Sub
        End If

        RunningBatch = True
        Log("Start update for Site " + SiteName + " db=" + SiteOptions.Opt("DBType"))

        c_ReadThread = New System.Threading.Thread(AddressOf ProcessSite)
        c_ReadThread.Name = "ReadThread"
        c_ReadThread.Priority = Threading.ThreadPriority.Normal
        c_ReadThread.IsBackground = True
        UpdateStatus("Start Site Thread")
        ' CInt(Rnd()) rounds to 0 or 1, so the pause before starting is either 10 or 210
        ' milliseconds.
        Threading.Thread.Sleep(CInt(Rnd()) * 200 + 10)
        c_ReadThread.Start()

    End Sub

    ''' <summary>
    ''' One full pass over all devices, run on the read thread. Its event total and duration are
    ''' handed to SiteComplete, which Timer then uses to decide when to run again.
    ''' </summary>
    Private Sub ProcessSite()
        Dim ProcessSiteStart As Date = Now
        Dim events As Integer = 0


        ' Static locals in an instance method are kept per site object. AllDays is true on the
        ' first pass and again once more than 8 hours have passed since LastRunTime, which is only
        ' moved forward when that happens.
        Static AllDays As Boolean = True
        Static LastRunTime As Date = Now
        If (Now - LastRunTime).TotalHours > 8 Then
            AllDays = True
            LastRunTime = Now
        End If

        Log("Start Process Site " + SiteName + " with db=" + SiteOptions.Opt("DBType") + " Alldays=" + AllDays.ToString)

        For Each DevType As DevType In DeviceList
            ' c_CheckDataBase is true only for the first pass of this object, so table checks and
            ' the pending-file scan run once per object lifetime.
            If c_CheckDataBase Then
                DataTables.CheckDB(SiteName, SiteOptions, True, False, False, DevType, Date.Today) ' sets up tables that we are going to use for this site
            End If
            If c_CheckDataBase Then
                updateDBPendingFiles(SiteOptions, DevType, Now)
            End If

            events += SetupBatches(DevType, AllDays)

        Next
        c_CheckDataBase = False
        AllDays = False


        ' Runs after every device is done, so the cleanup never overlaps this site's batches.
        DoDailyTask()

        SiteComplete(events, (Now - ProcessSiteStart).TotalSeconds)
        c_CheckDataBase = False

    End Sub

    ''' <summary>
    ''' Collects the dates to process for one device, then runs batches for each date until a batch
    ''' returns 0, the running total exceeds MaxFilePerDevice, or a stop is requested. Returns the
    ''' number of items processed, which ProcessSite adds up as events.
    ''' </summary>
    Public Function SetupBatches(ByVal Device As DevType, ByVal ProcessAllDays As Boolean) As Integer
        Dim DeviceDir As String = ""
        DeviceDir = GetExternalFileDirforDevice(Me, Device, DeviceDir, #1/1/1980#)
        ' An empty directory result means this device is not set up for the site, so it is skipped
        ' with 0 events before c_Batch is replaced.
        If DeviceDir.Equals("") Then
            Return (0)
        End If
        c_Batch = New clsBatchforLogs

        Dim DateList As New List(Of Date)

        Dim x As Integer

        Dim MasterDataDir As String = SiteOptions.OptDir("DataDir")
        If MasterDataDir.Equals("") Then
            Log("Error -- No Master Data Dir for site=" + SiteName + " stopping -- no data will be processeed")
            Return (0)
        End If

        ' Example: with CleanDaysinRear = 10, CleanDate is the day value ten days before today,
        ' and only day folders strictly later than that are added below.
        Dim CleanDate As Date = GetDay(Now).Subtract(TimeSpan.FromDays(SiteOptions.IntOpt("CleanDaysinRear")))

        Dim LegacyMode As Boolean = SiteOptions.BoolOpt("LegacyMode", False)

        If c_isSiteStartup Then
            For Each DevTypeT As DevType In DeviceList
                Dim DBNameFiles() As String = Nothing
                Try
                    Dim _dbpartition As Integer = SiteOptions.IntOpt("DBPartition")
                    Dim dbpartition As DBPartition = CType(_dbpartition, DBPartition)
                    Dim VendorDBSuffix As String = ""
                    Select Case DevTypeT
                        Case DevType.WebC
                            VendorDBSuffix = "_" + DevType.OSUC.ToString
                        Case Else
                            VendorDBSuffix = "_" + DevTypeT.ToString
                    End Select
                    Select Case dbpartition
                        Case DBPartition.ByDayByDevice, DBPartition.ByWeekByDevice

                            DBNameFiles = System.IO.Directory.GetFiles(SiteOptions.Opt("DBConfigPath") & DirSep & SiteName, SiteName + VendorDBSuffix + "_20*.db3")
                            Array.Reverse(DBNameFiles)
                            For Each dbfile As String In DBNameFiles
                                Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(dbfile, "(\d{4})_(\d{2})_(\d{2})")
                                If m.Success Then
                                    Dim DateT As New Date(CInt(m.Groups(1).Value), CInt(m.Groups(2).Value), CInt(m.Groups(3).Value))
                                    DataTables.CheckDB(SiteName, SiteOptions, True, False, False, Device, DateT)
                                End If
                            Next
                        Case Else
                            DataTables.CheckDB(SiteName, SiteOptions, True, False, False, Device, Date.Today)
                    End Select

                Catch ex As Exception
                    Log(ex.ToString)
                End Try
            Next
        End If
        c_isSiteStartup = False

        ' Legacy mode gets its dates by moving raw files out of the device directory. Otherwise
        ' the dates come from the Files database, and a yyyy_MM_dd folder is made for each one.
        If LegacyMode Then
            DateList = MoveAnyNewFiles(MasterDataDir, DeviceDir, Device, SiteName)
        Else
            DateList = getDatesFromDB(SiteOptions, Device)
            For Each DT As Date In DateList
                If Not System.IO.Directory.Exists(MasterDataDir & DirSep & Format(DT, "yyyy_MM_dd")) Then
                    MkDir(MasterDataDir & DirSep & Format(DT, "yyyy_MM_dd"))
                End If
            Next
        End If

        ' Day folders are scanned on AllDays passes, or on every pass outside legacy mode. The
        ' listing order is reversed before the loop, and dates already in DateList are not added
        ' twice.
        If (ProcessAllDays Or Not LegacyMode) And IO.Directory.Exists(MasterDataDir) Then
            Dim DataDirs() As String = IO.Directory.GetDirectories(MasterDataDir, "20*")
            Array.Reverse(DataDirs)
            For Each d As String In DataDirs
                If Device = DevType.OSUC Then
                    If Not System.IO.Directory.Exists(d & DirSep & "OSUC") Then
                        MkDir(d & DirSep & "OSUC")
                    End If
                End If
                If Device = DevType.HMS Then
                    If Not System.IO.Directory.Exists(d & DirSep & "HMS") Then
                        MkDir(d & DirSep & "HMS")
                    End If
                End If
                If Device = DevType.XPR Then
                    If Not System.IO.Directory.Exists(d & DirSep & "XPR") Then
                        MkDir(d & DirSep & "XPR")
                    End If
                End If
                ' WebC is the only device whose folder is not created here; day folders lacking
                ' OSUC_Webc are skipped for it.
                If Device = DevType.WebC Then
                    If Not System.IO.Directory.Exists(d & DirSep & "OSUC_Webc") Then
                        Continue For
                    End If
                End If
                Dim DT As Date = GetDateFromPathName(d)
                If Not DateList.Contains(DT) And GetDay(DT) > CleanDate Then
                    DateList.Add(DT)
                End If

            Next
        End If

        ' Options are reloaded every pass so config edits take effect. A missing config or a stop
        ' request ends this device with 0 events.
        If Not RefreshSiteOptions(c_isRAMDrive) Or c_StopSite Then
            Return (0)
        End If

        Dim Result As Integer = 0

        If DateList.Count > 0 Then Log("Will Process Batches for " + CStr(DateList.Count) + " days " + JoinDates(DateList))

        ' A missing or non-positive MaxFilePerDevice falls back to 200.
        Dim MaxBatchSize As Integer = SiteOptions.IntOpt("MaxFilePerDevice")
        If MaxBatchSize <= 0 Then MaxBatchSize = 200

        For Each d As Date In DateList
            Do
                ' Loop While x treats a nonzero count as True, so a day is repeated until a batch
                ' returns 0. The cap applies to the running total across all days. Example with
                ' cap 200: returns of 150 and then 100 give 250, which ends that day. Every later
                ' day then still gets one call before its own loop exits.
                x = c_Batch.RunSiteBatchAutomatic(Device, Me, d)
                Result += x
                If Result > MaxBatchSize Then
                    Exit Do
                End If
                If c_StopSite Then
                    Exit Do
                End If
            Loop While x
            If c_StopSite Then
                Exit For
            End If
        Next d
        Return (Result)
    End Function
    ''' <summary>
    ''' Sorts each raw file in DeviceDir by its detected type. Symphonia files are moved only for
    ''' OSUC or HMS, WebClient files only for WebC, and Xpressions files only for XPR. Unknown files
    ''' go to junk whatever the device. Returns the distinct dates that MoveFile reported.
    ''' </summary>
    Public Function MoveAnyNewFiles(ByVal MasterDataDir As String, ByVal DeviceDir As String, ByVal Device As DevType, ByVal SiteName As String) As Generic.List(Of Date)
        Dim DateList As New List(Of Date)
        Dim RawFiles As New clsFiles_UC(Nothing)

        Try
            RawFiles.AddFiles(System.IO.Directory.GetFiles(DeviceDir, "*"))

            For Each FileD As clsFile_UC In RawFiles.Files


                ' 1/1/1980 marks "no file moved" and is never added to the result.
                Dim d As Date = #1/1/1980#
                Select Case FileD.FileType
                    Case FileType.Symphonia, FileType.Symphonia_V6
                        If Device = DevType.OSUC Or Device = DevType.HMS Then
                            FileD.GetStartEndDates()
                            d = FileD.MoveFile(MasterDataDir, DeviceDir, Device, SiteName)
                        End If
                    Case FileType.WebClient
                        If Device = DevType.WebC Then

                            FileD.GetStartEndDates()
                            d = FileD.MoveFile(MasterDataDir, DeviceDir, Device, SiteName)
                        End If

                    Case FileType.Xpressions
                        If Device = DevType.XPR Then
                            FileD.GetStartEndDates()
                            d = FileD.MoveFile(MasterDataDir, DeviceDir, Device, SiteName)

                        End If

                    Case FileType.Unknown
                        FileD.MoveFiletoJunk(DeviceDir)
                End Select
                If d <> #1/1/1980# And Not DateList.Contains(d) Then
                    DateList.Add(d)
                End If

            Next
        Catch ex As Exception
            ' On an exception the dates gathered so far are still returned.
            Log("MoveAnyNewFiles", ex, "")
        End Try
        Return (DateList)
    End Function

    ''' <summary>
    ''' Finds today's processed files that still exist on disk but have no row in the AuxFiles
    ''' table, and hands them to ARtoFileAgent as "Pending". The WebC case does nothing and returns
    ''' the Boolean default, False.
    ''' </summary>
    Private Function updateDBPendingFiles(ByVal options As clsBatchOptions, ByVal dType As DevType, ByVal D As Date) As Boolean
        Select Case dType
            Case DevType.WebC
            Case Else
                Try


                    Dim S As String = ""
                    Dim AL As String = ""
                    Dim BLSU As String = ""

                    Dim FileTableName As String = "Files"
                    Dim AuxFileTableName As String = "AuxFiles"
                    Dim AuxFileColumn As String = "File"

                    S = FormSQL("Select %cFile,%cFile_Date from %t%", FileTableName) + " where "

                    AL = FormSQL("Select %cFile from %t%", AuxFileTableName) + " where "
                    ' Both queries match rows by formatting file_date as year_month_day, the same
                    ' pattern Format(D, "yyyy_MM_dd") produces.
                    AL = AL + " strftime('%Y_%m_%d',file_date) = '" + Format(D, "yyyy_MM_dd") + "'"

                    S = S + " strftime('%Y_%m_%d',file_date) = '" + Format(D, "yyyy_MM_dd") + "' and status='Processed'"
                    S = S + " order by `File_Date` asc"
                    AL = AL + " order by `" + AuxFileColumn + "` desc"

                    Dim Name As String = options.Opt("DBName")

                    Dim db_ixlaria As DataBase = GetDB(Name, options)
                    ' The AuxFiles list comes from the site database opened for date D, while the
                    ' processed-file list comes from the separate files database opened for today.
                    If Not db_ixlaria.OpenDB(options, False, dType, D) Then
                        Log("Error -- Unable to Open DB for Batch=" & Name & " opt=" & options.AllOpts)
                        Return (False)
                    End If

                    Dim dt_auxFiles As DataTable = db_ixlaria.DBtoDT(AL, FileTableName)
                    db_ixlaria.Close()

                    Dim Name_master As String = options.Opt("DBName")
                    Dim db_master As DataBase = GetDB(Name_master, options)
                    If Not db_master.OpenFilesDB(options, False, dType, Date.Today) Then
                        Log("Error -- Unable to Open Files DB for Batch=" & Name_master & " opt=" & options.AllOpts)
                        Return (False)
                    End If
                    Dim dt_Files As DataTable = db_master.DBtoDT(S, FileTableName)
                    db_master.Close()

                    Dim FileList_ixlaria_files As New List(Of String)
                    For Each dr As DataRow In dt_auxFiles.Rows
                        FileList_ixlaria_files.Add(System.IO.Path.GetFileName(dr.Item(0).ToString).ToLower)
                    Next
                    ' BinarySearch below needs a sorted list. Distinct keeps the first occurrence
                    ' of each name in order, so the list stays sorted after duplicates are
                    ' removed.
                    FileList_ixlaria_files.Sort()
                    FileList_ixlaria_files = FileList_ixlaria_files.Distinct.ToList

                    Dim FileList_files_pending As New List(Of String)

                    For Each dr As DataRow In dt_Files.Rows


                        ' Lower-casing the full path matches the lower-cased names in the aux
                        ' list; only the file-name part is compared.
                        Dim FileName As String = dr.Item(0).ToString.ToLower
                        If System.IO.File.Exists(FileName) Then
                            If FileList_ixlaria_files.BinarySearch(System.IO.Path.GetFileName(FileName)) < 0 Then
                                FileList_files_pending.Add(FileName)
                            End If
                        End If

                    Next

                    If FileList_files_pending.Count > 0 Then
                        ARtoFileAgent(FileList_files_pending.ToArray, options.Opt("DBName"), dType, "Pending")
                    End If


                    Return (True)

                Catch ex As Exception
                    Log("clsBatch.updateDBPendingFiles ", ex, "Name=" + options.Opt("DBName"))
                    Return (False)
                End Try

        End Select
    End Function
    ''' <summary>
    ''' Returns the distinct days in the Files table within CleanDaysinRear days of now, newest
    ''' first. For example, a value of 10 becomes DATE('now','-10 day') in the SQL. Any failure
    ''' yields an empty list, so the caller then relies only on the day-folder scan.
    ''' </summary>
    Private Function getDatesFromDB(ByVal Siteoptions As clsBatchOptions, ByVal dType As DevType) As List(Of Date)
        Dim FileDates As New Generic.List(Of Date)
        Dim S As String = ""

        Dim FileTableName As String = "Files"

        S = FormSQL("Select distinct date(file_date) as FileDate from %t%", FileTableName) + " where DATE(File_Date) >= DATE('now','-" + Siteoptions.Opt("CleanDaysinRear") + " day') order by Filedate DESC"


        Try

            Dim Name As String = Siteoptions.Opt("DBName")
            Dim db_ixlaria As DataBase = GetDB(Name, Siteoptions)

            If Not db_ixlaria.OpenFilesDB(Siteoptions, False, dType, Date.Today) Then
                Log("Error -- Unable to Open DB for Batch=" & Name & " opt=" & Siteoptions.AllOpts)
                Return (FileDates)
            End If

            Dim CallDT As DataTable = db_ixlaria.DBtoDT(S, FileTableName)
            db_ixlaria.Close()

            For Each CallRow As DataRow In CallDT.Rows

                ' SQLite date() returns text in year-month-day order, which is why the exact
                ' "yyyy-MM-dd" pattern is used to parse it.
                Dim D As Date = DateTime.ParseExact(CallRow.Item(0).ToString, "yyyy-MM-dd", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat)
                FileDates.Add(D)
            Next
            Return (FileDates)


        Catch ex As Exception
            Log("clsSite.getDatesFromDB", ex, "Name=" + Siteoptions.Opt("DBName"))
            FileDates.Clear()
            Return (FileDates)
        End Try
    End Function
    ''' <summary>
    ''' Stores the event count for Timer's restart decision. When no device created a batch, it
    ''' returns before any status update.
    ''' </summary>
    Private Sub SiteComplete(ByVal Events As Integer, ByVal Seconds As Double)
        RunningBatch = False
        c_LastRunCount = Events
        If c_Batch Is Nothing Then Exit Sub
        If c_StopSite Or c_Batch.bt_StopBatch Then
            Log("Site " + SiteName + " stopped")
            UpdateStatus("Stopped")
            Exit Sub
        End If
        ' The Integer is converted to Boolean, so a pass with 0 events leaves the status and log
        ' untouched.
        If Events Then
            Dim s As String = "Complete Site Batches for " + SiteName + " with " + CStr(Events) + " events in " + Format(Seconds, "###0.00") + " Seconds"
            Log(s)
            UpdateStatus(s)
        End If
        RunningBatch = False
    End Sub

    ''' <summary>
    ''' Cleanup becomes due in the 3 o'clock hour once c_NextCleanup has been reached. It waits
    ''' while another site is cleaning, keeping ForceCleanUP set so a later pass retries. It runs
    ''' only in Automatic mode.
    ''' </summary>
    Private Sub DoDailyTask()
        If Now.Hour = 3 And Now >= c_NextCleanup And SiteOptions IsNot Nothing Then
            ForceCleanUP = True
        End If
        If ForceCleanUP Then
            If Sites.AnySiteCleaning Then
                Exit Sub
            End If
            If MasterMode = ProgramMode.Automatic Then
                ForceCleanUP = False
                Cleaning = True
                Log("Do Cleanup Actions - Delete Old Data and Process Hung Contexts")
                ' For the by-device partition modes no data cleanup is done, but c_NextCleanup is
                ' still pushed forward.
                Select Case CType(SiteOptions.IntOpt("DBPartition"), DBPartition)
                    Case DBPartition.ByWeekByDevice, DBPartition.ByDayByDevice
                    Case Else
                        CleanOldData(False, True)
                End Select
                c_NextCleanup = GetDay(Now.AddHours(24))
                Cleaning = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds SiteOptions from the field description string and config.ini in SiteDirectory on
    ''' every call. Returns False only when that file is missing, in which case the previous
    ''' SiteOptions object is kept.
    ''' </summary>
    Public Function RefreshSiteOptions(Optional ByVal RAMDriveUsage As Boolean = False) As Boolean
        Dim ConfigFile As String = SiteDirectory & "config.ini"

        If IO.File.Exists(ConfigFile) Then
            SiteOptions = New clsBatchOptions("Combo,Profile,Site,Default|Space,,|Text,IP,IP Address DB|Text,UserName,User Name|Text,Password,Password|Text,DBName,Data Base Name|Combo,DBType,Data Base Type,MYSQL,SQLite|TextBrowse,DataDir,Master Data Dir|TextBrowse,OSUCDirectory,UC Data Dir|TextBrowse,HMSDirectory,Media Server Dir|TextBrowse,XPRDirectory,Xpressions Dir|Text,SIPRegExp,SIP Log SIP Msgs Matching|Text,Opt_Dump_Register_Regexp,RegExp for SIP Registers|Text,Opt_Dump_SIP_Regexp,RegExp for SIP Messages|Text,DBConfigPath,Database Dir|Number,DaysinRear,Days in Rear,10|Number,FilesEachCycle,Files Each Cycle,200|Number,CleanDaysinRear,Clean Days in Rear,10|Number,MinNumberofFiles,Min Number of Files,1|Check,MakeCapandEventFiles,,Make CAP and Event File|Check,AgeRTTFiles,,Age RTT Files|Check,DoPerformanceCollection,,Enable V5+ Performance Collection,0|Check,enablePerformanceThreshold,,Perf Values Based upon Thresholds,1|Check,Opt_Save_Info_Messages,,Save Info Messages,1|Check,Opt_Save_Options,,Save Options Messages,1|Check,SubNotifytoDB,,Save Subscribe - Notify in DB,1|Check,Opt_Save_DNB_Star_2x,,Save DNB's with *2x,1|Check,Opt_Show_Phone_Codecs,,Save Phone Codecs in Log,0|Check,Opt_Slow_Cleanup,,Do a Slow Cleanup of the DataBase,0|Number,DBPartition,DB Partition Type,0|Number,VacuumDataBase,Vacuum Database,0|Number,LegacyMode,Legacy Mode,0|Number,RAMDriveUsage,Use RAM Drive,0|Number,Opt_BelvabexTest,Options - Testing,0")
            SiteOptions.InitOptions(ConfigFile, False, False, RAMDriveUsage)
            Return (True)
        Else
            Dim t As String = "Error -- Unable to find configuration file for Site=" + SiteName + " fn=" + ConfigFile
            Log(t)
            Return (False)
        End If

    End Function

    ''' <summary>
    ''' Writes every table of the site's database to tbl-&lt;table&gt;.csv in SiteDirectory, and a
    ''' table,count summary to db-Tables.csv under AppPath. The Finally block closes the database
    ''' even if a write fails, and an open failure simply returns.
    ''' </summary>
    Public Sub SiteDBDump(ByVal Device As DevType, ByVal d As Date)
        Dim db As DataBase = GetDB(SiteName, SiteOptions)
        If Not db.OpenDB(SiteOptions, False, Device, d) Then
            Exit Sub
        End If
        Dim CountText As New StringBuilder
        CountText.AppendLine("Table,Count")
        Try
            For Each t As String In db.GetTables()
                CountText.AppendLine(t + "," + CStr(db.Count(t)))
                DTtoCSV(db.DBtoDT(QuoteColumnName(t)), SiteDirectory + "tbl-" + t + ".csv")

            Next
            IO.File.WriteAllText(AppPath + "db-Tables.csv", CountText.ToString)
        Finally
            db.Close()
        End Try
    End Sub

End Class
