' Merges repeated packets of one call ID into the call-ID row already stored for that day, instead
' of inserting another row. The file also holds two buffered lookup lists and a background file
' reader. Each batch needs a fixed call order. StartBatchFixCallIDs sets the table and next index
' and loads c_ht for the day. UpdateCallID is then called per call to choose between a new row and
' a queued merge. Finally PostBatchFixCallIDDups fetches the queued rows, merges signature, files,
' messages, disposition and duration, and writes them back. c_Dups and c_DuplicateIndexes form the
' queue shared by the last two steps, keyed by row index.
Option Compare Text
Option Explicit On

Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.IO
Public Class clsFixCallIDDups
    Private c_CurrentDay As DateTime
    Private c_CallIDDataBaseName As String
    Private c_StartDay As Date
    ''' <summary>
    ''' Next index to give a new call ID. It is read from the table's auto-increment value at each
    ''' batch start and advanced once per new call ID.
    ''' </summary>
    Private c_NextIdx As Integer = 0
    Private c_Type As dbTable
    Private c_Dups As List(Of DupData) = New List(Of DupData) 'Save Hashed CallID and Start Stop times
    Private c_DuplicateIndexes As List(Of Integer) = New List(Of Integer) 'Save Duplicate Indexes to be updated in Post
    ''' <summary>
    ''' Maps each call ID string to the index and start second of its latest row on the current day.
    ''' The map lasts across batches and is rebuilt only when the day changes.
    ''' </summary>
    Private c_ht As Hashtable = New Hashtable
    Private c_ht_options As Hashtable = New Hashtable
    Private c_Batch As clsBatch

    Sub New(ByVal CallIDDataBase As String)
        c_CallIDDataBaseName = CallIDDataBase
    End Sub
    Public Class CidData
        Friend Idx As Integer
        Friend Start As Integer
        Friend CallIDIdx As Integer
        Friend CallTimeIdx As Integer
        Friend PerfDataIdx As Integer
        Friend EndPointIdx As Integer
    End Class
    ''' <summary>
    ''' One queued merge per stored row. HashedCallId lets the post step check that the fetched row
    ''' still carries the same call ID. StartNumSec and LastNumSec are second values as NumSeconds
    ''' produces them.
    ''' </summary>
    Public Class DupData
        Friend Idx As Integer
        Friend StartNumSec As Integer
        Friend LastNumSec As Integer
        Friend HashedCallId As Integer
        Friend Signature As String
        Friend Messages As String
        Friend FileIDs As String
        Friend cid As String
    End Class
    Private Structure CidIndexes
        Dim idx As Integer
        Dim CallIDIdx As Integer
        Dim CallTimesIdx As Integer
        Dim PerfDataIdx As Integer
        Dim EndPointIdx As Integer
    End Structure

    ''' <summary>
    ''' Column order of the call-ID table. PostBatchFixCallIDDups reads and writes rows by these
    ''' positions: 1 CallID, 2 Start, 3 Duration, 4 FileIDs, 5 disposition, 6 Signature, 7 Messages.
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

        FromName
        ToName
        ContactName
        PAssertedName
    End Enum

    ''' <summary>
    ''' Registers the index table layout for the given kind: an auto-increment Idx, a CallID of up
    ''' to 128 characters, and Start and Updated dates, with aging on Updated. Any other kind
    ''' reaches the end of the function and returns False.
    ''' </summary>
    Public Shared Function InitCallIDIdx(ByVal Type As dbTable) As Boolean
        If Type = dbTable.AuxCallIDIdx Then
            Return DataTables.Add(TN(dbTable.AuxCallIDIdx), "Idx,A|CallID,S,128|Start,D|Updated,D", "Idx|Start|Updated|CallID", "Updated", Agging.Normal, True)
        End If

        If Type = dbTable.CallIDIdx Then
            Return DataTables.Add(TN(dbTable.CallIDIdx), "Idx,A|CallID,S,128|Start,D|Updated,D", "Idx|Start|Updated|CallID", "Updated", Agging.Normal, True)
        End If
    End Function
    ''' <summary>
    ''' Must run before UpdateCallID for each batch. It picks the table from the device kind, resets
    ''' c_NextIdx, and reloads c_ht only when StartDate falls on a different day than before.
    ''' </summary>
    Friend Sub StartBatchFixCallIDs(ByVal db As DataBase, ByVal StartDate As Date, ByVal Device As DevType)
        Dim sql As String = ""
        Dim strCid As String
        Dim td As DateTime
        Dim CurData As CidData
        Dim pt As clsProgramTimer
        Dim dt As DataTable
        Dim orp As String
        Dim dr As DataRow

        td = GetDay(StartDate)

        Try
            If Device = DevType.H8K Then
                c_Type = dbTable.CallID
            Else
                c_Type = dbTable.AuxCallID
            End If
            c_NextIdx = db.GetAutoIncrement(TN(c_Type))
            ' Because reloading happens only on a day change, the hashtable and the removals made
            ' by PostBatchFixCallIDDups carry over between batches of the same day.
            If c_StartDay <> td Then
                c_ht.Clear()
                GC.Collect()
                pt = New clsProgramTimer("Init Fix Dups" & c_CallIDDataBaseName)
                sql = FormSQL("Select %cIndex, %cStart, %cCallID from %t% where %rStart ", c_CallIDDataBaseName, StartDate)
                ' For the auxiliary table, the query is narrowed by the condition GetFilesDBName
                ' returns for this device.
                If c_Type = dbTable.AuxCallID Then
                    orp = ""
                    GetFilesDBName(Device, orp)
                    sql += " and " + orp
                End If
                dt = db.DBtoDT(sql, TN(c_Type))
                For Each dr In dt.Rows
                    strCid = dr(2).ToString
                    Dim g As Integer = NumSeconds(dr(1))
                    CurData = c_ht(strCid)
                    If CurData Is Nothing Then
                        CurData = New CidData
                        CurData.Idx = dr(0)
                        CurData.Start = g
                        c_ht(strCid) = CurData
                    Else
                        ' When a call ID has several rows, the row with the latest start wins, so
                        ' later packets merge into the newest row. Rows starting at seconds 100
                        ' and 400 leave Start 400 and that row's index.
                        If CurData.Start < g Then
                            CurData.Start = g
                            CurData.Idx = dr(0)
                            c_ht(strCid) = CurData
                        End If
                    End If
                Next
                pt.Finished()
            End If
            ' Recorded only after a successful load, so an exception leaves the old day and the
            ' load is tried again on the next call.
            c_StartDay = td
        Catch ex As Exception
            Log("InitCallIDs", ex, "DB=" & c_CallIDDataBaseName & " sql=" & sql)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when the call ID is new for the day and the caller should insert a row; the
    ''' entry then takes c_NextIdx as its expected index. Returns False when the packet is dropped
    ''' or queued for merging into an existing row.
    ''' </summary>
    Public Function UpdateCallID(ByVal CallID As String, ByRef Idx As Integer, _
    ByVal Signature As String, ByVal Messages As String, ByVal FileIDs As String, ByVal Start As Integer, _
    ByVal LastNumSec As Integer, ByVal DeviceName As String) As Boolean
        Dim CurData As CidData
        Dim dup As DupData
        Dim ix As Integer
        CurData = c_ht(CallID)
        If CurData Is Nothing Then
            'New data add CallID to cid hashtable
            CurData = New CidData
            With CurData
                .Idx = c_NextIdx
                .Start = Start
            End With
            c_NextIdx += 1
            c_ht(CallID) = CurData
            Return True
        Else
            ' String.Contains is ordinal, so only the exact case "Options" drops the packet. Only
            ' call IDs already seen reach this check, so a first options message still gets a row.
            If Messages.Contains("Options") Then
                'If it is options ping Drop packet
                Return False
            Else
                ix = GetIX(CurData.Idx)
                If ix >= 0 Then
                    ' A CallID already queued in this batch is merged into its queued entry.
                    dup = c_Dups(ix)
                    dup.Signature += Signature
                    dup.Messages += "," + Messages
                    ' RemoveLast is applied to the queued file list before the comma and the new
                    ' IDs are added.
                    dup.FileIDs = RemoveLast(dup.FileIDs) + "," + FileIDs
                    ' The end second only moves forward, so an earlier-timed packet cannot shorten
                    ' the call.
                    dup.LastNumSec = Math.Max(dup.LastNumSec, LastNumSec)
                    Return False
                End If
                dup = New DupData
                With dup
                    .HashedCallId = CallID.GetHashCode()
                    .LastNumSec = LastNumSec
                    .StartNumSec = Start
                    .Signature = Signature
                    .Messages = Messages
                    .FileIDs = FileIDs
                    .Idx = CurData.Idx
                    .cid = CallID
                End With
                ' Both queues grow together. The index list drives the batched select in
                ' PostBatchFixCallIDDups and holds each index once.
                c_DuplicateIndexes.Add(CurData.Idx)
                c_Dups.Add(dup)
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Linear search of the queue by row index, so queuing n merges costs on the order of n squared
    ''' comparisons.
    ''' </summary>
    Public Function GetIX(ByVal id As Integer) As Integer
        Dim i As Integer
        For i = 0 To c_Dups.Count - 1
            If id = c_Dups(i).Idx Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Applies all queued merges to the stored rows. Returns the number of rows merged, 0 when
    ''' nothing was queued, or -1 after an exception.
    ''' </summary>
    Friend Function PostBatchFixCallIDDups(ByVal Batch As clsBatch, ByVal StartDate As Date, ByVal DB As DataBase, _
                                           ByVal SIPCalls As clsSIPCalls) As Integer
        Dim pt As clsProgramTimer
        Dim sql As String = ""
        Dim Cnt As Integer = 0
        Dim Total As Integer
        Dim res As Integer
        Dim LoopCnt As Integer
        Dim lastindex As Integer = 0
        Dim Num As Integer
        Dim msql As String
        Dim dt As DataTable
        Dim st As DateTime

        Dim t2 As DateTime
        Dim dbtime As Double
        Dim orgidx As Integer
        Dim done As List(Of Integer) = New List(Of Integer)

        Dim cid As String
        Dim ix As Integer
        Dim dr As DataRow
        Dim cid0 As CidIndexes
        Dim include As String
        Dim start As Integer
        Dim disp As String
        Dim i As Integer

        Dim dup As DupData
        'CallID Fields
        Dim Cols() As String
        Dim idx As Integer = 0
        C_Batch = Batch
        pt = New clsProgramTimer("Fix Dups - " & c_CallIDDataBaseName)
        Total = 0
        Try
            If c_DuplicateIndexes.Count = 0 Then
                Return 0
            End If
            Do
                st = Now
                GC.Collect()
                ' Each pass asks FormSQLINStr for the next group of queued indexes, with 2500 as
                ' the group size. An empty result ends the loop.
                msql = FormSQLINStr(c_DuplicateIndexes, Cnt, 2500, Total)
                If msql.Equals("") Then Exit Do
                sql = FormSQL("Select * from %t% where %cIndex %v", c_CallIDDataBaseName, msql)
                dt = DB.DBtoDT(sql, c_CallIDDataBaseName)
                For Each dr In dt.Rows
                    orgidx = CInt(dr(0))
                    ix = GetIX(orgidx)
                    If ix < 0 Then
                        Log("Error -- Found Bad Index PostBatchFixCallIDDups callid=" + dr(1).ToString)
                    Else
                        dup = c_Dups(ix)
                        cid = dr(1).ToString
                        ' Guards against an index that now belongs to another call ID. Such rows
                        ' are logged and left unchanged, but they are still written back with the
                        ' table.
                        If cid.GetHashCode() <> dup.HashedCallId Then
                            Log("Error -- PostBatchFixCallIDDups had CallID mis-match for callid=" + cid)
                        Else
                            Num = NumSeconds(CDate(dr(2)))
                            'Merge Signature
                            include = TruncateStr(dr(6).ToString + dup.Signature, 128, "..")
                            dr(6) = include

                            If SIPCalls IsNot Nothing Then
                                'Merge Disposition
                                disp = SIPCalls.GetDisposition(include)
                                If disp.Equals("Answered") Then
                                    c_ht.Remove(cid)
                                End If
                                dr(5) = disp
                            End If

                            'Update Files
                            dr(4) = TruncateStr(dr(4).ToString + "," + RemoveLast(dup.FileIDs), 128, "..")
                            'Merge Messages
                            dr(7) = TruncateStr(dr(7).ToString + "," + dup.Messages, 512, "..")
                            'Update Duration
                            If Num > dup.LastNumSec Then
                                ' A stored start later than the last seen second is logged, and
                                ' the arguments are swapped so Duration still gets the earlier
                                ' value first. A start of 500 with a last second of 460 gives
                                ' Duration(460, 500).
                                Log("Info -- Negative -- Previous " & ToDate(Num) & " callid=" & dr(1).ToString & " sig=" & dr(6).ToString & " files=" & dr(4).ToString)
                                Log("Info -- Negative -- Current " & ToDate(dup.StartNumSec) & " " & ToDate(dup.LastNumSec) & " sig=" & dup.Signature & " files=" & dup.FileIDs)
                                dr(3) = Duration(dup.LastNumSec, Num, c_Batch, "callid=" + cid)
                            Else
                                ' Normal case: from the stored start to the latest second seen, so
                                ' 100 and 160 give Duration(100, 160).
                                dr(3) = Duration(Num, dup.LastNumSec, c_Batch, "callid=" + cid)
                            End If

                            ' A merged signature longer than 100 characters also drops the ID from
                            ' c_ht, so later packets start a new row instead of growing this one.
                            If include.Length > 100 Then
                                Log("Debug -- More than 100 Messages for callid=" + cid + " signature=" + include)
                                c_ht.Remove(cid)
                            End If
                            dup = Nothing
                            Cnt += 1
                        End If
                    End If
                Next
                t2 = Now
                ' Each group is written in its own transaction, and its indexes then go into done.
                ' An exception in a later pass then removes only committed entries from the
                ' queues.
                DB.BeginTransaction()
                res = DB.DTtoDB(dt)
                DB.EndTransaction()
                For Each dr In dt.Rows
                    done.Add(CInt(dr(0)))
                Next
                dbtime = (Now - t2).TotalSeconds
                Log("PostBatchFixCallIDDups for " & Batch.bt_Name & " with " & CStr(Cnt) & " of " & CStr(c_Dups.Count) & " records" & _
                    " processing time=" & CStr((Now - st).TotalSeconds - dbtime) & " dbtime=" & CStr(dbtime) & _
                    " dt.count=" & CStr(dt.Rows.Count))
                ' Cnt counts across all passes. The loop ends when no row has merged yet, when the
                ' write reports 0, or when Total shows a group smaller than 2500.
                If Cnt = 0 Or res = 0 Or Total < 2500 Then Exit Do
            Loop
            ' The queues are cleared only on success. After an exception the entries of committed
            ' passes are dropped; the rest stay and are posted again on the next call.
            c_Dups.Clear()
            c_DuplicateIndexes.Clear()
            pt.Finished("Hashed " & CStr(c_ht.Count) & " CallID's for " & Batch.bt_Name)
            Return Cnt
        Catch ex As Exception
            Log("FixCallIDDups", ex, "")
            c_Dups.RemoveAll(Function(d) done.Contains(d.Idx))
            c_DuplicateIndexes.RemoveAll(Function(x) done.Contains(x))
            Return -1
        End Try
    End Function

