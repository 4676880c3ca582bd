' Runs one processing batch for a site: it picks the files to process for a device type and day,
' runs every registered task over them, and writes each registered table to the database, to CSV
' files and to grids. RunSiteBatch and RunCDRBatch choose files either from the database's pending
' queue or, in legacy mode, by scanning the device directory. RunSiteBatch then hands its files to
' RunBatch, which builds fresh task objects, lets the RTT or CAP reader feed them, calls
' ReadFilesComplete on each task, and then runs UpdateBatchData inside one transaction followed by
' PostBatch. A table reaches any output only if it was registered beforehand through AddBatchData.
' Nested classes parse the option values, hold per-table settings, order CAP files by timestamp
' and log matching SIP messages to capture files. Option Compare Text makes the string comparisons
' done with = and <> in this file case-insensitive.
Option Compare Text
Public Class clsBatch
    ''' <summary>
    ''' Rebuilt by AddBatchTasks on every RunBatch. Entries can be Nothing (bt_Interval,
    ''' bt_BranchInterval and bt_Performance are not created in this class), so every loop over the
    ''' list skips Nothing entries.
    ''' </summary>
    Dim c_BatchTasks As New List(Of StandardTasks) ' List of all the Batch Tasks
    ''' <summary>
    ''' Filled by AddBatchData and never cleared here. GetBatchDataTable returns the first entry
    ''' whose table matches, so registering the same table a second time has no effect on lookups.
    ''' </summary>
    Dim c_BatchTableData As New List(Of clsBatchData) ' Contains Data on what Tables to Process after the Batch
    ''' <summary>
    ''' Holds the database's next auto-increment value for the files table. It is set during file
    ''' selection and passed to bt_Files.AddFiles; it stays 1 until a selection has run.
    ''' </summary>
    Dim c_FileStartIndex As Integer = 1
    ''' <summary>
    ''' Loaded from the SIPSig table by RunSiteBatch while its database is open, then given to
    ''' clsSIPTask in RunBatch. A direct call to RunBatch reuses whatever an earlier RunSiteBatch
    ''' left here.
    ''' </summary>
    Dim c_SIPSIGDT As DataTable
    ''' <summary>
    ''' Loaded only for RTT batches and passed to bt_Performance.StartUP.
    ''' </summary>
    Dim c_PerformanceComputeDT As DataTable
    Public bt_Name As String
    ''' <summary>
    ''' Output file names are built by plain concatenation (for example bt_SaveDir &amp; AppName
    ''' &amp; "_Msg.cap"), so this value must end with a directory separator.
    ''' </summary>
    Public bt_SaveDir As String = AppPath
    Public bt_StartDate As DateTime
    Public bt_Options As clsBatchOptions
    Public bt_FileType As FileType
    Public bt_CurrentDeviceType As DevType
    Public bt_Site As clsSite
    ''' <summary>
    ''' Checked on entry to RunCDRBatch, RunSiteBatch and RunBatch, and again in RunBatch after the
    ''' tasks finish; each check returns 0.
    ''' </summary>
    Public bt_StopBatch As Boolean = False
    Public bt_ExtFileDir As String
    ''' <summary>
    ''' Set by GetLocalDrive from bt_ExtFileDir. It is used for local file access, while the Ext
    ''' form is used in logged and stored names.
    ''' </summary>
    Public bt_IntFileDir As String
    Friend bt_DB As DataBase

    Public bt_SIPTask As clsSIPTask
    Public bt_Q931 As clsQ931
    Public bt_Events As clsEvents
    Public bt_SIProp As clsSIPProperties
    Public bt_RTP As clsRTPData
    Public bt_Interval As clsInterval
    Public bt_BranchInterval As clsBranchInterval
    Public bt_PerSecond As clsPerSecondData
    Public bt_Files As clsFiles
    Public bt_RTT As clsRTTReader
    Public bt_CAP As clsCAPReader
    Public bt_CSTA As clsCSTATask
    Public bt_HandleMessage As clsHandleMsg
    Public bt_OpRTTMessages As clsRTTTask
    Public bt_BatchSIPStats As String = ""
    Public bt_Performance As clsPerformance
    Public bt_MGCP As clsMGCP
    Public bt_CallAssociationCallIDs As clsIntList
    Public bt_Mode As ProgramMode = ProgramMode.Automatic
    Public bt_Opt_Make_Cap_Event_Files As Boolean
    ''' <summary>
    ''' Written to the database only when it holds exactly one row, and emptied after every database
    ''' update in RunBatch.
    ''' </summary>
    Public bt_FinalStatusBatch As DataTable = InitDT(dbTable.Batch_Status)
    ''' <summary>
    ''' Set once when the object is created and not reset by RunBatch, so the batch times that get
    ''' logged and stored count from construction.
    ''' </summary>
    Public bt_BatchProcessingStartTime As Date = Now
    Public bt_SIP_Logger As clsSIPLogger
    Public bt_UCE_Mapping As clsCTXAssociation
    Public bt_TID_Mapping As clsTIDCallid

    ''' <summary>
    ''' Both regexes are set by SetupVariables. Nothing turns off the matching clsSIPLogger output.
    ''' </summary>
    Public Opt_Dump_Register_Regexp As Text.RegularExpressions.Regex = Nothing
    Public Opt_Dump_SIP_Regexp As Text.RegularExpressions.Regex = Nothing
    Public Opt_Show_Phone_Codecs As Boolean = False
    Public Opt_Save_Options As Boolean = True
    Public Opt_Save_Sub_Notify As Boolean = True
    Public Opt_Save_DNB_Star_2x As Boolean = True
    Public Opt_Slow_Cleanup As Boolean = False
    Public Opt_Save_Info_Messages As Boolean = True
    Public Opt_Belvabex_Test As Integer = 7
    ''' <summary>
    ''' The options are already filled in, so SetupVariables only copies the regexes and flags into
    ''' this batch.
    ''' </summary>
    Public Sub New(Options As clsBatchOptions, SaveDirectory As String)
        bt_Options = Options
        bt_SaveDir = SaveDirectory
        bt_Options.SetupVariables(Me)
    End Sub
    ''' <summary>
    ''' The control string only supplies the list of valid keys. SetDictonary then replaces the
    ''' option values with the dictionary from clsOptions. Opt, IntOpt and BoolOpt look up keys in
    ''' lower case.
    ''' </summary>
    Public Sub New(Options As clsOptions, SaveDirectory As String)
        Dim DCT As Generic.Dictionary(Of String, String) = Options.OptionstoHT("")
        ' Entries are separated by "|" and fields by ","; the second field is the key. For example
        ' "Text,IP,IP Address DB" registers the key "ip", and "Space,," registers nothing because
        ' its key is blank.
        bt_Options = New clsBatchOptions("Combo,Profile,Site,Default|Space,,|Text,IP,IP Address DB|Text,UserName,User Name|Text,Password,Password|Text,DBName,Data Base Name|Combo,DBType,Data Base Type,MYSQL,SQLite|TextBrowse,DataDIR,8K RTT Dir|TextBrowse,AuxRGDirectory,RG's CAP Dir|TextBrowse,AuxPhoneDirectory,Phone's CAP Dir|TextBrowse,OSSDirectory,SBC Dir|TextBrowse,OBDirectory,Open Branch Dir|TextBrowse,CDRDirectory,CDR Dir|Text,SIPRegExp,SIP Log SIP Msgs Matching|Text,DBConfigPath,SQLite DB Path|Text,Opt_Dump_Register_Regexp,RegExp for SIP Registers|Text,Opt_Dump_SIP_Regexp,RegExp for SIP Messages|Number,DaysinRear,Days in Rear,10|Number,FilesEachCycle,Files Each Cycle,200|Number,CleanDaysinRear,Clean Days in Rear,10|Number,MinNumberofFiles,Min Number of Files,1|Check,MakeCapandEventFiles,,Make CAP and Event File|Check,AgeRTTFiles,,Age RTT Files|Check,DoPerformanceCollection,,Enable V5+ Performance Collection,0|Check,enablePerformanceThreshold,,Perf Values Based upon Thresholds,1|Check,Opt_Save_Info_Messages,,Save Info Messages,1|Check,Opt_Save_Options,,Save Options Messages,1|Check,SubNotifytoDB,,Save Subscribe - Notify in DB,1|Check,Opt_Save_DNB_Star_2x,,Save DNB's with *2x,1|Check,Opt_Show_Phone_Codecs,,Save Phone Codecs in Log,0|Check,Opt_Slow_Cleanup,,Do a Slow Cleanup of the DataBase,0|Number,DBPartition,Database Mode,0|Number,VacuumDataBase,Vacuum Database,0|Number,LegacyMode,Legacy Mode,0|Number,RAMDriveUsage,Use RAM Drive,0|Number,Opt_BelvabexTest,Options - Testing,0")
        bt_Options.SetDictonary(DCT)
        bt_SaveDir = SaveDirectory
        bt_Options.SetupVariables(Me)
    End Sub
    ''' <summary>
    ''' Returns 0 when the batch is stopped, when no CDR directory is configured, when the folder is
    ''' shorter than two characters, or when the database cannot be opened. Otherwise it returns
    ''' what clsCDR.CDRTask reports.
    ''' </summary>
    Public Function RunCDRBatch(Site As clsSite, FirstTime As Boolean, folder As String, D As Date) As Integer
        Dim st As DateTime = Now
        Dim ReturnValue As Integer = 0
        If bt_StopBatch Then Return 0
        ' OptDir strips trailing separators, and exactly one separator is added back below.
        Dim CDRDir As String = bt_Options.OptDir("CDRDirectory")
        Dim LegacyMode As Boolean = bt_Options.BoolOpt("LegacyMode", False)
        If CDRDir.Equals("") Then Return ReturnValue
        CDRDir &= DirSep
        bt_FileType = FileType.CDR
        bt_Name = "CDR"
        bt_Site = Site
        bt_CurrentDeviceType = DevType.CDR
        bt_ExtFileDir = folder
        If bt_ExtFileDir.Length < 2 Then Return 0

        Dim DB As DataBase
        Try
            ' A failed open and an exception both end the batch with 0. Only the exception path
            ' gives no device type in the log.
            DB = GetDB(bt_Name, bt_Options, bt_CurrentDeviceType)
            If Not DB.OpenDB(bt_Options, bt_CurrentDeviceType, False, D) Then
                Log("Unable to Open DB for Batch=" & bt_Name & " opt=" & bt_Options.AllOpts & bt_CurrentDeviceType)
                Return 0
            End If
        Catch ex As Exception
            Log("Unable to Open DB for Batch=" & bt_Name & " opt=" & bt_Options.AllOpts)
            Return 0
        End Try

        Dim NumFilesinDB As Integer
        Dim Files() As String
        ' Legacy mode scans the folder on disk. Otherwise the pending queue is read from the files
        ' database. In both cases NumFilesinDB receives the files table's auto-increment value
        ' minus one.
        If LegacyMode Then
            Files = GetFilesforBatch(DB, NumFilesinDB).ToArray()

        Else
            Files = getDBPendingFiles(bt_Options, bt_CurrentDeviceType, D, NumFilesinDB)

        End If

        If Files.Length > 0 Then
            bt_Site.UpdateStatus("Processing " & Files.Length & " CDR files")
            lg.LogDebug("Found " & Files.Length & " CRD Files to process")
            ' The whole CDR file set is written in one transaction.
            DB.BeginTransaction()
            Dim acdr As New clsCDR(DB)
            ReturnValue = acdr.CDRTask(DB, Files, NumFilesinDB, FirstTime, bt_Options.Opt("DBName"))
            DB.EndTransaction()
            Log("Complete with CDRs path=" & CDRDir)

            ' The last file in list order supplies the time recorded as the site's latest CDR
            ' data.
            Dim lasttime As Date = GetTimefromFN(Files(Files.Length - 1))
            bt_Site.UpdateCDRData(lasttime, Files.Length, (Now - st).TotalSeconds)
        Else
            ' In legacy mode an empty result also drops the folder from the FileBroker. The
            ' queue-based path leaves the folder registered.
            If LegacyMode Then bt_Site.FileBroker.RemoveDir(DevType.CDR, folder)
        End If
        DB.Close()
        Return ReturnValue
    End Function
    ''' <summary>
    ''' DisplayInfo has the form "hidden columns|sort column|sort direction" with an optional fourth
    ''' part naming a row-hide column. For example "Idx,Port|Time|ASC|Active" hides Idx and Port,
    ''' sorts on Time ascending, and hides rows whose Active value is "0". Any other number of parts
    ''' clears all display settings. The entry is added to the list before its fields are set, and
    ''' the function always returns True.
    ''' </summary>
    Function AddBatchData(Type As dbTable, toDt As UpdateDataTable, DisplayName As String, DisplayOK As Boolean,
                          MakeCSV As Boolean, MakeDB As Boolean, DoforCapFile As Boolean, DisplayInfo As String) As Boolean


        Dim BatchData As New clsBatchData
        c_BatchTableData.Add(BatchData)
        With BatchData
            .Table = Type
            ' An empty DisplayName falls back to the enum name of the table.
            If DisplayName.Equals("") Then
                .DisplayName = Type.ToString
            Else
                .DisplayName = DisplayName

            End If
            .toDt = toDt
            .DisplayOK = DisplayOK
            .MakeCSV = MakeCSV
            .MakeDB = MakeDB
            .DoforCAPFile = DoforCapFile
            .DisplayInfo = DisplayInfo

            Dim s() As String = DisplayInfo.Split("|"c)
            If s.Length = 3 Or s.Length = 4 Then
                If Not s(0).Equals("") Then
                    .DisplayHides = s(0).Split(","c)
                Else
                    .DisplayHides = InitArray()
                End If

                .DisplaySortColumn = s(1)
                .DisplaySortDirection = s(2)
                If s.Length = 4 Then
                    .RowHideColumn = s(3)
                Else
                    .RowHideColumn = ""
                End If
            Else
                .DisplayHides = InitArray("")
                .DisplaySortColumn = ""
                .DisplaySortDirection = ""
                .RowHideColumn = ""
            End If
        End With
        Return True
    End Function
    ''' <summary>
    ''' The table must already be registered through AddBatchData. Otherwise GetBatchDataTable
    ''' returns Nothing and setting UpdateDB throws a NullReferenceException. Once set,
    ''' UpdateBatchData calls this writer instead of DTtoDB.
    ''' </summary>
    Friend Function AddExtraBatchData(Type As dbTable, Update As UpdateDB) As Boolean

        With GetBatchDataTable(Type)
            .UpdateDB = Update
        End With
        Return True
    End Function
    ''' <summary>
    ''' Sets up the batch state, reads the tables that the tasks need while the database is open,
    ''' closes the database, and then delegates the work to RunBatch. It returns the number of files
    ''' the reader processed, or the length of the selected list when that count is 0.
    ''' </summary>
    Public Function RunSiteBatch(Site As clsSite, FileType As FileType, Devtype As DevType, folder As String, D As Date) As Integer
        If bt_StopBatch Then Return 0
        ' A provisional start date taken from the folder name. RunBatch replaces it with the start
        ' date derived from the files.
        bt_StartDate = GetDateFromFolderName(folder)
        bt_Site = Site
        bt_Name = Site.SiteName

        bt_FileType = FileType
        bt_CurrentDeviceType = Devtype
        Dim dt As DateTime = Now

        Dim LegacyMode As Boolean = bt_Options.BoolOpt("LegacyMode", False)

        bt_ExtFileDir = folder
        ' A folder shorter than two characters is treated as no folder.
        If bt_ExtFileDir.Length < 2 Then Return 0

        bt_Opt_Make_Cap_Event_Files = bt_Options.BoolOpt("MakeCapandEventFiles", False)

        Dim DB As DataBase
        Try
            DB = GetDB(Site.SiteName, bt_Options, bt_CurrentDeviceType)
            If Not DB.OpenDB(bt_Options, bt_CurrentDeviceType, False, D) Then
                Log("Unable to Open DB for Batch=" & Site.SiteName & " opt=" & bt_Options.AllOpts)
                ' After a failed open, CheckDB is called with this site's name, the device type
                ' and the day before the batch gives up.
                CheckDB(bt_Name, bt_Options, True, False, False, Devtype, D)
                Return 0
            End If
        Catch ex As Exception
            Log("Unable to Open DB for Batch=" & Site.SiteName & " opt=" & bt_Options.AllOpts & "device =" & bt_CurrentDeviceType)
            Return 0
        End Try


        Dim ReturnValue As Integer = 0


        Dim ProcessedFiles As String()
        If LegacyMode Then
            ' The index count is needed only for its side effect on c_FileStartIndex; the local
            ' copy is discarded.
            Dim NumFilesinDB As Integer
            ProcessedFiles = GetFilesforBatch(DB, NumFilesinDB).ToArray
        Else

            Dim NumFilesinDB As Integer
            ProcessedFiles = getDBPendingFiles(bt_Options, bt_CurrentDeviceType, D, NumFilesinDB)
        End If

        ' No work for this folder on this day, so it is removed from the FileBroker and the batch
        ' returns 0.
        If ProcessedFiles.Length = 0 Then
            bt_Site.FileBroker.RemoveDir(Devtype, folder) ' Remove directory from FileBroker
            DB.Close()
            Return 0
        End If

        ' Call-ID fixing is primed with the first file before any task exists, using the
        ' still-open database.
        bt_Site.FixCallIDs.StartBatchFixCallID(DB, ProcessedFiles(0), Devtype)

        If ProcessedFiles.Length > 0 AndAlso bt_Interval IsNot Nothing Then
            ' Interval objects are created elsewhere and may be Nothing. When present, they get
            ' the time of the first file and the open database.
            bt_Interval.StartofBatch(GetTimefromFN(ProcessedFiles(0)), DB, bt_Name, Me)
        End If
        If ProcessedFiles.Length > 0 AndAlso bt_BranchInterval IsNot Nothing Then
            bt_BranchInterval.StartofBatch(GetTimefromFN(ProcessedFiles(0)), DB, bt_Name, Me)

        End If
        If 1 Or bt_FileType = FileType.RTT Then
            ' Read now because the database is closed before RunBatch, and clsSIPTask only
            ' receives this table.
            c_SIPSIGDT = DB.DBtoDT(dbTable.SIPSig.ToString)
        End If

        If bt_FileType = FileType.RTT Then
            c_PerformanceComputeDT = DB.DBtoDT(dbTable.Resource_Computation.ToString)
        End If
        ' Registers start up while the database is still open. The database is then closed because
        ' RunBatch opens its own connection for writing.
        bt_Site.Registers.StartUP(Me)
        DB.Close()
        Log("Info -- Setup for Batch " & bt_Name & " date=" & bt_StartDate & " dev=" & Devtype.ToString & " took " & Format((Now - dt).TotalSeconds, "###0.00") & " seconds")

        Dim NumFilesProcessed As Integer = 0
        ' Runs without grid displays or CSV output, but with database writes.
        ReturnValue = RunBatch(ProcessedFiles, False, True, False, D, NumFilesProcessed)
        ' An integer in a Boolean context: the summary is logged only when RunBatch reports a
        ' nonzero event count.
        If ReturnValue Then

            Dim TotalTime As String = Format((Now - bt_BatchProcessingStartTime).TotalSeconds, "###0.00") & " seconds"
            Dim STR As String = "Complete Batch for " & bt_CurrentDeviceType.ToString & " with " & ReturnValue & " events in " & TotalTime
            Log(STR)
            bt_Site.UpdateStatus(STR)
            Log("Status -- Batch Complete " & bt_Name & " " & bt_BatchSIPStats & " device=" & bt_CurrentDeviceType.ToString & " time for batch " & TotalTime & " Start=" & bt_StartDate)
        End If
        ' The count comes from the RTT reader. CAP batches leave it at 0, so they fall through to
        ' the list length.
        If NumFilesProcessed Then Return NumFilesProcessed

        Return ProcessedFiles.Length
    End Function
    ''' <summary>
    ''' Runs tasks in the order set by AddBatchTasks: Clear, then reading, then ReadFilesComplete,
    ''' then table output, then Close. It returns the event count from the reader, or 0 when the
    ''' batch is stopped, when Files is empty, or when an exception occurs. NumFilesProcessed is
    ''' filled only by the RTT reader.
    ''' </summary>
    Public Function RunBatch(Files As String(), UpdateDisplays As Boolean, UpdateDB As Boolean, SaveResultFiles As Boolean, D As Date, ByRef NumFilesProcessed As Integer) As Integer
        Dim ReturnValue As Integer = 0
        Dim ModBatchTasks As StandardTasks = Nothing


        Try
            If Files.Length = 0 Or bt_StopBatch Then Return 0
            bt_Site.UpdateStatus("Setup for " & bt_CurrentDeviceType.ToString)

            ' A reader is created only for its own file type; a reader of the other type is left
            ' as it was.
            If bt_FileType = FileType.RTT Then bt_RTT = New clsRTTReader(Me)
            If bt_FileType = FileType.CAP Then bt_CAP = New clsCAPReader(Me)
            bt_Events = New clsEvents(Me)
            bt_Q931 = New clsQ931(Me)
            ' MGCP state belongs to the site and carries over between batches.
            bt_MGCP = bt_Site.SiteMGCPData

            bt_Files = New clsFiles(Me)
            If bt_Interval IsNot Nothing Then bt_Interval.StartBatch(Me)
            If bt_BranchInterval IsNot Nothing Then bt_BranchInterval.StartBatch(Me)
            ' Local working files in the save directory. They are filled during reading and later
            ' merged, compressed or copied by DoMimeMerge and WriteFiles.
            bt_Files.LocalBatchCapFile = bt_SaveDir & AppName & "_Msg.cap"
            bt_Files.LocalBatchMimeFile = bt_SaveDir & AppName & "_Mime.cap"
            bt_Files.LocallBatchEventFile = bt_SaveDir & AppName & "_Events.csv"

            bt_SIProp = New clsSIPProperties(Me)

            bt_RTP = New clsRTPData(Me)



            bt_PerSecond = New clsPerSecondData(Me, "Screen Update", 24)

            bt_SIPTask = New clsSIPTask(Me, c_SIPSIGDT)
            bt_CSTA = New clsCSTATask(Me)
            bt_UCE_Mapping = New clsCTXAssociation(Me)
            bt_TID_Mapping = New clsTIDCallid(Me)
            If bt_Performance IsNot Nothing Then bt_Performance.StartUP(Me, c_PerformanceComputeDT)

            ' One SIP logger is kept per site and reused by later batches. It keeps the batch it
            ' was created with, so its regexes come from that first batch.
            If bt_Site.SIPLogger Is Nothing Then bt_Site.SIPLogger = New clsSIPLogger(Me)
            bt_SIP_Logger = bt_Site.SIPLogger
            bt_HandleMessage = New clsHandleMsg()
            If bt_RTT IsNot Nothing Then bt_OpRTTMessages = New clsRTTTask(bt_RTT, Me)
            c_BatchTasks.Clear()
            ' Must run after every task object above exists, because the list stores the current
            ' instances.
            AddBatchTasks() ' List of all the Tasks that need to run.

            ' Clear out the Previous run
            For Each ModBatchTasks In c_BatchTasks
                If ModBatchTasks Is Nothing Then Continue For
                ' Clears state left by a previous run of the same task objects.
                ModBatchTasks.Clear()
            Next



            ' File rows are numbered from c_FileStartIndex. The batch start date is then derived
            ' from the registered files and used to start MGCP.
            bt_Files.AddFiles(Files, bt_FileType, c_FileStartIndex)
            bt_StartDate = bt_Files.GetFilesStartDate()
            bt_MGCP.StartUp(Me, bt_StartDate)

            Log("Start Batch " & bt_Name & " with files=" & bt_Files.Count() & " opts=" & bt_Options.AllOpts)
            UpdateMainStatus("Start Batch with " & bt_Files.Count() & " files", False)

            If bt_FileType = FileType.RTT Then ReturnValue += bt_RTT.ProcessRTTFiles(bt_Files, NumFilesProcessed)
            If bt_FileType = FileType.CAP Then ReturnValue += bt_CAP.AnalyzeCaps(bt_Files)

            ' The deferred updater is told that reading is finished before the tasks run
            ' ReadFilesComplete.
            If bt_Site.DeferredDBUpdate IsNot Nothing Then bt_Site.DeferredDBUpdate.ReadsComplete(Me)
            ' Saves the event data and sets the remote CAP and Event file names that WriteFiles
            ' uses later in PostBatch.
            SetupDataAfteRTTFilesRead()

            For Each ModBatchTasks In c_BatchTasks
                If ModBatchTasks Is Nothing Then Continue For
                UpdateMainStatus("Doing task " & ModBatchTasks.Name, False)
                ' Each task runs in its own Try, so one failing task is logged and the remaining
                ' tasks still run.
                Try
                    ModBatchTasks.ReadFilesComplete()
                Catch ex As Exception
                    Log("RunBatch", ex, "Unhandled exception ReadfilesComplete for name=" & ModBatchTasks.Name)
                End Try
            Next

            If bt_OpRTTMessages IsNot Nothing Then bt_OpRTTMessages.Close()

            ' A stop requested during reading returns 0 before anything is written to the
            ' database.
            If bt_StopBatch Then Return 0
            'Do the write to the DB unless asked not to do so.

            Dim Dbase As DataBase = GetDB(bt_Name, bt_Options, bt_CurrentDeviceType)
            ' When UpdateDB is False, UpdateBatchData still runs for displays and CSV, with a
            ' database object that was never opened.
            If UpdateDB Then
                If Dbase.OpenDB(bt_Options, bt_CurrentDeviceType, False, D) Then
                    ' All table writes share one transaction. PostBatch runs after it ends, so its
                    ' duplicate fixing sees the new rows.
                    Dbase.BeginTransaction()
                    UpdateBatchData(Dbase, UpdateDisplays, SaveResultFiles, UpdateDB)
                    Dbase.EndTransaction()

                    PostBatch(Dbase)

                    If bt_FinalStatusBatch.Rows.Count = 1 Then
                        bt_FinalStatusBatch.Rows(0).Item("ProcessingTime") = Math.Round((Now - bt_BatchProcessingStartTime).TotalSeconds, 2)
                        Dbase.DTtoDB(bt_FinalStatusBatch)
                    End If
                    bt_FinalStatusBatch.Rows.Clear()
                    Dbase.Close()
                Else
                    Log("Error -- Unable to open DataBase for " & bt_Name)
                End If
            Else
                UpdateBatchData(Dbase, UpdateDisplays, SaveResultFiles, UpdateDB)
            End If


            ' The Mime merge runs only in user mode.
            If MasterMode = ProgramMode.UserMode Then DoMimeMerge()
            For Each ModBatchTasks In c_BatchTasks
                If ModBatchTasks Is Nothing Then Continue For
                ModBatchTasks.Close()
            Next
            ' Deferred database updates start only after every task has closed.
            If bt_Site.DeferredDBUpdate IsNot Nothing Then bt_Site.DeferredDBUpdate.StartDeferredDBUpDates(Me, D)
            Return ReturnValue
        Catch ex As Exception
            Dim ModName As String = ""
            If ModBatchTasks IsNot Nothing Then ModName = ModBatchTasks.Name
            Log("RunBatch", ex, "Last Task=" & ModName)
            For Each ModBatchTasks In c_BatchTasks
                If ModBatchTasks Is Nothing Then Continue For
                ModBatchTasks.Close()
            Next
        End Try
        Return 0
    End Function
    Public Delegate Sub DoDisplayTask(tbl As clsBatchData, dt As DataTable)
    ''' <summary>
    ''' With MakeCapandEventFiles on, the remote names are "Cap" plus separator plus "Cap_&lt;batch
    ''' start as yyyyMMddHHmmss&gt;.cap.gz" and the matching Events ".csv.gz" name, each prefixed by
    ''' the external or internal folder. With the option off, both prefixes and names are blank, so
    ''' the remote names become empty and the folder checks use the relative paths "Cap" and
    ''' "Events". indir &amp; "Cap" assumes bt_IntFileDir ends with a separator.
    ''' </summary>
    Public Sub SetupDataAfteRTTFilesRead()
        Dim FinalCAPFile As String = ""
        Dim FinalEventFile As String = ""
        Dim exdir As String = bt_ExtFileDir
        Dim indir As String = bt_IntFileDir
        If bt_Opt_Make_Cap_Event_Files Then
            Dim org As String = Format(bt_Files.GetBatchStartDate, "yyyyMMddHHmmss")
            FinalCAPFile = "Cap" & DirSep & "Cap_" & org & ".cap"
            FinalEventFile = "Events" & DirSep & "Events_" & org & ".csv"
            FinalCAPFile &= ".gz"
            FinalEventFile &= ".gz"
        Else
            exdir = ""
            indir = ""
        End If
        ' The local event file is always written, whatever the option says.
        bt_Events.SaveEventData(bt_Files.LocallBatchEventFile)
        bt_Files.ExtRemoteBatchCapFile = ""
        bt_Files.IntRemoteBatchCapFile = ""
        If bt_Mode = ProgramMode.Automatic Then
            If bt_FileType = FileType.RTT Then
                ' The Cap folder and CAP remote names are set up only for RTT batches; the Events
                ' folder is set up for every automatic-mode batch.
                If Not IO.Directory.Exists(indir & "Cap") Then MkDir(indir & "Cap")
                bt_Files.ExtRemoteBatchCapFile = exdir & FinalCAPFile
                bt_Files.IntRemoteBatchCapFile = indir & FinalCAPFile
            End If

            If Not IO.Directory.Exists(indir & "Events") Then MkDir(indir & "Events")
            bt_Files.ExtRemoteBatchEventFile = exdir & FinalEventFile
            bt_Files.IntRemoteBatchEventFile = indir & FinalEventFile
        End If

    End Sub
    ''' <summary>
    ''' Fixes duplicates in a window that starts two hours before the batch start but never crosses
    ''' into the previous day. For example, a start at 14:00 gives 12:00, while a start at 01:00
    ''' would reach the previous day, so one second after midnight of the start day is used. It then
    ''' writes the compressed files and runs the lost-register check.
    ''' </summary>
    Private Sub PostBatch(DB As DataBase)
        If Not DB.isDataBaseOpen Then Return
        Dim Time As Date = bt_Files.GetBatchStartDate.AddMinutes(-120)
        If GetDay(Time) <> GetDay(bt_Files.GetBatchStartDate) Then Time = GetDay(bt_Files.GetBatchStartDate).AddSeconds(1)
        bt_Site.FixCallIDs.PostBatchFixCallIDDups(Me, Time, DB, bt_SIPTask.c_SIPCalls)
        bt_Q931.FixQ931Dups(DB, Time)

        ' CSeq duplicates are fixed only for RTT batches.
        If bt_FileType = FileType.RTT Then bt_Events.FixCSeqDups(Me, DB)
        WriteFiles()
        ' Built with the open database and this batch; the instance is not kept.
        Dim LostRegisters As New clsLostRegisters(DB, Me, True)
    End Sub
    ''' <summary>
    ''' A linear search; it returns Nothing for a table that was never registered.
    ''' </summary>
    Private Function GetBatchDataTable(s As dbTable) As clsBatchData
        For Each element In c_BatchTableData
            If element.Table = s Then Return element

        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Walks every dbTable value in enum order, so tables are written in declaration order, not
    ''' registration order. Tables that are unregistered, not flagged for CAP in a CAP batch, or not
    ''' marked MakeDB are only collected into the debug list. A single Try covers the whole loop, so
    ''' an exception ends the processing of every remaining table.
    ''' </summary>
    Private Sub UpdateBatchData(db As DataBase, DoDisplay As Boolean, DoCSV As Boolean, DoDB As Boolean)
        Try
            Dim NonStandard As String = ""
            ' Exposes the database through bt_DB while the table callbacks run.
            bt_DB = db
            Log("Start Update of the Batch Data")
            Dim tables As Array = [Enum].GetValues(GetType(dbTable))
            Dim c_Status As New clsStatusDisplay(tables.Length)
            For Each tbl As dbTable In tables
                Dim Element As clsBatchData = GetBatchDataTable(tbl)

                If Element Is Nothing Then
                    NonStandard &= tbl.ToString & ","
                    Continue For
                End If
                If Not Element.DoforCAPFile And bt_FileType = FileType.CAP Then
                    lg.LogDebug("Will not do table -> " & Element.DisplayName)
                    NonStandard &= tbl.ToString & ","
                    Continue For
                End If

                ' MakeDB gates every output for the table, including displays and CSV, not only
                ' the database write.
                If Not Element.MakeDB Then
                    NonStandard &= tbl.ToString & ","
                    Continue For
                End If

                ' A new empty table with the table's schema, filled by the registered toDt
                ' callback.
                Dim DT As DataTable = InitDT(Element.Table)

                If (Element.toDt IsNot Nothing) Then
                    c_Status.Intermediate("Process table=" & tbl.ToString)
                    Dim Starttime As Date = Now
                    Element.toDt(DT)
                    ' An empty result produces no display, no CSV file and no database write.
                    If DT.Rows.Count = 0 Then Continue For

                    If Element.DisplayOK And DoDisplay Then
                        DoDisplays(Element, DT)
                    End If
                    If Element.MakeCSV And DoCSV Then
                        DTtoCSV(DT, bt_SaveDir & Element.Table.ToString & ".csv")
                    End If
                    ' Rows of the Files and AuxFiles tables are reported to the file agent as
                    ' Processed, whether or not a database write follows.
                    If Element.Table = dbTable.Files Or Element.Table = dbTable.AuxFiles Then
                        DTtoFileAgent(DT, bt_Options.Opt("DBName"), bt_CurrentDeviceType, "Processed")
                    End If
                    Dim NumRowst As Integer
                    If Element.MakeDB And DoDB Then
                        If DT.Rows.Count > 0 Then
                            ' In these display modes the first column of every row is set to 0 on
                            ' a copy, and the copy is written; DT itself keeps its values.
                            If (Element.Table = dbTable.Files Or Element.Table = dbTable.AuxFiles) And (DisplayMode = UserMode.SuperUser Or DisplayMode = UserMode.User) Then
                                Dim DtwithoutIdx As DataTable = DT.Copy
                                For Each R As DataRow In DtwithoutIdx.Rows
                                    R.Item(0) = 0
                                Next

                                NumRowst = db.DTtoDB(DtwithoutIdx)

                            Else
                                ' A writer registered through AddExtraBatchData replaces DTtoDB
                                ' for this table.
                                If Element.UpdateDB IsNot Nothing Then
                                    Element.UpdateDB(DT, db)
                                Else
                                    Select Case db.DBType
                                        Case DB_Type.MYSQL
                                            NumRowst = db.DTtoDB(DT)
                                            NumRowst = DT.Rows.Count

                                        Case DB_Type.SQLite
                                            NumRowst = db.DTtoDB(DT)
                                        Case Else
                                            ' Throwing here lands in the outer Catch, so the
                                            ' remaining tables are not processed.
                                            Throw New Exception("UpdateBatchData -- Invalid DBType=" & db.DBType.ToString)
                                    End Select
                                End If
                            End If

                            Dim STR As String = "Processing Time for Table=" & tbl.ToString & " with " & DT.Rows.Count & " rows was " & Format((Now - Starttime).TotalSeconds, "###0.00") & " seconds for " & bt_Name

                            UpdateMainStatus(STR, True)

                            If Element.MakeDB And DoDB Then bt_Site.UpdateStatus(STR)

                        End If


                    End If


                End If
                Element = Nothing
            Next
            c_Status.Finished("Compete with Update Batch Data")
            lg.LogDebug("No Dynamic update for " & NonStandard)


        Catch ex As Exception
            Log("clsBatch.UpdateBatchData", ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Rows hidden here are deleted from a copy that only the grid shows, so UpdateBatchData still
    ''' writes them to CSV and the database.
    ''' </summary>
    Private Sub DoDisplays(tbl As clsBatchData, DT As DataTable)
        With tbl
            Dim DG As DataGridView = Tabs.SetupTab(.DisplayName)
            ' The copy keeps the deletions below out of the table that UpdateBatchData goes on to
            ' write.
            If Not .RowHideColumn.Equals("") Then DT = DT.Copy
            InitDGV(.Table.ToString, DataTables.GetControl(.Table), DG, DT, .DisplaySortColumn, .DisplaySortDirection)
            If Not .RowHideColumn.Equals("") Then
                ' Rows of a freshly filled table are removed from the collection as soon as they
                ' are deleted, so the loop runs backwards to keep the remaining indexes valid. For
                ' example, deleting row 5 of 10 moves row 6 down to index 5, which a forward loop
                ' would skip.
                For i As Integer = DT.Rows.Count - 1 To 0 Step -1
                    Dim Value As String = DT.Rows(i).Item(.RowHideColumn).ToString
                    If Value = "0" Then DT.Rows(i).Delete()
                Next
            End If
            For Each DisabledColumn As String In .DisplayHides
                If DisabledColumn.Equals("") Then Continue For
                ' A name that is not a grid column is logged together with the configured hides
                ' and the actual column names, and the grid is left unchanged.
                If Not DG.Columns.Contains(DisabledColumn) Then
                    Dim Str As String = ""
                    For Each col As DataGridViewColumn In DG.Columns
                        Str &= col.Name & "|"
                    Next
                    Log("Error -- Column " & DisabledColumn & " does not exist in datagridview " & tbl.DisplayName & " cols=" & Join(tbl.DisplayHides, "|") & " dgv=" & Str)
                Else
                    If Not DisabledColumn.Equals("") Then
                        DG.Columns(DisabledColumn).Visible = False
                    End If
                End If
            Next
        End With
    End Sub
    ''' <summary>
    ''' Eleven entries in a fixed order, which is the order of Clear, ReadFilesComplete and Close.
    ''' bt_SIPTask comes first and bt_MGCP last, and the entries that may be Nothing are skipped by
    ''' the loops in RunBatch.
    ''' </summary>
    Private Sub AddBatchTasks()
        With c_BatchTasks
            .Add(bt_SIPTask)
            .Add(bt_Q931)

            .Add(bt_Files)
            .Add(bt_SIProp)
            .Add(bt_CSTA)
            .Add(bt_RTP)
            .Add(bt_Events)
            .Add(bt_Interval)
            .Add(bt_BranchInterval)
            .Add(bt_Performance)
            .Add(bt_MGCP)

        End With
    End Sub
    ''' <summary>
    ''' RTT uses Files and CDR uses CDRFiles. Other file types use AuxFiles, except for an H8K
    ''' device, which gets the literal "UnKnown".
    ''' </summary>
    Private Function GetFilesDBName() As String
        If bt_FileType = FileType.RTT Then Return dbTable.Files.ToString
        If bt_FileType = FileType.CDR Then Return dbTable.CDRFiles.ToString

        If bt_CurrentDeviceType = DevType.H8K Then Return "UnKnown"
        Return dbTable.AuxFiles.ToString
    End Function
    Private Function GetFilesDirectory() As String
        Select Case bt_FileType
            Case FileType.CAP
                Select Case bt_CurrentDeviceType
                    Case DevType.OSB
                        Return bt_Options.OptDir("OBDirectory") & DirSep
                    Case DevType.OSS
                        Return bt_Options.OptDir("OSSDirectory") & DirSep
                    Case DevType.PH
                        Return bt_Options.OptDir("AuxPhoneDirectory") & DirSep
                    Case DevType.RG
                        Return bt_Options.OptDir("AuxRGDirectory") & DirSep
                End Select


            Case FileType.CDR
                Return bt_Options.OptDir("CDRDirectory") & DirSep
            Case FileType.RTT
                Return bt_Options.OptDir("DataDir") & DirSep
            Case FileType.SIPContext
                Return bt_Options.OptDir("DataDir") & DirSep & "Sip" & DirSep
        End Select
        Log("Error -- GetFilesDirectory --> Invalid File Type " & bt_FileType.ToString)
        Return "Unknown"
    End Function

    ''' <summary>
    ''' Points the batch at another folder and file type, then runs the directory scan used in
    ''' legacy mode.
    ''' </summary>
    Friend Function GetFilesforBatch(db As DataBase, ByRef StartIndex As Integer, folder As String, ftype As FileType) As List(Of String)
        bt_ExtFileDir = folder
        bt_FileType = ftype
        Return GetFilesforBatch(db, StartIndex)
    End Function
    ''' <summary>
    ''' Takes the Pending rows for day D from the Files table of the files database, which is opened
    ''' for today's date. It drops names already recorded in day D's database and files that no
    ''' longer exist on disk. FilesEachCycle limits the count: CDR runs ten times as many files and
    ''' queries ten times as many rows, H8K runs the base count but queries five times as many rows,
    ''' and other devices query the base count. With 200, that is 2000 and 2000 for CDR, 200 and
    ''' 1000 for H8K, and 200 and 200 for the rest.
    ''' </summary>
    Friend Function getDBPendingFiles(options As clsBatchOptions, dType As DevType, D As Date, ByRef StartIndex As Integer) As String()
        Dim ReturnGoodFiles As New List(Of String)
        ' A missing FilesEachCycle gives -1, so the loop below stops before adding any file.
        Dim NumFilestoRun As Integer = options.IntOpt("FilesEachCycle")
        Try


            Dim MaxDaysOpt As Integer = NumFilestoRun
            Dim MaxDays As Integer = MaxDaysOpt

            Dim QueryStr As String
            Dim listoffilesStr As String
            Dim s As String = ""


            Dim DBableName As String = "Files"
            Dim DbfileColumn As String = "File"

            bt_IntFileDir = GetLocalDrive(bt_ExtFileDir)


            ' The processed-name list for CDR comes from CDRFiles and for H8K from Files; every
            ' other device reads AuxFiles. The pending query for CDR keeps only CDR rows, while
            ' H8K takes every row except CDR rows.
            If dType = DevType.CDR Then
                NumFilestoRun *= 10
                MaxDays *= 10
                DbfileColumn = "File_Name"
                QueryStr = FormSQL("Select %cFile,%cFile_Date from %t%", DBableName) & " where Device = '" & dType.ToString & "' and"
                listoffilesStr = FormSQL("Select %cFile_Name from %t%", "CDRFiles") & " where"
            ElseIf dType = DevType.H8K Then
                MaxDays *= 5
                listoffilesStr = FormSQL("Select %cFile,%cFile_Date from %t%", DBableName) & " where"
                QueryStr = FormSQL("Select %cFile from %t%", DBableName) & " where Device <> 'CDR' and" ' Don't want to run the CDR with this one.
            Else
                QueryStr = FormSQL("Select %cFile,%cFile_Date from %t%", DBableName) & " where "
                listoffilesStr = FormSQL("Select %cFile from %t%", "AuxFiles") & " where "
            End If
            ' Both queries keep only rows whose file_date falls on day D, compared as yyyy_MM_dd
            ' text.
            listoffilesStr &= " strftime('%Y_%m_%d',file_date) = '" & Format(D, "yyyy_MM_dd") & "'" ' This is to get all the files on this day on the server.
            QueryStr &= " strftime('%Y_%m_%d',file_date) = '" & Format(D, "yyyy_MM_dd") & "' and status='Pending'"


            ' Oldest pending files come first, so an oversized day is processed across several
            ' cycles.
            QueryStr &= " order by `File_Date` asc limit " & MaxDays.ToString ' Note a day does not equal 2000 files. May be 10 devices * 2000 files or 2000 devices each with 1 file.
            listoffilesStr &= " order by `" & DbfileColumn & "` desc"

            Dim DBname As String = options.Opt("DBName")
            Dim tDB2 As DataBase = GetDB(DBname, options, dType)
            If Not tDB2.OpenDB(options, dType, False, D) Then
                Log("Error -- Unable to Open DB for Batch=" & DBname & " opt=" & options.AllOpts)
                Return ReturnGoodFiles.ToArray
            End If
            Dim FilesTable As DataTable = tDB2.DBtoDT(listoffilesStr, DBableName)

            ' The auto-increment value is read from day D's database, so new file rows are
            ' numbered from c_FileStartIndex.
            StartIndex = tDB2.GetAutoIncrement(GetFilesDBName()) - 1
            c_FileStartIndex = StartIndex + 1
            tDB2.Close()

            DBname = options.Opt("DBName")
            Dim tDB As DataBase = GetDB(DBname, options, dType)

            If Not tDB.OpenFilesDB(options, dType, False, Date.Today) Then
                Log("Error -- Unable to Open Files DB for Batch=" & DBname & " opt=" & options.AllOpts)
                Return ReturnGoodFiles.ToArray
            End If

            Dim dtQ As DataTable = tDB.DBtoDT(QueryStr, DBableName)
            tDB.Close()
            Dim ExistingFileInDB As New List(Of String)
            ' Names are reduced to lowercase file names without paths, then sorted and
            ' de-duplicated, because BinarySearch below requires a sorted list.
            For Each DR As DataRow In FilesTable.Rows
                ExistingFileInDB.Add(IO.Path.GetFileName(DR.Item(0).ToString).ToLower)
            Next
            ExistingFileInDB.Sort()
            ExistingFileInDB = ExistingFileInDB.Distinct.ToList
            Dim FilesAdded As Integer = 0
            Dim FilesThere As New List(Of String)
            Dim FailFiles As New List(Of String)
            ' Each pending row falls into one of three groups: missing on disk (Missing), already
            ' in day D's database (Processed), or returned. Rows already processed do not count
            ' toward the limit, so with a limit of 200 and ten processed rows first, up to 200 new
            ' files can still be returned.
            For Each dr As DataRow In dtQ.Rows
                If FilesAdded >= NumFilestoRun Then Exit For

                Dim file As String = dr.Item(0).ToString
                If IO.File.Exists(file) Then
                    If ExistingFileInDB.BinarySearch(IO.Path.GetFileName(file).ToLower) < 0 Then
                        ReturnGoodFiles.Add(file)
                        FilesAdded += 1
                    Else
                        FilesThere.Add(file)
                    End If

                Else
                    FailFiles.Add(file)
                End If

            Next
            ' Reporting these statuses to the file agent is what moves such files out of the
            ' pending state.
            If FilesThere.Count > 0 Then ARtoFileAgent(FilesThere.ToArray(), bt_Options.Opt("DBName"), bt_CurrentDeviceType, "Processed")
            If FailFiles.Count > 0 Then ARtoFileAgent(FailFiles.ToArray(), bt_Options.Opt("DBName"), bt_CurrentDeviceType, "Missing")
            Return ReturnGoodFiles.ToArray
        Catch ex As Exception
            Log("clsBatch.getDBProcessFiles ", ex, "Name=" & options.Opt("DBName"))
            ReturnGoodFiles.Clear()
            Return ReturnGoodFiles.ToArray
        End Try
    End Function
    ''' <summary>
    ''' Lists the folder on disk and skips files at or before the cutoff DaysinRear days before
    ''' today's midnight, as well as files already recorded. It returns up to FilesEachCycle new
    ''' files (ten times as many for CDR), all from one calendar day. An empty list is returned when
    ''' the folder is missing, when nothing qualifies, or when the minimum-count rule below rejects
    ''' the set.
    ''' </summary>
    Private Function GetFilesforBatch(db As DataBase, ByRef StartIndex As Integer) As List(Of String)
        Dim ReturnGoodFiles As New List(Of String)
        Try
            If bt_ExtFileDir.Length < 2 Then
                lg.LogDebug("Error -- Unable to get Directory for filetype=" & bt_FileType.ToString & " site=" & bt_Site.SiteName & " device=" & bt_CurrentDeviceType.ToString)
                Return ReturnGoodFiles
            End If

            bt_IntFileDir = GetLocalDrive(bt_ExtFileDir)
            If Not IO.Directory.Exists(bt_IntFileDir) Then
                Log("Error -- No Directory present at dir=" & bt_IntFileDir & " Please check all Config.ini files")
                Return ReturnGoodFiles
            End If
            Dim SearchStr As String = "*.*"
            SearchStr = GetFileExtention(bt_CurrentDeviceType)


            Dim files As String() = GetFilesByExtension(bt_IntFileDir, SearchStr)
            If files.Length = 0 Then Return ReturnGoodFiles

            Dim DBName As String = GetFilesDBName()

            Dim NumFilestoRun As Integer = bt_Options.IntOpt("FilesEachCycle")

            Dim MinNumberofFiles As Integer = bt_Options.IntOpt("MinNumberofFiles")
            Dim TodayStart As Date = toDay(Now)
            ' For example, DaysinRear 10 puts the cutoff at midnight ten days ago. A missing value
            ' gives -1, which moves the cutoff to tomorrow's midnight.
            Dim PastOpDate As Date = TodayStart.Subtract(TimeSpan.FromDays(bt_Options.IntOpt("DaysinRear")))
            Dim MaxIndex As Integer = -1

            ' CAP files are ordered by the timestamp in their names, and every other type by the
            ' full path string.
            If bt_FileType = FileType.CAP Then
                Dim compare As New clsFileDateCompare
                Array.Sort(files, compare)
            Else
                Array.Sort(files)
            End If

            StartIndex = db.GetAutoIncrement(DBName) - 1
            c_FileStartIndex = StartIndex + 1

            Dim QueryStr As String

            If bt_FileType = FileType.CDR Then
                QueryStr = FormSQL("Select %cIdx, %cFile_Name from %t%", DBName)
                NumFilestoRun = NumFilestoRun * 10
            Else
                QueryStr = FormSQL("Select %cIndex, %cFile from %t%", DBName)
            End If
            Dim FilesTable As DataTable = db.DBtoDT(QueryStr, GetFilesDBName)

            Dim FileIndex As Integer
            If bt_CurrentDeviceType = DevType.CDR Then

                ' The loop stops at the first file newer than the cutoff. When none is newer,
                ' FileIndex ends at files.Length and the selection loop below does not run.
                For FileIndex = 0 To files.Length - 1
                    If GetCDRFileTime(files(FileIndex)) > PastOpDate Then Exit For
                Next
            Else
                For FileIndex = 0 To files.Length - 1
                    If GetTimefromFN(files(FileIndex)) > PastOpDate Then Exit For
                Next
            End If
            Dim ExistingFileInDB As New List(Of String)
            For Each DR As DataRow In FilesTable.Rows
                Dim F As String = IO.Path.GetFileName(DR.Item(1).ToString.ToLower)

                ExistingFileInDB.Add(F)
                MaxIndex = Max(MaxIndex, CInt(DR.Item(0)))
            Next
            ExistingFileInDB.Sort()

            Dim ToProcessFilesAdded As Integer = 0
            Dim dateinRearStartData As Date = #1/1/1980#
            ' Only files absent from the database are counted. A name whose derived time is
            ' 1/1/1980 is skipped. The first accepted file fixes the day, and the first file from
            ' any other day ends the list, so a batch never spans two days.
            For fileIndex1 As Integer = FileIndex To files.Length - 1
                Dim FullFile As String = IO.Path.GetFileName(files(fileIndex1).ToLower)

                If ExistingFileInDB.BinarySearch(FullFile) < 0 Then
                    If ToProcessFilesAdded >= NumFilestoRun Then Exit For

                    Dim TimeofFile As Date = GetTimefromFN(FullFile)
                    If TimeofFile = #1/1/1980# Then Continue For
                    If dateinRearStartData = #1/1/1980# Then dateinRearStartData = toDay(TimeofFile)
                    If toDay(TimeofFile) <> dateinRearStartData Then
                        ' The reset also turns off the minimum-count check below for this call.
                        dateinRearStartData = #1/1/1980#
                        lg.LogDebug("Found File=" & FullFile & " for a new day")
                        Exit For
                    End If

                    ReturnGoodFiles.Add(files(fileIndex1))
                    ToProcessFilesAdded += 1
                End If
            Next

            If MaxIndex = -1 Then
                MaxIndex = StartIndex
            End If
            If MaxIndex <> 0 And MaxIndex <> StartIndex Then
                MaxIndex = StartIndex
            End If

            ' Applies only when DaysinRear is 0, so the cutoff is today. For example, with
            ' MinNumberofFiles 5 and only 3 new files from today, the list is cleared and those
            ' files wait for a later cycle.
            If GetDay(PastOpDate) = GetDay(Now) Then


                If MinNumberofFiles > 0 And Not dateinRearStartData = #1/1/1980# Then
                    If ReturnGoodFiles.Count < MinNumberofFiles Then
                        Log("Did not get enough files. Found " & ReturnGoodFiles.Count & " files, need " & MinNumberofFiles & " files name=" & bt_Name & " type=" & bt_CurrentDeviceType.ToString & " for dir=" & bt_IntFileDir)
                        ReturnGoodFiles.Clear()
                        Return ReturnGoodFiles

                    End If
                End If
            End If

            If ReturnGoodFiles.Count > 0 Then
                Log("Found " & ReturnGoodFiles.Count & " files. Need " & MinNumberofFiles & " files from a total of " & files.Length & " files in Directory " & bt_ExtFileDir & " Start Date=" & dateinRearStartData & " auto=" & StartIndex & ".")
            End If

            Return ReturnGoodFiles
        Catch ex As Exception
            Log("clsBatch.GetFilesforBatch", ex, "")
            ReturnGoodFiles.Clear()
            Return ReturnGoodFiles
        End Try

    End Function
    ''' <summary>
    ''' Runs only with MakeCapandEventFiles. Any earlier remote file is deleted and the local file
    ''' is compressed to the internal path. The log shows the external names with the local sizes. A
    ''' missing local file makes FileLen throw, which skips the remaining steps.
    ''' </summary>
    Private Sub WriteFiles()
        Try
            With bt_Files
                If bt_Options.BoolOpt("MakeCapandEventFiles", False) Then
                    Dim LogStr As String = ""


                    LogStr = "Compress File "
                    If .IntRemoteBatchCapFile <> "" Then
                        KillFileNoTest(.IntRemoteBatchCapFile)
                        LogStr &= bt_Files.ExtRemoteBatchCapFile & " Size=" & FileLen(.LocalBatchCapFile)
                        CompressFile(.LocalBatchCapFile, .IntRemoteBatchCapFile, False)
                    End If
                    If .IntRemoteBatchEventFile <> "" Then
                        KillFileNoTest(.IntRemoteBatchEventFile)

                        LogStr &= " and " & bt_Files.ExtRemoteBatchEventFile & " Size=" & FileLen(.LocallBatchEventFile)
                        CompressFile(.LocallBatchEventFile, .IntRemoteBatchEventFile, False)
                    End If
                    Log(LogStr)

                End If
            End With
        Catch ex As Exception
            Log("clsBatch.WriteFiles", ex, "")
        End Try

    End Sub
    ''' <summary>
    ''' Only RTT batches have a Mime file to merge. A leftover temp.cap is deleted first. On success
    ''' the merged file replaces the local CAP file; on failure the partial temp file is removed and
    ''' the local CAP file is kept.
    ''' </summary>
    Private Sub DoMimeMerge()
        Dim FinalFile As String
        With bt_Files
            If bt_FileType = FileType.RTT Then
                FinalFile = bt_SaveDir & "temp.cap"
                If IO.File.Exists(FinalFile) Then
                    Log("Error -- Routine clsbatch.WriteFiles File " & FinalFile & " exists -- this should have been cleared in last run")
                    KillFileNoTest(FinalFile)
                End If
                If MergeMime(.LocalBatchCapFile, .LocalBatchMimeFile, FinalFile) Then
                    KillFileNoTest(.LocalBatchCapFile)
                    IO.File.Move(FinalFile, .LocalBatchCapFile)
                Else
                    KillFileNoTest(FinalFile)
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' Holds option values keyed by lowercase name, together with the keys that InitOptions accepts
    ''' from a file.
    ''' </summary>
    Public Class clsBatchOptions
        Public OptionsDirectoryName As String
        Dim c_dct As New Generic.Dictionary(Of String, String)
        Dim c_ValidKeys As New List(Of String)
        ''' <summary>
        ''' Every entry needs at least two comma fields, because s(1) is read without a check.
        ''' Entries with a blank key add nothing.
        ''' </summary>
        Public Sub New(Control As String)
            Dim s1() As String = Control.Split("|"c)
            For Each SS As String In s1
                Dim s() As String = SS.Split(","c)
                If Not s(1).Equals("") Then c_ValidKeys.Add(s(1).ToLower)

            Next
        End Sub
        ''' <summary>
        ''' Keeps the given dictionary object itself, so later changes by either side are seen by
        ''' both. A later InitOptions would clear that shared dictionary.
        ''' </summary>
        Public Sub SetDictonary(dct As Generic.Dictionary(Of String, String))
            c_dct = dct
        End Sub
        Public Function GetDictonary() As Generic.Dictionary(Of String, String)
            Return c_dct
        End Function
        ''' <summary>
        ''' Produces "key=value, " pairs for logging and leaves out the password key.
        ''' </summary>
        Public Function AllOpts() As String
            Dim all As String = ""
            For Each k As String In c_dct.Keys
                If k = "password" Then Continue For
                all &= k & "=" & c_dct(k).ToString & ", "
            Next
            Return all
        End Function
        ''' <summary>
        ''' Returns an empty string for a missing key.
        ''' </summary>
        Public Function Opt(s As String) As String
            Try
                If Not c_dct.ContainsKey(s.ToLower) Then
                    Return ""
                End If
                Return c_dct(s.ToLower).ToString
            Catch ex As Exception
                Log("Error -- Can not get opt=" & s)
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Removes every trailing DirSep, so both "dir" and "dir" followed by two separators come
        ''' back as "dir".
        ''' </summary>
        Public Function OptDir(s As String) As String
            Dim str As String = Opt(s)
            While str.EndsWith(DirSep)
                str = RemoveLast(str)
            End While
            Return str
        End Function
        ''' <summary>
        ''' Returns -1 for a missing or non-numeric value. CInt rounds fractional text to the
        ''' nearest even number, so "2.5" gives 2.
        ''' </summary>
        Public Function IntOpt(s As String) As Integer
            Try
                If Not c_dct.ContainsKey(s.ToLower) Then
                    Return -1
                End If
                Return CInt(c_dct(s.ToLower))
            Catch ex As Exception
                Log("Error -- Unable to Convert opt=" & s & " to integer")
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' Negative values, including the -1 for a missing key, count as 0. For example, a value of
        ''' 6 tested with mask 2 gives True, and with mask 1 gives False.
        ''' </summary>
        Public Function GetMaskedOPT(s As String, Mask As Integer) As Boolean
            Dim Value As Integer = IntOpt(s)
            If Value < 0 Then Value = 0
            If (Value And Mask) = 0 Then Return False Else Return True
        End Function
        ''' <summary>
        ''' A missing or blank value returns the default. CBool accepts True/False text as well as
        ''' numbers, where 0 is False and any other number is True. Any other text is logged and
        ''' returns the default.
        ''' </summary>
        Public Function BoolOpt(s As String, Optional [Default] As Boolean = False) As Boolean
            Dim valuestr As String = ""
            Try
                If Not c_dct.ContainsKey(s.ToLower) Then Return [Default]

                valuestr = c_dct(s.ToLower).ToString.Trim
                If valuestr.Equals("") Then Return [Default]

                Return CBool(valuestr)
            Catch ex As Exception
                Log("Error -- Unable to Convert opt=" & s & " to Boolean opt=" & valuestr)
                Return [Default]
            End Try
        End Function

        ''' <summary>
        ''' Reads "key=value" lines, trimming both parts and lowercasing the key. Only keys from the
        ''' control string are kept unless AllKeys is set, and the first occurrence of a key wins. A
        ''' missing or empty file returns before the clear below, so the current values stay in
        ''' place.
        ''' </summary>
        Public Sub InitOptions(OptFileName As String, Startup As Boolean, AllKeys As Boolean, Optional RAMDriveUsage As Boolean = False)
            Try
                If Not IO.File.Exists(OptFileName) Then
                    StopNoConfigData(Startup)
                    Exit Sub
                End If
                OptionsDirectoryName = IO.Path.GetDirectoryName(OptFileName)

                Dim allLines() As String = IO.File.ReadAllLines(OptFileName)
                If allLines.Length = 0 Then
                    StopNoConfigData(Startup)
                    Exit Sub
                End If

                c_dct.Clear()
                Dim s() As String
                For Each SS As String In allLines
                    ' A line must split into exactly two parts, so a value that contains "=", such
                    ' as "DBName=a=b", drops the whole line.
                    s = Split(SS, "=", , vbTextCompare)
                    If s.Length = 2 Then
                        s(0) = s(0).Trim.ToLower
                        s(1) = s(1).Trim
                        If c_ValidKeys.Contains(s(0)) Or AllKeys Then
                            ' Several rg lines can coexist because each one is stored under "rg_"
                            ' plus the text GetSubstr takes from its value up to "|".
                            If s(0) = "rg" Then
                                s(0) = "rg_" & GetSubstr(s(1), "", "|")
                            End If
                            If c_dct.ContainsKey(s(0)) Then
                                lg.LogOnce("Warning -- Duplicate Option " & s(0) & " in file=" & OptFileName)
                            Else
                                c_dct.Add(s(0), s(1))
                            End If

                        End If
                    End If
                Next
                ' Only a True argument overrides the file, storing "True"; False keeps the value
                ' read from the file.
                If RAMDriveUsage Then
                    ' Overrides a ramdriveusage value read from the file.
                    c_dct("RAMDriveUsage".ToLower) = RAMDriveUsage.ToString
                End If

            Catch ex As Exception
                Log("InitOptions", ex, "")
            End Try
        End Sub
        ''' <summary>
        ''' During startup a missing configuration closes the main form; otherwise it is only
        ''' logged.
        ''' </summary>
        Private Sub StopNoConfigData(StopifNoConfig As Boolean)
            If StopifNoConfig Then
                Log(" --------------------- No Configurtion data -----------------------")
                Log("")
                Log("                             Stopping")
                Log("")
                Log(" ------------------------------------------------------------------")
                frmMain.Close()
            Else
                Log("No Configurtion data")
            End If
        End Sub
        ''' <summary>
        ''' An invalid pattern is logged once and leaves the batch's current regex unchanged. A
        ''' blank pattern clears it. The Boolean flags fall back to the same defaults as the field
        ''' initializers.
        ''' </summary>
        Public Sub SetupVariables(Batch As clsBatch)
            With Me
                Dim s As String = .Opt("Opt_Dump_Register_Regexp").Trim
                If Not s.Equals("") Then
                    Try
                        Batch.Opt_Dump_Register_Regexp = New Text.RegularExpressions.Regex(s)
                    Catch ex As Exception
                        lg.LogOnce("Error -- Invalid Regular Express for Register Dump Regexp=" & s)
                    End Try
                Else
                    Batch.Opt_Dump_Register_Regexp = Nothing
                End If
                s = .Opt("Opt_Dump_SIP_Regexp").Trim
                If Not s.Equals("") Then
                    Try
                        Batch.Opt_Dump_SIP_Regexp = New Text.RegularExpressions.Regex(s)
                    Catch ex As Exception
                        lg.LogOnce("Error -- Invalid Regular Express for SIP Dump Regexp=" & s)
                    End Try
                Else
                    Batch.Opt_Dump_SIP_Regexp = Nothing
                End If
                Batch.Opt_Save_Info_Messages = .BoolOpt("Opt_Save_Info_Messages", True)
                Batch.Opt_Save_Options = .BoolOpt("Opt_Save_Options", True)
                Batch.Opt_Show_Phone_Codecs = .BoolOpt("Opt_Show_Phone_Codecs", False)

                ' The option key (SubNotifytoDB) differs from the field name.
                Batch.Opt_Save_Sub_Notify = .BoolOpt("SubNotifytoDB", True)
                Batch.Opt_Save_DNB_Star_2x = .BoolOpt("Opt_Save_DNB_Star_2x", True)
                Batch.Opt_Slow_Cleanup = .BoolOpt("Opt_Slow_Cleanup", False)
            End With
        End Sub
    End Class
    ''' <summary>
    ''' One registered output table: its callbacks, its output switches and the parsed display
    ''' settings from AddBatchData.
    ''' </summary>
    Public Class clsBatchData
        Friend Table As dbTable
        Friend toDt As UpdateDataTable
        Friend UpdateDB As UpdateDB
        Friend DisplayName As String
        Friend DisplayOK As Boolean
        Friend MakeCSV As Boolean
        Friend MakeDB As Boolean
        Friend DoforCAPFile As Boolean
        Friend DisplayInfo As String
        Friend DisplayHides() As String
        Friend DisplaySortColumn As String
        Friend DisplaySortDirection As String
        Friend RowHideColumn As String
    End Class
    ''' <summary>
    ''' Compares the text after the last underscore when it is at least 14 characters long;
    ''' otherwise it compares the text after the second-to-last underscore. For example, "dev_&lt;14
    ''' digits&gt;.cap" compares "&lt;14 digits&gt;.cap", while "dev_&lt;14 digits&gt;_3.cap"
    ''' compares "&lt;14 digits&gt;_3.cap" instead of "3.cap". The comparison ignores case.
    ''' </summary>
    Public Class clsFileDateCompare
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            'get your datetime from the file name
            Dim dtx As [String] = x.ToString()
            dtx = dtx.Substring(dtx.LastIndexOf("_"c) + 1)
            If dtx.Length < 14 Then
                dtx = GetSortString(x.ToString)
            End If

            Dim dty As [String] = y.ToString()
            dty = dty.Substring(dty.LastIndexOf("_"c) + 1)
            If dty.Length < 14 Then
                dty = GetSortString(y.ToString)
            End If
            'compare 2 strings
            Dim comparer As New CaseInsensitiveComparer
            Return comparer.Compare(dtx, dty)

        End Function
        ''' <summary>
        ''' Returns the text after the second-to-last underscore. With fewer than two underscores
        ''' the whole string is returned.
        ''' </summary>
        Function GetSortString(s As String) As String
            Dim i As Integer = s.LastIndexOf("_"c)
            ' The backward search starts just before the last underscore and covers everything
            ' before it. For "a_b_c" it finds index 1 and returns "b_c". A last underscore at
            ' index 0 or none at all gives -1, and the whole string is returned.
            i = If(i > 0, s.LastIndexOf("_"c, i - 1, i), -1)
            Return s.Substring(i + 1)

        End Function
    End Class
    ''' <summary>
    ''' Writes SIP messages whose text matches the batch regexes into CAP files in the batch's save
    ''' directory. Register messages are tested against the register regex and other messages
    ''' against the SIP regex, and a Nothing regex writes nothing.
    ''' </summary>
    Public Class clsSIPLogger
        Dim c_Batch As clsBatch
        Dim c_Cap As clsCAPLogger
        Dim c_CAP_File As String

        Public Sub New(Batch As clsBatch)
            c_Batch = Batch
        End Sub
        Public Sub logSIPRegisterMessage(Numsec As Integer, SIP As clsSIPParse, Details As String)

            If c_Batch.Opt_Dump_Register_Regexp Is Nothing Then Return
            logMessage(c_Batch.Opt_Dump_Register_Regexp, Numsec, SIP, Details)

        End Sub
        Public Sub logSIPMessage(Numsec As Integer, SIP As clsSIPParse, Details As String)

            If c_Batch.Opt_Dump_SIP_Regexp Is Nothing Then Return
            logMessage(c_Batch.Opt_Dump_SIP_Regexp, Numsec, SIP, Details)

        End Sub
        Private Sub logMessage(Region As Text.RegularExpressions.Regex, NumSec As Integer, SIP As clsSIPParse, Details As String)

            Dim Str As String = SIP.ToString

            Dim m As System.Text.RegularExpressions.Match = Region.Match(Str)
            If m.Success Then
                ' OrElse keeps FileLen from running before any file exists. Once the current file
                ' is larger than 10,000,000 bytes, the next match starts a new file named after
                ' that message's time.
                If c_Cap Is Nothing OrElse FileLen(c_CAP_File) > 10000000 Then
                    c_CAP_File = c_Batch.bt_SaveDir & "cap_" & Format(ToDate(NumSec), "yyyyMMddHHmmss") & ".cap"
                    c_Cap = New clsCAPLogger(c_CAP_File, False)
                End If
                ' Each match is written as a UDP element with IP8KEP as both source and
                ' destination.
                c_Cap.WriteUDPCapElement(Str, NumSec, 0, IP8KEP, IP8KEP)
            End If
        End Sub
    End Class
End Class
