' Manages the FENNOTIX firewall options from one form. On load it reads the install and config
' folders from the registry, trying the native key and then the Wow6432Node key. It checks that
' two batch files exist in the install folder, reads FENNOTIX.ini into AllDirectives, records
' whether the OS is supported, and then fills the checkboxes through updateFirewallFields. Saving
' sends "yes" or "no" per checkbox to setFirewallRule and then refreshes the fields. The checkbox
' handlers only change each label to show its state.
Imports Microsoft.Win32
Imports System.Security.Permissions

Public Class FormMain

    Private Sub FormMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' A 32-bit process on x64 Windows sees "x86" here, so IsAMD64 is set only when the process
        ' itself runs as 64-bit.
        If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64" Then
            IsAMD64 = True
        End If

        InstallPath = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallPath", Nothing)
        FENNOTIXConfigPath = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "ConfigPath", Nothing)
        ' When the native key has no value, the 32-bit registry view under Wow6432Node is tried
        ' next, with the same value names.
        If InstallPath = Nothing Then InstallPath = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "InstallPath", Nothing))
        If FENNOTIXConfigPath = Nothing Then FENNOTIXConfigPath = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "ConfigPath", Nothing)
        ' Comparing a String to Nothing in VB is also true for an empty string, so an empty
        ' registry value counts as not installed.
        If InstallPath = Nothing Then
            MsgBox("FENNOTIX not installed!", vbOKOnly Or vbCritical, Nothing)
            Me.Close()
        Else
            ' Check for proper file(s) installed with FENNOTIXSecurityManager
            If System.IO.File.Exists(InstallPath & "\checkFirewallrule.bat") = False Then
                MsgBox("Missing dependent file: " & InstallPath & "\checkFirewallrule.bat", vbOKOnly Or vbCritical)
                Me.Close()
            End If
            ' Each file is checked separately, so both messages appear when both files are absent.
            If System.IO.File.Exists(InstallPath & "\setFirewallrule.bat") = False Then
                MsgBox("Missing dependent files!" & InstallPath & "\setFirewallrule.bat", vbOKOnly Or vbCritical)
                Me.Close()
            End If

        End If

        If FENNOTIXConfigPath = Nothing Then
            MsgBox("FENNOTIX not installed!", vbOKOnly Or vbCritical, Nothing)
            Me.Close()
        Else

            If System.IO.File.Exists(FENNOTIXConfigPath & "\Config\FENNOTIX.ini") Then
                ' If the read fails, the exception is swallowed and AllDirectives keeps whatever
                ' value it had before.
                Try
                    AllDirectives = System.IO.File.ReadAllLines(FENNOTIXConfigPath & "\Config\FENNOTIX.ini")
                Catch ex As Exception

                End Try
            End If

        End If

        ' In this class OSVersionSupported is only ever set to False, and only here.
        If isSupported() = False Then
            OSVersionSupported = False
        End If

        updateFirewallFields(False)

    End Sub


    Private Sub BtnClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Despite its name, this handler is wired to btnReset, and it reloads the fields with False
    ''' just as Load does.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnReset.Click
        updateFirewallFields(False)
    End Sub

    Private Sub btnCommit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        ' On an unsupported OS the SFTP, RG and Phone rules are skipped, while the FADE rule below
        ' is still applied.
        If OSVersionSupported Then

            If cbSFTP.Checked = True Then
                setFirewallRule("SFTP", "yes") ' allow SFTP port
            Else
                setFirewallRule("SFTP", "no")
            End If

            If cbRG.Checked = True Then
                setFirewallRule("RG", "yes")
            Else
                setFirewallRule("RG", "no")
            End If

            If cbPhone.Checked = True Then
                setFirewallRule("Phone", "yes")
            Else
                setFirewallRule("Phone", "no")
            End If
        End If

        ' In both states the firewall rule is set first and setFADERemoteAccess runs after it.
        If cbFADE.Checked = True Then
            setFirewallRule("FADE", "yes") ' allow remote FADE access
            setFADERemoteAccess()
        Else
            setFirewallRule("FADE", "no")
            setFADERemoteAccess()
        End If

        ' After saving, the fields are reloaded with True, whereas Load and reset pass False.
        updateFirewallFields(True)
    End Sub


    ''' <summary>
    ''' cbFTP is only relabelled here, because the save handler never passes it to setFirewallRule.
    ''' </summary>
    Private Sub cbFTP_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cbFTP.CheckStateChanged
        If cbFTP.Checked = True Then
            cbFTP.Text = "FENNOTIX FTP (Enabled)"
        Else
            cbFTP.Text = "FENNOTIX FTP (Disabled)"
        End If
    End Sub

    Private Sub cbSFTP_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cbSFTP.CheckStateChanged
        If cbSFTP.Checked = True Then
            cbSFTP.Text = "SFTP (Enabled)"
        Else
            cbSFTP.Text = "SFTP (Disabled)"
        End If
    End Sub

    ''' <summary>
    ''' The unchecked label marks FADE as limited to localhost rather than turned off.
    ''' </summary>
    Private Sub cbFADE_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cbFADE.CheckStateChanged
        If cbFADE.Checked = True Then
            cbFADE.Text = "FADE Remote Access (Enabled)"
        Else
            cbFADE.Text = "FADE Remote Access (Disabled: localhost only)"
        End If
    End Sub

    Private Sub cbRG_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cbRG.CheckStateChanged
        If cbRG.Checked = True Then
            cbRG.Text = "RG8700 Listener (Enabled)"
        Else
            cbRG.Text = "RG8700 Listener (Disabled)"
        End If
    End Sub

    Private Sub cbPhone_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cbPhone.CheckStateChanged
        If cbPhone.Checked = True Then
            cbPhone.Text = "Phone Listener (Enabled)"
        Else
            cbPhone.Text = "Phone Listener (Disabled)"
        End If
    End Sub

End Class
