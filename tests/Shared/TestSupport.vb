' Test support linked into every VB test project: a sandbox for each test, the program started
' through its own entry point, and the message boxes it shows answered.
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A temp folder, environment variables and registry keys for one test, undone at Dispose.</summary>
Public Class Sandbox
    Implements IDisposable

    Public ReadOnly Root As String
    Private ReadOnly savedEnv As New Dictionary(Of String, String)
    Private ReadOnly regValues As New List(Of String())

    ''' <summary>Each test assembly keeps its registry apart, since dotnet test runs them side by side.</summary>
    Shared Sub New()
        Dim store As String = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")
        If store IsNot Nothing Then Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(store, GetType(Sandbox).Assembly.GetName().Name))
    End Sub

    Public Sub New()
        Root = Path.Combine(Path.GetTempPath(), "sbx_" & Guid.NewGuid().ToString("N").Substring(0, 10))
        Directory.CreateDirectory(Root)
    End Sub

    ''' <summary>The repository's stubs/bin folder.</summary>
    Public Shared ReadOnly Property StubsBin As String
        Get
            Dim d As String = AppDomain.CurrentDomain.BaseDirectory
            Do Until Directory.Exists(Path.Combine(d, "stubs", "bin"))
                d = Path.GetDirectoryName(d)
            Loop
            Return Path.Combine(d, "stubs", "bin")
        End Get
    End Property

    ''' <summary>A folder under the sandbox, created.</summary>
    Public Function Folder(ByVal ParamArray parts() As String) As String
        Dim d As String = Path.Combine(Root, Path.Combine(parts))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>Writes a file under the sandbox and returns its path.</summary>
    Public Function WriteFile(ByVal relative As String, ByVal text As String) As String
        Dim f As String = Path.Combine(Root, relative)
        Directory.CreateDirectory(Path.GetDirectoryName(f))
        File.WriteAllText(f, text)
        Return f
    End Function

    ''' <summary>Copies a stand-in from stubs/bin into a folder, keeping its run bit.</summary>
    Public Function CopyStub(ByVal name As String, ByVal folder As String, Optional ByVal asName As String = Nothing) As String
        Dim dest As String = Path.Combine(folder, If(asName, name))
        Directory.CreateDirectory(folder)
        File.Copy(Path.Combine(StubsBin, name), dest, True)
        Process.Start("chmod", "+x """ & dest & """").WaitForExit()
        Return dest
    End Function

    Public Sub Env(ByVal name As String, ByVal value As String)
        If Not savedEnv.ContainsKey(name) Then savedEnv(name) = Environment.GetEnvironmentVariable(name)
        Environment.SetEnvironmentVariable(name, value)
    End Sub

    ''' <summary>Puts folders (stubs/bin when none is named) at the front of PATH.</summary>
    Public Sub PrependPath(ByVal ParamArray folders() As String)
        If folders.Length = 0 Then folders = {StubsBin}
        Env("PATH", String.Join(Path.PathSeparator, folders) & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    ''' <summary>Sets a registry value, e.g. Reg("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallPath", dir).</summary>
    Public Sub Reg(ByVal key As String, ByVal name As String, ByVal value As Object)
        Registry.SetValue(key, name, value)
        regValues.Add({key, name})
        ' Mono writes the registry to disk lazily; a program started by the test reads the file.
        Dim parts() As String = key.Split("\"c)
        Using k As RegistryKey = If(parts(0) = "HKEY_CURRENT_USER", Registry.CurrentUser, Registry.LocalMachine).OpenSubKey(String.Join("\", parts, 1, parts.Length - 1))
            k.Flush()
        End Using
    End Sub

    Private Shared Sub ClearValues(ByVal k As RegistryKey)
        If k Is Nothing Then Return
        For Each name As String In k.GetValueNames()
            k.DeleteValue(name, False)
        Next
        For Each name As String In k.GetSubKeyNames()
            Using sk As RegistryKey = k.OpenSubKey(name, True)
                ClearValues(sk)
            End Using
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' HKLM keys go with their product key; in HKCU the program's settings key is emptied of
        ' values (its own saved settings too) but stays, since Mono fails later writes of the same
        ' process under a key deleted beneath it.
        For Each kv As String() In regValues
            Dim parts() As String = kv(0).Split("\"c)
            Try
                If parts(0) = "HKEY_CURRENT_USER" Then
                    Using k As RegistryKey = Registry.CurrentUser.OpenSubKey(String.Join("\", parts, 1, Math.Min(3, parts.Length - 1)), True)
                        ClearValues(k)
                    End Using
                Else
                    Registry.LocalMachine.DeleteSubKeyTree(String.Join("\", parts, 1, Math.Min(2, parts.Length - 1)), False)
                End If
            Catch
            End Try
        Next
        For Each kv In savedEnv
            Environment.SetEnvironmentVariable(kv.Key, kv.Value)
        Next
        Try
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>Starts a program through its own entry point and drives its forms.</summary>
Public Class App

    ''' <summary>The texts of the message boxes answered so far.</summary>
    Public Shared ReadOnly Seen As New List(Of String)
    ''' <summary>The button pressed on the next message boxes.</summary>
    Public Shared Answer As DialogResult = DialogResult.Yes
    Private Shared watcher As Thread

    ''' <summary>Runs the assembly's entry point on an STA thread and returns its main form once shown.</summary>
    Public Shared Function Start(ByVal asm As Assembly, ByVal mainForm As String, ByVal ParamArray args() As String) As Form
        StartWatcher()
        Dim ep As MethodInfo = asm.EntryPoint
        Dim t As New Thread(Sub()
                                Try
                                    ep.Invoke(Nothing, If(ep.GetParameters().Length = 0, Nothing, New Object() {args}))
                                Catch ex As Exception
                                    SyncLock Seen
                                        Seen.Add("exited: " & ex.ToString())
                                    End SyncLock
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        Dim f As Form = Nothing
        WaitUntil(Function()
                      f = FindForm(mainForm)
                      Return f IsNot Nothing AndAlso f.IsHandleCreated AndAlso f.Visible
                  End Function, 60000)
        ' Mono shows the form before it is tied to its thread and before its Load has ended: once
        ' tied, a call through its queue waits for the Load.
        If f IsNot Nothing Then
            WaitUntil(Function() UiTarget(f).InvokeRequired, 10000)
            OnUi(f, Sub()
                    End Sub)
        End If
        Return f
    End Function

    ''' <summary>The open form whose type has this name, or Nothing.</summary>
    Public Shared Function FindForm(ByVal typeName As String) As Form
        Try
            Return Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.GetType().Name = typeName AndAlso Not x.IsDisposed)
        Catch ex As InvalidOperationException
            Return Nothing
        End Try
    End Function

    ''' <summary>Under Mono a Form answers InvokeRequired False on any thread; its first child does not.</summary>
    Private Shared Function UiTarget(ByVal c As Control) As Control
        Return If(TypeOf c Is Form AndAlso c.Controls.Count > 0, c.Controls(0), c)
    End Function

    ''' <summary>Runs an action on the form's UI thread and waits for it.</summary>
    Public Shared Sub OnUi(ByVal f As Control, ByVal action As Action)
        UiTarget(f).Invoke(action)
    End Sub

    Public Shared Function OnUi(Of T)(ByVal f As Control, ByVal fn As Func(Of T)) As T
        Return CType(UiTarget(f).Invoke(fn), T)
    End Function

    ''' <summary>Finds a control of the form by name and clicks it on the UI thread.</summary>
    Public Shared Sub Click(ByVal f As Form, ByVal name As String)
        OnUi(f, Sub() CType(f.Controls.Find(name, True)(0), Button).PerformClick())
    End Sub

    ''' <summary>Clicks a menu item with the mouse on the strip that shows it, as a user does (on the UI thread).</summary>
    Public Shared Sub MouseClick(ByVal item As ToolStripItem)
        For Each m In {"OnMouseMove", "OnMouseDown", "OnMouseUp"}
            GetType(Control).GetMethod(m, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(item.Owner, {New MouseEventArgs(If(m = "OnMouseMove", MouseButtons.None, MouseButtons.Left), 1, item.Bounds.X + 5, item.Bounds.Y + 5, 0)})
        Next
    End Sub

    Public Shared Function Control(Of T As Control)(ByVal f As Form, ByVal name As String) As T
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Closes the form and waits until it is gone.</summary>
    Public Shared Sub Close(ByVal f As Form)
        If f Is Nothing OrElse f.IsDisposed Then Return
        Try
            UiTarget(f).BeginInvoke(New Action(AddressOf f.Close))
        Catch ex As InvalidOperationException
        End Try
        WaitUntil(Function() f.IsDisposed OrElse Not f.Visible, 30000)
    End Sub

    ''' <summary>A file that the program may be writing, "" while it is missing: under Mono a plain read in the program's process makes its write fail.</summary>
    Public Shared Function ReadShared(ByVal f As String, Optional ByVal enc As Text.Encoding = Nothing) As String
        If Not File.Exists(f) Then Return ""
        Using s As New FileStream(f, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete), r As New StreamReader(s, If(enc, Text.Encoding.UTF8))
            Return r.ReadToEnd()
        End Using
    End Function

    Public Shared Function WaitUntil(ByVal cond As Func(Of Boolean), ByVal timeoutMs As Integer) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until cond()
            If sw.ElapsedMilliseconds > timeoutMs Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    ''' <summary>Answers every message box that opens, and notes its text.</summary>
    Private Shared Sub StartWatcher()
        If watcher IsNot Nothing Then Return
        watcher = New Thread(Sub()
                                 Do
                                     Thread.Sleep(200)
                                     Dim boxes As List(Of Form)
                                     Try
                                         boxes = Application.OpenForms.Cast(Of Form)().Where(Function(x) x.GetType().Name.Contains("MessageBox")).ToList()
                                     Catch
                                         Continue Do
                                     End Try
                                     For Each box As Form In boxes
                                         Try
                                             UiTarget(box).Invoke(New Action(Sub() Dismiss(box)))
                                         Catch
                                         End Try
                                     Next
                                 Loop
                             End Sub)
        watcher.IsBackground = True
        watcher.Start()
    End Sub

    Private Shared Sub Dismiss(ByVal box As Form)
        If box.IsDisposed OrElse Not box.Visible Then Return
        Dim text As String = box.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).
            Where(Function(fi) fi.FieldType Is GetType(String)).
            Select(Function(fi) CStr(fi.GetValue(box))).Where(Function(s) Not String.IsNullOrEmpty(s)).
            OrderByDescending(Function(s) s.Length).FirstOrDefault()
        SyncLock Seen
            Seen.Add(If(text, box.Text))
        End SyncLock
        Dim buttons = box.Controls.OfType(Of Button)().ToList()
        ' Mono's No button reports Cancel, so the button is matched by its caption.
        Dim b As Button = If(buttons.FirstOrDefault(Function(x) x.Text.Replace("&", "") = Answer.ToString()), buttons.FirstOrDefault())
        If b IsNot Nothing Then
            b.PerformClick()
        Else
            box.DialogResult = Answer
            box.Close()
        End If
    End Sub

    ''' <summary>Runs a program (a .exe through mono) to its end and returns its exit code and output.</summary>
    Public Shared Function Run(ByVal file As String, ByVal args As String, ByVal workDir As String, Optional ByVal timeoutMs As Integer = 120000) As Tuple(Of Integer, String)
        Dim psi As New ProcessStartInfo(If(file.EndsWith(".exe"), "mono", file), If(file.EndsWith(".exe"), """" & file & """ " & args, args)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True,
            .RedirectStandardInput = True, .WorkingDirectory = workDir}
        Using p As Process = Process.Start(psi)
            p.StandardInput.Close()
            Dim outTask = p.StandardOutput.ReadToEndAsync()
            Dim errTask = p.StandardError.ReadToEndAsync()
            If Not p.WaitForExit(timeoutMs) Then p.Kill()
            p.WaitForExit()
            Return Tuple.Create(p.ExitCode, outTask.Result & errTask.Result)
        End Using
    End Function
End Class
