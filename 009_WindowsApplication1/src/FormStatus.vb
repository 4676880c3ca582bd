''' <summary>
''' The progress screen: once shown it runs the removal that FormMain's options select, logging to
''' ListBox1, then hands back to FormMain with its button captioned "Finish".
''' </summary>
Public Class FormStatus

    ''' <summary>
    ''' The services stop before anything is removed, the security rules go while InstallDir still
    ''' holds their script, and cleanupFolders deletes InstallDir, so it comes after them.
    ''' </summary>
    Private Sub FormStatus_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Application.DoEvents()
        stopFENNOTIXServices()
        UninstallFENNOTIXApps()
        UninstallThirdPartyApps()
        If FormMain.cbSecurity.Checked Then RemoveSecurityRules()
        If FormMain.cbConfig.Checked Then RemoveConfigLocation()
        If FormMain.cbBackupData.Checked Then removeDir(BackupDirectory)
        If FormMain.cbTracedata.Checked Then removeDir(TraceDirectory)
        cleanupFolders()
        UninstallFENNOTIXPackager()

        FormMain.BtnFinish.Text = "Finish"
        FormMain.btnNext.Enabled = False
        Me.Hide()
        FormMain.Show()
    End Sub
End Class
