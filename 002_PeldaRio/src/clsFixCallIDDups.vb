' Finds SIP calls whose CallID is already stored and folds each repeat into the stored row instead
' of keeping two. StartBatchFixCallIDs must run first for each batch: it reads the next
' auto-increment value and, when the day changes, loads every stored CallID with its row index
' into the hashtable. UpdateCallID is then called for each call. A new CallID gets the next index,
' and a repeat is queued as a DupData keyed by the stored row's index. PostBatchFixCallIDDups then
' loads those rows in chunks, appends the queued data, recomputes disposition and duration, and
' saves them.
Option Compare Text
Option Strict On

Imports System.Data
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports PeldaRio.modGeneral

<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1307:SpecifyStringComparison", MessageId:="System.String.Equals(System.String,System.String)")> _
Public Class clsFixCallIDDups

    Private c_CurrentDay As Date
    Private c_CallIDDataBaseName As String
    Private c_StartDay As Date
    ''' <summary>
    ''' Index given to the next new CallID; reset from the table's auto-increment in each
    ''' StartBatchFixCallIDs and raised by one for each new CallID.
    ''' </summary>
    Private c_NextIdx As Integer = 0
    Private c_Type As dbTable

    ''' <summary>
    ''' One DupData per stored row index. c_DuplicateIndexes holds the same indexes in the same
    ''' order and is used to build the SQL IN list.
    ''' </summary>
    Private c_Dups As New List(Of DupData)
    Private c_DuplicateIndexes As New List(Of Integer)

    ''' <summary>
    ''' Maps a CallID string to its CidData. It survives between batches of the same day, so a
    ''' repeat in a later batch is still found.
    ''' </summary>
    Private c_ht As New Hashtable

    Private c_Batch As clsBatchforLogs

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1307:SpecifyStringComparison", MessageId:="System.String.Equals(System.String)")> _
    Public Sub New(ByVal CallIDDataBase As String)
        c_CallIDDataBaseName = CallIDDataBase
    End Sub


    Friend Sub StartBatchFixCallIDs(ByVal db As DataBase, ByVal FirstFile As clsFile_UC, ByVal Device As DevType)
        Dim sql As String = ""
        ' Without a first file nothing is loaded and the previous state is kept.
        If FirstFile Is Nothing Then Return
        Dim FileDay As Date = GetDay(FirstFile.StartDate)
        Try
            c_Type = dbTable.AuxCallID
            c_NextIdx = db.GetAutoIncrement(TN(c_Type))
            Dim dt As DataTable
            ' The hashtable is rebuilt only when the file's day differs from the last loaded one;
            ' later batches of the same day rely on the entries UpdateCallID added.
            If c_StartDay <> FileDay Then
                c_ht.Clear()

                GC.Collect()
                Dim pt As New clsProgramTimer("Init Fix Dups" & c_CallIDDataBaseName)
                sql = FormSQL("Select %cIndex, %cStart, %cCallID from %t% where %rStart ", c_CallIDDataBaseName, FirstFile.StartDate)
                If c_Type = dbTable.AuxCallID Then
                    Dim files As String = ""
                    modData.GetFilesDBName(Device, files)
                    sql &= " and " & files
                End If
                dt = db.DBtoDT(sql, TN(c_Type))
                Dim CallID As String
                Dim StartNumSec As Integer
                Dim r As DataRow
                Dim cid As CidData
                ' When a CallID appears in several rows, the one with the latest start wins: rows
                ' starting at 100 s (index 5) and 200 s (index 9) leave Idx 9, Start 200.
                For Each r In dt.Rows
                    CallID = r(2).ToString
                    StartNumSec = modAnalyzeCAP.NumSeconds(CDate(r(1)))
                    cid = CType(c_ht.Item(CallID), CidData)
                    If cid Is Nothing Then
                        cid = New CidData
                        cid.Idx = CInt(r(0))
                        cid.Start = StartNumSec
                        c_ht.Item(CallID) = cid
                    Else
                        If cid.Start < StartNumSec Then
                            cid.Start = StartNumSec
                            cid.Idx = CInt(r(0))
                            c_ht.Item(CallID) = cid
                        End If
                    End If
                Next
                pt.Finished()
            End If
            ' Reached only when no exception occurs, so a failed load is retried on the next call.
            c_StartDay = FileDay
        Catch ex As Exception
            Log("InitCallIDs", ex, "DB=" & c_CallIDDataBaseName & " sql=" & sql)
        End Try
    End Sub

    ''' <summary>
    ''' True means first time seen this CallID
    ''' </summary>
    Public Function UpdateCallID(ByVal CallID As String, _
                                 ByRef Idx As Integer, _
                                 ByVal Signature As String, _
                                 ByVal Messages As String, _
                                 ByVal FileIDs As String, _
                                 ByVal Start As Integer, _
                                 ByVal LastNumSec As Integer, _
                                 ByVal DeviceName As String) As Boolean
        ' A repeat whose messages contain "Options" is neither queued nor merged; String.Contains
        ' is case-sensitive here despite Option Compare Text.
        Dim cid As CidData
        Dim Dup As DupData
        cid = CType(c_ht.Item(CallID), CidData)
        If cid Is Nothing Then
            cid = New CidData
            With cid
                .Idx = c_NextIdx
                .Start = Start
                c_NextIdx += 1
            End With
            c_ht.Item(CallID) = cid
            Return True
        Else
            If Messages.Contains("Options") Then
                Return False
            End If

            Dup = New DupData
            ' this is messy as the complex file will be the same day as the trigger, it will start immediatly
            ' the simple files will be midnight. It can create false "future" dups

            With Dup
                ' Only the hash is kept; PostBatchFixCallIDDups compares it with the CallID column
                ' of the loaded row.
                .HashedCallId = CallID.GetHashCode
                .LastNumSec = LastNumSec
                .StartNumSec = Start
                .Signature = Signature
                .Messages = Messages
                .FileIDs = FileIDs
                .Idx = cid.Idx
            End With
            ' A CallID repeated again in one batch is folded into the DupData already waiting
            ' for its Idx, so each Idx is listed once and GetIX finds the merged data.
            Dim prev As Integer = GetIX(cid.Idx)
            If prev >= 0 Then
                With c_Dups(prev)
                    .Signature &= Signature
                    .Messages &= "," & Messages
                    .FileIDs &= FileIDs
                    If LastNumSec > .LastNumSec Then .LastNumSec = LastNumSec
                End With
                Return False
            End If
            c_DuplicateIndexes.Add(cid.Idx)
            c_Dups.Add(Dup)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Linear scan that returns the position of the first DupData with this row index, or -1.
    ''' </summary>
    Public Function GetIX(ByVal id As Integer) As Integer
        For i As Integer = 0 To c_Dups.Count - 1
            If id = c_Dups(i).Idx Then
                Return i
            End If
        Next
        Return -1
    End Function

    Friend Function PostBatchFixCallIDDups(ByVal Batch As clsBatchforLogs, _
                                           ByVal StartDate As Date, _
                                           ByVal DB As DataBase, _
                                           ByVal SIPCalls As clsSIPCalls) As Integer
        Dim sql As String = ""
        Dim NumTot As Integer = 0
        Dim NumRows As Integer
        c_Batch = Batch
        Dim pt As New clsProgramTimer("Fix Dups - " & c_CallIDDataBaseName)
        Dim startPos As Integer = 0
        Dim InStr As String
        Dim t As Double
        Dim done As New List(Of Integer)
        Try
            ' Nothing was queued, so no query is made and 0 is returned.
            If c_DuplicateIndexes.Count = 0 Then Return 0

            Do
                Dim DBStart As Date = Now
                GC.Collect()
                ' FormSQLINStr builds the IN list for the next chunk from c_DuplicateIndexes,
                ' given 2500 and startPos; an empty result ends the loop.
                InStr = FormSQLINStr(c_DuplicateIndexes, NumTot, 2500, startPos)
                If InStr.Equals("") Then Exit Do
                sql = FormSQL("Select * from %t% where %cIndex %v", c_CallIDDataBaseName, InStr)
                Dim dt As DataTable = DB.DBtoDT(sql, c_CallIDDataBaseName)
                Dim r As DataRow
                Dim Idx As Integer
                Dim XIdx As Integer
                Dim Dup As DupData
                Dim Signature As String
                Dim ilast As Integer
                Dim Messages As String
                Dim sdisposition As String
                For Each r In dt.Rows
                    Idx = CInt(r(0))
                    XIdx = GetIX(Idx)
                    ' A returned row with no queued DupData is logged and skipped.
                    If XIdx < 0 Then
                        Log("Error -- Found Bad Index PostBatchFixCallIDDups callid=" & r(4).ToString)
                        Continue For
                    End If
                    Dup = c_Dups(XIdx)
                    Signature = r(1).ToString
                    ' this is a check to make sure that the original Index is in the SQL return data;
                    If Signature.GetHashCode <> Dup.HashedCallId Then
                        Log("Error -- PostBatchFixCallIDDups had CallID mis-match for callid=" & Signature)
                        ' A mismatch skips the remaining rows of this chunk, but the table is
                        ' still saved below with the rows already changed.
                        Exit For
                    End If

                    ' Column 2 holds the stored start, turned into seconds by NumSeconds.
                    ilast = NumSeconds(CDate(r(2)))
                    ' Column 6 holds the signature; the queued signature is appended and the
                    ' result capped at 128 characters ending in "..".
                    Messages = TruncateStr(r(6).ToString + Dup.Signature, 128, "..")
                    r(6) = Messages
                    If SIPCalls IsNot Nothing Then
                        sdisposition = SIPCalls.GetDisposition(Messages)
                        If sdisposition.Equals("Answered") Then
                            ' An answered call is dropped from the hashtable, so UpdateCallID
                            ' reports the next use of that CallID as new.
                            c_ht.Remove(Signature)
                        End If
                        r(5) = sdisposition
                    End If
                    ' File IDs are joined with a comma and capped at 128 characters; messages are
                    ' capped at 512.
                    r(4) = TruncateStr(r(4).ToString + "," + RemoveLast(Dup.FileIDs), 128, "..")
                    r(7) = TruncateStr(r(7).ToString + "," + Dup.Messages, 512, "..")
                    ' Duration runs from the stored start to the repeat's latest time, and if the
                    ' stored start is later the arguments are swapped and both sides are logged. A
                    ' start of 3600 and a last of 3700 call Duration(3600, 3700, ...); a start of
                    ' 3800 and a last of 3700 call Duration(3700, 3800, ...).
                    If ilast > Dup.LastNumSec Then
                        Log("Info -- Negative -- Previous " & CStr(ToDate(ilast)) & " callid=" & r(1).ToString & _
                            " sig=" & r(6).ToString & " files=" & r(4).ToString)
                        Log("Info -- Negative -- Current " & CStr(ToDate(Dup.StartNumSec)) & " " & CStr(ToDate(Dup.LastNumSec)) & _
                            " sig=" & Dup.Signature & " files=" & Dup.FileIDs)

                        r(3) = Duration(Dup.LastNumSec, ilast, c_Batch, "callid=" & Signature)

                    Else

                        r(3) = Duration(ilast, Dup.LastNumSec, c_Batch, "callid=" & Signature)
                    End If

                    ' A merged signature longer than 100 characters also removes the CallID from
                    ' the hashtable, so the next occurrence is reported as new.
                    If Messages.Length > 100 Then
                        Log("Debug -- More than 100 Messages for callid=" & Signature & " signature=" & Messages)
                        c_ht.Remove(Signature)
                    End If

                    Dup = Nothing
                    NumTot += 1
                Next
                Dim SaveStart As Date = Now
                ' Each chunk is saved in its own transaction.
                DB.BeginTransaction()
                NumRows = DB.DTtoDB(dt)
                DB.EndTransaction()
                For Each r In dt.Rows
                    done.Add(CInt(r(0)))
                Next
                t = (Now - SaveStart).TotalSeconds
                Log("PostBatchFixCallIDDups for " & Batch.bt_Name & " with " & CStr(NumTot) & " of " & CStr(c_Dups.Count) & _
                    " records processing time=" & CStr((Now - DBStart).TotalSeconds - t) & " dbtime=" & CStr(t) & _
                    " dt.count=" & CStr(dt.Rows.Count))
                ' The loop ends after a pass that changed or saved no rows, or while startPos is
                ' below 2500.
                If NumTot = 0 Or NumRows = 0 Or startPos < 2500 Then Exit Do
            Loop
            ' The lists are cleared only on success. On an exception -1 is returned, the entries
            ' of committed passes are dropped and the rest are kept.
            c_Dups.Clear()
            c_DuplicateIndexes.Clear()
            pt.Finished("Hashed " & CStr(c_ht.Count) & " CallID's for " & Batch.bt_Name)
            Return NumTot
        Catch ex As Exception
            Log("FixCallIDDups", ex, "")
            c_Dups.RemoveAll(Function(d) done.Contains(d.Idx))
            c_DuplicateIndexes.RemoveAll(Function(x) done.Contains(x))
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Column positions of the CallID table as used above: 0 index, 1 CallID, 2 start, 3 duration,
    ''' 4 file IDs, 5 disposition, 6 signature, 7 messages.
    ''' </summary>
    Public Enum Col_CallID
        Index
        CallID
        Start
        Duration
        FileIDs
        Dispostion
        Signature
        Messages
        DNA
        DNB
        IPA
        IPB
    End Enum


    ''' <summary>
    ''' Idx is the table row of a CallID, and Start is its latest start in seconds.
    ''' </summary>
    Public Class CidData
        Friend Idx As Integer
        Friend Start As Integer

        Friend CallIDIdx As Integer
        Friend CallTimeIdx As Integer
        Friend PerfDataIdx As Integer
        Friend EndPointIdx As Integer
    End Class

    ''' <summary>
    ''' A repeat waiting to be merged: Idx is the stored row, StartNumSec and LastNumSec are the
    ''' repeat's times in seconds, and the strings are appended to that row's columns.
    ''' </summary>
    Public Class DupData
        Friend Idx As Integer
        Friend StartNumSec As Integer
        Friend LastNumSec As Integer

        Friend HashedCallId As Integer
        Friend Signature As String
        Friend Messages As String
        Friend FileIDs As String
    End Class

    Private Structure CID
        Public idx As Integer
        Public CallIDIdx As Integer
        Public CallTimesIdx As Integer
        Public PerfDataIdx As Integer
        Public EndPointIdx As Integer

    End Structure

End Class
