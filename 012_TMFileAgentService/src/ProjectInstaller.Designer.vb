<Global.System.ComponentModel.RunInstaller(True)> Partial Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.FileAgentServiceProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller()
        Me.FileAgentServiceInstaller = New System.ServiceProcess.ServiceInstaller()
        '
        'FileAgentServiceProcessInstaller
        '
        Me.FileAgentServiceProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.FileAgentServiceProcessInstaller.Password = Nothing
        Me.FileAgentServiceProcessInstaller.Username = Nothing
        '
        'FileAgentServiceInstaller
        '
        Me.FileAgentServiceInstaller.Description = "OpenScape Trace Manager File Agent"
        Me.FileAgentServiceInstaller.DisplayName = "Ixlaria File Agent"
        Me.FileAgentServiceInstaller.ServiceName = "Ixlaria File Agent"
        Me.FileAgentServiceInstaller.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.FileAgentServiceProcessInstaller, Me.FileAgentServiceInstaller})

    End Sub
    Friend WithEvents FileAgentServiceProcessInstaller As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents FileAgentServiceInstaller As System.ServiceProcess.ServiceInstaller

End Class
