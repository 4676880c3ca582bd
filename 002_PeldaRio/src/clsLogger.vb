Option Compare Text
Option Explicit On

''' <summary>
''' This class is used as a general logging 
''' </summary>
''' <remarks>This is a class because lls processing can spawn off multiple threads each with their own instance of the class.
''' Each instance of the class can have its own FileName and its own filtered list box</remarks>
Public Class clsLogger

    ''' <summary>
    ''' Path that Flush, View, Close and TestSizeofLog all use; the rotation check reads it every 60
    ''' counts, so changing it redirects later writes and rotation.
    ''' </summary>
    Public FileName As String
    Private c_Directory As String
    Private c_ListBox As ListBox
    Private c_LogOnceList As New List(Of String)
    Private c_LogOncePattern As New List(Of String)
    ''' <summary>
    ''' Pending text. Nothing reaches the file or the list box until Flush or Close empties this
    ''' buffer.
    ''' </summary>
    Private c_data As New Text.StringBuilder
    ' ReSharper disable once InconsistentNaming
    Private c_LogOnceDayPattern As DateTime = GetDay(Now)
    ' ReSharper disable once InconsistentNaming
    Private c_LogOnceDay As DateTime = GetDay(Now)

    ''' <summary>
    ''' Create new log file Instance
    ''' </summary>
    ''' <param name="ListBox">Optional listbox to visually display Log information</param>
    ''' <param name="Filename">Path to write log information to.</param>
    ''' <remarks></remarks>
    Sub New(ByVal ListBox As ListBox, ByVal Filename As String)
        Me.FileName = Filename
        Me.c_Directory = IO.Path.GetDirectoryName(Filename)
        c_ListBox = ListBox
        ' MultiExtended lets the user select many lines at once so they can be copied together.
        If c_ListBox IsNot Nothing Then c_ListBox.SelectionMode = SelectionMode.MultiExtended
    End Sub

    Public Sub Flush(ByVal Count As Long)
        Try
            ' Only even counts do work. Combined with the Mod 5 test below, the file-only path
            ' writes only on multiples of 10.
            If Count Mod 2 = 1 Then Exit Sub 'especially at beginning this flush occurs more often then needed
            If c_ListBox IsNot Nothing Then
                If c_data.Length <> 0 Then
                    Dim s = c_data.ToString
                    ' The buffer is emptied before the write. If the append throws, this text is
                    ' not put back; only the error is logged.
                    c_data.Remove(0, c_data.Length)
                    With c_ListBox
                        For Each s1 In Split(s, vbCrLf)  'split into lines
                            ' Empty pieces come from the trailing CrLf. Lines starting with "-"
                            ' come from LogFileOnly, so they go to the file but never to the list
                            ' box.
                            If Not s1.Equals("") And Not s1.StartsWith("-") Then 'lines that start with - are not aged out until visible
                                c_ListBox.Items.Add(s1)
                            End If
                        Next
                        IO.File.AppendAllText(FileName, s)  'add to file
                        ' Keeps the last ten lines in view. For example, with 250 items TopIndex
                        ' becomes 240.
                        If .Items.Count > 10 Then .TopIndex = .Items.Count - 10 'scroll to keep visible
                        If .Items.Count > 2000 Then ClearVisibleLog() 'the default listbox cannot handle more then 65535 entries, so prevent this happening for display purposes
                    End With
                End If
            Else
                If Count Mod 5 = 0 Then  'addition to the file is more expensive so do it less often
                    If c_data.Length <> 0 Then
                        Dim s = c_data.ToString
                        c_data.Remove(0, c_data.Length)
                        ' When the folder is missing, the text already taken from the buffer is
                        ' dropped.
                        If IO.Directory.Exists(c_Directory) Then
                            IO.File.AppendAllText(FileName, s)
                        End If
                    End If
                End If
            End If
            If Count Mod 60 = 0 Then TestSizeofLog(FileName)  'prevent file explosion
        Catch ex As Exception
            log("Flush", ex, "File=" & FileName)
        End Try
    End Sub

    Public Sub Copy()
        CopylstBoxtoClipboard(c_ListBox)
    End Sub
    ''' <summary>
    ''' Open Log file in NotePad
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub View()
        If IO.File.Exists(FileName) Then
            ' The quotes keep a path that contains spaces as one argument.
            Shell("notepad """ & FileName & """", AppWinStyle.NormalFocus)
        Else
            log("Error --  Could not Find File " & FileName)
        End If
    End Sub
    ''' <summary>
    ''' Counts the log's errors and exceptions into the log, and opens its errors and gaps over 5 seconds in NotePad.
    ''' </summary>
    Public Sub Analyse()
        If IO.File.Exists(FileName) Then
            Dim ana As New clsLogAnalysis(FileName)
            log("The log has " & CStr(ana.Exceptions()) & " Exceptions and " & CStr(ana.Errors()) & " Errors")
            Dim fn = FileName.Replace(AppName & ".log", "log-" & AppName & "-snap.txt")
            ana.AnalyzeLog(fn, True, 5)
            Shell("notepad """ & fn & """", AppWinStyle.NormalFocus)
        End If
    End Sub
    Public Sub ViewVisible()
        ' For example, "...\X.log" becomes "...\log-X-snap.txt". If FileName lacks AppName &
        ' ".log", the case-sensitive Replace leaves fn equal to FileName.
        Dim fn = FileName.Replace(AppName & ".log", "log-" & AppName & "-snap.txt")
        ListBoxtoFile(c_ListBox, fn)
        Shell("notepad """ & fn & """", AppWinStyle.NormalFocus)
    End Sub
    ''' <summary>
    ''' delete log file, and create new Log file
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EraseLog()
        Kill(FileName)
        ' This message is only buffered. The next Flush recreates the file, so it becomes the
        ' file's first entry.
        log("The log was erased and recreated")
    End Sub

    ''' <summary>
    ''' erase what is displayed in the list box 
    ''' </summary>
    Public Sub ClearVisibleLog()
        ' Needs a list box. Flush calls this only inside its list box branch.
        c_ListBox.Items.Clear()
        lg.log("The Displayed log was cleared")
    End Sub

    ''' <summary>
    ''' Add Information to the text log file
    ''' </summary>
    ''' <param name="s">String to add to file</param>
    ''' <remarks>This routine will add the current datetime to the information
    ''' </remarks>
    Public Sub log(ByVal s As String)
        ' Time has four fractional-second digits. The text must not start with "-", or Flush keeps
        ' it off the screen.
        c_data.Append(Format(Now, "MM-dd HH:mm:ss-ffff") & " -- " & s & vbCrLf)
    End Sub
    ''' <summary>
    ''' If there is a change to a string then it will be logged in this format TabName has diffs at 3 12 19 end Old="The quick brown dog last night"  New="The quick brown fox at night"
    ''' </summary>
    ''' <param name="s">Optional String Information added to the start of the log</param>
    ''' <param name="s_old">String that was displayed previously</param>
    ''' <param name="s_new">String that got displayed</param>
    ''' <remarks></remarks>
    Public Sub LogDiff(ByVal s As String, ByVal s_old As String, ByVal s_new As String)
        ' Option Compare Text makes this comparison case-insensitive, so strings that differ only
        ' in case log nothing.
        If s_old = s_new Then Exit Sub
        Dim s_msg As String = ""
        ' Compares positions 1 to the shorter length. With lengths 10 and 14, positions
        ' 1-10 are checked and the extra characters add no position.
        For i = 1 To CInt(IIf(s_old.Length < s_new.Length, s_old.Length, s_new.Length))
            If Mid(s_old, i, 1) <> Mid(s_new, i, 1) Then s_msg &= Format(i, " ###")
        Next
        lg.log(s.Trim & " diffs at " & s_msg & " Old=" & Dump16(s_old) & vbCrLf & "New=" & Dump16(s_new))

    End Sub



    ''' <summary>
    ''' Log a string concatenating the array contents separated by a comma
    ''' </summary>
    ''' <param name="s">Information used as the prefix before the array information</param>
    ''' <param name="Ar">Array of strings to be logged.</param>
    ''' <remarks>Example of format the Arrrays are turned into Info cnt=4 -> 2000,2005,2014,2015       Info is the supplied string</remarks>
    Public Sub logAr(ByVal s As String, ByVal Ar As String())
        s &= " cnt=" & Ar.Length & " -> "
        For Each s1 As String In Ar
            s &= s1 & ","
        Next
        log(RemoveLast(s))
    End Sub

    Public Sub LogLines(ByVal s As String)
        For Each line In Split(s, vbCrLf)
            lg.log(line)
        Next
    End Sub


    ''' <summary>
    ''' log data with Format notation
    ''' </summary>
    ''' <param name="format">see String.Format for details</param>
    ''' <param name="values">see String.Format for details</param>
    ''' <remarks>the datetime is also added</remarks>
    Public Sub log(ByVal format As String, ByVal ParamArray values As Object())
        lg.log(String.Format(format, values))
    End Sub

    ''' <summary>
    ''' write s into Log file and not the screen.  This is used when the information is very verbose, 
    ''' and you only want to see it if the dump view is selected and not see it scroll by all the time.
    ''' </summary>
    ''' <param name="s">content to add to log file</param>
    ''' <remarks></remarks>
    Public Sub LogFileOnly(ByVal s As String)
        ' The leading "-" is the marker Flush uses to keep these lines off the list box, so it
        ' must stay the first character.
        c_data.Append(Format(Now, "-MM-dd HH:mm:ss-ffff") & " -- " & s & vbCrLf)
    End Sub

    ''' <summary>
    ''' Log the Information only once a day
    ''' </summary>
    ''' <param name="s">comparison to test "have I already alerted on this" by seeing if it is in the c_LogOnce dictionary (saved from prior iterations of this log call
    ''' </param>
    ''' <remarks></remarks>
    Public Sub LogOnce(ByVal s As String)
        ' The test is "greater than", so setting the clock back does not reset the list.
        If GetDay(Now) > c_LogOnceDay Then  'reset every day
            c_LogOnceDay = GetDay(Now)
            c_LogOnceList.Clear()
        End If
        If c_LogOnceList.Contains(s) Then Exit Sub  'do not repeat
        ' Past 200 entries, every remembered entry is written out and the list is cleared. s
        ' itself is not added, so it will log again on its next call.
        If c_LogOnceList.Count > 200 Then
            log("Warning -- Log Once list cleared due to size > 200")
            For Each s1 In c_LogOnceList
                log("Warning -- Once " & s1)
            Next
            c_LogOnceList.Clear()
        Else
            c_LogOnceList.Add(s)
        End If
        log(s)
    End Sub
    ''' <summary>
    ''' Duplicates are judged by Pattern, not s, so only the first message for a pattern is logged
    ''' each day. This overload keeps its own list and day.
    ''' </summary>
    Public Sub LogOnce(ByVal s As String, ByVal Pattern As String)
        If GetDay(Now) > c_LogOnceDayPattern Then  'reset every day
            c_LogOnceDayPattern = GetDay(Now)
            c_LogOncePattern.Clear()
        End If
        If c_LogOncePattern.Contains(Pattern) Then Exit Sub  'do not repeat
        If c_LogOncePattern.Count > 200 Then
            log("Warning -- Log Once Pattern list cleared due to size > 200")
            c_LogOncePattern.Clear()
        Else
            c_LogOncePattern.Add(Pattern)
        End If
        log(s)
    End Sub
    ''' <summary>
    ''' only log every N times this is called and if the string s has not been logged yet
    ''' </summary>
    ''' <param name="Count">log the s string if the internal counter is divisible by Count</param>
    ''' <param name="s">string to log</param>
    ''' <remarks>This does not remember when a day has passed.  It needs a restart to reset the internal counter</remarks>
    Public Sub LogOnce(ByVal Count As Integer, ByVal s As String)
        ' Count of 0 raises DivideByZeroException here.
        Static x As Integer = 0
        If x Mod Count = 0 Then
            ' c_LogOnceList is shared with LogOnce(s), so that overload's daily and size-based
            ' clears also let s log again here.
            If c_LogOnceList.Contains(s) Then Exit Sub  'do not repeat
            c_LogOnceList.Add(s)
            log(s)
        End If
        x += 1
    End Sub


    Public Sub log(ByVal ht As Hashtable)
        ' Hashtable enumeration order is not insertion order.
        For Each item As DictionaryEntry In ht
            lg.log(item.Key.ToString & " = " & item.Value.ToString)
        Next
    End Sub

    ''' <summary>
    ''' A line is emitted only once it already exceeds CharsPerLine, so lines can run one field
    ''' longer. For example, "a,b,c" with 3 logs "a, b, " and then "c, ".
    ''' </summary>
    Public Sub LogSplit(ByVal s As String, ByVal C As Char, ByVal CharsPerLine As Integer)
        Dim sm As String = ""
        For Each so As String In s.Split(C)
            If sm.Length > CharsPerLine Then
                log(sm)
                sm = ""
            End If
            sm &= so & ", "
        Next so
        log(sm)
    End Sub

    ''' <summary>
    ''' Log a message only if the DebugMode option is enabled
    ''' </summary>
    ''' <param name="s">The message to log</param>
    ''' <remarks>This replaces the older practice of delaring a variable DebugMode and setting it on each
    ''' time the application is started</remarks>
    Public Sub LogDebug(ByVal s As String)
        If MasterOptions.BoolOpt("DebugMode") Then lg.log(s)
    End Sub

    Public Sub Close()
        ' When the file does not exist yet, the buffered text is discarded instead of creating the
        ' file.
        If IO.File.Exists(FileName) Then
            IO.File.AppendAllText(FileName, c_data.ToString)
        End If
        c_data.Remove(0, c_data.Length)
    End Sub
    ''' <summary>
    ''' Protect the disk file system from logs eating up the entire disk
    ''' </summary>
    ''' <param name="FileName">Log to test the size of</param>
    ''' <remarks></remarks>
    Private Sub TestSizeofLog(ByVal FileName As String)
        Dim NewName As String = ""
        ' Size is measured in bytes by FileLen.
        Dim MaxSize As Integer = 4000000
        Try
            If Not IO.File.Exists(FileName) Then Exit Sub
            If FileLen(FileName) > MaxSize Then
                Dim LogDir = IO.Path.GetDirectoryName(FileName) & DirSep
                ' yyyyMMddHHmmss makes a plain text sort chronological. Two rotations in the same
                ' second make the copy below fail.
                NewName = LogDir & AppName & "_" & Format(Now, "yyyyMMddHHmmss") & ".log"
                Dim Files As String() = IO.Directory.GetFiles(LogDir, AppName & "_*.log") 'add in the _ char to prevent file called log* of being erased
                ' Deletes the oldest Length-20 files. With 25 archives, indexes 0-4 go and 20
                ' remain; the copy below makes 21.
                If Files.Length > 21 Then
                    Array.Sort(Files) 'file names contain date so this will sort by date
                    ' One failed delete stops the rest of this pass. The remaining files wait for
                    ' the next oversized check.
                    Try
                        For i = 0 To Files.Length - 21
                            KillFile(Files(i))
                            log("Age log file " & Files(i))
                        Next
                    Catch 'if one fails then no worries
                    End Try
                End If
                Try
                    ' The copy must come first. If it fails, the delete is skipped and the log
                    ' is kept.
                    IO.File.Copy(FileName, NewName)  'make a copy ready to be aged automatically above.  Note.. this add the 'copy' to the modified time.
                Catch
                    Exit Sub
                End Try
                Try
                    Kill(FileName)
                    log("Log File got too big and was re-created")
                Catch
                End Try
            End If
        Catch ex As Exception
            log("TestSizeofLog", ex, "Log File=" & FileName & " NewName=" & NewName)
        End Try
    End Sub

End Class
