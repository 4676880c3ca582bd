' Tracks MGCP signalling per transaction and per endpoint and turns it into call rows for the
' MGCPCalls table. StartUp must run first: it binds the batch, registers toDt as the table's fill
' callback and empties both maps when the day changes. Add parses each message's first line and
' keeps a per-transaction record: one letter per message type, times, file IDs, endpoint and a
' call ID from a c: line. It links the transaction to its endpoint through UpdateMGCPEndPoint.
' toDt later walks each endpoint's transaction list and merges consecutive transactions into rows
' through TransActiontoDT, a row closing with a 250 response. It then removes whatever it emitted.
Option Compare Text

Public Class clsMGCP
    Implements modData.StandardTasks
    Dim c_Batch As clsBatch
    ''' <summary>
    ''' Record kept in c_Transactions for one transaction. As a Structure, any copy read from the
    ''' dictionary must be stored back or its changes are lost. Codes holds one letter per message
    ''' in arrival order. StartSec and Usec come from the first message, LastSec from the latest,
    ''' and FileIDs is a comma list without repeats.
    ''' </summary>
    Structure c_MGCPCall
        Friend Trans As Integer
        Friend Codes As String
        Friend EndPoint As String
        Friend StartSec As Integer
        Friend Usec As Integer
        Friend LastSec As Integer
        Friend FileIDs As String
        Friend CRCXEndpoint As String
        Friend UCECallID As String
    End Structure
    ''' <summary>
    ''' Transaction IDs linked to one endpoint, in arrival order; Count tracks the list length and
    ''' is compared with Opt_Max_Transactions.
    ''' </summary>
    Structure c_MGCPEndpoint
        Dim Transaction As List(Of Integer)
        Dim Count As Integer
    End Structure
    Private c_Transactions As New Generic.Dictionary(Of Integer, c_MGCPCall)
    Private c_MGCPEndPoints As New Generic.Dictionary(Of String, c_MGCPEndpoint)
    Private c_MGCPMessages As New Generic.List(Of String)
    Private c_MGCPcsv As clsCSVLogger
    ''' <summary>
    ''' Sentinel day, so the first StartUp compares unequal and runs the reset branch.
    ''' </summary>
    Private c_LastDay As Date = #1/1/1980#
    ''' <summary>
    ''' Second of the latest accepted message; toDt measures the age of endpoint-less transactions
    ''' against it.
    ''' </summary>
    Private c_LastSec As Integer
    Private c_CCM As clsCCM
    Private b_CodeforCRCX As Char
    Private b_Codefor250 As Char
    Private b_Codefor100 As Char
    Private b_Codefor101 As Char
    Private b_CodeforNTFY As Char

    ''' <summary>
    ''' Column order of MGCPCalls. toDt and TransActiontoDT index row items by these values, so the
    ''' order must match the column list in DataBaseDef.
    ''' </summary>
    Public Enum Tbl
        Idx
        Start
        Files
        EndPoint
        Transactions
        Codes
        Duration
        Messages
        UCE_ID
    End Enum
    ''' <summary>
    ''' Lengths toDt truncates text columns to; they equal the widths declared for the same columns
    ''' in DataBaseDef.
    ''' </summary>
    Public Enum Lens
        Messages = 256
        Files = 64
        Transactions = 128
        Codes = 32
    End Enum

    ''' <summary>
    ''' Registers known verbs and response codes so each gets a fixed letter, 'A' plus its list
    ''' position: CRCX is 'A', NTFY 'E', 100 'H', 101 'I', 250 'K'. Add and toDt compare against the
    ''' cached letters.
    ''' </summary>
    Public Sub New()
        For Each s As String In "CRCX|RQNT|DLCX|MDCX|NTFY|AUEP|000|100|101|200|250|409|410|500|501|510|515|518|524".Split(CChar("|"))
            StrtoCode(s, True)
        Next
        b_CodeforCRCX = StrtoCode("CRCX", True)
        b_Codefor250 = StrtoCode("250", True)
        b_Codefor100 = StrtoCode("100", True)
        b_Codefor101 = StrtoCode("101", True)
        b_CodeforNTFY = StrtoCode("NTFY", True)
    End Sub
    Public Sub StartUp(ByVal batch As clsBatch, ByVal StartDate As DateTime)
        c_Batch = batch

        ' For any device type other than H8K, StartUp stops after storing the batch, leaving the
        ' CSV logger and clsCCM unset.
        If c_Batch.bt_CurrentDeviceType <> modData.DevType.H8K Then
            Return
        End If
        If OPT_MakeCSVFile Or c_Batch.bt_Mode = modData.ProgramMode.UserMode Then
            c_MGCPcsv = New clsCSVLogger(c_Batch.bt_SaveDir & "MGCPMSG.csv", "Start,Usec,Command,Transaction,Port,Data")
        End If
        c_Batch.AddBatchData(modData.dbTable.MGCPCalls, New modData.UpdateDataTable(AddressOf toDt), "", True, False, True, False, "Idx|Start|Asc")
        c_CCM = New clsCCM(c_Batch.bt_RTT, Me, c_Batch)

        ' State carries across batches on the same day; the first batch of a new day starts with
        ' empty transaction and endpoint maps.
        If GetDay(StartDate) <> c_LastDay Then
            Log("MGCP -- Cleanup " & c_MGCPEndPoints.Count & " endpoints and " & c_Transactions.Count & " transactions for batch=" & c_Batch.bt_Name)
            c_Transactions.Clear()
            c_MGCPEndPoints.Clear()
            c_LastDay = GetDay(StartDate)
        End If

    End Sub
    ''' <summary>
    ''' Declares MGCPCalls keyed on Idx and Start; for any other table type nothing is declared and
    ''' False is returned.
    ''' </summary>
    Public Shared Function DataBaseDef(ByVal Type As modData.dbTable) As Boolean
        If Type = modData.dbTable.MGCPCalls Then
            Return DataTables.Add(dbTable.MGCPCalls.ToString, Tbl.Idx.ToString & _
                                                ",A|" & Tbl.Start.ToString & _
                                                ",D|" & Tbl.Files.ToString & _
                                                ",S,64|" & Tbl.EndPoint.ToString & _
                                                ",S,32|" & Tbl.Transactions.ToString & _
                                                ",S,128|" & Tbl.Codes.ToString & _
                                                ",S,32|" & Tbl.Duration.ToString & _
                                                ",S,10|" & Tbl.Messages.ToString & _
                                                ",S,256|" & Tbl.UCE_ID.ToString & _
                                                ",S,48", _
                    Tbl.Idx.ToString, _
                    Tbl.Start.ToString, _
                    modData.Agging.Normal, _
                    True)

        End If
    End Function

    Public Function Count() As Integer
        Return c_MGCPEndPoints.Count
    End Function


    Private Sub Close() Implements modData.StandardTasks.Close
        If Not c_MGCPcsv Is Nothing Then
            c_MGCPcsv.Close()
        End If
    End Sub
    ''' <summary>
    ''' Clear only closes the CSV logger; both maps keep their contents.
    ''' </summary>
    Private Sub Clear() Implements modData.StandardTasks.Clear
        If Not c_MGCPcsv Is Nothing Then
            c_MGCPcsv.Close()
        End If
    End Sub
    Private Function Name() As String Implements modData.StandardTasks.Name
        Return "MGCP Task"
    End Function
    Private Sub ReadFilesComplete() Implements modData.StandardTasks.ReadFilesComplete
        If Not c_MGCPcsv Is Nothing Then
            c_MGCPcsv.Close()
        End If
    End Sub
    ''' <summary>
    ''' Returns the first header word, "Ignore" for filtered message types, or "Unknown" when the
    ''' message is rejected or parsing throws. Unless OpRTTMessage is set, only 100 and 101
    ''' responses and NTFY commands are recorded.
    ''' </summary>
    Public Function Add(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal NumSec As Integer, ByVal Usec As Integer, ByVal FileID As String, ByVal IsSend As modData.MessageDirection, ByVal OpRTTMessage As Boolean, ByVal ip As System.Net.IPEndPoint) As String
        Dim Tx As New c_MGCPCall
        Static Sz As Boolean = False
        Try
            If Length < 0 Then
                Log("Warning -- Invalid MGCP Message Length Invalid " & DumpBatch(c_Batch) & " length=" & Length)
                Return "Unknown"
            End If
            If Not isMGCP(Ar, Start, Length) Then
                Dim l As String = BytetoStr(Ar, Start, Length)
                lg.LogOnce("Warning -- Invalid MGCP " & ToDate(NumSec) & "- msg=" & l & DumpBatch(c_Batch), "Invalid MGCP")
                Return "Unknown"
            End If
            ' Position of the first LF (byte 10); the first line runs from Start up to it.
            Dim EndofFirstLine As Integer = FindByte(Ar, Start, Length, 10)

            If EndofFirstLine < 0 Then
                Log("Warning -- Invalid MGCP Message no CR " & DumpBatch(c_Batch) & " msg=" & BytetoStr(Ar, Start, Length).Replace(vbCrLf, "|"))
                Return "Unknown"
            End If
            Dim FirstLine As String = BytetoStr(Ar, Start, EndofFirstLine - Start)

            ' Split into at most four parts: verb or response code, transaction ID, endpoint or
            ' response text, then the rest. E.g. "NTFY 1234 aaln/1@gw MGCP 1.0" gives NTFY, 1234,
            ' aaln/1@gw and the rest.
            Dim hdr() As String = Split(FirstLine, " ", 4)
            If hdr.Length < 3 OrElse Not IsNumeric(hdr(1)) Then
                Log("Warning -- Invalid MGCP Message Header not correct " & DumpBatch(c_Batch) & " msg=" & BytetoStr(Ar, Start, Length).Replace(vbCrLf, "|"))
                Return "Unknown"
            End If

            ' With Startup False, a response code not yet registered, such as 401, gets the next
            ' free letter and an info log line. The NTFY test below ignores case under Option
            ' Compare Text.
            Dim Code As Char = StrtoCode(hdr(0), False)
            If OpRTTMessage Then
                Sz = True
            Else
                If Not (Code = b_Codefor100 Or Code = b_Codefor101 Or hdr(0) = "NTFY") Then Return "Ignore"
            End If


            ' A value outside Integer range throws here, and the handler returns "Unknown".
            Dim Transaction As Integer = hdr(1)

            'Getting the Transaction

            c_Transactions.TryGetValue(Transaction, Tx)
            Dim AddToTransactions As Boolean = True
            ' For a first sighting TryGetValue leaves Tx as an empty record, so Codes starts empty
            ' and all times are 0.
            Tx.Codes = Tx.Codes & Code
            Tx.Trans = Transaction


            ' A CRCX with a c: line records the text after "c:" up to the next LF, trimmed, as the
            ' call ID. Its header endpoint becomes the fallback for the row's EndPoint column.
            If Code = b_CodeforCRCX Then
                Dim CLine As Integer = FindStrIgnoreCase(Ar, Start, Length, b_CLine, False)
                If CLine > 0 Then
                    Dim EndOfCLine As Integer = FindByte(Ar, CLine, Length - (CLine - Start), 10)
                    Tx.UCECallID = (BytetoStr(Ar, CLine + 2, EndOfCLine - CLine - 2)).Trim
                    Tx.CRCXEndpoint = hdr(2)
                End If
            End If

            ' The first message that supplies an endpoint fixes it. A z: line is accepted only in
            ' a 200 response; in any other message it rejects the whole message before the record
            ' is saved. A third header field with '@' and no '$' also sets the endpoint and wins
            ' over a z: value.
            If Tx.EndPoint = "" Then
                Dim ZLine As Integer = FindStrIgnoreCase(Ar, Start, Length, b_ZLine, False)
                If ZLine > 0 Then
                    Dim EndOfZline As Integer = FindByte(Ar, ZLine, Length - (ZLine - Start), 10)
                    If hdr(0) <> "200" Then
                        Log("Warning -- Invalid MGCP Message Z line " & DumpBatch(c_Batch) & " msg=" & BytetoStr(Ar, Start, Length).Replace(vbCrLf, "|"))
                        Return "Unknown"
                    End If
                    Tx.EndPoint = (BytetoStr(Ar, ZLine + 2, EndOfZline - ZLine - 2)).Trim
                    AddToTransactions = UpdateMGCPEndPoint(Tx.EndPoint, Tx.Trans)
                End If

                If InStr(hdr(2), "@") > 0 AndAlso InStr(hdr(2), Chr(&H24)) <= 0 Then     'z ax-00137@0.1.1.15:2427
                    Tx.EndPoint = hdr(2)
                    AddToTransactions = UpdateMGCPEndPoint(Tx.EndPoint, Tx.Trans)
                End If
                ' A 515 response that is the transaction's first message is not stored.
                If hdr(0) = "515" AndAlso Tx.Codes.Length <= 1 Then
                    AddToTransactions = False
                End If
            End If

            ' Zero marks an unset time, so the first message's second and microsecond remain the
            ' start while LastSec follows every message.
            If Tx.StartSec = 0 Then Tx.StartSec = NumSec
            Tx.LastSec = NumSec
            If Tx.Usec = 0 Then Tx.Usec = Usec
            ' An ID is appended unless the list already holds it as a whole entry between commas.
            If Tx.FileIDs Is Nothing Then
                Tx.FileIDs = FileID
            ElseIf InStr("," & Tx.FileIDs & ",", "," & FileID & ",") <= 0 Then
                Tx.FileIDs = Tx.FileIDs & "," & FileID
            End If

            ' The write-back is required because Tx is a copy. When the endpoint is at its limit
            ' or the message was a lone 515 nothing is stored, though the endpoint list may
            ' already hold the ID.
            If AddToTransactions Then c_Transactions.Item(Transaction) = Tx

            ' In the capture, IPMGCPS is the destination of sent messages and the source of
            ' received ones.
            Dim CapLogger As clsCAPLogger = c_Batch.bt_SIPTask.SipCapLogger
            If c_Batch.bt_Opt_Make_Cap_Event_Files AndAlso CapLogger IsNot Nothing Then
                If IsSend = modData.MessageDirection.Send Then
                    CapLogger.WriteUDPCapElement(Ar, Start, Length, NumSec, Usec, IPMGCPS, ip)
                Else
                    CapLogger.WriteUDPCapElement(Ar, Start, Length, NumSec, Usec, ip, IPMGCPS)
                End If
            End If

            If Not c_MGCPcsv Is Nothing Then c_MGCPcsv.WriteValues(ToDate(NumSec).ToString, Usec.ToString, hdr(0), hdr(1), hdr(2), CleanCSV(BytetoStr(Ar, Start, Length), True, False))

            c_LastSec = NumSec
            Return hdr(0)
        Catch ex As Exception
            Log("clsMGCP.add", ex, "Invalid MGCP Message=" & DumpAr(Ar, Start, Length, True))
            Return "Unknown"

        End Try

    End Function
    ''' <summary>
    ''' Appends Trans to the endpoint's list, creating the entry on first use, and reports whether
    ''' the transaction should still be stored. With a cap of 100 this is True for counts 1 to 99
    ''' and False from the 100th onward.
    ''' </summary>
    Public Function UpdateMGCPEndPoint(ByVal EndPoint As String, ByVal Trans As Integer) As Boolean
        Dim EndPt As c_MGCPEndpoint

        If Not c_MGCPEndPoints.ContainsKey(EndPoint) Then
            EndPt = New c_MGCPEndpoint
            EndPt.Transaction = New List(Of Integer)
            EndPt.Transaction.Add(Trans)
            EndPt.Count = 1
            c_MGCPEndPoints.Add(EndPoint, EndPt)
            Return True
        Else
            Dim endPT2 As c_MGCPEndpoint = c_MGCPEndPoints.Item(EndPoint)
            endPT2.Transaction.Add(Trans)
            endPT2.Count += 1
            c_MGCPEndPoints.Item(EndPoint) = endPT2
            Return endPT2.Count < Opt_Max_Transactions
        End If

    End Function

    ''' <summary>
    ''' Reads four bytes from Start whatever Length is. "200 " trims to "200" and passes as numeric;
    ''' a command must match a registered verb exactly, case included, since List.IndexOf does not
    ''' follow Option Compare.
    ''' </summary>
    Public Function isMGCP(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer) As Boolean
        Dim MGCPPrefix As String = BytetoStr(ar, Start, 4)
        If IsNumeric(MGCPPrefix.Trim) Then Return True
        Dim Index As Integer = c_MGCPMessages.IndexOf(MGCPPrefix)
        Return Index >= 0

    End Function

    ''' <summary>
    ''' In Automatic mode only transactions up to each endpoint's last one ending in 250 are
    ''' emitted, and later ones wait for a later call; in other modes everything is flushed.
    ''' </summary>
    Public Function toDt(ByVal dt As DataTable) As DataTable
        Dim RealTime As Boolean = (c_Batch.bt_Mode = modData.ProgramMode.Automatic)

        Try

            Dim DeleteEndPoints As New Generic.List(Of String)
            ' Keys are copied first because the loop writes into c_MGCPEndPoints, which would
            ' break a live enumeration of its keys.
            Dim DeleteEndPointsArray As New Generic.List(Of String)
            For Each EndPoint In c_MGCPEndPoints.Keys
                DeleteEndPointsArray.Add(EndPoint)
            Next
            For Each Point As String In DeleteEndPointsArray
                Dim EndPt As c_MGCPEndpoint = c_MGCPEndPoints.Item(Point)
                Dim Transactions As Generic.List(Of Integer) = EndPt.Transaction
                Dim FirstPass As Integer = -1
                If RealTime Then
                    'Do all until 250
                    For T As Integer = 0 To Transactions.Count - 1
                        Dim Tx As New c_MGCPCall
                        If c_Transactions.TryGetValue(Transactions.Item(T), Tx) Then
                            ' FirstPass ends as the index of the last transaction whose codes end
                            ' in the 250 letter.
                            If Tx.Codes.EndsWith(b_Codefor250) Then
                                FirstPass = T
                            End If
                        Else
                            Nop()
                        End If
                    Next
                Else
                    FirstPass = Transactions.Count - 1
                End If

                ' True opens a new row; transactions merge into it until one ends in 250. E.g.
                ' codes H, HK, H, HK on four transactions give two rows, each with codes HHK and
                ' two transaction IDs.
                Dim DoFirstPass As Boolean = True
                ' A cut-off of -1 (no transactions, or no 250 yet in Automatic mode) leaves the
                ' endpoint untouched.
                If FirstPass >= 0 Then
                    For T As Integer = 0 To FirstPass
                        Dim Trans As Integer = Transactions.Item(T)
                        Dim Tx As New c_MGCPCall
                        ' An ID absent from the map, such as one skipped by the endpoint cap,
                        ' leaves the current row untouched.
                        If c_Transactions.TryGetValue(Trans, Tx) Then
                            TransActiontoDT(Tx, DoFirstPass, dt)
                            DoFirstPass = False
                            c_Transactions.Remove(Trans)
                        Else
                            Nop()
                        End If
                        If Tx.Codes IsNot Nothing Then
                            If Tx.Codes.EndsWith(b_Codefor250) Then
                                DoFirstPass = True
                            End If
                        End If
                    Next
                    ' Transactions after the cut-off stay on the endpoint for later; an endpoint
                    ' left with none is removed after the loop.
                    Dim SecondPass As New List(Of Integer)
                    For T As Integer = FirstPass + 1 To Transactions.Count - 1
                        SecondPass.Add(Transactions.Item(T))
                        If Not RealTime Then
                            TransActiontoDT(c_Transactions.Item(Transactions.Item(T)), True, dt)
                        End If
                    Next
                    If SecondPass.Count = 0 Then
                        DeleteEndPoints.Add(Point)
                    Else
                        Dim EndPt2 As c_MGCPEndpoint = c_MGCPEndPoints.Item(Point)
                        EndPt2.Transaction = SecondPass
                        EndPt2.Count = SecondPass.Count
                        c_MGCPEndPoints.Item(Point) = EndPt2
                    End If
                End If
            Next

            'Delete EndPoints with no transactions
            For Each point As String In DeleteEndPoints
                c_MGCPEndPoints.Remove(point)
            Next
            'Orphan Transactions not associated with an endpoint
            Dim DeleteTransacationArray As New List(Of Integer)
            For Each Tx As Integer In c_Transactions.Keys
                Dim q As c_MGCPCall = c_Transactions.Item(Tx)

                ' Transactions with no endpoint get rows of their own once they are over 100
                ' seconds older than the last message, or at once outside Automatic mode.
                If q.EndPoint Is Nothing AndAlso (c_LastSec - q.StartSec > 100 Or Not RealTime) Then
                    TransActiontoDT(q, True, dt)
                    DeleteTransacationArray.Add(Tx)

                End If
            Next
            For Each Tx As Integer In DeleteTransacationArray
                c_Transactions.Remove(Tx)
            Next

            For Each r As DataRow In dt.Rows
                ' Messages is decoded from the full Codes text before Codes is cut, so it names
                ' every code even when the stored Codes column is truncated.
                r.Item(Tbl.Messages) = TruncateStr(CodestoStr(r.Item(Tbl.Codes).ToString), CInt(Lens.Messages), "..")
                r.Item(Tbl.Codes) = TruncateStr(r.Item(Tbl.Codes).ToString, CInt(Lens.Codes), "..")
                r.Item(Tbl.Transactions) = TruncateStr(r.Item(Tbl.Transactions).ToString, CInt(Lens.Transactions), "..")
                r.Item(Tbl.Files) = TruncateStr(r.Item(Tbl.Files).ToString, CInt(Lens.Files), "..")
            Next

            If dt.Rows.Count > 0 Then
                Log("Complete MGCP -- found " & dt.Rows.Count & " calls, " & c_MGCPEndPoints.Count & " endpoints remain and " & c_Transactions.Count & " transactions remain for batch=" & c_Batch.bt_Name)
            End If
            Return dt
        Catch ex As Exception
            Log("clsMCGP.CallstoDt", ex, "Will Clear out MGCP Tables to Avoid Future Issues rows=" & dt.Rows.Count & " trans=" & c_Transactions.Count & " EndPoints=" & c_MGCPEndPoints.Count)
            ' On any failure both maps are emptied so the state is not carried into later batches,
            ' and Nothing is returned instead of the table.
            c_Transactions.Clear()
            c_MGCPEndPoints.Clear()
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' With FirstPass False the transaction merges into the row held in the Static tr, so such a
    ''' call needs an earlier True call on this instance; otherwise the error is only logged. A
    ''' merged row's duration runs from the first transaction's start to this one's last second.
    ''' </summary>
    Public Sub TransActiontoDT(ByVal Transaction As c_MGCPCall, ByVal FirstPass As Boolean, ByVal DT As DataTable)
        Static tr As DataRow = Nothing
        Static StartSec As Integer

        Dim S As String
        Try
            If FirstPass Then
                tr = DT.Rows.Add
                tr.Item(CInt(Tbl.Idx)) = 0
                tr.Item(CInt(Tbl.Start)) = ToDate(Transaction.StartSec, Transaction.Usec)
                tr.Item(CInt(Tbl.Codes)) = Transaction.Codes
                tr.Item(CInt(Tbl.Files)) = Transaction.FileIDs
                tr.Item(CInt(Tbl.Transactions)) = Transaction.Trans
                If Transaction.EndPoint = "" Then
                    tr.Item(CInt(Tbl.EndPoint)) = Transaction.CRCXEndpoint
                Else
                    tr.Item(CInt(Tbl.EndPoint)) = Transaction.EndPoint
                End If
                tr.Item(CInt(Tbl.Duration)) = Duration(Transaction.StartSec, Transaction.LastSec, c_Batch, "trans1=" & Transaction.Trans.ToString)
                tr.Item(CInt(Tbl.UCE_ID)) = Transaction.UCECallID
                StartSec = Transaction.StartSec
            Else
                tr.Item(CInt(Tbl.Codes)) = tr.Item(CInt(Tbl.Codes)).ToString & Transaction.Codes
                tr.Item(CInt(Tbl.Duration)) = Duration(StartSec, Transaction.LastSec, c_Batch, "trans2=" & Transaction.Trans.ToString)
                tr.Item(CInt(Tbl.Transactions)) = tr.Item(CInt(Tbl.Transactions)).ToString & "," & Transaction.Trans
                S = tr.Item(CInt(Tbl.Files)).ToString
                For Each s1 In Transaction.FileIDs.Split(CChar(","))
                    If InStr(S, s1) <= 0 Then
                        S = S & "," & s1
                        tr.Item(CInt(Tbl.Files)) = S
                    End If
                Next
            End If

        Catch ex As Exception
            Log("clsMGCP.TransActiontoDT", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Reverses StrtoCode: 'K' gives index 10 and so "250".
    ''' </summary>
    Private Function CodetoStr(ByVal code As Char) As String
        Dim v As Integer = Asc(code) - Asc("A")
        If v < 0 Or v > 26 Then Return "Unknown"
        Return c_MGCPMessages.Item(v)
    End Function
    ''' <summary>
    ''' E.g. "HK" builds "100,250," and hands it to RemoveLast.
    ''' </summary>
    Private Function CodestoStr(ByVal Codes As String) As String
        Dim r As String = ""
        For Each c As Char In Codes.ToCharArray
            r &= CodetoStr(c) & ","
        Next
        Return RemoveLast(r)
    End Function
    ''' <summary>
    ''' Unknown names are appended, so after the 19 names registered in New the next new one gets
    ''' 'T'.
    ''' </summary>
    Private Function StrtoCode(ByVal s As String, ByVal Startup As Boolean) As Char
        Dim v As Integer = c_MGCPMessages.IndexOf(s)
        If v < 0 Then
            c_MGCPMessages.Add(s)
            v = c_MGCPMessages.Count - 1
            If Startup = False Then Log("Info -- New MGCP Message type=" & s)
        End If
        Return Chr(Asc("A") + v)
    End Function
    Dim b_CRLF() As Byte = StrToByte(vbCrLf)
    Dim b_ZLine() As Byte = StrToByte("z:")
    Dim b_CLine() As Byte = StrToByte("c:")
    Dim OPT_MakeCSVFile As Boolean = False
    ''' <summary>
    ''' Per-endpoint transaction cap used by UpdateMGCPEndPoint.
    ''' </summary>
    Dim Opt_Max_Transactions As Integer = 100
End Class
