' Compares which endpoints counted as registered at two moments read from lostregisters.txt in the
' batch save directory. Text compare mode makes the = and < string tests in the diff
' case-insensitive. The constructor queries both snapshots, passes them to DTDifftoCSV and writes
' the delta and both snapshots as CSV files. DTDifftoCSV walks the two sorted tables in step with
' one Delta cursor per table, and each cursor also counts back-to-back duplicate rows that are
' appended after the Loss and Gain rows.
Option Compare Text

Class clsLostRegisters
    Dim c_DT_A As DataTable
    Dim c_DT_B As DataTable
    Dim c_Dates As New List(Of Date)

    Sub New(ByVal DB As modDataBase.DataBase, ByVal Batch As clsBatch, ByVal OnlyOnce As Boolean)
        'finds the registers that are missing between the last 2 batches in the database
        'dates are stored in the file lostregister.txt in the database directory

        Dim Fn As String = Batch.bt_SaveDir & "lostregisters.txt"
        Dim s As String = ""

        Try
            If IO.File.Exists(Fn) Then
                Dim Dates() As String = IO.File.ReadAllLines(Fn)
                ' Each line must convert with CDate; a failure jumps to the Catch, which logs the
                ' offending line still held in s.
                For Each s In IO.File.ReadAllLines(Fn)
                    c_Dates.Add(CDate(s))
                Next
                ' Any count other than two returns here, before the OnlyOnce deletion at the end,
                ' so the file is kept.
                If c_Dates.Count <> 2 Then
                    Log("Warning -- LostRegisters file " & Fn & " needs two dates")
                    Exit Sub
                Else
                    Dim PT As New clsProgramTimer("LostRegisters")

                    ' An endpoint is selected when the date lies between its last register and its
                    ' next due register; ordering by DN, IP is what lets DTDifftoCSV merge both
                    ' results in one pass.
                    Dim SQL As String = "SELECT %cDN,%cIP from %tEndPoints  where '%d' between %cLastRegister and %cNextRegisterDue order by %cDN, %cIP"
                    c_DT_A = DB.DBtoDT(FormSQL(SQL, c_Dates(0)), "Endpoints")
                    c_DT_B = DB.DBtoDT(FormSQL(SQL, c_Dates(1)), "Endpoints")
                    PT.Intermediate("Got Data")

                    Log("LostRegisters between " & c_Dates(0) & " and " & c_Dates(1) & " found " & c_DT_A.Rows.Count & " and " & c_DT_B.Rows.Count)
                    Dim dt As DataTable = DTDifftoCSV(c_DT_A, c_DT_B)
                    PT.Intermediate("Diff Complete")

                    DTtoCSV(dt, Batch.bt_SaveDir & "Register_Deltas_" & Format(c_Dates(0), "yyyyMMddHHmmss") & ".csv")
                    DTtoCSV(c_DT_A, Batch.bt_SaveDir & "Registers_" & Format(c_Dates(0), "yyyyMMddHHmmss") & ".csv")
                    DTtoCSV(c_DT_B, Batch.bt_SaveDir & "Registers_" & Format(c_Dates(1), "yyyyMMddHHmmss") & ".csv")
                    PT.Finished()
                End If
            End If
        Catch ex As Exception
            Log("Warning -- Invalid data in file " & Fn & " s=" & s)

        End Try
        ' Reached after success, after a caught error and when no file exists, but not after the
        ' two-date check fails.
        If OnlyOnce Then modGeneral.KillFile(Fn)
    End Sub

    Public Function DTDifftoCSV(ByVal DT_A As DataTable, ByVal DT_B As DataTable) As DataTable
        Dim dt As DataTable = DataTables.InitDT("Deltas", "Idx,A|Type,S,16|Data,S,128")

        Dim DA As New Delta(DT_A)
        Dim DB As New Delta(DT_B)

        Try
            ' Two-pointer merge, e.g. A = 1,x / 2,y and B = 2,y / 3,z gives Loss 1,x, then a match
            ' that advances both, then with A done Gain 3,z.
            Do Until DA.Done And DB.Done
                Dim A As String = DA.Value
                Dim B As String = DB.Value

                If Not DA.Done And Not DB.Done And A = B Then 'the register either exist in both files or none of the files
                    DA.Increment()
                    DB.Increment()
                Else
                    ' A finished cursor returns "", so leftover B rows always land in the Gain
                    ' branch and leftover A rows in the Loss branch.
                    If DB.Done Or (Not DA.Done And A < B) Then 'in A but not in B
                        dt.Rows.Add(0, "Loss", A)

                        DA.Increment()
                    Else
                        dt.Rows.Add(0, "Gain", B)
                        DB.Increment()
                    End If
                End If
                'need to help things along if there are duplicates in the tables
            Loop

            ' Duplicate counts are complete only after each cursor has passed all its rows, so
            ' they follow the deltas.
            DA.AddDups(dt, "Old")
            DB.AddDups(dt, "New")
        Catch ex As Exception
            Log("DTDifftoCSV", ex, "")
        End Try

        Return dt
    End Function

    Class Delta
        Private c_Cnt As Integer = 0
        Private c_Last As String = ""
        Private c_Value As String = ""
        Private c_Duplicates As New Dictionary(Of String, Integer)
        Private c_dt As DataTable

        Sub New(ByVal dt As DataTable)
            c_dt = dt
        End Sub

        Sub Increment()
            Dim cnt As Integer

            ' A value equal to the one consumed just before counts as a duplicate, and blanking
            ' c_Value restarts the comparison: rows X, X, X give one duplicate, X, X, X, X give
            ' two.
            If c_Last = c_Value Then
                If c_Duplicates.TryGetValue(c_Value, cnt) Then
                    c_Duplicates(c_Value) = cnt + 1
                Else
                    c_Duplicates.Add(c_Value, 1)
                End If
                c_Value = ""
            End If
            c_Cnt += 1
            ' Clamped one past the last row, where Done is true.
            If c_Cnt > c_dt.Rows.Count Then c_Cnt = c_dt.Rows.Count
            c_Last = c_Value
        End Sub

        Function Value() As String
            If Done() Then Return ""
            ' The key is the first two columns joined by a comma, DN then IP as selected by the
            ' query.
            c_Value = c_dt.Rows(c_Cnt).Item(0).ToString & "," & c_dt.Rows(c_Cnt).Item(1).ToString    'get the next value
            Return c_Value
        End Function

        Sub AddDups(ByVal dt As DataTable, ByVal Code As String)
            For Each Key As String In c_Duplicates.Keys
                dt.Rows.Add(0, CStr(c_Duplicates(Key)) & " Dups " & Code, Key)
            Next
        End Sub

        Function Done() As Boolean 'is the current delta at the end
            ' True once past the last row.
            Return c_Cnt >= c_dt.Rows.Count
        End Function
    End Class

End Class
