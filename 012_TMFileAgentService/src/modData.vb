' Holds the service's shared settings, enums and path helpers. Site options are described by
' Site_Options_Definitions and read elsewhere by key. The directory helpers turn those options, a
' device type and a day into the folder to scan, and the 1980 sentinel serves throughout as the
' no-date value. GetFilesDBName and GetFileExtentions give, per device, the Files table filter and
' the file-name patterns. GetHighDate and GetLowDate read the newest and oldest File_Date from
' AuxFiles.
Imports System.IO

Public Module modData
    ''' <summary>
    ''' Entries are separated by "|" and fields within an entry by ","; the second field is the
    ''' option key that Opt, IntOpt and OptDir look up, e.g. CleanDaysinRear, which the clean-up
    ''' reads as its retention window.
    ''' </summary>
    Public Const Site_Options_Definitions As String = "Text,DBName,Data Base Name|Combo,DBType,Data Base Type,MYSQL,SQLite|TextBrowse,DataDir,Master Data Dir|TextBrowse,AuxRGDirectory,RG Data Dir|TextBrowse,AuxPhoneDirectory,Phones Data Dir|TextBrowse,OBDirectory,Branch Data Dir|TextBrowse,OSSDirectory,SBC Data Dir|TextBrowse,OSUCDirectory,UC Data Dir|TextBrowse,HMSDirectory,Media Server Dir|TextBrowse,XPRDirectory,XPR Data Dir|TextBrowse,OSCCDirectory,OSCC Data Dir|TextBrowse,OSCCEDirectory,OSCCE Data Dir|TextBrowse,CDRDirectory,CDR Data Dir|TextBrowse,DBConfigPath,Database Dir|Number,DaysinRear,Days in Rear,10|Number,CleanDaysinRear,Clean Days in Rear,10|Number,DBPartition,DB Partition Type,0|Number,VacuumDataBase,,Vacuum Database,0"
    ''' <summary>
    ''' One million (decimal mega), given in both Integer and Long form.
    ''' </summary>
    Public Const Meg_Int As Integer = 1000000
    Public Const Meg_Long As Long = 1000000

    Public lg As clsLogger
    Public systemRoot As String = Environment.GetEnvironmentVariable("systemroot")
    ''' <summary>
    ''' These values are read once at startup; GetEnvironmentVariable returns Nothing for an unset
    ''' variable, and configBaseDir then begins with just the separator.
    ''' </summary>
    Public systemDrive As String = Environment.GetEnvironmentVariable("systemdrive")

    Public progFilesDir As String = Environment.GetEnvironmentVariable("programfiles")
    Public Const schemaFileName As String = "schemas.conf"
    Public Const configFileName As String = "config.ini"
    ''' <summary>
    ''' The platform separator: "\" on Windows and "/" on Unix-like systems, so the paths built here
    ''' follow the host.
    ''' </summary>
    Public DirSep As Char = System.IO.Path.DirectorySeparatorChar
    ''' <summary>
    ''' The value ends with DirSep, so file names can be appended directly.
    ''' </summary>
    Public AppPath As String = My.Application.Info.DirectoryPath & DirSep
    Public AppName As String = Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
    ''' <summary>
    ''' The systemdrive variable has no trailing separator, so DirSep is added here. "C:" gives
    ''' "C:\LANTEBEX".
    ''' </summary>
    Public configBaseDir As String = systemDrive & DirSep & "LANTEBEX"
    Public configDir As String = configBaseDir & DirSep & "Config"
    Public RapidstatDir As String = configBaseDir & DirSep & "Rapidstat"
    ''' <summary>
    ''' CleanUpThread walks this array and treats each element as a DevType.
    ''' </summary>
    Public DeviceList As Array       ''used in scheduling


    Public DATSourceLocation As String = ""

    Public DataTables As clsDataTables 'used in debug form
    Public Sites As clsSites

    ''' <summary>
    ''' DeleteOldData skips None and builds a cutoff only for Normal and Month.
    ''' </summary>
    Public Enum Agging
        None = 0
        Normal = 1
        Day = 2
        Week = 3
        Month = 4
    End Enum

    Public Enum FileType
        NA
        Unknown
        OSV     'PBX Stat Files
        RG
        PH
        OSB
        OSS
        OSUC
        HMS
        XPR
        OSCC
        OSCCE
        CDR
        Confidential
    End Enum

    Public Enum FileStatus
        OnHold
        Pending
        Processed
        Unknown
        Missing
        Archived
        NA
    End Enum

    ''' <summary>
    ''' Values are fixed explicitly, so integers stored or compared elsewhere keep their meaning if
    ''' members are reordered.
    ''' </summary>
    Public Enum DevType
        OSV = 0
        RG = 1
        PH = 2
        OSB = 3
        OSS = 4
        OSUC = 5
        HMS = 6
        XPR = 7
        OSCC = 8
        OSCCE = 9
        CDR = 10
        WebC = 11   ' named by the shared database code (folded into OSUC there); not in DeviceList
    End Enum

    Public DiplayedDBs As New List(Of String)
    Public Enum dbTable
        Files
    End Enum
    Public BackupDirectory As String = ""


    Public isStartUp As Boolean = True   'set to true on startup

    Public ComputerInfo As Devices.ComputerInfo = New Devices.ComputerInfo

    Public BoolVacuum As Boolean = True
    Public DbVacuumInProgress As Boolean = False
    Public isAMD64 As Boolean = False


#Region "HighDate"
    ''' <summary>
    ''' Returns the newest File_Date in AuxFiles, since the rows are sorted descending and only the
    ''' first is read; an empty result gives the 1980 sentinel.
    ''' </summary>
    Friend Function GetHighDate(ByVal db As DataBase) As Date
        Try
            Dim TotalFiles As Object
            Dim sql As String = FormSQL("Select %cFile_Date from %tAuxFiles order by %cFile_Date DESC %l", 1)

            TotalFiles = db.ExecuteScalar(sql, False)
            If TotalFiles Is Nothing Then Return #1/1/1980#

            ' The value comes back as text and is converted to Date implicitly; text that will not
            ' convert raises an exception, and the Catch returns the 1980 sentinel.
            Return TotalFiles.ToString

        Catch
            Return #1/1/1980#

        End Try
    End Function
#End Region

#Region "LowDate"
    ''' <summary>
    ''' Works like GetHighDate but sorts ascending, so the oldest File_Date comes back.
    ''' </summary>
    Friend Function GetLowDate(ByVal db As DataBase) As Date
        Try
            Dim TotalFiles As Object
            Dim sql As String = FormSQL("Select %cFile_Date from %tAuxFiles order by %cFile_Date ASC %l", 1)

            TotalFiles = db.ExecuteScalar(sql, False)
            If TotalFiles Is Nothing Then Return #1/1/1980#

            Return TotalFiles.ToString

        Catch
            Return #1/1/1980#

        End Try
    End Function
