' Wraps one SQLite connection behind the Ixlaria.DataBase interface. The Options-taking open
' methods work out a directory and file name, then call their string overloads. Those overloads
' build the connection string, create a missing .db3 file from an install-path template where they
' can, and open the connection. The Execute, ExecuteScalar, DataTable fill and update, table
' creation and schema check methods all reuse that one connection, so they expect an open call to
' have succeeded first. Open, Close and the open flag share the ConnSL, c_DBName and c_FileName
' fields, so an instance holds one database at a time; Option Compare Text makes the string = and
' <> tests, InStr and Select Case case-insensitive.
Option Compare Text
Imports System.Data.SQLite
Imports System.Text.RegularExpressions

Public Class clsDataBaseSQLite
    Implements Ixlaria.DataBase

    ''' <summary>
    ''' Set only after ConnSL.Open succeeds; every failed open and Close clear it.
    ''' </summary>
    Private c_isDataBaseOpen As Boolean = False
    Private c_DBName As String = ""
    Private ConnSL As SQLiteConnection
    Dim c_st As clsStatusDisplay
    Dim c_Parent As String = ""

    Dim c_DirectoryName As String = ""
    Dim c_RAMDirectoryName As String = "" ' The full path to the RAM version of the technology directory
    ''' <summary>
    ''' When this and c_isDataBaseOpen are both set, both string open overloads return True at once
    ''' without reopening, and Close exits without closing.
    ''' </summary>
    Dim Opt_Open_Once As Boolean = False
    Dim c_Options As clsBatch.clsBatchOptions
    Public c_FileName As String = ""

    ''' <summary>
    ''' Partition mode taken from the DBPartition option; only ByDayByDevice, together with
    ''' RAMDriveUsage, turns on the RAM directory in OpenDB.
    ''' </summary>
    Dim c_DBMode As DBPartition

    Public Sub New(ByVal Parent As String)
        c_Parent = Parent
    End Sub

    'this is for sqlite files db
    Public Function OpenFilesDB(ByVal Options As clsBatch.clsBatchOptions, ByVal Device As DevType, ByVal CreateifNotPresent As Boolean, D As Date) As Boolean Implements Ixlaria.DataBase.OpenFilesDB
        Dim server, DBName, DBType, UserName, Password As String
        Dim DBn As String
        Dim DBMode As Integer

        c_Options = Options

        DBType = Options.Opt("DBType")
        server = Options.Opt("IP")

        ' The file name comes from GetDBFilesName, using the lowercased DBName option, the device
        ' and the date; the directory below keeps the option's own case.
        DBn = GetDBFilesName(Options.Opt("DBName").ToLower, Options, Device, D)


        UserName = Options.Opt("UserName")
        Password = Options.Opt("Password")
        DBMode = Options.IntOpt("DBPartition")

        ' If the directory cannot be created the error is only logged and the open goes ahead, so
        ' the file check that follows decides the result.
        c_DirectoryName = Options.Opt("DBConfigPath") & DirSep & Options.Opt("DBName")
        c_DBMode = DBMode

        If IO.Directory.Exists(c_DirectoryName) = False Then
            Try
                Log("Creating base DB dir=" & c_DirectoryName)
                IO.Directory.CreateDirectory(c_DirectoryName)
            Catch ex As Exception
                Log("Error: Unable to create base DB dir=" & c_DirectoryName)
                Log(ex.ToString)
            End Try
        End If

        Return OpenFilesDB(DBn)

    End Function

    ''' <summary>
    ''' Returns True only once the connection opens. Unlike OpenDB it never creates an empty
    ''' database, so a missing file with no template leaves the instance closed and returns False.
    ''' </summary>
    Public Function OpenFilesDB(ByVal DBName As String) As Boolean
        Dim ConN As String = ""

        Try
            If (c_isDataBaseOpen = True And Opt_Open_Once = True) Then
                Return True
            End If

            c_DBName = DBName

            ' Example: directory C:\db\tech and name files_x give C:\db\tech\files_x.db3, which
            ' FileName also returns.
            Dim DBPath As String = c_DirectoryName & DirSep & DBName & ".db3"
            c_FileName = DBPath
            ' Only the last assignment takes effect: a 3000-page cache, synchronous writes off,
            ' 32768-byte pages and write-ahead journal mode.
            ConN = "Data Source=" & DBPath & ";Cache Size=100000000;Synchronous=Off;Page Size=32768"
            ConN = "Data Source=" & DBPath & ";Cache Size=100000;Synchronous=Off;Page Size=32768" ' testing

            ConN = "Data Source=" & DBPath & ";Cache Size=3000;Synchronous=Off;Page Size=32768" ' testing
            ConN = ConN & ";Journal Mode=WAL"

            ' An open connection has to be closed before its ConnectionString can be pointed at
            ' the new path.
            If c_isDataBaseOpen Then
                ConnSL.Close()
            End If

            ' The connection object is made only when none exists yet. A reopen on the same
            ' instance reuses the object with the new path; the file check runs on every open.
            If ConnSL Is Nothing Then
                ConnSL = New SQLiteConnection
                ConnSL.ConnectionString = ConN
            End If

                ' On 64-bit Windows the install path is read from the 32-bit registry view, and
                ' otherwise from the native key; CStr of a missing value gives Nothing.
                If System.IO.File.Exists(DBPath) = False Then
                    Dim inst_path As String = Nothing

                    If System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64" Then
                        inst_path = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "InstallPath", Nothing))
                    Else
                        inst_path = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallPath", Nothing))
                    End If

                    ' In VB string comparison Nothing equals the empty string, so an empty
                    ' InstallPath also counts as absent.
                    If inst_path <> Nothing Then
                        If System.IO.File.Exists(inst_path & "\Conf\sql\template_files.db3") Then
                            Log("INFO: Creating DB: " & DBPath & " from template.")
                            ' Overwrite is allowed because the target was just found missing.
                            System.IO.File.Copy(inst_path & "\Conf\sql\template_files.db3", DBPath, True)
                        Else
                            Log("WARNING: No files database found at: " & DBPath)
                            Log("         File Agent will create it.")
                            c_isDataBaseOpen = False
                            Return False
                        End If
                    Else
                        Log("WARNING: No files database found at: " & DBPath)
                        Log("         File Agent will create it.")
                        c_isDataBaseOpen = False
                        Return False
                    End If

                End If
            ' Set again because a reused connection object still holds the previous path.
            ConnSL.ConnectionString = ConN
            ConnSL.Open()
            c_isDataBaseOpen = True
            lg.LogOnce("DB Server Version=" & ConnSL.ServerVersion)
            Return True
        Catch ex As Exception
            Log("Unable to Open Data Base Connection -> " & ConN & " ex=" & ex.Message)
            c_isDataBaseOpen = False
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets up the directory, and the RAM directory when needed, then derives the name and
    ''' delegates. Any exception here is logged and the function falls through to its default of
    ''' False.
    ''' </summary>
    Public Function OpenDB(ByVal Options As clsBatch.clsBatchOptions, ByVal Device As DevType, ByVal CreateifNotPresent As Boolean, D As Date) As Boolean Implements Ixlaria.DataBase.OpenDB
        Dim server, DBName, DBType, UserName, Password As String
        Dim DBn As String
        Dim DBMode As Integer

        c_Options = Options

        c_DirectoryName = Options.Opt("DBConfigPath") & DirSep & Options.Opt("DBName") ' The full path to the Technology Data Base Directory
        DBMode = Options.IntOpt("DBPartition")
        c_DBMode = DBMode

        If IO.Directory.Exists(c_DirectoryName) = False Then
            Try
                Log("Creating base DB dir=" & c_DirectoryName)
                IO.Directory.CreateDirectory(c_DirectoryName)
            Catch ex As Exception
                Log("Error: Unable to create base DB dir=" & c_DirectoryName)
                Log(ex.ToString)
            End Try
        End If

        ' RAM storage applies only to ByDayByDevice partitions with RAMDriveUsage on and a
        ' non-empty RAMDriveID. Otherwise c_RAMDirectoryName keeps whatever an earlier call on
        ' this instance set.
        If c_DBMode = DBPartition.ByDayByDevice And Options.BoolOpt("RAMDriveUsage", False) Then
            ' Swaps the leading drive letter for the RAM drive: with RAMDriveID R, C:\db\tech
            ' becomes R:\db\tech. A path without a drive letter is left as it is, so the RAM
            ' directory would then equal the normal one.
            If RAMDriveID <> "" Then
                ' Create the base directory for the RAM File Technology which is not date or device specific yet
                c_RAMDirectoryName = Regex.Replace(c_DirectoryName, "^[a-z]:", RAMDriveID & ":", RegexOptions.IgnoreCase)
                If IO.Directory.Exists(c_RAMDirectoryName) = False Then
                    Try
                        Log("Creating base RAM DB dir=" & c_RAMDirectoryName)
                        IO.Directory.CreateDirectory(c_RAMDirectoryName)
                    Catch ex As Exception
                        Log("Error: Unable to create base RAM DB dir=" & c_RAMDirectoryName)
                        Log(ex.ToString)
                    End Try
                End If
            End If
        End If

        Try
            DBType = Options.Opt("DBType")
            server = Options.Opt("IP")
            UserName = Options.Opt("UserName")
            Password = Options.Opt("Password")
            ' The name comes from GetDBName, using the lowercased DBName option, the device and
            ' the date.
            DBn = GetDBName(Options.Opt("DBName").ToLower, Options, Device, D)

            Return OpenDB(DBType, server, DBn, Device, UserName, Password, CreateifNotPresent, D)

        Catch ex As Exception
            Log("clsDataBaseSQLite.OpenDB", ex, "")
        End Try

    End Function

    'this is for all databases except files
    Public Function OpenDB(ByVal Type As String, ByVal Server As String, ByVal DBName As String, ByVal Device As DevType, ByVal UserName As String, _
                           ByVal Password As String, ByVal CreateifNotPresent As Boolean, D As Date) As Boolean
        ' Creates a missing database from template.db3 or as an empty file, and has
        ' DataTables.CheckDB run on it before opening. It returns False only through the exception
        ' path.
        Dim ConN As String = ""

        Try
            If (c_isDataBaseOpen = True And Opt_Open_Once = True) Then
                Return True
            End If

            c_DBName = DBName

            Dim DBPath As String = c_DirectoryName & DirSep & DBName & ".db3"

            ' The RAM copy is used when the RAM directory exists and either D is today or later or
            ' the RAM file is already there. Example: D yesterday with no RAM file keeps the disk
            ' path, while D today switches to the RAM path even before the file exists, so the
            ' file is created there.
            If c_RAMDirectoryName.Length <> 0 And IO.Directory.Exists(c_RAMDirectoryName) = True Then
                ' If there is a RAM directory and it exists then 
                ' check if we are either logging curent data or reporting on data present in the RAM directory
                If D >= Date.Today Or IO.File.Exists(c_RAMDirectoryName & DirSep & DBName & ".db3") = True Then
                    DBPath = c_RAMDirectoryName & DirSep & DBName & ".db3"
                End If
            End If

            c_FileName = DBPath
            ConN = "Data Source=" & DBPath & ";Cache Size=100000000;Synchronous=Off;Page Size=32768"
            ConN = "Data Source=" & DBPath & ";Cache Size=100000;Synchronous=Off;Page Size=32768" ' testing

            ConN = "Data Source=" & DBPath & ";Cache Size=3000;Synchronous=Off;Page Size=32768" ' testing
            ConN = ConN & ";Journal Mode=WAL"

            If c_isDataBaseOpen Then
                ConnSL.Close()
            End If

            If ConnSL Is Nothing Then
                ConnSL = New SQLiteConnection
                ConnSL.ConnectionString = ConN
            End If

                ' In this overload a missing file is always created, from the template or empty,
                ' before the connection opens.
                If System.IO.File.Exists(DBPath) = False Then
                    Dim inst_path As String = Nothing

                    If System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64" Then
                        inst_path = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "InstallPath", Nothing))
                    Else
                        inst_path = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallPath", Nothing))
                    End If

                    If inst_path <> Nothing Then
                        If System.IO.File.Exists(inst_path & "\Conf\sql\template.db3") Then
                            Log("INFO: Creating DB: " & DBPath & " from template.")
                            System.IO.File.Copy(inst_path & "\Conf\sql\template.db3", DBPath, True)
                            ' Only a template copy is passed to writeQueueFile; an empty file
                            ' created below is not.
                            writeQueueFile(c_Options, DBPath, Device)
                        Else
                            SQLiteConnection.CreateFile(DBPath)
                        End If
                    Else
                        SQLiteConnection.CreateFile(DBPath)
                    End If


                    ' Runs only for newly created files, and before ConnSL opens the new path.
                    Call DataTables.CheckDB(DBName, c_Options, True, False, False, Device, D)
                End If
            ConnSL.ConnectionString = ConN
            ConnSL.Open()
            c_isDataBaseOpen = True
            lg.LogOnce("DB Server Version=" & ConnSL.ServerVersion)
            Return True
        Catch ex As Exception
            Log("Unable to Open Data Base Connection -> " & ConN & " ex=" & ex.Message)
            c_isDataBaseOpen = False
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Closes the connection but keeps the object for a later open. The shared CountOpenDB is
    ''' decremented only when a connection object exists, and nothing happens at all while
    ''' Opt_Open_Once is set.
    ''' </summary>
    Public Sub Close() Implements Ixlaria.DataBase.Close
        If Opt_Open_Once = True Then
            Exit Sub
        End If
        If Not ConnSL Is Nothing Then
            ConnSL.Close()
            CountOpenDB -= 1
            lg.LogDebug("DB Close " & DBName() & " cnt=" & CountOpenDB)
        End If
        c_isDataBaseOpen = False
        c_DBName = ""
    End Sub

    Public Function DBName() As String Implements Ixlaria.DataBase.DBName
        Return c_DBName
    End Function

    ''' <summary>
    ''' The private DataBase_DBType returns this same value for the interface member.
    ''' </summary>
    Friend Function DBType() As Ixlaria.DB_Type
        Return Ixlaria.DB_Type.SQLite
    End Function
    Private Function DataBase_DBType() As Ixlaria.DB_Type Implements Ixlaria.DataBase.DBType
        Return DBType()
    End Function

    Public Function isDataBaseOpen() As Boolean Implements Ixlaria.DataBase.isDataBaseOpen
        Return c_isDataBaseOpen
    End Function

    Friend Function FileName() As String
        Return c_FileName
    End Function
    Private Function DataBase_FileName() As String Implements Ixlaria.DataBase.FileName
        Return FileName()
    End Function

    ''' <summary>
    ''' Returns rows affected on success. With IgnoreError there is no logging: -4 when the message
    ''' contains 'is locked' (case-sensitive Contains) and -3 for any other error. Otherwise the
    ''' error is logged with the SQL cut to 10000 characters, and the result is -2 if the message
    ''' contains Timeout in any case (InStr follows Option Compare Text), else -1.
    ''' </summary>
    Public Function Execute(ByVal SQL As String, Optional ByVal IgnoreError As Boolean = False) As Integer Implements Ixlaria.DataBase.Execute
        Dim cmd As SQLiteCommand
        Dim Rv As Integer

        Try
            cmd = New SQLiteCommand(SQL, ConnSL)
            Using cmd
                Rv = cmd.ExecuteNonQuery()
            End Using
            Return Rv
        Catch ex As Exception
            If IgnoreError = True Then
                If ex.Message.Contains("is locked") Then
                    Return -4
                End If
                Return -3
            End If
            Log("Execute SQL ", ex, "Failed Execute SQL Name=" & c_DBName & " SQL=" & TruncateStr(SQL, 10000, "...Truncated"))
            If InStr(ex.Message, "Timeout") > 0 Then Return -2 Else Return -1
        End Try
    End Function

    ''' <summary>
    ''' Any error returns -1 whether or not IgnoreError is set; IgnoreError only suppresses the log,
    ''' and a stored scalar of -1 looks the same.
    ''' </summary>
    Public Function ExecuteScalar(ByVal SQL As String, Optional ByVal IgnoreError As Boolean = False) As Object Implements Ixlaria.DataBase.ExecuteScalar
        Dim cmd As SQLiteCommand
        Dim Rv As Object

        Try
            cmd = New SQLiteCommand(SQL, ConnSL)
            Using cmd
                Rv = cmd.ExecuteScalar()
            End Using
            Return Rv
        Catch ex As Exception

            If IgnoreError = True Then
                Return -1
            Else
                Log("ExecuteScalar", ex, "Name=" & c_DBName & " SQL=" & SQL & " File=" & FileName())
                Return -1
            End If
        End Try

    End Function

    ''' <summary>
    ''' Delegates to GetRecordCount, passing this instance.
    ''' </summary>
    Public Function Count(ByVal TableName As String) As Integer Implements Ixlaria.DataBase.Count
        Dim Rv As Integer

        Rv = GetRecordCount(TableName, Me)
        Return Rv
    End Function

    ''' <summary>
    ''' Scans the provider's Tables schema. String.Equals is ordinal and case-sensitive and is not
    ''' affected by Option Compare Text, so the name must match exactly.
    ''' </summary>
    Public Function TablePresent(ByVal TableName As String) As Boolean Implements Ixlaria.DataBase.TablePresent
        Dim Row As DataRow

        For Each Row In ConnSL.GetSchema("Tables").Rows
            If Row("Table_Name").ToString.Equals(TableName) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Execute logs a failure, but the return code is dropped, so the caller is not told.
    ''' </summary>
    Public Sub BeginTransaction() Implements Ixlaria.DataBase.BeginTransaction
        Dim rc As Integer

        rc = Execute("Begin Transaction")
    End Sub

    ''' <summary>
    ''' Tries the commit up to 11 times (i from 0 to 10), pausing with Delay while Execute reports a
    ''' lock (-4). Any other failure (-3) is logged and the sub returns, and success leaves the loop
    ''' with i at most 10.
    ''' </summary>
    Public Sub EndTransaction() Implements Ixlaria.DataBase.EndTransaction
        Dim ret, i As Integer

        For i = 0 To 10
            ret = Execute("End Transaction", True)
            If ret = -4 Then
                Log("Info -- Got a DB lock attempting to do End Transaction i=" & i & " dbname=" & DBName())
                Delay(30)
            ElseIf ret = -3 Then
                Log("Error -- Got error trying to do End Transaction on " & DBName())
                Exit Sub
            Else
                Exit For
            End If
        Next
        ' i reaches 11 only when all 11 attempts hit a lock. The process then writes a shutdown
        ' file under AppPath and closes the main form.
        If i > 10 Then
            Log("Error -- Ixlaria will shut down to unable to get a the DB Unlocked for " & DBName())
            Delay(20)
            IO.File.WriteAllText(AppPath & "shutdown-" & AppName & ".txt", "Commit Suicide")
            Delay(60)
            frmMain.Close()

        End If

    End Sub

    ''' <summary>
    ''' Lists user tables by name from sqlite_master, leaving out the internal sqlite tables; column
    ''' 0 of the result becomes the list.
    ''' </summary>
    Public Function GetTables() As List(Of String) Implements Ixlaria.DataBase.GetTables
        Dim DT As DataTable

        DT = DBtoDT("select name from sqlite_master where type = 'table' and name not like 'sqlite%' order by name;", "Tables")
        Return DTtoList(DT, 0)

    End Function

    ''' <summary>
    ''' Control is a | list of name,type[,length] items and Key is a | list of columns to index. The
    ''' table is dropped first, so any existing rows are lost.
    ''' </summary>
    Public Function CreateTable(ByVal Table As String, ByVal Control As String, ByVal Key As String) As Boolean Implements Ixlaria.DataBase.CreateTable
        Dim C, Pri As String
        Dim parts() As String
        Dim subparts() As String
        Dim SQL As System.Text.StringBuilder
        Dim IdxSQL As String

        Try
            SQL = New System.Text.StringBuilder
            Execute("DROP TABLE IF EXISTS `" & Table & "`", False)
            SQL.Append("CREATE TABLE `" & Table & "` (")
            parts = Split(Control, "|")
            Pri = ""
            For Each C In parts
                subparts = Split(C, ",")
                ' Type codes match in any case under Option Compare Text, and unknown codes are
                ' logged and skipped. An item without a comma makes subparts(1) throw, which the
                ' Catch turns into a logged False.
                Select Case subparts(1)
                    Case "A"
                        SQL.Append(QuoteColumnName(subparts(0)) & " INTEGER PRIMARY KEY AUTOINCREMENT, ")
                        Pri = subparts(0)
                    Case "I"
                        SQL.Append(QuoteColumnName(subparts(0)) & " INTEGER, ")
                    Case "L"
                        SQL.Append(QuoteColumnName(subparts(0)) & " BIGINT, ")
                    Case "LR"
                        SQL.Append(QuoteColumnName(subparts(0)) & " BIGINT unique on conflict replace, ")
                    Case "F"
                        SQL.Append(QuoteColumnName(subparts(0)) & " DOUBLE, ")
                    Case "D", "T"
                        SQL.Append(QuoteColumnName(subparts(0)) & " DATETIME, ")
                    Case "S"
                        ' S needs a third item for the length: name,S,50 gives VARCHAR(50) with a
                        ' single-space default.
                        SQL.Append(QuoteColumnName(subparts(0)) & " VARCHAR(" & subparts(2) & ")  DEFAULT "" ""  , ")
                    Case Else
                        Log("Bad Control SubString " & C)
                End Select

            Next
            SQL.Remove(SQL.Length - 2, 2)
            SQL.Append(")")
            ' Execute logs errors from DROP and CREATE, but they are not checked here, so the
            ' function can still return True.
            Execute(SQL.ToString, False)


            ' The Key parameter is reused as the loop variable. Keys with a parenthesis are cut
            ' down through GetSubstr, and each index is named column_table_idx, for example
            ' ts_log_idx for key ts on table log.
            For Each Key In Split(Key, "|")
                If Key.Contains("(") Then Key = GetSubstr(Key, "", "(")
                Dim SQLStr As String = "CREATE INDEX IF NOT EXISTS [%v] ON [%v] ('%v') "
                IdxSQL = FormSQL(SQLStr, Key & "_" & Table & "_idx", Table, Key)

                ' No index is made for the AUTOINCREMENT column, which is already the primary key;
                ' this comparison is case-insensitive.
                If Pri <> Key Then Execute(IdxSQL, False)
            Next

            Log("Created Table -> " & Table)

            Return True
        Catch ex As Exception
            Log("CreateTable", ex, "Table=" & Table & " Name=" & c_DBName)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the whole table; TableName is put into the SQL as given.
    ''' </summary>
    Public Function DBtoDT(ByVal TableName As String) As DataTable Implements Ixlaria.DataBase.DBtoDT
        Return DBtoDT("SELECT * from " & TableName, TableName)
    End Function

    ''' <summary>
    ''' Fills a new DataSet and returns its first table renamed to TableName. Any failure, including
    ''' a query that yields no table, is logged and returns Nothing.
    ''' </summary>
    Public Function DBtoDT(ByVal SQL As String, ByVal TableName As String) As DataTable Implements Ixlaria.DataBase.DBtoDT
        Dim DA As SQLiteDataAdapter
        Dim DS As DataSet
        Dim cnt As Integer

        Try
            DS = New DataSet
            DA = New SQLiteDataAdapter(SQL, ConnSL)
            DA.Fill(DS)
            cnt = DS.Tables.Count
            If cnt <> 1 Then Log("More than one table in DS cnt" & cnt)
            DS.Tables(0).TableName = TableName
            Return DS.Tables(0)

        Catch ex As Exception
            Log("DBtoDT", ex, "DB=" & c_DBName & " SQL=" & TruncateStr(SQL, 2000, "...."))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the SQL with FormSQL from ctl and Values, then reads it the way DBtoDT does.
    ''' </summary>
    Public Function SQLtoDT(ByVal Table As String, ByVal ctl As String, ByVal ParamArray Values As Object()) As DataTable Implements Ixlaria.DataBase.SQLtoDT
        Return DBtoDT(FormSQL(ctl, Values), Table)
    End Function

    ''' <summary>
    ''' The command builder derives insert, update and delete commands from SQL's SELECT, so SQL
    ''' must select the table that DT's changes belong to. The count returned is DT's row count, not
    ''' the number of rows changed; a concurrency failure returns -1 and any other error returns 0.
    ''' </summary>
    Public Function DTtoDB_DataAdapter(ByVal SQL As String, ByVal DT As DataTable, ByVal LogQueryPerformance As Boolean) As Integer Implements Ixlaria.DataBase.DTtoDB_DataAdapter
        Dim CmdBuilder As SQLiteCommandBuilder

        Dim DA As SQLiteDataAdapter
        Dim DS As DataSet
        Dim Cnt As Integer = 0
        Dim pt As New clsProgramTimer("Update DB for " & DT.TableName)

        Try
            DS = New DataSet
            DA = New SQLiteDataAdapter(SQL, ConnSL)
            CmdBuilder = New SQLiteCommandBuilder(DA)
            DA.Fill(DS)

            Cnt = DA.Update(DT)
            Cnt = DT.Rows.Count

            If LogQueryPerformance Then
                pt.Finished("cnt = " & Cnt)
            End If


            Return Cnt
        Catch ex As DBConcurrencyException
            Log("Error -- ConCurrency violation for SQL=" & SQL & " message=" & ex.Message)
            Return -1
        Catch ex As Exception
            Log("DTtoDB", ex, "DB=" & c_DBName & " SQL=" & SQL)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Uses the same update path as DTtoDB_DataAdapter, but the SELECT is built from DT.TableName
    ''' and nothing is filled first; errors return 0.
    ''' </summary>
    Public Function DTtoDB(ByVal DT As DataTable) As Integer Implements Ixlaria.DataBase.DTtoDB
        Dim CmdBuilder As SQLiteCommandBuilder

        Dim DA As SQLiteDataAdapter
        Dim DS As DataSet
        Dim Cnt As Integer = 0
        Dim SQL As String = FormSQL("Select * from %t%;", DT.TableName)

        Try
            DS = New DataSet
            DA = New SQLiteDataAdapter(SQL, ConnSL)

            CmdBuilder = New SQLiteCommandBuilder(DA)


            Cnt = DA.Update(DT)
            Cnt = DT.Rows.Count

            Return Cnt
        Catch ex As Exception
            Log("DTtoDB", ex, "DB=" & c_DBName & " SQL=" & SQL)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Reads the table's seq from sqlite_sequence and adds 1. With no sequence row ExecuteScalar
    ''' gives Nothing, which converts to 0, so the result is 1; a failed query is logged, gives -1
    ''' and so returns 0.
    ''' </summary>
    Public Function GetAutoIncrement(ByVal TableName As String) As Integer Implements Ixlaria.DataBase.GetAutoIncrement
        Dim sql As String
        Dim cnt As Integer

        Try
            sql = FormSQL("SELECT %cseq FROM %tsqlite_sequence where %cName = '%v' ;", TableName)
            cnt = ExecuteScalar(sql, False)
            Return cnt + 1
        Catch ex As Exception
            Log("GetAutoIncrment", ex, "Table=" & TableName & " Name=" & c_DBName)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The Columns restrictions are catalog, schema and table; only the table name is set.
    ''' </summary>
    Public Function GetColNames(ByVal Name As String) As DataTable Implements Ixlaria.DataBase.GetColNames
        Dim Names(2) As String
        Dim Dt As DataTable
        Names(0) = ""
        Names(1) = ""
        Names(2) = Name

        Dt = ConnSL.GetSchema("Columns", Names)
        Return Dt
    End Function

    ''' <summary>
    ''' Compares the table's columns with a Control string in CreateTable's format and returns False
    ''' on any difference. NewFields gets one entry per Control item: the table's quoted column name
    ''' when present, or a literal default when missing ('' for D and S, 0 for every other code, T
    ''' included). Example: columns id and name with Control id,A|name,S,50|ts,D give the quoted id
    ''' and name plus '' and return False.
    ''' </summary>
    Public Function CheckTBL(ByVal Name As String, ByVal Control As String, ByVal Keys As String, ByRef NewFields As String) As Boolean Implements Ixlaria.DataBase.CheckTBL
        Dim Fields() As String
        Dim Field() As String
        Dim DcT As DataTable = New DataTable
        Dim i, Pos As Integer

        Dim CurFields, Key As String

        Dim Valid As Boolean = True

        DcT = GetColNames(Name)

        If DcT Is Nothing Then Return False

        CurFields = ""

        For Each R As DataRow In DcT.Rows
            CurFields = CurFields & QuoteColumnName(R("Column_Name").ToString) & ","
        Next

        Fields = Control.Split("|")
        NewFields = ""

        Pos = 0

        ' Pos walks the schema rows in order, so present columns are matched by position: the n-th
        ' present Control column is checked against the n-th table column.
        For i = 0 To Fields.Length - 1
            Field = Fields(i).Split(",")

            ' The name is wrapped in commas and tested against the comma-framed list, so one name
            ' cannot match inside a longer one.
            If ("," & CurFields).Contains("," & QuoteColumnName(Field(0)) & ",") = False Then
                If Field(1) = "D" Or Field(1) = "S" Then
                    NewFields = NewFields & "'',"
                Else
                    NewFields = NewFields & "0,"
                End If
                Valid = False
            Else
                Dim R As DataRow = DcT.Rows(Pos)
                Pos += 1
                ' When the position does not match, the table's own name is kept for NewFields.
                ' The <> test follows Option Compare Text, so a difference only in case does not
                ' count.
                If R("Column_Name").ToString <> Field(0) Then
                    Valid = False
                    Field(0) = R("Column_Name").ToString
                End If

                Dim tp As String = R("Data_Type").ToString

                ' Type names are compared case-insensitively. For S the stored length must be at
                ' least the requested one, so VARCHAR(30) fails a name,S,50 item.
                Select Case Field(1)
                    Case "A"
                        If tp <> "integer" Then Valid = False
                    Case "D", "T"
                        If tp <> "datetime" Then Valid = False
                    Case "F"
                        If tp <> "double" Then Valid = False
                    Case "I"
                        If tp <> "integer" Then Valid = False
                    Case "L"
                        If tp <> "bigint" Then Valid = False
                    Case "LR"
                        If tp <> "bigint" Then Valid = False
                    Case "S"
                        If tp.Trim.ToLower <> "varchar" Or CInt(Field(2)) > CInt(R("Character_Maximum_Length")) Then Valid = False
                    Case Else
                        Log("Error -- Bad Code in DB Control String=" & Field(1) & " for table=" & Name)
                        Valid = False
                End Select

                NewFields = NewFields & QuoteColumnName(Field(0)) & ","

            End If

        Next

        NewFields = RemoveLast(NewFields)

        Return Valid

    End Function

End Class
