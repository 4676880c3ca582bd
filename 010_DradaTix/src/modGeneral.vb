Imports System.IO
Imports System.ServiceProcess
Imports System.Text.RegularExpressions

''' <summary>
''' The setup window's log, pauses, service and process control, and version checks.
''' </summary>
Module modGeneral

    ''' <summary>
    ''' Appends a timestamped line to Log\third_party_install.log under the current folder, the
    ''' file getOptions deletes at each start.
    ''' </summary>
    Public Sub logEvent(ByVal input As String)
        Dim logDir As String = Environment.CurrentDirectory & "\Log"
        Dim logEntry As String = Format(Now, "MM-dd HH:mm:ss-ffff") & " -- " & input
        Try
            Directory.CreateDirectory(logDir)
            File.AppendAllText(logDir & "\third_party_install.log", logEntry & vbCrLf)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Busy-waits for interval milliseconds while pumping messages.
    ''' </summary>
    Public Sub wait(ByVal interval As Integer)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do While sw.ElapsedMilliseconds < interval
            Application.DoEvents()
        Loop
        sw.Stop()
    End Sub

    Function stopService(ByVal servicename As String) As Boolean
        Dim s As ServiceController
        Try
            logEvent("Stopping " + servicename + " Services...")

            s = New ServiceController(servicename)
            s.Refresh()

            If (Not (s.Status = ServiceControllerStatus.Stopped) And (Not (s.Status = ServiceControllerStatus.StopPending))) Then
                s.Stop()
                s.WaitForStatus(ServiceControllerStatus.Stopped)
            End If
            s.Refresh()
        Catch ex As System.InvalidOperationException
            logEvent("Info: Service " & servicename & " does not exist.")
            Return False
        Catch ex As Exception
            logEvent("Warning:  Unable to stop service " & servicename)
            Return False
        End Try

        logEvent("Info: " & servicename + " Services... " & CInt(s.Status))
        Return True
    End Function

    ''' <summary>
    ''' Deletes the service through sc.exe, so that a new install can create one of the same name.
    ''' </summary>
    Function removeService(ByVal servicename As String) As Boolean
        Try
            logEvent("Removing " & servicename & " Service...")
            Dim p As Process = Process.Start("sc.exe", "delete """ & servicename & """")
            p.WaitForExit()
            Return p.ExitCode = 0
        Catch ex As Exception
            logEvent("Warning:  Unable to remove service " & servicename)
            Return False
        End Try
    End Function

    Public Sub killProcs(ByVal name As String)
        For Each np As Process In Process.GetProcessesByName(name)
            Try
                logEvent("Stopping " & np.ProcessName & "...")
                np.Kill()
            Catch ex As Exception
                logEvent("ERROR: Unable to stop " & np.ProcessName)
                logEvent(ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' "supported" on Windows Server 2008 R2 and 2012 R2, else "unsupported".
    ''' </summary>
    Public Function getOSVersion() As String
        Dim ci As New Microsoft.VisualBasic.Devices.ComputerInfo
        If ci.OSFullName.Contains("Windows Server 2008 R2") Or ci.OSFullName.Contains("Windows Server 2012 R2") Then
            Return "supported"
        End If
        Return "unsupported"
    End Function

    ''' <summary>
    ''' 1 when the packaged ImDisk (ImDisk\version under the current folder) is newer than the
    ''' installed one, 0 when they are the same, -1 when the installed one is newer.
    ''' </summary>
    Public Function compareCurrentToInstalledVer() As Integer
        Return Math.Sign(Num(getNewImdiskVersion()) - Num(getInstalledImdiskVersion()))
    End Function

    ''' <summary>
    ''' From a line "... Version 1.2.3 - ..." of imdisk --version this returns "1.2.3 ".
    ''' </summary>
    Public Function getInstalledImdiskVersion() As String

        Dim curVersion As String = ""
        Dim imdiskproc As New Process()
        Dim myProcessStartInfo As New ProcessStartInfo()
        Try
            Dim strArray() As String
            myProcessStartInfo.WindowStyle = ProcessWindowStyle.Hidden
            myProcessStartInfo.FileName = "imdisk.exe"
            myProcessStartInfo.Arguments = "--version"
            myProcessStartInfo.UseShellExecute = False
            myProcessStartInfo.RedirectStandardOutput = True

            imdiskproc = Process.Start(myProcessStartInfo)
            Dim output As String = imdiskproc.StandardOutput.ReadToEnd
            imdiskproc.WaitForExit()
            strArray = Split(output, vbCrLf)

            For Each s In strArray
                Dim i As Integer = s.IndexOf("Version")
                If i >= 0 Then
                    curVersion = s
                    Dim j As Integer = curVersion.IndexOf("-")
                    curVersion = curVersion.Substring(i + "Version ".Length, j - (i + "Version ".Length))
                    Exit For
                End If
            Next
        Catch ex As Exception
            logEvent("Exception: while retrieving the version of the installed imdisk")
        End Try
        Return curVersion
    End Function

    ''' <summary>
    ''' The first non-empty line of ImDisk\version, trimmed, or "0" when there is none.
    ''' </summary>
    Public Function getNewImdiskVersion() As String
        Dim versionFile As String = Environment.CurrentDirectory & "\ImDisk\version"
        If File.Exists(versionFile) Then
            For Each l In File.ReadAllLines(versionFile)
                If l.Length > 0 Then
                    Return l.Trim
                End If
            Next
        End If
        Return "0"
    End Function

    ''' <summary>
    ''' Joins every run of digits, so "1.2.3 " gives 123; no digits give 0.
    ''' </summary>
    Private Function Num(ByVal value As String) As Integer
        Dim number As String = "0"
        For Each m As Match In Regex.Matches(value, "\d+")
            number += m.ToString()
        Next
        Return Convert.ToInt32(number)
    End Function

End Module
