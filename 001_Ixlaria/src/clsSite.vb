' Runs the monitoring work for one site, from loading its config.ini options to processing its
' trace files on a background read thread. The thread works through each device type and date,
' runs a batch per directory, and writes progress into a shared status row. Timer must be called
' repeatedly from outside. It flushes the log and, once the thread has ended, either restarts it
' at once or counts down a short wait before restarting. StopSite and InitDB only raise
' c_StopSite. Started is cleared later, by Timer, after the thread has finished. Every write to
' StatusLine is made under SyncLock Sites. Option Compare Text makes = and <> on strings in this
' file case-insensitive, for example SiteName = "Manual"; String.Equals and StartsWith are not
' affected by it.
Option Compare Text

Imports System.Text.RegularExpressions

Public Class clsSite
    Public SiteName As String = ""
    ''' <summary>
    ''' Its columns are indexed by the St enum values cast to integers. This class writes to it only
    ''' while holding SyncLock Sites.
    ''' </summary>
    Public StatusLine As DataRow
    Public Logger As clsLogger
    Private c_LogFile As String = ""
    Private c_SiteOptions As clsBatch.clsBatchOptions
    Private c_CheckDataBase As Boolean = True
    Public Started As Boolean = False
    Public RunningBatch As Boolean = False
    Public SiteDirectory As String
    Public SiteIntervalData As clsInterval
    Public SiteBranchIntervalData As clsBranchInterval
    Public SitePerformanceData As clsPerformance
    Public SiteMGCPData As clsMGCP
    Public ForceCleanUP As Boolean = False
    Public Cleaning As Boolean = False
    Private c_CDRFirstTime As Boolean = True
    Public Registers As clsRegisters
    Private c_PID As Integer
    Public SIPLogger As clsBatch.clsSIPLogger
    Public FileBroker As clsFileBroker
    ''' <summary>
    ''' Holds -1 while no finished run is waiting to be handled. SiteComplete sets it to the number
    ''' of events the run processed, and Timer reads it to choose between an immediate restart and a
    ''' wait.
    ''' </summary>
    Private c_LastRunCount As Integer = -1
    ''' <summary>
    ''' Countdown in Timer ticks. -1 means no wait is pending, a positive value is still counting
    ''' down, and 0 means the wait has ended and the thread should restart.
    ''' </summary>
    Public c_WaitCount As Integer = -1
    ''' <summary>
    ''' The members are used as positional column indexes into StatusLine, so their order must match
    ''' the column order of that row.
    ''' </summary>
    Private Enum St
        Site
        Status
        Sec_File
        Last_RTT
        Last_RG
        Last_Phone
        Last_OB
        Last_SBC
        Last_CDR

    End Enum
    Private c_ReadThread As Threading.Thread
    ''' <summary>
    ''' Smooths the seconds-per-file figure shown in the Sec_File column.
    ''' </summary>
    Private c_RunningAvg As New clsRunningAverage(50)
    ''' <summary>
    ''' Holds the most recently created batch. StopSite sets its stop flag, and SiteComplete reads
    ''' it to tell a stopped run from a finished one.
    ''' </summary>
    Private c_Batch As clsBatch
    ''' <summary>
    ''' Cooperative stop request. It is set by StopSite and InitDB, and checked by DoBatch,
    ''' ProcessSite and Timer.
    ''' </summary>
    Private c_StopSite As Boolean = False
    Public FixCallIDs As clsFixCallIDs
    Public DeferredDBUpdate As New clsDeferedDBUpdate
    Public FileMoveDirs As New Generic.List(Of String)
    Public isReprocessFiles As Boolean = False
    ''' <summary>
    ''' If RefreshSiteOptions fails, the constructor returns early. The interval, performance,
    ''' register and MGCP objects are then left unset, and the site is never added to
    ''' Sites.SiteStatus.
    ''' </summary>
    Public Sub New(ByVal Site As String, ByVal SiteDir As String, Optional RAMDriveUsage As Boolean = False)
        Log("Startup for site ->" & Site)
        SiteName = Site
        SiteDirectory = SiteDir
        c_isRAMDrive = RAMDriveUsage
        c_LogFile = SiteDirectory & AppName & ".log"
        ' String.Equals compares ordinally, so only this exact casing switches the log to
        ' temp.txt.
        If (SiteName.Equals("Manual")) Then
            c_LogFile = SiteDirectory & "temp.txt"
        End If
        Logger = New clsLogger(Nothing, c_LogFile)
        FixCallIDs = New clsFixCallIDs
        If Not RefreshSiteOptions(RAMDriveUsage) Then
            Exit Sub
        End If

        c_CallAssociationCallID = New clsIntList()
        SiteIntervalData = New clsInterval()
        SiteBranchIntervalData = New clsBranchInterval()
        SitePerformanceData = New clsPerformance()
        Registers = New clsRegisters()
        SiteMGCPData = New clsMGCP()
        Sites.SiteStatus.AddSite(Me)
        SiteLog("Startup of Site with IXLARIA " & Version)
    End Sub

    ''' <summary>
    ''' Clears any earlier stop request first, so that a site stopped before can run again.
    ''' </summary>
    Public Sub StartSite()
        Started = True
        c_StopSite = False
        StartThread()

    End Sub

    ''' <summary>
    ''' A running site must be stopped before its databases are recreated. After asking the user, it
    ''' sets c_StopSite and polls Started, which Timer clears once the read thread has ended.
    ''' CheckDB is then called for each device with the given date.
    ''' </summary>
    Friend Function InitDB(ByVal d As Date) As Boolean
        If Started Then
            If MsgBox("Must Stop Site in order to clean up database -- Do you want to stop?" & vbCrLf & vbCrLf & "Note: Site will automatcially restart, after a few seconds", MsgBoxStyle.OkCancel, "ReCreate DB") <> MsgBoxResult.Ok Then
                Log("User did not want to stop running batch for " & SiteName)
                Return False
            End If

            c_StopSite = True

            'we need to make sure that we stop the threads, so we don't have an inconsistent database
            For i As Integer = 0 To 20
                Delay(0.5)
                If Not Started Then Exit For
            Next

            If Started Then
                MsgBox("Unable to stop site in 10 seconds -- Stop all sites and try again", MsgBoxStyle.Critical)
                Return False
            End If
        End If

        For Each t In DeviceList
            'create necessary db3 files -- when site starts, it initializes the db
            DataTables.CheckDB(SiteName, c_SiteOptions, False, True, False, t, d)
            ' With a single-database partition, one CheckDB call covers every device, so the loop
            ' stops after the first device.
            If GetDBPartition() = DBPartition.SingleDB Then Exit For
        Next

        Return True
    End Function

    ''' <summary>
    ''' Falls back to SingleDB when the option cannot be read or converted.
    ''' </summary>
    Friend Function GetDBPartition() As DBPartition
        Try
            Return CType(c_SiteOptions.IntOpt("DBPartition"), DBPartition)
        Catch ex As Exception
            Log("Error -- Invalid DBPartion Option for site=" & SiteName)
        End Try
        Return DBPartition.SingleDB
    End Function

    ''' <summary>
    ''' Does not end the thread. The running batch and DoBatch see the flags and return, and Timer
    ''' clears Started later.
    ''' </summary>
    Public Sub StopSite()
        If c_Batch IsNot Nothing Then
            c_Batch.bt_StopBatch = True
        End If
        c_StopSite = True
    End Sub

    Public Sub Close()
        SiteLog("Close Down Site")
        If Logger IsNot Nothing Then Logger.Close()
        Sites.SiteStatus.RemoveSite(SiteName)
    End Sub


    ''' <summary>
    ''' Status text starting with "Wait " or "Stopped" is written only to the status row. This keeps
    ''' the per-tick countdown messages from Timer out of the site log.
    ''' </summary>
    Public Sub UpdateStatus(ByVal s As String)
        SyncLock Sites
            StatusLine(St.Status) = s
            If s.StartsWith("Wait ") Or s.StartsWith("Stopped") Then Exit Sub
            SiteLog(s)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only H8K, RG, PH, OSB and OSS are mapped to a Last_ column. Sec_File shows the running
    ''' average rather than this file's own time.
    ''' </summary>
    Public Sub UpdateFileData(ByVal DeviceType As DevType, ByVal [Date] As DateTime, ByVal FileName As String, ByVal FileCount As Integer, ByVal TotalFiles As Integer, ByVal Seconds As Double, ByVal FileLen As Integer, ByVal MiscData As String)


        Dim eCode As Integer
        If DeviceType = DevType.H8K Then eCode = St.Last_RTT
        If DeviceType = DevType.RG Then eCode = St.Last_RG
        If DeviceType = DevType.PH Then eCode = St.Last_Phone
        If DeviceType = DevType.OSB Then eCode = St.Last_OB
        If DeviceType = DevType.OSS Then eCode = St.Last_SBC

        SyncLock Sites
            StatusLine(eCode) = [Date]
            Dim Data As String = DeviceType.ToString & " " & FileCount & " of " & TotalFiles
            StatusLine(St.Status) = Data
            StatusLine(St.Sec_File) = Format(c_RunningAvg.Average(Seconds), "#0.00")

            SiteLog("Processed " & FileName & " with " & FileLen & " bytes in " & Format(Seconds, " ##.## ") & "seconds " & MiscData)
        End SyncLock
    End Sub

    Public Sub UpdateCDRData(ByVal [Date] As DateTime, ByVal TotalFiles As Integer, ByVal Seconds As Double)
        SyncLock Sites
            StatusLine(St.Last_CDR) = [Date]
            Dim Data As String = "CDR " & TotalFiles & " Files"
            StatusLine(St.Status) = Data
            SiteLog("Processed " & TotalFiles & " cdrs, in " & Format(Seconds, " ##.## ") & "seconds ")
        End SyncLock
    End Sub

    Public Sub SiteLog(ByVal s As String)
        If Logger IsNot Nothing Then
            Logger.log(s)
        End If
    End Sub

    Public Sub CleanOldData(ByVal Today As Boolean, ByVal Auto As Boolean)
        Dim d As New clsCleanSiteData(c_SiteOptions)
        d.CleanUp(Today, Auto)

    End Sub

    ''' <summary>
    ''' Nothing happens here until StartThread has created the thread, and nothing happens while it
    ''' is alive. After it ends, each call either handles a stop, counts down c_WaitCount, or
    ''' restarts the thread.
    ''' </summary>
    Public Sub Timer(ByVal Count As Long)
        Try
            ' The log is flushed on every even tick count.
            If Logger IsNot Nothing And (Count Mod 2 = 0) Then
                Logger.Flush(Count)
            End If
            ' The empty Then branch is deliberate: while the thread is missing or still running
            ' there is nothing to schedule.
            If c_ReadThread Is Nothing OrElse c_ReadThread.IsAlive() Then
            Else
                If c_WaitCount > 0 Then
                    c_WaitCount -= 1
                    If c_StopSite Then
                        UpdateStatus("Stopped")
                        Started = False
                        Exit Sub
                    Else
                        UpdateStatus("Wait " & c_WaitCount & " seconds")
                    End If
                Else
                    If c_StopSite Then
                        Started = False
                        Exit Sub
                    End If

                    ' For example, a run that processed 37 events leaves c_LastRunCount at 37, so
                    ' the next tick restarts at once. A wait that has counted down to 0 also
                    ' restarts here. Both counters are reset to -1, which makes the idle check
                    ' below skip on this tick.
                    If c_LastRunCount > 0 Or c_WaitCount = 0 Then
                        Log("Start - Thread for " & SiteName & " Last Count=" & c_LastRunCount)
                        c_LastRunCount = -1
                        c_WaitCount = -1
                        StartThread()
                    End If

                    ' An idle run puts the Manual site into the stopped state. Any other site
                    ' waits before trying again.
                    If c_LastRunCount = 0 Then
                        If SiteName = "Manual" Then
                            Started = False
                            Exit Sub
                        End If
                        ' Rnd returns a value in [0,1), so 5*Rnd+10 lies in [10,15) and Int gives
                        ' a wait of 10 to 14 ticks.
                        c_WaitCount = CInt(Int(5 * Rnd() + 10))


                    End If
                End If

            End If
        Catch ex As Exception
            Log("clsSite", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Starts one day back, so the first check during hour 1 already passes the date test.
    ''' </summary>
    Private c_NextCleanup As Date = GetDay(Now.AddDays(-1))
    Private c_CallAssociationCallID As clsIntList
    Private c_isSiteStartup As Boolean = True
    Public c_isRAMDrive As Boolean = False

    ''' <summary>
    ''' Runs at the end of every read-thread pass. Cleanup is triggered during hour 1 once
    ''' c_NextCleanup has passed, or whenever ForceCleanUP is already set. It only proceeds in
    ''' Automatic mode and when no other site is cleaning; otherwise ForceCleanUP stays set and is
    ''' tried again on the next pass.
    ''' </summary>
    Private Sub DoDailyTask()
        If Now.Hour = 1 And Now >= c_NextCleanup And c_SiteOptions IsNot Nothing Then ForceCleanUP = True
        If ForceCleanUP Then
            If Sites.AnySiteCleaning Then Exit Sub
            If MasterMode = ProgramMode.Automatic Then
                ForceCleanUP = False
                Cleaning = True
                lg.log("Options for " & SiteName & " -> " & c_SiteOptions.AllOpts)
                Log("Do Cleanup Actions - Delete Old Data and Process Hung Contexts")

                'maybe we can speed this up executing it from the site thread
                CleanOldData(False, True)
                Dim con As New clsSIPContext(c_SiteOptions)
                con.UpdateSIPContexts(False)
                ' Moves the next allowed cleanup a day ahead, so later passes within the same hour
                ' do not repeat it.
                c_NextCleanup = GetDay(Now.AddHours(24))
                Cleaning = False
            End If
        End If
    End Sub

    Private Sub StartThread()

        ' Calling this while the thread is alive does nothing, so Timer and StartSite cannot start
        ' a second reader.
        If c_ReadThread IsNot Nothing AndAlso c_ReadThread.IsAlive Then Exit Sub
        RunningBatch = True
        Log("Start update for Site " & SiteName & " db=" & c_SiteOptions.Opt("DBType"))
        c_ReadThread = New Threading.Thread(AddressOf ProcessSite)
        c_ReadThread.Name = "ReadThread"
        c_ReadThread.Priority = Threading.ThreadPriority.Normal
        ' A background thread does not keep the process alive on exit.
        c_ReadThread.IsBackground = True


        UpdateStatus("Start Site Thread")
        Threading.Thread.Sleep(CInt(Rnd()) * 200 + 10)
        c_ReadThread.Start()

    End Sub
    ''' <summary>
    ''' Body of the read thread. On the first run it checks the databases, then reloads the options,
    ''' then batches files for each device and date, and finally runs the daily task. Every exit
    ''' path calls SiteComplete, which records the count that Timer acts on.
    ''' </summary>
    Private Sub ProcessSite()


        Dim StartTime As DateTime = Now
        Dim Cnt As Integer = 0
        Dim DeviceCount As Integer = 0
        Dim TotalCount As Integer = 0
        ' Static locals in an instance method persist per instance across runs. AllDays is True on
        ' the first run and again whenever more than 8 hours have passed since it was last reset.
        Static AllDays As Boolean = True

        Dim dbName As String = c_SiteOptions.Opt("DBName")

        Dim legacyMode = c_SiteOptions.BoolOpt("LegacyMode", False)

        Static AllDaysToDateTime As Date = Now
        Dim ts = Now - AllDaysToDateTime
        If ts.TotalHours > 8 Then
            AllDays = True
            AllDaysToDateTime = Now
        End If

        ' A config whose DBName differs from the site name stops the run at once with a count of
        ' 0. The Manual site is exempt from this check.
        If SiteName <> "Manual" AndAlso SiteName <> dbName Then
            'something wrong here that needs to be fixed
            Log("Error -- Site Names do not match Name=" & SiteName & " DBName=" & dbName)
            SiteComplete(0, 0)
            Exit Sub
        End If

        Log("Start Process Site " & SiteName & " with db=" & c_SiteOptions.Opt("DBType") & " Alldays=" & AllDays.ToString)

        ' Happens once per instance. For per-device partitions, every dated db3 file found for the
        ' device is checked, using the yyyy_MM_dd date taken from its path. Other modes check only
        ' today's database.
        If c_isSiteStartup Then
            For Each dType In DeviceList
                Dim l() As String = Nothing

                Try

                    Dim partition As Integer = c_SiteOptions.IntOpt("DBPartition")
                    Dim partitionMode As DBPartition = CType(partition, DBPartition)
                    Dim deviceNAme As String = ""

                    Select Case dType
                        ' H8K, CDR and SIPContext files use the bare site name. Other devices add
                        ' "_" and the device name to the file name pattern.
                        Case DevType.H8K, DevType.CDR, DevType.SIPContext
                            deviceNAme = ""
                        Case Else
                            deviceNAme = "_" & dType.ToString
                    End Select

                    Select Case partitionMode
                        Case DBPartition.ByWeekByDevice, DBPartition.ByDayByDevice
                            l = System.IO.Directory.GetFiles(c_SiteOptions.Opt("DBConfigPath") & DirSep & SiteName, SiteName.ToLower & deviceNAme & "_20*.db3")
                            Array.Reverse(l)

                            For Each fn In l
                                Dim Match As Match = System.Text.RegularExpressions.Regex.Match(fn, "(\d{4})_(\d{2})_(\d{2})")
                                If Match.Success Then
                                    Dim d As New Date(CInt(Match.Groups(1).Value), CInt(Match.Groups(2).Value), CInt(Match.Groups(3).Value))
                                    DataTables.CheckDB(SiteName, c_SiteOptions, True, False, False, dType, d)
                                End If
                            Next
                            ' After the dated files are checked, files recorded as Processed today
                            ' but absent from today's database are queued again as Pending.
                            updateDBPendingFiles(c_SiteOptions, dType, Date.Now)
                        Case Else
                            DataTables.CheckDB(SiteName, c_SiteOptions, True, False, False, dType, Date.Today)

                    End Select

                Catch ex As Exception
                    Log(ex.ToString)
                End Try
            Next
        End If
        ' Cleared even when the checks above threw, so a failing startup check is not retried on
        ' later runs.
        c_isSiteStartup = False

        FileBroker = New clsFileBroker(c_SiteOptions, SiteName)

        ' Options are reread from config.ini on every run, so edits take effect without a restart.
        ' A failed reload or a pending stop ends the run with a count of 0.
        If (Not RefreshSiteOptions(c_isRAMDrive)) Or c_StopSite Then
            SiteComplete(0, 0)
            Exit Sub
        End If

        For Each DeviceType In DeviceList
            DeviceCount = 0

            If legacyMode Then
                FileBroker.moveAllTraceFiles(DeviceType)

                ' if we are running batches older than a day, just go ahead and add extra folders to process as well
                If AllDays Then
                    FileBroker.AddArchiveFolder(DeviceType)
                Else ' if the testing option is set, we will add these folders for all device types
                    ' Adds the archive folders when the masked test option is set, even on runs
                    ' where AllDays is False.
                    If Me.c_SiteOptions.GetMaskedOPT("Opt_BelvabexTest", 1) Then
                        FileBroker.AddArchiveFolder(DeviceType)
                    End If
                End If
            End If

            ' For phones, ReadAndMakeCap runs on its own batch before the file loop. That batch
            ' also replaces c_Batch.
            If DeviceType = DevType.PH Then
                c_Batch = New clsBatch(c_SiteOptions, SiteDirectory)
                Dim Phone As New clsPhoneTrace(c_Batch)
                Phone.ReadAndMakeCap()
            End If

            Dim moveDates As New Generic.List(Of Date)


            ' Legacy mode takes its dates from the FileBroker. Otherwise the dates come from the
            ' Files table.
            If legacyMode Then
                moveDates = FileBroker.getMoveDates()
            Else
                moveDates = getDatesFromDB(c_SiteOptions, DeviceType)

            End If
            Dim cycles As Integer = c_SiteOptions.IntOpt("FilesEachCycle")
            ' A missing, zero or negative FilesEachCycle option gives a limit of 200 per device.
            If cycles <= 0 Then cycles = 200

            ' Each date is batched repeatedly until a batch returns 0. Once the device total
            ' reaches the limit, the remaining dates are skipped. For example, with a limit of
            ' 200, batches of 120 and then 90 reach 210 and move on to the next device.
            For Each d In moveDates
                Do
                    Cnt = DoBatch(DeviceType, d)
                    DeviceCount += Cnt
                    If DeviceCount >= cycles Then
                        GoTo done
                    End If
                Loop Until Cnt = 0
            Next

done:
            TotalCount += DeviceCount

            If legacyMode Then
                FileBroker.deleteMoveDate()
            End If

        Next

        ' Archive folders are added only on the first run after each reset.
        AllDays = False
        ' Cnt holds the last batch's count. Timer counts c_WaitCount down before it checks
        ' c_LastRunCount, so this gives a short wait of 3 ticks before the next run.
        If Cnt >= c_SiteOptions.IntOpt("FilesEachCycle") Then
            c_WaitCount = 3
        End If
        ' Runs on the read thread after all devices, so cleanup never overlaps a batch from this
        ' site.
        DoDailyTask()
        ' TotalCount covers every device in DeviceList. It becomes c_LastRunCount, which
        ' Timer uses to decide on an immediate restart.
        SiteComplete(TotalCount, (Now - StartTime).TotalSeconds)

        c_CheckDataBase = False
    End Sub


    ''' <summary>
    ''' c_LastRunCount is recorded before any early return, so Timer always sees the result of the
    ''' run. Runs with no batch, and runs with a count of 0, leave the status text unchanged.
    ''' </summary>
    Private Sub SiteComplete(ByVal cnt As Integer, ByVal Seconds As Double)
        RunningBatch = False
        c_LastRunCount = cnt
        If c_Batch Is Nothing Then Exit Sub
        If c_StopSite Or c_Batch.bt_StopBatch Then
            Log("Site " & SiteName & " stopped")
            UpdateStatus("Stopped")
            Exit Sub
        End If

        If cnt <> 0 Then
            Dim Data As String = "Complete Site Batches for " & SiteName & " with " & cnt & " events in " & Format(Seconds, "###0.00") & " Seconds"
            Log(Data)
            UpdateStatus(Data)
        End If
        RunningBatch = False
    End Sub

    ''' <summary>
    ''' Processes one directory for a device and date, and returns the count reported by the batch.
    ''' It returns 0 when a stop is pending or the FileBroker has no directory left, and that 0 ends
    ''' the loop in ProcessSite.
    ''' </summary>
    Public Function DoBatch(ByVal Device As DevType, ByVal d As DateTime) As Integer

        If c_StopSite Then Return 0
        Dim Data As Integer = 0
        Dim Dir As String = FileBroker.GetDirToProcess(Device, d)
        If Dir = "" Then Return 0
        c_Batch = New clsBatch(c_SiteOptions, SiteDirectory)

        With c_Batch
            If Device = DevType.CDR Then
                Data = .RunCDRBatch(Me, c_CDRFirstTime, Dir, d)
                ' Only the first CDR batch of this instance is run with the first-time flag set.
                c_CDRFirstTime = False
            Else
                ' The call-ID list, performance and MGCP objects are shared by every batch, so
                ' their data builds up across runs. Interval data is attached only for H8K.
                .bt_CallAssociationCallIDs = c_CallAssociationCallID
                If Device = DevType.H8K Then
                    .bt_Interval = SiteIntervalData
                Else
                    .bt_Interval = Nothing
                End If
                If Device = DevType.H8K Then
                    .bt_BranchInterval = SiteBranchIntervalData
                Else
                    .bt_BranchInterval = Nothing
                End If
                .bt_Performance = SitePerformanceData
                .bt_MGCP = SiteMGCPData
                If Device = DevType.H8K Then
                    ' H8K directories are read as RTT files. Every other device is read as CAP
                    ' files.
                    Data = c_Batch.RunSiteBatch(Me, FileType.RTT, Device, Dir, d)
                Else
                    Data = c_Batch.RunSiteBatch(Me, FileType.CAP, Device, Dir, d)
                End If
            End If

        End With
        Return Data
    End Function

    ''' <summary>
    ''' Opens today's H8K database and writes one CSV per table into the site directory. It also
    ''' writes a table-and-row-count summary to db-Tables.csv under AppPath, and exits quietly if
    ''' the database cannot be opened.
    ''' </summary>
    Public Sub SiteDBDump()
        Dim db As DataBase = GetDB(SiteName, c_SiteOptions, DevType.H8K)
        If Not db.OpenDB(c_SiteOptions, DevType.H8K, False, Date.Today) Then
            Exit Sub
        End If
        Dim Str As New Text.StringBuilder
        Str.AppendLine("Table,Count")
        For Each T In db.GetTables
            Str.AppendLine(T & "," & db.Count(T))
            DTtoCSV(db.DBtoDT(QuoteColumnName(T)), SiteDirectory & "tbl-" & T & ".csv")
        Next

        IO.File.WriteAllText(AppPath & "db-Tables.csv", Str.ToString)
        db.Close()
    End Sub

    ''' <summary>
    ''' The sqlString query runs on the device's database for day D and collects the file names it
    ''' already holds. The moveDateSelect query runs on the files database and returns rows marked
    ''' Processed for the same day. A Processed file that still exists on disk but is not in the
    ''' first list is passed to ARtoFileAgent as Pending.
    ''' </summary>
    Private Function updateDBPendingFiles(options As clsBatch.clsBatchOptions, dType As DevType, D As Date) As Boolean
        Try
            Dim tableName As String
            Dim moveDateSelect As String
            Dim sqlString As String = ""
            Dim table As String = "Files"

            Dim columnName As String = "File"
            If dType = DevType.CDR Then
                columnName = "File_Name"
                moveDateSelect = FormSQL("Select %cFile,%cFile_Date from %t%", table) & " where Device = '" & dType.ToString & "' and"
                sqlString = FormSQL("Select %cFile_Name from %t%", "CDRFiles") & " where"

            ElseIf dType = DevType.H8K Then
                sqlString = FormSQL("Select %cFile,%cFile_Date from %t%", table) & " where"
                moveDateSelect = FormSQL("Select %cFile from %t%", table) & " where Device <> 'CDR' and"
            Else
                moveDateSelect = FormSQL("Select %cFile,%cFile_Date from %t%", table) & " where "
                sqlString = FormSQL("Select %cFile from %t%", "AuxFiles") & " where "
            End If
            ' Both sides of the comparison use the yyyy_MM_dd form, so the SQL strftime output and
            ' the VB Format output match day for day.
            sqlString = sqlString & " strftime('%Y_%m_%d',file_date) = '" & Format(D, "yyyy_MM_dd") & "'"

            moveDateSelect = moveDateSelect & " strftime('%Y_%m_%d',file_date) = '" & Format(D, "yyyy_MM_dd") & "' and status='Processed'"
            moveDateSelect = moveDateSelect & " order by `File_Date` asc"
            sqlString = sqlString & " order by `" & columnName & "` desc"

            tableName = options.Opt("DBName")
            Dim db As DataBase = GetDB(tableName, options, dType)
            If Not db.OpenDB(options, dType, False, D) Then
                Log("Error -- Unable to Open DB for Batch=" & tableName & " opt=" & options.AllOpts)
                Return False
            End If


            Dim moveDateDT As DataTable = db.DBtoDT(sqlString, table)
            db.Close()


            tableName = options.Opt("DBName")
            Dim fileDB As DataBase = GetDB(tableName, options, dType)
            If Not fileDB.OpenFilesDB(options, dType, False, Date.Today) Then
                Log("Error -- Unable to Open Files DB for Batch=" & tableName & " opt=" & options.AllOpts)
                Return False
            End If


            Dim fileDT As DataTable = fileDB.DBtoDT(moveDateSelect, table)
            fileDB.Close()

            Dim processedFiles As New Generic.List(Of String)
            For Each row As DataRow In moveDateDT.Rows
                processedFiles.Add(IO.Path.GetFileName(row(0).ToString).ToLower)
            Next
            ' BinarySearch below needs the list to be in sorted order.
            processedFiles.Sort()
            processedFiles = processedFiles.Distinct.ToList


            'now build a list of files to insert.

            Dim filesToInsert As New Generic.List(Of String)
            For Each row As DataRow In fileDT.Rows
                Dim fileName As String = row(0).ToString

                ' Both names are lower-cased and compared by file name only, so the directory and
                ' letter case do not affect the match.
                If IO.File.Exists(fileName) AndAlso processedFiles.BinarySearch(IO.Path.GetFileName(fileName).ToLower) < 0 Then
                    filesToInsert.Add(fileName)
                End If
            Next

            ' When there is nothing to insert, the method still returns True. It returns False
            ' only when a database fails to open or an exception is thrown.
            If filesToInsert.Count > 0 Then
                ARtoFileAgent(filesToInsert.ToArray, options.Opt("DBName"), dType, "Pending")
            End If

            Return True

        Catch ex As Exception
            Log("clsBatch.updateDBPendingFiles ", ex, "Name=" & options.Opt("DBName"))
        End Try
        Return False


    End Function

    ''' <summary>
    ''' Returns the distinct file dates in the Files table from the last CleanDaysinRear days,
    ''' newest first. For example, a setting of 10 gives DATE('now','-10 day'). Any failure returns
    ''' an empty list, and the device is then skipped for this run.
    ''' </summary>
    Private Function getDatesFromDB(Siteoptions As clsBatch.clsBatchOptions, dType As DevType) As Generic.List(Of Date)
        Dim rtn As New Generic.List(Of Date)
        Dim filesTableName As String
        Dim sqlString As String = ""
        filesTableName = "Files"
        sqlString = FormSQL("Select distinct date(file_date) as FileDate from %t%", filesTableName) & " where DATE(File_Date) >= DATE('now','-" & Siteoptions.IntOpt("CleanDaysinRear") & " day') order by Filedate DESC"

        Try
            Dim fDBName = Siteoptions.Opt("DBName")
            Dim fileDB As DataBase = GetDB(fDBName, Siteoptions, dType)
            If Not fileDB.OpenFilesDB(Siteoptions, dType, False, Date.Today) Then
                Log("Error -- Unable to Open DB for Batch=" & fDBName & " opt=" & Siteoptions.AllOpts)
                Return rtn
            End If

            Dim fileDT As DataTable = fileDB.DBtoDT(sqlString, filesTableName)
            fileDB.Close()

            For Each row As DataRow In fileDT.Rows
                ' SQLite date() returns text in yyyy-MM-dd form, which is the exact format parsed
                ' here.
                Dim d As Date = Date.ParseExact(row(0).ToString, "yyyy-MM-dd", Globalization.CultureInfo.CurrentCulture.DateTimeFormat)
                rtn.Add(d)
            Next

            Return rtn
        Catch ex As Exception
            rtn.Clear()
            Return rtn
        End Try
    End Function

    ''' <summary>
    ''' Returns False when config.ini is missing from the site directory. When DBName, DBType,
    ''' CleanDaysinRear or DataDir is empty, the options already loaded are kept if they have a
    ''' DBName, and the method still returns True.
    ''' </summary>
    Public Function RefreshSiteOptions(Optional ByVal RAMDriveUsage As Boolean = False) As Boolean

        'Make sure we can find the config file. 
        Dim fn As String = SiteDirectory & "config.ini"
        If System.IO.File.Exists(fn) Then
            RefreshSiteOptions = True
            ' Each |-separated entry gives a control kind and an option key, followed by label
            ' text and, for some entries, a default value.
            Dim opt As New clsBatch.clsBatchOptions("Combo,Profile,Site,Default|Space,,|Text,IP,IP Address DB|Text,UserName,User Name|Text,Password,Password|" & _
                                                    "Text,DBName,Data Base Name|Combo,DBType,Data Base Type,MYSQL,SQLite|" & _
                                                    "TextBrowse,DataDIR,8K RTT Dir|TextBrowse,AuxRGDirectory,RG's CAP Dir|TextBrowse,AuxPhoneDirectory,Phone's CAP Dir|" & _
                                                    "TextBrowse,OSSDirectory,SBC Dir|TextBrowse,OBDirectory,Open Branch Dir|TextBrowse,CDRDirectory,CDR Dir|" & _
                                                    "Text,SIPRegExp,SIP Log SIP Msgs Matching|" & _
                                                    "Text,DBConfigPath,SQLite DB Path|" & _
                                                    "Text,Opt_Dump_Register_Regexp,RegExp for SIP Registers|" & _
                                                    "Text,Opt_Dump_SIP_Regexp,RegExp for SIP Messages|" & _
                                                    "Number,DaysinRear,Days in Rear,10|" & _
                                                    "Number,FilesEachCycle,Files Each Cycle,200|" & _
                                                    "Number,CleanDaysinRear,Clean Days in Rear,10|" & _
                                                    "Number,MinNumberofFiles,Min Number of Files,1|Check,MakeCapandEventFiles,,Make CAP and Event File|" & _
                                                    "Check,AgeRTTFiles,,Age RTT Files|" & _
                                                    "Check,DoPerformanceCollection,,Enable V5+ Performance Collection,0|" & _
                                                    "Check,enablePerformanceThreshold,,Perf Values Based upon Thresholds,1|" & _
                                                    "Check,Opt_Save_Info_Messages,,Save Info Messages,1|" & _
                                                    "Check,Opt_Save_Options,,Save Options Messages,1|" & _
                                                    "Check,SubNotifytoDB,,Save Subscribe - Notify in DB,1|" & _
                                                    "Check,Opt_Save_DNB_Star_2x,,Save DNB's with *2x,1|" & _
                                                    "Check,Opt_Show_Phone_Codecs,,Save Phone Codecs in Log,0|" & _
                                                    "Check,Opt_Slow_Cleanup,,Do a Slow Cleanup of the DataBase,0|" & _
                                                    "Number,DBPartition,Database Mode,0|" & _
                                                    "Number,VacuumDataBase,Vacuum Database,0|" & _
                                                    "Number,LegacyMode,Legacy Mode,0|" & _
                                                    "Number,RAMDriveUsage,Use RAM Drive,0|" & _
                                                    "Number,Opt_BelvabexTest,Options - Testing,0")


            'right now you have to read in from options -- wish you didn't
            opt.InitOptions(fn, False, False, RAMDriveUsage)

            'Lets make sure that we have minimum options 
            If opt.Opt("DBName") = "" Then RefreshSiteOptions = False
            If opt.Opt("DBType") = "" Then RefreshSiteOptions = False
            If opt.Opt("CleanDaysinRear") = "" Then RefreshSiteOptions = False
            If opt.Opt("DataDir") = "" Then RefreshSiteOptions = False

            ' ok, the minimum options requried are in
            If RefreshSiteOptions Then
                c_SiteOptions = opt

            Else ' if they aren't in try and see if they are in the options file
                ' On the first load c_SiteOptions is still Nothing, so the lookup throws. The
                ' Catch turns that case into the missing-options error.
                Try
                    If c_SiteOptions.Opt("DBName") = "" Then
                        Log("Error: Missing mandatory options for site=" & SiteName)
                        Return False
                    Else
                        Log("Info: Using existing options for site=" & SiteName)
                    End If
                Catch ex As Exception
                    Log("Error: Missing mandatory options for site=" & SiteName)
                    Return False
                End Try
            End If
            Return True
        Else
            Dim Message As String = "Error -- Unable to find configuration file for Site=" & SiteName & " fn=" & fn
            Log(Message)
            Return False
        End If
    End Function

End Class
