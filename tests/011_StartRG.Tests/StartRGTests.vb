Imports System.Windows.Forms

Public Class StartRGTests
    Implements IDisposable

    Private Const Standalone As String = "Default -- Standalone Mode"
    Private ReadOnly sb As New Sandbox()
    Private ReadOnly inst As String
    Private ReadOnly configDir As String
    Private form As Form

    Public Sub New()
        inst = sb.Folder("RG")
        sb.WriteFile("LANTEBEX/Config/schemas.conf", "SITE1|a" & vbLf & "SITE2|a" & vbLf & "SITE3|a" & vbLf & " site4 |a" & vbLf & "SITE5" & vbLf)
        sb.WriteFile("LANTEBEX/Config/SITE1/config.ini", "txtCaptureDirectory=/cap" & vbLf & "RG=RG1|127.0.0.1|init" & vbLf)
        sb.WriteFile("LANTEBEX/Config/SITE2/config.ini", "txtCaptureDirectory=/cap" & vbLf)
        sb.WriteFile("LANTEBEX/Config/site4/config.ini", "TXTCAPTUREDIRECTORY=/cap" & vbLf & "rg=RG4|127.0.0.1|init" & vbLf)
        sb.WriteFile("LANTEBEX/Config/SITE5/config.ini", "txtCaptureDirectory=/cap" & vbLf & "RG=RG5|127.0.0.1|init" & vbLf)
        configDir = Path.Combine(sb.Root, "LANTEBEX") & "\Config"
        sb.Reg("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallDrive", sb.Root)
        sb.Reg("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "ConfigPath", Path.Combine(sb.Root, "LANTEBEX"))
        sb.Reg("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallPath", sb.Folder("FENNOTIX"))
        sb.Reg("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\RTT8700", "InstallDir", inst & "\")
        App.Seen.Clear()
        App.Answer = DialogResult.Yes
        form = App.Start(GetType(StartRG.FormMain).Assembly, "FormMain")
        Assert.NotNull(form)
    End Sub

    ''' <summary>
    ''' Installs the listener under the name the code starts. Mono lists a managed program as mono, so it is
    ''' made native with mkbundle: part 006's RTT8700.exe where it stands beside the tests, else StartRG's
    ''' own build, which serves as any program that keeps running. Its resources are read through
    ''' System.Resources.Extensions, which only names, so that is bundled too.
    ''' </summary>
    Private Sub Install(ByVal asName As String)
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim src As String = If(File.Exists(Path.Combine(dir, "RTT8700.exe")), "RTT8700.exe", "StartRG.exe")
        Dim r = App.Run("mkbundle", "--simple --no-machine-config --no-config -o """ & Path.Combine(inst, asName) & """ " & src & " System.Resources.Extensions.dll", dir)
        Assert.True(r.Item1 = 0, r.Item2)
    End Sub

    Private Function Running(ByVal name As String) As Integer()
        Return Process.GetProcessesByName(name).Select(Function(p) p.Id).ToArray()
    End Function

    ''' <summary>Waits until exactly one copy of the listener runs and returns its id.</summary>
    Private Function OneRunning(ByVal name As String) As Integer
        Assert.True(App.WaitUntil(Function() Running(name).Length = 1, 30000), name & " is not running once")
        Return Running(name)(0)
    End Function

    Private Function Args(ByVal pid As Integer) As String()
        Return File.ReadAllText("/proc/" & pid & "/cmdline").TrimEnd(ChrW(0)).Split(ChrW(0)).Skip(1).ToArray()
    End Function

    Private Sub Choose(ByVal listener As String)
        App.OnUi(form, Sub() App.Control(Of ComboBox)(form, "cbRGListener").SelectedItem = listener)
    End Sub

    Private Function Listed() As String()
        Return App.OnUi(form, Function() App.Control(Of ComboBox)(form, "cbRGListener").Items.Cast(Of String)().ToArray())
    End Function

    <Fact>
    Public Sub Load_ListsProfilesWithCaptureDirectoryAndRG_Refresh_RereadsThem()
        Assert.Equal({"", "SITE1", "SITE4", Standalone}, Listed())
        sb.WriteFile("LANTEBEX/Config/SITE2/config.ini", "txtCaptureDirectory=/cap" & vbLf & "RG=RG2|127.0.0.1|init" & vbLf)
        App.Click(form, "btnRefresh")
        Assert.Equal({"", "SITE1", "SITE2", "SITE4", Standalone}, Listed())
    End Sub

    <Fact>
    Public Sub Start_BacksUpOptionFilesAndRunsTheProfileListenerInItsFolder()
        Dim site As String = sb.Folder("LANTEBEX", "Config", "SITE1")
        File.WriteAllText(Path.Combine(site, "Options.csv"), "options")
        File.WriteAllText(Path.Combine(site, "8700Parms.csv"), "parms")
        Install("RTT8700-SITE1.exe")
        Choose("SITE1")
        App.Click(form, "btnStartRG")
        Dim pid As Integer = OneRunning("RTT8700-SITE1")
        Assert.Equal({"-path=" & configDir & "\SITE1"}, Args(pid))
        Assert.Equal(inst, App.Run("readlink", "/proc/" & pid & "/cwd", sb.Root).Item2.Trim())
        Assert.Equal("options", File.ReadAllText(Path.Combine(site, "Options.csv.old")))
        Assert.Equal("parms", File.ReadAllText(Path.Combine(site, "8700Parms.csv.old")))
        Assert.False(File.Exists(Path.Combine(site, "Options.csv")) OrElse File.Exists(Path.Combine(site, "8700Parms.csv")))
        Assert.Empty(App.Seen)
    End Sub

    <Fact>
    Public Sub Start_WhileRunning_AsksAndReplacesTheCopyOnlyOnYes()
        Install("RTT8700.exe")
        Choose(Standalone)
        App.Click(form, "btnStartRG")
        Dim first As Integer = OneRunning("RTT8700")
        Assert.Empty(Args(first))

        App.Answer = DialogResult.No
        App.Click(form, "btnStartRG")
        Assert.Equal({"Stop existing process(es) and start a new one?"}, App.Seen)
        Assert.Equal({first}, Running("RTT8700"))

        App.Answer = DialogResult.Yes
        App.Click(form, "btnStartRG")
        Assert.True(App.WaitUntil(Function() Running("RTT8700").Length = 1 AndAlso Running("RTT8700")(0) <> first, 30000))
        Assert.Equal(2, App.Seen.Count)
    End Sub

    <Fact>
    Public Sub Stop_StopsOnlyTheSelectedListener()
        Install("RTT8700-SITE1.exe")
        Install("RTT8700.exe")
        Choose("SITE1")
        App.Click(form, "btnStartRG")
        Choose(Standalone)
        App.Click(form, "btnStartRG")
        OneRunning("RTT8700-SITE1")
        OneRunning("RTT8700")

        Choose("SITE1")
        App.Click(form, "btnStopRG")
        Assert.True(App.WaitUntil(Function() Running("RTT8700-SITE1").Length = 0, 30000))
        Assert.Single(Running("RTT8700"))

        Choose(Standalone)
        App.Click(form, "btnStopRG")
        Assert.True(App.WaitUntil(Function() Running("RTT8700").Length = 0, 30000))
    End Sub

    <Fact>
    Public Sub Exit_ClosesTheWindow()
        App.Click(form, "btnExit")
        Assert.True(App.WaitUntil(Function() form.IsDisposed, 30000))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Close(form)
        For Each p As Process In Process.GetProcessesByName("RTT8700-SITE1").Concat(Process.GetProcessesByName("RTT8700"))
            p.Kill()
        Next
        sb.Dispose()
    End Sub
End Class
