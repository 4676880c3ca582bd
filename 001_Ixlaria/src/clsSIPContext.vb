' Reads SIP context dump logs and writes one row per call context or in-use dialog into the
' contexts table. UpdateSIPContexts opens the H8K database, picks the files, and stores each path
' in c_FileName before handing ContextstoDT to clsDataTables.UpdateDB as the row-filling callback.
' ContextstoDT gathers a record's fields into the c_ fields line by line. Each record header line
' makes UpdateResult flush the record gathered so far and start a new one. The record in progress
' lives only in these fields, so the calls must run one file at a time.
Option Compare Text
Imports System.Data
Imports System.Text
Imports Ixlaria.modData

Public Class clsSIPContext
    Public Enum Type As Integer
        NoData = 0
        Context = 1
        Dialog = 2
    End Enum


    ''' <summary>
    ''' Type of the record now being gathered. NoData means nothing is pending, so the next flush
    ''' writes no row.
    ''' </summary>
    Dim c_LastType As Type
    Dim c_CallID As String
    Dim c_Date As DateTime
    Dim c_CallState As String
    Dim c_SessionState As String
    Dim c_FileName As String
    ''' <summary>
    ''' Every trimmed line of the current record, each followed by "|". Cleared by Init at each
    ''' flush.
    ''' </summary>
    Dim c_Raw As StringBuilder = New StringBuilder(1024)
    Dim c_Options As clsBatch.clsBatchOptions

    Friend Sub New(ByVal Options As clsBatch.clsBatchOptions)
        c_Options = Options
        Init()
    End Sub

    Public Function UpdateSIPContexts(ByVal ProcessAllFiles As Boolean) As Integer
        Dim Updates As Integer = 0
        Dim DB As DataBase = modDataBase.GetDB("SIP Context", c_Options, DevType.H8K)
        If Not DB.OpenDB(c_Options, DevType.H8K, False, Date.Today) Then
            Return 0
        End If
        ' c_FileName must be set before UpdateDB runs, because the ContextstoDT callback reads the
        ' path from that field.
        For Each l In GetContextFiles(ProcessAllFiles)
            c_FileName = l
            Updates += clsDataTables.UpdateDB(dbTable.Contexts, DB, AddressOf ContextstoDT)
        Next
        DB.Close()
        Return Updates
    End Function

    Private Sub ContextstoDT(ByVal dt As DataTable)
        Dim ar() As String
        ar = System.IO.File.ReadAllLines(c_FileName)
        For Each Line As String In ar
            Line = Line.Trim
            ' A header line first flushes the previous record, then falls through so its own line
            ' starts the new record's c_Raw. Lines before the first header are discarded, because
            ' that first flush finds NoData and only calls Init.
            If Line.StartsWith("Context") Then
                UpdateResult(Type.Context, dt)
            End If
            ' Only dialogs marked "in use" start a record. A "Dialog State" line without that text
            ' only updates c_CallState below.
            If Line.StartsWith("Dialog") And Line.Contains("in use") Then
                UpdateResult(Type.Dialog, dt)
            End If
            If Line.StartsWith("Call ID") Then
                c_CallID = GetSubstr(Line, "= ")
            End If
            If Line.StartsWith("State time") Then
                ' The state time, state change time and creation time lines all write c_Date, so
                ' the last one read in a record wins.
                c_Date = ToDate(CInt(GetSubstr(Line, "(", ")")))
            End If
            If Line.StartsWith("State Change Time") Then
                c_Date = ToDate(CInt(GetSubstr(Line, "(", ")")))
            End If
            If Line.StartsWith("Creation Time") Then
                c_Date = ToDate(CInt(GetSubstr(Line, "(", ")")))
            End If
            If Line.StartsWith("Current Call State") Then
                c_CallState = GetSubstr(Line, "(", ")")
            End If
            If Line.StartsWith("Dialog State") Then
                c_CallState = GetSubstr(Line, "(", ")")
            End If
            If Line.StartsWith("Session State") Then
                c_SessionState = GetSubstr(Line, "= ")
            End If
            c_Raw.Append(CleanPrintable(Line) & "|")
        Next
        ' Flushes the last record of the file and leaves c_LastType as NoData, so the next file
        ' starts clean.
        UpdateResult(Type.NoData, dt)
        Log("Complete context update for File=" & c_FileName & " with " & dt.Rows.Count & " rows")
    End Sub

    Private Sub Init()
        c_CallID = ""
        c_Date = Nothing
        c_CallState = ""
        c_SessionState = ""
        c_Raw.Remove(0, c_Raw.Length)
    End Sub

    Private Sub UpdateResult(ByVal NextType As Type, ByVal dt As DataTable)
        Dim dr() As DataRow
        If c_LastType = Type.NoData Then
            GoTo FinishUP
        End If
        ' A date inside daylight saving time is moved forward by 3600 seconds before it is stored.
        If c_Date.IsDaylightSavingTime Then
            c_Date = DateAdd(DateInterval.Second, 3600, c_Date)
        End If
        ' Single quotes in the call ID are doubled so the Select filter string stays valid.
        dr = dt.Select("CallID = '" & c_CallID.Replace("'", "''") & "' and Type = '" & c_LastType.ToString & "'")
        If (dr.Length = 0) Then
            ' New call IDs get a row with the call state cut to 32 characters and the raw text cut
            ' to 2048 characters, each with a truncation marker.
            dt.Rows.Add(0, c_Date, c_LastType.ToString, c_CallID, TruncateStr(c_CallState, 32, ".."), c_SessionState, Now, TruncateStr(c_Raw.ToString, 2048, vbNewLine & "Data Truncated"))
        ElseIf dr.Length = 1 Then
            ' A call ID already present for this type gets no new row; its SessionState is
            ' overwritten with "Updated". More than one match is only logged.
            dr(0).Item("SessionState") = "Updated"
        ElseIf dr.Length > 1 Then
            Log("Duplicate CallID's in Context Table --> " & c_CallID)
        End If
FinishUP:
        Init()
        c_LastType = NextType
    End Sub

    Private Function GetContextFiles(ByVal GetAllFiles As Boolean) As String()
        Dim ar As String()
        ' Formatting to yyyy-MM-dd and converting back gives yesterday at midnight, so only files
        ' whose name time equals exactly that date are picked, unless GetAllFiles is set.
        Dim FileDay As Date = CDate(Format(Now.AddDays(-1), "yyyy-MM-dd"))
        Dim Files As List(Of String) = New List(Of String)
        Dim DataDirI As String = c_Options.OptDir("DataDIR") & DirSep & "SIP"
        If Not System.IO.Directory.Exists(DataDirI) Then
            Return Files.ToArray
        End If
        Try
            ar = System.IO.Directory.GetFiles(DataDirI, "sip*.log")
            For Each f As String In ar
                Dim d As DateTime
                Try
                    d = GetTimefromFN(f)
                Catch ex As Exception
                    Log("GetContextFiles", ex, "")
                    Continue For
                End Try
                If d = FileDay Or GetAllFiles Then
                    Log("Will Update file=" & f & " to Context Data Base")
                    Files.Add(f)
                End If
            Next
            Return Files.ToArray
        Catch ex As Exception
            Log("GetContextFiles could not find any data Looked in directory " & DataDirI)
        End Try
        ' Reached only when the directory listing throws.
        Return InitArray(New String() {})
    End Function

End Class
