Option Compare Text
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports System.IO


''' <summary>
''' Central batch object: the public bt_ fields and Batch* window are state shared with the handler
''' objects built here with Me, and the private lists hold the parsed config rules and the
''' registered batch table data.
''' </summary>
Public Class clsBatchforLogs
    ''' ******************* Programmer Options for this Batch
    Public Opt_SIP As Boolean = True
    Public Opt_CSTA As Boolean = True
    Public Opt_AllEvents As Boolean = False

    Public Opt_Exceptions As Boolean = True

    ''' <summary>
    ''' Config tokens are turned into these members by their position in the name list, so each
    ''' member's value must stay equal to its position; Error sits at position zero.
    ''' </summary>
    Enum Action
        [Error]
        Numeric
        RegEx
        WebClient
        WebClient_CSTA
        WebClient_CSTA_Received
        WebClient_CSTA_Send
        Ignore
        Display
        Date_NoYear
        Info
        Symphonia
        Symphonia_Log
        Symphonia_CSTA
        CSTA_XML_Received
        CSTA_XML_Sent
        Date_Year
        Type
        Service
        WebClient_Logon
    End Enum
#Region "Data Types"
    'This is the data entered by the programmer
    Public Class FileData
        Friend Description As String
        ''' <summary>
        ''' Set from the position of the MajorType text within the modData.FileType names;
        ''' HandleGenericFileold compares it with the file's type to pick the rules for a file.
        ''' </summary>
        Friend MajorType As modData.FileType
        ''' <summary>
        ''' Regex tested against the file name; a FileData applies only when both the major type and
        ''' this mask match.
        ''' </summary>
        Friend FileMask As Regex
        Friend FileAction As Action
        Friend Lines As List(Of LineData)
        Friend Ignores As Regex
        ''' <summary>
        ''' Group number of the line match whose text the Looks are run against; the default 0 means
        ''' the whole matched text.
        ''' </summary>
        Friend ItemColumn As Integer = 0
        ''' <summary>
        ''' Substring a raw line must contain before any line regex is tried; the empty default lets
        ''' every line through, since Contains of an empty string is True.
        ''' </summary>
        Friend QuickContains As String = ""
    End Class

    ''' <summary>
    ''' One "Lines" entry of the config: Line is the regex that selects a log line, Parms keeps the
    ''' action tokens after the regex, and Looks is filled by the "Look" entries that follow it.
    ''' </summary>
    Public Class LineData
        Friend Line As Regex
        Friend Parms As List(Of Action)
        Friend Looks As List(Of Look)
    End Class

    ''' <summary>
    ''' One "Look" entry: g runs on the item text taken from a matched line, and its first group is
    ''' passed to the handler chosen by Action.
    ''' </summary>
    Public Class Look
        Friend g As Regex
        Friend Action As Action
    End Class
#End Region
#Region "User Interface Code, Trees tables etc"

    ''' <summary>
    ''' Builds the selector tree in frmMain: recent and other days, fixed alarm levels and the file
    ''' kinds seen in the batch.
    ''' </summary>
    Public Class clsTreeView

        Private c_days As List(Of Date)
        Private c_FileTypes As List(Of String)
        Private c_AlarmNode As TreeNode
        Private c_LastDaysNode As TreeNode
        Private c_OtherDaysNode As TreeNode
        Private c_FileTypesNode As TreeNode

        ''' <summary>
        ''' The lists passed in are sorted in place, so the caller's lists change order too; the
        ''' tree is cleared and rebuilt on each call.
        ''' </summary>
        Public Sub UpdateTreeView(ByVal Days As List(Of Date), ByVal FileTypes As List(Of String))
            Dim b As clsDateCompare = New clsDateCompare
            c_days = Days
            c_days.Sort(b)
            c_FileTypes = FileTypes
            c_FileTypes.Sort()
            With frmMain.tvSelector
                .Nodes.Clear()
                .BeginUpdate()
                .CheckBoxes = True

                c_LastDaysNode = .Nodes.Add("Recent Days")
                c_LastDaysNode.Tag = "NoCheckBox"
                c_OtherDaysNode = .Nodes.Add("Other Days")
                c_OtherDaysNode.Tag = "NoCheckBox"
                Dim Index As Integer = 0
                ' The first DaysinRear entries of the sorted list go under Recent Days and the
                ' rest under Other Days; for example, with DaysinRear 3 and five days, three go to
                ' Recent and two to Other.
                Dim last As Integer = modData.MasterOptions.IntOpt("DaysinRear")
                For Each d As Date In c_days
                    If Index < last Then
                        c_LastDaysNode.Nodes.Add(Format(d, "MM/dd/yyyy"))
                    Else
                        c_OtherDaysNode.Nodes.Add(Format(d, "MM/dd/yyyy"))
                    End If
                    Index = Index + 1
                Next
                c_AlarmNode = .Nodes.Add("Alarms")
                With c_AlarmNode
                    .Nodes.Add("Critical")
                    .Nodes.Add("Major")
                    .Nodes.Add("Minor")
                    .Nodes.Add("Warning")
                End With
                c_FileTypesNode = .Nodes.Add("File Types")
                For Each z As String In c_FileTypes
                    c_FileTypesNode.Nodes.Add(z)
                Next

                ' Every node is expanded first and then Other Days is folded back, so only the
                ' recent days show open.
                .ExpandAll()
                c_OtherDaysNode.Collapse()
                .EndUpdate()
            End With
        End Sub

    End Class

    ''' <summary>
    ''' Filled by ReadConfigFile from the config file and emptied by Close; HandleGenericFileold
    ''' reads it.
    ''' </summary>
    Private c_FilesData As List(Of FileData) = New List(Of FileData)
    Private c_TreeView As clsTreeView = New clsTreeView
