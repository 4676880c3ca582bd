' Reads a dated event log line by line and records each line whose severity is critical, major,
' minor or warning as one event in the batch's event store. Each line is sliced at fixed columns:
' characters 0–18 give the timestamp, 20–27 a source field, 31–41 the severity and 45 onward the
' message. The batch's ProcessDay decides which days are kept. The file object carries the total,
' processed and ignored line counts.
Option Compare Text

Public Class clsRTPDumpLog
    ' Controls the lines for rtpdump_yyyymmdd_hhmmss.txt
    ' 2015-04-09 11:10:01 communication alarm MACD minor Cleared TCP-ADDR (Doing nothing right now)
    Private c_Batch As clsBatchforLogs

    Public Sub New(ByVal Batch As clsBatchforLogs)
        c_Batch = Batch
    End Sub
    '
    Public Shared Sub SetupMasterData()

        ' nothing right now

    End Sub
    Public Function Process(ByVal file As clsFile_UC) As Integer

        Dim dt As Date
        Dim s As String = ""
        Dim Parts() As String
        Dim Types() As String = {"critical", "major", "minor", "warning"}
        Dim HasType As Boolean
        Dim Type As String

        Try

            If Not IO.File.Exists(file.FullFileName) Then
                Log("Error -- Unable to find file " & file.FullFileName)
                Return 0
            End If

            Parts = GetFileLines(file.FullFileName, True)
            For Each s In Parts
                file.TotalLines += 1
                ' Blank lines, one-character lines and lines that don't start with a year digit,
                ' such as headers, count as ignored. Every line has already been added to
                ' TotalLines.
                If (s.Length < 2) Or (Not s.StartsWith("2")) Then
                    file.IgnoreedLines += 1
                    Continue For
                End If
                '
                If s.Length < 45 Then
                    ' Short lines are only logged, so they count in TotalLines but in neither
                    ' ProcessedLines nor IgnoreedLines.
                    Log("Warning -- File " & file.FileName & " has a line that might be invalid s=" & s)
                    Continue For
                End If
                '
                Try
                    dt = CDate(s.Substring(0, 19))
                Catch ex As Exception
                    Log("Error -- Invalid Date found on line -- " & s)
                End Try

                file.UpdateDate(dt)

                If Not c_Batch.ProcessDay(dt) Then
                    file.IgnoreedLines += 1
                    Continue For
                End If

                '
                HasType = False
                ' A-End  communication alarm MACD minor Cleared TCP-ADDR
                For Each Type In Types
                    ' The trimmed severity field must match one of the four words. A line that
                    ' matches none of them is counted as ignored below.
                    If s.Substring(31, 11).Trim.Equals(Type) Then
                        c_Batch.bt_Events.AddEvent(dt, Type.ToUpper, 1, s.Substring(20, 8).Trim, file.FileType.ToString, RemoveLast(s.Substring(45)), file)
                        HasType = True
                    End If
                Next
                If HasType Then
                    file.ProcessedLines += 1
                Else
                    file.IgnoreedLines += 1
                End If
                '
            Next
            '
        Catch ex As Exception
            Log("clsRT{DumpLog.Proecess", ex, "File=" & file.FullFileName & " s=" & s)
        End Try

        ' A missing file returns 0. Otherwise this returns the running TotalLines, which also
        ' includes lines counted by earlier calls on the same file object.
        Return file.TotalLines

    End Function

End Class
