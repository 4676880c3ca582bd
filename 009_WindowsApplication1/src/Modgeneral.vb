' Removes a server installation and its supporting tools from a Windows machine.
' InitializeVariables reads install paths, uninstall commands and flags from the registry into
' module-level variables, and every later routine reads those variables, so it has to run first.
' The other routines stop services, run uninstallers and msiexec product-code removals, detach RAM
' disks, delete folders, the config tree, registry keys and local accounts. Almost every step sits
' in its own Try that logs or ignores the error and carries on, so one failed removal does not
' stop the rest. Progress goes to FormStatus: log appends lines to its list box, each step adds to
' its progress bar, and waits spin on Application.DoEvents so the form keeps responding.
Imports System.Text.RegularExpressions
Imports System.IO
Imports Microsoft.Win32
Imports System.Text
Imports System.IntPtr
Imports System.DirectoryServices
Imports System.ServiceProcess
Module Modgeneral
    ''' <summary>
    ''' Forms part of the registry key path used for ApacheInstallDir, so the server root is found
    ''' only when it is registered under this exact version subkey.
    ''' </summary>
    Private CurrentApacheVersion As String = "2.4.66"
    ''' <summary>
    ''' Returns the named value as text, or d when the read fails. Registry.GetValue yields Nothing
    ''' both for a missing key and for a missing value, and calling ToString on that throws; the
    ''' empty Catch turns that, and any access error, into the default. InitializeVariables passes
    ''' Nothing as d throughout, so a missing value reaches the caller as Nothing.
    ''' </summary>
    Public Function getRegistryValue(key As String, value As String, d As String) As String
        Dim returnval As String = d

        Try
            returnval = My.Computer.Registry.GetValue(key, value, Nothing).ToString()
        Catch ex As Exception
        End Try
        Return returnval

    End Function
    ''' <summary>
    ''' Fills the module-level paths, uninstall commands and flags that the other routines here
    ''' read. The registry view is chosen by IsAMD64, and quotes are stripped from the uninstall
    ''' strings. The install drive, program files folder and config folder are then rebuilt from the
    ''' InstallDrive value. Finally FENNOTIX.ini supplies the trace and backup folders.
    ''' </summary>
    Sub InitializeVariables()
        Dim _fennotix_install_drv As String = Nothing

        log("Gathering system information...")


        ' On a 64-bit processor the product keys live under Wow6432Node, so IsAMD64 selects that
        ' registry branch below and also the (x86) program files suffix used at the end of this
        ' method. When the variable holds anything else, IsAMD64 keeps whatever value it already
        ' had.
        If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64" Then
            ' This value does not last: progFilesDir is rebuilt further down from
            ' FENNOTIXInstallDrive, so the path later steps see comes from the install drive.
            progFilesDir = Environment.GetEnvironmentVariable("programfiles(x86)")
            'use Windows (x86) 64 bit version for path comparison.
            IsAMD64 = True
        End If

        ' Only major version 6 with minor version 1 sets IsSecurityRulesSupported. Version 6.1
        ' sets it, while 6.0, 6.2 or 10.0 fall through every case and leave the flag unchanged;
        ' the other cases have no body.
        Select Case Environment.OSVersion.Version.Major
            Case 3 'windows NT
            Case 4 'Windows 95, 98, NT4, 2000
            Case 5 ' Windows XP
            Case 6 '  Vista/7
                Select Case Environment.OSVersion.Version.Minor
                    Case 1 ' Windows 7
                        IsSecurityRulesSupported = True
                End Select
        End Select
        ' Both branches read the same set of values and differ only in the registry path, which on
        ' AMD64 runs through SOFTWARE\Wow6432Node. A missing value comes back as Nothing, and
        ' later steps that test a value against Nothing skip their work when it is missing.
        If IsAMD64 Then
            ' Kept in a local so that a missing InstallDrive can fall back to SystemDrive further
            ' down before it is copied to FENNOTIXInstallDrive.
            _fennotix_install_drv = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "InstallDrive", Nothing)
            FENNOTIXConfigDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "ConfigPath", Nothing)
            FENNOTIXInstallDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "InstallPath", Nothing)
            ' The ServerRoot read here is later joined directly to bin\httpd.exe and to ..\..\
            ' with no separator added, so it is used as a folder path that ends in a backslash.
            ApacheInstallDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Apache Software Foundation\Apache\" & CurrentApacheVersion, "ServerRoot", Nothing)
            ApacheUninstallString = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{DBD38FF7-0D91-4BCB-9EC8-628551B2DF1E}_is1", "UninstallString", Nothing)
            PHPInstallDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PHP", "InstallDir", Nothing)
            PHPUninstallString = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{F1AFFF20-7A40-402D-8B05-3C64AF14798D}_is1", "UninstallString", Nothing)
            SFTPBinDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\70DBC326-7505-4913-A0C1-C6BD87C1859D_is1", "InstallLocation", Nothing)
            SFTPUninstallString = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\70DBC326-7505-4913-A0C1-C6BD87C1859D_is1", "UninstallString", Nothing)
            BzipBinDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\GnuWin32\Bzip2", "InstallPath", Nothing)
            BzipUninstallString = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\Bzip2-1.0.5_is1", "UninstallString", Nothing)
            IxlariaPath = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\IXLARIA", "InstallDir", Nothing)
            ' On 64-bit, IXLARIA is also looked up under the native SOFTWARE key when the 32-bit
            ' view has no InstallDir. None of the other products has this fallback.
            If IxlariaPath = Nothing Then
                IxlariaPath = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\IXLARIA", "InstallDir", Nothing)
            End If
            PeldaRioPath = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\PELDARIO", "InstallDir", Nothing)
            FadePath = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\FADE", "InstallDir", Nothing)
            FADEUninstallString = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{572CF996-34CE-4DEB-83B0-2DA28D97A9E7}_is1", "UninstallString", Nothing)
            RGPath = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\RTT8700", "InstallDir", Nothing)
            PhonePath = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Phone", "InstallDir", Nothing)
            ' RTTPath comes from the InstallLocation of an uninstall entry rather than from a
            ' product key under SOFTWARE, and cleanupFolders deletes that folder near the end.
            RTTPath = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{466C4E6A-6136-4434-BA54-1C6EBCE5B3F9}_is1", "InstallLocation", Nothing)
            RTTUninstallString = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{466C4E6A-6136-4434-BA54-1C6EBCE5B3F9}_is1", "UninstallString", Nothing)
            FENNOTIXUninstallString = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{9C9705DD-D6BF-479A-AB2A-2F9F4919632F}_is1", "UninstallString", Nothing)
        Else
            _fennotix_install_drv = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallDrive", Nothing)
            FENNOTIXConfigDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "ConfigPath", Nothing)
            FENNOTIXInstallDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallPath", Nothing)
            ApacheInstallDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Apache Software Foundation\Apache\" & CurrentApacheVersion, "ServerRoot", Nothing)
            ApacheUninstallString = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{DBD38FF7-0D91-4BCB-9EC8-628551B2DF1E}_is1", "UninstallString", Nothing)
            PHPInstallDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\PHP", "InstallDir", Nothing)
            PHPUninstallString = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{F1AFFF20-7A40-402D-8B05-3C64AF14798D}_is1", "UninstallString", Nothing)
            SFTPBinDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\70DBC326-7505-4913-A0C1-C6BD87C1859D_is1", "InstallLocation", Nothing)
            SFTPUninstallString = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\70DBC326-7505-4913-A0C1-C6BD87C1859D_is1", "UninstallString", Nothing)
            BzipBinDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\GnuWin32\Bzip2", "InstallPath", Nothing)
            BzipUninstallString = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\Bzip2-1.0.5_is1", "UninstallString", Nothing)
            IxlariaPath = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\IXLARIA", "InstallDir", Nothing)
            PeldaRioPath = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\PELDARIO", "InstallDir", Nothing)
            FadePath = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\FADE", "InstallDir", Nothing)
            FADEUninstallString = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{572CF996-34CE-4DEB-83B0-2DA28D97A9E7}_is1", "UninstallString", Nothing)
            RGPath = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\RTT8700", "InstallDir", Nothing)
            PhonePath = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Phone", "InstallDir", Nothing)
            RTTPath = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{466C4E6A-6136-4434-BA54-1C6EBCE5B3F9}_is1", "InstallLocation", Nothing)
            RTTUninstallString = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{466C4E6A-6136-4434-BA54-1C6EBCE5B3F9}_is1", "UninstallString", Nothing)
            FENNOTIXUninstallString = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{9C9705DD-D6BF-479A-AB2A-2F9F4919632F}_is1", "UninstallString", Nothing)
        End If

        ' These are read directly rather than through getRegistryValue. If DisplayName is missing,
        ' the exception also skips the DeleteFlag read, leaving both variables as they were. If
        ' DisplayName exists but DeleteFlag does not, only ImDiskReg is set. The RAM disk step in
        ' UninstallThirdPartyApps runs only when ImDiskReg is set and ImDiskDeleteReg is not.
        Try
            ImDiskReg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\ImDisk", "DisplayName", Nothing).ToString()
            ImDiskDeleteReg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\ImDisk", "DeleteFlag", Nothing).ToString()
        Catch ex As Exception
        End Try

        If Not FADEUninstallString = Nothing Then
            FADEUninstallString = System.Text.RegularExpressions.Regex.Replace(FADEUninstallString, Chr(34), "")
        End If

        If Not ApacheUninstallString = Nothing Then
            ApacheUninstallString = System.Text.RegularExpressions.Regex.Replace(ApacheUninstallString, Chr(34), "")
        End If

        If Not PHPUninstallString = Nothing Then
            PHPUninstallString = System.Text.RegularExpressions.Regex.Replace(PHPUninstallString, Chr(34), "")
        End If

        If Not RTTUninstallString = Nothing Then
            RTTUninstallString = System.Text.RegularExpressions.Regex.Replace(RTTUninstallString, Chr(34), "")
        End If

        If Not BzipUninstallString = Nothing Then
            BzipUninstallString = System.Text.RegularExpressions.Regex.Replace(BzipUninstallString, Chr(34), "")
        End If


        If Not SFTPUninstallString = Nothing Then
            SFTPUninstallString = System.Text.RegularExpressions.Regex.Replace(SFTPUninstallString, Chr(34), "")
        End If


        If Not FENNOTIXUninstallString = Nothing Then
            FENNOTIXUninstallString = System.Text.RegularExpressions.Regex.Replace(FENNOTIXUninstallString, Chr(34), "")
        End If

        'FENNOTIX Server Drive Letter
        If _fennotix_install_drv = Nothing Then
            ' With no InstallDrive value, the server is taken to be on SystemDrive.
            _fennotix_install_drv = SystemDrive
        End If


        ' Later code appends paths that begin with a backslash, so this is used as a bare drive
        ' such as D:. That gives D:\Program Files (x86) on AMD64, D:\Program Files otherwise, and
        ' D:\LANTEBEX for the config folder.
        FENNOTIXInstallDrive = _fennotix_install_drv
        'FENNOTIX Server Drive for Directories with paths depending were appended to a system drive value.
        'Some XP Systems Program files paths were changed.
        'Make sure FENNOTIX does not go away from system drive This should not be the case
        progFilesDir = FENNOTIXInstallDrive & If(IsAMD64, "\Program Files (x86)", "\Program Files")
        ' The config path always becomes <install drive>\LANTEBEX, replacing the ConfigPath read from
        ' the registry above. RapidstatDir and the ini lookup below depend on it.
        FENNOTIXConfigDir = FENNOTIXInstallDrive & "\LANTEBEX"
        ' Derived from the rebuilt config path, so install drive D: gives D:\LANTEBEX\Rapidstat.
        RapidstatDir = FENNOTIXConfigDir & "\Rapidstat"

        Dim lines() As String
        Dim line As String
        ' Only lines with exactly one = are considered, and the key match ignores case and
        ' surrounding spaces. The line TraceDataSharePath = e:\traces sets TraceDirectory to
        ' e:\traces and BackupDirectory to E:\TM, which is the uppercased text before the first
        ' colon followed by :\TM. A value that itself contains = splits into three parts and is
        ' ignored. A later matching line overrides an earlier one, and a missing file leaves both
        ' values untouched.
        If File.Exists(FENNOTIXConfigDir & "\Config\FENNOTIX.ini") Then
            lines = System.IO.File.ReadAllLines(FENNOTIXConfigDir & "\Config\FENNOTIX.ini")
            For Each line In lines
                Dim vars() As String = Split(line, "=")
                If vars.Length = 2 AndAlso vars(0).Trim().ToLower() = "tracedatasharepath" Then
                    TraceDirectory = vars(1).Trim()
                    BackupDirectory = Split(TraceDirectory, ":")(0).ToUpper & ":\TM"
                End If
            Next
        End If


        log("Done.")
        ' Every step in this module adds a fixed amount to FormStatus.ProgressBar. The sum over a
        ' full run has to stay within the bar's Maximum, because setting Value above Maximum
        ' throws an ArgumentException.
        FormStatus.ProgressBar.Value += 5
    End Sub

    ''' <summary>
    ''' Starts a service if it is not running and waits up to 30 seconds for it to report Running.
    ''' </summary>
    Public Function startService(servicename As String) As Boolean
        Dim sc As System.ServiceProcess.ServiceController
        Try
            log("Starting " & servicename & " Services...")
            sc = New System.ServiceProcess.ServiceController(servicename)
            sc.Refresh()

            ' Status throws InvalidOperationException when no service has this name, and that case
            ' is logged as info rather than as a warning. WaitForStatus gives up after 30 seconds
            ' and throws, so a service that never reaches Running is logged as a warning.
            If sc.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                sc.Start()
                sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
            End If
            sc.Refresh()

        Catch ex As InvalidOperationException

            log("Info: Service " & servicename & " does not exist.")
        Catch ex As Exception
            log("Warning:  Unable to start service " & servicename)
        End Try

    End Function

    ''' <summary>
    ''' Stops the named service and reports whether the stop went through. A service already Stopped
    ''' or StopPending is left alone and counted as done. The InvalidOperationException branch logs
    ''' the service as missing and still returns True; only other exceptions return False.
    ''' UninstallThirdPartyApps uses this result to choose between removing the RAM disk driver and
    ''' restarting its service.
    ''' </summary>
    Public Function stopService(servicename As String) As Boolean

        Dim sc As System.ServiceProcess.ServiceController
        Try
            log("Stopping " & servicename & " Services...")

            sc = New System.ServiceProcess.ServiceController(servicename)
            sc.Refresh()
            ' A service in StopPending is not waited for, so it may still be stopping when this
            ' returns True. stopFENNOTIXServices covers this with a fixed 10 second pause after
            ' its stops.
            If Not (sc.Status = ServiceProcess.ServiceControllerStatus.Stopped Or _
                 sc.Status = ServiceProcess.ServiceControllerStatus.StopPending) Then
                sc.Stop()
                ' With no timeout, WaitForStatus blocks until the service reports Stopped, so a
                ' service that never stops holds up the caller and the form's message loop with
                ' it.
                sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped)
            End If
            sc.Refresh()
        Catch ex As InvalidOperationException

            log("Info: Service " & servicename & " does not exist.")
        Catch ex As Exception
            log("Warning:  Unable to stop service " & servicename)
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Stops the three services one after another, each handled and logged on its own, then pauses
    ''' 10 seconds whatever the outcome. The stopService results are not checked, so this returns
    ''' True even when a stop failed.
    ''' </summary>
    Public Function stopFENNOTIXServices() As Boolean
        log("Stopping FENNOTIX Services...")
        stopService("Ixlaria Monitor")
        stopService("Ixlaria File Agent")
        stopService("Apache2.4")
        wait(10, "Waiting for services to stop...")
        Application.DoEvents()
        log("All FENNOTIX Services stopped.")
        FormStatus.ProgressBar.Value += 5
        Return True


    End Function

    ''' <summary>
    ''' Pauses for interval seconds while keeping the form responsive. The loop spins on a Stopwatch
    ''' and calls Application.DoEvents on every pass, so repaints and any event handler on the form
    ''' can run in the middle of a step, and the CPU stays busy meanwhile. For example, wait(3)
    ''' loops until 3000 ms have elapsed. The multiplication is done in Integer, so an interval
    ''' above 2147483 overflows.
    ''' </summary>
    Public Sub wait(interval As Integer, Optional banner As String = Nothing)

        interval = interval * 1000
        If banner IsNot Nothing Then log(banner)
        Dim sw As New Stopwatch()
        sw.Start()
        Do While sw.ElapsedMilliseconds < interval
            ' Allows UI thread to process events
            Application.DoEvents()
        Loop
        sw.[Stop]()

    End Sub

    ''' <summary>
    ''' Removes the supporting tools one at a time, each inside its own Try, so a failure is logged
    ''' and the next removal still runs. One ProcessStartInfo is reused for every launch, so a
    ''' property set in one step carries into later launches unless that step sets it again;
    ''' UseShellExecute = False from the RAM disk step is an example. Each launch is waited on until
    ''' it exits. The method relies on progFilesDir, FENNOTIXInstallDir, FENNOTIXInstallDrive and
    ''' the uninstall strings set by InitializeVariables.
    ''' </summary>
    Public Sub UninstallThirdPartyApps()

        Dim proc As New Process
        Dim startInfo As New ProcessStartInfo()
        startInfo.WindowStyle = ProcessWindowStyle.Normal
        Try

            'Uninstall RTT Manager Utility First
            If File.Exists(progFilesDir & "\InstallShield Installation Information\{ECBD7495-5AE1-49DD-AF51-7023B0080C6A}\setup.exe") AndAlso _
            File.Exists(progFilesDir & "\InstallShield Installation Information\{ECBD7495-5AE1-49DD-AF51-7023B0080C6A}\setup.ini") Then
                log("Uninstalling Legacy RTT Manager Utility...")
                startInfo.FileName = progFilesDir & "\InstallShield Installation Information\{ECBD7495-5AE1-49DD-AF51-7023B0080C6A}\setup.exe"
                startInfo.Arguments = "-s -runfromtemp -l0x0009 -removeonly -f1""" & FENNOTIXInstallDrive & "\FENNOTIX\RTT\uninst_hiq.iss"""
                proc = Process.Start(startInfo)
                proc.WaitForExit()
                log("RTT Manager Utility uninstalled.")
            End If
        Catch ex As Exception
            log(ex.Message)
        End Try

        FormStatus.ProgressBar.Value += 5
        Try
            ' The folder's own Uninstall.exe runs with /S, and msiexec is then asked to remove two
            ' product codes. No exit code is checked, so each command runs whatever the previous
            ' one returned.
            If File.Exists(progFilesDir & "\7-Zip\Uninstall.exe") Then
                log("Uninstalling 7-Zip Utility...")
                startInfo.FileName = progFilesDir & "\7-Zip\Uninstall.exe"
                startInfo.Arguments = "/S"
                proc = Process.Start(startInfo)
                proc.WaitForExit()
                startInfo.FileName = "msiexec.exe"
                startInfo.WindowStyle = ProcessWindowStyle.Normal
                startInfo.Arguments = "/norestart /passive /x {23170F69-40C1-2701-0465-000001000000} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
                proc = Process.Start(startInfo)
                proc.WaitForExit()
                startInfo.Arguments = "/norestart /passive /x {23170F69-40C1-2701-0920-000001000000} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
                proc = Process.Start(startInfo)
                proc.WaitForExit()
                log("7-Zip uninstalled.")

            End If
        Catch ex As Exception
            log(ex.Message)
        End Try
        FormStatus.ProgressBar.Value += 5
        Try
            If File.Exists(progFilesDir & "\Openssh\Uninstall.exe") Then
                log("Uninstalling OpenSSH SFTP Service...")
                startInfo.FileName = progFilesDir & "\Openssh\Uninstall.exe"
                startInfo.Arguments = "/S"
                proc = Process.Start(startInfo)
                proc.WaitForExit()
                log("OpenSSH SFTP Service uninstalled.")

            End If
        Catch ex As Exception
            log(ex.Message)
        End Try
        FormStatus.ProgressBar.Value += 5
        Try
            ' BzipUninstallString had its quotes removed in InitializeVariables, which lets it
            ' serve directly as FileName. It is passed /SILENT /NORESTART, as are the other
            ' uninstall strings run in this module.
            If Not BzipUninstallString = Nothing Then
                log("Uninstalling Bzip Utility...")
                startInfo.WindowStyle = ProcessWindowStyle.Normal
                startInfo.FileName = BzipUninstallString
                startInfo.Arguments = "/SILENT /NORESTART"
                proc = Process.Start(startInfo)
                proc.WaitForExit()
                log("Bzip uninstalled.")

            End If
        Catch ex As Exception
            log(ex.Message)
        End Try
        FormStatus.ProgressBar.Value += 5
        ' Remove all temporary mount points created for Openssh chroot configuration for SFTP
        ' If it is not removed then we have a BUG 66 on SFTP - Cannot remove virtual disk.

        ' Remove all FENNOTIX external RAM disk(s) - Very important
        If Not ImDiskReg = Nothing And ImDiskDeleteReg = Nothing Then
            Try
                log("Removing FENNOTIX RAM drive(s)...")
                startInfo.WindowStyle = ProcessWindowStyle.Hidden
                startInfo.FileName = "imdisk.exe"
                startInfo.Arguments = "-l"
                ' RedirectStandardOutput requires UseShellExecute to be False. Both settings stay
                ' on startInfo for every later launch in this method.
                startInfo.UseShellExecute = False
                startInfo.RedirectStandardOutput = True
                proc = Process.Start(startInfo)
                ' Reading all the output before WaitForExit keeps the child process from blocking
                ' on a full output pipe while this thread waits for it to exit.
                Dim strOutput As String = proc.StandardOutput.ReadToEnd
                proc.WaitForExit()
                Dim strArry() As String = New String() {}
                ' The listing is split on CRLF, and each line whose trimmed text starts with
                ' \Device\ImDisk and a number marks a unit. For example, \Device\ImDisk2 gives
                ' deviceId 2, which is then queried on its own.
                strArry = Split(strOutput, vbCrLf)
                Dim line As String
                For Each line In strArry
                    ' detach starts False for each unit and becomes True only through the
                    ' letter-line rules in the loop below, so a unit whose details contain no line
                    ' ending in a letter stays attached.
                    Dim detach As Boolean = False
                    Dim am As System.Text.RegularExpressions.Match = Regex.Match(line.Trim, "^\\Device\\ImDisk(\d+)", RegexOptions.IgnoreCase)
                    If am.Success Then
                        Dim deviceId As String = am.Groups(1).Value
                        Dim driveLet As String = ""
                        startInfo.FileName = "imdisk.exe"
                        startInfo.Arguments = "-l -u " & deviceId
                        startInfo.UseShellExecute = False
                        startInfo.RedirectStandardOutput = True
                        proc = Process.Start(startInfo)
                        Dim strOutInst As String = proc.StandardOutput.ReadToEnd
                        proc.WaitForExit()
                        Dim strArryInst() As String = New String() {}
                        strArryInst = Split(strOutInst, vbCrLf)
                        Dim lineInst As String
                        For Each lineInst In strArryInst
                            ' Any trimmed line ending in a letter counts as a drive letter line,
                            ' and driveLet keeps the last one matched. The unit is detached when
                            ' the FENNOTIX.INFO marker is found, which exits the loop, or when the
                            ' ImDisk box is checked.
                            Dim am2 As System.Text.RegularExpressions.Match = Regex.Match(lineInst.Trim, "([A-Z])$", RegexOptions.IgnoreCase)
                            If am2.Success Then
                                driveLet = am2.Groups(1).Value.ToUpper
                                If File.Exists(driveLet & ":\FENNOTIX.INFO") Then
                                    detach = True
                                    Exit For
                                Else
                                    ' removeImDiskSW is cleared whenever a letter line's drive has
                                    ' no marker file, whether or not the checkbox then forces the
                                    ' detach.
                                    removeImDiskSW = False
                                    If FormMain.cbImDisk.Checked Then
                                        detach = True
                                    End If
                                End If
                            End If
                        Next

                        Try
                            ' Detach reuses startInfo with output redirection turned off, since
                            ' nothing is read from it. A 3 second pause follows before the exit
                            ' code is read. A non-zero code is only logged, so the loop moves on
                            ' to the next unit either way.
                            If detach Then
                                log("Detected FENNOTIX virtual disk=" & driveLet & ".  Removing it...")
                                startInfo.WindowStyle = ProcessWindowStyle.Hidden
                                startInfo.Arguments = "-D -u " & deviceId
                                startInfo.RedirectStandardOutput = False
                                proc = Process.Start(startInfo)
                                proc.WaitForExit()
                                wait(3)
                                If proc.ExitCode <> 0 Then
                                    log("Virtual disk removal returned non-zero status=" & proc.ExitCode)
                                End If
                            End If
                        Catch ex As Exception
                            log("Warning: Unable to remove RAM Disk: " & driveLet)
                        End Try
                    End If
                    'End of loop
                Next
            Catch ex As Exception
                ' An error outside the per-unit Try, such as the tool failing to start, ends the
                ' whole scan, and units not yet reached stay attached.
                log("Warning:  Not all virtual RAM disk(s) completely removed.")
            End Try
            ' if somehow one ram disk cannot be removed , we force uninstall ImDisk
            ' If it is not removed then we have a BUG 66 on SFTP - Cannot remove virtual disk.
            If FormMain.cbImDisk.Checked Then
                ' Apache service is stopped before the step to remove RAM drives,
                ' We attempt to uninstall imdisk only if imdiskservice can be stopped
                ' otherwise we leave the imdisk service file intact to avoid causing other damage by removing it.
                ' Customer problem and DB 405 occurs either as a stand alone customer problem or subsequently to having a problem with bug66
                ' Bug 66 was fixed most of teh time if the ram disk if completely uninstalled
                'This Bug 405 can be prevented if this bug 66 is prevented.
                If stopService("ImDskSvc") Then
                    wait(5)
                    Try
                        log("Uninstalling ImDisk...")
                        log("Unregistering ImDisk...")
                        startInfo.WindowStyle = ProcessWindowStyle.Hidden
                        startInfo.FileName = "rundll32.exe"
                        ' The driver is unregistered by rundll32 running setupapi's
                        ' InstallHinfSection on the DefaultUninstall section of imdisk.inf. A
                        ' non-zero exit code is logged but not acted on.
                        startInfo.Arguments = "setupapi.dll,InstallHinfSection DefaultUninstall 132 imdisk.inf"
                        startInfo.RedirectStandardOutput = False
                        proc = Process.Start(startInfo)
                        proc.WaitForExit()
                        If proc.ExitCode <> 0 Then
                            log("Unregister returned non-zero status=" & proc.ExitCode)
                        End If
                        log("ImDisk uninstalled.")
                    Catch ex As Exception
                        log(ex.Message)
                        log("Warning:  ImDisk not completely removed.")
                    End Try
                    ' This increment happens only when the driver removal path is taken, so the
                    ' bar's total for a run differs by 5 depending on that branch.
                    FormStatus.ProgressBar.Value += 5
                Else
                    startService("ImDskSvc")
                End If
            End If
        End If
        Try

            ' This stage runs only when ServerRoot was found. The server binary is first run with
            ' -k uninstall to remove its service registration, then after 3 seconds msiexec
            ' removes a product code, running processes with the name tested below are killed, and
            ' the uninstall string is run last.
            If Not ApacheInstallDir = Nothing Then
                log("Uninstalling Apache HTTP Server...")
                startInfo.WindowStyle = ProcessWindowStyle.Normal
                ' ApacheInstallDir is joined to bin\httpd.exe with no separator, so ServerRoot
                ' must end in a backslash: C:\Srv\ gives C:\Srv\bin\httpd.exe.
                startInfo.FileName = ApacheInstallDir & "bin\httpd.exe"
                startInfo.Arguments = " -k uninstall"
                proc = Process.Start(startInfo)
                proc.WaitForExit()
                wait(3)
                startInfo.WindowStyle = ProcessWindowStyle.Normal
                startInfo.FileName = "msiexec.exe"
                startInfo.Arguments = "/norestart /passive /x {85262A06-2D8C-4BC1-B6ED-5A705D09CFFC} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
                proc = Process.Start(startInfo)
                proc.WaitForExit()

                Dim AllProcessRunningOnComputer() As Process = Process.GetProcesses()
                For Each ComputerProcess As Process In AllProcessRunningOnComputer
                    If ComputerProcess.ProcessName = "ApacheMonitor" Then
                        log("Stopping process: " & ComputerProcess.ProcessName)
                        Try
                            ' Shell waits up to 5000 ms for taskkill itself to finish. HasExited
                            ' then decides whether Process.Kill is still needed. An error from
                            ' either call is logged with the full exception text, and the loop
                            ' goes on to the next process.
                            Shell("taskkill /F /PID " & ComputerProcess.Id, AppWinStyle.Hide, True, 5000)
                            If Not ComputerProcess.HasExited Then
                                ComputerProcess.Kill()

                            End If
                        Catch ex As Exception
                            log("ERROR:  Unable to stop " & ComputerProcess.ProcessName & "for some reason. Manually action may be required.")
                            log(ex.ToString())
                        End Try
                    End If
                Next
                ' The uninstall string is run only when one was found and the file still exists
                ' after the removals above.
                If Not ApacheUninstallString = Nothing AndAlso File.Exists(ApacheUninstallString) Then
                    startInfo.WindowStyle = ProcessWindowStyle.Normal
                    startInfo.FileName = ApacheUninstallString
                    startInfo.Arguments = "/SILENT /NORESTART"
                    proc = Process.Start(startInfo)
                    proc.WaitForExit()

                End If
                log("Apache uninstalled.")
            End If
        Catch ex As Exception
            log(ex.Message)
        End Try
        FormStatus.ProgressBar.Value += 5
        ' Seven fixed product codes are removed here whether or not PHPInstallDir was found, and
        ' msiexec exit codes are not read. WaitForExit(-1) waits with no time limit, the same as
        ' WaitForExit().
        Try
            startInfo.FileName = "msiexec.exe"
            startInfo.WindowStyle = ProcessWindowStyle.Normal
            log("Uninstalling PHP...")
            startInfo.Arguments = "/norestart /passive /x {16372200-4B55-4C94-97B4-D904B3EC42AB} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit(-1)
            startInfo.Arguments = "/norestart /passive /x {4C3E9904-F9DC-4233-A4EA-251E24E039FC}  /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit(-1)
            startInfo.Arguments = "/norestart /passive /x {F2C86A0B-9EC3-462B-AF76-638E7ED8A9ED} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit(-1)
            startInfo.Arguments = "/norestart /passive /x {0E82336E-5C77-4118-B0C3-30A5E05F28CE} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit(-1)
            startInfo.Arguments = "/norestart /passive /x {824B2D45-4C0C-469A-9BE4-A29408CCF6E8} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit(-1)


            startInfo.Arguments = "/norestart /passive /x {363973DB-33E3-4AA9-83DB-21401F78EFB9} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit(-1)
            startInfo.Arguments = "/norestart /passive /x {915B91B8-4001-4DCA-805C-177B29215643} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit(-1)
            ' As with the other uninstall strings, this one runs only when it was found and the
            ' file still exists after the MSI removals above.
            If Not PHPUninstallString = Nothing AndAlso File.Exists(PHPUninstallString) Then
                startInfo.WindowStyle = ProcessWindowStyle.Normal
                startInfo.FileName = PHPUninstallString
                startInfo.Arguments = "/SILENT /NORESTART"
                proc = Process.Start(startInfo)
                proc.WaitForExit()

            End If
            log("PHP Uninstalled.")

        Catch ex As Exception
            log(ex.Message)
        End Try


        ' The two increments add 15 in total for this stage.
        FormStatus.ProgressBar.Value += 10
        FormStatus.ProgressBar.Value += 5
    End Sub

    ''' <summary>
    ''' Removes the FENNOTIX packages by product code, then FADE and the RTT Manager.
    ''' </summary>
    Public Sub UninstallFENNOTIXApps()
        Dim proc As New Process
        Dim startInfo As New ProcessStartInfo()
        startInfo.WindowStyle = ProcessWindowStyle.Normal

        ' Each package is removed in its own Try with its own progress increment, so a failure to
        ' launch msiexec for one product still lets the next one run. The msiexec exit codes are
        ' never read. The /passive and /norestart switches show only a progress bar and hold off
        ' any restart.
        Try

            startInfo.FileName = "msiexec.exe"
            startInfo.WindowStyle = ProcessWindowStyle.Normal
            log("Uninstalling RG8700 Listener...")
            startInfo.Arguments = "/norestart /passive /x {360976A6-C9E1-4BEE-B4B0-9BFADCD9600A} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit()
            log("RG8700 Listener Uninstalled.")
        Catch ex As Exception
            log(ex.Message)
        End Try
        FormStatus.ProgressBar.Value += 5
        Try
            startInfo.FileName = "msiexec.exe"
            startInfo.WindowStyle = ProcessWindowStyle.Normal
            log("Uninstalling IXLARIA...")
            startInfo.Arguments = "/norestart /passive /x {57F5E512-F12E-4280-B7E7-3A07C6182633} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit()
            log("IXLARIA Uninstalled.")
        Catch ex As Exception
            log(ex.Message)
        End Try
        FormStatus.ProgressBar.Value += 5
        Try
            startInfo.FileName = "msiexec.exe"
            startInfo.WindowStyle = ProcessWindowStyle.Normal
            log("Uninstalling PELDARIO...")
            startInfo.Arguments = "/norestart /passive /x {F4498E66-6B11-4529-AB6E-E074A338B754} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit()
            log("PELDARIO Uninstalled.")
        Catch ex As Exception
            log(ex.Message)
        End Try
        FormStatus.ProgressBar.Value += 5
        Try
            startInfo.FileName = "msiexec.exe"
            startInfo.WindowStyle = ProcessWindowStyle.Normal
            log("Uninstalling FENNOTIX Monitor Service...")
            startInfo.Arguments = "/norestart /passive /x {3BD515E8-5725-476F-B70B-204322A73AF3} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit()
            log("FENNOTIX Monitor Service Uninstalled.")

        Catch ex As Exception
            log(ex.Message)
        End Try
        FormStatus.ProgressBar.Value += 5
        Try
            startInfo.FileName = "msiexec.exe"
            startInfo.WindowStyle = ProcessWindowStyle.Normal
            log("Uninstalling Ixlaria File Agent Service...")
            startInfo.Arguments = "/norestart /passive /x {5609586E-ABE8-4437-8447-EF6262425CE8} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit()
            log("FENNOTIX Ixlaria File Agent Uninstalled.")
        Catch ex As Exception
            log(ex.Message)
        End Try

        FormStatus.ProgressBar.Value += 5
        Try
            startInfo.FileName = "msiexec.exe"
            startInfo.WindowStyle = ProcessWindowStyle.Normal
            log("Uninstalling Phone Listener...")
            startInfo.Arguments = "/norestart /passive /x {03C1EEAC-E958-4EDF-A618-677D09EA93A6} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit()
            log("Phone Listener Uninstalled.")
        Catch ex As Exception
            log(ex.Message)
        End Try

        FormStatus.ProgressBar.Value += 5
        Try
            startInfo.FileName = "msiexec.exe"
            startInfo.WindowStyle = ProcessWindowStyle.Normal
            log("Uninstalling FADE...")
            startInfo.Arguments = "/norestart /passive /x {BB369D25-7349-432E-A8D1-080DFF87E679} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit(-1)
            startInfo.Arguments = "/norestart /passive /x {2D4D5C70-F123-4AFF-BD9B-5249A2A738D7} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit(-1)
            startInfo.Arguments = "/norestart /passive /x {64081A0A-2428-4A4E-A7BD-263915C1943B} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit(-1)
            startInfo.Arguments = "/norestart /passive /x {AA74BAB5-086B-454D-B522-1E089DD4BBA8} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit(-1)
            startInfo.Arguments = "/norestart /passive /x {3A8060CD-7DEA-4E94-AE12-1AE69DBE9B29} /l* """ & FENNOTIXInstallDir & "\Log\uninstall.log"""
            proc = Process.Start(startInfo)
            proc.WaitForExit(-1)

            ' If FADEUninstallString names a file that is missing, Process.Start throws and
            ' control passes to the outer Catch, which skips the folder delete and the log line
            ' below.
            If Not FADEUninstallString = Nothing Then
                startInfo.WindowStyle = ProcessWindowStyle.Normal
                startInfo.FileName = FADEUninstallString
                startInfo.Arguments = "/SILENT /NORESTART"
                proc = Process.Start(startInfo)
                proc.WaitForExit(-1)

            End If
            Try
                ' Directory.Exists returns False for a Nothing path, so a missing FadePath skips
                ' the delete. cleanupFolders tries this folder again later through removeDir.
                If Directory.Exists(FadePath) Then Directory.Delete(FadePath, True) ' Force Delete
            Catch ex As Exception
            End Try
            log("FADE Uninstalled.")
        Catch ex As Exception
            log(ex.Message)
        End Try

        FormStatus.ProgressBar.Value += 5
        Try
            ' This removes the RTT Manager through the uninstall string from its uninstall entry,
            ' separately from the legacy setup.exe removal in UninstallThirdPartyApps.
            If Not RTTUninstallString = Nothing Then
                log("Uninstalling RTT Manager Utility...")
                startInfo.WindowStyle = ProcessWindowStyle.Normal
                startInfo.FileName = RTTUninstallString
                startInfo.Arguments = "/SILENT /NORESTART"
                proc = Process.Start(startInfo)
                proc.WaitForExit()
                log("RTT Manager uninstalled.")

            End If
        Catch ex As Exception
            log(ex.Message)
        End Try
        FormStatus.ProgressBar.Value += 5

    End Sub

    ''' <summary>
    ''' Removes schema database folders, the config folder and the FENNOTIX registry key.
    ''' </summary>
    Public Sub RemoveConfigLocation()
        Dim line As String
        Dim schemasconf As String
        ' Only the folder work sits inside this If; the registry key below is deleted even when
        ' the config folder is absent.
        If Directory.Exists(FENNOTIXConfigDir) Then
            ' Schemas.conf holds lines of the form "name|folder". Each folder's config.ini gives
            ' DBConfigPath, and DBConfigPath\name is removed. Example: "Main | D:\LANTEBEX\S1" with
            ' DBConfigPath=E:\DB removes E:\DB\Main. This runs first because those files go with
            ' the config folder below.
            schemasconf = FENNOTIXConfigDir & "\Config\Schemas.conf"
            If File.Exists(schemasconf) Then
                Dim lines() = System.IO.File.ReadAllLines(schemasconf)

                For Each line In lines
                    Dim vars() As String = Split(line, "|")
                    If vars.Length >= 2 AndAlso File.Exists(vars(1).Trim & "\config.ini") Then
                        Dim db As String = vars(0).Trim
                        Dim cfg() = System.IO.File.ReadAllLines(vars(1).Trim() & "\config.ini")
                        Dim lineCfg As String
                        For Each lineCfg In cfg
                            Dim vars1() As String = Split(lineCfg, "=")
                            ' The key match ignores case, and the loop stops at the first
                            ' DBConfigPath line, so any later ones are ignored. A line whose value
                            ' contains = splits into three parts and does not match.
                            If vars1.Length = 2 And vars1(0).Trim().ToLower() = "DBConfigPath".ToLower() Then
                                Dim schDbFold As String = vars1(1).Trim & "\" & db
                                ' removeDir is used because it clears read-only files before
                                ' deleting the folder; it logs failures to delete files or the
                                ' folder itself.
                                removeDir(schDbFold)
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If

            Try
                log("Cleaning up configuration data...")
                ' Deletes the whole config tree recursively. A locked or read-only file makes it
                ' throw partway, with earlier files already gone, and the error is logged with a
                ' request for manual deletion.
                Directory.Delete(FENNOTIXConfigDir, True)
                log("Done.")
            Catch ex As Exception
                log("Unable to completely remove: " & FENNOTIXConfigDir)
                log(FENNOTIXConfigDir & " folder needs to be manually deleted.")
                log(ex.Message)
            End Try

            'Also removes FENNOTIX.ini file found in FENNOTIXConfigDir
            Try
                ' After a successful recursive delete this file is already gone, so this step only
                ' matters when the delete above stopped before reaching it.
                If File.Exists(FENNOTIXConfigDir & "\Config\FENNOTIX.ini") Then
                    File.Delete(FENNOTIXConfigDir & "\Config\FENNOTIX.ini")
                End If
            Catch ex As Exception
                log(ex.Message)
            End Try

        End If

        ' Removes the entire product key with every subkey under it, including the ones
        ' InitializeVariables reads, so running InitializeVariables after this finds none of those
        ' values. Errors, such as the key already being gone, are ignored.
        Try
            If IsAMD64 Then
                My.Computer.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Wow6432Node\FENNOTIX")
            Else
                My.Computer.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\FENNOTIX")
            End If
        Catch ex As Exception
        End Try

        FormStatus.ProgressBar.Value += 5

    End Sub
    ''' <summary>
    ''' Runs the rule removal script if present, then deletes the tracedata user and the FENNOTIX Users
    ''' group.
    ''' </summary>
    Public Sub RemoveSecurityRules()
        Dim proc As New Process
        Dim startInfo As New ProcessStartInfo()
        startInfo.WindowStyle = ProcessWindowStyle.Normal
        Try
            ' Security rules were never installed in Windows XP so there is no need to take care of un uninstalling it
            If File.Exists(FENNOTIXInstallDir & "\rmOSVTMrules.bat") Then
                log("Removing FENNOTIX Security Rules...")
                startInfo.WindowStyle = ProcessWindowStyle.Normal
                ' Runs the batch file from FENNOTIXInstallDir and waits for it. Any failure is
                ' swallowed by the empty Catch, so the account cleanup below still runs.
                startInfo.FileName = FENNOTIXInstallDir & "\rmOSVTMrules.bat"
                startInfo.Arguments = ""
                proc = Process.Start(startInfo)
                proc.WaitForExit()
                log("Done.")

            End If

        Catch ex As Exception
        End Try

        Try
            ' Windows Users and Groups
            Dim dirEntry As DirectoryEntry = New DirectoryEntry("WinNT://" & Environment.MachineName & ",computer")
            Dim user As DirectoryEntry = dirEntry.Children.Find("tracedata", "user")
            Dim grp As DirectoryEntry = dirEntry.Children.Find("FENNOTIX Users", "group")
            If Not user.Name = "" Then dirEntry.Children.Remove(user)
            If Not grp.Name = "" Then dirEntry.Children.Remove(grp)
        Catch ex As Exception
        End Try
        FormStatus.ProgressBar.Value += 5
    End Sub
    ''' <summary>
    ''' Deletes a folder tree in two passes. First every read-only file below Path is made writable
    ''' and deleted, so the final call does not meet them; then FileSystem.DeleteDirectory removes
    ''' the rest with all contents. Failures in either pass are only logged. Whenever it returns,
    ''' the result is True, and the callers in this module ignore it.
    ''' </summary>
    Public Function removeDir(Path As String) As Boolean


        Dim ret As Boolean = True

        If Directory.Exists(Path) Then

            Dim foundfiles() As String = Directory.GetFiles(Path, "*.*", SearchOption.AllDirectories)
            For Each Foundfile As String In foundfiles

                Try
                    Dim fi As New FileInfo(Foundfile)
                    If ((fi.Attributes And FileAttributes.Directory) <> FileAttributes.Directory) Then
                        Dim attributes As IO.FileAttributes
                        Dim fileinstance As New FileInfo(Foundfile)
                        attributes = fileinstance.Attributes
                        ' Xor flips the ReadOnly bit, which the test has just found set, so it
                        ' clears that bit and keeps the rest: ReadOnly plus Archive (1 + 32 = 33)
                        ' becomes 32. Files without the bit are left for DeleteDirectory.
                        If (CInt(attributes) And CInt(IO.FileAttributes.ReadOnly)) > 0 Then
                            fileinstance.Attributes = attributes Xor IO.FileAttributes.ReadOnly
                            IO.File.Delete(Foundfile)

                        End If
                    End If
                Catch ex As Exception
                    log("Info: Unable to delete file=" & Foundfile)

                End Try
            Next

            Try
                My.Computer.FileSystem.DeleteDirectory(Path, FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch ex As Exception
                log("Info: Unable to clean up dir=" & Path)

            End Try
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Deletes the install folders found by InitializeVariables, then fixed folders under the
    ''' system and install drives. Each delete is in its own Try, so one failure does not stop the
    ''' rest. Paths that are Nothing or do not exist are skipped. Only the Apache parent folder and
    ''' PHPInstallDir failures are logged; the others fail silently.
    ''' </summary>
    Public Sub cleanupFolders()
        'Remove and clean up folders

        log("Cleaning up...")

        Try
            If Not ApacheInstallDir = Nothing AndAlso Directory.Exists(ApacheInstallDir) Then
                Directory.Delete(ApacheInstallDir, True)
            End If
        Catch ex As Exception
        End Try
        Try
            ' The two .. segments are resolved from the path text, so this check still works after
            ' the step above deleted ApacheInstallDir. D:\A\B\C\ plus ..\..\Apache Software
            ' Foundation\ names D:\A\Apache Software Foundation\.
            If Not ApacheInstallDir = Nothing AndAlso Directory.Exists(ApacheInstallDir & "..\..\Apache Software Foundation\") Then
                Directory.Delete(ApacheInstallDir & "..\..\Apache Software Foundation\", True)
            End If
        Catch ex As Exception
            log("Info: Unable to clean up " & ApacheInstallDir)
        End Try
        Try
            If Not PHPInstallDir = Nothing AndAlso Directory.Exists(PHPInstallDir) Then
                Directory.Delete(PHPInstallDir, True)
            End If
        Catch ex As Exception
            log("Info: Unable to clean up " & PHPInstallDir)
        End Try
        Try
            If Not RTTPath = Nothing AndAlso Directory.Exists(RTTPath) Then
                Directory.Delete(RTTPath, True)
            End If
        Catch ex As Exception
        End Try
        Try
            If Not IxlariaPath = Nothing AndAlso Directory.Exists(IxlariaPath) Then
                Directory.Delete(IxlariaPath, True)
            End If
        Catch ex As Exception
        End Try
        Try
            If Not PeldaRioPath = Nothing AndAlso Directory.Exists(PeldaRioPath) Then
                Directory.Delete(PeldaRioPath, True)
            End If
        Catch ex As Exception
        End Try

        Try
            If Not PhonePath = Nothing AndAlso Directory.Exists(PhonePath) Then
                Directory.Delete(PhonePath, True)
            End If
        Catch ex As Exception
        End Try
        Try
            If Not RGPath = Nothing AndAlso Directory.Exists(RGPath) Then
                Directory.Delete(RGPath, True)
            End If
        Catch ex As Exception
        End Try
        Try
            If Not FadePath = Nothing AndAlso Directory.Exists(FadePath) Then
                ' FadePath goes through removeDir, so read-only files inside it are cleared before
                ' the folder is removed; UninstallFENNOTIXApps has already tried a plain recursive
                ' delete of it.
                removeDir(FadePath)
            End If
        Catch ex As Exception
        End Try
        Try
            ' This path is built on SystemDrive, while the Program Files folders below are built
            ' on FENNOTIXInstallDrive.
            If Directory.Exists(SystemDrive & "\Program Files (x86)\FENNOTIX") Then
                Directory.Delete(SystemDrive & "\Program Files (x86)\FENNOTIX", True)
            End If
        Catch ex As Exception
        End Try
        Try
            If Directory.Exists(FENNOTIXInstallDrive & "\Program Files\FENNOTIX") Then
                Directory.Delete(FENNOTIXInstallDrive & "\Program Files\FENNOTIX", True)
            End If
        Catch ex As Exception
        End Try
        Try
            If Directory.Exists(FENNOTIXInstallDrive & "\Program Files\Siemens ICN") Then
                Directory.Delete(FENNOTIXInstallDrive & "\Program Files\Siemens ICN", True)
            End If
        Catch ex As Exception
        End Try
        Try
            If Directory.Exists(FENNOTIXInstallDrive & "\Program Files\8700 Real Time Tracer") Then
                Directory.Delete(FENNOTIXInstallDrive & "\Program Files\8700 Real Time Tracer", True)
            End If
        Catch ex As Exception
        End Try

        Try
            If Directory.Exists(FENNOTIXInstallDrive & "\webdata") Then
                Directory.Delete(FENNOTIXInstallDrive & "\webdata", True)
            End If
        Catch ex As Exception
        End Try

        Try
            ' FENNOTIXInstallDir is deleted last, and the msiexec logs written to its Log folder
            ' during the run go with it.
            If Directory.Exists(FENNOTIXInstallDir) Then
                Directory.Delete(FENNOTIXInstallDir, True)

            End If
        Catch ex As Exception

        End Try
        log("Done.")
    End Sub


    ''' <summary>
    ''' Runs the packager's own uninstall string silently, with no restart and no message boxes, and
    ''' waits for it. Errors, including a missing file, are swallowed by the empty Catch, and
    ''' nothing is logged for this step.
    ''' </summary>
    Public Sub UninstallFENNOTIXPackager()
        Dim proc As New Process
        Dim startInfo As New ProcessStartInfo()
        startInfo.WindowStyle = ProcessWindowStyle.Normal
        Try
            If Not FENNOTIXUninstallString = Nothing Then
                startInfo.WindowStyle = ProcessWindowStyle.Normal
                startInfo.FileName = FENNOTIXUninstallString
                startInfo.Arguments = "/SILENT /NORESTART /SUPPRESSMSGBOXES"
                proc = Process.Start(startInfo)
                proc.WaitForExit()

            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Appends one line to FormStatus.ListBox1, which is how every routine here reports. Lines are
    ''' only added, never trimmed. It touches a WinForms control, so callers must be on the thread
    ''' that owns FormStatus.
    ''' </summary>
    Public Sub log(ByVal s As String)
        FormStatus.ListBox1.Items.Add(s)
    End Sub

End Module
