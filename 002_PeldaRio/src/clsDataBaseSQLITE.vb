' Opens SQLite database files kept under a configured directory and wraps one shared connection
' with helpers for running SQL, loading and saving DataTables, creating tables and checking their
' schema. The option-based open methods set c_DirectoryName (and, for OpenDB, a RAM-drive mirror
' directory) and derive the file name, then hand off to the path-based overloads, so those
' overloads must run after them. The path-based overloads create a missing file from an installed
' template, close and reopen the shared connection, and set the flag, name and file path that
' Close, DBName and FileName report. Every query and schema method uses that connection, so each
' needs a successful open first. Execute turns failures into negative codes, which EndTransaction
' uses to retry on locks. Option Compare Text makes =, <>, InStr and Select Case on strings ignore
' case, while .NET methods such as Contains and Equals still compare with case.
Option Compare Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Data.SQLite
Imports PeldaRio.modGeneral
Imports PeldaRio.modDataBase
Imports PeldaRio.modData

Public Class clsDataBaseSQLite
    Implements DataBase
    ''' <summary>
    ''' Set True only after a successful Open; every failing path in the open methods resets it to
    ''' False, and Close clears it.
    ''' </summary>
    Dim c_isDataBaseOpen As Boolean = False
    Dim c_DBName As String = ""
    ''' <summary>
    ''' Single connection shared by all query methods; it is created on the first open and reused,
    ''' with its connection string replaced before each Open.
    ''' </summary>
    Dim ConnSL As SQLiteConnection
    Dim c_st As clsStatusDisplay
    Dim c_Parent As String = ""

    Dim c_DirectoryName As String = ""
    ''' <summary>
    ''' Stays empty unless OpenDB sets it for by-day-by-device mode with RAM drive usage on; when
    ''' non-empty, the path overload of OpenDB may place the file there instead.
    ''' </summary>
    Dim c_RAMDirectoryName As String = ""
    ''' <summary>
    ''' When True, an open call returns at once while already open, and Close does nothing, so the
    ''' connection is kept.
    ''' </summary>
    Dim Opt_Open_Once As Boolean = False
    Dim c_Options As clsBatchOptions
    ''' <summary>
    ''' Set to the chosen path before the open is attempted, so it still names the file after a
    ''' failed open.
    ''' </summary>
    Public c_FileName As String = ""
    ''' <summary>
    ''' Partition mode from the DBPartition option; OpenDB compares it with ByDayByDevice to decide
    ''' whether to set up the RAM directory.
    ''' </summary>
    Dim c_DBMode As DBPartition

    Public Sub New(ByVal Parent As String)
        c_Parent = Parent
    End Sub


    ''' <summary>
    ''' Derives the file name from the lower-cased DBName option through GetDBFilesName and makes
    ''' sure the base directory exists before delegating to the path overload. A failed directory
    ''' creation is only logged; the later open then fails and returns False.
    ''' </summary>
    Friend Function OpenFilesDB(ByVal Options As clsBatchOptions, _
                          ByVal CreateifNotPresent As Boolean, _
                          ByVal Device As DevType, _
                          ByVal D As Date) As Boolean Implements DataBase.OpenFilesDB

        c_Options = Options
        Dim Type, IP, DBName, UserName, Password As String, Partition As Integer
        Type = Options.Opt("DBType")
        IP = Options.Opt("IP")
        DBName = GetDBFilesName(Options.Opt("DBName").ToLower(), Options, Device, D)
        UserName = Options.Opt("UserName")
        Password = Options.Opt("Password")
        Partition = Options.IntOpt("DBPartition")
        ' The directory uses the DBName option with its case as given, while the file name is
        ' built from its lower-cased form.
        c_DirectoryName = Options.Opt("DBConfigPath") & DirSep & Options.Opt("DBName")
        c_DBMode = Partition
        If Not Directory.Exists(c_DirectoryName) Then
            Try
                Log("Creating base DB dir=" + c_DirectoryName)
                Directory.CreateDirectory(c_DirectoryName)
            Catch ex As Exception
                Log("Error: Unable to create base DB dir=" + c_DirectoryName)
                Log(ex.ToString)

            End Try
        End If
        Return OpenFilesDB(DBName)

    End Function

    ''' <summary>
    ''' Opens &lt;c_DirectoryName&gt;&lt;DirSep&gt;&lt;DBName&gt;.db3, so c_DirectoryName must
    ''' already be set. A missing file is copied from template_files.db3 under the registry install
    ''' path; with no template or no install path, it logs a warning and returns False without
    ''' creating anything. Any exception is logged with the connection string and yields False.
    ''' </summary>
    Public Function OpenFilesDB(ByVal DBName As String) As Boolean
        Dim ConnStr As String = ""
        Try
            ' Returns early only when the object is open and open-once is set; otherwise an
            ' already open connection is closed and reopened on the new file.
            If c_isDataBaseOpen And Opt_Open_Once Then Return True
            c_DBName = DBName
            Dim FullPath As String = c_DirectoryName & DirSep & DBName + ".db3"
            c_FileName = FullPath
            ConnStr = "Data Source=" + FullPath + ";Cache Size=100000000" + _
                ";Synchronous=Off" + _
                ";Page Size=32768"
            ConnStr = "Data Source=" + FullPath + ";Cache Size=100000" + _
    ";Synchronous=Off" + _
    ";Page Size=32768"

            ' This last assignment is the string used for the open: a 3000-page cache, synchronous
            ' writes off and 32 KB pages.
            ConnStr = "Data Source=" + FullPath + ";Cache Size=3000" + _
";Synchronous=Off" + _
";Page Size=32768"

            ' Write-ahead logging lets readers work alongside a writer and keeps -wal and -shm
            ' files next to the database.
            ConnStr += ";Journal Mode=WAL"

            ' Closing first lets the shared connection be reopened with a new connection string
            ' for another file.
            If c_isDataBaseOpen Then ConnSL.Close()
            ' The connection object is created once and reused. The missing-file check below
            ' runs on every open.
            If ConnSL Is Nothing Then
                ConnSL = New SQLiteConnection
                ConnSL.ConnectionString = ConnStr
            End If

                If Not File.Exists(FullPath) Then

                    Dim RegistryIP As String = Nothing
                    ' The install path is read under the Wow6432Node view when
                    ' PROCESSOR_ARCHITECTURE reports AMD64, otherwise under the plain SOFTWARE
                    ' key; a missing value gives Nothing.
                    If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64" Then
                        RegistryIP = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "InstallPath", Nothing))
                    Else
                        RegistryIP = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallPath", Nothing))
                    End If
                    ' In VB string comparison Nothing equals the empty string, so an empty
                    ' InstallPath is handled like a missing one.
                    If RegistryIP <> Nothing Then
                        If File.Exists(RegistryIP + "\Conf\sql\template_files.db3") Then
                            Log("INFO: Creating DB: " + FullPath + " from template.")
                            File.Copy(RegistryIP + "\Conf\sql\template_files.db3", FullPath, True)
                        Else

                            Log("WARNING: No files database found at: " + FullPath)
                            Log("         File Agent will create it.")

                            ' Unlike OpenDB, this path never creates an empty file; the caller
                            ' gets False and the file stays absent.
                            c_isDataBaseOpen = False
                            Return False
                        End If
                    Else

                        Log("WARNING: No files database found at: " + FullPath)
                        Log("         File Agent will create it.")

                        c_isDataBaseOpen = False
                        Return False
                    End If
                End If


            ' Set again because the connection object may have been created by an earlier open
            ' with another file's string.
            ConnSL.ConnectionString = ConnStr
            ConnSL.Open()
            c_isDataBaseOpen = True
            lg.LogOnce("DB Server Version=" + ConnSL.ServerVersion)
            Return True
        Catch ex As Exception
            Log("Unable to Open Data Base Connection -> " + ConnStr + " ex=" + ex.Message)
            c_isDataBaseOpen = False
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same directory setup as OpenFilesDB, but names the file through GetDBName and may also
    ''' prepare a RAM-drive directory. That directory is set only when the mode is ByDayByDevice,
    ''' RAMDriveUsage is on and RAMDriveID is non-empty; otherwise c_RAMDirectoryName keeps any
    ''' value an earlier call on this object gave it.
    ''' </summary>
    Friend Function OpenDB(ByVal Options As clsBatchOptions, _
                           ByVal CreateifNotPresent As Boolean, _
                           ByVal Device As DevType, _
                           ByVal D As Date) As Boolean Implements DataBase.OpenDB

        Dim Type, IP, DBName, UserName, Password As String

        c_Options = Options
        Dim DBMode As Integer = Options.IntOpt("DBPartition")
        c_DBMode = DBMode
        c_DirectoryName = Options.Opt("DBConfigPath") & DirSep & Options.Opt("DBName")
        If Not Directory.Exists(c_DirectoryName) Then
            Try
                Log("Creating base DB dir=" + c_DirectoryName)
                Directory.CreateDirectory(c_DirectoryName)
            Catch ex As Exception
                Log("Error: Unable to create base DB dir=" + c_DirectoryName)
                Log(ex.ToString)

            End Try
        End If
        If c_DBMode = modDataBase.DBPartition.ByDayByDevice And _
           Options.BoolOpt("RAMDriveUsage", False) AndAlso _
           RAMDriveID <> "" Then
            ' Swaps only a leading drive letter for the RAM drive, ignoring case; e.g. with
            ' RAMDriveID R, D:\data\main becomes R:\data\main. A path without a drive letter is
            ' left unchanged.
            c_RAMDirectoryName = Regex.Replace(c_DirectoryName, "^[a-z]:", RAMDriveID + ":", RegexOptions.IgnoreCase)
            If Not Directory.Exists(c_RAMDirectoryName) Then
                Try
                    Log("Creating base RAM DB dir=" + c_RAMDirectoryName)
                    Directory.CreateDirectory(c_RAMDirectoryName)
                Catch ex As Exception
                    Log("Error: Unable to create base RAM DB dir=" + c_RAMDirectoryName)
                    Log(ex.ToString)

                End Try
            End If
        End If

        Try
            Type = Options.Opt("DBType")
            IP = Options.Opt("IP")
            UserName = Options.Opt("UserName")
            Password = Options.Opt("Password")
            DBName = GetDBName(Options.Opt("DBName").ToLower(), Options, Device, D)
            ' Any exception from reading options or deriving the name is logged and falls through
            ' to return False.
            Return OpenDB(Type, IP, DBName, UserName, Password, CreateifNotPresent, Device, D, Options.Opt("DataDir"))
        Catch ex As Exception
            Log("clsDataBaseSQLite.OpenDB", ex, "")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Chooses between the normal and RAM directory, creates a missing file, opens the shared
    ''' connection and logs its parameters, and returns True only if all of that succeeds. Server,
    ''' user name and password do not enter the SQLite connection string.
    ''' </summary>
    Public Function OpenDB(ByVal Type As String, _
                         ByVal Server As String, _
                         ByVal DBName As String, _
                         ByVal UserName As String, _
                         ByVal Password As String, _
                         ByVal CreateifNotPresent As Boolean, _
                         ByVal Device As DevType, _
                         ByVal D As Date, _
                         ByVal DataDir As String) As Boolean
        Dim ConnStr As String = ""
        Try
            If c_isDataBaseOpen And Opt_Open_Once Then Return True
            c_DBName = DBName
            Dim FullPath As String = c_DirectoryName & DirSep & DBName + ".db3"

            ' The RAM copy is used for a date of today or later, or for an older date whose file
            ' already exists there; e.g. yesterday's database stays on disk unless it was already
            ' created on the RAM drive.
            If Len(c_RAMDirectoryName) <> 0 And Directory.Exists(c_RAMDirectoryName) Then
                If D >= Date.Today Or File.Exists(c_RAMDirectoryName & DirSep & DBName + ".db3") Then
                    FullPath = c_RAMDirectoryName & DirSep & DBName + ".db3"
                End If
            End If
            c_FileName = FullPath
            ConnStr = "Data Source=" + FullPath + ";Cache Size=100000000" + _
                ";Synchronous=Off" + _
                ";Page Size=32768"
            ConnStr = "Data Source=" + FullPath + ";Cache Size=100000" + _
    ";Synchronous=Off" + _
    ";Page Size=32768"

            ConnStr = "Data Source=" + FullPath + ";Cache Size=3000" + _
