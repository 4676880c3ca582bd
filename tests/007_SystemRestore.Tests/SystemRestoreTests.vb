Public Class SystemRestoreTests
    Implements IDisposable

    Private ReadOnly sb As New Sandbox()
    Private ReadOnly config As String
    Private ReadOnly trace As String
    Private ReadOnly services As String

    Public Sub New()
        config = sb.Folder("cfg", "Config")
        Dim zip As String = sb.Folder("inst", "Zip")
        sb.CopyStub("zipdata.php", zip)
        sb.CopyStub("unzipdata.php", zip)
        For Each f As String In {"install.xml", "restricted.txt", "ixlaria_context.conf", "trustedIP.txt", "branches.tmpl", "cats.txt",
                                 "jqsproc.txt", "passconfig.ini", "Options.ini", "restricted.txt.bak", "TimeZone.txt"}
            File.WriteAllText(Path.Combine(config, f), "saved " & f)
        Next
        File.WriteAllText(Path.Combine(config, "FENNOTIX.ini"), "TraceDataSharePath=" & sb.Root & "/T\Trace" & vbCrLf)
        trace = Path.Combine(sb.Root, "T", "Trace")
        services = sb.Folder("services")
        File.WriteAllText(Path.Combine(services, "Ixlaria Monitor"), "Running")
        File.WriteAllText(Path.Combine(services, "Ixlaria File Agent"), "Stopped")
        sb.Env("SERVICE_STATE_DIR", services)
        sb.Reg("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallPath", Path.Combine(sb.Root, "inst"))
        sb.Reg("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "ConfigPath", Path.Combine(sb.Root, "cfg"))
    End Sub

    Private Function Run(ByVal exe As String) As Tuple(Of Integer, String)
        Return App.Run(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe), "", sb.Root)
    End Function

    <Fact>
    Public Sub Restore_BringsBackWhatBackupSaved()
        Assert.Equal(0, Run("SystemBackup.exe").Item1)
        File.WriteAllText(Path.Combine(config, "cats.txt"), "changed")
        File.Delete(Path.Combine(config, "install.xml"))

        Dim result = Run("SystemRestore.exe")

        Assert.Equal(0, result.Item1)
        Assert.Contains("FENNOTIX Restore process finished successfully", result.Item2)
        Assert.Equal("saved cats.txt", File.ReadAllText(Path.Combine(config, "cats.txt")))
        Assert.Equal("saved install.xml", File.ReadAllText(Path.Combine(config, "install.xml")))
        Assert.False(Directory.Exists(Path.Combine(trace, "Backup")))
        Assert.Equal("Running", File.ReadAllText(Path.Combine(services, "Ixlaria Monitor")))
        Assert.Equal("Running", File.ReadAllText(Path.Combine(services, "Ixlaria File Agent")))
        Dim log As String = File.ReadAllText(Path.Combine(config, "Restore.log"))
        Assert.Contains("Stopping Ixlaria Monitor Services...", log)
        Assert.Contains("Info: Ixlaria File Agent Services... 4", log)
        Assert.False(File.Exists(Path.Combine(sb.Root, "cfg", "Restore.log")))
    End Sub

    <Fact>
    Public Sub Restore_WithoutBackupZip_StopsBeforeTouchingServices()
        Dim result = Run("SystemRestore.exe")

        Assert.Equal(1, result.Item1)
        Assert.Contains("Backup.zip does not exists. Restore process can not continue", result.Item2)
        Assert.Equal("Stopped", File.ReadAllText(Path.Combine(services, "Ixlaria File Agent")))
        Assert.Equal("saved cats.txt", File.ReadAllText(Path.Combine(config, "cats.txt")))
    End Sub

    <Fact>
    Public Sub Restore_UnknownService_IsLoggedAndRestoreGoesOn()
        File.Delete(Path.Combine(services, "Ixlaria Monitor"))
        Assert.Equal(0, Run("SystemBackup.exe").Item1)
        File.WriteAllText(Path.Combine(config, "cats.txt"), "changed")

        Assert.Equal(0, Run("SystemRestore.exe").Item1)

        Assert.Equal("saved cats.txt", File.ReadAllText(Path.Combine(config, "cats.txt")))
        Assert.Contains("Info: Service Ixlaria Monitor does not exist.", File.ReadAllText(Path.Combine(config, "Restore.log")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        sb.Dispose()
    End Sub
End Class
