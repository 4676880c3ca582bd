Imports System.Windows.Forms

''' <summary>
''' The setup wizard run in process from its own entry point, on a sandbox drive holding the
''' install folder with install.xml and the stand-ins of the programs that the steps start.
''' </summary>
Public Class InstallTests
    Implements IDisposable

    Private Const Soft As String = "HKEY_LOCAL_MACHINE\SOFTWARE\"
    Private ReadOnly sb As New Sandbox()
    Private ReadOnly drv, inst, svc, accounts, callLog As String
    Private form As Form

    Public Sub New()
        drv = sb.Folder("drv")
        inst = sb.Folder("drv", "FENNOTIX")
        sb.Folder("drv", "FENNOTIX", "Temp")
        sb.Folder("drv", "FENNOTIX", "Log")
        For Each s As String In {"SetupApplications.exe", "configure_TM.bat", "mkuser.bat", "createFENNOTIXGroup.bat", "setfirewallrule.bat"}
            sb.CopyStub(s, inst)
        Next
        ThirdPartySetup(0)
        XmlFile(inst, "")
        sb.Reg(Soft & "FENNOTIX\Settings", "InstallDrive", drv)
        sb.Reg(Soft & "FENNOTIX\Settings", "InstallPath", inst)
        Dim php As String = sb.Folder("drv", "PHP")
        For Each f As String In {"php.exe", "php-cgi.exe", "php8apache2_4.dll", "php.ini"}
            File.WriteAllText(Path.Combine(php, f), "")
        Next
        sb.Reg(Soft & "PHP", "InstallDir", php & "\")
        svc = sb.Folder("services")
        For Each s As String In {"Apache2.4", "Ixlaria Monitor", "Ixlaria File Agent"}
            File.WriteAllText(Path.Combine(svc, s), "Running")
        Next
        accounts = sb.Folder("accounts")
        callLog = Path.Combine(sb.Root, "calls.txt")
        sb.Env("systemdrive", Path.Combine(sb.Root, "sys"))
        sb.Env("computername", "box")
        sb.Env("PROCESSOR_ARCHITECTURE", Nothing)
        sb.Env("SERVICE_STATE_DIR", svc)
        sb.Env("ACCOUNT_STATE_DIR", accounts)
        sb.Env("IMDISK_UNITS", Path.Combine(sb.Root, "imdisk"))
        sb.Env("STUB_CALLS", callLog)
        sb.PrependPath()
        App.Seen.Clear()
        ' A new process starts with the module's fields as declared; the tests share one process.
        GetType(FENNOTIXInstaller.FormMain).Assembly.GetType("FENNOTIXInstaller.modData").TypeInitializer.Invoke(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Part 010's SetupThirdParty.exe, which 008 runs with -s: it ends with 0 where its install.ini offers
    ''' nothing to install, and with 1 where there is no install.ini.
    ''' </summary>
    Private Sub ThirdPartySetup(ByVal exitCode As Integer)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SetupThirdParty.exe"), Path.Combine(inst, "SetupThirdParty.exe"), True)
        If exitCode = 0 Then File.WriteAllText(Path.Combine(inst, "install.ini"), "") Else File.Delete(Path.Combine(inst, "install.ini"))
    End Sub

    Private Function ThirdPartyLog() As String
        Return File.ReadAllText(Path.Combine(inst, "Log", "third_party_install.log"))
    End Function

    ''' <summary>install.xml with values that Load corrects, and further nodes before DBPartition.</summary>
    Private Sub XmlFile(ByVal folder As String, ByVal more As String)
        File.WriteAllText(Path.Combine(folder, "install.xml"), "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf &
            "<FENNOTIX_Setup><InstallDrive>C:</InstallDrive><TraceDrive>E:\Tracedata</TraceDrive><RAMDrive>No</RAMDrive>" &
            "<RAMSize>16GB</RAMSize><DBPath>C:\LANTEBEX\Config</DBPath>" & more & "<DBPartition>daily</DBPartition>" &
            "<RemoteWebAccessEnabled>Yes</RemoteWebAccessEnabled><DaysInRear>10</DaysInRear></FENNOTIX_Setup>")
    End Sub

    Private Sub Start()
        form = App.Start(GetType(FENNOTIXInstaller.FormMain).Assembly, "FormMain")
        Assert.True(App.WaitUntil(Function() form.InvokeRequired, 30000))
    End Sub

    Private Function Calls() As String()
        Return If(File.Exists(callLog), File.ReadAllLines(callLog), New String() {})
    End Function

    Private Function Status() As String()
        Return App.OnUi(form, Function() App.Control(Of DataGridView)(form, "DataGridView1").Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(1).Value)).ToArray())
    End Function

    Private Function Tree() As String()
        Return App.OnUi(form, Function() Leaves(App.Control(Of TreeView)(form, "TreeView1").Nodes).ToArray())
    End Function

    ''' <summary>"Parent=value" for each value of the tree.</summary>
    Private Shared Function Leaves(ByVal nodes As TreeNodeCollection) As IEnumerable(Of String)
        Return nodes.Cast(Of TreeNode)().SelectMany(Function(n) If(n.Nodes.Count = 0, {n.Parent.Text & "=" & n.Text}, Leaves(n.Nodes)))
    End Function

    ''' <summary>Edits the value of an element of the tree, as a user does.</summary>
    Private Sub EditValue(ByVal element As String, ByVal text As String)
        App.OnUi(form, Sub()
                           Dim n As TreeNode = App.Control(Of TreeView)(form, "TreeView1").Nodes(0).Nodes.Cast(Of TreeNode)().Single(Function(x) x.Text = element).Nodes(0)
                           n.BeginEdit()
                           n.TreeView.Controls.OfType(Of TextBox)().Single().Text = text
                           n.EndEdit(False)
                       End Sub)
    End Sub

    Private Sub Install()
        App.OnUi(form, Sub() App.Control(Of TextBox)(form, "txtPassword").Text = "pw1")
        App.Click(form, "btnInstall")
        Assert.True(App.WaitUntil(Function() App.OnUi(form, Function() App.Control(Of Button)(form, "btnClose").Text = "Finish"), 120000))
    End Sub

    <Fact>
    Public Sub Install_RunsTheThreeTasks_WritesInstallXmlUserFirewallServicesAndLog()
        Start()
        Dim cfgXml As String = Path.Combine(drv, "LANTEBEX/Config/install.xml")
        Assert.Contains("InstallDrive=" & drv.ToUpper(), Tree())
        Assert.Contains("DBPartition=weekly", Tree())
        Assert.Equal({"Ready To Install", "Ready To Install", "Ready To Run"}, Status())

        Install()

        Assert.Equal({"Complete", "Complete", "Complete"}, Status())
        Dim c() As String = Calls()
        Assert.Contains("INFO: No Third Party software to install.", ThirdPartyLog())
        Assert.Contains("SetupApplications.exe -s", c)
        Assert.Contains("mkuser.bat tracedata pw1", c)
        Dim xml As String = File.ReadAllText(cfgXml)
        Assert.Contains("   <InstallDrive>" & drv.ToUpper() & "</InstallDrive>", xml)
        Assert.Contains("   <DBPath>" & drv.ToUpper() & "\LANTEBEX\Config</DBPath>", xml)
        Assert.Contains("   <DBPartition>weekly</DBPartition>", xml)
        Assert.Equal("tracedata", File.ReadAllText(Path.Combine(accounts, "group/FENNOTIX Users")).Trim())
        Assert.Equal("Yes", File.ReadAllText(Path.Combine(inst, "firewall/FENNOTIX FADE Port")).Trim())
        Assert.Equal("Running", File.ReadAllText(Path.Combine(svc, "Ixlaria File Agent")))
        Dim logs() As String = Directory.GetFiles(Path.Combine(inst, "Log"), "InstallLog_*.log")
        Assert.Single(logs)
        Dim lines() As String = File.ReadAllLines(logs(0))
        Assert.Contains(lines, Function(l) l.EndsWith("- Adding user=tracedata to group=FENNOTIX Users"))
        Assert.Contains(lines, Function(l) l.Contains("- configure_TM.bat > " & inst & "\Log\ConfigureTM_"))
        Assert.Empty(App.Seen)
    End Sub

    <Fact>
    Public Sub Install_ThirdPartySetupFails_AbortsTheOtherTasks()
        ThirdPartySetup(1)
        Start()

        Install()

        Assert.Equal({"Errored", "Aborted", "Aborted"}, Status())
        Assert.Contains("Problem installing third party applications!", App.Seen)
        Assert.Contains("install.ini", ThirdPartyLog())
        Assert.DoesNotContain(Calls(), Function(l) l.StartsWith("SetupApplications.exe") OrElse l.StartsWith("configure_TM.bat") OrElse l.StartsWith("mkuser.bat"))
        Assert.Equal("Stopped", File.ReadAllText(Path.Combine(svc, "Apache2.4")))
        Assert.Contains(File.ReadAllLines(Directory.GetFiles(Path.Combine(inst, "Log"), "InstallLog_*.log").Single()), Function(l) l.EndsWith("- Problem installing third party applications!"))
    End Sub

    <Fact>
    Public Sub Install_OverV1ReleaseWithRamDrive_StopsPlinkRemovesOldMySqlAndCreatesTheDisk()
        sb.WriteFile("drv/LANTEBEX/Config/Options.ini", "RAMDriveMEMRequirement=1GB" & vbLf & "RAMDefaultDiskSize=1GB" & vbLf)
        File.WriteAllText(Path.Combine(inst, "install.xml"), File.ReadAllText(Path.Combine(inst, "install.xml")).Replace("<RAMDrive>No", "<RAMDrive>Yes").Replace("<RAMSize>16GB</RAMSize>", ""))
        sb.WriteFile("sys/webdata/FADE/public/version", vbLf & "V1R2" & vbLf)
        sb.CopyStub("mysqld-nt.exe", Path.Combine(sb.Root, "pf/MySQL/MySQL Server 5.0/bin"))
        sb.CopyStub("uninstall.bat", inst)
        sb.Env("programfiles", Path.Combine(sb.Root, "pf"))
        File.WriteAllText(Path.Combine(svc, "MySQL"), "Running")
        File.Copy("/bin/sleep", Path.Combine(sb.Root, "plink"))
        Dim plink As Process = Process.Start(Path.Combine(sb.Root, "plink"), "300")
        Start()

        Install()

        Assert.Equal({"Complete", "Complete", "Complete"}, Status())
        Dim c() As String = Calls()
        Assert.Equal({"mysqld-nt.exe --remove MySQL", "uninstall.bat min"}, c.SkipWhile(Function(l) Not l.StartsWith("mysqld")).Take(2))
        Assert.Contains("INFO: No Third Party software to install.", ThirdPartyLog())
        Assert.False(File.Exists(Path.Combine(svc, "MySQL")))
        Assert.True(plink.HasExited)
        Assert.Contains("ImDisk.exe -a -s 1G -m D: -p /fs:ntfs /q /y", c)
        Assert.Equal("D", File.ReadAllText(Path.Combine(sb.Root, "imdisk/0")).Trim())
        Assert.Contains("   <DBPartition>daily</DBPartition>", File.ReadAllText(Path.Combine(drv, "LANTEBEX/Config/install.xml")))
    End Sub

    <Fact>
    Public Sub EditTree_InvalidNodeDroppedAndWrongValueCorrected_WritesInstallXml()
        XmlFile(inst, "<Bogus>1</Bogus>")
        Start()
        Assert.DoesNotContain(Tree(), Function(l) l.StartsWith("Bogus"))
        Assert.Contains("DBPartition=weekly", Tree())

        EditValue("DaysInRear", "abc")

        Assert.True(App.WaitUntil(Function() Tree().Contains("DaysInRear=7"), 10000), String.Join(", ", Tree()))
        Dim xml As String = File.ReadAllText(Path.Combine(drv, "LANTEBEX/Config/install.xml"))
        Assert.Contains("   <DaysInRear>7</DaysInRear>", xml)
        Assert.DoesNotContain("Bogus", xml)
        Assert.Contains("   <DBPartition>weekly</DBPartition>", xml)
        Assert.Empty(App.Seen)
    End Sub

    <Fact>
    Public Sub EditTree_AnotherValue_KeepsTheRamDriveThatLoadSet()
        sb.WriteFile("drv/LANTEBEX/Config/Options.ini", "RAMDriveMEMRequirement=1GB" & vbLf & "RAMDefaultDiskSize=1GB" & vbLf)
        File.WriteAllText(Path.Combine(inst, "install.xml"), File.ReadAllText(Path.Combine(inst, "install.xml")).Replace("<RAMDrive>No", "<RAMDrive>Yes").Replace("16GB", "2GB"))
        Start()
        Dim loaded As String() = Tree()
        Assert.Contains("DBPartition=daily", loaded)

        EditValue("RemoteWebAccessEnabled", "No")

        Assert.True(App.WaitUntil(Function() Tree().Contains("RemoteWebAccessEnabled=No"), 10000), String.Join(", ", Tree()))
        Assert.Equal(loaded.Select(Function(l) l.Replace("RemoteWebAccessEnabled=Yes", "RemoteWebAccessEnabled=No")), Tree())
        Assert.True(CBool(GetType(FENNOTIXInstaller.FormMain).Assembly.GetType("FENNOTIXInstaller.modData").GetField("RAMDriveSupport").GetValue(Nothing)))
        Assert.Contains("   <DBPartition>daily</DBPartition>", File.ReadAllText(Path.Combine(drv, "LANTEBEX/Config/install.xml")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Close(form)
        sb.Dispose()
    End Sub
End Class
