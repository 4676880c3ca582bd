' Parses line-oriented log files whose lines open with a date. Process pulls the file in byte
' chunks, finds the date width once with GetDateLength, splits each chunk on LF and classifies
' every line. It sends CSTA XML lines to CSTA.AddXML, reassembles SIP messages for c_batch.bt_SIP,
' and records alarms, exceptions and other matches through c_batch.bt_Events. HandleDBTrans
' follows openjpa sessions by id and hands their queries with durations to c_batch.bt_SQLs.
' clsDBSQLAnalyse aggregates query text into counts and total durations for export. Option Compare
' Text makes = and <> string tests case-insensitive, but .NET methods such as Equals, Contains and
' StartsWith stay case-sensitive.
Option Compare Text

Public Class clsSymphonia
    Public Class clsDBSQLAnalyse
        ''' <summary>
        ''' Holds statistics for one distinct query text; Start and File come from its first
        ''' occurrence only.
        ''' </summary>
        Public Class SQL_Data
            Friend Start As Date
            Friend Count As Integer
            Friend TotalDuration As Double
            Friend File As clsFile_UC
        End Class
        Private c_SQL_Hash As New Generic.Dictionary(Of String, SQL_Data)

        ''' <summary>
        ''' Queries are keyed by exact text, because the Dictionary's default comparer ignores
        ''' Option Compare Text. The first call records the date and file, and later calls only add
        ''' to Count and TotalDuration.
        ''' </summary>
        Public Sub Add(ByVal D As Date, ByVal s As String, ByVal Duration As Double, ByVal File As clsFile_UC)
            Dim sq As SQL_Data = Nothing
            If c_SQL_Hash.TryGetValue(s, sq) Then
                sq.Count += 1
                sq.TotalDuration += Duration
                c_SQL_Hash(s) = sq
            Else
                sq = New SQL_Data
                sq.Start = D
                sq.Count = 1
                sq.File = File
                sq.TotalDuration = Duration
                c_SQL_Hash.Add(s, sq)
            End If
        End Sub
        ''' <summary>
        ''' Emits one event per distinct query. The total duration is padded by the format, so 3.5
        ''' becomes "00003.50".
        ''' </summary>
        Public Sub UpdateEvents(ByVal Events As clsEvents)
            For Each s As String In c_SQL_Hash.Keys
                Dim sq As SQL_Data = c_SQL_Hash(s)
                Events.AddEvent(sq.Start, "SQL", sq.Count, "SQL", "Dur=" & Format(sq.TotalDuration, "00000.00"), s, sq.File)
            Next
        End Sub
        Public Sub Dump(ByVal FileName As String)
            Dim sb As New System.Text.StringBuilder
            sb.AppendLine("Count,Total Duration,SQL Query")
            For Each s As String In c_SQL_Hash.Keys
                Dim sq As SQL_Data = c_SQL_Hash(s)
                ' Commas inside the query become semicolons, so every row keeps exactly three CSV
                ' columns.
                sb.AppendLine(sq.Count & "," & sq.TotalDuration & "," & s.Replace(",", ";"))
            Next
            KillFileNoTest(FileName)
            IO.File.WriteAllText(FileName, sb.ToString)
        End Sub
    End Class

#Region "DBTransactions"
    ''' <summary>
    ''' Represents one open openjpa session. Signature collects one-letter step codes in arrival
    ''' order, and SQL collects its queries until the session closes.
    ''' </summary>
    Public Class DBTransaction
        Friend Start As Date
        Friend SQL As New List(Of String)
        Friend Count As Integer
        Friend Duration As Single
        Friend StartedwithFound As Boolean
        Friend Signature As String
    End Class
    Private c_db_trans As New Generic.Dictionary(Of String, DBTransaction)
    Private Shared c_DBTrans As String = "Idx,A|EventDate,D|Signature,S,64|SQL,S,256|Duration,F|TransCount,I"
    Private c_DBTrans_dt As DataTable
#End Region

    Public Sub New(ByVal Batch As clsBatchforLogs)
        c_batch = Batch
    End Sub
    Public Shared Sub SetupMasterData()
        ' Registers the table that Process later initialises through DataTables.InitDT with the
        ' same dbTable id.
        DataTables.Add(TN(dbTable.DBTransactions), c_DBTrans, "Idx", "EventDate", Agging.Normal, False)
    End Sub
    Private c_batch As clsBatchforLogs
    Private c_StartWithDup As String()
    Private c_ht As New Generic.Dictionary(Of String, Dups)
    ''' <summary>
    ''' The two SIP fields below persist across every file this instance processes. The pattern
    ''' starts as the first prefix and is latched by the first SIP logger line that names either
    ''' prefix.
    ''' </summary>
    Private c_hasSeenSipParserPattern As Boolean = False
    Private c_sipParserPatter As String = "com.cycos"
    ''' <summary>
    ''' Works chunk by chunk while MoreMsg stays true, and each chunk gets a fresh status display
    ''' sized to its byte length. Every return path yields 0. Line-level failures are logged and
    ''' skipped, and anything else ends the file.
    ''' </summary>
    Public Function Process(ByVal File As clsFile_UC, ByVal CSTA As clsCSTA_UC, ByVal StatusStr As String) As Integer
        Dim FileLength As Long
        Dim d As Date = #1/1/1980#
        Dim lineLen As Integer
        Dim MoreMsg As Boolean = True
        Dim ms As Integer
        Dim start As Integer = 0
        lineLen = -1
        Dim FirstDone As Boolean = True
        ' LastIP and LastDirection live outside the chunk loop, so a SIP direction header and the
        ' body line that follows it are paired even across a chunk boundary.
        Dim LastIP As String = ""
        Dim LastDirection As MessageDirection = MessageDirection.Unknown
        c_DBTrans_dt = DataTables.InitDT(dbTable.DBTransactions)
        Dim datelen As Integer = -1
        Dim last As Date
        Dim s As clsStatusDisplay = Nothing
        Try
            s = Nothing
            Last = #1/1/1980#
            While (MoreMsg)
                start = 0
                lineLen = -1
                Dim bl() As Byte = File.GetFileBytes(0, FileLength, MoreMsg)
                If bl.Length = 0 Then Return 0
                s = New clsStatusDisplay(bl.Length)
                Dim PIN As String = ""
                Dim FirstSIP As Boolean = False
                Dim LastSipDate As String = ""

                ' The date width is measured on the first line of the first chunk only and is
                ' reused for every later line and chunk.
                If datelen = -1 Then datelen = GetDateLength(bl, start)
                If datelen < 0 Then
                    Log("Error -- Could not find Proper date field in file=" & File.FullFileName)
                    Return 0
                End If
                While True
                    If BatchStop Then Exit While
                    ' The start of lineLen at -1 makes the first line begin at 0. A 120-byte line
                    ' whose LF sits at offset 120 gives lineLen 120, and the next line starts at
                    ' 121.
                    start += lineLen + 1
                    If start >= bl.Length Then
                        ' Records how far into the chunk parsing got; a trailing line with no LF
                        ' is not consumed here.
                        File.LargeFileStart += start
                        Exit While
                    End If
                    ms = Array.IndexOf(bl, CByte(10), start)
                    If ms < 0 Then
                        File.LargeFileStart += start
                        Exit While
                    End If
                    lineLen = ms - start
                    Dim l As String
                    Try
                        Dim Done As Boolean = False
                        If StatusStr <> "" Then
                            ' Updates progress every 5000 lines, passing the byte offset to match
                            ' the byte-length total given to the display.
                            If ((File.TotalLines Mod 5000) = 0) Then
                                s.Intermediate(start, StatusStr)
                            End If
                        End If
                        File.TotalLines += 1
                        ' Lines shorter than 40 bytes are counted as ignored without being parsed.
                        If lineLen < 40 Then
                            ' Can't be as short as 39
                            File.IgnoreedLines += 1
                            Continue While
                        End If
                        ' The date is read from the first datelen bytes. The sentinel value of 1
                        ' January 1980 marks a line whose date could not be read.
                        d = GetSymphoniaLogDate(BytetoStr(bl, start, datelen), File.FileDate)
                        If d = #1/1/1980# Then
                            ' Not a valid date line 64% have short date so do not even bother
                            File.IgnoreedLines += 1
                            Continue While
                        End If

                        Last = d
                        ' The start date comes from the first dated line, even when ProcessDay
                        ' then filters that line out.
                        If FirstDone Then
                            File.StartDate = d
                            FirstDone = False
                        End If
                        If Not c_batch.ProcessDay(d) Then
                            File.IgnoreedLines += 1
                            Continue While
                        End If
                        ' The text after the date and one separator byte becomes l, which is
                        ' lineLen - datelen - 1 bytes long.
                        Dim TaskStartIdx As Integer = start + datelen + 1
                        Dim s1 As String = ""
                        Dim Task As String = ""
                        Dim rest As String = ""
                        Dim T As String = ""
                        l = BytetoStr(bl, TaskStartIdx, lineLen - (TaskStartIdx - start))
                        ' SymphoniaMatch may fill s1, Task, rest and T. Whatever it leaves empty
                        ' is cut from fixed positions below.
                        If c_batch.bt_GenericFileHandler.SymphoniaMatch(l, s1, Task, rest, T) Then
                            Done = True
                        End If

                        ' The fixed layout is a 6-character level, a logger name, then the
                        ' message. For "ERROR [x.y] text", Task is "ERROR", the first space at or
                        ' after index 7 is 11, rest is "[x.y]" and T is "text".
                        If Task = "" Then Task = l.Substring(0, 6).Trim
                        If l.Contains("sip.messages") Then Nop()
                        Dim ClassSpaceIdx As Integer = l.IndexOf(" "c, 7)
                        If rest = "" Then rest = l.Substring(6, ClassSpaceIdx - 6)
                        If T = "" Then T = l.Substring(ClassSpaceIdx + 1)

                        ' The marker must sit after index 0. "SENT:" and "RECEIVED:" are read
                        ' straight after "***", and the payload starts one character past the
                        ' colon.
                        Dim Pos As Integer = T.IndexOf("***")
                        ' *** sent ***
                        If Pos > 0 Then
                            ' This length guard keeps the 9-character "RECEIVED:" read within T.
                            If T.Length < Pos + 12 Then Continue While
                            If T.Substring(Pos + 3, 5).Equals("SENT:") Then
                                CSTA.AddXML(File, d, T.Substring(Pos + 9), True)
                                File.ProcessedLines += 1
                                Continue While
                            ElseIf T.Substring(Pos + 3, 9).Equals("RECEIVED:") Then
                                CSTA.AddXML(File, d, T.Substring(Pos + 3 + 10), False)
                                File.ProcessedLines += 1
                                Continue While
                            End If
                        End If

                        If T.Contains("<LogId Dev=") Then
                            File.IgnoreedLines += 1
                            Continue While
                        End If
                        If T.Contains("linkEventTimer") Then
                            File.IgnoreedLines += 1
                            Continue While
                        End If
                        ' ERROR and WARN both become Alarm events; Equals here is case-sensitive.
                        If Task.Equals("ERROR") Then
                            Done = True
                            s1 = "Alarm"
                        End If
                        If Task.Equals("WARN") Then
                            Done = True
                            s1 = "Alarm"
                        End If

                        If T.Contains("checking pin") Then
                            Done = True
                            s1 = "PIN"
                            PIN = "PIN=" & GetSubstr(T, "pin ")
                        End If
                        If T.Contains("InvocationTargetException") Then
                            s1 = "Exception"
                            Done = True
                        End If
                        ' This = comparison is case-insensitive under Option Compare Text.
                        If rest = "[messages]" Then
                            Done = True
                        End If
                        If T.Contains("SEC21-292214ac-332214ac-2-k8986q4J8D0F") Then
                            Nop() ' Where is the sip message
                        End If

                        If rest.Contains("sip.message") Then
                            ' Checks run in order, so a line that names both prefixes latches the
                            ' second one.
                            If Not c_hasSeenSipParserPattern Then
                                ' All even files should have at least one real message
                                If rest.Contains("com.cycos") Then
                                    c_sipParserPatter = "com.cycos"
                                    c_hasSeenSipParserPattern = True
                                End If
                                If rest.Contains("com.trace") Then
                                    c_sipParserPatter = "com.trace"
                                    c_hasSeenSipParserPattern = True
                                End If
                            End If
                            If rest.Contains(c_sipParserPatter) Then
                                Done = True
                                s1 = "SIP"
                                Dim s5 As String = ""
                                Dim IsFirstSIP As Boolean = True
                                Dim lastline2 As String = ""
                                Dim ToS As String = ""
                                Dim Ip As String = ""
                                Dim LastDir As MessageDirection = MessageDirection.Unknown
                                ' SIP handling needs at least one more byte after this line in the
                                ' chunk.
                                If start + lineLen + 1 < bl.Length Then
                                    ' In the one-line "[sip]" form, "sent to" and ">>>" lines only
                                    ' set the peer and direction. The next body line is sent with
                                    ' them, "|" turned into CRLF, and then both are reset.
                                    If T.StartsWith("[sip]") Then
                                        Log(T)
                                        If T.Contains("sent to ") Then
                                            LastIP = GetSubstr(T, "to ", "/")
                                            LastDirection = MessageDirection.Send
                                            Continue While
                                        ElseIf T.Contains(">>>") Then
                                            LastIP = GetSubstr(T, "from ", "/")
                                            LastDirection = MessageDirection.Recv
                                            Continue While
                                        ElseIf T.Contains("<<<") Then
                                            Log("Error -- Invalid Short SIP message date=" & d & " data=" & T)
                                            Continue While
                                        Else
                                            Dim sipmessage As String
                                            sipmessage = GetSubstr(T, "] ")
                                            sipmessage = sipmessage.Replace("|", vbCrLf)
                                            c_batch.bt_SIP.AddSIPMessage(sipmessage, d, LastIP, LastIP, LastDirection, File)
                                            LastIP = ""
                                            LastDirection = MessageDirection.Unknown
                                            Continue While
                                        End If
                                    ElseIf (T.StartsWith("[sipConnectionDialog-thread") Or T.StartsWith("[applet-thread")) _
                                    AndAlso Not (T.Contains("response received") Or T.Contains("request sent") Or T.Contains("request received") Or T.Contains("response sent")) Then
                                        If T.Contains(">>>") Then
                                            LastIP = GetSubstr(T, "from ", "/")
                                            LastDirection = MessageDirection.Recv
                                            Continue While
                                        ElseIf T.Contains("<<<") Then
                                            LastIP = GetSubstr(T, "to ", "/")
                                            LastDirection = MessageDirection.Send
                                            Continue While
                                        Else
                                            Dim sipmessage As String
                                            sipmessage = GetSubstr(T, "] ")
                                            sipmessage = sipmessage.Replace("|", vbCrLf)
                                            c_batch.bt_SIP.AddSIPMessage(sipmessage, d, LastIP, LastIP, LastDirection, File)
                                            LastIP = ""
                                            LastDirection = MessageDirection.Unknown
                                            Continue While
                                        End If
                                    Else
                                        ' Ok merge lines
                                        Dim c As Integer = bl(start + lineLen + 1)
                                        If c = 50 Then
                                            Log("Short SIP " & T & " file=" & File.FullFileName)
                                            Continue While
                                        End If
                                    End If
                                End If
                                ' Consumes the continuation lines that follow. The first is kept
                                ' as lastline2 for direction, and later ones lose their three
                                ' leading characters and are joined with CRLF into s5.
                                Dim lastpos As Integer = 0
                                Dim laststart As Integer = 0
                                While start < FileLength
                                    start += lineLen + 1
                                    ms = Array.IndexOf(bl, CByte(10), start)
                                    If ms < 0 Then Exit While
                                    ' Warning new lines could be CRLF instead of LF
                                    lineLen = ms - start
                                    File.TotalLines += 1

                                    Dim NextLine As String = BytetoStr(bl, start, lineLen)
                                    ' A 3-byte line ends the merge and becomes the outer loop's
                                    ' previous line.
                                    If lineLen = 3 Then
                                        ' Do not know why but they have a very short line of [messages] followed by a complete SIP message 
                                        Exit While
                                    End If
                                    ' A line starting with "2" is taken as the next dated entry.
                                    ' The loop rewinds to the last consumed line and uncounts this
                                    ' one, so the outer loop's advance lands on it and counts it
                                    ' once.
                                    If NextLine.StartsWith("2") Then
                                        ' Date
                                        start = laststart
                                        lineLen = lastpos
                                        File.TotalLines -= 1
                                        Exit While
                                    End If
                                    If NextLine.StartsWith(vbTab & vbTab & vbTab & "sip.") Then Exit While
                                    If IsFirstSIP Then
                                        IsFirstSIP = False
                                        lastline2 = NextLine
                                    Else
                                        ' Strip the vbTab & vbTab & vbTab
                                        s5 &= NextLine.Substring(3) & vbCrLf
                                    End If

                                    laststart = start
                                    lastpos = lineLen
                                End While
                                ' Direction comes from the header line T, with lastline2 as the
                                ' fallback. Because "<<<" is checked after ">>>", a line with both
                                ' arrows counts as a send.
                                If T.Contains(">>>") Then
                                    LastDir = MessageDirection.Recv
                                    ToS = GetSubstr(T, "from ", "/")
                                End If
                                If T.Contains("<<<") Then
                                    LastDir = MessageDirection.Send
                                    ToS = GetSubstr(T, "to ", "/")
                                End If
                                If LastDir = MessageDirection.Unknown Then
                                    If lastline2.Contains(">>>") Then
                                        LastDir = MessageDirection.Recv
                                        ToS = GetSubstr(lastline2, "from ", "/")
                                    End If
                                    If lastline2.Contains("<<<") Then
                                        LastDir = MessageDirection.Send
                                        ToS = GetSubstr(lastline2, "to ", "/")
                                    End If
                                End If

                                ' Without a peer address, or with an empty body, the message is
                                ' dropped and no event is recorded, because Continue While skips
                                ' the AddEvent below.
                                If ToS = "" Then Continue While
                                Ip = ToS
                                T = s5
                                If T.Length = 0 Then
                                    Log("Warning -- Found Empty SIP line in file=" & File.FullFileName)
                                    Continue While
                                End If

                                c_batch.bt_SIP.AddSIPMessage(T, d, ToS, Ip, LastDir, File)
                                PIN = "SIP." & GetSubstr(T, "SIP.", "]")
                            End If
                            ' By this point T may hold the merged body, so the sid lookup searches
                            ' the message text rather than the header.
                            If T.Contains("sid.") Then
                                PIN = "sid." & GetSubstr(T, "sid.", " ")
                            Else
                                PIN = ""
                            End If
                        End If
                        ' s1 holds whatever category matched last, since later checks overwrite
                        ' earlier ones; lines that matched nothing are counted as ignored.
                        If Done Then
                            c_batch.bt_Events.AddEvent(d, s1, 1, Task, rest, T, File)
                            File.ProcessedLines += 1
                        Else
                            File.IgnoreedLines += 1
                        End If
                    Catch ex As Exception
                        ' A failing line is logged with its raw text and skipped, and the loop
                        ' carries on with the next line.
                        Dim bad As String = BytetoStr(bl, start, lineLen)
                        Log("clsSymphonia.process", ex, "Trouble with line " & bad & " at " & d & " in file=" & File.FullFileName)
                    End Try
                End While

            End While ' More Messages

            ' EndDate is the last dated line seen across all chunks, including lines that
            ' ProcessDay filtered out.
            File.EndDate = Last
            s.Finished(StatusStr & " Complete")
        Catch ex As Exception
            Log("clsSymphonia.process", ex, "Trouble Setup in file=" & File.FullFileName)
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Data has the form "[id] message". For "[42] execute: Begin transaction", i is 3, the session
    ''' id is "42" and o becomes "B". The method returns True when Task contains "openjpa" and the
    ''' line was handled, and False otherwise or on any exception.
    ''' </summary>
    Public Function HandleDBTrans(ByVal D As Date, ByVal Task As String, ByVal Data As String, ByVal File As clsFile_UC) As Boolean
        Try
            If Task.Contains("openjpa") Then
                Dim sql As String = ""
                Dim i As Integer = Data.IndexOf("]"c)
                Dim s As String = Data.Substring(1, i - 1)
                Dim o As String = Data.Substring(i + 2)
                ' Known steps map to one-letter codes; any other text is appended to Signature as
                ' it stands.
                If o.StartsWith("execute: Session is opened") Then o = "O"
                If o.StartsWith("execute: Begin transaction") Then o = "B"
                If o.StartsWith("execute: Transaction is comitted") Then o = "T"
                If o.StartsWith("execute: Session is closed") Then o = "C"
                ' "Executing query: " is 17 characters long, so the query text starts at index 17.
                If o.StartsWith("Executing query: ") Then
                    sql = o.Substring(17)
                    o = "S"
                End If
                Dim RowToBeModified As DBTransaction = Nothing
                If c_db_trans.TryGetValue(s, RowToBeModified) Then
                    RowToBeModified.Count += 1
                    RowToBeModified.Signature &= o
                    If o.Equals("C") Then
                        ' We have our line
                        Dim Dur As Double = Math.Round(D.Subtract(RowToBeModified.Start).TotalSeconds, 5)
                        If Dur > 0.4 Then
                            ' No one has ever complained about anything less then 0.4 and at this point the log could have data from two clusters so 0.4 is fast enough in our world
                            Nop()
                        End If
                        If Not RowToBeModified.StartedwithFound Then Nop()
                        ' Only the first query receives the duration and later ones get 0, so
                        ' summing per-query totals does not multiply the session time.
                        For Each sq As String In RowToBeModified.SQL
                            c_batch.bt_SQLs.Add(D, sq, Dur, File)
                            Dur = 0
                        Next
                        ' Removing the session lets a reused id start a new record.
                        c_db_trans.Remove(s)
                        Return True
                    ElseIf o.Equals("S") Then
                        ' Commas become semicolons. When the query contains "[", the bracketed
                        ' text is taken from the unmodified query instead.
                        Dim sq As String = sql.Replace(",", ";")
                        If sq.Contains("[") Then
                            sq = GetSubstr(sql, "[", "]")
                        End If
                        RowToBeModified.SQL.Add(sq)
                    End If
                    c_db_trans(s) = RowToBeModified
                Else
                    RowToBeModified = New DBTransaction
                    RowToBeModified.Count = 1
                    ' A session first seen on a "Found" line is flagged and its signature starts
                    ' with "F"; otherwise the first code is wrapped in bars.
                    If o.StartsWith("Found") Then
                        RowToBeModified.StartedwithFound = True
                        RowToBeModified.Signature = "F"
                    Else
                        RowToBeModified.Signature = "|" & o & "|"
                    End If
                    RowToBeModified.Start = D

                    c_db_trans.Add(s, RowToBeModified)
                End If


            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            Log("HandleDNTrans", ex, "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the absolute index of the first space after Start, which equals the date length only
    ''' when Start is 0, as Process passes it. If a digit follows that space, a time part is assumed
    ''' and the next space is returned instead. It returns -1 when the needed space is missing.
    ''' </summary>
    Public Function GetDateLength(ByVal ar() As Byte, ByVal Start As Integer) As Integer
        Dim ispace As Integer = Array.IndexOf(ar, CByte(32), Start)
        If ispace < 0 Then Return -1
        If ar(ispace + 1) >= 48 And ar(ispace + 1) <= 57 Then
            ispace = Array.IndexOf(ar, CByte(32), ispace + 1)
            If ispace < 0 Then Return -1
        End If
        Return ispace
    End Function
    ''' <summary>
    ''' Returns the text up to the next space and moves Start past that space and any further
    ''' spaces. If there is no space, it returns "" and leaves Start unchanged.
    ''' </summary>
    Public Function GetDelimitedStr(ByVal ar() As Byte, ByRef Start As Integer) As String
        Dim i As Integer = Array.IndexOf(ar, CByte(32), Start)
        If i < 0 Then Return ""
        Dim s As String = BytetoStr(ar, Start, i - Start)
        Start = i + 1
        While (ar(Start) = 32)
            Start += 1
        End While
        Return s
    End Function

End Class