End Class
''' <summary>
''' String set that collects new items in an unsorted list and merges them into a sorted list once
''' more than 300 are waiting. A lookup is therefore a short linear scan plus a binary search.
''' Duplicates are kept and counted.
''' </summary>
Public Class clsStrList
    Private c_Sorted As List(Of String) = New List(Of String)
    Private c_Slow As List(Of String) = New List(Of String)
    Public Sub New()
        Clear()
    End Sub

    Public Sub Add(ByVal s As String)
        c_Slow.Add(s)
        If c_Slow.Count > 300 Then
            Update()
        End If
    End Sub
    Public Function Contains(ByVal s As String) As Boolean
        Dim res As Integer
        If c_Slow.Contains(s) Then
            Return True
        End If
        ' BinarySearch is valid because c_Sorted is re-sorted with the same default comparer after
        ' every merge.
        res = c_Sorted.BinarySearch(s)
        If res >= 0 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Flushes the buffer first and returns the internal list itself, so changes the caller makes
    ''' affect this object.
    ''' </summary>
    Public Function GetList() As List(Of String)
        Update()
        Return c_Sorted
    End Function
    Public Sub Update()
        Dim i As String

        For Each i In c_Slow
            c_Sorted.Add(i)
        Next
        c_Slow.Clear()
        c_Sorted.Sort()
    End Sub

    Public Sub Clear()
        c_Sorted.Clear()
        c_Slow.Clear()
    End Sub

    Public Function Count() As Integer
        Return c_Slow.Count + c_Sorted.Count
    End Function
End Class
''' <summary>
''' Integer version of clsStrList with the same 300-item buffering rule.
''' </summary>
Public Class clsIntList
    Private c_Sorted As List(Of Integer) = New List(Of Integer)
    Private c_Slow As List(Of Integer) = New List(Of Integer)
    Public Sub New()
    End Sub

    Public Sub Add(ByVal i As Integer)
        c_Slow.Add(i)
        If c_Slow.Count > 300 Then
            Update()
        End If
    End Sub
    Public Function Contains(ByVal i As Integer) As Boolean
        Dim res As Integer
        If c_Slow.Contains(i) Then
            Return True
        End If
        res = c_Sorted.BinarySearch(i)
        If res >= 0 Then
            Return True
        End If
        Return False
    End Function
    Public Function GetList() As List(Of Integer)
        Update()
        Return c_Sorted
    End Function
    Public Sub Update()
        Dim i As Integer

        For Each i In c_Slow
            c_Sorted.Add(i)
        Next
        c_Slow.Clear()
        c_Sorted.Sort()
    End Sub

    Public Sub Clear()
        c_Sorted.Clear()
        c_Slow.Clear()
    End Sub

    Public Function Count() As Integer
        Return c_Slow.Count + c_Sorted.Count
    End Function

