' Gathers machine state for an installer into shared modData fields, runs external setup programs,
' batch files and the imdisk tool, and edits an install.xml tree shown in the main form.
' InitializeVariables runs first. It reads registry settings, Options.ini through loadOptions and
' FENNOTIX.ini, and decides RAM drive support and sizes. Later steps such as AddNode,
' CheckAllChildNodes, getRAMSize and CreateVirtualDisk read and overwrite those same fields, so
' their results depend on that order. Progress goes through log into FormMain.ListBox1, and
' log2file copies that list to the log file; many helpers catch their own exceptions and report
' failure as False or an empty string.
Imports System.IO
Imports System.Xml
Imports System.DirectoryServices
Imports System.Text.RegularExpressions

Module modGeneral
    ''' <summary>
    ''' Fallback version used when neither uninstall entry yields a DisplayVersion; it then becomes
    ''' part of the Apache registry key path read for ServerRoot.
    ''' </summary>
    Private CurrentApacheVersion As String = "2.4.66"

    ''' <summary>
    ''' Returns the registry string for key and value name, or d when it cannot be read. GetValue is
    ''' given Nothing as its default, so a missing key or value name yields Nothing, ToString on it
    ''' throws, and the empty catch leaves retStr at d. A stored value of another type comes back as
    ''' its ToString text.
    ''' </summary>
    Public Function getRegistryValue(ByVal key As String, ByVal value As String, ByVal d As String) As String
        Dim retStr As String = d
        Try
            retStr = My.Computer.Registry.GetValue(key, value, Nothing).ToString
        Catch ex As Exception

        End Try
        Return retStr
    End Function

    ''' <summary>
    ''' Stores value as a string through My.Computer.Registry.SetValue, which creates the key when
    ''' it is absent; any exception, such as a denied write under HKEY_LOCAL_MACHINE, is reported
    ''' only as False.
    ''' </summary>
    Public Function setRegistryValue(ByVal key As String, ByVal valueName As String, ByVal value As String) As Boolean
        Dim retStatus As Boolean = True
        Try
            My.Computer.Registry.SetValue(key, valueName, value)
        Catch ex As Exception
            retStatus = False
        End Try
        Return retStatus
    End Function

    ''' <summary>
    ''' Returns the first letter from D through Y that no existing drive uses, or "" when all are
    ''' taken. Example: with drives C, D and E present, the list starts at F, so "F" is returned. Z
    ''' never enters the list because the loop stops at endVal - 1.
    ''' </summary>
    Public Function getNextDriveLetter() As String
        Dim pl As New List(Of String)

        Dim RAMDriveSymbol As Char
        ' Convert.ToInt16 on a Char gives its character code, so the loop runs over the codes from
        ' D up to the one before Z.
        Dim startVal As Integer = Convert.ToInt16("D"c)
        Dim endVal As Integer = Convert.ToInt16("Z"c)
        Dim allDrives As DriveInfo()
        For i As Integer = startVal To endVal - 1
            RAMDriveSymbol = ChrW(i)
            pl.Add(RAMDriveSymbol.ToString)
        Next
        allDrives = DriveInfo.GetDrives()

        For Each d As DriveInfo In allDrives
            ' Drive names look like "C:\", so the uppercased first character is the letter to
            ' strike; Remove on a letter that is not in the list, such as A, B, C or Z, does
            ' nothing.
            pl.Remove(d.Name.Substring(0, 1).ToUpper)
        Next
        If pl.Count > 0 Then
            Return pl.Item(0)
        Else
            Return ""
        End If
    End Function

    Public Function checkRAMDriveOptions() As Boolean
        Dim retstat As Boolean = False

        Dim localRAMDriveOverride As Boolean = modData.RAMDriveManualOverride
        Return retstat
    End Function

    ''' <summary>
    ''' Fills modData with paths, memory figures and RAM drive settings, then seeds the progress
    ''' grid. The order matters: the ImDisk DeleteFlag is read before loadOptions, which consults
    ''' it; memory totals are set before the RAM requirement checks; and FENNOTIX.ini is read after
    ''' Options.ini, so entries describing an existing RAM drive can turn RAMDriveSupport back on.
    ''' </summary>
    Public Sub InitializeVariables()
        Dim installDrive As String = Nothing
        log("Gathering system information...")
        ' IsAMD64 decides below whether the FENNOTIX, Apache and uninstall settings are read from
        ' the Wow6432Node registry view.
        If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64" Then
            modData.progFilesDir = Environment.GetEnvironmentVariable("programfiles(x86)")
            modData.IsAMD64 = True
        End If
        ' Only version 6.1 sets IsSecurityRulesSupported; every other version, including majors
        ' above 6, leaves it at its prior value.
        Select Case Environment.OSVersion.Version.Major
            Case 3
            Case 4
                ' windows NT4
            Case 5
                'Windows 2000, Windows XP, and Windows Server 2003
            Case 6
                Select Case Environment.OSVersion.Version.Minor
                    Case 0
                        ' Vista Or Windows Server 2008 operating systems
                    Case 1
                        ' Windows 7 Or Windows Server 2008 R2 operating systems
                        modData.IsSecurityRulesSupported = True
                End Select
        End Select

        If modData.IsAMD64 Then
            installDrive = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "InstallDrive", Nothing)
            modData.FENNOTIXConfigDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "ConfigPath", Nothing)
            modData.FENNOTIXInstallDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "InstallPath", Nothing)
            modData.RAMDriveRegEntry = getRegistryValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\ImDisk", "DisplayName", Nothing)
            modData.RAMDriveSvcRemoveRegEntry = getRegistryValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\ImDisk", "DeleteFlag", Nothing)
            ' GetValue returns an Object, and a missing uninstall entry gives Nothing, so the
            ' second entry is tried next and CurrentApacheVersion last.
            modData.ApacheVersion = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{85262A06-2D8C-4BC1-B6ED-5A705D09CFFC}", "DisplayVersion", Nothing)
            If modData.ApacheVersion = Nothing Then
                modData.ApacheVersion = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{DBD38FF7-0D91-4BCB-9EC8-628551B2DF1E}_is1", "DisplayVersion", Nothing)
            End If
            If modData.ApacheVersion = Nothing Then
                modData.ApacheVersion = CurrentApacheVersion
            End If
            ' ServerRoot is looked up under the version found above; if that key is absent,
            ' ApacheDir stays Nothing and the httpd.conf check below finds no file.
            modData.ApacheDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Apache Software Foundation\Apache\" & modData.ApacheVersion, "ServerRoot", Nothing)
        Else
            installDrive = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallDrive", Nothing)
            modData.FENNOTIXConfigDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "ConfigPath", Nothing)
            modData.FENNOTIXInstallDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallPath", Nothing)
            modData.RAMDriveRegEntry = getRegistryValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\ImDisk", "DisplayName", Nothing)
            modData.RAMDriveSvcRemoveRegEntry = getRegistryValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\ImDisk", "DeleteFlag", Nothing)
            modData.ApacheVersion = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{85262A06-2D8C-4BC1-B6ED-5A705D09CFFC}", "DisplayVersion", Nothing)
            If modData.ApacheVersion = Nothing Then
                modData.ApacheVersion = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{DBD38FF7-0D91-4BCB-9EC8-628551B2DF1E}_is1", "DisplayVersion", Nothing)
            End If
            If modData.ApacheVersion = Nothing Then
                modData.ApacheVersion = CurrentApacheVersion
            End If
            modData.ApacheDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Apache Software Foundation\Apache\" & modData.ApacheVersion, "ServerRoot", Nothing)
        End If
        ' In VB string comparison Nothing and "" compare equal, so an empty InstallDrive value
        ' also falls back to modData.SystemDrive.
        If installDrive = Nothing Then
            installDrive = modData.SystemDrive
        End If
        modData.FENNOTIXInstallDrive = installDrive
        ' Both folders are rebuilt from the install drive, replacing the registry values read
        ' above; drive D: gives D:\Program Files and D:\LANTEBEX.
        modData.progFilesDir = modData.FENNOTIXInstallDrive & "\Program Files"
        modData.FENNOTIXConfigDir = modData.FENNOTIXInstallDrive & "\LANTEBEX"
        ' All three config file paths hang off the rebuilt config folder, e.g.
        ' D:\LANTEBEX\Config\FENNOTIX.ini for install drive D:.
        modData.TMConfigFile = modData.FENNOTIXConfigDir & "\Config\FENNOTIX.ini"
        modData.SchemaFile = modData.FENNOTIXConfigDir & "\Config\Schemas.conf"
        modData.installXMLFile = modData.FENNOTIXConfigDir & "\Config\install.xml"
        ' The install.xml under the config folder wins; otherwise the copy in FENNOTIXInstallDir
        ' is used, whether or not it exists.
        If Not File.Exists(modData.installXMLFile) Then
            modData.installXMLFile = modData.FENNOTIXInstallDir & "\install.xml"
        End If
        ' The file name carries a timestamp to the second, so each run writes its own log file
        ' under FENNOTIXInstallDir\Log.
        modData.logFile = modData.FENNOTIXInstallDir & "\Log\InstallLog_" & Format(Now, "yyyyMMddHHmmss") & ".log"
        Dim mem As Double
        Try
            ' Dividing bytes by 1073741824 (2^30) gives GB. Total memory is rounded by CInt while
            ' available memory is floored: 15.6 GB total becomes 16 and 7.9 GB free becomes 7. If
            ' reading memory throws, the fields not yet assigned keep their prior values.
            mem = modData.ComputerInfo.TotalPhysicalMemory / 1073741824
            log("System Memory: " & mem.ToString("N2") & "GB")
            modData.SystemMemory = CInt(modData.ComputerInfo.TotalPhysicalMemory / 1073741824)
            modData.AvailableMemory = Convert.ToInt32(Decimal.Floor(CDec(modData.ComputerInfo.AvailablePhysicalMemory / 1073741824)))
            log("Avaliable Memory: " & modData.AvailableMemory.ToString & "GB")
        Catch ex As Exception

        End Try

        ' Any DeleteFlag value on the ImDisk service is treated as a pending reboot; the notice is
        ' shown only in interactive runs but always logged. loadOptions and AddNode also refuse to
        ' enable RAM drive support while this value is set.
        If modData.RAMDriveSvcRemoveRegEntry <> Nothing Then
            If Not modData.IsSilent Then
                MsgBox("A server reboot is pending after FENNOTIX was last uninstalled and upgraded." & vbCrLf & vbCrLf & _
                       "RAM Disk feature cannot be enabled until the server is rebooted." & vbCrLf & _
                       "Please reboot the FENNOTIX server if you would like to enable RAM Disk feature.", MsgBoxStyle.Information)
            End If
            log("A server reboot is pending after FENNOTIX was last uninstalled and upgraded.")
            log("- RAM Disk feature cannot be enabled until the server is rebooted.")
            log("- Please reboot the FENNOTIX server if you would like to enable RAM Disk feature.")
        End If
        ' Same lookup order as install.xml: Config\Options.ini under the config folder first, then
        ' the copy in FENNOTIXInstallDir.
        If File.Exists(modData.FENNOTIXConfigDir & "\Config\Options.ini") Then
            modData.optionsINIFile = modData.FENNOTIXConfigDir & "\Config\Options.ini"
        Else
            modData.optionsINIFile = modData.FENNOTIXInstallDir & "\Options.ini"
        End If
        loadOptions(modData.optionsINIFile)
        ' loadOptions leaves the disk size in RAMDefaultDiskRequirement; copying it here also
        ' covers a missing Options.ini, where loadOptions sets nothing.
        modData.RAMDefaultDiskSize = modData.RAMDefaultDiskRequirement
        ' A memory requirement smaller than the disk itself cannot be met sensibly, e.g. 2GB
        ' required for a 4GB disk, so the built-in default requirement replaces it.
        If modData.RAMDriveMEMRequirement < modData.RAMDefaultDiskSize Then
            log("RAMDriveMEMRequirement=" & modData.RAMDriveMEMRequirement & "GB is less than RAMDefaultDiskSize=" & modData.RAMDefaultDiskSize & "GB")
            log("Using default RAMDriveMEMRequirement=" & modData.RAMDriveDefaultMEMRequirement & "GB")
            modData.RAMDriveMEMRequirement = modData.RAMDriveDefaultMEMRequirement
        End If
        ' A 16GB requirement on a 12GB machine disables RAMDriveSupport here. The FENNOTIX.ini and
        ' ImDisk checks below can still set it back to True.
        If modData.RAMDriveMEMRequirement > modData.SystemMemory Then
            log("RAMDriveMEMRequirement=" & modData.RAMDriveMEMRequirement & "GB is greater than system memory=" & modData.SystemMemory & "GB")
            log("RAMDrive support disabled.")
            modData.RAMDriveSupport = False
        End If
        ' RAMDiskSize starts at the default and is overwritten only by a valid ramdisksize entry
        ' in FENNOTIX.ini below.
        modData.RAMDiskSize = modData.RAMDefaultDiskSize
        ' ServerRoot is joined to conf\httpd.conf with no separator, so it must end with a
        ' backslash for the file to be found. Any line starting with Listen, whitespace and 28080
        ' marks remote web access as currently enabled; nothing here sets it back to No.
        If File.Exists(modData.ApacheDir & "conf\httpd.conf") Then
            Dim httpdconf() As String = File.ReadAllLines(modData.ApacheDir & "conf\httpd.conf")
            For Each l In httpdconf
                If Regex.IsMatch(l, "^Listen\s+28080") Then
                    modData.CurrentRemoteWebAccessEnabled = modData.RemoteWebAccess.Yes
                End If
            Next
        End If
        If File.Exists(modData.TMConfigFile) Then

            log("Checking current system settings...")
            ' FENNOTIX.ini describes the installation already on the machine, so matching keys
            ' below override the defaults chosen above.
            Dim c() As String = File.ReadAllLines(modData.TMConfigFile)
            Dim p() As String
            For Each t As String In c
                ' Only lines with exactly one "=" are used; a value that itself contains "="
                ' splits into three parts and the line is ignored. Keys are matched
                ' case-insensitively after trimming.
                p = Split(t, "=")
                If p.Length = 2 Then

                    If p(0).Trim.ToLower = "tracedatasharepath" Then
                        modData.TraceDirectory = p(1).Trim
                        ' Example: E:\Tracedata gives TraceDrive E: and BackupDirectory E:\TM. A
                        ' value without a colon yields the whole value followed by a colon.
                        modData.TraceDrive = Split(modData.TraceDirectory, ":")(0) & ":"
                        modData.BackupDirectory = Split(modData.TraceDirectory, ":")(0).ToUpper & ":\TM"
                    End If
                    If p(0).Trim.ToLower = "ramdrivesupport" Then
                        ' Only yes, true or 1 in any case sets the flags; any other value leaves
                        ' RAMDriveSupport as decided so far, and the log line reports that current
                        ' value.
                        If Regex.IsMatch(p(1).Trim, "^(yes|true|1)$", RegexOptions.IgnoreCase) Then
                            modData.ExistingRAMDriveSupport = True
                            modData.RAMDriveSupport = True
                        End If
                        log("Detected RAM drive support option=" & modData.RAMDriveSupport & ".")
                    End If
                    If p(0).Trim.ToLower = "MaxRAMDriveSystems".ToLower Then
                        Try
                            ' A non-numeric value makes CInt throw and falls back to 1.
                            modData.MaxRAMDriveSystems = CInt(p(1).Trim)
                        Catch ex As Exception
                            modData.MaxRAMDriveSystems = 1
                        End Try
                        log("Max RAM drive systems allowed=" & modData.MaxRAMDriveSystems & ".")
                    End If
                    If p(0).Trim.ToLower = "RAMDriveUsageThreshold".ToLower Then
                        Try
                            modData.RAMDriveUsageThreshold = CDbl(p(1).Trim)
                            ' The accepted range is above 0 and at most 1: 0.8 is kept, while 1.5,
                            ' 0, a negative value or unparsable text fall back to the default.
                            If modData.RAMDriveUsageThreshold > 1 Or modData.RAMDriveUsageThreshold <= 0 Then
                                log("Info: RAMDriveUsageThreshold is too big. Defaulting to " & modData.DefaultRAMDriveUsageThreshold)
                                modData.RAMDriveUsageThreshold = modData.DefaultRAMDriveUsageThreshold
                            End If
                        Catch ex As Exception
                            modData.RAMDriveUsageThreshold = modData.DefaultRAMDriveUsageThreshold
                        End Try
                    End If
                    If p(0).Trim.ToLower = "RAMDriveOverloadThreshold".ToLower Then
                        Try
                            ' Same rule as RAMDriveUsageThreshold: values above 0 and up to 1 are
                            ' kept, anything else becomes the default.
                            modData.RAMDriveOverloadThreshold = CDbl(p(1).Trim)
                            If modData.RAMDriveOverloadThreshold > 1 Or modData.RAMDriveOverloadThreshold <= 0 Then
                                log("Info: RAMDriveThreshold is too big. Defaulting to " & modData.DefaultRAMDriveOverloadThreshold)
                                modData.RAMDriveOverloadThreshold = modData.DefaultRAMDriveOverloadThreshold
                            End If
                        Catch ex As Exception
                            modData.RAMDriveOverloadThreshold = modData.DefaultRAMDriveOverloadThreshold
                        End Try
                    End If
                    If p(0).Trim.ToLower = "ramlogicaldiskid" Then
                        Dim imdisk As String = p(1).Trim
                        If imdisk <> "" Then
                            log("Detected RAM virtual disk drive=" & imdisk & ".")
                            ' The lazy ?? means the optional colon is never consumed and there is
                            ' no end anchor, so the match is just the first letter: "r:" and "R:\"
                            ' both yield R.
                            Dim m As Match = Regex.Match(imdisk, "^([a-zA-Z])(:)??")
                            If m.Success Then
                                imdisk = m.Groups(0).Value.ToUpper
                                modData.RAMDriveLetter = imdisk
                                ' The letter is kept even when no such drive exists, so a later
                                ' step can recreate the RAM drive under the same letter.
                                If Not Directory.Exists(imdisk & ":\") Then
                                    log("RAM logical drive=" & imdisk & " does not exist!")
                                    log("Next logical drive letter=" & modData.RAMDriveLetter & " if used.")
                                End If
                            End If
                        End If
                    End If
                    If p(0).Trim.ToLower = "ramdisksize" Then
                        ' Accepts digits with an optional G or GB suffix and nothing else: "8",
                        ' "8G" and "8GB" give 8, while "8 GB" or "8MB" fail and leave RAMDiskSize
                        ' at the default. Zero or a number too large for Integer also falls back
                        ' to the default.
                        Dim m As Match = Regex.Match(p(1).Trim, "^(\d+)(G|GB)??$")
                        If m.Success Then
                            If m.Groups.Count > 0 Then
                                Try
                                    modData.RAMDiskSize = CInt(m.Groups(1).Value)
                                    If modData.RAMDiskSize <= 0 Then
                                        modData.RAMDiskSize = modData.RAMDefaultDiskSize
                                    End If
                                Catch ex As Exception
                                    modData.RAMDiskSize = modData.RAMDefaultDiskSize
                                End Try
                                modData.ExistingRAMDiskSize = modData.RAMDiskSize
                                log("Detected RAM virtual disk drive size=" & modData.ExistingRAMDiskSize & "GB.")
                            End If
                        End If
                    End If

                End If
            Next
        End If
        ' Without a letter from FENNOTIX.ini, a mounted ImDisk volume carrying the FENNOTIX.INFO
        ' marker counts as an existing RAM drive and turns support on.
        If modData.RAMDriveLetter = "" Then
            modData.RAMDriveLetter = getImDiskVolume(False)
            If modData.RAMDriveLetter <> "" Then
                modData.ExistingRAMDriveSupport = True
                modData.RAMDriveSupport = True

            End If
        End If
        If modData.TraceDrive = "" Then
            ' The names vm and tracemanager force D: and lock the field without setting
            ' TraceDirectory; any other machine looks for a share named tracedata through
            ' getTracedataShared.
            If modData.ComputerName.ToLower = "vm" Or modData.ComputerName.ToLower = "tracemanager" Then
                modData.TraceDrive = "D:"
                modData.TraceDirectoryEditable = False
            Else
                modData.TraceDrive = getTracedataShared()
                If modData.TraceDrive <> "" Then
                    ' Example: a share on E: gives TraceDirectory E:\Tracedata and locks editing.
                    ' With no such share TraceDrive stays empty, the field stays editable, and
                    ' AddNode later derives the drive from install.xml.
                    modData.TraceDirectory = modData.TraceDrive & "\Tracedata"
                    modData.TraceDirectoryEditable = False
                Else
                    modData.TraceDirectoryEditable = True
                End If
            End If
        End If
        FormMain.DataGridView1.GridColor = Color.DarkGray
        ' Selection colours are set equal to the normal colours so selected cells do not look
        ' highlighted.
        FormMain.DataGridView1.DefaultCellStyle.SelectionBackColor = FormMain.DataGridView1.DefaultCellStyle.BackColor
        FormMain.DataGridView1.DefaultCellStyle.SelectionForeColor = FormMain.DataGridView1.DefaultCellStyle.ForeColor
        ' The status text is the enum member name with underscores turned into spaces, e.g.
        ' Ready_To_Install shows as "Ready To Install"; the three rows go in at indexes 0, 1 and 2
        ' in that order.
        FormMain.DataGridView1.Rows.Insert(0, "Install Third Party Software", CType(modData.ProgressStatus.Ready_To_Install, modData.ProgressStatus).ToString.Replace("_"c, " "c))
        FormMain.DataGridView1.Rows.Insert(1, "Install FENNOTIX Server Software", CType(modData.ProgressStatus.Ready_To_Install, modData.ProgressStatus).ToString.Replace("_"c, " "c))
        FormMain.DataGridView1.Rows.Insert(2, "Configure FENNOTIX Server", CType(modData.ProgressStatus.Ready_To_Run, modData.ProgressStatus).ToString.Replace("_"c, " "c))
        log("Done.")
    End Sub


    Public Function stopMySQLServices() As Boolean
        stopService("MySQL")
    End Function

    ''' <summary>
    ''' Returns the first field of the first Schemas.conf line whose fourth "|"-separated field
    ''' matches 1, true or yes; "" when the file is missing or no line qualifies. Example: "db1 | a
    ''' | b | yes" returns "db1". The pattern has no anchors, so a field such as "10" also counts.
    ''' </summary>
    Public Function chechSystemsInRAM() As String
        Dim rstr As String = ""
        If File.Exists(modData.SchemaFile) Then
            Dim lines() As String = File.ReadAllLines(modData.SchemaFile)
            Dim ramdefined() As String
            For Each l As String In lines
                ramdefined = Split(l, "|")
                If ramdefined.Length >= 4 Then
                    If Regex.IsMatch(ramdefined(3).Trim, "(1|true|yes)", RegexOptions.IgnoreCase) Then
                        Return ramdefined(0).Trim
                    End If
                End If
            Next
        End If
        Return rstr
    End Function

    ''' <summary>
    ''' Matches on DisplayName rather than the internal service name, ignoring case; every service
    ''' is scanned even after a match.
    ''' </summary>
    Public Function checkServiceExist(ByVal servicename As String) As Boolean
        Dim i As Integer
        Dim srvExist As Boolean = False
        For Each si As ServiceProcess.ServiceController In ServiceProcess.ServiceController.GetServices
            If si.DisplayName.ToLower = servicename.ToLower Then
                srvExist = True
            End If
        Next
        Return srvExist
    End Function

    ''' <summary>
    ''' The start is skipped when the service is already running. WaitForStatus gives up after 30
    ''' seconds if the service does not reach Running. Any error, such as an unknown service name or
    ''' that timeout, is swallowed.
    ''' </summary>
    Public Function startService(ByVal servicename As String) As Boolean
        Try
            log("Starting " & servicename & " Services...")
            Dim svc As New ServiceProcess.ServiceController(servicename)
            ' ServiceController caches Status, so Refresh reads the current state before the
            ' running check.
            svc.Refresh()
            If svc.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                svc.Start()
                svc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
            End If
            svc.Refresh()
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' The stop is skipped when the service is already Stopped or StopPending. WaitForStatus has no
    ''' timeout here, so the call blocks until the service reports Stopped; errors such as an
    ''' unknown service name are swallowed.
    ''' </summary>
    Public Function stopService(ByVal servicename As String) As Boolean
        Try
            log("Stopping " & servicename & " Services...")
            Dim svc As New ServiceProcess.ServiceController(servicename)
            svc.Refresh()
            If svc.Status <> ServiceProcess.ServiceControllerStatus.Stopped And _
               svc.Status <> ServiceProcess.ServiceControllerStatus.StopPending Then

                svc.Stop()
                svc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped)
            End If
            svc.Refresh()
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Stops four services by name in a fixed order; each stopService call blocks until its service
    ''' stops, and the extra 10 second wait pumps the UI afterwards. Always returns True, whatever
    ''' the individual stops met.
    ''' </summary>
    Public Function stopFENNOTIXServices() As Boolean
        log("Stopping FENNOTIX Services...")
        stopService("Apache2.4")
        stopService("TM File Agent")
        stopService("Ixlaria File Agent")
        stopService("Ixlaria Monitor")
        wait(10, "Waiting for services to stop...")
        Application.DoEvents()
        log("All FENNOTIX Services stopped.")
        Return True
    End Function

    ''' <summary>
    ''' Starts three services, Apache first, then pauses 10 seconds while pumping the UI. Always
    ''' returns True; startService swallows its own failures.
    ''' </summary>
    Public Function startFENNOTIXServices() As Boolean
        log("Starting FENNOTIX Services...")
        startService("Apache2.4")
        startService("Ixlaria Monitor")
        startService("Ixlaria File Agent")
        wait(10, "Syncronizing settings...")
        Application.DoEvents()
        log("All FENNOTIX Services started.")
        Return True
    End Function

    ''' <summary>
    ''' Polls for IXLARIA every 10 s. On the 30th pass (about 300 s) any still running are killed,
    ''' then one more check runs before the loop ends. Afterwards every process named plink or perl
    ''' on the machine is killed, whichever started it.
    ''' </summary>
    Public Sub stopFENNOTIXProcesses()
        Dim i As Integer = 0
        Dim pl() As Process
        Dim np As Process
        While i <= 30
            pl = System.Diagnostics.Process.GetProcessesByName("IXLARIA")
            If pl.Length <= 0 Then
                Exit While
            End If
            log("Waiting for IXLARIA process(es) to stop...")
            ' wait pumps the message loop, so the form stays responsive during each 10 second
            ' poll.
            wait(10)
            i += 1
            If i = 30 Then
                For Each np In pl
                    Try
                        log("Ixlaria process(es) still running. Stopping...")
                        np.Kill()
                    Catch ex As Exception
                        log("ERROR: Unable to stop Ixlaria process(es)")
                        log(ex.Message)
                    End Try
                Next
            End If
        End While
        pl = System.Diagnostics.Process.GetProcessesByName("plink")
        For Each np In pl
            Try
                log("Stopping " & np.ProcessName & "...")
                np.Kill()
            Catch ex As Exception
                log("ERROR: Unable to stop " & np.ProcessName)
                log(ex.Message)
            End Try
        Next
        pl = System.Diagnostics.Process.GetProcessesByName("perl")
        For Each np In pl
            Try
                log("Stopping " & np.ProcessName & "...")
                np.Kill()
            Catch ex As Exception
                log("ERROR: Unable to stop " & np.ProcessName)
                log(ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns False when the PHP InstallDir value is missing or any of the four files is absent
    ''' there. File names are appended straight to InstallDir, so the registry value must end in a
    ''' backslash for the checks to pass. The problem is only logged, not shown in a dialog.
    ''' </summary>
    Public Function verifyThirdPartyInstall() As Boolean
        Dim retstr As Boolean = True
        Dim PHPInstallDir As String = ""

        Dim dp As String = ""
        Dim mysqlConfigFile As String = ""
        log("Validating third party software...")
        If modData.IsAMD64 Then
            PHPInstallDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PHP", "InstallDir", Nothing)
        Else
            PHPInstallDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\PHP", "InstallDir", Nothing)
        End If
        If PHPInstallDir = Nothing Then
            retstr = False
        End If
        If Not File.Exists(PHPInstallDir & "php.exe") Or _
           Not File.Exists(PHPInstallDir & "php-cgi.exe") Or _
           Not File.Exists(PHPInstallDir & "php8apache2_4.dll") Or _
           Not File.Exists(PHPInstallDir & "php.ini") Then
            retstr = False
        End If
        If (retstr = False) Then
            log("")
            log("ERROR: There was a problem detected with PHP installation.")
            log("       PHP file(s^) were missing.")
            log("       Manual intervention required.")
            log("       Please uninstall PHP completely,")
            log("       removing !PHPInstallDir! directory, reboot,")
            log("       and run the installer again.")
            log("")
        End If
        Return retstr
    End Function
    ''' <summary>
    ''' Returns False when any line of the file contains message, which becomes "ERROR:" when empty.
    ''' Returns True when no line matches, when the file is missing (only a warning is logged) or
    ''' when reading fails. The parameter named file hides the File class, hence IO.File.
    ''' </summary>
    Public Function verifyLogFiles(ByVal file As String, ByVal message As String) As Boolean
        Dim retstr As Boolean = True
        If message.Length = 0 Then
            message = "ERROR:"
        End If
        If IO.File.Exists(file) Then
            Try
                For Each l In IO.File.ReadAllLines(file)
                    If l.Contains(message) Then
                        retstr = False
                    End If
                Next
            Catch ex As Exception

            End Try
        Else
            log("Warning: Unable to detect " & file & " for validating " & message)
        End If
        Return retstr
    End Function

    ''' <summary>
    ''' Runs SetupThirdParty.exe -s from FENNOTIXInstallDir and waits without a timeout. status
    ''' starts at 1, so a missing executable or a failed start counts as failure just like a nonzero
    ''' exit code, and both log and show a critical message box. Returns True only for exit code 0.
    ''' </summary>
    Public Function installThirdPartySW() As Boolean
        Dim mysqlinstallproc As New Process()
        Dim myProcessStartInfo As New ProcessStartInfo()
        Dim status As Integer = 1
        myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
        Try
            If File.Exists(modData.FENNOTIXInstallDir & "\SetupThirdParty.exe") Then
                log("Installing third party applications...")
                myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
                myProcessStartInfo.FileName = modData.FENNOTIXInstallDir & "\SetupThirdParty.exe"
                myProcessStartInfo.WorkingDirectory = modData.FENNOTIXInstallDir
                myProcessStartInfo.Arguments = "-s"
                mysqlinstallproc = Process.Start(myProcessStartInfo)
                mysqlinstallproc.WaitForExit(-1)
                status = mysqlinstallproc.ExitCode
            End If
        Catch ex As Exception

        End Try
        If status <> 0 Then
            log("Problem installing third party applications!")
            MsgBox("Problem installing third party applications!", MsgBoxStyle.Critical)
        Else
            log("Done.")
        End If
        Return status = 0
    End Function

    ''' <summary>
    ''' Same flow as installThirdPartySW with SetupApplications.exe: a missing file, a failed start
    ''' or a nonzero exit code all log, show a message box and return False.
    ''' </summary>
    Public Function installFENNOTIXApplications() As Boolean
        Dim osvtminstallproc As New Process()
        Dim myProcessStartInfo As New ProcessStartInfo()
        Dim status As Integer = 1
        myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
        Try
            If File.Exists(modData.FENNOTIXInstallDir & "\SetupApplications.exe") Then
                log("Installing FENNOTIX applications...")
                myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
                myProcessStartInfo.FileName = modData.FENNOTIXInstallDir & "\SetupApplications.exe"
                myProcessStartInfo.WorkingDirectory = modData.FENNOTIXInstallDir
                myProcessStartInfo.Arguments = "-s"
                osvtminstallproc = Process.Start(myProcessStartInfo)
                osvtminstallproc.WaitForExit(-1)
                status = osvtminstallproc.ExitCode
            End If
        Catch ex As Exception

        End Try
        If status <> 0 Then
            log("Problem installing FENNOTIX applications!")
            MsgBox("Problem installing FENNOTIX applications!", MsgBoxStyle.Critical)
        Else
            log("Done.")
        End If
        Return status = 0
    End Function

    ''' <summary>
    ''' Lists ImDisk units with "imdisk -l", then asks each unit for its mount point. Returns the
    ''' first drive letter holding FENNOTIX.INFO, or "" when imdisk is absent, nothing matches or any
    ''' step throws.
    ''' </summary>
    Public Function getImDiskVolume(Optional ByVal logging As Boolean = True) As String
        Dim rdisk As String = ""
        Dim imdiskproc As New Process()
        Dim myProcessStartInfo As New ProcessStartInfo()
        myProcessStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        Try
            Dim strArray() As String
            myProcessStartInfo.WindowStyle = ProcessWindowStyle.Hidden
            myProcessStartInfo.FileName = "imdisk.exe"
            myProcessStartInfo.Arguments = "-l"
            myProcessStartInfo.UseShellExecute = False
            myProcessStartInfo.RedirectStandardOutput = True

            imdiskproc = Process.Start(myProcessStartInfo)
            ' Standard output is read to the end before WaitForExit, so the child cannot stall on
            ' a full redirected output pipe.
            Dim output As String = imdiskproc.StandardOutput.ReadToEnd
            imdiskproc.WaitForExit()
            strArray = New String() {}
            strArray = Split(output, vbCrLf)
            Dim m2 As Match = Nothing
            Dim unit As String = ""

            For Each s In strArray
                ' Lines starting with \Device\ImDisk and digits name units; the digits are reused
                ' for a per-unit "-l -u" query with the same start info.
                m2 = Regex.Match(s.Trim, "^\\Device\\ImDisk(\d+)", RegexOptions.IgnoreCase)

                If m2.Success Then
                    unit = m2.Groups.Item(1).Value
                    Dim mount As String = ""
                    ' check mount status
                    myProcessStartInfo.FileName = "imdisk.exe"
                    myProcessStartInfo.Arguments = "-l -u " & unit
                    myProcessStartInfo.UseShellExecute = False
                    myProcessStartInfo.RedirectStandardOutput = True

                    imdiskproc = Process.Start(myProcessStartInfo)
                    Dim output2 As String = imdiskproc.StandardOutput.ReadToEnd
                    imdiskproc.WaitForExit()
                    Dim strArray2() As String = New String() {}
                    strArray2 = Split(output2, vbCrLf)

                    Dim m1 As Match = Nothing
                    For Each a In strArray2
                        ' Any trimmed line ending in a letter gives a candidate letter, and only a
                        ' letter whose root holds FENNOTIX.INFO is accepted, which filters
                        ' unrelated lines. Exit For leaves only the inner loop, so later units are
                        ' still queried and the last matching unit's letter is the one returned.
                        m1 = Regex.Match(a.Trim, "([A-Z])$", RegexOptions.IgnoreCase)
                        If m1.Success Then
                            mount = m1.Groups.Item(1).Value.ToUpper
                            If File.Exists(mount & ":\FENNOTIX.INFO") Then
                                If logging Then
                                    log("Info:  Found existing RAM disk, unit=" & unit & " mount=" & mount)
                                End If
                                rdisk = mount.ToUpper
                                Exit For
                            End If
                        End If
                    Next
                End If

            Next
        Catch ex As Exception

        End Try
        Return rdisk
    End Function

    ''' <summary>
    ''' Creates and formats an ImDisk RAM disk at DriveLetter, then drops the hidden FENNOTIX.INFO
    ''' marker that getImDiskVolume looks for. Returns True at once when the letter already has a
    ''' root folder, whatever kind of drive it is.
    ''' </summary>
    Public Function CreateVirtualDisk(ByVal DriveLetter As String, ByVal DriveSize As Integer) As Boolean
        Dim retstat As Boolean
        Dim imdiskProc As New Process()
        Dim myProcessStartInfo As New ProcessStartInfo()
        Dim infoFileName As String = DriveLetter & ":\FENNOTIX.INFO"
        Dim status As Integer = 1
        myProcessStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        If Directory.Exists(DriveLetter & ":\") Then
            log("RAM drive=" & DriveLetter & " already exist.")
            Return True
        End If

        Dim amem As Decimal
        ' Free memory is floored to whole GB and compared with modData.RAMDiskSize; DriveSize only
        ' goes into the log text and the imdisk arguments. Example: 7.6 GB free floors to 7, so a
        ' RAMDiskSize of 8 returns False.
        Dim free As Double = modData.ComputerInfo.AvailablePhysicalMemory
        amem = free / 1073741824
        If (Convert.ToInt32(Decimal.Floor(amem))) < modData.RAMDiskSize Then
            log("Available RAM=" & amem.ToString("N2") & "GB is less than size needed=" & DriveSize & "GB.")
            Return False
        End If

        Try

            log("Creating virtual disk drive=" & DriveLetter & " ...")

            myProcessStartInfo.FileName = "ImDisk.exe"
            myProcessStartInfo.WorkingDirectory = modData.FENNOTIXInstallDir
            ' With DriveLetter R and DriveSize 8 the arguments read -a -s 8G -m R: -p "/fs:ntfs /q
            ' /y", with the quoted part passed as one argument.
            myProcessStartInfo.Arguments = "-a -s " & DriveSize & "G -m " & DriveLetter & ": -p ""/fs:ntfs /q /y"""
            imdiskProc = Process.Start(myProcessStartInfo)
            imdiskProc.WaitForExit(-1)
            status = imdiskProc.ExitCode

            If status <> 0 Then
                log("ERROR: Unable to create virtual disk, errcode=" & status)
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        ' A failure writing the marker is swallowed and True is still returned, but
        ' getImDiskVolume will then not recognise this disk as a FENNOTIX RAM drive.
        Try
            If Not File.Exists(infoFileName) Then
                File.WriteAllText(infoFileName, "Created by FENNOTIX")
                File.SetAttributes(infoFileName, FileAttributes.Hidden)
            End If

        Catch ex As Exception

        End Try
        log("Virtual disk created successfully.")
        Return True

    End Function
    ''' <summary>
    ''' Detaches the ImDisk disk at DriveLetter with -D -m. Exit code 1 is logged as no such device
    ''' and treated as success, so removing an absent disk returns True; any other nonzero code or
    ''' an exception returns False.
    ''' </summary>
    Public Function RemoveVirtualDisk(ByVal DriveLetter As String) As Boolean
        Dim imdiskProc As New Process()
        Dim myProcessStartInfo As New ProcessStartInfo()
        Dim status As Integer = 1
        myProcessStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        Try
            log("Removing existing virtual disk=" & DriveLetter & "...")
            myProcessStartInfo.FileName = "imdisk.exe"
            myProcessStartInfo.WorkingDirectory = modData.FENNOTIXInstallDir
            myProcessStartInfo.Arguments = "-D -m " & DriveLetter & ":"
            imdiskProc = Process.Start(myProcessStartInfo)
            imdiskProc.WaitForExit(-1)
            status = imdiskProc.ExitCode
            If status = 1 Then
                log("Info: No such device, errcode=" & status)
            ElseIf status <> 0 Then
                log("ERROR: Unable to remove virtual disk, errcode=" & status)
                Return False
            End If
            log("Virtual disk removed successfully.")
        Catch ex As Exception
            log("ERROR: Problem removing virtual disk, msg=" & ex.ToString)
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Acts only when a version file exists under SystemDrive\webdata\FADE\public and its first
    ''' non-blank line contains V1R1 or V1R2 in any case. It then stops MySQL, removes that service
    ''' with mysqld-nt.exe --remove from under the programfiles environment folder, and runs
    ''' uninstall.bat min, waiting on each. Failures are logged or swallowed and the method carries
    ''' on.
    ''' </summary>
    Public Sub handleMySQLUpgrade()
        Dim ver As String = ""
        If File.Exists(modData.SystemDrive & "\webdata\FADE\public\version") Then
            Try
                log("Found existing FADE installation.")
                ' The copy runs in the same Try as the read, so if it throws the version is never
                ' read, ver stays "" and no upgrade steps run.
                File.Copy(modData.SystemDrive & "\webdata\FADE\public\version", modData.FENNOTIXInstallDir & "\temp", True)
                For Each l In File.ReadAllLines(modData.SystemDrive & "\webdata\FADE\public\version")
                    If l.Trim.Length > 0 Then
                        ver = l.Trim
                        Exit For
                    End If
                Next
            Catch ex As Exception

            End Try
            If ver.ToUpper.Contains("V1R2") Or ver.ToUpper.Contains("V1R1") Then
                log("Found V1 release.")
                log("Uninstalling existing applications for upgrade...")
                stopService("MySQL")
                Dim mysqldelproc As New Process()
                Dim myProcessStartInfo As New ProcessStartInfo()
                myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
                Try
                    If File.Exists(Environment.GetEnvironmentVariable("programfiles") & "\MySQL\MySQL Server 5.0\bin\mysqld-nt.exe") Then
                        log("Removing MySQL service...")
                        myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
                        myProcessStartInfo.FileName = Environment.GetEnvironmentVariable("programfiles") & "\MySQL\MySQL Server 5.0\bin\mysqld-nt.exe"
                        myProcessStartInfo.WorkingDirectory = Environment.GetEnvironmentVariable("programfiles") & "\MySQL\MySQL Server 5.0\bin"
                        myProcessStartInfo.Arguments = "--remove MySQL"
                        mysqldelproc = Process.Start(myProcessStartInfo)
                        mysqldelproc.WaitForExit(-1)
                        log("Done.")
                    Else
                        log("Unable to remove MySQL service.")
                    End If
                Catch ex As Exception
                    log("Unable to remove MySQL service.")
                End Try
                Try
                    If File.Exists(modData.FENNOTIXInstallDir & "\uninstall.bat") Then
                        log("Uninstalling previous applications...")
                        myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
                        myProcessStartInfo.FileName = modData.FENNOTIXInstallDir & "\uninstall.bat"
                        myProcessStartInfo.WorkingDirectory = modData.FENNOTIXInstallDir
                        myProcessStartInfo.Arguments = "min"
                        mysqldelproc = Process.Start(myProcessStartInfo)
                        mysqldelproc.WaitForExit(-1)
                        log("Done.")
                    End If
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Waits interval seconds while pumping the message loop, e.g. wait(10) spins until 10000 ms
    ''' have passed. DoEvents runs pending UI events, so clicks and other handlers can run during
    ''' the wait, and the loop keeps the thread busy the whole time.
    ''' </summary>
    Public Sub wait(ByVal interval As Integer, Optional ByVal banner As String = Nothing)
        Dim sw As New Stopwatch
        interval = interval * 1000
        If banner IsNot Nothing Then
            log(banner)
        End If
        sw.Start()
        Do While sw.ElapsedMilliseconds < interval
            Application.DoEvents()
        Loop
        sw.Stop()
    End Sub

    ''' <summary>
    ''' Runs setfirewallrule.bat with a rule name and the flag for each name belonging to rule:
    ''' three for ftp, one for sftp, two for fade. rule and enableFlag are matched
    ''' case-insensitively; a null or empty value, a flag other than yes or no, or any other rule
    ''' name returns False without running anything.
    ''' </summary>
    Public Function setFirewallRule(ByVal rule As String, ByVal enableFlag As String) As Boolean
        Dim myProcessStartInfo As ProcessStartInfo
        Dim myProcess As Process
        Dim returnStatus As Boolean = False

        If String.IsNullOrEmpty(rule) Then
            Return returnStatus
        End If
        If String.IsNullOrEmpty(enableFlag) Then
            Return returnStatus
        End If
        If enableFlag.ToLower <> "yes" And enableFlag.ToLower <> "no" Then
            Return returnStatus
        End If
        myProcess = New Process
        myProcessStartInfo = New ProcessStartInfo
        myProcessStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        myProcessStartInfo.FileName = modData.FENNOTIXInstallDir & "\setfirewallrule.bat"
        myProcessStartInfo.WorkingDirectory = modData.FENNOTIXInstallDir
        Select Case rule.ToLower
            Case "ftp"
                Try
                    ' Each call passes the rule name and flag as two quoted arguments, e.g.
                    ' "FENNOTIX FTP Port" "yes".
                    myProcessStartInfo.Arguments = """FENNOTIX FTP Port"" """ & enableFlag & """"
                    myProcess = Process.Start(myProcessStartInfo)
                    myProcess.WaitForExit()
                    ' WaitForExit without a timeout returns only after the process ends, so
                    ' HasExited is True at this point and ExitCode can be read.
                    If (myProcess.HasExited) Then
                        If myProcess.ExitCode = 0 Then
                            returnStatus = True
                        End If
                    End If
                    ' returnStatus becomes True when the first call exits 0; a later failure
                    ' resets it, so True means all of the calls exited 0.
                    myProcessStartInfo.Arguments = """FTP CMD IN"" """ & enableFlag & """"
                    myProcess = Process.Start(myProcessStartInfo)
                    myProcess.WaitForExit()
                    If (myProcess.HasExited) Then
                        If myProcess.ExitCode <> 0 Then
                            returnStatus = False
                        End If
                    End If
                    myProcessStartInfo.Arguments = """FTP CMD OUT"" """ & enableFlag & """"
                    myProcess = Process.Start(myProcessStartInfo)
                    myProcess.WaitForExit()
                    If (myProcess.HasExited) Then
                        If myProcess.ExitCode <> 0 Then
                            returnStatus = False
                        End If
                    End If
                Catch ex As Exception
                    log("Unable to change firewall rule(s) for: " & rule)
                    log("Use FENNOTIX Firewall Secuity Manager utility after setup completes.")
                End Try
            Case "sftp"
                Try
                    myProcessStartInfo.Arguments = """FENNOTIX SFTP Port"" """ & enableFlag & """"
                    myProcess = Process.Start(myProcessStartInfo)
                    myProcess.WaitForExit()
                    If (myProcess.HasExited) Then
                        If myProcess.ExitCode = 0 Then
                            returnStatus = True
                        End If
                    End If
                Catch ex As Exception
                    MsgBox("Unable to set firewall rule(s) for: " & rule, MsgBoxStyle.Critical)
                End Try

            Case "fade"
                Try
                    myProcessStartInfo.Arguments = """FENNOTIX FADE Port"" """ & enableFlag & """"
                    myProcess = Process.Start(myProcessStartInfo)
                    myProcess.WaitForExit()
                    If (myProcess.HasExited) Then
                        If myProcess.ExitCode = 0 Then
                            returnStatus = True
                        End If
                    End If
                    ' Same rule as the ftp case: True requires both calls to exit 0, and a first
                    ' call that fails keeps it False.
                    myProcessStartInfo.Arguments = """FENNOTIX FADE HTTPS Port"" """ & enableFlag & """"
                    myProcess = Process.Start(myProcessStartInfo)
                    myProcess.WaitForExit()
                    If (myProcess.HasExited) Then
                        If myProcess.ExitCode <> 0 Then
                            returnStatus = False
                        End If
                    End If
                Catch ex As Exception
                    MsgBox("Unable to set firewall rule(s) for: " & rule, MsgBoxStyle.Critical)
                End Try
        End Select

        Return returnStatus
    End Function


    ''' <summary>
    ''' Runs createOSVTMrules.bat and waits without a timeout; its exit code is not read, so "Done."
    ''' is logged whatever the batch reports.
    ''' </summary>
    Public Sub AddFirewallRules()
        Dim myProcessStartInfo As ProcessStartInfo
        Dim myProcess As Process
        myProcess = New Process
        myProcessStartInfo = New ProcessStartInfo
        myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
        Try
            If File.Exists(modData.FENNOTIXInstallDir & "\createOSVTMrules.bat") Then
                log("Creating FENNOTIX Security Rules...")
                myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
                myProcessStartInfo.FileName = modData.FENNOTIXInstallDir & "\createOSVTMrules.bat"
                myProcessStartInfo.Arguments = ""
                myProcess = Process.Start(myProcessStartInfo)
                myProcess.WaitForExit(-1)
                log("Done.")
            Else
                log("Unable to create FENNOTIX firewall rules")
            End If

        Catch ex As Exception
            log("Unable to create FENNOTIX firewall rules")
        End Try
    End Sub

    ''' <summary>
    ''' Makes sure the FENNOTIX Users group and the user exist on the local machine through the
    ''' WinNT directory provider, creating them with batch files when missing, then adds the user to
    ''' the group. Returns False only when group creation throws or the add fails with an exception
    ''' other than TargetInvocationException; a missing group batch or a nonzero exit from it still
    ''' continues.
    ''' </summary>
    Public Function mkuser(ByRef username As String, ByVal passwd As String) As Boolean
        Dim result As Boolean = True
        Dim objWorkgroup As DirectoryEntry = Nothing
        Dim objGroup As DirectoryEntry = Nothing
        Dim objUser As DirectoryEntry = Nothing
        Try
            objWorkgroup = New DirectoryEntry("WinNT://" & _
                                      Environment.MachineName & ",computer")
        Catch ex As Exception

        End Try
        Try
            ' Find throws when no such child exists; the empty catch leaves objGroup as Nothing,
            ' which selects the create path below.
            objGroup = objWorkgroup.Children.Find("FENNOTIX Users", "group")
        Catch ex As Exception

        End Try
        If objGroup Is Nothing Then
            log("Create group=""FENNOTIX Users""")
            Dim myProcessStartInfo As ProcessStartInfo
            Dim myProcess As Process
            myProcess = New Process
            myProcessStartInfo = New ProcessStartInfo
            myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
            Try
                If File.Exists(modData.FENNOTIXInstallDir & "\createFENNOTIXGroup.bat") Then
                    log("Create FENNOTIX Users group...")
                    myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
                    myProcessStartInfo.FileName = modData.FENNOTIXInstallDir & "\createFENNOTIXGroup.bat"
                    myProcessStartInfo.Arguments = ""
                    myProcess = Process.Start(myProcessStartInfo)
                    myProcess.WaitForExit(-1)
                    If myProcess.ExitCode <> 0 Then
                        log("Warning: Operation return non-zero status=" & myProcess.ExitCode & ".")
                        Exit Try
                    End If
                Else
                    log("Error: Unable to create ""FENNOTIX Users"" group.")
                    log("Required files missing.")
                    Exit Try
                End If
            Catch ex As Exception
                log("Error: Unable to create ""FENNOTIX Users"" group.")
                Return False
            End Try

        Else
            log("Group ""FENNOTIX Users"" exist. Continuing ...")
        End If
        Try
            ' The group is looked up again because the batch above may have just created it; a
            ' failed Find again leaves Nothing.
            objGroup = objWorkgroup.Children.Find("FENNOTIX Users", "group")
            objUser = objWorkgroup.Children.Find(username, "user")
        Catch ex As Exception

        End Try

        If objUser Is Nothing Then
            log("Create user=" & username)
            ' Runs mkuser.bat through cmd /c with name and password as arguments, hidden, waiting
            ' up to 5000 ms, then pauses 2 s before looking the user up. The outer quotes wrap the
            ' whole command so cmd keeps the quoted batch path.
            Shell("cmd /c """"" & modData.FENNOTIXInstallDir & "\mkuser.bat"" " & username & " " & _
                 passwd & """", AppWinStyle.Hide, True, 5000)
            wait(2)
            objUser = objWorkgroup.Children.Find(username, "user")
        Else
            log("User: " & username & " exists. Continuing...")
        End If
        If objGroup.Name <> "" Then
            Try
                If objUser.Name <> "" Then
                    log("Adding user=" & objUser.Name & " to group=" & objGroup.Name)
                    ' The group is changed through its COM Add method with the user's ADsPath, and
                    ' CommitChanges saves it. A TargetInvocationException from that call is
                    ' ignored and the method still returns True.
                    objGroup.Invoke("Add", objUser.Path.ToString())
                    objGroup.CommitChanges()
                End If
            Catch ex As System.Reflection.TargetInvocationException
                Exit Try
            Catch ex As Exception
                log("Error: Unable to add user=" & username & " to ""FENNOTIX Users"" group.")
                log(ex.ToString)
                Return False
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Runs configure_TM.bat hidden with its output sent to a timestamped log, waits for it, then
    ''' scans the log. Returns False when the batch is missing, anything throws, the log cannot be
    ''' read, or a line contains ERROR, FAILED, UNEXPECTED or EXCEPTION in any case. If the log file
    ''' never appears, True is returned.
    ''' </summary>
    Public Function runConfigureTM() As Boolean
        Dim retstat As Boolean = True
        Dim myProcessStartInfo As ProcessStartInfo
        Dim myProcess As Process
        myProcess = New Process
        myProcessStartInfo = New ProcessStartInfo
        myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
        Try
            If File.Exists(modData.FENNOTIXInstallDir & "\configure_TM.bat") Then
                log("Configuring FENNOTIX Server...")
                log("This will take a few minutes...")
                ' The timestamp stops at minutes, so two runs in the same minute share one file
                ' name and the later redirect overwrites it.
                Dim configureLogFile As String = modData.FENNOTIXInstallDir & "\Log\ConfigureTM_" & Format(Now, "yyyyMMddHHmm") & ".log"
                myProcessStartInfo.WindowStyle = ProcessWindowStyle.Hidden
                myProcessStartInfo.FileName = modData.FENNOTIXInstallDir & "\configure_TM.bat"
                myProcessStartInfo.WorkingDirectory = modData.FENNOTIXInstallDir
                ' The redirection is passed as arguments and is carried out by cmd running the
                ' batch file. The log path is quoted, so it keeps its spaces and backslashes.
                myProcessStartInfo.Arguments = " > """ & configureLogFile & """ 2>&1"
                myProcess = Process.Start(myProcessStartInfo)
                myProcess.WaitForExit()
                log("Checking configuration logs...")
                wait(5)
                If File.Exists(configureLogFile) Then
                    log("")
                    log("Configuration output:")
                    Dim hasErrors As Boolean = False
                    Dim oline As String
                    Try
                        For Each l In File.ReadAllLines(configureLogFile)
                            oline = l
                            ' Lines made of a single form feed or only whitespace are skipped; an
                            ' empty line does not match \s+ and is logged as an empty entry.
                            If Not Regex.IsMatch(l, "^(\f|\s+)$") Then
                                log(oline)
                                ' Every printed line is tested, e.g. "0 rows FAILED" or "Exception
                                ' in thread" mark errors; all lines are still logged.
                                If oline.ToUpper.Contains("ERROR") Then
                                    hasErrors = True
                                ElseIf oline.ToUpper.Contains("FAILED") Then
                                    hasErrors = True
                                ElseIf oline.ToUpper.Contains("UNEXPECTED") Then
                                    hasErrors = True
                                ElseIf oline.ToUpper.Contains("EXCEPTION") Then
                                    hasErrors = True
                                End If
                            End If
                        Next
                        If hasErrors Then
                            log("")
                            log("Warning: Errors were detected during FENNOTIX configuration. Please check the log for more details:")
                            log(configureLogFile)
                            retstat = False
                        End If
                    Catch ex As Exception
                        log("Unable to get a lock on log file. Log file is available here:" & configureLogFile)
                        retstat = False
                    End Try
                    log("")

                End If

            Else
                log("Unable to Configure FENNOTIX Server.")
                log("Required file(s) missing!")
                retstat = False
            End If
        Catch ex As Exception
            log("Error: Configuration of FENNOTIX Server did not complete.")
            log(ex.ToString)
            retstat = False
        End Try
        Return retstat
    End Function

    ''' <summary>
    ''' Runs mkuser.bat with name, password and the comment "FENNOTIX User", waiting without a
    ''' timeout. A nonzero exit code leaves the Try with neither a success nor an error message.
    ''' </summary>
    Public Sub createFENNOTIXUser(ByVal username As String, ByVal userpasswd As String)
        Dim myProcessStartInfo As ProcessStartInfo
        Dim myProcess As Process
        myProcess = New Process
        myProcessStartInfo = New ProcessStartInfo
        myProcessStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        Try
            If File.Exists(modData.FENNOTIXInstallDir & "\mkuser.bat") Then
                log("Create FENNOTIX User: " & username & "...")
                myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
                myProcessStartInfo.FileName = modData.FENNOTIXInstallDir & "\mkuser.bat"
                myProcessStartInfo.Arguments = username & " " & userpasswd & " ""FENNOTIX User"""
                myProcess = Process.Start(myProcessStartInfo)
                myProcess.WaitForExit(-1)
                If myProcess.ExitCode <> 0 Then
                    Exit Try
                End If
                log("FENNOTIX User: " & username & " created.")
            Else
                log("Unable to create user=" & username & "!")
            End If
        Catch ex As Exception
            log("Error: Unable to create user=" & username & "!")
        End Try

    End Sub
    ''' <summary>
    ''' Runs createFENNOTIXGroup.bat and waits; a nonzero exit code skips the success message
    ''' without logging an error.
    ''' </summary>
    Public Sub createFENNOTIXGroup()
        Dim myProcessStartInfo As ProcessStartInfo
        Dim myProcess As Process
        myProcess = New Process
        myProcessStartInfo = New ProcessStartInfo
        myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
        Try
            If File.Exists(modData.FENNOTIXInstallDir & "\createFENNOTIXGroup.bat") Then
                log("Create ""FENNOTIX Users"" group...")
                myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
                myProcessStartInfo.FileName = modData.FENNOTIXInstallDir & "\createFENNOTIXGroup.bat"
                myProcessStartInfo.Arguments = ""
                myProcess = Process.Start(myProcessStartInfo)
                myProcess.WaitForExit(-1)
                If myProcess.ExitCode <> 0 Then
                    Exit Try
                End If
                log("""FENNOTIX Users"" group created.")
            Else
                log("Unable to create ""FENNOTIX Users"" group!")
            End If
        Catch ex As Exception
            log("Error: Unable to create ""FENNOTIX Users"" group!")
        End Try
    End Sub
    ''' <summary>
    ''' Reads Options.ini key=value lines, with keys matched case-insensitively and lines with other
    ''' than one "=" ignored. Results land in RAMDriveSupport, RAMDriveMEMRequirement and
    ''' RAMDefaultDiskRequirement, and after the loop in RAMDefaultDiskSize. Nothing changes when
    ''' the file is missing.
    ''' </summary>
    Public Sub loadOptions(ByVal optionsFile As String)
        Dim p() As String

        If File.Exists(optionsFile) Then
            log("Checking default RAM drive definitions...")
            Dim l() As String = File.ReadAllLines(optionsFile)
            For Each t In l
                p = Split(t, "=")
                If p.Length = 2 Then

                    If p(0).Trim.ToLower = "RAMDriveSupport".ToLower Then
                        log("Detected parameter RAMDriveSupport=" & p(1).Trim)
                        If Regex.IsMatch(p(1).Trim, "^(yes|true|1)$", RegexOptions.IgnoreCase) Then
                            ' A yes is honoured only while no ImDisk DeleteFlag was read, so
                            ' InitializeVariables must read that flag before calling here. An
                            ' invalid value changes nothing; RAMDriveSupport keeps its current
                            ' value.
                            If modData.RAMDriveSvcRemoveRegEntry = Nothing Then
                                modData.RAMDriveSupport = True
                            End If
                        ElseIf Regex.IsMatch(p(1).Trim, "^(no|false|0)$", RegexOptions.IgnoreCase) Then
                            modData.RAMDriveSupport = False
                        Else
                            log("Invalid RAMDriveSupport value (Yes|no): " & p(1).Trim)
                            log("Using default value=No")
                        End If
                    End If

                    If p(0).Trim.ToLower = "RAMDriveMEMRequirement".ToLower Then
                        log("Detected parameter RAMDriveMEMRequirement=" & p(1).Trim)
                        ' Same format as ramdisksize in FENNOTIX.ini: "16", "16G" or "16GB" give
                        ' 16; any other form leaves the prior requirement.
                        Dim m As Match = Regex.Match(p(1).Trim, "^(\d+)(G|GB)??$")
                        If m.Success Then
                            If m.Groups.Count > 0 Then
                                modData.RAMDriveMEMRequirement = CInt(m.Groups(1).Value)
                            End If
                        Else
                            log("Invalid memory requirement format (<number>GB): " & p(1).Trim)
                            log("Using default RAMDriveMEMRequirement=No")
                        End If
                    End If
                    If p(0).Trim.ToLower = "RAMDefaultDiskSize".ToLower Then
                        log("Detected parameter RAMDefaultDiskSize=" & p(1).Trim)
                        Dim m As Match = Regex.Match(p(1).Trim, "^(\d+)(G|GB)??$")
                        If m.Success Then
                            If m.Groups.Count > 0 Then
                                modData.RAMDefaultDiskRequirement = CInt(m.Groups(1).Value)
                                ' The comparison uses the requirement read so far, so it depends
                                ' on line order: when RAMDefaultDiskSize comes before
                                ' RAMDriveMEMRequirement, it is checked against the earlier value.
                                ' Example: 8GB against a 4GB requirement reverts to the current
                                ' RAMDefaultDiskSize.
                                If modData.RAMDefaultDiskRequirement > modData.RAMDriveMEMRequirement Then
                                    log("RAMDefaultDiskSize=" & modData.RAMDefaultDiskRequirement & "GB greater than RAMDriveMEMRequirement=" & modData.RAMDriveMEMRequirement & "GB")
                                    log("Using default RAMDefaultDiskSize=" & modData.RAMDefaultDiskSize & "GB")
                                    modData.RAMDefaultDiskRequirement = modData.RAMDefaultDiskSize
                                End If
                            End If
                        Else
                            log("Invalid RAM default disk size format (<number>GB): " & p(1).Trim)
                            log("Using default value.")
                        End If
                    End If

                End If
            Next
            ' Runs once after the loop, so RAMDefaultDiskSize takes the value read from the file
            ' only when the file exists.
            modData.RAMDefaultDiskSize = modData.RAMDefaultDiskRequirement
        End If
    End Sub

    ''' <summary>
    ''' Loads install.xml with comments dropped, rebuilds the TreeView with the root element as its
    ''' single top node, and lets AddNode fill and correct it. AddNode may rewrite text in the
    ''' XmlDocument, but only the tree labels keep those changes; the document itself is not saved
    ''' here. Load errors show a message box and leave the tree as it was when the error occurred.
    ''' </summary>
    Public Sub populateTreeView(ByRef TreeView As System.Windows.Forms.TreeView)
        log("Loading custom installation parameters.")
        Try
            Dim xmldoc As New XmlDocument()
            Dim xmlreadersettings As New XmlReaderSettings
            xmlreadersettings.IgnoreComments = True
            Dim reader As XmlReader = XmlReader.Create(modData.installXMLFile, xmlreadersettings)
            xmldoc.Load(reader)
            reader.Close()
            TreeView.Nodes.Clear()
            TreeView.Nodes.Add(New System.Windows.Forms.TreeNode(xmldoc.DocumentElement.Name))
            Dim tNode As New System.Windows.Forms.TreeNode()
            tNode = TreeView.Nodes(0)
            AddNode(xmldoc.DocumentElement, tNode)

            TreeView.ExpandAll()
        Catch ex As XmlException
            MessageBox.Show(ex.Message)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the XML structure into tree nodes depth first, element names for branches and text
    ''' for leaves. For a leaf, the name of its parent element picks the rule to apply; several
    ''' rules rewrite the XML text and modData together, and the final text becomes the tree node's
    ''' label.
    ''' </summary>
    Public Sub AddNode(ByVal inXmlNode As XmlNode, ByVal inTreeNode As TreeNode)
        Dim xNode As System.Xml.XmlNode
        Dim tNode As TreeNode
        Dim xNodeList As XmlNodeList
        Dim k As Integer

        If inXmlNode.HasChildNodes Then
            xNodeList = inXmlNode.ChildNodes
            For k = 0 To xNodeList.Count - 1
                xNode = inXmlNode.ChildNodes(k)
                inTreeNode.Nodes.Add(New TreeNode(xNode.Name))
                ' The new child is read back by index k, which holds only while inTreeNode had no
                ' children before this loop, as with the fresh nodes populateTreeView passes.
                tNode = inTreeNode.Nodes(k)
                AddNode(xNode, tNode)
            Next
        Else
            If Not inXmlNode.ParentNode.Name Is Nothing Then
                If inXmlNode.ParentNode.Name.ToLower.Trim = modData.validNodes.installdrive.ToString.ToLower() Then
                    ' Example: <installdrive>c:</installdrive> with install drive D: is rewritten
                    ' to D:. The comparison ignores case and outer spaces.
                    If inXmlNode.InnerText.ToUpper.Trim <> modData.FENNOTIXInstallDrive.ToUpper.Trim Then
                        log("InstallDrive: " & inXmlNode.InnerText.ToUpper.Trim & " does not match install location: " & modData.FENNOTIXInstallDrive.ToUpper.Trim & ".")
                        log("Setting InstallDrive=" & modData.FENNOTIXInstallDrive.ToUpper.Trim)
                        inXmlNode.InnerText = modData.FENNOTIXInstallDrive.ToUpper.Trim
                    End If
                End If
                If inXmlNode.ParentNode.Name.ToLower.Trim = modData.validNodes.dbpath.ToString.ToLower() Then
                    ' Compared case-insensitively against the config folder plus \Config, e.g.
                    ' D:\LANTEBEX\Config.
                    If inXmlNode.InnerText.ToUpper.Trim <> (modData.FENNOTIXConfigDir.Trim & "\Config").ToUpper Then
                        log("DBPath: " & inXmlNode.InnerText.Trim & " does not match current settings: " & modData.FENNOTIXConfigDir.ToUpper.Trim & "\Config.")
                        log("Setting DBPath=" & modData.FENNOTIXConfigDir.ToUpper.Trim & "\Config")
                        inXmlNode.InnerText = modData.FENNOTIXConfigDir.ToUpper.Trim & "\Config"
                    End If
                End If
                If inXmlNode.ParentNode.Name.ToLower.Trim = modData.validNodes.tracedrive.ToString.ToLower() Then
                    ' A trace drive already found from FENNOTIX.ini, the fixed machine names or
                    ' the tracedata share wins over the XML value.
                    If modData.TraceDrive <> "" Then
                        If inXmlNode.InnerText.ToUpper.Trim <> modData.TraceDrive.ToUpper.Trim Then
                            log("Tracedrive: " & inXmlNode.InnerText.ToUpper.Trim & " does not match current settings: " & modData.TraceDrive.ToUpper.Trim & ".")
                            log("Setting Tracedrive=" & modData.TraceDrive.ToUpper.Trim)
                            inXmlNode.InnerText = modData.TraceDrive.ToUpper.Trim
                        End If

                    Else
                        Dim tdrive As String
                        Try

                            ' Example: E:\data gives root E:\, so TraceDrive becomes E: and
                            ' TraceDirectory E:\Tracedata. A value without a drive letter, such as
                            ' a relative path, falls back to the install drive.
                            tdrive = Path.GetPathRoot(inXmlNode.InnerText.Trim)
                            If Not Regex.IsMatch(tdrive, "^[a-z]:", RegexOptions.IgnoreCase) Then
                                log("Tracedrive: " & inXmlNode.InnerText.ToUpper.Trim & " is not valid.")
                                log("Setting Tracedrive=" & modData.FENNOTIXInstallDrive)
                                modData.TraceDrive = modData.FENNOTIXInstallDrive
                                inXmlNode.InnerText = modData.TraceDrive.ToUpper.Trim
                                Exit Try
                            End If
                            modData.TraceDrive = Split(tdrive, ":")(0) & ":"

                        Catch ex As Exception
                            log("Tracedrive: " & inXmlNode.InnerText.ToUpper.Trim & " is not valid.")
                            log("Setting Tracedrive=" & modData.FENNOTIXInstallDrive)
                            modData.TraceDrive = modData.FENNOTIXInstallDrive
                            inXmlNode.InnerText = modData.TraceDrive.ToUpper.Trim
                        End Try
                        modData.TraceDirectory = modData.TraceDrive & "\Tracedata"
                    End If
                End If
            End If
            ' Leaf rules run in document order, so ramdriveoverride affects ramdrive and ramsize
            ' only when it appears before them in install.xml.
            If inXmlNode.ParentNode.Name.ToLower.Trim = modData.validNodes.ramdriveoverride.ToString.ToLower() Then
                log("RAMDriveOverride parameter detected")
                ' The test is unanchored, so any text containing yes or no passes, e.g. "nope";
                ' only exactly Yes turns the override on, and every other passing value leaves
                ' RAMDriveManualOverride as it was.
                If Not Regex.IsMatch(inXmlNode.InnerText.ToUpper.Trim, "(yes|no)", RegexOptions.IgnoreCase) Then
                    modData.RAMDriveManualOverride = False
                    log("RAMDriveOverride: " & inXmlNode.InnerText.ToUpper.Trim & " is not valid.")
                    log("Setting RAMDriveOverride=No")
                    inXmlNode.InnerText = "No"
                ElseIf inXmlNode.InnerText.ToUpper.Trim = "Yes".ToUpper Then
                    modData.RAMDriveManualOverride = True
                    log("RAMDriveOverride=Yes")
                End If
            End If
            If inXmlNode.ParentNode.Name.ToLower.Trim = modData.validNodes.ramdrive.ToString.ToLower() Then
                log("RAMDrive parameter detected.")
                If Not Regex.IsMatch(inXmlNode.InnerText.ToUpper.Trim, "(yes|no)", RegexOptions.IgnoreCase) Then
                    modData.RAMDriveSupport = False
                    log("RAMDrive: " & inXmlNode.InnerText.ToUpper.Trim & " is not valid.")
                    log("Setting RAMDrive=No")
                    inXmlNode.InnerText = "No"
                ElseIf Not modData.RAMDriveManualOverride And inXmlNode.InnerText.ToUpper.Trim = "Yes".ToUpper Then

                    If modData.RAMDriveSvcRemoveRegEntry <> Nothing Then
                        log("Detected ImDisk service as marked for removal.")
                        log("Setting RAMDrive=No")
                        modData.RAMDriveSupport = False
                        inXmlNode.InnerText = "No"
                    ElseIf modData.SystemMemory >= modData.RAMDriveMEMRequirement Then
                        modData.RAMDriveSupport = True
                    Else
                        modData.RAMDriveSupport = False
                        log("RAMDrive option requires total RAM of: " & modData.RAMDriveMEMRequirement & "GB, currently=" & modData.SystemMemory & "GB")
                        log("Setting RAMDrive=No")
                        inXmlNode.InnerText = "No"

                    End If
                    If modData.RAMDriveSupport Then
                        ' A RAM drive found in FENNOTIX.ini or the earlier scan, whose letter
                        ' still shows in the current ImDisk scan, skips the free memory check.
                        If modData.ExistingRAMDriveSupport And modData.RAMDriveLetter <> "" And getImDiskVolume(False).ToUpper.Contains(modData.RAMDriveLetter) Then
                        Else
                            If modData.AvailableMemory >= modData.RAMDefaultDiskSize Then
                                log("Setting RAMDrive=Yes")
                                modData.RAMDriveSupport = True
                            Else
                                modData.RAMDriveSupport = False
                                log("RAMDrive option requires available RAM of : " & modData.RAMDefaultDiskSize & "GB, currently=" & modData.AvailableMemory & "GB")
                                log("Setting RAMDrive=No")
                                inXmlNode.InnerText = "No"
                            End If
                        End If
                    End If

                ElseIf inXmlNode.InnerText.ToUpper.Trim = "Yes".ToUpper Then
                    modData.RAMDriveSupport = True
                    log("RAMDrive option=Yes")

                Else
                    modData.RAMDriveSupport = False
                    log("RAMDrive option=No")
                End If
            End If

            If inXmlNode.ParentNode.Name.ToLower.Trim = modData.validNodes.ramsize.ToString.ToLower() Then
                ' This pattern is unanchored too: "8GB" and "xGB" pass, while "8" or "8G" fail and
                ' prompt through getRAMSize. A passing value without leading digits, such as "GB",
                ' changes nothing.
                If Not Regex.IsMatch(inXmlNode.InnerText.ToUpper.Trim, "[0-9]*GB", RegexOptions.IgnoreCase) Then
                    log("RAM disk size: " & inXmlNode.InnerText.ToUpper.Trim & " is not valid.")
                    modData.RAMDiskSize = getRAMSize("RAM disk size: " & inXmlNode.InnerText & " is not valid.")
                    inXmlNode.InnerText = modData.RAMDiskSize.ToString & "GB"
                Else
                    Dim m As Match = Regex.Match(inXmlNode.InnerText.ToUpper.Trim, "^(\d+)")
                    If m.Success Then
                        ' Groups(0) is the whole match, which is just the leading digits.
                        Dim sint As Integer = CInt(m.Groups(0).Value)
                        If Not modData.RAMDriveManualOverride Then
                            ' Without the override, the size must be at least RAMDefaultDiskSize,
                            ' the size that validateTreeView sets, and below AvailableMemory. With a
                            ' default of 4 and 16 available, 4 and 8 are taken and 16 prompts. A value
                            ' below 4 turns RAMDriveSupport off and writes the current RAMDiskSize
                            ' into the XML.
                            If sint >= modData.RAMDefaultDiskSize Then
                                If sint < modData.AvailableMemory Then
                                    log("Setting RAM disk size to " & sint & "GB")
                                    modData.RAMDiskSize = sint
                                    inXmlNode.InnerText = sint.ToString & "GB"

                                Else
                                    modData.RAMDiskSize = getRAMSize("RAM disk size specified is too big.")
                                    inXmlNode.InnerText = modData.RAMDiskSize.ToString & "GB"
                                End If

                            Else
                                log("RAMSize=" & sint & "GB but requires minimum " & modData.RAMDefaultDiskSize & "GB.")
                                log("Setting RAMSize to 0GB")
                                modData.RAMDriveSupport = False
                                inXmlNode.InnerText = modData.RAMDiskSize.ToString & "GB"
                            End If

                        Else
                            ' A nonzero RAMDiskSize converts to True here. A size already set from
                            ' FENNOTIX.ini or an earlier prompt therefore wins over the XML value,
                            ' and only zero lets the XML value through.
                            If modData.RAMDiskSize Then
                                If modData.RAMDiskSize > modData.AvailableMemory Then
                                    log("RAM drive size=" & modData.RAMDiskSize & "GB cannot be larger than available RAM=" & modData.AvailableMemory & "GB")
                                    ' Example: 8GB with 6GB available becomes 5; with 0 or 1GB
                                    ' available it becomes 0.
                                    modData.RAMDiskSize = modData.AvailableMemory - 1
                                    If modData.RAMDiskSize <= 0 Then
                                        modData.RAMDiskSize = 0
                                    End If
                                    inXmlNode.InnerText = modData.RAMDiskSize.ToString & "GB"
                                End If
                                inXmlNode.InnerText = modData.RAMDiskSize.ToString & "GB"
                            Else
                                ' Example: with 16GB available, 8 is taken, while 0 or 16 prompt
                                ' through getRAMSize.
                                If Not (sint > 0 And sint < modData.AvailableMemory) Then
                                    log("RAM drive size=" & sint & "GB must be between 0 and " & modData.AvailableMemory & "GB")
                                    modData.RAMDiskSize = getRAMSize("RAM drive size must be between 0 and " & modData.AvailableMemory & "GB.")
                                Else
                                    modData.RAMDiskSize = sint
                                End If
                                inXmlNode.InnerText = modData.RAMDiskSize.ToString & "GB"
                            End If
                            log("Setting RAMSize=" & inXmlNode.InnerText)
                        End If
                    End If
                End If

            End If

            ' The leaf label shows the XML text after any correction made above.
            inTreeNode.Text = inXmlNode.InnerText.Trim
            If inXmlNode.ParentNode.Name.ToLower = "dbpath" Then
            End If

            If inXmlNode.ParentNode.Name.ToLower = "remotewebaccessenabled" Then
                ' System keeps the state detected from httpd.conf; yes, true or 1 mean Yes and
                ' anything else means No. The label then shows the enum name instead of the XML
                ' text.
                If Regex.IsMatch(inXmlNode.InnerText.Trim, "^(System)$", RegexOptions.IgnoreCase) Then
                    modData.RemoteWebAccessEnabled = modData.CurrentRemoteWebAccessEnabled
                ElseIf Regex.IsMatch(inXmlNode.InnerText.Trim, "^(yes|true|1)$", RegexOptions.IgnoreCase) Then
                    modData.RemoteWebAccessEnabled = modData.RemoteWebAccess.Yes
                Else
                    modData.RemoteWebAccessEnabled = modData.RemoteWebAccess.No
                End If
                inTreeNode.Text = modData.RemoteWebAccessEnabled.ToString
            End If
            If inXmlNode.ParentNode.Name.ToLower = "daysinrear" Then
                Try
                    ' A non-numeric, zero or negative value becomes 7, and the label shows the
                    ' value used.
                    modData.DaysInRear = CInt(inXmlNode.InnerText.Trim)
                    If modData.DaysInRear <= 0 Then
                        modData.DaysInRear = 7
                    End If
                Catch ex As Exception
                    modData.DaysInRear = 7
                End Try
                inTreeNode.Text = modData.DaysInRear
            End If

            If inXmlNode.ParentNode.Name.ToLower = "dbpartition" Then
                modData.DBPartition = inXmlNode.InnerText.Trim
            End If

        End If
    End Sub

    ''' <summary>
    ''' Clears the read-only flag on each read-only file and deletes it, then deletes the folder
    ''' with everything left in it. Per-file and folder failures are only logged, and True is
    ''' returned in every case.
    ''' </summary>
    Public Function removeDir(ByVal Path As String) As Boolean
        Dim retstatus As Boolean = True
        If System.IO.Directory.Exists(Path) Then
            Dim filePaths As String() = Directory.GetFiles(Path, _
                  "*.*", SearchOption.AllDirectories)
            For Each filePath As String In filePaths
                Try
                    Dim info As New System.IO.FileInfo(filePath)
                    Dim fa As FileAttributes = info.Attributes
                    If (fa And FileAttributes.Directory) <> FileAttributes.Directory Then
                        Dim fi As New FileInfo(filePath)
                        If (CInt(fi.Attributes) And FileAttributes.ReadOnly) > 0 Then
                            ' Xor turns the flag off here only because the test above proved it
                            ' was set.
                            fi.Attributes = fi.Attributes Xor FileAttributes.ReadOnly
                            System.IO.File.Delete(filePath)
                        End If
                    End If
                Catch ex As Exception
                    log("Info: Unable to delete file=" & filePath)
                End Try
            Next
            Try
                My.Computer.FileSystem.DeleteDirectory(Path, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
                log("Info: Unable to clean up dir=" & Path)
            End Try

        End If
        Return retstatus
    End Function


    ''' <summary>
    ''' Runs CheckAllChildNodes from the top node and returns True in every case. It needs at least
    ''' one top node, as populateTreeView leaves, and it updates modData RAM and partition values as
    ''' it goes.
    ''' </summary>
    Public Function validateTreeView(ByRef TreeView As System.Windows.Forms.TreeView) As Boolean
        Dim t As Boolean = True
        CheckAllChildNodes(TreeView, TreeView.Nodes(0))
        Return t
    End Function

    ''' <summary>
    ''' Removes treeNode with all its children when its label is not a validNodes name, then walks
    ''' its children: branches recurse and leaves get the ramdrive, ramsize and dbpartition rules.
    ''' The label is lowercased but the enum name is not, so only lowercase enum names can match.
    ''' The top node itself is checked too.
    ''' </summary>
    Public Function CheckAllChildNodes(ByRef TreeView As System.Windows.Forms.TreeView, ByVal treeNode As System.Windows.Forms.TreeNode) As Boolean
        Dim t As Boolean
        Dim nodeChecked As Boolean = False
        For Each tNode As Object In System.Enum.GetValues(GetType(modData.validNodes))
            If treeNode.Text.Trim.ToLower = tNode.ToString.Trim Then
                nodeChecked = True
                Exit For
            End If
        Next
        If nodeChecked = False Then
            treeNode.Remove()
            Exit Function
        End If
        ' A copy of the collection is walked because the recursive call may remove a child from
        ' treeNode.Nodes.
        For Each tn As TreeNode In New System.Collections.ArrayList(treeNode.Nodes)
            If tn.Nodes.Count > 0 Then

                CheckAllChildNodes(TreeView, tn)
            Else

                If tn.Parent.Text.ToLower = modData.validNodes.ramdrive.ToString Then
                    If Not modData.RAMDriveManualOverride Then
                        ' Same test as in AddNode: without the override and without a mounted
                        ' matching RAM drive, less available RAM than RAMDefaultDiskSize forces
                        ' No.
                        If Not (modData.ExistingRAMDriveSupport And modData.RAMDriveLetter <> "" And getImDiskVolume(False).ToUpper.Contains(modData.RAMDriveLetter)) Then
                            If modData.AvailableMemory < modData.RAMDefaultDiskSize Then
                                modData.RAMDriveSupport = False
                                tn.Text = "No"
                            End If
                        End If
                    End If
                End If
                If tn.Parent.Text.ToLower = modData.validNodes.ramsize.ToString Then
                    If Not modData.RAMDriveManualOverride Then
                        If modData.RAMDriveSupport Then
                            ' Example: a 4GB default with 16GB available resets RAMDiskSize to 4
                            ' even when install.xml asked for 8; with exactly 4GB available the
                            ' earlier size stays. The label always shows RAMDiskSize afterwards.
                            If modData.AvailableMemory > modData.RAMDefaultDiskSize Then
                                modData.RAMDiskSize = modData.RAMDefaultDiskSize
                            End If
                        End If
                    End If
                    tn.Text = modData.RAMDiskSize.ToString & "GB"
                End If
                If tn.Parent.Text.ToLower = modData.validNodes.dbpartition.ToString Then
                    ' RAM drive support gives daily partitions, otherwise weekly; DBPartition is
                    ' updated only in the weekly case.
                    If modData.RAMDriveSupport Then
                        tn.Text = "daily"
                    Else
                        tn.Text = "weekly"
                        modData.DBPartition = tn.Text
                    End If
                End If

            End If
        Next
        Return t
    End Function

    ''' <summary>
    ''' Writes the tree back as XML text by hand: a UTF-8 declaration, the top node's label as root
    ''' element, and saveNode for everything below. The writer sits in modData.sr so saveNode can
    ''' share it across its recursion; it is opened and closed here. Returns False when the folder
    ''' could not be created.
    ''' </summary>
    Public Function exportToXml(ByVal tv As System.Windows.Forms.TreeView, ByVal filename As String) As Boolean
        Dim retstat As Boolean = True
        Dim tabbing As String = ""
        If Not Directory.Exists(Path.GetDirectoryName(filename)) Then
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(filename))
            Catch ex As Exception
                retstat = False
            End Try
        End If
        modData.sr = New IO.StreamWriter(filename, False, System.Text.Encoding.UTF8)
        modData.sr.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        modData.sr.WriteLine("<" & tv.Nodes(0).Text & ">")
        ' Every top node is walked, but only Nodes(0)'s tag is written around them.
        For Each n As TreeNode In tv.Nodes
            saveNode(n.Nodes, tabbing)
        Next
        modData.sr.WriteLine("</" & tv.Nodes(0).Text & ">")
        modData.sr.Close()
        Return retstat
    End Function

    ''' <summary>
    ''' Example at depth one: a node with one leaf child writes "
    ''' &lt;ramsize&gt;8GB&lt;/ramsize&gt;" on one line; a node with several children writes its
    ''' open and close tags on their own lines and indents its children three more spaces. Leaves
    ''' write only their trimmed text with no newline.
    ''' </summary>
    Private Sub saveNode(ByVal tnc As TreeNodeCollection, ByVal tabbing As String)
        tabbing = tabbing + "   "
        For Each tn As TreeNode In tnc
            If tn.Nodes.Count > 0 Then
                If tn.Nodes.Count > 1 Then
                    modData.sr.WriteLine(tabbing & "<" & tn.Text & ">")
                Else
                    modData.sr.Write(tabbing & "<" & tn.Text & ">")
                End If
                saveNode(tn.Nodes, tabbing)
                If tn.Nodes.Count > 1 Then
                    modData.sr.WriteLine(tabbing & "</" & tn.Text & ">")
                Else
                    modData.sr.WriteLine("</" & tn.Text & ">")
                End If
            Else
                modData.sr.Write(tn.Text.Trim)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs net share into Temp\netshare.txt under FENNOTIXInstallDir through Shell, which does not
    ''' wait, so a fixed 2 s pause comes before the file is read. The first line whose first word is
    ''' tracedata gives the first two characters of its path root, e.g. "Tracedata E:\Tracedata"
    ''' gives E:. Returns "" when there is no such share or no file.
    ''' </summary>
    Public Function getTracedataShared() As String
        Dim td As String = ""
        Shell("cmd /c net share > " & modData.FENNOTIXInstallDir & "\Temp\netshare.txt", AppWinStyle.MinimizedFocus)
        wait(2)
        Dim p() As String
        If File.Exists(modData.FENNOTIXInstallDir & "\Temp\netshare.txt") Then
            For Each l As String In File.ReadAllLines(modData.FENNOTIXInstallDir & "\Temp\netshare.txt")
                p = Regex.Split(l.Trim, "\s+")
                If p.Length >= 2 Then
                    If p(0).Trim.ToLower = "tracedata" Then
                        td = Path.GetPathRoot(p(1).Trim).Substring(0, 2)
                        Exit For
                    End If
                End If
            Next
        End If
        Return td
    End Function

    ''' <summary>
    ''' Prompts until the input is a whole number of GB no larger than AvailableMemory, asking again
    ''' by recursion. Without the override the minimum shown is RAMDefaultDiskSize and 0 is refused;
    ''' with it the minimum shown is 1 and 0 is accepted. Only the upper bound and zero are checked,
    ''' so any value above 0 that fits is taken.
    ''' </summary>
    Public Function getRAMSize(ByVal banner As String) As Integer
        Dim sint As String
        Dim minSize As Integer = modData.RAMDefaultDiskSize
        If modData.RAMDriveManualOverride Then
            minSize = 1
        End If
        ' Returns 0 without asking only when all three hold: no override, total RAM below
        ' RAMDriveMEMRequirement and available RAM below RAMDefaultDiskSize.
        If Not modData.RAMDriveManualOverride And modData.SystemMemory < modData.RAMDriveMEMRequirement And modData.AvailableMemory < modData.RAMDefaultDiskSize Then
            Return 0
        Else
            Dim dt As String = "Enter RAM disk size (" & minSize & "GB" & "-" & modData.AvailableMemory & "GB)"
            Dim cp As String = "RAM Disk Size"
            Dim dr As String = "1GB"
            If banner.Length > 0 Then
                dt = banner & " " & dt
            End If
            sint = InputBox(dt, cp, dr).Trim
            ' "8", "8G" and "8GB" give 8. Anything else, including the "" a cancelled box returns,
            ' asks again with no banner, so the dialog cannot be dismissed without a valid number.
            Dim m As Match = Regex.Match(sint, "^(\d+)(G|GB)??$")
            If m.Success Then
                sint = m.Groups.Item(1).Value
                If CInt(sint) > modData.AvailableMemory Then
                    sint = getRAMSize("RAM disk size must be less than " & modData.AvailableMemory & "GB.")
                ElseIf Not modData.RAMDriveManualOverride And CInt(sint) <= 0 Then
                    sint = getRAMSize(dt)
                End If
            Else
                sint = getRAMSize("")
            End If
        End If
        Return CInt(sint)
    End Function

    ''' <summary>
    ''' Appends every line currently in FormMain.ListBox1 to logFile, creating its folder first.
    ''' Calling it twice appends the earlier lines again; failures are swallowed.
    ''' </summary>
    Public Sub log2file()

        Try
            If Not Directory.Exists(Path.GetDirectoryName(modData.logFile)) Then
                Directory.CreateDirectory(Path.GetDirectoryName(modData.logFile))
            End If
        Catch ex As Exception

        End Try
        Try
            Using out As StreamWriter = New StreamWriter(modData.logFile, True)
                Dim l As String
                For Each l In FormMain.ListBox1.Items
                    out.WriteLine(l.Trim)
                Next
            End Using
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Prefixes the text with month, day, time and hundredths of a second, adds it to
    ''' FormMain.ListBox1, then selects and clears the last item so the list scrolls to the newest
    ''' line without leaving it highlighted.
    ''' </summary>
    Public Sub log(ByVal s As String)
        Dim df As String = Format(Now, "[MM-dd HH:mm:ss-ff]") & " - " & s
        FormMain.ListBox1.Items.Add(df)
        If FormMain.ListBox1.Items.Count > 0 Then
            FormMain.ListBox1.SelectedIndex = FormMain.ListBox1.Items.Count - 1
            FormMain.ListBox1.ClearSelected()
        End If
    End Sub
    ''' <summary>
    ''' Runs imdisk --version and takes the text between "Version " and the first "-" of the first
    ''' line containing Version. Example: "Tool Version 1.2.3 - x" gives "1.2.3 ". If the dash is
    ''' missing or comes first, Substring throws, the catch logs it and the whole line is returned;
    ''' "" comes back when imdisk cannot run.
    ''' </summary>
    Public Function getInstalledImdiskVersion() As String

        Dim curVersion As String = ""
        Dim imdiskproc As New Process()
        Dim myProcessStartInfo As New ProcessStartInfo()
        myProcessStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        Try
            Dim strArray() As String
            myProcessStartInfo.WindowStyle = ProcessWindowStyle.Hidden
            myProcessStartInfo.FileName = "imdisk.exe"
            myProcessStartInfo.Arguments = "--version"
            myProcessStartInfo.UseShellExecute = False
            myProcessStartInfo.RedirectStandardOutput = True

            imdiskproc = Process.Start(myProcessStartInfo)
            Dim output As String = imdiskproc.StandardOutput.ReadToEnd
            imdiskproc.WaitForExit()
            strArray = New String() {}
            strArray = Split(output, vbCrLf)

            For Each s In strArray
                Dim i As Integer = s.IndexOf("Version")
                If i >= 0 Then
                    curVersion = s
                    Dim j As Integer = curVersion.IndexOf("-")
                    curVersion = curVersion.Substring(i + "Version ".Length, j - (i + "Version ".Length))
                    Exit For
                End If

            Next
        Catch ex As Exception
            log("Exception: while retrieving the version of the installed imdisk")
        End Try
        Return curVersion
    End Function

    ''' <summary>
    ''' Returns the first non-empty line of ImdiskNewVersionFile, trimmed, or "0" when the file is
    ''' missing or has no such line. A whitespace-only line counts as non-empty and returns "".
    ''' </summary>
    Public Function getNewImdiskVersion() As String
        If File.Exists(modData.ImdiskNewVersionFile) Then
            log("Reading the version of Imdisk to be installed.")
            Dim tmp() As String
            tmp = File.ReadAllLines(modData.ImdiskNewVersionFile)
            For Each l In tmp
                If l.Length > 0 Then
                    Return l.Trim
                End If
            Next
        End If
        Return "0"
    End Function
    ''' <summary>
    ''' Joins all digit runs and parses the result, so "1.2.3 " and "Tool Version 1.2.3 - x" both
    ''' give 123.
    ''' </summary>
    Private Function Num(ByVal value As String) As Integer
        Dim number As String = String.Empty
        Dim mc As MatchCollection = Regex.Matches(value, "\d+")
        For Each m As Match In mc
            number += m.ToString()
        Next
        Return Convert.ToInt32(number)
    End Function
    ''' <summary>
    ''' Checks only when RAM drive support is on and the RAM drive letter exists as a drive. Returns
    ''' False, after a log line in silent mode or a message box otherwise, when the installed ImDisk
    ''' number is below the one to be installed, and True in every other case.
    ''' </summary>
    Public Function validateImdiskInstallation() As Boolean
        Dim valid As Boolean = True
        If modData.RAMDriveSupport And modData.RAMDriveLetter <> "" And Directory.Exists(modData.RAMDriveLetter & ":\") Then
            Dim i As Double = 0
            Dim n As Double = 0

            i = Num(getInstalledImdiskVersion())
            n = Num(getNewImdiskVersion())

            If i < n Then
                If modData.IsSilent Then
                    log("There are currently Virtual Disk Drives mounted, which block the update of the Imdisk tool." & _
                        "Please unmount the virtual disk(s) through the Imdisk management tool under the Control Panel before installing FENNOTIX" & _
                        "For more info, please refer to the FENNOTIX documentation")
                Else
                    MsgBox("There are currently Virtual Disk Drives mounted, which block the update of the Imdisk tool." & _
                    vbCrLf & vbCrLf & _
                           "Please unmount the virtual disk(s) through the Imdisk management tool under the Control Panel before installing FENNOTIX" & _
                           vbCrLf & _
                           "For more info, please refer to the FENNOTIX documentation", MsgBoxStyle.Critical)
                End If
                valid = False
            Else
                valid = True
            End If
        End If

        Return valid
    End Function

End Module