#End Region
    ''' <summary>
    ''' Set to the site name by RunSiteBatchAutomatic; stays "Manual" for batches started by the
    ''' user.
    ''' </summary>
    Public bt_Name As String = "Manual" 'Set to device name when do an Automatic batch defaults to manual
    Public bt_Mode As modData.ProgramMode = modData.ProgramMode.UserMode
    Public bt_StopBatch As Boolean = False
    Public bt_CurrentDeviceType As modData.DevType
    Public bt_Site As clsSite
    Public bt_day As Date
    Public bt_ExtFileDir As String
    Public bt_IntFileDir As String
    Public bt_LocalBatchCapFile As String = ""
    ''' <summary>
    ''' These handlers are built during field setup with Me, which runs before the constructor body,
    ''' so they exist before the config file is read.
    ''' </summary>
    Public bt_Files As clsFiles_UC = New clsFiles_UC(Me)
    Public bt_CSTA As clsCSTA_UC = New clsCSTA_UC(Me)
    Public bt_SIP As clsSIPTask
    Public bt_Symphonia As clsSymphonia = New clsSymphonia(Me)
    Public bt_CapLogger As clsCAPLogger
    Public bt_Events As clsEvents = New clsEvents(Me)
    Public bt_GenericFileHandler As clsGenericFiles = New clsGenericFiles(Me)
    Public bt_SQLs As clsSymphonia.clsDBSQLAnalyse = New clsSymphonia.clsDBSQLAnalyse
    ''' <summary>
    ''' The wide default window lets ProcessDay and isFileInRange accept almost any date in a manual
    ''' batch; RunSiteBatchAutomatic narrows it to a single day.
    ''' </summary>
    Public BatchDataStart As Date = #1/1/1980#
    Public BatchDataEnd As Date = #1/1/2100#
    Public BatchAllLines As Boolean = False
    Public BatchSpecialRegex As Regex = Nothing
    Public BatchSpecialSearchStr As String = ""
    Public Opt_Dump_Register_Regexp As System.Text.RegularExpressions.Regex = Nothing
    Public Opt_Dump_SIP_Regexp As System.Text.RegularExpressions.Regex = Nothing
    Private c_BatchTasks As List(Of modData.StandardTasks) = New List(Of modData.StandardTasks)
    Private c_BatchTableData As List(Of clsBatchData) = New List(Of clsBatchData)
    ''' <summary>
    ''' Four column specs separated by "|", registered in SetupMasterData; rows added to
    ''' c_NotProcessedLinesDT supply one value for each of the four columns in the same order.
    ''' </summary>
    Private Shared c_NotProcessedLines_Control As String = "Idx,A|Date,D,,20|Information,S,512,100|FileInfo,S,16,20"
    Private c_NotProcessedLinesDT As DataTable
    Private c_FileStartIndex As Integer = 1
    Private c_SIPSIGDT As DataTable
    Private c_PerformanceComputeDT As DataTable


    ''' <summary>
    ''' Shared setup that registers table definitions once for the program, both this class's own
    ''' table and those of each handler type.
    ''' </summary>
    Public Shared Sub SetupMasterData()
        modData.DataTables.Add(modData.TN(modData.dbTable.NotProcessedLines), c_NotProcessedLines_Control, "Idx", "Date", modData.Agging.None, False)
        modData.DataTables.AddBatchData(modData.dbTable.NotProcessedLines, Nothing, modData.TN(modData.dbTable.NotProcessedLines), True, True, False, False, "Idx|Date|Asc")
        clsFiles_UC.SetupMasterData()
        clsCSTA_UC.SetupMasterData()
        clsRTPDumpLog.SetupMasterData()
        clsRapidStat_8K.SetupMasterData()
        clsHiQLogs.SetupMasterData()
        clsPStacks.SetupMasterData()
        clsSymphonia.SetupMasterData()
        clsSIPTask.SetupMasterData()
        clsEvents.SetupMasterData() 'This has to be after all other setup masters as it requires the addbatchdata to be done else where
        clsNMON.SetupMasterData()
        Try


            Dim fs As String
            Dim x() As String
            ' Each database definition is split on ";" and its first three fields are used; an
            ' exception is logged and stops the remaining definitions.
            For Each fs In modDataBase.DataBaseDefinitions
                x = fs.Split(";")
                modData.DataTables.Add(x(0), x(1), x(2), "", Agging.None, True)
            Next
        Catch ex As Exception
            modGeneral.Log("clsBatchforLogs.SetupMasterData", ex, "")
        End Try

    End Sub
    ''' <summary>
    ''' Reads the rules file from the application path, then removes the old Events and
    ''' NotProcessedLines tabs before making a fresh not-processed table.
    ''' </summary>
    Sub New()
        ReadConfigFile(AppPath & "UCconfig.ini")
        modData.Tabs.DeleteTab(modData.TN(modData.dbTable.Events))
        modData.Tabs.DeleteTab(modData.TN(modData.dbTable.NotProcessedLines))
        c_NotProcessedLinesDT = modData.DataTables.InitDT(modData.dbTable.NotProcessedLines)
    End Sub
    ''' <summary>
    ''' Empties the not-processed rows and the parsed rules; HandleGenericFileold then matches
    ''' nothing until ReadConfigFile runs again.
    ''' </summary>
    Sub Close()
        c_NotProcessedLinesDT.Rows.Clear()
        c_FilesData.Clear()
        bt_Events.Close()
        bt_Files.Close()
        modData.Tabs.ClearTabs(True)
    End Sub
    Public Sub AddFiles(ByVal Files() As String)
        bt_Files.AddFiles(Files)
    End Sub

    Public Sub AddDirectory(ByVal Path As String)
        bt_Files.AddDir(Path)
    End Sub
