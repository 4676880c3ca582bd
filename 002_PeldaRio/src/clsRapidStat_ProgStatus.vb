' Shows the running program's status as Parameter/Value rows: executable size and version, process
' id, memory figures, start time, and figures taken from the current log file. Each Update clears
' the table and adds one row per ColType member in declaration order, so the enum order is the row
' order. DT returns the same table that was passed to InitDGV at construction.
Option Compare Text

Class clsRapidStat_ProgStatus
    Friend Enum ColType
        Version
        Size_Exe
        PID
        Memory
        PeakPage
        StartTime

        LogFile
        Log_Time_Low
        Log_Time_High
        Log_Last_Line
        Exceptions
        Errors
        MaxGap

    End Enum

    Private c_dgv As DataGridView
    Private c_dt As New DataTable

    Public Sub New(ByVal Control As String, ByVal tabc As TabControl)
        '                                   col 3 = width
        Control = "Parameter,S,,20|Value,S,,120"
        c_dt = DataTables.InitDT("Program Status", Control)
        DataTables.InitDGV("Program Status", Control, Tabs.SetupTab(RapidStatTables.Program_Status.ToString), c_dt, dbTable.RapidStat_ProgramStatus, "", "Asc")
    End Sub
    '
    Public Sub Update()
        Dim Type As ColType
        Dim s As String = ""
        '
        Dim Process As Process = Process.GetCurrentProcess()
        ' Size and Version read PeldaRio.exe in the application folder; if it is absent, those
        ' rows stay empty.
        Dim ApplicationFullPath As String = My.Application.Info.DirectoryPath & DirSep & "PeldaRio.exe"

        ' The log analysis object is built once per Update, and every log-based row reads from it.
        Dim LogParse As New clsLogAnalysis(lg.FileName)

        c_dt.Rows.Clear()
        '
        Try
            '
            For Each Type In [Enum].GetValues(GetType(ColType))
                ' Resetting s gives a row whose source is missing, such as an absent executable,
                ' an empty value instead of the previous row's value.
                s = ""
                Select Case Type
                    Case ColType.Size_Exe
                        If IO.File.Exists(ApplicationFullPath) Then
                            s = FileLen(ApplicationFullPath).ToString
                        End If

                    Case ColType.Version
                        If IO.File.Exists(ApplicationFullPath) Then
                            s = System.Diagnostics.FileVersionInfo.GetVersionInfo(ApplicationFullPath).FileVersion.ToString
                        End If

                    Case ColType.PID
                        If (Process IsNot Nothing) Then s = Process.Id.ToString

                    Case ColType.PeakPage
                        ' The "#,0." format groups digits and drops fractions, so 1234567 shows as
                        ' 1,234,567 where the comma is the group separator.
                        If (Process IsNot Nothing) Then s = Format(Process.PeakPagedMemorySize64, "#,0.")

                    Case ColType.Memory
                        If (Process IsNot Nothing) Then
                            s = Format(Process.VirtualMemorySize64, "#,0.")
                            Log("Rapid Stat -- Memory Size " & s & " bytes")
                        End If

                    Case ColType.StartTime
                        If (Process IsNot Nothing) Then s = Process.StartTime.ToString

                    Case ColType.Errors
                        s = LogParse.Errors.ToString

                    Case ColType.Exceptions
                        s = LogParse.Exceptions.ToString

                    Case ColType.Log_Time_High
                        s = LogParse.Last_Time.ToString

                    Case ColType.Log_Time_Low
                        s = LogParse.Start_Time.ToString

                    Case ColType.Log_Last_Line
                        s = LogParse.Last_Line

                    Case ColType.MaxGap
                        ' This row shows the path of the gap report file, which sits in the log
                        ' file's folder and is named from AppName. The same path is handed to
                        ' AnalyzeLog.
                        s = IO.Path.GetDirectoryName(lg.FileName) & DirSep & "log-gaps" & AppName & ".txt"
                        LogParse.AnalyzeLog(s, True, 5.0)

                    Case ColType.LogFile
                        s = lg.FileName
                End Select
                c_dt.Rows.Add(Type, s)
            Next
        Catch ex As Exception
            ' An exception ends the loop. Rows added before it stay and the later ones are
            ' missing, and Type names the row that failed.
            Log("clsRapidStat_ProgStatus.Update", ex, " col=" & Type.ToString & " s=" & s)
        End Try

    End Sub

    Public Function DT() As DataTable
        Return c_dt
    End Function
End Class
