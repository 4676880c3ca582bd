Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32

''' <summary>
''' The uninstaller run in process from its own entry point, on a sandbox drive seeded as an
''' install leaves it. Finish is not clicked here: it deletes Application.ExecutablePath, which in
''' process is the test host.
''' </summary>
Public Class UninstallTests
    Implements IDisposable

    Private Const Soft As String = "HKEY_LOCAL_MACHINE\SOFTWARE\"
    Private Const Uninst As String = Soft & "Microsoft\Windows\CurrentVersion\Uninstall\"
    Private ReadOnly sb As New Sandbox()
    Private ReadOnly drv, inst, cfg, svc, accounts, callLog As String
    Private form As Form

    Public Sub New()
        drv = sb.Folder("drv")
        inst = sb.Folder("drv", "FENNOTIX")
        cfg = sb.Folder("drv", "LANTEBEX")
        sb.CopyStub("rmOSVTMrules.bat", inst)
        sb.WriteFile("drv/LANTEBEX/Config/FENNOTIX.ini", "TraceDataSharePath=" & sb.Root & "/T\Trace" & vbCrLf)
        sb.WriteFile("drv/LANTEBEX/Config/Schemas.conf", "Main|" & cfg & "/S1" & vbCrLf)
        sb.WriteFile("drv/LANTEBEX/S1/config.ini", "DBConfigPath=" & sb.Root & "/db" & vbCrLf)
        sb.WriteFile("db/Main/ibdata", "")
        sb.WriteFile("sys/Program Files (x86)/FENNOTIX/x", "")
        For Each d As String In {"webdata", "Program Files/FENNOTIX", "IXLARIA", "PELDARIO", "RTT8700", "Phone"}
            sb.Folder("drv", d)
        Next
        Dim apache As String = Path.Combine(drv, "Program Files", "Apache Software Foundation", "Apache2.4")
        sb.CopyStub("httpd.exe", Path.Combine(apache, "bin"))
        sb.Reg(Soft & "FENNOTIX\Settings", "InstallDrive", drv)
        sb.Reg(Soft & "FENNOTIX\Settings", "InstallPath", inst)
        sb.Reg(Soft & "Apache Software Foundation\Apache\2.4.66", "ServerRoot", apache & "\")
        sb.Reg(Soft & "PHP", "InstallDir", sb.Folder("drv", "PHP") & "\")
        For Each p As String In {"IXLARIA", "PELDARIO", "RTT8700", "Phone"}
            sb.Reg(Soft & "FENNOTIX\" & p, "InstallDir", Path.Combine(drv, p))
        Next
        sb.Reg(Soft & "FENNOTIX\FADE", "InstallDir", sb.Folder("drv", "FADE"))
        sb.Reg(Uninst & "{466C4E6A-6136-4434-BA54-1C6EBCE5B3F9}_is1", "InstallLocation", sb.Folder("drv", "RTT"))
        For Each u In {Tuple.Create("{DBD38FF7-0D91-4BCB-9EC8-628551B2DF1E}_is1", apache), Tuple.Create("{F1AFFF20-7A40-402D-8B05-3C64AF14798D}_is1", "drv/PHP"),
                       Tuple.Create("Bzip2-1.0.5_is1", "drv/GnuWin32"), Tuple.Create("{572CF996-34CE-4DEB-83B0-2DA28D97A9E7}_is1", "drv/FADE"),
                       Tuple.Create("{466C4E6A-6136-4434-BA54-1C6EBCE5B3F9}_is1", "drv/RTT"), Tuple.Create("{9C9705DD-D6BF-479A-AB2A-2F9F4919632F}_is1", "drv/Setup")}
            sb.Reg(Uninst & u.Item1, "UninstallString", """" & Uninstaller(u.Item2, "unins000.exe") & """")
        Next
        Uninstaller("drv/Program Files/InstallShield Installation Information/{ECBD7495-5AE1-49DD-AF51-7023B0080C6A}", "setup.exe")
        sb.WriteFile("drv/Program Files/InstallShield Installation Information/{ECBD7495-5AE1-49DD-AF51-7023B0080C6A}/setup.ini", "")
        Uninstaller("drv/Program Files/7-Zip", "Uninstall.exe")
        Uninstaller("drv/Program Files/Openssh", "Uninstall.exe")
        sb.Reg("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\ImDisk", "DisplayName", "ImDisk Virtual Disk Driver")
        sb.WriteFile("imdisk/0", "R" & vbLf)
        svc = sb.Folder("services")
        For Each s As String In {"Ixlaria Monitor", "Ixlaria File Agent", "Apache2.4", "ImDskSvc"}
            File.WriteAllText(Path.Combine(svc, s), "Running")
        Next
        accounts = sb.Folder("accounts")
        sb.WriteFile("accounts/user/tracedata", "")
        sb.WriteFile("accounts/group/FENNOTIX Users", "tracedata" & vbLf)
        callLog = Path.Combine(sb.Root, "calls.txt")
        sb.Env("systemdrive", Path.Combine(sb.Root, "sys"))
        sb.Env("PROCESSOR_ARCHITECTURE", Nothing)
        sb.Env("SERVICE_STATE_DIR", svc)
        sb.Env("ACCOUNT_STATE_DIR", accounts)
        sb.Env("IMDISK_UNITS", Path.Combine(sb.Root, "imdisk"))
        sb.Env("STUB_CALLS", callLog)
        sb.PrependPath()
        App.Seen.Clear()
        App.Answer = DialogResult.Yes
        ' A new process starts with the module's fields as declared; the tests share one process.
        GetType(WindowsApplication1.FormMain).Assembly.GetType("WindowsApplication1.modData").TypeInitializer.Invoke(Nothing, Nothing)
    End Sub

    Private Function Uninstaller(ByVal folder As String, ByVal name As String) As String
        Return sb.CopyStub("unins000.exe", Path.Combine(sb.Root, folder), name)
    End Function

    ''' <summary>Mono ties a form to its thread only once its handle is made; until then Invoke runs on the caller.</summary>
    Private Sub Start()
        form = App.Start(GetType(WindowsApplication1.FormMain).Assembly, "FormMain")
        Assert.True(App.WaitUntil(Function() form.InvokeRequired, 30000))
    End Sub

    Private Function Box(ByVal name As String) As CheckBox
        Return App.Control(Of CheckBox)(form, name)
    End Function

    Private Function Calls() As String()
        Return If(File.Exists(callLog), File.ReadAllLines(callLog), New String() {})
    End Function

    ''' <summary>Starts the program, ticks the boxes as the user would, and runs the removal to its end.</summary>
    Private Sub Uninstall(ByVal ParamArray boxes() As String)
        Start()
        For Each b As String In boxes
            App.OnUi(form, Sub() Box(b).Checked = True)
        Next
        App.Click(form, "btnNext")
        Assert.True(App.WaitUntil(Function() App.OnUi(form, Function() form.Visible AndAlso App.Control(Of Button)(form, "BtnFinish").Text = "Finish"), 120000))
    End Sub

    <Fact>
    Public Sub Uninstall_EveryOption_RemovesSoftwareConfigurationUsersAndRamDisk()
        ' Under Mono the OS version is the kernel's, so the Windows 7 security box stays hidden; it is ticked as there.
        Uninstall("cbImDisk", "cbConfig", "cbSecurity", "cbBackupData")

        Dim c() As String = Calls()
        Assert.Equal(21, c.Count(Function(l) l.StartsWith("msiexec.exe /norestart /passive /x {")))
        Assert.Contains(c, Function(l) l.StartsWith("msiexec.exe /norestart /passive /x {57F5E512-F12E-4280-B7E7-3A07C6182633} /l* "))
        For Each u As String In {"drv/FADE/unins000.exe", "drv/RTT/unins000.exe", "drv/GnuWin32/unins000.exe", "drv/PHP/unins000.exe"}
            Assert.Contains(Path.Combine(sb.Root, u) & " /SILENT /NORESTART", c)
        Next
        Assert.Contains(Path.Combine(sb.Root, "drv/Setup/unins000.exe") & " /SILENT /NORESTART /SUPPRESSMSGBOXES", c)
        Assert.Contains(Path.Combine(drv, "Program Files/7-Zip/Uninstall.exe") & " /S", c)
        Assert.Contains(Path.Combine(drv, "Program Files/Openssh/Uninstall.exe") & " /S", c)
        Assert.Contains(c, Function(l) l.Contains("/setup.exe -s -runfromtemp -l0x0009 -removeonly -f1"))
        Assert.Contains("httpd.exe -k uninstall", c)
        Assert.Contains("imdisk.exe -D -u 0", c)
        Assert.Contains("rundll32.exe setupapi.dll,InstallHinfSection DefaultUninstall 132 imdisk.inf", c)
        Assert.Contains("rmOSVTMrules.bat ", c)
        Assert.False(File.Exists(Path.Combine(sb.Root, "imdisk/0")))
        Assert.False(File.Exists(Path.Combine(svc, "Apache2.4")))
        Assert.Equal("Stopped", File.ReadAllText(Path.Combine(svc, "Ixlaria Monitor")))
        Assert.Equal("Stopped", File.ReadAllText(Path.Combine(svc, "ImDskSvc")))
        Assert.Empty(Directory.GetFileSystemEntries(accounts, "*", SearchOption.AllDirectories).Where(Function(f) File.Exists(f)))

        Assert.False(Directory.Exists(cfg))
        Assert.False(Directory.Exists(Path.Combine(sb.Root, "db/Main")))
        Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\FENNOTIX"))
        For Each d As String In {"FENNOTIX", "PHP", "FADE", "RTT", "IXLARIA", "PELDARIO", "RTT8700", "Phone", "webdata", "Program Files/FENNOTIX", "Program Files/Apache Software Foundation"}
            Assert.False(Directory.Exists(Path.Combine(drv, d)), d)
        Next
        Assert.False(Directory.Exists(Path.Combine(sb.Root, "sys/Program Files (x86)/FENNOTIX")))
        Assert.Equal(105, App.OnUi(form, Function() CType(App.FindForm("FormStatus").Controls("ProgressBar"), ProgressBar).Value))
        Assert.False(App.OnUi(form, Function() App.Control(Of Button)(form, "btnNext").Enabled))
    End Sub

    <Fact>
    Public Sub Uninstall_OptionsOff_KeepsConfigurationUsersAndForeignRamDisk()
        Uninstall()

        Dim c() As String = Calls()
        Assert.Contains("imdisk.exe -l -u 0", c)
        Assert.DoesNotContain("imdisk.exe -D -u 0", c)
        Assert.DoesNotContain(c, Function(l) l.StartsWith("rundll32.exe") OrElse l.StartsWith("rmOSVTMrules.bat"))
        Assert.Equal("Running", File.ReadAllText(Path.Combine(svc, "ImDskSvc")))
        Assert.True(File.Exists(Path.Combine(accounts, "user/tracedata")))
        Assert.True(File.Exists(Path.Combine(cfg, "Config/FENNOTIX.ini")))
        Assert.True(Directory.Exists(Path.Combine(sb.Root, "db/Main")))
        Assert.NotNull(Registry.LocalMachine.OpenSubKey("SOFTWARE\FENNOTIX\Settings"))
        Assert.False(Directory.Exists(inst))
    End Sub

    <Fact>
    Public Sub Uninstall_MissingUninstallStrings_SkipsThoseAndGoesOn()
        For Each key As String In {"{572CF996-34CE-4DEB-83B0-2DA28D97A9E7}_is1", "{9C9705DD-D6BF-479A-AB2A-2F9F4919632F}_is1"}
            Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & key, True).DeleteValue("UninstallString")
        Next
        File.Delete(Path.Combine(drv, "PHP/unins000.exe"))

        Uninstall()

        Dim c() As String = Calls()
        Assert.DoesNotContain(c, Function(l) l.Contains("/FADE/") OrElse l.Contains("/Setup/") OrElse l.Contains("/PHP/"))
        Assert.Contains(Path.Combine(sb.Root, "drv/RTT/unins000.exe") & " /SILENT /NORESTART", c)
        Assert.Equal(21, c.Count(Function(l) l.StartsWith("msiexec.exe")))
        Assert.False(Directory.Exists(Path.Combine(drv, "FADE")))
        Assert.DoesNotContain(App.Seen, Function(s) s.StartsWith("exited"))
    End Sub

    <Fact>
    Public Sub Uninstall_64Bit_FindsThe32BitUninstallersInTheX86Folder()
        sb.Env("PROCESSOR_ARCHITECTURE", "AMD64")
        sb.Reg(Soft & "Wow6432Node\FENNOTIX\Settings", "InstallDrive", drv)
        sb.Reg(Soft & "Wow6432Node\FENNOTIX\Settings", "InstallPath", inst)
        Uninstaller("drv/Program Files (x86)/7-Zip", "Uninstall.exe")

        Uninstall()

        Assert.Contains(Path.Combine(drv, "Program Files (x86)/7-Zip/Uninstall.exe") & " /S", Calls())
    End Sub

    <Fact>
    Public Sub Load_ImDiskMarkedForDelete_OffersNoDriverRemoval()
        sb.Reg("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\ImDisk", "DeleteFlag", 1)
        Start()

        Assert.Equal("ImDisk Virtual Disk Driver (Not Installed)", App.OnUi(form, Function() Box("cbImDisk").Text))
        Assert.False(App.OnUi(form, Function() Box("cbImDisk").Enabled OrElse Box("cbTracedata").Visible OrElse Box("cbSecurity").Visible))
    End Sub

    <Fact>
    Public Sub ConfigBox_Cancelled_StaysUnticked()
        Start()
        App.Answer = DialogResult.Cancel

        App.OnUi(form, Sub() Box("cbConfig").Checked = True)

        Assert.Contains("All configuration data will be lost!", App.Seen)
        Assert.False(App.OnUi(form, Function() Box("cbConfig").Checked))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Close(App.FindForm("FormStatus"))
        App.Close(form)
        sb.Dispose()
    End Sub
End Class