#Region "Automatic Batch"
    Private b_RTPDump As clsRTPDumpLog = New clsRTPDumpLog(Me)
    Private b_RapidStat As clsRapidStat_8K = New clsRapidStat_8K(Me)
    Private b_HiQLogs As clsHiQLogs = New clsHiQLogs(Me)
    Private b_PStacks As clsPStacks = New clsPStacks(Me)
    ''' <summary>
    ''' A separate Symphonia instance from bt_Symphonia; both the automatic and the manual batch
    ''' pass files to this one.
    ''' </summary>
    Private b_Symphonia As clsSymphonia = New clsSymphonia(Me)
    Private b_Skunk As clsSkunk = New clsSkunk(Me)
    Private b_SSDebug As clsSSDebug = New clsSSDebug(Me)
    Private b_Ixlaria As clsIXLARIA = New clsIXLARIA(Me)
    Private b_NMon As clsNMON = New clsNMON(Me)
    Private b_Xpression As clsXpressions = New clsXpressions(Me)


    ''' <summary>
    ''' Runs one day of files for one site and device type, then stores the results through
    ''' PostBatchAutomaticActions. It returns the number of files selected, or 0 when there is no
    ''' directory, the database fails to open, or the batch is stopped.
    ''' </summary>
    Public Function RunSiteBatchAutomatic(ByVal DevType As DevType, ByVal Site As clsSite, ByVal D As Date) As Integer
        Dim FileTotal As Integer, BatchIndex As Integer, FileIndex As Integer
        bt_Site = Site
        bt_Name = Site.SiteName
        bt_day = modDateTime.GetDay(D)
        bt_Mode = modData.ProgramMode.Automatic
        bt_Files.Clear()
        BatchDataStart = bt_day
        ' 86399 seconds after midnight is 23:59:59, so the window covers exactly the given day,
        ' for example 00:00:00 to 23:59:59 of that date.
        BatchDataEnd = bt_day.AddSeconds(86399)
        bt_CurrentDeviceType = DevType
        bt_ExtFileDir = modData.GetBatchFileDirforDevice(Site, DevType, bt_IntFileDir, bt_day)
        ' An empty directory from GetBatchFileDirforDevice means nothing to process for this
        ' device and day.
        If bt_ExtFileDir.Equals("") Then Return 0

        '******************* Legacy mode for processing files is adding all files into SS device  each handler is responsible for filtering
        '******************* This is changed with LT-36, So SS only has SS files other Types have different handlers
        Dim LegacyMode As Boolean = bt_Site.SiteOptions.BoolOpt("LegacyMode", False)
        bt_Site.UpdateStatus("Setup for " + DevType.ToString)
        Dim b As DataBase = GetDB(bt_Name, bt_Site.SiteOptions)
        If Not b.OpenDB(bt_Site.SiteOptions, True, bt_CurrentDeviceType, D) Then
            modGeneral.Log("Error -- Unable to Open Data Base for GetFiles site=" & bt_Name & " dev=" & bt_CurrentDeviceType)
            Return 0
        End If
        ' Legacy mode takes every file in the internal directory; otherwise only the files listed
        ' as Pending in the files database for that day are used.
        If LegacyMode Then
            FileTotal = bt_Files.GetFilesforBatch(Directory.GetFiles(bt_IntFileDir, "*"), 0, bt_day, b)
        Else
            FileTotal = bt_Files.GetFilesforBatch(getDBPendingFiles(bt_Site.SiteOptions, DevType, D), 0, bt_day, b)
        End If

        ' Call ID fixing is started with the database still open and the first valid file of this
        ' batch.
        bt_Site.FixCallIDs.StartBatchFixCallID(b, bt_Files.GetFirstValidFile, DevType)

        Dim dt As DataTable = b.DBtoDT(modData.TN(modData.dbTable.SIPSig))


        ' The SIP task is seeded with the SIPSig table read from the database before it is closed;
        ' PostBatchAutomaticActions later calls its PostBatch.
        bt_SIP = New clsSIPTask(Me, dt)


        b.Close()
        ' bt_SIP is already set when no files are found, but the cap logger and post-batch actions
        ' are never reached.
        If FileTotal = 0 Then
            Return FileTotal
        Else
            Log("Start Batch for " & Site.SiteName & " Type=" & DevType.ToString() & " Date=" & bt_day)
        End If
        BatchIndex = 0
        FileIndex = 0
        ' A day in daylight saving time sets a global adjustment of -3600 seconds, one hour; other
        ' days reset it to 0.
        If D.IsDaylightSavingTime Then
            modData.P_DST_Adjust = -3600
        Else
            modData.P_DST_Adjust = 0
        End If

        ' The cap logger writes to a file named after the application inside the internal file
        ' directory and is closed after the file loop.
        bt_LocalBatchCapFile = bt_IntFileDir & modData.DirSep & modData.AppName & "_msg.cap"
        bt_CapLogger = New clsCAPLogger(bt_LocalBatchCapFile, True)
        Dim Tstart As DateTime, StartTime As DateTime
        For Each f As clsFile_UC In bt_Files.Files()
            ' Only files flagged by GetFilesforBatch are handled; BatchIndex counts just these, so
            ' the status reads, for example, "Process File 3 of 12".
            If f.ProcessThisBatch Then
                StartTime = Now
                BatchIndex += 1
                bt_Site.UpdateStatus("Process File " & BatchIndex & " of " & FileTotal)
                ' Checked before each file; setting the stop flag returns 0 at once, before the
                ' cap logger is closed and before the post-batch actions.
                If bt_StopBatch Then Return 0
                'Select the correct handler
                Select Case f.FileType
                    Case modData.FileType.Symphonia, modData.FileType.Symphonia_V6
                        Tstart = Now
                        b_Symphonia.Process(f, bt_CSTA, "")

                        Log("Processed Symphonia File " & f.FileNameWithExt & " in  " & Format((Now - StartTime).TotalSeconds, "###0.00") & " seconds with " & f.ProcessedLines & " lines, total lines " & f.TotalLines)

                    Case modData.FileType.Xpressions
                        b_Xpression.Process(f)
                        Log("Procesed Xpressions Log " & f.FileNameWithExt)
                    ' Web client files are only logged here, yet they still reach UpdateFileData
                    ' and ProcessedFile below.
                    Case modData.FileType.WebClient
                        Log("Process Web Client Log " & f.FileNameWithExt)

                    ' Continue For skips UpdateFileData and ProcessedFile, so files of other types
                    ' are not marked as processed.
                    Case Else
                        Log("Ignored File " & f.FileNameWithExt)
                        Continue For
                End Select
                ' Processing time is measured from StartTime, taken before the stop check and the
                ' handler call.
                bt_Site.UpdateFileData(DevType, f.StartDate, f.FileNameWithExt, BatchIndex, FileTotal, (Now - StartTime).TotalSeconds, f.FileLengthBytes, "")
                bt_Files.ProcessedFile(f) 'Set status data
            End If

        Next
        bt_CapLogger.Close()
        PostBatchAutomaticActions()

        Return FileTotal
    End Function
    ''' <summary>
    ''' Returns the lowercased names of the files marked Pending in the files database for day D,
    ''' oldest first; an open failure or exception gives an empty array.
    ''' </summary>
    Friend Function getDBPendingFiles(ByVal options As clsBatchOptions, ByVal dType As modData.DevType, ByVal D As Date) As String()
        Dim f As List(Of String) = New List(Of String)
        Dim s As String
        Dim perBatch As Integer = options.IntOpt("FilesEachCycle")
        Dim maxpending As Integer = options.IntOpt("MaxFilePerDevice")
        ' A missing or non-positive MaxFilePerDevice falls back to 200.
        If maxpending <= 0 Then maxpending = 200
        Try
            Dim tbl As String = "Files"
            Dim sql As String = modDataBase.FormSQL("Select %cFile,%cFile_Date from %t%", tbl)
            sql = sql & " where "
            ' The day is compared as text: strftime gives the year, month and day joined by
            ' underscores, matching the "yyyy_MM_dd" format of D.
            sql = sql & " strftime('%Y_%m_%d',file_date) = '" & Format(D, "yyyy_MM_dd") & "' and status='Pending'"
            ' At most five times maxpending rows are read, for example 1000 rows with the default
            ' 200.
            sql = sql & " order by `File_Date` asc limit " & (maxpending * 5).ToString
            Dim dbName As String = options.Opt("DBName")
            Dim b As DataBase = modDataBase.GetDB(dbName, options)
            If Not b.OpenFilesDB(options, False, dType, DateTime.Today) Then
                modGeneral.Log("Error -- Unable to Open Files DB for Batch=" & dbName & " opt=" & options.AllOpts)
                Return f.ToArray
            End If
            Dim dt As DataTable = b.DBtoDT(sql, tbl)
            b.Close()

            Dim c As Integer = 0

            For Each row As DataRow In dt.Rows
                ' Only the first column, the file name, is kept, lowercased; the file date column
                ' is used just for ordering.
                s = row.Item(0).ToString.ToLower
                f.Add(s)
            Next

            Return f.ToArray
        Catch ex As Exception
            modGeneral.Log("clsBatchforLogs.getDBProcessFiles ", ex, "Name=" & options.Opt("DBName"))
            f.Clear()
            Return f.ToArray
        End Try

    End Function

    ''' <summary>
    ''' Opens the site database for the current device and day and lets CSTA, Files, SIP and Events
    ''' write their batch results in that order, timing each step. bt_SIP must have been set by
    ''' RunSiteBatchAutomatic first.
    ''' </summary>
    Public Sub PostBatchAutomaticActions()
        Dim pt As clsProgramTimer = New clsProgramTimer("Start DB Update for Batch")
        Dim b As DataBase = modDataBase.GetDB(bt_Name, bt_Site.SiteOptions)
        If Not b.OpenDB(bt_Site.SiteOptions, True, bt_CurrentDeviceType, bt_day) Then
            modGeneral.Log("Error -- Unable to Open Data Base for PostBatchActions site=" & bt_Name & " dev=" & bt_CurrentDeviceType)
            Return
        End If
        bt_CSTA.PostBatch(b)
        pt.Intermediate("Finished CSTA")
        bt_Files.PostBatch(b)
        pt.Intermediate("Finished Files")
        bt_SIP.PostBatch(b)
        pt.Intermediate("Finished SIP")
        bt_Events.PostBatch(b)
        pt.Intermediate("Finished Events")
        b.Close()
        pt.Finished()
    End Sub

    ''' <summary>
    ''' One registered result table with its display and output switches, filled by AddBatchData
    ''' from its arguments and the DisplayInfo text.
    ''' </summary>
    Public Class clsBatchData
        Friend Table As modData.dbTable
        Friend toDt As modData.UpdateDataTable
        Friend UpdateDB As modDataBase.UpdateDB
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

