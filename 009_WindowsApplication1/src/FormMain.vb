''' <summary>
''' Windows Forms uninstaller screen where the user picks what to remove. Hovering over an option
''' shows its description, and checking a risky option asks for confirmation first. On load, options
''' are enabled or hidden from values that Modgeneral.InitializeVariables sets up. Next asks for a
''' final confirmation and then hands off to FormStatus, shown at the same screen position. Finish
''' deletes the running executable and the install folder; when the executable cannot be deleted
''' right away, it is removed at the next restart.
''' </summary>
Public Class FormMain
    Dim statusForm As FormStatus

    ''' <summary>
    ''' Win32 flag telling MoveFileEx to defer the operation until restart; with a Nothing
    ''' destination, the file is deleted then.
    ''' </summary>
    Private Const MOVEFILE_DELAY_UNTIL_REBOOT As Integer = &H4

    ''' <summary>
    ''' Auto lets the runtime pick the ANSI or Unicode export of kernel32's MoveFileEx.
    ''' </summary>
    Private Declare Auto Function MoveFileEx Lib "kernel32" (ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal dwFlags As Integer) As Boolean

    ''' <summary>
    ''' Uses MouseEnter, so this text appears at once, while the other options use MouseHover, which
    ''' fires only after the cursor rests briefly.
    ''' </summary>
    Private Sub cbApps_HoverOn(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbApps.MouseEnter
        lbDesc.Text = "Remove all FENNOTIX Server Software"

    End Sub

    Private Sub cbApps_HoverOff(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbApps.MouseLeave
        reset_Desc()
    End Sub

    ''' <summary>
    ''' Every MouseLeave handler calls this to restore the default prompt.
    ''' </summary>
    Private Sub reset_Desc()
        lbDesc.Text = "Hover cursor over component to get description."
    End Sub

    Private Sub cbConfig_HoverOn(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbConfig.MouseHover
        lbDesc.Text = "Remove FENNOTIX Server configurations.  All configuration and persistent data will be removed."
    End Sub

    Private Sub cbConfig_HoverOff(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbConfig.MouseLeave
        reset_Desc()
    End Sub

    Private Sub cbFirewall_HoverOn(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbSecurity.MouseHover
        lbDesc.Text = "Remove Security rules. Remove FENNOTIX ""tracedata"" user and ""FENNOTIX Users"" group."

    End Sub

    Private Sub cbFirewall_HoverOff(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbSecurity.MouseLeave
        reset_Desc()
    End Sub

    Private Sub cbData_HoverOn(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbTracedata.MouseHover
        lbDesc.Text = "Remove all trace files from local disk."
    End Sub

    Private Sub cbData_HoverOff(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbTracedata.MouseLeave
        reset_Desc()
    End Sub

    Private Sub cbBackupData_HoverOn(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbBackupData.MouseHover
        lbDesc.Text = "Remove all backed up configuration files from local disk."
    End Sub

    Private Sub cbBackupData_HoverOff(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbBackupData.MouseLeave
        reset_Desc()
    End Sub

    ''' <summary>
    ''' Only a Yes answer continues; No leaves this form open and unchanged.
    ''' </summary>
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
        Dim msgResult As DialogResult

        msgResult = MessageBox.Show("Are you sure you want to proceed with uninstallation?", "Confirm Uninstallation", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)

        If msgResult = Windows.Forms.DialogResult.Yes Then
            Me.Hide()
            ' The position is set before Show so the status window opens exactly where this one
            ' was.
            FormStatus.Location = Me.Location
            FormStatus.Show()
        End If
    End Sub


    Private Sub FormMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        statusForm = New FormStatus()
        FormStatus.Location = Me.Location


        ' This must run before the reads of ImDiskReg, ImDiskDeleteReg and
        ' IsSecurityRulesSupported below.
        Modgeneral.InitializeVariables()

        ' In VB, comparing a String to Nothing with = treats Nothing as "", so an empty value
        ' counts as missing; And evaluates both sides.
        If ImDiskReg <> Nothing And ImDiskDeleteReg = Nothing Then
            cbImDisk.Enabled = True
        Else
            cbImDisk.Text += " (Not Installed)"
        End If

        cbConfig.Checked = False
        cbSecurity.Checked = False
        cbBackupData.Checked = False
        ' Trace data removal is disabled, unchecked and hidden here, so its confirmation handler
        ' cannot be reached from the UI.
        cbTracedata.Enabled = False
        cbTracedata.Checked = False
        cbTracedata.Visible = False

        If Not (IsSecurityRulesSupported) Then
            cbSecurity.Enabled = False
            cbSecurity.Checked = False
            cbSecurity.Visible = False
        End If

    End Sub


    Private Sub BtnFinish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnFinish.Click
        ' Cleanup runs only when the button text contains "Finish"; any other text just closes the
        ' form.
        If BtnFinish.Text.Contains("Finish") Then
            Try
                System.IO.File.Delete(Application.ExecutablePath)
            Catch
                ' The running executable is locked, so schedule its removal for the next restart.
                MoveFileEx(Application.ExecutablePath, Nothing, MOVEFILE_DELAY_UNTIL_REBOOT)
            End Try
            Try
                If IO.Directory.Exists(FENNOTIXInstallDir) Then
                    ' Without the recursive flag, Directory.Delete removes only an empty folder; a
                    ' non-empty one throws, which is ignored below.
                    IO.Directory.Delete(FENNOTIXInstallDir)
                End If
            Catch

            End Try

        End If
        ' Runs whether or not either delete succeeded.
        Me.Close()
    End Sub

    Private Sub cbTracedata_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbTracedata.CheckedChanged

        If cbTracedata.Checked = True Then
            Dim msgResult As DialogResult
            msgResult = MessageBox.Show("Are you sure you want to remove all trace files from local disk?", "Confirm Trace File Deletion", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            If msgResult = Windows.Forms.DialogResult.No Then
                ' Unchecking here raises CheckedChanged again, but Checked is then False, so no
                ' second prompt appears.
                cbTracedata.Checked = False
            End If

        End If

    End Sub

    Private Sub cbConfig_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbConfig.CheckedChanged
        If cbConfig.Checked = True Then
            Dim msgResult As DialogResult

            ' OK keeps the box checked; Cancel, or closing the dialog, unchecks it.
            msgResult = MessageBox.Show("All configuration data will be lost!", "Confirm Configuration Data Deletion", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)

            If msgResult = Windows.Forms.DialogResult.Cancel Then
                cbConfig.Checked = False
            End If

        End If

    End Sub

    Private Sub cbImDisk_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbImDisk.CheckedChanged
        Dim msgresult As DialogResult

        ' Only checking prompts; unchecking the box never shows a dialog.
        If cbImDisk.Checked = True Then
            msgresult = MessageBox.Show("WARNING: Completely removing ImDisk Virtual Disk Driver requires a system reboot." + vbNewLine + vbNewLine + "Without rebooting the system, it will not be possible to re-enable RAM drive feature when reinstalling or upgrading FENNOTIX." + vbNewLine + vbNewLine + " ", "Confirm ImDisk Removal", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)

            If msgresult = Windows.Forms.DialogResult.Cancel Then
                cbImDisk.Checked = False
            End If
        End If

    End Sub
End Class
