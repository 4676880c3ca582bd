' Keeps a registry of table definitions, each described by a "|"-separated control string of
' "column,type[,size[,width]]" entries, and uses it to build typed DataTables, create or update
' database schemas and lay out grid views. The constructor loads a column-width lookup, publishes
' itself through the shared DataTables reference, then walks every dbTable value so each domain
' class can register its tables, with Check demanding exactly one definition per value. CheckDB
' opens a database, optionally erases it, and runs InitDataBaseTables and then
' UpdateDatabaseSchemas before closing it. Option Compare Text makes the string comparisons below
' case-insensitive.
Option Compare Text

Imports System.Data.SQLite
Imports System.Data.Common
Imports MySql.Data.MySqlClient
Imports System.IO
Public Class clsDataTables
    ''' <summary>
    ''' Definitions in registration order, which follows the order of the dbTable values walked in
    ''' InitDataTables.
    ''' </summary>
    Private c_DataTables As List(Of clsDataTable) = New List(Of clsDataTable)
    ''' <summary>
    ''' Maps a bare column name, or "Table.Column" for a per-table override, to a display width
    ''' stored as a string.
    ''' </summary>
    Private c_Widths As Hashtable = New Hashtable(50)
    Sub New()
        ' "name,width" pairs split on "|". Hashtable.Add throws on a repeated key, so each name
        ' may appear only once. "Files.File,35" overrides "File,4" for the Files table only.
        Dim w As String = "Index,5|IP,25|DN,20|CallID,40|Dispostion,20|CType,16|UserAgent,64|LastRegister,30|NextRegisterDue,30|Files,20|IPNumber,32|Duration,10|Seq_Diff,6|Patch,25|Signatures,20|Messages,40|Counts,5|Disposition,8|Item,10|Value,20|Count,5|Extra,40|Files.File,35|File,4|Start,20|AuxFiles.File,35"
        Dim Cnt As String = w
        Dim tmp() As String
        For Each n As String In Cnt.Split("|")
            tmp = n.Split(",")
            c_Widths.Add(tmp(0), tmp(1))
        Next
        ' InitMiscTables calls DataTables.Add, so the shared reference must point at this instance
        ' before InitDataTables runs.
        DataTables = Me
        InitDataTables()
    End Sub
    Public Function GetTables() As List(Of clsDataTable)
        Return c_DataTables
    End Function
    ''' <summary>
    ''' Always returns True and does not look for duplicates; Check catches those.
    ''' </summary>
    Public Function Add(Name As String, Control As String, Indexes As String, DateColumn As String, Agging As Agging, MakeDB As Boolean) As Boolean
        Dim DT As New clsDataTable(Name, Control, Indexes, DateColumn, Agging, MakeDB)
        c_DataTables.Add(DT)
        Return True
    End Function
    Private Sub InitDataTables()
        ' Check runs right after each value is offered to every registrar, so a value that ends up
        ' with no definition, or with two, throws during construction.
        For Each tbl As modData.dbTable In [Enum].GetValues(GetType(modData.dbTable))
            clsFiles.InitTables(tbl)
            clsSIPTask.InitTables(tbl)
            clsQ931.InitTables(tbl)
            clsEvents.InitTables(tbl)
            clsCDR.InitTables(tbl)
            clsPerSecondData.InitTables(tbl)
            clsRTPData.InitTables(tbl)
            clsInterval.InitTables(tbl)
            clsBranchInterval.InitTable(tbl)
            clsRegisters.DataBaseDef(tbl)
            clsPerformance.DataBaseDef(tbl)
            clsMGCP.DataBaseDef(tbl)
            clsCTXAssociation.DataBaseDef(tbl)
            clsTIDCallid.DataBaseDef(tbl)
            InitMiscTables(tbl)
            Check(tbl)
        Next
    End Sub
    Public Sub Check(Table As modData.dbTable)
        Dim Cnt As Integer = 0
        For Each DT In c_DataTables
            If DT.Table = Table Then
                Cnt += 1
            End If
        Next
        ' Example: two registrars both adding Contexts gives "Table Contexts cnt=2".
        If Cnt <> 1 Then Throw New Exception("Table " & Table.ToString & " cnt=" & Cnt)
    End Sub
    ''' <summary>
    ''' Registers only four tables. The return value is not used by InitDataTables. Keys lists index
    ''' columns separated by "|", the first being the one GetIndexName reports.
    ''' </summary>
    Public Function InitMiscTables(tbl As dbTable) As Boolean
        If tbl = dbTable.IPAddress Then DataTables.Add("IPAddress", "Idx,A|IPType,S,16|IPName,S,32|Address,S,32", "Idx|IPName", "", Agging.None, True)
        If tbl = dbTable.Contexts Then Return DataTables.Add("Contexts", "Index,A|Date,D|Type,S,16|CallID,S,128|CallState,S,32|SessionState,S,32|Updated,D|Raw,S,2048", "Index|Date|CallID", "Updated", Agging.Normal, True)
        If tbl = dbTable.CSTAContexts Then Return DataTables.Add("CSTAContexts", "Idx,A|Context,S,32|DateHung,D|DNA,S,32|DNB,S,32|CSTAType,S,16|RAW,S,2048", "Idx|Context", "DateHung", Agging.Normal, True)
        If tbl = dbTable.Batch_Status Then Return DataTables.Add("Batch_Status", "Idx,A|Start,D|BatchStart,D|BatchType,S,8|FileDuration,I|ProcessingTime,I|MessagesPerSec,F|SIPCounts,S,128|Files,S,2048", "Idx|Start|BatchType", "Start", Agging.Normal, True)

    End Function
    ''' <summary>
    ''' Logs one line per registered definition.
    ''' </summary>
    Private Sub DumpTables()
        Log("Name,Agging,Date Column,Keys,Control")
        For Each DT As clsDataTable In c_DataTables
            With DT
                lg.log("{0} - {1} - {2} - {3} - {4}", .TableName, .Agging.ToString, .DateColumn, .Keys, .Control)
            End With
        Next
    End Sub
    Public Function GetIndexName(TableName As String) As String
        For Each DT As clsDataTable In c_DataTables
            If DT.TableName = TableName Then
                ' Example: Contexts with keys "Index|Date|CallID" gives "Index". An unknown name
                ' gives "".
                Return DT.Keys.Split("|")(0)
            End If
        Next
        Return ""
    End Function
    Public Function GetControl(Table As dbTable) As String
        ' Throws through GetTable when the value has no definition.
        Return GetTable(Table).Control
    End Function

    Public Function GetControl(Table As String) As String
        For Each DT As clsDataTable In c_DataTables
            ' Matches the enum member's name and returns "" on a miss, unlike the dbTable
            ' overload, which throws.
            If DT.Table.ToString = Table Then Return DT.Control
        Next
        Return ""
    End Function
    Private Function GetTable(Table As dbTable) As clsDataTable
        For Each DT As clsDataTable In c_DataTables
            If DT.Table = Table Then Return DT
        Next
        Throw New Exception("GetTable could not find table for -> " & Table.ToString)
    End Function

    Public Sub CheckDB(Name As String, Options As clsBatch.clsBatchOptions, CreateIfNotPresent As Boolean, EraseDB As Boolean, AsktoDelete As Boolean, Device As DevType, D As Date)
        Dim db As DataBase = GetDB(Name, Options, Device)
        ' The resolved name is used only to build the SQLite file path.
        Dim dbname As String = GetDBName(Name, Options, Device, D)
        ' Outside automatic mode the user confirms before anything is erased or dropped.
        If Not CreateIfNotPresent Then
            Dim Tst As String = "Are you sure that you want to Delete and Create a new verison of the DataBase for " & Options.Opt("DBName") & " DBType=" & Options.Opt("DBType")
            If MsgBox(Tst, MsgBoxStyle.OkCancel, "Create New Data Base") = MsgBoxResult.Cancel Then Exit Sub
        End If
        ' Only a SQLite database is erased, by deleting its file at DBConfigPath\Name\dbname.db3.
        ' Other database types keep their existing contents.
        If EraseDB And db.DBType = DB_Type.SQLite Then
            Dim dbfile As String = Options.Opt("DBConfigPath") & DirSep & Name & DirSep & dbname & ".db3"
            KillFileNoTest(dbfile)
        End If
        If Not db.isDataBaseOpen Then
            If Not db.OpenDB(Options, Device, True, D) Then
                Log("Error -- Can not open DataBase " & Name & " -- check options and try again")
                Exit Sub
            End If
        End If
        ' The Finally closes the database even if UpdateDatabaseSchemas throws. InitDataBaseTables
        ' catches its own exceptions and reports failure by returning False, which is ignored
        ' here.
        Try
            DataTables.InitDataBaseTables(db, CreateIfNotPresent, Options, Device, AsktoDelete)
            UpdateDatabaseSchemas(db)
        Finally
            db.Close()
        End Try
    End Sub
    Friend Function InitDataBaseTables(DB As DataBase, CreateifNotPresent As Boolean, Options As clsBatch.clsBatchOptions, Device As DevType, AsktoDelete As Boolean) As Boolean
        Try
            ' CreateifNotPresent selects automatic mode, where existing tables are kept; otherwise
            ' every table is created again.
            If CreateifNotPresent Then
                Log("Automtic Mode: Will Create DB " & DB.DBName & " if it is not present")
            Else
                ' CheckDB has already had the user confirm.
                Log("Will Drop and Create Database -> " & Options.Opt("DBName") & " with DBType=" & Options.Opt("DBType"))
            End If
            If Not DB.isDataBaseOpen Then
                Log("Error -- Unable to Open Data Base -- Stopping -- Routine InitDB")
                Return False
            End If
            For Each DT As clsDataTable In c_DataTables
                ' Definitions with MakeDB False exist only in memory.
                If Not DT.MakeDB Then Continue For
                ' TablePresent is retried while it fails with a "same key has already been added"
                ' message. It is tried at i=3, 2, 1 and 0, so the fourth such failure is rethrown.
                ' Any other exception is rethrown at once, and the outer Catch logs it and returns
                ' False.
                Dim i As Integer = 3
                Do
                    Try
                        If DB.TablePresent(DT.TableName) Then
                            ' Continue For leaves the Do loop and skips to the next table, so an
                            ' existing table is left alone in automatic mode.
                            If CreateifNotPresent Then Continue For
                        End If
                        Exit Do
                    Catch ex As Exception
                        If ex.Message.Contains("same key has already been added") Then
                            If i = 0 Then Throw
                        Else
                            Throw
                        End If
                    End Try
                    i -= 1
                Loop
                ' The first failed CreateTable stops the method, so later tables and the extras
                ' are not built.
                If Not DB.CreateTable(DT.TableName, DT.Control, DT.Keys) Then Return False

            Next
            ' The extras run in both modes, after every table has been handled.
            InitExtra(DB, CreateifNotPresent)
            UpdateResourceTable(DB, Device, Options.Opt("DBName"), Options.OptionsDirectoryName)
            UpdateBranchConfigurationTable(DB, Device, Options.Opt("DBName"), Options.OptionsDirectoryName)
            Return True
        Catch ex As Exception
            Log("InitDB", ex, "")
            Return False
        End Try
    End Function


    Private Sub InitExtra(db As DataBase, Automatic As Boolean)
        ' The script extension follows the database type: db3 for SQLite, SQL for the others. Both
        ' scripts are read from AppPath.
        Dim ext As String = "SQL"
        If db.DBType = DB_Type.SQLite Then
            ext = "db3"
        End If
        Dim fn As String = AppPath & "CannedQueries." & ext
        If File.Exists(fn) Then
            ' CannedQueries is rebuilt only when it is missing (-1) or empty (0). The whole file
            ' is then run as one Execute call.
            If CannedQuerySize(db) <= 0 Then
                Log("Rebuild CannedQueries for " & db.DBName)
                db.Execute("Drop Table if EXISTS CannedQueries", False)
                Dim Sql As String = IO.File.ReadAllText(fn)
                db.Execute(Sql, False)
            End If
        End If
        fn = AppPath & "GraphDataV." & ext
        If File.Exists(fn) Then
            Log("Rebuild GraphDataV:" & db.DBName)
            db.Execute("DROP VIEW IF EXISTS GraphDataV;", False)
            db.Execute("DROP VIEW IF EXISTS OSV_Resource_USAGE_V;", False)
            Dim Sql As String = IO.File.ReadAllText(fn)
            ' Views are always rebuilt. Statements are split on ";", so no statement may contain a
            ' literal semicolon. Line breaks become spaces before each piece runs, and a failed
            ' piece is logged without stopping the rest.
            For Each stem As String In Sql.Split(";")
                stem = CleanPrintable(stem.Replace(vbLf, " ").Replace(vbCr, " "))
                If stem.Trim.Equals("") Then Continue For
                Dim cnt As Integer = db.Execute(stem & ";", False)
                If cnt < 0 Then Log("Error -- SQL Failed for --> " & stem)
            Next
        End If
    End Sub
    Private Sub UpdateResourceTable(db As DataBase, Device As DevType, dbname As String, ConfigPath As String)
        ' Only H8K devices use this. The table is dropped and recreated on every run, so its rows
        ' mirror compute.csv in the options directory.
        If Device <> DevType.H8K Then Exit Sub
        Dim filename As String = ConfigPath & "\compute.csv"
        If Not File.Exists(filename) Then
            Log("Info -- Unable to Find file=" & filename & " It must be available to do performance Calculation for name=")
            Exit Sub
        End If
        db.Execute("DROP table IF EXISTS resource_computation;", False)
        db.CreateTable(dbTable.Resource_Computation.ToString, "Idx,A|Resource,S,16|ResourceID,S,32|SubResource,S,32|Computation,S,16|TimeInterval,I|Operator,S,4|Threshold,I|Checked,S,10|Description,S,32", "Idx")
        ' The DataTable's columns come from the registered Resource_Computation definition, not
        ' from the control string given to CreateTable above. GetTable throws if no definition is
        ' registered.
        Dim DT As DataTable = DataTables.InitDT(dbTable.Resource_Computation)
        Log("UpdateResourceTable with new data")
        CSVtoDT(filename, DT)
        db.DTtoDB(DT)
    End Sub
    Private Sub UpdateBranchConfigurationTable(db As DataBase, Device As DevType, dbname As String, ConfigPath As String)
        ' Same drop, recreate and load pattern as UpdateResourceTable, fed from branches.csv, for
        ' H8K only.
        If Device <> DevType.H8K Then Exit Sub
        Dim filename As String = ConfigPath & "\branches.csv"
        If Not File.Exists(filename) Then
            Log("Info -- Unable to Find file=" & filename & " It must be available to do performance Calculation for name=")
            Exit Sub
        End If
        db.Execute("DROP table IF EXISTS branch_data;", False)
        db.CreateTable(dbTable.Branch_Data.ToString, "Idx,A|IP,S,64|Name,S,64|Type,S,8|Answer_Threshold,I|Errored_Threshold,I|Abandoned_Threshold,I|IsActive,I", "Idx|IP")
        Dim DT As DataTable = DataTables.InitDT(dbTable.Branch_Data)
        Log("UpdateResourceTable with new data")
        CSVtoDT(filename, DT)
        db.DTtoDB(DT)
    End Sub
    Private Function CannedQuerySize(DB As DataBase) As Integer
        ' Returns -1 when the table is absent, otherwise its row count.
        If Not DB.TablePresent("CannedQueries") Then Return -1
        Return DB.Count("CannedQueries")
    End Function
    Public Function InitDT(Table As dbTable) As DataTable
        Return InitDT(Table.ToString, GetTable(Table).Control)
    End Function
    ''' <summary>
    ''' Builds an empty DataTable from a control string. Type codes: A gives Integer, I UInteger, L
    ''' Long, D or T DateTime, F Double, S String. Any other code leaves the DataTable default of
    ''' String, and size fields are ignored. Example: "Idx,A|Start,D|MessagesPerSec,F" gives
    ''' Integer, DateTime and Double columns.
    ''' </summary>
    Public Function InitDT(Name As String, Control As String) As DataTable
        Dim DT As New DataTable
        Dim tmp() As String
        DT.TableName = Name
        For Each Cnt As String In Control.Split("|")
            tmp = Cnt.Split(",")
            If tmp.Length < 2 Then Continue For
            ' When a column name repeats, the first entry wins.
            If DT.Columns.Contains(tmp(0)) Then Continue For
            With DT.Columns.Add(tmp(0))
                If tmp(1) = "A" Then .DataType = GetType(Integer)
                If tmp(1) = "I" Then .DataType = GetType(UInteger)
                If tmp(1) = "L" Then .DataType = GetType(Long)
                If tmp(1) = "D" Or tmp(1) = "T" Then .DataType = GetType(DateTime)
                If tmp(1) = "F" Then .DataType = GetType(Double)
                If tmp(1) = "S" Then .DataType = GetType(String)
            End With
        Next
        Return DT
    End Function
    ''' <summary>
    ''' Matches InitDGV's signature so the call can be marshalled onto the grid's thread.
    ''' </summary>
    Public Delegate Sub InitDGV_in(Name As String, Control As String, DGV As DataGridView, BaseDT As DataTable, SortColumn As String, SortDirection As String)
    ''' <summary>
    ''' Builds an empty typed table, lets the caller's delegate fill it and writes it only if rows
    ''' were added. Returns the number of rows written, or 0.
    ''' </summary>
    Friend Shared Function UpdateDB(Table As dbTable, DB As DataBase, UpdateDT As UpdateDataTable) As Integer 'Update database
        Dim DT As DataTable = DataTables.InitDT(Table.ToString, DataTables.GetTable(Table).Control)
        UpdateDT.Invoke(DT)
        If DT.Rows.Count = 0 Then Return 0
        DB.DTtoDB(DT)
        Return DT.Rows.Count
    End Function
    Public Function GetDBTable() As List(Of String)
        Dim lst As List(Of String) = New List(Of String)
        For Each DT As clsDataTable In c_DataTables
            ' Lists only the tables that are created in the database.
            If DT.MakeDB Then lst.Add(DT.TableName)
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Looks up "Table.Column" first, then the bare column name, then falls back to 10. Example:
    ''' ("Files","File") gives 35, ("CDR","File") gives 4, and an unknown column gives 10.
    ''' </summary>
    Private Function GetWidth(Name As String, ColName As String) As Integer
        If c_Widths.Contains(Name & "." & ColName) Then
            Return CInt(c_Widths.Item(Name & "." & ColName))
        ElseIf c_Widths.Contains(ColName) Then
            Return CInt(c_Widths.Item(ColName))
        End If
        Return 10
    End Function
    Public Sub InitDGV(Name As String, Control As String, DGV As DataGridView, BaseDT As DataTable, Optional SortColumn As String = "", Optional SortDirection As String = "Asc")
        If DGV Is Nothing Then Exit Sub
        If DGV.InvokeRequired Then
            ' Invoke runs InitDGV again on the grid's owning thread with the same arguments and
            ' waits for it to finish.
            Dim d As New InitDGV_in(AddressOf InitDGV)
            DGV.Invoke(d, New Object() {Name, Control, DGV, BaseDT, SortColumn, SortDirection})
        Else
            With DGV
                .DataSource = BaseDT
                .ReadOnly = True
                .AllowUserToAddRows = False
                .MultiSelect = True
                Dim tmp() As String
                Dim Width As Integer
                Dim CM As DataGridViewColumn
                For Each Cnt As String In Control.Split("|")
                    tmp = Cnt.Split(",")
                    ' Control entries with no matching grid column are skipped.
                    If .Columns(tmp(0)) Is Nothing Then Continue For
                    ' A fourth field overrides the lookup. A positive width becomes a fill weight.
                    ' A negative one sets a fixed pixel width of its magnitude, so "-80" gives 80
                    ' pixels.
                    If tmp.Length >= 4 Then Width = CInt(tmp(3)) Else Width = GetWidth(Name, tmp(0))
                    ' D uses the general date format, R shows at most two decimals, and T shows
                    ' month-day and time with microseconds.
                    If tmp(1) = "D" Then .Columns(tmp(0)).DefaultCellStyle.Format = "G"
                    If tmp(1) = "R" Then .Columns(tmp(0)).DefaultCellStyle.Format = "0.##"
                    If tmp(1) = "T" Then .Columns(tmp(0)).DefaultCellStyle.Format = "MM-dd HH:mm:ss-ffffff"
                    If Width > 0 Then
                        .Columns(tmp(0)).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                        .Columns(tmp(0)).FillWeight = Width
                    Else
                        .Columns(tmp(0)).Width = -Width
                    End If
                Next
                If SortColumn <> "" Then
                    CM = .Columns.Item(SortColumn)
                    ' Any direction other than "Asc" sorts descending.
                    If SortDirection = "Asc" Then
                        CM.HeaderCell.SortGlyphDirection = SortOrder.Ascending
                        .Sort(CM, System.ComponentModel.ListSortDirection.Ascending)
                    Else
                        CM.HeaderCell.SortGlyphDirection = SortOrder.Descending
                        .Sort(CM, System.ComponentModel.ListSortDirection.Descending)
                    End If
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' Creates the MakeDB tables that are missing and passes existing ones to UpdateTable. Tables
    ''' that come back with NeedsUpdate True are counted and listed in the debug log.
    ''' </summary>
    Friend Sub UpdateDatabaseSchemas(DB As DataBase)
        If Not DB.isDataBaseOpen Then Exit Sub
        Dim NeedsUpdate As Boolean
        Dim str As String = ""
        Dim i As Integer = 0
        For Each DT As clsDataTable In c_DataTables
            If Not DT.MakeDB Then Continue For
            If DB.TablePresent(DT.TableName) Then
                UpdateTable(DT.TableName, DT.Control, DT.Keys, DB, NeedsUpdate)
                If NeedsUpdate Then
                    str &= DT.TableName & ","
                    i += 1
                End If
            Else
                DB.CreateTable(DT.TableName, DT.Control, DT.Keys)
            End If
        Next
        lg.LogDebug("For db=" & DB.DBName & " cnt=" & i & " Tables=" & RemoveLast(str))
    End Sub
    ''' <summary>
    ''' One table definition: its enum value, name, control string, keys, date column, ageing mode
    ''' and whether it is created in the database.
    ''' </summary>
    Public Class clsDataTable
        Friend Table As dbTable
        Friend TableName As String = ""
        Friend Control As String = ""
        Friend Keys As String = ""
        Friend DateColumn As String = ""
        Friend Agging As Agging = Agging.None
        Friend MakeDB As Boolean
        Public Sub New(Name As String, Control As String, Key As String, DateColumn As String, Agging As Agging, MakeDB As Boolean)
            TableName = Name
            Me.Control = Control
            Me.Keys = Key
            Me.MakeDB = MakeDB
            ' Without ageing, an empty date column is stored as "None". A non-empty one is only
            ' logged and is kept as given.
            If Agging = Agging.None Then
                If DateColumn.Equals("") Then
                    DateColumn = "None"
                Else
                    Log("Invalid Date Column in " & Name)
                End If
            End If
            Me.DateColumn = DateColumn
            Me.Agging = Agging
            ' Name must exactly match a dbTable member, or Enum.Parse throws. Check and GetTable
            ' find the definition through this value.
            Table = CType([Enum].Parse(GetType(dbTable), Name), dbTable)
        End Sub
    End Class
End Class
