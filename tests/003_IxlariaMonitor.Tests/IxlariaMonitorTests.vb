Imports System.Collections

Public Class IxlariaMonitorTests
    Implements IDisposable

    Private ReadOnly sb As New Sandbox()
    Private ReadOnly cfg As String
    Private ReadOnly services As String

    Public Sub New()
        cfg = sb.Folder("LANTEBEX", "Config")
        services = sb.Folder("services")
        sb.Env("SERVICE_STATE_DIR", services)
        modData.configBaseDir = Path.Combine(sb.Root, "LANTEBEX")
        modData.configDir = cfg
    End Sub

    ''' <summary>Calls a routine of the monitor's modGeneral module.</summary>
    Private Shared Function Run(ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GetType(modData).Assembly.GetType("IxlariaMonitor.modGeneral").GetMethod(name).Invoke(Nothing, args)
    End Function

    Private Shared Function Day(ByVal daysAgo As Integer) As String
        Return Date.Today.AddDays(-daysAgo).ToString("yyyy_MM_dd")
    End Function

    Private Function Log() As String
        Return File.ReadAllText(Path.Combine(cfg, "IxlariaMonitor.log"))
    End Function

    <Fact>
    Public Sub Start_CreatesNextDatabases_BacksUpSettings_AgesAndRestartsFileAgent()
        For Each k As String In {"InstallDrive", "ConfigPath", "InstallPath"}
            sb.Reg("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", k, Path.Combine(sb.Root, If(k = "ConfigPath", "LANTEBEX", If(k = "InstallPath", "FENNOTIX", ""))))
        Next
        sb.Reg("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\FADE", "InstallDir", Path.Combine(sb.Root, "Webdata"))
        sb.Reg("HKEY_LOCAL_MACHINE\SOFTWARE\PHP", "InstallDir", Path.Combine(sb.Root, "php") & "\")
        sb.WriteFile("LANTEBEX/Config/schemas.conf", "day|" & cfg & "\day" & vbCrLf & "week|" & cfg & "\week|x|0" & vbCrLf)
        sb.WriteFile("LANTEBEX/Config/day/config.ini", "DBName=day" & vbCrLf & "DBPartition=2" & vbCrLf & "DBConfigPath=" & sb.Root & "/DB" & vbCrLf & "CleanDaysinRear=10" & vbCrLf)
        sb.WriteFile("LANTEBEX/Config/week/config.ini", "DBName=week" & vbCrLf & "DBPartition=3" & vbCrLf & "DBConfigPath=" & sb.Root & "/DB" & vbCrLf & "CleanDaysinRear=10" & vbCrLf)
        sb.WriteFile("LANTEBEX/Config/template.db3", "template")
        sb.WriteFile("LANTEBEX/Config/FENNOTIX.ini", "TraceDataSharePath=" & sb.Root & "/T:\Tracedata" & vbCrLf & "RAMDriveSupport=True" & vbCrLf)
        sb.WriteFile("LANTEBEX/Config/ixlaria_context.conf", "CTX1=H8K,RG" & vbCrLf)
        sb.Folder("LANTEBEX", "FADE", "Log")
        sb.WriteFile("DB/day/day_RG_" & Day(12) & ".db3", "")
        sb.WriteFile("services/Ixlaria File Agent", "Stopped")

        Dim psi As New ProcessStartInfo("mono-service", String.Format("-l:""{0}/lock"" -d:""{0}"" --no-daemon ""{1}""", sb.Root, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IxlariaMonitor.exe"))) With {.UseShellExecute = False}
        Using p As Process = Process.Start(psi)
            Assert.True(App.WaitUntil(Function() File.Exists(Path.Combine(cfg, "IxlariaMonitor.log")) AndAlso Log().Contains("Daily tasks done."), 60000))
            Process.Start("kill", File.ReadAllText(Path.Combine(sb.Root, "lock")).Trim()).WaitForExit()
            Assert.True(p.WaitForExit(30000))
        End Using

        Dim nextSunday As String = Date.Today.AddDays(7 - Date.Today.DayOfWeek).ToString("yyyy_MM_dd")
        Assert.True(File.Exists(Path.Combine(sb.Root, "DB", "day", "day_" & Day(-1) & ".db3")))
        Assert.Equal("template", File.ReadAllText(Path.Combine(sb.Root, "DB", "day", "day_XPR_" & Day(-1) & ".db3")))
        Assert.True(File.Exists(Path.Combine(sb.Root, "DB", "week", "week_RG_" & nextSunday & ".db3")))
        Assert.False(File.Exists(Path.Combine(sb.Root, "DB", "day", "day_RG_" & Day(12) & ".db3")))
        Dim backup As String = Path.Combine(sb.Root, "T:", "TM", Day(0))
        Assert.True(File.Exists(Path.Combine(backup, "schemas.conf")))
        Assert.True(File.Exists(Path.Combine(backup, "week", "config.ini")))
        Assert.Equal("Running", File.ReadAllText(Path.Combine(services, "Ixlaria File Agent")))
        Assert.Contains("RAMDriveSupport=False", File.ReadAllText(Path.Combine(cfg, "FENNOTIX.ini")))
        Assert.Contains("Stopped Ixlaria Monitor service", Log())
        Dim syslog As String = File.ReadAllText(Path.Combine(sb.Root, "LANTEBEX", "FADE", "Log", "syslog.txt"))
        Assert.Contains("Ixlaria Monitor service started", syslog)
        Assert.Contains("Ixlaria Monitor service stopped", syslog)
    End Sub

    <Fact>
    Public Sub AgeDBFiles_ByDateInName_WeeklyKeepsAWeekMore_UndatedByWriteTime()
        Dim dayDir As String = sb.Folder("day")
        Dim weekDir As String = sb.Folder("week")
        For Each f As String In {"s_RG_" & Day(11) & ".db3", "s_RG_" & Day(11) & ".db3-shm", "s_RG_" & Day(10) & ".db3", "old.db3", "s_files.db3"}
            File.WriteAllText(Path.Combine(dayDir, f), "")
        Next
        File.SetLastWriteTime(Path.Combine(dayDir, "old.db3"), Date.Now.AddDays(-20))
        File.SetLastWriteTime(Path.Combine(dayDir, "s_files.db3"), Date.Now.AddDays(-20))
        For Each f As String In {"s_RG_" & Day(17) & ".db3", "s_RG_" & Day(18) & ".db3"}
            File.WriteAllText(Path.Combine(weekDir, f), "")
        Next

        Run("AgeDBFiles", dayDir, DBPartition.ByDayByDevice, 10, "s")
        Run("AgeDBFiles", weekDir, DBPartition.ByWeekByDevice, 10, "s")

        Assert.Equal({"s_RG_" & Day(10) & ".db3", "s_files.db3"}, Directory.GetFiles(dayDir).Select(AddressOf Path.GetFileName).OrderBy(Function(x) x, StringComparer.Ordinal).ToArray())
        Assert.Equal({"s_RG_" & Day(17) & ".db3"}, Directory.GetFiles(weekDir).Select(AddressOf Path.GetFileName).ToArray())
    End Sub

    <Fact>
    Public Sub CleanupBackupDir_KeepsTheLastWeekAndSundaysOfTheLastMonth()
        Dim master As String = sb.Folder("TM")
        Dim sunday As Integer = Enumerable.Range(8, 7).First(Function(d) Date.Today.AddDays(-d).DayOfWeek = DayOfWeek.Sunday)
        Dim weekday As Integer = If(sunday = 8, 9, 8)
        Dim oldSunday As Integer = sunday + 28
        For Each d As Integer In {2, sunday, weekday, oldSunday}
            Directory.CreateDirectory(Path.Combine(master, Day(d), "sys"))
        Next

        Assert.True(CBool(Run("CleanupBackupDir", master)))

        Assert.Equal({Day(sunday), Day(2)}, Directory.GetDirectories(master).Select(AddressOf Path.GetFileName).OrderBy(Function(x) x, StringComparer.Ordinal).ToArray())
    End Sub

    <Fact>
    Public Sub Contexts_FromMultiContextFile_OrOneContextWithoutMultiSupport()
        File.WriteAllText(Path.Combine(cfg, "ixlaria_context.conf"), "# contexts" & vbCrLf & "CTX1=OSV,RG,XYZ" & vbCrLf & "CTX2=PH,RG,OSUC,HMS" & vbCrLf)

        modData.MultiCTXSupport = True
        Run("handleContextFile")
        Assert.Equal({"CTX1=H8K,RG", "CTX2=PH"}, IXLARIAContextTable.Cast(Of DictionaryEntry).Select(Function(e) e.Key & "=" & e.Value).OrderBy(Function(x) x, StringComparer.Ordinal).ToArray())
        Assert.Equal({"CTX2=OSUC,HMS"}, UCContextTable.Cast(Of DictionaryEntry).Select(Function(e) e.Key & "=" & e.Value).ToArray())

        modData.MultiCTXSupport = False
        Run("handleContextFile")
        Assert.Equal({"CTX1=H8K,RG,PH,OSB,OSS"}, IXLARIAContextTable.Cast(Of DictionaryEntry).Select(Function(e) e.Key & "=" & e.Value).ToArray())
        Assert.Equal({"CTX1=OSUC,XPR,HMS"}, UCContextTable.Cast(Of DictionaryEntry).Select(Function(e) e.Key & "=" & e.Value).ToArray())
    End Sub

    <Fact>
    Public Sub BackupDBFile_CopiesPastDaysOnly_AndQueuesThemForTheFileAgent()
        Dim ram As String = sb.Folder("R", "srv1")
        Dim disk As String = sb.Folder("D", "srv1")
        sb.Folder("LANTEBEX", "Queue")
        File.WriteAllText(Path.Combine(ram, "srv1_RG_" & Day(1) & ".db3"), "yesterday")
        File.WriteAllText(Path.Combine(ram, "srv1_RG_" & Day(0) & ".db3"), "today")

        For Each f As String In Directory.GetFiles(ram)
            Assert.True(CBool(Run("BackupDBFile", f, disk, False, False, True)))
        Next

        Assert.Equal({"srv1_RG_" & Day(1) & ".db3"}, Directory.GetFiles(disk).Select(AddressOf Path.GetFileName).ToArray())
        Assert.Equal("yesterday", File.ReadAllText(Path.Combine(disk, "srv1_RG_" & Day(1) & ".db3")))
        ' The name the File Agent (012) looks for: Queue\FileAgent_<DBName>_<device>_*.fa, dated yyyy-MM-dd.
        Dim queued() As String = Directory.GetFiles(Path.Combine(sb.Root, "LANTEBEX", "Queue"), "FileAgent_srv1_RG_*.fa")
        Assert.Equal({"FileAgent_srv1_RG_Pending_daily-entries_" & Date.Today.ToString("yyyy-MM-dd") & ".fa"}, queued.Select(AddressOf Path.GetFileName).ToArray())
    End Sub

    <Fact>
    Public Sub RestartFileAgent_UnknownService_IsLoggedNotThrown()
        Run("restartFileAgent")

        Assert.Contains("Warning -- Unable to restart Ixlaria File Agent Service", Log())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        sb.Dispose()
    End Sub
End Class
