' Implements the DataBase interface for MySQL. OpenDB connects to the server with no schema in the
' connection string, then selects the schema with USE, optionally dropping and recreating it
' first. Execute, ExecuteScalar and DBtoDT are the primitives the other methods build on; they
' return negative codes or Nothing instead of throwing. CreateTable and CheckTBL share one
' control-string format, "name,type[,size]|...", with type letters A, I, L, F, D, T and S. DTtoDB
' writes changed DataTable rows back as batched REPLACE and INSERT statements. The shared
' CountOpenDB counter rises in OpenDB and falls in Close.
Option Compare Text

Imports MySql.Data.MySqlClient

Public Class clsDataBaseMySQL
    Implements DataBase
    ''' <summary>
    ''' Becomes True only after the schema has been selected successfully.
    ''' </summary>
    Private c_isDataBaseOpen As Boolean = False
    Private c_DBName As String = ""
    Private ConnMS As MySqlConnection
    ''' <summary>
    ''' Progress messages in DTtoDB go here only when it is set.
    ''' </summary>
    Private c_st As clsStatusDisplay
    Private c_Parent As String = ""

    '=====================================================================
    '=New Allows us to pick up the Parent for future reference
    '=====================================================================
    Public Sub New(ByVal Parent As String)
        c_Parent = Parent   ' used to determine if called from node or SQLBatch
    End Sub

    '=====================================================================
    '=Open a DB using  a Service Type so we can have more than one DB
    '=====================================================================
    Public Function OpenDB(ByVal Options As clsOptions, ByVal CreateifNotPresent As Boolean) As Boolean Implements DataBase.OpenDB
        Dim DBTypeString, server, DBName, UserName, Pass As String

        '=Get the parameters
        DBTypeString = Options.Opt("DBType")
        server = Options.Opt("IP")
        ' The schema name is lowercased before use, both here and in the drop and create
        ' statements.
        DBName = Options.Opt("DBName").ToLower
        UserName = Options.Opt("UserName")
        Pass = Options.Opt("Password")

        Return OpenDB(DBTypeString, server, DBName, UserName, Pass, CreateifNotPresent)
    End Function


    Public Function OpenDB(ByVal Type As String, ByVal Server As String, ByVal DBName As String, ByVal UserName As String, ByVal Password As String, ByVal CreateifNotPresent As Boolean) As Boolean
        Dim strConnection As String = ""
        Try

            c_DBName = DBName

            '=Get the connection to the Server and check that DB Exists
            strConnection = "datasource=" & Server & ";username=" & UserName & ";password=" & Password & ";"
            ' MySQL Connector timeouts are given in seconds, so connecting and each command may
            ' wait up to five minutes.
            strConnection = strConnection & "Connect Timeout=300;"
            strConnection = strConnection & "Default Command Timeout=300;"

            ' On reopen, the same connection object is closed and reused with the new connection
            ' string.
            If c_isDataBaseOpen Then ConnMS.Close() '= the BD is already open
            If ConnMS Is Nothing Then ConnMS = New MySqlConnection
            ConnMS.ConnectionString = strConnection

            ConnMS.Open()
            Log("DB Open - " & DBName & " cnt=" & CStr(CountOpenDB))
            CountOpenDB += 1

            '=Check if Data Base is present -- and create if needed
            If Execute("Use " & DBName, True) <> 0 Then
                If CreateifNotPresent Then
                    ' DropDataBase uses c_DBName, which was just set, and drops IF EXISTS before
                    ' the schema is created again.
                    DropDataBase()
                    If Execute("CREATE SCHEMA IF NOT EXISTS " & DBName, False) < 0 Then
                        Log("Unable to Create a " & CStr(DBType()) & " Dataabase named " & DBName)
                        c_isDataBaseOpen = False
                        Return False
                    Else
                        Execute("Use " & DBName, False)
                    End If
                Else  '=try to use the DB this should fail
                    Log("-------Error --------")
                    Log("Date Base " & DBName & " does not exist -- please create the Data Base or check the Parameters in Options")
                    c_isDataBaseOpen = False
                    ConnMS.Close()
                    Return False
                End If
            End If

            c_isDataBaseOpen = True

            Return True

        Catch ex As Exception
            ' Only the server and user name are logged, not the password.
            Log("Unable to Open Data Base Connection -> datasource=" & Server & ";username=" & UserName)

            c_isDataBaseOpen = False
            Return False
        End Try
    End Function

    Public Function isDataBaseOpen() As Boolean Implements DataBase.isDataBaseOpen
        Return c_isDataBaseOpen
    End Function

    Public Function DBName() As String Implements DataBase.DBName
        Return c_DBName
    End Function

    Friend Function DBType() As DB_Type Implements modDataBase.DataBase.DBType
        Return DB_Type.MYSQL
    End Function

    Public Sub Close() Implements DataBase.Close
        If Not (ConnMS Is Nothing) Then
            ConnMS.Close()
            ' Matches the increment in OpenDB. It runs whenever a connection object exists.
            CountOpenDB -= 1
            Log("DB Close " & DBName() & " cnt=" & CStr(CountOpenDB))
        End If
        c_isDataBaseOpen = False
        c_DBName = ""
    End Sub

    ''' <summary>
    ''' Returns the affected-row count. On error it returns -3 unlogged when IgnoreError is set, -2
    ''' when the message contains "Timeout", and -1 otherwise. Under Option Compare Text, the InStr
    ''' test ignores case.
    ''' </summary>
    Public Function Execute(ByVal SQL As String, Optional ByVal IgnoreError As Boolean = False) As Integer Implements DataBase.Execute
        Try
            Dim command As New MySqlCommand(SQL, ConnMS)
            Dim res As Integer = command.ExecuteNonQuery
            Return res

        Catch ex As Exception
            If IgnoreError Then
                Return -3
            Else
                Log("Execute SQL ", ex, "Failed SQL=" & TruncateStr(SQL, 10000, "...Truncated"))
                If InStr(ex.Message, "Timeout") > 0 Then Return -2
                Return -1
            End If
        End Try
    End Function
    ''' <summary>
    ''' Any error returns -1, and IgnoreError only suppresses the log. A query that yields no rows
    ''' returns Nothing.
    ''' </summary>
    Public Function ExecuteScalar(ByVal SQL As String, Optional ByVal IgnoreError As Boolean = False) As Object Implements DataBase.ExecuteScalar
        Try
            Dim command As New MySqlCommand(SQL, ConnMS)
            Return command.ExecuteScalar
        Catch ex As Exception
            If IgnoreError Then Return -1
            Log("ExecuteScalar", ex, "SQL=" & SQL)
            Return -1
        End Try
    End Function
    Public Function Count(ByVal TableName As String) As Integer Implements DataBase.Count
        ' A failed query gives -1 here, through ExecuteScalar.
        Return ExecuteScalar(FormSQL("Select count(*) from %t" & TableName), False)
    End Function

    Public Function TablePresent(ByVal TableName As String) As Boolean Implements DataBase.TablePresent
        ' Backslashes and single quotes are doubled so the name stays a string literal, but % and
        ' _ still act as LIKE wildcards. Nothing or an empty result means no match.
        Dim x As Object = ExecuteScalar("Show Tables Like '" & Replace(Replace(TableName, "\", "\\"), "'", "''") & "'")
        If x Is Nothing Then Return False
        If x.ToString = "" Then Return False
        Return True
    End Function

    Public Function GetTables() As List(Of String) Implements DataBase.GetTables
        Dim DT As New DataTable
        DT = DBtoDT("Show Tables", "Tables")
        ' The table names come from column 0 of the SHOW TABLES result.
        Return DTtoList(DT, 0)  ' get the list of tables in the DataBase
    End Function


    Private Function DropDataBase() As Boolean
        Execute(FormSQL("Drop SCHEMA IF Exists %t" & DBName()), False)
        Return True
    End Function

    ''' <summary>
    ''' Any existing table of that name is dropped first, so its data is lost. For example,
    ''' "Id,A|Name,S,32|When,D" gives an auto-increment unsigned Id, VARCHAR(32) Name and DATETIME
    ''' When. Unknown type letters are logged and skipped. An entry without a comma throws, which
    ''' the Catch turns into False.
    ''' </summary>
    Public Function CreateTable(ByVal Table As String, ByVal Control As String, ByVal Key As String) As Boolean Implements DataBase.CreateTable
        Try
            Dim ctl() As String
            Dim line As System.Text.StringBuilder
            line = New System.Text.StringBuilder
            Execute("DROP TABLE IF EXISTS `" & Table & "`", False)

            line.Append("CREATE TABLE `" & Table & "` (")


            ctl = Split(Control, "|")

            For Each f In ctl
                Dim parts() As String = Split(f, ",")
                Select Case parts(1)  ' the type flag
                    Case "A"
                        line.Append(QuoteColumnName(parts(0)) & " INTEGER UNSIGNED NOT NULL AUTO_INCREMENT, ")
                    Case "I"
                        line.Append(QuoteColumnName(parts(0)) & " INTEGER UNSIGNED, ")
                    Case "L"
                        line.Append(QuoteColumnName(parts(0)) & " BIGINT, ")
                    Case "F"
                        line.Append(QuoteColumnName(parts(0)) & " DOUBLE, ")
                    Case "D", "T"
                        line.Append(QuoteColumnName(parts(0)) & " DATETIME, ")
                    Case "S"
                        ' Only S entries read a third part, the varchar length, and the column
                        ' default is a single space.
                        line.Append(QuoteColumnName(parts(0)) & " VARCHAR(" & parts(2) & ")  DEFAULT "" ""  ,")
                    Case Else
                        Log("Bad Control SubString " & f)
                End Select
            Next

            ' Lenn marks the end of " PRIMARY KEY ", so the first key becomes the primary key and
            ' later keys become secondary indexes. Key "Id|Name" gives PRIMARY KEY (`Id`), KEY
            ' `Name_idx` (`Name`).
            line.Append(" PRIMARY KEY ")
            Dim Lenn As Integer = line.Length
            For Each k In Split(Key, "|")
                If line.Length > Lenn Then
                    line.Append(" KEY `" & k & "_idx` (`" & k & "`),")
                Else
                    line.Append("(`" & k & "`),")
                End If
            Next
            ' Drops the comma after the last key clause before the closing parenthesis.
            line.Remove(line.Length - 1, 1)
            line.Append(")")
            If Execute(line.ToString, False) < 0 Then Return False
            Log("Created Table -> " & Table)
            Return True
        Catch ex As Exception
            Log("CreateTable", ex, "")
            Return False
        End Try
    End Function


    Public Function DBtoDT(ByVal TableName As String) As DataTable Implements DataBase.DBtoDT
        Return DBtoDT("SELECT * from " & TableName, TableName)
    End Function
    Public Function DBtoDT(ByVal SQL As String, ByVal TableName As String) As DataTable Implements DataBase.DBtoDT
        Try
            Dim DS As New DataSet
            Dim adapter As New MySqlDataAdapter(SQL, ConnMS)
            adapter.Fill(DS)
            Dim Cnt As Integer = DS.Tables.Count
            ' Only the first result table is returned; a result with any other count is logged.
            If Cnt <> 1 Then Log("More than one table in DS cnt" & CStr(Cnt))
            DS.Tables.Item(0).TableName = TableName
            Return DS.Tables.Item(0)
        Catch ex As Exception
            Log("DBtoDT", ex, "SQL=" & TruncateStr(SQL, 2000))
            Return Nothing
        End Try
    End Function

    Public Function SQLtoDT(ByVal Table As String, ByVal ctl As String, ByVal ParamArray Values() As Object) As DataTable Implements DataBase.SQLtoDT
        Dim SQL As String
        SQL = FormSQL(ctl, Values)
        Return DBtoDT(SQL, Table)
    End Function

    ''' <summary>
    ''' Modified rows are written first as REPLACE and Added rows second as INSERT, and the counts
    ''' are summed. Rows in any other state are not written. DS and SelectSQL serve only the error
    ''' log.
    ''' </summary>
    Public Function DTtoDB(ByVal DT As DataTable) As Integer Implements DataBase.DTtoDB
        Dim tot As Integer = 0
        Dim res As Integer
        Dim DS As DataSet
        '=Set up the sQl Statments in case we need them
        Dim SelectSQL As String = FormSQL("Select * from %t%;", DT.TableName)

        '=Get the database as Dataset  -- Introduces Error at times
        Try
            DS = New DataSet
            '=Add/Replace the Existing ROWS
            tot = DTtoDB(DT, DT.TableName, DataRowState.Modified)

            '=Add New Rows
            tot += DTtoDB(DT, DT.TableName, DataRowState.Added)
            Return tot

        Catch ex As Exception
            Log("DTtoDB", ex, "SQL=" & SelectSQL)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' cnt = -1 means a new statement header is needed. Each row appends its values then "),(", so
    ''' two rows give ... Values(1,'x'),(2,'y'),( before the final ",(" is cut. A statement is
    ''' flushed after 1001 rows or at the last row.
    ''' </summary>
    Private Function DTtoDB(ByVal dt As DataTable, ByVal TableName As String, ByVal TaskType As DataRowState) As Integer
        Try
            Dim line As New Text.StringBuilder
            Dim cnt As Integer = -1
            Dim TotalCnt As Integer = 0
            Dim n As Integer
            Dim k As Integer
            For n = 0 To dt.Rows.Count - 1
                '=Init line
                If cnt = -1 Then
                    line = New Text.StringBuilder(1000000)
                    If TaskType = System.Data.DataRowState.Added Then line.Append("Insert into " & QuoteColumnName(TableName) & " (")
                    If TaskType = System.Data.DataRowState.Modified Then line.Append("Replace into " & QuoteColumnName(TableName) & " (")
                    ' Any state other than Added or Modified builds no header and returns -1.
                    If line.Length = 0 Then Return -1
                    For Each col As DataColumn In dt.Columns
                        line.Append(QuoteColumnName(col.ColumnName) & ",")
                    Next
                    line.Remove(line.Length - 1, 1)
                    line.Append(") Values(")
                    cnt = 0
                End If

                Dim row = dt.Rows(n)

                If row.RowState = TaskType Then
                    For k = 0 To row.ItemArray.Length - 1
                        Dim t As Type = dt.Columns(k).DataType

                        If Not row(k) Is Nothing Then
                            If t Is GetType(DateTime) Then
                                Dim dts As String = row(k).ToString
                                ' A DBNull value converts to "", so an empty date becomes SQL null
                                ' in CDRs and NullDate in every other table.
                                If dts.Equals("") Or dts Is Nothing Then
                                    If TableName = "CDRs" Then
                                        line.Append("null,")
                                    Else
                                        line.Append("'" & Format(NullDate, DBTimeFormat) & "',")
                                    End If
                                Else
                                    line.Append("'" & Format(row(k), DBTimeFormat) & "',")
                                End If
                            Else
                                ' Backslashes are doubled. In quoted text, single quotes become
                                ' spaces, so O'Neil is stored as 'O Neil'. Only UInt32 and Double
                                ' columns are unquoted, with blank values written as 0; every
                                ' other type is quoted as text.
                                Dim vals = Replace(row(k).ToString, "\", "\\")
                                If vals <> "0" And dt.Columns(k).ToString = "Index" And TableName = "EndPoints" Then LogOnce("Update endpoints.index with " & vals)
                                If t Is GetType(UInt32) Or t Is GetType(Double) Then
                                    If vals Is Nothing OrElse vals.Trim = "" Then
                                        line.Append("0,")
                                    Else
                                        line.Append(vals & ",")
                                    End If
                                Else
                                    line.Append("'" & Replace(vals, "'", " ") & "',")
                                End If
                            End If
                        Else
                            line.Append("'',")
                        End If
                    Next
                    line.Remove(line.Length - 1, 1)
                    line.Append("),(")
                    cnt += 1
                    TotalCnt += 1
                End If


                If cnt > 1000 Or n = dt.Rows.Count - 1 Then  'generate SQL statement if cnt >1000 or end of list
                    line.Remove(line.Length - 2, 2)  ' remove ",("
                    ' At the last row with no matching rows, the header-only statement is never
                    ' executed.
                    If cnt = 0 Then
                        Continue For ' No record added
                    Else
                        If Not (c_st Is Nothing) Then c_st.Intermediate("Start execute for " & TableName & " TotalCnt=" & CStr(TotalCnt))
                        Dim res As Integer = Execute(line.ToString, False)
                        ' A failed batch's rows are taken back out of the returned total.
                        If res < 0 Then TotalCnt -= cnt
                        If Not (c_st Is Nothing) Then c_st.Intermediate("Complete execute for " & TableName & " TotalCnt=" & CStr(TotalCnt))
                        '=make sure the we did not mis any
                        If cnt <> res Then
                            If cnt * 2 >= res And TaskType = DataRowState.Modified Then
                            Else
                                Log("-- Result from update may not be correct " & TableName & " cnt=" & CStr(cnt) & " result=" & CStr(res))
                            End If
                        End If
                        cnt = -1
                    End If

                End If
                row = Nothing
            Next
            If Not (c_st Is Nothing) Then c_st.Finished("Competed Update of " & TableName)
            Return TotalCnt

        Catch ex As Exception
            Log("DTtoDB", ex, "")
            Return 0
        End Try
    End Function


    Public Function GetAutoIncrement(ByVal TableName As String) As Integer Implements DataBase.GetAutoIncrement
        Try
            Dim SQL = "Show Table Status Like '" & Replace(Replace(TableName, "\", "\\"), "'", "''") & "'"
            Dim DT As DataTable = DBtoDT(SQL, TableName)
            ' Any failure, such as no matching table or a null value, is caught and returns 0.
            Return DT.Rows(0).Item("Auto_increment")
        Catch ex As Exception
            Log("GetAutoIncrment", ex, "")
            Return 0
        End Try
    End Function

    Public Function GetColNames(ByVal Name As String) As DataTable Implements DataBase.GetColNames
        Return Nothing
    End Function
    ''' <summary>
    ''' Compares the live table with a control string. Missing columns, a name out of order, a type
    ''' mismatch or a changed key each make the result False. NewFields receives one item per
    ''' control entry, in order. Existing columns appear as their quoted database name. Missing ones
    ''' appear as a placeholder literal: '' for D and S, 0 for every other type letter.
    ''' </summary>
    Public Function CheckTBL(ByVal Name As String, ByVal Control As String, ByVal Keys As String, ByRef NewFields As String) As Boolean Implements DataBase.CheckTBL
        Dim t As Integer
        Dim tmpStr As String
        Dim AllOK As Boolean = True
        Dim DTColNames As New DataTable
        DTColNames = DBtoDT(FormSQL("SHOW COLUMNS FROM %t% ", Name), Name)
        If DTColNames Is Nothing Then Return False

        '=Make a list of the names in the database.
        tmpStr = ""
        ' The names are joined with commas so that a whole name can be matched between commas
        ' below. String.Contains is ordinal, so this match is case-sensitive.
        For Each r As DataRow In DTColNames.Rows
            tmpStr &= r.Item(0).ToString() & ","
        Next
        Dim ctlArr() As String = Control.Split("|"c)

        '=Check each row in Control String
        NewFields = ""
        Dim i As Integer = 0
        For t = 0 To ctlArr.Length - 1
            Dim tmp = ctlArr(t)  '/ calling For Each bombs when you do an add on the fill
            Dim parts() As String = tmp.Split(","c)
            ' This looks for the whole name, between commas, in the comma-joined names.
            If Not ("," & tmpStr).Contains("," & parts(0) & ",") Then  ' Check that the column name exists
                If parts(1) = "D" Or parts(1) = "S" Then
                    NewFields &= "'',"
                Else
                    NewFields &= "0,"
                End If
                AllOK = False
            Else
                ' i advances only on columns that were found. For control a,b,c against table a,c,
                ' b gets a placeholder and c is compared with database row 1.
                Dim DBrow As DataRow = DTColNames.Rows(i)
                i += 1
                '=Check that the column is still in the right order and the right name
                If DBrow("Field").ToString <> parts(0) Then
                    AllOK = False
                    parts(0) = DBrow("Field").ToString
                End If

                Dim TP As String = DBrow("Type").ToString
                Select Case parts(1)
                    Case "A"     'Auto Field
                        ' Option Compare Text makes these type-string comparisons ignore case. L
                        ' accepts either "bigint" or "bigint(n)".
                        If TP <> "int(10) unsigned" Then AllOK = False
                    Case "D", "T"    ' Date Time
                        If TP <> "datetime" Then AllOK = False
                    Case "F"         'float
                        If TP <> "double" Then AllOK = False
                    Case "I"         ' uint32
                        If TP <> "int(10) unsigned" Then AllOK = False
                    Case "L"         ' bigint
                        If Not (TP = "bigint" Or TP Like "bigint(*)") Then AllOK = False
                    Case "S"
                        ' The length between "varchar(" and ")" must equal the control's size
                        ' part.
                        If GetSubstr(TP, "varchar(", ")") <> parts(2) Then AllOK = False
                    Case Else
                        Log("Error -- Bad Code in DB Control String=" & parts(1) & " for table=" & Name)
                        AllOK = False
                End Select
                '=Check if Key Changed
                If ("|" & Keys & "|").Contains("|" & DBrow.Item("Field").ToString & "|") Xor (DBrow.Item("Key").ToString <> "") Then  ' Xor is T/F or F/T not is F/F or T/T
                    AllOK = False
                End If

                NewFields &= QuoteColumnName(parts(0)) & ","
            End If
        Next t

        If Not AllOK Then
            AllOK = AllOK '/ leave in here for a breakpoint
        End If

        ' RemoveLast is applied to the list, which the loop leaves with a comma after every entry.
        NewFields = RemoveLast(NewFields)
        Return AllOK
    End Function
End Class
