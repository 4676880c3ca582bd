' Reads logs made of brace-delimited records and turns each record into one event. A record is
' skipped if it falls outside the processed days, starts with an ignored prefix, has no data or
' repeats an earlier message. Between "{" and "}", lines of the form key => 'value', set the
' record's time, category, process name and data. After the data key, every line up to "}" is
' appended to the data. Repeats are found through c_ht, which is keyed by the normalised message
' and keeps the first event's row index so its count can be raised.
Option Compare Text

Public Class clsHiQLogs
    Private c_ht As New Dictionary(Of String, modData.Dups)
    ''' <summary>
    ''' A message starting with any of these is counted as ignored.
    ''' </summary>
    Private c_ignores() As String =
        {"UscBillingServer: Billing File sent:",
        "DEBUG: FILE TABLE", "DEBUG: FTP",
         "XdmStatistics::print", "NdmStatistics::print",
         "PSR: NTP server status:"}
    ''' <summary>
    ''' A message starting with this prefix is cut to the prefix before the duplicate lookup, so all
    ''' such messages share one count.
    ''' </summary>
    Private c_StartWithDup() As String =
        {"Communication with Resource Manager failed: RM-Error log:"}
    ''' <summary>
    ''' Patterns passed to IgnoresforDUP together with the message before the duplicate lookup.
    ''' </summary>
    Private c_IgnoresForDup() As String = {
        "Digest Authentication failure for DN=% device=*",
        "SIP Message=REGISTER received from non-existing DN/subscriber. DN=% device=*",
        "DN Expired: Endpoint Id=*, DN: %, Host: *",
         "Subscriber DN Expired: Endpoint Id=*, DN: %, Host: *",
         "Summary: The device at % closed its connection to % Technical: *",
         "Summary: The device at % has opened a new incoming connection to % which means the outgoing connection needs*",
         "<cSipTransactionBase::m_tx_list>SIP-LL-REMOVE: LinkList does not contain element *",
         "Process sipsm*  Resource toggleApp is at  *;  It has exceeded the * threshold *",
         "Invalid SUBSCRIBE message for Event*DN=% device=*"
        }

    Private c_IgnoresforDupArray As New List(Of Char())
    Private c_Batch As clsBatchforLogs

    Public Sub New(Batch As clsBatchforLogs)
        c_Batch = Batch
        For Each il In c_IgnoresForDup
            c_IgnoresforDupArray.Add(il.ToCharArray)
        Next
    End Sub

    Public Shared Sub SetupMasterData()
    End Sub

    ''' <summary>
    ''' Returns the number of lines counted when the scan ended; an exception stops the rest of the
    ''' file and is logged with the current line and date.
    ''' </summary>
    Public Function Process(ByVal File As clsFile_UC) As Integer

        Dim si As String = ""        ' Current Input line being processed
        Dim dt As New Date(624511296000000000) ' Last Date Processed
        Dim sypn As String                 ' Syslog_process_name
        Dim sd As String           ' string data
        Dim ud As Boolean   ' true if we are parsing userdata
        Dim err As String
        Dim [event] As String

        Try
            Dim fdl() As String
            fdl = GetFileLines(File.FullFileName, True)
            sypn = ""
            sd = ""
            ud = False
            [event] = ""

            For Each si In fdl

                File.TotalLines += 1

                ' A new record resets the date, data, data mode and category, while the process
                ' name carries over from the previous record.
                If si.Equals("{") Then
                    dt = New Date(624511296000000000)
                    sd = ""
                    ud = False
                    [event] = ""
                    Continue For
                End If

                ' The record is closed here, before the data-mode check, so a "}" line ends
                ' appending.
                If si.StartsWith("}") Then
                    'process the data
                    If Not c_Batch.ProcessDay(dt) Then
                        File.IgnoreedLines += 1
                        Continue For
                    End If

                    File.UpdateDate(dt)

                    If Ignore(sd) Then
                        File.IgnoreedLines += 1
                        Continue For
                    End If

                    'check for empty data
                    If sd.Equals("") Then
                        Log("Error -- No Data for " & dt & " in file=" & File.FullFileName)
                        Continue For
                    End If

                    If DuplicateData(sd) Then
                        File.DuplicateLines += 1
                        Continue For
                    End If
                    c_Batch.bt_Events.AddEvent(dt, [event], 1, File.FileType.ToString, sypn, sd, File)
                    File.ProcessedLines += 1
                    Continue For
                End If

                ' In data mode each line is joined to the data with a space, and a line holding
                ' only "'," adds nothing.
                If ud Then
                    If si.Equals("',") Then
                        si = ""
                    End If
                    sd = (sd & " " & si).Trim
                    Continue For
                End If

                Dim ParseLine() As String
                ParseLine = Split(si, ">", 2)
                ' An over-long line is logged and skipped and adds only to TotalLines.
                If si.Length > 1200 Then
                    Log("Error -- line is very long " & si.Length & " s=" & TruncateStr(si, 128, "..."))
                    Continue For
                End If
                If ParseLine.Length <> 2 Then
                    Log("Error -- Invalid Parameter Line Found in Log -> " & si)
                    Continue For
                End If
                ' For "log_category => 'abc',", the split on ">" gives "log_category =" and "
                ' 'abc',". Dropping the last two characters of the first part and the first and
                ' last of the second leaves "log_category" and "'abc'", and the quotes are then
                ' removed.
                ParseLine(0) = ParseLine(0).Substring(0, ParseLine(0).Length - 2)
                ParseLine(1) = ParseLine(1).Substring(1, ParseLine(1).Length - 2)
                If ParseLine(1).StartsWith("'") Then
                    ParseLine(1) = ParseLine(1).Replace("'", "").Trim
                End If

                ''See if we have time:
                If ParseLine(0).Equals("time") Then
                    ''remove all the blank strings from the line
                    Dim s2() As String
                    ' Five tokens are expected, and the date text is built from the second, third,
                    ' fifth and fourth, so the fifth comes before the fourth when CDate parses it.
                    s2 = RemoveSpaces(ParseLine(1)).Split(" "c)
                    If s2.Length = 5 Then
                        dt = CDate(s2(1) & " " & s2(2) & " " & s2(4) & " " & s2(3))
                    Else
                        Log("Error -- unable to convert " & ParseLine(1) & " to a date")
                    End If
                End If

                ''If this line has time_usecs,
                If ParseLine(0).Equals("time_usecs") Then
                    ' The value is in microseconds, so 2500 adds 2.5 milliseconds to the record's
                    ' date.
                    dt = dt.AddMilliseconds(CInt(ParseLine(1)) / 1000)
                End If

                If ParseLine(0).Equals("log_category") Then
                    [event] = ParseLine(1)
                End If

                If ParseLine(0).Equals("data") Then
                    sd = ParseLine(1).Trim
                    ud = True
                End If

                If ParseLine(0).Equals("process_name") Then
                    sypn = ParseLine(1)
                End If
            Next
        Catch ex As Exception
            err = "Trouble with line " & si & " at " & dt & " in file=" & File.FullFileName
            Log("clsHiQLogs.process", ex, err)
        End Try

        Process = File.TotalLines
    End Function
    Private Function Ignore(s As String) As Boolean
        For Each iv In c_ignores
            If s.StartsWith(iv) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Normalises the message, then looks it up. The first sighting stores a Dups entry with count
    ''' 0 and the row index from GetIdx, taken before Process adds the event, and returns False.
    ''' Each later sighting raises the count (1, 2, ...), passes it with that row index to
    ''' UpdateCount and returns True. Data is ByRef, so the normalised text is what Process stores
    ''' as the event's information.
    ''' </summary>
    Private Function DuplicateData(ByRef Data As String) As Boolean
        For Each idata In c_StartWithDup
            If Data.StartsWith(idata) Then
                Data = idata
                Exit For
            End If
        Next
        IgnoresforDUP(Data, c_IgnoresForDup)

        Dim de As Dups = Nothing
        If c_ht.TryGetValue(Data, de) Then
            de.Count += 1
            c_Batch.bt_Events.UpdateCount(de.RowIdx, de.Count)
            c_ht.Item(Data) = de
            Return True
        End If

        de.Count = 0
        de.RowIdx = c_Batch.bt_Events.GetIdx
        c_ht.Add(Data, de)

        Return False
    End Function
End Class
