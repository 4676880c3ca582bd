' Deletes aged rows from a site's device databases. A caller builds the object with the site's
' batch options and directory, then calls CleanUp, which stores the today/automatic flags and runs
' CleanUpThread on the calling thread. CleanUpThread gets one database handle and walks
' DeviceList, skipping CDR. For each remaining device it calls DeleteOldData, which opens that
' device's files database, issues one date-bounded DELETE per aging table in DataTables, and
' closes it again. A device whose database fails to open is logged, and the loop moves on to the
' next device.
Imports System.IO
Imports System.Threading

Friend Class clsCleanSiteData

    ''' <summary>
    ''' Options are read by key: DBName for log lines and CleanDaysinRear for the retention window.
    ''' </summary>
    Private c_SiteOptions As clsBatchOptions
    Private c_ProcessFilesThread As Thread
    ''' <summary>
    ''' CleanUp sets this before each run; true switches the deletions from old rows to rows dated
    ''' today or later.
    ''' </summary>
    Private c_Today As Boolean
    Private c_AutoMatic As Boolean
    Private c_SiteDirectory As String
    ''' <summary>
    ''' Reset at the start of each run and set after each successful DeleteOldData, so after a run
    ''' it holds the file name of the last database cleaned.
    ''' </summary>
    Private c_LastVacuumFile As String = ""

    Sub New(ByVal Options As clsBatchOptions, ByVal SiteDirectory As String)
        c_SiteOptions = Options
        c_SiteDirectory = SiteDirectory
    End Sub

    ''' <summary>
    ''' Both flags go into fields because CleanUpThread takes no arguments; the whole run finishes
    ''' before CleanUp returns.
    ''' </summary>
    Sub CleanUp(ByVal Today As Boolean, ByVal Automatic As Boolean)
        c_Today = Today
        c_AutoMatic = Automatic

        CleanUpThread()

    End Sub

    Private Sub CleanUpThread()
        Dim Db As DataBase
        Dim dev As DevType

        Log("Start of Clean up for site " & c_SiteOptions.Opt("DBName"))
        c_LastVacuumFile = ""
        ' One handle serves every device; DeleteOldData opens and closes each device's files
        ' database on it in turn.
        Db = GetDB("Cleanup", c_SiteOptions)

        For Each dev In DeviceList
            If dev <> DevType.CDR Then      'we use SQL Vacuum to clean up the remaining cdr records
                ' DeleteOldData returns False only when the files database could not be opened;
                ' the other devices are still cleaned.
                If Not DeleteOldData(Db, c_AutoMatic, c_Today, dev) Then
                    Log("Cleanup Failed")
                End If
            End If
        Next

        Log("Completion of Clean up for site " & c_SiteOptions.Opt("DBName"))
    End Sub

    Private Function DeleteOldData(ByVal Db As DataBase, ByVal AutoMatic As Boolean, ByVal Today As Boolean, ByVal Device As DevType) As Boolean
        Dim EndDate As Date
        Dim StartDate As Date
        Dim result As Integer
        Dim CurrentDay As Date = GetDay(Date.Now())
        Dim StartDateClause As String


        Dim delSql As String

        ' EndDate is CurrentDay moved back by CleanDaysinRear days; with CleanDaysinRear = 10 it
        ' is ten days before CurrentDay.
        EndDate = CurrentDay.Subtract(New TimeSpan(c_SiteOptions.IntOpt("CleanDaysinRear"), 0, 0, 0))
        Dim t As String = ""
        StartDateClause = ""

        ' The database is opened for today's date whatever the cutoff; a failed open returns False
        ' before anything is deleted.
        If Not Db.OpenFilesDB(c_SiteOptions, False, Device, Date.Today) Then
            Return False
        End If

        Dim vacuum As Boolean = False       ''temporary until vacuum code is repaired

        If vacuum And Db.DBType = DB_Type.SQLite Then

            Dim sysDrv As DriveInfo
            Try
                sysDrv = New DriveInfo(Path.GetPathRoot(Environment.GetEnvironmentVariable("TEMP").ToString))
            Catch ex As Exception
                Log("DeleteOldData", ex, "")
                sysDrv = New DriveInfo(Path.GetPathRoot(Environment.GetEnvironmentVariable("WINDIR").ToString))
            End Try

            If BoolVacuum Then
                Dim DbSize As FileInfo
                DbSize = New FileInfo(Db.FileName)
                Log("Vacuum -- availabel memory: " & (ComputerInfo.AvailablePhysicalMemory / 1073741824.0) & "GB")
                Log("Vacuum -- available disk space " & (sysDrv.AvailableFreeSpace / 1073741824.0) & "GB")

                Log("Vacuum -- db " & Db.DBName & " size: " & (DbSize.Length / 1073741824.0) & "GB")

                '' *************************NOTE*****************************************************
                'I Checked two constraits.  Is memory out database size and memory less than one gb
                'Is there enough drive space to copy database (10GB extra)
                If ComputerInfo.AvailablePhysicalMemory / 1073741824.0 < 1 And DbSize.Length / 1073741824.0 > 2 Then
                    Log("Vacuum -- Not enough available memory for vacuum of db " & Db.DBName & ". Continueing...")
                ElseIf sysDrv.AvailableFreeSpace < DbSize.Length + 10000000000L Then
                    Log("Vacuum -- Not enough available disk space for vacuum of db " & Db.DBName & ". Continueing...")
                Else
                    Dim st As Date
                    Dim k As Integer
                    st = Now
                    Log("Start Vacuum of Data Base " & Db.FileName)
                    DbVacuumInProgress = True
                    k = Db.Execute("VACUUM", False)
                    Log("Complete Vacuum of Data Base it took " & (Now - st).TotalSeconds & " seconds result=" & k & " file=" & Db.FileName)
                    DbSize.Refresh()
                    Log("Post Vacuum -- db " & Db.DBName & " size: " & (DbSize.Length / 1073741824.0) & "GB")
                    DbVacuumInProgress = False
                End If
            Else
                Log("Current settings does not meet db vacuum requirements for " & Db.DBName & ". Continueing...")
            End If

        End If

        For Each tbl As clsDataTables.clsDataTable In DataTables.GetTables
            Dim st As Date


            ' Tables with no aging are left intact; every other table gets exactly one DELETE per
            ' device database.
            If tbl.Agging = Agging.None Then Continue For

            st = Now

            ' In today mode the clause selects rows whose date column is at or after the current
            ' day, as >= 'yyyy-MM-dd', so today's rows are the ones removed.
            If Today Then
                StartDateClause = " >= '" & Format(Date.Now(), "yyyy-MM-dd") & "'"
            Else
                ' Only Normal and Month set StartDate here; a Day or Week table reuses the value
                ' left by the previous table in this loop, or Date's default if none has set it
                ' yet. With CleanDaysinRear = 10, Normal tables lose rows before the day 10 days
                ' back and Month tables before the day 40 days back.
                If tbl.Agging = Agging.Normal Then StartDate = EndDate
                If tbl.Agging = Agging.Month Then
                    StartDate = CurrentDay.Subtract(New TimeSpan(30, 0, 0, 0))
                    ' This second assignment is the one that takes effect: the month window is the
                    ' retention window plus 30 more days.
                    StartDate = CurrentDay.Subtract(New TimeSpan(c_SiteOptions.IntOpt("CleanDaysinRear"), 0, 0, 0)).Subtract(New TimeSpan(30, 0, 0, 0))
                End If

                ' Dates are written as yyyy-MM-dd text, whose alphabetical order matches date
                ' order, so the comparison also holds where dates are stored as text in that form.
                StartDateClause = " < '" & Format(StartDate, "yyyy-MM-dd") & "'"

            End If

            ' The statement reads Delete From <table> where (<date column> < 'yyyy-MM-dd'), with
            ' both names quoted for the database in use.
            delSql = "Delete From " & QuoteTableName(tbl.TableName) & " where (" & QuoteColumnName(tbl.DateColumn) & StartDateClause & ")"
            t = QuoteColumnName(tbl.DateColumn) & StartDateClause

            ' The return value is only logged; a failed or zero-row delete does not stop the
            ' remaining tables.
            result = Db.Execute(delSql, False)

            Log("Complete Cleanup of Data Base it took " & (Now - st).TotalSeconds & " seconds result=" & result & " records=" & Db.FileName)

        Next

        c_LastVacuumFile = Db.FileName
        ' Closing here frees the connection before the next device's database is opened on the
        ' same handle.
        Db.Close()

        Return True
    End Function

    Private Sub DeleteTableUsingLimit(ByVal db As DataBase, ByVal SQL As String, ByVal TBL As clsDataTables.clsDataTable, ByVal StartDateClause As String)
        Dim chuck As Integer = 5000
        Dim res As Integer
        Dim usemem As Long
        Dim startMem As Long

        If db.DBType = DB_Type.MYSQL Then
            SQL = SetLimit(SQL, 0, chuck)
        Else
            DoSQLiteCleanup(db, SQL, TBL, StartDateClause)
            Return
        End If

        Do
            startMem = GetUsedMemory()
            res = db.Execute(SQL, False)
            usemem = GetUsedMemory()

            Log("Info -- Execute for site " & c_SiteOptions.Opt("DBName") & " Mem Before=" & Format(startMem, "#,0.") & " Mem After=" & Format(usemem, "#,0.") & " Result=" & res & " SQL=" & SQL)

        Loop While (res = chuck)
    End Sub


    'Speicial code for SQlite Clean up due to abysmal performance of sqlite in using the last days data.
    Private Sub DoSQLiteCleanup(ByVal db As DataBase, ByVal StartSQL As String, ByVal tbl As clsDataTables.clsDataTable, ByVal StartDateClause As String)
        Dim start As Long
        Dim SQL As String
        Dim chuck As Integer = 10000
        Dim index As String
        Dim res As Integer

        If Not db.TablePresent(tbl.TableName) Then Exit Sub
        Log("Delete -- For " & db.DBName & " sql=" & StartSQL & " mem=" & Format(GetUsedMemory(), "#,0."))

        If tbl Is Nothing Then
            db.ExecuteScalar(StartSQL, False)
            Exit Sub
        End If

        index = DataTables.GetIndexName(tbl.TableName)

        SQL = FormSQL("Select %c% from %t%  ", index, tbl.TableName) & "where " & StartDateClause & " limit 1"
        start = db.ExecuteScalar(SQL, False)
        If start <= 0 Then Exit Sub

        Do
            start = start + chuck
            SQL = StartSQL & FormSQL(" and (%c% < %v)", index, start)
            res = db.Execute(SQL, False)
            If res <= 0 Then Exit Sub

            Log("Delete -- For " & db.DBName & " res=" & res & " sql=" & SQL & " mem=" & Format(GetUsedMemory(), "#,0."))
        Loop While True
    End Sub

End Class
