' Installs a set of third-party packages (WinPcap, Wireshark, a Java runtime, the Visual C++
' runtimes, Apache HTTP Server, PHP, Perl, OpenSSH, ImDisk and MySQL) from installer paths listed
' as key=value lines in install.ini in the current directory. On load, the form reads the command
' line, parses install.ini, and compares each listed package with registry entries to decide which
' checkboxes to enable and tick; products that count as current get " (installed)" added to their
' label. installSW parses install.ini again for the package paths and runs each ticked and enabled
' installer in a fixed order, then disables that box so a later press retries only the rest.
' Before Apache, UpdateVersion removes an older Apache 2.2 and PHP setup, a local account and
' group, and PHP entries from the machine Path. SilentArg, set from -s or -silent, sends messages
' to logEvent instead of message boxes and makes Load run installSW and close without user input.
Imports System.ServiceProcess
Imports System.IO
Imports Microsoft.Win32
Imports System
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports System.DirectoryServices

''' <summary>
''' Holds the whole setup flow in one form, and the checkboxes are the state shared between Load,
''' which decides what is offered, and installSW, which acts on it. A package is pending only while
''' its box is both Checked and Enabled. installSW clears Enabled after running a package, and
''' UpdateVersion may set PHPChk back to Checked and Enabled. Registry reads branch on
''' PROCESSOR_ARCHITECTURE and use the Wow6432Node view for several keys when it is AMD64.
''' </summary>
Public Class LANTEBEXSetupMainScreen

    ''' <summary>
    ''' Set only by getOptions from the -s or -silent argument. When True, user-facing messages in
    ''' this class go to logEvent instead of a message box, error paths also call Me.Close, and Load
    ''' runs installSW itself once it has decided the checkbox states.
    ''' </summary>
    Dim SilentArg As Boolean = False
    Dim LogArg As String = ""

    ' Current version of Apache installed by this package
    Private CurrentApacheVersion As String = "2.4.66"

    ''' <summary>
    ''' Runs a full install pass. Install can be pressed again while any box remains Checked and
    ''' Enabled, because installSW skips the boxes it has already disabled.
    ''' </summary>
    Private Sub InstallBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InstallBtn.Click
        installSW()
    End Sub

    ''' <summary>
    ''' Reads the package paths from install.ini and works out the target folder from the product's
    ''' InstallDrive setting. It then runs each ticked and still-enabled package in this order:
    ''' WinPcap, Wireshark, Java runtime, the two Visual C++ runtimes, UpdateVersion, Apache, PHP,
    ''' Perl, OpenSSH, ImDisk and MySQL. Most installers are waited for with no time limit, while
    ''' OpenSSH gets at most 12000 ms. If a package path is missing on disk, its box stays enabled
    ''' and File Not Found is shown or logged. At the end the form is shown again, either in its
    ''' Finish state or ready for another press.
    ''' </summary>
    Private Sub installSW()
        Dim APACHE_INSTALL_PKG As String = ""
        Dim SW() As String
        Dim IMDISK_INSTALL_PKG As String = ""
        Dim TARGET_INSTALL_DIR As String
        Dim USE64BIT As Boolean
        Dim PrevInstallApache As Boolean
        Dim JRE_INSTALL_PKG As String = ""
        Dim INIFILE As String
        Dim MYSQL_INSTALL_PKG As String = ""
        Dim OPENSSH_INSTALL_PKG As String = ""
        Dim PERL_INSTALL_PKG As String = ""
        Dim PHP_INSTALL_PKG As String = ""
        Dim TextFileReader As Microsoft.VisualBasic.FileIO.TextFieldParser
        Dim InstallDrive As String
        Dim SystemDrive As String
        Dim WINPCAP_INSTALL_PKG As String = ""
        Dim WIRESHARK_INSTALL_PKG As String = ""
        Dim VC_REDIST_PKG As String = ""
        Dim VC_REDISTx64_PKG As String = ""
        Dim statusMsg As String

        statusMsg = ""
        USE64BIT = False
        Dim ProgramFilesDir As String = Environment.GetEnvironmentVariable("programfiles")
        Dim AltProgramFilesDir As String = Environment.GetEnvironmentVariable("programfiles")
        SystemDrive = Environment.GetEnvironmentVariable("systemdrive")
        PrevInstallApache = False
        ' Default Product Name
        Dim ProductName As String = "FENNOTIX"

        ' On a 64-bit OS the 32-bit Program Files folder becomes the base for the install paths
        ' below, and the product's Settings key is read from the Wow6432Node view.
        If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64" Then
            USE64BIT = True
            ProgramFilesDir = Environment.GetEnvironmentVariable("programfiles(x86)")
        End If

        ' install.ini is looked up in the current directory, not the executable's folder, so the
        ' program must be started from the folder that holds it. If the file is missing, the
        ' process ends with exit code 1 in both modes, after a log entry or a message box.
        INIFILE = Environment.CurrentDirectory & "\" & "install.ini"
        If Not My.Computer.FileSystem.FileExists(INIFILE) Then
            If SilentArg Then
                logEvent("ERROR: Cannot locate file " & INIFILE)
                Me.Close()
            Else
                MsgBox("Cannot locate file " & INIFILE, MsgBoxStyle.Exclamation)
            End If
            System.Environment.Exit(1)
            Me.Close()
        End If

        ' ReadFields returns the current line split on the configured delimiter, and each piece is
        ' parsed as key=value. Only parts(0) and parts(1) are used, so a value containing another
        ' '=' is cut there: Apache=a=b.exe yields a. A matching key with no '=' has no parts(1),
        ' and the IndexOutOfRangeException it throws is not caught by the handler below. Keys are
        ' compared exactly and values keep their spaces, except that VCRedist and VCRedistx64 are
        ' trimmed and matched case-insensitively, and ProductName's value is trimmed. A later
        ' duplicate key overwrites an earlier one.
        TextFileReader = My.Computer.FileSystem.OpenTextFieldParser(INIFILE)
        TextFileReader.TextFieldType = FileIO.FieldType.Delimited
        With TextFileReader
            .Delimiters = New String() {"\r"}
            Do While Not TextFileReader.EndOfData
                Try
                    SW = TextFileReader.ReadFields()
                    For Each line As String In SW
                        Dim parts() As String
                        parts = Split(line, "=")
                        If parts(0) = "JRE" Then
                            JRE_INSTALL_PKG = parts(1)
                        End If
                        If parts(0) = "MySQL" Then
                            MYSQL_INSTALL_PKG = parts(1)
                        End If
                        If parts(0) = "PHP" Then
                            PHP_INSTALL_PKG = parts(1)
                        End If
                        If parts(0) = "Apache" Then
                            APACHE_INSTALL_PKG = parts(1)
                        End If
                        If parts(0).Trim.ToLower = "VCRedist".ToLower Then
                            VC_REDIST_PKG = parts(1).Trim
                        End If
                        If parts(0).Trim.ToLower = "VCRedistx64".ToLower Then
                            VC_REDISTx64_PKG = parts(1).Trim
                        End If
                        If parts(0) = "Wireshark" Then
                            WIRESHARK_INSTALL_PKG = parts(1)
                        End If
                        If parts(0) = "WinPcap" Then
                            WINPCAP_INSTALL_PKG = parts(1)
                        End If
                        If parts(0) = "Perl" Then
                            PERL_INSTALL_PKG = parts(1)
                        End If
                        If parts(0) = "OpenSSH" Then
                            OPENSSH_INSTALL_PKG = parts(1)
                        End If
                        If parts(0) = "ImDisk" Then
                            IMDISK_INSTALL_PKG = parts(1)
                        End If
                        If parts(0) = "ProductName" Then
                            ProductName = parts(1).Trim
                        End If
                    Next
                Catch ex As FileIO.MalformedLineException
                    ' A malformed line is reported and skipped, and parsing carries on with the
                    ' next line.
                    If SilentArg Then
                        logEvent("INFO: Line " & ex.Message & "is not valid and will be skipped.")
                    Else
                        MsgBox("Line " & ex.Message & "is not valid and will be skipped.")
                    End If
                End Try
            Loop
        End With
        TextFileReader.Close()
        ' The Settings key name is built from ProductName, taken from install.ini or from the
        ' default. Its InstallDrive value must exist, because the Trim calls below need a value
        ' that is not Nothing.
        If USE64BIT Then
            InstallDrive = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\" & ProductName & "\Settings", "InstallDrive", Nothing)
        Else
            InstallDrive = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\" & ProductName & "\Settings", "InstallDrive", Nothing)
        End If
        ' When InstallDrive differs from the system drive, it replaces the drive letter of
        ' ProgramFilesDir. For example, with ProgramFilesDir C:\Program Files (x86), SystemDrive
        ' C: and InstallDrive d:, the regex swaps C: for D: and gives D:\Program Files (x86). The
        ' comparison here is case-sensitive, but a setting of c: still ends up as C:\Program Files
        ' (x86) because the replacement text is uppercased.
        If InstallDrive.Trim <> SystemDrive.Trim Then
            TARGET_INSTALL_DIR = Regex.Replace(ProgramFilesDir, "^[a-z]:", InstallDrive.Trim.ToUpper, RegexOptions.IgnoreCase)
        Else
            TARGET_INSTALL_DIR = ProgramFilesDir
        End If

        If File.Exists(Environment.GetEnvironmentVariable("systemdrive") & "\LANTEBEX\Config\Schemas.conf") Then
            PrevInstallApache = True
        End If
        ' The pass goes ahead only if at least one of the eleven boxes is ticked. This test looks
        ' at Checked only, so a box that is ticked but disabled also passes it and is then skipped
        ' by its own block below.
        If Not JREChk.Checked And Not MySQLChk.Checked And Not PHPChk.Checked And Not ApacheChk.Checked And _
                Not PerlChk.Checked And Not SSHChk.Checked And Not ImDiskChk.Checked And _
                Not VCDistChk.Checked And Not VCDistx64Chk.Checked And Not WinPcapChk.Checked And _
                Not WiresharkChk.Checked Then

            ' In silent mode the form is closed. In interactive mode it stays open, with focus
            ' back on Install.
            If SilentArg Then
                logEvent("INFO: No Third Party software selected for install.")
                Me.Close()
            Else
                MsgBox("Select Third Party software to install.", MsgBoxStyle.Exclamation)
            End If
            InstallBtn.Focus()
            Refresh()
        Else
            ' The main form is hidden for the whole pass. One InfoBox is reused to show which
            ' package is running and is shown and hidden around most steps.
            Me.Hide()
            Dim info As InfoBox = New InfoBox()
            info.InfoLabel.Text.Contains("Please wait...")

            ' WinPcap runs first, ahead of Wireshark. Its installer is started with no arguments.
            If WinPcapChk.Checked And WinPcapChk.Enabled = True Then
                Dim WhereWinPcap As String
                WhereWinPcap = WINPCAP_INSTALL_PKG
                ' Each package path is checked with FileExists before anything runs. If the file
                ' is missing, the box stays enabled and the problem is reported. In silent mode
                ' Me.Close is also called, but that does not end this method, and the pass
                ' continues with the next block.
                If My.Computer.FileSystem.FileExists(WhereWinPcap) Then
                    info.InfoLabel.Text = "Installing WinPcap..."
                    info.Show()
                    wait(1000)
                    logEvent("INFO: Installing WinPCAP...")
                    Dim myProcess As Process = System.Diagnostics.Process.Start(WhereWinPcap)
                    ' WaitForExit(-1) waits with no time limit, so an installer that never exits
                    ' holds up the whole pass.
                    myProcess.WaitForExit(-1)
                    info.Hide()
                    WinPcapChk.Enabled = False
                Else
                    If SilentArg Then
                        logEvent("ERROR: File Not Found: " & WhereWinPcap)
                        Me.Close()
                    Else
                        MsgBox("File Not Found: " & WhereWinPcap, MsgBoxStyle.Exclamation)
                    End If
                End If
            End If

            ' Wireshark runs with silent switches, a desktop icon and no quick-launch icon.
            If WiresharkChk.Checked And WiresharkChk.Enabled = True Then
                Dim WhereWireshark As String
                WhereWireshark = WIRESHARK_INSTALL_PKG
                If My.Computer.FileSystem.FileExists(WhereWireshark) Then
                    info.InfoLabel.Text = "Installing Wireshark..."
                    info.Show()
                    wait(1000)
                    logEvent("INFO: Installing WireShark...")
                    ' An existing Wireshark under the 32-bit Program Files folder is first removed
                    ' with its own uninstaller in silent mode, and that is waited for before the
                    ' new package starts.
                    If File.Exists(ProgramFilesDir & "\Wireshark\uninstall.exe") Then
                        ' Uninstall older version
                        Dim myProcess As Process = System.Diagnostics.Process.Start(ProgramFilesDir & "\Wireshark\uninstall.exe", " /S")
                        myProcess.WaitForExit(-1)
                    End If
                    Dim myProcess2 As Process = System.Diagnostics.Process.Start(WhereWireshark, " /NCRC /S /desktopicon=yes /quicklaunchicon=no")
                    myProcess2.WaitForExit(-1)
                    info.Hide()
                    WiresharkChk.Enabled = False
                Else
                    If SilentArg Then
                        logEvent("ERROR: File Not Found: " & WhereWireshark)
                        Me.Close()
                    Else
                        MsgBox("File Not Found: " & WhereWireshark, MsgBoxStyle.Exclamation)
                    End If
                End If
            End If

            ' The Java runtime installer runs with /s. Its exit code is not read; the box is
            ' disabled as soon as the process ends.
            If JREChk.Checked And JREChk.Enabled = True Then
                Dim WhereJRE As String
                Dim JRECMD As String
                WhereJRE = JRE_INSTALL_PKG
                If My.Computer.FileSystem.FileExists(WhereJRE) Then
                    info.InfoLabel.Text = "Installing Java Runtime..."
                    info.Show()
                    wait(1000)
                    logEvent("INFO: Installing Java runtime...")
                    JRECMD = "/s"
                    Dim myProcess As Process = System.Diagnostics.Process.Start(WhereJRE, JRECMD)
                    myProcess.WaitForExit(-1)
                    info.Hide()
                    JREChk.Enabled = False
                Else
                    If SilentArg Then
                        logEvent("ERROR: File Not Found: " & WhereJRE)
                        Me.Close()
                    Else
                        MsgBox("File Not Found: " & WhereJRE, MsgBoxStyle.Exclamation)
                    End If
                End If
            End If

            ' The two Visual C++ runtime blocks run passive installs with no restart. They log
            ' before starting but never call info.Show, only info.Hide afterwards.
            If VCDistChk.Checked And VCDistChk.Enabled = True Then
                Dim WhereVCDIST As String
                Dim VCDISTCMD As String
                WhereVCDIST = VC_REDIST_PKG
                If My.Computer.FileSystem.FileExists(WhereVCDIST) Then
                    logEvent("INFO: Microsoft Visual C++ 2015-2022 Redistributable (x86)...")
                    VCDISTCMD = " /norestart /passive"
                    Dim myProcess As Process = System.Diagnostics.Process.Start(WhereVCDIST, VCDISTCMD)
                    myProcess.WaitForExit(-1)
                    info.Hide()
                    VCDistChk.Enabled = False
                Else
                    If SilentArg Then
                        logEvent("ERROR: File Not Found: " & WhereVCDIST)
                        Me.Close()
                    Else
                        MsgBox("File Not Found: " & WhereVCDIST, MsgBoxStyle.Exclamation)
                    End If
                End If
            End If

            If VCDistx64Chk.Checked And VCDistx64Chk.Enabled = True Then
                Dim WhereVCDISTx64 As String
                Dim VCDISTCMDx64 As String
                WhereVCDISTx64 = VC_REDISTx64_PKG
                If My.Computer.FileSystem.FileExists(WhereVCDISTx64) Then
                    logEvent("INFO: Microsoft Visual C++ 2015-2022 Redistributable (x64)...")
                    VCDISTCMDx64 = " /norestart /passive"
                    Dim myProcess As Process = System.Diagnostics.Process.Start(WhereVCDISTx64, VCDISTCMDx64)
                    myProcess.WaitForExit(-1)
                    info.Hide()
                    VCDistx64Chk.Enabled = False
                Else
                    If SilentArg Then
                        logEvent("ERROR: File Not Found: " & WhereVCDISTx64)
                        Me.Close()
                    Else
                        MsgBox("File Not Found: " & WhereVCDISTx64, MsgBoxStyle.Exclamation)
                    End If
                End If
            End If

            ' UpdateVersion runs on every pass that gets this far, whether or not Apache or PHP is
            ' ticked. After it runs an older PHP uninstaller, it sets PHPChk to Checked and
            ' Enabled, which makes the PHP block below install PHP in this same pass.
            UpdateVersion()
            If ApacheChk.Checked And ApacheChk.Enabled = True Then
                Dim WhereApache As String
                Dim APACHECMD As String
                WhereApache = APACHE_INSTALL_PKG
                If My.Computer.FileSystem.FileExists(WhereApache) Then
                    info.InfoLabel.Text = "Installing Apache HTTP Server..."
                    info.Show()
                    wait(1000)

                    ' ServerRoot is read from the key named by CurrentApacheVersion, which is the
                    ' same key Load checks. It is used here only to find configuration files to
                    ' back up, and conf\ is appended with no separator, so the value is expected
                    ' to end with a backslash.
                    Dim ApacheInstallDir As String
                    If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64" Then
                        ApacheInstallDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Apache Software Foundation\Apache\" & CurrentApacheVersion, "ServerRoot", Nothing)
                    Else
                        ApacheInstallDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Apache Software Foundation\Apache\" & CurrentApacheVersion, "ServerRoot", Nothing)
                    End If

                    ' Attempt to uninstall old version
                    Dim myProcess1 As Process = System.Diagnostics.Process.Start("msiexec.exe", "/norestart /passive /x {85262A06-2D8C-4BC1-B6ED-5A705D09CFFC} /l* Log\uninstall.log")
                    myProcess1.WaitForExit(-1)

                    ' Check for leftover conf file
                    If File.Exists(ProgramFilesDir & "\Apache Software Foundation\Apache2.4\conf\httpd.conf") Then
                        ' Each leftover httpd.conf and httpd-ssl.conf is copied to a .bak file,
                        ' overwriting any earlier backup, and then deleted, so no old
                        ' configuration stays at these paths. This is tried under ProgramFilesDir,
                        ' under TARGET_INSTALL_DIR and under ServerRoot. A failed copy or delete
                        ' is logged as a warning and does not stop the install.
                        Try
                            File.Copy(ProgramFilesDir & "\Apache Software Foundation\Apache2.4\conf\httpd.conf", ProgramFilesDir & "\Apache Software Foundation\Apache2.4\conf\httpd.conf.bak", True)
                            File.Delete(ProgramFilesDir & "\Apache Software Foundation\Apache2.4\conf\httpd.conf")
                        Catch ex As Exception
                            logEvent("WARNING:  Unable to rename old httpd.conf file")
                        End Try
                    End If
                    If File.Exists(ProgramFilesDir & "\Apache Software Foundation\Apache2.4\conf\extra\httpd-ssl.conf") Then
                        Try
                            File.Copy(ProgramFilesDir & "\Apache Software Foundation\Apache2.4\conf\extra\httpd-ssl.conf", ProgramFilesDir & "\Apache Software Foundation\Apache2.4\conf\extra\httpd-ssl.conf.bak", True)
                            File.Delete(ProgramFilesDir & "\Apache Software Foundation\Apache2.4\conf\extra\httpd-ssl.conf")
                        Catch ex As Exception
                            logEvent("WARNING:  Unable to rename old httpd-ssl.conf file")
                        End Try
                    End If

                    If File.Exists(TARGET_INSTALL_DIR & "\Apache Software Foundation\Apache2.4\conf\httpd.conf") Then
                        Try
                            File.Copy(TARGET_INSTALL_DIR & "\Apache Software Foundation\Apache2.4\conf\httpd.conf", ProgramFilesDir & "\Apache Software Foundation\Apache2.4\conf\httpd.conf.bak", True)
                            File.Delete(TARGET_INSTALL_DIR & "\Apache Software Foundation\Apache2.4\conf\httpd.conf")
                        Catch ex As Exception
                            logEvent("WARNING:  Unable to rename old httpd.conf file")
                        End Try
                    End If
                    If File.Exists(TARGET_INSTALL_DIR & "\Apache Software Foundation\Apache2.4\conf\extra\httpd-ssl.conf") Then
                        Try
                            File.Copy(TARGET_INSTALL_DIR & "\Apache Software Foundation\Apache2.4\conf\extra\httpd-ssl.conf", ProgramFilesDir & "\Apache Software Foundation\Apache2.4\conf\extra\httpd-ssl.conf.bak", True)
                            File.Delete(TARGET_INSTALL_DIR & "\Apache Software Foundation\Apache2.4\conf\extra\httpd-ssl.conf")
                        Catch ex As Exception
                            logEvent("WARNING:  Unable to rename old httpd-ssl.conf file")
                        End Try
                    End If

                    If File.Exists(ApacheInstallDir & "conf\httpd.conf") Then
                        Try
                            File.Copy(ApacheInstallDir & "conf\httpd.conf", ApacheInstallDir & "conf\httpd.conf.bak", True)
                            File.Delete(ApacheInstallDir & "conf\httpd.conf")
                        Catch ex As Exception
                            logEvent("WARNING:  Unable to rename old httpd.conf file")
                        End Try
                    End If
                    If File.Exists(ApacheInstallDir & "conf\extra\httpd-ssl.conf") Then
                        Try
                            File.Copy(ApacheInstallDir & "conf\extra\httpd-ssl.conf", ApacheInstallDir & "conf\extra\httpd-ssl.conf.bak", True)
                            File.Delete(ApacheInstallDir & "conf\extra\httpd-ssl.conf")
                        Catch ex As Exception
                            logEvent("WARNING:  Unable to rename old httpd-ssl.conf file")
                        End Try
                    End If

                    ' The pause and the killProcs call for ApacheMonitor both come after the
                    ' backups and before the installer starts.
                    wait(3000)
                    killProcs("ApacheMonitor")

                    logEvent("INFO: Installing Apache HTTP Server...")
                    ' /DIR is wrapped in double quotes so a target path with spaces stays one
                    ' argument. With TARGET_INSTALL_DIR D:\Program Files (x86), the installer
                    ' receives /DIR="D:\Program Files (x86)\Apache Software Foundation\Apache2.4"
                    ' along with its silent, no-restart switches.
                    APACHECMD = "/VERYSILENT /SP /NORESTART /SUPPRESSMSGBOXES /DIR=""" & TARGET_INSTALL_DIR & "\Apache Software Foundation\Apache2.4"""
                    Dim myProcess As Process = System.Diagnostics.Process.Start(WhereApache, APACHECMD)
                    myProcess.WaitForExit(-1)
                    wait(3000)

                    Dim myServiceInstaller1 As New Process()
                    Dim startinfo1 As New ProcessStartInfo()

                    ' Install the service using the httpd.exe
                    startinfo1.FileName = TARGET_INSTALL_DIR & "\Apache Software Foundation\Apache2.4\bin\httpd.exe"
                    ' httpd.exe -k install is run from the new bin folder to register Apache as a
                    ' Windows service. It depends on the installer having put httpd.exe at exactly
                    ' that path; otherwise Process.Start throws, and nothing in installSW catches
                    ' the exception.
                    startinfo1.WorkingDirectory = TARGET_INSTALL_DIR & "\Apache Software Foundation\Apache2.4\bin"
                    startinfo1.Arguments = "-k install"
                    myServiceInstaller1 = Diagnostics.Process.Start(startinfo1)
                    myServiceInstaller1.WaitForExit(-1)
                    wait(2000)

                    info.Hide()
                    ApacheChk.Enabled = False

                Else
                    If SilentArg Then
                        logEvent("ERROR: File Not Found: " & WhereApache)
                        Me.Close()
                    Else
                        MsgBox("File Not Found: " & WhereApache, MsgBoxStyle.Exclamation)
                    End If
                End If
            End If

            If PHPChk.Checked And PHPChk.Enabled = True Then
                Dim WherePhp As String
                Dim PHPCMD As String
                Dim ApacheInstallDir As String
                WherePhp = PHP_INSTALL_PKG
                If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64" Then
                    ApacheInstallDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Apache Software Foundation\Apache\" & CurrentApacheVersion, "ServerRoot", Nothing)
                Else
                    ApacheInstallDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Apache Software Foundation\Apache\" & CurrentApacheVersion, "ServerRoot", Nothing)
                End If
                If My.Computer.FileSystem.FileExists(WherePhp) Then
                    info.InfoLabel.Text = "Installing PHP..."
                    info.Show()
                    wait(1000)
                    Dim myProcess1 As Process = System.Diagnostics.Process.Start("msiexec.exe", "/norestart /passive /x {16372200-4B55-4C94-97B4-D904B3EC42AB} /l* Log\uninstall.log")
                    myProcess1.WaitForExit(-1)
                    Dim myProcess2 As Process = System.Diagnostics.Process.Start("msiexec.exe", "/norestart /passive /x {4C3E9904-F9DC-4233-A4EA-251E24E039FC} /l* Log\uninstall.log")
                    myProcess2.WaitForExit(-1)
                    Dim myProcess3 As Process = System.Diagnostics.Process.Start("msiexec.exe", "/norestart /passive /x {F2C86A0B-9EC3-462B-AF76-638E7ED8A9ED} /l* Log\uninstall.log")
                    myProcess3.WaitForExit(-1)
                    Dim myProcess4 As Process = System.Diagnostics.Process.Start("msiexec.exe", "/norestart /passive /x {0E82336E-5C77-4118-B0C3-30A5E05F28CE} /l* Log\uninstall.log")
                    myProcess4.WaitForExit(-1)
                    Dim myProcess5 As Process = System.Diagnostics.Process.Start("msiexec.exe", "/norestart /passive /x {824B2D45-4C0C-469A-9BE4-A29408CCF6E8} /l* Log\uninstall.log")
                    myProcess5.WaitForExit(-1)
                    Dim myProcess6 As Process = System.Diagnostics.Process.Start("msiexec.exe", "/norestart /passive /x {363973DB-33E3-4AA9-83DB-21401F78EFB9} /l* Log\uninstall.log")
                    myProcess6.WaitForExit(-1)
                    Dim myProcess7 As Process = System.Diagnostics.Process.Start("msiexec.exe", "/norestart /passive /x {915B91B8-4001-4DCA-805C-177B29215643} /l* Log\uninstall.log")
                    myProcess7.WaitForExit(-1)
                    logEvent("INFO: Installing PHP...")
                    PHPCMD = "/VERYSILENT /SP /NORESTART /SUPPRESSMSGBOXES /DIR=""" & TARGET_INSTALL_DIR & "\PHP"""
                    Dim myProcess As Process = System.Diagnostics.Process.Start(WherePhp, PHPCMD)
                    myProcess.WaitForExit(-1)
                    wait(3000)
                    info.Hide()
                    PHPChk.Enabled = False
                Else
                    If SilentArg Then
                        logEvent("ERROR: File Not Found: " & WherePhp)
                        Me.Close()
                    Else
                        MsgBox("File Not Found: " & WherePhp, MsgBoxStyle.Exclamation)
                    End If
                End If
            End If

            ' Perl first removes a previous version with msiexec, and then installs the package
            ' through msiexec /i with PERL_PATH and PERL_EXT set.
            If PerlChk.Checked And PerlChk.Enabled = True Then
                Dim WherePerl As String = PERL_INSTALL_PKG
                If My.Computer.FileSystem.FileExists(WherePerl) Then
                    info.InfoLabel.Text = "Installing Perl..."
                    info.Show()
                    wait(1000)

                    ' Uninstall previous Perl version
                    Dim myProcess As Process = System.Diagnostics.Process.Start("msiexec.exe", "/passive /x {D406F819-C4E6-4578-B1C7-8C34602D6FB0} /l* Log\uninstall.log")
                    myProcess.WaitForExit(-1)

                    logEvent("INFO: Installing Perl...")
                    ' WherePerl is inserted without quotes, so the package path must contain no
                    ' spaces for msiexec to read it as one argument. The log path under the
                    ' current directory is quoted.
                    Dim PERLCMD As String = "/i " & WherePerl & " /passive /l* """ & Environment.CurrentDirectory & "\log\perlinstall.log"" /passive PERL_PATH=Yes PERL_EXT=Yes"
                    Dim myPerlProcess As Process = System.Diagnostics.Process.Start("msiexec.exe", PERLCMD)
                    myPerlProcess.WaitForExit(-1)
                    info.Hide()
                    PerlChk.Enabled = False
                Else
                    If SilentArg Then
                        logEvent("ERROR: File Not Found: " & WherePerl)
                        Me.Close()
                    Else
                        MsgBox("File Not Found: " & WherePerl, MsgBoxStyle.Exclamation)
                    End If
                End If
            End If

            ' OpenSSH's installer runs with /S and is waited for at most 12000 ms, not
            ' indefinitely like the others.
            If SSHChk.Checked And SSHChk.Enabled = True Then
                Dim WhereOpenSSH As String
                Dim OPENSSHCMD As String
                WhereOpenSSH = OPENSSH_INSTALL_PKG
                If My.Computer.FileSystem.FileExists(WhereOpenSSH) Then
                    info.InfoLabel.Text = "Installing OpenSSH Server..."
                    info.Show()
                    wait(1000)
                    logEvent("INFO: Installing OpenSSH Server...")
                    OPENSSHCMD = "/S"
                    Dim myProcess As Process = System.Diagnostics.Process.Start(WhereOpenSSH, OPENSSHCMD)
                    myProcess.WaitForExit(12000)

                    ' The OpenSSH installer does not return an exit code that can be used
                    ' to indicate the process has completed, so we look for the known
                    ' setupssh process and close the installer window.
                    '
                    Dim processes As Process() = Process.GetProcesses
                    ' CloseMainWindow only asks the installer's window to close, and the pass does
                    ' not wait for the installer to exit. If no process named setupssh is found,
                    ' the installer is left running while the pass moves on.
                    For Each p As Process In processes
                        If p.ProcessName = "setupssh" Then
                            If Not myProcess.HasExited Then
                                myProcess.CloseMainWindow()
                            End If
                        End If
                    Next
                    wait(3000)
                    info.Hide()
                    SSHChk.Enabled = False
                Else
                    If SilentArg Then
                        logEvent("ERROR: File Not Found: " & WhereOpenSSH)
                        Me.Close()
                    Else
                        MsgBox("File Not Found: " & WhereOpenSSH, MsgBoxStyle.Exclamation)
                    End If
                End If
            End If

            ' ImDisk is the only block that reads an exit code and the only one wrapped in a Try.
            ' Its package name from install.ini is joined to the current directory, while the
            ' other packages use their paths as written.
            If ImDiskChk.Checked And ImDiskChk.Enabled = True Then
                Dim myImdiskInstall As New Process()
                Dim imDiskStart As New ProcessStartInfo()
                Dim returnVal As Integer = 1

                imDiskStart.WindowStyle = ProcessWindowStyle.Hidden

                Try
                    logEvent("INFO: Installing ImDisk Virtual Disk Driver...")
                    If File.Exists(Environment.CurrentDirectory & "\" & IMDISK_INSTALL_PKG) Then
                        imDiskStart.FileName = Environment.CurrentDirectory & "\" & IMDISK_INSTALL_PKG
                        imDiskStart.WorkingDirectory = Environment.CurrentDirectory
                        imDiskStart.EnvironmentVariables("IMDISK_SILENT_SETUP") = "1"
                        ' UseShellExecute must be False for the IMDISK_SILENT_SETUP variable set
                        ' above to be passed to the child process. With shell execution,
                        ' Process.Start refuses custom environment variables and throws.
                        imDiskStart.UseShellExecute = False
                        imDiskStart.Arguments = "-y"

                        myImdiskInstall = Diagnostics.Process.Start(imDiskStart)
                        myImdiskInstall.WaitForExit(-1)
                        returnVal = myImdiskInstall.ExitCode
                        wait(2000)
                        info.Hide()

                        ' A non-zero exit code is logged as an error, but the box is still
                        ' disabled, so a second Install press will not retry ImDisk.
                        If returnVal <> 0 Then
                            logEvent("ERROR: Problem installing ImDisk!")
                        End If
                        ImDiskChk.Enabled = False
                    Else
                        If SilentArg Then
                            logEvent("ERROR: File Not Found: " & IMDISK_INSTALL_PKG)
                            Me.Close()
                        Else
                            MsgBox("File Not Found: " & IMDISK_INSTALL_PKG, MsgBoxStyle.Exclamation)
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception, such as a failure to start the process, skips the line that
                    ' disables ImDiskChk, so the box stays enabled for the next pass.
                    info.Hide()
                    logEvent("ERROR: Problem installing ImDisk: " & ex.Message)
                    If Not SilentArg Then
                        MsgBox("Problem installing ImDisk: " & ex.Message, MsgBoxStyle.Exclamation)
                    End If
                End Try
            End If

            ' MySQL runs last. It looks for an older 5.0 install and a 5.1 Version value, removes
            ' whichever is outdated, replaces the MySQL service and installs the package quietly.
            ' It then migrates the 5.0 data, reconfigures the 5.1 service, or starts
            ' MySQLInstanceConfig with no arguments.
            If MySQLChk.Checked And MySQLChk.Enabled = True Then
                Dim WhereMySQL As String = MYSQL_INSTALL_PKG
                Dim upgrade As Boolean
                Dim upgrade5_1 As Boolean
                Dim MySQLInstall As String
                Dim MySQLDATADIR As String

                upgrade = False
                upgrade5_1 = False

                If My.Computer.FileSystem.FileExists(WhereMySQL) Then
                    info.InfoLabel.Text = "Installing MySQL Server..."
                    info.Show()
                    wait(1000)

                    MySQLInstall = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\MySQL AB\MysQL Server 5.0", "Location", Nothing)
                    Dim MySQLVer As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\MySQL AB\MysQL Server 5.1", "Version", Nothing)

                    ' Both registry reads use the native keys even on a 64-bit OS. Any Location
                    ' value means a 5.0 install is present: that product is removed by code, and
                    ' upgrade is set so the data migration below runs.
                    If MySQLInstall <> Nothing Then
                        upgrade = True
                        logEvent("INFO: Found outdated MySQL 5.0.x Instance, updating to current version.")
                        ' Remove MySQL 5.0.x instance
                        Dim myProcess As Process = System.Diagnostics.Process.Start("msiexec.exe", "/norestart /passive /x {E5AED31E-3474-4C85-B492-42149DE37891} /l* Log\uninstall.log")
                        myProcess.WaitForExit(-1)
                    End If

                    ' Remove an older copy of MySQL 5.1.x if installed.
                    If MySQLVer <> Nothing Then
                        ' The third dot-separated part of Version decides whether the 5.1 install
                        ' is outdated. Val reads only leading digits, so 5.1.45-log gives 45 and
                        ' is kept, while 5.1.40 gives 40 and is removed. A Version with fewer than
                        ' three parts makes MySQLVerSplit(2) throw.
                        Dim MySQLVerSplit() As String = Split(MySQLVer, ".")
                        Dim CurrentVer As String = MySQLVerSplit(2)
                        If Val(CurrentVer) < 45 Then
                            ' Earlier version of MySQL 5.1.x
                            upgrade5_1 = True
                            logEvent("INFO: Found outdated MySQL 5.1.x Instance, updating to current version.")
                            Dim myProcess As Process = System.Diagnostics.Process.Start("msiexec.exe", "/norestart /passive /x {6A152894-9026-4DE0-9A1D-72FC215C1BFD} /l* Log\uninstall.log")
                            myProcess.WaitForExit(-1)
                        End If
                    End If

                    logEvent("INFO: Installing MySQL...")
                    wait(1000)

                    ' MySQL 5.0.x to 5.1.x upgrade will start the 5.0.x server at installation complete.
                    ' A stopService() will not do the trick resulting in service name collisions.
                    '
                    stopService("MySQL")

                    ' Remove the Service to avoid a collision
                    '
                    removeService("MySQL")

                    ' Install current version of MySQL
                    MySQLDATADIR = ProgramFilesDir & "\MySQL\MySQL Server 5.1"
                    ' The stopService and removeService calls above run on every MySQL install,
                    ' not only on upgrades. MySQLDATADIR and MySQLInstall are only logged; the
                    ' msiexec command builds the same MySQL Server 5.1 path for both DATADIR and
                    ' INSTALLDIR on its own.
                    MySQLInstall = MySQLDATADIR
                    logEvent("      DATADIR=" & MySQLDATADIR)
                    logEvent("      INSTALLDIR=" & MySQLInstall)
                    ' WhereMySQL is not quoted in the command, so its path must be free of spaces.
                    ' The install runs with /qn and writes its log to Log\mysqlinstall.log under
                    ' the current directory.
                    Dim MYSQLCMD As String = "/norestart /i " & WhereMySQL & " /qn DATADIR=""" & ProgramFilesDir & "\MySQL\MySQL Server 5.1"" INSTALLDIR=""" & ProgramFilesDir & "\MySQL\MySQL Server 5.1"" /l* """ & Environment.CurrentDirectory & "\Log\mysqlinstall.log"""
                    Dim myProcess2 As Process = System.Diagnostics.Process.Start("msiexec.exe", MYSQLCMD)
                    myProcess2.WaitForExit(-1)

                    ' Migrate the MySQL Database
                    If upgrade Then
                        ' Migration happens only if the 5.0 data folder still exists. Without that
                        ' folder, an upgrade from 5.0 ends here and MySQLInstanceConfig is not
                        ' run.
                        Dim MySQLInstanceCMD As String

                        logEvent("INFO: Migrating MySQL Database(s)...")
                        ' Check for orphaned database tree.
                        If System.IO.Directory.Exists(ProgramFilesDir & "\MySQL\MySQL Server 5.0\data") Then
                            ' A data folder created by the new install is first renamed to
                            ' data.old, because Directory.Move needs a destination that does not
                            ' exist. If data.old already exists, that rename throws and installSW
                            ' stops with the exception.
                            If System.IO.Directory.Exists(ProgramFilesDir & "\MySQL\MySQL Server 5.1\data") Then
                                ' Backup old database copy.
                                logEvent("INFO: Backup new database instance.")
                                System.IO.Directory.Move(ProgramFilesDir & "\MySQL\MySQL Server 5.1\data", ProgramFilesDir & "\MySQL\MySQL Server 5.1\data.old")
                            End If

                            ' Import the orphaned datadir
                            logEvent("INFO: Importing prior database instance.")
                            System.IO.Directory.Move(ProgramFilesDir & "\MySQL\MySQL Server 5.0\data", ProgramFilesDir & "\MySQL\MySQL Server 5.1\data")

                            ' Update the mysql.ini instance data
                            logEvent("INFO: Updating MySQL service.")
                            ' MySQLInstanceConfig runs with -i -q, the instance name, the log
                            ' file, the install path and ServiceName=MySQL. MySQL is the same
                            ' service name that removeService was given above.
                            MySQLInstanceCMD = "-i -q ""-nMySQL Server 5.1"" ""-l" & Environment.CurrentDirectory & "\Log\mysqlinstall.log"" ""-p" & ProgramFilesDir & "\MySQL\MySQL Server 5.1"" ServiceName=MySQL"
                            Dim myProcess4 As Process = System.Diagnostics.Process.Start(ProgramFilesDir & "\MySQL\MySQL Server 5.1\bin\MySQLInstanceConfig.exe", MySQLInstanceCMD)
                            myProcess4.WaitForExit(-1)
                            logEvent("INFO: MySQL Database update complete.")
                        End If
                    Else
                        If upgrade5_1 Then
                            ' Reinstall service.
                            logEvent("INFO: Updating MySQL service.")
                            ' A 5.1 upgrade with no 5.0 data reuses the same MySQLInstanceConfig
                            ' arguments to set the service up again.
                            Dim MySQLInstanceCMD As String = "-i -q ""-nMySQL Server 5.1"" ""-l" & Environment.CurrentDirectory & "\Log\mysqlinstall.log"" ""-p" & ProgramFilesDir & "\MySQL\MySQL Server 5.1"" ServiceName=MySQL"
                            Dim myProcess4 As Process = System.Diagnostics.Process.Start(ProgramFilesDir & "\MySQL\MySQL Server 5.1\bin\MySQLInstanceConfig.exe", MySQLInstanceCMD)
                            myProcess4.WaitForExit(-1)
                        Else
                            logEvent("INFO: Calling MySQL create new instance...")
                            ' Run the instance creation script for this version of MySQL.
                            Dim myProcess3 As Process = System.Diagnostics.Process.Start(ProgramFilesDir & "\MySQL\MySQL Server 5.1\bin\MySQLInstanceConfig.exe")
                            ' On a fresh install MySQLInstanceConfig is started with no arguments,
                            ' and the pass waits until it exits.
                            myProcess3.WaitForExit(-1)
                        End If
                    End If

                    info.Hide()
                    MySQLChk.Enabled = False
                Else
                    If SilentArg Then
                        logEvent("ERROR: File Not Found: " & WhereMySQL)
                        Me.Close()
                    Else
                        MsgBox("File Not Found: " & WhereMySQL, MsgBoxStyle.Exclamation)
                    End If
                End If
            End If

            ' The Finish state needs these eight boxes to be disabled; the two Visual C++ boxes
            ' and WinPcap are not part of this test. A box that Load left disabled counts as done.
            ' Otherwise the form is shown again with focus on Install. Any box still Checked and
            ' Enabled, such as one whose package file was missing, is tried again on the next
            ' press.
            If Not JREChk.Enabled And Not MySQLChk.Enabled And Not PHPChk.Enabled And Not ApacheChk.Enabled And _
                Not PerlChk.Enabled And Not SSHChk.Enabled And Not ImDiskChk.Enabled And Not WiresharkChk.Enabled Then
                info.Close()
                InstallBtn.Enabled = False
                CloseBtn.Text = "Finish"
                Me.Show()
                CloseBtn.Focus()
                Refresh()
            Else
                InstallBtn.Focus()
                Refresh()
                Me.Show()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ends the whole process with exit code 0, whatever state the install is in.
    ''' </summary>
    Private Sub CloseBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseBtn.Click
        Environment.Exit(0)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reads the command-line options first, since SilentArg decides how every later problem is
    ''' reported. It then parses install.ini and compares each listed package with the registry. It
    ''' ticks and enables a box when the package is absent or out of date, and labels current
    ''' products as installed. Most branches also require the package file to exist, but the Apache,
    ''' WinPcap and ImDisk update branches tick without that check, and installSW then reports File
    ''' Not Found. Finally it prefixes the titles with ProductName and, in silent mode, either exits
    ''' or runs installSW and closes.
    ''' </summary>
    Private Sub LANTEBEXSetupMainScreen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim THIRDPARTY_FILE As String = ""
        Dim SW() As String
        Dim IMDISK_INSTALL_PKG As String = ""
        Dim TARGET_INSTALL_DIR As String = ""
        Dim JRE_INSTALL_PKG As String = ""
        Dim INIFILE As String
        Dim TextFileReader As Microsoft.VisualBasic.FileIO.TextFieldParser
        Dim WINPCAP_INSTALL_PKG As String = ""
        Dim WIRESHARK_INSTALL_PKG As String = ""
        Dim MYSQL_INSTALL_PKG As String = ""
        Dim OPENSSH_INSTALL_PKG As String = ""
        Dim PERL_INSTALL_PKG As String = ""
        Dim PHP_INSTALL_PKG As String = ""
        Dim APACHE_INSTALL_PKG As String = ""
        Dim VC_REDIST_PKG As String = ""
        Dim VC_REDISTx64_PKG As String = ""
        Dim statusMsg As String = ""
        Dim USE64BIT As Boolean
        USE64BIT = False
        ' Default Product Name
        Dim ProductName As String = "FENNOTIX"

        ' USE64BIT selects the Wow6432Node view for the Visual C++, PHP and Apache lookups, and
        ' for Perl's first try. The JRE, MySQL, Wireshark, WinPcap, OpenSSH and ImDisk checks read
        ' only the native keys.
        If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64" Then
            USE64BIT = True
        End If

        'Read commands line parameters
        getOptions()

        ' getOptions has already run at this point, so a missing install.ini is reported in the
        ' right mode before exit code 1.
        INIFILE = Environment.CurrentDirectory & "\" & "install.ini"
        If Not My.Computer.FileSystem.FileExists(INIFILE) Then
            If SilentArg Then
                logEvent("ERROR: Cannot locate file " & INIFILE)
                Me.Close()
            Else
                MsgBox("Cannot locate file " & INIFILE, MsgBoxStyle.Exclamation)
            End If
            System.Environment.Exit(1)
            Me.Close()
        End If

        TextFileReader = My.Computer.FileSystem.OpenTextFieldParser(INIFILE)
        TextFileReader.TextFieldType = FileIO.FieldType.Delimited
        With TextFileReader
            ' Parsing mirrors installSW, but here each known key triggers a registry check that
            ' sets its checkbox instead of storing the path. Keys are matched exactly here,
            ' including VCRedist and VCRedistx64, which installSW matches case-insensitively after
            ' trimming.
            .Delimiters = New String() {"\r"}
            Do While Not TextFileReader.EndOfData
                Try
                    SW = TextFileReader.ReadFields()
                    For Each line As String In SW
                        Dim parts() As String
                        parts = Split(line, "=")
                        If parts(0) = "ProductName" Then
                            ProductName = parts(1).Trim
                        End If

                        If parts(0) = "JRE" Then
                            THIRDPARTY_FILE = parts(1)
                            ' get version information and set checkbox
                            Dim jreVersion As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JavaSoft\Java Runtime Environment", "CurrentVersion", 0)
                            ' If the package file is missing, the box is disabled and unticked
                            ' whatever is installed. Otherwise CurrentVersion is compared with 1.6
                            ' as a number: 1.5 is below and ticks the box, while 1.8 goes on to
                            ' the Java 6 check. A missing value gives the default 0, which is
                            ' below 1.6.
                            If Not My.Computer.FileSystem.FileExists(THIRDPARTY_FILE) Then
                                JREChk.Enabled = False
                                JREChk.Checked = False
                            ElseIf jreVersion < 1.6 Then
                                If My.Computer.FileSystem.FileExists(THIRDPARTY_FILE) Then
                                    JREChk.Enabled = True
                                    JREChk.Checked = True
                                End If
                            Else
                                Dim macheck As Object = True
                                ' Java 6.0 is a special case.
                                Dim jreJava6Version As String
                                ' Java6FamilyVersion is split at '_', and the part after it is
                                ' read as a build number. 1.6.0_20 gives 20, which is 19 or more,
                                ' so the box is only labelled installed. A smaller build, or no
                                ' value at all, ticks the box. A non-empty value with no '_' makes
                                ' jreJava6Parts(1) throw.
                                jreJava6Version = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JavaSoft\Java Runtime Environment", "Java6FamilyVersion", "")
                                If jreJava6Version <> "" Then
                                    Dim jreJava6Parts() As String = Split(jreJava6Version, "_")
                                    Dim jreJava6VersionBuild As String = jreJava6Parts(1)
                                    If Val(jreJava6VersionBuild) >= 19 Then
                                        macheck = False
                                    End If
                                End If

                                If macheck = True Then
                                    JREChk.Enabled = True
                                    JREChk.Checked = True
                                Else
                                    Dim labelText As String
                                    labelText = JREChk.Text
                                    JREChk.Text = labelText & " (installed)"
                                End If
                            End If
                        End If

                        If parts(0) = "VCRedist" Then
                            THIRDPARTY_FILE = parts(1)
                            Dim nVal As Integer = 0

                            ' Installed is read into an Integer, and both a missing key and a
                            ' missing value leave it at 0. Zero ticks the box when the package
                            ' exists, and any other value marks the x86 runtime as present.
                            If USE64BIT = True Then
                                nVal = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\VisualStudio\14.0\VC\Runtimes\X86", "Installed", 0)
                            Else
                                nVal = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\VisualStudio\14.0\VC\Runtimes\X86", "Installed", 0)
                            End If

                            If Not My.Computer.FileSystem.FileExists(THIRDPARTY_FILE) Then
                                VCDistChk.Enabled = False
                                VCDistChk.Checked = False
                                ' get version information and set checkbox
                            ElseIf nVal = 0 Then
                                If My.Computer.FileSystem.FileExists(THIRDPARTY_FILE) Then
                                    VCDistChk.Enabled = True
                                    VCDistChk.Checked = True
                                End If
                            Else
                                Dim labelText As String
                                labelText = VCDistChk.Text
                                VCDistChk.Text = labelText & " (installed)"
                            End If
                        End If

                        If parts(0) = "VCRedistx64" Then
                            THIRDPARTY_FILE = parts(1)
                            Dim nVal As Integer = 0

                            ' Same test for the x64 runtime, reading the Runtimes\X64 key.
                            If USE64BIT = True Then
                                nVal = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\VisualStudio\14.0\VC\Runtimes\X64", "Installed", 0)
                            Else
                                nVal = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\VisualStudio\14.0\VC\Runtimes\X64", "Installed", 0)
                            End If

                            If Not My.Computer.FileSystem.FileExists(THIRDPARTY_FILE) Then
                                VCDistx64Chk.Enabled = False
                                VCDistx64Chk.Checked = False
                                ' get version information and set checkbox
                            ElseIf nVal = 0 Then
                                If My.Computer.FileSystem.FileExists(THIRDPARTY_FILE) Then
                                    VCDistx64Chk.Enabled = True
                                    VCDistx64Chk.Checked = True
                                End If
                            Else
                                Dim labelText As String
                                labelText = VCDistx64Chk.Text
                                VCDistx64Chk.Text = labelText & " (installed)"
                            End If
                        End If


                        If parts(0) = "MySQL" Then
                            THIRDPARTY_FILE = parts(1)
                            ' get version information and set checkbox
                            Dim mysqlVersion As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\MySQL AB\MysQL Server 5.1", "Version", Nothing)
                            ' With no 5.1 Version value, the box is ticked when the package
                            ' exists. This also covers a machine that has only 5.0, whose install
                            ' installSW then finds and removes.
                            If mysqlVersion = Nothing Then
                                If My.Computer.FileSystem.FileExists(THIRDPARTY_FILE) Then
                                    MySQLChk.Enabled = True
                                    MySQLChk.Checked = True
                                End If
                            Else
                                Dim mysqlVersionParts() As String = Split(mysqlVersion, ".")
                                ' Old known ver is 5.1.45-log
                                Dim CurrentVer As String = mysqlVersionParts(2)
                                ' Val reads the leading digits of the third part, so 5.1.45-log
                                ' gives 45 and counts as current. This matches the removal test in
                                ' installSW, so whatever is offered here is also removed there.
                                If Val(CurrentVer) < 45 Then
                                    ' Provide a 5.1.x upgrade path
                                    If My.Computer.FileSystem.FileExists(THIRDPARTY_FILE) Then
                                        MySQLChk.Enabled = True
                                        MySQLChk.Checked = True
                                    End If
                                Else
                                    Dim labelText As String
                                    labelText = MySQLChk.Text
                                    MySQLChk.Text = labelText & " (installed)"
                                End If
                            End If
                        End If

                        If parts(0) = "PHP" Then
                            THIRDPARTY_FILE = parts(1)
                            Dim PHPVer As String = ""
                            If USE64BIT = True Then
                                ' This reads the same uninstall key that UpdateVersion reads for
                                ' fennotixRemove.
                                PHPVer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{F1AFFF20-7A40-402D-8B05-3C64AF14798D}_is1", "DisplayVersion", Nothing)
                            Else
                                PHPVer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{F1AFFF20-7A40-402D-8B05-3C64AF14798D}_is1", "DisplayVersion", Nothing)
                            End If
                            ' The installed PHP version is parsed only when it has exactly three
                            ' dot-separated parts. Any other shape leaves it at 0.0.0, so any
                            ' three-part package version above zero counts as newer. Each part is
                            ' converted to Integer, so a non-numeric part throws.
                            If PHPVer = Nothing Then
                                If My.Computer.FileSystem.FileExists(THIRDPARTY_FILE) Then
                                    PHPChk.Enabled = True
                                    PHPChk.Checked = True
                                End If
                            Else
                                Dim MajorVer As Integer = 0
                                Dim MinorVer As Integer = 0
                                Dim BuildVer As Integer = 0
                                If Split(PHPVer, ".").Length = 3 Then
                                    MajorVer = Split(PHPVer, ".")(0)
                                    MinorVer = Split(PHPVer, ".")(1)
                                    BuildVer = Split(PHPVer, ".")(2)
                                End If
                                If My.Computer.FileSystem.FileExists(THIRDPARTY_FILE) Then
                                    Dim infoVer As Boolean = False
                                    ' The package version is the text between the first and second
                                    ' '-' of the package path. For packages\php-1.2.10-setup.exe
                                    ' against an installed 1.2.9, that gives 1.2.10, and the
                                    ' comparison returns 1, so the box is ticked. A path with no
                                    ' '-' makes index 1 throw. A piece without exactly three parts
                                    ' leaves the box labelled installed.
                                    Dim PHPInfo As String = Split(THIRDPARTY_FILE, "-")(1)
                                    If Split(PHPInfo, ".").Length = 3 Then
                                        ' Parts are compared in order from major to build, and the
                                        ' first part that differs decides whether the box is ticked.
                                        infoVer = compareVersionText(PHPInfo, MajorVer & "." & MinorVer & "." & BuildVer) > 0
                                    End If
                                    If infoVer = True Then
                                        PHPChk.Enabled = True
                                        PHPChk.Checked = True
                                    Else
                                        Dim labelText As String
                                        labelText = PHPChk.Text
                                        PHPChk.Text = labelText & " (installed)"
                                    End If
                                Else
                                    Dim labelText As String
                                    labelText = PHPChk.Text
                                    PHPChk.Text = labelText & " (installed)"
                                End If
                            End If
                        End If

                        If parts(0) = "Apache" Then
                            THIRDPARTY_FILE = parts(1)
                            Dim ApacheVer As String = ""
                            Dim opensslVersion As String = ""
                            If USE64BIT = True Then
                                ApacheVer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Apache Software Foundation\Apache\" & CurrentApacheVersion, "ServerRoot", Nothing)
                                opensslVersion = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Apache Software Foundation\Apache\" & CurrentApacheVersion, "OpenSSLVersion", Nothing)
                            Else
                                ApacheVer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Apache Software Foundation\Apache\" & CurrentApacheVersion, "ServerRoot", Nothing)
                                opensslVersion = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Apache Software Foundation\Apache\" & CurrentApacheVersion, "OpenSSLVersion", Nothing)
                            End If
                            ' A missing ServerRoot under the CurrentApacheVersion key means this
                            ' Apache version is not installed, and the box is ticked if the
                            ' package exists. When ServerRoot is present, OpenSSLVersion decides.
                            ' If it is missing, or if its text is not a substring of the package
                            ' path, the box is ticked without a file check. If the text is found
                            ' in the path, the box is labelled installed.
                            If ApacheVer = Nothing Then
                                If My.Computer.FileSystem.FileExists(THIRDPARTY_FILE) Then
                                    ApacheChk.Enabled = True
                                    ApacheChk.Checked = True
                                End If
                            Else
                                Dim labelText As String
                                labelText = ApacheChk.Text
                                If opensslVersion = Nothing Then
                                    ApacheChk.Enabled = True
                                    ApacheChk.Checked = True
                                Else
                                    If Not THIRDPARTY_FILE.Contains(opensslVersion) Then
                                        ApacheChk.Enabled = True
                                        ApacheChk.Checked = True
                                    Else
                                        ApacheChk.Text = labelText & " (installed)"
                                    End If
                                End If
                            End If
                        End If
                        If parts(0) = "Wireshark" Then
                            THIRDPARTY_FILE = parts(1)
                            ' The package version is the a.b.c that follows a '-' and comes before
                            ' .exe, so Wireshark-1.2.3.exe gives 1.2.3. A name that does not match
                            ' gives an empty string, which compareVersionText treats as 0.
                            Dim pattern As New Regex("-(\d+\.\d+\.\d+)\.exe")
                            Dim versionipk As Object = pattern.Match(THIRDPARTY_FILE).Groups.Item(1).ToString
                            Dim wsharkVer As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\Wireshark", "DisplayVersion", Nothing)
                            Dim wiresharkUninstall As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\Wireshark", "UninstallString", Nothing)
                            ' Test for uninstall info to fix difference between the version string and the product code info.
                            If wiresharkUninstall = Nothing Then
                                ' With no UninstallString, Wireshark counts as not installed even
                                ' if DisplayVersion exists. The label then shows the package
                                ' version.
                                If My.Computer.FileSystem.FileExists(THIRDPARTY_FILE) Then
                                    Dim labelText As String
                                    labelText = WiresharkChk.Text
                                    WiresharkChk.Text = labelText & " " & versionipk
                                    WiresharkChk.Enabled = True
                                    WiresharkChk.Checked = True
                                End If
                            Else
                                ' Versions are compared part by part as numbers. A Nothing
                                ' wsharkVer counts as older.
                                If compareVersionText(wsharkVer, versionipk) >= 0 Then
                                    ' Installed versions that are equal or newer are labelled with
                                    ' the installed version. For example, installed 1.2.10 against
                                    ' package 1.2.9 compares 10 with 9 and returns 1, so the box
                                    ' is not ticked.
                                    Dim labelText As String
                                    labelText = WiresharkChk.Text
                                    WiresharkChk.Text = labelText & " " & wsharkVer & " (installed)"
                                Else
                                    If System.IO.File.Exists(THIRDPARTY_FILE) Then
                                        Dim labelText As String
                                        labelText = WiresharkChk.Text
                                        WiresharkChk.Text = labelText & " " & versionipk
                                        WiresharkChk.Enabled = True
                                        WiresharkChk.Checked = True
                                    End If
                                End If
                            End If
                        End If
                        If parts(0) = "WinPcap" Then
                            THIRDPARTY_FILE = parts(1)
                            ' The package version comes from underscores in the file name and is
                            ' then turned into dots: WinPcap_1_2_3.exe gives 1_2_3 and then 1.2.3.
                            ' The installed version is the second space-separated word of
                            ' DisplayName, so WinPcap 1.2.3 gives 1.2.3. A DisplayName with no
                            ' space makes that index throw.
                            Dim pattern As New Regex("_(\d+_\d+_\d+)\.exe")
                            Dim versionipk As Object = pattern.Match(THIRDPARTY_FILE).Groups.Item(1).ToString
                            Dim winPcapVer As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\WinPcapInst", "DisplayName", Nothing)
                            Dim winPcapUninstall As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\WinPcapInst", "UninstallString", Nothing)
                            versionipk = Regex.Replace(versionipk, "_", ".")
                            If winPcapVer <> Nothing Then
                                winPcapVer = Split(winPcapVer, " ")(1)
                            End If
                            ' Test for uninstall info to fix difference between the version string and the product code info.
                            If winPcapUninstall = Nothing Then
                                If My.Computer.FileSystem.FileExists(THIRDPARTY_FILE) Then
                                    Dim labelText As String
                                    labelText = WinPcapChk.Text
                                    WinPcapChk.Text = labelText & " " & versionipk
                                    WinPcapChk.Enabled = True
                                    WinPcapChk.Checked = True
                                End If
                            Else
                                ' When the installed version is older, the box is ticked without
                                ' checking that the package file exists. installSW then reports
                                ' File Not Found if it is missing.
                                If compareVersionText(winPcapVer, versionipk) >= 0 Then
                                    Dim labelText As String
                                    labelText = WinPcapChk.Text
                                    WinPcapChk.Text = labelText & " " & winPcapVer & " (installed)"
                                Else
                                    Dim labelText As String
                                    labelText = WinPcapChk.Text
                                    WinPcapChk.Text = labelText & " " & versionipk
                                    WinPcapChk.Enabled = True
                                    WinPcapChk.Checked = True
                                End If
                            End If
                        End If
                        If parts(0) = "Perl" Then
                            THIRDPARTY_FILE = parts(1)
                            ' Try to read the registry entry for Active Perl.  Look for
                            ' 32-bit, 64-bit, and 32-bit in 64-bit.
                            Dim PerlVersion As String = Nothing
                            If USE64BIT = True Then
                                PerlVersion = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\ActiveState\ActivePerl", "CurrentVersion", Nothing)
                            End If
                            If PerlVersion = Nothing Then
                                PerlVersion = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ActiveState\ActivePerl", "CurrentVersion", Nothing)
                            End If
                            ' A found CurrentVersion is converted with CDbl and compared with 827:
                            ' 826 ticks the box, while 827 or more labels it installed. A value
                            ' that is not a number makes CDbl throw.
                            If PerlVersion = Nothing Then
                                ' Perl key doesn't exist.
                                If My.Computer.FileSystem.FileExists(THIRDPARTY_FILE) Then
                                    PerlChk.Enabled = True
                                    PerlChk.Checked = True
                                End If
                            Else
                                ' Test if version installed exceeds perl install request.
                                If CDbl(PerlVersion) < 827 Then
                                    If My.Computer.FileSystem.FileExists(THIRDPARTY_FILE) Then
                                        PerlChk.Enabled = True
                                        PerlChk.Checked = True
                                    End If
                                Else
                                    Dim labelText As String
                                    labelText = PerlChk.Text
                                    PerlChk.Text = labelText & " (installed)"
                                End If
                            End If
                        End If
                        If parts(0) = "OpenSSH" Then
                            THIRDPARTY_FILE = parts(1)
                            ' OpenSSH counts as installed whenever its uninstall key has an
                            ' UninstallString; no version is compared.
                            Dim ssh As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\OpenSSH", "UninstallString", Nothing)
                            If ssh = Nothing Then
                                ' When OpenSSH is absent, the box is ticked only if getOSVersion
                                ' returns the text supported. Any other result leaves the box as
                                ' it was and adds no label.
                                If getOSVersion() = "supported" Then
                                    If My.Computer.FileSystem.FileExists(THIRDPARTY_FILE) Then
                                        SSHChk.Enabled = True
                                        SSHChk.Checked = True
                                    End If
                                End If
                            Else
                                Dim labelText As String
                                labelText = SSHChk.Text
                                SSHChk.Text = labelText & " (installed)"
                            End If
                        End If

                        If parts(0) = "ImDisk" Then
                            THIRDPARTY_FILE = parts(1)
                            Dim imDiskVer As String = ""
                            Dim imDiskRsrvd As String = ""
                            imDiskVer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\ImDisk", "DisplayName", Nothing)
                            imDiskRsrvd = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\ImDisk", "DeleteFlag", Nothing)

                            ' The DeleteFlag value on the ImDisk service key is checked before
                            ' anything else. While it is present, the box is never ticked and its
                            ' label asks for a reboot.
                            If imDiskRsrvd <> Nothing Then
                                ' imDisk service entry was defined to be removed.
                                Dim labelText As String
                                labelText = ImDiskChk.Text
                                ImDiskChk.Text = labelText & " (Marked removed, reboot required)"
                                logEvent("INFO: Imdisk service marked for removal. Reboot required.")
                            Else
                                If imDiskVer = Nothing Then
                                    If My.Computer.FileSystem.FileExists(THIRDPARTY_FILE) Then
                                        ImDiskChk.Enabled = True
                                        ImDiskChk.Checked = True
                                    End If
                                Else
                                    ' Check if current or need to update
                                    If compareCurrentToInstalledVer() = 1 Then
                                        ' A result of 1 from compareCurrentToInstalledVer ticks
                                        ' the box without a file check. Any other result labels
                                        ' ImDisk as installed.
                                        ImDiskChk.Enabled = True
                                        ImDiskChk.Checked = True
                                    Else
                                        Dim labelText As String
                                        labelText = ImDiskChk.Text
                                        ImDiskChk.Text = labelText & " (installed)"
                                    End If
                                End If

                            End If
                        End If
                    Next
                Catch ex As FileIO.MalformedLineException
                    If SilentArg Then
                        logEvent("INFO: Line " & ex.Message & "is not valid and will be skipped.")
                    Else
                        MsgBox("Line " & ex.Message & "is not valid and will be skipped.")
                    End If
                End Try
            Loop
        End With
        TextFileReader.Close()
        ' Without a ProductName line, the label and caption get the default "FENNOTIX" prefix.
        Label1.Text = ProductName & " " & Label1.Text
        Text = ProductName & " " & Text
        ' If nothing ended up ticked, silent mode exits with code 0 at once, before installSW
        ' runs. Interactive mode shows a message and disables Install.
        If Not JREChk.Checked And Not MySQLChk.Checked And Not PHPChk.Checked And Not ApacheChk.Checked And _
                    Not PerlChk.Checked And Not SSHChk.Checked And Not ImDiskChk.Checked And _
                    Not VCDistChk.Checked And Not VCDistx64Chk.Checked And Not WinPcapChk.Checked And _
                    Not WiresharkChk.Checked Then

            If SilentArg Then
                logEvent("INFO: No Third Party software to install.")
                System.Environment.Exit(0)
            Else
                MsgBox("No Third Party software to install.", MsgBoxStyle.Information)
            End If
            InstallBtn.Enabled = False
        End If
        ' In silent mode the install runs from inside Load, before the form is first shown, and
        ' the form is closed afterwards.
        If SilentArg Then
            installSW()
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Sets SilentArg when any argument is exactly -s or -silent. The match is case-sensitive, and
    ''' any other argument is ignored. It also deletes Log\third_party_install.log under the current
    ''' directory if it exists, and a failed delete is ignored.
    ''' </summary>
    Private Sub getOptions()
        ' Split argument at " " boundaries
        Dim CmdArgs() As String = Environment.GetCommandLineArgs()
        For Each arg As String In CmdArgs
            If arg = "-s" Or arg = "-silent" Then
                SilentArg = True
            End If
        Next

        ' Determine if this is a new launch, if so remove the log file.
        If File.Exists(Environment.CurrentDirectory & "\Log\third_party_install.log") Then
            Try
                File.Delete(Environment.CurrentDirectory & "\Log\third_party_install.log")
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stops and removes Apache 2.2 and the older PHP install, deletes the local tracedata user and
    ''' FENNOTIX Users group, and cleans the machine Path. Every failure in these steps is swallowed.
    ''' </summary>
    Public Sub UpdateVersion()
        ' Each uninstall location is read through getRegistryValue with Nothing as the default, so
        ' a missing key or value leaves that variable Nothing.
        Dim fennotixRemove As String = ""
        Dim apacheRemove As String
        Dim USE64BIT As Boolean = False
        Dim myProcess As Process
        Dim DefaultInstallDir As String
        Dim phpRemove As String = ""

        apacheRemove = ""
        USE64BIT = False
        Dim ProgramFilesDir As String = Environment.GetEnvironmentVariable("programfiles")
        If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64" Then
            ProgramFilesDir = Environment.GetEnvironmentVariable("programfiles(x86)")
            USE64BIT = True
        End If

        If USE64BIT Then
            apacheRemove = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{DBD38FF7-0D91-4BCB-9EC8-628551B2DF1E}_is1", "UninstallString", Nothing)
            fennotixRemove = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{F1AFFF20-7A40-402D-8B05-3C64AF14798D}_is1", "UninstallString", Nothing)
            phpRemove = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PHP", "InstallDir", Nothing)
        Else
            apacheRemove = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{DBD38FF7-0D91-4BCB-9EC8-628551B2DF1E}_is1", "UninstallString", Nothing)
            fennotixRemove = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{F1AFFF20-7A40-402D-8B05-3C64AF14798D}_is1", "UninstallString", Nothing)
            phpRemove = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\PHP", "InstallDir", Nothing)
        End If

        ' stopFENNOTIXServices stops the Apache2.2 service before any of its files are touched.
        stopFENNOTIXServices()

        'get current work directory\path
        Dim DIR As String = Environment.CurrentDirectory
        Dim DIR2() As String = DIR.Split("/")

        'get current work directory\path and split into an array
        Dim DIR3() As String = Environment.CurrentDirectory.Split("\")
        ' DefaultInstallDir is the first piece of the current directory split at backslashes,
        ' which is its drive: D:\setup gives D:. It is used only to build the fallback Apache 2.2
        ' uninstaller path.
        DefaultInstallDir = ""

        ' use the first element of the array (the drive) as the default install directory path
        For Each element As String In DIR3
            DefaultInstallDir = element
            Exit For
        Next
        '-----------------------------------------------------
        'run apache 2.2 uninstall exe file
        If apacheRemove <> Nothing Then
            apacheRemove = apacheRemove.Trim(""""c)
        Else
            apacheRemove = DefaultInstallDir & "\Program Files (x86)\Apache Software Foundation\Apache2.2\unins000.exe"
        End If
        '-------------------------------------------
        fennotixRemove = phpRemove & "\unins000.exe"

        myProcess = New Process
        Dim myStartInfo As New ProcessStartInfo
        myStartInfo.WindowStyle = ProcessWindowStyle.Normal

        Try 'removed current OSV TM and PHP installs.
            If apacheRemove <> Nothing Then
                myStartInfo.WindowStyle = ProcessWindowStyle.Normal
                ' The Apache service is removed first with httpd.exe -k uninstall from the bin
                ' folder beside the uninstaller. The uninstaller then runs silently, and finally
                ' the whole folder is deleted recursively. Any exception, such as a missing
                ' httpd.exe, jumps to the empty Catch and skips every later step here, including
                ' the folder deletion.
                myStartInfo.FileName = apacheRemove.Substring(0, apacheRemove.LastIndexOf("\"c)) & "\bin\httpd.exe"
                myStartInfo.Arguments = " -k uninstall"
                myProcess = System.Diagnostics.Process.Start(myStartInfo)
                myProcess.WaitForExit()
                wait(3)
                If apacheRemove <> Nothing Then
                    If File.Exists(apacheRemove) Then
                        myStartInfo.WindowStyle = ProcessWindowStyle.Normal
                        myStartInfo.FileName = apacheRemove
                        myStartInfo.Arguments = "/SILENT /NORESTART"
                        myProcess = System.Diagnostics.Process.Start(myStartInfo)
                        myProcess.WaitForExit()
                    End If
                End If
                System.IO.Directory.Delete(apacheRemove.Substring(0, apacheRemove.LastIndexOf("\"c)) & "\", True)
                killProcs("ApacheMonitor")
            End If
        Catch ex As Exception

        End Try
        Try
            If fennotixRemove <> Nothing Then
                ' Once the older uninstaller finishes, PHPChk is forced to Checked and Enabled,
                ' even if Load had labelled PHP installed. An exception from Process.Start is
                ' swallowed and leaves PHPChk as it was.
                If File.Exists(fennotixRemove) Then
                    myStartInfo.WindowStyle = ProcessWindowStyle.Normal
                    myStartInfo.FileName = fennotixRemove
                    myStartInfo.Arguments = "/SILENT /NORESTART"
                    myProcess = System.Diagnostics.Process.Start(myStartInfo)
                    myProcess.WaitForExit()
                    PHPChk.Checked = True
                    PHPChk.Enabled = True
                End If
            End If
        Catch ex As Exception

        End Try
        ''try to remove tracedata user and FENNOTIX Users Group
        Try
            ' The local machine's accounts are reached through the WinNT provider, and
            ' Children.Find throws when an entry does not exist. The user lookup therefore has its
            ' own Try, so a missing user does not stop the group removal, while a missing group
            ' ends in the outer empty Catch.
            Dim localDirectory As New DirectoryServices.DirectoryEntry("WinNT://" & Environment.MachineName & ",computer")
            Dim oUser As DirectoryServices.DirectoryEntry
            Dim oGroup As DirectoryServices.DirectoryEntry

            ' Find the user and group among the children.
            ' Remove user and group if one exists.
            Try
                oUser = localDirectory.Children.Find("tracedata", "user")
                If oUser.Name <> "" Then
                    localDirectory.Children.Remove(oUser)
                End If
            Catch userEx As Exception

            End Try
            oGroup = localDirectory.Children.Find("FENNOTIX Users", "group")

            If oGroup.Name <> "" Then
                localDirectory.Children.Remove(oGroup)
            End If

        Catch ex As Exception

        End Try

        ' updateEnvironmentPath is called outside any Try, so an exception from changing the
        ' machine Path is passed on to installSW.
        updateEnvironmentPath()

    End Sub
    ''' <summary>
    ''' Stops the Apache2.2 service through stopService, pauses, and processes pending window
    ''' messages. It returns True whatever stopService did.
    ''' </summary>
    Public Function stopFENNOTIXServices() As Boolean
        stopService("Apache2.2")
        wait(10)
        System.Windows.Forms.Application.DoEvents()
        Return True

    End Function

    ''' <summary>
    ''' Rewrites the machine-level Path without empty entries and without the three PHP folders
    ''' C:\Program Files\PHP, C:\Program Files (x86)\PHP and C:\PHP. Matching is exact and
    ''' case-sensitive, so C:\php, or a PHP folder written with a trailing backslash, is kept. For
    ''' example, C:\A;;C:\PHP;C:\B becomes C:\A;C:\B; with a trailing semicolon. Writing machine
    ''' variables needs administrative rights.
    ''' </summary>
    Public Sub updateEnvironmentPath()
        Dim newEnvPath As String = ""
        Dim envPathPieces As String
        envPathPieces = Environment.GetEnvironmentVariable("Path", EnvironmentVariableTarget.Machine)
        Dim strArr() As String = Split(envPathPieces, ";")

        ' set the system path temporarily to a space
        Environment.SetEnvironmentVariable("Path", " ", EnvironmentVariableTarget.Machine)
        ' strArr was split from the value read before the Path was set to a space, so that
        ' temporary value never enters the rebuilt Path.
        For Each piece As String In strArr
            ' remove empty elements and your current PHP path
            If piece <> "" Then
                If piece <> "C:\Program Files\PHP" And piece <> "C:\Program Files (x86)\PHP" And piece <> "C:\PHP" Then
                    newEnvPath = newEnvPath & piece & ";"
                End If
            End If
        Next
        ' set the system Path to the new path minus whatever was in it before
        Environment.SetEnvironmentVariable("Path", newEnvPath, EnvironmentVariableTarget.Machine)
    End Sub

    ''' <summary>
    ''' Returns the registry value as text, or d when it cannot be read. GetValue gives Nothing for
    ''' a missing key or value, ToString on Nothing throws, and the empty Catch leaves d as the
    ''' result. Any other read error falls back to d the same way.
    ''' </summary>
    Public Function getRegistryValue(ByVal key As String, ByVal value As String, ByVal d As String) As String
        getRegistryValue = d
        Try
            getRegistryValue = My.Computer.Registry.GetValue(key, value, Nothing).ToString
        Catch ex As Exception

        End Try
        Return getRegistryValue
    End Function

    ''' <summary>
    ''' Compares two dotted version strings part by part as numbers and returns -1, 0 or 1 from
    ''' Double.CompareTo. Missing parts count as 0 and Nothing counts as an empty string, so 1.2
    ''' equals 1.2.0. Val reads only leading digits, so 10-log counts as 10 and a non-numeric part
    ''' counts as 0. For 1.2.10 against 1.2.9, the first two parts match and 10 against 9 returns 1,
    ''' although a plain text comparison would order them the other way.
    ''' </summary>
    Private Function compareVersionText(ByVal a As String, ByVal b As String) As Integer
        Dim aParts() As String = If(a, "").Split("."c)
        Dim bParts() As String = If(b, "").Split("."c)
        For i As Integer = 0 To Math.Max(aParts.Length, bParts.Length) - 1
            Dim aVal As Double = If(i < aParts.Length, Val(aParts(i)), 0)
            Dim bVal As Double = If(i < bParts.Length, Val(bParts(i)), 0)
            If aVal <> bVal Then
                Return aVal.CompareTo(bVal)
            End If
        Next
        Return 0
    End Function
End Class
