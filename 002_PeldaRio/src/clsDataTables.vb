' Keeps a registry of table definitions, each tied to a dbTable enum value and described by a
' pipe-separated Control string of "column,typecode[,?,width]" entries. CheckDB opens a database,
' creates its tables through InitDataBaseTables, aligns existing ones through
' UpdateDatabaseSchemas, then closes it. InitDT turns a Control string into a typed DataTable,
' which InitDGV and DoDisplays bind to a grid using widths, formats and the display settings
' stored by AddBatchData. The constructor publishes the instance as modData.DataTables, and the
' shared UpdateDB and several instance methods go through that global rather than Me, so one
' instance must exist first.
Option Compare Text
Imports PeldaRio.modData, PeldaRio.modDataBase
Public Class clsDataTables
  Dim c_DataTables As New List(Of clsDataTable)
  ''' <summary>
  ''' Keys are a bare column name or "Table.Column"; values are the width strings from the
  ''' constructor, read as fill weights by GetWidth.
  ''' </summary>
  Dim c_Widths As New Hashtable(50)

  Public Sub New()
    ' Each "name,width" pair becomes one entry, e.g. "IP,25" maps IP to "25"; a repeated name
    ' would make Hashtable.Add throw.
    Dim ColWidths As String = "Idx,5|IP,25|DN,20|CallID,40|Priority,10|File Name,20|Duration,10|Count,5|Date,10|UserType,5"
    For Each Width As String In ColWidths.Split("|")
      Dim s() As String = Width.Split(",")
      c_Widths.Add(s(0), s(1))
    Next
    modData.DataTables = Me
  End Sub
  Public Function GetTables() As List(Of clsDataTable)
    Return c_DataTables
  End Function
  ''' <summary>
  ''' Always returns True; a second registration with an existing name is ignored and the first
  ''' definition is kept.
  ''' </summary>
  Public Function Add(ByVal Name As String, ByVal Control As String, ByVal Indexes As String, _
                      ByVal DateColumn As String, ByVal Agging As Agging, MakeDB As Boolean) As Boolean

    For Each t As clsDataTable In c_DataTables
      ' Option Compare Text makes this match case-insensitive, so "calls" and "Calls" count as the
      ' same table.
      If t.TableName = Name Then Return True
    Next
    ' The clsDataTable constructor parses Name into a dbTable value, so a name that is not an enum
    ' member throws here.
    Dim nT As New clsDataTable(Name, Control, Indexes, DateColumn, Agging, MakeDB)
    c_DataTables.Add(nT)
    Return True
  End Function
  ''' <summary>
  ''' Checks each dbTable value in turn; Check throws on the first value that is not registered
  ''' exactly once.
  ''' </summary>
  Private Sub InitDataTables()
    For Each D As dbTable In [Enum].GetValues(GetType(dbTable))
      Check(D)
    Next
  End Sub
  Public Sub Check(ByVal Table As dbTable)
    Dim Cnt As Integer = 0
    For Each t As clsDataTable In c_DataTables
      If t.Table = Table Then Cnt = Cnt + 1
    Next
    ' Zero registrations and duplicates both fail, e.g. a table added under two names that parse
    ' to one enum value gives "cnt=2".
    If Cnt <> 1 Then
      Throw New System.Exception("Table " + Table.ToString + " cnt=" & Cnt)
    End If
  End Sub
  Private Sub DumpTables()
    Log("Name,Agging,Date Column,Keys,Control")
    For Each t As clsDataTable In c_DataTables
      With t
        lg.log("{0} - {1} - {2} - {3} - {4}", .TableName, .Agging.ToString, .DateColumn, .Keys, .Control)
      End With
    Next
  End Sub
  ''' <summary>
  ''' Returns the first entry of the pipe-separated Keys, e.g. "Idx|Date" gives "Idx"; an unknown
  ''' table gives "".
  ''' </summary>
  Public Function GetIndexName(ByVal TableName As String) As String
    For Each t As clsDataTable In c_DataTables
      If t.TableName = TableName Then
        Return t.Keys.Split("|")(0)
      End If
    Next
    Return ""
  End Function
  ''' <summary>
  ''' Matches enum names case-insensitively and throws rather than returning a default when nothing
  ''' matches.
  ''' </summary>
  Public Function GetTableIdx(ByVal TableName As String) As dbTable
    For Each d As dbTable In [Enum].GetValues(GetType(dbTable))
      If d.ToString = TableName Then Return d
    Next
    Throw New Exception("Invalid Table Name " + TableName)
  End Function
  ''' <summary>
  ''' Throws through GetTable when the table is not registered, whereas the string overload below
  ''' returns "".
  ''' </summary>
  Public Function GetControl(ByVal Table As dbTable) As String
    Return GetTable(Table).Control
  End Function
  Public Function GetControl(ByVal Table As String) As String
    For Each t As clsDataTable In c_DataTables
      If t.Table.ToString = Table Then
        Return t.Control
      End If
    Next
    Return ""
  End Function
  Private Function GetTable(ByVal Table As dbTable) As clsDataTable
    For Each t As clsDataTable In c_DataTables
      If t.Table = Table Then Return t
    Next
    Throw New Exception("GetTable could not find table for -> " + Table.ToString)
  End Function
  Friend Sub CheckDB(ByVal Name As String, ByVal Options As clsBatchOptions, _
                     ByVal CreateIfNotPresent As Boolean, ByVal EraseDB As Boolean, _
                     ByVal AsktoDelete As Boolean, _
                     ByVal Device As DevType, D As Date)
    Dim db As DataBase = GetDB(Name, Options)
    ' The SQLite file at DBConfigPath/DBName/DBName.db3 is deleted before the open below, so
    ' OpenDB never sees the old file.
    If EraseDB And db.DBType = DB_Type.SQLite Then
      Dim DBN As String = Options.Opt("DBConfigPath") & DirSep & _
              Options.Opt("DBName") & DirSep & Options.Opt("DBName") & ".db3"
      KillFileNoTest(DBN)
    End If
    If Not db.isDataBaseOpen() Then
      ' On a failed open nothing is created or updated; the error is logged and the method
      ' returns.
      If Not db.OpenDB(Options, True, Device, D) Then
        Log("Error -- Can not open DataBase " + Name + " -- check options and try again")
        Exit Sub
      End If
    End If
    ' Tables are created first so UpdateDatabaseSchemas only has to adjust existing ones; the
    ' database is closed afterwards even if it was already open on entry.
    DataTables.InitDataBaseTables(db, CreateIfNotPresent, Options, AsktoDelete)
    UpdateDatabaseSchemas(db)
    db.Close()
  End Sub
  Friend Function InitDataBaseTables(ByVal DB As DataBase, ByVal CreateifNotPresent As Boolean, ByVal Options As clsBatchOptions, _
                                     ByVal AsktoDelete As Boolean) As Boolean
    Dim DoIt As Boolean = True
    Try
      Dim MSG As String
      If CreateifNotPresent Then
        Log("Automtic Mode: Will Create DB " & Options.Opt("DBName") & " if it is not present for file=" & DB.FileName)
      Else
        If AsktoDelete Or DoIt Then
          MSG = "Are you sure that you want to Delete and Create a new verison of the DataBase for " & Options.Opt("DBName") & " DBType=" & Options.Opt("DBType")
        End If
        Log("Will Drop and Create Database -> " & Options.Opt("DBName") & " with DBType=" & Options.Opt("DBType") & " file=" & DB.FileName())
      End If
      If Not DB.isDataBaseOpen() Then
        Log("Error -- Unable to Open Data Base -- Stopping -- Routine InitDB")
        Return False
      End If
      For Each T As clsDataTable In c_DataTables
        With T
          If Not .MakeDB Then Continue For
          ' In automatic mode existing tables are left alone; otherwise every MakeDB table goes to
          ' CreateTable, present or not. The first failure returns False and skips InitExtra.
          If DB.TablePresent(.TableName) And CreateifNotPresent Then Continue For
          If Not DB.CreateTable(.TableName, .Control, .Keys) Then Return False
        End With
      Next
      InitExtra(DB, CreateifNotPresent)
      Return True
    Catch ex As Exception
      Log("InitDB", ex)
      Return False
    End Try
  End Function
  Private Sub InitExtra(ByVal db As DataBase, ByVal Automatic As Boolean)
    ' Script files are looked up under AppPath with extension "db3" for SQLite and "SQL" for every
    ' other database type.
    Dim EXT As String = "SQL"
    If db.DBType = DB_Type.SQLite Then EXT = "db3"
    Dim FN As String = AppPath & "CannedQueries." & EXT
    If System.IO.File.Exists(FN) Then
      ' CannedQuerySize gives -1 for a missing table and 0 for an empty one, so both trigger a
      ' rebuild; a populated table is left untouched. The whole script runs as a single Execute
      ' call.
      If CannedQuerySize(db) <= 0 Then
        Log("Rebuild CannedQueries for " + db.DBName)
        db.Execute("Drop Table if EXISTS CannedQueries")
        Dim Script As String = System.IO.File.ReadAllText(FN)
        db.Execute(Script)
      End If
    End If
    FN = AppPath & "GraphDataV." & EXT
    If System.IO.File.Exists(FN) Then
      ' Unlike CannedQueries, the views are dropped and rebuilt whenever the script file exists.
      Log("Rebuild GraphDataV:" & db.DBName)
      db.Execute("DROP VIEW IF EXISTS GraphDataV;")
      db.Execute("DROP VIEW IF EXISTS OSV_Resource_USAGE_V;")
      Dim Script As String = System.IO.File.ReadAllText(FN)
      ' Statements run one at a time, with line breaks flattened to spaces; a negative result is
      ' logged and the remaining statements still run.
      For Each SQL As String In Script.Split(";")
        SQL = CleanPrintable(SQL.Replace(vbLf, " ").Replace(vbCr, " "))
        If SQL.Trim.Equals("") Then Continue For
        Dim RC As Integer = db.Execute(SQL & ";")
        If RC < 0 Then
          Log("Error -- SQL Failed for --> " & SQL)
        End If
      Next
    End If
  End Sub

  Private Function CannedQuerySize(ByVal DB As DataBase) As Integer
    If Not DB.TablePresent("CannedQueries") Then Return -1
    Return DB.Count("CannedQueries")
  End Function
  Public Function InitDT(ByVal Table As dbTable) As DataTable
    Return InitDT(Table.ToString, GetTable(Table).Control)
  End Function
  ''' <summary>
  ''' Builds an empty typed table: A=Integer, I=UInteger, L=Int64, D/T/M=Date, F=Double, S=String.
  ''' Other codes such as R keep the default String type, entries with fewer than two fields are
  ''' skipped and a repeated column keeps its first definition. E.g. "Idx,A|Start,D" gives an
  ''' Integer Idx and a Date Start column.
  ''' </summary>
  Public Function InitDT(ByVal Name As String, ByVal Control As String) As DataTable
    Dim D As New DataTable
    Dim F() As String
    D.TableName = Name
    For Each F1 As String In Control.Split("|")
      F = F1.Split(",")
      If F.Length < 2 Then Continue For
      If D.Columns.Contains(F(0)) Then Continue For
      With D.Columns.Add(F(0))
        If F(1) = "A" Then .DataType = GetType(Integer)
        If F(1) = "I" Then .DataType = GetType(UInteger)
        If F(1) = "L" Then .DataType = GetType(Int64)
        If F(1) = "D" Or F(1) = "T" Or F(1) = "M" Then .DataType = GetType(Date)
        If F(1) = "F" Then .DataType = GetType(Double)
        If F(1) = "S" Then .DataType = GetType(String)
      End With
    Next
    Return D
  End Function
  ''' <summary>
  ''' The delegate fills an empty typed table; an empty result returns 0 without touching the
  ''' database, otherwise the rows are written by DTtoDB and their count returned.
  ''' </summary>
  Friend Shared Function UpdateDB(ByVal Table As dbTable, ByVal DB As DataBase, ByVal UpdateDT As UpdateDataTable) As Integer
    Dim dt As DataTable = DataTables.InitDT(Table.ToString, DataTables.GetTable(Table).Control)
    UpdateDT(dt)
    If dt.Rows.Count = 0 Then Return 0
    DB.DTtoDB(dt)
    Return dt.Rows.Count
  End Function
  ''' <summary>
  ''' Lists only tables flagged MakeDB, the same set that InitDataBaseTables and
  ''' UpdateDatabaseSchemas work on.
  ''' </summary>
  Public Function GetDBTable() As List(Of String)
    Dim DBT As New List(Of String)
    For Each t As clsDataTable In c_DataTables
      If t.MakeDB Then DBT.Add(t.TableName)
    Next
    Return DBT
  End Function


  ''' <summary>
  ''' Lookup order is "Table.Column", then "Column", then 10; e.g. Name "Calls" and column "IP"
  ''' finds no "Calls.IP" and returns 25.
  ''' </summary>
  Private Function GetWidth(ByVal Name As String, ByVal ColName As String) As Integer
    If c_Widths.Contains(Name + "." + ColName) Then
      Return CInt(c_Widths.Item(Name + "." + ColName))
    End If
    If c_Widths.Contains(ColName) Then Return CInt(c_Widths.Item(ColName))
    Return 10
  End Function
  Friend Delegate Sub InitDGV_in(ByVal Name As String, ByVal Control As String, ByVal DGV As DataGridView, ByVal BaseDT As DataTable, ByVal TBL As dbTable, ByVal SortColumn As String, ByVal SortDirection As String)
  Friend Sub InitDGV(ByVal Name As String, ByVal Control As String, ByVal DGV As DataGridView, ByVal BaseDT As DataTable, ByVal TBL As dbTable, Optional ByVal SortColumn As String = "", Optional ByVal SortDirection As String = "Asc")
    If DGV Is Nothing Then Exit Sub
    ' Calls from another thread are re-sent to the grid's UI thread with the same arguments and
    ' end here.
    If DGV.InvokeRequired Then
      Dim g As New InitDGV_in(AddressOf InitDGV)
      DGV.Invoke(g, {Name, Control, DGV, BaseDT, TBL, SortColumn, SortDirection})
      Exit Sub
    End If

    With DGV
      .DataSource = BaseDT
      .Tag = TBL
      .ReadOnly = True
      .AllowUserToAddRows = False
      .MultiSelect = True
      If Opt_AutoSize_Rows Then .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
      Dim s() As String
      Dim Width As Integer
      For Each F As String In Control.Split("|")
        s = F.Split(",")
        ' Control entries with no matching grid column are skipped, so Control may list more
        ' columns than the bound table holds.
        If .Columns(s(0)) Is Nothing Then Continue For
        ' A fourth field overrides the width table; a positive width becomes a fill weight, while
        ' zero or less sets a fixed pixel width equal to its negation, e.g. "-80" gives 80 pixels.
        If s.Length >= 4 Then
          Width = CInt(s(3))
        Else
          Width = GetWidth(Name, s(0))
        End If
        If s(1) = "D" Then .Columns(s(0)).DefaultCellStyle.Format = "MM-dd-yy HH:mm:ss"
        If s(1) = "M" Then .Columns(s(0)).DefaultCellStyle.Format = "MM-dd-yy HH:mm:ss-fff"
        If s(1) = "R" Then .Columns(s(0)).DefaultCellStyle.Format = "0.##"
        If s(1) = "T" Then .Columns(s(0)).DefaultCellStyle.Format = "MM-dd HH:mm:ss-ffffff"

        If Width > 0 Then
          .Columns(s(0)).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
          .Columns(s(0)).FillWeight = Width
        Else
          .Columns(s(0)).Width = -Width
        End If
      Next
      If Not SortColumn = "" Then
        Dim C As DataGridViewColumn = .Columns(SortColumn)
        ' Any direction other than "Asc" (case-insensitive) sorts descending; the glyph is set so
        ' the header matches the applied sort.
        If SortDirection = "Asc" Then
          C.HeaderCell.SortGlyphDirection = SortOrder.Ascending
          .Sort(C, System.ComponentModel.ListSortDirection.Ascending)
        Else
          C.HeaderCell.SortGlyphDirection = SortOrder.Descending
          .Sort(C, System.ComponentModel.ListSortDirection.Descending)
        End If
      End If
    End With
  End Sub
  Friend Sub DoDisplays(ByVal tbl As clsTableDef, ByVal dt As DataTable, ByVal TabName As String)

    With tbl
      ' The grid comes from Tabs.SetupTab for the tab name and is bound before rows and columns
      ' are hidden.
      Dim DGV As DataGridView = Tabs.SetupTab(TabName)
      DataTables.InitDGV(.Table.ToString, DataTables.GetControl(.Table), DGV, dt, tbl.Table, .DisplaySortColumn, .DisplaySortDirection)
      If Not .RowHideColumn.Equals("") Then
        ' Rows whose RowHideColumn value reads "0" are deleted from the bound table; walking
        ' backwards keeps the remaining indexes valid when a deleted row leaves the collection.
        For I As Integer = dt.Rows.Count - 1 To 0 Step -1
          Dim Val As String = dt.Rows(I)(.RowHideColumn).ToString
          If Val = "0" Then
            dt.Rows(I).Delete()
          End If
        Next
      End If
      For Each H As String In .DisplayHides
        If H.Equals("") Then Continue For
        ' A hide column missing from the grid is logged with the grid's column names and skipped
        ' rather than failing the display.
        If Not DGV.Columns.Contains(H) Then
          Dim s As String = ""
          For Each C As DataGridViewColumn In DGV.Columns
            s = s & C.Name & "|"
          Next
          Log("Error -- Column " & H & " does not exist in datagridview " & .DisplayName & " cols=" & Join(.DisplayHides, "|") & " dgv=" & s)
          Continue For
        Else
          If Not H.Equals("") Then DGV.Columns(H).Visible = False
        End If
      Next
      If Opt_AutoSize_Rows Then DGV.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
    End With
    ' Focus goes back to the grid Tabs reports as selected, after the new tab has been set up.
    If Tabs.SelectedDGV IsNot Nothing Then Tabs.SelectedDGV.Select()

  End Sub
  Friend Sub DoDisplays(ByVal tbl As clsTableDef, ByVal DT As DataTable)
    ' Empty tables create no tab at all.
    If DT.Rows.Count = 0 Then Exit Sub
    DoDisplays(tbl, DT, tbl.DisplayName)
  End Sub