";Synchronous=Off" + _
";Page Size=32768"

            ConnStr += ";Journal Mode=WAL"

            If c_isDataBaseOpen Then ConnSL.Close()
            If ConnSL Is Nothing Then
                ConnSL = New SQLiteConnection
                ConnSL.ConnectionString = ConnStr
            End If

                If Not File.Exists(FullPath) Then

                    Dim RegistryIP As String = Nothing
                    If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64" Then
                        RegistryIP = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "InstallPath", Nothing))
                    Else
                        RegistryIP = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallPath", Nothing))
                    End If
                    If RegistryIP <> Nothing Then
                        If File.Exists(RegistryIP + "\Conf\sql\template.db3") Then
                            Log("INFO: Creating DB: " + FullPath + " from template.")
                            ' Leftover -shm and -wal files at this path are removed first, so
                            ' SQLite does not pair them with the freshly copied template.
                            KillFileNoTest(FullPath + "-shm")
                            KillFileNoTest(FullPath + "-wal")
                            File.Copy(RegistryIP + "\Conf\sql\template.db3", FullPath, True)
                            writeQueueFile(c_Options, FullPath, Device)
                        Else
                            ' With no template an empty SQLite file is created, and
                            ' DataTables.CheckDB below is then called for it.
                            SQLiteConnection.CreateFile(FullPath)
                        End If
                    Else
                        SQLiteConnection.CreateFile(FullPath)
                    End If
                    DataTables.CheckDB(DBName, c_Options, True, False, False, Device, D)
                End If


            ConnSL.ConnectionString = ConnStr
            ConnSL.Open()
            DisplayDBParms()


            c_isDataBaseOpen = True
            Return True
        Catch ex As Exception
            Log("Unable to Open Data Base Connection -> " + ConnStr)
            Log(ex.ToString)

            c_isDataBaseOpen = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does nothing when open-once is set. Otherwise, whenever ConnSL exists, it closes the
    ''' connection (the object is kept for reuse) and decrements the shared CountOpenDB counter;
    ''' then it clears the open flag and the name. The debug line runs before c_DBName is cleared,
    ''' so it still names the database.
    ''' </summary>
    Public Sub Close() Implements DataBase.Close
        If Opt_Open_Once = True Then Exit Sub
        If Not ConnSL Is Nothing Then

            ConnSL.Close()

            CountOpenDB -= 1
            lg.LogDebug("DB Close " + DBName() + " cnt=" & CountOpenDB)

        End If

        c_isDataBaseOpen = False
        c_DBName = ""
    End Sub

    Public Function DBName() As String Implements DataBase.DBName
        Return c_DBName
    End Function
    Friend Function DBType() As DB_Type Implements DataBase.DBType
        Return DB_Type.SQLite
    End Function
    Public Function isDataBaseOpen() As Boolean Implements DataBase.isDataBaseOpen
        Return c_isDataBaseOpen
    End Function
    Friend Function FileName() As String Implements DataBase.FileName
        Return c_FileName
    End Function
    ''' <summary>
    ''' Runs a non-query on the shared connection and returns the affected row count. With
    ''' IgnoreError nothing is logged: a lock message gives -4 and any other error gives -3. Without
    ''' it the error is logged with the SQL cut to 10000 characters, and a message containing
    ''' Timeout gives -2, any other error -1.
    ''' </summary>
    Public Function Execute(ByVal SQL As String, Optional ByVal IgnoreError As Boolean = False) As Integer Implements DataBase.Execute
        Try
            Dim cmd As SQLiteCommand
            Dim Numrows As Integer
            cmd = New SQLiteCommand(SQL, ConnSL)
            Using cmd
                Numrows = cmd.ExecuteNonQuery()
            End Using
            Return Numrows
        Catch ex As Exception

            If IgnoreError Then
                ' Matched with case, because String.Contains ignores Option Compare Text.
                If ex.Message.Contains("is locked") Then
                    Return -4
                End If
                Return -3
            End If

            Log("Execute SQL ", ex, "Failed Execute SQL Name=" + c_DBName + " SQL=" + TruncateStr(SQL, 10000, "...Truncated"))
            If InStr(ex.Message, "Timeout", CompareMethod.Text) > 0 Then
                Return -2
            End If

            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when there are no rows. Any error
    ''' returns -1, logged unless IgnoreError is set, so a caller cannot tell an error from a stored
    ''' -1.
    ''' </summary>
    Public Function ExecuteScalar(ByVal SQL As String, Optional ByVal IgnoreError As Boolean = False) As Object Implements DataBase.ExecuteScalar
        Try
            Dim cmd As SQLiteCommand
            Dim scalar As Object
            cmd = New SQLiteCommand(SQL, ConnSL)
            Using cmd
                scalar = cmd.ExecuteScalar
            End Using

            Return scalar
        Catch ex As Exception
            If IgnoreError Then Return -1

            Log("ExecuteScalar", ex, "Name=" + c_DBName + " SQL=" + SQL)
            Return -1
        End Try
    End Function
    Public Function Count(TableName As String) As Integer Implements DataBase.Count
        Return GetRecordCount(TableName, Me)
    End Function
    ''' <summary>
    ''' Scans the schema Tables rows; Equals compares with case, so Files does not match a table
    ''' stored as files.
    ''' </summary>
    Public Function TablePresent(ByVal TableName As String) As Boolean Implements DataBase.TablePresent
        Dim schemaTable As DataTable = ConnSL.GetSchema("Tables")
        Dim row As DataRow
        For Each row In schemaTable.Rows
            If row("Table_Name").ToString.Equals(TableName) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Failures are logged by Execute, and the result code is not checked.
    ''' </summary>
    Public Sub BeginTransaction() Implements DataBase.BeginTransaction

        Execute("Begin Transaction")
    End Sub

    ''' <summary>
    ''' Tries to commit up to 11 times (i from 0 to 10), calling Delay(30) after each lock result. A
    ''' non-lock error is logged and ends the method, and success returns at once. If every attempt
    ''' sees a lock, it logs the failure, writes shutdown-&lt;AppName&gt;.txt under AppPath and
    ''' closes the main form.
    ''' </summary>
    Public Sub EndTransaction() Implements DataBase.EndTransaction
        For i = 0 To 10
            Dim res As Integer = Execute("End Transaction", True)
            If res = -4 Then
                Log("Info -- Got a DB lock attempting to do End Transaction i=" & i & " dbname=" + Me.DBName)
                Delay(30)
            ElseIf res = -3 Then
                Log("Error -- Got error trying to do End Transaction on " + Me.DBName)
                Exit Sub
            Else
                Exit Sub
            End If
        Next
        Log("Error -- Ixlaria will shut down to unable to get a the DB Unlocked for " + Me.DBName)
        Delay(20)
        System.IO.File.WriteAllText(AppPath + "shutdown-" + AppName + ".txt", "Commit Suicide")
        Delay(60)
        frmMain.Close()
    End Sub

    ''' <summary>
    ''' Lists tables sorted by name; the LIKE filter excludes SQLite's internal tables and also any
    ''' user table whose name starts with sqlite in any case.
    ''' </summary>
    Public Function GetTables() As List(Of String) Implements DataBase.GetTables
        Dim dt As DataTable = DBtoDT("select name from sqlite_master where type = 'table' and name not like 'sqlite%' order by name;", "Tables")
        Return DTtoList(dt, 0)
    End Function
    Public Function CreateTable(ByVal Table As String, ByVal Control As String, ByVal Key As String) As Boolean Implements DataBase.CreateTable
        Try
            Dim line As String()
            Dim sub1 As String()
            Dim SQL As String
            Dim StrBuild As System.Text.StringBuilder = New System.Text.StringBuilder()
            Dim PrimaryKey As String = ""
            Execute("DROP TABLE IF EXISTS `" + Table + "`")

            StrBuild.Append("CREATE TABLE `" + Table + "` (")
            line = Split(Control, "|")
            PrimaryKey = ""
            For Each ctl As String In line
                ' An entry without a comma throws when sub1(1) is read; the catch then returns
                ' False after the DROP has already run.
                sub1 = Split(ctl, ",")
                ' Select Case follows Option Compare Text, so lower-case codes such as a are
                ' accepted too.
                Select Case sub1(1)
                    Case "A"
                        StrBuild.Append(QuoteColumnName(sub1(0)) + " INTEGER PRIMARY KEY AUTOINCREMENT, ")
                        PrimaryKey = sub1(0)
                    Case "I"
                        StrBuild.Append(QuoteColumnName(sub1(0)) + " INTEGER, ")
                    Case "L"
                        StrBuild.Append(QuoteColumnName(sub1(0)) + " BIGINT, ")
                    Case "LR"
                        StrBuild.Append(QuoteColumnName(sub1(0)) + " BIGINT unique on conflict replace, ")
                    Case "F"
                        StrBuild.Append(QuoteColumnName(sub1(0)) + " DOUBLE, ")
                    Case "D", "T", "M"
                        StrBuild.Append(QuoteColumnName(sub1(0)) + " DATETIME, ")
                    Case "S"
                        StrBuild.Append(QuoteColumnName(sub1(0)) + " VARCHAR(" + sub1(2) + ")  DEFAULT "" ""  , ")
                    ' An unknown code is logged and its column left out; the table is still
                    ' created from the other entries.
                    Case Else
                        Log("Bad Control SubString " + ctl)
                End Select
            Next

            ' Removes the trailing comma and space left by the last column clause.
            StrBuild.Remove(StrBuild.Length - 2, 2)
            StrBuild.Append(")")
            SQL = StrBuild.ToString
            Execute(SQL)
            Dim line_key As String
            ' Each |-separated key gets an index named <key>_<table>_idx; a key containing ( is
            ' first passed through GetSubstr. The autoincrement column is skipped because the
            ' primary key already indexes it.
            For Each line_key In Split(Key, "|")
                If line_key.Contains("(") Then line_key = GetSubstr(line_key, "", "(")
                SQL = FormSQL("CREATE INDEX IF NOT EXISTS [%v] ON [%v] ('%v') ", line_key + "_" + Table + "_idx", Table, line_key)
                If PrimaryKey <> line_key Then Execute(SQL)
            Next

            Log("Created Table -> " + Table)
            Return True
        Catch ex As Exception
            Log("CreateTable", ex, "Table=" + Table + " Name=" + c_DBName)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the whole table; the name is placed in the SQL unquoted.
    ''' </summary>
    Public Function DBtoDT(ByVal TableName As String) As DataTable Implements DataBase.DBtoDT
        Return DBtoDT("SELECT * from " + TableName, TableName)
    End Function
    ''' <summary>
    ''' Fills a new DataSet and returns its first table, renamed to TableName; when the SQL yields
    ''' several result sets, the count is logged and only the first is returned. Errors are logged
    ''' with the SQL cut to 2000 characters and return Nothing, so callers must check for Nothing.
    ''' </summary>
    Public Function DBtoDT(ByVal SQL As String, ByVal TableName As String) As DataTable Implements DataBase.DBtoDT
        Try
            Dim da As SQLiteDataAdapter
            Dim ds As DataSet = New DataSet
            da = New SQLiteDataAdapter(SQL, ConnSL)
            da.Fill(ds)
            Dim cnt As Integer = ds.Tables.Count
            If cnt <> 1 Then
                Log("More than one table in DS cnt" & cnt)
            End If
            ds.Tables(0).TableName = TableName
            Return ds.Tables(0)
        Catch ex As Exception
            Log("DBtoDT", ex, "DB=" + c_DBName + " SQL=" + TruncateStr(SQL, 2000, "...."))
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' FormSQL fills ctl from Values before the query runs; Table only names the result.
    ''' </summary>
    Public Function SQLtoDT(ByVal Table As String, ByVal ctl As String, ByVal ParamArray Values() As Object) As DataTable Implements DataBase.SQLtoDT
        Return DBtoDT(FormSQL(ctl, Values), Table)
    End Function
    ''' <summary>
    ''' SQLiteCommandBuilder derives insert, update and delete commands from SQL, so SQL must select
    ''' from one table, and updates and deletes need a primary key. DT rows are written by their
    ''' RowState. The result is DT.Rows.Count, not the number of rows changed; a concurrency error
    ''' gives -1, and any other error returns False, which converts to 0.
    ''' </summary>
    Public Function DTtoDB_DataAdapter(ByVal SQL As String, ByVal DT As DataTable, ByVal LogQueryPerformance As Boolean) As Integer Implements DataBase.DTtoDB_DataAdapter
        'Returns number of Rows inserted
        'Number of rows updated or 0 of error
        Dim Cnt As Integer = 0
        Try
            Dim Timer As clsProgramTimer = New clsProgramTimer("Update DB for " + DT.TableName)
            Dim ds As DataSet = New DataSet
            Dim da As SQLiteDataAdapter = New SQLiteDataAdapter(SQL, ConnSL)
            Dim sda As SQLiteCommandBuilder = New SQLiteCommandBuilder(da)
            da.Fill(ds)
            Cnt = da.Update(DT)
            Cnt = DT.Rows.Count
            If LogQueryPerformance Then Timer.Finished("cnt = " & Cnt)
            Return Cnt
        Catch ex As DBConcurrencyException
            Log("Error -- ConCurrency violation for SQL=" + SQL + " message=" + ex.Message)
            Return -1
        Catch ex As Exception
            Log("DTtoDB", ex, "DB=" + c_DBName + " SQL=" + SQL)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same write path, with the select built from DT.TableName, so DT must carry its database
    ''' table's name; nothing is filled first. Any error, concurrency included, returns False, which
    ''' converts to 0.
    ''' </summary>
    Public Function DTtoDB(ByVal DT As DataTable) As Integer Implements DataBase.DTtoDB
        Dim Cnt As Integer = 0
        Dim SQL As String = FormSQL("Select * from %t%;", DT.TableName)
        Try
            Dim ds As DataSet = New DataSet
            Dim da As SQLiteDataAdapter = New SQLiteDataAdapter(SQL, ConnSL)
            Dim sda As SQLiteCommandBuilder = New SQLiteCommandBuilder(da)
            Cnt = da.Update(DT)
            Cnt = DT.Rows.Count
            Return Cnt
        Catch ex As Exception
            Log("DTtoDB", ex, "DB=" + c_DBName + " SQL=" + SQL)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the table's counter from sqlite_sequence and returns the next id; e.g. a stored seq of
    ''' 41 returns 42. A table with no sequence row makes ExecuteScalar return Nothing, which
    ''' converts to 0 and gives 1. An error result of -1 gives 0, and a seq too large for Integer
    ''' throws on conversion and also returns 0.
    ''' </summary>
    Public Function GetAutoIncrement(ByVal TableName As String) As Integer Implements DataBase.GetAutoIncrement
        Try
            Dim SQL As String = FormSQL("SELECT %cseq FROM %tsqlite_sequence where %cName = '%v' ;", TableName)
            Dim ind As Integer = ExecuteScalar(SQL)
            Return ind + 1
        Catch ex As Exception
            Log("GetAutoIncrment", ex, "Table=" + TableName + " Name=" + c_DBName)
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Restrictions are positional, so the name goes in the third slot, the table position for the
    ''' Columns collection.
    ''' </summary>
    Public Function GetColNames(ByVal Name As String) As DataTable Implements DataBase.GetColNames
        Dim dt As DataTable
        Dim restrictions(2) As String
        restrictions(0) = ""
        restrictions(1) = ""
        restrictions(2) = Name
        dt = ConnSL.GetSchema("Columns", restrictions)
        Return dt
    End Function
    ''' <summary>
    ''' Compares a table's columns with a Control string in CreateTable's format and returns True
    ''' only if every column exists, sits at the expected position and has a matching type.
    ''' NewFields gets one entry per control column, either the existing (quoted) column name or a
    ''' literal default for a missing one. E.g. with columns Id,Name and control
    ''' Id,A|Name,S,40|Size,L, Size is missing, so it adds 0 and the result is False.
    ''' </summary>
    Public Function CheckTBL(ByVal Name As String, ByVal Control As String, ByVal Keys As String, ByRef NewFields As String) As Boolean Implements DataBase.CheckTBL
        Dim line As String()
        Dim dt As DataTable = New DataTable
        Dim cnt As Integer = 0
        Dim OK As Boolean = True
        Dim sub1 As String()
        Dim msg As String
        dt = GetColNames(Name)
        If dt Is Nothing Then Return False
        msg = ""

        Dim row As DataRow
        For Each row In dt.Rows
            msg += row("Column_Name").ToString + ","
        Next

        line = Control.Split("|")
        NewFields = ""
        cnt = 0
        Dim Type As String
        For Each ctl As String In line
            sub1 = ctl.Split(",")
            ' Wrapping both sides in commas stops Id matching inside GridId; the search is
            ' case-sensitive.
            If Not ("," + msg).Contains("," + sub1(0) + ",") Then
                ' A missing D or S column gets an empty-string literal and any other code gets 0,
                ' so NewFields keeps one entry per control column.
                If sub1(1) = "D" Or sub1(1) = "S" Then
                    NewFields += "'',"
                Else
                    NewFields += "0,"
                End If
                OK = False
            Else
                ' cnt counts only matched columns and picks the table column at that position, so
                ' matched columns are expected in control order. A mismatch sets OK to False and
                ' uses the column found at that position; a difference only in case passes because
                ' <> ignores case here.
                row = dt.Rows(cnt)
                cnt += 1
                If row("Column_Name").ToString <> sub1(0) Then
                    OK = False
                    sub1(0) = row("Column_Name").ToString
                End If
                Type = row("Data_Type").ToString
                Select Case sub1(1)
                    Case "A"
                        If Type <> "integer" Then OK = False
                    Case "D", "T", "M"
                        If Type <> "datetime" Then OK = False
                    Case "F"
                        If Type <> "double" Then OK = False
                    Case "I"
                        If Type <> "integer" Then OK = False
                    Case "L"
                        If Type <> "bigint" Then
                            OK = False
                        End If
                    Case "LR"
                        If Type <> "bigint" Then
                            OK = False
                        End If
                    Case "S"
                        If Type.Trim.ToLower <> "varchar" Then
                            OK = False
                        End If
                        ' A declared length larger than the stored one fails; e.g. control length
                        ' 60 against a VARCHAR(40) column.
                        If CInt(sub1(2)) > CInt(row("Character_Maximum_Length")) Then
                            OK = False
                        End If
                    Case Else
                        Log("Error -- Bad Code in DB Control String=" & sub1(1) + " for table=" + Name)
                        OK = False
                End Select
                NewFields += QuoteColumnName(sub1(0)) + ","
            End If
        Next
        NewFields = RemoveLast(NewFields)
        Return OK
    End Function
    Public Sub DisplayDBParms()
        lg.LogOnce("DB Server Version=" + ConnSL.ServerVersion)
        If DiplayedDBs.Contains(c_DBName) Then Exit Sub
        Dim PragmaString As String() = {"auto_vacuum", _
                                        "page_count", _
                                        "cache_size", _
                                        "compile_options", _
                                        "count_changes", _
                                        "default_cache_size", _
                                        "freelist_count", _
                                        "journal_mode", _
                                        "locking_mode", _
                                        "max_page_count", _
                                        "schema_version", _
                                        "wal_autocheckpoint", _
                                        "wal_checkpoint"}
        For Each ps As String In PragmaString
            Using cmd As SQLiteCommand = New SQLiteCommand("PRAGMA " + ps + ";", ConnSL)
                Dim result As String = cmd.ExecuteScalar.ToString
                Log("For DB=" + c_DBName + " Value=" + ps + " Result=" + result)
            End Using

        Next
        DiplayedDBs.Add(c_DBName)

    End Sub
    ''' <summary>
    ''' journal_mode=WAL is stored in the database file, so it stays in force for later connections
    ''' as well.
    ''' </summary>
    Public Sub SetWal()
        Execute("PRAGMA journal_mode=WAL")
    End Sub

End Class
