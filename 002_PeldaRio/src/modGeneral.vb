Option Compare Text

Imports System.IO
Imports System.Runtime.CompilerServices
''' <summary>
''' Helpers that 001 and 002 both call in the same form; 001 links this file. Members marked 013
''' are taken from 013's modGeneral, the rest are written from their callers. Partial: each part
''' adds the helpers that only it calls, or calls in its own form, in a file of its own. Under
''' Option Compare Text every = on strings here ignores case.
''' </summary>
Partial Public Module modGeneral

#Region "Log"
    ''' <summary>
    ''' Goes to the program log (lg), which buffers it until its next Flush. Lines logged before lg
    ''' exists are dropped.
    ''' </summary>
    Public Sub Log(ByVal s As String)
        If lg IsNot Nothing Then lg.log(s)
    End Sub

    Public Sub Log(ByVal format As String, ByVal ParamArray values() As Object)
        Log(String.Format(format, values))
    End Sub

    ''' <summary>
    ''' 013. The exception's message, details, stack and data, one line each.
    ''' </summary>
    Public Sub Log(ByVal Routine As String, ByVal e As Exception, Optional ByVal Details As String = "")
        Log("-------------------- Exception ----------------")
        Log("  Routine=" & Routine)
        Log("  Error=" & e.Message)
        If Details <> "" Then Log("  Details=" & Details)
        If e.StackTrace IsNot Nothing Then
            For Each s As String In Split(e.StackTrace, ControlChars.NewLine)
                Log(s)
            Next
        End If
        For Each de As DictionaryEntry In e.Data
            Log(String.Format("  The key is '{0}' and the value is: {1}", de.Key, de.Value))
        Next
        Log("---------------- Exception Data End -------------")
    End Sub

    ''' <summary>
    ''' Shows s in the main window's status line, from any thread; LogIt also logs it.
    ''' </summary>
    Public Sub UpdateMainStatus(ByVal s As String, ByVal LogIt As Boolean)
        If LogIt Then Log(s)
        Dim Main As frmMain = TryCast(Application.OpenForms("frmMain"), frmMain)
        If Main Is Nothing Then Return
        If Main.InvokeRequired Then
            Main.BeginInvoke(New Action(Of String)(Sub(t) Main.tslblStatus.Text = t), s)
        Else
            Main.tslblStatus.Text = s
        End If
    End Sub

    Public Function Version() As String
        Dim v As Version = My.Application.Info.Version
        Return v.Major & "." & v.Minor & "." & v.Build & "-" & v.Revision
    End Function
#End Region

