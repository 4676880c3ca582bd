Imports System.Windows.Forms

Public Class SecurityManagerTests
    Implements IDisposable

    Private ReadOnly sb As New Sandbox()
    Private ReadOnly inst As String
    Private ReadOnly cfg As String
    Private ReadOnly httpd As String
    Private form As Form

    Public Sub New()
        inst = sb.Folder("inst")
        For Each name As String In {"checkfirewallrule.bat", "setfirewallrule.bat"}
            sb.CopyStub(name, inst)
        Next
        sb.CopyStub("checkfirewallrule.bat", inst, "checkFirewallrule.bat")
        sb.CopyStub("setfirewallrule.bat", inst, "setFirewallrule.bat")
        sb.CopyStub("updateHTTPd.php", inst)
        sb.CopyStub("updateHTTPd.php", inst, "updateHTTPssl.php")
        sb.CopyStub("php.exe", sb.Folder("php"))
        cfg = sb.Folder("cfg")
        sb.WriteFile("cfg/Config/FENNOTIX.ini", "TraceDataSharePath=E:\Tracedata" & vbLf & "RemoteWebAccessEnabled=NO" & vbLf)
        sb.WriteFile("cfg/Config/install.xml", "<install><RemoteWebAccessEnabled>no</RemoteWebAccessEnabled></install>")
        httpd = sb.WriteFile("apache/conf/httpd.conf", "ServerRoot x" & vbLf & "Listen 127.0.0.1:28080" & vbLf)
        sb.WriteFile("apache/conf/extra/httpd-ssl.conf", "Listen 127.0.0.1:28443" & vbLf)
        sb.WriteFile("services/Apache2.4", "Running")
        sb.Env("SERVICE_STATE_DIR", Path.Combine(sb.Root, "services"))
        sb.Reg("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallPath", inst)
        sb.Reg("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "ConfigPath", cfg)
        sb.Reg("HKEY_LOCAL_MACHINE\SOFTWARE\Apache Software Foundation\Apache\2.4.66", "ServerRoot", Path.Combine(sb.Root, "apache") & "\")
        sb.Reg("HKEY_LOCAL_MACHINE\SOFTWARE\PHP", "InstallDir", Path.Combine(sb.Root, "php") & "\")
        App.Seen.Clear()
    End Sub

    Private Function StartForm() As Form
        form = App.Start(GetType(FENNOTIXSecurityManager.FormMain).Assembly, "FormMain")
        Assert.NotNull(form)
        Return form
    End Function

    Private Function Box(ByVal name As String) As CheckBox
        Return App.Control(Of CheckBox)(form, name)
    End Function

    <Fact>
    Public Sub Load_ShowsLocalOnlyWebAccessAndForcesListenerRules()
        StartForm()
        Assert.False(App.OnUi(form, Function() Box("cbFADE").Checked))
        Assert.True(App.OnUi(form, Function() Box("cbRG").Checked AndAlso Not Box("cbRG").Enabled AndAlso Box("cbPhone").Checked AndAlso Box("cbSFTP").Checked))
        Assert.Empty(App.Seen)
    End Sub

    <Fact>
    Public Sub Save_OpensAndClosesRemoteWebAccess()
        StartForm()
        App.OnUi(form, Sub() Box("cbFADE").Checked = True)
        App.Click(form, "btnSave")
        Assert.Contains("Listen 28080", File.ReadAllText(httpd))
        Assert.Contains("Listen 28443", File.ReadAllText(Path.Combine(sb.Root, "apache/conf/extra/httpd-ssl.conf")))
        Assert.Contains("RemoteWebAccessEnabled=YES", File.ReadAllLines(Path.Combine(cfg, "Config/FENNOTIX.ini")))
        Assert.Contains("<RemoteWebAccessEnabled>yes</RemoteWebAccessEnabled>", File.ReadAllText(Path.Combine(cfg, "Config/install.xml")))
        Assert.Equal("yes", File.ReadAllText(Path.Combine(inst, "firewall", "FENNOTIX FADE Port")).Trim())
        Assert.Equal("yes", File.ReadAllText(Path.Combine(inst, "firewall", "FENNOTIX FADE HTTPS Port")).Trim())
        Assert.Equal("Running", File.ReadAllText(Path.Combine(sb.Root, "services/Apache2.4")))
        Assert.True(App.OnUi(form, Function() Box("cbFADE").Checked))

        App.OnUi(form, Sub() Box("cbFADE").Checked = False)
        App.Click(form, "btnSave")
        Assert.Contains("Listen 127.0.0.1:28080", File.ReadAllText(httpd))
        Assert.Contains("RemoteWebAccessEnabled=NO", File.ReadAllLines(Path.Combine(cfg, "Config/FENNOTIX.ini")))
        Assert.Equal("no", File.ReadAllText(Path.Combine(inst, "firewall", "FENNOTIX FADE Port")).Trim())
        Assert.Empty(App.Seen)
    End Sub

    <Fact>
    Public Sub Reset_RereadsApacheListenLine()
        StartForm()
        File.WriteAllText(httpd, "Listen 28080" & vbLf)
        App.Click(form, "btnReset")
        Assert.True(App.OnUi(form, Function() Box("cbFADE").Checked))
    End Sub

    <Fact>
    Public Sub Load_MissingInstallFile_WarnsAndCloses()
        File.Delete(Path.Combine(inst, "setFirewallrule.bat"))
        form = App.Start(GetType(FENNOTIXSecurityManager.FormMain).Assembly, "FormMain")
        Assert.True(App.WaitUntil(Function() App.FindForm("FormMain") Is Nothing, 30000))
        Assert.Contains(App.Seen, Function(s) s.Contains("Missing dependent files!"))
    End Sub

    <Fact>
    Public Sub Save_WithoutApacheService_ReportsAndKeepsButtons()
        File.Delete(Path.Combine(sb.Root, "services/Apache2.4"))
        StartForm()
        App.OnUi(form, Sub() Box("cbFADE").Checked = True)
        App.Click(form, "btnSave")
        Assert.Contains(App.Seen, Function(s) s.Contains("Unable to detect Apache Web service"))
        Assert.True(App.OnUi(form, Function() App.Control(Of Button)(form, "btnSave").Enabled))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Close(form)
        sb.Dispose()
    End Sub
End Class