#End Region

    ''' <summary>
    ''' Maps a device type to its configured site directory, optionally adds a per-day folder, and
    ''' returns that path only if its local form exists; otherwise it returns "".
    ''' </summary>
    Public Function GetExternalFileDirforDevice(ByVal Site As clsSite, ByVal DevType As DevType, ByRef InternalDirectory As String, ByVal D As Date) As String
        Dim Dir As String = ""
        Dim Sub_Dir As String = ""

        If DevType = DevType.OSV Then
            Dir = Site.SiteOptions.OptDir("DataDir")
        End If

        If DevType = DevType.RG Then
            Dir = Site.SiteOptions.OptDir("AuxRGDirectory")
        End If

        If DevType = DevType.PH Then
            Dir = Site.SiteOptions.OptDir("AuxPhoneDirectory")
        End If

        If DevType = DevType.OSB Then
            Dir = Site.SiteOptions.OptDir("OBDirectory")
        End If

        If DevType = DevType.OSS Then
            Dir = Site.SiteOptions.OptDir("OSSDirectory")
        End If
        If DevType = DevType.XPR Then
            Dir = Site.SiteOptions.OptDir("XPRDirectory")
        End If
        If DevType = DevType.HMS Then
            Dir = Site.SiteOptions.OptDir("HMSDirectory")
        End If
        If DevType = DevType.OSUC Then
            Dir = Site.SiteOptions.OptDir("OSUCDirectory")
        End If
        If DevType = DevType.OSCC Then
            Dir = Site.SiteOptions.OptDir("OSCCDirectory")
        End If
        If DevType = DevType.OSCCE Then
            Dir = Site.SiteOptions.OptDir("OSCCEDirectory")
        End If
        If DevType = DevType.CDR Then
            Dir = Site.SiteOptions.OptDir("CDRDirectory")
        End If


        ' Catches an unset option (empty, or one character) and any device with no case above,
        ' such as WebC.
        If Dir.Length < 2 Then
            lg.log("Warning -- Unable to get Directory for Devicetype=" & DevType.ToString & " site=" & Site.SiteName)
            Return ""
        End If

        ' A real date adds a day folder, e.g. an OSB directory "D:\ob" becomes "D:\ob\yyyy_MM_dd";
        ' with the 1980 sentinel the configured directory is used as it is.
        If D <> #1/1/1980# Then
            Dir = Dir & DirSep & Format(D, "yyyy_MM_dd")
            If Not Sub_Dir.Equals("") Then Dir = Dir & DirSep & Sub_Dir
        End If

        ' InternalDirectory is the GetLocalDrive form of the path and is the one checked for
        ' existence, while the caller receives Dir as built.
        InternalDirectory = GetLocalDrive(Dir)


        If Not IO.Directory.Exists(InternalDirectory) Then
            Log("Error -- No Directory present at dir=" & InternalDirectory & " Please check Config.ini file.")
            Return ""
        End If

        Return Dir
    End Function

    ''' <summary>
    ''' Always returns the Files table name; DevSQL is set to "" for OSV and otherwise to a LIKE
    ''' filter on the device prefix, e.g. OSB gives FormSQL(" %tDevice like %v", "'OB%'").
    ''' </summary>
    Public Function GetFilesDBName(ByVal DevType As DevType, ByRef DevSQL As String) As String

        If DevType = DevType.OSV Then
            DevSQL = ""
            Return dbTable.Files.ToString
        End If

        If DevType = DevType.OSB Then DevSQL = "'OB%'"
        If DevType = DevType.OSS Then DevSQL = "'OSS%'"
        If DevType = DevType.PH Then DevSQL = "'PH%'"
        If DevType = DevType.RG Then DevSQL = "'RG%'"
        If DevType = DevType.HMS Then DevSQL = "'HMS%'"
        If DevType = DevType.OSUC Then DevSQL = "'OSUC%'"
        If DevType = DevType.XPR Then DevSQL = "'XPR%'"
        If DevType = DevType.OSCC Then DevSQL = "'OSCC%'"
        If DevType = DevType.OSCCE Then DevSQL = "'OSCCE%'"

        ' A device with no case above, such as CDR, keeps whatever DevSQL the caller passed in
        ' before it is wrapped. The pattern 'OSCC%' also matches device values that begin with
        ' OSCCE.
        DevSQL = FormSQL(" %tDevice like %v", DevSQL)

        Return dbTable.Files.ToString
    End Function

    ''' <summary>
    ''' Builds MasterDir, then the day folder, then the device's subfolder, e.g. PH gives
    ''' "&lt;MasterDir&gt;\yyyy_MM_dd\Phone"; OSV uses the day folder alone.
    ''' </summary>
    Public Function GetBatchFileDirforDevice(ByVal MasterDir As String, ByVal Sitename As String, ByVal DevType As DevType, ByVal D As Date) As String
        Dim Dir As String = ""
        Dim Sub_Dir As String = ""
        Dim Dir1 As String

        If DevType = DevType.OSV Then Sub_Dir = ""
        If DevType = DevType.RG Then Sub_Dir = "RG"
        If DevType = DevType.OSS Then Sub_Dir = "OSS"
        If DevType = DevType.OSB Then Sub_Dir = "OpenBranch"
        If DevType = DevType.CDR Then Sub_Dir = "CDR"
        If DevType = DevType.PH Then Sub_Dir = "Phone"
        If DevType = DevType.HMS Then Sub_Dir = "HMS"
        If DevType = DevType.OSUC Then Sub_Dir = "OSUC"
        If DevType = DevType.XPR Then Sub_Dir = "XPR"
        If DevType = DevType.OSCC Then Sub_Dir = "OSCC"
        If DevType = DevType.OSCCE Then Sub_Dir = "OSCCE"

        ' Only a real date builds a path; with the 1980 sentinel Dir stays empty.
        If D <> #1/1/1980# Then
            Dir = MasterDir & DirSep & Format(D, "yyyy_MM_dd")
            If Not Sub_Dir.Equals("") Then Dir = Dir & DirSep & Sub_Dir
        End If

        'Generate Master DB directory
        Dir1 = GetLocalDrive(Dir)

        ' OSS folders are created on demand; for any other device a missing folder returns "" so
        ' the caller can skip it.
        If Not IO.Directory.Exists(Dir1) Then
            If DevType = DevType.OSS Then
                IO.Directory.CreateDirectory(Dir1)
            Else
                Log("Info -- No Directory present at dir=" & Dir1 & " Continuing.")
                Return ""
            End If
        End If

        Return Dir
    End Function


    ''' <summary>
    ''' Appends num plus a comma to a comma list unless num already occurs in it. Nothing starts the
    ''' list as "num,". The test is a case-insensitive substring search, so with s = "12," adding
    ''' "1" leaves s unchanged.
    ''' </summary>
    Public Function AddFileNum(ByVal s As String, ByVal num As String) As String

        If s Is Nothing Then
            s = num & ","
        Else
            If InStr(s, num, CompareMethod.Text) <= 0 Then
                s = s & (num & ",")
            End If
        End If

        Return s
    End Function

    ''' <summary>
    ''' Returns "|"-separated wildcard patterns for the device's data files; a device with no case,
    ''' such as WebC, gets "*.*".
    ''' </summary>
    Public Function GetFileExtentions(ByVal deviceType As DevType) As String
        Dim Ext As String = "*.*"

        Select Case deviceType
            Case Global.TMFileAgentService.DevType.OSV
                Ext = "hipath*|oprtt*|*.raw*"
            Case Global.TMFileAgentService.DevType.OSB : Ext = "ob_*|osb_*"
            Case Global.TMFileAgentService.DevType.OSS : Ext = "oss_*"
            Case Global.TMFileAgentService.DevType.PH : Ext = "ph_*"
            Case Global.TMFileAgentService.DevType.RG : Ext = "rg_*"
            Case Global.TMFileAgentService.DevType.CDR : Ext = "*.bf"

            ' These four device types share the same log-file pattern, so their directories cannot
            ' be told apart by name here.
            Case Global.TMFileAgentService.DevType.OSUC, Global.TMFileAgentService.DevType.HMS, Global.TMFileAgentService.DevType.XPR, Global.TMFileAgentService.DevType.OSCC : Ext = "*.log*"
            Case Global.TMFileAgentService.DevType.OSCCE : Ext = "*.sil*"

        End Select

        Return Ext
    End Function

    Friend Class clsTableDef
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

    Public Delegate Sub UpdateDataTable(ByVal dt As DataTable)


End Module
