' Tracks SIP call milestones (invite, first reply, trying, ringing, answer, release) per call ID
' in memory, then merges them into the CallTimes database table. Add is fed one message at a time
' and fills each milestone only once. When a call is answered, Add also forwards its answer and
' release seconds to the batch's interval tracker. Save loads any rows already stored for the
' tracked call IDs, overwrites the fields this batch has seen and appends rows for unseen calls.
' It then writes the table and empties it. Clear drops the tracked calls.
Option Compare Text

Imports MySql.Data.MySqlClient

Public Class clsCallTiming
    ''' <summary>
    ''' Holds one call's timestamps in the same units as the Start argument of Add; -1 marks a
    ''' milestone not yet seen, and FirstResponse stays 0 until computed.
    ''' </summary>
    Public Class CallTimes
        Friend CallID As String
        Friend Invite As Int64 = -1
        Friend Trying As Int64 = -1
        Friend Ring As Int64 = -1
        Friend Answer As Int64 = -1
        Friend Release As Int64 = -1
        Friend FirstResponse As Double = 0
        Friend Idx As Integer
    End Class
    ''' <summary>
    ''' Member positions are used as column indexes, so they must match the column order registered
    ''' in InitTables.
    ''' </summary>
    Public Enum tbl
        Index
        StartTime
        FristRespTime
        InviteDelta
        RingStart
        Answer
        EndTime
        CallID
    End Enum
    Private C_HT As Dictionary(Of String, CallTimes)
    Private c_Batch As clsBatch

    Public Sub New(ByVal Batch As clsBatch)
        C_HT = New Dictionary(Of String, CallTimes)
        c_Batch = Batch
    End Sub
    Public Shared Function InitTables(ByVal Type As dbTable) As Boolean
        If Type = dbTable.CallTimes Then
            ' Registers the CallTimes layout, whose columns line up with tbl; any other table type
            ' returns False.
            Return DataTables.Add("CallTimes", "Idx,A|StartTime,D|FirstRespTime,F|InviteDelta,F|RingStart,D|Answer,D|EndTime,D|CallID,S,128", _
                                  "Idx|StartTime|RingStart|Answer|EndTime|CallID", "StartTime", Agging.Normal, True)
        End If
        Return False
    End Function

    Public Sub Add(ByVal Start As Long, ByVal Message As String, ByVal CSeq As String, ByVal CallID As String, ByVal Contact As String)
        Try
            ' Only messages whose CSeq names an INVITE, BYE or CANCEL transaction count; other
            ' traffic is ignored.
            If Not (CSeq.Contains("INVITE") Or CSeq.Contains("BYE") Or CSeq.Contains("CANCEL")) Then Return
            Dim CP As CallTimes = Nothing
            Dim Upd As Boolean = False

            ' A new CallTimes object is stored only if this message sets some field (see Upd), so
            ' a non-matching first message leaves no entry.
            If Not C_HT.TryGetValue(CallID, CP) Then
                CP = New CallTimes
                CP.CallID = CallID
            End If
            With CP
                If Message.Equals("INVITE") Then
                    If .Invite = -1 Then
                        .Invite = Start
                        Upd = True
                    End If
                Else
                    ' The first non-INVITE message after the invite sets the response delay: with
                    ' Invite 1000 and a reply at 1500, the 500-unit gap is divided by SecondConv.
                    If .FirstResponse = 0 And .Invite > 0 Then
                        .FirstResponse = CDbl(Start - .Invite) / CDbl(SecondConv)
                        Upd = True
                    End If
                    If Message.Equals("100 Trying") AndAlso .Trying = -1 Then
                        .Trying = Start
                        Upd = True
                    End If
                    If Message.Equals("180 Ringing") AndAlso .Ring = -1 Then
                        .Ring = Start
                        Upd = True
                    End If
                    ' An answer counts only for a 200 OK whose Contact text contains "sdpver".
                    If Message.Equals("200 OK") AndAlso Contact.Contains("sdpver") AndAlso .Answer = -1 Then
                        .Answer = Start
                        Upd = True
                    End If
                    If Message.Equals("BYE") AndAlso .Release = -1 Then
                        .Release = Start
                        Upd = True
                    End If
                    If Message.Equals("CANCEL") AndAlso .Release = -1 Then
                        .Release = Start
                        Upd = True
                    End If

                    ' Runs on every later non-INVITE message of an answered call, so the interval
                    ' tracker is notified repeatedly as the release time arrives.
                    If (.Answer > 0) And (Not c_Batch.bt_Interval Is Nothing) Then
                        c_Batch.bt_Interval.AddCall(CallID, CInt(.Answer / SecondConv), CInt(.Release / SecondConv))
                    End If
                End If

                If Upd Then C_HT(CallID) = CP
            End With
        Catch e As Exception
            Log("clsCallTiming.add", e)
        End Try
    End Sub
    ''' <summary>
    ''' Expects dt to arrive empty with the CallTimes schema; it is filled with stored rows, merged,
    ''' written and cleared.
    ''' </summary>
    Public Sub Save(ByVal dt As DataTable)
        Dim DB As modDataBase.DataBase = c_Batch.bt_DB

        If Not DB.isDataBaseOpen Then Return
        Dim Add As Integer = 0
        Dim sSELValues As New List(Of String)
        Dim adds As DataTable
        Dim HTR As New Collections.Generic.Dictionary(Of String, DataRow)
        Dim HTS As New Collections.Generic.Dictionary(Of String, Integer)

        adds = dt.Copy
        If adds.Rows.Count <> 0 Then
            Log("Error -- Call Timing DT Count Bad " & dt.Rows.Count)
        End If
        Dim ML As List(Of String)
        Try
            For Each S As String In C_HT.Keys
                sSELValues.Add(S)
                ' Call IDs are sent to the database in IN-lists flushed once more than 4000
                ' accumulate, keeping each query bounded; the remainder is sent after the loop.
                If sSELValues.Count > 4000 Then
                    Dim str As String = modDataBase.FormSQLINStr(sSELValues)
                    For Each R As DataRow In c_Batch.bt_DB.SQLtoDT("CallTimes", "Select * from %tCallTimes where %cCallID %v order by  %cCallID, %cStartTime", str).Rows
                        dt.ImportRow(R)
                    Next
                    sSELValues.Clear()
                End If
            Next
            If sSELValues.Count > 0 Then
                Dim str As String = modDataBase.FormSQLINStr(sSELValues)
                For Each R As DataRow In c_Batch.bt_DB.SQLtoDT("CallTimes", "Select * from %tCallTimes where %cCallID %v order by  %cCallID, %cStartTime", str).Rows
                    dt.ImportRow(R)
                Next
            End If
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim R As DataRow = dt.Rows(i)
                Dim key As String = R(tbl.CallID).ToString
                ' Only the first stored row per call ID is used for merging; later rows with the
                ' same ID are logged and left unchanged.
                If HTS.ContainsKey(key) Then
                    Log("Warning -- Call Timing found duplicate callid=" & key & " for " & DumpBatch(c_Batch))
                Else
                    HTR.Add(key, R)
                    HTS.Add(key, i)
                End If
            Next

            Log("Save CallTiming Data items=" & C_HT.Count & " possible updates=" & sSELValues.Count & " found=" & dt.Rows.Count & DumpBatch(c_Batch))
            For Each sCallID As String In C_HT.Keys
                Dim TL As CallTimes = C_HT(sCallID)
                Dim R As DataRow = Nothing
                Dim K As Integer = 0
                HTR.TryGetValue(sCallID, R)

                If R IsNot Nothing Then
                    K = HTS(sCallID)
                    Dim RX As DataRow = dt.Rows(K)
                    ' For each column, a value seen in this batch replaces the stored one;
                    ' otherwise the stored value is written back.
                    If TL.Invite <> -1 Then
                        RX.Item(tbl.StartTime) = TD(TL.Invite)
                    Else
                        RX.Item(tbl.StartTime) = R.Item(tbl.StartTime)
                    End If

                    If TL.Answer <> -1 Then
                        RX.Item(tbl.Answer) = (TDMax(TL.Answer))
                    Else
                        RX.Item(tbl.Answer) = (R.Item(tbl.Answer))
                    End If

                    If TL.Release <> -1 Then
                        RX.Item(tbl.EndTime) = TD(TL.Release)
                    Else
                        RX.Item(tbl.EndTime) = R.Item(tbl.EndTime)
                    End If

                    If TL.Ring <> -1 Then
                        RX.Item(tbl.RingStart) = TD(TL.Ring)
                    Else
                        RX.Item(tbl.RingStart) = R.Item(tbl.RingStart)
                    End If

                    RX.Item(tbl.Index) = (R.Item(tbl.Index))
                    ' On existing rows the first-response time is recomputed from Trying minus
                    ' Invite, and only when both are known.
                    If TL.Trying <> -1 AndAlso TL.Invite <> -1 Then
                        Dim f As Double = CDbl(TL.Trying - TL.Invite) / CDbl(SecondConv)
                        RX.Item(tbl.FristRespTime) = f
                    End If

                Else
                    Dim f As Double = 0
                    ' Row values follow tbl order: index 0, start, first response, an InviteDelta
                    ' of 0, ring, answer, end and call ID; unset times become sentinel dates
                    ' through TD and TDMax.
                    dt.Rows.Add(0, TD(TL.Invite), TL.FirstResponse, f, TD(TL.Ring), TDMax(TL.Answer), TD(TL.Release), TL.CallID)
                    Add = Add + 1
                End If
            Next
            ML = DTRowState(dt)
            ' The zero-row select supplies only the table shape, and the adapter pushes the added
            ' and modified rows of dt to the database.
            c_Batch.bt_DB.DTtoDB_DataAdapter("select * from calltimes limit 0", dt, True)
            dt.Rows.Clear()
        Catch e As Exception
            Log("clsCallTiming.Save", e)
        End Try
    End Sub
    ''' <summary>
    ''' Converts a seconds value to date text, returning a fixed placeholder date when the value is
    ''' the -1 "unset" marker.
    ''' </summary>
    Private Function TD(ByVal Second As Long) As String
        If Second <> -1 Then Return ToDate(Second).ToString
        Return New DateTime(624511296000000000L).ToString
    End Function
    ''' <summary>
    ''' Same as TD but with a different placeholder date, used only for the Answer column.
    ''' </summary>
    Private Function TDMax(ByVal Second As Long) As String
        If Second <> -1 Then Return ToDate(Second).ToString
        Return New DateTime(662380416000000000L).ToString
    End Function

    Public Sub Clear()
        C_HT.Clear()
    End Sub
    ''' <summary>
    ''' Formats a row's timing columns as one line for logging.
    ''' </summary>
    Private Function DumpRow(ByVal R As DataRow) As String
        Return "Idx=" & R.Item(0).ToString & " fr=" & R.Item(tbl.FristRespTime).ToString & " st=" & R.Item(tbl.StartTime).ToString & " rs=" & R.Item(tbl.RingStart).ToString & " an=" & R.Item(tbl.Answer).ToString & " et=" & R.Item(tbl.EndTime).ToString
    End Function
End Class
