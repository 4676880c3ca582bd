Option Compare Text

Imports System.IO
Imports System.Text

''' <summary>
''' The database layer: GetDB and the SQL helpers, built from 002's modDataBase for this part's
''' devices and its clsBatch.clsBatchOptions (OpenDB takes the device before CreateifNotPresent).
''' </summary>
Module modDataBase

Public CountOpenDB As Integer

''' <summary>
''' The store that the options' DBType names, for the Name that it logs under. This part has only
''' the SQLite store; any other type throws.
''' </summary>
Function GetDB(Name As String, Options As clsBatch.clsBatchOptions, Device As DevType) As DataBase
    Dim TP As String
    TP = Options.Opt("DBType")
    ' Option Compare Text makes the DBType match case-insensitive.
    If TP = DB_Type.SQLite.ToString Then Return New clsDataBaseSQLite(Name)
    Throw New Exception("Invalid DataBase Type Specified type=" & TP & " for " & Name & " " & Device.ToString)
End Function

''' <summary>
''' For SQLite this gives, for example, "Name_RG_Files", the File Agent's (012) database of the
''' device's files; the H8K's is "Name_OSV_Files", as the File Agent names it. Other store types
''' return Name unchanged.
''' </summary>
Function GetDBFilesName(Name As String, Options As clsBatch.clsBatchOptions, Device As DevType, D As Date) As String
    Dim TP As String
    GetDBFilesName = Name
    TP = Options.Opt("DBType")
    If TP = DB_Type.SQLite.ToString Then
        Dim DeviceName As String = "_" & Device.ToString & "_Files"
        If Device = DevType.H8K Then DeviceName = "_OSV_Files"
        Return Name & DeviceName
    End If
End Function

''' <summary>
''' Only SQLite names are built from parts. Example: ByDayByDevice on RG gives
''' "Name_RG_yyyy_MM_dd", and SingleDB gives Name alone. Other store types return Name
''' unchanged.
''' </summary>
Function GetDBName(Name As String, Options As clsBatch.clsBatchOptions, Device As DevType, D As Date) As String
    Dim TP As String
    GetDBName = Name
    TP = Options.Opt("DBType")
    If TP = DB_Type.SQLite.ToString Then
        Dim DateStr As String
        Dim DevStr As String
        Dim DBP As DBPartition
        DBP = Options.IntOpt("DBPartition")
        DevStr = "_" & Device.ToString
        If DBP = DBPartition.ByDateNODevice Or DBP = DBPartition.SingleDB Then
            DevStr = ""
        End If
        DateStr = "_" & Format(D, "yyyy_MM_dd")
        ' 1/1/1980 means no date is given. Weekly names use the Sunday that starts the week,
        ' so a Wednesday moves back 3 days.
        If DBP = DBPartition.ByWeekByDevice AndAlso D <> #1/1/1980# Then
            Dim dow As Integer = D.DayOfWeek - DayOfWeek.Sunday
            DateStr = "_" & Format(D.AddDays(-dow), "yyyy_MM_dd")
        End If

        If DBP = DBPartition.ByDeviceNoDate Or DBP = DBPartition.SingleDB Then
            DateStr = ""
        End If
        ' With no date, the name keeps only the device part, for example "Name_RG".
        If D = #1/1/1980# Then
            Return Name & DevStr
        Else
            Return Name & DevStr & DateStr
        End If
    End If
End Function

Friend Enum DBPartition
    SingleDB = 0
    ByDeviceNoDate = 1
    ByDayByDevice = 2
    ByWeekByDevice = 3
    ByDateNODevice = 4
End Enum

Friend Enum DB_Type
    MYSQL
    SQLite
End Enum

Public Delegate Sub UpdateDB(dt As DataTable, db As DataBase)

