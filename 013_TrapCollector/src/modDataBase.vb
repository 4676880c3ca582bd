Option Compare Text
Imports MySql.Data.MySqlClient
Imports System.Text
Imports System.Reflection
Imports System.Data.SQLite


Module modDataBase
    Public CountOpenDB As Integer
    Friend Enum DB_Type
        MYSQL
        SQLite
    End Enum
    ''' <summary>
    ''' The DBType option is matched against the enum names; Option Compare Text makes the match
    ''' case-insensitive, and an unknown name throws.
    ''' </summary>
    Public Function GetDB(ByVal Name As String, ByVal Options As clsOptions) As DataBase
        Dim DBTypeName As String = Options.Opt("DBType")

        Select Case DBTypeName
            Case DB_Type.SQLite.ToString

                Return New clsDataBaseSQLite(Name)

            Case DB_Type.MYSQL.ToString
                Return New clsDataBaseMySQL(Name)

            Case Else
                Throw New Exception("Invalid DataBase Type Specified type=" & DBTypeName)
        End Select

    End Function

    ''' <summary>
    ''' Builds a WHERE fragment that covers the whole day of d, from 00:00:00 to 23:59:59, on the
    ''' Date column; an empty Date (Nothing) gives an empty string.
    ''' </summary>
    Public Function FormSQLDate(ByVal d As Date) As String

        If d <> Nothing Then
            FormSQLDate = Format(d, DBDateFormat)
            FormSQLDate = QuoteColumnName("Date") & " >= '" & FormSQLDate & " 00:00:00' and " & QuoteColumnName("Date") & "  <= '" & FormSQLDate & " 23:59:59'"
        Else
            FormSQLDate = ""
        End If

    End Function
    ''' <summary>
    ''' Quotes the first column of up to Count rows; an empty table gives "in()". The limit is
    ''' checked only after a row is added, so a non-empty table always contributes at least one
    ''' value.
    ''' </summary>
    Public Function FormSQLINStr(ByVal dt As DataTable, ByVal Count As Integer) As String
        Dim NumInserted As Integer = 0

        Dim dr As DataRow
        Dim sb As New StringBuilder
        sb.Append("in(")
        For Each dr In dt.Rows
            sb.Append("'" & dr(0).ToString & "',") ' assume 1st column is key
            NumInserted += 1
            If NumInserted >= Count Then Exit For
        Next dr
        ' The trailing comma is removed only when something was appended, since otherwise it would
        ' cut the opening parenthesis.
        If NumInserted Then sb.Remove(sb.Length - 1, 1)
        sb.Append(")")
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Integers are left unquoted: {1, 2} gives "in(1,2)".
    ''' </summary>
    Public Function FormSQLINStr(ByVal Integers As List(Of Integer)) As String
        Dim sb As New StringBuilder
        Dim i As Integer
        sb.Append("in(")
        For Each i In Integers
            sb.Append(i.ToString & ",")
        Next
        If Integers.Count Then sb.Remove(sb.Length - 1, 1)
        sb.Append(")")
        Return sb.ToString
    End Function
    Public Function FormSQLINStr(ByVal Strings As List(Of String)) As String
        Dim sb As New StringBuilder
        Dim s As String
        sb.Append("in(")
        For Each s In Strings
            sb.Append("'" & s & "',")
        Next
        If Strings.Count Then sb.Remove(sb.Length - 1, 1)
        sb.Append(")")
        Return sb.ToString

    End Function
    ''' <summary>
    ''' Consumes the list as it goes: blanks are skipped and each value taken is cleared, so
    ''' repeated calls return successive batches. With ["a","b","c"] and Count 2, the first call
    ''' gives "in('a','b')" and the next gives "in('c')".
    ''' </summary>
    Public Function FormSQLINStr(ByVal Strings As List(Of String), ByVal Count As Integer) As String
        Dim NumInserted As Integer = 0

        Dim i As Integer
        Dim sb As New StringBuilder
        sb.Append("in(")
        For i = 0 To Strings.Count - 1
            If Strings(i).ToString = "" Then Continue For
            sb.Append("'" & Strings(i).ToString & "',")
            Strings(i) = ""
            NumInserted += 1
            If NumInserted >= Count Then Exit For
        Next i
        If NumInserted Then sb.Remove(sb.Length - 1, 1)
        sb.Append(")")
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Backtick quoting is accepted by both MySQL and SQLite, so the same SQL serves either
    ''' backend.
    ''' </summary>
    Public Function QuoteColumnName(ByVal FieldName As String) As String

        Return "`" & FieldName & "`"

    End Function


    Public Function QuoteTableName(ByVal FieldName As String) As String

        Return "`" & FieldName & "`"

    End Function
    ''' <summary>
    ''' A Number of 0 means no limit, and an offset is emitted only together with a limit: (sql, 20,
    ''' 10) appends " LIMIT  10 OFFSET 20".
    ''' </summary>
    Public Function SetLimit(ByVal SQL As String, ByVal Start As Integer, ByVal Number As Integer) As String
        If Number = 0 Then Return SQL
        If Start = 0 Then Return SQL & " LIMIT " & Number.ToString
        Return SQL & " LIMIT  " & Number.ToString & " OFFSET " & Start.ToString
    End Function

    Private Enum State
        Copy
        GetControl
        GetParm
    End Enum
    ''' <summary>
    ''' Expands a % template: %d and %y format a date, %v inserts a value raw, and %l and %o set the
    ''' limit and offset. %t, %c, %r and %e take a name that is either literal text or, when written
    ''' as %, the next value. For example, ("Select * from %t% where %cName = '%v'", "Traps", "x")
    ''' gives "Select * from `Traps` where `Name` = 'x' ".
    ''' </summary>
    Public Function FormSQL(ByVal SQLCtl As String, ByVal ParamArray Values() As Object) As String
        Dim TempStr As String = ""
        Dim CtlChar As Char = " "
        Dim p As Integer = 0
        Dim limit As Integer = 0
        Dim Start As Integer = 0
        Dim sb As New StringBuilder
        Dim State As State = modDataBase.State.Copy

        ' The added space ends a name sitting at the very end of the template, so it is still
        ' emitted.
        SQLCtl &= " "

        Try
            For Each c As Char In SQLCtl.ToCharArray
                Select Case State
                    Case modDataBase.State.Copy
                        If c = "%"c Then
                            State = modDataBase.State.GetControl
                        Else
                            sb.Append(c)
                        End If
                    Case modDataBase.State.GetParm
                        ' A second % takes the name from the next value and also ends the name.
                        If c = "%"c Then
                            TempStr = Values(p).ToString
                            p += 1
                        End If
                        ' A name ends at a space, comma, ")", "." or "%"; the ending character is
                        ' copied to the output, except for %.
                        If c = " "c Or c = "," Or c = ")" Or c = "." Or c = "%" Then
                            Select Case CtlChar
                                Case "t"
                                    sb.Append(QuoteTableName(TempStr))
                                Case "c"
                                    sb.Append(QuoteColumnName(TempStr))
                                ' %r uses one more value, a date, and expands to a whole-day range
                                ' on the named column, the same form FormSQLDate builds.
                                Case "r"
                                    Dim d As String
                                    d = Format(CDate(Values(p)), DBDateFormat)
                                    p += 1
                                    d = QuoteColumnName(TempStr) & " >= '" & d & " 00:00:00' and " & QuoteColumnName(TempStr) & "  <= '" & d & " 23:59:59'"
                                    sb.Append(d)
                                Case "e"
                                    Dim d As String
                                    d = Format(CDate(Values(p)), DBDateFormat)
                                    p += 1
                                    d = " date(" & QuoteColumnName(TempStr) & ") = '" & d & "' "
                                    sb.Append(d)
                            End Select
                            State = modDataBase.State.Copy
                            If c <> "%"c Then sb.Append(c)
                        End If
                        TempStr &= c
                    Case modDataBase.State.GetControl
                        Select Case c
                            Case "d"
                                sb.Append(Format(CDate(Values(p)), DBTimeFormat))
                                State = modDataBase.State.Copy
                                p += 1
                            Case "y"
                                sb.Append(Format(CDate(Values(p)), DBDateFormat))
                                State = modDataBase.State.Copy
                                p += 1
                            Case "c", "r", "t", "e" ' got string follows so get it
                                TempStr = ""
                                CtlChar = c
                                State = modDataBase.State.GetParm
                            Case "v"
                                sb.Append(Values(p).ToString)
                                p += 1
                                State = modDataBase.State.Copy
                            Case "l", "o"
                                ' The limit and offset are only stored here; SetLimit appends them
                                ' at the end, so their place in the template does not matter.
                                If c = "l"c Then limit = CInt(Values(p)) Else Start = CInt(Values(p))
                                p += 1
                                State = modDataBase.State.Copy
                            ' The state stays at GetControl, so the next character is also read as
                            ' a control code.
                            Case Else
                                Log("Invalid Control Char " & c.ToString & " in string=" & SQLCtl)
                        End Select
                End Select
            Next
            FormSQL = SetLimit(sb.ToString, Start, limit)
        Catch ex As Exception
            Log("FormSQL", ex, "")
            Return ""
        End Try
    End Function

    Public Delegate Sub UpdateDB(ByVal dt As DataTable, ByVal db As DataBase)

    ''' <summary>
    ''' When CheckTBL rejects the current layout, the table is rebuilt: a Temp table is created with
    ''' the new design, the columns CheckTBL lists are copied into it, and then the old table is
    ''' dropped and Temp renamed. A result below -1 from Execute stops the process at that step, and
    ''' isTableGood stays False even after a successful rebuild.
    ''' </summary>
    Public Function UpdateTable(ByVal Name As String, ByVal Control As String, ByVal Keys As String, ByVal DB As modDataBase.DataBase, ByRef isTableGood As Boolean) As Boolean
        Dim NewFields As String = ""
        isTableGood = False
        If DB.CheckTBL(Name, Control, Keys, NewFields) Then
            isTableGood = True
            Return True
        End If
        ' need to update the table design

        ' first make sure we have the working table, so we don't screwup 
        If DB.TablePresent("Temp") Then
            ' A Temp table left over from an earlier run is dropped so that CreateTable builds the
            ' new design.
            DB.Execute(FormSQL("Drop Table %tTemp"))
        End If
        If Not DB.CreateTable("Temp", Control, Keys) Then ' had a problem creating the table
            Log("Unable to create Temp table for update of " & Name)
            Return False
        End If

        Log("Will make a copy of table ->" & Name & " -- This may take some time")

        ' NewFields goes in raw through %v, so it can be a comma-separated column list. Copying
        ' happens before the original is dropped, so a failed copy leaves the data in place.
        If DB.Execute(FormSQL("Insert Into %tTemp Select %v from %t% ;", NewFields, Name)) < -1 Then
            Log("Error -- Unable to copy Temp to " & Name)
            Return False
        End If

        If DB.Execute(FormSQL("Drop TABLE %t%", Name)) < -1 Then
            Log("Error -- Unable to Delete Table->" & Name)
            Return False
        End If
        ' Renaming comes after the drop because the target name must be free.
        If DB.Execute(FormSQL("ALTER TABLE %tTemp RENAME TO %t%", Name)) < -1 Then
            Log("Error -- Unable to Rename Temp to " & Name)
            Return False
        End If
        Log("Updated Table " & Name & " successfully")
        Return True

    End Function
    ''' <summary>
    ''' REPLACE INTO overwrites any row with the same key. Every value is written as a quoted
    ''' string, dates use DBTimeFormat, and single quotes are doubled, so O'Neil is written as
    ''' 'O''Neil'.
    ''' </summary>
    Public Function UpdateOneRowSQL(ByVal Table As String, ByVal Columns As DataColumnCollection, ByVal Row As DataRow) As String
        Dim SQL As String = "Replace into " & QuoteColumnName(Table) & " ("
        Dim dc As DataColumn
        Dim SQL1 As String
        Dim SQL2 As String = ") Values ("
        For Each dc In Columns
            SQL &= QuoteColumnName(dc.ColumnName) & ", "
            If dc.DataType Is GetType(Date) Then
                SQL2 &= "'" & Format(Row(dc.ColumnName), DBTimeFormat) & "', "
            Else
                SQL2 &= "'" & Row(dc.ColumnName).ToString.Replace("'", "''") & "', "
            End If
        Next
        SQL1 = RemoveLast(SQL, 2) & RemoveLast(SQL2, 2) & ")"
        Return SQL1
    End Function
    ''' <summary>
    ''' The contract each backend returned by GetDB fulfils; UpdateTable relies on its CheckTBL,
    ''' TablePresent, CreateTable and Execute.
    ''' </summary>
    Public Interface DataBase
        Function OpenDB(ByVal Options As clsOptions, ByVal CreateifNotPresent As Boolean) As Boolean
        Sub Close()
        Function DBType() As DB_Type
        Function Execute(ByVal SQL As String, Optional ByVal IgnoreError As Boolean = False) As Integer
        Function ExecuteScalar(ByVal SQL As String, Optional ByVal IgnoreError As Boolean = False) As Object
        Function Count(ByVal TableName As String) As Integer
        Function TablePresent(ByVal TableName As String) As Boolean
        Function GetTables() As List(Of String)
        Function CreateTable(ByVal Table As String, ByVal Control As String, ByVal Key As String) As Boolean
        Function DBtoDT(ByVal TableName As String) As DataTable
        Function DBtoDT(ByVal SQL As String, ByVal TableName As String) As DataTable
        Function SQLtoDT(ByVal Table As String, ByVal ctl As String, ByVal ParamArray Values() As Object) As DataTable
        Function DTtoDB(ByVal DT As DataTable) As Integer
        Function GetAutoIncrement(ByVal TableName As String) As Integer
        Function DBName() As String
        Function isDataBaseOpen() As Boolean
        Function GetColNames(ByVal Name As String) As DataTable
        ''' <summary>
        ''' UpdateTable treats True as meaning the table is usable as is; on False it uses NewFields
        ''' as the column list copied into the rebuilt table.
        ''' </summary>
        Function CheckTBL(ByVal Name As String, ByVal Control As String, ByVal Keys As String, ByRef NewFields As String) As Boolean
    End Interface


End Module
