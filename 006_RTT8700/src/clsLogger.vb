' Collects log text and byte records into per-file in-memory queues and writes them to numbered
' files in a configured directory, while also echoing text lines to an on-screen list. Each
' clsLogger creates a default CSV file logger, and every clslogFile started by any instance goes
' into one shared list, so flush, clean and close calls reach all of them. Writers only enqueue
' under a per-file lock. A periodic FlushAllLoggers call drains the queues to disk, and that is
' where a missing stream triggers ReStart and where day, size or time limits roll over to a new
' file. Files are named base_NNNN_yyMMddHHmmss.ext, which GetLastFileNumber, Clean and SplitFile
' rely on.
Option Compare Text
Option Explicit On

Imports System.IO

Public Class clsLogger
    ''' <summary>
    ''' The constructor creates this folder if it does not exist.
    ''' </summary>
    Dim Default_Path As String = My.Application.Info.DirectoryPath & "\logs"
    Dim m_Name As String
    Dim m_logToFile As Boolean = True
    Dim m_ListBox As ListBox
    Dim c_Log As clslogFile
    ''' <summary>
    ''' Shared, so every clsLogger instance adds to and iterates the same list; StopLogger,
    ''' FlushAllLoggers, CleanAllLoggers and CloseAllLoggers therefore act on loggers started by any
    ''' instance.
    ''' </summary>
    Private Shared c_Loggers As New List(Of clslogFile)
    Public Sub New(ByVal LoggerName As String, ByVal listBox As ListBox)
        If Directory.Exists(Default_Path) = False Then Directory.CreateDirectory(Default_Path)
        m_Name = LoggerName
        m_ListBox = listBox
        SetupDefaults(LogOpts)
        'Create Default Logger for this object
        c_Log = New clsLogger.clslogFile("log", "csv", Me, "Date,Time,Data")
        c_Loggers.Add(c_Log)
    End Sub
    Public Sub SetupDefaults(ByVal ht As Hashtable)
    End Sub
    Public Function StartCapLogger(ByVal Name As String) As clslogFile
        Dim pHeader As String
        ' The header is built from a hex string and kept as text; StartNewLogFile writes it with
        ' WriteHex only when a new file is still empty.
        pHeader = Build("D4C3B2A1 0200 0400 00000000 00000000 ffff0000 01000000")
        Dim l As New clslogFile(Name, "cap", Me, pHeader)
        c_Loggers.Add(l)
        Return l
    End Function
    ''' <summary>
    ''' Closes and removes only the first logger whose stored base name equals Name; if there is no
    ''' match, nothing happens.
    ''' </summary>
    Public Sub StopLogger(ByVal Name As String)
        For Each l As clslogFile In c_Loggers
            If l.m_BaseName = Name Then
                l.Close(True)
                Exit Sub
            End If
        Next
    End Sub
    Public Function StartCSVLogger(ByVal Name As String, ByVal Header As String, Optional ByVal Ext As String = "csv") As clslogFile
        Dim l As New clslogFile(Name, Ext, Me, Header)
        c_Loggers.Add(l)
        Return l
    End Function
    ''' <summary>
    ''' Cnt is passed on to each Flush, which also runs a ring-buffer clean whenever Cnt Mod 180 =
    ''' 0, so a caller passing an increasing tick count gets a clean every 180th call.
    ''' </summary>
    Public Sub FlushAllLoggers(ByVal Cnt As Long)
        For Each l As clslogFile In c_Loggers
            If Not l Is Nothing Then
                l.Flush(Cnt)
            End If
        Next
    End Sub
    Public Enum CleanType
        Aggressive
        Normal
        RGOnly
    End Enum
    ''' <summary>
    ''' RGOnly needs RG to be set; it cleans only loggers whose base name equals RG.m_CleanRGName
    ''' and uses Normal retention for them. The return value is the total number of files deleted.
    ''' </summary>
    Public Function CleanAllLoggers(ByVal Type As CleanType, Optional RG As clsRGTracer = Nothing) As Integer
        Dim Cnt As Integer = 0
        For Each l As clslogFile In c_Loggers
            If Type = CleanType.RGOnly Then
                If RG.m_CleanRGName = l.m_BaseName Then
                    Cnt += l.Clean(CleanType.Normal)
                End If
                Continue For
            End If
            Cnt += l.Clean(Type)
        Next
        Return Cnt
    End Function
    Public Sub CloseAllLoggers()
        For Each l As clslogFile In c_Loggers
            ' False keeps the list intact, because removing items from c_Loggers during this For
            ' Each would invalidate the enumeration.
            l.Close(False)
        Next
    End Sub

    Public Sub LogwithMsgBox(ByVal s As String)
        MsgBox(s, MsgBoxStyle.Information)
        Me.Log(s)
    End Sub

    Public Sub LogDebug(ByVal s As String)
        If LogOpts.Item("chkDisplayDebugs") Then
            Lg.Log(s)
        End If
    End Sub

    Public Sub LogMessage(ByVal s As String)
        If LogOpts.Item("chkDisplayMessages") Then
            Lg.Log(s)
        End If
    End Sub

    Public Delegate Sub SetLoggingCallBack(ByVal s As String)

    ''' <summary>
    ''' When called off the UI thread, this re-invokes itself on the list's thread, so the file
    ''' write and the list update always run there. File lines look like MM/dd,14:05:09-1234,"text".
    ''' </summary>
    Public Sub Log(ByVal s As String)
        If LogForm.List1.InvokeRequired Then
            Dim d As New SetLoggingCallBack(AddressOf Me.Log)
            LogForm.List1.Invoke(d, New Object() {s})
        Else
            If m_logToFile Then c_Log.WritetoLogFile(String.Format("{0:MM/dd},{0:HH:mm:ss-ffff},""{1}""", Now, s))
            With LogForm.List1
                .Items.Add(String.Format("{0:HH:mm:ss-ffff} - {1}", Now, s))
                If .Items.Count > 15 Then
                    ' Past 15 items, the view scrolls to show the last 15, unless frmMain reports
                    ' the mouse over the list.
                    If frmMain.MouseOnListBox = False Then LogForm.List1.TopIndex = LogForm.List1.Items.Count - 15
                End If
                ' Above 2000 entries, the list is emptied through LogClear.
                If LogForm.List1.Items.Count > 2000 Then LogClear()
            End With
        End If
    End Sub

    ''' <summary>
    ''' Writes a framed block through the string overload, so each part goes to both the list and
    ''' the file: routine, message, optional details, one line per stack-trace line and one line per
    ''' e.Data entry.
    ''' </summary>
    Public Sub Log(ByVal Routine As String, ByVal e As Exception, Optional ByVal Details As String = "")
        Dim Trace As String
        Dim Ent As System.Collections.DictionaryEntry

        Log("")
        Log("-------------------- Exception ----------------")
        Log("  Routine=" & Routine)
        Log("  Error=" & e.Message)
        If Details <> "" Then
            Log("  Details=" & Details)
        End If
        For Each Trace In Split(e.StackTrace, vbNewLine)
            Log(Trace)
        Next

        For Each Ent In e.Data
            Log(String.Format("  The key is '{0}' and the value is: {1}", Ent.Key, Ent.Value))
        Next
        Log("---------------- Exception Data End -------------")
        Log("")

    End Sub
    ''' <summary>
    ''' Writes one "key = value" line per entry; the ToString calls need every key and value to be
    ''' non-null.
    ''' </summary>
    Public Sub Log(ByVal ht As Hashtable)
        Dim Ent As System.Collections.DictionaryEntry
        For Each Ent In ht
            Lg.Log(Ent.Key.ToString & " = " & Ent.Value.ToString)
        Next
    End Sub

    ''' <summary>
    ''' The format follows String.Format composite rules, for example Log("{0} of {1}", 3, 5) logs
    ''' "3 of 5".
    ''' </summary>
    Public Sub Log(ByVal format As String, ByVal ParamArray values() As Object)
        Me.Log(String.Format(format, values))
    End Sub

    Public Sub LogOnce(ByVal s As String)
        ' A Static local in an instance method lives per clsLogger instance, so a message is
        ' logged once per instance. The list grows with each distinct string, and Contains
        ' compares case-sensitively despite Option Compare Text.
        Static Dim ht As New List(Of String)
        If ht.Contains(s) Then Exit Sub
        ht.Add(s)
        Log(s)
    End Sub
    ''' <summary>
    ''' Only enqueues the raw bytes on the given logger, with no timestamp and no list display.
    ''' </summary>
    Public Sub LogEtherealMessage(ByVal Logger As clslogFile, ByVal Message() As Byte)
        Logger.WritetoLogFile(Message)
    End Sub
    Public Sub LogStatusMessage(ByVal logger As clslogFile, ByVal Message As String)
        logger.WritetoLogFile(Message)
    End Sub

    Public Sub LogFileOnly(ByVal s As String)
        ' Unlike Log, the text is not quoted; it is passed through FixStr and never shown in the
        ' list.
        If m_logToFile Then c_Log.WritetoLogFile(String.Format("{0:MM/dd},{0:HH:mm:ss-ffff},{1}", Now, FixStr(s)))
    End Sub
    Public Sub LogClear()
        m_ListBox.Items.Clear()
        Lg.Log("The log view on the main form was cleared")
    End Sub
    ''' <summary>
    ''' Each instance owns one queue and at most one open stream. For the "cap" extension the queue
    ''' must hold only byte arrays; for any other extension it holds strings, because Flush casts by
    ''' extension.
    ''' </summary>
    Public Class clslogFile
        Public NoRestart As Boolean = False
        Dim m_BinStream As IO.FileStream
        Dim m_Lock As New Object
        Dim m_FullFileName As String = ""
        Dim m_FileNumber As Integer = 0
        Dim m_Queue As New Queue
        Public m_BaseName As String
        Dim m_BaseExt As String
        Public m_Header As String
        Dim m_BaseClass As clsLogger

        Public Function getQueueLength() As Integer
            Return m_Queue.Count
        End Function
        ''' <summary>
        ''' Above 250000 queued lines, a synchronous Flush runs first; the lock is re-entrant, so
        ''' Flush can take m_Lock again on this thread. The oldest entry is dropped only if that
        ''' flush throws.
        ''' </summary>
        Public Sub WritetoLogFile(ByVal s As String)
            Dim ex As Exception
            SyncLock m_Lock
                If m_Queue.Count > 250000 Then
                    Try
                        Me.Flush(1)
                    Catch ex
                        m_Queue.Dequeue()
                    End Try
                End If
                Try
                    m_Queue.Enqueue(s)
                Catch
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Same as the string overload, but the forced flush starts at 100000 queued arrays.
        ''' </summary>
        Public Sub WritetoLogFile(ByVal AR() As Byte)
            SyncLock m_Lock
                If m_Queue.Count > 100000 Then
                    Try
                        Me.Flush(1)
                    Catch
                        m_Queue.Dequeue()
                    End Try
                End If
                Try
                    m_Queue.Enqueue(AR)
                Catch
                End Try

            End SyncLock

        End Sub

        ''' <summary>
        ''' No file is opened here; the stream is created lazily when the first Flush finds queued
        ''' data and calls ReStart.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal FileExt As String, ByVal BaseClass As clsLogger, ByVal HeaderLine As String)
            m_BaseName = CleanName(Name)
            m_BaseExt = FileExt.ToLower
            m_BaseClass = BaseClass
            m_Header = HeaderLine
        End Sub
        Public Sub ParmsChanged()

        End Sub
        ''' <summary>
        ''' Matching files are sorted by name, so the zero-padded number orders them, and files are
        ''' deleted from the front while more than Keep remain. The open file is never deleted but
        ''' still counts. Example: 12 files, Keep 10: cnt 12 deletes the first, cnt 11 deletes the
        ''' second, then cnt 10 stops deleting. Aggressive keeps 0.
        ''' </summary>
        Public Function Clean(ByVal type As CleanType) As Integer
            'Remove all old logs of the same base name
            Dim Dir As String = ParmStr("txtCaptureDirectory", LogOpts, LogPath)
            If Directory.Exists(Dir) = False Then Dir = LogPath
            Dim fi() As String = Directory.GetFiles(Dir, m_BaseName & "*.*")
            Array.Sort(fi)
            Dim Keep As Integer = 0
            If type = CleanType.Normal Then
                If ParmBool("chkRingBuffer", LogOpts, False) Then
                    Keep = ParmInt("txtRingFiles", LogOpts, 0)
                Else
                    Keep = 10
                End If
            End If
            Dim cnt As Integer = fi.Length
            Dim delcnt As Integer = 0
            For Each f As String In fi
                If cnt > Keep AndAlso f <> m_FullFileName Then
                    Try
                        System.IO.File.Delete(f)
                        delcnt += 1
                    Catch
                    End Try
                End If
                cnt -= 1
            Next
            Clean = delcnt
        End Function
        ''' <summary>
        ''' Copies every matching file into Dir, overwriting existing copies; with Move it then
        ''' deletes each source except the file currently being written.
        ''' </summary>
        Public Function CopyMove(ByVal Dir As String, ByVal Move As Boolean) As Integer
            If Directory.Exists(Dir) = False Then
                Lg.Log("Directory " & Dir & " does not exist. Please - try again")
                Exit Function
            End If
            Dim BasDir As String = ParmStr("txtCaptureDirectory", LogOpts, LogPath)
            If Directory.Exists(BasDir) = False Then BasDir = LogPath
            Dim fi() As String = Directory.GetFiles(BasDir, m_BaseName & "*.*")
            Dim delcnt As Integer = 0
            Dim Op As String = CStr(IIf(Move, "Move", "Copy"))
            Lg.Log(Op & " Logs for RG=" & m_BaseName & " to """ & Dir & """")
            For Each f As String In fi
                Try
                    Dim m = My.Computer.FileSystem.GetFileInfo(f)
                    Lg.Log(Op & " " & m.Name)
                    If m.Exists Then m.CopyTo(Dir & "\" & m.Name, True)
                    If Move Then
                        If f <> m_FullFileName Then
                            m.Delete()
                        End If
                    End If
                Catch ex As Exception
                    Lg.Log("Error " & Op & " file=" & f & " err=" & ex.Message)
                End Try
            Next
            Return delcnt
        End Function
        ''' <summary>
        ''' Reads the number between "base_" and the next "_" in each file name, for example 42 from
        ''' name_0042_…, and returns the highest. It returns 0 when there are no files and 1 if any
        ''' step throws.
        ''' </summary>
        Public Function GetLastFileNumber() As Integer
            Try
                Dim Dir As String = ParmStr("txtCaptureDirectory", LogOpts, LogPath)
                If Directory.Exists(Dir) = False Then Dir = LogPath
                Dim fi() As String = Directory.GetFiles(Dir & "\", m_BaseName & "*.*")
                Dim lastno As Integer = 0
                For Each f As String In fi
                    Dim num As String = GetSubstr(f, m_BaseName & "_", "_")
                    If num <> "" Then
                        Dim x As Integer = CInt(num)
                        If x > lastno Then
                            lastno = x
                        End If
                    End If
                Next
                Return lastno
            Catch ex As Exception
                Lg.Log("Error during GetLastFileNumber err=" & ex.Message)
                Return 1
            End Try
        End Function
        ''' <summary>
        ''' Dequeues exactly the count present at entry, under the lock. If the stream is missing or
        ''' unwritable, ReStart opens a file and the sub exits, leaving the remaining entries queued
        ''' for the next call. Text is written one byte per character via Asc, followed by a
        ''' newline.
        ''' </summary>
        Public Sub Flush(ByVal Cnt As Long)
            Try
                SyncLock m_Lock
                    Dim l As String = ""
                    Dim LastIndex = m_Queue.Count - 1
                    Dim i As Integer
                    For i = 0 To LastIndex
                        If m_BinStream Is Nothing OrElse m_BinStream.CanWrite = False Then
                            Me.ReStart()
                            Exit Sub
                        End If
                        If m_BaseExt = "cap" Then
                            Dim AR() As Byte
                            AR = CType(m_Queue.Dequeue, Byte())
                            m_BinStream.Write(AR, 0, AR.Length)
                        Else
                            l = m_Queue.Dequeue.ToString & vbNewLine
                            For Each c As Char In l.ToCharArray
                                m_BinStream.WriteByte(CByte(Asc(c)))
                            Next
                        End If
                    Next
                    If m_BinStream IsNot Nothing AndAlso m_BinStream.CanWrite Then m_BinStream.Flush()
                    ' On rollover, the stream is closed but not cleared, so ReStart takes its
                    ' first branch and always picks a new numbered file. Clearing the registry
                    ' entry stops a later resume of the old name.
                    If RestartNeeded() Then
                        If Not IsNothing(m_BinStream) Then
                            m_BinStream.Close()
                        End If
                        SaveSetting(AppName, "Logging_File", m_BaseName, "")
                        Me.ReStart()
                    End If
                End SyncLock
                ' Ring-buffer pruning runs outside the lock, and only when Cnt is a multiple of
                ' 180.
                If Cnt Mod 180 = 0 Then
                    If ParmBool("chkRingBuffer", LogOpts, False) Then
                        Me.Clean(CleanType.Normal)
                    End If
                End If
            Catch ex As Exception
                Lg.Log("Error Flushing log name=" & m_BaseName & " err=" & ex.Message & "  src=" & ex.Source)
            End Try
        End Sub

        Public Sub Close(ByVal RemoveList As Boolean)
            If RemoveList Then c_Loggers.Remove(Me)
            ' Drains the queue into the open stream before it is closed.
            Me.Flush(1)
            If Not IsNothing(m_BinStream) Then
                m_BinStream.Close()
            End If
        End Sub
        ''' <summary>
        ''' The counter is seeded once from the highest existing number and then only increments.
        ''' Example: highest file 0042 gives 0043 with the current yyMMddHHmmss. Once the counter is
        ''' past 9999, it resets to 1 and then increments, so the next name uses 0002.
        ''' </summary>
        Private Function GetNextFile() As String
            ' This will always return the next available filename without any lock therefore the file itself should never be used 
            ' last file number 
            If m_FileNumber = 0 Then m_FileNumber = GetLastFileNumber()

            If Val(m_FileNumber) > 9999 Then m_FileNumber = 1
            m_FileNumber += 1

            'check UNC/network path doesnt exist
            Dim Dir As String = ParmStr("txtCaptureDirectory", LogOpts, LogPath)
            If Not Directory.Exists(Dir) Then Dir = LogPath

            Dim FileName As String = IO.Path.Combine(Dir, m_BaseName & "_" & Format(m_FileNumber, "0000") & "_" & Format(Now, "yyMMddHHmmss") & "." & m_BaseExt)
            Return FileName
        End Function
        ''' <summary>
        ''' Needs exactly three "_"-separated parts, so a "_" elsewhere in the name fails. It
        ''' returns False on success and True on failure. The 12-digit stamp is rearranged as chars
        ''' 6-11 into HH:mm:ss and 2-5 and 0-1 into MM\dd\yy before conversion to Date.
        ''' </summary>
        Public Function SplitFile(ByVal FileName As String, ByRef BaseName As String, ByRef Count As String, ByRef [Date] As Date) As Boolean
            Try
                Dim f() As String = Split(FileName, "_")
                If f.Length <> 3 Then
                    Throw New Exception("FileName invalid")
                End If
                Dim p1() As String = Split(f(2), ".")
                Dim f3 As String = p1(0)
                Dim C() As Char = f3.ToCharArray
                f3 = CStr(C(6)) & CStr(C(7)) & ":" & CStr(C(8)) & CStr(C(9)) & ":" & CStr(C(10)) & CStr(C(11))
                f3 = f3 & "  " & CStr(C(2)) & CStr(C(3)) & "\" & CStr(C(4)) & CStr(C(5)) & "\" & CStr(C(0)) & CStr(C(1))
                [Date] = CType(Format(f3, ""), Date)
                BaseName = f(0)
                Count = f(1)
                Return False
            Catch ex As Exception
                Lg.Log("Split File for fn=" & FileName & " failed with err=" & ex.Message)
                Return True
            End Try
        End Function
        Public Sub ReStart(ByVal NewHeader As String)
            ' The new header is written only if the next file opened is empty.
            m_Header = NewHeader
            Me.ReStart()
        End Sub
        ''' <summary>
        ''' An open stream is always closed and replaced by the next numbered file. With no stream,
        ''' cap and txt loggers take the next number, skipping once if that name exists. Other
        ''' extensions resume the file remembered in the registry, as long as it still exists and
        ''' sits in the current capture directory.
        ''' </summary>
        Public Sub ReStart()
            'Decide on a new file to write the next data too
            Dim FileName As String
            If Not IsNothing(m_BinStream) Then
                If m_BinStream.CanWrite Then Me.Flush(1)
                m_BinStream.Close()
                m_BinStream = Nothing
                FileName = GetNextFile()
            ElseIf m_BaseExt = "cap" Or m_BaseExt = "txt" Then
                'Dont use registry to get last file no - just get next one
                FileName = GetNextFile()
                If IO.File.Exists(FileName) Then
                    FileName = GetNextFile()
                End If
            Else
                FileName = GetSetting(AppName, "Logging_File", m_BaseName, "")
                If FileName = "" Then
                    FileName = GetNextFile()
                ElseIf IO.File.Exists(FileName) = False Then
                    FileName = GetNextFile()
                Else
                    Dim fpathReg As String = IO.Path.GetDirectoryName(FileName)
                    Dim fpathParm As String = ParmStr("txtCaptureDirectory", LogOpts, LogPath)
                    If fpathReg <> fpathParm Then
                        FileName = GetNextFile()
                    End If
                End If
            End If
            ' Remembers the chosen name per base name, so another start of a csv logger can append
            ' to it.
            SaveSetting(AppName, "Logging_File", m_BaseName, FileName)
            StartNewLogFile(FileName)
        End Sub

        Public Sub StartNewLogFile(ByVal FileName As String)
            SyncLock m_Lock
                If m_BinStream Is Nothing Then
                    Try
                        ' Append mode lets a resumed file keep its contents. The header is written
                        ' only when the length is zero, so a resumed file gets no second header.
                        ' If opening fails, m_BinStream stays Nothing and the next Flush tries
                        ' ReStart again.
                        m_BinStream = New IO.FileStream(FileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                        m_FileCreateTime = Now
                        m_FullFileName = FileName
                        If FileLen(FileName) = 0 AndAlso m_Header <> "" Then
                            If m_BaseExt = "cap" Then
                                WriteHex(m_BinStream, m_Header)
                            Else
                                For Each c As Char In (m_Header & vbNewLine).ToCharArray
                                    m_BinStream.WriteByte(CByte(Asc(c)))
                                Next
                            End If
                        End If
                    Catch ex As Exception
                        Lg.LogDebug(ex.ToString)
                    End Try
                End If
            End SyncLock
            If Lg IsNot Nothing Then
                Lg.LogDebug("Next Logger File=" & FileName)
            End If
        End Sub
        ''' <summary>
        ''' Set on every open, including a resumed file; the minute-based rollover counts from it.
        ''' </summary>
        Dim m_FileCreateTime As Date


        ''' <summary>
        ''' LastTime is per instance. The first check after the calendar day changes returns True.
        ''' The size limit is megabytes × 1,000,000, so 5 means 5,000,000 bytes.
        ''' </summary>
        Public Function RestartNeeded() As Boolean
            Static Dim LastTime As Date = Now

            If m_FullFileName = "" Then Return False
            If NoRestart Then Return False
            If GetDay(Now) <> GetDay(LastTime) Then
                LastTime = Now
                Return True 'Log file wants to be a new one every day - To help with sorting
            End If
            LastTime = Now
            Dim fl As Long = FileLen(m_FullFileName)
            If LogOpts("chkNextMegabytes") Then
                Dim Limit As Long = CLng(Val(LogOpts("txtNextFileMegs"))) * 1000 * 1000
                If fl > Limit Then Return True
            End If
            ' With the minute option on, a csv file over 500000 bytes rolls over regardless of
            ' elapsed time. Other files that size roll over if the clock is earlier than their
            ' creation time or the deadline is more than two hours away in either direction.
            If LogOpts("chkNextFileMinutes") Then
                Dim mins As Integer = CInt(Val(LogOpts("txtNextFileMinutes")))
                ' this is the number of minutes that a file is allowed to accumulate
                Dim FN As Date = DateAdd(DateInterval.Minute, mins, m_FileCreateTime)
                Dim SecsUntilNextFile As Long = DateDiff(DateInterval.Second, Now, FN)
                If fl > 500000 Then
                    If m_BaseExt = "csv" Then
                        ' return true both in the case of an RG Logger and a condition logger
                        Return True
                    Else
                        'We are testing for either the time on this EMS machine has been changed 
                        'or DST has kicked in.
                        If Now < m_FileCreateTime Or Math.Abs(SecsUntilNextFile) > (3600 * 2) Then
                            Lg.Log("Time On Host changed will force a File Restart d=" & Format(FN, "MM/dd hh:mm:ss") & " i=" & mins & " m_file=" & Format(m_FileCreateTime, "MM/dd hh:mm:ss"))
                            Return True
                        End If
                    End If
                End If
                ' A cap file rolls over once the deadline has passed and it holds more than 500
                ' bytes; for example, 60 minutes from a 10:00 creation, a 600-byte file rolls over
                ' at 11:01.
                If Now > FN And m_BaseExt = "cap" Then
                    If fl > 500 Then Return True
                End If
            End If
            Return False
        End Function

    End Class

End Class
