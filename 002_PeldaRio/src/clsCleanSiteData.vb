' Removes aged data for one site: for each device type except WebC it opens that device's
' database, vacuums it when the options allow, deletes old table rows in blocks, then removes old
' files, date-named folders and date-named database files. CleanUp stores the today/automatic
' flags in fields and then runs the whole pass on the caller's thread. c_LastVacuumFile is shared
' between device passes, so a database file reached again by the next device is not vacuumed or
' purged a second time. The row deletes follow one of two paths: MySQL repeats a limited delete,
' while SQLite walks the index column in fixed ranges.
Option Compare Text

Imports System.IO

Class clsCleanSiteData
	Private c_SiteOptions As clsBatchOptions
	Private c_ProcessFilesThread As System.Threading.Thread
	Private c_Today As Boolean
	Private c_AutoMatic As Boolean
	Private c_SiteDirectory As String
	''' <summary>
	''' Holds the file name of the database handled by the previous device pass. It is cleared at
	''' the start of each CleanUp run.
	''' </summary>
	Private c_LastVacuumFile As String = ""

	Sub New(ByVal Options As clsBatchOptions, SiteDirectory As String)
		c_SiteOptions = Options
		c_SiteDirectory = SiteDirectory
	End Sub

	Public Sub CleanUp(ByVal Today As Boolean, ByVal Automatic As Boolean)
		c_Today = Today
		c_AutoMatic = Automatic
		CleanUpThread()
	End Sub

	Private Sub CleanUpThread()
		Log("Start of Clean up for site " + c_SiteOptions.Opt("DBName"))
		' Reset so that the first device of this run always gets its vacuum and row purge, even if
		' the same file was handled in an earlier run.
		c_LastVacuumFile = ""
		Dim LclDb As DataBase = GetDB("Cleanup", c_SiteOptions)
		For Each D As DevType In DeviceList
			If D <> DevType.WebC Then
				If DeleteOldData(LclDb, c_AutoMatic, c_Today, D) = False Then
					Log("Cleanup Failed")
				End If
			End If
		Next D
		Log("Completion of Clean up for site " + c_SiteOptions.Opt("DBName"))
	End Sub

	''' <summary>
	''' Returns False only when the device's database cannot be opened. Later failures are logged by
	''' the called routines and do not change the result.
	''' </summary>
	Private Function DeleteOldData(ByVal Db As DataBase, ByVal AutoMatic As Boolean, ByVal Today As Boolean, ByVal Device As DevType) As Boolean
		Dim DeleteDate As Date
		Dim CurrentDate As Date = GetDay(Now)
		' Sets the retention boundary. For example, with CleanDaysinRear = 90, StartDate is
		' midnight 90 days before today.
		Dim StartDate As Date = CurrentDate.Subtract(TimeSpan.FromDays(c_SiteOptions.IntOpt("CleanDaysinRear")))
		Dim Sql As String = ""
		Dim DateClause As String = ""

		If Db.OpenDB(c_SiteOptions, False, Device, Date.Today) = False Then
			Return False
		End If

		' The same file was already vacuumed and purged for an earlier device. The jump skips that
		' work, but the file and folder cleanup below still runs.
		If Db.FileName() = c_LastVacuumFile Then
			' Vacuum complete by another source. Next source in line has last vacuum file
			GoTo EndOfRoutine
		End If

		Dim tmpVac As Boolean = False
		' A VacuumDataBase value of 1 vacuums only when run on a Sunday, 2 vacuums on every run,
		' and any other value never vacuums.
		If c_SiteOptions.IntOpt("VacuumDataBase") = 1 Then
			If Date.Today.DayOfWeek.Equals(DayOfWeek.Sunday) Then
				tmpVac = True
			End If
		ElseIf c_SiteOptions.IntOpt("VacuumDataBase") = 2 Then
			tmpVac = True
		End If

		If tmpVac And Db.DBType() = DB_Type.SQLite Then
			Dim di As DriveInfo
			Try
				' Free space is measured on the drive holding TEMP. If reading it throws, the
				' drive holding WINDIR is used instead.
				di = New DriveInfo(Path.GetPathRoot(System.Environment.GetEnvironmentVariable("TEMP").ToString))
			Catch ex As Exception
				Log("DeleteOldData", ex, "")
				di = New DriveInfo(Path.GetPathRoot(System.Environment.GetEnvironmentVariable("WINDIR").ToString))
			End Try
			If BoolVacuum Then
				Dim cdb As New FileInfo(Db.FileName())
				Log("Vacuum -- availabel memory: " + CStr(ComputerInfo.AvailablePhysicalMemory / Math.Pow(1024, 3)) + "GB")
				Log("Vacuum -- available disk space " + CStr(di.AvailableFreeSpace() / Math.Pow(1024, 3)) + "GB")
				Log("Vacuum -- db " + Db.DBName + " size: " + CStr(cdb.Length() / Math.Pow(1024, 3)) + "GB")

				' The vacuum is skipped when less than 1 GB of physical memory is free and the
				' file is larger than 2 GB.
				If (ComputerInfo.AvailablePhysicalMemory / Math.Pow(1024, 3)) < 1 And (cdb.Length() / Math.Pow(1024, 3)) > 2 Then
					Log("Vacuum -- Not enough available memory for vacuum of db " + Db.DBName() + ". Continueing...")
				Else
					' Vacuum proceeds only when free space on the TEMP drive exceeds the file
					' size by at least 10,000,000,000 bytes.
					If di.AvailableFreeSpace < (cdb.Length() + 10000000000) Then
						Log("Vacuum -- Not enough available disk space for vacuum of db " + Db.DBName() + ". Continueing...")
					Else
						Dim VacuumStart As Date = Now
						Log("Start Vacuum of Data Base " + Db.FileName())
						' The flag is set for the length of the VACUUM so other code can see that
						' one is running.
						DbVacuumInProgress = True
						Dim Res As Integer = Db.Execute("VACUUM", False)
						Log("Complete Vacuum of Data Base it took " + CStr((Now - VacuumStart).TotalSeconds) + " seconds result=" + Res.ToString() + " file=" + Db.FileName())
						cdb.Refresh()
						Log("Post Vacuum -- db " + Db.DBName + " size: " + CStr(cdb.Length() / Math.Pow(1024, 3)) + "GB")
						DbVacuumInProgress = False
					End If
				End If
			Else
				Log("Current settings does not meet db vacuum requirements for " + Db.DBName() + ". Continueing...")
			End If
		End If

		Dim DeleteSQL As String
		For Each Tbl As clsDataTables.clsDataTable In DataTables.GetTables()
			If Tbl.Agging <> Agging.None AndAlso Tbl.Agging <> Agging.SignalTable Then
				' In today mode, every aging table loses the rows dated today or later, whatever
				' its aging type.
				If Today Then
					DeleteDate = CurrentDate
					DateClause = " >= '" + Format(Now, "yyyy-MM-dd") + "'"
				Else
					' Normal tables keep CleanDaysinRear days. Month tables keep 30 more days:
					' with 90 days, Normal rows before 90 days ago are deleted and Month rows
					' before 120 days ago.
					If Tbl.Agging = Agging.Normal Then
						DeleteDate = StartDate
					End If
					If Tbl.Agging = Agging.Month Then
						DeleteDate = CurrentDate.Subtract(TimeSpan.FromDays(30))
						StartDate = CurrentDate.Subtract(TimeSpan.FromDays(c_SiteOptions.IntOpt("CleanDaysinRear")))
						DeleteDate = StartDate.Subtract(TimeSpan.FromDays(30))
					End If
					DateClause = " < '" + Format(DeleteDate, "yyyy-MM-dd") + "'"

				End If
				DeleteSQL = "Delete From " + QuoteTableName(Tbl.TableName) + " where (" + QuoteColumnName(Tbl.DateColumn) + DateClause + ")"
				' The bare date condition is passed on separately so that the SQLite path can
				' reuse it when finding the first matching row.
				Sql = QuoteColumnName(Tbl.DateColumn) + DateClause
				DeleteTableUsingLimit(Db, DeleteSQL, Tbl, Sql)
			End If
		Next

		If Db.TablePresent("trap") Then
			' The trap table reuses the date clause left by the last aging table in the loop
			' above.
			DeleteTableUsingLimit(Db, "Delete from trap where rtp_beg_time " + DateClause, Nothing, DateClause)
		End If