''' <summary>
''' Common surface of the stores returned by GetDB (here the SQLite one).
''' </summary>
Public Interface DataBase
    Function OpenDB(Options As clsBatch.clsBatchOptions, Device As DevType, CreateifNotPresent As Boolean, D As Date) As Boolean
    Function OpenFilesDB(Options As clsBatch.clsBatchOptions, Device As DevType, CreateifNotPresent As Boolean, D As Date) As Boolean
    Sub Close()
    Function DBType() As DB_Type
    Function Execute(SQL As String, Optional IgnoreError As Boolean = False) As Integer
    Function ExecuteScalar(SQL As String, Optional IgnoreError As Boolean = False) As Object
    Function Count(TableName As String) As Integer
    Function TablePresent(TableName As String) As Boolean
    Function GetTables() As List(Of String)
    Function CreateTable(Table As String, Control As String, Key As String) As Boolean
    Function DBtoDT(TableName As String) As DataTable
    Function DBtoDT(SQL As String, TableName As String) As DataTable
    Function SQLtoDT(Table As String, ctl As String, ParamArray Values() As Object) As DataTable
    Function DTtoDB(DT As DataTable) As Integer
    Function DTtoDB_DataAdapter(SQL As String, DT As DataTable, LogQueryPerformance As Boolean) As Integer
    Function FileName() As String
    Function GetAutoIncrement(TableName As String) As Integer
    Function DBName() As String
    Function isDataBaseOpen() As Boolean
    Function GetColNames(Name As String) As DataTable
    Function CheckTBL(Name As String, Control As String, Keys As String, ByRef NewFields As String) As Boolean
    Sub BeginTransaction()
    Sub EndTransaction()
End Interface

''' <summary>
''' Parser states for FormSQL: copying text, reading the character after '%', or reading a name.
''' </summary>
Private Enum State
    Copy
    GetControl
    GetParm
End Enum

''' <summary>
''' Builds one batch of at most MaxNumber integers starting at Start. NumberinString returns how
''' many were used so the caller can move Start on. Example: 250 items, Start 200 and MaxNumber
''' 100 give 50. When nothing is taken, the result is "".
''' </summary>
Function FormSQLINStr(Integers As List(Of Integer), Start As Integer, MaxNumber As Integer, ByRef NumberinString As Integer) As String
    Dim i As Integer
    NumberinString = 0
    Dim sb As New System.Text.StringBuilder
    sb.Append("in(")
    For i = Start To Integers.Count - 1
        sb.Append(Integers(i).ToString & ",")
        NumberinString += 1
        If NumberinString >= MaxNumber Then Exit For
    Next
    If NumberinString = 0 Then Return ""
    sb.Remove(sb.Length - 1, 1)
    sb.Append(")")
    Return sb.ToString
End Function

Function FormSQLINStr(Integers As List(Of Integer)) As String
    Dim d As Integer
    Dim sb As New System.Text.StringBuilder
    sb.Append("in(")
    For Each d In Integers
        sb.Append(d.ToString & ",")
    Next
    sb.Remove(sb.Length - 1, 1)
    sb.Append(")")
    Return sb.ToString
End Function

Function FormSQLINStr(Strings As List(Of String)) As String
    Dim d As String
    Dim sb As New System.Text.StringBuilder
    sb.Append("in(")
    For Each d In Strings
        sb.Append("'" & d.Replace("'", "''") & "',")
    Next
    sb.Remove(sb.Length - 1, 1)
    sb.Append(")")
    Return sb.ToString
End Function

''' <summary>
''' Backtick quoting is used for both store types. The name itself is not escaped.
''' </summary>
Function QuoteColumnName(FieldName As String) As String
    Return "`" & FieldName & "`"
End Function

Function QuoteTableName(FieldName As String) As String
    Return "`" & FieldName & "`"
End Function

Function SetLimit(SQL As String, Start As Integer, Number As Integer) As String
    ' A Number of zero means no limit, and Start is ignored. (q, 20, 10) gives "q LIMIT  10
    ' OFFSET 20".
    If Number = 0 Then Return SQL
    If Start = 0 Then Return SQL & " LIMIT " & Number.ToString
    Return SQL & " LIMIT  " & Number.ToString & " OFFSET " & Start.ToString
End Function

