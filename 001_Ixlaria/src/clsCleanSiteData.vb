' Removes aged data for one site: rows in its database tables, capture, event and other data
' files, dated folders and dated .db3 files. CleanUp stores the Today and Automatic flags in
' fields and then calls CleanUpThread, which walks DeviceList. For each qualifying device type,
' DeleteOldData opens that type's database and may VACUUM it. It then deletes table rows in
' batches through DeleteTableUsingLimit and DoSQLiteCleanup, and prunes files and dated items. In
' Today mode it removes data dated today onward instead of data older than a cutoff built from the
' CleanDaysinRear option.
Option Compare Text
Option Explicit On
Option Strict On

Class clsCleanSiteData
    Private c_SiteOptions As clsBatch.clsBatchOptions
    Private c_ProcessFilesThread As System.Threading.Thread
    Private c_Today As Boolean
    Private c_AutoMatic As Boolean

    Public Sub New(ByVal Options As clsBatch.clsBatchOptions)

        c_SiteOptions = Options
    End Sub
    ''' <summary>
    ''' Runs the whole cleanup on the calling thread and returns when it ends; the flags are kept in
    ''' fields for CleanUpThread to read.
    ''' </summary>
    Public Sub CleanUp(ByVal Today As Boolean, Automatic As Boolean)

        c_Today = Today
        c_AutoMatic = Automatic
        CleanUpThread()
    End Sub
    Private Sub CleanUpThread()
        Dim SiteDB As DataBase
        Dim Partition As DBPartition
        Dim DBName As String
        Dim PartInt As Integer

        For Each dt As DevType In DeviceList
            Select Case dt
                ' CDR and SIPContext device types get no cleanup here.
                Case DevType.CDR, DevType.SIPContext
                Case Else
                    SiteDB = GetDB("Cleanup", c_SiteOptions, dt)
                    DBName = GetDBName("Cleanup", c_SiteOptions, dt, Date.Today)
                    PartInt = c_SiteOptions.IntOpt("DBPartition")
                    Partition = CType(PartInt, modDataBase.DBPartition)
                    ' Sites partitioned by week or day per device are skipped entirely; only other
                    ' partition schemes get rows, files and dated items removed.
                    If Partition <> modDataBase.DBPartition.ByWeekByDevice And _
                        Partition <> modDataBase.DBPartition.ByDayByDevice Then
                        Log("Start of Clean up for site " & c_SiteOptions.Opt("DBName"))
                        ' DeleteOldData also prunes files and dated folders and databases, so that
                        ' pruning repeats once for each device type that reaches this call.
                        If DeleteOldData(SiteDB, c_AutoMatic, dt, c_Today) = False Then
                            Log("Cleanup Failed")
                        End If
                        Log("Completion of Clean up for site " & c_SiteOptions.Opt("DBName"))
                    End If
            End Select
        Next
    End Sub
    Private Function DeleteOldData(ByVal Db As DataBase, ByVal AutoMatic As Boolean, _
            ByVal device As DevType, ByVal Today As Boolean) As Boolean
        Dim CleanDate As Date
        Dim VacuumIt As Boolean
        Dim DeleteClause As String
        Dim StartDay As Date = GetDay(Now)
        Dim DateColumn As String = ""
        Dim SQL As String

        DeleteClause = ""
        ' A database that fails to open makes the pass return False before any file or folder is
        ' touched.
        If Not Db.OpenDB(c_SiteOptions, device, False, StartDay) Then
            Return False
        End If

        VacuumIt = False
        ' VacuumDataBase 1 vacuums only on a Sunday run, 2 vacuums on every run, and any other
        ' value never does.
        If c_SiteOptions.IntOpt("VacuumDataBase") = 1 Then
            If Date.Today.DayOfWeek.Equals(DayOfWeek.Sunday) Then
                VacuumIt = True
            End If
        ElseIf c_SiteOptions.IntOpt("VacuumDataBase") = 2 Then
            VacuumIt = True
        End If

        If VacuumIt And Db.DBType = DB_Type.SQLite Then
            Dim WDriveInfo As System.IO.DriveInfo

            Try
                ' Free space is measured on the drive holding TEMP; if reading that throws, the
                ' drive of the Windows directory is used instead.
                WDriveInfo = New System.IO.DriveInfo(System.IO.Path.GetPathRoot(System.Environment.GetEnvironmentVariable("TEMP").ToString))
            Catch ex As Exception
                Log("DeleteOldData", ex, "")
                WDriveInfo = New System.IO.DriveInfo(System.IO.Path.GetPathRoot(System.Environment.GetEnvironmentVariable("WINDIR").ToString))
            End Try

            ' BoolVacuum is a separate switch; when it is off, the vacuum is skipped with a log
            ' line.
            If BoolVacuum Then
                Dim dbinfo As New System.IO.FileInfo(Db.FileName)
                Dim StartedAt As Date

                ' Dividing by 1073741824 (2^30) converts bytes to GB for the logs and the memory
                ' and size checks.
                Log("Vacuum -- available memory: " & ComputerInfo.AvailablePhysicalMemory / 1073741824.0 & "GB")
                Log("Vacuum -- available disk space " & WDriveInfo.AvailableFreeSpace / 1073741824.0 & "GB")
                Log("Vacuum -- db " & Db.DBName & " size: " & dbinfo.Length / 1073741824.0 & "GB")


                ' A database over 2 GB is not vacuumed when less than 1 GB of physical memory is
                ' free; a smaller database passes this check whatever the memory.
                If ComputerInfo.AvailablePhysicalMemory / 1073741824.0 < 1 And dbinfo.Length / 1073741824.0 > 2 Then
                    Log("Vacuum -- Not enough available memory for vacuum of db " & Db.DBName & ". Continueing...")
                ElseIf WDriveInfo.AvailableFreeSpace < dbinfo.Length + 10000000000L Then
                    Log("Vacuum -- Not enough available disk space for vacuum of db " & Db.DBName & ". Continueing...")
                Else
                    StartedAt = Now
                    Log("Start Vacuum of Data Base " & Db.FileName)
                    ' DbVacuumInProgress is a shared flag that is set True just before the VACUUM
                    ' statement and back to False after it returns.
                    DbVacuumInProgress = True
                    Dim res As Integer = Db.Execute("VACUUM", False)
                    Log("Complete Vacuum of Data Base it took " & (Now - StartedAt).TotalSeconds & " seconds result=" & res & " file=" & Db.FileName)
                    dbinfo.Refresh()
                    Log("Post Vacuum -- db " & Db.DBName & " size: " & dbinfo.Length / 1073741824.0 & "GB")
                    DbVacuumInProgress = False
                End If
            Else
                Log("Current settings does not meet db vacuum requirements for " & Db.DBName & ". Continueing...")
            End If
        End If

        For Each table As clsDataTables.clsDataTable In DataTables.GetTables()
            ' Only aged tables are trimmed; tables with no aging or marked as signal tables keep
            ' all rows.
            If table.Agging <> Agging.None AndAlso table.Agging <> Agging.SignalTable Then
                If Today Then
                    ' Today mode deletes rows dated today or later and ignores the retention
                    ' option.
                    DeleteClause = " >= '" & Format(Now, "yyyy-MM-dd") & "'"
                Else
                    If table.Agging = Agging.Normal Then
                        ' Normal tables keep CleanDaysinRear days, so with a setting of 7 the
                        ' cutoff is 7 days before StartDay.
                        CleanDate = StartDay.Subtract(TimeSpan.FromDays(c_SiteOptions.IntOpt("CleanDaysinRear")))
                    End If
                    ' Month tables keep 30 more days, so with CleanDaysinRear at 7 the cutoff is
                    ' 37 days before StartDay.
                    If table.Agging = Agging.Month Then
                        CleanDate = StartDay.Subtract(TimeSpan.FromDays(30))
                        Dim WeeksinRear As Date = StartDay.Subtract(TimeSpan.FromDays(c_SiteOptions.IntOpt("CleanDaysinRear")))
                        CleanDate = WeeksinRear.Subtract(TimeSpan.FromDays(30))
                    End If
                    ' Dates are compared as yyyy-MM-dd text, so rows on the cutoff day itself are
                    ' kept.
                    DeleteClause = " < '" & Format(CleanDate, "yyyy-MM-dd") & "'"
                End If
                SQL = "Delete From " & QuoteTableName(table.TableName) & " where (" & QuoteColumnName(table.DateColumn) & DeleteClause & ")"
                ' The bare column condition is passed on as well, because the SQLite batching path
                ' uses it to find its starting row.
                DateColumn = QuoteColumnName(table.DateColumn) & DeleteClause
                DeleteTableUsingLimit(Db, SQL, table, DateColumn)
            End If
        Next

        ' The trap table is trimmed on rtp_beg_time with the clause built for the last aged table
        ' in the loop, in one statement since no table object is passed.
        If Db.TablePresent("trap") Then
            DeleteTableUsingLimit(Db, "Delete from trap where rtp_beg_time " & DeleteClause, Nothing, DeleteClause)
        End If

        ' File pruning uses today in Today mode; otherwise it uses the cutoff left by the last
        ' aged table in the loop.
        If Today Then CleanDate = Date.Today
        With c_SiteOptions
            DeleteFiles(.OptDir("DataDIR") & DirSep & "Cap", CleanDate, Today, False)
            DeleteFiles(.OptDir("DataDIR") & DirSep & "Events", CleanDate, Today, False)
            ' The extra directories are pruned only when AgeRTTFiles is set and the run is not in
            ' Today mode, and these calls pass RTT as True.
            If c_SiteOptions.BoolOpt("AgeRTTFiles", False) And Not Today Then
                DeleteFiles(.OptDir("DataDIR"), CleanDate, False, True)
                DeleteDirs(.OptDir("AuxRGDirectory"), CleanDate, False, True)
                DeleteDirs(.OptDir("AuxPhoneDirectory"), CleanDate, False, True)
                DeleteDirs(.OptDir("OBDirectory"), CleanDate, False, True)
                DeleteFiles(.OptDir("CDRDirectory"), CleanDate, False, True)
            End If
        End With
        ' Dated folders and databases go by the plain CleanDaysinRear cutoff, even in Today mode.
        CleanOutDateBasedDirs(StartDay.Subtract(TimeSpan.FromDays(c_SiteOptions.IntOpt("CleanDaysinRear"))))
        CleanOutDateBasedDataBases(StartDay.Subtract(TimeSpan.FromDays(c_SiteOptions.IntOpt("CleanDaysinRear"))))

        Db.Close()
        Return True
    End Function


    Public Sub CleanOutDateBasedDirs(ByVal DayinRear As Date)

        ' Only subdirectories of DataDIR whose names start with 20 are examined; a path that
        ' yields NullDate is left alone, and older folders are deleted with all their contents.
        Dim DateBasedDirs() As String = System.IO.Directory.GetDirectories(c_SiteOptions.OptDir("DataDIR"), "20*")
        Dim DateOfDir As Date

        For Each DateBasedDir As String In DateBasedDirs
            DateOfDir = GetDateFromPathName(DateBasedDir)

            If DateOfDir <> NullDate _
        And DateOfDir < DayinRear Then
                Log("Delete Date Based Dir " & DateBasedDir)
                System.IO.Directory.Delete(DateBasedDir, True)
            End If
        Next

    End Sub
    Public Sub CleanOutDateBasedDataBases(ByVal DayinRear As Date)
        ' Looks for .db3 files in the DBConfigPath subfolder named after DBName; a file whose path
        ' yields no date is kept.
        Dim DateBasedDataBases() As String = System.IO.Directory.GetFiles(c_SiteOptions.Opt("DBConfigPath") & DirSep & c_SiteOptions.Opt("DBName"), "*.db3")
        Dim DateOfFile As Date


        For Each DateBasedFile As String In DateBasedDataBases
            DateOfFile = GetDateFromPathName(DateBasedFile)

            If DateOfFile <> NullDate _
            And DateOfFile < DayinRear Then
                Log("Delete Date Based Directory " & DateBasedFile)
                KillFileNoTest(DateBasedFile)
            End If


        Next
    End Sub

    ''' <summary>
    ''' Deletes a SQLite table's old rows in slices of its index column instead of in one statement.
    ''' </summary>
    Private Sub DoSQLiteCleanup(ByVal db As DataBase, _
            ByVal StartSQL As String, ByVal tbl As clsDataTables.clsDataTable, _
            ByVal StartDateClause As String)
        Dim MaxRow As Long
        Dim MaxAllowed As Integer = 10000
        Dim SQL As String
        Dim Result As Integer

        Log("Delete -- For " & db.DBName & " sql=" & StartSQL & " mem=" & _
            Format(GetUsedMemory(), "#,0."))
        ' Without a table object, as for trap, the statement runs once in full.
        If tbl Is Nothing Then
            db.ExecuteScalar(StartSQL, False)
            Return
        End If
        Dim FirstCol As String = DataTables.GetIndexName(tbl.TableName)

        ' Reads the index value of one matching row; a result of 0 or less ends the method without
        ' deleting anything.
        SQL = FormSQL("Select %c% from %t%  ", FirstCol, tbl.TableName) & _
                "where " & StartDateClause & " limit 1"
        MaxRow = CLng(db.ExecuteScalar(SQL, False))
        If MaxRow <= 0 Then
            Return
        End If

        ' Each pass raises the bound by 10000 and deletes matching rows below it, so a start of
        ' 500 gives bounds of 10500, 20500 and so on, stopping at the first pass that deletes
        ' nothing.
        Do While True
            MaxRow = MaxRow + MaxAllowed
            SQL = StartSQL & FormSQL(" and (%c% < %v)", FirstCol, MaxRow)
            Result = db.Execute(SQL, False)
            If Result <= 0 Then
                Return
            End If
            Log("Delete -- For " & db.DBName & " res=" & Result & _
                    " sql=" & SQL & " mem=" & Format(GetUsedMemory(), "#,0."))
        Loop
    End Sub
    ''' <summary>
    ''' Prunes the directory and its events subfolder with the same settings.
    ''' </summary>
    Private Sub DeleteDirs(ByVal FilesDir As String, ByVal DeleteDate As DateTime, _
            ByVal Today As Boolean, ByVal RTT As Boolean)
        DeleteFiles(FilesDir, DeleteDate, Today, RTT)
        DeleteFiles(FilesDir & "\events", DeleteDate, Today, RTT)
    End Sub
    Private Sub DeleteTableUsingLimit(ByVal db As DataBase, _
        ByVal SQL As String, ByVal TBL As clsDataTables.clsDataTable, ByVal StartDateClause As String)
        Dim Result As Integer
        Dim MemBefore As Long
        Dim MemAfter As Long
        Dim MaxAllowed As Integer = 5000


        ' MySQL deletes are capped at 5000 rows per statement through SetLimit; other database
        ' types go to DoSQLiteCleanup and return.
        If db.DBType = DB_Type.MYSQL Then
            SQL = SetLimit(SQL, 0, MaxAllowed)
        Else
            DoSQLiteCleanup(db, SQL, TBL, StartDateClause)
            Return
        End If

        ' Repeats while a batch deletes exactly the cap, so the first batch under 5000 rows ends
        ' the loop.
        Do
            MemBefore = GetUsedMemory()
            Result = db.Execute(SQL, False)
            MemAfter = GetUsedMemory()
            My.Application.DoEvents()
            Log("Info -- Execute for site " & c_SiteOptions.Opt("DBName") & _
                    " Mem Before=" & Format(MemBefore, "#,0.") & _
                    " Mem After=" & Format(MemAfter, "#,0.") & _
                    " Result=" & Result & _
                    " SQL=" & SQL)
        Loop While Result = MaxAllowed
    End Sub

    ''' <summary>
    ''' Removes files directly inside FilesDir, not in its subfolders, whose date is before
    ''' DeleteDate, or on that day when DeleteToday is set.
    ''' </summary>
    Private Sub DeleteFiles(ByVal FilesDir As String, ByVal DeleteDate As DateTime, _
            ByVal DeleteToday As Boolean, _
            ByVal RTT As Boolean)
        Dim Files() As String
        Dim file As String
        Dim DeletedFiles As Integer
        Dim ShareDir As String = ""
        Dim TotalFailedDeletes As Integer = 0


        If FilesDir = "" Then Return

        Log("Delete -- Delete Files dir=" & FilesDir & " Date=" & DeleteDate & _
                " Today=" & DeleteToday & " RTT=" & _
                RTT & " memory=" & Format(GetUsedMemory(), "#,0."))
        Try
            ' The path is resolved through GetLocalDrive first; a missing or unreadable directory
            ' ends the call after a log line.
            ShareDir = GetLocalDrive(FilesDir)
            If System.IO.Directory.Exists(ShareDir) Then
                Files = System.IO.Directory.GetFiles(ShareDir)
            Else
                Log("Delete Files -> Directory " & ShareDir & " does not exist")
                Return
            End If
        Catch ex As Exception
            Log("Delete Files -> Unable to Access Directory " & ShareDir)
            Return
        End Try
        Try

            ' The time of day is dropped so that comparisons are by whole day.
            DeleteDate = New Date(DeleteDate.Year, DeleteDate.Month, DeleteDate.Day)
            DeletedFiles = 0
            For Each file In Files
                ' The date comes from GetCDRFileTime, or from GetTimefromFN when the first gives
                ' the default DateTime; a file that neither can date is logged and kept.
                Dim fdate As Date = GetCDRFileTime(file)
                If fdate = New DateTime Then
                    fdate = GetTimefromFN(file)
                End If

                ' And binds tighter than Or, so a file qualifies either by the same-day rule in
                ' Today mode or by the older-than rule otherwise.
                If fdate = New DateTime Then
                    Log("Bad Date in File " & file)
                ElseIf DeleteToday And fdate.Date = DeleteDate Or
                         ((Not DeleteToday) And fdate < DeleteDate) Then
                    Try
                        Kill(file)
                        lg.LogDebug("Will delete file " & file)
                        DeletedFiles += 1
                    Catch ex As Exception
                        Log("Unable to delete file=" & file & " due to -> " & ex.Message)
                        TotalFailedDeletes += 1
                        ' Once failures exceed 10, on the eleventh, the rest of the directory is
                        ' abandoned and the summary log line is skipped.
                        If TotalFailedDeletes > 10 Then
                            Log("Warning -- Will Stop trying to deleting files since unable to delete " & TotalFailedDeletes & _
                                    " files " & FilesDir)
                            Return
                        End If
                    End Try
                End If
            Next
            Log("Delete -- Deleted " & DeletedFiles & " files" &
                     " from " & ShareDir &
                     " for dates before " & DeleteDate & _
                     " memory=" & Format(GetUsedMemory(), "#,0."))
        Catch ex As Exception
            Log("DeleteFiles", ex, "")
        End Try
    End Sub

End Class