End Class
''' <summary>
''' Reads one file at a time on a background thread. StartRead starts a read, Working tells whether
''' a name is the current file, and GetResult waits for the bytes.
''' </summary>
Public Class clsGetFileBackGround
    Private c_Res As Byte()
    Private c_th As Thread
    Private c_FileName As String
    Private c_Length As Integer = 0
    Private c_cnt_waitstart As Integer = 0
    Private c_cnt_waitresult As Integer = 0


    Public Sub StartRead(ByVal FileName As String)
        ' Polls every millisecond until any previous read thread has ended, so a new read never
        ' starts while the old one can still set c_Res.
        Do
            If c_th Is Nothing Then
                Exit Do
            End If
            If c_th.IsAlive = False Then
                Exit Do
            End If
            Threading.Thread.Sleep(1)
            c_cnt_waitstart += 1
        Loop
        c_th = New Thread(AddressOf ReadFileDecompress)
        c_FileName = FileName
        c_th.Name = "GetFileBackGround"
        c_th.IsBackground = True
        c_th.Start()
    End Sub
    Public Function Working(ByVal FileName As String) As Boolean
        ' The name comparison ignores case under Option Compare Text.
        If FileName = c_FileName Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub Clear()
        ' Leaves a one-element array, dropping the reference to the last file's bytes.
        ReDim c_Res(0)
    End Sub
    ''' <summary>
    ''' Blocks until the read thread ends. Requires an earlier StartRead, because c_th is used
    ''' without a null check. When every attempt failed, Length is 0 and the returned array is empty.
    ''' </summary>
    Public Function GetResult(ByRef Length As Integer) As Byte()
        Do
            If c_th.IsAlive = False Then
                Length = c_Length
                Return c_Res
            End If
            Thread.Sleep(1)
            c_cnt_waitresult += 1
        Loop
    End Function
    Private Sub ReadFile()
        Try
            c_Length = 0
            c_Res = File.ReadAllBytes(c_FileName)
            c_Length = c_Res.Length
        Catch ex As Exception
            c_Res = New Byte() {}
            Log("clsGetFileBackGround.ReadFileThread Failed file=" & c_FileName & " len=" & CStr(c_Length))
        End Try
    End Sub
    ''' <summary>
    ''' Makes up to 10 attempts and stops at the first success. Names ending in ".gz", in any case,
    ''' are decompressed; other files are read as they are. c_Res starts empty, so a read that never
    ''' succeeds returns no bytes.
    ''' </summary>
    Private Sub ReadFileDecompress()
        c_Res = New Byte() {}
        For i = 1 To 10
            Try
                c_Length = 0
                If c_FileName.EndsWith(".gz", StringComparison.InvariantCultureIgnoreCase) Then
                    c_Res = DeCompressgz(c_FileName, c_Length)
                Else
                    c_Res = File.ReadAllBytes(c_FileName)
                    c_Length = c_Res.Length
                End If
                Exit For
            Catch ex As Exception
                ' Access errors wait and retry. From the sixth attempt on, an allocation failure
                ' creates the shutdown marker file in AppPath and retries without waiting. Other
                ' errors are logged, then followed by a wait and a collection.
                If ex.Message.Contains("Can not Access File") Then
                    Log("Info -- Delay 10 Seconds to see if we can Access file " & c_FileName & " latter i=" & CStr(i))
                    Delay(10)
                ElseIf ex.Message.Contains("Unable to Allocate Memory") And i > 5 Then
                    'Force a Shut Down and Restart.
                    File.Create(AppPath + "shutdown-" + AppName + ".txt").Close()
                Else
                    Log("Warning -- clsGetFileBackGround.ReadFileDecompress Thread Failed file=" & c_FileName & " len=" & CStr(c_Length) & _
                        " msg=" & ex.Message & " stack=" & ex.StackTrace & " ex=" & ex.ToString & " i=" & CStr(i))
                    Delay(10)
                    GC.Collect()
                End If
            End Try
        Next

    End Sub
End Class
