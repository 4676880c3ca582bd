Imports System.Windows.Forms

''' <summary>
''' The third-party setup run from its start in a sandbox install folder (the current folder,
''' holding install.ini, the packages and Log\), silently as its own process, or with its window in
''' process. The packages' setup programs are copies of stubs/bin/setup.exe.
''' </summary>
Public Class SetupThirdPartyTests
    Implements IDisposable

    Private Const Soft As String = "HKEY_LOCAL_MACHINE\SOFTWARE\"
    Private ReadOnly sb As New Sandbox()
    Private ReadOnly inst, pf, svc, accounts, callLog As String
    Private ReadOnly savedDir As String = Environment.CurrentDirectory
    Private form As Form

    Public Sub New()
        inst = sb.Folder("inst")
        pf = sb.Folder("pf")
        svc = sb.Folder("services")
        accounts = sb.Folder("accounts")
        callLog = Path.Combine(sb.Root, "calls.txt")
        For Each p As String In {"jre-8u401.exe", "httpd-2.4.66.exe", "mysql-5.1.73.msi", "ActivePerl-5.8.msi"}
            sb.CopyStub("setup.exe", Path.Combine(inst, "pkg"), p)
        Next
        sb.CopyStub("setup.exe", Path.Combine(pf, "MySQL", "MySQL Server 5.1", "bin"), "MySQLInstanceConfig.exe")
        sb.CopyStub("httpd.exe", Path.Combine(pf, "Apache Software Foundation", "Apache2.4", "bin"))
        File.WriteAllText(Path.Combine(svc, "MySQL"), "Running")
        File.WriteAllText(Path.Combine(svc, "Apache2.2"), "Running")
        sb.WriteFile("accounts/user/tracedata", "")
        sb.WriteFile("accounts/group/FENNOTIX Users", "tracedata" & vbLf)
        sb.Reg(Soft & "FENNOTIX\Settings", "InstallDrive", sb.Folder("sys"))
        sb.Reg(Soft & "ActiveState\ActivePerl", "CurrentVersion", "828")
        sb.Env("systemdrive", Path.Combine(sb.Root, "sys"))
        sb.Env("programfiles", pf)
        sb.Env("PROCESSOR_ARCHITECTURE", Nothing)
        sb.Env("SERVICE_STATE_DIR", svc)
        sb.Env("ACCOUNT_STATE_DIR", accounts)
        sb.Env("IMDISK_UNITS", sb.Folder("imdisk"))
        sb.Env("STUB_CALLS", callLog)
        sb.PrependPath()
    End Sub

    ''' <summary>install.ini in the install folder: Key=Value lines, packages under pkg/ but ImDisk's, which is relative.</summary>
    Private Sub Ini(ByVal ParamArray keys() As String)
        sb.WriteFile("inst/install.ini", String.Join(vbCrLf, keys.Select(Function(k) If(k.StartsWith("ImDisk"), k, k.Replace("=", "=" & inst & "/pkg/")))) & vbCrLf)
    End Sub

    Private Function Silent() As Tuple(Of Integer, String)
        Return App.Run(GetType(DradaTix.LANTEBEXSetupMainScreen).Assembly.Location, "-s", inst)
    End Function

    Private Function Calls() As String()
        Return If(File.Exists(callLog), File.ReadAllLines(callLog), New String() {})
    End Function

    Private Function LogText() As String
        Return File.ReadAllText(Path.Combine(inst, "Log", "third_party_install.log"))
    End Function

    <Fact>
    Public Sub Silent_TwoMissingOneInstalled_InstallsTheMissingInOrderAndExits0()
        Ini("Apache=httpd-2.4.66.exe", "Perl=ActivePerl-5.8.msi", "MySQL=mysql-5.1.73.msi")
        sb.WriteFile("inst/Log/third_party_install.log", "an earlier run" & vbCrLf)

        Dim r = Silent()

        Assert.True(r.Item1 = 0, r.Item2)
        Assert.Equal({"msiexec.exe /norestart /passive /x {85262A06-2D8C-4BC1-B6ED-5A705D09CFFC} /l* Loguninstall.log",
                      inst & "/pkg/httpd-2.4.66.exe /VERYSILENT /SP /NORESTART /SUPPRESSMSGBOXES /DIR=" & pf & "\Apache Software Foundation\Apache2.4",
                      "httpd.exe -k install",
                      "sc.exe delete MySQL",
                      "msiexec.exe /norestart /i " & inst & "/pkg/mysql-5.1.73.msi /qn DATADIR=" & pf & "\MySQL\MySQL Server 5.1 INSTALLDIR=" & pf & "\MySQL\MySQL Server 5.1 /l* " & inst & "\Log\mysqlinstall.log",
                      pf & "/MySQL/MySQL Server 5.1/bin/MySQLInstanceConfig.exe "}, Calls())
        Dim log As String = LogText()
        Assert.DoesNotContain("an earlier run", log)
        Assert.Contains(" -- INFO: Installing Apache HTTP Server..." & vbCrLf, log)
        Assert.Contains(" -- INFO: Calling MySQL create new instance..." & vbCrLf, log)
        Assert.DoesNotContain("Perl", log)
        ' UpdateVersion's clean-up: Apache 2.2 stopped, the tracedata user and its group removed.
        Assert.Equal("Stopped", File.ReadAllText(Path.Combine(svc, "Apache2.2")))
        Assert.True(File.Exists(Path.Combine(svc, "Apache2.4")))
        Assert.False(File.Exists(Path.Combine(svc, "MySQL")))
        Assert.Empty(Directory.GetFiles(accounts, "*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub Silent_NoInstallIni_Exits1AndLogsIt()
        Dim r = Silent()

        Assert.True(r.Item1 = 1, r.Item2)
        Assert.Contains("ERROR: Cannot locate file " & inst & "\install.ini", LogText())
        Assert.Empty(Calls())
    End Sub

    <Fact>
    Public Sub Silent_NothingToInstall_Exits0WithoutInstalling()
        Ini("Perl=ActivePerl-5.8.msi")

        Dim r = Silent()

        Assert.True(r.Item1 = 0, r.Item2)
        Assert.Contains("INFO: No Third Party software to install.", LogText())
        Assert.Empty(Calls())
        Assert.True(File.Exists(Path.Combine(accounts, "user", "tracedata")))
    End Sub

    <Fact>
    Public Sub Window_Install_InstallsTickedPackagesAndOffersFinish()
        ' ImDisk is registered, but its version can't be read: the package counts as newer.
        Ini("JRE=jre-8u401.exe", "Perl=ActivePerl-5.8.msi", "ImDisk=ImDisk/imdiskinst.exe")
        sb.CopyStub("setup.exe", Path.Combine(inst, "ImDisk"), "imdiskinst.exe")
        sb.WriteFile("inst/ImDisk/version", "2.0.10" & vbCrLf)
        sb.Reg("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\ImDisk", "DisplayName", "ImDisk Virtual Disk Driver")
        Environment.CurrentDirectory = inst
        form = App.Start(GetType(DradaTix.LANTEBEXSetupMainScreen).Assembly, "LANTEBEXSetupMainScreen")

        Assert.Equal("FENNOTIX Base Software Setup", form.Text)
        Assert.Equal("Active Perl (installed)", App.OnUi(form, Function() App.Control(Of CheckBox)(form, "PerlChk").Text))
        Assert.True(App.OnUi(form, Function() App.Control(Of CheckBox)(form, "JREChk").Checked AndAlso App.Control(Of CheckBox)(form, "ImDiskChk").Checked))
        App.Click(form, "InstallBtn")

        Assert.Equal({"imdisk.exe --version", inst & "/pkg/jre-8u401.exe /s", inst & "/ImDisk/imdiskinst.exe -y"}, Calls())
        Assert.True(App.OnUi(form, Function() form.Visible AndAlso App.Control(Of Button)(form, "CloseBtn").Text = "Finish" AndAlso Not App.Control(Of Button)(form, "InstallBtn").Enabled))
        Assert.Contains("INFO: Installing ImDisk Virtual Disk Driver...", LogText())
        Assert.Empty(App.Seen)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Close(form)
        Environment.CurrentDirectory = savedDir
        sb.Dispose()
    End Sub
End Class
