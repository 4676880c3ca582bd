Option Compare Text

Imports System.IO
Imports System.Threading

''' <summary>
''' The service's settings, its log calls, and the small helpers that its classes and the shared
''' database classes (002's modDataBase, clsDataBaseSQLITE, clsDataBaseMySQL) call.
''' </summary>
Public Module modGeneral

    Public RAMDriveID As String = ""

    ''' <summary>
    ''' Codes that a status update may return besides row counts and the database errors (-1 to
    ''' -4); the status file then stays in the queue.
    ''' </summary>
    Public Enum DBReturnCode
        NotFound = -5
        NA = -6
    End Enum

    ''' <summary>
    ''' Reads the install settings: registry FENNOTIX\Settings ConfigPath (the config base, holding
    ''' Config\schemas.conf and the queue) and InstallDrive, then Config\FENNOTIX.ini; and the
    ''' devices the agent handles. Runs before the log exists.
    ''' </summary>
    Public Sub GetGlobalOptions()
        Dim Key As String = "HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings"
        ' A 64-bit process reads the 32-bit view, where the installer writes the settings.
        If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64" Then
            isAMD64 = True
            Key = "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings"
        End If
        Dim ConfigPath As Object = My.Computer.Registry.GetValue(Key, "ConfigPath", Nothing)
        Dim InstallDrive As Object = My.Computer.Registry.GetValue(Key, "InstallDrive", Nothing)
        If ConfigPath IsNot Nothing Then configBaseDir = ConfigPath.ToString
        If InstallDrive IsNot Nothing Then
            systemDrive = InstallDrive.ToString
            progFilesDir = systemDrive & DirSep & "Program Files"
        End If
        configDir = configBaseDir & DirSep & "Config"
        RapidstatDir = configBaseDir & DirSep & "Rapidstat"

        Dim Ini As String = configDir & DirSep & "FENNOTIX.ini"
        If File.Exists(Ini) Then
            For Each line As String In File.ReadAllLines(Ini)
                Dim v() As String = Split(line, "=")
                If v.Length = 2 AndAlso v(0).Trim = "DATSourceLocation" Then DATSourceLocation = v(1).Trim
            Next
        End If
        ' Every device type; WebC is only a name that the shared database code folds into OSUC.
        DeviceList = (From D As DevType In [Enum].GetValues(GetType(DevType)) Where D <> DevType.WebC).ToArray
    End Sub

    ''' <summary>
    ''' Lines from before the log and the site list exist are dropped: the start reads the settings
    ''' before the log is made, and the log locks on Sites.
    ''' </summary>
    Public Sub Log(ByVal s As String)
        If lg Is Nothing OrElse Sites Is Nothing Then Return
        lg.log(s)
    End Sub

    Public Sub Log(ByVal Routine As String, ByVal e As Exception, Optional ByVal Details As String = "")
        Log("")
        Log("-------------------- Exception ----------------")
        Log("  Routine=" & Routine)
        Log("  Error=" & e.Message)
        If Details <> "" Then Log("  Details=" & Details)
        Dim s As String
        Dim de As DictionaryEntry
        For Each s In Split(e.StackTrace, ControlChars.NewLine, , CompareMethod.Text)
            Log(s)
        Next
        For Each de In e.Data
            Log(String.Format("  The key is '{0}' and the value is: {1}", de.Key, de.Value))
        Next
        Log("---------------- Exception Data End -------------")
        Log("")
    End Sub

    ''' <summary>
    ''' The local form of a path. Mapping a share (\\server\share\...) to its folder needs Windows'
    ''' share API, so every path is used as it is given.
    ''' </summary>
    Public Function GetLocalDrive(ByVal Path As String) As String
        Return Path
    End Function

    ''' <summary>
    ''' Deletes a file if it is there; a file that can't be deleted is left.
    ''' </summary>
    Public Sub KillFileNoTest(ByVal FileName As String)
        Try
            File.Delete(FileName)
        Catch ex As Exception
            Log("Warning -- Unable to delete " & FileName)
        End Try
    End Sub

    ''' <summary>
    ''' True when the file was deleted or was never there. A service can't ask the user to retry.
    ''' </summary>
    Public Function KillFile(ByRef FileName As String) As Boolean
        Try
            If File.Exists(FileName) Then Kill(FileName)
            Return True
        Catch ex As Exception
            Log("Warning -- Unable to delete " & FileName)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A service has no window to keep painting, so it only sleeps.
    ''' </summary>
    Public Sub Delay(ByVal Sec As Double)
        Thread.Sleep(CInt(Sec * 1000))
    End Sub

    Public Function TruncateStr(ByVal s As String, ByVal len As Integer, ByVal Append As String) As String
        If s.Length < len Then Return s
        Return Mid(s, 1, len - Append.Length - 2) & " " & Append
    End Function

    Public Function DTtoList(ByVal dt As DataTable, ByVal Column As Integer) As List(Of String)
        Dim ret As New List(Of String)
        ' A single-row table also gives an empty list.
        If dt.Rows.Count <= 1 Then Return ret
        Dim s As String
        s = dt.Columns(0).ColumnName
        dt.DefaultView.Sort = s & " Asc"
        Dim cell As String
        For i As Integer = 0 To dt.Rows.Count - 1
            cell = dt.DefaultView.Item(i).Item(Column).ToString
            ret.Add(cell)
        Next
        Return ret
    End Function

    Public Function GetSubstr(ByVal s As String, ByVal StartStr As String, ByVal EndStr As String) As String
        Dim SPos As Integer = InStr(s, StartStr, CompareMethod.Text)
        If SPos = 0 Then
            Return ""
        End If
        SPos = SPos + StartStr.Length
        If EndStr = "" Then
            Return Mid(s, SPos)
        End If
        Dim EPos As Integer = InStr(SPos, s, EndStr)
        If EPos = 0 Then
            Return ""
        End If
        Return Mid(s, SPos, EPos - SPos)
    End Function

    Public Function RemoveLast(ByVal s As String) As String
        If s.Length < 1 Then Return ""
        Return s.Substring(0, s.Length - 1)
    End Function

    Public Function InitArray(ByVal ParamArray Values() As String) As String()
        Dim ar As New List(Of String)
        For Each s As String In Values
            ar.Add(s)
        Next
        Return ar.ToArray
    End Function

    Public Function GetUsedMemory() As Long
        Static ProcessInfo As Diagnostics.Process
        If ProcessInfo Is Nothing Then
            ProcessInfo = Diagnostics.Process.GetCurrentProcess
        End If
        If ProcessInfo Is Nothing Then
            Return -1
        Else
            ' Virtual size of the process, not its working set.
            Return ProcessInfo.VirtualMemorySize64
        End If
    End Function
End Module

''' <summary>
''' The service has no main form: where the shared database code closes it to end the program
''' (a database that stays locked), the service process ends, and its host reports it stopped.
''' </summary>
Friend Module frmMain
    Sub Close()
        Environment.Exit(1)
    End Sub
End Module

''' <summary>
''' Progress of the shared database code's long updates. A service has no status bar, so it goes
''' to the log.
''' </summary>
Public Class clsStatusDisplay
    Public Sub Intermediate(ByVal s As String)
        Log(s)
    End Sub

    Public Sub Finished(ByVal s As String)
        Log(s)
    End Sub
End Class
