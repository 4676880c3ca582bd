' Shared routines for the monitor service. InitializeVariables must run before the others: it
' reads install paths from the registry and FENNOTIX.ini into module-level settings, finds or
' creates an ImDisk RAM drive, and writes the resolved RAM settings back to the ini. The database
' helpers create .db3 files from a template, copy them from the RAM drive to disk through a
' temporary file, and delete old ones by the yyyy_MM_dd date in their paths. Settings backups go
' into dated folders that are pruned on Sundays. Context tables loaded from ixlaria_context.conf
' name the IXLARIA- and PELDARIO- processes that stopIxlariaProcesses signals through shutdown
' files. Almost every routine reports through Log, which writes under whatever configDir holds at
' the time.
Option Compare Text

Module modGeneral

    Public Sub InitializeVariables()
        'Prerequisites per architecture
        Dim arrParams As String()
        ' tmpProcessorVariable holds the registry InstallDrive value and later becomes
        ' systemDrive. rampDiskDevice carries the letter of an existing or chosen RAM disk from
        ' the ImDisk check into the ini parsing loop.
        Dim tmpProcessorVariable, tmpConfigPath, rampDiskDevice, imdiskName, imdiskDeleteFlag As String
        Dim configMode = False 'By default assume PowerShell deployment
        ' With Option Compare Text this comparison ignores case. On 64-bit Windows the 32-bit view
        ' under Wow6432Node is read, and progFilesDir starts as Program Files (x86), although the
        ' non-LANTEBEX branch below overwrites it.
        If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64" Then
            progFilesDir = Environment.GetEnvironmentVariable("programfiles(x86)")
            IsAMD64 = True
        End If
        'Read these settings from registry in case if they change
        If IsAMD64 Then
            ' The key and each value must be present. GetValue yields Nothing for a missing value,
            ' and ToString on it raises an exception that nothing here catches. The later
            ' fallbacks only cover values that exist but are empty.
            tmpProcessorVariable = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "InstallDrive", Nothing).ToString
            tmpConfigPath = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "ConfigPath", Nothing).ToString
            FENNOTIXInstallDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "InstallPath", Nothing).ToString
            FADEInstallDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\FADE", "InstallDir", Nothing).ToString
            PHPPath = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PHP", "InstallDir", Nothing).ToString
        Else
            ' The same five values are read from the native registry view.
            tmpProcessorVariable = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallDrive", Nothing).ToString
            tmpConfigPath = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "ConfigPath", Nothing).ToString
            FENNOTIXInstallDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallPath", Nothing).ToString
            FADEInstallDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\FADE", "InstallDir", Nothing).ToString
            PHPPath = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PHP", "InstallDir", Nothing).ToString
        End If
        'Obtain RAM drive information
        imdiskName = ""
        imdiskDeleteFlag = ""

        ' When an ImDisk value is missing, GetValue returns Nothing and ToString throws, and the
        ' empty Catch keeps the "" defaults. A present DisplayName with no DeleteFlag therefore
        ' leaves only imdiskDeleteFlag empty.
        Try
            imdiskName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\ImDisk", "DisplayName", Nothing).ToString
            imdiskDeleteFlag = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\ImDisk", "DeleteFlag", Nothing).ToString
        Catch
        End Try
        rampDiskDevice = ""
        ' A String compared with Nothing is compared with "", and Not binds to the first
        ' comparison only. ImDisk therefore counts as installed when the service has a non-empty
        ' DisplayName and no DeleteFlag value.
        If Not imdiskName = Nothing And imdiskDeleteFlag = Nothing Then
            imDiskInstalled = True
        End If
        ' An empty ConfigPath keeps whatever configBaseDir already held.
        If Not tmpConfigPath = Nothing Then
            configBaseDir = tmpConfigPath
        End If
        ' FADE falls back to Webdata under systemDrive as it stands at this point, before
        ' InstallDrive is applied below.
        If FADEInstallDir = Nothing Then
            FADEInstallDir = systemDrive & "\Webdata\"
        End If
        ' With no PHP install dir, the bare name php is used. Otherwise php.exe is appended
        ' directly, so the registry value must end with a backslash. Example: C:\PHP\ gives
        ' C:\PHP\php.exe.
        If PHPPath = Nothing Then
            PHPPath = "php"
        Else
            PHPPath += "php.exe"
        End If
        ' When the LANTEBEX schema file exists, the registry drive and config paths are not
        ' applied. systemDrive, progFilesDir, configDir and RapidstatDir then keep the values they
        ' already had.
        If IO.File.Exists(Environment.GetEnvironmentVariable("systemdrive") & "\LANTEBEX\Config\Schemas.conf") Then
            configMode = True
        Else
            'The config directory lives under the config base directory,
            'so update config related variables based on the setting 
            'from the registry.
            systemDrive = tmpProcessorVariable
            ' Example: InstallDrive E: and ConfigPath E:\Data give systemDrive E:, progFilesDir
            ' E:\Program Files, configDir E:\Data\Config and RapidstatDir E:\Data\Rapidstat.
            progFilesDir = systemDrive + "\Program Files"
            configDir = configBaseDir & "\Config"
            RapidstatDir = configBaseDir & "\Rapidstat"
        End If
        ' The registry InstallPath is kept only if that folder exists; otherwise FENNOTIX under
        ' systemDrive is used. CreateVirtualDisk later uses this folder as ImDisk's working
        ' directory.
        If Not IO.Directory.Exists(FENNOTIXInstallDir) Then
            FENNOTIXInstallDir = systemDrive + "\FENNOTIX"
        End If
        'Update configs from FENNOTIX.ini. This should be done sequentially for
        'consistency in config, e.g. if ImDisk is not installed disable RAM drive support. 
        If imDiskInstalled Then
            imDiskInstalled = True
            ' A non-empty result is the letter of an ImDisk volume that carries the FENNOTIX.INFO
            ' marker. An already mounted RAM disk made by CreateVirtualDisk is therefore reused
            ' instead of a new letter being chosen.
            rampDiskDevice = getImDiskVolumeID()
        Else
            ' Without ImDisk, every key=value line of the ini resets the three RAM settings inside
            ' the loop below, and the rewrite then stores them as disabled.
            Log("Warning: ImDisk not installed.")
            Log("RAMDrive settings will be disabled.")
        End If
        arrParams = Nothing
        ' A missing FENNOTIX.ini leaves every ini-backed setting at its prior value and skips the
        ' rewrite.
        If IO.File.Exists(configDir & "\FENNOTIX.ini") Then
            arrParams = IO.File.ReadAllLines(configDir & "\FENNOTIX.ini")
            Dim arrLine As String()
            For Each line In arrParams
                ' Only lines with exactly one = are used, so a value that itself contains = is
                ' ignored, as are blank lines. Keys compare without regard to case.
                arrLine = Split(line, "=")
                If arrLine.Length = 2 Then
                    If arrLine(0).Trim().ToLower = "datsourcelocation" Then
                        DATSourceLocation = arrLine(1).Trim()
                    End If
                    If arrLine(0).Trim().ToLower = "tracedatasharepath" Then
                        ' Only the drive part before the first colon is kept. Example:
                        ' F:\Trace\Share gives BackupDirectory F:\TM. A value with no colon keeps
                        ' the whole text in front of :\TM.
                        BackupDirectory = Split(arrLine(1).Trim(), ":")(0) & ":\TM"
                    End If
                    If arrLine(0).Trim().ToLower = "restartdipaz" Then
                        Try
                            ' CBool accepts True, False or a number, where 0 is False and any
                            ' other number True. Any other text throws, and the setting defaults
                            ' to True.
                            restartIXLARIA = CBool(arrLine(1).Trim())
                        Catch ex As Exception
                            restartIXLARIA = True
                        End Try
                    End If

                    If arrLine(0).Trim().ToLower = "RAMDriveUsageThreshold".ToLower Then
                        Try
                            RAMDriveUsageThreshold = CDbl(arrLine(1).Trim())
                            ' The valid range is above 0 up to 1, compared in AgeRAMDBFiles with
                            ' the fraction of the drive in use. Example: 0.85 is kept, while 1.5,
                            ' 0 or a negative value falls back to the default. Text that CDbl
                            ' cannot parse also falls back.
                            If RAMDriveUsageThreshold > 1 Or RAMDriveUsageThreshold <= 0 Then
                                Log("Info: RAMDriveUsageThreshold is too big. Defaulting to " & DefaultRAMDriveUsageThreshold)
                                RAMDriveUsageThreshold = DefaultRAMDriveUsageThreshold
                            End If
                        Catch
                            RAMDriveUsageThreshold = DefaultRAMDriveUsageThreshold
                        End Try
                    End If
                    If arrLine(0).Trim().ToLower = "RAMDriveOverloadThreshold".ToLower Then
                        Try
                            RAMDriveOverloadThreshold = CDbl(arrLine(1).Trim())
                            ' Same range check and fallback as the usage threshold.
                            If RAMDriveOverloadThreshold > 1 Or RAMDriveOverloadThreshold <= 0 Then
                                Log("Info: RAMDriveOverloadThreshold is too big. Defaulting to " & DefaultRAMDriveOverloadThreshold)
                                RAMDriveOverloadThreshold = DefaultRAMDriveOverloadThreshold
                            End If
                        Catch
                            RAMDriveOverloadThreshold = DefaultRAMDriveOverloadThreshold
                        End Try
                    End If
                    ' The RAM keys are honoured only when ImDisk is present. The drive letter is
                    ' settled on the first line processed, before that line's key is even
                    ' examined.
                    If imDiskInstalled Then
                        If rampDiskDevice = "" Then
                            ' getNextDriveLetter returns the first unused letter from D to Y, or
                            ' "" when all are taken. In that case this runs again on the next
                            ' line.
                            rampDiskDevice = getNextDriveLetter()
                        End If
                        ' Only Yes, True or 1, in any case, switch support on. Any other value
                        ' leaves RAMDriveSupport as it was rather than switching it off.
                        If arrLine(0).Trim().ToUpper = "RAMDriveSupport".ToUpper And Text.RegularExpressions.Regex.IsMatch(arrLine(1).Trim(), "^(Yes|True|1)$", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                            RAMDriveSupport = True
                        End If

                        If arrLine(0).Trim().ToUpper = "RAMLogicalDiskID".ToUpper Then
                            ' Because rampDiskDevice is normally already filled, the configured
                            ' letter is used only when neither an existing RAM disk nor a free
                            ' letter was found.
                            If Not rampDiskDevice = "" Then
                                RAMDriveID = rampDiskDevice.Trim().ToUpper
                            Else
                                ' The lazy optional colon never consumes the colon, so group 0 is
                                ' the single letter. Example: r: gives R. A value starting with a
                                ' digit fails and disables support.
                                Dim match As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(arrLine(1).Trim(), "^([a-z])(:)??", Text.RegularExpressions.RegexOptions.IgnoreCase)
                                If match.Success Then
                                    RAMDriveID = match.Groups(0).Value.ToUpper
                                Else
                                    RAMDriveSupport = False
                                    RAMDriveID = ""
                                End If
                            End If
                        End If
                        If arrLine(0).Trim().ToUpper = "RAMDiskSize".ToUpper Then
                            ' Accepts a whole number with an optional G or GB suffix. Example:
                            ' 32GB gives 32 and 8 gives 8, while 512MB or an empty value falls
                            ' back to 16.
                            Dim match As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(arrLine(1).Trim(), "^(\d+)(G|GB)??$", Text.RegularExpressions.RegexOptions.IgnoreCase)
                            If match.Success Then
                                RAMDiskSize = CInt(match.Groups(1).Value)
                            Else
                                RAMDiskSize = 16 'If no value is specified
                            End If
                            ' This is checked when the RAMDiskSize line is reached, so
                            ' RAMDriveSupport and RAMLogicalDiskID must come earlier in the ini.
                            ' If they come later, this clears them; their own lines may set them
                            ' again, but RAMDiskSize stays 0 and no disk is created.
                            If RAMDriveSupport And Not RAMDriveID = "" And RAMDiskSize > 0 Then
                                If Not IO.Directory.Exists(RAMDriveID + ":\") Then
                                    Log("Virtual disk=" & RAMDriveID & " not detected. Creating it...")
                                    ' A letter that is already mounted is accepted as it is, and
                                    ' only a missing drive triggers creation. Any creation failure
                                    ' clears all three RAM settings.
                                    If CreateVirtualDisk(RAMDriveID, RAMDiskSize) Then
                                        RAMDriveCreated = True
                                    Else
                                        Log("WARNING: Unable to create virtual disk. Disabling RAM drive support")
                                        RAMDriveSupport = False
                                        RAMDriveID = ""
                                        RAMDiskSize = 0
                                    End If
                                End If
                            Else
                                RAMDriveSupport = False
                                RAMDriveID = ""
                                RAMDiskSize = 0
                            End If
                        End If
                    Else
                        RAMDriveSupport = False
                        RAMDriveID = ""
                        RAMDiskSize = 0
                    End If
                End If
            Next
            'Update ini file
            For i = 0 To arrParams.Length - 1
                ' Each line whose start matches a RAM key is replaced with the resolved value, in
                ' any case but only without leading spaces. Example: RAMDriveSupport=False after a
                ' failed creation. The whole array is written back after each line is examined, so
                ' the last write carries every replacement.
                If Text.RegularExpressions.Regex.IsMatch(arrParams(i), "^RAMDriveSupport", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    Try
                        ' Boolean.ToString gives True or False, which the Yes|True|1 test above
                        ' reads back on the next start.
                        arrParams.SetValue("RAMDriveSupport=" & RAMDriveSupport.ToString(), i)
                    Catch ex As Exception
                        Log("ERROR: Unable to update RAMDriveSupport parameter")
                        Log(ex.ToString)
                    End Try
                End If
                If Text.RegularExpressions.Regex.IsMatch(arrParams(i), "^RAMLogicalDiskID", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    Try
                        arrParams.SetValue("RAMLogicalDiskID=" & RAMDriveID, i)
                    Catch ex As Exception
                        Log("ERROR: Unable to update RAMDriveID parameter")
                        Log(ex.ToString)
                    End Try
                End If
                If Text.RegularExpressions.Regex.IsMatch(arrParams(i), "^RAMDiskSize", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    Try
                        arrParams.SetValue("RAMDiskSize=" & RAMDiskSize, i)
                    Catch ex As Exception
                        Log("ERROR: Unable to update RAMDiskSize parameter")
                        Log(ex.ToString)
                    End Try
                End If
                Try
                    ' A failed write is logged and the loop continues, and the next iteration
                    ' writes the same array again.
                    IO.File.WriteAllLines(configDir & "\FENNOTIX.ini", arrParams)
                Catch ex As Exception
                    Log("Error: Unable to update RAM parameters in" & configDir & "\FENNOTIX.ini")
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' This is a case-insensitive substring test, so IXLARIA-&lt;key&gt;, PELDARIO-&lt;key&gt; and
    ''' any other process with ixlaria in its name count as running.
    ''' </summary>
    Public Function IXLARIAProcessesRunning() As Boolean
        Dim procList() As Process
        Dim found As Boolean = False
        ' The process list is a snapshot taken once, and the loop stops at the first name that
        ' contains ixlaria. BackupDBFile polls this to wait for processes to exit.
        procList = Process.GetProcesses
        For Each proc In procList
            If proc.ProcessName.ToLower.Contains("ixlaria") Then
                found = True
                Exit For
            End If
        Next
        Return found
    End Function

    'Function tries to determine if ImDisk volume mount point corresponds to FENNOTIX disk. 
    Public Function getImDiskVolumeID() As String
        ' output stays "" unless a unit's mount letter has FENNOTIX.INFO at its root, the marker
        ' that CreateVirtualDisk writes after creating a drive.
        Dim output As String = ""
        Dim volumeList() As String
        Dim volumeOutput As String
        Dim volumeData As String
        Dim mount As String
        Dim unit As String
        Dim match As Text.RegularExpressions.Match
        Dim p As New Process
        Dim psi As New ProcessStartInfo
        Dim data As String
        Dim arr() As String
        psi.WindowStyle = ProcessWindowStyle.Hidden
        Try
            psi.WindowStyle = ProcessWindowStyle.Hidden
            psi.FileName = "imdisk.exe"  'Full path may need to be specified
            psi.Arguments = "-l"
            psi.UseShellExecute = False
            psi.RedirectStandardOutput = True
            ' imdisk -l lists the attached units. Standard output is read to the end before
            ' WaitForExit, so the child cannot block on a full pipe.
            p = System.Diagnostics.Process.Start(psi)
            data = p.StandardOutput.ReadToEnd
            p.WaitForExit()
            p.Dispose()
            'Get a list of ImDisk units
            ReDim arr(-1)
            ' Output is split on CRLF. A unit line looks like \Device\ImDisk followed by a number,
            ' which group 1 captures; for example \Device\ImDisk0 gives unit 0.
            arr = Split(data, vbCrLf)
            For Each volumeData In arr
                match = Text.RegularExpressions.Regex.Match(volumeData.Trim(), "^\\Device\\ImDisk(\d+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
                If match.Success Then
                    unit = match.Groups(1).Value
                    mount = ""
                    psi.FileName = "imdisk.exe"  'Full path may need to be specified
                    ' imdisk -l -u with the unit number prints that unit's details. The mount
                    ' point is taken from whichever line ends in a letter.
                    psi.Arguments = "-l -u " & unit
                    psi.UseShellExecute = False
                    psi.RedirectStandardOutput = True
                    p = System.Diagnostics.Process.Start(psi)
                    volumeOutput = p.StandardOutput.ReadToEnd
                    p.WaitForExit()
                    p.Dispose()
                    ReDim volumeList(-1)
                    volumeList = Split(volumeOutput, vbCrLf)
                    For Each v In volumeList
                        ' With IgnoreCase, any line ending in a letter matches, so the marker-file
                        ' check is what confirms the mount point. Example: a line ending in R
                        ' yields R, which is tested as R:\FENNOTIX.INFO.
                        match = Text.RegularExpressions.Regex.Match(v.Trim(), "[A-Z]$", Text.RegularExpressions.RegexOptions.IgnoreCase)
                        If match.Success Then 'The line contains the word "Mount point \Device....
                            mount = match.Groups(0).Value.ToUpper 'Obtain mount point from the line
                            If IO.File.Exists(mount & ":\FENNOTIX.INFO") Then
                                Log("Info:  Found existing RAM disk, unit=" & unit & " mount=" & mount)
                                output = mount
                                ' Exit For leaves only the per-unit line loop. Later units are
                                ' still checked, and a later match replaces output.
                                Exit For
                            End If
                        End If
                    Next
                End If
            Next

        Catch

        End Try
        ' Any failure, such as imdisk.exe not being found, ends the scan and returns whatever was
        ' found so far, usually "".
        Return output
    End Function


    Public Function CreateVirtualDisk(DriveLetter As String, DriveSize As Integer) As Boolean
        Dim imDisk As New Process
        Dim imDiskInfo As New ProcessStartInfo
        ' infoFile is the marker that getImDiskVolumeID looks for to recognise this drive later.
        Dim infoFile As String = DriveLetter & ":\FENNOTIX.INFO"
        Dim retCode As Integer = 1
        Dim allocAmount As Decimal
        imDiskInfo.WindowStyle = ProcessWindowStyle.Hidden
        ' An existing drive letter counts as success without checking that it is a RAM disk.
        If IO.Directory.Exists(DriveLetter & ":\") Then
            Log("RAM drive=" & DriveLetter & " already exist.")
            Return True
        End If
        ' Bytes divided by 2^30 give GiB, and Int truncates before the check. Example: 20.7 GiB
        ' free truncates to 20, which is enough for 16 but not for 24. The comparison reads the
        ' module-level RAMDiskSize, which equals DriveSize when called from InitializeVariables.
        allocAmount = CDec(ComputerInfo.AvailablePhysicalMemory / 1073741824)
        If CInt(Int(allocAmount)) < RAMDiskSize Then
            Log("Available RAM=" & allocAmount.ToString("N2") & "GB is less than size needed=" & DriveSize & "GB.")
            Return False
        End If
        Try
            Log("Creating virtual disk drive=" & DriveLetter & " ...")
            imDiskInfo.FileName = "ImDisk.exe"
            imDiskInfo.WorkingDirectory = FENNOTIXInstallDir
            ' Example: drive R and size 16 give -a -s 16G -m R: -p "/fs:ntfs /q /y". This attaches
            ' a 16 GB virtual disk at R: and passes the quoted text to format for a quick NTFS
            ' format.
            imDiskInfo.Arguments =
                      "-a -s " & DriveSize & "G -m " & DriveLetter & ": -p ""/fs:ntfs /q /y"""
            imDisk = System.Diagnostics.Process.Start(imDiskInfo)
            ' -1 waits without a limit, and only exit code 0 counts as success.
            imDisk.WaitForExit(-1)
            retCode = imDisk.ExitCode
            imDisk.Dispose()
            If retCode = 0 Then
                'Move on
            Else
                Log("ERROR: Unable to create virtual disk, errcode=" & retCode)
                Return False
            End If
            'Success
        Catch ex As Exception
            ' Any exception while starting or waiting for ImDisk returns False without a log
            ' entry.
            Return False
        End Try
        ' Marker write errors are ignored and the result stays True. A drive without the marker,
        ' however, is not recognised by getImDiskVolumeID on a later start.
        Try
            If IO.File.Exists(infoFile) Then
            Else
                IO.File.WriteAllText(infoFile, "Created by FENNOTIX")
                IO.File.SetAttributes(infoFile, IO.FileAttributes.Hidden)
            End If
        Catch
            'Ignore the error
        End Try
        Log("Virtual disk created successfully.")
        Return True
    End Function

    Public Function multiIXLARIASupport() As Boolean
        Dim support As Boolean = True
        Log("OS: " & ComputerInfo.OSFullName)
        Log("Region info: " & ComputerInfo.InstalledUICulture.ToString)
        Log("CPU Count: " & Environment.ProcessorCount.ToString)

        ' Running several IXLARIA processes needs at least 2 CPUs and 4 GB of total RAM (bytes /
        ' 2^30).
        If Environment.ProcessorCount < 2 Then
            support = False
        End If


        ' The value logged is total physical memory in GiB.
        Log("Available system memory: " & (ComputerInfo.TotalPhysicalMemory / 1073741824).ToString)
        If (ComputerInfo.TotalPhysicalMemory / 1073741824) < 4 Then
            support = False
        End If
        ' This function only sets isLargeMemory to True, never back to False, and that does not
        ' depend on the support result. Example: 16 GiB with one CPU gives support False but
        ' isLargeMemory True.
        If (ComputerInfo.TotalPhysicalMemory / 1073741824) > 8 Then
            isLargeMemory = True
        End If

        If Not support Then
            Log("Server supports only one IXLARIA process")
        End If
        Return support
    End Function


    Public Function restoreIxlariaContexts() As Boolean
        Dim result As Boolean = False
        ' The copy happens only over an existing ixlaria_context.conf; if that file is absent,
        ' nothing is restored.
        If IO.File.Exists(FENNOTIXInstallDir & "\Conf\ixlaria_context.conf.tmpl") _
            AndAlso IO.File.Exists(configDir & "\ixlaria_context.conf") Then
            Try
                Log("Restoring default IXLARIA contexts")
                ' Overwrites the live context file with the installed template. The tables change
                ' only when handleContextFile or getContexts reads the file again.
                IO.File.Copy(FENNOTIXInstallDir & "\Conf\ixlaria_context.conf.tmpl", configDir & "\ixlaria_context.conf", True)
                result = True
            Catch ex As Exception
                Log("Warning: Unable to restore IXLARIA contexts")
                result = False
            End Try
        End If
        Return result
    End Function

    Sub restartFileAgent()
        Dim success As Boolean = False
        ' Runs up to eight stop/start rounds with no pause between them. startService returns True
        ' only once the service reports Running, so a start that times out after 15 minutes leads
        ' to another round.
        For i = 1 To 8
            Log("Restarting Ixlaria File Agent...")
            stopService("Ixlaria File Agent")
            success = startService("Ixlaria File Agent")
            If success Then
                Exit For
            End If
        Next
        If Not success Then
            Log("Warning -- Unable to restart Ixlaria File Agent Service")
        End If
    End Sub

    Sub stopIxlariaProcesses()
        Dim procList() As Process
        Dim processName As String
        Dim context As DictionaryEntry
        Dim ucContext As DictionaryEntry
        Log("INFO: Stopping IXLARIA processes...")
        Try
            ' Processes are not killed. For each one running, a line is appended to
            ' shutdown-Ixlaria-<key>.txt or shutdown-PeldaRio-<key>.txt in configDir. This returns
            ' without waiting, so callers poll IXLARIAProcessesRunning.
            For Each context In IXLARIAContextTable
                ' Context keys give exact process names; for example, key CTX1 looks for a process
                ' named IXLARIA-CTX1. GetProcessesByName matches without the .exe extension.
                processName = "IXLARIA-" & context.Key.ToString
                procList = Process.GetProcessesByName(processName)
                If procList.Length = 0 Then
                Else
                    Log("Stopping process: " & processName)
                    ' Appending CRLF creates the shutdown file when it is absent and grows it
                    ' otherwise.
                    IO.File.AppendAllText(configDir & "\shutdown-Ixlaria-" & context.Key.ToString & ".txt", vbCrLf)
                End If
            Next context
            For Each ucContext In UCContextTable
                processName = "PELDARIO-" & ucContext.Key.ToString
                procList = Process.GetProcessesByName(processName)
                If procList.Length = 0 Then
                Else
                    Log("Stopping process: " & processName)
                    IO.File.AppendAllText(configDir & "\shutdown-PeldaRio-" & ucContext.Key.ToString & ".txt", vbCrLf)
                End If
            Next ucContext
        Catch ex As Exception
            ' An exception, such as a locked shutdown file, skips every remaining context in both
            ' tables.
            Log("ERROR: Unable to stop all IXLARIA processes.")
            Log(ex.ToString)
        End Try
    End Sub

    Function IntOpt(s As String) As Integer
        Dim tmp As Integer
        Try
            ' CInt rounds fractional text to the nearest even integer at .5, so 2.5 gives 2 and
            ' 3.5 gives 4. Non-numeric or Nothing input returns -1, which callers cannot tell
            ' apart from a genuine -1.
            tmp = CInt(s.ToLower)
        Catch ex As Exception
            Log("Error -- Unable to Convert opt=" & s & " to integer")
            Log(ex.ToString)
            tmp = -1
        End Try
        Return tmp
    End Function

    Public Function CreateDBs(Dir As String, DBMode As DBPartition, DBName As String, Optional [Default] As String = "") As Boolean
        Dim DBDaySuffix As String
        Dim today As Date
        Dim dayIndex As Integer
        Dim DBFile As String
        Dim TypeS As String

        Try
            'Get the suffix
            today = Date.Today
            dayIndex = 1
            DBDaySuffix = ""
            ' Day mode uses tomorrow's date as _yyyy_MM_dd. Any partition mode other than the two
            ' handled here gives no suffix at all.
            If DBMode = DBPartition.ByDayByDevice Then
                ' A non-empty Default replaces the computed date and is used after trimming.
                If [Default] <> "" Then
                    DBDaySuffix = "_" & [Default].Trim
                Else
                    'We want to create db with a suffix of the following day
                    DBDaySuffix = "_" & Format$(today.Date.AddDays(1), "yyyy_MM_dd")
                End If
            ElseIf DBMode = DBPartition.ByWeekByDevice Then
                If [Default] <> "" Then
                    DBDaySuffix = "_" & [Default].Trim
                Else
                    'Calculate the days left until the end of the week
                    dayIndex = CInt(today.DayOfWeek) - DayOfWeek.Sunday
                    ' DayOfWeek.Sunday is 0, so dayIndex is today's weekday number and the suffix
                    ' names the coming Sunday. Example: Wednesday gives 3 and adds 4 days. On a
                    ' Sunday it adds 7, naming next Sunday rather than today.
                    DBDaySuffix = "_" & Format$(today.AddDays(7 - dayIndex), "yyyy_MM_dd")
                End If
            End If
            'Create databases
            For Each Type As DeviceType In [Enum].GetValues(GetType(DeviceType))
                ' One file is made per DeviceType member. H8K and OSV get no type part and so
                ' share one name. Example: Dir D:\DB, DBName srv and type RG give D:\DB\srv_RG
                ' plus the suffix and .db3.
                TypeS = Type.ToString.ToUpper
                If Type = DeviceType.H8K Or Type = DeviceType.OSV Then
                    TypeS = ""
                End If
                If Not TypeS = "" Then
                    TypeS = "_" & TypeS
                End If
                DBFile = Dir & "\" & DBName & TypeS & DBDaySuffix & ".db3"
                ' Existing files are left untouched, so a repeat call creates only what is still
                ' missing.
                If IO.File.Exists(DBFile) Then
                Else
                    If IO.File.Exists(configDir & "\template.db3") Then
                        Log("INFO: Creating DB: " & DBFile & " from template.")
                        IO.File.Copy(configDir & "\template.db3", DBFile, True)
                    Else
                        'Not likely cause
                        Log("Error: Unable to find database template to create new DB: ")
                        ' Returns False at the first type that needs the absent template, after
                        ' any earlier types were already created.
                        Return False
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            Log("Error: Unable to create database template.")
            Log(ex.ToString())
            Return False
        End Try
    End Function

    Public Function BackupSettings(SystemName As String, MasterBackupDir As String) As Boolean
        Log("INFO: Backing up configuration data for " & SystemName & " Location=" & MasterBackupDir)

        Dim Dir As String
        Dim backupDay As Date = Today
        Dim dateS As String = Format$(backupDay, "yyyy_MM_dd")
        If CreateDirectory(MasterBackupDir) Then
        Else
            Return False
        End If
        ' Each backup goes into MasterBackupDir\yyyy_MM_dd for today, so several backups on one
        ' day overwrite each other's files.
        Dir = MasterBackupDir & "\" & dateS
        If CreateDirectory(Dir) Then
        Else
            Return False
        End If
        'Backup current settings
        CreateDirectory(Dir & "\" & SystemName)
        If backupDay.DayOfWeek = DayOfWeek.Sunday Then
            'Backup old settings
        End If
        ' Each copy failure is only logged, and the function still returns True once the dated
        ' folder exists. Shared config files go into the dated folder, and SystemName's own files
        ' go into its subfolder.
        BackupFile(configDir & "\schemas.conf", Dir & "\schemas.conf")
        BackupFile(configDir & "\restricted.txt", Dir & "\restricted.txt")
        BackupFile(configDir & "\ixlaria_context.conf", Dir & "\ixlaria_context.conf")
        BackupFile(configDir & "\FENNOTIX.ini", Dir & "\FENNOTIX.ini")
        BackupFile(configDir & "\UCConfig.ini", Dir & "\UCConfig.ini")
        BackupFile(configDir & "\trustedIP.txt", Dir & "\trustedIP.txt")
        BackupFile(configDir & "\compute.csv", Dir & "\compute.csv")
        BackupFile(configDir & "\branches.tmpl", Dir & "\branches.tmpl")
        BackupFile(configDir & "\FENNOTIX_Config.db3", Dir & "\FENNOTIX_Config.db3")
        BackupFile(configDir & "\GraphDataV.db3", Dir & "\GraphDataV.db3")
        BackupFile(configDir & "\GraphDataV.sql", Dir & "\GraphDataV.sql")
        BackupFile(configDir & "\version.txt", Dir & "\version.txt")
        BackupFile(configDir & "\cats.txt", Dir & "\cats.txt")
        BackupFile(configDir & "\jqsproc.txt", Dir & "\jqsproc.txt")
        BackupFile(configDir & "\" & SystemName & "\config.ini", Dir & "\" & SystemName & "\config.ini")
        BackupFile(configDir & "\" & SystemName & "\branches.tmpl", Dir & "\" & SystemName & "\branches.tmpl")
        BackupFile(configDir & "\" & SystemName & "\compute.csv", Dir & "\" & SystemName & "\compute.csv")
        ' Today's folder is under 7 days old, so the Sunday pruning never removes the backup just
        ' written.
        If backupDay.DayOfWeek = DayOfWeek.Sunday Then
            'Clean up older settings after backing one up
            CleanupBackupDir(MasterBackupDir)
        End If
        Return True
    End Function

    Public Function CleanupBackupDir(ByRef Dir As String) As Boolean
        ' The date is the first yyyy_MM_dd pattern in the full path, so a date-like parent folder
        ' name would be matched instead of the backup folder's own name.
        For Each d As String In IO.Directory.GetDirectories(Dir)
            Dim match As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(d, "(\d{4}_\d{2}_\d{2})")
            If match.Success Then
                Dim backupDate As Date
                Dim dateS As String
                Dim dateS2 As String
                Dim dtfi As System.Globalization.DateTimeFormatInfo
                dateS2 = match.Groups(0).Value
                dateS = match.Groups(0).Value
                dateS = System.Text.RegularExpressions.Regex.Replace(dateS2, "_", "/")
                dtfi = New System.Globalization.DateTimeFormatInfo()
                dtfi.ShortDatePattern = "yyyy/MM/dd"
                ' Underscores become slashes to fit the yyyy/MM/dd pattern. Text that is not a
                ' real date, such as month 13, throws, and this function does not catch that
                ' exception.
                backupDate = Convert.ToDateTime(dateS, dtfi)
                ' Folders under 7 days old are kept. From 7 to 30 days only Sunday folders are
                ' kept, and past 30 days all are deleted. Example: a Monday folder 8 days old is
                ' deleted, a Sunday folder 20 days old is kept, and a Sunday folder 31 days old is
                ' deleted.
                If Date.Today.Subtract(backupDate).Days >= 7 Then
                    'Keep Sunday backups of the last 30 days
                    If Not backupDate.DayOfWeek = DayOfWeek.Sunday Or Date.Today.Subtract(backupDate).Days > 30 Then
                        'Delete dir
                        Try
                            IO.Directory.Delete(d, True)
                        Catch ex As Exception
                            Log("Error: Unable to clean up old backups in: " & d)
                            Log(ex.ToString())
                            ' The first failed delete stops the scan and returns False, leaving
                            ' the remaining folders for a later run.
                            Return False
                        End Try
                    End If
                Else
                    'Don't mess with these file, it'll deal with them later
                End If
            End If
        Next
        Return True
        'Clean up old backups
        'Get all backup directories
        'Go over each backup directory
        'Strip off the date from it
        'Compare with today's date and process per logic

    End Function

    Public Function CreateDirectory(Dir As String) As Boolean
        Dim result As Boolean = True
        ' An existing folder counts as success. Directory.CreateDirectory also builds any missing
        ' parent folders.
        If IO.Directory.Exists(Dir) Then
        Else
            Try
                IO.Directory.CreateDirectory(Dir)
            Catch ex As Exception
                Log("Error:  Unable to create backup directory: " & Dir)
                result = False
            End Try
        End If
        Return result
    End Function

    Public Function getDBDates(Dir As String) As List(Of String)
        Dim listOfDates As New List(Of String)
        Dim dateS As String
        Dim match As System.Text.RegularExpressions.Match
        If IO.Directory.Exists(Dir) Then
            For Each d In IO.Directory.GetFiles(Dir, "*.db3")
                ' Dates are taken from the full path, and each distinct yyyy_MM_dd string is
                ' listed once.
                match = System.Text.RegularExpressions.Regex.Match(d, "(\d{4}_\d{2}_\d{2})")
                If match.Success Then
                    dateS = match.Groups(0).Value
                    Try
                        If listOfDates.Contains(dateS) Then
                        Else
                            listOfDates.Add(dateS)
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Next
        End If
        ' Sorting the strings gives chronological order because the format is fixed-width with the
        ' year first.
        listOfDates.Sort()
        Return listOfDates
    End Function

    Public Function removeDir(Path As String) As Boolean
        Dim result As Boolean = True
        If IO.Directory.Exists(Path) Then
            For Each f As String In IO.Directory.GetFiles(Path, "*.*", IO.SearchOption.AllDirectories)
                Dim fis As IO.FileInfo
                Try
                    'Clear the read only if necessary
                    Dim file As New System.IO.FileInfo(f)
                    ' Only read-only files are deleted one by one, after their flag is cleared;
                    ' Xor flips the bit, which clears it because it was just found set. All other
                    ' files are left for the recursive DeleteDirectory below.
                    If (file.Attributes And IO.FileAttributes.Directory) <> _
                        IO.FileAttributes.Directory Then
                        fis = New System.IO.FileInfo(f)
                        'and if it is read only
                        If (fis.Attributes And IO.FileAttributes.ReadOnly) > 0 Then
                            'remove the flag from the attributes
                            fis.Attributes = fis.Attributes Xor IO.FileAttributes.ReadOnly
                            'And finally delete the file
                            System.IO.File.Delete(f)
                        Else
                        End If
                    End If
                Catch ex As Exception
                    Log("Info: Unable to delete file=" & f)
                End Try
            Next
            Try
                ' Any failure is only logged, and the result is True either way.
                My.Computer.FileSystem.DeleteDirectory(Path, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
                Log("Info: Unable to clean up dir=" & Path)
            End Try
        End If
        Return result
    End Function

    Public Function getNextDriveLetter() As String
        Dim drive As System.IO.DriveInfo
        Dim listOfLetters As New List(Of String)
        ' Candidates run from D up to Y, since the loop stops one short of Z. A to C are never
        ' offered.
        Dim i As Integer = Convert.ToInt16("D"c)
        Dim lastLetter As Integer = Convert.ToInt16("Z"c)
        Dim letter As Char
        For j As Integer = i To lastLetter - 1
            letter = ChrW(j)
            listOfLetters.Add(letter.ToString)
        Next
        ' Each drive's root name starts with its letter, so E:\ removes E. Example: with C, D and
        ' E in use, F is returned.
        Dim drives() As System.IO.DriveInfo = System.IO.DriveInfo.GetDrives()
        'Eliminate all letters that currently have drives asigned to them
        For Each drive In drives
            'I don't use "ImDisk" name as a criterium here since if the SP auto generates one it may change the name
            listOfLetters.Remove(drive.Name.Substring(0, 1).ToUpper)
        Next
        If listOfLetters.Count > 0 Then
            Return listOfLetters.Item(0)
        End If
        ' When all of D to Y are taken, "" is returned, which InitializeVariables treats as no
        ' drive found.
        Return ""
    End Function

    Public Function BackupFile(source As String, destination As String) As Boolean
        Try
            ' The destination is overwritten. A missing source or folder is logged and returns
            ' False.
            IO.File.Copy(source, destination, True)
        Catch ex As Exception
            Log("Error:  Unable to backup file: " & source & " to " & destination)
            Return False
        End Try
        Return True
    End Function

    Public Function BackupDBFile(sourceFile As String, destDir As String, _
                                 Optional force As Boolean = False, _
                                 Optional restartIxlaria As Boolean = False, _
                                 Optional clearState As Boolean = False) As Boolean
        Dim destFile As String = ""
        Dim sourceDate As Date = Nothing
        Dim backupDate As Date = Nothing
        Dim match As System.Text.RegularExpressions.Match

        ' A missing source returns False before anything is created.
        If Not IO.File.Exists(sourceFile) Then
            Return False
        End If
        ' Folder creation failures are not checked here. They surface later as a copy exception.
        CreateDirectory(destDir)
        destFile = destDir & "\" & IO.Path.GetFileName(sourceFile)
        Try
            'Get date from the sourceDB file
            match = System.Text.RegularExpressions.Regex.Match(sourceFile, "(\d{4}_\d{2}_\d{2})")
            ' The date is read from the source path. Date-like text that is not a valid date makes
            ' the function return False.
            If match.Success Then
                Dim dateS As String
                Dim dateS2 As String
                Dim dtfi As System.Globalization.DateTimeFormatInfo
                dateS2 = match.Groups(0).Value
                dateS = match.Groups(0).Value
                dateS = System.Text.RegularExpressions.Regex.Replace(dateS2, "_", "/")
                dtfi = New System.Globalization.DateTimeFormatInfo()
                dtfi.ShortDatePattern = "yyyy/MM/dd"
                sourceDate = Convert.ToDateTime(dateS, dtfi)
            End If
        Catch ex As Exception
            Return False
        End Try
        'Assume the DB file modify date if today is the backup date
        'Only backup if we don't already have the file on the disk
        If Not force And (Date.Today.Subtract(sourceDate).Days <= 0) Then
            ' Without force, a file dated today or later is skipped and reported as done. With no
            ' date in the name, sourceDate stays at its minimum value, the gap is large, and the
            ' copy goes ahead.
            Return True
        End If
        'Get teh source file time if available
        Try
            ' From here on, sourceDate is the file's last write time, compared against that of the
            ' backup copy.
            sourceDate = IO.File.GetLastWriteTime(sourceFile)
        Catch
        End Try
        If IO.File.Exists(destFile) Then
            'Get the destination file time if available
            backupDate = IO.File.GetLastWriteTime(destFile)
        End If

        ' Copies when forced, when no backup exists, or when the source was written after the
        ' backup. backupDate stays at its minimum value when there is no backup.
        If (force Or Not IO.File.Exists(destFile) Or sourceDate > backupDate) Then
            Try
                If restartIxlaria Then
                    If IXLARIAProcessesRunning() Then
                        stopIxlariaProcesses()
                        ' This waits at most 30 × 10 s = 5 minutes, then copies even if IXLARIA
                        ' processes are still running.
                        Dim maxCount As Integer = 30
                        Dim count As Integer = 0
                        Do
                            If Not IXLARIAProcessesRunning() Then
                                Exit Do
                            End If
                            Log("INFO:  Waiting for IXLARIA processes to stop.")
                            System.Threading.Thread.Sleep(10000)
                            count += 1
                        Loop Until count = maxCount
                    End If
                End If
                Log("Info: backup RAM sourceFile=" & sourceFile & " destFile=" & destFile)
                ' Copying first to a .tmp beside the target means the existing backup is replaced
                ' only after a complete copy exists.
                IO.File.Copy(sourceFile, destFile & ".tmp", True)
                System.Threading.Thread.Sleep(2000)
            Catch ex As Exception
                Log("Error:  Unable to backup db file: " & sourceFile & " to " & destDir)
                Log(ex.ToString())
                Return False
            End Try
            Try
                Try
                    If IO.File.Exists(destFile) Then
                        ' A failed delete is logged, but the rename is still attempted, and it
                        ' throws if the old file is still there.
                        IO.File.Delete(destFile)
                    End If
                Catch ex As Exception
                    Log("Error:  Unable to remove old db file: " & destFile)
                End Try
                My.Computer.FileSystem.RenameFile(destFile & ".tmp", IO.Path.GetFileName(destFile))
                If clearState Then
                    'Only for G2
                    Dim queueFile As String
                    Dim dateS As String = Format(Now, "yyyy-MM-dd")
                    Dim server As String = ""
                    Dim devType As String = "OSV"
                    Dim ar As String()
                    ' The queue file name comes from the source file name split on underscores.
                    ' Example: srv1_RG plus a date and .db3 gives server srv1 and devType RG.
                    ' Fewer than three parts keep server empty and devType OSV. The type test is
                    ' unanchored, so any second part containing a listed code is taken whole.
                    ar = Split(IO.Path.GetFileName(sourceFile), "_")
                    If ar.Length > 2 Then
                        server = ar(0)
                        If System.Text.RegularExpressions.Regex.IsMatch(ar(1).ToUpper, "(RG|OSS|OSB|OSUC|HMS|XPR|PH)") Then
                            devType = ar(1).ToUpper
                        End If
                    End If
                    ' dateS is today's date with dashes, not the database's own date.
                    queueFile = configBaseDir & "\Queue\FileAgent_" & server & "_" & devType & "_Pending_daily-entries_" & dateS & ".fa"
                    Try
                        ' File.Create returns an open stream, and Dispose closes it at once,
                        ' leaving an empty file.
                        IO.File.Create(queueFile).Dispose()
                    Catch ex As Exception
                        Log("Modgeneral: Unable to create queue file: " & queueFile)
                    End Try
                End If
            Catch ex As Exception
                Log("Error:  Unable to rename db file: " & destFile)
                Log(ex.ToString())
                Return False
            End Try
        End If
        Return True
    End Function

    Public Function BackupDBFiles(sourceDir As String, destDir As String) As Boolean
        Dim processFile As Boolean = False

        Log("Backing up database from from RAM drive to physical drive.")

        ' A missing sourceDir is skipped without any further log entry.
        If IO.Directory.Exists(sourceDir) Then
            For Each f As String In IO.Directory.GetFiles(sourceDir, "*.db3")
                ' This is a forced copy of every .db3, without stopping IXLARIA or writing queue
                ' files; per-file results are not checked.
                BackupDBFile(f, destDir, True, False, False)
            Next
        End If
    End Function

    Public Function AgeRAMDBFiles(Dir As String, CleanDays As Integer) As Boolean
        Log("INFO: Aging Databases in RAM drive location=" & Dir)
        If IO.Directory.Exists(Dir) Then
            Dim d As New IO.DriveInfo(IO.Path.GetPathRoot(Dir))
            ' The fraction of the RAM drive in use, measured once before this pass deletes
            ' anything. Example: 2 GB free of 16 GB gives 0.875.
            Dim RAMDriveUsage As Double = 1 - d.AvailableFreeSpace / d.TotalSize
            Dim processFile As Boolean
            Dim match As System.Text.RegularExpressions.Match
            Dim age As Integer

            Log("Current RAMDriveUsage=" & RAMDriveUsage)

            For Each f As String In IO.Directory.GetFiles(Dir, "*.db3")
                processFile = False
                age = 0
                match = System.Text.RegularExpressions.Regex.Match(f, "(\d{4}_\d{2}_\d{2})")
                If match.Success Then
                    Dim dateS As String
                    Dim dateS2 As String
                    Dim backupDate As Date
                    Dim dtfi As System.Globalization.DateTimeFormatInfo
                    dateS2 = match.Groups(0).Value
                    dateS = match.Groups(0).Value
                    dateS = System.Text.RegularExpressions.Regex.Replace(dateS2, "_", "/")
                    dtfi = New System.Globalization.DateTimeFormatInfo()
                    dtfi.ShortDatePattern = "yyyy/MM/dd"
                    backupDate = Convert.ToDateTime(dateS, dtfi)
                    age = Date.Today.Subtract(backupDate).Days
                    ' Deletes files whose name date is more than CleanDays old. Names without a
                    ' date are never aged here.
                    If (age - CleanDays) > 0 Then
                        processFile = True
                    End If
                End If
                If processFile Then
                    Try
                        Log("Aging RAM database file: " & f & " Age=" & age & " days, cleandays=" & CleanDays)
                        IO.File.Delete(f)
                        ' SQLite keeps -shm and -wal companion files beside a database in WAL
                        ' mode, and they are removed along with it.
                        If IO.File.Exists(f & "-shm") Then
                            IO.File.Delete(f & "-shm")
                        End If
                        If IO.File.Exists(f & "-wal") Then
                            IO.File.Delete(f & "-wal")
                        End If
                    Catch ex As Exception
                        Log("Warning: Unable to clean up dbfile=" & f)
                        Log(ex.ToString)
                    End Try
                Else
                End If
            Next
            ' While usage stays above RAMDriveUsageThreshold, the pass repeats with one day less.
            ' Example: CleanDays 3, threshold 0.8 and usage 0.9 first remove files older than 3
            ' days. The recursive call re-measures, and if usage is still above 0.8 it removes
            ' files older than 2 days, down to CleanDays 0, which removes every dated file before
            ' today.
            If RAMDriveUsage > RAMDriveUsageThreshold Then
                CleanDays = CleanDays - 1
                If CleanDays >= 0 Then
                    AgeRAMDBFiles(Dir, CleanDays)
                End If
            Else
            End If
        End If

    End Function


    Public Function AgeDBFiles(Dir As String, Mode As DBPartition, CleanDays As Integer, SystemName As String) As Boolean
        Log("INFO: Aging Databases in " & Dir & " DBPartition=" & Mode)
        If IO.Directory.Exists(Dir) Then
            Dim files() As String
            files = IO.Directory.GetFiles(Dir, "*.db3")
            For Each f As String In files
                Dim processFile As Boolean = False
                Dim keep As Integer = 0
                Dim age As Integer = 0
                ' Weekly partitions keep files 7 days longer. Example: with CleanDays 30, a file
                ' dated 38 days ago is deleted, since 38 - 30 = 8 > 7, while one dated 37 days ago
                ' is kept.
                If Mode = DBPartition.ByWeekByDevice Then
                    keep = 7
                End If
                Dim match As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(f, "(\d{4}_\d{2}_\d{2})")
                If match.Success Then
                    Dim dateS As String
                    Dim dateS2 As String
                    Dim backupDate As Date
                    Dim dtfi As System.Globalization.DateTimeFormatInfo
                    dateS2 = match.Groups(0).Value
                    dateS = match.Groups(0).Value
                    dateS = System.Text.RegularExpressions.Regex.Replace(dateS2, "_", "/")
                    dtfi = New System.Globalization.DateTimeFormatInfo()
                    dtfi.ShortDatePattern = "yyyy/MM/dd"
                    backupDate = Convert.ToDateTime(dateS, dtfi)
                    age = Date.Today.Subtract(backupDate).Days
                    If (age - CleanDays) > keep Then
                        processFile = True
                    End If
                Else
                    ' Undated names ending in _files.db3 are never aged. Other undated files are
                    ' aged by last write time, without the weekly extra days.
                    If f.ToLower.EndsWith("_files.db3") Then
                        Continue For
                    End If
                    Dim fileI As IO.FileInfo = New IO.FileInfo(f)
                    age = Date.Today.Subtract(fileI.LastWriteTime).Days
                    If age > CleanDays Then
                        processFile = True
                    End If
                End If
                If processFile Then
                    Try
                        Log("Aging database file: " & f & " Age=" & age & " days, cleandays=" & CleanDays)
                        IO.File.Delete(f)
                        If IO.File.Exists(f & "-shm") Then
                            IO.File.Delete(f & "-shm")
                        End If
                        If IO.File.Exists(f & "-wal") Then
                            IO.File.Delete(f & "-wal")
                        End If
                    Catch ex As Exception
                        ' A failed delete is logged and the loop continues with the next file.
                        Log("Warning: Unable to clean up dbfiles from " & Dir)
                        Log(ex.ToString)
                    End Try
                End If

            Next
            'Eliminate older db files

        End If
    End Function

    Public Function handleContextFile() As Boolean
        If IO.File.Exists(configDir & "\ixlaria_context.conf") Then
            Try
                ' getContexts clears both tables before parsing, so a readable file replaces any
                ' earlier contexts. A missing file leaves the tables as they were.
                getContexts(configDir & "\ixlaria_context.conf")
            Catch ex As Exception
                Log(ex.ToString)
            End Try
        End If
        ' With multi-context support off, or when the file gave no IXLARIA entries, a single CTX1
        ' context takes every non-UC type. The UC table is reset the same way, on its own
        ' condition.
        If MultiCTXSupport = False Or IXLARIAContextTable.Count = 0 Then
            Log("Setting base context for IXLARIA. " & MultiCTXSupport & ":" & IXLARIAContextTable.Count)
            IXLARIAContextTable.Clear()
            IXLARIAContextTable.Add("CTX1", "H8K,RG,PH,OSB,OSS")
        End If
        If MultiCTXSupport = False Or UCContextTable.Count = 0 Then
            Log("Setting base context for PELDARIO. " & MultiCTXSupport & ":" & UCContextTable.Count)
            UCContextTable.Clear()
            UCContextTable.Add("CTX1", "OSUC,XPR,HMS")
        End If
    End Function


    Public Function getContexts(ctxFile As String) As Boolean
        Dim result As Boolean = False

        Try
            Dim lines() As String = IO.File.ReadAllLines(ctxFile)
            Dim arLine() As String
            Dim ctxList As Hashtable
            ' ctxList spans all lines, so each device type goes to the first context that lists it
            ' and is ignored in later ones.
            ctxList = New Hashtable
            IXLARIAContextTable.Clear()
            UCContextTable.Clear()
            For Each l In lines
                'Parse a line. e.g the line should look as follows
                'CTX1=H8K,RG,PH,OSS,OSV
                'Lines starting with "#" are comments
                If l.StartsWith("#") Then
                    Continue For
                End If
                arLine = Split(l, "=")
                If arLine.Length = 2 Then 'We should have Key=Value
                    Dim key As String = arLine(0).Trim.ToUpper
                    Dim value As String = arLine(1).Trim
                    Dim devList As String = ""
                    Dim ucDevList As String = ""
                    ' The key pattern is unanchored, so CTX10 or XCTX3 also pass, and the whole
                    ' upper-cased key is stored.
                    If System.Text.RegularExpressions.Regex.IsMatch(key, "CTX[1-8]") Then
                        If Not value = "" Then
                            Dim ar() As String = Split(value, ",")
                            For Each v In ar
                                v = v.Trim.ToUpper
                                ' v is upper-cased first, and IsDefined then needs an exact,
                                ' case-sensitive member name.
                                If System.Enum.IsDefined(GetType(DeviceType), v) Then
                                    If ctxList.ContainsKey(v) Then
                                        Continue For
                                    Else
                                        ctxList.Add(v, "")
                                    End If
                                    ' OSV is recorded as H8K, after the duplicate check on the
                                    ' original name.
                                    If v = "OSV" Then
                                        v = "H8K"
                                    End If
                                    ' OSUC, HMS and XPR go to the UC table and all other known
                                    ' types to the IXLARIA table, both under the same context key.
                                    Select Case CType(System.Enum.Parse(GetType(DeviceType), v.ToUpper), DeviceType)
                                        Case DeviceType.OSUC, DeviceType.HMS, DeviceType.XPR
                                            If ucDevList = "" Then
                                                ucDevList = v
                                            Else
                                                ucDevList = ucDevList & "," & v
                                            End If
                                        Case Else
                                            If devList = "" Then
                                                devList = v
                                            Else
                                                devList = devList & "," & v
                                            End If
                                    End Select
                                End If
                                'Unknown device types are dropped. We can't support what we don't know about
                            Next
                            If Not devList = "" Then
                                ' Hashtable.Add throws on a repeated key, such as CTX1 on two
                                ' lines, and the catch then returns False with the tables only
                                ' partly filled. Example: CTX2=RG, OSUC ,foo,OSV gives IXLARIA
                                ' CTX2 = RG,H8K and UC CTX2 = OSUC.
                                IXLARIAContextTable.Add(key, devList)
                            End If
                            If Not ucDevList = "" Then
                                UCContextTable.Add(key, ucDevList)
                            End If

                        End If
                    End If
                End If
            Next
            result = True
        Catch ex As Exception
            Log(ex.ToString)
        End Try
        Return result
    End Function

    Public Function startService(servicename As String) As Boolean
        Dim sc As New System.ServiceProcess.ServiceController(servicename)

        Try
            Log("Starting " & servicename & " Services...")
            sc.Refresh()
            ' A service that is already running is left alone and reported as success.
            If Not sc.Status = System.ServiceProcess.ServiceControllerStatus.Running Then
                Dim timeout As TimeSpan = TimeSpan.FromMinutes(15)
                sc.Start()
                sc.Refresh()
                Log("Starting " & servicename & " Services... Status:" & sc.Status.ToString)
                ' WaitForStatus throws a timeout exception after 15 minutes, which the catch turns
                ' into False. Other failures, such as an unknown service name, also return False.
                sc.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Running, timeout)
                Log("Started " & servicename & " Services... Status:" & sc.Status.ToString)
            Else
            End If
            sc.Refresh()
            Log("INFO -- Current status of the File Agent service (Running): " &
                System.ServiceProcess.ServiceControllerStatus.Running.ToString)
            Return True
        Catch ex As Exception
            Log("Start service=" & servicename & " message=" & ex.Message)
            Return False
        End Try
    End Function

    Public Function stopService(servicename As String) As Boolean
        Try
            Log("Stopping " & servicename & " Services...")
            Dim sc As New System.ServiceProcess.ServiceController(servicename)
            sc.Refresh()
            'If the service does not exist this will cause an error
            If sc.Status = System.ServiceProcess.ServiceControllerStatus.Stopped Or sc.Status = System.ServiceProcess.ServiceControllerStatus.StopPending Then
            Else
                ' Stop is skipped when the service is already stopped or stopping. Otherwise the
                ' wait has no timeout and blocks until the service reports Stopped.
                sc.Stop()
                sc.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Stopped)
            End If
            sc.Refresh()
        Catch ex As Exception
            ' Errors are only logged, so restartFileAgent still goes on to start the service.
            Log("Stop service=" & servicename & " message=" & ex.Message)
        End Try
    End Function

    Public Sub writeFile(filename As String, array As String())
        Try
            ' Replaces the file's contents, and failures are logged instead of raised.
            IO.File.WriteAllLines(filename, array)
        Catch ex As Exception
            Log("WARNING: Unable to write to " & filename & ".")
            Log(ex.ToString)
        End Try
    End Sub

    Public Sub Log(s As String)
        ' The log lives in configDir as it stands at call time. The timestamp has month, day and
        ' ten-thousandths of a second but no year.
        Dim ixlariaMonitorLogFile As String = configDir & "\IxlariaMonitor.log"
        Dim ixlariaMonitorLogEntry As String = Format(Now, "MM-dd HH:mm:ss-ffff") & " -- " & s

        If IO.File.Exists(ixlariaMonitorLogFile) Then
            ' A read-only log is made writable. If clearing the attribute fails, the file is
            ' deleted instead, and an exception from that delete is not caught and reaches the
            ' caller.
            If Not (System.IO.File.GetAttributes(ixlariaMonitorLogFile) And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly Then
            Else
                Try
                    System.IO.File.SetAttributes(ixlariaMonitorLogFile, System.IO.FileAttributes.Normal)
                Catch ex As Exception
                    System.IO.File.Delete(ixlariaMonitorLogFile)
                End Try
                ' The 2 second pause follows every attribute change or delete, delaying the caller
                ' each time.
                System.Threading.Thread.Sleep(2000)
            End If
        Else
        End If

        Try
            ' Append failures are swallowed, since Log has no other place to report them.
            IO.File.AppendAllText(ixlariaMonitorLogFile, ixlariaMonitorLogEntry & vbCrLf)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub syslogEvent(input As String)
        Dim syslogFile As String = configBaseDir + "\FADE\Log\syslog.txt"
        Dim syslogEntry As String = Format(Now, "MM-dd HH:mm:ss-ffff") + " -- " + input
        If IO.File.Exists(syslogFile) Then
            ' Once the file passes 3,000,000 bytes it is deleted, so the next entry starts a new
            ' file with no older copy kept.
            If FileLen(syslogFile) > 3000000 Then
                IO.File.Delete(syslogFile)
                System.Threading.Thread.Sleep(2000)
            End If
        Else
        End If
        Try
            ' Write failures are reported to IxlariaMonitor.log through Log.
            IO.File.AppendAllText(syslogFile, syslogEntry + vbCrLf)
        Catch ex As Exception
            Log("WARNING: Unable to write to syslog.")
            Log(ex.ToString)
        End Try
    End Sub
End Module