#Region "Batch Data"
  ''' <summary>
  ''' Entries are appended without a duplicate check; GetTableDefinition returns the first one for a
  ''' given table.
  ''' </summary>
  Dim c_BatchTableData As New List(Of clsTableDef)
  Friend Function AddBatchData(ByVal Type As dbTable, ByVal toDt As UpdateDataTable, ByVal DisplayName As String, _
                               ByVal DisplayOK As Boolean, ByVal MakeCSV As Boolean, _
                               ByVal MakeDB As Boolean, ByVal DoforCapFile As Boolean, _
                               ByVal DisplayInfo As String) As clsTableDef
    Dim Dff As New clsTableDef
    c_BatchTableData.Add(Dff)
    With Dff
      .Table = Type
      If DisplayName.Equals("") Then
        .DisplayName = Type.ToString
      Else
        .DisplayName = DisplayName
      End If
      .toDt = toDt
      .DisplayOK = DisplayOK
      .MakeCSV = MakeCSV
      .MakeDB = MakeDB
      .DoforCAPFile = DoforCapFile
      .DisplayInfo = DisplayInfo
      ' DisplayInfo is "hides|sortColumn|direction[|rowHideColumn]", e.g. "Idx,IP|Date|Desc" hides
      ' Idx and IP and sorts by Date descending with no row hiding. Any other field count disables
      ' sorting and hiding.
      Dim DI() As String = DisplayInfo.Split("|")
      If DI.Length = 3 Or DI.Length = 4 Then
        If Not DI(0).Equals("") Then
          .DisplayHides = DI(0).Split(",")
        Else
          .DisplayHides = InitArray(New String() {})
        End If
        .DisplaySortColumn = DI(1)
        .DisplaySortDirection = DI(2)
        If DI.Length = 4 Then
          .RowHideColumn = DI(3)
        Else
          .RowHideColumn = ""
        End If
      Else
        .DisplayHides = InitArray({""})
        .DisplaySortColumn = ""
        .DisplaySortDirection = ""
      End If
    End With
    Return Dff
  End Function
  Friend Function GetTableDefinition(ByVal Type As dbTable) As clsTableDef
    For Each T As modData.clsTableDef In c_BatchTableData
      If T.Table = Type Then Return T
    Next
    Return Nothing
  End Function
