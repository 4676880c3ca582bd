' Buffers timestamped log lines in a shared in-memory StringBuilder and periodically drains it to
' a log file and, when a ListBox is attached, to that ListBox. Logging methods only append to the
' buffer under a lock on it, while Flush, called with a running counter, decides on each call
' whether to drain. Close writes whatever remains. The LogOnce overloads suppress repeated
' messages using lists that reset daily. When the file passes a size limit it is copied to a
' timestamped name, older copies are pruned, and the file is deleted so the next append starts it
' fresh.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text


Public Class clsLogger

    Public FileName As String
    Private c_Directory As String  ' directory where to write File
    Private c_ListBox As ListBox
    Private c_LogOnceList As New List(Of String)
    Private c_LogOncePattern As New List(Of String)
    Private c_data As New StringBuilder  ' In memory data
    ''' <summary>
    ''' Separate day markers let the plain and the pattern LogOnce lists reset independently of each
    ''' other.
    ''' </summary>
    Private c_LogOnceDayPattern As Date = GetDay(Now)
    Private c_LogOnceDay As Date = GetDay(Now)

    Sub New(ByVal ListBox As ListBox, ByVal Filename As String)
        Me.FileName = Filename
        c_Directory = IO.Path.GetDirectoryName(Filename)  ' directory where to write File
        c_ListBox = ListBox
        If c_ListBox IsNot Nothing Then
            ' Lets several lines be selected at once, for example before Copy.
            c_ListBox.SelectionMode = SelectionMode.MultiExtended
        End If
    End Sub

    Public Sub Flush(ByVal Count As Long)  ' write the internal buffers to the files

        Dim Data As String, a As String

        Try
            ' Odd counts do nothing. With a ListBox the buffer drains on every even count. Without
            ' one it also needs Count Mod 5 = 0, so it drains only on 10, 20, 30 and so on.
            If Count Mod 2 = 1 Then Return

            If c_ListBox IsNot Nothing Then
                If Not c_data.Length = 0 Then
                    ' Text is copied and cleared under the same lock, so lines logged from other
                    ' threads between ToString and Remove are not lost. The file and ListBox work
                    ' then runs outside the lock.
                    SyncLock c_data
                        Data = c_data.ToString
                        c_data.Remove(0, c_data.Length)
                    End SyncLock

                    With c_ListBox
                        For Each a In Split(Data, vbCrLf)
                            ' Skips the empty piece after the final vbCrLf and lines starting with
                            ' "-". LogFileOnly produces those lines, so they reach the file but
                            ' not the display.
                            If Not a.Equals("") And Not a.StartsWith("-") Then
                                c_ListBox.Items.Add(a)
                            End If
                        Next
                        File.AppendAllText(Me.FileName, Data)
                        ' Scrolls so the last ten items stay in view.
                        If .Items.Count > 10 Then .TopIndex = .Items.Count - 10
                        If .Items.Count > 2000 Then
                            ClearVisibleLog()
                        End If
                    End With
                End If
            ElseIf Count Mod 5 = 0 AndAlso Not c_data.Length = 0 Then
                SyncLock c_data
                    Data = c_data.ToString
                    c_data.Remove(0, c_data.Length)
                End SyncLock
                ' If the directory is missing, the drained text is not written anywhere.
                If Directory.Exists(c_Directory) Then File.AppendAllText(Me.FileName, Data)
            End If

            ' The size check runs on multiples of 60, such as 60 and 120, whether or not anything
            ' was drained.
            If Count Mod 60 = 0 Then
                TestSizeofLog(Me.FileName)
            End If
        Catch ex As Exception
            log("Flush", ex, "File=" + Me.FileName)
        End Try

    End Sub

    Sub Copy()
        CopylstBoxtoClipboard(c_ListBox)
    End Sub

    Sub View()
        If IO.File.Exists(Me.FileName) Then
            modMono.Shell("notepad """ & Me.FileName & """", AppWinStyle.NormalFocus, False, -1)
        Else
            log("Error --  Could not Find File " + FileName)
        End If
    End Sub

    Sub ViewVisible()
        ' For a file named AppName & ".log", this gives "log-" & AppName & "-snap.txt" in the same
        ' folder.
        Dim FileName As String = Me.FileName.Replace(AppName & ".log", "log-" & AppName & "-snap.txt")
        ListBoxtoFile(c_ListBox, FileName)
        modMono.Shell("notepad """ & FileName & """", AppWinStyle.NormalFocus, False, -1)
    End Sub

    Sub EraseLog()
        ' The file is recreated by the next AppendAllText, and this message lands in it.
        Kill(Me.FileName)
        log("The log was erased and recreated")
    End Sub

    Sub ClearVisibleLog()
        c_ListBox.Items.Clear()
        lg.log("The Displayed log was cleared")
    End Sub

    Sub log(ByVal s As String)
        SyncLock c_data
            c_data.Append(Format(Now, "MM-dd HH:mm:ss-ffff") & " -- " & s & vbCrLf)
        End SyncLock
    End Sub

    Sub LogDiff(ByVal s As String, ByVal s_old As String, ByVal s_new As String)
        ' Under Option Compare Text, strings differing only in case count as equal here and are
        ' not logged.
        If s_old = s_new Then Exit Sub
        Dim a As String = ""
        ' Compares only up to the shorter length, using 1-based positions. For example, "abc"
        ' versus "abd" reports position 3, and extra trailing characters are never listed.
        For i As Integer = 1 To CInt(IIf(s_old.Length < s_new.Length, s_old.Length, s_new.Length))
            If Not Mid(s_old, i, 1) = Mid(s_new, i, 1) Then
                a += Format(i, " ###")
            End If
        Next
        lg.log(s.Trim + " diffs at " + a + " Old=" + Dump16(s_old) + vbCrLf + "New=" + Dump16(s_new))
    End Sub

    Sub logAr(ByVal s As String, ByVal Ar As String())
        Dim b As String
        s = s + " cnt=" & CStr(Ar.Length) & " -> "
        For Each b In Ar
            s = s + b + ","
        Next
        log(RemoveLast(s))
    End Sub

    Sub LogLines(ByVal s As String)
        Dim a As String
        For Each a In Split(s, vbCrLf)
            lg.log(a)
        Next
    End Sub

    Sub log(ByVal format As String, ByVal ParamArray values() As Object)
        lg.log(String.Format(format, values))
    End Sub

    Sub LogFileOnly(ByVal s As String)
        SyncLock c_data
            ' The leading "-" is what makes Flush keep this line out of the ListBox.
            c_data.Append(Format(Now, "-MM-dd HH:mm:ss-ffff") & " -- " & s & vbCrLf)
        End SyncLock
    End Sub

    Sub LogOnce(ByVal s As String)
        ' only log once/day
        If GetDay(Now) > c_LogOnceDay Then
            c_LogOnceDay = GetDay(Now)
            c_LogOnceList.Clear()
        End If
        ' Contains uses ordinary string equality, so case matters here even under Option Compare
        ' Text.
        If c_LogOnceList.Contains(s) Then Exit Sub

        ' After 201 entries, the next new message dumps the list as warnings and clears it. That
        ' message is logged but not added, so it can appear again.
        If c_LogOnceList.Count > 200 Then
            log("Warning -- Log Once list cleared due to size > 200")
            For Each a As String In c_LogOnceList
                log("Warning -- Once " & a)
            Next
            c_LogOnceList.Clear()
        Else
            c_LogOnceList.Add(s)
        End If
        log(s)
    End Sub

    Sub LogOnce(ByVal s As String, ByVal Pattern As String)
        ' only log once/day

        If GetDay(Now) > c_LogOnceDayPattern Then
            c_LogOnceDayPattern = GetDay(Now)
            c_LogOncePattern.Clear()
        End If
        ' Duplicates are judged by Pattern, not by the message, so different messages sharing a
        ' pattern log once per day.
        If c_LogOncePattern.Contains(Pattern) Then Exit Sub

        If c_LogOncePattern.Count > 200 Then
            log("Warning -- Log Once Pattern list cleared due to size > 200")
            c_LogOncePattern.Clear()
        Else
            c_LogOncePattern.Add(Pattern)
        End If
        log(s)
    End Sub

    Sub LogOnce(ByVal Count As Integer, ByVal s As String)
        Static n As Integer
        ' The Static counter persists between calls, so only calls where n is 0, Count, 2×Count
        ' and so on are considered. A Count of 0 throws on Mod. This overload shares c_LogOnceList
        ' but never resets it by day itself.
        If n Mod Count = 0 Then
            If c_LogOnceList.Contains(s) Then Exit Sub
            c_LogOnceList.Add(s)
            log(s)
        End If
        n += 1

    End Sub

    Sub log(ByVal ht As Hashtable)
        ' Entries come out in Hashtable enumeration order, which is not insertion order.
        For Each de As DictionaryEntry In ht
            lg.log(de.Key.ToString + " = " + de.Value.ToString)
        Next
    End Sub

    Sub LogSplit(ByVal s As String, ByVal C As Char, ByVal CharsPerLine As Integer)
        Dim l As String = ""
        For Each a As String In s.Split(C)
            ' The length is checked before a piece is added, so a line can exceed CharsPerLine by
            ' one piece. For example, with a limit of 5, "ab;cd;ef" logs "ab, cd, " then "ef, ".
            If l.Length > CharsPerLine Then
                log(l)
                l = ""
            End If
            l += a + ", "
        Next
        log(l)
    End Sub

    Sub LogDebug(ByVal s As String)
        If MasterOptions.BoolOpt("DebugMode") Then
            lg.log(s)
        End If
    End Sub

    Sub Analyse()

        Dim a As String
        If IO.File.Exists(Me.FileName) Then
#If Not CONFIG = "Mono" Then

            ' only if not mono
            Dim ana As New clsLogAnalysis(Me.FileName)

            log("The log has " & CStr(ana.Exceptions()) & " Exceptions and " & CStr(ana.Errors()) & " Errors")
            a = Me.FileName.Replace(AppName & ".log", "log-" & AppName & "-snap.txt")
            ana.AnalyzeLog(a, True, 5)
            modMono.Shell("notepad """ & a & """", AppWinStyle.NormalFocus, False, -1)
            ana = Nothing
#End If
        End If
    End Sub

    Sub Close()
        SyncLock c_data
            ' The buffer is cleared even when the file does not exist, so that text is dropped.
            If IO.File.Exists(Me.FileName) Then IO.File.AppendAllText(Me.FileName, c_data.ToString)
            c_data.Remove(0, c_data.Length)
        End SyncLock
    End Sub

    Private Sub TestSizeofLog(ByVal FileName As String)
        ' The limit is in bytes and is compared with FileLen.
        Dim NewShortName As String = "", l_MaxSizeMB As Integer = 4000000  ' 4 MB default
        Dim ar As String()
        Dim d_name As String

        Try
            If Not IO.File.Exists(FileName) Then Return

            If FileLen(FileName) > l_MaxSizeMB Then

                d_name = Path.GetDirectoryName(FileName) + DirSep
                NewShortName = d_name & AppName & "_" & Format(Now, "yyyyMMddHHmmss") & ".log"
                ar = Directory.GetFiles(d_name, AppName & "_*.log")
                ' The names embed yyyyMMddHHmmss, so sorting puts the oldest first. For example,
                ' with 22 copies, indices 0 through 11 are deleted and the newest 10 remain.
                If ar.Length > 21 Then
                    Array.Sort(ar)
                    ' A failure on one deletion silently stops the remaining deletions.
                    Try
                        For idx As Integer = 0 To ar.Length - 11
                            KillFile(ar(idx))
                            log("Age log file " & ar(idx))
                        Next
                    Catch
                    End Try
                End If
                Try    ' save old file
                    ' Copy and delete fail independently. If the copy fails, the delete is
                    ' skipped and the log is kept.
                    File.Copy(FileName, NewShortName)
                Catch exCopy As Exception
                    log("Error -- Could not save log " & FileName & " to " & NewShortName & ": " & exCopy.Message)
                    Return
                End Try
                Try
                    Kill(FileName)
                    log("Log File got too big and was re-created")
                Catch
                End Try
            End If
        Catch ex As Exception
            log("TestSizeofLog", ex, "Log File=" & FileName & " NewName=" & NewShortName)
        End Try

    End Sub


End Class
