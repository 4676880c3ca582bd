using System;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class SystemBackupTests : IDisposable
{
    static readonly string[] ConfigFiles = { "install.xml", "restricted.txt", "ixlaria_context.conf", "trustedIP.txt",
        "branches.tmpl", "cats.txt", "jqsproc.txt", "passconfig.ini", "Options.ini", "TimeZone.txt", "TLSConfig.xml" };
    readonly string root = Path.Combine(Path.GetTempPath(), "sbx_" + Guid.NewGuid().ToString("N").Substring(0, 10));
    readonly string config, trace, dated;

    // Each test assembly keeps its registry apart, since dotnet test runs them side by side.
    static SystemBackupTests()
    {
        var store = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH");
        if (store != null) Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(store, "004_SystemBackup.Tests"));
    }

    public SystemBackupTests()
    {
        config = Directory.CreateDirectory(Path.Combine(root, "cfg", "Config")).FullName;
        var zip = Directory.CreateDirectory(Path.Combine(root, "inst", "Zip")).FullName;
        string stubs = AppDomain.CurrentDomain.BaseDirectory;
        while (!Directory.Exists(Path.Combine(stubs, "stubs", "bin"))) stubs = Path.GetDirectoryName(stubs);
        File.Copy(Path.Combine(stubs, "stubs", "bin", "zipdata.php"), Path.Combine(zip, "zipdata.php"));
        Process.Start("chmod", "+x \"" + Path.Combine(zip, "zipdata.php") + "\"").WaitForExit();
        foreach (var f in ConfigFiles) File.WriteAllText(Path.Combine(config, f), "content of " + f);
        // The trace share's backslash stays in the path: MONO_IOMAP maps it after the absolute part.
        File.WriteAllText(Path.Combine(config, "FENNOTIX.ini"), "TraceDataSharePath = " + root + "/T\\Trace\r\n");
        trace = Path.Combine(root, "T", "Trace");
        dated = Path.Combine(trace, "DateBackup", "Backup_" + DateTime.Now.ToString("MM_dd_yy"), "Backup_" + DateTime.Now.ToString("MM_dd_yy") + ".zip");
        Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallPath", Path.Combine(root, "inst"));
        Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "ConfigPath", Path.Combine(root, "cfg"));
        // Mono writes the registry to disk lazily: the backup runs in another process.
        using (var k = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\FENNOTIX\Settings")) k.Flush();
    }

    int RunBackup()
    {
        var exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SystemBackup.exe");
        var psi = new ProcessStartInfo("mono", "\"" + exe + "\"") { UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true };
        using (var p = Process.Start(psi))
        {
            p.StandardInput.Close();
            p.StandardOutput.ReadToEnd();
            p.WaitForExit();
            return p.ExitCode;
        }
    }

    string[] Entries(string zip)
    {
        using (var z = ZipFile.OpenRead(zip)) return z.Entries.Select(e => e.FullName).ToArray();
    }

    [Fact]
    public void Backup_ZipsConfigFilesIntoDatedCopy()
    {
        Assert.Equal(0, RunBackup());
        Assert.True(File.Exists(dated));
        var entries = Entries(dated);
        foreach (var f in ConfigFiles) Assert.Contains("Config/" + f, entries);
        Assert.True(File.Exists(Path.Combine(trace, "Backup.zip")));
        Assert.False(Directory.Exists(Path.Combine(trace, "Backup")));
        Assert.Contains("Backup Process Finished...", File.ReadAllText(Path.Combine(config, "Backup.log")));
    }

    [Fact]
    public void Backup_MissingConfigFile_IsLoggedAndSkipped()
    {
        File.Delete(Path.Combine(config, "cats.txt"));
        Assert.Equal(0, RunBackup());
        var entries = Entries(dated);
        Assert.DoesNotContain("Config/cats.txt", entries);
        Assert.Contains("Config/install.xml", entries);
        Assert.Contains("Error:  Unable to backup file: " + config + "/cats.txt", File.ReadAllText(Path.Combine(config, "Backup.log")).Replace('\\', '/'));
    }

    [Fact]
    public void Backup_SameDayRun_ReplacesDatedCopy()
    {
        Assert.Equal(0, RunBackup());
        File.WriteAllText(Path.Combine(config, "cats.txt"), "second run");
        Assert.Equal(0, RunBackup());
        Assert.Single(Directory.GetDirectories(Path.Combine(trace, "DateBackup")));
        using (var z = ZipFile.OpenRead(dated))
        using (var r = new StreamReader(z.GetEntry("Config/cats.txt").Open()))
            Assert.Equal("second run", r.ReadToEnd());
    }

    public void Dispose()
    {
        Registry.LocalMachine.DeleteSubKeyTree(@"SOFTWARE\FENNOTIX", false);
        try { Directory.Delete(root, true); } catch (IOException) { }
    }
}
