''' <summary>
''' Shows the running program's status as a Parameter/Value table, passed with a grid set up on the
''' Program_Status tab; the constructor discards its Control argument and uses a fixed two-column
''' spec. Update clears the rows and refills them in ColType order, one row per value, taken from
''' the current process, the Ixlaria.exe file in the application directory, or a clsLogAnalysis of
''' the current log, leaving the value blank when the source is missing. For MaxGap it writes a
''' log-gaps file through AnalyzeLog and shows that path. An exception ends the refill early,
''' keeping rows already added, and logs the failing column.
''' </summary>
Friend Class clsRapidStat_ProgStatus
    Private c_dgv As DataGridView
    Private c_dt As New DataTable

    Public Sub New(ByVal Control As String, ByVal tabc As TabControl)
        Control = "Parameter,S,,20|Value,S,,120"
        c_dt = DataTables.InitDT("Program Status", Control)
        DataTables.InitDGV("Program Status", Control, Tabs.SetupTab(RapidStatTables.Program_Status.ToString), c_dt, "", "Asc")
    End Sub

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

    Public Sub Update()
        Dim s As String = ""
        Dim col As ColType
        Dim p As Process = Process.GetCurrentProcess
        Dim fn As String = My.Application.Info.DirectoryPath & DirSep & "Ixlaria.exe"
        Dim la As New clsLogAnalysis(lg.FileName)
        c_dt.Rows.Clear()

        Try
            For Each col In System.Enum.GetValues(GetType(ColType))
                s = ""
                Select Case col
                    Case ColType.Size_Exe
                        If IO.File.Exists(fn) Then
                            Dim db As Long = FileSystem.FileLen(fn)
                            s = db.ToString
                        End If

                    Case ColType.Version
                        If IO.File.Exists(fn) Then
                            s = System.Diagnostics.FileVersionInfo.GetVersionInfo(fn).FileVersion.ToString
                        End If

                    Case ColType.PID
                        If p IsNot Nothing Then
                            Dim PID As Integer = p.Id
                            s = PID.ToString
                        End If
                    Case ColType.PeakPage
                        If p IsNot Nothing Then
                            s = Format(p.PeakPagedMemorySize64, "#,0.")
                        End If
                    Case ColType.Memory
                        If p IsNot Nothing Then
                            s = Format(p.VirtualMemorySize64, "#,0.")
                            Log("Rapid Stat -- Memory Size " & s & " bytes")
                        End If
                    Case ColType.StartTime
                        If p IsNot Nothing Then
                            Dim t As Date = p.StartTime
                            s = t.ToString
                        End If
                    Case ColType.Errors
                        Dim cnt As Integer = la.Errors
                        s = cnt.ToString
                    Case ColType.Exceptions
                        Dim cnt As Integer = la.Exceptions
                        s = cnt.ToString
                    Case ColType.Log_Time_High
                        Dim dt As Date = la.Last_Time
                        s = dt.ToString
                    Case ColType.Log_Time_Low
                        Dim dt As Date = la.Start_Time
                        s = dt.ToString
                    Case ColType.Log_Last_Line
                        s = la.Last_Line
                    Case ColType.MaxGap
                        s = IO.Path.GetDirectoryName(lg.FileName) & DirSep & "log-gaps" & AppName & ".txt"
                        la.AnalyzeLog(s, True, 5)
                    Case ColType.LogFile
                        s = lg.FileName
                End Select

                c_dt.Rows.Add(col, s)
            Next
        Catch ex As Exception
            Log("clsRapidStat_ProgStatus.Update", ex, " col=" & col.ToString & " s=" & s)
        End Try
    End Sub

    Public Function DT() As DataTable
        Return c_dt
    End Function


End Class