''' <summary>
''' Fills a SQL template from left to right, taking one value per marker and more for "%r%" and
''' "%e%". Example: ("Select %c% from %t%", "Idx", "CDRs") gives "Select `Idx` from `CDRs` ".
''' Any exception, such as too few values or a value that is not a date, is logged and yields
''' "".
''' </summary>
Function FormSQL(SQLCtl As String, ParamArray Values() As Object) As String
    Dim parseState As State = State.Copy
    Dim Control As String = ""
    Dim ControlChar As Char = " "
    Dim Index As Integer = 0
    Dim ch As Char
    Dim s As String
    Dim Limit As Integer = 0
    Dim Offset As Integer = 0

    Dim sb As New System.Text.StringBuilder
    ' The added space ends a %c/%t/%r/%e name that sits at the very end of the template. As a
    ' result, the output always carries one trailing space.
    SQLCtl &= " "
    Try
        For Each ch In SQLCtl.ToCharArray
            Select Case parseState
                Case State.Copy
                    If ch = "%"c Then
                        parseState = State.GetControl
                    Else
                        sb.Append(ch)
                    End If
                Case State.GetParm
                    ' When a name ends in '%' rather than being spelled out, it is taken from
                    ' the next value instead. So "%t%" reads its table name from Values and
                    ' "%tTemp" gives `Temp`.
                    If ch = "%"c Then Control = Values(Index).ToString : Index += 1
                    If ch = " "c Or ch = ","c Or ch = ")"c Or ch = "."c Or ch = "%"c Then
                        Select Case ControlChar
                            Case "t"c : sb.Append(QuoteTableName(Control))
                            Case "c"c : sb.Append(QuoteColumnName(Control))
                            ' %r with a name from Values takes two values: the column name,
                            ' then the date.
                            Case "r"c 'Range Statement A<->B for dates (start and stop)
                                s = Format(CDate(Values(Index)), "yyyy-MM-dd") : Index += 1
                                s = QuoteColumnName(Control) & " >= '" & s & " 00:00:00' and " _
                                    & QuoteColumnName(Control) & "  <= '" & s & " 23:59:59'"
                                sb.Append(s)
                            Case "e"c 'only match the date ignore time
                                s = Format(CDate(Values(Index)), "yyyy-MM-dd") : Index += 1
                                s = " date(" & QuoteColumnName(Control) & ") = '" & s & "' "
                                sb.Append(s)
                        End Select
                        parseState = State.Copy
                        If ch <> "%"c Then sb.Append(ch)
                    End If
                    Control &= ch
                Case State.GetControl
                    Select Case ch
                        Case "d"c, "m"c 'datetime or Mysql datetime
                            sb.Append(Format(CDate(Values(Index)), "yyyy-MM-dd HH:mm:ss"))
                            parseState = State.Copy
                            Index += 1
                        Case "y"c 'datetime
                            sb.Append(Format(CDate(Values(Index)), "yyyy-MM-dd"))
                            parseState = State.Copy
                            Index += 1
                        Case "c"c, "e"c, "r"c, "t"c
                            Control = "" : ControlChar = ch : parseState = State.GetParm
                        Case "v"c
                            ' %v inserts the value as is, with no quotes or escaping.
                            sb.Append(Values(Index).ToString) : Index += 1 : parseState = State.Copy
                        Case "l"c, "o"c
                            ' Limit and offset are never written in place. They are only
                            ' applied through SetLimit after the whole template is parsed, so
                            ' they land at the end wherever they appear.
                            If ch = "l"c Then Limit = CInt(Values(Index)) Else Offset = CInt(Values(Index))
                            Index += 1
                            parseState = State.Copy
                        ' There is no escape for a literal '%', so '%%' is logged here.
                        ' Parsing stays in control mode, so the next character is read as a
                        ' control.
                        Case Else
                            Log("Invalid Control Char " & ch.ToString & " in string=" & SQLCtl)
                    End Select
            End Select
        Next
        Return SetLimit(sb.ToString, Offset, Limit)
    Catch ex As Exception
        Log("FormSQL", ex, "")
        Return ""
    End Try
End Function

''' <summary>
''' Rebuilds a table whose layout no longer matches Control and Keys. isTableGood is True only
''' when no rebuild was needed.
''' </summary>
Function UpdateTable(Name As String, Control As String, Keys As String, DB As DataBase, ByRef isTableGood As Boolean) As Boolean 'Update Table if Present, return TRUE if Successful 
    Dim Field As String = ""
    isTableGood = False
    If DB.CheckTBL(Name, Control, Keys, Field) Then
        isTableGood = True
        Return True
    End If

    'Make a copy of the table and compensate for Field addition, Deletion or scrambling. Do only additions now in the future this gets more complicated
    If DB.TablePresent("Temp") Then
        ' A Temp table left over from an earlier run would make CreateTable fail.
        DB.Execute(FormSQL("Drop Table %tTemp"))
    End If
    If Not DB.CreateTable("Temp", Control, Keys) Then
        Log("Unable to create Temp table for update of " & Name)

        Return False
    End If
    Log("Will make a copy of table ->" & Name & " -- This may take some time")
    ' Field is the column list filled in by CheckTBL, and only those columns are copied.
    ' Execute results below -1 count as failure, so -1 does not.
    If (DB.Execute(FormSQL("Insert Into %tTemp Select %v from %t% ;", Field, Name), False) < -1) Then
        Log("Error -- Unable to copy Temp to " & Name)
        Return False
    End If

    ' The original is dropped only after the copy succeeded. If the rename below fails, the
    ' data is left only in Temp.
    If (DB.Execute(FormSQL("Drop TABLE %t%", Name), False) < -1) Then
        Log("Error -- Unable to Delete Table->" & Name)
        Return False
    End If

    If (DB.Execute(FormSQL("Alter TABLE %tTemp rename TO %t%", Name), False) < -1) Then
        Log("Error -- Unable to Rename Temp to " & Name)
        Return False
    End If
    Log("Updated Table " & Name & " successfully")
    Return True
