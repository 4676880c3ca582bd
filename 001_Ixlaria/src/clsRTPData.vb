' Collects per-call RTP quality figures given as key=value text and writes them into the PerfData
' table when the batch asks for it. The constructor registers RTPtoDt with the batch. Add parses a
' record, forwards it to the interval tracker and stores it in RTPs. RTPtoDt writes every stored
' record, then UpdatePerfTable appends rows from a traps.csv for call IDs not yet in the table and
' deletes that file.
Option Compare Text

Imports System.Net
Imports System.IO

Imports System.Runtime.InteropServices


Public Class clsRTPData
    Implements modData.StandardTasks

    Dim RTPs As New System.Collections.Generic.List(Of RTP)
    ''' <summary>
    ''' Add skips a call whenever isPresent reports its CallID.
    ''' </summary>
    Private c_CallIDs As New clsSmallList(10)
    Dim c_Interval As clsInterval
    Dim c_batch As clsBatch

    ''' <summary>
    ''' Each integer field and EN and DE hold the value of the key with the same name in the text
    ''' that Add parses.
    ''' </summary>
    Public Structure RTP
        Public NumSec As Integer
        Public Usec As Integer
        Public PR As Integer
        Public PS As Integer
        Public PL As Integer
        Public JI As Integer
        Public LA As Integer
        Public DU As Integer
        Public EN As String
        Public DE As String
        Public DNA As String
        Public DNB As String
        Public CallID As String
        Public FileId As String
        Public IP As Net.IPEndPoint
        Public Version As String
    End Structure

    Public Sub New(ByVal Batch As clsBatch)
        ' Registers RTPtoDt as the routine that fills the PerfData table for this batch.
        Batch.AddBatchData(dbTable.PerfData, AddressOf RTPtoDt, "", True, True, True, True, "Index,CallIdx,IPNumber|Date|Asc")
        c_Interval = Batch.bt_Interval
        c_batch = Batch
    End Sub

    ''' <summary>
    ''' Only PerfData is handled; any other type returns False.
    ''' </summary>
    Public Shared Function InitTables(ByVal Type As dbTable) As Boolean

        ' RTPtoDt adds values in this column order, so a column change needs a matching change
        ' there.
        If Type = dbTable.PerfData Then Return DataTables.Add("PerfData", "Index,A|CallID,S,128|Date,D|File,I|Sent,L|Recv,L|Loss,L|Jitter,L|Latency,L|Duration,L|EncodingA,S,16|EncodingB,S,16|DNA,S,32|DNB,S,32|Version,S,64|CallIdx,I|IPNumber,I", "Index|CallID|DNA|DNB|Date", "Date", Agging.Normal, True)

    End Function

    Public Overloads Sub Clear() Implements modData.StandardTasks.Clear

        RTPs.Clear()

    End Sub

    Public Sub Close() Implements modData.StandardTasks.Close

    End Sub

    Public Sub ReadFilesComplete() Implements modData.StandardTasks.ReadFilesComplete
    End Sub

    Public Overloads Function Name() As String Implements modData.StandardTasks.Name

        Return "RTPData"

    End Function

    Public Overloads Sub Add(ByVal NumSec As Integer, ByVal USec As Integer, ByVal RTPData As String, ByVal CallID As String, ByVal dnA As String, ByVal dnB As String, ByVal FileID As String, ByVal IP As IPEndPoint, ByVal UserAgent As String)

        Dim RTPStats As String()
        Dim S As String
        Dim RtpRec As New RTP

        Dim Sep As String = ","
        ' A semicolon anywhere selects it as the separator, so "PS=100;PR=98" splits on ";".
        If RTPData.Contains(";") Then Sep = ";"
        RTPStats = Split(RTPData, Sep, , CompareMethod.Text)

        If c_CallIDs.isPresent(CallID) Then Exit Sub

        With RtpRec

            .NumSec = NumSec
            .Usec = USec
            .CallID = CallID
            .DNA = dnA
            .DNB = dnB
            .IP = IP
            .FileId = FileID
            .Version = UserAgent

            Dim Name As String
            Dim QuotedParam As Boolean
            For Each S In RTPStats
                ' The name includes the "=", for example "PS=".
                Name = Mid(S, 1, 3)
                QuotedParam = Name.StartsWith("EN=") Or Name.StartsWith("DE=")
                If QuotedParam Then
                    ' EN and DE values are cut to 16 characters with "..".
                    S = TruncateStr(S, 16, "..")
                End If
                ' Other items may be at most 12 characters, leaving 9 digits; for example
                ' "PS=1234567890" is rejected.
                If S.Length > 16 Or (QuotedParam = False And S.Length > 12) Then
                    LOG("Warning RTP -- Invalid Data for RTP stream date=" & ToDate(NumSec) & ":" & USec & " parm=" & S & " UserAgent=" & UserAgent & " callid=" & CallID & " Name=" & c_batch.bt_Name)
                Else
                    Try
                        ' A minus right after the key is logged and the item ignored.
                        If Mid(S, 4, 1) = "-" Then
                            LOG("Info -- Bad RTP Data=" & Join(RTPStats, Sep) & " CallID=" & CallID)
                        Else
                            ' Unknown keys are ignored, and a failed CInt is caught per item so
                            ' the remaining keys are still read.
                            Select Case Name
                                Case "PS="
                                    .PS = CInt(Mid(S, 4))
                                Case "PR="
                                    .PR = CInt(Mid(S, 4))
                                Case "PL="
                                    .PL = CInt(Mid(S, 4))
                                Case "JI="
                                    .JI = CInt(Mid(S, 4))
                                Case "DU="
                                    .DU = CInt(Mid(S, 4))
                                Case "LA="
                                    .LA = CInt(Mid(S, 4))
                                Case "PR="
                                    .PR = CInt(Mid(S, 4))
                                Case "EN="
                                    .EN = Mid(S, 4)
                                Case "DE="
                                    .DE = Mid(S, 4)
                            End Select
                        End If
                    Catch
                        LOG("Warning RTP -- Unable to convert RTPData to integer for s=" & S & " RTPData=" & RTPData & " UserAgent=" & UserAgent & " callid=" & CallID)
                    End Try
                End If
            Next

            'Sometimes PR is < PL we want negative loss handled if Card not fixed yet
            If .PL > 1000000000 Or .PL > (.PR * 10) Then
                ' Example: PR=50 with PL=600 exceeds 500, so PL becomes 0; with PR=0 any positive
                ' loss is zeroed.
                LOG("Warning RTP -- Packet Loss very high will make loss zero, pr=" & .PR & " pl=" & .PL & " CallID=" & CallID & " RTPData=" & RTPData & " UserAgent=" & UserAgent)
                .PL = 0
            End If

            ' The interval tracker is optional and fed only when the batch has one.
            If c_Interval IsNot Nothing Then
                c_Interval.AddQoSData(.NumSec, .PS, .PR, .PL, .JI, .LA, .DU, CallID)
            End If

            RTPs.Add(RtpRec)

        End With

    End Sub

    ''' <summary>
    ''' Runs only for RTT batches and writes every stored record; RTPs is emptied only by Clear.
    ''' </summary>
    Public Sub RTPtoDt(ByVal dt As DataTable)

        If c_batch.bt_FileType <> FileType.RTT Then Exit Sub
        Try

            Dim UserAgent As String
            For Each RtpRec As RTP In RTPs
                ' User agent limited to 64 characters, with an empty value stored as Unknown.
                UserAgent = TruncateStr(RtpRec.Version, 64, "..")
                If UserAgent.Equals("") Then UserAgent = "Unknown"
                With RtpRec
                    ' Index, CallIdx and IPNumber are written as 0.
                    dt.Rows.Add(0, TruncateStr(.CallID, 512, "Truncated"), ToDate(.NumSec), .FileId, .PS, .PR, .PL, .JI, .LA, .DU, .EN, .DE, .DNA, .DNB, UserAgent, 0, 0)
                End With
            Next

            UpdatePerfTable(dt)

        Catch ex As Exception

            LOG("RTPtoDT", ex, "")

        End Try

    End Sub

    Private Sub UpdatePerfTable(ByVal dt As DataTable)

        'This routine will add missing CallID's from the perf table that only exist in the trap table
        Dim CommonFields As String = "call_id,CallID|rtp_end_time,Date|good_pa_cnt,Recv|max_jit,Jitter|lost_pa_cnt,Loss|dis_pa_cnt,Duration|avg_rt_del,Latency|sub_num,DNA|sub_num,DNB|codec,EncodingA|version,Version|I,File|I,CallIdx|I,Sent|S,EncodingB|I,Index|I,IPNumber"

        ' Column layout used to parse traps.csv.
        Dim TrapFields As String = "prot_ver,I|max_jit_thr,I|avg_del_thr,I|nc_lost_pa_thr,I|nc_co_lost_thr,I|nc_co_good_thr,I|cc_lost_pa_thr,I|cc_co_lost_thr,I|cc_co_good_thr,I|report_mode,I|report_int,2|observ_int,I|jit_buf_mode,I|jit_buf_size,I|min_ses_len,I|rtp_beg_time,D|rtp_end_time,D|local_ip,S,128|local_port,2|remote_ip,S,128|remote_port,2|ssrc_own,4|ssrc_reported,4|codec,I|max_pa_size,I|sil_sup_act,I|good_pa_cnt,3|max_jit,2|max_jit_int,2|period_hi_jit,I|avg_rt_del,2|period_del_exc,I|lost_pa_cnt,2|dis_pa_cnt,2|period_exe_lost,I|period_hi_lost,I|per_gd_excd,I|jit_buf_ovr,I|jit_but_udr,I|codec_chg,I|one_thr_excd,I|endpoint,S,32|version,S,32|sub_num,S,32|call_id,S,128|mac,M"

        Try

            ' The file is looked for under AppPath in a folder named after the batch; if it is
            ' absent, nothing is added.
            Dim BatchCSV As String = AppPath & c_batch.bt_Name & "\traps.csv"
            If File.Exists(BatchCSV) = False Then Exit Sub
            Dim dtT As DataTable = DataTables.InitDT("Traps", TrapFields)
            CSVtoDT(BatchCSV, dtT)
            ' Deleting after loading appends each trap row only once; if loading throws, the file
            ' remains for a later run.
            KillFile(BatchCSV)

            Dim CM() As String = Split(CommonFields, "|", , CompareMethod.Text)

            Log("Append from=" & BatchCSV & " with " & dtT.Rows.Count & " rows to PerfTable with with " & dt.Rows.Count & " rows")
            Dim dr, drT As DataRow, DRs() As DataRow
            For Each drT In dtT.Rows
                dr = dt.NewRow
                ' Quotes are doubled for the Select filter, so ab'c becomes 'ab''c'.
                DRs = dt.Select("CallID ='" & drT.Item("call_id").ToString.Replace("'", "''") & "'")
                ' dt grows as rows are added, so a repeated call_id later in traps.csv finds the
                ' earlier row and is skipped.
                If DRs.Length = 0 Then

                    Dim SplitS() As String, S As String
                    For Each S In CM
                        SplitS = Split(S, ",", , CompareMethod.Text)
                        If SplitS(0) = "S" Then
                            dr.Item(SplitS(1)) = ""
                        ElseIf SplitS(0) = "I" Then
                            dr.Item(SplitS(1)) = 0
                        Else
                            dr.Item(SplitS(1)) = drT.Item(SplitS(0))
                        End If
                    Next
                    dt.Rows.Add(dr)
                End If
            Next

        Catch ex As Exception

            LOG("clsRTPData.UpdatePerfTable", ex, "")

        End Try

    End Sub

End Class
