Option Compare Text

Imports System.Data.OleDb
Imports System.Data.SqlClient

Public Class clsDataBaseSQLite
    Implements DataBase
    ' All the function required for this class
    ' one of these classes is created for each DB that is open.
    ' Note that this feature is not used in this program but could be 

    Private c_isDataBaseOpen As Boolean = False             ' is the DB Open
    Private c_DBName As String = ""
    Private ConnSL As SQLite.SQLiteConnection
    Private c_st As clsStatusDisplay
    Private c_Parent As String = ""
    Private c_DirectoryName As String = ""

    Sub New(ByVal Parent As String)
        c_Parent = Parent   'record name of the class as a parent for any log
    End Sub

    Function OpenDB(Options As clsOptions, CreateifNotPresent As Boolean) As Boolean Implements DataBase.OpenDB
        ' Open DB , create it will set up the program on the first run, after the program will determine that on open
        ' will report an error if it is not there after that. Once open the DB will remain open.

        Dim dBName As String
        Dim Server As String
        Dim UserName As String
        Dim Password As String
        Dim Type As String

        Type = Options.Opt("DBType")        ' Type  of Data Base
        Server = Options.Opt("IP")          ' Server
        ' The name is lower-cased, so the file name on disk is always lower case.
        dBName = Options.Opt("DBName").ToLower
        UserName = Options.Opt("UserName")  ' Account Name
        Password = Options.Opt("Password")  ' Password
        c_DirectoryName = Options.OptionsDirectoryName

        Return OpenDB(Type, Server, dBName, UserName, Password, CreateifNotPresent)

    End Function

    Function OpenDB(Type As String, Server As String, DBName As String, UserName As String, Password As String, CreateifNotPresent As Boolean) As Boolean

        Dim ConnectionStringSL As String = ""

        Try

            c_DBName = DBName
            ' The file is DirectoryName\DBName.db3. The directory is set only by the overload that
            ' takes clsOptions. Calling this overload first uses an empty directory.
            Dim FileName As String = c_DirectoryName & DirSep & DBName & ".db3"

            ' Synchronous=Off skips flushing to disk after each write, which is faster, but a
            ' crash or power loss can lose recent changes. Page Size only takes effect when the
            ' file is new and still has no tables.
            ConnectionStringSL = "Data Source=" & FileName & ";Cache Size=200000;Synchronous=Off;Page Size=32768"

            ' The connection string cannot be changed while the connection is open, so an open
            ' connection is closed before this object is reused for another file.
            If c_isDataBaseOpen Then
                ConnSL.Close()                      ' if it is open then close it
            End If

            If ConnSL Is Nothing Then
                ConnSL = New SQLite.SQLiteConnection
                ' The file is created only when no connection object exists yet. On later calls
                ' the existing object is reused and this check is skipped.
                If Not System.IO.File.Exists(FileName) Then         ' does the file exist
                    SQLite.SQLiteConnection.CreateFile(FileName)    ' if not create it
                End If

            End If

            ConnSL.ConnectionString = ConnectionStringSL        ' make the connection
            ConnSL.Open()
            c_isDataBaseOpen = True

            Return True

        Catch ex As Exception
            Log("Unable to Open Data Base Connection -> " & ConnectionStringSL)
            c_isDataBaseOpen = False
            Return False

        End Try

    End Function

    Sub Close() Implements DataBase.Close

        If ConnSL IsNot Nothing Then
            ConnSL.Close()                      ' if it is open then close it
            CountOpenDB -= 1
            ' DBName() is read before c_DBName is cleared below, so the log still shows the name.
            LogDebug("DB Close " & DBName() & " cnt=" & CountOpenDB)
        End If
        c_isDataBaseOpen = False
        c_DBName = ""

    End Sub

    Function DBName() As String Implements DataBase.DBName
        ' Note this returns only the name not the complete path
        Return c_DBName
    End Function

    Friend Function DBType() As DB_Type Implements DataBase.DBType
        Return DB_Type.SQLite
    End Function


    Function isDataBaseOpen() As Boolean Implements DataBase.isDataBaseOpen
        Return c_isDataBaseOpen
    End Function

    Function Execute(SQL As String, Optional IgnoreError As Boolean = False) As Integer Implements DataBase.Execute
        ' execute a SQL command that does not return a dataset
        ' everything for DB must go through this area
        ' Return values
        '   -3 = error ignored
        '   -2 = timeout
        '   -1 = various errors see log
        '   >= 0 no of records done

        Try
            Using CmdSL As New SQLite.SQLiteCommand(SQL, ConnSL)
                Dim Cnt As Integer = CmdSL.ExecuteNonQuery 'Execute the command.
                Return Cnt      ' number of record touched
            End Using

        Catch ex As Exception
            If IgnoreError Then
                ' Any nonzero negative value would do here. Zero cannot be used because it is a
                ' valid row count.
                Return -3       ' Error but ignored must make sure this is not 0 as that is what is returned as a legit no of records
            Else
                Log("Execute SQL ", ex, "Failed SQL=" & TruncateStr(SQL, 10000, "...Truncated"))
                ' does the err msg indicate a timeout
                If InStr(ex.Message, "Timeout", CompareMethod.Text) > 0 Then
                    Return -2
                Else
                    Return -1       ' error but the calling sub will deal with it
                End If
            End If

        End Try

    End Function

    Function ExecuteScalar(SQL As String, Optional IgnoreError As Boolean = False) As Object Implements DataBase.ExecuteScalar
        ' execute a SQL command that does returns a scaler

        Try
            Dim CmdSL As New SQLite.SQLiteCommand(SQL, ConnSL)
            Return CmdSL.ExecuteScalar() ' return the first column in the first row  as an object

        Catch ex As Exception
            ' if the error is ignored then there will be no report
            If IgnoreError Then
                ' Callers get -1 for any failure, whether or not it was logged. This value looks
                ' the same as a real -1 result.
                Return -1
            Else
                Log("ExecuteScalar", ex, "SQL=" & SQL)    ' dont know how to deal with this it may be serious or may not be
                Return -1
            End If
        End Try

    End Function

    ''' <summary>
    ''' A failed query returns -1 from ExecuteScalar, and that is passed on as the count.
    ''' </summary>
    Function Count(TableName As String) As Integer Implements DataBase.Count
        ' Get count of Rows from a given Table
        Return ExecuteScalar(FormSQL("Select count(*) from %t" & TableName))
    End Function

    Function TablePresent(TableName As String) As Boolean Implements DataBase.TablePresent
        ' is the table present
        Dim dt As DataTable

        dt = ConnSL.GetSchema("Tables")
        For Each Row As DataRow In ConnSL.GetSchema("Tables").Rows
            ' String.Equals is not affected by Option Compare Text, so the table name must match
            ' case exactly.
            If Row("Table_Name").ToString.Equals(TableName) Then
                Return True
            End If
        Next
        Return False

    End Function

    Function GetTables() As List(Of String) Implements DataBase.GetTables
        ' Get a list of tables in the database
        Dim TblDt As New DataTable
        TblDt = DBtoDT("select name from sqlite_master where type = 'table' and name not like 'sqlite%' order by name;", "Tables")
        Return DTtoList(TblDt, 0)

    End Function

    Function CreateTable(Table As String, Control As String, Key As String) As Boolean Implements DataBase.CreateTable
        ' Create a table in the DB
        ' The Control string is used to declare each column in the table. 
        ' It is a vertical bar delimited list of string in the form Name,Type,Size for each column
        ' Type is coded as a letter as follows
        '   A = Auto incrementing integer primary key
        '   D = Date
        '   T = Time
        '   I = Integer
        '   F = Float Number
        '   S = String
        ' The Size is only used for type S and is the number of characters
        ' The key string is a vertical bar delimited list of string with each string being the name of a column
        ' An index will be created for each column in the string    

        Dim i As Integer        ' loop counter
        Dim SQLText As System.Text.StringBuilder ' sql string
        Dim ary() As String    ' used to break up controla pair strings
        Dim FldAry() As String    ' used to break up control  strings
        Dim FldString As String
        Dim FldPrimary As String   ' name of the primary key column
        Dim FldIdxString As String
        Dim FldKeys() As String


        Try
            SQLText = New System.Text.StringBuilder
            ' Any existing table of this name is dropped first, so all its rows are lost.
            Execute("DROP TABLE IF EXISTS `" & Table & "`")     ' Drop the table if it exists
            SQLText.Append("CREATE TABLE `" & Table & "` (")    ' start the create

            ary = Split(Control, "|")      ' get all the column control sets
            FldPrimary = ""
            '   now create a table
            For Each FldString In ary       ' for each column control set
                ' An entry without a comma, or an S entry without a size, throws on the array
                ' index. The catch then returns False.
                FldAry = Split(FldString, ",")     ' get the column name and the control type 
                Select Case FldAry(1)       ' according to type
                    Case "A"                    ' auto increment integer
                        SQLText.Append(QuoteColumnName(FldAry(0)) & " INTEGER PRIMARY KEY AUTOINCREMENT, ")
                        FldPrimary = FldAry(0)      ' name of the primary key
                    Case "I"                    ' integer
                        SQLText.Append(QuoteColumnName(FldAry(0)) & " INTEGER, ")
                    Case "F"                    ' Float
                        SQLText.Append(QuoteColumnName(FldAry(0)) & " DOUBLE, ")
                    Case "D", "T"                    ' DateTime / Time
                        SQLText.Append(QuoteColumnName(FldAry(0)) & " DATETIME, ")
                    Case "S"                    ' String 
                        SQLText.Append(QuoteColumnName(FldAry(0)) & " VARCHAR(" & FldAry(2) & ")  DEFAULT "" ""  , ")
                    Case Else                   ' an Error, something wrong with call to program
                        Log("Bad Control SubString " & FldString)
                End Select
            Next

            ' Every column declaration ends in ", ", including the padded "  , " of type S. This
            ' strips the final separator.
            SQLText.Remove(SQLText.Length - 2, 2)    ' remove the last comma
            SQLText.Append(")")  ' end the table create
            Execute(SQLText.ToString)       ' and create the table
            If Not TablePresent(Table) Then Return False


            FldKeys = Split(Key, "|")
            ' now deal with any keys
            For Each FldIdxString In FldKeys
                Dim SQLIndex As String
                ' For example, Key "Name|Qty" on table T gives indexes T_Name_idx and T_Qty_idx on
                ' the matching columns.
                SQLIndex = FormSQL("CREATE INDEX IF NOT EXISTS [%v] ON [%v] ([%v]) ", Table & "_" & FldIdxString & "_idx", Table, FldIdxString)
                ' No separate index is made for the A column, because INTEGER PRIMARY KEY is
                ' already the row key. An empty Key with no A column also skips here, since both
                ' sides are "".
                If FldPrimary <> FldIdxString Then
                    Execute(SQLIndex)       ' add the index 
                End If

            Next

            Log("Created Table -> " & Table)
            Return True

        Catch ex As Exception
            Log("CreateTable", ex, "")
            Return False
        End Try

    End Function

    Function DBtoDT(TableName As String) As DataTable Implements DataBase.DBtoDT
        ' Copy a database table to a DataTable

        Return DBtoDT("SELECT * from " & TableName, TableName)

    End Function

    Function DBtoDT(SQL As String, TableName As String) As DataTable Implements DataBase.DBtoDT
        ' extract the DataTable from the DB for given SQL command
        Dim DA As SQLite.SQLiteDataAdapter
        Dim DS As New DataSet
        Dim cnt As Integer  ' number of tables in Dataset

        Try

            DA = New SQLite.SQLiteDataAdapter(SQL, ConnSL)         ' get the DB
            DA.Fill(DS)     ' translate it into a set of (1) datatable

            cnt = DS.Tables.Count ' count the number of tables
            ' A count other than 1 is only logged, and the first table is still used. If there are
            ' no tables, Tables(0) throws and Nothing is returned.
            If cnt <> 1 Then     ' Should be only one
                Log("More than one table in DS cnt" & cnt)
            End If
            ' Renaming the table lets DTtoDB later find its database table from DT.TableName.
            DS.Tables(0).TableName = TableName      ' give it the table name
            Return DS.Tables(0)     ' DT is value to return

        Catch ex As Exception
            Log("DBtoDT", ex, "SQL=" & TruncateStr(SQL, 2000, "...."))
            Return Nothing
        End Try

    End Function

    Function SQLtoDT(Table As String, ctl As String, ParamArray Values() As Object) As DataTable Implements DataBase.SQLtoDT
        ' form the SQL from the control string and values and return the DataTable
        Return DBtoDT(FormSQL(ctl, Values), Table)
    End Function

    Function DTtoDB(DT As DataTable) As Integer Implements DataBase.DTtoDB
        ' Copy a datatable to the SQLITE Database
        ' Call with the date table filled, it will return the number of records done   

        Dim cnt As Integer = 0              ' number of records done, initialise as zero
        Const TableSQL As String = "Select * from %t%;"   ' used to get table 
        Dim SQLtxt As String    ' Text Version of SQL to do update
        Dim DA As SQLite.SQLiteDataAdapter  ' command to modify data base
        Dim DS As DataSet               ' used to facilitate update
        Dim CB As SQLite.SQLiteCommandBuilder    ' Used to allow the update to command object
        ' this statement required

        SQLtxt = FormSQL(TableSQL, DT.TableName)    ' put the table name in 

        Try

            DS = New DataSet            ' create a dataset to work with
            DA = New SQLite.SQLiteDataAdapter(SQLtxt, ConnSL)     ' create an adaptor for select table and set up the select cmd for it
            ' The builder must exist before Update. It generates the INSERT, UPDATE and DELETE
            ' commands from the select, so DT.TableName must name a database table with a primary
            ' key.
            CB = New SQLite.SQLiteCommandBuilder(DA)    ' create Builder for Command statements
            ' Update only writes rows whose RowState is Added, Modified or Deleted.
            cnt = DA.Update(DT)        ' update the whole table returns a count of recs done 
            Return cnt


        Catch ex As Exception
            Log("DTtoDB", ex, "SQL=" & SQLtxt)
            Return 0
        End Try

    End Function


    Function GetAutoIncrement(TableName As String) As Integer Implements DataBase.GetAutoIncrement
        ' Get the next number to be used for the Primary autoincrmenting key

        Dim SQL As String
        Dim Num As Integer

        Try
            ' sqlite_sequence holds the highest key used so far by an AUTOINCREMENT table. For
            ' example, a stored 41 gives 42.
            SQL = FormSQL("SELECT %cseq FROM %tsqlite_sequence where %cName = '%v' ;", TableName)
            ' When the table has no sequence row yet, ExecuteScalar returns Nothing, CInt gives 0,
            ' and the result is 1. A failed query returns -1, so the result is 0, the same as the
            ' catch.
            Num = CInt(ExecuteScalar(SQL))
            Return Num + 1

        Catch ex As Exception
            Log("GetAutoIncrment", ex, "")
            Return 0

        End Try

    End Function

    Function GetColNames(Name As String) As DataTable Implements DataBase.GetColNames
        ' get the column details from the open DB provider where name is the table name

        Dim DT As DataTable                                    ' all the data from the DB

        Const RestrctSchema As String = "Columns"               ' We will use a built in get Col Names list
        ' The restrictions are catalog, schema and table, so only the third entry filters by table
        ' name.
        Dim Filter() As String = New String() {"", "", Name}    ' restriction on the table name

        DT = ConnSL.GetSchema(RestrctSchema, Filter)       ' this does the work for us
        Return DT

    End Function

    Function CheckTBL(Name As String, Control As String, Keys As String, ByRef NewFields As String) As Boolean Implements DataBase.CheckTBL
        ' check that table in the DB is consistent with the tool passed and report constructed new fields statement

        Dim FieldNames() As String  ' used to hold the Column name to be created in the table
        Dim DT As DataTable         ' table returned from the cd provider
        Dim DTRow As DataRow        ' a row from the above
        Dim RowNo As Integer        ' row no as we step through the tool rows
        Dim ColName As String       ' the name of the column
        Dim DBType As String        ' type of column in DB as provided by provider
        Dim NewName() As String     ' used to split the Control string
        Dim AllOk As Boolean = True ' table is as it should be until we find a mismatch
        Dim ColNames As String

        ' get a list of column names in the DT
        DT = New DataTable
        DT = GetColNames(Name)      ' get all the columns
        If DT Is Nothing Then       ' did we find it
            Return False            ' no the entire table is missing
        End If

        ColNames = ""               ' list of all column
        For Each DTRow In DT.Rows          ' add all columns to list of Column Names
            ColNames &= DTRow("Column_Name").ToString & ","
        Next

        ' Now check against current tool
        FieldNames = Control.Split("|"c)
        NewFields = ""
        RowNo = 0
        For Each FieldName As String In FieldNames     ' Check it out

            NewName = FieldName.Split(","c)  ' get the name from the control passed

            ' String.Contains is case-sensitive and tests against the comma-joined list built
            ' above.
            If Not ("," & ColNames).Contains("," & NewName(0) & ",") Then       ' is it there
                If NewName(1) = "D" Or NewName(1) = "S" Then         ' Date or String are the same values
                    ' A missing column adds a literal in its place. It is '' for D and S, and 0
                    ' for A, I, F and T. This lets NewFields work as a select list that fills new
                    ' columns when copying old rows.
                    NewFields &= "'',"                                 ' date or string as a string '', ie empty
                Else
                    NewFields &= "0,"                              ' is not in the table
                End If
                AllOk = False                           ' tables do not match

            Else                                        ' is in table
                ' RowNo advances only for columns found, so the schema rows must be in the same
                ' order as the Control entries. Any order mismatch shows up as a name difference.
                DTRow = DT.Rows(RowNo)                  ' get the ColInfo row
                RowNo += 1                              ' Bump the Col Reader
                ColName = DTRow("Column_Name").ToString ' get the name from the DT

                If ColName <> NewName(0) Then           ' Check the names the same   
                    AllOk = False                       ' No give error
                    ' The schema name replaces the expected one, so NewFields lists the column as
                    ' it actually exists.
                    NewName(0) = DTRow("Column_Name").ToString
                End If

                DBType = DTRow("Data_Type").ToString         ' get the column Type     

                Select Case NewName(1)
                    Case "A"        ' Primary key 
                        ' Option Compare Text makes these <> tests ignore case, so "INTEGER" and
                        ' "integer" match.
                        If DBType <> "integer" Then AllOk = False                       ' number  
                    Case "D", "T"    ' Date, Time
                        If DBType <> "datetime" Then AllOk = False                       ' datetime 
                    Case "F"        ' Float
                        If DBType <> "double" Then AllOk = False                       ' double 
                    Case "I"        ' Integer
                        If DBType <> "integer" Then AllOk = False                       ' number  
                    Case "S"        ' String
                        ' For type S, the declared size must equal the stored maximum length as
                        ' text. For example, "20" must equal "20".
                        If DBType <> "varchar" _
                           Or NewName(2) <> DTRow("Character_Maximum_Length").ToString Then AllOk = False   ' varchar
                    Case Else       ' this is wrong
                        Log("Error -- Bad Code in DB Control String=" & NewName(1) & " for table=" & Name)
                        AllOk = False
                End Select
                NewFields &= QuoteColumnName(NewName(0)) & ","
            End If
        Next

        If Not AllOk Then
            ' this for debugging only
            AllOk = AllOk
        End If

        ' RemoveLast drops the trailing comma left by the loop.
        NewFields = RemoveLast(NewFields)

        Return AllOk

    End Function


End Class