End Function

Function GetRecordCount(TableName As String, DB As DataBase) As Integer
    Dim Rec1 As Integer
    Dim Rec2 As Integer
    Dim Ndx As String
    Dim SQL As String
    Try
        Ndx = DataTables.GetIndexName(TableName)
        ' CannedQueries falls back to the column "Index" when no index name is known.
        If TableName = "CannedQueries" And Ndx = "" Then Ndx = "Index" 'Hack we need to ensure that the database is complete
        SQL = FormSQL("Select %c% from %t% order by %c% asc limit 1", Ndx, TableName, Ndx)
        Rec1 = DB.ExecuteScalar(SQL)
        Rec2 = DB.ExecuteScalar(SQL.Replace(" asc ", " desc "))
        ' This is not a row count but the span of index values. Minimum 5 and maximum 104 give
        ' 100, and gaps left by deleted rows are still counted. If an exception is caught, the
        ' function returns 0.
        If Rec1 <> Rec2 Then Return Rec2 - Rec1 + 1
        ' When the minimum equals the maximum, the table has one row if that value is
        ' positive, otherwise none.
        If Rec1 > 0 Then Return 1
        Return 0
    Catch ex As Exception
        Log("GetRecordCount", ex, "")
    End Try
End Function

Sub writeQueueFile(batchoptions As clsBatch.clsBatchOptions, fn As String, device As modData.DevType) 'create a queue file for FileAgent
    Dim filepath As String = vbNullString
    Dim dateStr As String = ""

    Dim partitionSetting As Int32 = batchoptions.IntOpt("dbpartition")
    Dim partitionStr As String = ""

    ' Only a 64-bit process reports AMD64. It reads the 32-bit registry view explicitly
    ' through Wow6432Node, where a 32-bit process is redirected on its own. A missing value
    ' falls back to C:\LANTEBEX.
    If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64" Then
        filepath = If(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "ConfigPath", "C:\LANTEBEX"), "C:\LANTEBEX").ToString
    Else
        filepath = If(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "ConfigPath", "C:\LANTEBEX"), "C:\LANTEBEX").ToString
    End If

    'VqmBatch_vqmpre_all-entries_2015-09-25.vqm
    'FileAgent_SIP_summary-report_2015-11-05.fa
    Dim match As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(fn, "(\d{4}_\d{2}_\d{2})")
    ' If the name holds no yyyy_MM_dd, daily and weekly queue names carry no date.
    If match.Success Then
        dateStr = match.Groups(0).Value
    End If

    ' The values 3 and 2 match ByWeekByDevice and ByDayByDevice. Every other partition is
    ' named with today's date instead of the file's date.
    If partitionSetting = 3 Then
        partitionStr = "_weekly-entries_"
    ElseIf partitionSetting = 2 Then
        partitionStr = "_daily-entries_"
    Else
        partitionStr = "_all-entries_"
        dateStr = Format(Now, "yyyy_MM_dd")
    End If

    dateStr = dateStr.Replace("_", "-")

    ' Example: "FileAgent_<DBName>_RG_Pending_daily-entries_yyyy-MM-dd.fa" (the H8K named OSV, as
    ' the File Agent names it).
    Dim fileName As String = filepath & "\Queue\FileAgent_" & batchoptions.Opt("DBName") & "_" & If(device = DevType.H8K, "OSV", device.ToString) & "_Pending" & partitionStr & dateStr & ".fa"
    Try
        ' The file is created empty, and an existing one is truncated. A failure is only
        ' logged.
        File.Create(fileName).Dispose()
    Catch ex As Exception
        Log("Modgeneral: Unable to create queue file: " & fileName)
    End Try
End Sub

End Module
