' Builds a launcher window that finds the configuration and install folders, lists the schemas set
' up for an RG listener, and starts or stops the matching RTT8700 process. On load,
' InitializeVariables fills the shared path fields in modData from the registry and the file
' system. updateRGBox must run after it, because it reads schemaFile and configDir from those
' fields. The start button checks the binary, lets handleProcess clear running copies, prepares
' the listener's folder and calls startProcess. The stop button kills by the same process name
' without asking.
Imports System.IO

Public Class FormMain

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        InitializeVariables()
        updateRGBox()

    End Sub

    ''' <summary>
    ''' Resolves paths from the registry, reading the Wow6432Node branch on 64-bit Windows; each
    ''' read sits in its own Try so one failing read does not stop the others.
    ''' </summary>
    Private Sub InitializeVariables()

        Dim installDrive As String = ""
        Dim configBase As String = ""

        ' PROCESSOR_ARCHITECTURE reports AMD64 only for a 64-bit process; only then is isAMD64 set
        ' and the x86 program files folder used.
        Dim operatingSystem As String = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE")

        If operatingSystem = "AMD64" Then
            progFilesDir = Environment.GetEnvironmentVariable("programfiles(x86)")
            isAMD64 = True

        End If

        If isAMD64 = True Then

            Try
                installDrive = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "InstallDrive", Nothing)
            Catch
            End Try

            Try
                configBase = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "ConfigPath", Nothing)
            Catch
            End Try

            Try
                FENNOTIXInstallDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "InstallPath", Nothing)
            Catch
            End Try

            Try
                RGInstallDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\RTT8700", "InstallDir", Nothing)
            Catch
            End Try

        Else

            Try
                installDrive = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallDrive", Nothing)
            Catch
            End Try

            Try
                configBase = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "ConfigPath", Nothing)
            Catch
            End Try

            Try
                FENNOTIXInstallDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallPath", Nothing)
            Catch
            End Try

            Try
                RGInstallDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\RTT8700", "InstallDir", Nothing)
            Catch
            End Try

        End If

        ' An empty or absent ConfigPath compares equal to Nothing, so configBaseDir keeps its
        ' modData default of systemDrive\LANTEBEX.
        If Not configBase = Nothing Then configBaseDir = configBase

        ' A schema file under the system drive wins over the registry. Otherwise InstallDrive
        ' replaces systemDrive and configDir is built from configBaseDir; for example, ConfigPath
        ' D:\Cfg gives D:\Cfg\Config\schemas.conf.
        If File.Exists(systemDrive & "\LANTEBEX\Config\Schemas.conf") Then
            configBaseDir = systemDrive & "\LANTEBEX"
            configDir = configBaseDir & "\Config"
            schemaFile = configDir & "\schemas.conf"
        Else
            systemDrive = installDrive
            configDir = configBaseDir & "\Config"
            schemaFile = configDir & "\schemas.conf"
        End If

        ' If InstallPath is absent or not a folder, the FENNOTIX folder on systemDrive is used,
        ' which by now may be the registry drive set in the Else branch above.
        If Not Directory.Exists(FENNOTIXInstallDir) Then
            FENNOTIXInstallDir = systemDrive & "\FENNOTIX"
        End If

    End Sub

    ''' <summary>
    ''' Fills the listener box from schemas.conf. Each line is split on the bar and the first field
    ''' names a folder under configDir. The name is listed in upper case only if that folder's
    ''' config.ini has lines starting with txtCaptureDirectory= and RG=, compared without regard to
    ''' case.
    ''' </summary>
    Private Sub updateRGBox()

        Dim listenersList As List(Of String) = New List(Of String)
        ' The empty entry gives the box a blank first choice; it stays first after Sort because an
        ' empty string sorts before any other.
        listenersList.Add("")

        If File.Exists(schemaFile) Then

            Dim singleLine() As String = Nothing

            Try
                singleLine = File.ReadAllLines(schemaFile)
            Catch ex As Exception
                ' An unreadable schema file is treated as empty, leaving only the blank entry and
                ' possibly the standalone one.
                singleLine = New String() {}
            End Try

            For Each schema As String In singleLine

                Dim data() As String = Split(schema, "|")
                ' Lines without a bar, such as blank lines, are skipped; a line like alpha|x
                ' checks configDir\alpha\config.ini and lists ALPHA.
                If data.Length <= 1 Then Continue For
                Dim SchemaName As String = data(0).Trim
                Dim configFilename As String = configDir & "\" & SchemaName & "\config.ini"
                Dim fileLines() As String = Nothing
                Dim recordExists As Boolean = False
                Dim pathExists As Boolean = False

                If Not File.Exists(configFilename) Then Continue For

                Try
                    fileLines = File.ReadAllLines(configFilename)
                    For Each line As String In fileLines
                        If line.ToLower.StartsWith("txtCaptureDirectory=".ToLower) Then pathExists = True
                        If line.ToUpper.StartsWith("RG=".ToUpper) Then recordExists = True
                    Next

                Catch
                End Try

                If pathExists And recordExists Then
                    listenersList.Add(SchemaName.ToUpper)
                End If
            Next

        End If

        listenersList.Sort()

        ' The standalone entry is added after sorting so it stays last, and only when the RTT8700
        ' InstallDir registry value was found.
        If Not RGInstallDir = Nothing Then
            listenersList.Add("Default -- Standalone Mode")
        End If

        Me.cbRGListener.DataSource = listenersList

    End Sub

    ''' <summary>
    ''' Returns True when no process of that name is running, or when the user agreed and every one
    ''' was killed. Returns False if the user declines or a kill fails, stopping at the first
    ''' failure. btnStartRG_Click launches only on True.
    ''' </summary>
    Private Function handleProcess(ByVal processAlias As String) As Boolean

        Dim processKilled As Boolean = False
        Dim procs() As Process = System.Diagnostics.Process.GetProcessesByName(processAlias)

        If procs.Length > 0 Then

            Dim result = MessageBox.Show("Stop existing process(es) and start a new one?", "RG Listener Process(es) Found", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

            If result = DialogResult.Yes Then

                For Each proc In procs
                    Try
                        proc.Kill()
                        processKilled = True
                    Catch
                        MsgBox("Unable to stop process: " & proc.ProcessName)
                        Return False
                    End Try
                Next

            Else
                Return False
            End If

        Else
            processKilled = True
        End If

        Return processKilled

    End Function

    ''' <summary>
    ''' Starts the binary with its own folder as the working directory, so relative paths in it
    ''' resolve there. Returns False for a missing file or a failed start, though the caller ignores
    ''' the result.
    ''' </summary>
    Private Function startProcess(ByVal binPath As String, ByVal args As String) As Boolean

        If File.Exists(binPath) Then

            Try
                Dim prInfo = New ProcessStartInfo()
                prInfo.FileName = binPath
                prInfo.Arguments = args
                prInfo.WindowStyle = ProcessWindowStyle.Normal
                prInfo.WorkingDirectory = IO.Path.GetDirectoryName(IO.Path.GetFullPath(binPath))
                Process.Start(prInfo)
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If

    End Function

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub btnStartRG_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartRG.Click

        Dim direct2Mode As Boolean
        Dim selectedListener As String = Me.cbRGListener.SelectedItem.Trim
        ' RGInstallDir is joined with no separator, so the registry value is expected to end in
        ' one; for example, C:\RG\ and ALPHA give C:\RG\RTT8700-ALPHA.exe with
        ' -path=<configDir>\ALPHA.
        Dim progName As String = RGInstallDir & "RTT8700-" & selectedListener & ".exe"
        Dim progArgs As String = "-path=" & configDir & "\" & selectedListener
        ' Mono splits the arguments like a shell, which drops the backslashes, so there the path is
        ' quoted. Windows hands the line over as written, and the listener reads it raw.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then progArgs = """" & progArgs & """"

        direct2Mode = False
        ' The standalone entry runs the plain RTT8700.exe with no arguments and skips the file
        ' preparation below.
        If selectedListener.ToUpper.StartsWith("DEFAULT --") Then
            direct2Mode = True
            progName = RGInstallDir & "RTT8700.exe"
            progArgs = ""

        End If

        ' When the binary is not there, including the RTT8700-.exe path that the blank entry
        ' yields, the click ends with no message.
        If Not File.Exists(progName) Then
            Return
        End If

        ' The process name is the file name without .exe, for example RTT8700-ALPHA, which is the
        ' form GetProcessesByName matches.
        If handleProcess(Path.GetFileNameWithoutExtension(progName)) Then

            If Not direct2Mode Then

                ' Before a listener starts, Options.csv and 8700Parms.csv in its folder are copied
                ' to .old and then deleted. Errors are ignored, and a failure on the first file of
                ' either pair skips the second.
                Try
                    File.Copy(configDir & "\" & selectedListener & "\Options.csv", configDir & "\" & selectedListener & "\Options.csv.old")
                    File.Copy(configDir & "\" & selectedListener & "\8700Parms.csv", configDir & "\" & selectedListener & "\8700Parms.csv.old")
                Catch
                End Try

                Try
                    Kill(configDir & "\" & selectedListener & "\Options.csv")
                    Kill(configDir & "\" & selectedListener & "\8700Parms.csv")
                Catch
                End Try

            End If

            Try
                startProcess(progName, progArgs)
            Catch
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Kills every process named for the selected entry without asking, reporting each failure and
    ''' going on to the rest, unlike handleProcess, which stops at the first.
    ''' </summary>
    Private Sub btnStopRG_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStopRG.Click

        Dim selectedListener As String = Me.cbRGListener.SelectedItem.Trim
        Dim progName As String = "RTT8700-" & selectedListener
        ' The standalone entry runs as RTT8700.exe, as in btnStartRG_Click.
        If selectedListener.ToUpper.StartsWith("DEFAULT --") Then progName = "RTT8700"
        Dim procs() As Process = System.Diagnostics.Process.GetProcessesByName(progName)

        If procs.Length > 0 Then
            For Each proc In procs
                Try
                    proc.Kill()
                Catch
                    MsgBox("Unable to stop process: " & proc.ProcessName)
                End Try
            Next
        End If

    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        updateRGBox()
    End Sub
End Class
