' Keeps the program's registry of table definitions and uses it to build typed in-memory
' DataTables and to create or update database tables. The constructor publishes the instance
' through the shared DataTables reference, which Shared UpdateDB relies on. For each dbTable value
' it then calls clsFiles.InitTables and requires exactly one matching definition. Each
' definition's Control string, made of pipe-separated name,type pairs, drives both InitDT and
' CreateTable. CheckDB opens or creates the files database, creates the Files table, runs the
' schema pass over every MakeDB table and closes the connection. Under Option Compare Text, string
' = comparisons here ignore case.
Option Compare Text
Option Explicit On
Public Class clsDataTables

    ''' <summary>
    ''' Definitions in insertion order; Add keeps names unique and every lookup scans linearly.
    ''' </summary>
    Private c_DataTables As New List(Of clsDataTable)
    ''' <summary>
    ''' Widths keyed by "Table.Column" or by bare column name; 50 is only the initial capacity.
    ''' </summary>
    Private c_Widths As Hashtable = New Hashtable(50)
    Private c_BatchTableData As New List(Of clsTableDef)

    Public Sub New()
        ' Assigned before initialising, so code reached from InitTables and Check can already use
        ' DataTables.
        DataTables = Me
        Try
            InitDataTables()
        Catch ex As Exception
            ' Errors are only logged, leaving the registry partly filled but the object
            ' constructed.
            Log(ex.Message)
        End Try

    End Sub

    Public Function GetTables() As List(Of clsDataTable)
        Return c_DataTables

    End Function

    ''' <summary>
    ''' A name already present, compared case-insensitively, also returns True and keeps the earlier
    ''' definition unchanged. The clsDataTable constructor can throw before anything is added.
    ''' </summary>
    Public Function Add(Name As String, Control As String, Indexes As String, DateColumn As String, Agging As Agging, MakeDB As Boolean) As Boolean

        For Each t As clsDataTable In c_DataTables
            If t.TableName = Name Then Return True
        Next
        Dim ct As clsDataTable = New clsDataTable(Name, Control, Indexes, DateColumn, Agging, MakeDB)
        c_DataTables.Add(ct)
        Return True

    End Function

    Private Sub InitDataTables()
        For Each IB In [Enum].GetValues(GetType(Global.TMFileAgentService.dbTable))
            Dim Table As dbTable = IB
            clsFiles.InitTables(Table)
            Check(Table)
        Next
    End Sub
    ''' <summary>
    ''' Only exactly one matching definition passes; zero and duplicates both throw, with the count
    ''' in the message.
    ''' </summary>
    Public Sub Check(Table As dbTable)
        Dim Cnt As Integer = 0

        For Each D In c_DataTables
            If D.Table = Table Then Cnt += 1
        Next
        If Cnt = 1 Then Return
        Throw New Exception("Table " & Table.ToString & " cnt=" & Cnt)

    End Sub

    ''' <summary>
    ''' Returns the first pipe-separated segment of Keys, e.g. "FileId|Path" gives "FileId"; an
    ''' unknown table or empty Keys gives an empty string.
    ''' </summary>
    Public Function GetIndexName(TableName As String) As String
        For Each t In c_DataTables
            If t.TableName = TableName Then
                Return t.Keys.Split("|")(0)
            End If
        Next
        Return ""

    End Function
    ''' <summary>
    ''' Compares against every enum name, so "files" matches Files; an unmatched name throws.
    ''' </summary>
    Public Function GetTableIdx(TableName As String) As dbTable
        For Each IB In [Enum].GetValues(GetType(Global.TMFileAgentService.dbTable))
            Dim Table As dbTable = IB
            If Table.ToString = TableName Then Return Table
        Next
        Throw New Exception("Invalid Table Name " & TableName)

    End Function

    ''' <summary>
    ''' Throws through GetTable for an unregistered table, unlike the string overload, which returns
    ''' an empty string.
    ''' </summary>
    Public Function GetControl(Table As dbTable) As String
        Return GetTable(Table).Control
    End Function

    Public Function GetControl(Table As String) As String
        For Each t In c_DataTables
            If t.Table.ToString = Table Then
                Return t.Control
            End If
        Next
        Return ""

    End Function

    Private Function GetTable(Table As dbTable) As clsDataTable
        For Each tt In c_DataTables
            If tt.Table = Table Then Return tt
        Next
        Throw New Exception("GetTable could not find table for -> " & Table.ToString)
    End Function

    Friend Sub CheckDB(Name As String, Options As clsBatchOptions, CreateIfNotPresent As Boolean, EraseDB As Boolean, AsktoDelete As Boolean, Device As DevType, D As Date)

        Dim DB As DataBase = GetDB(Name, Options)
        ' Only SQLite is erased, by deleting DBName.db3 directly under DBConfigPath; the files
        ' database path below sits one folder deeper, in a DBName subfolder.
        If EraseDB And DB.DBType = DB_Type.SQLite Then
            Dim Fnm As String = Options.Opt("DBConfigPath") & DirSep & Options.Opt("DBName") & ".db3"
            KillFileNoTest(Fnm)
        End If

        If Not (DB.isDataBaseOpen) Then
            ' The files database is the File Agent's to make: the analysers' OpenFilesDB only opens it.
            Dim FilesDB As String = Options.Opt("DBConfigPath") & DirSep & Options.Opt("DBName") & DirSep & GetDBFilesName(Options.Opt("DBName").ToLower(), Options, Device, D) & ".db3"
            ' The folder is created first so the empty database file can be written into it.
            If DB.DBType = DB_Type.SQLite AndAlso Not IO.File.Exists(FilesDB) Then
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FilesDB))
                Data.SQLite.SQLiteConnection.CreateFile(FilesDB)
            End If
            ' On failure the method stops, so no table is created or updated and DB.Close is not
            ' reached.
            If Not (DB.OpenFilesDB(Options, True, Device, D)) Then
                Log("Error -- Can not open DataBase " & Name & " -- check options and try again")
                Return
            End If
        End If
        ' Creates Files before the schema pass; the pass and Close run whatever this returns.
        modData.DataTables.InitDataBaseTables(DB, CreateIfNotPresent, Options, AsktoDelete)
        UpdateDatabaseSchemas(DB)
        DB.Close()

    End Sub
    ''' <summary>
    ''' Creates the Files table only; other definitions are skipped here and left to
    ''' UpdateDatabaseSchemas. Returns False if the database is closed, a CreateTable fails or
    ''' anything throws.
    ''' </summary>
    Friend Function InitDataBaseTables(DB As DataBase, CreateifNotPresent As Boolean, Options As clsBatchOptions, AsktoDelete As Boolean) As Boolean
        Dim DoIt As Boolean = True

        Try
            If CreateifNotPresent = True Then
                Log("Automtic Mode: Will Create DB " & Options.Opt("DBName") & " if it is not present for file=" & DB.FileName)
            Else
                If AsktoDelete Or DoIt Then
                    Dim Msg As String = "Are you sure that you want to Delete and Create a new verison of the DataBase for " & Options.Opt("DBName") & " DBType=" & Options.Opt("DBType")

                End If
                Log("Will Drop and Create Database -> " & Options.Opt("DBName") & " with DBType=" & Options.Opt("DBType") & " file=" & DB.FileName)
            End If

            If Not (DB.isDataBaseOpen) Then
                Log("Error -- Unable to Open Data Base -- Stopping -- Routine InitDB")
                Return False
            End If

            For Each T In c_DataTables
                If T.TableName <> "Files" Then
                Else
                    If Not (T.MakeDB) Then Continue For
                    ' Serialised on the shared Sites object; Return False inside SyncLock still
                    ' releases the lock.
                    SyncLock Sites
                        ' Automatic mode keeps an existing table; otherwise CreateTable is called
                        ' whether or not the table exists, matching the drop-and-create message
                        ' logged above.
                        If DB.TablePresent(T.TableName) Then
                            If CreateifNotPresent = True Then Continue For
                        End If
                        If DB.CreateTable(T.TableName, T.Control, T.Keys) = False Then Return False
                    End SyncLock

                End If

            Next
            Return True
        Catch ex As Exception
            Log("InitDB", ex, "")
            Return False
        End Try

    End Function
    Private Sub InitExtra(db As modDataBase.DataBase, Automatic As Boolean)
        Dim ext As String = "SQL"
        If db.DBType = DB_Type.SQLite Then
            ext = "db3"
        End If
        Dim Fnm As String = AppPath & "CannedQueries." & ext
        If IO.File.Exists(Fnm) Then
            ' Rebuilt only when the table is missing (-1) or empty (0); the whole script runs as
            ' one Execute call.
            If CannedQuerySize(db) <= 0 Then
                Log("Rebuild CannedQueries for " & db.DBName)

                db.Execute("Drop Table if EXISTS CannedQueries", False)
                Dim SqlText As String = IO.File.ReadAllText(Fnm)
                db.Execute(SqlText, False)
            End If
        End If

        Fnm = AppPath & "GraphDataV." & ext
        If IO.File.Exists(Fnm) Then
            Log("Rebuild GraphDataV:" & db.DBName)
            ' Both views are dropped first so the file's CREATE statements can run again on every
            ' call.
            db.Execute("DROP VIEW IF EXISTS GraphDataV;", False)
            db.Execute("DROP VIEW IF EXISTS OSV_Resource_USAGE_V;", False)
            Dim lines As String = IO.File.ReadAllText(Fnm)
            Dim Sql As Integer
            Dim S As String
            ' Runs one statement per semicolon-separated piece: line breaks become spaces,
            ' non-printable characters go, blanks are skipped and the semicolon is restored. A
            ' negative result is logged and later statements still run.
            For Each aline In lines.Split(";")
                S = aline
                S = S.Replace(vbLf, " ").Replace(vbCr, " ")
                S = CleanPrintable(S)
                If S.Trim.Equals("") Then Continue For
                Sql = db.Execute(S & ";", False)
                If Sql < 0 Then
                    Log("Error -- SQL Failed for --> " & S)
                End If

            Next
        End If


    End Sub
    ''' <summary>
    ''' Keeps only codes 32 to 126, so tabs and non-ASCII characters are dropped: "A" &amp; vbTab
    ''' &amp; "B" becomes "AB".
    ''' </summary>
    Public Function CleanPrintable(ByVal s As String) As String
        Dim SP As String = ""
        Dim c As Char
        For Each c In s.ToCharArray
            Select Case AscW(c)
                Case 32 To 126
                    SP &= c
            End Select
        Next
        Return SP

    End Function
    Private Function CannedQuerySize(DB As modDataBase.DataBase) As Integer
        If Not (DB.TablePresent("CannedQueries")) Then Return -1
        Return DB.Count("CannedQueries")

    End Function

    Public Function InitDT(Table As dbTable) As DataTable
        Return InitDT(Table.ToString, GetTable(Table).Control)

    End Function

    ''' <summary>
    ''' Segments lacking a comma are skipped, parts after the second are ignored and a repeated name
    ''' keeps its first type. Unknown codes leave the column's default String type. Example:
    ''' "Id,A|Size,L,20|When,T|x" gives Id Integer, Size Long, When Date.
    ''' </summary>
    Public Function InitDT(Name As String, Control As String) As DataTable
        Dim DT As New DataTable
        DT.TableName = Name
        Dim Parts() As String
        For Each Part In Control.Split("|")
            Parts = Part.Split(",")
            If Parts.Length >= 2 Then
                If Not (DT.Columns.Contains(Parts(0))) Then
                    Dim C As DataColumn = DT.Columns.Add(Parts(0))

                    If Parts(1) = "A" Then C.DataType = GetType(Integer)
                    If Parts(1) = "I" Then C.DataType = GetType(UInteger)
                    If Parts(1) = "L" Or Parts(1) = "LR" Then C.DataType = GetType(Long)
                    If Parts(1) = "D" Or Parts(1) = "T" Or Parts(1) = "M" Then C.DataType = GetType(Date)
                    If Parts(1) = "F" Then C.DataType = GetType(Double)
                    If Parts(1) = "S" Then C.DataType = GetType(String)
                    C = Nothing
                End If
            End If
        Next
        Return DT

    End Function
    ''' <summary>
    ''' The delegate fills the typed table; with no rows the database is untouched and 0 is
    ''' returned, otherwise DTtoDB writes the rows and their count is returned.
    ''' </summary>
    Friend Shared Function UpdateDB(Table As dbTable, DB As modDataBase.DataBase, UpdateDT As UpdateDataTable) As Integer
        Dim DT As DataTable = DataTables.InitDT(Table.ToString, DataTables.GetTable(Table).Control)
        UpdateDT(DT)
        If DT.Rows.Count = 0 Then Return 0
        DB.DTtoDB(DT)
        Return DT.Rows.Count

    End Function
    Public Function GetDBTable() As List(Of String)
        Dim L As New List(Of String)
        For Each TD As clsDataTable In c_DataTables
            If TD.MakeDB Then L.Add(TD.TableName)
        Next
        Return L

    End Function

    ''' <summary>
    ''' A table-qualified entry wins over a bare one, else 10: for Files and Size, "Files.Size" is
    ''' tried, then "Size".
    ''' </summary>
    Private Function GetWidth(Name As String, ColName As String) As Integer
        If c_Widths.Contains(Name & "." & ColName) Then Return c_Widths(Name & "." & ColName)
        If c_Widths.Contains(ColName) Then Return c_Widths(ColName)
        Return 10

    End Function
    ''' <summary>
    ''' TableName must be a dbTable member name, since Table is parsed from it.
    ''' </summary>
    Public Class clsDataTable
        Friend Table As dbTable
        Friend TableName As String = ""
        Friend Control As String = ""
        Friend Keys As String = ""
        Friend DateColumn As String = ""
        Friend Agging As Agging = Global.TMFileAgentService.Agging.None
        Friend MakeDB As Boolean

        Public Sub New(Name As String, Control As String, Key As String, DateColumn As String, Agging As Agging, MakeDB As Boolean)
            TableName = Name
            Me.Control = Control
            Keys = Key
            Me.MakeDB = MakeDB
            ' Without aging an empty DateColumn becomes "None"; with aging a DateColumn not found
            ' as a substring of Control is only logged and still stored.
            If Agging = Global.TMFileAgentService.Agging.None Then
                If DateColumn.Equals("") Then DateColumn = "None"
            Else

                If Not Control.Contains(DateColumn) Then
                    Log("Invalid Date Column in table " & Name & " date=" & DateColumn)
                End If
            End If
            Me.DateColumn = DateColumn
            Me.Agging = Agging
            ' This Enum.Parse overload is case-sensitive and throws for a non-member, so Add never
            ' stores the definition.
            Table = [Enum].Parse(GetType(dbTable), Name)
        End Sub
    End Class
    ''' <summary>
    ''' Appends without checking for an existing entry; GetTableDefinition returns the first.
    ''' DisplayInfo is "hides|sortColumn|sortDirection" with an optional fourth rowHideColumn, e.g.
    ''' "Id,Size|Name|ASC".
    ''' </summary>
    Friend Function AddBatchData(Type As dbTable, toDt As UpdateDataTable, DisplayName As String, DisplayOK As Boolean, MakeCSV As Boolean, MakeDB As Boolean, DoforCapFile As Boolean, DisplayInfo As String) As clsTableDef
        Dim T As New clsTableDef
        c_BatchTableData.Add(T)

        With T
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
            Dim X() As String

            .DisplayInfo = DisplayInfo
            X = DisplayInfo.Split("|")

            ' Any other part count, including an empty string, clears hides and sorting and leaves
            ' RowHideColumn as clsTableDef initialises it.
            If X.Length = 3 Or X.Length = 4 Then
                If Not (X(0).Equals("")) Then
                    .DisplayHides = X(0).Split(",")
                Else
                    .DisplayHides = InitArray()
                End If
                .DisplaySortColumn = X(1)
                .DisplaySortDirection = X(2)
                If X.Length = 4 Then
                    .RowHideColumn = X(3)
                Else
                    .RowHideColumn = ""
                End If
            Else
                .DisplayHides = InitArray("")
                .DisplaySortColumn = ""
                .DisplaySortDirection = ""
            End If

        End With
        Return T

    End Function

    ''' <summary>
    ''' Returns Nothing for a table never added, so callers must test the result.
    ''' </summary>
    Friend Function GetTableDefinition(Type As dbTable) As clsTableDef
        For Each T In c_BatchTableData
            If T.Table = Type Then Return T
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Covers every MakeDB table, Files included: existing ones go to UpdateTable, missing ones are
    ''' created. A closed database is skipped silently.
    ''' </summary>
    Friend Sub UpdateDatabaseSchemas(DB As DataBase)
        If Not (DB.isDataBaseOpen) Then Return

        Dim changed As Boolean
        Dim Cnt As Integer
        Dim s As String = ""
        Cnt = 0
        For Each T In c_DataTables
            If Not (T.MakeDB) Then Continue For
            If DB.TablePresent(T.TableName) Then
                UpdateTable(T.TableName, T.Control, T.Keys, DB, changed)
                If changed Then
                    s &= T.TableName & ","
                    Cnt += 1

                End If

            Else
                DB.CreateTable(T.TableName, T.Control, T.Keys)

            End If
        Next

    End Sub

End Class
