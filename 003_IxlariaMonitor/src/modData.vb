Option Compare Text

Imports System.Management
Imports System.Environment
Imports System.IO

Public Module modData
#Region "Enums & Types, Consts"

    ''' <summary>
    ''' This enumeration identifies different types of partition
    ''' </summary>
    ''' <remarks>
    ''' SingleDB             - Single database with No Device Info.
    ''' ByDeviceNoDate       - Device based database with table containing dated data. This provides summarized view of data.
    ''' ByDayByDevice        - Device and Date based database.
    ''' ByWeekByDevice       - Week based database by Device.
    ''' ByDateNODevice       - Date based database with no Device info.
    ''' </remarks>
    Public Enum DBPartition As Integer
        ''' <summary>
        ''' Values are explicit, so reordering members does not change them.
        ''' </summary>
        SingleDB = 0
        ByDeviceNoDate = 1
        ByDayByDevice = 2
        ByWeekByDevice = 3
        ByDateNODevice = 4
    End Enum

    ''' <summary>
    ''' List of different systems which have a DB back end for reporting purposes.
    ''' </summary>
    Public Enum DeviceType As Integer
        ''' <summary>
        ''' Values are implicit (H8K = 0 through XPR = 8), so inserting a member shifts every later
        ''' value.
        ''' </summary>
        H8K
        OSV
        RG
        PH
        OSB
        OSS
        OSUC
        HMS
        XPR
    End Enum

    ''' <summary>
    ''' List of Possible States for a given Site
    ''' </summary>
    Public Enum SiteState As Integer
        ''' <summary>
        ''' Values are implicit in declaration order; add new states only at the end.
        ''' </summary>
        Active 'being monitored and reported
        Inactive 'being monitored but not reported
        Remove 'marked for removal
        Delete 'deleted from the system
        Suspended 'suspended from being monitored
        Unknown 'all other possible states
    End Enum

#End Region

#Region "Constants"


    Public Const schemaFile = "schemas.conf" 'contains list of schemas based on device types
    Public Const configFile = "config.ini" 'contains db connection strings
    Public Const contextFile = "ixlaria_context.conf" 'contains enabled contexts for the IXLARIA systems for monitoring purposes

    ''' <summary>
    ''' Entries are comma-separated DeviceType member names.
    ''' </summary>
    Public Const defaultIXLARIAContext As String = "H8K,RG,PH,OSB,OSS" 'contains default context if ixlaria_context file is not found
    Public Const defaultUCContext As String = "OSUC,XPR,HMS" 'contains default context if unified_context file is not found
    ''' <summary>
    ''' Zero-padded fields make log file names sort in date order.
    ''' </summary>
    Public Const FileDateFormat As String = "yyyy_MM_dd" 'used in log file naming convention

#End Region

#Region "Variables"

    ''' <summary>
    ''' These values are read once, when the module is first used. If a variable is undefined the
    ''' result is Nothing, and any path built from it loses its drive prefix.
    ''' </summary>
    Public systemRoot As String = GetEnvironmentVariable("systemroot") 'windir
    Public systemDrive As String = GetEnvironmentVariable("systemdrive")
    Public progFilesDir As String = GetEnvironmentVariable("programfiles") 'ProgramFiles
    Public FENNOTIXInstallDir As String = ""
    ''' <summary>
    ''' Module fields initialize in textual order, so this must stay below systemDrive; otherwise
    ''' systemDrive is still Nothing and the path becomes "\LANTEBEX". configDir and RapidstatDir depend
    ''' on this line in the same way.
    ''' </summary>
    Public configBaseDir As String = systemDrive & "\LANTEBEX"
    Public configDir As String = configBaseDir & "\Config"
    Public PHPPath As String = "php" 'the path should be set to the name to indicate use of the environment variable in IxlariaMonitor.exe.config
    Public FADEInstallDir As String = systemDrive & "\Webdata"
    Public RapidstatDir As String = configBaseDir & "\Rapidstat"
    Public BackupDirectory As String = ""
    Public DATSourceLocation As String = ""
    Public restartIXLARIA As Boolean = True
    Public isOnStart As Boolean = False
    Public imDiskInstalled As Boolean = False
    Public RAMDriveSupport As Boolean = False
    Public RAMDriveCreated As Boolean = False
    Public RAMEnableRetryCount As Integer = 0
    Public RAMEnableMaxRetry As Integer = 3
    Public RAMDiskExists As Boolean = False
    Public RAMDriveID As String = ""
    Public RAMDiskSize As Integer = 16 '16GB
    Public DaysinRearLoadingFactor As Integer = 1 'rear-loading by a day to retrieve previous day's data as well.
    ''' <summary>
    ''' RAM drive limits are fractions of the drive size. For example, 0.85 of a 16 GB drive is 13.6
    ''' GB, and 0.95 is 15.2 GB.
    ''' </summary>
    Public DefaultRAMDriveUsageThreshold As Double = 0.85
    ''' <summary>
    ''' This takes the default at startup. It must stay below the default, or it would start at
    ''' zero.
    ''' </summary>
    Public RAMDriveUsageThreshold As Double = DefaultRAMDriveUsageThreshold
    Public DefaultRAMDriveOverloadThreshold As Double = 0.95
    Public RAMDriveOverloadThreshold As Double = DefaultRAMDriveOverloadThreshold
    ''' <summary>
    ''' Trace drive limits are percentages (80 and 90), unlike the fractional RAM drive limits, so
    ''' do not mix the two scales.
    ''' </summary>
    Public DefaultTraceDriveEmailThreshold As Double = 80
    Public TraceDriveEmailThreshold As Double = DefaultTraceDriveEmailThreshold
    Public DefaultTraceDriveUsageThreshold As Double = 90
    Public TraceDriveUsageThreshold As Double = DefaultTraceDriveUsageThreshold
    Public MultiCTXSupport As Boolean = False

    ''' <summary>
    ''' Holds List of All System Types for processing
    ''' </summary>
    Public AllSystems As String() = Nothing

    ''' <summary>
    ''' Identifies if the host operating system is AMD64 Architecture or not.
    ''' </summary>
    Public IsAMD64 As Boolean = False

    ''' <summary>
    ''' Holds legacy state true or false
    ''' </summary>
    Public isLegacy As Boolean = False

    ''' <summary>
    ''' Holds large memory system state - Large Page File Support requires large memory
    ''' </summary>
    Public isLargeMemory As Boolean = False

    ''' <summary>
    ''' Holds System Info
    ''' </summary>
    Public ComputerInfo As New Microsoft.VisualBasic.Devices.ComputerInfo

    ''' <summary>
    ''' Gets the Total Number of Processors installed on the system.
    ''' </summary>
    Public ProcessorCount As Integer = Environment.ProcessorCount

    ''' <summary>
    ''' Holds IXLARIA Context Table
    ''' </summary>
    Public IXLARIAContextTable As Hashtable = New System.Collections.Hashtable

    ''' <summary>
    ''' Holds Unified Context Table
    ''' </summary>
    Public UCContextTable As Hashtable = New Hashtable

    ''' <summary>
    ''' Holds list of systems actively being monitored
    ''' </summary>
    Public ActiveSystems As New ArrayList

    ''' <summary>
    ''' State to indicate the program is just starting up.
    ''' </summary>
    Public isStartUp As Boolean = True

    ''' <summary>
    ''' Indicates Null Date for application
    ''' </summary>
    Public Const NullDate As DateTime = #1/1/1980#

#End Region

End Module
