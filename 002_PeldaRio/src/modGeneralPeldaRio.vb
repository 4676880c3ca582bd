Option Compare Text

Imports System.IO
''' <summary>
''' The rest of modGeneral: helpers that only this part calls, written from their callers (those
''' marked 013 are taken from 013's modGeneral).
''' </summary>
Partial Public Module modGeneral

    ''' <summary>
    ''' Runs of white space become one space, and the ends are trimmed, so that Split(" ") gives
    ''' the words.
    ''' </summary>
    Public Function RemoveSpaces(ByVal s As String) As String
        Return Text.RegularExpressions.Regex.Replace(s.Trim, "\s+", " ")
    End Function

    ''' <summary>
    ''' Keeps letters, digits and spaces.
    ''' </summary>
    Public Function OnlyLettersandNumbers(ByVal s As String) As String
        Dim sb As New Text.StringBuilder
        For Each C As Char In s
            If Char.IsLetterOrDigit(C) Or C = " "c Then sb.Append(C)
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The comma separated values of a setting, trimmed; a value in double quotes may hold commas.
    ''' </summary>
    Public Function SplitQuoted(ByVal s As String) As String()
        Dim Values() As String = SplitCSV(s)
        For i As Integer = 0 To Values.Length - 1
            Values(i) = Values(i).Trim
        Next
        Return Values
    End Function

    ''' <summary>
    ''' The first n characters of s are digits.
    ''' </summary>
    Public Function isNumber(ByVal s As String, ByVal n As Integer) As Boolean
        If s.Length < n Then Return False
        For i As Integer = 0 To n - 1
            If Not Char.IsDigit(s(i)) Then Return False
        Next
        Return True
    End Function

    Public Function ProgramTime(ByVal Start As DateTime, ByVal Name As String) As String
        Return "Processing Time for " & Name & " was " & Format((Now - Start).TotalSeconds, "###0.00") & " seconds"
    End Function

    ''' <summary>
    ''' The lines of a log file, a .gz one decompressed. Shared opens it even while another program
    ''' still writes it.
    ''' </summary>
    Public Function GetFileLines(ByVal FileName As String, ByVal [Shared] As Boolean) As String()
        Dim Data As String
        If FileName.ToLower.EndsWith(".gz") Then
            Dim Length As Long
            Dim ar() As Byte = DeCompressgz(FileName, Length)
            Data = Text.Encoding.Default.GetString(ar, 0, CInt(Length))
        Else
            Using s As New FileStream(FileName, FileMode.Open, FileAccess.Read, If([Shared], FileShare.ReadWrite, FileShare.Read))
                Using r As New StreamReader(s, Text.Encoding.Default)
                    Data = r.ReadToEnd
                End Using
            End Using
        End If
        Data = Data.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        If Data.EndsWith(vbLf) Then Data = Data.Substring(0, Data.Length - 1)
        Return Data.Split(ControlChars.Lf)
    End Function

    ''' <summary>
    ''' Up to Count bytes of the file from byte Start; fewer at its end.
    ''' </summary>
    Public Function ReadSomeBytes(ByVal FileName As String, ByVal Count As Long, ByVal Start As Long) As Byte()
        Using s As New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            s.Seek(Start, SeekOrigin.Begin)
            Dim ar(CInt(Math.Max(0, Math.Min(Count, s.Length - Start))) - 1) As Byte
            Dim n As Integer = 0
            Do While n < ar.Length
                Dim r As Integer = s.Read(ar, n, ar.Length - n)
                If r = 0 Then Exit Do
                n += r
            Loop
            If n < ar.Length Then ReDim Preserve ar(n - 1)
            Return ar
        End Using
    End Function

    ''' <summary>
    ''' Selects (or clears) every cell of the grid.
    ''' </summary>
    Public Sub SelectAll(ByVal dgv As DataGridView, ByVal SelectFlag As Boolean)
        If SelectFlag Then
            dgv.SelectAll()
        Else
            dgv.ClearSelection()
        End If
    End Sub

    ''' <summary>
    ''' 013. ar must not be empty; its first entry becomes the shown text.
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

    ''' <summary>
    ''' The folder picked in a folder dialog ("" when cancelled). Key names the setting that keeps
    ''' the folder last used.
    ''' </summary>
    Public Function OpenDirDialog(ByVal Key As String) As String
        Using Dlg As New FolderBrowserDialog
            Dlg.SelectedPath = modMono.GetSetting(AppName, "Dialogs", Key, "")
            If Dlg.ShowDialog <> DialogResult.OK Then Return ""
            modMono.SaveSetting(AppName, "Dialogs", Key, Dlg.SelectedPath)
            Return Dlg.SelectedPath
        End Using
    End Function

    ''' <summary>
    ''' The first of Files that exists, "" for none. Files on a server (\\) are tried only when
    ''' LooktoServer is set, as a server that doesn't answer holds the caller up.
    ''' </summary>
    Public Function LookforFile(ByVal LooktoServer As Boolean, ByVal Files() As String) As String
        For Each F As String In Files
            If F.StartsWith("\\") And Not LooktoServer Then Continue For
            If File.Exists(F) Then Return F
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The editor of the options (TextEditor), else the first known one found; "" for none.
    ''' </summary>
    Public Function GetTextEditor() As String
        Dim Editor As String = MasterOptions.Opt("TextEditor")
        If Editor <> "" AndAlso File.Exists(Editor) Then Return Editor
        Return LookforFile(False, TextEditorsLocations)
    End Function

    ''' <summary>
    ''' The Dat tool of the options (DatTool), else the first known one found; "" for none.
    ''' </summary>
    Public Function GetDatTool() As String
        Dim Tool As String = MasterOptions.Opt("DatTool")
        If Tool <> "" AndAlso File.Exists(Tool) Then Return Tool
        Return LookforFile(True, DATToolLocations)
    End Function

End Module
