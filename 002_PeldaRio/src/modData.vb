' Provides program-wide state and helpers: application paths, option definition strings, endpoint
' constants, and enumerations for database tables, file types, event types and SIP methods. It
' also holds several workflows. SearchandDisplayResults takes the grid on the selected tab and
' passes its view to SearchResulttoDT, which copies matching rows into a table from
' DataTables.InitDT; Tabs then shows that table on a new tab. IgnoresforDUP normalises a line
' against wildcard patterns, and the directory helpers build per-site, per-device and per-date
' folder paths. Shared objects such as Tabs, DataTables, lg and MasterOptions start as Nothing, so
' they must be assigned before any helper that uses them runs.
Option Compare Text
Imports System.IO
Imports System.Net

Public Module modData
    Public DirSep As Char = Path.DirectorySeparatorChar
    ''' <summary>
    ''' AppPath always ends with DirSep, so a file name can be appended to it directly.
    ''' </summary>
    Public AppPath As String = My.Application.Info.DirectoryPath & DirSep
    Public AppName As String = Path.GetFileNameWithoutExtension(Application.ExecutablePath)
    Public RAMOption As Boolean = False
    Public RAMDriveID As String = ""

    Structure Dups
        Dim Count As Integer
        Dim RowIdx As Integer
    End Structure

    ''' <summary>
    ''' Groups the display and output settings for one database table: its dbTable key, an
    ''' UpdateDataTable delegate, and flags for display, CSV, database and CAP-file output.
    ''' </summary>
    Friend Class clsTableDef
        Friend Table As dbTable
        Friend toDt As UpdateDataTable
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
    Public lg As clsLogger
    Public MasterHeader As String
    Public BatchStop As Boolean = False

    ''' <summary>
    ''' A decimal million (1,000,000), not 1,048,576.
    ''' </summary>
    Public Const Meg_Int As Integer = 1000 * 1000
    Public Const Meg_Long As Long = 1000 * 1000
    Public Const Opt_ReadThenDeCompress As Boolean = True

    Public IP8 As String = "8.0.0.0"
    ''' <summary>
    ''' IP8K is the text form "address:port" of the same address and port held by IP8KEP.
    ''' </summary>
    Public IP8K As String = IP8 & ":5060"
    ''' <summary>
    ''' These endpoints are built while the module initialises, so an unparsable address here would
    ''' fail the first time the module is used.
    ''' </summary>
    Public IP8KEP As New IPEndPoint(IPAddress.Parse(IP8), 5060)
    Public IPNullEP As New IPEndPoint(IPAddress.Parse("0.0.0.0"), 0)
    Public IPCSTA As New IPEndPoint(IPAddress.Parse(IP8), 1040)
    Public IPMGCPS As New IPEndPoint(IPAddress.Parse(IP8), 2727)
    Public IPMGCPR As New IPEndPoint(IPAddress.Parse(IP8), 2427)

    ''' <summary>
    ''' TN turns a member's name into its table name, so renaming a member changes the table name
    ''' the code uses. The members' integer values matter too: SearchandDisplayResults converts a
    ''' grid's integer Tag back into this enum, so inserting a member shifts every value after it.
    ''' </summary>
    Public Enum dbTable
        UCEvents
        Events
        AuxFilesExt
        SymphoniaRequestID
        AuxCSTA
        AuxCSTAEvents
        AuxCSTASignatures
        Logons
        NotProcessedLines
        SIPSig
        AuxFiles
        AuxCallID
        AuxOptionMessages
        SIPProperties
        Interval
        MGCPCalls
        Batch_Status
        SIPWarningResponse
        CSeq
        ResponseTimes
        SiteStatus
        Calls
        CallAssociations
        CallID
        OptionMessages
        EndPoints
        PerfData
        Q931Calls
        AuxCallAssociations
        AuxQ931Calls
        CDRs
        CDRFiles
        CDREndPoints
        CDRReports
        CDRReportDescription
        CDRInterval
        Q931Sig
        Files
        Contexts
        CSTAContexts
        IPAddress
        PerSecond
        PerPeriodSummary
        CallTimes
        CallIDIdx
        AuxCallIDIdx
        Branch_Interval
        Branch_Data
        Resource_Computation
        Resource_Usage
        Registers
        RapidStat_Status
        RapidStat_DB
        RapidStat_Options
        RapidStat_ProgramStatus
        DBTransactions
        NMonProcessNames
    End Enum
    ' Database Stuff

    Public Function TN(Table As dbTable) As String
        ' Returns the member name, e.g. TN(dbTable.AuxFiles) gives "AuxFiles".
        Return Table.ToString
    End Function

    ''' <summary>
    ''' Joins every SIPMethod name with a trailing pipe, giving
    ''' "Unknown|Status|INVITE|...|PUBLISH|". Adding a member to SIPMethod therefore changes both
    ''' SIPTypes and SIPMsgs.
    ''' </summary>
    Public Function SIPMSGTypes() As String
        Dim s As String = ""
        For Each MethodName As String In [Enum].GetNames(GetType(SIPMethod))
            s = s & MethodName & "|"
        Next
        Return s
    End Function

    Public Enum Agging
        None
        Normal
        Month
        SignalTable 'Agged based upon the Signal ID
    End Enum
    Public Structure Task
        Dim ak As TaskType
        Dim Pattern As System.Text.RegularExpressions.Regex
    End Structure
    Public Enum TaskType
        Search
        UniqueDaily
        Unique
    End Enum

    Public Enum DevType
        OSUC
        WebC
        HMS
        XPR
    End Enum

    Public Enum EventType
        Unknown
        SIP
        SIP_MS
        SIP_XPR
        CSTA
        CSTA_BE
        CSTA_FE
        Login
        Logoff
        MemoryStat
        Exception
        SympError
        SympWarning
    End Enum

    Public Enum FileType
        Unknown
        RTPDumpLog
        HiQLogFile
        RapidStat
        PStack
        PMap
        Symphonia
        Symphonia_V6
        IXLARIA
        WebClient
        XML
        Skunk
        SSDebug
        NMON
        Xpressions
    End Enum

    Public Enum MessageDirection
        Unknown
        Send
        Recv
    End Enum

    Public Enum ProcessorType
        Unknown
        BackEnd
        FrontEnd
        MediaServer
        FacadeServer
        OSV
    End Enum

    Public Enum RapidStatTables
        Status
        DB_Table
        Options
        Program_Status
    End Enum

    Public Enum SIPMethod
        Unknown
        Status
        INVITE
        SUBSCRIBE
        OPTIONS
        NOTIFY
        REFER
        CANCEL
        INFO
        ACK
        BYE
        REGISTER
        UPDATE
        PUBLISH
    End Enum

    Public Interface StandardTasks
        Sub Clear()
        Sub Close()
        Sub ReadFilesComplete()
        Function Name() As String
    End Interface

    Public Enum UserMode
        User
        Batch
        Graph
        SuperUser
    End Enum

    Public MasterOptions As clsOptions
    Public Tabs As clsTabs
    Public Opt_AutoSize_Rows As Boolean = False
    Public Opt_Save_Sub_Notify As Boolean = True
    Public DiplayedDBs As New List(Of String)  'Lits of Databases already Displayed

    Public Const Opt_All_Calls As Boolean = True

    ''' <summary>
    ''' Computed once, when the module initialises.
    ''' </summary>
    Public SIPTypes As String = SIPMSGTypes()
    Public Const Opt_Compress_CAP_and_Event_Files As Boolean = True

    ' DAT Tool Locations
    Public TextEditorsLocations() As String = {"c:\Program Files\Notepad++\Notepad++.exe", "c:\Program Files\Windows NT\Accessories\wordpad.exe", "c:\windows\notepad.exe"}
    Public DATToolLocations() As String = {"\\toolserver.example\HIPATH8000\Public\Tools\DAT\dat.jar", "c:\Program Files\Siemens\dat.jar", "c:\Program Files\Siemens\dat\dat.jar", "\\toolserver.corp.example\HIPATH8000\Public\Tools\DAT\dat.jar"}

    Public Sites As New clsSites

    Public Structure FileTask
        Dim FileName As String
        Dim Type As FileType
    End Structure

    Public ComputerInfo As New Microsoft.VisualBasic.Devices.ComputerInfo
    Friend BoolVacuum As Boolean = True

    ''' <summary>
    ''' Returns the number of matching rows. It returns 0 when no tab is selected, when no view is
    ''' found, or when the regex is invalid. An existing tab named TabName is replaced only when
    ''' there is at least one match; with zero matches it is left as it was.
    ''' </summary>
    Public Function SearchandDisplayResults(Filter As String, TabName As String, Optional ByVal ColumnNumber As Integer = -1) As Integer
        If frmMain.tabControl.SelectedTab Is Nothing Then
            Return 0
        End If
        Dim Name As String = frmMain.tabControl.SelectedTab.Text
        Dim DGV As DataGridView
        DGV = Tabs.GetDgv(Name)
        ' The grid's Tag must hold the integer value of a dbTable. That value selects the schema
        ' of the empty result table.
        Dim Tbl As dbTable = CInt(DGV.Tag)
        Dim DV As DataView = Nothing
        ' The grid's DataSource may be a DataView or a DataTable. Assigning a DataTable to a
        ' DataView variable throws, and the Catch then falls back to the table's DefaultView.
        Try
            DV = DGV.DataSource
        Catch ex As Exception
            DV = CType(DGV.DataSource, DataTable).DefaultView
        End Try

        If DV Is Nothing Then
            Log("Error -- Unable to find a DataVeiw for " & TabName)
            ' Exit Function leaves the Integer result at its default, 0.
            Exit Function
        End If
        Dim DVTemp As DataView = SearchResulttoDT(Filter, Tbl, DV, ColumnNumber)
        If DVTemp.Count > 0 Then
            Tabs.DeleteTab(TabName)
            Tabs.DataTabletoNewTab(TabName, DVTemp, DGV)
            Tabs.SelectTab(TabName)
        End If
        Return DVTemp.Count
    End Function
    ''  Searches thru a table to find columns and then creates a table of the results
    Private Function SearchResulttoDT(Filter As String, Tbl As dbTable, DV As DataView, Column As Integer) As DataView
        Dim DT As DataTable = DataTables.InitDT(Tbl)

        Try
            Dim FileInfoIDX As Integer = -1
            Dim DateIDX As Integer = -1
            ' ToTable takes a snapshot that honours the view's row filter and sort, so only the
            ' rows the grid shows are searched, in the order it shows them.
            Dim DataDT As DataTable = DV.ToTable
            Dim FilterRegEx As System.Text.RegularExpressions.Regex = Nothing
            ' A bad pattern shows a message and returns an empty view. The caller then sees a
            ' count of 0 and leaves the tabs unchanged.
            Try
                FilterRegEx = New System.Text.RegularExpressions.Regex(Filter, Text.RegularExpressions.RegexOptions.IgnoreCase)
            Catch ex As Exception
                MsgBox("Invalid Regular expression was entered --> " & Filter, MsgBoxStyle.Critical)
                Return DT.DefaultView
            End Try
            ' The date checks run in order, and each later match overwrites DateIDX. The
            ' precedence is therefore StartDate, then EventDate, then Date, and only one column
            ' gets date formatting.
            If DataDT.Columns.Contains("FileInfo") Then
                FileInfoIDX = DataDT.Columns.Item("FileInfo").Ordinal
            End If
            If DataDT.Columns.Contains("Date") Then
                DateIDX = DataDT.Columns.Item("Date").Ordinal
            End If
            If DataDT.Columns.Contains("EventDate") Then
                DateIDX = DataDT.Columns.Item("EventDate").Ordinal
            End If
            If DataDT.Columns.Contains("StartDate") Then
                DateIDX = DataDT.Columns.Item("StartDate").Ordinal
            End If
            For RowIdx As Integer = 0 To DataDT.Rows.Count - 1
                Dim Found As Boolean = False
                ' Column = -1 means search every column except FileInfo. Found stays True once any
                ' column matches; the loop does not stop early.
                If Column = -1 Then
                    For colIDX = 0 To DataDT.Rows(RowIdx).ItemArray.Length - 1
                        If FileInfoIDX <> colIDX Then
                            Dim items As String = DataDT.Rows(RowIdx).ItemArray(colIDX).ToString
                            ' Dates are formatted as MM-dd-yy HH:mm:ss before matching, so the
                            ' filter must match that text, not the stored value. A cell that is not
                            ' a valid date is matched as its plain text.
                            If DateIDX = colIDX AndAlso IsDate(items) Then
                                items = Format(CDate(items), "MM-dd-yy HH:mm:ss")
                            End If
                            If FilterRegEx.Match(items).Success Then Found = True
                        End If
                    Next
                Else
                    ' Search only based on the column of the mouse click 
                    Dim Items As String = DataDT.Rows(RowIdx).ItemArray(Column).ToString
                    If FilterRegEx.Match(Items).Success Then Found = True

                End If
                If Found Then
                    Dim newrow As DataRow = DT.Rows.Add
                    For ColIndex = 0 To DataDT.Rows(RowIdx).ItemArray.Length - 1
                        newrow(ColIndex) = DataDT.Rows(RowIdx).Item(ColIndex)
                    Next
                End If
            Next
        Catch ex As Exception
            Log("moddata.SearchResulttoDT", ex, "Filter=" & Filter)
        End Try
        ' This line also runs after a caught error, so the logged count may be partial.
        Log("Search Found " & DT.Rows.Count & " while looking for " & Filter)
        Return DT.DefaultView
    End Function

    ' Mode of the Main Program
    Public Enum ProgramMode
        UserMode
        Automatic
    End Enum
    Public MasterMode As ProgramMode = ProgramMode.UserMode
    Public P_DST_Adjust As Integer = 0
    Public DisplayMode As UserMode = UserMode.SuperUser
    Public RapidStat As clsRapidStat_IXLARIA
    'Debugging 
    Public Opt_Time_Gap_MS As Integer = 0

    ' Devices
    Public DeviceList As New List(Of DevType)(New DevType() {DevType.OSUC, DevType.HMS, DevType.XPR})
    Public DataTables As clsDataTables
    Public Delegate Sub UpdateDataTable(dt As System.Data.DataTable)
    Public Delegate Sub FileTypeHandler(ByVal File As clsFile_UC)

    Public SIPMsgs As String = "|SIP/2.0|" & SIPMSGTypes()

    ''' <summary>
    ''' Tries each pattern in order and returns True for the first one that matches the whole of
    ''' Data. On a match, Data (ByRef) is rewritten: literal characters are copied, text under "%"
    ''' is kept, and text under "*" collapses to a single "*". Data is left unchanged when the
    ''' function returns False. After an exception is logged, the function falls through and returns
    ''' False.
    ''' </summary>
    Public Function IgnoresforDUP(ByRef Data As String, IgnoresForDupArray() As String) As Boolean
        Dim DChararray() As Char = Data.ToCharArray
        Dim CChararray() As Char = {}
        Try
            For Each s As String In IgnoresForDupArray
                CChararray = s.ToCharArray
                ' Compare Data to Control
                Dim DChar As Integer = 0
                Dim [CChar] As Integer = 0
                Dim sb As New Text.StringBuilder
