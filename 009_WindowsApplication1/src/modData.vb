''' <summary>
''' The uninstaller's system state: Modgeneral.InitializeVariables fills it from the environment,
''' the registry and FENNOTIX.ini, and the removal steps read it.
''' </summary>
Module modData
    Public SystemDrive As String = Environment.GetEnvironmentVariable("systemdrive")
    Public progFilesDir As String = Environment.GetEnvironmentVariable("programfiles")
    Public FENNOTIXInstallDrive As String = SystemDrive
    Public FENNOTIXInstallDir As String = FENNOTIXInstallDrive & "\FENNOTIX"
    Public FENNOTIXConfigDir As String = FENNOTIXInstallDrive & "\LANTEBEX"
    Public RapidstatDir As String = ""

    Public TraceDirectory As String = ""
    Public BackupDirectory As String = ""

    Public ApacheInstallDir As String
    Public ApacheUninstallString As String
    Public PHPInstallDir As String
    Public PHPUninstallString As String
    Public SFTPBinDir As String
    Public SFTPUninstallString As String
    Public BzipBinDir As String
    Public BzipUninstallString As String
    Public IxlariaPath As String
    Public PeldaRioPath As String
    Public FadePath As String
    Public FADEUninstallString As String
    Public RGPath As String
    Public PhonePath As String
    Public RTTPath As String
    Public RTTUninstallString As String
    Public FENNOTIXUninstallString As String

    ''' <summary>The ImDisk service's DisplayName and DeleteFlag; Nothing when absent.</summary>
    Public ImDiskReg As String
    Public ImDiskDeleteReg As String
    Public removeImDiskSW As Boolean = False

    Public IsAMD64 As Boolean = False
    Public IsSecurityRulesSupported As Boolean = False
End Module