#End Region
  Friend Sub UpdateDatabaseSchemas(ByVal DB As DataBase)
    If Not DB.isDataBaseOpen Then Exit Sub
    Dim Updated As Boolean
    Dim CNT As Integer
    Dim tbls As String = ""
    CNT = 0
    For Each T As clsDataTable In c_DataTables
      If Not T.MakeDB Then Continue For
      ' Existing tables go to UpdateTable, which reports through the ByRef Updated flag; missing
      ' MakeDB tables are created here, so this also works on a database that InitDataBaseTables
      ' skipped.
      If DB.TablePresent(T.TableName) Then
        UpdateTable(T.TableName, T.Control, T.Keys, DB, Updated)
        If Updated Then
          tbls = tbls & T.TableName & ","
          CNT += 1
        End If
      Else
        DB.CreateTable(T.TableName, T.Control, T.Keys)
      End If
    Next
    ' RemoveLast is applied to the comma-joined list of names of tables that UpdateTable reported
    ' as updated.
    lg.LogDebug("For db=" & DB.DBName & " cnt=" & CNT & " Tables=" & RemoveLast(tbls))
  End Sub
  ''' <summary>
  ''' One registered table: name, Control column string, pipe-separated keys, date column and aging
  ''' mode, plus whether it belongs in the database.
  ''' </summary>
  Public Class clsDataTable
    Friend Table As dbTable

    Friend TableName As String = ""
    Friend Control As String = ""
    Friend Keys As String = ""
    Friend DateColumn As String = ""
    Friend Agging As Agging = modData.Agging.None
    Friend MakeDB As Boolean
    Public Sub New(ByVal Name As String, ByVal Control As String, ByVal Key As String, _
                   ByVal DateColumn As String, ByVal Agging As Agging, ByVal MakeDB As Boolean)
      Me.TableName = Name
      Me.Control = Control
      Me.Keys = Key
      Me.MakeDB = MakeDB
      ' Without aging an empty date column becomes "None"; with aging a date column that does not
      ' appear in Control is only logged and still kept.
      If Agging = modData.Agging.None Then
        If DateColumn.Equals("") Then DateColumn = "None"
      Else
        ' String.Contains is a substring test, so a date column name that only appears inside
        ' another column's name still passes.
        If Not Control.Contains(DateColumn) Then
          Log("Invalid Date Column in table " + Name + " date=" + DateColumn)
        End If
      End If
      Me.DateColumn = DateColumn
      Me.Agging = Agging
      ' Enum.Parse throws when Name is not a dbTable member name, which stops the registration in
      ' Add.
      Me.Table = [Enum].Parse(GetType(dbTable), Name)
    End Sub
  End Class
End Class