EndOfRoutine:
		' Recorded here, after both the skip path and the full path, so that the next device can
		' tell whether it shares this file.
		c_LastVacuumFile = Db.FileName()

		Dim ClcOpt As clsBatchOptions = c_SiteOptions

		DeleteFiles(ClcOpt.OptDir("DataDIR") + DirSep + "Cap", DeleteDate, Today, False)
		DeleteFiles(ClcOpt.OptDir("DataDIR") + DirSep + "Events", DeleteDate, Today, False)

		' The extra aging folders are cleared only in normal mode when AgeRTTFiles is set, using
		' the last DeleteDate chosen above.
		If c_SiteOptions.BoolOpt("AgeRTTFiles", False) = True And Today = False Then
			DeleteFiles(ClcOpt.OptDir("DataDIR"), DeleteDate, False, True)
			DeleteDirs(ClcOpt.OptDir("AuxRGDirectory"), DeleteDate, False, True)
			DeleteDirs(ClcOpt.OptDir("AuxPhoneDirectory"), DeleteDate, False, True)
			DeleteDirs(ClcOpt.OptDir("OBDirectory"), DeleteDate, False, True)
			DeleteFiles(ClcOpt.OptDir("CDRDirectory"), DeleteDate, False, True)
		End If
		ClcOpt = Nothing

		' Date-named folders and databases are always cut at StartDate, even in today mode.
		CleanOutDateBasedDirs(StartDate)
		CleanOutDateBasedDataBases(StartDate)

		Db.Close()

		Return True
	End Function

	Public Sub CleanOutDateBasedDirs(DayinRear As Date)
		' Only subfolders of DataDIR whose names begin with "20" are considered. A folder is
		' removed with all its contents.
		Dim DirNames As String() = Directory.GetDirectories(c_SiteOptions.OptDir("DataDIR"), "20*")
		Dim DateInName As Date
		For Each DirName As String In DirNames
			DateInName = GetDateFromPathName(DirName)
			' GetDateFromPathName returns 1/1/1980 for names without a usable date, and those
			' entries are left alone.
			If (DateInName <> #1/1/1980#) And (DateInName < DayinRear) Then
				Log("Delete Date Based Dir " + DirName)
				Directory.Delete(DirName, True)
			End If
		Next
	End Sub

	Public Sub CleanOutDateBasedDataBases(DayinRear As Date)
		' Scans the .db3 files under DBConfigPath\DBName and deletes those whose name date is
		' older than the boundary.
		Dim DBNames As String() = Directory.GetFiles(c_SiteOptions.Opt("DBConfigPath") + DirSep + c_SiteOptions.Opt("DBName"), "*.db3")
		Dim DateInName As Date
		For Each DBName As String In DBNames
			DateInName = GetDateFromPathName(DBName)
			If (DateInName <> #1/1/1980#) And (DateInName < DayinRear) Then
				Log("Delete Date Based Directory " + DBName)
				KillFileNoTest(DBName)
			End If
		Next
	End Sub

	''' <summary>
	''' With no table given, the statement is run once as is. Otherwise the rows are deleted in
	''' ranges of the index column, each range 10,000 values wide.
	''' </summary>
	Private Sub DoSQLiteCleanup(ByVal db As DataBase, ByVal StartSQL As String, ByVal tbl As clsDataTables.clsDataTable, StartDateClause As String)

		If tbl IsNot Nothing AndAlso db.TablePresent(tbl.TableName) = False Then
			Exit Sub
		End If


		Dim BlockSize As Int32 = 10000
		Dim RowID As Int64
		Dim IndexColumndName As String
		Dim Sql As String
		Dim Res As Int32

		Log("Delete -- For " + db.DBName + " sql=" + StartSQL + " mem=" + Format(GetUsedMemory(), "#,0."))
		If tbl Is Nothing Then
			db.ExecuteScalar(StartSQL, False)
			Exit Sub
		End If

		IndexColumndName = DataTables.GetIndexName(tbl.TableName)

		' Finds the index value of one row that matches the date clause. If the value is zero or
		' less, nothing is deleted.
		Sql = FormSQL("Select %c% from %t%  ", IndexColumndName, tbl.TableName) + "where " + StartDateClause + " limit 1"
		RowID = CLng(db.ExecuteScalar(Sql, False))
		If RowID <= 0 Then Exit Sub

		Do
			' The upper bound grows by 10,000 each pass. For example, a first row of 500 gives
			' passes below 10,500, then 20,500, and so on, and the loop stops at the first pass
			' that deletes no rows.
			RowID += BlockSize
			Sql = StartSQL + FormSQL(" and (%c% < %v)", IndexColumndName, RowID)
			Res = db.Execute(Sql, False)
			If Res <= 0 Then
				Exit Do
			Else
				Log("Delete -- For " + db.DBName + " res=" + Res.ToString + " sql=" + Sql + " mem=" + Format(GetUsedMemory(), "#,0."))
			End If
		Loop
	End Sub

	Private Sub DeleteDirs(ByVal FilesDir As String, ByVal DeleteDate As Date, ByVal Today As Boolean, ByVal RTT As Boolean)
		DeleteFiles(FilesDir, DeleteDate, Today, RTT)
		DeleteFiles(FilesDir + "\events", DeleteDate, Today, RTT)
	End Sub

	''' <summary>
	''' Routes a delete statement by database type. SQLite goes to DoSQLiteCleanup, and MySQL
	''' repeats the limited statement.
	''' </summary>
	Private Sub DeleteTableUsingLimit(ByVal db As DataBase, ByVal SQL As String, ByVal TBL As clsDataTables.clsDataTable, StartDateClause As String)
		' Delete rows in blocks of 5000 to avoid locking the database, table or speed up the cleanup.

		Dim Res As Int32
		Dim BlockSize As Int32 = 5000
		Dim Usedmem As Int64
		Dim Usedmem2 As Int64

		If db.DBType() = DB_Type.MYSQL Then
			' The limit is applied to the statement once, so each pass removes at most 5,000 rows.
			SQL = SetLimit(SQL, 0, BlockSize)
		Else
			' SQLITE
			DoSQLiteCleanup(db, SQL, TBL, StartDateClause)
			Exit Sub
		End If
		Do
			Usedmem = GetUsedMemory()
			Res = db.Execute(SQL, False)
			Usedmem2 = GetUsedMemory()
			My.Application.DoEvents()
			Log("Info -- Execute for site " + c_SiteOptions.Opt("DBName") + " Mem Before=" + Format(Usedmem, "#,0.") + " Mem After=" + Format(Usedmem2, "#,0.") + " Result=" + Res.ToString + " SQL=" + SQL)
		Loop Until Res <> BlockSize
	End Sub

	Private Sub DeleteFiles(ByVal FilesDir As String, ByVal DeleteDate As Date, ByVal DeleteToday As Boolean, ByVal RTT As Boolean)
		Dim ErrCount As Int32 = 0
		Dim FileNames As String()
		Dim LocalDir As String = ""

		If FilesDir = "" Then
			Exit Sub
		End If
		Log("Delete -- Delete Files dir=" + FilesDir + " Date=" + CStr(DeleteDate) + " Today=" + CStr(DeleteToday) + " RTT=" + RTT.ToString() + " memory=" + Format(GetUsedMemory(), "#,0."))

		Try
			' An empty directory name, a missing directory or one that cannot be listed is logged
			' and skipped without raising an error.
			LocalDir = GetLocalDrive(FilesDir)
			If Not Directory.Exists(LocalDir) Then
				Log("Delete Files -> Directory " + LocalDir + " does not exist")
				Exit Sub
			End If
			FileNames = Directory.GetFiles(LocalDir)
		Catch ex As Exception
			Log("Delete Files -> Unable to Access Directory " + LocalDir)
			Exit Sub
		End Try
		Try
			' The time is cut from the boundary so that the comparison below works on whole days.
			DeleteDate = New Date(DeleteDate.Year, DeleteDate.Month, DeleteDate.Day)
			Dim cnt As Integer = 0
			Dim FileDate As Date
			For Each FileName As String In FileNames
				' The file's date is taken from its CDR time first and from its name second. If
				' both give 1/1/1980, the file is treated as undated and kept.
				FileDate = GetCDRFileTime(FileName)
				If FileDate = #1/1/1980# Then
					FileDate = GetTimefromFN(FileName)
				End If
				If FileDate = #1/1/1980# Then
					Log("Bad Date in File " + FileName)
					Continue For
				End If
				' Today mode deletes only files dated on the day of DeleteDate, at any time.
				If (DeleteToday And FileDate.Date = DeleteDate) Or (DeleteToday = False And FileDate < DeleteDate) Then
					Try
						Kill(FileName)
						lg.LogDebug("Will delete file " + FileName)
						cnt += 1
					Catch ex As Exception
						Log("Unable to delete file=" + FileName + " due to -> " + ex.Message)
						ErrCount += 1
						' After the eleventh failed delete, the rest of this directory is
						' abandoned.
						If ErrCount > 10 Then
							Log("Warning -- Will Stop trying to deleting files since unable to delete " + ErrCount.ToString() + " files " + FilesDir)
							Exit Sub
						End If
					End Try
				End If
			Next FileName
			Log("Delete -- Deleted " + cnt.ToString() + " files from " + LocalDir + " for dates before " + CStr(DeleteDate) + " memory=" + Format(GetUsedMemory(), "#,0."))
		Catch ex As Exception
			Log("DeleteFiles", ex, "")
		End Try
	End Sub
End Class
