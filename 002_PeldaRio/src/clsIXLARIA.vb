' Reads program run logs from subdirectories and turns timing lines into event rows in the batch's
' event collector. ProcessIxlariaDir passes each matching file to Process and sums the rows added.
' Process tracks cycles that open with a "Setup for" line and close with a "Complete Batch" line.
' In between, it totals file-processing times and the database update gap, and it adds one row per
' recognised line with the seconds since the previous row.
Option Compare Text
Imports System.Text.RegularExpressions

Public Class clsIXLARIA
    Dim c_Batch As clsBatchforLogs


    Public Sub New(ByVal Batch As clsBatchforLogs)
        c_Batch = Batch
    End Sub
    Public Function ProcessIxlariaDir(ByVal File As clsFile_UC) As Integer
        Dim d() As String, f() As String
        Dim ipa, s As String
        Dim ProcessedCount As Integer
        Dim Count As Integer

        ProcessedCount = 0
        Count = 0
        ' Only subdirectories of File.FileName are searched, at any depth. Files directly inside
        ' it are not read.
        d = IO.Directory.GetDirectories(File.FileName, "*", IO.SearchOption.AllDirectories)
        s = ""
        For Each ipa In d
            Dim h As String
            h = ""
            f = IO.Directory.GetFiles(ipa, "*__*.log")
            Log("Process IXLARIA Logs with " & f.Length & " file and dir=" & ipa)
            If f.Length = 0 Then Continue For

            For Each s In f
                ' Each log gets its own clsFile_UC outside bt_Files. DoEvents lets the interface
                ' respond between files.
                Count = Process(New clsFile_UC(s, c_Batch))
                ProcessedCount += Count
                s = IO.Path.GetFileNameWithoutExtension(s)

                Application.DoEvents()
            Next
        Next
        s = AppPath & AppName & "master.csv"
        Log("Create file: " & s & " with " & c_Batch.bt_Events.GetDT.Rows.Count & " count")
        Return ProcessedCount
    End Function
    Public Sub ProcessComplete()
    End Sub
    Function Process(ByVal File As clsFile_UC) As Integer
        Dim EventDate As Date
        Dim Count As Integer
        Dim f As String
        Dim l_TotalLines As Integer
        Dim LineCount, FileCount, LineNo As Integer
        Dim l, InfoFile As String
        Dim lines() As String
        Dim l_StartDate As Date

        ' The patterns capture, in order: event count and seconds, bytes and seconds, file name
        ' and seconds, and table name and seconds. PFF is case-sensitive and needs a trailing
        ' space.
        Dim DS As New System.Text.RegularExpressions.Regex("^Complete Batch for H8K with (.*) events in (.*) seconds", RegexOptions.IgnoreCase)
        Dim FO As New System.Text.RegularExpressions.Regex("^Processed .* with (.*) bytes in *(.*) seconds", RegexOptions.IgnoreCase)
        Dim PFF As New System.Text.RegularExpressions.Regex("^Processed Symphonia File (.*) in (.*) seconds ")
        Dim DB As New System.Text.RegularExpressions.Regex("^Processing Time for Table=(.*) with .* rows was (.*) seconds", RegexOptions.IgnoreCase)
        Dim m As System.Text.RegularExpressions.Match
        Dim FilesProc, DB_UpdateTime As Single
        Dim c, DiffinSec As Double
        Dim EventType, eventInfo, OutStr As String
        ' Slots 0 to 4 hold cycle totals. Table names from index 5 onward map a table's reported
        ' time to the slot of the same index.
        Dim cDBTables() As String = {"Total Time", "FileCount", "FilesProc", "StartUp", "Finish", "CallAssociations", "CallID", "SIPSig", "EndPoints", _
                                     "Q931Calls", "Q931Sig", "Files", "CSeq", "ResponseTimes", "Interval", "Branch_Data", "Registers", "SIPWarningResponse", "Resource_Computation"}
        ' The VB bound is the upper index, so Percents has one more slot than cDBTables.
        Dim Percents(cDBTables.Length) As Single
        Dim st, ENDST, FO_Time As Date
        Dim P As Integer

        l = ""
        FileCount = 0
        LineNo = 0
        LineCount = 0
        l_TotalLines = 0
        Count = 0
        EventDate = #1/1/1980#


        f = File.FullFileName
        Try
            InfoFile = f.Split("-")(0)

            ' The year of the file's creation time is given to GetIXLARIADate along with the first
            ' 17 characters of each line.
            l_StartDate = IO.File.GetCreationTime(f)

            lines = GetFileLines(f, False)
            ENDST = Now

            st = #1/1/1980#
            Dim FilesProcessed As Integer

            FilesProcessed = 0
            FilesProc = 0
            DB_UpdateTime = 0
            FO_Time = #1/1/1980#
            For Each l In lines
                eventInfo = ""
                EventType = ""
                FileCount += 1

                EventDate = GetIXLARIADate(l.Substring(0, 17), l_StartDate.Year)
                If st = #1/1/1980# Then st = EventDate
                ' Lines on days the batch does not process are counted and skipped.
                If c_Batch.ProcessDay(EventDate) = False Then
                    LineCount += 1
                    LineNo += 1
                    Continue For
                End If
                OutStr = GetSubstr(l, " -- ")

                ' st starts at the first line's date and moves to each "Setup for" line.
                If OutStr.StartsWith("Setup for") Then
                    st = EventDate
                End If

                If OutStr.StartsWith("Comp") Then
                    Dim [cType], PctStr As String, CTime As Single
                    Dim DeltaTime As Double

                    m = DS.Match(OutStr)
                    If m.Success Then
                        [cType] = m.Groups(1).Value
                        CTime = CSng(m.Groups(2).Value)

                        ' The reported seconds are checked against the time since st. A start at
                        ' 10:00:00 and a line at 10:00:12 reporting 10.2 seconds differ by 1.8 and
                        ' are logged.
                        DeltaTime = ((EventDate - st).TotalSeconds)
                        DiffinSec = Math.Abs(CTime - DeltaTime)
                        If DiffinSec > 1.5 Then
                            Log("Diff too high " & st & " diff=" & DiffinSec)
                        End If

                        Percents(0) = CTime
                        Percents(1) = FilesProcessed
                        Percents(2) = FilesProc
                        Percents(3) = DB_UpdateTime
                        Percents(4) = CSng((EventDate - ENDST).TotalSeconds)
                        PctStr = ""
                        For P = 0 To Percents.Length - 1
                            PctStr = PctStr & Math.Round(Percents(P), 2).ToString & ","
                            ' The slots and totals are zeroed so the next cycle starts from
                            ' nothing.
                            Percents(P) = 0
                        Next
                        DB_UpdateTime = 0
                        FilesProcessed = 0
                        FilesProc = 0
                    End If
                ElseIf OutStr.StartsWith("Proc") Then
                    m = FO.Match(OutStr)
                    If m.Success Then
                        FilesProc += CSng(m.Groups(2).Value)
                        FilesProcessed += 1
                        FO_Time = EventDate
                        EventType = "Process_File"
                    End If
                    m = PFF.Match(OutStr)
                    If m.Success Then
                        FilesProc += CSng(m.Groups(2).Value)
                        FilesProcessed += 1
                        FO_Time = EventDate
                        EventType = "Process_File"
                    End If

                    m = DB.Match(OutStr)
                    If m.Success Then
                        EventType = m.Groups(1).Value
                        ' Only the first table line after a reset sets this: the gap since the
                        ' last processed-file line less the table's own time. Lines at 10:00:05
                        ' and 10:00:08 reporting 2 seconds give 1.
                        If DB_UpdateTime = 0 Then DB_UpdateTime = CSng((EventDate - FO_Time).TotalSeconds) - CSng(m.Groups(2).Value)
                        P = Array.IndexOf(cDBTables, EventType)
                        ' P > 0 leaves out "Total Time" at index 0 and names not in the list (-1).
                        If P > 0 Then
                            Percents(P) = CSng(m.Groups(2).Value)
                        Else
                            Log("Invalid DB Update --> " & OutStr)
                        End If
                        EventType = "DB_Update"
                    End If
                Else
                    ' Lines starting with neither "Comp" nor "Proc" add no row.
                    Continue For
                End If

                ' ENDST starts at Now, so the first row of an older log gets a negative gap, which
                ' is set to 0. A gap of 3.5 is written as "Delta=003.50".
                c = (EventDate - ENDST).TotalSeconds
                If (c < 0) Then c = 0
                ENDST = EventDate
                ' eventInfo is always empty here and goes to the Event column, while EventType
                ' goes to UserType.
                c_Batch.bt_Events.AddEvent(EventDate, eventInfo, 1, EventType, "Delta=" & Format(c, "000.00"), OutStr, File)
                Count += 1

            Next
        Catch ex As Exception
            ' An exception ends this file, and the rows added so far are still counted.
            Log("clsSymphonia.process", ex, "Trouble with line " & l & " at " & EventDate & " in file=" & f)
        End Try
        Process = Count
    End Function
End Class
