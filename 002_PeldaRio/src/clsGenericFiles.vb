' Turns generic log files into events using rules read from EventConditions.ini in the application
' path. Each EventCondition pairs a file-name regex with a QuickContains substring, a default
' event and optional Look regexes. HandleGenericFile picks the rules whose mask fits a file and
' dates each line. For every rule whose substring a line holds, it either splits the text after
' the date into fields or pulls them from a Look through GenericMatch, then adds an event to the
' batch. SymphoniaMatch applies the rules whose mask mentions symphonia to one string.
Option Compare Text

Imports System.IO
Imports System.Text.RegularExpressions
Imports PeldaRio.modDateTime
Imports PeldaRio.modGeneral
Imports PeldaRio.modData

Public Class clsGenericFiles
    ''' <summary>
    ''' One rule from the conditions file: a description line creates it, and each later key fills
    ''' one field; OnlyQuickContains stays True until a look line is read for it.
    ''' </summary>
    Public Class EventCondition
        Friend Description As String
        Friend FileMask As Regex
        Friend FileMaskStr As String = ""
        Friend ValidIgnores As Regex
        Friend ValidIgnoresStr As String = ""
        Friend QuickContains As String = ""
        ''' <summary>
        ''' Looks are tried in file order, and the first one that matches decides the fields in both
        ''' GenericMatch and SymphoniaMatch.
        ''' </summary>
        Friend Looks As New List(Of Look)
        Friend DefaultEvent As String = ""
        Friend OnlyQuickContains As Boolean = True
    End Class
    ''' <summary>
    ''' One look line: a default user type plus a regex that is run on lowered text; Test holds
    ''' sample text that is tried only when the conditions are dumped.
    ''' </summary>
    Public Class Look
        Friend RegexStr As String = ""
        Friend Regex As Regex
        Friend DefaultType As String
        Friend Test As String = ""
    End Class
    Private c_Batch As clsBatchforLogs
    Private c_EventConditions As New List(Of EventCondition)
    ''' <summary>
    ''' Rules used by SymphoniaMatch, picked out of c_EventConditions in the constructor.
    ''' </summary>
    Private c_SymphoniaHandlers As New List(Of EventCondition)
    ''' <summary>
    ''' Shared across instances, so the conditions are dumped to the log only by the first instance
    ''' that finds the file; an instance that finds no file leaves it True.
    ''' </summary>
    Private Shared c_FileDataDumped As Boolean = True

    Public Sub New(Batch As clsBatchforLogs)
        c_Batch = Batch
        Dim fn As String
        fn = modData.AppPath & "EventConditions.ini"
        ' Without the file both lists stay empty, so GetHandles returns an empty list and
        ' HandleGenericFile does nothing.
        If Not File.Exists(fn) Then
            modData.lg.LogOnce("Info -- File " & fn & " does not exist -- Unique Events will not be handled")
            Exit Sub
        End If
        ReadConditionsFile(fn)
        If c_FileDataDumped Then
            DumpEventConditons()
        End If
        c_FileDataDumped = False

        For Each h As EventCondition In c_EventConditions
            ' String.Contains is case-sensitive, so only masks written with lower-case "symphonia"
            ' are selected.
            If h.FileMaskStr.Contains("symphonia") Then
                c_SymphoniaHandlers.Add(h)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the rules whose file mask matches the file name, in file order; a rule whose mask
    ''' was never read or failed to compile has FileMask Nothing and is skipped.
    ''' </summary>
    Public Function GetHandles(file As clsFile_UC) As List(Of EventCondition)
        Dim h As New List(Of EventCondition)

        For Each il In c_EventConditions
            If il.FileMask IsNot Nothing AndAlso il.FileMask.IsMatch(file.FileName) Then
                h.Add(il)
            End If
        Next
        Return h
    End Function
    ''' <summary>
    ''' Tries each symphonia rule whose QuickContains occurs in s, then each of its looks against
    ''' the lowered s. A match with two captures takes event and user type from the defaults; a
    ''' match with four captures takes all four fields from the groups. Other group counts are
    ''' passed over, and False leaves the ByRef arguments unchanged.
    ''' </summary>
    Public Function SymphoniaMatch(s As String, ByRef EventType As String,
                    ByRef UserType As String, ByRef UserData As String, ByRef Informaiton As String) As Boolean

        Dim m As Match
        For Each h As EventCondition In c_SymphoniaHandlers
            If s.Contains(h.QuickContains) Then
                For Each Look As Look In h.Looks
                    m = Look.Regex.Match(s.ToLower)
                    If m.Success Then
                        ' Groups.Count includes group 0, so 3 means two captures and 5 means four.
                        If m.Groups.Count = 3 Then
                            EventType = h.DefaultEvent
                            UserType = Look.DefaultType
                            UserData = m.Groups(1).Value
                            Informaiton = m.Groups(2).Value
                            Return True
                        ElseIf m.Groups.Count = 5 Then
                            EventType = m.Groups(1).Value
                            UserType = m.Groups(2).Value
                            UserData = m.Groups(3).Value
                            Informaiton = m.Groups(4).Value
                            Return True
                        End If
                    End If
                Next
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Empty lines add to TotalLines but not to the processed or ignored counts.
    ''' </summary>
    Public Sub HandleGenericFile(File As clsFile_UC, StatusStr As String)
        Dim hl As List(Of EventCondition) = c_Batch.bt_GenericFileHandler.GetHandles(File)
        If hl.Count > 0 Then
            Dim StartTime As Date = Now
            ' All lines are loaded at once, and the file's start and end dates are set from them
            ' before the scan.
            Dim fdl() As String = File.GetLines
            Dim sd As New clsStatusDisplay(fdl.Length)
            File.GetStartEndDates(fdl)

            ' Fixed starting date for LastGoodDate, which is passed into each date-reading call.
            Dim LastGoodDate As New Date(624511296000000000)
            Dim PrevLine As String = ""
            Dim DateCol As Integer
            Dim EventType As String
            Dim UserType As String
            Dim UserData As String
            Dim Information As String
            For Each s As String In fdl
                File.TotalLines += 1
                Dim handled As Boolean = False
                If s.Equals("") Then Continue For

                EventType = ""
                UserType = ""
                UserData = ""
                ' The message starts past the date prefix and past a four-character hex field when
                ' one follows it.
                DateCol = GetDateCol(s)
                DateCol = SkipHex(s, DateCol)

                ' A line that yields no date is taken as a continuation: it is appended to the
                ' previous line, and the date is read from that line instead. If neither gives a
                ' date, the line counts only toward TotalLines and PrevLine is left unchanged.
                If Not GetWebClientDate(s, File.YearInt, LastGoodDate) Then
                    s = PrevLine & " " & s
                    If Not GetWebClientDate(PrevLine, File.YearInt, LastGoodDate) Then
                        Nop()
                        Continue For
                    End If
                End If
                SplitStr(s.Substring(DateCol), EventType, UserType, UserData)
                ' Every matching rule adds its own event, so one line can produce several events
                ' but still counts once as processed.
                For Each h As EventCondition In hl ' Exceptions 

                    ' An empty QuickContains is found in every string, so such a rule tests every
                    ' line.
                    If Not s.Contains(h.QuickContains) Then
                        Continue For
                    End If

                    ' Symphonia lines take their date from the line and the file date; other types
                    ' repeat the continuation handling above.
                    If File.FileType = FileType.Symphonia Or File.FileType = FileType.Symphonia_V6 Then
                        LastGoodDate = GetSymphoniaLogDate(s, File.FileDate)
                    Else
                        If Not GetWebClientDate(s, File.YearInt, LastGoodDate) Then
                            s = PrevLine & " " & s
                            If Not GetWebClientDate(PrevLine, File.YearInt, LastGoodDate) Then
                                Nop()
                                Continue For
                            End If
                        End If
                    End If
                    ' A line outside the processed days is counted as ignored once, after the loop.
                    If Not c_Batch.ProcessDay(LastGoodDate) Then
                        Continue For
                    End If
                    ' The date column is found again on s, which may now include the previous
                    ' line.
                    DateCol = GetDateCol(s)
                    DateCol = SkipHex(s, DateCol)
                    EventType = ""
                    Information = ""
                    UserType = ""
                    UserData = ""

                    ' Without looks, the text after the date splits into user type (first word),
                    ' user data (second word) and information (the rest), under the rule's default
                    ' event.
                    If h.OnlyQuickContains Then
                        EventType = h.DefaultEvent
                        SplitStr(s.Substring(DateCol), UserType, UserData, Information)
                        c_Batch.bt_Events.AddEvent(LastGoodDate, EventType, 1, UserType, UserData, Information, File)
                        handled = True
                    Else
                        ' A line that no look matches is skipped for this rule only; later rules
                        ' still test it.
                        If Not GenericMatch(h, s.Substring(DateCol), EventType, UserType, UserData, Information) Then
                            Continue For
                        End If
                        c_Batch.bt_Events.AddEvent(LastGoodDate, EventType, 1, UserType, UserData, Information, File)
                        handled = True
                    End If
                Next
                ' The stored previous line is the possibly joined text, so each further undated
                ' line is appended to the whole chain.
                PrevLine = s

                If handled Then
                    File.ProcessedLines += 1
                Else
                    File.IgnoreedLines += 1
                End If

                ' Every 5000 lines the status display is refreshed and pending window messages are
                ' processed, so the window keeps responding during long files.
                If File.TotalLines Mod 5000 = 0 Then
                    sd.Intermediate(File.TotalLines, StatusStr)
                    My.Application.DoEvents()
                End If
                ' BatchStop is checked after each line, so a stop ends the scan and the status
                ' display is still finished.
                If BatchStop Then
                    Exit For
                End If
            Next
            sd.Finished(StatusStr)
        End If
    End Sub
    ''' <summary>
    ''' Tries the rule's looks in order against the lowered text. The first match fills the outputs
    ''' from the named groups eventtype, usertype, userdata and information when the pattern defines
    ''' them. A missing eventtype or usertype falls back to the rule's default event or the look's
    ''' default type. Captured values come out lower case because the input was lowered.
    ''' </summary>
    Public Function GenericMatch(h As EventCondition, s As String, ByRef EventType As String,
                    ByRef UserType As String, ByRef UserData As String, ByRef Informaiton As String) As Boolean

        Dim m As Match
        For Each Look As Look In h.Looks
            m = Look.Regex.Match(s.ToLower)
            If m.Success Then
                Dim et, ut, ud, info As Integer
                et = Look.Regex.GroupNumberFromName("eventtype")
                ut = Look.Regex.GroupNumberFromName("usertype")
                ud = Look.Regex.GroupNumberFromName("userdata")
                info = Look.Regex.GroupNumberFromName("information")

                If et = -1 Then
                    EventType = h.DefaultEvent
                Else
                    EventType = m.Groups(et).Value
                End If

                If ut = -1 Then
                    UserType = Look.DefaultType
                Else
                    UserType = m.Groups(ut).Value
                End If

                ' GroupNumberFromName gives -1 for an absent name, so for "(\w+) said (.*)"
                ' userdata is group 1 and information is group 2; a group number past the last one
                ' yields an empty value.
                If ud = -1 Then
                    ud = 1
                End If
                UserData = m.Groups(ud).Value
                If info = -1 Then
                    info = 2
                End If
                Informaiton = m.Groups(info).Value
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns the index just past the leading date text. It takes the first space, or the second
    ''' space if a digit follows the first, then skips further spaces. In "ab 12 cd" the first space
    ''' is at 2 and "1" is a digit, so the space at 5 is used and 6 is returned. With no usable
    ''' space it returns 0.
    ''' </summary>
    Public Function GetDateCol(s As String) As Integer
        Dim n As Integer
        n = s.IndexOf(" "c)

        If n < 0 Then Return 0

        If n + 1 < s.Length AndAlso IsNumeric(s.Substring(n + 1, 1)) Then
            n = s.IndexOf(" "c, n + 1)
            If n < 0 Then Return 0
        End If
        While n + 1 < s.Length AndAlso s.Substring(n + 1, 1).Equals(" ")
            n += 1
        End While

        Return n + 1
    End Function
    ''' <summary>
    ''' Splits into first word, second word and remainder, with runs of spaces counted as one:
    ''' "alpha  beta gamma delta" gives "alpha", "beta" and "gamma delta".
    ''' </summary>
    Public Sub SplitStr(s As String, ByRef a1 As String, ByRef a2 As String, ByRef a3 As String)
        Dim n1, n2 As Integer

        s = s.TrimStart()
        n1 = s.IndexOf(" "c)
        ' With fewer than two separators the outputs keep their old values, which callers set to
        ' "" beforehand.
        If n1 < 0 Then Exit Sub
        While n1 + 1 < s.Length AndAlso s.Substring(n1 + 1, 1).Equals(" ")
            n1 += 1
        End While
        n2 = s.IndexOf(" "c, n1 + 1)
        If n2 < 0 Then Exit Sub
        While n2 + 1 < s.Length AndAlso s.Substring(n2 + 1, 1).Equals(" ")
            n2 += 1
        End While

        a1 = s.Substring(0, n1).Trim
        a2 = s.Substring(n1 + 1, n2 - n1 - 1).Trim
        a3 = s.Substring(n2 + 1)
    End Sub
    ''' <summary>
    ''' If the four characters from col are all hex digits, returns the index after them and any
    ''' spaces that follow; otherwise, or when the line ends within those four, returns col. For
    ''' "1a2f  msg" at col 0, two spaces are skipped and 6 is returned.
    ''' </summary>
    Public Function SkipHex(s As String, col As Integer) As Integer
        Dim ch As String
        For n = col To col + 3
            If n >= s.Length Then Return col
            ch = s.Substring(n, 1).ToLower
            If (ch >= "0"c And ch <= "9"c) Or (ch >= "a"c And ch <= "f"c) Then
                Continue For
            End If
            Return col
        Next

        While col + 4 < s.Length AndAlso s.Substring(col + 4, 1).Equals(" ")
            col += 1
        End While

        Return col + 4
    End Function
    ''' <summary>
    ''' Reads key=value lines in which a description line opens a new rule and the keys after it
    ''' fill that rule. Blank lines and lines starting with ";" are skipped. Each bad line,
    ''' including one with a regex that does not compile, is logged and reading goes on with the
    ''' next line.
    ''' </summary>
    Public Sub ReadConditionsFile(fn As String)

        If Not File.Exists(fn) Then
            Log("Error -- Found No Config file as " & fn)
            Exit Sub
        End If

        Dim s(), ws() As String
        Dim so As String = ""
        s = System.IO.File.ReadAllLines(fn)
        Dim hp As EventCondition = Nothing
        Dim lp As Look = Nothing
        For Each so In s ' so is not pricises does not reflect the actual line that generated the error
            Try
                so = so.Trim
                If so.Length = 0 Then
                    Continue For
                End If
                If so.StartsWith(";") Then Continue For
                ' Only the first "=" splits the line, so a value such as a regex may itself
                ' contain "=".
                ws = Split(so, "=", 2)
                If ws.Length <> 2 Then
                    Log("Error -- Line does not have = sign line-->" & so)
                    Continue For
                End If
                ws(0) = ws(0).Trim
                ws(1) = ws(1).Trim
                Dim ss() As String
                ss = SplitQuoted(ws(1))
                ' Most keys use only the first value; look needs exactly two.
                If ss.Length < 1 Then
                    Throw New Exception("Setting is not complete")
                End If
                Select Case ws(0).ToLower
                    Case "description"
                        hp = New EventCondition
                        hp.Description = ss(0)
                        c_EventConditions.Add(hp)
                    Case "filemask"
                        ' A second filemask, event, ignores or quickcontains line for the same
                        ' rule throws and is logged, and the first value stays.
                        If hp Is Nothing OrElse hp.FileMask IsNot Nothing Then
                            Throw New Exception("Need Description Before FileMask")
                        End If
                        ' If the pattern fails to compile, the exception skips both assignments,
                        ' so FileMask stays Nothing and GetHandles never selects this rule.
                        hp.FileMask = New Regex(ss(0), RegexOptions.IgnoreCase)
                        hp.FileMaskStr = ss(0)
                    Case "look"
                        If hp Is Nothing Then
                            Throw New Exception("Need Description Before Look Statement")
                        End If
                        lp = New Look
                        If ss.Length <> 2 Then
                            Throw New Exception("Not Enough Parmeters on the Look")
                        End If
                        lp.DefaultType = ss(0)
                        lp.Regex = New Regex(ss(1), RegexOptions.IgnoreCase)
                        lp.RegexStr = ss(1)
                        hp.Looks.Add(lp)
                        ' Any look makes the rule regex-driven, so HandleGenericFile sends its
                        ' lines through GenericMatch.
                        hp.OnlyQuickContains = False
                    Case "event"
                        If hp Is Nothing OrElse hp.DefaultEvent <> "" Then
                            Throw New Exception("Need Description Before Event")
                        End If
                        hp.DefaultEvent = ss(0)
                    Case "ignores"
                        If hp Is Nothing OrElse hp.ValidIgnores IsNot Nothing Then
                            Throw New Exception("Need Description Before Ignores")
                        End If
                        hp.ValidIgnores = New Regex(ss(0), RegexOptions.IgnoreCase)
                        hp.ValidIgnoresStr = ss(0)
                    Case "quickcontains"
                        If hp Is Nothing OrElse hp.QuickContains <> "" Then
                            Throw New Exception("Need Description Before QuickContains")
                        End If
                        hp.QuickContains = ss(0)
                    Case "test"
                        ' lp is not cleared by a new description, so a test line applies to the
                        ' last look read.
                        If lp Is Nothing Then
                            Throw New Exception("Test Action with out Look")
                        End If
                        ' The raw value is stored, not the first split part.
                        lp.Test = ws(1)
                    Case Else
                        Log("Error -- EventCondition File Invalid Parameter Setting --> " & so)
                End Select

            Catch ex As Exception
                Log("Error -- Type=" & ex.Message & " for Line --> " & so)
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Logs every rule and its looks. For each look with test text, it runs the look's regex on
    ''' that text as written, without lowering, and logs every group value so patterns can be
    ''' checked from the log.
    ''' </summary>
    Public Sub DumpEventConditons()

        For Each Condition As EventCondition In c_EventConditions
            Log("-----------------------------------------------")
            Log("Event Description=" & Condition.Description & " FileMask=" & Condition.FileMaskStr &
                " DefaultEvent=" & Condition.DefaultEvent & "Event QuickContains=" & Condition.QuickContains)
            CheckRegex(Condition.FileMaskStr, "Invalid File Mask")

            For Each Lk As Look In Condition.Looks
                Log("Event Look DefaultType=" & Lk.DefaultType & " Regex=" & Lk.RegexStr)
                If Lk.Test = "" Then
                    Continue For
                End If
                CheckRegex(Lk.RegexStr, "Invalid Look")
                Dim m As Match = Lk.Regex.Match(Lk.Test)
                If m.Success Then
                    Log("    Matched --> " & Lk.Test)
                    For Each g As Group In m.Groups
                        Log("    Group: " & g.Value)
                    Next
                Else
                    Log("--- No Match --> " & Lk.Test)
                End If
            Next
        Next
        Log("")
    End Sub
    ''' <summary>
    ''' Compiles the pattern without options only to log a banner when it is invalid; the compiled
    ''' regex is thrown away.
    ''' </summary>
    Public Sub CheckRegex(r As String, err As String)

        Try
            Dim v As New Regex(r)
        Catch ex As Exception
            Log("****************************************************")
            Log("Error -- Invalid Regular Expression " & r & " for " & err)
            Log("****************************************************")
        End Try
    End Sub
End Class