#Region "Strings"
    ''' <summary>
    ''' 013, with Append optional. Strings of len characters or more are cut to len-2 characters,
    ''' a space and Append.
    ''' </summary>
    Public Function TruncateStr(ByVal s As String, ByVal len As Integer, Optional ByVal Append As String = "") As String
        If s.Length < len Then Return s
        Return Mid(s, 1, len - Append.Length - 2) & " " & Append
    End Function

    ''' <summary>
    ''' 013, as an extension too (s.RemoveLast(2)).
    ''' </summary>
    <Extension()>
    Public Function RemoveLast(ByVal s As String) As String
        If s.Length < 1 Then Return ""
        Return s.Substring(0, s.Length - 1)
    End Function

    <Extension()>
    Public Function RemoveLast(ByVal s As String, ByVal Number As Integer) As String
        If s.Length < Number Then Return ""
        Return s.Substring(0, s.Length - Number)
    End Function

    ''' <summary>
    ''' 013. The text after StartStr (case-insensitive); "" when it is missing.
    ''' </summary>
    Public Function GetSubstr(ByVal s As String, ByVal StartStr As String) As String
        Dim SPos As Integer = InStr(s, StartStr, CompareMethod.Text)
        If SPos = 0 Then Return ""
        Return Mid(s, SPos + StartStr.Length)
    End Function

    ''' <summary>
    ''' 013. The text between StartStr and EndStr; an empty EndStr gives the rest of the string.
    ''' </summary>
    Public Function GetSubstr(ByVal s As String, ByVal StartStr As String, ByVal EndStr As String) As String
        Dim SPos As Integer = InStr(s, StartStr, CompareMethod.Text)
        If SPos = 0 Then Return ""
        SPos = SPos + StartStr.Length
        If EndStr = "" Then Return Mid(s, SPos)
        Dim EPos As Integer = InStr(SPos, s, EndStr)
        If EPos = 0 Then Return ""
        Return Mid(s, SPos, EPos - SPos)
    End Function

    ''' <summary>
    ''' 013. Keeps letters, digits, space and - + ( ) &lt; &gt; only.
    ''' </summary>
    Public Function Clean(ByVal s As String) As String
        Dim ret As String = ""
        For Each C As Char In s.ToCharArray
            Select Case C
                Case "A" To "Z", "a" To "z", "0" To "9", "-", "+", "(", ")", "<", ">", " "
                    ret &= C
            End Select
        Next
        Return ret
    End Function

    ''' <summary>
    ''' 013. Keeps the characters from space to ~.
    ''' </summary>
    Public Function CleanPrintable(ByVal s As String) As String
        Dim ret As String = ""
        For Each C As Char In s.ToCharArray
            ' Code points: Option Compare Text orders characters by culture, not by code.
            If AscW(C) >= 32 And AscW(C) <= 126 Then ret &= C
        Next
        Return ret
    End Function

    ''' <summary>
    ''' 013. Commas become ";" and double quotes "'", so a field never needs CSV quoting. LF becomes
    ''' " | " unless IncludeLineFeed; CR and other control characters are dropped.
    ''' </summary>
    Public Function CleanCSV(ByVal s As String, Optional ByVal AddQuotes As Boolean = False, Optional ByVal IncludeLineFeed As Boolean = False) As String
        If s.Length = 0 Then Return ""
        Dim sb As New Text.StringBuilder
        If AddQuotes Then sb.Append("""")
        For Each C As Char In s.ToCharArray
            Select Case C
                Case " " To "~"
                    If C = "," Then C = ";"
                    If C = """" Then C = "'"
                    sb.Append(C)
                Case vbLf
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
    ''' 013. Hex of each character, then the text with "." for control characters.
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
        Return result & TextResult
    End Function

    ''' <summary>
    ''' 013. Sixteen characters a line behind a 4-digit hex offset.
    ''' </summary>
    Public Function Dump16(ByVal s As String) As String
        Dim result As String = ControlChars.NewLine
        If s.Length = 0 Then Return "No Data"
        For i As Integer = 1 To s.Length Step 16
            If i + 16 < s.Length Then
                result &= Right("0000" & Hex(i - 1), 4) & ": " & Dump(Mid(s, i, 16)) & ControlChars.NewLine
            Else
                result &= Right("0000" & Hex(i - 1), 4) & ": " & Dump(Mid(s, i), True) & ControlChars.NewLine
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' The number in s, or Default when s holds none.
    ''' </summary>
    Public Function toInt(ByVal s As String, Optional ByVal [Default] As Integer = 0) As Integer
        Dim i As Integer
        If Integer.TryParse(s.Trim, i) Then Return i
        Return [Default]
    End Function

    ''' <summary>
    ''' The sum of the numbers in copied grid cells (tab and line separated); other cells count 0.
    ''' </summary>
    Public Function SumUP(ByVal s As String) As Double
        Dim Sum As Double = 0
        Dim v As Double
        For Each Cell As String In s.Split(New Char() {ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            If Double.TryParse(Cell.Trim, v) Then Sum += v
        Next
        Return Sum
    End Function

    ''' <summary>
    ''' 013. Splits a CSV line at commas outside double quotes; the quotes are dropped.
    ''' </summary>
    Public Function SplitCSV(ByVal s As String) As String()
        If InStr(s, """") <= 0 Then Return s.Split(","c)
        Dim cells As New List(Of String)
        Dim Str As String = ""
        Dim Quote As Boolean = False
        For Each C As Char In s.ToCharArray
            Select Case C
                Case """"c
                    Quote = Not Quote
                Case ","c
                    If Quote Then
                        Str &= C
                    Else
                        cells.Add(Str)
                        Str = ""
                    End If
                Case Else
                    Str &= C
            End Select
        Next
        cells.Add(Str)
        Return cells.ToArray
    End Function

    Public Function InitArray(ByVal ParamArray Values() As String) As String()
        Return New List(Of String)(Values).ToArray
    End Function

    Public Function Min(ByVal a As Integer, ByVal b As Integer) As Integer
        If a < b Then Return a
        Return b
    End Function

    Public Function Max(ByVal a As Integer, ByVal b As Integer) As Integer
        If a < b Then Return b
        Return a
    End Function

    Public Sub Nop()
        ' A place for a breakpoint; the callers mark cases worth stopping at.
    End Sub

    ''' <summary>
    ''' 013. Waits Sec seconds while the window keeps handling its events.
    ''' </summary>
    Public Sub Delay(ByVal Sec As Double)
        Dim EndTime As DateTime = Now.AddSeconds(Sec)
        While EndTime > Now
            My.Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>
    ''' 013. Virtual size of the process.
    ''' </summary>
    Public Function GetUsedMemory() As Long
        Return Process.GetCurrentProcess.VirtualMemorySize64
    End Function
#End Region

#Region "Files"
    ''' <summary>
    ''' 013. Retries while the user chooses Retry. On Cancel the caller's name is replaced with a
    ''' free numbered one and False is returned.
    ''' </summary>
    Public Function KillFile(ByRef FileName As String) As Boolean
        Do
            Try
                If File.Exists(FileName) Then Kill(FileName)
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
    ''' 013. name-001.ext to name-999.ext: the first that does not exist.
    ''' </summary>
    Public Function GetSimilarFileName(ByVal FileName As String) As String
        Dim Dir As String = Path.GetDirectoryName(FileName)
        Dim Ext As String = Path.GetExtension(FileName)
        Dim Name As String = Path.GetFileNameWithoutExtension(FileName)
        For i As Integer = 1 To 999
            FileName = Dir & Path.DirectorySeparatorChar & Name & "-" & Format(i, "000") & Ext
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
    ''' Deletes the file without asking anyone; a missing file counts as deleted. False when it
    ''' can't be deleted (in use).
    ''' </summary>
    Public Function KillFileNoTest(ByVal FileName As String) As Boolean
        Try
            File.Delete(FileName)
            Return True
        Catch ex As Exception
            Log("Warning -- Unable to delete file " & FileName & " " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 013. Writes s, deleting (or renaming) a file that is in the way.
    ''' </summary>
    Public Sub WriteExcelFile(ByVal FileName As String, ByVal s As String)
        Do
            Try
                File.WriteAllText(FileName, s)
                Exit Do
            Catch ee As Exception
                KillFile(FileName)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' The local path of a share on this server (\\server\share\dir gives the share's folder plus
    ''' \dir), through modGetShare's Windows calls; the path unchanged where they fail or the path
    ''' is no share.
    ''' </summary>
    Public Function GetLocalDrive(ByVal Dir As String) As String
        Try
            Return modGetShare.OldCallAPI_NetShareGetInfo(Dir)
        Catch
            Return Dir
        End Try
    End Function

    ''' <summary>
    ''' A day folder's name (yyyy_MM_dd) as its date.
    ''' </summary>
    Public Function GetFolderDate(ByVal s As String, ByRef d As DateTime) As Boolean
        Return DateTime.TryParseExact(s, "yyyy_MM_dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d)
    End Function

    ''' <summary>
    ''' Logs an error and returns False when the drive holding AppPath has less than MB megabytes
    ''' (of 1,000,000 bytes) free.
    ''' </summary>
    Public Function TestAvailableSpace(ByVal MB As Integer) As Boolean
        Try
            Dim Drive As New DriveInfo(Path.GetPathRoot(Path.GetFullPath(AppPath)))
            Dim FreeMB As Long = Drive.AvailableFreeSpace \ 1000000
            If FreeMB >= MB Then Return True
            Log("Error -- Only " & FreeMB & " MB free on " & Drive.Name & " for " & AppPath & ", less than " & MB & " MB")
        Catch ex As Exception
            Log("TestAvailableSpace", ex, "Path=" & AppPath)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The devices of this instance's context (CTXn in AppName) in the contexts file, lines such
    ''' as CTX2=OSUC,XPR ("#" starts a comment). A device belongs to the first context that lists
    ''' it; OSV stands for H8K. An unreadable file leaves DeviceList as it is.
    ''' </summary>
    Public Function getContexts(ByVal ctxFile As String) As List(Of DevType)
        Dim Context As String = Text.RegularExpressions.Regex.Match(AppName.ToUpper, "CTX[1-8]").Value
        Dim Devices As New List(Of DevType)
        Dim Taken As New List(Of String)
        Try
            For Each Line As String In File.ReadAllLines(ctxFile)
                If Line.StartsWith("#") Then Continue For
                Dim kv() As String = Split(Line, "=")
                If kv.Length <> 2 Then Continue For
                For Each v As String In Split(kv(1), ",")
                    v = v.Trim.ToUpper
                    If v = "OSV" Then v = "H8K"
                    If v = "" OrElse Taken.Contains(v) Then Continue For
                    Taken.Add(v)
                    If kv(0).Trim.ToUpper = Context AndAlso [Enum].IsDefined(GetType(DevType), v) Then
                        Devices.Add(CType([Enum].Parse(GetType(DevType), v), DevType))
                    End If
                Next
            Next
        Catch ex As Exception
            Log("getContexts", ex, "File=" & ctxFile)
            Return DeviceList
        End Try
        Return Devices
    End Function

    ''' <summary>
    ''' VACUUM needs room for a second copy of a large database, which only the 64-bit mode has:
    ''' that is the enhanced mode.
    ''' </summary>
    Public Function BoolOptEnhancedMode() As Boolean
        Dim Enhanced As Boolean = (IntPtr.Size = 8)
        Log("Enhanced (64 bit) mode=" & Enhanced.ToString & " -- database VACUUM " & IIf(Enhanced, "allowed", "not allowed").ToString)
        Return Enhanced
    End Function

    ''' <summary>
    ''' 013 with the tool's location from GetDatTool, which each part holds. Starts the Dat tool
    ''' (java) on the existing files of fn, .cap files left out; IDs, the calls wanted, are logged.
    ''' </summary>
    Public Function Run_DataAnalysisTool(ByVal fn() As String, ByVal IDs() As String) As Boolean
        Dim ToolName As String = GetDatTool()
        If ToolName = "" Then
            MsgBox("Dat Tool not found" & vbCrLf & "Set its location in the options, and next time it should work.", MsgBoxStyle.Critical, "Can not find Tool")
            Log("Error -- Dat Tool can not be found")
            Return False
        End If
        Dim fns As Integer = 0
        Dim fn2 As String = ""
        For Each f As String In fn
            If f.EndsWith(".cap") Then
                Log("Dat tool can not handle .cap files file=" & f)
            ElseIf File.Exists(f) Then
                fn2 &= " """ & f & """ "
                fns += 1
            Else
                Log("Run -- Data Analysis Tool -- Can not find file " & f)
            End If
        Next
        If fns = 0 Then
            Log("Could not find files for ids=" & Join(fn, " "))
            Return False
        End If
        If IDs IsNot Nothing AndAlso IDs.Length > 0 Then Log("Dat Tool for ids=" & Join(IDs, " "))
        Log("Will Run DataAnalysis Tool with " & fns & " files")
        modMono.Shell("java -jar """ & ToolName & """ " & RemoveLast(fn2), AppWinStyle.MinimizedFocus, False, -1)
        Return True
    End Function

    ''' <summary>
    ''' 013. Wireshark's program, or "wireshark" for the one on the PATH.
    ''' </summary>
    Public Function GetWireShark() As String
        Dim files() As String = {"C:\Program Files\WireShark\WireShark.exe", "C:\Program Files\Ethereal\Ethereal.exe", "C:\WireShark\WireShark.exe"}
        For Each F As String In files
            If File.Exists(F) Then Return F
        Next
        Return "wireshark"
    End Function

    ''' <summary>
    ''' Tells the File Agent the state of these files (Processed, Missing, Pending): a queue file
    ''' FileAgent_&lt;DBName&gt;_&lt;device&gt;_&lt;status&gt;_&lt;time&gt;.fa, in the Queue folder
    ''' of the registry's ConfigPath (as modDataBase.writeQueueFile), a line a file holding its HSCode (the
    ''' hash of its lower-case name, as the Files table keeps it). WebC is queued as OSUC.
    ''' </summary>
    Public Sub ARtoFileAgent(ByVal Files() As String, ByVal DBName As String, ByVal Device As DevType, ByVal Status As String)
        Dim Dev As String = Device.ToString
        If Dev = "WebC" Then Dev = "OSUC"
        If Dev = "H8K" Then Dev = "OSV" ' 001's H8K, which the File Agent (012) names OSV
        Dim Key As String = "HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings"
        If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64" Then Key = "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings"
        Dim ConfigPath As String = CStr(My.Computer.Registry.GetValue(Key, "ConfigPath", "C:\LANTEBEX"))
        If ConfigPath = "" Then ConfigPath = "C:\LANTEBEX"
        Dim fn As String = ConfigPath & "\Queue\FileAgent_" & DBName & "_" & Dev & "_" & Status.ToLower & "_" & Format(Now, "yyyy-MM-dd_HHmmss_fff") & ".fa"
        Try
            File.WriteAllLines(fn, Files.Select(Function(f) Path.GetFileName(f).ToLower.GetHashCode.ToString))
            Log("Queued " & Files.Length & " " & Status & " files for the File Agent in " & fn)
        Catch ex As Exception
            Log("Error -- Unable to create queue file: " & fn & " " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ARtoFileAgent for the File column of a files table.
    ''' </summary>
    Public Sub DTtoFileAgent(ByVal dt As DataTable, ByVal DBName As String, ByVal Device As DevType, Optional ByVal Status As String = "Processed")
        If Not dt.Columns.Contains("File") Then
            Log("Error -- DTtoFileAgent: table " & dt.TableName & " has no File column")
            Return
        End If
        Dim Files As New List(Of String)
        For Each r As DataRow In dt.Rows
            If r.RowState <> DataRowState.Deleted Then Files.Add(r("File").ToString)
        Next
        If Files.Count > 0 Then ARtoFileAgent(Files.ToArray, DBName, Device, Status)
    End Sub
#End Region

#Region "Data"
    ''' <summary>
    ''' 013. Writes the table with a header line of its column names; returns the row count.
    ''' </summary>
    Public Function DTtoCSV(ByVal DT As DataTable, ByVal FileName As String) As Integer
        If DT Is Nothing Then Return -1
        Dim line As String = ""
        For Each col As DataColumn In DT.Columns
            line &= col.ToString & ","
        Next
        Dim logger As New clsCSVLogger(FileName, RemoveLast(line))
        For Each row As DataRow In DT.Rows
            line = ""
            For Each Value As Object In row.ItemArray
                If Value Is Nothing Then
                    line &= ","
                Else
                    line &= CleanCSV(Value.ToString) & ","
                End If
            Next
            logger.Write(RemoveLast(line))
        Next
        logger.Close()
        Return DT.Rows.Count
    End Function

    ''' <summary>
    ''' Reads a CSV written by DTtoCSV into DT, by the column names of its header line (columns DT
    ''' lacks are skipped; an empty DT gets them all as text); empty cells stay empty. Returns DT.
    ''' </summary>
    Public Function CSVtoDT(ByVal FileName As String, ByVal DT As DataTable) As DataTable
        Log("CSVtoDT File=" & FileName)
        Try
            Dim Lines() As String = File.ReadAllLines(FileName)
            If Lines.Length = 0 Then Return DT
            Dim Header() As String = SplitCSV(Lines(0))
            If DT.Columns.Count = 0 Then
                For Each h As String In Header
                    DT.Columns.Add(h)
                Next
            End If
            For i As Integer = 1 To Lines.Length - 1
                If Lines(i).Length = 0 Then Continue For
                Dim Cells() As String = SplitCSV(Lines(i))
                Dim dr As DataRow = DT.NewRow
                For c As Integer = 0 To Math.Min(Header.Length, Cells.Length) - 1
                    If Cells(c) <> "" AndAlso DT.Columns.Contains(Header(c)) Then dr(Header(c)) = Cells(c)
                Next
                DT.Rows.Add(dr)
            Next
        Catch e As Exception
            Log("CSVtoDT", e, "File=" & FileName)
        End Try
        Return DT
    End Function

    ''' <summary>
    ''' 013. The values of one column, in the order of the first column; fewer than two rows give
    ''' an empty list.
    ''' </summary>
    Public Function DTtoList(ByVal dt As DataTable, ByVal Column As Integer) As List(Of String)
        Dim ret As New List(Of String)
        If dt.Rows.Count <= 1 Then Return ret
        dt.DefaultView.Sort = dt.Columns(0).ColumnName & " Asc"
        For i As Integer = 0 To dt.Rows.Count - 1
            ret.Add(dt.DefaultView.Item(i).Item(Column).ToString)
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Sets the cell of the row whose first cell is Row (added when missing) in the named
    ''' Column.
    ''' </summary>
    Public Sub UpDateDT(ByVal dt As DataTable, ByVal Row As String, ByVal Column As String, ByVal Value As Object)
        If Not dt.Columns.Contains(Column) Then
            Log("Error -- UpDateDT no column " & Column & " in " & dt.TableName)
            Return
        End If
        Dim dr As DataRow = Nothing
        For Each r As DataRow In dt.Rows
            If r.RowState <> DataRowState.Deleted AndAlso r(0).ToString = Row Then
                dr = r
                Exit For
            End If
        Next
        If dr Is Nothing Then dr = dt.Rows.Add(Row)
        dr(Column) = Value
    End Sub
#End Region

#Region "Windows"
    ''' <summary>
    ''' 013. Only a normal-state window is saved.
    ''' </summary>
    Public Sub SaveFormParms(ByVal frm As Form, Optional ByVal Name As String = "")
        If Name = "" Then Name = frm.Name
        If frm.WindowState = FormWindowState.Normal Then
            modMono.SaveSetting(AppName, Name, "Width", CStr(frm.Width))
            modMono.SaveSetting(AppName, Name, "Height", CStr(frm.Height))
            modMono.SaveSetting(AppName, Name, "Top", CStr(frm.Top))
            modMono.SaveSetting(AppName, Name, "Left", CStr(frm.Left))
        End If
    End Sub

    ''' <summary>
    ''' 013. One unparsable stored value resets the window to 500x500 at 0,0.
    ''' </summary>
    Public Sub RestoreFormParms(ByVal frm As Form, Optional ByVal Name As String = "")
        If Name = "" Then Name = frm.Name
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

    ''' <summary>
    ''' 013. Another process of this program's name is running.
    ''' </summary>
    Public Function MultipleInstances(ByVal Form As Form) As Boolean
        Return Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1
    End Function

    ''' <summary>
    ''' The files picked in an open dialog (none when cancelled). Key names the setting that keeps
    ''' the folder last used; an empty Key keeps none.
    ''' </summary>
    Public Function OpenMultiFileDialog(ByVal Key As String, ByVal Filter As String, Optional ByVal Multi As Boolean = True) As String()
        Using Dlg As New OpenFileDialog
            Dlg.Filter = Filter
            Dlg.Multiselect = Multi
            If Key <> "" Then Dlg.InitialDirectory = modMono.GetSetting(AppName, "Dialogs", Key, "")
            If Dlg.ShowDialog <> DialogResult.OK Then Return New String() {}
            If Key <> "" Then modMono.SaveSetting(AppName, "Dialogs", Key, Path.GetDirectoryName(Dlg.FileName))
            Return Dlg.FileNames
        End Using
    End Function

    ''' <summary>
    ''' The selected lines of the list to the clipboard.
    ''' </summary>
    Public Sub CopylstBoxtoClipboard(ByVal lst As ListBox)
        Dim sb As New Text.StringBuilder
        For Each Item As Object In lst.SelectedItems
            sb.AppendLine(Item.ToString)
        Next
        If sb.Length > 0 Then Clipboard.SetText(sb.ToString)
    End Sub

    ''' <summary>
    ''' Every line of the list into the file.
    ''' </summary>
    Public Sub ListBoxtoFile(ByVal lst As ListBox, ByVal FileName As String)
        Dim sb As New Text.StringBuilder
        For Each Item As Object In lst.Items
            sb.Append(Item.ToString & vbCrLf)
        Next
        File.WriteAllText(FileName, sb.ToString)
    End Sub

    ''' <summary>
    ''' The displayed log, as the list shows it: its errors and exceptions counted into the log, and
    ''' its errors and gaps over 5 seconds opened in NotePad.
    ''' </summary>
    Public Sub AnalyzeListBoxLog(ByVal lst As ListBox)
        Dim FN As String
        FN = AppPath & "log-snap.txt"

        ListBoxtoFile(lst, FN)
        Dim LogAnalysis As New clsLogAnalysis(FN)
        Log("The displayed log has " & LogAnalysis.Exceptions & " Exceptions and " & LogAnalysis.Errors & " Errors")
        FN = AppPath & "log-gaps" & AppName & "-display.txt"
        LogAnalysis.AnalyzeLog(FN, True, 5)
        modMono.Shell("notepad """ & FN & """", AppWinStyle.NormalFocus, False, -1)
    End Sub
#End Region

End Module
