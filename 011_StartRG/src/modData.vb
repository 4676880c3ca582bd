''' <summary>
''' Holds the shared path settings that FormMain reads, with defaults taken from environment
''' variables. configBaseDir, configDir and schemaFile are built once from the starting systemDrive,
''' so InitializeVariables rebuilds configDir and schemaFile when it changes the paths.
''' </summary>
Module modData

    Public isAMD64 As Boolean = False
    Public systemRoot As String = Environment.GetEnvironmentVariable("systemroot")
    Public systemDrive As String = Environment.GetEnvironmentVariable("systemdrive")
    Public progFilesDir As String = Environment.GetEnvironmentVariable("programfiles")

    Public FENNOTIXInstallDir As String = ""

    Public configBaseDir As String = systemDrive & "\LANTEBEX"
    Public configDir As String = configBaseDir & "\Config"
    Public schemaFile As String = configDir & "\schemas.conf"

    Public RGInstallDir As String = Nothing
    Public ConfiguredRG As List(Of String) = Nothing

End Module