Again:
                ' This loop stops at the end of either array. Reaching the end of both is a match;
                ' reaching the end of only one moves on to the next pattern.
                While DChar < CChararray.Length AndAlso [CChar] < DChararray.Length AndAlso (CChararray(DChar) = DChararray([CChar]))
                    sb.Append(DChararray([CChar]))
                    DChar += 1
                    [CChar] += 1
                End While
                If DChar >= CChararray.Length OrElse [CChar] >= DChararray.Length Then
                    If DChar >= CChararray.Length AndAlso [CChar] >= DChararray.Length Then
                        Data = sb.ToString
                        Return True
                    End If
                    Continue For
                End If
                'Data Doesn't Match Control
                ' CheckforSpecial Control
                If CChararray(DChar) = "%"c Then
                    DChar += 1
                    Do Until CChararray(DChar) = DChararray([CChar])
                        sb.Append(DChararray([CChar]))
                        [CChar] += 1
                        If [CChar] >= DChararray.Length Then
                            Data = sb.ToString
                            Return True
                        End If
                    Loop
                    GoTo Again
                ElseIf CChararray(DChar) = "*"c Then
                    DChar += 1
                    If DChar >= CChararray.Length Then
                        ' reached end of Control SO all Found
                        sb.Append("*")
                        Data = sb.ToString
                        Return True
                    End If
                    Do Until CChararray(DChar) = DChararray([CChar])
                        [CChar] += 1
                        If ([CChar] >= DChararray.Length) Then
                            ' reached end of Data SO all Found
                            sb.Append("*")
                            Data = sb.ToString
                            Return True
                        End If
                    Loop
                    sb.Append("*")
                    GoTo Again
                End If
            Next
            Return False
        Catch ex As Exception
            Log("IgnoresforDUP", ex, "Data=" & Data & " Control=" & New String(CChararray))
        End Try
    End Function
    ''' <summary>
    ''' The result starts with a space so it can be appended straight onto a log message.
    ''' </summary>
    Public Function DumpBatch(Batch As clsBatchforLogs) As String
        Try
            If Batch Is Nothing Then Return " Unable to Determine Batch Name Batch is nothing"
            Dim s As String = " Batch=" & Batch.bt_Name
            Return s
        Catch ex As Exception
            Return " Unable to Determine Batch Name -- Some Error"
        End Try
    End Function
    ''' <summary>
    ''' Picks the site option directory for the device type. WebC uses the OSUC directory but the
    ''' "OSUC_Webc" subfolder. A directory shorter than 2 characters counts as unset.
    ''' </summary>
    Public Function GetExternalFileDirforDevice(Site As clsSite, DevType As DevType, ByRef InternalDirectory As String, D As Date) As String 'Note reguardless of what the directory is especiallt the ifdefs this will return the public file directory or null if not there

        Dim Dir As String = ""
        Dim Type As String = ""

        'Determine Directory Type
        If DevType = DevType.HMS Then
            Dir = Site.SiteOptions.OptDir("HMSDirectory")
            Type = "HMS"
        End If
        If DevType = DevType.OSUC Then
            Dir = Site.SiteOptions.OptDir("OSUCDirectory")
            Type = "OSUC"
        End If
        If DevType = DevType.WebC Then
            Dir = Site.SiteOptions.OptDir("OSUCDirectory")
            Type = "OSUC_Webc"
        End If
        If DevType = DevType.XPR Then
            Dir = Site.SiteOptions.OptDir("XPRDirectory")
            Type = "XPR"
        End If

        If Dir.Length < 2 Then
            lg.LogDebug("Error -- Unable to get Directory for Devicetype=" & DevType.ToString & " site=" & Site.SiteName)
            Return ""
        End If
        ' #1/1/1980# is the "no date" value, also returned by GetHighDate and GetLowDate. Any
        ' other date gives <Dir>\yyyy_MM_dd\<Type>.
        If D <> #1/1/1980# Then
            Dir = Dir & DirSep & Format(D, "yyyy_MM_dd")
            If Not Type.Equals("") Then Dir = Dir & DirSep & Type
        End If

        ' The existence check uses the GetLocalDrive form, handed back through InternalDirectory,
        ' but the function returns the unmapped Dir. InternalDirectory is set even when the result
        ' is "".
        InternalDirectory = GetLocalDrive(Dir)
        If Not IO.Directory.Exists(InternalDirectory) Then Return ""
        Return Dir
    End Function

    ''' <summary>
    ''' Fills DevSQL with a LIKE clause on the device prefix through FormSQL, e.g. OSUC gives the
    ''' pattern 'OS%'. The function always returns the AuxFiles table name.
    ''' </summary>
    Public Function GetFilesDBName(DevType As DevType, ByRef DevSQL As String) As String
        If DevType = DevType.HMS Then
            DevSQL = "'HMS%'"
        End If
        If DevType = DevType.OSUC Then
            DevSQL = "'OS%'"
        End If
        If DevType = DevType.WebC Then
            DevSQL = "'WC%'"
        End If
        If DevType = DevType.XPR Then
            DevSQL = "'XPR%'"
        End If
        DevSQL = FormSQL(" %tDevice like %v", DevSQL)
        Return TN(dbTable.AuxFiles)
    End Function

    ''' <summary>
    ''' Uses the same date and type layout as GetExternalFileDirforDevice, but every device type is
    ''' rooted at the site's DataDir. Only an unknown device type returns "" before the path is
    ''' built.
    ''' </summary>
    Public Function GetBatchFileDirforDevice(Site As clsSite, DevType As DevType, ByRef InternalDirectory As String, D As Date) As String 'Note reguardless of what the directory is especiallt the ifdefs this will return the public file directory or null if not there

        Dim Dir As String = ""
        Dim Type As String = ""
        Dim DataDir As String = Site.SiteOptions.OptDir("DataDir")

        'Determine Directory Type
        If DevType = DevType.HMS Then
            Type = "HMS"
        End If
        If DevType = DevType.OSUC Then
            Type = "OSUC"
        End If
        If DevType = DevType.WebC Then
            Type = "OSUC_Webc"
        End If
        If DevType = DevType.XPR Then
            Type = "XPR"
        End If
        If Type = "" Then
            Log("Error -- Unable to get Directory for Devicetype=" & DevType.ToString & " site=" & Site.SiteName)
            Return ""
        End If
        Dir = DataDir
        If D <> #1/1/1980# Then
            Dir = Dir & DirSep & Format(D, "yyyy_MM_dd")
            If Not Type.Equals("") Then Dir = Dir & DirSep & Type
        End If

        InternalDirectory = GetLocalDrive(Dir)
        If Not IO.Directory.Exists(InternalDirectory) Then Return ""
        Return Dir
    End Function

    ''' <summary>
    ''' Appends num and a comma unless num is already one of the comma-separated entries in s.
    ''' </summary>
    Public Function AddFileNum(s As String, num As String) As String
        ' The search wraps both s and num in commas so the first entry can match and partial
        ' numbers cannot. With s "3,7,", num "7" leaves s unchanged, while "5" gives "3,7,5,".
        ' Nothing becomes "5,".
        If s Is Nothing Then
            s = num & ","
        ElseIf InStr("," & s, "," & num & ",") <= 0 Then
            s = s & num & ","
        End If
        Return s
    End Function

    ''' <summary>
    ''' Orders File_Date descending and passes 1 to FormSQL, so the scalar is the newest file date.
    ''' No row gives the 1980 "no date" value. A database null turns into an empty string, which
    ''' makes CDate throw, and the Catch also returns the 1980 value.
    ''' </summary>
    Friend Function GetHighDate(db As modDataBase.DataBase) As Date
        Try
            Dim Sql As String = modDataBase.FormSQL("Select %cFile_Date from %tAuxFiles order by %cFile_Date DESC %l", 1)
            Dim RV As Object = db.ExecuteScalar(Sql, False)
            If RV Is Nothing Then Return #1/1/1980#
            Return CDate(RV.ToString)
        Catch
            Return #1/1/1980#
        End Try
    End Function
    ''' <summary>
    ''' Uses the same query ordered ascending, so it returns the oldest file date, with the same
    ''' 1980 fallback.
    ''' </summary>
    Friend Function GetLowDate(db As modDataBase.DataBase) As Date
        Try
            Dim Sql As String = modDataBase.FormSQL("Select %cFile_Date from %tAuxFiles order by %cFile_Date ASC %l", 1)
            Dim RV As Object = db.ExecuteScalar(Sql, False)
            If RV Is Nothing Then Return #1/1/1980#
            Return CDate(RV.ToString)
        Catch
            Return #1/1/1980#
        End Try
    End Function

    ''' <summary>
    ''' Option Compare Text makes these name checks case-insensitive. An unknown name returns "".
    ''' </summary>
    Public Function GetOptionDefault(Name As String, LooktoServer As Boolean) As String
        If Name = "MasterDir" Then
            Return AppPath & modData.DirSep
        End If
        If Name = "TextEditor" Then
            Return LookforFile(LooktoServer, TextEditorsLocations)
        End If
        If Name = "DatTool" Then
            Return LookforFile(LooktoServer, DATToolLocations)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Entries are separated by "|" and fields by ",": control kind, option key, label, then a
    ''' default. Check entries leave the label empty and put their text in the fourth field. The
    ''' keys MasterDir, TextEditor and DatTool must match the names that GetOptionDefault tests.
    ''' </summary>
    Public Const OptionsControlString As String = "TextBrowse,MasterDir,Master Directory" &
        "|Number,DaysinRear,Default Last Days,5" &
        "|TextBrowseFile,TextEditor,Text Editor Location" &
        "|TextBrowseFile,DatTool,Dat Tool Location" &
        "|Check,DebugMode,,Debug Mode - Use with caution!"


    ''' <summary>
    ''' Uses the same "|" and "," layout. Combo entries list their choices after the label, and some
    ''' Check entries add a 0 or 1 fifth field. The keys DataDir, OSUCDirectory, HMSDirectory and
    ''' XPRDirectory are read through SiteOptions.OptDir by the directory helpers, so renaming one
    ''' breaks those lookups.
    ''' </summary>
    Public Const Site_Options_Definitions As String =
        "Combo,Profile,Site,Default|" &
        "Space,,|" &
        "Text,IP,IP Address DB|" &
        "Text,UserName,User Name|" &
        "Text,Password,Password|" &
        "Text,DBName,Data Base Name|" &
        "Combo,DBType,Data Base Type,MYSQL,SQLite|" &
        "TextBrowse,DataDir,Master Data Dir|" &
        "TextBrowse,OSUCDirectory,UC Data Dir|" &
        "TextBrowse,HMSDirectory,Media Server Dir|" &
        "TextBrowse,XPRDirectory,Xpressions Dir|" &
        "Text,SIPRegExp,SIP Log SIP Msgs Matching|" &
        "Text,Opt_Dump_Register_Regexp,RegExp for SIP Registers|" &
        "Text,Opt_Dump_SIP_Regexp,RegExp for SIP Messages|" &
        "Text,DBConfigPath,Database Dir|" &
        "Number,DaysinRear,Days in Rear,10|" &
        "Number,FilesEachCycle,Files Each Cycle,200|" &
        "Number,CleanDaysinRear,Clean Days in Rear,10|" &
        "Number,MinNumberofFiles,Min Number of Files,1|" &
        "Check,MakeCapandEventFiles,,Make CAP and Event File|" &
        "Check,AgeRTTFiles,,Age RTT Files|" &
        "Check,DoPerformanceCollection,,Enable V5+ Performance Collection,0|" &
        "Check,enablePerformanceThreshold,,Perf Values Based upon Thresholds,1|" &
        "Check,Opt_Save_Info_Messages,,Save Info Messages,1|" &
        "Check,Opt_Save_Options,,Save Options Messages,1|" &
        "Check,SubNotifytoDB,,Save Subscribe - Notify in DB,1|" &
        "Check,Opt_Save_DNB_Star_2x,,Save DNB's with *2x,1|" &
        "Check,Opt_Show_Phone_Codecs,,Save Phone Codecs in Log,0|" &
        "Check,Opt_Slow_Cleanup,,Do a Slow Cleanup of the DataBase,0|" &
        "Number,DBPartition,DB Partition Type,0|" &
        "Number,VacuumDataBase,Vacuum Database,0|" &
        "Number,LegacyMode,Legacy Mode,0|" &
        "Number,RAMDriveUsage,Use RAM Drive,0|" &
        "Number,Opt_BelvabexTest,Options - Testing,0"


    Public DbVacuumInProgress As Boolean = False
End Module
