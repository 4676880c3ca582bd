' Shared helpers for a trace-collecting desktop tool. They keep a timestamped log in the main
' form's list and in a text file, store window and grid-column layout, build hex and printable
' dumps, and clean strings and numbers. They also reach an Access-format database over one shared
' OLE DB connection, move tables to and from CSV, read gzip files and find byte patterns and IP
' addresses in packet buffers. Option Compare Text makes every VB string comparison and Select
' Case range in this module ignore case, while .NET methods such as Contains, Equals and EndsWith
' still compare exactly. OpenDB must run before any routine that uses dbConn, and Logform must be
' set before Log runs, because Log asks it whether to marshal onto the UI thread.
Option Compare Text

Imports System.Data
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Imports System.Net
Module modGeneral

    ''' <summary>
    ''' Folder of the running executable; the log file and its rotated copy are written here.
    ''' </summary>
    Public AppPath As String = My.Application.Info.DirectoryPath
    ''' <summary>
    ''' Executable name without extension; used as the application key for every setting read or
    ''' saved through modMono.
    ''' </summary>
    Public AppName As String = IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath)

    ''' <summary>
    ''' Settings come back as strings and CBool turns them into flags, so a stored value CBool
    ''' cannot parse makes the module fail to initialize.
    ''' </summary>
    Public OptDebug As Boolean = CBool(modMono.GetSetting(AppName, "Options", "Debug", "False"))
    Public OptAllCalls As Boolean = CBool(modMono.GetSetting(AppName, "Options", "AllCalls", "True"))

    ''' <summary>
    ''' The leading slash lets it be appended straight to AppPath. This same string object is also
    ''' the lock that serializes file appends in Log and LogFileOnly.
    ''' </summary>
    Public LogFile As String = "/ph_log.txt"
    Public LogDateFormat As String = "MM/dd/yy HH:mm:ss"
    ''' <summary>
    ''' Used for DateTime columns in InitDGVDT. GetDateFromFN switches to day.month.year order when
    ''' this pattern contains a dot.
    ''' </summary>
    Public StdDateFormat As String = "MM/dd/yy hh:mm:ss tt"
    ''' <summary>
    ''' Formatting a DateTime with this pattern and parsing it back drops the time of day, which is
    ''' how toDay and GetDay get midnight.
    ''' </summary>
    Public DBDateFormat As String = "yyyy-MM-dd"
    Public DBTimeFormat As String = "yyyy-MM-dd HH:mm:ss"
    Public DateFormat As String = "MM/dd/yyyy"
    ''' <summary>
    ''' Groups thousands with commas; used for the memory figure that DeCompressgz logs.
    ''' </summary>
    Public Const StdNumberWithCommaFormat As String = "#,0."
    ''' <summary>
    ''' Chunk size for each Read in ReadAllBytesToStream.
    ''' </summary>
    Private Const BuffSize As Integer = 1000000
    ''' <summary>
    ''' Form whose thread owns the log list; Log checks InvokeRequired on it, so it must be assigned
    ''' before the first Log call.
    ''' </summary>
    Public Logform As frmMain
    Public LastTime As DateTime
    ''' <summary>
    ''' Returned by the dated GetHighDate and GetLowDate overloads when their query finds no row.
    ''' </summary>
    Public NullDate As DateTime = CDate("1/1/1980")
    Public DirSep As Char = Path.DirectorySeparatorChar

    ''' <summary>
    ''' Single connection used by every database helper in this module; OpenDB creates and opens it.
    ''' </summary>
    Public dbConn As OleDbConnection

    Delegate Sub SetLoggingCallBack(ByVal s As String)

    ''' <summary>
    ''' Appends a line stamped to ten-thousandths of a second to the on-screen list and to the log
    ''' file. Off the UI thread it re-invokes itself with the raw message, so the stamp is taken
    ''' again on the UI thread. Any exception from Invoke is swallowed, so a failed marshal never
    ''' reaches a worker thread.
    ''' </summary>
    Public Sub Log(ByVal s As String)
        Dim str As String = Format(Now, "MM-dd HH:mm:ss-ffff") & " -- " & s
        If Logform.InvokeRequired Then
            Dim d As New SetLoggingCallBack(AddressOf Log)
            Try
                ' Passes s, not str, so the UI-thread call builds its own timestamp instead of
                ' stamping twice.
                Logform.Invoke(d, New Object() {s})
            Catch
            End Try
        Else
            With frmMain.lstLog
                .Items.Add(str)
                ' Scrolls so the newest ten entries stay visible; with 25 items TopIndex becomes
                ' 15.
                If .Items.Count > 10 Then
                    .TopIndex = .Items.Count - 10
                End If
                ' Past 2000 entries the list is emptied. LogClear then logs one line itself, so
                ' the list restarts with that notice, which is also written to the file.
                If .Items.Count > 2000 Then
                    LogClear()
                End If
            End With
            ' Serializes appends from Log and LogFileOnly on any thread so lines from different
            ' callers do not interleave.
            SyncLock LogFile
                Try
                    ' A failed write is dropped, so the entry still shows in the list and the
                    ' caller gets no exception.
                    System.IO.File.AppendAllText(AppPath + LogFile, str & ControlChars.CrLf)
                Catch e As Exception
                    str = str
                Finally
                End Try
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Same stamp and file as Log but never touches the UI, so it needs no marshalling and can run
    ''' from any thread before Logform exists.
    ''' </summary>
    Public Sub LogFileOnly(ByVal s As String)
        Dim str As String = Format(Now, "MM-dd HH:mm:ss-ffff") & " -- " & s
        SyncLock LogFile
            Try
                System.IO.File.AppendAllText(AppPath + LogFile, str & ControlChars.CrLf)
            Catch e As Exception
                str = str
            Finally
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' The Static list lasts for the life of the process and holds every message already logged.
    ''' List.Contains uses String.Equals, so the match is exact and case-sensitive despite Option
    ''' Compare Text.
    ''' </summary>
    Public Sub LogOnce(ByVal s As String)
        Static LogOnceCache As New List(Of String)
        If LogOnceCache.Contains(s) Then Exit Sub
        LogOnceCache.Add(s)
        Log(s)
    End Sub

    ''' <summary>
    ''' Composite-format overload; Log("{0} rows", 5) logs "5 rows".
    ''' </summary>
    Public Sub Log(ByVal format As String, ByVal ParamArray values() As Object)
        Log(String.Format(format, values))
    End Sub

    ''' <summary>
    ''' Writes a framed block for an exception: routine, message, optional details, every stack
    ''' frame and every Data entry. Each piece goes out through Log as its own stamped line.
    ''' </summary>
    Public Sub Log(ByVal Routine As String, ByVal e As Exception, Optional ByVal Details As String = "")
        Log("")
        Log("-------------------- Exception ----------------")
        Log("  Routine=" & Routine)
        Log("  Error=" & e.Message)
        If Details <> "" Then Log("  Details=" & Details)
        Dim s As String
        Dim de As DictionaryEntry
        ' Splitting on NewLine gives each stack frame its own log line.
        For Each s In Split(e.StackTrace, ControlChars.NewLine, , CompareMethod.Text)
            Log(s)
        Next
        For Each de In e.Data
            Log(String.Format("  The key is '{0}' and the value is: {1}", de.Key, de.Value))
        Next
        Log("---------------- Exception Data End -------------")
        Log("")
    End Sub


    ''' <summary>
    ''' Passes every message to Log regardless of OptDebug.
    ''' </summary>
    Public Sub LogDebug(ByVal s As String)
        Log(s)
    End Sub

    ''' <summary>
    ''' One "key = value" line per entry; a Nothing value makes ToString throw.
    ''' </summary>
    Public Sub Log(ByVal ht As Hashtable)
        Dim de As DictionaryEntry
        For Each de In ht
            Log(de.Key.ToString & " = " & de.Value.ToString)
        Next
    End Sub

    ''' <summary>
    ''' Touches the list control directly, so it must run on the UI thread; Log only calls it from
    ''' its UI-thread branch.
    ''' </summary>
    Public Sub LogClear()
        frmMain.lstLog.Items.Clear()
        Log("The log was cleared")
    End Sub

    ''' <summary>
    ''' Logs nothing when the strings match, and under Option Compare Text "ABC" and "abc" count as
    ''' matching. Otherwise it lists the 1-based positions where Mid finds different characters,
    ''' each added as " n" through Format, then hex dumps both strings with Dump16.
    ''' </summary>
    Public Sub LogDiff(ByVal s As String, ByVal s_old As String, ByVal s_new As String)
        If s_old = s_new Then Exit Sub
        Dim DifAt As String = ""
        For i As Integer = 1 To CInt(IIf(s_old.Length < s_new.Length, s_old.Length, s_new.Length)) - 1
            If Mid(s_old, i, 1) <> Mid(s_new, i, 1) Then DifAt = DifAt & Format(i, " ###")
        Next
        Log(s.Trim & " diffs at " & DifAt & " Old=" & Dump16(s_old) & ControlChars.NewLine & "New=" & Dump16(s_new))
    End Sub

    ''' <summary>
    ''' Splits s on C and joins the pieces back with ", ". A log line is flushed once the collected
    ''' text exceeds CharsPerLine, checked before each new piece, so a line can overrun the limit by
    ''' one piece. With "a;b;c", ';' and a limit of 2, "a, " (3 characters) is flushed before "b" is
    ''' added.
    ''' </summary>
    Public Sub LogSplit(ByVal s As String, ByVal C As Char, ByVal CharsPerLine As Integer)
        Dim SubStr As String = ""
        For Each t As String In s.Split(C)
            If SubStr.Length > CharsPerLine Then
                Log(SubStr)
                SubStr = ""
            End If
            SubStr = SubStr & t & ", "
        Next
        Log(SubStr)
    End Sub

    ''' <summary>
    ''' Rotates the log once it passes 3,000,000 bytes: delete the old backup, copy the current file
    ''' to ph_log-prev.txt, then delete the current file. Each step ignores its own errors, so a
    ''' failed delete does not stop the copy.
    ''' </summary>
    Public Sub AgeLogFile(ByVal cnt As Long)
        If Not File.Exists(AppPath & LogFile) Then Exit Sub
        If FileLen(AppPath & LogFile) > 3000000 Then
            Try
                Kill(AppPath & "/ph_log-prev.txt")
            Catch
            End Try
            Try
                System.IO.File.Copy(AppPath & LogFile, AppPath & "/ph_log-prev.txt")
            Catch
            End Try
            Try
                Kill(AppPath & LogFile)
                ' This Log call re-creates the file through AppendAllText, so the new log begins
                ' with this notice.
                Log("Log File got too big and was re-created")
            Catch
            End Try
        End If
    End Sub


    ''' <summary>
    ''' The parameter named File hides the IO.File class inside this method, which is why the call
    ''' is written fully qualified.
    ''' </summary>
    Public Sub AppendtoFile(ByVal File As String, ByVal Data As String)
        System.IO.File.AppendAllText(File, Data & ControlChars.CrLf)
    End Sub

    ''' <summary>
    ''' Saves size and position only in the Normal state, so closing while maximized or minimized
    ''' keeps the last restored bounds. The section key defaults to the form's Name.
    ''' </summary>
    Public Sub SaveFormParms(ByVal frm As Form, Optional ByVal Name As String = "")
        If Name = "" Then
            Name = frm.Name
        End If

        If frm.WindowState = FormWindowState.Normal Then
            modMono.SaveSetting(AppName, Name, "Width", CStr(frm.Width))
            modMono.SaveSetting(AppName, Name, "Height", CStr(frm.Height))
            modMono.SaveSetting(AppName, Name, "Top", CStr(frm.Top))
            modMono.SaveSetting(AppName, Name, "Left", CStr(frm.Left))
        End If
    End Sub

    ''' <summary>
    ''' Reads back what SaveFormParms stored, with 500x500 at 0,0 for missing keys. If any stored
    ''' value is not numeric, CInt throws and all four properties are reset to those defaults, even
    ''' ones that were read correctly.
    ''' </summary>
    Public Sub RestoreFormParms(ByVal frm As Form, Optional ByVal Name As String = "")
        If Name = "" Then
            Name = frm.Name
        End If
        With frm
            Try
                .Width = CInt(modMono.GetSetting(AppName, Name, "Width", "500"))
                .Height = CInt(modMono.GetSetting(AppName, Name, "Height", "500"))
                .Top = CInt(modMono.GetSetting(AppName, Name, "Top", "0"))
                .Left = CInt(modMono.GetSetting(AppName, Name, "Left", "0"))
            Catch te As Exception
                .Width = 500
                .Height = 500
                .Top = 0
                .Left = 0
            End Try
        End With
    End Sub

    Public Function Version() As String
        Dim v As Version = My.Application.Info.Version
        Return v.Major & "." & v.Minor & "." & v.Build & "-" & v.Revision
    End Function

    ''' <summary>
    ''' One row per 16 characters, each led by its zero-based offset as four hex digits. The result
    ''' starts with a newline so the block begins on its own line, and empty input gives "No Data".
    ''' </summary>
    Public Function Dump16(ByVal s As String) As String
        Dim result As String = ControlChars.NewLine
        If s.Length = 0 Then Return "No Data"
        For i As Integer = 1 To s.Length Step 16
            ' A row takes the full-width branch only when more characters follow it. For 20
            ' characters, the row at offset 0000 is full and the one at 0010 holds 4 padded
            ' characters. A string of exactly 16 characters takes the padded branch, where padding
            ' adds nothing.
            If i + 16 <= s.Length Then
                result = result & Right("0000" & Hex(i - 1), 4) & ": " & Dump(Mid(s, i, 16)) & ControlChars.NewLine
            Else
                result = result & Right("0000" & Hex(i - 1), 4) & ": " & Dump(Mid(s, i), True) & ControlChars.NewLine
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Each character becomes two hex digits and a space, so 16 characters fill 48 columns,
    ''' followed by the text with control and non-ASCII characters shown as dots. PAD fills a short
    ''' final row out to 48 so its text lines up with full rows.
    ''' </summary>
    Public Function Dump(ByVal s As String, Optional ByVal PAD As Boolean = False) As String
        Dim result As String = ""
        Dim TextResult As String = ""
        For Each C As Char In s.ToCharArray
            result &= Right("0" & Hex(Asc(C)), 2) & " "
            If C < " " Or C >= Chr(127) Then
                TextResult &= "."
            Else
                TextResult &= C
            End If
        Next
        If PAD And result.Length < 48 Then result &= Space(48 - result.Length)
        result &= TextResult
        Return result
    End Function

    ''' <summary>
    ''' Hex of Length bytes starting at Start, then the same bytes as text, with bytes below 32 or
    ''' from 128 up shown as dots. If the range runs past the array, the exception is logged and
    ''' only the hex built so far is returned, without the text part.
    ''' </summary>
    Public Function DumpAr(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, Optional ByVal IncludeText As Boolean = True) As String
        Dim s As String = ""
        Dim s2 As String = ""
        Dim i As Integer
        Try
            For i = Start To Start + Length - 1
                s &= Right("0" & Hex(ar(i)), 2) & " "
                If ar(i) < 32 Or ar(i) >= 128 Then
                    s2 &= "."
                Else
                    s2 &= Chr(ar(i))
                End If
            Next
            If IncludeText Then
                s &= s2
            End If
        Catch e As Exception
            Log("DumpAR -> Unable to display entire ar res=" & s)
            s = s
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Returns only the printable form of s. Characters below space or above Chr(127) become dots,
    ''' and Chr(127) itself is kept.
    ''' </summary>
    Public Function DumpStr(ByVal s As String) As String
        Dim dec As Integer
        Dim ret As String = ""
        Dim Printable As String = ""
        For i As Integer = 1 To Len(s)
            dec = (dec + Asc(Mid(s, i, 1))) And 255
            ' s(i - 1) is zero-based while Mid is 1-based, so both refer to the same character.
            If s(i - 1) < " "c Or s(i - 1) > Chr(127) Then
                Printable &= "."
            Else
                Printable &= Mid(s, i, 1)
            End If
        Next i
        ret &= Printable
        Return ret
    End Function

    ''' <summary>
    ''' Keeps only the last two hex digits, so 0x1AB gives "AB"; Hex4 does the same with four.
    ''' </summary>
    Public Function Hex2(ByVal i As Integer) As String
        Return Right("00" & Hex(i), 2)
    End Function

    Public Function Hex4(ByVal i As Integer) As String
        Return Right("0000" & Hex(i), 4)
    End Function

    ''' <summary>
    ''' Values of 256 or more give 0 instead of overflowing; "1FF" (511) returns 0. Text with no hex
    ''' digits also gives 0.
    ''' </summary>
    Public Function HextoByte(ByVal s As String) As Byte
        Dim l As Long = HextoLong(s)
        If l < 256 Then
            Return CByte(l)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Builds the value one digit at a time and skips any other character. "0x1F" works out as 0,
    ''' 'x' skipped, 1, then 1*16+15 = 31. More than 15 significant digits overflow Long and throw.
    ''' </summary>
    Public Function HextoLong(ByVal s As String) As Long
        HextoLong = 0
        For Each C As Char In s.ToCharArray
            If CStr(C) >= "0" And CStr(C) <= "9" Then
                HextoLong = HextoLong * 16 + Val(C)
            ElseIf CStr(C) >= "A" And CStr(C) <= "F" Then
                ' Option Compare Text makes "a" to "f" fall inside this range too, so the
                ' character is upper-cased before the arithmetic.
                HextoLong = HextoLong * 16 + Asc(Char.ToUpperInvariant(C)) - Asc("A") + 10
            ElseIf CStr(C) >= "a" And CStr(C) <= "f" Then
                HextoLong = HextoLong * 16 + Asc(C) - Asc("a") + 10
            End If
        Next
    End Function

    ''' <summary>
    ''' Keeps the length: every character outside space to '~' becomes a dot, so a tab between "a"
    ''' and "b" gives "a.b".
    ''' </summary>
    Public Function ToPrintable(ByVal s As String) As String
        Dim ret As String = ""
        For i As Integer = 0 To s.Length - 1
            If s(i) >= " "c And s(i) <= "~"c Then
                ret &= s.Substring(i, 1)
            Else
                ret &= "."
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Drops non-printable characters instead of marking them but keeps CR and LF, so line breaks
    ''' survive; "a", tab, "b", CRLF gives "ab" plus CRLF.
    ''' </summary>
    Public Function ToDisplayable(ByVal s As String) As String
        Dim ret As String = ""
        For i As Integer = 0 To s.Length - 1
            If s(i) >= " "c And s(i) <= "~"c Then ret &= s.Substring(i, 1)
            If s.Substring(i, 1) = vbCr Then ret &= vbCr
            If s.Substring(i, 1) = vbLf Then ret &= vbLf
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Opens tracedata.mdb in the executable folder through the Jet 4.0 OLE DB provider. Each call
    ''' creates a new connection object and stores it in dbConn.
    ''' </summary>
    Public Sub OpenDB()
        Dim dbc As String = My.Application.Info.DirectoryPath & "\tracedata.mdb"
        dbConn = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbc & ";Persist Security Info=False")
        dbConn.Open()
    End Sub

    ''' <summary>
    ''' Drops the table if present, ignoring the error when it is absent, then creates it from the
    ''' column definitions in fields. {"Id INTEGER", "Name TEXT"} builds "CREATE TABLE T ( Id
    ''' INTEGER, Name TEXT);".
    ''' </summary>
    Public Sub CreateDB(ByVal Table As String, ByVal fields() As String)
        Dim SQL As String = "DROP TABLE " & Table
        Dim dbCmd As OleDbCommand = New OleDbCommand(SQL, dbConn)
        Try
            dbCmd.ExecuteNonQuery()
        Catch

        End Try
        SQL = "CREATE TABLE " & Table & " ("
        For Each F As String In fields
            SQL = SQL & " " & F & ","
        Next
        ' Replaces the trailing comma with the closing parenthesis; with an empty fields array
        ' this removes the "(" instead, and the statement fails.
        SQL = SQL.Substring(0, SQL.Length - 1) & ");"
        dbCmd = New OleDbCommand(SQL, dbConn)
        dbCmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Returns False and logs the statement on any failure instead of throwing.
    ''' </summary>
    Public Function ExecuteSQL(ByVal SQL As String) As Boolean
        Dim dbCmd As OleDbCommand = New OleDbCommand(SQL, dbConn)
        Try
            dbCmd.ExecuteNonQuery()
            Return True
        Catch
            Log("Failed to Execute SQL=" & SQL)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Collects column 0 of every row returned; database NULLs come back as DBNull, and query
    ''' errors propagate to the caller.
    ''' </summary>
    Public Function DBColumntoArray(ByVal SQL As String) As ArrayList
        Dim da As New OleDbDataAdapter(SQL, dbConn)
        Dim dt As New DataTable
        da.Fill(dt)
        Dim ar As New ArrayList
        For Each row As DataRow In dt.Rows
            ar.Add(row(0))
        Next
        dt.Dispose()
        da.Dispose()
        Return ar
    End Function


    ''' <summary>
    ''' Maps each column name to its value in the first row only; an empty result gives an empty
    ''' Hashtable.
    ''' </summary>
    Public Function DBRowtoHashTable(ByVal SQL As String) As Hashtable
        Dim da As New OleDbDataAdapter(SQL, dbConn)
        Dim dt As New DataTable
        da.Fill(dt)
        Dim ht As New Hashtable
        For Each row As DataRow In dt.Rows
            For Each col As DataColumn In dt.Columns
                ht.Add(col.ColumnName, row(col))
            Next
            Exit For
        Next
        dt.Dispose()
        da.Dispose()
        Return ht
    End Function

    ''' <summary>
    ''' SELECT INTO with a predicate that is never true creates ToTable with FromTable's columns and
    ''' copies no rows; it fails if ToTable already exists.
    ''' </summary>
    Public Sub DBCopyTable(ByVal FromTable As String, ByVal ToTable As String)
        Dim dbCmd As OleDbCommand = New OleDbCommand("Select * into " & ToTable & " from " & FromTable & " where 1 = 0", dbConn)
        dbCmd.ExecuteNonQuery()
    End Sub

    Public Sub DBDeleteAllRows(ByVal Table As String)
        Dim dbCmd As OleDbCommand = New OleDbCommand("Delete * from " & Table, dbConn)
        dbCmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Leaves NewTable existing and empty, either by clearing an existing table or by creating it
    ''' from MasterTable's structure.
    ''' </summary>
    Public Sub DBNewTableFromMaster(ByVal NewTable As String, ByVal MasterTable As String)
        Dim dbCmd As OleDbCommand
        If dbDoesTableExist(NewTable) Then
            dbCmd = New OleDbCommand("Delete * from " & NewTable, dbConn)
        Else
            'Create SQL statement to create a new table
            dbCmd = New OleDbCommand("Select * into " & NewTable & " from " & MasterTable & " where 1 = 0", dbConn)
        End If
        dbCmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Runs a query that returns no rows; any error, including a missing table, counts as "does not
    ''' exist". The reader is closed so the shared connection is free for the next command.
    ''' </summary>
    Public Function dbDoesTableExist(ByVal Table As String) As Boolean
        Try
            Dim dbCmd As OleDbCommand = New OleDbCommand("select * from " & Table & " where 1 <> 1", dbConn)
            Dim rd As OleDbDataReader = dbCmd.ExecuteReader
            rd.Close()
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

    Public Function GetRecordCount(ByVal Table As String) As Long
        Dim cmd As New OleDbCommand("SELECT COUNT(*) FROM " & Table, dbConn)
        cmd.CommandType = CommandType.Text
        Dim rc As Long = CType(cmd.ExecuteScalar(), Long)
        Return rc
    End Function

    ''' <summary>
    ''' A positive Size is an ordinary Substring. A negative Size gives the length as its magnitude
    ''' and is clipped to the end of the string: "abcdef" with Start 2 gives "cd" for -2 and "cdef"
    ''' for -10, where Substring(Start) is used.
    ''' </summary>
    Function PHPSubstring(ByVal S As String, ByVal Start As Integer, ByVal Size As Integer) As String
        If Size < 0 Then
            If S.Length < 0 - Size + Start Then
                Return S.Substring(Start)
            End If
            Return S.Substring(Start, 0 - Size)
        End If
        Return S.Substring(Start, Size)
    End Function

    ''' <summary>
    ''' Reader-based grid fill. The whole statement is lower-cased, quoted literals included, and
    ''' every "select", subqueries too, becomes "select top 5000", which caps the rows shown. A bad
    ''' statement shows a message box and leaves the grid unchanged.
    ''' </summary>
    Public Sub SetDBGrid1(ByVal DGrid As DataGridView, ByVal SQL As String)
        Dim t As New clsProgramTimer("SetDBGrid Reader")
        SQL = SQL.ToLower.Replace("select", "select top 5000")
        Dim dbCmd As OleDbCommand = New OleDbCommand(SQL & " ", dbConn)
        Dim dbReader As OleDbDataReader
        Try
            dbReader = dbCmd.ExecuteReader
        Catch
            MsgBox("Invalid SQL Statement SQL=" & SQL)
            Exit Sub
        End Try
        Dim dt As New DataTable
        Log("SetDBGrid SQL=" & SQL)
        dt.Load(dbReader)
        Log("Read " & dt.Rows.Count & " rows with SQL=" & SQL)
        DGrid.DataSource = dt
        SetGridParms(DGrid)
        ' FixupDateColumns
        For Each Col As DataGridViewColumn In DGrid.Columns
            ' LastIndexOf above 0 means "time" must come after the first character: "StartTime"
            ' gets the millisecond format, "TimeStamp" does not.
            If Col.HeaderText.ToLower.LastIndexOf("time") > 0 Then
                Col.DefaultCellStyle.Format = "M-d HH:mm:ss-fff"
            End If
        Next
        t.Finished()
    End Sub

    ''' <summary>
    ''' Adapter-based version of SetDBGrid1. It logs a bad statement instead of showing a box,
    ''' formats time columns without milliseconds and gives the grid focus.
    ''' </summary>
    Public Sub SetDBGrid(ByVal DGrid As DataGridView, ByVal SQL As String)
        SQL = SQL.ToLower.Replace("select", "select top 5000")
        Dim t As New clsProgramTimer("SetDBGrid Adapter")
        Dim dbCmd As OleDbCommand = New OleDbCommand(SQL, dbConn)
        Dim adapter As New OleDbDataAdapter
        adapter.SelectCommand = dbCmd
        Dim ds As New DataTable
        ' Invariant locale so the table's culture-dependent sorting and comparisons do not depend
        ' on the machine's regional settings.
        ds.Locale = CultureInfo.InvariantCulture
        ' Replaces the adapter set up above; both use dbCmd as their select command.
        adapter = New OleDbDataAdapter(dbCmd)
        Try
            adapter.Fill(ds)
        Catch
            Log("Invalid SQL Statement SQL=" & SQL)
            Exit Sub
        End Try
        Log("SetDBGrid SQL=" & SQL & " rows=" & ds.Rows.Count)
        DGrid.DataSource = ds            'Load dataset into the grid
        SetGridParms(DGrid)
        ' FixupDateColumns
        For Each Col As DataGridViewColumn In DGrid.Columns
            If Col.HeaderText.ToLower.LastIndexOf("time") > 0 Then
                Col.DefaultCellStyle.Format = "M-d HH:mm:ss"
            End If
        Next
        DGrid.Focus()
        Dim rc As Long = ds.Rows.Count
        Log("Finished SetDBGrid Rows=" & rc)
        t.Finished()
    End Sub

    ''' <summary>
    ''' Stores each column's width under the current user's registry, in a key per grid name with
    ''' one value per column name; CreateSubKey opens the key or creates it.
    ''' </summary>
    Public Sub SaveGridParms(ByVal dg As DataGridView)
        Dim k As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\TraceDump\GridWidth\" & dg.Name)
        For Each col As DataGridViewColumn In dg.Columns
            k.SetValue(col.Name, col.Width)
        Next
        k.Close()
    End Sub

    ''' <summary>
    ''' Reads back widths saved by SaveGridParms; columns with no stored width get 200.
    ''' </summary>
    Public Sub SetGridParms(ByVal dg As DataGridView)
        Dim k As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\TraceDump\GridWidth\" & dg.Name)
        For Each col As DataGridViewColumn In dg.Columns
            col.Width = CInt(k.GetValue(col.Name, 200))
        Next
        k.Close()
    End Sub

    ''' <summary>
    ''' Retries the write until it succeeds or the user picks Cancel, in which case the file is left
    ''' unwritten and no error is raised.
    ''' </summary>
    Public Sub CheckWriteAllText(ByVal FileName As String, ByVal s As String)
        Do
            Try
                System.IO.File.WriteAllText(FileName, s)
                Exit Do
            Catch
                If MsgBox("Can not Write Counts - Get out of Excel", MsgBoxStyle.RetryCancel) = MsgBoxResult.Cancel Then
                    Exit Do
                End If
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Text after the first case-insensitive match of StartStr, or "" when it is absent; "a_b_c"
    ''' with "_" gives "b_c".
    ''' </summary>
    Public Function GetSubstr(ByVal s As String, ByVal StartStr As String) As String
        Dim SPos As Integer = InStr(s, StartStr, CompareMethod.Text)
        If SPos = 0 Then
            Return ""
        End If
        SPos = SPos + StartStr.Length
        Return Mid(s, SPos)
    End Function

    ''' <summary>
    ''' Text between StartStr and the next EndStr after it. The second InStr has no compare
    ''' argument, so it also follows Option Compare Text. "x=12;y" with "x=" and ";": SPos is 3,
    ''' EPos is 5, giving "12". An EndStr that is not found gives "", not the rest of the string.
    ''' </summary>
    Public Function GetSubstr(ByVal s As String, ByVal StartStr As String, ByVal EndStr As String) As String
        Dim SPos As Integer = InStr(s, StartStr, CompareMethod.Text)
        If SPos = 0 Then
            Return ""
        End If
        SPos = SPos + StartStr.Length
        If EndStr = "" Then
            Return Mid(s, SPos)
        End If
        Dim EPos As Integer = InStr(SPos, s, EndStr)
        If EPos = 0 Then
            Return ""
        End If
        Return Mid(s, SPos, EPos - SPos)
    End Function

    ''' <summary>
    ''' Deletes FileName if present and returns True. If the delete fails, the user can retry; on
    ''' Cancel the caller's variable is replaced by a free "-001" style name from GetSimilarFileName
    ''' and False is returned.
    ''' </summary>
    Public Function KillFile(ByRef FileName As String) As Boolean
        Do
            Try
                If File.Exists(FileName) Then
                    Kill(FileName)
                End If
                Exit Do
            Catch e As Exception
                Dim s As String = "Unable to Access File " & FileName & " Please get out of Excel/Wireshark/Ethereal"
                s &= ControlChars.NewLine & "If you choose to cancel a file of similar will be created"
                s &= ControlChars.NewLine & "Results may not be consistent"
                If MsgBox(s, MsgBoxStyle.RetryCancel, "Error Accessing File") = MsgBoxResult.Cancel Then
                    FileName = GetSimilarFileName(FileName)
                    Return False
                End If
            End Try
        Loop
        Return True
    End Function

    ''' <summary>
    ''' When the write fails, KillFile either deletes the blocking file or, on Cancel, changes this
    ''' method's FileName to a free similar name, and the loop then writes again.
    ''' </summary>
    Public Sub WriteExcelFile(ByVal FileName As String, ByVal s As String)
        Do
            Try
                System.IO.File.WriteAllText(FileName, s)
                Exit Do
            Catch ee As Exception
                KillFile(FileName)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Empty input gives "" instead of a Substring error.
    ''' </summary>
    Public Function RemoveLast(ByVal s As String) As String
        If s.Length < 1 Then Return ""
        Return s.Substring(0, s.Length - 1)
    End Function

    ''' <summary>
    ''' Drops the last Number characters; ("abc", 2) gives "a", and a string shorter than Number
    ''' gives "".
    ''' </summary>
    Public Function RemoveLast(ByVal s As String, ByVal Number As Integer) As String
        If s.Length < Number Then Return ""
        Return s.Substring(0, s.Length - Number)
    End Function

    ''' <summary>
    ''' Keeps only ASCII space through '~', dropping control and non-ASCII characters.
    ''' </summary>
    Public Function RemoveJunk(ByVal s As String) As String
        Dim sb As New StringBuilder(1024)
        For Each c In s.ToCharArray
            If c >= " "c And c <= "~"c Then sb.Append(c)
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Keeps letters, digits, space and - + ( ) &lt; &gt;, and drops everything else, so "a.b_c"
    ''' gives "abc".
    ''' </summary>
    Public Function Clean(ByVal s As String) As String
        Dim ret As String = ""
        For Each C As Char In s.ToCharArray
            Select Case C
                Case "A" To "Z", "a" To "z"
                Case "0" To "9"
                Case "-", "+", "(", ")", "<", ">", " "
                Case Else
                    Continue For
            End Select
            ret &= C
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Keeps ASCII space through '~'; everything else is dropped, not replaced.
    ''' </summary>
    Public Function CleanPrintable(ByVal s As String) As String
        Dim ret As String = ""
        For Each C As Char In s.ToCharArray
            Select Case C
                Case " " To "~"
                    ret &= C
                Case Else
            End Select
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Makes a value safe for one CSV field: commas become semicolons, double quotes single quotes,
    ''' and LF becomes " | " unless IncludeLineFeed. Other control characters, CR included, and
    ''' anything outside ASCII are dropped. "a,b" CR LF "c" gives "a;b | c". Trim runs after the
    ''' optional quotes are added, so spaces inside the quotes are kept.
    ''' </summary>
    Function CleanCSV(ByVal s As String, Optional ByVal AddQuotes As Boolean = False, Optional ByVal IncludeLineFeed As Boolean = False) As String
        If s.Length = 0 Then Return ""
        Dim sb As New Text.StringBuilder
        If AddQuotes Then sb.Append("""")
        For Each C As Char In s.ToCharArray
            Select Case AscW(C)
                Case 32 To 126
                    If C = "," Then C = ";"
                    If C = """" Then C = "'"
                    sb.Append(C)
                Case 10
                    If Not IncludeLineFeed Then
                        sb.Append(" | ")
                    Else
                        sb.Append(C)
                    End If
            End Select
        Next
        If AddQuotes Then sb.Append("""")
        Return sb.ToString.Trim
    End Function

    ''' <summary>
    ''' First listed install path that exists, else the bare program name.
    ''' </summary>
    Public Function GetWireShark() As String
        Dim files() As String = {"C:\Program Files\WireShark\WireShark.exe", "C:\Program Files\Ethereal\Ethereal.exe", "C:\WireShark\WireShark.exe"}
        For Each F As String In files
            If File.Exists(F) Then Return F
        Next
        Return "wireshark"
    End Function
    ''' <summary>
    ''' First listed program path that exists, or "" when none is found.
    ''' </summary>
    Public Function GetExcel() As String
        Dim files() As String = {"C:\Program Files\Microsoft Office\OFFICE11\excel.exe", "C:\WINDOWS\system32\Notepad.exe"}
        For Each F As String In files
            If File.Exists(F) Then Return F
        Next
        Return ""
    End Function

    ''' <summary>
    ''' First tool location that exists, local before network; "" tells Run_DataAnalysisTool the
    ''' tool is missing.
    ''' </summary>
    Public Function GetDatTool() As String
        Dim files() As String = {"c:\Program Files\Siemens\dat.jar", "c:\Program Files\Siemens\dat\dat.jar", "\\toolserver.example\HIPATH8000\Public\Tools\DAT\dat.jar"}
        For Each F As String In files
            If File.Exists(F) Then Return F
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Control is a "|"-separated list of "Name,Width,Type" specs, each needing all three fields.
    ''' Types: I Int32, L Int64, D DateTime, R Double; any other letter leaves the default string
    ''' column. "Time,-120,D|Msg,100,S" gives a fixed 120-pixel date column and a Msg column that
    ''' fills the rest. With no grid only the table is prepared.
    ''' </summary>
    Public Sub InitDGVDT(ByVal Control As String, ByVal DT As DataTable, ByVal DGV As DataGridView, Optional ByVal SortColumn As String = "", Optional ByVal SortDirection As String = "Asc")
        ' Initial DataTable from control to set types
        Dim Parts() As String
        Dim Part As String
        For Each c As String In Control.Split(CChar("|"))
            Part = c
            Parts = Part.Split(CChar(","))
            ' Columns already in DT keep their type, so the function can be called again on a
            ' table that already has them.
            If Not DT.Columns.Contains(Parts(0)) Then
                DT.Columns.Add(Parts(0))
                If Parts(2) = "I" Then DT.Columns(Parts(0)).DataType = GetType(System.Int32)
                If Parts(2) = "L" Then DT.Columns(Parts(0)).DataType = GetType(System.Int64)
                If Parts(2) = "D" Then DT.Columns(Parts(0)).DataType = GetType(System.DateTime)
                If Parts(2) = "R" Then DT.Columns(Parts(0)).DataType = GetType(System.Double)
            End If
        Next
        If DGV Is Nothing Then Exit Sub
        Dim Width As Integer
        With DGV
            .ReadOnly = True
            .DataSource = DT            'Load dataset into the grid
            .AllowUserToAddRows = False
            .MultiSelect = True
            For Each Part In Control.Split(CChar("|"))
                Parts = Part.Split(CChar(","))
                Width = CInt(Parts(1))
                If Parts(2) = "D" Then .Columns(Parts(0)).DefaultCellStyle.Format = StdDateFormat
                If Parts(2) = "R" Then .Columns(Parts(0)).DefaultCellStyle.Format = "0.##"
                ' A positive width is a fill weight shared with the other fill columns; zero or a
                ' negative width sets a fixed pixel width of its magnitude.
                If Width > 0 Then
                    .Columns(Parts(0)).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    .Columns(Parts(0)).FillWeight = Width
                Else
                    .Columns(Parts(0)).Width = -Width
                End If
            Next
            If SortColumn <> "" Then
                Dim col As DataGridViewColumn = .Columns(SortColumn)
                ' "Asc", in any case under Option Compare Text, sorts ascending; any other value
                ' sorts descending.
                If SortDirection = "Asc" Then
                    col.HeaderCell.SortGlyphDirection = SortOrder.Ascending
                    .Sort(col, ListSortDirection.Ascending)
                Else
                    col.HeaderCell.SortGlyphDirection = SortOrder.Descending
                    .Sort(col, ListSortDirection.Descending)
                End If
            End If
        End With

    End Sub

    ''' <summary>
    ''' Copies sizing and cell style column by column by index from OrigDGV, so both grids must show
    ''' the same columns in the same order and OrigDGV needs at least as many.
    ''' </summary>
    Public Sub InitDGVfromDGV(ByVal NewDGV As DataGridView, ByVal DT As DataView, ByVal OrigDGV As DataGridView)
        With NewDGV
            .ReadOnly = True
            .DataSource = DT            'Load dataset into the grid
            .AllowUserToAddRows = False
            .MultiSelect = True
            For i As Integer = 0 To .Columns.Count - 1
                .Columns(i).AutoSizeMode = OrigDGV.Columns(i).AutoSizeMode
                .Columns(i).FillWeight = OrigDGV.Columns(i).FillWeight
                .Columns(i).DefaultCellStyle = OrigDGV.Columns(i).DefaultCellStyle
            Next
        End With
    End Sub

    ''' <summary>
    ''' Digits only; "12-ab3" gives "123".
    ''' </summary>
    Public Function CleanNum(ByVal s As String) As String
        Dim ret As String = ""
        For Each C As Char In s.ToCharArray
            Select Case C
                Case "0" To "9"
                    ret &= C
            End Select
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Any non-digit character, including a sign or decimal point, gives 0. Empty text or more than
    ''' 7 digits also gives 0, which keeps CInt from overflowing: "123" gives 123, "12a" and
    ''' "12345678" give 0.
    ''' </summary>
    Public Function GetVal(ByVal s As String) As Integer
        Dim ret As String = ""
        For Each C As Char In s.ToCharArray
            Select Case C
                Case "0" To "9"
                    ret &= C
                Case Else
                    Return 0
            End Select
        Next
        If ret.Length > 7 Or ret.Length = 0 Then Return 0
        Return CInt(ret)
    End Function

    ''' <summary>
    ''' Blank or unconvertible text gives 0, and so does Nothing, because s.Trim throws inside the
    ''' Try. CInt rounds to even, so "2.5" gives 2 and "3.5" gives 4.
    ''' </summary>
    Public Function StrtoInt(ByVal s As String) As Integer
        Try
            If s.Trim = "" Then
                Return 0
            End If
            Return CInt(s)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Same as StrtoInt but for Long.
    ''' </summary>
    Public Function StrtoLong(ByVal s As String) As Long
        Try
            If s.Trim = "" Then
                Return 0
            End If
            Return CLng(s)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Title is matched ignoring case, as Option Compare Text applies to the = test.
    ''' </summary>
    Public Sub DeleteTab(ByVal TabC As TabControl, ByVal Title As String)
        For Each Tab As TabPage In TabC.TabPages
            If Tab.Text = Title Then
                TabC.TabPages.Remove(Tab)
            End If
        Next
    End Sub

    ''' <summary>
    ''' When several pages match, the last one is left selected.
    ''' </summary>
    Public Sub SelectTab(ByVal TabC As TabControl, ByVal Title As String)
        For Each Tab As TabPage In TabC.TabPages
            If Tab.Text = Title Then
                TabC.SelectedTab = Tab
            End If
        Next
    End Sub

    ''' <summary>
    ''' Looks for digits after "raw." up to the next dot, then between the first two dots. If that
    ''' text is not numeric, it takes the last underscore field before ".cap". A 14-digit stamp is
    ''' read as 4-digit year then five 2-digit fields, a 12-digit one with a 2-digit year. Anything
    ''' CDate cannot parse falls back to the file's creation time, or to modAnalyzeCAP.ToDate(0)
    ''' when the file is missing.
    ''' </summary>
    Public Function GetDateFromFN(ByVal fn As String) As DateTime
        Dim timestr As String = GetSubstr(fn, "raw.", ".")
        If timestr.Trim = "" Then timestr = GetSubstr(fn, ".", ".")
        Dim DateFormat As String
        If Not IsNumeric(timestr) Then
            timestr = GetSubstr(fn, "_", ".cap")
            ' Drops the field after the first underscore, and the loop keeps only text after the
            ' last one. "x_y_12.cap" gives "y_12" and then "12"; a name with a single underscore
            ' ends up empty and uses the fallback.
            If timestr.Trim <> "" Then timestr = GetSubstr(timestr, "_")
            Do While timestr.Contains("_")
                timestr = GetSubstr(timestr, "_")
            Loop
        End If
        If timestr.Trim = "" Then
            If File.Exists(fn) Then
                Return File.GetCreationTime(fn)
            Else
                Return modAnalyzeCAP.ToDate(0)
            End If
        End If
        DateFormat = "$2/$3/$1 $4:$5:$6"
        ' A dot in StdDateFormat switches the rebuilt text to day.month.year so CDate reads it in
        ' that order.
        If StdDateFormat.Contains(".") Then DateFormat = "$3.$2.$1 $4:$5:$6"
        If timestr.Length = 14 Then
            timestr = Regex.Replace(timestr, "(\d{4})(\d{2})(\d{2})(\d{2})(\d{2})(\d{2})", DateFormat)
        End If
        If timestr.Length = 12 Then
            timestr = Regex.Replace(timestr, "(\d{2})(\d{2})(\d{2})(\d{2})(\d{2})(\d{2})", DateFormat)
        End If
        Try
            Return CDate(timestr)
        Catch e As Exception
            If File.Exists(fn) Then
                Return File.GetCreationTime(fn)
            Else
                Return modAnalyzeCAP.ToDate(0)
            End If
        End Try
    End Function

    ''' <summary>
    ''' DateTime compared with Nothing means DateTime.MinValue, so only that value gives "". Any
    ''' exception also gives "".
    ''' </summary>
    Public Function GetTimeStrFromFN(ByVal fn As String, ByVal DateFormat As String) As String
        Try
            Dim dt As DateTime = GetDateFromFN(fn)
            If dt <> Nothing Then
                Return Format(dt, DateFormat)
            Else
                Return ""
            End If
        Catch
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Tries "name-001.ext" through "name-999.ext" in the same folder and returns the first that
    ''' does not exist, so "c:\t\a.csv" first tries "c:\t\a-001.csv". If all 999 exist it shows an
    ''' error and End stops the whole application.
    ''' </summary>
    Public Function GetSimilarFileName(ByVal FileName As String) As String
        Dim Dir As String = IO.Path.GetDirectoryName(FileName)
        Dim Ext As String = IO.Path.GetExtension(FileName)
        Dim Name As String = IO.Path.GetFileNameWithoutExtension(FileName)
        Dim DirSep As String = IO.Path.DirectorySeparatorChar.ToString
        For i As Integer = 1 To 999
            FileName = Dir & DirSep & Name & "-" & Format(i, "000") & Ext
            If Not File.Exists(FileName) Then
                Log("Due to user cancelling of the function the program will use file=" & FileName & " instead")
                Return FileName
            End If
        Next
        Log("Could not find file -- program will stop")
        MsgBox("Unable to find file", MsgBoxStyle.Critical, "Program Error")
        End
    End Function

    ''' <summary>
    ''' Only bytes 32 to 122 count as text, so '{', '|', '}' and '~' fail the test. An empty range
    ''' is True, and a range past the array throws.
    ''' </summary>
    Public Function isText(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer) As Boolean
        For i As Integer = Start To Start + Length - 1
            If ar(i) < 32 Or ar(i) > 122 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Shows the first entry as the text; an empty array throws at ar(0).
    ''' </summary>
    Public Sub ArtoCmb(ByVal ar() As String, ByVal cmb As ComboBox)
        cmb.Items.Clear()
        For Each s As String In ar
            cmb.Items.Add(s)
        Next
        cmb.Text = ar(0)
    End Sub

    Public Function ParmstoAr(ByVal ParamArray ar() As String) As String()
        Return ar
    End Function

    Public Sub SelectAll(ByVal lst As ListBox, ByVal SelectFlag As Boolean)
        With lst
            For i As Integer = 0 To .Items.Count - 1
                .SetSelected(i, SelectFlag)
            Next
        End With
    End Sub

    ''' <summary>
    ''' Builds candidates by putting each suffix in place of "*" in FileName and returns the first
    ''' that does not exist. When all exist it deletes the oldest file by last-write time among
    ''' every file matching the pattern and returns that name for reuse. Any failure returns "".
    ''' </summary>
    Public Function GetNextFile(ByVal Directory As String, ByVal FileName As String, ByVal PossibleNames() As String) As String
        For Each s As String In PossibleNames
            Dim NewFN As String = Directory & "/" & Replace(FileName, "*", s)
            If Not File.Exists(NewFN) Then Return NewFN
        Next
        Try
            Dim DT As DataTable = DirectorytoDT(Directory, FileName)
            ' Ascending last-write order puts the oldest file in ds(0).
            Dim ds() As DataRow = DT.Select("", "LastWrite ASC")
            Dim fn As String = ds(0)("File").ToString
            Kill(fn)
            Return fn
        Catch e As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The loop includes Number, so the default of 5 gives six suffixes, "-0000" to "-0005".
    ''' </summary>
    Public Function GetNextFile(ByVal Directory As String, ByVal FileName As String, Optional ByVal Number As Integer = 5) As String
        Dim ss As New List(Of String)
        For i As Integer = 0 To Number
            ss.Add("-" & Format(i, "0000"))
        Next
        Return GetNextFile(Directory, FileName, ss.ToArray)
    End Function

    ''' <summary>
    ''' Lists files matching the FileName pattern. The LastRead column is filled with creation time
    ''' and LastWrite with last-write time.
    ''' </summary>
    Function DirectorytoDT(ByVal Directory As String, ByVal FileName As String) As DataTable
        Dim DT As New DataTable

        DT.Columns.Add("File", GetType(System.String))
        DT.Columns.Add("LastRead", GetType(System.DateTime))
        DT.Columns.Add("LastWrite", GetType(System.DateTime))
        For Each str As String In IO.Directory.GetFiles(Directory, FileName)
            DT.Rows.Add(str, IO.File.GetCreationTime(str), IO.File.GetLastWriteTime(str))
        Next
        Return DT
    End Function

    ''' <summary>
    ''' Reads a CSV file to DataTable
    ''' </summary>
    Public Function CSVtoDT(ByVal FileName As String, ByVal Control As String) As DataTable
        ' The whole file is split on CRLF, so a file with bare LF line ends is read as one header
        ' line. With no Control the header alone names the columns. Otherwise Control specs are
        ' matched to header cells by position: a name mismatch is only logged, and types I, S and
        ' D are applied. Any exception is logged and the table built so far is returned.
        Dim DT As New DataTable

        Log("CSVtoDT File=" & FileName)

        Try
            Dim DataArray() As String = Split(System.IO.File.ReadAllText(FileName), vbCrLf, , CompareMethod.Text)

            Dim Col As String
            Dim Cols() As String

            If Control = "" Then
                For Each Col In DataArray(0).Split(CChar(","))
                    If Col.Length <> 0 Then
                        DT.Columns.Add(Col)
                    End If
                Next
            Else
                Dim Parts() As String = Control.Split(CChar("|"))
                Dim ControlCols() As String = DataArray(0).Split(CChar(","))
                For n As Integer = 0 To Parts.Length - 1
                    Cols = Parts(n).Split(CChar(","))
                    If ControlCols(n).Length <> 0 Then
                        DT.Columns.Add(ControlCols(n))
                    End If
                    If Cols(0) <> ControlCols(n) Then
                        Log("CSVtoDT Control doesn't match CSV -- Control=" & Cols(0) & " CSV=" & ControlCols(n))
                    End If
                    If Cols(2) = "I" Then DT.Columns(n).DataType = GetType(System.Int32)
                    If Cols(2) = "S" Then DT.Columns(n).DataType = GetType(System.String)
                    If Cols(2) = "D" Then DT.Columns(n).DataType = GetType(System.DateTime)
                Next
            End If

            ' Starts at 1 to skip the header; empty lines, such as the one after a final CRLF, are
            ' skipped.
            For i As Integer = 1 To DataArray.Length - 1
                If DataArray(i).Length <> 0 Then
                    If InStr(DataArray(i), """", CompareMethod.Text) > 0 Then
                        DT.Rows.Add(SplitCSV(DataArray(i)))
                    Else
                        DT.Rows.Add(DataArray(i).Split(CChar(",")))
                    End If
                End If
            Next
        Catch e As Exception
            Log("CSVtoDT", e)
        End Try
        Return DT
    End Function

    ''' <summary>
    ''' Each double quote flips the in-quotes state and is itself dropped, so commas inside quotes
    ''' stay in the field: a,"b,c",d gives a | b,c | d. A doubled quote flips twice and disappears,
    ''' so x""y gives xy.
    ''' </summary>
    Function SplitCSV(ByVal s As String) As String()
        Dim pos As Integer
        pos = InStr(s, """", CompareMethod.Text)
        If pos <= 0 Then Return s.Split(CChar(","))
        Dim cells As New List(Of String)
        Dim Str As String = ""
        Dim Quote As Boolean = False
        For Each C As Char In s.ToCharArray
            Select Case C
                Case """"
                    Quote = Not Quote
                Case ","
                    If Quote Then
                        Str &= C
                        Continue For
                    End If
                    cells.Add(Str)
                    Str = ""
                    Continue For
                Case Else
                    Str &= C
            End Select
        Next
        cells.Add(Str)
        Return cells.ToArray
    End Function

    ''' <summary>
    ''' Header from the column names, then one CleanCSV-cleaned line per row. DBNull prints as ""
    ''' and becomes an empty field. Returns the row count, or -1 for no table.
    ''' </summary>
    Public Function DTtoCSV(ByVal DT As DataTable, ByVal FileName As String) As Integer
        If DT Is Nothing Then Return -1
        Dim line As String = ""
        For Each col As DataColumn In DT.Columns
            line = line & col.ToString & ","
        Next
        line = RemoveLast(line)
        Dim logger As New clsCSVLogger(FileName, line)
        For Each row As DataRow In DT.Rows
            line = ""
            For Each data As Object In row.ItemArray
                If data Is Nothing Then
                    line &= ","
                Else
                    line = line & CleanCSV(data.ToString) & ","
                End If
            Next
            logger.Write(RemoveLast(line))
        Next
        logger.Close()
        Return DT.Rows.Count
    End Function

    ''' <summary>
    ''' The header is written only when the file does not exist yet, so repeated calls add rows
    ''' under one header; every call must use the same column order. Each row is a separate append,
    ''' so rows already written stay if a later one fails.
    ''' </summary>
    Public Function DTtoCSVAppend(ByVal DT As DataTable, ByVal FileName As String) As Integer
        If DT Is Nothing Then Return -1
        Dim line As String = ""
        For Each col As DataColumn In DT.Columns
            line = line & col.ToString & ","
        Next
        line = RemoveLast(line)
        If Not File.Exists(FileName) Then
            File.AppendAllText(FileName, line & vbCrLf)
        End If
        For Each row As DataRow In DT.Rows
            line = ""
            For Each data As Object In row.ItemArray
                If data Is Nothing Then
                    line &= ","
                Else
                    line = line & CleanCSV(data.ToString) & ","
                End If
            Next
            line = line.Remove(line.Length - 1)
            File.AppendAllText(FileName, line & vbCrLf)
        Next
        Return DT.Rows.Count
    End Function

    Public Function Min(ByVal a As Integer, ByVal b As Integer) As Integer
        If a < b Then Return a
        Return b
    End Function
    ''' <summary>
    ''' Treats 0 as "no value": (0, 5) gives 5, (3, 5) gives 3, (0, 0) gives 0.
    ''' </summary>
    Public Function MinNon0(ByVal a As Integer, ByVal b As Integer) As Integer
        If a = 0 Then Return b
        If b = 0 Then Return a
        If a < b Then Return a
        Return b
    End Function

    Public Function Max(ByVal a As Integer, ByVal b As Integer) As Integer
        If a < b Then Return b
        Return a
    End Function

    ''' <summary>
    ''' New array with ar1's items followed by ar2's.
    ''' </summary>
    Public Function Joinar(ByVal ar1() As String, ByVal ar2() As String) As String()
        Dim tot(ar1.Length + ar2.Length - 1) As String
        Array.Copy(ar1, tot, ar1.Length)
        Array.Copy(ar2, 0, tot, ar1.Length, ar2.Length)
        Return tot
    End Function

    Public Function Joinar(ByVal ar1() As Byte, ByVal ar2() As Byte) As Byte()
        Dim tot(ar1.Length + ar2.Length - 1) As Byte
        Array.Copy(ar1, tot, ar1.Length)
        Array.Copy(ar2, 0, tot, ar1.Length, ar2.Length)
        Return tot
    End Function

    Public Function InitArray(ByVal ParamArray Values() As String) As String()
        Dim ar As New List(Of String)
        For Each s As String In Values
            ar.Add(s)
        Next
        Return ar.ToArray
    End Function

    ''' <summary>
    ''' A StartSec of 0 means the count never started and gives "00:00:00". Otherwise the seconds
    ''' between the two are split into hours, minutes and seconds, so 3725 seconds give "01:02:05".
    ''' </summary>
    Public Function Duration(ByVal StartSec As Integer, ByVal LastSec As Integer) As String
        If StartSec = 0 Then Return "00:00:00"
        Dim sec As Integer = LastSec - StartSec
        If sec > 4000 Then sec = sec
        Return String.Format("{0:00}:{1:00}:{2:00}", sec \ 3600, (sec Mod 3600) \ 60, sec Mod 60)
    End Function

    ''' <summary>
    ''' Reverse of Duration: "01:02:05" gives 3725; fewer than three parts throws.
    ''' </summary>
    Public Function DurationtoSec(ByVal Duration As String) As Integer
        Dim parts() As String = Split(Duration, ":", , CompareMethod.Text)
        Return CInt(parts(0)) * 3600 + CInt(parts(1)) * 60 + CInt(parts(2))
    End Function

    ''' <summary>
    ''' A table that already belongs to another DataSet cannot be added, and Add throws.
    ''' </summary>
    Public Sub WriteDTtoXML(ByVal dt As DataTable, ByVal FileName As String)
        Dim ds As New DataSet
        ds.Tables.Add(dt)
        ds.WriteXml(FileName)
    End Sub

    Public Sub Nop()

    End Sub

    ''' <summary>
    ''' Pumps window messages while waiting, so the UI stays responsive, but other event handlers
    ''' can run before Delay returns.
    ''' </summary>
    Public Sub Delay(ByVal Sec As Double)
        Dim EndTime As DateTime = Now()
        EndTime = EndTime.AddSeconds(Sec)
        While EndTime > Now()
            My.Application.DoEvents()
        End While
    End Sub

    ''' <summary>
    ''' Compares the decompressed FN.gz, decoded as ASCII, with FN.csv and logs the result; under
    ''' Option Compare Text the comparison ignores case. A missing .csv throws.
    ''' </summary>
    Public Sub TestGZ(ByVal FN As String)
        If Not File.Exists(FN & ".gz") Then
            Log("TestGZ can not find file " & FN)
            Exit Sub
        End If
        Dim s As String = BytetoStr(DeCompressgz(FN & ".gz"))
        If s <> File.ReadAllText(FN & ".csv") Then
            Log("TestGZ failed")
        Else
            Log("TestGZ Passed")
        End If
    End Sub


    ''' <summary>
    ''' Streams the whole decompressed file into a memory stream that starts with room for
    ''' 35,000,000 bytes and grows as needed. On any error it logs and returns a one-byte array
    ''' holding 0 instead of throwing.
    ''' </summary>
    Public Function DeCompressgz(ByVal FileName As String) As Byte()
        Try
            Using originalFileStream As New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using decompressionStream As New IO.Compression.GZipStream(originalFileStream, IO.Compression.CompressionMode.Decompress)
            Dim Ms As New MemoryStream(35000000)
            Dim Length As Integer = 0
            Length = ReadAllBytesToStream(decompressionStream, Ms)
            Dim ar() As Byte = Ms.ToArray
            originalFileStream.Close()
            decompressionStream.Close()
            Ms.Close()
            Return ar
            End Using
            End Using
        Catch e As Exception
            Log("Deflategz", e)
            Return New Byte() {0}
        End Try
    End Function

    ''' <summary>
    ''' Decompresses into a fixed buffer of 30,000,000 bytes when the compressed file is under
    ''' 4,000,000 bytes, otherwise 120,000,000. Length receives the bytes read. A read that fills
    ''' the buffer exactly is logged as possibly incomplete. Errors are rethrown as new exceptions,
    ''' with "cannot access" messages becoming "Can not Access File".
    ''' </summary>
    Public Function DeCompressgz(ByVal FileName As String, ByRef Length As Integer) As Byte()
        Dim Cnt As Integer = 0
        Dim Ar() As Byte = {}
        Dim Len As Integer
        If FileLen(FileName) < 4000000 Then
            Len = 30000000
        Else
            Len = 120000000
            GC.Collect()
        End If
        ' Retries the allocation after a garbage collection; the sixth failure throws.
        Do
            Try
                ReDim Ar(Len)
                Exit Do
            Catch f As Exception
                Cnt = Cnt + 1
                GC.Collect()
            End Try
            If Cnt > 5 Then
                Throw New Exception("Unable Able to Allocate Memory")
            End If
        Loop
        If Cnt > 0 Then
            Log("Tried " & Cnt & " times to get memory for Decompress memory=" & Format(GetUsedMemory, StdNumberWithCommaFormat) & " of file=" & FileName)
        End If
        Try
            Using originalFileStream As New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using decompressionStream As New IO.Compression.GZipStream(originalFileStream, IO.Compression.CompressionMode.Decompress)
            Length = decompressionStream.Read(Ar, 0, Len)
            If Length = Len Then
                Log("Warning -- Unable to decompress completly a file len=" & Length & "  file=" & FileName)
            End If
            originalFileStream.Close()
            decompressionStream.Close()
            Return Ar
            End Using
            End Using
        Catch ee As Exception
            If ee.Message.Contains("cannot access") Then
                Throw New Exception("Can not Access File")
            End If
            Throw New Exception("Error Reading -> " & ee.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads chunks of up to BuffSize bytes until Read returns 0 and returns the total copied into
    ''' MemStream.
    ''' </summary>
    Public Function ReadAllBytesToStream(ByVal Stream As IO.Stream, ByRef MemStream As MemoryStream) As Integer
        Dim totLen As Integer = 0
        Dim Buffer(BuffSize) As Byte
        Do
            Dim bytesRead As Integer = Stream.Read(Buffer, 0, BuffSize)
            If bytesRead = 0 Then Exit Do
            totLen = totLen + bytesRead
            MemStream.Write(Buffer, 0, bytesRead)
        Loop
        Return totLen
    End Function

    ''' <summary>
    ''' Values of the selected cells in the given column, in SelectedCells order; a cell holding
    ''' Nothing throws.
    ''' </summary>
    Function DGVColtoArray(ByVal dgv As DataGridView, ByVal Column As Integer) As String()
        Dim ret As New List(Of String)
        For Each cell As DataGridViewCell In dgv.SelectedCells
            If cell.ColumnIndex = Column Then
                ret.Add(cell.Value.ToString)
            End If
        Next
        Return ret.ToArray
    End Function

    ''' <summary>
    ''' Returns False when the tool is missing or no usable file remains. Files ending in ".cap" (a
    ''' case-sensitive EndsWith) and missing files are logged and skipped. The rest are quoted and
    ''' passed on one java -jar command line through modMono.Shell, and True is returned once the
    ''' command has been issued.
    ''' </summary>
    Public Function Run_DataAnalysisTool(ByVal fn() As String) As Boolean
        Dim ToolName As String = GetDatTool()
        If ToolName = "" Then
            MsgBox("Dat Tool not found" & vbCrLf & "Please put the Dat Tool at c:\Program Files\Siemens\dat.jar" & vbCrLf & "if you would like this feature and next time it should work.", MsgBoxStyle.Critical, "Can not find Tool")
            Log("Error -- Dat Tool can not be found")
            Return False
        End If
        Dim fns As Integer = 0
        Dim fn2 As String = ""
        For Each f As String In fn
            If f.EndsWith(".cap") Then
                Log("Dat tool can not handle .cap files file=" & f)
            ElseIf File.Exists(f) Then
                fn2 = fn2 & " """ & f & """ "
                fns = fns + 1
            Else
                Log("Run -- Data Analysis Tool -- Can not find file " & f)
            End If
        Next
        If fns = 0 Then
            Log("Could not find files for ids=" & Join(fn, " "))
            Return False
        End If
        Log("Will Run DataAnalysis Tool with " & fns & " files")

        ' Each file was added as space, quoted name, space; RemoveLast drops only the final space.
        modMono.Shell("java -jar """ & ToolName & """ " & RemoveLast(fn2), AppWinStyle.MinimizedFocus, False, -1)
        Return True
    End Function

    ''' <summary>
    ''' Strings shorter than len come back unchanged. Others are cut to len minus Append's length
    ''' minus 2, then a space and Append are added: ("abcdefghij", 8, "..") gives "abcd ..".
    ''' </summary>
    Public Function TruncateStr(ByVal s As String, ByVal len As Integer, Optional ByVal Append As String = "") As String
        If s.Length < len Then Return s
        Return Mid(s, 1, len - Append.Length - 2) & " " & Append
    End Function

    ''' <summary>
    ''' Writes FileName.0001.txt, .0002.txt and so on. A part is closed once more than Maxlines
    ''' lines have been read and the current line starts with "200", or at end of file. The line
    ''' that closes a part opens the next one, except at the end, where it is written with the last
    ''' part. Parts are joined with CRLF and have no trailing line break.
    ''' </summary>
    Public Sub SplitFile(ByVal FileName As String, ByVal Maxlines As Integer)
        Log("Split File Name=" & FileName & " into 20 Meg files")
        File.OpenRead(FileName).Close()
        If Not File.Exists(FileName) Then
            Log("File Not Found -- Exit")
            Exit Sub
        End If
        Dim sr As StreamReader = File.OpenText(FileName)
        Dim Cnt As Integer = 0
        Dim Tot As Long = 0
        Dim FileNum As Integer = 1
        Dim sa As New List(Of String)
        Do
            Dim str As String = sr.ReadLine
            Tot = Tot + str.Length
            Cnt += 1
            If sr.EndOfStream Or (Cnt > Maxlines And str.StartsWith("200")) Then
                Dim FileN As String = FileName & "." & Format(FileNum, "0000") & ".txt"
                ' Removes an existing part of the same name first, asking the user when it is
                ' locked.
                KillFile(FileN)
                FileNum += 1
                Log("Read " & Maxlines & " Lines=" & Cnt & " Total Bytes=" & Tot & "File=" & FileN)
                If sr.EndOfStream Then sa.Add(str)
                Dim s As String = Join(sa.ToArray, vbCrLf)
                System.IO.File.WriteAllText(FileN, s)
                sa.Clear()
                Cnt = 0
                My.Application.DoEvents()
            End If
            sa.Add(str)
        Loop While Not sr.EndOfStream
        sr.Close()
    End Sub


    ''' <summary>
    ''' Newest File_Date in the Files table, through FormSQL. No result makes ToString on Nothing
    ''' throw, unlike the dated overloads, which return NullDate.
    ''' </summary>
    Public Function GetHighDate(ByVal db As DataBase) As DateTime
        Dim SQL As String = FormSQL("Select %cFile_Date from %tFiles order by %cFile_Date DESC %l", 1)
        Return CDate(db.ExecuteScalar(SQL, False).ToString)
    End Function

    ''' <summary>
    ''' Oldest File_Date, same as GetHighDate but ascending.
    ''' </summary>
    Public Function GetLowDate(ByVal db As DataBase) As DateTime
        Dim SQL As String = FormSQL("Select %cFile_Date from %tFiles order by %cFile_Date ASC %l", 1)
        Return CDate(db.ExecuteScalar(SQL, False).ToString)
    End Function

    ''' <summary>
    ''' Same query with an extra clause built by FormSQL from midnight of d; no row gives NullDate.
    ''' </summary>
    Public Function GetHighDate(ByVal db As DataBase, ByVal d As DateTime) As DateTime
        Dim SQL As String = FormSQL("Select %cFile_Date from %tFiles where %rFile_Date order by %cFile_Date DESC %l", toDay(d), 1)
        Dim o As Object = db.ExecuteScalar(SQL, False)
        If o Is Nothing Then Return NullDate
        Return CDate(o.ToString)
    End Function

    Public Function GetLowDate(ByVal db As DataBase, ByVal d As DateTime) As DateTime
        Dim SQL As String = FormSQL("Select %cFile_Date from %tFiles where %rFile_Date order by %cFile_Date ASC %l", toDay(d), 1)
        Dim o As Object = db.ExecuteScalar(SQL, False)
        If o Is Nothing Then Return NullDate
        Return CDate(o.ToString)
    End Function


    ''' <summary>
    ''' Midnight of the same day, by formatting with DBDateFormat and parsing back.
    ''' </summary>
    Public Function toDay(ByVal d As DateTime) As DateTime
        Return CDate(Format(d, DBDateFormat))
    End Function

    ''' <summary>
    ''' Same as toDay for any value whose text CDate accepts; anything else is logged and the
    ''' current date and time is returned, time included.
    ''' </summary>
    Public Function GetDay(ByVal s As Object) As DateTime
        Dim d As DateTime
        Try
            d = CDate(Format(CDate(s.ToString), DBDateFormat))
        Catch
            Log("Can not convert " & s.ToString & " to date")
            d = Now()
        End Try
        Return d
    End Function

    ''' <summary>
    ''' Removes every entry containing Contain (String.Contains, case-sensitive). It walks backward
    ''' so removals do not skip items, and it returns False in every case.
    ''' </summary>
    Public Function RemoveFromList(ByVal l As List(Of String), ByVal Contain As String) As Boolean
        For i As Integer = l.Count - 1 To 0 Step -1
            Dim s As String = l(i).ToString
            If s.Contains(Contain) Then l.Remove(s)
        Next
        Return False
    End Function

    ''' <summary>
    ''' Duplicates are found between adjacent rows of the view sorted by that column. Each
    ''' repeated value is added once, and fewer than two rows give an empty list.
    ''' </summary>
    Public Function DuplicatestoList(ByVal dt As DataTable, ByVal Column As Integer) As List(Of String)
        Dim ret As New List(Of String)
        If dt.Rows.Count <= 1 Then Return ret
        Dim cnt As Integer = 0
        Dim le As String = ""
        Dim cell As String
        Dim s As String
        s = dt.Columns(Column).ColumnName
        ' Sorting the default view puts equal values next to each other; the sort stays on
        ' dt.DefaultView afterwards. The = test below ignores case under Option Compare Text.
        dt.DefaultView.Sort = s & " Asc"
        For i As Integer = 0 To dt.Rows.Count - 1
            cell = dt.DefaultView.Item(i).Item(Column).ToString
            If cell = le Then
                cnt = cnt + 1
            Else
                If cnt >= 1 Then
                    ret.Add(le)
                End If
                le = cell
                cnt = 0
            End If
        Next
        If cnt >= 1 Then
            ret.Add(le)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Sorts Remove in place, which the caller sees, so BinarySearch can be used, then deletes
    ''' matching Master entries from the end so indices stay valid. An empty Remove leaves Master
    ''' unchanged.
    ''' </summary>
    Sub RemoveItems(ByVal Master As List(Of String), ByVal Remove As List(Of String))
        If Remove.Count = 0 Then Exit Sub
        Remove.Sort()
        For i As Integer = Master.Count - 1 To 0 Step -1
            If Remove.BinarySearch(Master(i)) >= 0 Then
                Master.RemoveAt(i)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Sorts Master in place, clears both output lists, then puts each NewList entry in InList if
    ''' Master holds it and in OutList otherwise; duplicates in NewList are kept.
    ''' </summary>
    Public Sub SplitList(ByVal Master As List(Of String), ByVal NewList As List(Of String), ByVal InList As List(Of String), ByVal OutList As List(Of String))
        Master.Sort()
        Dim s As String
        InList.Clear()
        OutList.Clear()
        For Each s In NewList
            If Master.BinarySearch(s) >= 0 Then
                InList.Add(s)
            Else
                OutList.Add(s)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sorts inList in place and adds each value that appears more than once a single time:
    ''' {"b","a","b","c","c","c"} gives {"b","c"}. Adjacent entries that differ only in case count
    ''' as equal under Option Compare Text.
    ''' </summary>
    Public Function DuplicatestoList(ByVal inList As List(Of String)) As List(Of String)
        Dim ret As New List(Of String)
        If inList.Count <= 1 Then Return ret
        Dim cnt As Integer = 0
        Dim le As String = ""
        Dim Entry As String
        inList.Sort()
        For i As Integer = 0 To inList.Count - 1
            Entry = inList(i)
            If Entry = le Then
                cnt = cnt + 1
            Else
                If cnt >= 1 Then
                    ret.Add(le)
                End If
                le = Entry
                cnt = 0
            End If
        Next
        If cnt >= 1 Then
            ret.Add(le)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Sorts the view by the first column but reads values from Column. A table with fewer than two
    ''' rows, even one, gives an empty list.
    ''' </summary>
    Public Function DTtoList(ByVal dt As DataTable, ByVal Column As Integer) As List(Of String)
        Dim ret As New List(Of String)
        If dt.Rows.Count <= 1 Then Return ret
        Dim s As String
        s = dt.Columns(0).ColumnName
        dt.DefaultView.Sort = s & " Asc"
        Dim cell As String
        For i As Integer = 0 To dt.Rows.Count - 1
            cell = dt.DefaultView.Item(i).Item(Column).ToString
            ret.Add(cell)
        Next
        Return ret
    End Function

    ''' <summary>
    ''' True when another process has the same process name as this one.
    ''' </summary>
    Public Function MultipleInstances(ByVal Form As Form) As Boolean
        If Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' ASCII decoding turns each byte above 127 into '?'.
    ''' </summary>
    Public Function BytetoStr(ByVal ar() As Byte) As String
        Return System.Text.Encoding.ASCII.GetString(ar)
    End Function

    ''' <summary>
    ''' A request running past the array end is clipped to the bytes that remain: 10 bytes, Start 8,
    ''' Length 5 gives 2 characters. A Start beyond the end makes the count negative, and that error
    ''' is logged and returns "".
    ''' </summary>
    Public Function BytetoStr(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer) As String
        If ar.Length < Start + Length Then
            Try
                Dim x As Integer = Min(Length, ar.Length - Start)
                Dim s As String = System.Text.Encoding.ASCII.GetString(ar, Start, x)
                Return s
            Catch e As Exception
                Log("BytetoStr", e)
                Return ""
            End Try
        Else
            Return System.Text.Encoding.ASCII.GetString(ar, Start, Length)
        End If
    End Function

    Public Sub Swap(ByRef s1 As String, ByRef s2 As String)
        Dim tmp As String = s1
        s1 = s2
        s2 = tmp
    End Sub

    ''' <summary>
    ''' First row whose column 0 text equals s exactly (String.Equals, case-sensitive), or Nothing.
    ''' </summary>
    Public Function GetRow(ByVal dt As DataTable, ByVal s As String) As DataRow
        For Each dr As DataRow In dt.Rows
            If s.Equals(dr(0).ToString) Then
                Return dr
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Space-separated hex tokens become bytes: "0A FF" gives {10, 255}. Each empty token, as from
    ''' a double space, and each value above FF adds a 0 byte.
    ''' </summary>
    Public Function StrtoAr(ByVal s As String) As Byte()
        Dim Array As New List(Of Byte)
        For Each num As String In Split(s, " ", , CompareMethod.Text)
            Array.Add(modGeneral.HextoByte(num))
        Next
        Return Array.ToArray
    End Function

    ''' <summary>
    ''' 0 when the file is missing or cannot be read.
    ''' </summary>
    Function FileSize(ByVal FileName As String) As Long
        Try
            Return FileLen(FileName)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' A folder given as this computer's administrative share (\\host\d$\dir) in its local drive
    ''' form (d:\dir); any other path as it is.
    ''' </summary>
    Public Function GetLocalDrive(ByVal Dir As String) As String
        ' Captures host, drive letter and the rest of the path. The = test on the host ignores
        ' case, and the drive letter keeps its case: \\localhost\c$\data gives c:\data.
        Dim m As Match = Regex.Match(Dir, "^\\\\([^\\]+)\\([a-z])\$(.*)$", RegexOptions.IgnoreCase)
        If m.Success AndAlso (m.Groups(1).Value = Environment.MachineName Or m.Groups(1).Value = "localhost") Then Return m.Groups(2).Value & ":" & m.Groups(3).Value
        Return Dir
    End Function
    ''' <summary>
    ''' A missing directory is created and not write-tested; an existing one is checked by writing
    ''' and deleting t.tmp. Any failure is logged and gives False.
    ''' </summary>
    Function MakeAndCheck(ByVal Directory As String) As Boolean
        Try
            If Not IO.Directory.Exists(Directory) Then
                MkDir(Directory)
            Else
                File.WriteAllText(Directory & "/t.tmp", "Test")
                Kill(Directory & "/t.tmp")
            End If
            Return True
        Catch e As Exception
            Log("Unable to Create Data in dir=" & Directory)
            Log("MakeAndCheck", e, "dir=" & Directory)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds Str whose first byte lies in Start to Start+Length-1; later pattern bytes may run past
    ''' that window but not past the array. An empty pattern matches at Start, and a window past the
    ''' array end logs a warning and gives -1. In "xxabc" searching for "bc" from 0 with Length 5,
    ''' IndexOf jumps to 3, Length drops to 2, Ar(4) matches 'c', and 3 is returned.
    ''' </summary>
    Public Function FindStr(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal Str As Byte()) As Integer
        Try
            If Str.Length = 0 Then Return Start
            If Ar.Length < Start + Length Then
                Log("Warning -- File Corupted Trying to Search Beyond the end of the file")
                Return -1
            End If
            Dim oldstart As Integer
            Dim i As Integer
            Do
                oldstart = Start
                Start = Array.IndexOf(Ar, Str(0), Start, Length)
                If Start < 0 Then Return -1
                ' Shrinks the window by the distance skipped so IndexOf never searches past the
                ' original end.
                Length = Length - (Start - oldstart)
                For i = 1 To Str.Length - 1
                    ' Stops a pattern near the end of the buffer from reading past the array.
                    If i + Start >= Ar.Length Then Return -1
                    If Str(i) <> Ar(Start + i) Then Exit For
                Next
                If i = Str.Length Then Return Start
                If Ar.Length < Start + Length Then Return -1
                Start = Start + 1
                Length = Length - 1
            Loop
        Catch e As Exception
            Log("FindStr got an err ar.len=" & Ar.Length & " start=" & Start & " length=" & Length & " str=" & BytetoStr(Str), e)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' The byte four positions before Start decides the format: 10 reads an IPv6 address, anything
    ''' else IPv4.
    ''' </summary>
    Public Function ArtoIP(ByVal ar() As Byte, ByVal Start As Integer, ByVal PortStart As Integer, ByVal LookforIPV6 As Boolean) As Net.IPEndPoint
        If ar(Start - 4) = 10 Then
            Return ArtoIPv6(ar, Start, PortStart)
        Else
            Return ArtoIPV4(ar, Start, PortStart)
        End If
    End Function

    ''' <summary>
    ''' Writes the eight 16-bit groups in hex, each followed by ":", and then the port, so the port
    ''' is the last colon-separated field.
    ''' </summary>
    Public Function IPV6toString(ByVal ep As Net.IPEndPoint) As String
        Dim s As String
        Dim ar As Byte() = ep.Address.GetAddressBytes
        s = ""
        For i As Integer = 0 To 15 Step 2
            s = s & Hex(modAnalyzeCAP.ArtoNs(ar, i)) & ":"
        Next
        s = s & ep.Port
        Return s
    End Function

    ''' <summary>
    ''' Port is read with modAnalyzeCAP.ArtoHs only when PortStart is 0 or more, otherwise it is 0;
    ''' the address is read with modAnalyzeCAP.ArtoHUI at Start.
    ''' </summary>
    Public Function ArtoIPV4(ByVal ar() As Byte, ByVal Start As Integer, ByVal PortStart As Integer) As Net.IPEndPoint
        Dim Port As Integer = 0
        If PortStart >= 0 Then
            Port = modAnalyzeCAP.ArtoHs(ar, PortStart)
        End If
        Return New Net.IPEndPoint(modAnalyzeCAP.ArtoHUI(ar, Start), Port)
    End Function

    ''' <summary>
    ''' Builds colon-separated hex text from eight groups, drops the trailing colon and lets
    ''' IPAddress.Parse produce the address.
    ''' </summary>
    Public Function ArtoIPv6(ByVal ar() As Byte, ByVal Start As Integer, ByVal PortStart As Integer) As Net.IPEndPoint
        Dim Port As Integer = 0
        If PortStart >= 0 Then
            Port = modAnalyzeCAP.ArtoHs(ar, PortStart)
        End If
        Dim sb As New Text.StringBuilder(128)
        For i As Integer = 0 To 15 Step 2
            sb.Append(Hex(modAnalyzeCAP.ArtoNs(ar, Start + i)) & ":")
        Next
        sb.Remove(sb.Length - 1, 1)
        Return New Net.IPEndPoint(Net.IPAddress.Parse(sb.ToString), Port)
    End Function

    ''' <summary>
    ''' Only bytes from Ar are folded to lowercase (A-Z plus 32), so Str must already be lowercase
    ''' ASCII. Candidate starts move one byte at a time, and the search gives -1, logged when
    ''' LogErr, once the candidate offset plus Str.Length reaches Length. Any exception is logged
    ''' and also gives -1.
    ''' </summary>
    Public Function FindStrIgnoreCase(ByVal Ar As Byte(), ByVal Start As Integer, ByVal Length As Integer, ByVal Str As Byte(), ByVal LogErr As Boolean) As Integer
        Dim ArIndex As Integer = Start
        Dim StrIndex As Integer = 0
        Dim StartOfStr As Integer = Start
        Try
            Do
                ArIndex = StartOfStr
                StrIndex = 0
                If ArIndex - Start + Str.Length >= Length Then
                    If LogErr Then
                        Log("FindStrIgnoreCase --> Could not Find Str=" & BytetoStr(Str) & " in msg=" & BytetoStr(Ar, Start, Length))
                    End If
                    Return -1
                End If
                Do
                    Dim C As Byte = Ar(ArIndex)
                    ' Adding 32 maps an ASCII uppercase letter to its lowercase form.
                    If C >= AscW("A"c) And C <= AscW("Z"c) Then C += CByte(32)
                    If C = Str(StrIndex) Then
                        ArIndex += 1
                        StrIndex += 1
                        If StrIndex < Str.Length Then Continue Do
                    End If
                    Exit Do
                Loop
                If StrIndex = Str.Length Then
                    Return StartOfStr
                End If
                StartOfStr += 1
            Loop
        Catch e As Exception
            Log("FindStrIgnoreCase --> Got an error Start=" & Start & " length=" & Length, e)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' -1 when the byte is absent; an invalid Start or Len throws.
    ''' </summary>
    Public Function FindByte(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Len As Integer, ByVal [Byte] As Byte) As Integer
        Return Array.IndexOf(Ar, [Byte], Start, Len)
    End Function

    ''' <summary>
    ''' Keeps one Process object across calls and refreshes it so the figure is current. Returns
    ''' virtual memory size, not working set; DeCompressgz logs this value after allocation retries.
    ''' </summary>
    Public Function GetUsedMemory() As Long
        Static ProcessInfo As Process
        If ProcessInfo Is Nothing Then
            ProcessInfo = Process.GetCurrentProcess
        End If
        If ProcessInfo Is Nothing Then
            Return -1
        Else
            ProcessInfo.Refresh()
            Return ProcessInfo.VirtualMemorySize64
        End If
    End Function

    ''' <summary>
    ''' Returns only the address text; the port, read from offset 0 here, is discarded.
    ''' </summary>
    Public Function ArtoIP(ByVal ar() As Byte, ByVal Start As Integer) As String
        Dim ip As Net.IPEndPoint = ArtoIP(ar, Start, 0, True)
        Return ip.Address.ToString
    End Function

    ''' <summary>
    ''' Takes the second underscore field of the file name and turns "-" back into ":", since
    ''' Windows file names cannot hold ":". "t_fe80-1_x" gives "fe80:1". A name with no underscore
    ''' gives IP8.
    ''' </summary>
    Public Function getIPAddressFromFileName(ByVal fname As String) As String
        ' Only the file name is split, so underscores in directory names do not shift the fields.
        Dim s() As String = Split(IO.Path.GetFileName(fname), "_")
        If s.Length < 2 Then Return IP8
        If s(1).Contains("-") Then Return s(1).Replace("-", ":")
        Return s(1)
    End Function

End Module