#End Region
#Region "Manaul Batch"
    ''' <summary>
    ''' Runs two passes over the batch tasks: ReadFilesComplete on each, then Close on each. A
    ''' failing ReadFilesComplete is logged and the next task still runs; an error elsewhere closes
    ''' all tasks and returns 0.
    ''' </summary>
    Public Function RunBatch(ByVal Files() As String, ByVal UpdateDisplays As Boolean, ByVal UpdateDB As Boolean, ByVal SaveResultFiles As Boolean) As Integer
        Dim ErrorCount As Integer = 0
        Dim BT As modData.StandardTasks = Nothing
        Try

            For Each BT In c_BatchTasks
                If BT Is Nothing Then Continue For

                modGeneral.UpdateMainStatus("Doing task " & BT.Name, False)
                Try

                    BT.ReadFilesComplete()
                Catch ex As Exception
                    modGeneral.Log("RunBatch", ex, "Unhandled exception ReadfilesComplete for name=" & BT.Name)
                End Try

            Next
            ' A stop request returns before the Close pass runs.
            If bt_StopBatch Then Return 0

            For Each BT In c_BatchTasks
                If BT Is Nothing Then Continue For
                BT.Close()
            Next
            Return ErrorCount
        Catch ex As Exception
            Dim s As String = ""
            If BT IsNot Nothing Then s = BT.Name
            modGeneral.Log("RunBatch", ex, "Last Task=" & s)
            For Each BT In c_BatchTasks
                If BT Is Nothing Then Continue For
                BT.Close()
            Next
            Return 0
        End Try
    End Function
    '******************************************************* START RUN BATCH

    Public Sub StartManaulBatch(ByVal FileType As modData.FileType)
        bt_Mode = modData.ProgramMode.UserMode
        bt_SIP = New clsSIPTask(Me, Nothing)
        modData.BatchStop = False
        Dim I As Integer = 0
        Dim ss As clsStatusDisplay
        Dim Tstart As DateTime
        Dim status As String = ""
        Dim c_File As clsFile_UC, b_File As clsFile_UC
        Log("Start Batch for " & bt_Files.Count & " files Start=" & BatchDataStart & " End=" & BatchDataEnd & " All Lines" & BatchAllLines.ToString & " Special Serach Str=" & BatchSpecialSearchStr)

        ' A chosen file type is forced onto every file whose name contains "log."; Unknown leaves
        ' the detected types alone.
        If FileType <> modData.FileType.Unknown Then
            For Each c_File In bt_Files.Files()
                If c_File.FileNameWithExt.Contains("log.") Then c_File.FileType = FileType
            Next
        End If
        For Each b_File In bt_Files.Files
            If modData.BatchStop Then Exit For
            If Not isFileInRange(b_File) Then Continue For
            status = "File " & I & " of " & bt_Files.Files.Count & " " & b_File.FullFileName

            Tstart = Now

            If b_File.FileType = modData.FileType.RTPDumpLog Then
                b_RTPDump.Process(b_File)
            Else
                If b_File.FileType = modData.FileType.RapidStat Then
                    b_RapidStat.Process(b_File)
                Else
                    If b_File.FileType = modData.FileType.HiQLogFile Then
                        b_HiQLogs.Process(b_File)
                    Else
                        If b_File.FileType = modData.FileType.PStack Then
                            b_PStacks.Process(b_File)
                        Else
                            ' PMap files get no handler but still go through ProcessedFile below.
                            If b_File.FileType = modData.FileType.PMap Then
                            Else
                                If b_File.FileType = modData.FileType.Symphonia Or b_File.FileType = modData.FileType.Symphonia_V6 Then
                                    b_Symphonia.Process(b_File, bt_CSTA, status)
                                Else
                                    If b_File.FileType = modData.FileType.Skunk Then
                                        b_Skunk.Process(b_File, status)
                                    Else
                                        If b_File.FileType = modData.FileType.SSDebug Then
                                            b_SSDebug.Process(b_File)
                                        Else
                                            If b_File.FileType = modData.FileType.IXLARIA Then
                                                b_Ixlaria.Process(b_File)
                                            Else
                                                If b_File.FileType = modData.FileType.NMON Then
                                                    b_NMon.Process(b_File)
                                                Else
                                                    If b_File.FileType = modData.FileType.Xpressions Then
                                                        b_Xpression.Process(b_File)
                                                    Else
                                                        bt_GenericFileHandler.HandleGenericFile(b_File, status)
                                                    End If


                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            bt_Files.ProcessedFile(b_File)
            If b_File.TotalLines <> 0 Then
                Log("Processed " & b_File.TotalLines & " lines from " & b_File.FileSubType & " in " & Format((Now - Tstart).TotalSeconds, "###0.00") & " seconds for file=" & b_File.FileNameWithExt)
            End If
            ' Six DoEvents calls between files let the form repaint and react, for example to a
            ' stop request setting BatchStop.
            Dim x As Integer = 0

            Do
                My.Application.DoEvents()

                x = x + 1
            Loop While x <= 5
            I = I + 1
        Next
        ' After the loop the displays and selector tree are built from what the handlers
        ' collected; BatchStop is then cleared for the next batch.
        CompletleManualBatch(False)

        ss = New clsStatusDisplay(0)
        frmMain.tslblStatus.Text = modData.Tabs.SelectionChanged()
        modData.BatchStop = False
    End Sub
#End Region


    ''' <summary>
    ''' Builds every result tab from the collected data, then the selector tree. The tab control is
    ''' hidden while this runs and shown again at the end. Save is not read here.
    ''' </summary>
    Private Sub CompletleManualBatch(ByVal Save As Boolean)
        frmMain.tabControl.Visible = False
        bt_SQLs.UpdateEvents(bt_Events)

        modData.DataTables.DoDisplays(modData.DataTables.GetTableDefinition(modData.dbTable.Events), bt_Events.GetDT)

        modData.DataTables.DoDisplays(modData.DataTables.GetTableDefinition(modData.dbTable.AuxFilesExt), bt_Files.GetFilesDT)
        modData.DataTables.DoDisplays(modData.DataTables.GetTableDefinition(modData.dbTable.AuxCSTA), bt_CSTA.GetAllCSTAEventsDT)
        modData.DataTables.DoDisplays(modData.DataTables.GetTableDefinition(modData.dbTable.AuxCSTASignatures), bt_CSTA.GetAllCSTASignaturesDT)
        modData.DataTables.DoDisplays(modData.DataTables.GetTableDefinition(modData.dbTable.NotProcessedLines), c_NotProcessedLinesDT)

        modData.DataTables.DoDisplays(modData.DataTables.GetTableDefinition(modData.dbTable.AuxCallID), bt_SIP.GetResults)
        modData.Tabs.SelectTab(modData.dbTable.Events)
        ' The Events tab is selected again before each search so that each search starts from the
        ' same tab.
        modData.SearchandDisplayResults("RTPDump", "RTP Dump", 3)
        modData.Tabs.SelectTab(modData.dbTable.Events)
        modData.SearchandDisplayResults("RapidStat", "Rapid Stat", 3)
        modData.Tabs.SelectTab(modData.dbTable.Events)
        modData.SearchandDisplayResults("PStack", "PStacks", 3)
        bt_SQLs.Dump(AppPath & "sql.csv")
        Dim datecitations As List(Of Date) = New List(Of Date)
        Dim citations As List(Of String) = New List(Of String)
        ' The selector tree gets the days and the kinds of the files read.
        For Each f As clsFile_UC In bt_Files.Files
            ' A file adds its day and kind only if its type is known, its start or end lies in the
            ' batch window, and its start date is not the 1/1/1980 default that marks dates not
            ' yet read.
            If f.FileType = modData.FileType.Unknown Or Not (ProcessDay(f.StartDate) Or ProcessDay(f.EndDate)) Or f.StartDate = #1/1/1980# Then Continue For
            If Not datecitations.Contains(f.StartDate.Date) Then datecitations.Add(f.StartDate.Date)
            If Not citations.Contains(f.FileSubType) Then citations.Add(f.FileSubType)
        Next
        ' Each day and each file kind appears once, because Contains is checked before adding.
        c_TreeView.UpdateTreeView(datecitations, citations)
        modData.Tabs.SelectTab(modData.dbTable.Events)


        b_NMon.CompleteBatch()
        frmMain.tabControl.Visible = True
    End Sub

#Region "Config File"
    ''' <summary>
    ''' Parses the rules file into FileData, LineData and Look objects. Returns False only when the
    ''' file is missing; after an exception the remaining lines are skipped and True is still
    ''' returned.
    ''' </summary>
    Public Function ReadConfigFile(ByVal fn As String) As Boolean

        If Not File.Exists(fn) Then
            Log("Error -- Found No Config file as " & fn)
            Return False
        End If
        Dim s As String = ""


        Try
            Dim a() As String
            a = File.ReadAllLines(fn)
            Dim FD As FileData = Nothing
            Dim LD As LineData = Nothing
            For Each s In a
                ' Blank lines and lines starting with ";" are skipped.
                If s.Trim.Length = 0 Then Continue For
                If s.Trim.StartsWith(";") Then Continue For
                ' Splitting with a limit of 2 keeps any "=" inside the value, for example in a
                ' regex.
                Dim z() As String = Split(s, "=", 2)
                If z.Length <> 2 Then
                    Log("Error -- Line does not have = sign line-->" & s)
                    Continue For
                End If
                z(0) = z(0).Trim
                z(1) = z(1).Trim
                ' For example, the value "a,b", Foo gives the items "a,b with a leading quote, and
                ' Foo; the leading quote marks a regex.
                Dim items() As String = SplitQuotedwithQuotes(z(1))
                Dim ActionTypes(items.Length - 1) As Action
                ' GetNames returns the names in value order, so a name's position is also its
                ' Action value.
                Dim Q() As String = [Enum].GetNames(GetType(Action))
                Dim T() As String = [Enum].GetNames(GetType(modData.FileType))
                Dim J As Integer
                For I As Integer = 0 To items.Length - 1
                    If items(I).StartsWith(ControlChars.Quote) Then
                        ActionTypes(I) = Action.RegEx
                        items(I) = items(I).Substring(1)
                        Continue For
                    End If
                    ' Array.IndexOf compares exactly, including case. A result of 0 (the Error
                    ' name) or -1 (no match) falls through to the numeric test, so a number such
                    ' as 5 becomes Numeric and any other unknown word becomes Error with a
                    ' warning.
                    J = Array.IndexOf(Q, items(I).Trim)
                    If J <= 0 Then
                        If IsNumeric(items(I)) Then
                            ActionTypes(I) = Action.Numeric
                        Else
                            Log("Warning -- Invalid Action on line-->" & s)
                            ActionTypes(I) = Action.Error
                        End If
                    Else
                        ActionTypes(I) = J
                    End If
                Next

                ' With Option Compare Text the keys are compared without regard to case, so
                ' "majortype" and "MajorType" select the same case.
                Select Case z(0).Trim
                    Case "MajorType"
                        FD = New FileData
                        FD.Description = items(0)
                        Dim MT As Integer = Array.IndexOf(T, items(0))
                        If MT < 0 Then Log("Error -- Invalid MajorType line-->" & s)
                        ' The position of the name in the FileType list becomes the major type; an
                        ' unknown name is logged and its -1 result is still stored.
                        FD.MajorType = MT
                        FD.Lines = New List(Of LineData)
                        c_FilesData.Add(FD)
                    Case "Description"
                        FD.Description = items(0)
                    Case "FileAction"
                        FD.FileAction = ActionTypes(0)
                    Case "FileMask"
                        FD.FileMask = New Regex(items(0))
                    ' A Lines entry is added to the most recent MajorType, and the action tokens
                    ' after its regex become Parms in the same order.
                    Case "Lines"
                        LD = New LineData
                        LD.Line = New Regex(items(0))
                        LD.Looks = New List(Of Look)
                        LD.Parms = New List(Of Action)
                        For Y As Integer = 1 To ActionTypes.Length - 1
                            LD.Parms.Add(ActionTypes(Y))
                        Next
                        FD.Lines.Add(LD)

                    ' A Look needs a regex and an action token and attaches to the most recent
                    ' Lines entry; a missing action raises an exception and ends parsing.
                    Case "Look"
                        Dim L As Look = New Look
                        L.Action = ActionTypes(1)
                        L.g = New Regex(items(0))
                        LD.Looks.Add(L)
                    Case "Ignores"
                        FD.Ignores = New Regex(items(0))
                    Case "ItemColumn"
                        FD.ItemColumn = CInt(items(0))
                    Case "QuickContains"
                        FD.QuickContains = items(0)
                    ' These keys are read elsewhere and are only accepted here, so they are not
                    ' logged as invalid.
                    Case "DBName" 'an option already processed in clsBatchOptions
                    Case "Password" 'an option already processed in clsBatchOptions
                    Case "UserName" 'an option already processed in clsBatchOptions
                    Case "DataDir"
                    Case "DaysInRear"
                    Case "CleanDaysinRear"
                    Case "FilesEachCycle"
                    Case "MinNumberofFiles"
                    Case "DBType"
                    Case "Customer_Name"
                    Case "Server"
                    Case "db_adapter"
                    Case "IP"
                    Case "MakeCapandEventFiles"
                    Case Else
                        Log("Error -- Config File Invalid Type-->" & s)
                End Select
            Next


        Catch ex As Exception
            Log("ReadConfigFile", ex, "line=" & s)

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Splits on commas outside double quotes. An opening quote restarts the item and is kept as
    ''' its first character, while the closing quote is dropped; for example "x,y",z gives the items
    ''' "x,y (with the leading quote) and z.
    ''' </summary>
    Function SplitQuotedwithQuotes(ByVal s As String) As String()
        Dim c As Char
        Dim out As List(Of String) = New List(Of String)
        Dim InsideQuotes As Boolean = False
        Dim P As String = ""
        For Each c In s.ToCharArray
            ' Any text collected before an opening quote in the same item is discarded.
            If c = """" And Not InsideQuotes Then
                InsideQuotes = True
                P = c

            ElseIf c = """" And InsideQuotes Then
                InsideQuotes = False
            ElseIf c = "," And Not InsideQuotes Then
                out.Add(P.Trim)
                P = ""
            Else
                P = P & c
            End If
        Next
        ' A trailing empty item is dropped, so "a," gives one item.
        If P <> "" Then out.Add(P.Trim)
        Return out.ToArray
    End Function

    ''' <summary>
    ''' True when d lies in the batch window, counting both ends.
    ''' </summary>
    Public Function ProcessDay(ByVal d As DateTime) As Boolean
        If d >= BatchDataStart And d <= BatchDataEnd Then Return True
        Return False
    End Function

    ''' <summary>
    ''' A file is kept when its start or its end falls inside the batch window. For example, with a
    ''' window of 5 March and a file running from 4 to 6 March, neither end is inside, so the file
    ''' is skipped.
    ''' </summary>
    Public Function isFileInRange(ByVal f As clsFile_UC) As Boolean
        If f.FileType = modData.FileType.Unknown Then Return False
        ' Compressed files are accepted before any dates are read.
        If f.FileExt.Equals(".gz") Then
            Return True
        End If
        ' The 1/1/1980 default means the dates have not been read yet, so they are read from the
        ' file before the test.
        If f.StartDate = #1/1/1980# Or f.EndDate = #1/1/1980# Then f.GetStartEndDates()


        If (f.StartDate >= BatchDataStart And f.StartDate <= BatchDataEnd) _
        Or (f.EndDate >= BatchDataStart And f.EndDate <= BatchDataEnd) Then Return True
        Log("Info -- File " & f.FileNameWithExt & " skipped due to out of date range file start=" & f.StartDate & " end=" & f.EndDate)
        Return False
    End Function

    ''' <summary>
    ''' Runs the config rules on each line of a file. Each matched line has its item text tested by
    ''' the Looks, and each Look hit is sent by its action to the CSTA or Events collectors; lines
    ''' that fail a rule's regex and its Ignores pattern are kept as not processed.
    ''' </summary>
    Public Sub HandleGenericFileold(ByVal file As clsFile_UC, ByVal StatusStr As String)
        Dim fds As List(Of FileData) = New List(Of FileData)
        Dim fd As FileData
        For Each fd In c_FilesData
            ' Only rules whose major type equals the file's type and whose mask matches the file
            ' name are used; with none, the file is left untouched.
            If fd.MajorType <> file.FileType Then Continue For
            If Not fd.FileMask.IsMatch(file.FileName) Then Continue For
            fds.Add(fd)
        Next
        If fds.Count <= 0 Then Return 'No File list for this file so skip it
        Dim startTime As Date = Now
        Dim i() As String
        i = file.GetLines
        Dim ss As clsStatusDisplay = New clsStatusDisplay(i.Length)
        file.GetStartEndDates(i)
        Dim d As DateTime = #1/1/1980#
        Dim line As LineData
        Dim ok As Boolean
        For Each Z As String In i 'Get each line    
            file.TotalLines += 1
            ok = False
            For Each fd In fds 'Iterate through each file type
                ' QuickContains is a cheap filter applied before any regex; the empty default lets
                ' every line through.
                If Not Z.Contains(fd.QuickContains) Then Continue For
                For Each line In fd.Lines 'Iterate through each line 
                    Dim sm As Match = line.Line.Match(Z)
                    If sm.Success Then
                        ' Group 1 of the line regex must hold the date text; ItemColumn selects
                        ' the part passed to the Looks.
                        Dim DateStr As String = sm.Groups(1).Value.ToString
                        Dim s As String = sm.Groups(fd.ItemColumn).Value.ToString
                        Dim L As Look
                        For Each L In line.Looks
                            Dim Q As Match = L.g.Match(s)
                            Dim a As String
                            If Q.Success Then
                                a = Q.Groups(1).Value.ToString
                                ' Symphonia dates are parsed with the file date, other formats
                                ' with the file's year, and the result updates d for later
                                ' not-processed rows.
                                If fd.MajorType = FileType.Symphonia Or fd.MajorType = FileType.Symphonia_V6 Then
                                    d = modDateTime.GetSymphoniaLogDate(DateStr, file.FileDate)
                                Else
                                    d = modDateTime.GetWebClientDate(DateStr, file.YearInt)
                                End If
                                ' Hits dated outside the batch window are counted as ignored and
                                ' not sent on.
                                If Not ProcessDay(d) Then
                                    file.IgnoreedLines += 1
                                ElseIf L.Action = Action.WebClient_CSTA_Received Then
                                    bt_CSTA.Add(file, d, a, True)
                                    ok = True
                                ElseIf L.Action = Action.WebClient_CSTA_Send Then
                                    bt_CSTA.Add(file, d, a, False)
                                    ok = True
                                ElseIf L.Action = Action.CSTA_XML_Received Then
                                    bt_CSTA.AddXML(file, d, a, True)
                                    ok = True
                                ElseIf L.Action = Action.CSTA_XML_Sent Then
                                    bt_CSTA.AddXML(file, d, a, False)
                                    ok = True
                                ElseIf L.Action = Action.WebClient_Logon Then
                                    ' For a logon, group 1 and group 2 of the Look are used with
                                    ' double quotes removed, and the whole item text is passed
                                    ' along as well.
                                    Dim u As String = Q.Groups(2).Value.ToString.Replace("""", "")
                                    a = a.Replace("""", "")
                                    bt_Events.AddEvent(d, a, 1, file.FileSubType.ToString, u, s, file)
                                    ok = True
                                Else
                                    Log("Error -- No Handler for Match line=" & Z)
                                End If
                            End If
                        Next
                        ' This continues the loop over LineData, so the same line is still tried
                        ' against the remaining line rules; only the Ignores check below is
                        ' skipped.
                        Continue For   'This line matches no further processing
                    End If
                    ' The Ignores check runs each time the line fails a line rule, so a line can
                    ' be added once for each rule it misses.
                    If fd.Ignores IsNot Nothing Then
                        Z = Z.Trim
                        If Not fd.Ignores.IsMatch(Z) Then
                            ' The date stored is d from the last Look hit, which can come from an
                            ' earlier line or still be the 1/1/1980 default.
                            c_NotProcessedLinesDT.Rows.Add(New Object() {0, d, Z, file.GetInfo})
                        End If
                    End If
                Next
            Next
            ' A line counts as processed if any Look hit was handled; otherwise it counts as
            ' ignored.
            If ok Then
                file.ProcessedLines += 1
            Else
                file.IgnoreedLines += 1
            End If
            ' Progress is shown, and the form allowed to repaint, each time the file's total
            ' reaches a multiple of 5000, for example at 5000 and 10000.
            If file.TotalLines Mod 5000 = 0 Then
                ss.Intermediate(file.TotalLines, StatusStr)
                My.Application.DoEvents()
            End If

            If modData.BatchStop Then Exit For
        Next
        ss.Finished(StatusStr)

    End Sub

    ''' <summary>
    ''' Appends a table record; duplicates are kept and GetBatchDataTable returns the first one.
    ''' Always returns True.
    ''' </summary>
    Public Function AddBatchData(ByVal [Type] As modData.dbTable, ByVal toDt As modData.UpdateDataTable, ByVal DisplayName As String, ByVal DisplayOK As Boolean, ByVal MakeCSV As Boolean, ByVal MakeDB As Boolean, ByVal DoforCapFile As Boolean, ByVal DisplayInfo As String) As Boolean
        Dim bd As clsBatchData = New clsBatchData
        c_BatchTableData.Add(bd)
        Dim parts() As String
        With bd
            .Table = [Type]
            If DisplayName.Equals("") Then
                .DisplayName = [Type].ToString
            Else
                .DisplayName = DisplayName
            End If
            .toDt = toDt
            .DisplayOK = DisplayOK
            .MakeCSV = MakeCSV
            .MakeDB = MakeDB
            .DoforCAPFile = DoforCapFile
            .DisplayInfo = DisplayInfo
            ' DisplayInfo holds hidden columns|sort column|direction, optionally followed by |row
            ' hide column. For example "A,B|Date|Desc" hides A and B and sorts by Date,
            ' descending.
            parts = DisplayInfo.Split("|"c)
            If parts.Length = 3 Or parts.Length = 4 Then
                If Not parts(0).Equals("") Then
                    .DisplayHides = parts(0).Split(","c)
                Else
                    .DisplayHides = modGeneral.InitArray(New String() {})
                End If
                .DisplaySortColumn = parts(1)
                .DisplaySortDirection = parts(2)
                If parts.Length = 4 Then
                    .RowHideColumn = parts(3)
                Else
                    .RowHideColumn = ""
                End If
            Else
                ' Any other part count leaves a single empty hidden name and no sorting;
                ' RowHideColumn is not set in this branch.
                .DisplayHides = modGeneral.InitArray(New String() {""})
                .DisplaySortColumn = ""
                .DisplaySortDirection = ""
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' Linear search returning the first record for the table, or Nothing when none was registered.
    ''' </summary>
    Private Function GetBatchDataTable(ByVal s As modData.dbTable) As clsBatchData
        For Each bd As clsBatchData In c_BatchTableData
            If bd.Table = s Then Return bd
        Next
        Return Nothing
    End Function
#End Region

End Class
