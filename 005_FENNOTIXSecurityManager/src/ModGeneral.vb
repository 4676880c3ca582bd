Imports System.IO
Imports System.Text.RegularExpressions
Imports System.ServiceProcess
Imports System.Xml


Module ModGeneral

    ' listen ip to lock to localhost
    Public Const ListenIP As String = "127.0.0.1"

    ''' <summary>
    ''' Selects the Wow6432Node registry paths when reading the Apache, PHP and FADE install
    ''' locations.
    ''' </summary>
    Public IsAMD64 As Boolean = False                         ' OS is AMD64 (True) or something else (False)

    ''' <summary>
    ''' The systemdrive variable has no trailing backslash, for example "C:". The helper scripts are
    ''' therefore expected at "C:\checkfirewallrule.bat" and similar.
    ''' </summary>
    Public InstallPath As String = System.Environment.GetEnvironmentVariable("systemdrive")     ' commont root installation path
    Public FENNOTIXConfigPath = InstallPath & "\LANTEBEX\Config"  ' FENNOTIX configuration path

    Public OSVersionSupported As Boolean = False
    ''' <summary>
    ''' Used as the registry subkey name, so it must match the installed Apache version exactly.
    ''' Otherwise ServerRoot is not found.
    ''' </summary>
    Dim CurrentApacheVersion As String = "2.4.66"

    ''' <summary>
    ''' Holds the lines of FENNOTIX.ini. The fade case of setFirewallRule edits and rewrites them in
    ''' place.
    ''' </summary>
    Public AllDirectives() As String = Nothing

    '+------------------------- getFirewallRule -------------------------+
    '+                                                                  +
    '+  Desc: Runs a shell script to capture the current Windows        +
    '+        firewall rule for a specific port.                        +
    '+                                                                  +
    '+  Parameters:                                                     +
    '+     rule - The firewall to check                                 +
    '+                                                                  +
    '+  Returns:                                                        +
    '+     Boolean - True = Port enabled                                +
    '+               False = port disabled or error                     +
    '+                                                                  +
    '+------------------------- getFirewallRule -------------------------+
    Public Function getFirewallRule(ByVal rule As String) As Boolean

        ' Holds -1 on success so the Integer converts to True on return; 0 converts to False,
        ' which is also the result for an empty rule or a nonzero script exit.
        Dim returnCode As Integer = 0

        Dim p As New Process
        Dim procInfo As New ProcessStartInfo

        procInfo.WindowStyle = ProcessWindowStyle.Hidden
        procInfo.FileName = InstallPath & "\checkfirewallrule.bat"
        procInfo.WorkingDirectory = InstallPath
        ' Quoted so that rule names containing spaces reach the script as a single argument.
        procInfo.Arguments = Chr(34) & rule & Chr(34)

        ' validate parameters
        If String.IsNullOrEmpty(rule) Then
            Return (returnCode)
        End If

        Try
            p = Process.Start(procInfo)
            ' No timeout: the calling UI thread waits as long as the script runs.
            p.WaitForExit()

            If p.HasExited AndAlso p.ExitCode = 0 Then
                returnCode = -1
            End If

        Catch ex As Exception
            MsgBox("Unable to get Firewall settings for: " & rule, MsgBoxStyle.Exclamation)
            Return (False)
        End Try

        Return (returnCode)

    End Function


    '+------------------------- getRemoteAccessFields -------------------------+
    '+                                                                         +
    '+  Desc: Checks the Apache httpd.conf listen directives to determine      +
    '+        whether remote web access is allowed.                            +
    '+                                                                         +
    '+  Returns:                                                               +
    '+     Boolean - True = allow remote access                                +
    '+               False = local host only                                   +
    '+                                                                         +
    '+------------------------- getRemoteAccessFields -------------------------+
    Public Function getRemoteAccessFields() As Boolean

        ' default: remote access allowed
        Dim localhostOnly As Boolean = True

        Dim apacheConfDir As String = ""
        Dim apacheConfFile As String = ""

        ' try to get apache bin path
        If IsAMD64 Then
            apacheConfDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Apache Software Foundation\Apache\" & CurrentApacheVersion, "ServerRoot", Nothing)
        Else
            apacheConfDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Apache Software Foundation\Apache\" & CurrentApacheVersion, "ServerRoot", Nothing)
        End If

        ' does apache configuration exist?
        apacheConfFile = apacheConfDir & "conf\httpd.conf"
        If File.Exists(apacheConfFile) Then

            Dim lines() As String = File.ReadAllLines(apacheConfFile)
            Dim line As String

            For Each line In lines
                ' is apache restricted to listening on localhost?
                If Regex.IsMatch(line, "^Listen 127.0.0.1:") Then
                    localhostOnly = False
                End If
            Next

        End If

        Return (localhostOnly)

    End Function

    '+----------------------- updateFirewallFields -----------------------+
    '+                                                                   +
    '+  Desc: Checks Windows firewall rules relevant to FENNOTIX           +
    '+        inputs and sets the corresponding checkboxes.              +
    '+                                                                   +
    '+  Parameters:                                                      +
    '+     displayBanner - Display update banner before populating       +
    '+                     filewall rules.                               +
    '+                                                                   +
    '+----------------------- updateFirewallFields -----------------------+
    Public Sub updateFirewallFields(Optional ByVal displayBanner As Boolean = False)

        ' ftp flag
        Dim ftpEnabled As Boolean = False
        ' phone flag
        Dim phoneEnabled As Boolean = False
        ' rg flag
        Dim rgEnabled As Boolean = False
        ' fade remote access flag
        Dim fadeEnabled As Boolean = False

        If displayBanner Then
            FormMain.lbFirewallRule.Text = "Updating FENNOTIX firewall rules.  Please wait..."
        End If
        ' Runs even without the banner, so the label repaints before the blocking script calls
        ' below hold up the UI thread.
        FormMain.lbFirewallRule.Refresh()

        ' OSVersionSupported stays False until isSupported runs, so calling this first always
        ' takes the unsupported branch.
        If OSVersionSupported = False Then

            ' firewall rules are not available
            ' on Win10/Srv2016

            ' disable sftp checkbox
            FormMain.cbSFTP.Checked = True
            ' On unsupported systems the listener checkboxes are forced to checked and disabled,
            ' and the firewall scripts are never run.
            FormMain.cbSFTP.Text = "SFTP (Enabled)"
            FormMain.cbSFTP.Enabled = False

            ' disable rg checkbox
            FormMain.cbRG.Text = "RG8700 Listener (Enabled)"
            FormMain.cbRG.Checked = True
            FormMain.cbRG.Enabled = False

            ' disable phone checkbox
            FormMain.cbPhone.Text = "Phone Listener (Enabled)"
            FormMain.cbPhone.Checked = True
            FormMain.cbPhone.Enabled = False

            ' remote access depends on the apache listen directive
            If ModGeneral.getRemoteAccessFields() Then
                fadeEnabled = True
            End If

        Else

            ' --- FTP: FTP Port  ---

            ' ftp port
            ftpEnabled = ModGeneral.getFirewallRule("FENNOTIX FTP Port")

            ' command in
            If Not ModGeneral.getFirewallRule("FTP CMD IN") Then
                ftpEnabled = False
            End If

            ' command out
            If Not ModGeneral.getFirewallRule("FTP CMD OUT") Then
                ftpEnabled = False
            End If


            ' --- SFTP: rule ---

            If ModGeneral.getFirewallRule("FENNOTIX SFTP Port") Then
                FormMain.cbSFTP.Text = "SFTP (Enabled)"
                FormMain.cbSFTP.Checked = True
            Else
                FormMain.cbSFTP.Text = "SFTP (Disabled)"
                FormMain.cbSFTP.Checked = False
            End If


            '--- RG8700: RG Control Ports ---

            ' control ports
            rgEnabled = ModGeneral.getFirewallRule("FENNOTIX RG8700 Control Ports")
            ' listen ports
            If Not ModGeneral.getFirewallRule("FENNOTIX RG8700 Listen Ports") Then
                rgEnabled = False
            End If


            ' set the rg8700 status in the combo box
            If rgEnabled = True Then
                FormMain.cbRG.Text = "RG8700 Listener (Enabled)"
                FormMain.cbRG.Checked = True
            Else
                FormMain.cbRG.Text = "RG8700 Listener (Disabled)"
                FormMain.cbRG.Checked = False
            End If

            '--- Set Phone Listener: both trace and trap ports required ---

            ' trace ports
            If ModGeneral.getFirewallRule("FENNOTIX Phone Trace Listen Ports") Then
                phoneEnabled = True
            End If
            ' trap ports
            If Not ModGeneral.getFirewallRule("FENNOTIX Phone Trap Listen Ports") Then
                ' Starts from False, so the phone listener shows as enabled only if both the trace
                ' and the trap rule pass.
                phoneEnabled = False
            End If


            ' set the phone status in the combo box
            If phoneEnabled = True Then

                FormMain.cbPhone.Text = "Phone Listener (Enabled)"
                FormMain.cbPhone.Checked = True
            Else

                FormMain.cbPhone.Text = "Phone Listener (Disabled)"
                FormMain.cbPhone.Checked = False
            End If


            '--- FADE: FADE Port, FADE HTTPS Port  ---

            ' https
            If ModGeneral.getFirewallRule("FENNOTIX FADE HTTPS Port") Then
                fadeEnabled = True
            End If

            ' http
            If Not ModGeneral.getFirewallRule("FENNOTIX FADE Port") Then
                fadeEnabled = False
            End If

            ' Remote access counts as enabled only when both FADE firewall rules are on and Apache
            ' is not restricted to localhost.
            If ModGeneral.getRemoteAccessFields() = False Then
                fadeEnabled = False
            End If

        End If


        If fadeEnabled Then
            FormMain.cbFADE.Text = "FADE Remote Access (Enabled)"
            FormMain.cbFADE.Checked = True
        Else
            FormMain.cbFADE.Text = "FADE Remote Access (Disabled: localhost only)"
            FormMain.cbFADE.Checked = False
        End If

        ' clear msg
        FormMain.lbFirewallRule.Text = ""

        Return

    End Sub

    '+------------------------- setFADERemoteAccess -------------------------+
    '+                                                                       +
    '+  Desc: If the FADE checkbox is checked, this procedure will update   +
    '+        the listen directive in the httpd.conf to allow direct access +
    '+        to the FADE web site.                                          +
    '+                                                                       +
    '+        Otherwise, access is restricted to localhost.                  +
    '+                                                                       +
    '+  Returns:                                                             +
    '+     Boolean - True  = Port enabled                                    +
    '+               False = Error occured (check logs)                      +
    '+                                                                       +
    '+------------------------- setFADERemoteAccess -------------------------+
    Function setFADERemoteAccess() As Boolean

        ' Set to -1 when the first PHP script exits 0, and reset to 0 if the second fails. The
        ' function returns True only if both scripts succeeded and the service restart also completed.
        Dim returnCode As Integer = 0
        Dim apacheConfDir As String = ""
        Dim phpInstallDir As String = ""
        Dim fadeInstallDir As String = ""

        FormMain.lbFirewallRule.Text = "Updating FENNOTIX firewall rules.  Please wait..."
        FormMain.lbFirewallRule.Refresh()

        ' The buttons stay disabled while the scripts and the restart run. Every return path below
        ' re-enables them, and any new exit path must do the same.
        FormMain.btnReset.Enabled = False
        FormMain.btnSave.Enabled = False
        FormMain.btnClose.Enabled = False

        ' try to get apache bin path
        If IsAMD64 Then
            apacheConfDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Apache Software Foundation\Apache\" & CurrentApacheVersion, "ServerRoot", Nothing)
            phpInstallDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PHP", "InstallDir", Nothing)
            fadeInstallDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\FADE", "InstallDir", "C:\Webdata\")
        Else
            apacheConfDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Apache Software Foundation\Apache\" & CurrentApacheVersion, "ServerRoot", Nothing)
            phpInstallDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PHP", "InstallDir", Nothing)
            fadeInstallDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\FADE", "InstallDir", "C:\Webdata\")
        End If

        ' fade not installed? (should be, but just in case)
        If fadeInstallDir = Nothing Then
            fadeInstallDir = "C:\Webdata\"
        End If

        ' remove trailing '\' from fade if it got entered
        If fadeInstallDir.EndsWith("\") Then
            ' Strips one trailing separator, for example "C:\Webdata\" becomes "C:\Webdata", so
            ' the scripts get a path without a trailing backslash.
            fadeInstallDir = Path.GetDirectoryName(fadeInstallDir)
        End If

        Dim p As New Process
        Dim procInfo As New ProcessStartInfo

        procInfo.WindowStyle = ProcessWindowStyle.Hidden
        procInfo.FileName = phpInstallDir & "\php.exe"
        procInfo.WorkingDirectory = InstallPath

        ' Enable remote access
        If FormMain.cbFADE.Checked Then

            Try

                ' Arguments are the httpd.conf path, the PHP directory with a trailing backslash,
                ' and the FADE directory. No listen address means remote access.
                procInfo.Arguments = Chr(34) & InstallPath & "\updateHTTPd.php" & Chr(34) & " " & Chr(34) & apacheConfDir & "conf\httpd.conf" & Chr(34) & " " & Chr(34) & phpInstallDir & "\" & Chr(34) & " " & Chr(34) & fadeInstallDir & Chr(34)
                p = Process.Start(procInfo)
                p.WaitForExit()
                ' A failed httpd.conf edit leaves the result unset, and a failed ssl edit
                ' below clears it, so success needs both edits.
                If p.HasExited AndAlso p.ExitCode = 0 Then
                    returnCode = -1
                End If

                procInfo.Arguments = Chr(34) & InstallPath & "\updateHTTPssl.php" & Chr(34) & " " & Chr(34) & apacheConfDir & "conf\extra\httpd-ssl.conf" & Chr(34) & " " & Chr(34) & fadeInstallDir & Chr(34)
                p = Process.Start(procInfo)
                p.WaitForExit()
                If Not (p.HasExited AndAlso p.ExitCode = 0) Then
                    returnCode = 0
                End If

            Catch ex As Exception
                MsgBox("Unable to set FADE remote access role: ", MsgBoxStyle.Exclamation)
                FormMain.btnReset.Enabled = True
                FormMain.btnSave.Enabled = True
                FormMain.btnClose.Enabled = True
                Return (False)
            End Try

            ' Disable remote access
        Else

            Try

                procInfo.Arguments = Chr(34) & InstallPath & "\updateHTTPd.php" & Chr(34) & " " & Chr(34) & apacheConfDir & "conf\httpd.conf" & Chr(34) & " " & Chr(34) & phpInstallDir & "\" & Chr(34) & " " & Chr(34) & fadeInstallDir & Chr(34) & " 127.0.0.1"
                p = Process.Start(procInfo)
                p.WaitForExit()
                If p.HasExited AndAlso p.ExitCode = 0 Then
                    returnCode = -1
                End If

                procInfo.Arguments = Chr(34) & InstallPath & "\updateHTTPssl.php" & Chr(34) & " " & Chr(34) & apacheConfDir & "conf\extra\httpd-ssl.conf" & Chr(34) & " " & Chr(34) & fadeInstallDir & Chr(34) & " 127.0.0.1"
                p = Process.Start(procInfo)
                p.WaitForExit()
                If Not (p.HasExited AndAlso p.ExitCode = 0) Then
                    returnCode = 0
                End If

            Catch ex As Exception
                MsgBox("Unable to set FADE remote access role: ", MsgBoxStyle.Exclamation)
                FormMain.btnReset.Enabled = True
                FormMain.btnSave.Enabled = True
                FormMain.btnClose.Enabled = True
                Return (False)
            End Try

        End If

        ' restart httpd
        Try
            ' Apache rereads httpd.conf and httpd-ssl.conf only on start, so the edits take effect
            ' only after this stop and start.
            Dim sc As New ServiceController("Apache2.4")

            ' attempt to stop if not already stopped
            sc.Refresh()
            ' The stop wait has no timeout, so a service that never reaches Stopped blocks the UI
            ' thread indefinitely. The start wait gives up after 30 seconds and throws.
            If Not (sc.Status = ServiceControllerStatus.Stopped Or sc.Status = ServiceControllerStatus.StopPending) Then
                sc.Stop()
                sc.WaitForStatus(ServiceControllerStatus.Stopped)
            End If

            ' (re)start apache
            sc.Refresh()
            If Not sc.Status = ServiceControllerStatus.Running Then
                sc.Start()
                sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
            End If

        Catch ex As Exception               ' Error
            MsgBox("Error:  Unable to detect Apache Web service. This action cannot be applied. " & ex.ToString)
            FormMain.btnReset.Enabled = True
            FormMain.btnSave.Enabled = True
            FormMain.btnClose.Enabled = True
            Return (False)
        End Try

        ' successful update
        FormMain.btnReset.Enabled = True
        FormMain.btnSave.Enabled = True
        FormMain.btnClose.Enabled = True
        Return (returnCode)

    End Function


    '+----------------------- setFirewallRule -----------------------+
    '+                                                               +
    '+  Desc: Runs a shell script to enable or disable a given      +
    '+        port at the Windows firewall.                          +
    '+                                                               +
    '+  Parameters:                                                  +
    '+     rule - The firewall rule to enable or disable.            +
    '+     enableFlag - 'yes' = enable, 'no' = disable.              +
    '+                                                               +
    '+  Returns:                                                     +
    '+     Boolean - True  = Port enabled                            +
    '+               False = Error occured (check logs)             +
    '+                                                               +
    '+----------------------- setFirewallRule -----------------------+
    Function setFirewallRule(ByVal rule As String, ByVal enableFlag As String) As Boolean

        Dim returnCode As Boolean = False

        Dim p As New Process
        Dim procInfo As New ProcessStartInfo

        procInfo.WindowStyle = ProcessWindowStyle.Hidden
        procInfo.FileName = InstallPath & "\setfirewallrule.bat"
        procInfo.WorkingDirectory = InstallPath

        ' validate parameters
        If String.IsNullOrEmpty(rule) Then
            Return (False)
        End If

        If String.IsNullOrEmpty(enableFlag) Then
            Return (False)
        End If

        ' Case-insensitive check. The flag is still passed to the script and written to
        ' install.xml exactly as given, for example "Yes".
        If Not enableFlag.ToLower = "yes" And Not enableFlag.ToLower = "no" Then
            Return (False)
        End If

        ' attempt to enable port based on past rule definitions
        Select Case rule.ToLower

            Case "ftp"

                Try

                    procInfo.Arguments = Chr(34) & "FENNOTIX FTP Port" & Chr(34) & " " & Chr(34) & enableFlag & Chr(34)
                    p = Process.Start(procInfo)
                    p.WaitForExit()
                    If p.HasExited AndAlso p.ExitCode = 0 Then
                        ' The first script sets True and any later script that fails resets it.
                        ' True therefore means all of the rules changed.
                        returnCode = True
                    End If

                    procInfo.Arguments = Chr(34) & "FTP CMD IN" & Chr(34) & " " & Chr(34) & enableFlag & Chr(34)
                    p = Process.Start(procInfo)
                    p.WaitForExit()
                    If Not (p.HasExited AndAlso p.ExitCode = 0) Then
                        returnCode = False
                    End If

                    procInfo.Arguments = Chr(34) & "FTP CMD OUT" & Chr(34) & " " & Chr(34) & enableFlag & Chr(34)
                    p = Process.Start(procInfo)
                    p.WaitForExit()
                    If Not (p.HasExited AndAlso p.ExitCode = 0) Then
                        returnCode = False
                    End If

                Catch ex As Exception
                    MsgBox("Unable to set firewall rule(s) for: " & rule, MsgBoxStyle.Critical)
                End Try

            Case "sftp"

                Try

                    procInfo.Arguments = Chr(34) & "FENNOTIX SFTP Port" & Chr(34) & " " & Chr(34) & enableFlag & Chr(34)
                    p = Process.Start(procInfo)
                    p.WaitForExit()
                    If p.HasExited AndAlso p.ExitCode = 0 Then
                        returnCode = True
                    End If


                Catch ex As Exception
                    MsgBox("Unable to set firewall rule(s) for: " & rule, MsgBoxStyle.Critical)
                End Try

            Case "fade"

                Try

                    procInfo.Arguments = Chr(34) & "FENNOTIX FADE Port" & Chr(34) & " " & Chr(34) & enableFlag & Chr(34)
                    p = Process.Start(procInfo)
                    p.WaitForExit()
                    If p.HasExited AndAlso p.ExitCode = 0 Then
                        returnCode = True
                    End If

                    procInfo.Arguments = Chr(34) & "FENNOTIX FADE HTTPS Port" & Chr(34) & " " & Chr(34) & enableFlag & Chr(34)
                    p = Process.Start(procInfo)
                    p.WaitForExit()
                    If Not (p.HasExited AndAlso p.ExitCode = 0) Then
                        returnCode = False
                    End If

                Catch ex As Exception
                    MsgBox("Unable to set firewall rule(s) for: " & rule, MsgBoxStyle.Critical)
                End Try


                ' update fade web config to indicate if a remote web connection is allowed

                Try

                    ' Failures while editing the directives are swallowed. A failure saving
                    ' the config files below makes the function return False.
                    Dim foundOption As Boolean = False

                    ' if the option is already there, just overwrite it
                    For x As Integer = 0 To AllDirectives.Length - 1 Step 1

                        ' split the directive
                        Dim options() As String = Split(AllDirectives(x), "=")

                        ' is there a match? apply new value
                        If options(0).Trim().ToUpper() = "RemoteWebAccessEnabled".ToUpper() Then
                            foundOption = True
                            ' The ini file gets the flag in upper case ("YES" or "NO"), while
                            ' install.xml below gets it unchanged.
                            AllDirectives(x) = "RemoteWebAccessEnabled=" & enableFlag.ToUpper()
                        End If

                    Next

                    ' if program directive does not exist, add it
                    If Not foundOption Then

                        ' Add pointer directive (resize array by one)
                        Dim aList As New List(Of String)(AllDirectives)
                        aList.Add("RemoteWebAccessEnabled=" & enableFlag.ToUpper())
                        AllDirectives = aList.ToArray()

                    End If

                Catch ex As Exception
                    ' do nothing
                End Try


                ' commit option changes to file
                Try

                    ' With the systemdrive "C:" this writes "C:\LANTEBEX\Config\Config\FENNOTIX.ini". The
                    ' whole array replaces the file, so AllDirectives must hold every line of it.
                    File.WriteAllLines(FENNOTIXConfigPath & "\Config\FENNOTIX.ini", AllDirectives)


                    ' update install.xml config if present
                    If File.Exists(FENNOTIXConfigPath & "\Config\install.xml") Then

                        Dim fennotixXML As New System.Xml.XmlDocument
                        ' With no resolver, external DTDs and entities referenced by install.xml
                        ' are not fetched while loading.
                        fennotixXML.XmlResolver = Nothing
                        fennotixXML.Load(FENNOTIXConfigPath & "\Config\install.xml")
                        Dim root As XmlNode = fennotixXML.DocumentElement

                        ' we only care about these tags
                        For Each root In root.ChildNodes

                            ' update remote web access enabled attribute
                            If root.Name = "RemoteWebAccessEnabled" Then
                                root.InnerText = enableFlag
                            End If

                        Next

                        ' save new settings
                        fennotixXML.Save(FENNOTIXConfigPath & "\Config\install.xml")

                    End If

                Catch ex As Exception
                    returnCode = False
                End Try


            Case "rg"


                Try

                    procInfo.Arguments = Chr(34) & "FENNOTIX RG8700 Listen Ports" & Chr(34) & " " & Chr(34) & enableFlag & Chr(34)
                    p = Process.Start(procInfo)
                    p.WaitForExit()
                    If p.HasExited AndAlso p.ExitCode = 0 Then
                        returnCode = True
                    End If


                    procInfo.Arguments = Chr(34) & "FENNOTIX RG8700 Control Ports" & Chr(34) & " " & Chr(34) & enableFlag & Chr(34)
                    p = Process.Start(procInfo)
                    p.WaitForExit()
                    If Not (p.HasExited AndAlso p.ExitCode = 0) Then
                        returnCode = False
                    End If

                Catch ex As Exception
                    MsgBox("Unable to set firewall rule(s) for: " & rule, MsgBoxStyle.Critical)
                End Try

            Case "phone"
                Try

                    procInfo.Arguments = Chr(34) & "FENNOTIX Phone Trace Listen Ports" & Chr(34) & " " & Chr(34) & enableFlag & Chr(34)
                    p = Process.Start(procInfo)
                    p.WaitForExit()
                    If p.HasExited AndAlso p.ExitCode = 0 Then
                        returnCode = True
                    End If


                    procInfo.Arguments = Chr(34) & "FENNOTIX Phone Trap Listen Ports" & Chr(34) & " " & Chr(34) & enableFlag & Chr(34)
                    p = Process.Start(procInfo)
                    p.WaitForExit()
                    If Not (p.HasExited AndAlso p.ExitCode = 0) Then
                        returnCode = False
                    End If

                Catch ex As Exception
                    MsgBox("Unable to set firewall rule(s) for: " & rule, MsgBoxStyle.Critical)
                End Try

        End Select

        Return (returnCode)

    End Function

    '+------------------------------ isSupported-------------------------------+
    '+                                                                         +
    '+  Desc: Verify OS version meets minimum spec.  WIN10 and 2016 Server     +
    '+        introduced changes to firewall security.                         +
    '+                                                                         +
    '+        OSVersionSupported = True = 2008 R2 or 2012 R2 Server            +
    '+        OSVersionSupported = False = some other OS                       +
    '+                                                                         +
    '+  Returns:                                                               +
    '+     Boolean =                                                           +
    '+       True = spec supported                                             +
    '+       False = spec not supported                                        +
    '+                                                                         +
    '+------------------------------ isSupported-------------------------------+
    Public Function isSupported() As Boolean

        Dim returnCode As Boolean = False
        Dim ci As New Microsoft.VisualBasic.Devices.ComputerInfo

        ' 2008 R2, 2012 R2 (supports outbound firewall rules)
        If ci.OSFullName.Contains("Windows Server 2008 R2") Then

            ' This module-level flag decides whether updateFirewallFields queries the firewall at
            ' all.
            OSVersionSupported = True
            returnCode = True

        ElseIf ci.OSFullName.Contains("Windows Server 2012 R2") Then

            OSVersionSupported = True
            returnCode = True

        End If
        Return (returnCode)

    End Function

End Module
