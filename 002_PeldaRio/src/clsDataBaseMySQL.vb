Option Compare Text

Imports MySql.Data.MySqlClient
Imports System.Text
Imports System.Data.common


Public Class clsDataBaseMySQL
Implements modDataBase.DataBase
    Private c_isDataBaseOpen As Boolean = False
    Private c_DBName As String = ""
    ''' <summary>
    ''' One connection per instance, created on the first OpenDB and reused when the instance is
    ''' reopened; every command and data adapter in this class runs on it.
    ''' </summary>
    Private ConnMS As MySqlConnection
    Private c_st As clsStatusDisplay
    Private c_Parent As String = ""


    Public Sub New(ByVal Parent As String)
        c_Parent = Parent
    End Sub

    ''' <summary>
    ''' Reads the connection settings from the batch options and hands them to the string-based
    ''' OpenDB; the schema name is lower-cased before use.
    ''' </summary>
    Friend Function OpenFilesDB(ByVal Options As clsBatchOptions, ByVal CreateifNotPresent As Boolean, ByVal Device As modData.DevType, ByVal D As Date) As Boolean Implements modDataBase.DataBase.OpenFilesDB
        Dim S As String
        Dim DBTyp As String
        Dim IP As String
        Dim UserName As String
        Dim Pw As String

        DBTyp = Options.Opt("DBType")
        IP = Options.Opt("IP")
        S = Options.Opt("DBName").ToLower
        UserName = Options.Opt("UserName")
        Pw = Options.Opt("Password")
        Return OpenDB(DBTyp, IP, S, UserName, Pw, CreateifNotPresent)
    End Function


    ''' <summary>
    ''' Takes the same route as OpenFilesDB: reads the settings by option key, lower-cases the
    ''' schema name and delegates to the string-based overload.
    ''' </summary>
    Friend Function OpenDB(ByVal Options As clsBatchOptions, ByVal CreateifNotPresent As Boolean, ByVal Device As modData.DevType, ByVal D As Date) As Boolean Implements modDataBase.DataBase.OpenDB
        Dim S As String
        Dim DBTyp As String
        Dim IP As String
        Dim UserName As String
        Dim Pw As String

        DBTyp = Options.Opt("DBType")
        IP = Options.Opt("IP")
        S = Options.Opt("DBName").ToLower
        UserName = Options.Opt("UserName")
        Pw = Options.Opt("Password")
        Return OpenDB(DBTyp, IP, S, UserName, Pw, CreateifNotPresent)
    End Function


    ''' <summary>
    ''' Connects to the server, then selects the schema with USE. If USE fails and
    ''' CreateifNotPresent is set, the schema is dropped, re-created and selected. Returns True only
    ''' when a schema is selected; every failure path clears c_isDataBaseOpen.
    ''' </summary>
    Public Function OpenDB(ByVal Type As String, ByVal Server As String, ByVal DBName As String, ByVal UserName As String, ByVal Password As String, ByVal CreateifNotPresent As Boolean) As Boolean
        Dim ConnStr As String = ""
        Try
            ' Recorded before connecting, so DropDataBase and the log messages see the new name
            ' even when the connection attempt fails.
            c_DBName = DBName
            ' The string names no database; the schema is chosen afterwards by USE, which lets a
            ' missing schema be detected and created on an already open server connection.
            ConnStr = "datasource=" & Server & ";username=" & UserName & ";password=" & Password & ";"
            ConnStr = ConnStr & "Connect Timeout=300;"
            ConnStr = ConnStr & "Default Command Timeout=300;"

            ' An open ADO.NET connection rejects a change to ConnectionString, so a previous
            ' session is closed before the string is replaced.
            If c_isDataBaseOpen Then
                ConnMS.Close()
            End If
            If ConnMS Is Nothing Then
                ConnMS = New MySqlConnection
            End If
            ConnMS.ConnectionString = ConnStr
            ConnMS.Open()
            lg.LogDebug("DB Open - " & DBName & " cnt=" & CountOpenDB)
            ' Shared open-connection counter; Close decrements it.
            CountOpenDB = CountOpenDB + 1
            ' With IgnoreError set, a failed USE returns -3 instead of logging. A successful USE
            ' affects no rows and returns 0, so any nonzero result means the schema was not
            ' selected.
            If Execute("Use " & DBName, True) <> 0 Then
                If CreateifNotPresent Then
                    DropDataBase()

                    ' Only a negative result from Execute counts as failure; CREATE SCHEMA returns
                    ' a non-negative row count on success.
                    If Execute("CREATE SCHEMA IF NOT EXISTS " & DBName) < 0 Then
                        Log("Unable to Create a " & DBType() & " Dataabase named " & DBName)
                        c_isDataBaseOpen = False
                        Return (False)
                    End If
                    Execute("Use " & DBName)
                Else
                    Log("Error -- Date Base " & DBName & " does not exist -- please create the Data Base or check the Parameters in Options")
                    c_isDataBaseOpen = False
                    ConnMS.Close()
                    Return (False)
                End If
            End If
            c_isDataBaseOpen = True
            Return (True)
        Catch ex As Exception
            ' The password is masked before the connection string is written to the log.
            Log("Unable to Open Data Base Connection -> " & ConnStr.Replace(";password=" & Password & ";", ";password=****;"))
            c_isDataBaseOpen = False
            Return (False)
        End Try
    End Function


    Public Function isDataBaseOpen() As Boolean Implements modDataBase.DataBase.isDataBaseOpen
        Return (c_isDataBaseOpen)
    End Function

    Public Function DBName() As String Implements modDataBase.DataBase.DBName
        Return (c_DBName)
    End Function

    Friend Function DBType() As modDataBase.DB_Type Implements modDataBase.DataBase.DBType

        Return (modDataBase.DB_Type.MYSQL)
    End Function
    Friend Function FileName() As String Implements modDataBase.DataBase.FileName
        ' should not be called for MS SQL
        Return ("")
    End Function

    Public Sub Close() Implements modDataBase.DataBase.Close
        If ConnMS IsNot Nothing Then
            ConnMS.Close()
            CountOpenDB = CountOpenDB - 1
            lg.LogDebug("DB Close " & DBName() & " cnt=" & CountOpenDB)
        End If
        c_isDataBaseOpen = False
        c_DBName = ""
    End Sub

    ''' <summary>
    ''' Returns the affected-row count from ExecuteNonQuery. On an exception it returns -3 when
    ''' IgnoreError is set (nothing logged), -2 when the message mentions a timeout, and -1
    ''' otherwise.
    ''' </summary>
    Public Function Execute(ByVal SQL As String, Optional ByVal IgnoreError As Boolean = False) As Integer Implements DataBase.Execute
        Dim myCommand As MySqlCommand
        Try
            myCommand = New MySqlCommand(SQL, ConnMS)
            Return (myCommand.ExecuteNonQuery())
        Catch ex As Exception
            If IgnoreError Then
                Return (-3)
            End If
            Log("Execute SQL ", ex, "Failed Execute SQL Name=" & c_DBName & " SQL=" & TruncateStr(SQL, 10000, "...Truncated"))

            ' Option Compare Text and CompareMethod.Text make this match case-insensitive, so
            ' "timeout" and "TIMEOUT" also give -2.
            If InStr(ex.Message, "Timeout", CompareMethod.Text) > 0 Then
                Return (-2)
            End If
            Return (-1)

        End Try
    End Function


    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the query yields no rows. Any
    ''' exception gives a boxed -1, logged only when IgnoreError is False.
    ''' </summary>
    Public Function ExecuteScalar(ByVal SQL As String, Optional ByVal IgnoreError As Boolean = False) As Object Implements DataBase.ExecuteScalar
        Dim myCommand As MySqlCommand
        Try
            myCommand = New MySqlCommand(SQL, ConnMS)
            Return (myCommand.ExecuteScalar())
        Catch ex As Exception
            If IgnoreError Then
                Return (-1)
            End If

            Log("ExecuteScalar", ex, "Name=" & c_DBName & " SQL=" & SQL)
            Return (-1)
        End Try
    End Function

    Public Function Count(ByVal TableName As String) As Integer Implements modDataBase.DataBase.Count
        Return (modDataBase.GetRecordCount(TableName, Me))
    End Function

    Public Function TablePresent(ByVal TableName As String) As Boolean Implements DataBase.TablePresent
        Dim result As Object
        ' Single quotes in the name are doubled so it stays inside the LIKE literal. A match
        ' returns the table name as the scalar, and no match returns Nothing.
        result = ExecuteScalar("Show Tables Like '" & Replace(TableName, "'", "''") & "'")

        If result Is Nothing Then
            Return False
        End If
        If result.ToString = "" Then
            Return (False)
        End If
        Return (True)
    End Function

    ''' <summary>
    ''' These two statements run on the shared connection, so every Execute issued between them
    ''' belongs to the same server transaction until the commit.
    ''' </summary>
    Public Sub BeginTransaction() Implements modDataBase.DataBase.BeginTransaction
        Execute("Start Transaction")
    End Sub
    Public Sub EndTransaction() Implements modDataBase.DataBase.EndTransaction
        Execute("commit")
    End Sub

    Public Function GetTables() As List(Of String) Implements DataBase.GetTables
        Dim DT As New DataTable

        ' SHOW TABLES returns one column of table names; column 0 of the result is turned into the
        ' list.
        DT = DBtoDT("Show Tables", "Tables")
        Return DTtoList(DT, 0)
    End Function

    Private Function DropDataBase() As Boolean
        ' Drops the schema named by c_DBName, which OpenDB has already set to the schema it is
        ' about to re-create.
        Execute(FormSQL("Drop SCHEMA IF Exists %t" & DBName()))
        Return (True)
    End Function

    ''' <summary>
    ''' 'Creates a Table , in the Data Base, Assume Existing table is dropped 
    ''' </summary>
    ''' <param name="Table"></param>
    ''' <param name="Control"></param>
    ''' <param name="Key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateTable(ByVal Table As String, ByVal Control As String, ByVal Key As String) As Boolean Implements DataBase.CreateTable
        ' Returns False only when an exception occurs, for example a Control entry with no comma,
        ' which fails on SubItm(1).
        Try
            Dim SQL As New StringBuilder
            Dim SubStr() As String
            Dim KeyLengthPos As Integer

            Execute("DROP TABLE IF EXISTS `" & Table & "`")
            SQL.Append("CREATE TABLE `" & Table & "` (")
            ' Control lists "name,code[,length]" entries separated by "|". For example,
            ' "Id,A|Name,S,40" produces an auto-increment unsigned Id column and a VARCHAR(40)
            ' Name column.
            SubStr = Split(Control, "|")
            For Each S As String In SubStr

                Dim SubItm() As String
                SubItm = Split(S, ",")

                ' Because of Option Compare Text, codes match case-insensitively. An unknown code
                ' is logged and its column is left out of the statement.
                Select Case SubItm(1)
                    Case "A"
                        SQL.Append(QuoteColumnName(SubItm(0)) & " INTEGER UNSIGNED NOT NULL AUTO_INCREMENT, ")
                    Case "I"
                        SQL.Append(QuoteColumnName(SubItm(0)) & " INTEGER UNSIGNED, ")
                    Case "L"
                        SQL.Append(QuoteColumnName(SubItm(0)) & " BIGINT, ")
                    Case "LR"
                        SQL.Append(QuoteColumnName(SubItm(0)) & " BIGINT, ")
                    Case "F"
                        SQL.Append(QuoteColumnName(SubItm(0)) & " DOUBLE, ")
                    Case "D", "T", "M"
                        SQL.Append(QuoteColumnName(SubItm(0)) & " DATETIME, ")
                    Case "S"
                        ' The S entry needs a third part with the length, and its clause ends in a
                        ' bare comma. Every column clause ends with a comma, so PRIMARY KEY can
                        ' follow directly.
                        SQL.Append(QuoteColumnName(SubItm(0)) & " VARCHAR(" & SubItm(2) & ")  DEFAULT "" ""  ,")
                    Case Else
                        Log("Bad Control SubString " & S)
                End Select

            Next
            SQL.Append(" PRIMARY KEY ")
            ' Marks where the key list starts. While nothing has been added after this point, the
            ' next key item becomes the primary key column.
            KeyLengthPos = SQL.Length

            For Each Itm As String In Split(Key, "|")
                Dim KeyItm As String
                Dim KeySize As String
                ' Items after the first become secondary indexes named "<column>_idx". An item
                ' such as "Name(20)" becomes a 20-character prefix index on Name.
                If (SQL.Length > KeyLengthPos) Then
                    If Itm.Contains("(") Then
                        KeySize = GetSubstr(Itm, "(", ")")
                        KeyItm = GetSubstr(Itm, "", "(")
                        SQL.Append(" KEY `" & KeyItm & "_idx` (`" & KeyItm & "`(" & KeySize & ")),")
                    Else
                        SQL.Append(" KEY `" & Itm & "_idx` (`" & Itm & "`),")
                    End If

                Else
                    ' The first Key item is the primary key. With Key "Id|Name(20)" the tail reads
                    ' " PRIMARY KEY (`Id`), KEY `Name_idx` (`Name`(20)),".
                    SQL.Append("(`" & Itm & "`),")
                End If


            Next

            ' Removes the trailing comma left by the last key clause before the column list is
            ' closed.
            SQL.Remove(SQL.Length - 1, 1)
            SQL.Append(")")
            Execute(SQL.ToString)

            Log("Created Table -> " & Table)
            Return (True)
        Catch ex As Exception
            Log("CreateTable", ex, "Table=" & Table & " Name=" & c_DBName)
            Return (False)
        End Try
    End Function


    ''' <summary>
    ''' TableName is used both as the SELECT source and as the name of the returned DataTable.
    ''' </summary>
    Public Function DBtoDT(ByVal TableName As String) As System.Data.DataTable Implements DataBase.DBtoDT
        Return (DBtoDT("SELECT * from " & TableName, TableName))
    End Function

    Public Function DBtoDT(ByVal SQL As String, ByVal TableName As String) As System.Data.DataTable Implements DataBase.DBtoDT
        Try
            Dim DS As New DataSet
            Dim MySQLDA As MySqlDataAdapter
            Dim CntTables As Integer
            MySQLDA = New MySqlDataAdapter(SQL, ConnMS)

            ' Fill puts each result set into its own DataTable. Only the first is returned, and a
            ' statement with no result set makes Tables(0) throw, which ends in Nothing.
            MySQLDA.Fill(DS)
            CntTables = DS.Tables.Count
            If CntTables <> 1 Then
                Log("More than one table in DS cnt" & CntTables)

            End If
            DS.Tables(0).TableName = TableName
            Return (DS.Tables(0))
        Catch ex As Exception
            Log("DBtoDT", ex, "DBName=" & c_DBName & "SQL=" & TruncateStr(SQL, 2000, "...."))
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' FormSQL builds the statement text from ctl and Values; the result is loaded and named Table.
    ''' </summary>
    Public Function SQLtoDT(ByVal Table As String, ByVal ctl As String, ByVal ParamArray Values() As Object) As DataTable Implements modDataBase.DataBase.SQLtoDT
        Dim SQL As String

        SQL = FormSQL(ctl, Values)
        Return DBtoDT(SQL, Table)
    End Function

    ''' <summary>
    ''' MySqlCommandBuilder derives the INSERT, UPDATE and DELETE commands from the SELECT in SQL,
    ''' and Update applies DT's pending row changes through them.
    ''' </summary>
    Public Function DTtoDB_DataAdapter(ByVal SQL As String, ByVal DT As System.Data.DataTable, ByVal LogQueryPerformance As Boolean) As Integer Implements DataBase.DTtoDB_DataAdapter
        Dim CntRows As Integer = 0
        Try
            Dim MyCommandBuilder As MySqlCommandBuilder
            Dim MySQLDA As MySqlDataAdapter
            Dim ds As DataSet
            Dim q As New clsProgramTimer("Update DB for " & DT.TableName)
            ds = New DataSet
            MySQLDA = New MySqlDataAdapter(SQL, ConnMS)

            MyCommandBuilder = New MySqlCommandBuilder(MySQLDA)
            CntRows = MySQLDA.Update(DT)
            ' The count from Update is replaced by the total number of rows in DT, so the result
            ' is the table size and not the number of rows written.
            CntRows = DT.Rows.Count
            If LogQueryPerformance Then q.Finished("cnt = " & CntRows)
            Return (CntRows)
        Catch ConCurr As Data.DBConcurrencyException
            Log("Error -- ConCurrency violation for SQL=" & SQL & " message=" & ConCurr.Message)

            Return (-1)

        Catch ex As Exception
            Log("DTtoDB_DataAdapter", ex, "Name=" & c_DBName & " SQL=" & SQL)
            Return (0)
        End Try

    End Function

    ''' <summary>
    ''' Writes Modified rows with REPLACE INTO and then Added rows with INSERT, and returns the sum
    ''' of rows sent. The FormSQL text is used only in the error log.
    ''' </summary>
    Public Function DTtoDB(ByVal DT As System.Data.DataTable) As Integer Implements modDataBase.DataBase.DTtoDB
        Dim CntRows As Integer = 0
        Dim sql As String = "Select * from %t%;"
        Dim SQLs As String
        SQLs = FormSQL(sql, DT.TableName)
        Try
            Dim ds As New DataSet


            CntRows = DTtoDB(DT, DT.TableName, DataRowState.Modified)
            CntRows = CntRows + DTtoDB(DT, DT.TableName, DataRowState.Added)

            Return (CntRows)
        Catch ex As Exception
            Log("DTtoDB", ex, "Name=" & c_DBName & " SQL=" & SQLs)

            Return (0)
        End Try
    End Function

    ''' <summary>
    ''' Builds multi-row statements of the form "Insert/Replace into T (cols) Values(...),(...)" for
    ''' rows whose RowState equals TaskType. Returns the number of rows serialized, or -1 when
    ''' TaskType is neither Added nor Modified.
    ''' </summary>
    Private Function DTtoDB(ByVal dt As DataTable, ByVal TableName As String, ByVal TaskType As DataRowState) As Integer
        Dim sb As StringBuilder
        Dim ColCnt As Integer
        Dim DestCnt As Integer
        Dim CRow As Integer
        Dim Col As DataColumn
        Dim ColNbr As Integer
        Dim DType As Type
        Dim tmp As String
        Dim S As String
        Dim cnt As Integer


        Try
            sb = New StringBuilder

            ' ColCnt = -1 means no statement is under way. Otherwise it counts the value groups in
            ' the current batch.
            ColCnt = -1
            cnt = 0
            For CRow = 0 To dt.Rows.Count - 1

                If ColCnt = -1 Then
                    sb = New StringBuilder(1000000)
                    If TaskType = DataRowState.Added Then
                        sb.Append("Insert into " & QuoteColumnName(TableName) & " (")

                    End If
                    If TaskType = DataRowState.Modified Then
                        sb.Append("Replace into " & QuoteColumnName(TableName) & " (")

                    End If

                    ' Neither header was written, so TaskType is not one of the two states this
                    ' method handles.
                    If sb.Length = 0 Then
                        Return (-1)
                    End If
                    For Each Col In dt.Columns
                        sb.Append(QuoteColumnName(Col.ColumnName) & ",")

                    Next
                    sb.Remove(sb.Length - 1, 1)
                    sb.Append(") Values(")

                    ColCnt = 0
                End If
                With dt.Rows.Item(CRow)

                    ' Rows in other states are skipped, but the flush check below still runs for
                    ' them, so the last batch is sent even when the final row does not match.
                    If .RowState = TaskType Then
                        For ColNbr = 0 To .ItemArray.Length - 1
                            DType = dt.Columns(ColNbr).DataType
                            If .Item(ColNbr) IsNot Nothing Then
                                ' A DBNull or empty date becomes null for the CDRs table and
                                ' '1980-01-01 00:00:00' for every other table. Other dates are
                                ' written as 'yyyy-MM-dd HH:mm:ss'.
                                If DType Is GetType(System.DateTime) Then
                                    S = .Item(ColNbr).ToString
                                    If S.Equals("") Or S Is Nothing Then
                                        If TableName = "CDRs" Then
                                            sb.Append("null,")
                                        Else
                                            sb.Append("'" & Format(#1/1/1980#, "yyyy-MM-dd HH:mm:ss") & "',")
                                        End If
                                    Else
                                        sb.Append("'" & Format(.Item(ColNbr), "yyyy-MM-dd HH:mm:ss") & "',")
                                    End If

                                Else
                                    ' Backslashes are doubled because MySQL treats the backslash
                                    ' as an escape character inside string literals.
                                    tmp = Replace(.Item(ColNbr).ToString, "\", "\\")
                                    If DType Is GetType(UInteger) Or DType Is GetType(Double) Then
                                        ' An empty UInteger or Double value, including DBNull, is
                                        ' written as 0.
                                        If tmp Is Nothing OrElse tmp.Trim = "" Then
                                            sb.Append("0,")
                                        Else
                                            If DType Is GetType(Double) Then
                                                ' A comma decimal separator becomes a dot, so a
                                                ' value rendered as "3,5" is sent as '3.5'.
                                                sb.Append("'" & tmp.Replace(",", ".") & "',")
                                            Else
                                                sb.Append(tmp & ",")
                                            End If

                                        End If
                                    Else
                                        ' Single quotes are replaced by spaces rather than
                                        ' escaped, so "O'Neil" is stored as "O Neil".
                                        sb.Append("'" & Replace(tmp, "'", " ") & "',")
                                    End If
                                End If
                            Else
                                sb.Append("'',")
                            End If


                        Next
                        ' Replaces the final comma of the value list with "),(", which opens the
                        ' next value group.
                        sb.Remove(sb.Length - 1, 1)
                        sb.Append("),(")
                        ColCnt = ColCnt + 1
                        cnt = cnt + 1
                    End If
                    ' A batch is sent once it holds 1001 rows or at the last row, so 2500 matching
                    ' rows go out as batches of 1001, 1001 and 498.
                    If ColCnt > 1000 Or CRow = dt.Rows.Count - 1 Then
                        ' Removes the ",(" that opened a value group that was never filled.
                        sb.Remove(sb.Length - 2, 2)
                        ' At the last row with nothing queued, no statement is sent.
                        If ColCnt = 0 Then Continue For
                        If c_st IsNot Nothing Then
                            c_st.Intermediate("Start execute for " & TableName & " TotalCnt=" & cnt)
                        End If
                        DestCnt = Execute(sb.ToString)
                        If c_st IsNot Nothing Then
                            c_st.Intermediate("Complete execute for " & TableName & " TotalCnt=" & cnt)
                        End If
                        If ColCnt <> DestCnt Then
                            ' MySQL counts a REPLACE that overwrites an existing row as two
                            ' affected rows. For Modified batches, any result up to twice the row
                            ' count is therefore accepted without a log entry.
                            If (ColCnt * 2) >= DestCnt And TaskType = DataRowState.Modified Then

                            Else
                                Log("-- Result from update may not be correct " & TableName & " cnt=" & ColCnt & " result=" & DestCnt)

                            End If
                        End If

                        ' Forces a fresh StringBuilder and header for the next batch.
                        ColCnt = -1
                    End If
                End With
            Next
            If c_st IsNot Nothing Then
                c_st.Finished("Competed Update of " & TableName)
            End If

            Return (cnt)

        Catch ex As Exception
            Log("DTtoDB", ex, "Table=" & TableName & " Name=" & c_DBName)
            Return (0)
        End Try
    End Function

    Public Function GetAutoIncrement(ByVal TableName As String) As Integer Implements DataBase.GetAutoIncrement
        Dim SQL As String
        Dim DT As DataTable

        Try
            SQL = "Show Table Status Like '" & Replace(TableName, "'", "''") & "'"
            DT = DBtoDT(SQL, TableName)
            ' SHOW TABLE STATUS returns one row per matching table, and its Auto_increment column
            ' holds the next value to be assigned. No row, or a null value, ends in the Catch and
            ' returns 0.
            Return (CInt(DT.Rows(0).Item("Auto_increment")))

        Catch ex As Exception
            Log("GetAutoIncrment", ex, "")
            Return 0
        End Try

    End Function

    Public Function GetColNames(ByVal Name As String) As System.Data.DataTable Implements modDataBase.DataBase.GetColNames
        Return Nothing

    End Function

    ''' <summary>
    ''' Checks if a table is present and correct
    ''' </summary>
    ''' <param name="Name"></param>
    ''' <param name="Control"></param>
    ''' <param name="Keys"></param>
    ''' <returns>Returns true is table is correct</returns>
    ''' <remarks></remarks>
    Public Function CheckTBL(ByVal Name As String, ByVal Control As String, ByVal Keys As String, ByRef NewFields As String) As Boolean Implements modDataBase.DataBase.CheckTBL

        ' Compares the live columns with Control, using the same "name,code[,length]" format as
        ' CreateTable, and with the "|"-separated Keys. NewFields is filled with one entry per
        ' Control field in Control order.
        Dim SubStr() As String
        Dim DT As New DataTable
        Dim p As Integer
        Dim ColNames As String
        Dim GoodTable As Boolean = True

        ' A failed SHOW COLUMNS query, for example when the table is missing, returns Nothing from
        ' DBtoDT and leads straight to False.
        DT = DBtoDT(FormSQL("SHOW COLUMNS FROM %t% ", Name), Name)
        If DT Is Nothing Then
            Return (False)
        End If

        ' Comma-terminated list of existing column names, used for membership tests. For example:
        ' "Id,Name,".
        ColNames = ""
        For Each R As Data.DataRow In DT.Rows
            ColNames = ColNames & R.Item(0).ToString & ","
        Next
        SubStr = Control.Split("|")

        NewFields = ""
        p = 0
        For Each S As String In SubStr
            Dim itm() As String
            itm = S.Split(",")

            ' The leading comma added here anchors the search, so the Control field "Id" does not
            ' match inside a column named "OrderId".
            If ("," & ColNames).Contains("," & itm(0) & ",") = False Then
                ' A missing field contributes a literal placeholder to NewFields: '' for D and S,
                ' and 0 for every other code.
                If itm(1) = "D" Or itm(1) = "S" Then
                    NewFields = NewFields & "'',"
                Else
                    NewFields = NewFields & "0,"
                End If
                GoodTable = False
                ' We have a new field that needs to be added.
            Else
                ' Columns are matched by position: p advances only for fields that exist, so each
                ' present field is compared with the next SHOW COLUMNS row.
                With DT.Rows(p)

                    p = p + 1
                    ' When the column at this position has a different name, the live name is used
                    ' for the checks and for NewFields, and the table is marked bad.
                    If .Item("Field").ToString <> itm(0) Then
                        GoodTable = False
                        itm(0) = .Item("Field").ToString
                    End If
                    Dim MySQLType As String
                    MySQLType = .Item("Type").ToString

                    Select Case itm(1)
                        Case "A"
                            If MySQLType <> "int(10) unsigned" Then
                                GoodTable = False
                            End If
                        Case "D", "T", "M"
                            If MySQLType <> "datetime" Then
                                GoodTable = False
                            End If
                        Case "F"
                            If MySQLType <> "double" Then
                                GoodTable = False
                            End If
                        Case "I"
                            If MySQLType <> "int(10) unsigned" Then
                                GoodTable = False
                            End If
                        Case "L", "LR"
                            If MySQLType <> "bigint(20)" Then
                                GoodTable = False
                            End If

                        Case "S"
                            ' For an S field, the varchar length shown by MySQL must equal the
                            ' length given in Control.
                            If GetSubstr(MySQLType, "varchar(", ")") <> itm(2) Then
                                GoodTable = False
                            End If
                        Case Else
                            Log("Error -- Bad Code in DB Control String=" & itm(1) & " for table=" & Name)
                            GoodTable = False
                    End Select

                    ' Xor flags a column listed in Keys that has no index, and an indexed column
                    ' that is not listed. Wrapping in "|" means "Id" matches whole entries only.
                    If ("|" & Keys & "|").Contains("|" & .Item("Field").ToString & "|") Xor (.Item("Key").ToString <> "") Then
                        GoodTable = False
                    End If

                    ' Existing columns add their quoted name to NewFields. For Control
                    ' "Id,A|Note,S,50" on a table with only Id, the result is the quoted Id
                    ' followed by ''.
                    NewFields = NewFields & QuoteColumnName(itm(0)) & ","
                End With

            End If
        Next

        ' The loop leaves a trailing comma on NewFields; RemoveLast is applied to it before the
        ' result is returned.
        NewFields = RemoveLast(NewFields)
        Return (GoodTable)

    End Function

End Class
