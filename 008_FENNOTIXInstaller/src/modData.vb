' Holds the installer's shared state as public module members, which any code in the project can
' read or change. The enums name the setup settings, install and progress states, error codes and
' yes/no choices. The fields hold defaults for paths, database settings, RAM drive sizing and
' usage thresholds, plus the log writer and the selected tree node. Paths are built from
' environment variables once, at load, so changing a base field later does not rebuild the fields
' that were derived from it.
Imports System.Math
Imports System.Xml
Imports Microsoft.VisualBasic.DateAndTime
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Permissions
Imports Microsoft.Win32

Module modData
    Public Enum validNodes
        fennotix_setup
        installdrive
        tracedrive
        ramdrive
        ramdriveoverride
        ramsize
        dbpath
        dbpartition
        daysinrear
        remotewebaccessenabled
    End Enum

    Public Enum InstallStatus
        Installed
        Removed
        Unknown
    End Enum

    Public Enum ErrorCodes
        Success
        Failed
        Failed_ThirdParty_SW
        Failed_Application_SW
        Config_Error
        Aborted
    End Enum

    Public Enum ProgressStatus
        Ready_To_Install
        Ready_To_Run
        Installing
        Running
        Complete
        Aborted
        Errored
    End Enum

    Public Enum YesNo
        Yes
        No
    End Enum
    Public Enum RemoteWebAccess
        Yes
        No
        System
    End Enum
    Public Const YesString As String = "Yes"
    Public Const NoString As String = "No"

    Public Const ListenPort As String = "28080"

    ''' <summary>
    ''' The requested setting starts at System while the current setting starts at No, so the two
    ''' differ until one of them is assigned.
    ''' </summary>
    Public RemoteWebAccessEnabled As RemoteWebAccess = RemoteWebAccess.System
    Public CurrentRemoteWebAccessEnabled As RemoteWebAccess = RemoteWebAccess.No

    ''' <summary>
    ''' GetEnvironmentVariable returns Nothing for an unset variable, and the &amp; concatenations
    ''' below treat Nothing as an empty string rather than failing.
    ''' </summary>
    Public SystemDrive As String = Environment.GetEnvironmentVariable("systemdrive")
    Public progFilesDir As String = Environment.GetEnvironmentVariable("programfiles")
    Public ComputerName As String = Environment.GetEnvironmentVariable("computername")
    ''' <summary>
    ''' Module fields initialise once, in declaration order, so every path built from this drive
    ''' keeps its value even if the drive is changed later. Moving a path above the field it uses
    ''' would build it from an empty value, giving "\FENNOTIX".
    ''' </summary>
    Public FENNOTIXInstallDrive As String = SystemDrive
    Public FENNOTIXInstallDir As String = FENNOTIXInstallDrive & "\FENNOTIX"
    Public FENNOTIXConfigDir As String = FENNOTIXInstallDrive & "\LANTEBEX"
    Public ApacheVersion As String = ""
    Public ApacheDir As String = ""

    Public TraceDrive As String = ""
    Public TraceDirectoryEditable As Boolean = False
    Public TraceDirectory As String = ""
    Public BackupDirectory As String = ""

    ''' <summary>
    ''' Declared without an instance, so it stays Nothing until it is assigned.
    ''' </summary>
    Public sr As StreamWriter
    Public logFile As String = ""
    Public mySelectedNodeValue As String = ""
    Public mySelectedNode As TreeNode

    Public IsAMD64 As Boolean = False
    Public IsUpgrade As Boolean = False
    Public IsSilent As Boolean = False
    Public IsSecurityRulesSupported As Boolean = False

    Public SystemMemory As Integer


    ''' <summary>
    ''' Copies the config directory value at load, for example "C:\LANTEBEX" when systemdrive is
    ''' "C:".
    ''' </summary>
    Public DBConfigPath As String = FENNOTIXConfigDir
    Public DaysInRear As Integer = 7
    Public DBPartition As String = "weekly"

    Public ComputerInfo As Microsoft.VisualBasic.Devices.ComputerInfo = New Microsoft.VisualBasic.Devices.ComputerInfo()
    ''' <summary>
    ''' Resolved from the working directory at load rather than the executable's folder, so a later
    ''' directory change does not move it.
    ''' </summary>
    Public installXMLFile As String = Directory.GetCurrentDirectory & "\install.xml"
    Public optionsINIFile As String = FENNOTIXInstallDir & "\Options.ini"


    Public TMConfigFile As String = FENNOTIXConfigDir & "\Config\FENNOTIX.ini"
    Public SchemaFile As String = FENNOTIXConfigDir & "\Config\schemas.conf"

    Public ImdiskNewVersionFile As String = FENNOTIXInstallDir & "\ImDisk\version"

    Public RAMDriveSupport As Boolean = False
    Public RAMDriveSupportRequirement As Boolean = False
    Public RAMDriveManualOverride As Boolean = False
    Public RAMDriveLetter As String = ""

    Public RemoveRAMDisk As Boolean = False

    ''' <summary>
    ''' The working requirement fields start as copies of the defaults (32 and 16) but are separate
    ''' fields, so changing them leaves the defaults intact.
    ''' </summary>
    Public RAMDriveDefaultMEMRequirement As Integer = 32
    Public RAMDriveMEMRequirement As Integer = RAMDriveDefaultMEMRequirement
    Public RAMDefaultDiskSize As Integer = 16
    Public RAMDefaultDiskRequirement As Integer = RAMDefaultDiskSize


    Public AvailableMemory As Integer
    Public RAMDiskSize As Integer = 0
    Public ExistingRAMDiskSize As Integer = 0
    Public ExistingRAMDriveSupport As Boolean = 0
    Public RAMDriveRegEntry As String = ""
    Public RAMDriveSvcRemoveRegEntry As String = ""



    Public MaxRAMDriveSystems As Integer = 1

    ''' <summary>
    ''' The thresholds are fractions of the drive. With a size of 16, usage passes 0.85 above 13.6
    ''' and overload passes 0.95 above 15.2.
    ''' </summary>
    Public DefaultRAMDriveUsageThreshold As Double = 0.85
    Public RAMDriveUsageThreshold As Double = DefaultRAMDriveUsageThreshold
    Public DefaultRAMDriveOverloadThreshold As Double = 0.95
    Public RAMDriveOverloadThreshold As Double = DefaultRAMDriveOverloadThreshold

End Module
