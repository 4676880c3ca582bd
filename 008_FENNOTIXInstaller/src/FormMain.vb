''' <summary>
''' The setup wizard: Load gathers the system state and shows install.xml in the tree, where values
''' can be edited; Install runs the steps of modGeneral, showing each task's status in the grid and
''' every step in ListBox1, and writes the log to file.
''' </summary>
Public Class FormMain

    ''' <summary>The local user that owns the trace data and joins the "FENNOTIX Users" group.</summary>
    Private Const FENNOTIXUser As String = "tracedata"

    ''' <summary>The copy that the next run reads first.</summary>
    Private Function configXMLFile() As String
        Return modData.FENNOTIXConfigDir & "\Config\install.xml"
    End Function

    Private Sub FormMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        InitializeVariables()
        populateTreeView(TreeView1)
        ' Without install.xml there are no parameters to install with.
        btnInstall.Enabled = TreeView1.Nodes.Count > 0
        If btnInstall.Enabled Then validateTreeView(TreeView1)
    End Sub

    ''' <summary>Only values are edited, not element names.</summary>
    Private Sub TreeView1_BeforeLabelEdit(ByVal sender As Object, ByVal e As NodeLabelEditEventArgs) Handles TreeView1.BeforeLabelEdit
        e.CancelEdit = e.Node.Nodes.Count > 0
        modData.mySelectedNode = e.Node
        modData.mySelectedNodeValue = e.Node.Text
    End Sub

    ''' <summary>
    ''' The edited tree is written to install.xml and read back, so the value is checked and
    ''' applied as at Load, then written again; the tree is rebuilt once the edit has ended.
    ''' </summary>
    Private Sub TreeView1_AfterLabelEdit(ByVal sender As Object, ByVal e As NodeLabelEditEventArgs) Handles TreeView1.AfterLabelEdit
        If e.Label Is Nothing OrElse e.Label = modData.mySelectedNodeValue Then Return
        log(modData.mySelectedNode.Parent.Text & ": " & modData.mySelectedNodeValue & " changed to " & e.Label)
        modData.mySelectedNode.Text = e.Label
        e.CancelEdit = True
        BeginInvoke(New MethodInvoker(Sub()
                                          exportToXml(TreeView1, configXMLFile())
                                          modData.installXMLFile = configXMLFile()
                                          populateTreeView(TreeView1)
                                          validateTreeView(TreeView1)
                                          exportToXml(TreeView1, configXMLFile())
                                      End Sub))
    End Sub

    Private Sub setStatus(ByVal row As Integer, ByVal status As modData.ProgressStatus)
        DataGridView1.Rows(row).Cells(1).Value = status.ToString.Replace("_"c, " "c)
        Application.DoEvents()
    End Sub

    ''' <summary>Runs one task of the grid and shows its result.</summary>
    Private Function runTask(ByVal row As Integer, ByVal status As modData.ProgressStatus, ByVal task As Func(Of Boolean)) As Boolean
        setStatus(row, status)
        Dim ok As Boolean = task()
        setStatus(row, If(ok, modData.ProgressStatus.Complete, modData.ProgressStatus.Errored))
        Return ok
    End Function

    ''' <summary>
    ''' A failed installation aborts the tasks after it; errors in the configuration output are
    ''' shown, and the services are started all the same.
    ''' </summary>
    Private Sub btnInstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInstall.Click
        btnInstall.Enabled = False
        btnClose.Enabled = False
        TreeView1.LabelEdit = False
        Dim done As Integer = 0
        If validateImdiskInstallation() Then
            validateTreeView(TreeView1)
            exportToXml(TreeView1, configXMLFile())
            stopFENNOTIXServices()
            stopFENNOTIXProcesses()
            handleMySQLUpgrade()
            done = 1
            If runTask(0, modData.ProgressStatus.Installing, Function() installThirdPartySW() And _
                       verifyLogFiles(modData.FENNOTIXInstallDir & "\Log\third_party_install.log", "") And verifyThirdPartyInstall()) Then
                done = 2
                If runTask(1, modData.ProgressStatus.Installing, AddressOf installFENNOTIXApplications) Then
                    done = 3
                    If modData.RAMDriveSupport Then
                        If modData.RAMDriveLetter = "" Then modData.RAMDriveLetter = getNextDriveLetter()
                        CreateVirtualDisk(modData.RAMDriveLetter, modData.RAMDiskSize)
                    ElseIf modData.ExistingRAMDriveSupport And modData.RAMDriveLetter <> "" Then
                        RemoveVirtualDisk(modData.RAMDriveLetter)
                    End If
                    mkuser(FENNOTIXUser, txtPassword.Text)
                    If modData.IsSecurityRulesSupported Then AddFirewallRules()
                    setFirewallRule("fade", If(modData.RemoteWebAccessEnabled = modData.RemoteWebAccess.Yes, modData.YesString, modData.NoString))
                    runTask(2, modData.ProgressStatus.Running, AddressOf runConfigureTM)
                    startFENNOTIXServices()
                End If
            End If
        End If
        For i As Integer = done To 2
            setStatus(i, modData.ProgressStatus.Aborted)
        Next
        log("Setup finished.")
        log2file()
        btnClose.Text = "Finish"
        btnClose.Enabled = True
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
End Class
