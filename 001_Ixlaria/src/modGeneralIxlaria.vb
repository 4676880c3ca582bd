Option Compare Text

Imports System.IO
''' <summary>
''' The rest of modGeneral (002's file is linked): helpers that only this part calls, or calls in
''' its own form. Those marked 013 or 002 are taken from that part's files, the rest are written
''' from their callers.
''' </summary>
Partial Public Module modGeneral

#Region "Forwarders"
    Public Function InitDT(ByVal Table As dbTable) As DataTable
        Return DataTables.InitDT(Table)
    End Function

    Public Sub InitDGV(ByVal Name As String, ByVal Control As String, ByVal DGV As DataGridView, ByVal BaseDT As DataTable, Optional ByVal SortColumn As String = "", Optional ByVal SortDirection As String = "Asc")
        DataTables.InitDGV(Name, Control, DGV, BaseDT, SortColumn, SortDirection)
    End Sub

    Public Sub CheckDB(ByVal Name As String, ByVal Options As clsBatch.clsBatchOptions, ByVal CreateIfNotPresent As Boolean, ByVal EraseDB As Boolean, ByVal AsktoDelete As Boolean, ByVal Device As DevType, ByVal D As Date)
        DataTables.CheckDB(Name, Options, CreateIfNotPresent, EraseDB, AsktoDelete, Device, D)
    End Sub
#End Region

#Region "Time"
    ''' <summary>
    ''' 002. Seconds as "ddd hh:mm:ss"; above 999 days, or below 0, gives zero.
    ''' </summary>
    Public Function Duration(ByVal Seconds As Double) As String
        If Seconds < 0 Then Seconds = 0
        If Seconds > (999& * 24& * 60& * 60& * 1&) Then Seconds = 0
        Return String.Format("{0:000} {1:00}:{2:00}:{3:00}", Seconds \ (60 * 60 * 24), (Seconds \ (60 * 60)) Mod 24, (CLng(Seconds) Mod 3600) \ 60, Seconds Mod 60)
    End Function

    ''' <summary>
    ''' 013. StartSec 0 means not started and gives "00:00:00". A 3725-second gap gives "01:02:05".
    ''' </summary>
    Public Function Duration(ByVal StartSec As Integer, ByVal LastSec As Integer) As String
        If StartSec = 0 Then Return "00:00:00"
        Dim sec As Integer = LastSec - StartSec
        Return String.Format("{0:00}:{1:00}:{2:00}", sec \ 3600, (sec Mod 3600) \ 60, sec Mod 60)
    End Function

    ''' <summary>
    ''' 002, for this part's batch. A negative span is logged with the call and given by its size;
    ''' one too long for the 10-character column is logged and cut.
    ''' </summary>
    Public Function Duration(ByVal StartSec As Integer, ByVal LastSec As Integer, ByVal Batch As clsBatch, ByVal CallID As String) As String
        If StartSec = 0 Then Return "00:00:00"
        Dim Dur As Integer = LastSec - StartSec
        If Dur < 0 Then
            Log("Warning -- Duration is negative for Start=" & ToDate(StartSec) & " " & CallID & DumpBatch(Batch))
            Dur = Math.Abs(Dur)
        End If
        Dim sDur As String = String.Format("{0:00}:{1:00}:{2:00}", Dur \ 3600, (Dur Mod 3600) \ 60, Dur Mod 60)
        If sDur.Length > 10 Then
            Log("Warning -- Duration is longer than 10 char dur=" + sDur)
            sDur = Mid(sDur, 1, 10)
        End If
        Return sDur
    End Function

    ''' <summary>
    ''' 013. Needs exactly h:m:s, so "01:02:05" gives 3725; fewer fields throw.
    ''' </summary>
    Public Function DurationtoSec(ByVal Duration As String) As Integer
        Dim parts() As String = Split(Duration, ":", , CompareMethod.Text)
        Return CInt(parts(0)) * 3600 + CInt(parts(1)) * 60 + CInt(parts(2))
    End Function
#End Region

#Region "Values"
    ''' <summary>
    ''' An empty array of T.
    ''' </summary>
    Public Function InitArray(Of T)() As T()
        Return New T() {}
    End Function

    ''' <summary>
    ''' 013. Zero counts as no value: (0,5) gives 5, (3,0) gives 3 and (0,0) gives 0.
    ''' </summary>
    Public Function MinNon0(ByVal a As Integer, ByVal b As Integer) As Integer
        If a = 0 Then Return b
        If b = 0 Then Return a
        If a < b Then Return a
        Return b
    End Function

    ''' <summary>
    ''' MinNon0 for times and response times that are not whole numbers.
    ''' </summary>
    Public Function MinNon0(ByVal a As Double, ByVal b As Double) As Double
        If a = 0 Then Return b
        If b = 0 Then Return a
        If a < b Then Return a
        Return b
    End Function

    Public Sub Swap(Of T)(ByRef a As T, ByRef b As T)
        Dim tmp As T = a
        a = b
        b = tmp
    End Sub

    ''' <summary>
    ''' 013. Keeps only the last two digits, so 0x1AB gives "AB" and -1 gives "FF".
    ''' </summary>
    Public Function Hex2(ByVal i As Integer) As String
        Return Right("00" & Hex(i), 2)
    End Function

    ''' <summary>
    ''' 013. Values of 256 and above give 0, e.g. "1FF" gives 0.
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
    ''' 013. Characters outside the hex ranges are skipped, so "0x1A" reads as "01A", which is 26.
    ''' </summary>
    Public Function HextoLong(ByVal s As String) As Long
        HextoLong = 0
        For Each C As Char In s.ToCharArray
            If CStr(C) >= "0" And CStr(C) <= "9" Then
                HextoLong = HextoLong * 16 + Val(C)
            ElseIf CStr(C) >= "A" And CStr(C) <= "F" Then
                HextoLong = HextoLong * 16 + Asc(C) - Asc("A") + 10
            ElseIf CStr(C) >= "a" And CStr(C) <= "f" Then
                HextoLong = HextoLong * 16 + Asc(C) - Asc("a") + 10
            End If
        Next
    End Function

    ''' <summary>
    ''' 013. The Length bytes from Start are all printable (space to z).
    ''' </summary>
    Public Function isText(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer) As Boolean
        For i As Integer = Start To Start + Length - 1
            If ar(i) < 32 Or ar(i) > 122 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The first IPv4 address in s (a REGISTER's contact, say); "" when it holds none.
    ''' </summary>
    Public Function GetIPfromString(ByVal s As String) As String
        Return Text.RegularExpressions.Regex.Match(s, "\b\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}\b").Value
    End Function

    ''' <summary>
    ''' 002 (clsCSTA_UC). Keeps only digits and "+", stopping at the first "&gt;".
    ''' </summary>
    Public Function CleanDN(ByVal s As String) As String
        Dim o As String = ""
        For Each c As Char In s.ToCharArray
            Select Case c
                Case "0"c To "9"c
                    o &= c
                Case "+"c
                    o &= c
                Case ">"c
                    Return o
            End Select
        Next
        Return o
    End Function

    ''' <summary>
    ''' "state=count" for each row state the table holds, e.g. "Added=12".
    ''' </summary>
    Public Function DTRowState(ByVal dt As DataTable) As List(Of String)
        Dim States As New List(Of String)
        For Each State As DataRowState In [Enum].GetValues(GetType(DataRowState))
            Dim n As Integer = 0
            For Each r As DataRow In dt.Rows
                If r.RowState = State Then n += 1
            Next
            If n > 0 Then States.Add(State.ToString & "=" & n)
        Next
        Return States
    End Function
#End Region

#Region "Files"
    ''' <summary>
    ''' The files in Dir matching any of the masks ("*.cap|*.cap.gz"), each once; none when Dir
    ''' is missing.
    ''' </summary>
    Public Function GetFilesByExtension(ByVal Dir As String, ByVal Masks As String) As String()
        Dim Files As New List(Of String)
        If Not Directory.Exists(Dir) Then Return Files.ToArray
        For Each Mask As String In Masks.Split("|"c)
            If Mask.Trim = "" Then Continue For
            For Each F As String In Directory.GetFiles(Dir, Mask.Trim)
                If Not Files.Contains(F) Then Files.Add(F)
            Next
        Next
        Return Files.ToArray
    End Function

    ''' <summary>
    ''' The capture of a batch's messages and the one of its MIME bodies, merged in time order
    ''' into MergedFile.
    ''' </summary>
    Public Function MergeMime(ByVal CapFile As String, ByVal MimeFile As String, ByVal MergedFile As String) As Boolean
        If Not File.Exists(MimeFile) Then Return False
        Return New clsCAPReader().MergeAndSortCaps(New String() {MimeFile}, CapFile, MergedFile, 0)
    End Function

    ''' <summary>
    ''' 013. The Dat tool's jar, "" when none is found.
    ''' </summary>
    Public Function GetDatTool() As String
        Dim files() As String = {"c:\Program Files\Siemens\dat.jar", "c:\Program Files\Siemens\dat\dat.jar", "\\toolserver.example\HIPATH8000\Public\Tools\DAT\dat.jar"}
        For Each F As String In files
            If File.Exists(F) Then Return F
        Next
        Return ""
    End Function
#End Region

#Region "Windows"
    ''' <summary>
    ''' 002. Selects (or clears) every cell of the grid.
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
#End Region

End Module
